' Deletes one diary attachment from storage and from the database, along two paths chosen by
' Globals.UseAzureBlobStorage. For file storage, the method stops with a message if the file is in
' use. It then clears sharing entries and runs the AADeleteAttachments statement, and only after
' that removes the file. For blob storage, the statement runs only once the blob is known to be
' absent, either after the delete or because it was never there. If the in-use check or the share
' removal stops the call, it ends with a message before any record or file is changed.
Imports KHNetworkSecurity
Imports KHSkins

Public Class DiaryItemAtt

    Public Property MatterUniqueID As Integer
    Public Property TrackReference As Integer
    Public Property FilePath As String


    Public Shared Sub DeleteAttachment(ByVal nTrackReference As Integer,
                                       ByVal file_path As String,
                                       ByVal o_ME As System.Windows.Window)

        'If we have no owner, default to the main window
        If o_ME Is Nothing Then
            o_ME = Globals.oMainWindow
        End If

        'ok log this
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)

        ' Records whether the file was found at the start. The later choice between deleting the
        ' file and only cleaning up records uses this value, not a fresh check.
        Dim bFileActuallyExists As Boolean = False

        If NetworkSecurity.FileExists(nTrackReference, 0, file_path) Then
            bFileActuallyExists = True
            If Not Globals.UseAzureBlobStorage Then
                ' A file that is held open and marked read-only has its read-only bit cleared
                ' first, and any error from that is ignored. Only the repeated in-use test below
                ' can stop the delete.
                If NetworkSecurity.FileIsInUse(file_path) AndAlso (NetworkSecurity.FileGetAttributes(file_path) And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                    'try to make it normal
                    Try
                        NetworkSecurity.FileSetAttributes(file_path, System.IO.FileAttributes.Normal)
                    Catch
                    End Try
                End If
                ' If the attachment is still in use, the whole operation stops after the message,
                ' before shares or records are touched.
                If NetworkSecurity.FileIsInUse(file_path) Then
                    Dim oOpt As New System.Collections.Generic.List(Of String)
                    oOpt.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(o_ME, ResCode.GetResourceString("FileDelete", file_path), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Exclamation, oOpt, Nothing, 1)
                    Exit Sub
                End If
            End If
        End If

        'Try getting any write shares on the file
        If Not FileSharingGlobals.DeleteDiaryAttachmentShares(nTrackReference) Then
            'something bad happened
            Dim oOpt As New System.Collections.Generic.List(Of String)
            oOpt.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(System.Windows.Window.GetWindow(o_ME), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, oOpt, Nothing, 1)
            Exit Sub
        End If

        'Set the record flag as deleted - don't do actual physical delete here...
        Dim oParam As New OleDb.OleDbParameter("TRACKREFERENCE", OleDb.OleDbType.Integer)
        oParam.Value = nTrackReference
        Dim aParams() As System.Data.OleDb.OleDbParameter = {oParam}
        ' On file storage, the record is changed before the physical delete, whatever the delete's
        ' outcome. On blob storage, this step waits until the blob is known to be gone.
        If Not Globals.UseAzureBlobStorage Then
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("AADeleteAttachments"), aParams, True)
        End If

        'Now actually delete the file
        If bFileActuallyExists Then
            If Not Globals.UseAzureBlobStorage Then

                'Make it deletable:
                Try
                    NetworkSecurity.FileSetAttributes(file_path, IO.FileAttributes.Normal)
                Catch
                End Try

            End If

            ' Errors from the hard delete are swallowed. On blob storage, the existence check that
            ' follows decides whether the records are removed.
            Try
                'Delete it permanently
                NetworkSecurity.DeleteFileHard(nTrackReference, 0, file_path)
            Catch
            End Try

            If Globals.UseAzureBlobStorage Then

                If Not NetworkSecurity.FileExists(nTrackReference, 0, file_path) Then

                    'delete the AzureAttachment records also if the blob was deleted
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("AADeleteAttachments"), aParams, True)

                End If

            End If
        Else
            If Globals.UseAzureBlobStorage Then
                'if the blob wasn't there, again delete the record
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("AADeleteAttachments"), aParams, True)
            End If

        End If

    End Sub

End Class
