Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' Adds a user-defined field (a category and the field's code) to a case plan, or changes one,
''' for the case plan set-up (CaseWorkflowSetupDialog). OK saves through
''' CaseWorkflowSetupUDFSave, with the field's old category and code when it is changed, and
''' closes with DialogResult True.
''' </summary>
Public Class UserDefinedFieldDialog
    Implements IDialog

    Private ReadOnly msCasePlan As String
    Private ReadOnly mbNew As Boolean
    Private ReadOnly msOldCode As String
    Private ReadOnly msOldFile As String
    Private ReadOnly msDescription As String

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <param name="sIsNew">"True" to add a field, "False" to change the field sCode of category sFile.</param>
    ''' <param name="sDescription">Shown under the dialog's title.</param>
    Public Sub New(ByVal sCasePlan As String, ByVal sIsNew As String, ByVal sCode As String, ByVal sFile As String, ByVal sWorkCode As String, ByVal sDescription As String)
        InitializeComponent()
        msCasePlan = If(String.IsNullOrEmpty(sWorkCode), sCasePlan, sWorkCode)
        mbNew = (sIsNew = "True")
        msOldCode = If(sCode, String.Empty).Trim
        msOldFile = If(sFile, String.Empty).Trim
        msDescription = sDescription
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Try
            Dim aParams() As OleDbParameter = {New OleDbParameter("@mastername", "UDFCategory"), New OleDbParameter("@retired", "N"), New OleDbParameter("@Code", "")}
            lkFile.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), aParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        lkFile.EditValue = msOldFile
        txtCode.Text = msOldCode
        oDlg.FormSubHeaderCaption.Text = msDescription
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        If lkFile.EditValue Is Nothing OrElse String.IsNullOrWhiteSpace(lkFile.EditValue.ToString) OrElse String.IsNullOrWhiteSpace(txtCode.Text) Then
            Dim lButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            ShowMessage(Window.GetWindow(Me), GetResourceString("EnterCode"), Title, MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)
            Exit Sub
        End If
        Try
            Dim aParams() As OleDbParameter = {New OleDbParameter("@UDFILE", lkFile.EditValue.ToString.Trim),
                                               New OleDbParameter("@UDUVCODE", txtCode.Text.Trim),
                                               New OleDbParameter("@UDWKCODE", msCasePlan),
                                               New OleDbParameter("@OLDUDFILE", If(mbNew, String.Empty, msOldFile)),
                                               New OleDbParameter("@OLDUDUVCODE", If(mbNew, String.Empty, msOldCode))}
            moKHD.ExecuteNonQuery(GetSQLStatement("CaseWorkflowSetupUDFSave"), aParams, True)
            Cancelled = False
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        DialogResult = False
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

End Class
