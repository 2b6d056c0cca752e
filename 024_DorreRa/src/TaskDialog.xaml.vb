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
        msRecordID = If(sRecordID, String.Empty).Trim
        txtAction.Text = sActionCode & " - " & sActionDescription
        ChooseCode(cmbTimeFrame, "D")
        ChooseCode(cmbStatus, "0")
        If sMode = "Modify" Then
            Dim dt As DataTable = FetchRecord("FetchDependentAction", New OleDbParameter("@RecordID", msRecordID))
            txtDependentAction.Text = FirstRowText(dt, "DEPENDENTACTIONCODE")
            txtDependentDescription.Text = ActionDescription(txtDependentAction.Text)
            txtTimeFrameAmount.Text = FirstRowText(dt, "TIMEFRAMEAMOUNT")
            ChooseCode(cmbTimeFrame, FirstRowText(dt, "TIMEFRAME"))
            ChooseCode(cmbStatus, FirstRowText(dt, "STATUS"))
        End If
    End Sub

    Private Sub txtDependentAction_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtDependentAction.LostFocus
        txtDependentDescription.Text = ActionDescription(txtDependentAction.Text)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim nAmount As Integer
        txtDependentDescription.Text = ActionDescription(txtDependentAction.Text)
        If txtDependentDescription.Text = String.Empty Then
            Refuse(lblError, txtDependentAction, "InvalidActionCode")
        ElseIf Not Integer.TryParse(txtTimeFrameAmount.Text.Trim, nAmount) OrElse nAmount < 0 Then
            Refuse(lblError, txtTimeFrameAmount, "EnterTimeFrame")
        Else
            SaveAndClose(Me, "SaveDependentAction", New OleDbParameter("@RecordID", If(msMode = "Modify", msRecordID, "0")),
                New OleDbParameter("@ActionCode", msActionCode), New OleDbParameter("@DependentActionCode", txtDependentAction.Text.Trim),
                New OleDbParameter("@TimeFrame", ChosenCode(cmbTimeFrame)), New OleDbParameter("@TimeFramAmount", nAmount),
                New OleDbParameter("@Status", ChosenCode(cmbStatus)))
        End If
    End Sub

End Class
