Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' A follow-up of an action template: the next action, the decision that leads to it, whether it is optional and when
''' it falls due. Added or changed from the action window's Follow Up Action tab; read with FetchFollowupAction and
''' saved with SaveFollowupAction (the case plan import's ImportFollowupActions fields, with the next action it
''' replaces); DelteFollowupActions removes one.
''' </summary>
Partial Public Class FollowUpAction
    Inherits Window

    Private ReadOnly msActionCode As String
    Private ReadOnly msOldNextAction As String

    ''' <param name="sMode">"Add" or "Modify".</param>
    ''' <param name="sActionCode">The action template's code.</param>
    ''' <param name="sActionDescription">Its description, shown.</param>
    ''' <param name="sNextAction">The next action to change (empty when adding).</param>
    Public Sub New(ByVal sMode As String, ByVal sActionCode As String, ByVal sActionDescription As String, ByVal sNextAction As String)
        InitializeComponent()
        msActionCode = sActionCode
        msOldNextAction = If(sNextAction, String.Empty).Trim
        txtAction.Text = sActionCode & " - " & sActionDescription
        ChooseCode(cmbWhenType, "D")
        If sMode = "Modify" Then
            Dim dt As DataTable = FetchRecord("FetchFollowupAction", New OleDbParameter("@Action", msActionCode), New OleDbParameter("@NextAction", msOldNextAction))
            txtNextAction.Text = msOldNextAction
            txtNextDescription.Text = ActionDescription(msOldNextAction)
            txtDecision.Text = FirstRowText(dt, "DECISION")
            chkOptional.IsChecked = (FirstRowText(dt, "OPTIONAL") = "Y")
            txtWhen.Text = FirstRowText(dt, "WHEN")
            ChooseCode(cmbWhenType, FirstRowText(dt, "WHENTYPE"))
        End If
    End Sub

    Private Sub txtNextAction_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtNextAction.LostFocus
        txtNextDescription.Text = ActionDescription(txtNextAction.Text)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim nWhen As Integer
        txtNextDescription.Text = ActionDescription(txtNextAction.Text)
        If txtNextDescription.Text = String.Empty Then
            Refuse(lblError, txtNextAction, "InvalidActionCode")
        ElseIf txtWhen.Text.Trim <> String.Empty AndAlso Not Integer.TryParse(txtWhen.Text.Trim, nWhen) Then
            Refuse(lblError, txtWhen, "EnterTimeFrame")
        Else
            SaveAndClose(Me, "SaveFollowupAction", New OleDbParameter("@Action", msActionCode), New OleDbParameter("@OldNextAction", msOldNextAction),
                New OleDbParameter("@NextAction", txtNextAction.Text.Trim), New OleDbParameter("@Decision", txtDecision.Text.Trim),
                New OleDbParameter("@Optional", If(chkOptional.IsChecked = True, "Y", "N")), New OleDbParameter("@WhenType", ChosenCode(cmbWhenType)),
                New OleDbParameter("@When", nWhen))
        End If
    End Sub

End Class
