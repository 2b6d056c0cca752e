Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' A precedent document associated with an action template (generated when the action is taken). Added or changed from
''' the action window's Associated tab; read with FetchActionDocument and saved with SaveActionDocument (the case plan
''' import's ImportActionDocuments fields, with the document it replaces); DeleteAssociateAction removes one.
''' </summary>
Partial Public Class AssociatedDocumentDialog
    Inherits Window

    Private ReadOnly msMode As String
    Private ReadOnly msActionCode As String
    Private ReadOnly msOldDocument As String

    ''' <param name="sMode">"Add" or "Modify".</param>
    ''' <param name="sActionCode">The action template's code.</param>
    ''' <param name="sDocument">The document to change (empty when adding).</param>
    Public Sub New(ByVal sMode As String, ByVal sActionCode As String, ByVal sDocument As String)
        InitializeComponent()
        msMode = sMode
        msActionCode = sActionCode
        msOldDocument = If(sDocument, String.Empty).Trim
        Title = sActionCode & " - " & If(sMode = "Modify", "Change Associated Document", "Add Associated Document")
        If sMode = "Modify" Then
            Dim dt As DataTable = FetchRecord("FetchActionDocument", New OleDbParameter("@ActionCode", msActionCode), New OleDbParameter("@Document", msOldDocument))
            txtCode.Text = If(FirstRowText(dt, "CODE") = String.Empty, msOldDocument, FirstRowText(dt, "CODE"))
            txtName.Text = FirstRowText(dt, "NAME")
            txtFilePath.Text = FirstRowText(dt, "FILEPATH")
            txtDocClass.Text = FirstRowText(dt, "DOCCLASS")
            txtType.Text = FirstRowText(dt, "TYPE")
            chkOptional.IsChecked = (FirstRowText(dt, "OPTIONAL") = "Y")
            chkStore.IsChecked = (FirstRowText(dt, "STORE") = "Y")
            chkOverWrite.IsChecked = (FirstRowText(dt, "OVERWRITE") = "Y")
        End If
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
        Dim oDialog As New Microsoft.Win32.OpenFileDialog With {.Title = ResCode.GetResourceString("OpenFile"), .Filter = "All files (*.*)|*.*"}
        If oDialog.ShowDialog(Me) = True Then
            txtFilePath.Text = oDialog.FileName
            If txtName.Text.Trim = String.Empty Then txtName.Text = IO.Path.GetFileNameWithoutExtension(oDialog.FileName)
            If txtType.Text.Trim = String.Empty Then txtType.Text = IO.Path.GetExtension(oDialog.FileName).TrimStart("."c).ToUpperInvariant
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If txtCode.Text.Trim = String.Empty Then
            Refuse(lblError, txtCode, "EnterCode")
        ElseIf txtFilePath.Text.Trim = String.Empty Then
            Refuse(lblError, txtFilePath, "SelectFile")
        Else
            SaveAndClose(Me, "SaveActionDocument", New OleDbParameter("@Mode", msMode), New OleDbParameter("@ActionCode", msActionCode),
                New OleDbParameter("@OldDocument", msOldDocument), New OleDbParameter("@Code", txtCode.Text.Trim), New OleDbParameter("@Name", txtName.Text.Trim),
                New OleDbParameter("@FilePath", txtFilePath.Text.Trim), New OleDbParameter("@Type", txtType.Text.Trim), New OleDbParameter("@Docclass", txtDocClass.Text.Trim),
                New OleDbParameter("@STORE", If(chkStore.IsChecked = True, "Y", "N")), New OleDbParameter("@OverWrite", If(chkOverWrite.IsChecked = True, "Y", "N")),
                New OleDbParameter("@OPTIONAL", If(chkOptional.IsChecked = True, "Y", "N")))
        End If
    End Sub

End Class
