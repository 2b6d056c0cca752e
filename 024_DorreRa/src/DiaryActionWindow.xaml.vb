' Event handlers for a diary action dialog: they gate delegation changes, delete delegations,
' paste and open attachments, open precedent files and keep the action date and due date
' consistent. Most handlers read shared window state such as actionid, the dtDiaryDelegations
' table, the DiaryDate and DueDate fields and the ClickState flag. Database work goes through
' DBCode.moKHD with SQL looked up by key from ResCode. User messages go through ShowMessage, which
' returns the 1-based index of the chosen button. Pasting reads and then clears the shared
' CACommon clipboard state that copy and cut actions fill.
Imports KHSkins
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports System.Windows.Controls
Imports System.Data.OleDb
Imports KHNetworkSecurity
Imports System.Windows.Media.Imaging
Imports System.ServiceModel
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports System.Windows.Input
Imports DevExpress.Xpf.Scheduler.UI
Imports KHFileShare
Imports KHPreviewControl
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid.Printing
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Editors.ExpressionEditor
Imports KHAzureAuthentication
Imports DevExpress.Xpf.Editors


Partial Public Class DiaryActionWindow
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Decides whether the add-action button is usable for the chosen fee handler, and copies that
    ''' handler's team into the team picker.
    ''' </summary>
    Private Sub lkFeeHandler_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkFeeHandler.SelectedIndexChanged
        ' Each delegation row overwrites IsEnabled, so the last row in the table decides the
        ' result; with no rows the button keeps its previous state.
        For Each DR As System.Data.DataRow In dtDiaryDelegations.Rows
            ' A "Released" delegation disables adding regardless of handler or matter state.
            If DR("DELTYPE").ToString.Trim = "Released" Then
                bAddAction.IsEnabled = False
            ElseIf lkFeeHandler.EditValue <> CurrentUser.msCurrentHandler Then
                bAddAction.IsEnabled = False
            Else
                ' The selected handler is the current user, so adding depends only on whether the
                ' current matter is closed.
                bAddAction.IsEnabled = Not oMainWindow.moCurrentMatter.Closed
            End If
        Next

        If lkFeeHandler.SelectedItems.Count <> 0 Then
            ' The team is copied only when the handler's TEAM value is non-empty, so an existing
            ' team choice is not blanked.
            If Not lkFeeHandler.SelectedItems(0)("TEAM") = "" Then
                lkTeam.EditValue = lkFeeHandler.SelectedItems(0)("TEAM")
            End If
        End If

    End Sub

    'Delete the Delegation
    Private Sub bDelete_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bDelete.ItemClick
        ' One button list is reused by every message below; each path adds its buttons once and
        ' then exits, so the lists never mix.
        Dim btn As New List(Of String)
        Try

            ' Delegations of type "Created" can never be deleted, whoever the user is.
            If gvAction.GetFocusedRowCellValue("DELTYPE").ToString.Trim = "Created" Then
                btn.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotDelete"), "Cannot Delete", MessageDialog.IconType.Warning, btn, Nothing, 1)
                Exit Sub
            End If

            ' Finds the handler who owns the delegation chain: the HANDLER of the last row whose
            ' OWNER is "Y".
            Dim sTakeHandler As String
            sTakeHandler = String.Empty
            If dtDiaryDelegations.Rows.Count > 0 Then
                For Each oDR As DataRow In dtDiaryDelegations.Rows
                    If Not String.IsNullOrEmpty(oDR("OWNER").ToString()) AndAlso oDR("OWNER") = "Y" Then
                        sTakeHandler = oDR("HANDLER").ToString().Trim()
                    End If
                Next
            End If

            ' With no owner row the method returns without any message or delete.
            If String.IsNullOrEmpty(sTakeHandler) Then Return

            ' Only the owning handler may delete; anyone else gets an information message.
            If sTakeHandler <> CurrentUser.msCurrentHandler Then
                btn.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DeleteDelegationAfterTake"), ResCode.GetResourceString("CannotDelete"), MessageDialog.IconType.Information, btn, Nothing, 1)
                Exit Sub
            End If

            btn.Add(KHSkin.GetResourceString("OkButton"))
            btn.Add(KHSkin.GetResourceString("CancelButton"))
            Dim mess As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMessage"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, btn, Nothing, 1)

            ' 1 is the first button, OK; Cancel (2) leaves everything untouched.
            If mess = 1 Then
                ' A released delegation first runs DiaryDelegationInsert, before its row is
                ' deleted.
                If gvAction.GetFocusedRowCellValue("DELTYPE").ToString.Trim = "Released" Then
                    DiaryDelegationInsert()
                End If

                ' OleDb binds parameters by position, so the order ASSIGNNO, CODE, ACTIONID must
                ' match the placeholders in the CCDeleteDiaryDelegations statement.
                Dim spar2(2) As OleDbParameter
                spar2(0) = New OleDbParameter("@ASSIGNNO", gvAction.GetFocusedRowCellValue("ASSIGNNO"))
                spar2(1) = New OleDbParameter("@CODE", lkFeeHandler.EditValue)
                spar2(2) = New OleDbParameter("@ACTIONID", actionid)
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CCDeleteDiaryDelegations"), spar2, True)

                ' Runs only after the delete, so it works on the delegations as they stand after
                ' the change.
                DiaryDelegations(actionid, 2, 0)
            End If

        Catch ex As Exception
            ' Any failure, such as a missing DELTYPE cell when no row is focused, is logged and
            ' the window stays open.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the selected status into the label from the item's second column (index 1), and
    ''' blanks the label when the selection is cleared.
    ''' </summary>
    Private Sub lkActionStatus_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkActionStatus.SelectedIndexChanged
        If lkActionStatus.SelectedItem Is Nothing Then
            lblActionStatus.Text = ""
        Else
            lblActionStatus.Text = lkActionStatus.SelectedItem(1)
        End If
    End Sub

    ''' <summary>
    ''' Pastes into this action either files from the system clipboard or attachments that were
    ''' copied or cut within the application.
    ''' </summary>
    Private Sub bpaste_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bpaste.ItemClick
        Try
            BusyOrNot.SetBusy()

            ' Only a single click performs the paste; other click states just let queued
            ' dispatcher work run.
            If ClickState = ClickStateEnum.SingleClick Then

                If Clipboard.GetDataObject IsNot Nothing Then
                    ' Files dropped on the clipboard take priority: any pending in-app copy or cut
                    ' is discarded before the files are attached, and the grid is rebound only
                    ' when the paste succeeds.
                    If Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop) Then

                        CACommon.dtCaseAttchment = Nothing

                        If CACommon.DoPasteDocsToAction(Clipboard.GetDataObject, actionid, txtSubject.Text.Trim, Window.GetWindow(Me)) Then
                            DiaryAttachmentgridbind(actionid)
                        End If

                        ' This early exit skips the ClickState reset at the end of the method.
                        Exit Sub
                    End If
                End If


                ' In-app clipboard path: each copied attachment row is saved against this action
                ' under the case code.
                If Not CACommon.dtCaseAttchment Is Nothing Then

                    For Each row In CACommon.dtCaseAttchment.Rows
                        nextTrackReferenceNo = CACommon.SaveAttachment(row, txtCase.Text.Trim, actionid, Window.GetWindow(Me))
                        ' A positive return is the new track reference of the saved copy; zero or
                        ' less skips the rest of the processing for that row.
                        If nextTrackReferenceNo > 0 Then

                            ' For a cut, the source attachment is deleted only after its copy has
                            ' been saved, so a failed save never loses the original.
                            If CACommon._CopyOrCut = "Cut" Then
                                Dim strTrackReference As Integer = CInt(row("TRACKREFERENCE").ToString().Trim())
                                Dim strOldLocation As String = row("FILEPATH").ToString().Trim()

                                DiaryItemAtt.DeleteAttachment(strTrackReference, strOldLocation, Window.GetWindow(Me))
                            End If

                            ' The grid is rebound after every saved row so that dtAttchment
                            ' contains the new row before it is looked up below.
                            DiaryAttachmentgridbind(actionid)

                            For Each drw As System.Data.DataRow In dtAttchment.Rows
                                ' ModifyDocument runs for the newly saved attachment only, matched
                                ' by its track reference.
                                If drw("TRACKREFERENCE") = nextTrackReferenceNo Then
                                    ModifyDocument(nextTrackReferenceNo)
                                End If
                            Next

                        End If
                    Next

                    ' Clearing the clipboard state makes a second paste do nothing until something
                    ' is copied or cut again.
                    CACommon._CopyOrCut = ""
                    CACommon.dtCaseAttchment = Nothing

                    ' Puts the cut and copy buttons back to their normal images from the
                    ' application's packed resources.
                    Dim imageUri As New Uri("pack://application:,,,/Images/Cut.png", UriKind.Absolute)
                    Dim desaturatedImage As New BitmapImage(imageUri)
                    bCut.Glyph = desaturatedImage

                    Dim imageUri1 As New Uri("pack://application:,,,/Images/CopyIcon.png", UriKind.Absolute)
                    Dim desaturatedImage1 As New BitmapImage(imageUri1)
                    bcopy.Glyph = desaturatedImage1

                End If


            Else
                If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                    ' A synchronous Invoke at Background priority blocks until all higher-priority
                    ' queued work has run; the lambda's return value is ignored.
                    Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Function() 7))
                End If
            End If

            ' Re-arms single-click handling for the next click.
            ClickState = ClickStateEnum.SingleClick

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens every precedent document linked to this diary action and starts DocAssist once if any
    ''' Word file opened.
    ''' </summary>
    Private Sub bPrecedent_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bPrecedent.ItemClick
        Dim dt As DataTable
        Try
            If ClickState = ClickStateEnum.SingleClick Then
                Dim par(0) As OleDbParameter
                par(0) = New OleDbParameter("@DIARYID", actionid)
                ' Loads the precedent rows for the action; a Nothing result and an empty table
                ' both lead to the same "precedent file not found" message.
                dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchPrecedent"), par)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Dim bWordDocOpened As Boolean = False
                        Dim oCodes As New List(Of String)
                        For Each row As DataRow In dt.Rows

                            ' Each precedent CODE is opened at most once, even if several rows
                            ' share it.
                            If Not oCodes.Contains(CStr(row("CODE"))) Then
                                oCodes.Add(row("CODE"))
                                Dim sFilePath As String = CStr(row("FILEPATH"))
                                Dim sExtension As String = String.Empty
                                Try
                                    ' A path that GetExtension rejects leaves the extension empty,
                                    ' so the precedent is still opened but never counts as a Word
                                    ' file.
                                    sExtension = System.IO.Path.GetExtension(sFilePath).ToLower()
                                Catch

                                End Try
                                Dim EnumResult = Precedent.OpenPrecedent(row("CODE"), sFilePath)
                                Select Case EnumResult
                                    Case Precedent.PrecedentResult.FileNotFound
                                        Dim btn1 As New List(Of String)
                                        btn1.Add(KHSkin.GetResourceString("OkButton"))
                                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, btn1, Nothing, 1)
                                        ' A missing file shows an error and moves on to the next
                                        ' precedent instead of stopping the loop.
                                        Continue For
                                    Case Precedent.PrecedentResult.Ok
                                        ' Only .doc and .docx files mark that a Word document is
                                        ' open; other file types open without DocAssist.
                                        If sExtension = ".doc" Or sExtension = ".docx" Then
                                            bWordDocOpened = True
                                        End If
                                End Select


                            End If
                        Next
                        If bWordDocOpened Then
                            ' Called once after the loop, however many Word files opened.
                            StartDocAssist()
                        End If
                    Else
                        Dim btn1 As New List(Of String)
                        btn1.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PrecedentFileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, btn1, Nothing, 1)
                    End If
                Else
                    Dim btn As New List(Of String)
                    btn.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PrecedentFileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, btn, Nothing, 1)
                End If
            Else
                If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                    Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Function() 7))
                End If
            End If
            ClickState = ClickStateEnum.SingleClick
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Validates a new action date when the date field loses focus.
    ''' </summary>
    Private Sub txtDate_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles txtDate.LostFocus
        If Me.txtDate.EditValue Is Nothing Then Return
        ' Restriction applies only when the action is delegated to someone other than _FNCode,
        ' _FNCode is not the current user, and the setting allowing users to change others' due
        ' dates is off.
        If Not _DelegatedFE = String.Empty Then
            If Not _DelegatedFE = _FNCode Then
                If Not _FNCode = CurrentUser.msCurrentHandler And Not AllowUsersChangeOthersActionDueDate Then
                    ' In the restricted case the date may not pass the due date; for example, with
                    ' the due date on day 10, entering day 12 is rejected and the field reverts to
                    ' DiaryDate. A date on or before day 10 is kept with no further checks.
                    If Me.txtDate.EditValue > Me.txtDueDate.EditValue Then
                        Dim btn As New List(Of String)
                        btn.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CantSetDueDateError"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Warning, btn, Nothing, 1)
                        Me.txtDate.EditValue = DiaryDate
                        Exit Sub
                    End If
                Else
                    ' Every unrestricted case goes through the same due-date check.
                    CheckDueDateAndUpdate()
                End If
            Else
                CheckDueDateAndUpdate()
            End If
        Else
            CheckDueDateAndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the due date from falling before the action date, asking the user when the stored
    ''' action date and due date lie on different days.
    ''' </summary>
    Sub CheckDueDateAndUpdate()
        ' Compares calendar days only, so times on the same day count as equal.
        If Convert.ToDateTime(DiaryDate).Date <> Convert.ToDateTime(DueDate).Date Then
            ' Example: stored dates day 3 and day 10; entering day 12 (or day 10) triggers the
            ' prompt, while entering day 8 changes nothing, not even the stored DiaryDate.
            If Me.txtDate.EditValue >= Me.txtDueDate.EditValue Then
                Dim btn As New List(Of String)
                btn.Add(KHSkin.GetResourceString("YesButton"))
                btn.Add(KHSkin.GetResourceString("NoButton"))
                Dim i As Integer
                i = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SetNewDueDate"), ResCode.GetResourceString("SetNewDueDateTitle"), MessageDialog.IconType.Question, btn, Nothing, 1)
                ' Yes (1) moves the due date to the new action date, raises the due date's minimum
                ' to match, and records both as the new stored values.
                If i = 1 Then
                    Me.txtDueDate.EditValue = Me.txtDate.EditValue
                    Me.txtDueDate.MinimumDate = Me.txtDate.EditValue
                    Me.DueDate = Me.txtDueDate.EditValue
                    Me.DiaryDate = Me.txtDate.EditValue
                Else
                    ' No puts the field back to the last stored action date.
                    Me.txtDate.EditValue = DiaryDate
                End If
            End If
        Else
            ' When the stored dates share a day, only the minimum of the due date picker moves, so
            ' a due date earlier than the action date can't be picked.
            Me.txtDueDate.MinimumDate = Me.txtDate.EditValue
        End If
    End Sub

    ''' <summary>
    ''' Opens the double-clicked attachment: a folder through the shell, or a file through the
    ''' document processor.
    ''' </summary>
    Private Sub AttachmentView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles AttachmentView.RowDoubleClick
        Dim hintControl As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing

        ' Only left-button double clicks open anything.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            Try
                hintControl = TryCast(e.HitInfo, TableViewHitInfo)
            Catch

            End Try
            If hintControl IsNot Nothing Then

                Try
                    ' Values are read from the row under the mouse by its handle; a TRACKREFERENCE
                    ' that CInt can't convert is caught and logged below.
                    Dim sPath As String = CStr(gvDiaryAttachment.GetCellValue(hintControl.RowHandle, "FILEPATH"))
                    Dim strtrackref As Integer = CInt(gvDiaryAttachment.GetCellValue(hintControl.RowHandle, "TRACKREFERENCE"))

                    If Not String.IsNullOrEmpty(sPath) Then
                        'if type of the attachment is the folder
                        If gvDiaryAttachment.GetCellValue(hintControl.RowHandle, "TYPE") = "FOL" Then

                            Dim sFolder As Object
                            ' The folder path is taken from the focused row's FILEPATH.
                            sFolder = gvDiaryAttachment.GetFocusedRowCellValue("FILEPATH")
                            If NetworkSecurity.DirectoryExists(sFolder) Then
                                Process.Start(sFolder)
                            Else
                                Dim btn As New List(Of String)
                                btn.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FolderNotExists", sFolder), ResCode.GetResourceString("HeaderError"), MessageDialog.IconType.Critical, btn, Nothing, 1)
                            End If

                        Else
                            ' The file check is given the track reference, 0 and the trimmed path;
                            ' a failed check shows "file not found" instead of opening.
                            If NetworkSecurity.FileExists(strtrackref, 0, sPath.Trim) Then

                                ' The processor always receives a one-item list holding just the
                                ' clicked attachment.
                                Dim lstAttachments As New List(Of NSDocItem)
                                Dim sAttachmentpath As String = sPath.Trim

                                Dim oDoc As New NSDocItem()
                                oDoc.IMDocID = CStr(gvDiaryAttachment.GetCellValue(hintControl.RowHandle, "IMDocID"))
                                oDoc.FilePath = sAttachmentpath
                                oDoc.Type = gvDiaryAttachment.GetCellValue(hintControl.RowHandle, "TYPE").ToString.Trim.ToUpper
                                oDoc.DocumentName = gvDiaryAttachment.GetCellValue(hintControl.RowHandle, "NAME")
                                oDoc.TrackReference = strtrackref
                                lstAttachments.Add(oDoc)

                                ' The processor is created once per window; its owner and temp
                                ' folder are set only then and reused for later opens.
                                If moDocumentProcessor Is Nothing Then
                                    moDocumentProcessor = New DocumentProcessor()
                                    moDocumentProcessor.OwnerWindow = Me
                                    moDocumentProcessor.msTempFolder = CreateATempFolder(False)
                                End If
                                ' The matter code and document list are set before every open,
                                ' since they can change between opens.
                                moDocumentProcessor.MatterCode = oMainWindow.moCurrentMatter.MatterCode
                                moDocumentProcessor.Documents = lstAttachments
                                moDocumentProcessor.DocumentOpen()
                            Else
                                Dim btn As New List(Of String)
                                btn.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, btn, Nothing, 1)
                            End If
                        End If
                    Else
                        Dim btn As New List(Of String)
                        btn.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, btn, Nothing, 1)
                    End If

                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' The toolbar play button only calls ActionPlay.
    ''' </summary>
    Private Sub dpActionPlay_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles dpActionPlay.ItemClick
        ActionPlay()

    End Sub

End Class
