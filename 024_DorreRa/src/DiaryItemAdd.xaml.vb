' Manages the attachments of one diary action shown in a grid, where each row carries a track
' reference, file path, type and name. Delete, paste and double-click open act on the selected or
' focused row. Every change to stored attachments ends by rebinding the grid for _ActionID so the
' list matches storage. Paste depends on state shared through CACommon: a row copied or cut from a
' grid and a cut/copy flag, which a grid paste consumes and clears. A document processor is
' created on the first file open and reused. ValidateMandatoryField checks the item form in a
' fixed order of groups.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Grid
Imports KHNetworkSecurity
Imports KHSkins

Partial Public Class DiaryAttachmentWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' The action whose attachments are listed; used as the paste target and for every grid rebind.
    ''' </summary>
    Private _ActionID As Integer
    ''' <summary>
    ''' Created lazily on the first file opened by double-click and kept for the window's lifetime,
    ''' so its temp folder is created only once.
    ''' </summary>
    Private moDocumentProcessor As DocumentProcessor


    Private Sub bDeleteDocument_ItemClick(sender As Object, e As RoutedEventArgs) Handles bDeleteDocument.Click

        ' With nothing selected the confirmation dialog is never shown.
        If gvDiaryAttachment.SelectedItems.Count = 0 Then Exit Sub


        Dim Buttons As New List(Of String)

        Buttons.Add(KHSkin.GetResourceString("OkButton"))
        Buttons.Add(KHSkin.GetResourceString("CancelButton"))


        '-- Delete

        If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMessage"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, Buttons, Nothing, 1) = 1 Then

            ' Reached only when the dialog returns 1. The values come from the focused row, not
            ' from SelectedItems checked above.
            Dim TrackReference As Integer = gvDiaryAttachment.GetFocusedRowCellValue("TRACKREFERENCE")
            Dim sFilePath As String = gvDiaryAttachment.GetFocusedRowCellValue("FILEPATH").ToString

            DiaryItemAtt.DeleteAttachment(TrackReference, sFilePath, Window.GetWindow(Me))

            ' Rebinds so the deleted row leaves the grid.
            DiaryAttachmentgridbind(_ActionID)

        End If

    End Sub

    Private Sub bHistory_ItemClick(sender As Object, e As RoutedEventArgs) Handles bHistory.Click
        Try

            ' Uses the first selected row; with no selection the index throws, and the catch only
            ' logs the error.
            Dim r As DataRow = CType(gvDiaryAttachment.SelectedItems(0), DataRowView).Row
            Dim TrackRef As Integer = CInt(r.Item("TRACKREFERENCE"))
            HistoryDocument(TrackRef)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub bModifyDocument_ItemClick(sender As Object, e As RoutedEventArgs) Handles bModifyDocument.Click

        Dim TrackReference As Object = gvDiaryAttachment.GetFocusedRowCellValue("TRACKREFERENCE")

        ModifyDocument(CInt(TrackReference))

    End Sub

    Private Sub bpaste_ItemClick(sender As Object, e As RoutedEventArgs) Handles bpaste.Click

        Try

            BusyOrNot.SetBusy()

            ' Files on the clipboard from the shell take priority over a row copied from the grid,
            ' and any held grid row is discarded first.
            If System.Windows.Clipboard.GetDataObject() IsNot Nothing AndAlso System.Windows.Clipboard.GetDataObject().GetDataPresent(DataFormats.FileDrop) Then

                'COPY/CUT FROM EXPLORER

                CACommon.dtAttachment = Nothing
                ' The grid is rebound only when the paste reports success.
                If CACommon.DoPasteDocsToAction(System.Windows.Clipboard.GetDataObject(), _ActionID, "", Window.GetWindow(Me)) Then
                    DiaryAttachmentgridbind(_ActionID)
                End If

            Else

                'COPY/CUT FROM GRID

                If CACommon.dtAttachment IsNot Nothing Then

                    ' Saves a new attachment from the held row under the current matter and this
                    ' action; a positive ID means the save succeeded.
                    Dim ID As Integer = CACommon.SaveAttachment(CACommon.dtAttachment, Globals.oMainWindow.moCurrentMatter.MatterCode, _ActionID, Window.GetWindow(Me))

                    If ID > 0 Then

                        ' For a cut, the source attachment is deleted only after the copy was
                        ' saved, so a failed save (ID 0 or less) leaves the original in place.
                        If CACommon._CopyOrCut = "Cut" Then
                            Dim r As DataRow = CACommon.dtAttachment
                            Dim TrackReference As Integer = CInt(r.Item("TRACKREFERENCE").ToString.Trim)
                            Dim sFilePath As String = r.Item("FILEPATH").ToString.Trim

                            DiaryItemAtt.DeleteAttachment(TrackReference, sFilePath, Window.GetWindow(Me))

                        End If

                        DiaryAttachmentgridbind(_ActionID)

                        ' Opens the modify dialog for the newly saved attachment.
                        ModifyDocument(ID)

                    End If

                    ' The held row and flag are cleared whether or not the save succeeded, so a
                    ' failed paste needs a fresh copy or cut.
                    CACommon._CopyOrCut = ""
                    CACommon.dtAttachment = Nothing

                    ' Resets the cut and copy buttons to their default pack-resource images.
                    Dim uri1 As Uri = New Uri("pack://application:,,,/Images/Cut.png", UriKind.Absolute)
                    Dim bmp1 As BitmapImage = New BitmapImage(uri1)
                    bCutImage.Source = bmp1


                    Dim uri As Uri = New Uri("pack://application:,,,/Images/CopyIcon.png", UriKind.Absolute)
                    Dim bmp As BitmapImage = New BitmapImage(uri)
                    bCopyImage.Source = bmp

                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvDiaryAttachment_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gvDiaryAttachment.MouseDown

        ' Every attachment command except paste is enabled only while a row is selected when
        ' the mouse is pressed on the grid. Paste stays enabled so an empty list can receive items.
        If gvDiaryAttachment.SelectedItems.Count = 0 Then
            bcopy.IsEnabled = False
            bCut.IsEnabled = False
            bpaste.IsEnabled = True

            bHistory.IsEnabled = False
            bModifyDocument.IsEnabled = False
            bDeleteDocument.IsEnabled = False

        Else
            bcopy.IsEnabled = True
            bCut.IsEnabled = True
            bpaste.IsEnabled = True

            bHistory.IsEnabled = True
            bModifyDocument.IsEnabled = True
            bDeleteDocument.IsEnabled = True

        End If

    End Sub

    Private Sub AttachmentView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles AttachmentView.RowDoubleClick

        Dim tvhi As TableViewHitInfo = Nothing

        ' Only left-button double-clicks open anything.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            Try
                tvhi = TryCast(e.HitInfo, TableViewHitInfo)

            Catch
            End Try
            ' Opening proceeds only when the hit info is a table view hit.
            If tvhi IsNot Nothing Then

                Try

                    ' CStr and CInt throw on DBNull values here; the catch logs such rows instead
                    ' of opening them.
                    Dim filepath As String = CStr(TryCast(gvDiaryAttachment.SelectedItem, DataRowView).Row.Item("FILEPATH"))
                    Dim TrackReference As Integer = CInt(TryCast(gvDiaryAttachment.SelectedItem, DataRowView).Row.Item("TrackReference"))


                    If String.IsNullOrEmpty(filepath) = False Then

                        ' Rows of type "FOL" are folders: they open in the shell when the
                        ' directory exists, or show an error, and either way exit before the file
                        ' handling below.
                        If TryCast(gvDiaryAttachment.SelectedItem, DataRowView).Row("TYPE") = "FOL" Then

                            Dim sFolPath As Object = TryCast(gvDiaryAttachment.SelectedItem, DataRowView).Row("FILEPATH")

                            If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sFolPath) = True Then
                                Process.Start(sFolPath)
                            Else
                                Dim Buttons As New List(Of String)

                                Buttons.Add(KHSkin.GetResourceString("OkButton"))

                                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FolderNotExists", {CStr(sFolPath)}), ResCode.GetResourceString("HeaderError"), MessageDialog.IconType.Critical, Buttons, Nothing, 1)
                            End If
                            Exit Sub
                        End If

                        Dim sName As String = filepath

                        ' Existence is checked with the row's track reference and the trimmed
                        ' path; a missing file shows the same error as an empty path.
                        If KHNetworkSecurity.NetworkSecurity.FileExists(TrackReference, 0, sName.Trim) Then


                            'If document is not found then do not let it open

                            Dim oDocItemList As New List(Of NSDocItem)

                            ' The processor takes a list, so the single row is wrapped as a
                            ' one-item list.
                            Dim d As New NSDocItem

                            With TryCast(gvDiaryAttachment.SelectedItem, DataRowView).Row

                                d.IMDocID = CStr(.Item("IMDocID"))
                                d.FilePath = CStr(.Item("FILEPATH"))
                                d.Type = .Item("TYPE").ToString.Trim
                                d.DocumentName = CStr(.Item("NAME"))
                                d.TrackReference = CInt(.Item("TRACKREFERENCE"))

                            End With

                            oDocItemList.Add(d)

                            If moDocumentProcessor Is Nothing Then
                                moDocumentProcessor = New DocumentProcessor
                                moDocumentProcessor.OwnerWindow = Me
                                moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                            End If

                            ' Matter and document list are reassigned on every open, so a reused
                            ' processor always works on the current matter and row.
                            With moDocumentProcessor
                                .MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                                .Documents = oDocItemList
                                .DocumentOpen()
                            End With

                        Else

                            Dim Buttons As New List(Of String)

                            Buttons.Add(KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, Buttons, Nothing, 1)

                        End If
                    Else

                        Dim Buttons As New List(Of String)

                        Buttons.Add(KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, Buttons, Nothing, 1)

                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True only when every check passes. On a failure it sets lblError, selects the owning
    ''' tab and focuses the control.
    ''' </summary>
    Private Function ValidateMandatoryField() As Boolean
        Dim IsValidate As Boolean = True

        ' Item code availability is checked only while the box is enabled. Once it is available
        ' and non-empty the box is disabled, so later calls skip the check.
        If txtItemCode.IsEnabled Then
            If Not CheckItemCodeAvailbility() Then
                IsValidate = False
            ElseIf Not String.IsNullOrEmpty(txtItemCode.Text) Then
                txtItemCode.IsEnabled = False
            End If
        End If

        If IsValidate Then
            ' An empty code re-enables the box so it can be typed in.
            If txtItemCode.Text.Trim = "" Then
                IsValidate = False
                lblError.Text = ResCode.GetResourceString("EnterItemCode")
                txtItemCode.IsEnabled = True
                tbManageFilesGeneral.IsSelected = True
                txtItemCode.Focus()
            ElseIf lkItemType.EditValue Is Nothing Then
                IsValidate = False
                lblError.Text = ResCode.GetResourceString("SelectItemType")
                tbManageFilesGeneral.IsSelected = True
                lkItemType.Focus()
            ElseIf txtDescription.Text.Trim = "" Then
                IsValidate = False
                lblError.Text = ResCode.GetResourceString("EnterDescription")
                tbManageFilesGeneral.IsSelected = True
                txtDescription.Focus()
            End If
        End If

        If IsValidate Then
            ' Close date and close file number are required only when the file-closed option is
            ' checked.
            If rbIsFileClose.IsChecked Then
                If Not txtCloseDate.EditValue.HasValue Then
                    IsValidate = False
                    lblError.Text = ResCode.GetResourceString("EnterCloseFileDate")
                    tbManageFilesGeneral.IsSelected = True
                    txtCloseDate.Focus()
                ElseIf txtCloseFileNo.Text.Trim = "" Then
                    IsValidate = False
                    lblError.Text = ResCode.GetResourceString("EnterCloseFileNumber")
                    tbManageFilesGeneral.IsSelected = True
                    txtCloseFileNo.Focus()
                End If
            End If
        End If

        If IsValidate Then
            ' Fee earner and deeds date are checked independently. If both are missing, the deeds
            ' message and tab win because they are set last.
            If chkAccountable.IsChecked Then
                If lkFeeEarner.EditValue = Nothing Then
                    IsValidate = False
                    lblError.Text = ResCode.GetResourceString("SelectFeeEarner", {KHCommonControls.SharedProc.FeeEarnerLabel})
                    tbManageFilesGeneral.IsSelected = True
                    lkFeeEarner.Focus()
                End If

                If Not txtDeedsDate.EditValue.HasValue Then
                    IsValidate = False
                    lblError.Text = ResCode.GetResourceString("DeedDateRequired")
                    tbManageFiledeeds.IsSelected = True
                    txtDeedsDate.Focus()
                End If
            End If
        End If

        ' The error text is cleared only on success, so a failed run leaves its message visible.
        If IsValidate Then
            lblError.Text = String.Empty
        End If

        Return IsValidate
    End Function

End Class
