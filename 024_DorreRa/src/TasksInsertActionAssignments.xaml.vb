' A WPF dialog that lets the user pick a handler from a grid and hands the choice back through
' shared properties: code, name, team, a release flag, a date and a time. On load it fills the
' grid from a query keyed by the current handler and then preselects the row of that handler's
' delegate. The Select button and a left double-click run the same logic. In single-action mode
' with release unchecked, it refuses any handler who already has a status-0 row in dtdiary and
' keeps the dialog open. Otherwise it sets DialogResult to True and closes, so callers should read
' the shared values only after a True result.
Imports DevExpress.Xpf.Editors
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Linq

Public Class TasksInsertActionAssignmentsDialog
    Inherits System.Windows.Window
    Implements IDialog



    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub


    ''' <summary>
    ''' Called through IDialog; for a closed matter only the Select button is disabled, and nothing
    ''' else here checks the matter's state.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        If Globals.oMainWindow.moCurrentMatter.Closed = True Then
            btnSelect.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' IsSingleAction is set before InitializeComponent, so it is in place before any handler can
    ''' read it; the default True turns on the duplicate-handler check.
    ''' </summary>
    Public Sub New(Optional ByVal status1 As Boolean = True)
        IsSingleAction = status1
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    ''' <summary>
    ''' These are Shared, so they belong to the class, not to one dialog, and keep the last chosen
    ''' values until a later selection overwrites them.
    ''' </summary>
    Public Shared Property CCode As String
    Public Shared Property CName As String
    Public Shared Property CTeam As String

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers



    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    ''' <summary>
    ''' ReleaseAction is 1 when the release box is ticked and 0 otherwise; ActionDate holds the
    ''' picker's date converted to a string.
    ''' </summary>
    Public Shared Property ReleaseAction As Integer
    Public Shared Property ActionDate As String
    Public Shared Property ActionTime As String
    ''' <summary>
    ''' dtdiary must be filled by the caller, with HANDLER and STATUS columns, before a
    ''' single-action selection with release unticked; if it is Nothing, the loop throws and the
    ''' error is only logged.
    ''' </summary>
    Public Shared Property dtdiary As DataTable
    Private IsSingleAction As Boolean


    ''' <summary>
    ''' loaddata must run first, because SelectDiaryItem reads the ItemsSource that loaddata sets.
    ''' </summary>
    Private Sub Window_Loaded_1(sender As Object, e As RoutedEventArgs)

        Try


            loaddata()
            Setfocus()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As RoutedEventArgs) Handles btnSelect.Click
        Try
            ' With no selected item the click does nothing and the dialog stays open.
            If gvSelectResource.SelectedItem Is Nothing Then Return
            If IsSingleAction Then
                If ChkReleseAction.IsChecked = True Then
                    ReleaseAction = 1
                Else
                    ReleaseAction = 0
                End If
                CCode = gvSelectResource.GetFocusedRowCellValue("CODE")
                CName = gvSelectResource.GetFocusedRowCellValue("NAME")
                CTeam = gvSelectResource.GetFocusedRowCellValue("TEAM")
                ' If no date is picked, reading Value throws, the catch below logs it, and the
                ' dialog stays open.
                ActionDate = txtDate.SelectedDate.Value
                ActionTime = txtTime.Text
                Dim iscount As Integer = 0
                If ReleaseAction = 0 Then
                    For Each row As DataRow In dtdiary.Rows
                        ' HANDLER is trimmed but CCode is not; e.g. a row with HANDLER "AB " and
                        ' STATUS 0 matches a chosen code "AB" and blocks the selection.
                        If row("HANDLER").ToString().Trim() = CCode And row("STATUS") = 0 Then
                            iscount = 1
                        End If
                    Next
                End If

                ' The warning has one OK button; the shared values set above stay in place even
                ' though the dialog does not close.
                If iscount = 1 Then
                    Dim otherButtonsName = New List(Of String)()
                    otherButtonsName.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), GetResourceString("AlreadyHandlerAssign"), GetResourceString("TaskActionAssignHeader"), MessageDialog.IconType.Exclamation, otherButtonsName, Nothing, 1)
                Else
                    CCode = gvSelectResource.GetFocusedRowCellValue("CODE")
                    CName = gvSelectResource.GetFocusedRowCellValue("NAME")
                    CTeam = gvSelectResource.GetFocusedRowCellValue("TEAM")
                    Me.DialogResult = True
                    Me.Close()
                End If
            Else
                CCode = gvSelectResource.GetFocusedRowCellValue("CODE")
                CName = gvSelectResource.GetFocusedRowCellValue("NAME")
                CTeam = gvSelectResource.GetFocusedRowCellValue("TEAM")
                If ChkReleseAction.IsChecked = True Then
                    ReleaseAction = 1
                Else
                    ReleaseAction = 0
                End If
                ActionDate = txtDate.SelectedDate.Value
                ActionTime = txtTime.Text
                Me.DialogResult = True
                Me.Close()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closing without setting DialogResult gives the caller a non-True result.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Supplies the image for the unbound TYPEICON column by looking up the underlying DataTable
    ''' row at the list source index.
    ''' </summary>
    Private Sub GridControl_CustomUnboundColumnData_attachment(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.GridColumnDataEventArgs)
        Try
            If e.Column.FieldName = "TYPEICON" AndAlso e.IsGetData Then
                Dim gridRow As DataRow = Nothing
                If Not String.IsNullOrEmpty(e.ListSourceRowIndex) Then
                    If CType(gvSelectResource.ItemsSource, DataTable).Rows.Count = 0 Then Return
                    gridRow = IIf(IsNothing(CType(gvSelectResource.ItemsSource, DataTable).Rows(e.ListSourceRowIndex)), Nothing, CType(gvSelectResource.ItemsSource, DataTable).Rows(e.ListSourceRowIndex))
                    Select Case e.Column.FieldName
                        Case "TYPEICON"
                            ' Column 2 must be "Y" and TEAMCODE must be non-empty; e.g. "Y" maps
                            ' to AssociateTypes128.png through GetResourceName, so the team icon
                            ' is shown. Any other value leaves the cell empty.
                            If gridRow(2).ToString.Trim = "Y" AndAlso Not String.IsNullOrEmpty(gridRow!TEAMCODE) Then
                                Dim teamName As String = GetResourceName(gridRow(2).ToString.Trim)
                                If Not String.IsNullOrEmpty(teamName) Then
                                    e.Value = Getimage(teamName)
                                End If
                            End If
                    End Select
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the Select button's logic, but only for a left-button double-click whose hit info is
    ''' a TableViewHitInfo. It reads the focused row directly, without the SelectedItem check the
    ''' button makes.
    ''' </summary>
    Private Sub gvTVSelectResource_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gvTVSelectResource.RowDoubleClick
        Dim view As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        If e.ChangedButton = Input.MouseButton.Left Then
            Try
                view = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch
            End Try
            If view IsNot Nothing Then
                Try
                    If IsSingleAction Then
                        If ChkReleseAction.IsChecked = True Then
                            ReleaseAction = 1
                        Else
                            ReleaseAction = 0
                        End If
                        CCode = gvSelectResource.GetFocusedRowCellValue("CODE")
                        CName = gvSelectResource.GetFocusedRowCellValue("NAME")
                        CTeam = gvSelectResource.GetFocusedRowCellValue("TEAM")
                        ActionDate = txtDate.SelectedDate.Value
                        ActionTime = txtTime.Text
                        Dim iscount As Integer = 0
                        If ReleaseAction = 0 Then
                            For Each row As DataRow In dtdiary.Rows
                                If row("HANDLER").ToString().Trim() = CCode And row("STATUS") = 0 Then
                                    iscount = 1
                                End If
                            Next
                        End If

                        If iscount = 1 Then
                            Dim otherButtonsName = New List(Of String)()
                            otherButtonsName.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), GetResourceString("AlreadyHandlerAssign"), GetResourceString("TaskActionAssignHeader"), MessageDialog.IconType.Exclamation, otherButtonsName, Nothing, 1)
                        Else
                            CCode = gvSelectResource.GetFocusedRowCellValue("CODE")
                            CName = gvSelectResource.GetFocusedRowCellValue("NAME")
                            CTeam = gvSelectResource.GetFocusedRowCellValue("TEAM")
                            Me.DialogResult = True
                            Me.Close()
                        End If
                    Else
                        CCode = gvSelectResource.GetFocusedRowCellValue("CODE")
                        CName = gvSelectResource.GetFocusedRowCellValue("NAME")
                        CTeam = gvSelectResource.GetFocusedRowCellValue("TEAM")
                        If ChkReleseAction.IsChecked = True Then
                            ReleaseAction = 1
                        Else
                            ReleaseAction = 0
                        End If
                        ActionDate = txtDate.SelectedDate.Value
                        ActionTime = txtTime.Text
                        Me.DialogResult = True
                        Me.Close()
                    End If


                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape closes without setting DialogResult, the same as Cancel.
    ''' </summary>
    Private Sub TasksInsertActionAssignments_KeyDown(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    ''' <summary>
    ''' Sets the time box to now and binds the grid only when the handlers query returns rows; an
    ''' empty result leaves ItemsSource unset, so SelectDiaryItem later returns early.
    ''' </summary>
    Public Sub loaddata()
        txtTime.Text = ConvertToShortTime(DateTime.Now)
        Dim dtHandlers As New DataTable
        Dim parameters(0) As OleDbParameter
        parameters(0) = New OleDbParameter("@CODE", CurrentUser.msCurrentHandler)
        dtHandlers = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetHandlersResource"), parameters)
        If dtHandlers.Rows.Count > 0 Then
            gvSelectResource.ItemsSource = dtHandlers
            gvTVSelectResource.SearchControl.Focus()
        End If
    End Sub
    Public Sub Setfocus()
        Dim parameters(0) As OleDbParameter
        parameters(0) = New OleDbParameter("@CODE", CurrentUser.msCurrentHandler)
        ' Rows(0) assumes the delegate query returns at least one row; if it returns none, the
        ' exception goes to the Loaded handler's catch and the grid stays unselected.
        Dim Delegate_code As String = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CCGetCurrentDelegate"), parameters).Rows(0)("DELEGATE").ToString().Trim()
        SelectDiaryItem(Delegate_code)
    End Sub
    ''' <summary>
    ''' Scans the bound table for the first row whose CODE equals the given code. The loop index i
    ''' survives Exit For and serves as the list index of the match.
    ''' </summary>
    Public Sub SelectDiaryItem(CODE As String)
        Dim dtCollection = TryCast(gvSelectResource.ItemsSource, DataTable)

        If dtCollection Is Nothing OrElse dtCollection.Rows Is Nothing OrElse dtCollection.Rows.Count = 0 Then
            Return
        End If
        Dim i As Integer = 0
        Dim oRow As DataRow

        Dim Founditem As Boolean = False
        For i = 0 To dtCollection.Rows.Count - 1 Step 1
            oRow = dtCollection.Rows(i)

            ' Rows with a DBNull CODE are skipped before the comparison.
            If Not IsDBNull(oRow("CODE")) Then

                If oRow("CODE") = CODE Then
                    Founditem = True
                    Exit For
                End If
            End If
        Next


        If Founditem Then
            ' Removes the selected items one at a time so that only the matched row is selected
            ' afterwards.
            Do While gvSelectResource.SelectedItems.Count > 0
                gvSelectResource.SelectedItems.Remove(gvSelectResource.SelectedItems(0))
            Loop
            ' List index and row handle differ once the grid is sorted or filtered; e.g. a match
            ' at list index 3 is turned into its current handle before it is selected and focused.
            Dim nRowHandle As Integer = gvSelectResource.GetRowHandleByListIndex(i)
            gvSelectResource.SelectItem(nRowHandle)
            gvSelectResource.View.Focus()
            gvSelectResource.View.FocusedRowHandle = nRowHandle
        End If

    End Sub
    ''' <summary>
    ''' Builds a pack URI to an application resource under Images/, e.g.
    ''' Images/AssociateTypes128.png.
    ''' </summary>
    Private Function Getimage(ByVal resourceName As String) As BitmapImage
        Dim imageUri As New Uri("pack://application:,,,/Images/" & resourceName, UriKind.Absolute)
        Return New BitmapImage(imageUri)
    End Function
    ''' <summary>
    ''' Only "Y" maps to the team icon; every other value, including an empty string, maps to
    ''' Null20.png.
    ''' </summary>
    Private Function GetResourceName(ByVal action As String) As String

        Select Case action
            Case "Y"
                Return "AssociateTypes128.png"
            Case Else
                Return "Null20.png"
        End Select

    End Function
End Class
