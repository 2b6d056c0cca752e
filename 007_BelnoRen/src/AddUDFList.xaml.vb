' Dialog for adding or changing an entry in a UDF list. The constructor stores a status and field
' name, and AfterLoad copies the name into its text box. OK sends the field name, the caller-set
' OldCode, the description, the status and the new code to one SQL statement. A scalar reply of
' "True" sets DialogResult and hides the window; any other reply is shown as a warning and the
' dialog stays open.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports KHSkins
Imports System.Data.OleDb

Public Class ValidationItemDialog
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Private WithEvents m_oME As Window

    Private _Status As String
    Private _FieldValue As String
    Public OldCode As String

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' Runs after the constructor has stored the name, so the text box exists by the time it is
        ' filled.
        txtFieldName.Text = _FieldValue
    End Sub

    Sub New(status As String, Fieldname As String)

        _Status = status
        _FieldValue = Fieldname
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnOk_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOk.Click
        Dim arButtons As Generic.List(Of String)

        ' A code is required. Whitespace-only text does not pass this check.
        If String.IsNullOrWhiteSpace(txtCode.Text) Then
            arButtons = New Generic.List(Of String)
            arButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(m_oME, ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, arButtons, Nothing, 1)
            Return
        End If

        'Insert values into the UDF list
        Dim sRes As String
        ' OleDb binds parameters by position, so this order must match the placeholders of the
        ' InserUDFList statement. An empty description becomes DBNull, but a blank-only one is
        ' trimmed to an empty string.
        Dim arParams() As OleDbParameter = {New OleDbParameter("@FIELDNAME", txtFieldName.Text.Trim), New OleDbParameter("@CODE", OldCode), New OleDbParameter("@DESCRIPTION", If(Not String.IsNullOrEmpty(txtDescription.Text), txtDescription.Text.Trim, CObj(DBNull.Value))), New OleDbParameter("@Status", _Status), New OleDbParameter("@NewCode", If(Not String.IsNullOrEmpty(txtCode.Text), txtCode.Text.Trim, CObj(DBNull.Value)))}
        sRes = CType(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("InserUDFList"), arParams, True), String)
        ' Any reply other than exactly "True", including no reply, is shown to the user as the
        ' error text.
        If sRes <> "True" Then
            arButtons = New Generic.List(Of String)
            arButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(m_oME, sRes, ResCode.GetResourceString("DocumentAssists"), MessageDialog.IconType.Warning, arButtons, Nothing, 1)

            Return
        End If

        DialogResult = True
        Hide()
    End Sub

    Private Sub btnExit_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnExit.Click
        Close()
    End Sub
End Class
