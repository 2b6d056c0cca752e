Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' Adds a file type ("Add") or changes one ("Modify": its description and the path of its files)
''' for the file types window (FileTypeWindow). OK saves through AddUpdateFileType and closes with
''' DialogResult True; a new type whose code is already a file type is refused.
''' </summary>
Public Class FileTypeDialog
    Implements IDialog

    Private ReadOnly msStatus As String

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub New(ByVal sStatus As String)
        InitializeComponent()
        msStatus = sStatus
        ' The code is the type's key, so it stays as it is when the type is changed.
        txtType.IsReadOnly = (sStatus = "Modify")
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Dim lButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
        If String.IsNullOrWhiteSpace(txtType.Text) Then
            ShowMessage(Window.GetWindow(Me), GetResourceString("EnterCode"), Title, MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)
            Exit Sub
        End If
        Try
            If msStatus = "Add" Then
                Dim aCheck() As OleDbParameter = {New OleDbParameter("@mastername", "FileType"), New OleDbParameter("@code", txtType.Text.Trim)}
                If CStr(moKHD.ExecuteScalar(GetSQLStatement("MaintainCheckMaster"), aCheck, True)) = "True" Then
                    ShowMessage(Window.GetWindow(Me), GetResourceString("CodeAlreadyExists", "File Type"), Title, MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)
                    Exit Sub
                End If
            End If
            Dim aParams() As OleDbParameter = {New OleDbParameter("@Type", txtType.Text.Trim),
                                               New OleDbParameter("@Description", txtDescription.Text.Trim),
                                               New OleDbParameter("@FilePath", If(txtFilePath.Text, String.Empty).Trim)}
            moKHD.ExecuteNonQuery(GetSQLStatement("AddUpdateFileType"), aParams, True)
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
