' Lets a user attach a chosen file or folder to an action, and keeps this window's contact,
' client, matter, item-history and attachment-menu controls in step. LoadAttachments reads the
' action's status to decide whether the saved file becomes read-only. It then asks for a file and
' a document class, records the attachment row through Globals.InsertDiaryAttachment, and saves
' the file through NSDocItem. The combo and name-text handlers share the mbLoading flag so that a
' change made by one is not handled again by the other, and each name box's Tag carries a caret
' position from EditValueChanged to KeyUp. Both professional buttons point the main window's
' current matter at _matterCode while the associates dialog runs, then reload both contact lists
' and restore the original matter code.
Imports System.Data.OleDb
Imports System.Windows
Imports KHCommonControls
Imports KHCommonControls.SharedProc
Imports KHCommonControls.SharedControls
Imports KHNetworkSecurity
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors

Partial Public Class DiaryAttachmentWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Adds one attachment to the given action rather than listing existing ones. It returns early
    ''' after a message when no storage location is produced, when the insert reports NOCHANGE, or
    ''' when any exception occurs after a file has been picked.
    ''' </summary>
    Private Sub LoadAttachments(Actionid As Integer)

        BusyOrNot.SetBusy()
        ' Stays False unless the first row fetched for the action has STATUS 1 and the
        ' MakeFileReadonlyWhenComplete system setting is on; the value is handed to
        ' SaveAsEvlavelDocument at the end.
        Dim mbMakeFileReadonly As Boolean = False

        Dim moWipParams(0) As OleDbParameter
        moWipParams(0) = New OleDbParameter("@ACTIONID", Actionid)
        Dim moDs As DataTable = Nothing

        ' A failing query is ignored and leaves moDs as Nothing, which skips the status check
        ' below so the file is saved without the read-only flag.
        Try
            moDs = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), moWipParams)

        Catch ex As Exception

        End Try

        If Not IsNothing(moDs) Then

            If (Not IsNothing(moDs.Rows)) AndAlso moDs.Rows.Count > 0 Then
                Try
                    ' Only the first row is examined; any exception while reading or comparing
                    ' STATUS leaves the flag False.
                    If moDs.Rows(0).Item("STATUS") = 1 Then
                        mbMakeFileReadonly = CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
                    End If

                Catch ex As Exception

                End Try

            End If

            ' The table is only needed for the status check, so it is disposed here, before the
            ' dialogs are shown.
            Try
                moDs.Dispose()

            Catch
            End Try
            moDs = Nothing

        End If

        Dim oDialog As New Forms.OpenFileDialog
        ' An empty or Nothing EditValue becomes String.Empty; this code is passed both to
        ' GetEvlavelLocation and to the insert.
        Dim matterCode As String = IIf(String.IsNullOrEmpty(txtMatterCode.EditValue), String.Empty, txtMatterCode.EditValue)
        oDialog.Title = ResCode.GetResourceString("OpenFile")
        Dim moObjParams(1) As OleDbParameter
        moObjParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
        moObjParams(1) = New OleDbParameter("@Key", "TaskAttachmentPath")
        ' Reads the per-user TaskAttachmentPath setting so the dialog opens in the folder used
        ' last time; with no value, or a folder that no longer exists, it opens in the user's
        ' Personal folder.
        Dim obj As Object = moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetUserSettings"), moObjParams, True)
        If obj IsNot Nothing Then

            If NetworkSecurity.DirectoryExists(obj) Then

                oDialog.InitialDirectory = obj.ToString()

            Else

                oDialog.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)

            End If
        Else

            oDialog.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If
        oDialog.Filter = "All files (*.*)|*.*"

        ' Display the dialog
        If oDialog.ShowDialog(New Win32Wrapper(GetWindow(Me))) = Forms.DialogResult.OK Then

            Try
                Dim classCode As String = ""


                ' The chosen class is read from the shared WorkFlowDocumentClass.ClassCode member
                ' after the dialog closes, not from the instance; cancelling the dialog gives
                ' "GEN".
                Dim DocClassWindow As New WorkFlowDocumentClass(String.Empty) With {.Owner = System.Windows.Window.GetWindow(Me)}
                If DocClassWindow.ShowDialog().GetValueOrDefault() Then
                    classCode = WorkFlowDocumentClass.ClassCode
                Else
                    classCode = "GEN"

                End If


                ' Keeps everything before the last backslash, so C:\Docs\Lease.pdf gives C:\Docs,
                ' which is stored under the same TaskAttachmentPath key that is read above.
                Dim lsPath As String = oDialog.FileName.Substring(0, oDialog.FileName.LastIndexOf("\"))

                Call SharedProc.SetConfigurationSetting("TaskAttachmentPath", lsPath)


                BusyOrNot.SetBusy()
                Dim lsQueryTrackRef As Long

                ' ExecuteScalar's result is turned to text and then to Int64; a Nothing result
                ' throws on ToString and ends in the outer Catch's error message before anything
                ' is inserted.
                lsQueryTrackRef = Convert.ToInt64(moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString())

                Dim newItem As NSDocItem = New NSDocItem()
                newItem.TrackReference = lsQueryTrackRef
                newItem.FilePath = oDialog.FileName
                newItem.Type = System.IO.Path.GetExtension(oDialog.FileName).ToString().TrimStart("."c)
                newItem.IMDocID = String.Empty
                newItem.DocumentName = System.IO.Path.GetFileNameWithoutExtension(oDialog.FileName)

                Dim newItemType As String = System.IO.Path.GetExtension(oDialog.FileName).ToString().TrimStart("."c)

                ' The storage location comes from the matter code, the document name and the new
                ' track reference; a Nothing result aborts with an error before any row is
                ' inserted.
                Dim lsWhere As String = NSDocItem.GetEvlavelLocation(matterCode, newItem.DocumentName, newItem.TrackReference)

                If lsWhere Is Nothing Then

                    Dim saResponses As New List(Of String)

                    saResponses.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                    Dim msgResult As String = ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), _
                                      ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, saResponses, Nothing, 1)

                    Exit Sub

                End If
                ' Appends the extension including its dot, such as ".pdf", so the stored location
                ' carries the source file's extension; files without an extension are stored
                ' without one.
                If Not String.IsNullOrEmpty(System.IO.Path.GetExtension(oDialog.FileName).ToString()) Then

                    lsWhere = lsWhere & System.IO.Path.GetExtension(oDialog.FileName).ToString()

                End If


                ' "Y" only for WAV files, compared case-insensitively through UCase, so "note.wav"
                ' gives "Y" and "note.mp3" gives "N".
                Dim mbAllowVoice As String = "N"

                If UCase(newItemType) = "WAV" Then
                    mbAllowVoice = "Y"
                End If
                ' Creation and modification are both stamped with the current time and handler,
                ' and an empty class falls back to "GEN". Any result other than "NOCHANGE" counts
                ' as success; "NOCHANGE" shows the path-limit message in the Else branch.
                If Globals.InsertDiaryAttachment(Actionid, lsQueryTrackRef, matterCode, String.Empty, newItem.DocumentName, lsWhere, newItemType, If(classCode = "", "GEN", classCode), Date.Now, CurrentUser.msCurrentHandler, Date.Now, CurrentUser.msCurrentHandler, "Y", mbAllowVoice, "Capture", 0, 0, newItem.DocumentText) <> "NOCHANGE" Then

                    Dim desiredName As String = String.Empty

                    Try
                        ' If the location cannot be parsed as a path, desiredName stays empty and
                        ' the document name is left unchanged.
                        desiredName = IO.Path.GetFileName(lsWhere)

                    Catch ex As Exception

                    End Try
                    ' Unless the naming method is "T", the document name becomes the stored file
                    ' name up to its last underscore, so "Lease_42.pdf" gives "Lease"; a name
                    ' without an underscore keeps the value set earlier.
                    If Not String.IsNullOrEmpty(desiredName) Then
                        If Globals.msDocumentNamingMethod <> "T" Then
                            If desiredName.LastIndexOf("_") > -1 Then
                                newItem.DocumentName = desiredName.Substring(0, desiredName.LastIndexOf("_"))
                            End If
                        End If

                    End If

                    ' The file is saved only after its row has been inserted, with the read-only
                    ' flag worked out at the start.
                    newItem.SaveAsEvlavelDocument(matterCode, mbMakeFileReadonly)

                Else
                    Dim saResponses As New List(Of String)

                    saResponses.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                    Dim msgResult As String = ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("FilePathlimitExceeded"), _
                                      ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Exclamation, saResponses, Nothing, 1)
                    Exit Sub
                End If

            Catch objException As Exception
                Dim saResponses As New List(Of String)

                saResponses.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                Dim msgResult As String = ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), _
                                    ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, saResponses, Nothing, 1)
                Exit Sub
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Writes _ActionID against the record identified by _number; a failure is logged and not shown
    ''' to the user.
    ''' </summary>
    Private Sub UpdateActionID()
        Try
            Dim poParam(1) As OleDbParameter
            poParam(0) = New OleDbParameter("@ActionID", _ActionID)
            poParam(1) = New OleDbParameter("@Number", _number)
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateStrongRoom"), poParam, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records a folder as an attachment of type "FOL" and class "GEN", named "Link Folder " plus
    ''' the path. Any error is reported to the user.
    ''' </summary>
    Private Sub AddLinkItem(actionid As Integer)

        Try
            Dim folderBrowserDialog As New Forms.FolderBrowserDialog()
            Dim moObjParams(1) As OleDbParameter
            moObjParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            moObjParams(1) = New OleDbParameter("@Key", "TaskAttachmentPath")
            Dim obj As Object = moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetUserSettings"), moObjParams, True)
            If obj IsNot Nothing Then

                If NetworkSecurity.DirectoryExists(obj) Then

                    folderBrowserDialog.SelectedPath = obj.ToString()

                Else

                    folderBrowserDialog.SelectedPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)

                End If
            Else

                folderBrowserDialog.SelectedPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If
            ' Opens in the same remembered TaskAttachmentPath folder as LoadAttachments, but the
            ' folder chosen here is not written back to that setting.
            If folderBrowserDialog.ShowDialog(New Win32Wrapper(GetWindow(Me))) = Forms.DialogResult.OK Then

                Dim lsQueryTrackRef As Long

                lsQueryTrackRef = Convert.ToInt64(moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString())

                Dim lsWhere As String = String.Empty

                lsWhere = folderBrowserDialog.SelectedPath

                ' The matter code comes from the main window's current matter rather than
                ' txtMatterCode, and the insert's result is not checked, so a NOCHANGE result
                ' shows no message.
                InsertDiaryAttachment(actionid, lsQueryTrackRef, Globals.oMainWindow.moCurrentMatter.MatterCode, String.Empty, "Link Folder " & lsWhere, lsWhere, "FOL", "GEN", Date.Now, CurrentUser.msCurrentHandler, Date.Now, CurrentUser.msCurrentHandler, "Y", String.Empty, "Capture", 0, 0, String.Empty)

            End If

        Catch ex As Exception
            Dim saResponses As New List(Of String)

            saResponses.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

            Dim msgResult As String = ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), _
                                ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, saResponses, Nothing, 1)
        End Try

    End Sub
    Private Sub cmbFromWhomCode_SelectedIndexChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmbFromWhomCode.SelectedIndexChanged
        ' Update text when dropdown selection changes
        If Not mbLoading AndAlso cmbFromWhomCode.SelectedItems IsNot Nothing AndAlso cmbFromWhomCode.SelectedItems.Count = 1 Then
            ' Setting this text raises txtDeedsFromWhomName_EditValueChanged, which sets mbLoading
            ' while it reselects the combo, so this handler does not run again in response.
            txtDeedsFromWhomName.Text = cmbFromWhomCode.EditValue
        End If
    End Sub

    Private Sub cmbToWhomCode_SelectedIndexChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmbToWhomCode.SelectedIndexChanged
        ' Update text when dropdown selection changes
        If Not mbLoading AndAlso cmbToWhomCode.SelectedItems IsNot Nothing AndAlso cmbToWhomCode.SelectedItems.Count = 1 Then
            txtDeedsToWhomName.Text = cmbToWhomCode.EditValue
        End If
    End Sub
    ''' <summary>
    ''' Points the main window's matter at this window's _matterCode while CaseAssociatesDialog
    ''' runs, then reloads the from ("F") and to ("T") contact lists for _matterCode and _number.
    ''' The original matter code is restored outside the Try, so it is restored even if loading a
    ''' list fails.
    ''' </summary>
    Private Sub btn_AddToProfessional_Click(sender As Object, e As RoutedEventArgs) Handles btn_AddToProfessional.Click


        Dim lsOriginalMatterCode As String
        lsOriginalMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode

        Dim lsCurrentMatterCode As String
        lsCurrentMatterCode = _matterCode


        If lsCurrentMatterCode <> lsOriginalMatterCode Then
            Globals.oMainWindow.moCurrentMatter.MatterCode = _matterCode
        End If

        Dim loFindClient As New CaseAssociatesDialog("", CaseAssociatesDialog.MatterStatus.MatterExists) With {.Owner = System.Windows.Window.GetWindow(Me)}
        loFindClient.ShowDialog()

        Dim lods As DataSet = Nothing
        Try
            ' If the first load throws, the to-list is not refreshed either, because both loads
            ' share one Try.
            lods = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", {_matterCode, "0", CStr(_number), "F"})
            If lods.Tables IsNot Nothing AndAlso lods.Tables.Count > 0 Then
                cmbFromWhomCode.ItemsSource = lods.Tables(0)
            End If
            lods = Nothing

            lods = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", {_matterCode, "0", CStr(_number), "T"})

            If lods.Tables IsNot Nothing AndAlso lods.Tables.Count > 0 Then
                cmbToWhomCode.ItemsSource = lods.Tables(0)
            End If



        Catch

        End Try

        If lsCurrentMatterCode <> lsOriginalMatterCode Then
            Globals.oMainWindow.moCurrentMatter.MatterCode = lsOriginalMatterCode
        End If
        ' Differs from the From button only in which list's popup is opened afterwards.
        cmbToWhomCode.IsPopupOpen = True
    End Sub
    ''' <summary>
    ''' Same steps as btn_AddToProfessional_Click, ending with the from-list popup open.
    ''' </summary>
    Private Sub btn_AddFromProfessional_Click(sender As Object, e As RoutedEventArgs) Handles btn_AddFromProfessional.Click

        Dim lsOriginalMatterCode As String
        lsOriginalMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode

        Dim lsCurrentMatterCode As String
        lsCurrentMatterCode = _matterCode


        If lsCurrentMatterCode <> lsOriginalMatterCode Then
            Globals.oMainWindow.moCurrentMatter.MatterCode = _matterCode
        End If

        Dim loFindClient As New CaseAssociatesDialog("", CaseAssociatesDialog.MatterStatus.MatterExists) With {.Owner = System.Windows.Window.GetWindow(Me)}
        loFindClient.ShowDialog()

        Dim lods As DataSet = Nothing
        Try
            lods = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", {_matterCode, "0", CStr(_number), "F"})
            If lods.Tables IsNot Nothing AndAlso lods.Tables.Count > 0 Then
                cmbFromWhomCode.ItemsSource = lods.Tables(0)
            End If
            lods = Nothing

            lods = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", {_matterCode, "0", CStr(_number), "T"})

            If lods.Tables IsNot Nothing AndAlso lods.Tables.Count > 0 Then
                cmbToWhomCode.ItemsSource = lods.Tables(0)
            End If


        Catch

        End Try

        If lsCurrentMatterCode <> lsOriginalMatterCode Then
            Globals.oMainWindow.moCurrentMatter.MatterCode = lsOriginalMatterCode
        End If

        cmbFromWhomCode.IsPopupOpen = True
    End Sub

    ''' <summary>
    ''' Compares the typed text case-insensitively with each row's NAMECOMP. On a match it selects
    ''' that row, replaces the text with the stored spelling and saves the caret position in Tag for
    ''' the KeyUp handler. If several rows match, the last one wins.
    ''' </summary>
    Private Sub txtDeedsFromWhomName_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles txtDeedsFromWhomName.EditValueChanged
        If Not mbLoading Then
            ' Setting SelectedIndex and EditValue below raises the combo's and this box's change
            ' events, and this flag makes both handlers return without acting.
            mbLoading = True
            Try
                Dim liLoop As Integer
                Dim lrRow As DataRow

                ' Cleared first, so text that matches no row leaves the combo with no selection.
                cmbFromWhomCode.SelectedIndex = -1
                ' If ItemsSource is not a DataTable, TryCast yields Nothing and the loop throws;
                ' the Catch absorbs it and mbLoading is still reset afterwards.
                With TryCast(cmbFromWhomCode.ItemsSource, DataTable).Rows
                    For liLoop = 0 To .Count - 1
                        lrRow = .Item(liLoop)
                        If lrRow("NAMECOMP").ToString().ToUpper() = txtDeedsFromWhomName.Text.ToUpper Then
                            cmbFromWhomCode.SelectedIndex = liLoop
                            txtDeedsFromWhomName.EditValue = lrRow("NAMECOMP")
                            txtDeedsFromWhomName.Tag = txtDeedsFromWhomName.SelectionStart
                        End If
                    Next
                End With
            Catch ex As Exception

            End Try
            mbLoading = False

        End If
    End Sub

    ''' <summary>
    ''' Mirror of the from-whom handler, working on the to-whom combo and text box.
    ''' </summary>
    Private Sub txtDeedsToWhomName_EditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs) Handles txtDeedsToWhomName.EditValueChanged
        If Not mbLoading Then
            mbLoading = True
            Try

                Dim liLoop As Integer
                Dim lrRow As DataRow

                cmbToWhomCode.SelectedIndex = -1
                With TryCast(cmbToWhomCode.ItemsSource, DataTable).Rows
                    For liLoop = 0 To .Count - 1
                        lrRow = .Item(liLoop)
                        If lrRow("NAMECOMP").ToString().ToUpper() = txtDeedsToWhomName.Text.ToUpper Then
                            cmbToWhomCode.SelectedIndex = liLoop
                            txtDeedsToWhomName.EditValue = lrRow("NAMECOMP")
                            txtDeedsToWhomName.Tag = txtDeedsToWhomName.SelectionStart
                        End If
                    Next
                End With
            Catch ex As Exception

            End Try
            mbLoading = False

        End If
    End Sub

    ''' <summary>
    ''' Puts back the caret position saved when the text was replaced with the matched name; Tag is
    ''' cleared so the position is applied only once.
    ''' </summary>
    Private Sub txtDeedsFromWhomName_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtDeedsFromWhomName.KeyUp
        If Not txtDeedsFromWhomName.Tag Is Nothing Then
            Dim liSelection As Integer
            liSelection = CInt(txtDeedsFromWhomName.Tag)
            txtDeedsFromWhomName.Tag = Nothing
            txtDeedsFromWhomName.SelectionStart = liSelection
        End If
    End Sub

    Private Sub txtDeedsToWhomName_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtDeedsToWhomName.KeyUp
        If Not txtDeedsToWhomName.Tag Is Nothing Then
            Dim liSelection As Integer
            liSelection = CInt(txtDeedsToWhomName.Tag)
            txtDeedsToWhomName.Tag = Nothing
            txtDeedsToWhomName.SelectionStart = liSelection
        End If
    End Sub

    ''' <summary>
    ''' Acts only when a client code is present; it clears client and matter details, hides the
    ''' client info panel and empties the matter list.
    ''' </summary>
    Private Sub btnClearCode_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnClearCode.MouseLeftButtonUp
        If Not txtClientCode.Text = String.Empty Then
            txtClientCode.Text = String.Empty
            txtClientName.Text = String.Empty
            txtMatterDescription.Text = String.Empty
            btnClearCode.Visibility = Windows.Visibility.Hidden
            tbManageFilesClientInfo.Visibility = Windows.Visibility.Collapsed
            txtMatterCode.ItemsSource = Nothing

        End If
    End Sub
    ''' <summary>
    ''' The clear button is shown only when a code is present and contact selection is enabled.
    ''' </summary>
    Private Sub txtClientCode_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtClientCode.GotFocus
        If txtClientCode.Text <> "" Then
            If btnSelectContact.IsEnabled Then
                btnClearCode.Visibility = Windows.Visibility.Visible
            End If
        Else
            btnClearCode.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    Private Sub txtClientCode_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtClientCode.LostFocus
        btnClearCode.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' VB string comparison treats a Nothing EditValue as equal to "", so an empty matter does
    ''' nothing. Otherwise it clears the matter and contact fields and disables both contact combos.
    ''' </summary>
    Private Sub btnMatterCodeClear_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnMatterCodeClear.Click

        If txtMatterCode.EditValue <> "" Then
            txtMatterCode.Text = String.Empty
            _matterCode = String.Empty
            txtMatterDescription.Text = String.Empty
            cmbToWhomCode.EditValue = String.Empty
            cmbFromWhomCode.EditValue = String.Empty
            txtDeedsFromWhomName.Text = String.Empty
            txtDeedsToWhomName.Text = String.Empty
            cmbFromWhomCode.IsEnabled = False
            cmbToWhomCode.IsEnabled = False
        End If
    End Sub

    Private Sub dxgItemHistory_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dxgItemHistory.MouseDoubleClick
        Try
            If dxgItemHistory.SelectedItems.Count <> 0 Then
                ' The focused row is indexed by column name; a missing column throws, the Catch
                ' absorbs it and the popup is not opened.
                Dim item As Object = dxgItemHistory.GetFocusedRow()
                lblItemCode.Content = item("ItemCode").ToString
                lblByWho.Content = item("Who").ToString
                lblForWho.Content = item("ForWho").ToString
                lblInDate.Content = item("InDate").ToString
                lblInTime.Content = item("InTime").ToString
                lblOutDate.Content = item("OutDate").ToString
                lblOutTime.Content = item("OutTime").ToString
                lblComment.Text = item("Comment").ToString
            End If
            ' Opens even with no selected row, and then still shows the labels from the previous
            ' double-click.
            PopupIn.IsOpen = True
            PopupIn.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub btnCancle_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancle.Click
        PopupIn.IsOpen = False
    End Sub

    ''' <summary>
    ''' In "ViewMode" the menu is suppressed entirely. In "History" or "Diary" without
    ''' CanMaintainStrongRoom, the editing items are collapsed, and this handler never makes them
    ''' visible again, so they stay hidden on later openings.
    ''' </summary>
    Private Sub gvDiaryAttachment_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles gvDiaryAttachment.ContextMenuOpening
        If _ViewMode = "ViewMode" Then
            cmMenu.IsOpen = False
            e.Handled = True
        Else
            If _ViewMode = "History" Or _ViewMode = "Diary" Then
                If Not CanMaintainStrongRoom Then

                    bAddFolder.Visibility = Windows.Visibility.Collapsed
                    bModifyDocument.Visibility = Windows.Visibility.Collapsed
                    bDeleteDocument.Visibility = Windows.Visibility.Collapsed
                    bCut.Visibility = Windows.Visibility.Collapsed
                    bcopy.Visibility = Windows.Visibility.Collapsed
                    bpaste.Visibility = Windows.Visibility.Collapsed
                End If
            End If
        End If
    End Sub
End Class
