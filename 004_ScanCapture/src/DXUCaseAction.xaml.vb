Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Markup
Imports DevExpress.Xpf.Grid

Partial Public Class DXUCaseAction
    Inherits UserControl
    Public SelectedActionCode As String
    ''' <summary>
    ''' Holds the matter code given to the second constructor. With the parameterless constructor it
    ''' stays Nothing, yet it is still passed to LoadCaseTypeFromMatterCode on Loaded.
    ''' </summary>
    Private matCode As String

    ''' <summary>
    ''' Loads the case-type list right away, so constructing the control already queries the
    ''' database.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        dxlookupCaseTypes.ItemsSource = LoadCaseTypeLookup()

    End Sub

    Public Sub New(matterCode As String)
        InitializeComponent()
        dxlookupCaseTypes.ItemsSource = LoadCaseTypeLookup()
        matCode = matterCode
    End Sub

    ''' <summary>
    ''' Sets the lookup to the case type that the stored procedure returns for the matter. Any
    ''' failure is shown to the user and logged rather than rethrown, including a Nothing scalar on
    ''' which ToString throws.
    ''' </summary>
    Private Sub LoadCaseTypeFromMatterCode(matCode As String)
        Try
            Dim vDT As New DataTable
            Dim khData As New EvlavelData.KHData()
            Dim param(0) As System.Data.OleDb.OleDbParameter
            Dim sCaseType As String
            param(0) = New System.Data.OleDb.OleDbParameter("@CASECODE", matCode)
            sCaseType = khData.ExecuteScalar("KY_NETGetCasePlanTypeFromMatterCode", param, True).ToString
            dxlookupCaseTypes.EditValue = sCaseType

        Catch ex As Exception

            MessageBox.Show("Error when loading the " & Globals.CaseLabel & " type for the selected " & Globals.CaseMatterLabel & ".", "Evlavel - Error", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)

            Dim eLog As ErrorLog = New ErrorLog
            eLog.LogError(ex)
        End Try

    End Sub

    Private Sub btnSelectCaseAction_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            ' Negative row handles are rejected, so the button does nothing unless a data row is
            ' focused.
            If dxgCaseActions.View.FocusedRowHandle > -1 AndAlso dxgCaseActions.View.FocusedRowHandle <> -2147483648 Then

                Dim item As DXItem = Nothing
                Dim usc As ucSaveDetails = Nothing

                Try
                    ' The host window must be a DXItem whose spSaveDetail panel holds a
                    ' ucSaveDetails as its first child. If either lookup fails, the click silently
                    ' does nothing.
                    item = TryCast(Window.GetWindow(Me), DXItem)
                Catch ex As Exception
                End Try
                If item Is Nothing Then
                    Return
                End If

                Try
                    usc = TryCast(item.spSaveDetail.Children(0), ucSaveDetails)
                Catch ex As Exception
                End Try

                If usc Is Nothing Then
                    Return
                End If

                ' Copies ACTIONCODE and DESC from the focused row into the save-details control,
                ' then closes the popup that hosts this control.
                usc.txtActionCode.Text = dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString
                usc.lblActionDesc.Text = dxgCaseActions.GetFocusedRowCellValue("DESC").ToString
                ' Assumes this control sits in a StackPanel whose parent is a Popup. Any other
                ' layout makes CType throw, which the Catch reports as a failed selection.
                Dim popup As System.Windows.Controls.Primitives.Popup = CType(CType(Parent, StackPanel).Parent, System.Windows.Controls.Primitives.Popup)
                popup.IsOpen = False


            End If


        Catch ex As Exception
            MessageBox.Show("Sorry, unable to select the action code.", "Evlavel - Error", Windows.MessageBoxButton.OK, Windows.MessageBoxImage.Error)

            Dim eLog As ErrorLog = New ErrorLog
            eLog.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the rows of spGetCaseTypeLookupList, which the constructors bind as the lookup's
    ''' items.
    ''' </summary>
    Public Function LoadCaseTypeLookup() As DataTable
        Dim vDT As New DataTable
        Dim khData As New EvlavelData.KHData()
        vDT = khData.FillDataTable("spGetCaseTypeLookupList", True)
        Return vDT

    End Function

    Public Function LoadCaseActions(casetype As String) As DataTable
        Dim vDT As New DataTable
        Dim khData As New EvlavelData.KHData()
        Dim param(0) As System.Data.OleDb.OleDbParameter
        param(0) = New System.Data.OleDb.OleDbParameter("@CaseType", casetype)
        vDT = khData.FillDataTable("spGetCaseActionsForCaseType", param, True)

        Return vDT

    End Function

    ''' <summary>
    ''' Reloads the action grid whenever the lookup changes. An empty lookup leaves the grid as it
    ''' was.
    ''' </summary>
    Private Sub dxlookupCaseTypes_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles dxlookupCaseTypes.SelectedIndexChanged

        If dxlookupCaseTypes.EditValue Is Nothing Then
            Return
        End If
        Dim casetype As String = dxlookupCaseTypes.EditValue.ToString
        Dim dt As DataTable = LoadCaseActions(casetype)
        Me.dxgCaseActions.ItemsSource = dt

    End Sub

    ''' <summary>
    ''' Does the same as the select button, but it checks the row under the mouse rather than the
    ''' focused handle before copying.
    ''' </summary>
    Private Sub dxgCaseActions_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dxgCaseActions.MouseDoubleClick
        Dim view = dxgCaseActions.View
        Dim rowHandle As Integer = view.GetRowHandleByMouseEventArgs(e)

        If rowHandle <> GridControl.InvalidRowHandle Then
            Dim item As DXItem = Nothing
            Dim usc As ucSaveDetails = Nothing

            Try
                item = TryCast(Window.GetWindow(Me), DXItem)
            Catch ex As Exception
            End Try
            If item Is Nothing Then
                Return
            End If

            Try
                usc = TryCast(item.spSaveDetail.Children(0), ucSaveDetails)
            Catch ex As Exception
            End Try

            If usc Is Nothing Then
                Return
            End If

            usc.txtActionCode.Text = dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString
            usc.lblActionDesc.Text = dxgCaseActions.GetFocusedRowCellValue("DESC").ToString


            Dim popup As System.Windows.Controls.Primitives.Popup = CType(CType(Parent, StackPanel).Parent, System.Windows.Controls.Primitives.Popup)
            popup.IsOpen = False

        End If
    End Sub

    ''' <summary>
    ''' The matter's case type is applied on Loaded, after the constructor has already filled the
    ''' lookup's items.
    ''' </summary>
    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)
        LoadCaseTypeFromMatterCode(matCode)
    End Sub

    ''' <summary>
    ''' Closes the hosting popup, with the same StackPanel-inside-Popup assumption as the select
    ''' handlers.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Dim popup As System.Windows.Controls.Primitives.Popup = CType(CType(Parent, StackPanel).Parent, System.Windows.Controls.Primitives.Popup)
        popup.IsOpen = False
    End Sub
End Class
