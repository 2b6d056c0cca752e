Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' A dependent action of an action template: another action that falls due a time after it. Added or changed from the
''' action window's Task tab; read with FetchDependentAction and saved with SaveDependentAction (the parameters of the
''' case plan import's DependentActionInsert); DeleteDependentAction removes one.
''' </summary>
Partial Public Class TaskDialog
    Inherits Window

    Private ReadOnly msMode As String
    Private ReadOnly msActionCode As String
    Private ReadOnly msRecordID As String

    ''' <param name="sMode">"Add" or "Modify".</param>
    ''' <param name="sActionDescription">The action template's description, shown.</param>
    ''' <param name="sActionCode">The action template's code.</param>
    ''' <param name="sRecordID">The dependent action's record (empty when adding).</param>
    Public Sub New(ByVal sMode As String, ByVal sActionDescription As String, ByVal sActionCode As String, ByVal sRecordID As String)
        InitializeComponent()
        msMode = sMode
        msActionCode = sActionCode
        msRecordID = If(sRecordID, String.Empty).ToString.Trim
        txtAction.Text = sActionCode & " - " & sActionDescription
        ChooseCode(cmbTimeFrame, "D")
        ChooseCode(cmbStatus, "0")
        If sMode = "Modify" Then LoadTask()
    End Sub

    Private Sub LoadTask()
        Try
            Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchDependentAction"), {New OleDbParameter("@RecordID", msRecordID)})
            txtDependentAction.Text = FirstRowText(dt, "DEPENDENTACTIONCODE")
            txtDependentDescription.Text = ActionDescription(txtDependentAction.Text)
            txtTimeFrameAmount.Text = FirstRowText(dt, "TIMEFRAMEAMOUNT")
            ChooseCode(cmbTimeFrame, FirstRowText(dt, "TIMEFRAME"))
            ChooseCode(cmbStatus, FirstRowText(dt, "STATUS"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub txtDependentAction_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtDependentAction.LostFocus
        txtDependentDescription.Text = ActionDescription(txtDependentAction.Text)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim nAmount As Integer
        txtDependentDescription.Text = ActionDescription(txtDependentAction.Text)
        If txtDependentDescription.Text = String.Empty Then
            lblError.Text = ResCode.GetResourceString("InvalidActionCode")
            txtDependentAction.Focus()
            Exit Sub
        End If
        If Not Integer.TryParse(txtTimeFrameAmount.Text.Trim, nAmount) OrElse nAmount < 0 Then
            lblError.Text = ResCode.GetResourceString("EnterTimeFrame")
            txtTimeFrameAmount.Focus()
            Exit Sub
        End If
        Try
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveDependentAction"),
                {New OleDbParameter("@RecordID", If(msMode = "Modify", msRecordID, "0")), New OleDbParameter("@ActionCode", msActionCode),
                 New OleDbParameter("@DependentActionCode", txtDependentAction.Text.Trim), New OleDbParameter("@TimeFrame", ChosenCode(cmbTimeFrame)),
                 New OleDbParameter("@TimeFramAmount", nAmount), New OleDbParameter("@Status", ChosenCode(cmbStatus))}, True)
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

End Class
