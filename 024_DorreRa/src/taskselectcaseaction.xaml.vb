' Lets the user pick a case action for a case and hands the choice back through shared properties.
' The constructor stores the case code and fills the case-type lookup. AfterLoad then preselects
' the case type found for that case. Each lookup change reloads the actions grid for the chosen
' type. Confirming, by button or by left double-click on a row, copies the focused row's
' ACTIONCODE, DESC and Arrangement into the shared properties and closes the dialog with
' DialogResult True.
Imports System.Windows
Imports DorreRa.KHDataTools
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Partial Public Class TaskSelectCaseActionDialog
    Implements IDialog
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public SelectedActionCode As String
    ''' <summary>
    ''' These three are Shared, so callers read the selection from the class, not the instance; a
    ''' cancelled dialog leaves the previous selection in place.
    ''' </summary>
    Public Shared Property code As String = ""
    Public Shared Property Description As String = ""
    Public Shared Property Arrangement As String = ""
    Private _CScode As String


    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub


    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        ' The lookup already has its items from the constructor, so the returned code can match
        ' one of them.
        Dim selectedCaseTypecode = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetActionCode"), New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@CSCODE", _CScode)}, True)
        dxlookupCaseTypes.EditValue = selectedCaseTypecode
    End Sub

    Public Sub New(Optional CScode As String = "")
        ' Stored before InitializeComponent because AfterLoad reads it later; the default is an
        ' empty string.
        _CScode = CScode
        InitializeComponent()

        dxlookupCaseTypes.ItemsSource = LoadCaseTypeLookup()

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub


    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnSelectCaseAction_Click_1(sender As Object, e As RoutedEventArgs)
        ' With no focused row or a null action code, the dialog stays open and the shared values
        ' are unchanged.
        If dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE") Is Nothing Then
            Exit Sub
        End If
        code = dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE")
        Description = dxgCaseActions.GetFocusedRowCellValue("DESC")
        Arrangement = dxgCaseActions.GetFocusedRowCellValue("Arrangement")
        If code IsNot Nothing Then
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub dxlookupCaseTypes_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles dxlookupCaseTypes.SelectedIndexChanged
        ' The lookup's edit value is passed to the query as text.
        Dim caseType = dxlookupCaseTypes.EditValue.ToString()
        dxgCaseActions.ItemsSource = LoadCaseActions(caseType)

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub gcTVCaseActions_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gcTVCaseActions.RowDoubleClick
        Dim hi As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        ' Only left-button double-clicks with a table-view hit are accepted; other buttons leave
        ' the dialog open.
        If e.ChangedButton = Input.MouseButton.Left Then
            Try
                hi = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch
            End Try
            If hi Is Nothing Then
                Exit Sub
            End If

            ' Unlike the button handler, this path converts the code and description to strings.
            code = dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString()
            Description = dxgCaseActions.GetFocusedRowCellValue("DESC").ToString()
            Arrangement = dxgCaseActions.GetFocusedRowCellValue("Arrangement")
            Me.DialogResult = True
            Me.Close()
        End If

    End Sub

    Private Sub TaskSelectCaseAction_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the dialog without setting DialogResult or the shared values.
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If

    End Sub

    Public Function LoadCaseTypeLookup() As DataTable
        Dim _dt As DataTable
        _dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetCaseTypeLookupList"))
        Return _dt
    End Function

    Public Function LoadCaseActions(casetype As String) As DataTable
        Dim _dt As DataTable
        _dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetCaseActionsForCaseType"),
            New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@CaseType", casetype)})
        Return _dt
    End Function


End Class
