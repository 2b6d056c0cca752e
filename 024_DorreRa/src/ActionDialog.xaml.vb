Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' One command of an action template (its order, command and parameters), added or changed from the action window's
''' Commands tab. Read with FetchActionCommand and saved with SaveActionCommand; DeleteCommands removes one.
''' </summary>
Partial Public Class ActionDialog
    Inherits Window

    Private ReadOnly msMode As String
    Private ReadOnly msActionCode As String
    Private ReadOnly mnOrder As Integer

    ''' <param name="sMode">"Add" or "Modify".</param>
    ''' <param name="sActionCode">The action template's code.</param>
    ''' <param name="nOrder">The order of the command to change (0 when adding).</param>
    Public Sub New(ByVal sMode As String, ByVal sActionCode As String, ByVal nOrder As Integer)
        InitializeComponent()
        msMode = sMode
        msActionCode = sActionCode
        mnOrder = nOrder
        Title = sActionCode & " - " & If(sMode = "Modify", "Change Command", "Add Command")
        If sMode = "Modify" Then
            Dim dt As DataTable = FetchRecord("FetchActionCommand", New OleDbParameter("@ActionCode", msActionCode), New OleDbParameter("@Order", mnOrder))
            txtOrder.Text = mnOrder.ToString
            txtCommand.Text = FirstRowText(dt, "COMMAND")
            txtParameters.Text = FirstRowText(dt, "PARAMETERS")
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim nOrder As Integer
        If Not Integer.TryParse(txtOrder.Text.Trim, nOrder) OrElse nOrder < 0 Then
            Refuse(lblError, txtOrder, "EnterOrder")
        ElseIf txtCommand.Text.Trim = String.Empty Then
            Refuse(lblError, txtCommand, "EnterCommand")
        Else
            SaveAndClose(Me, "SaveActionCommand", New OleDbParameter("@Mode", msMode), New OleDbParameter("@ActionCode", msActionCode),
                New OleDbParameter("@OldOrder", mnOrder), New OleDbParameter("@Order", nOrder), New OleDbParameter("@Command", txtCommand.Text.Trim),
                New OleDbParameter("@Parameters", txtParameters.Text.Trim))
        End If
    End Sub

End Class
