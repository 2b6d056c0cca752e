' Modal dialog that adds or changes one document paragraph. The constructor picks the mode: a
' nonzero key prefills the boxes and sets the window title. OK checks that the category and the
' text are not blank. It then sends the key, category, text and optional title to the
' "ImportDocumentParagraph" statement and closes with DialogResult True. Cancel and Escape close
' without saving, and the IDialog members here do nothing.
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports System.Windows.Input

Public Class DocumentParagraphDialog : Implements IDialog

    Dim _keyfield As Integer = 0
    Public Sub New(Optional ByVal pKeyfield As Integer = 0, _
                   Optional ByVal pCatagory As String = "", _
                   Optional ByVal pTextvalue As String = "", _
                   Optional ByVal pTitle As String = "")

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If pKeyfield <> 0 Then
            ' Only a nonzero key copies the other arguments into the boxes, so with key 0 any
            ' category, text or title passed in is ignored.
            _keyfield = pKeyfield
            txt_Category.Text = pCatagory
            txt_TextValue.Text = pTextvalue
            txt_Title.Text = pTitle
            Me.Title = "Change Document Paragraph"
        Else
            Me.Title = "Add Document Paragraph"
        End If

    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad


    End Sub

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btn_ok_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_ok.Click
        Try
            ' A category of only whitespace counts as empty. A warning with a single OK button is
            ' shown, focus returns to the box and nothing is saved.
            If txt_Category.Text.Trim() = "" Then
                Dim oButtons As List(Of String)

                oButtons = New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Me, "Please enter the category.", "Document paragraph", MessageDialog.IconType.Warning, oButtons, Nothing, 1)


                txt_Category.Focus()

                Exit Sub
            End If

            ' The same blank check applies to the paragraph text, which is tested after the
            ' category so only one warning appears at a time.
            If txt_TextValue.Text.Trim() = "" Then
                Dim oButtons As List(Of String)

                oButtons = New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Me, "Please enter the paragraph text.", "Document paragraph", MessageDialog.IconType.Warning, oButtons, Nothing, 1)

                txt_TextValue.Focus()

                Exit Sub
            End If

            ' OleDb binds parameters by position, so the order of this array must match the
            ' placeholders in the stored statement.
            Dim loParam0 As New OleDb.OleDbParameter("@KEYFIELD", OleDb.OleDbType.Integer)
            loParam0.Value = _keyfield
            ' The category is trimmed and sized 20, while the text is sent untrimmed with size -1.
            Dim loParam1 As New OleDb.OleDbParameter("@CATEGORY", OleDb.OleDbType.VarChar, 20)
            loParam1.Value = txt_Category.Text.Trim
            Dim loParam2 As New OleDb.OleDbParameter("@TEXTVALUE", OleDb.OleDbType.VarChar, -1)
            loParam2.Value = txt_TextValue.Text
            Dim loParam3 As New OleDb.OleDbParameter("@Title", OleDb.OleDbType.VarChar, 100)

            ' A blank or whitespace-only title is stored as DBNull rather than an empty string;
            ' any other title is trimmed first.
            loParam3.Value = DBNull.Value

            If String.IsNullOrEmpty(txt_Title.Text.Trim()) = False Then
                loParam3.Value = txt_Title.Text.Trim()
            End If

            Dim loParams() As OleDb.OleDbParameter = {loParam0, loParam1, loParam2, loParam3}

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ImportDocumentParagraph"), loParams, True)

            ' DialogResult is set only after the statement runs. If an exception occurs it is
            ' logged and the dialog stays open, with no message shown to the user.
            DialogResult = True
            Me.Close()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_cancel.Click

        DialogResult = False
        Me.Close()
    End Sub

    Private Sub MaintainAddDocumentParagraph_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the window without setting DialogResult here.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
