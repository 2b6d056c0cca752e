' Manages one numbered record window for a matter, tying it to a diary action and to contact
' pickers. DiaryInsert creates the action and stores the returned ID in _ActionID, which is its
' only assignment. UpdateActionID, ModifyDocument and the attachment grid all depend on
' DiaryInsert having run first. LoadAttachments and AddLinkItem add files or folders as diary
' attachment rows under an action ID through the same insert statement. The from/to contact combos
' and their name boxes mirror each other, with the shared mbLoading flag stopping their change
' handlers from re-entering one another.
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports KeyhouseData
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports KHSkins
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.LayoutControl
Imports KHSkins.KHSkin
Imports KeyhouseData.MatterData

Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Record number sent with the action ID to UpdateStrongRoom and used as a filter when listing
    ''' case contacts.
    ''' </summary>
    Private _number As Integer
    ''' <summary>
    ''' Matter whose contacts fill the combos; the contact buttons copy it into the main window's
    ''' current matter for the duration of the associates dialog.
    ''' </summary>
    Private _matterCode As String
    ''' <summary>
    ''' Diary action ID, set only by DiaryInsert; stays 0 until that succeeds, and every later use
    ''' reads whatever it holds then.
    ''' </summary>
    Private _ActionID As Integer


#Region " Private Methods "

    ''' <summary>
    ''' Opens the history dialog modally for the document with this track reference, giving it a
    ''' fresh temp folder, then disposes it.
    ''' </summary>
    Private Sub HistoryDocument(ByVal nTrackreference As Integer)

        Dim hItem As DocumentListItem = Nothing
        Dim oForm As DocumentHistoryWindow = Nothing

        Try
            hItem = DocumentListItem.GetDocument(nTrackreference)
            oForm = New DocumentHistoryWindow(hItem)
            oForm.Owner = Window.GetWindow(Me)
            oForm.msTempFolder = CreateATempFolder(False)

            oForm.ShowDialog()
            oForm.Dispose()
            oForm = Nothing

            hItem = DocumentListItem.GetDocument(nTrackreference)

        Catch ex As Exception
            ' Close and Dispose each sit in their own empty Try so that a failing Close still lets
            ' Dispose run before the reference is cleared.
            Application.LogHandledError(ex)
            If (oForm IsNot Nothing) Then
                Try
                    oForm.Close()
                Catch
                End Try
                Try
                    oForm.Dispose()
                Catch
                End Try

                oForm = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Passes the focused row's TYPE and FILEPATH with the action ID; only on a True result is the
    ''' grid rebound and the edited row focused again after the reload.
    ''' </summary>
    Private Sub ModifyDocument(ByVal nTrackReference As Integer)

        Dim sOrigFileName As String = ""

        If CACommon.ModifyDocument(nTrackReference, gvDiaryAttachment.GetFocusedRowCellValue("TYPE"), gvDiaryAttachment.GetFocusedRowCellValue("FILEPATH"), _ActionID, sOrigFileName, "", Window.GetWindow(Me), "") Then
            DiaryAttachmentgridbind(_ActionID)
            FocusTrackReference(nTrackReference)
        End If

    End Sub

    ''' <summary>
    ''' Focuses the first grid row whose TRACKREFERENCE equals the argument; any missing table,
    ''' column or rows ends quietly with the focus unchanged.
    ''' </summary>
    Private Sub FocusTrackReference(ByVal nTrackReference As Integer)

        Dim oTable As DataTable = TryCast(gvDiaryAttachment.ItemsSource, DataTable)
        If (oTable Is Nothing) Then Return
        If (oTable.Rows Is Nothing) Then Return
        If (oTable.Columns Is Nothing) Then Return
        If (oTable.Columns.Contains("TRACKREFERENCE") = False) Then Return
        If (oTable.Rows.Count = 0) Then Return

        Dim nFocusRow As Integer = -1
        For ix As Integer = 0 To oTable.Rows.Count - 1
            ' DBNull cells are skipped because comparing them with an Integer would throw.
            If (Not IsDBNull(oTable.Rows(ix)("TRACKREFERENCE"))) Then
                If (nTrackReference = oTable.Rows(ix)("TRACKREFERENCE")) Then
                    nFocusRow = ix
                    Exit For
                End If
            End If
        Next

        If (nFocusRow > -1) Then

            ' The loop index is a position in the DataTable, so it is mapped to a grid row handle,
            ' which can differ once the grid sorts or groups rows.
            Dim nRowHandle As Integer = gvDiaryAttachment.GetRowHandleByListIndex(nFocusRow)
            gvDiaryAttachment.CurrentItem = gvDiaryAttachment.GetRow(nRowHandle)
            ' Clearing the selection first leaves the found row as the only selected one.
            gvDiaryAttachment.UnselectAll()
            gvDiaryAttachment.SelectItem(nRowHandle)

        End If

    End Sub

    ''' <summary>
    ''' Creates a diary action for the matter and current handler, reading the new ID back through
    ''' an output parameter.
    ''' </summary>
    Private Sub DiaryInsert()

        Try

            Dim Result As Integer = 0
            Dim Outresult As OleDbParameter = New OleDbParameter("@Result", Result)

            Dim oParams() As System.Data.OleDb.OleDbParameter = _
                {New OleDbParameter("@CASECODE", IIf(String.IsNullOrEmpty(txtMatterCode.EditValue), "", txtMatterCode.EditValue)), _
                 New OleDbParameter("@FNCODE", CurrentUser.msCurrentHandler), _
                 New OleDbParameter("@TEAMCODE", CurrentUser.msCurrentHandlerTeam), _
                    Outresult}

            ' The output parameter needs a size and direction before execution, or the provider
            ' cannot return its value.
            Outresult.Size = 100
            Outresult.Direction = ParameterDirection.Output

            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertTasksAction"), oParams, True)

            ' oParams(3) is the same object as Outresult; if the call throws, the error is only
            ' logged and _ActionID keeps its earlier value.
            _ActionID = oParams(3).Value

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Lets the user pick a file, stores it under the matter and records it as an attachment of the
    ''' given action.
    ''' </summary>
    Private Sub LoadAttachments(Actionid As Integer)

        Call BusyOrNot.SetBusy

        Dim bReadOnlyFiles As Boolean = False
        Dim oParams() As OleDbParameter = {New OleDbParameter("@ACTIONID", Actionid)}
        Dim oData As DataTable = Nothing

        Try

            ' A failed fetch is ignored, leaving oData Nothing so files are not made read-only.
            oData = moKHD.FillDataTable(ResCode.GetSQLStatement("CCFetchAllDiary"), oParams, True)

        Catch

        End Try

        If (oData IsNot Nothing) Then
            If (oData.Rows IsNot Nothing) Then
                If (oData.Rows.Count > 0) Then
                    Try
                        ' When the first diary row has STATUS 1, the system setting decides
                        ' whether the saved copy is read-only.
                        If (oData.Rows(0).Item("STATUS") = 1) Then
                            bReadOnlyFiles = CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
                        End If
                    Catch

                    End Try
                End If
            End If

            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing
        End If

        Dim oFile As New System.Windows.Forms.OpenFileDialog
        Dim MatterCode As String = IIf(String.IsNullOrEmpty(txtMatterCode.EditValue), "", txtMatterCode.EditValue)
        oFile.Title = ResCode.GetResourceString("OpenFile")

        Dim Keys() As System.Data.OleDb.OleDbParameter = {New OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
            New OleDbParameter("@Key", "TaskAttachmentPath")}

        ' The handler's last attachment folder becomes the dialog's start folder; a missing or
        ' no-longer-existing folder falls back to the user's Personal folder.
        Dim value As Object = moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetUserSettings"), Keys, True)

        If (value IsNot Nothing) Then
            If (KHNetworkSecurity.NetworkSecurity.DirectoryExists(value)) Then
                oFile.InitialDirectory = value.ToString
            Else
                oFile.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If
        Else
            oFile.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If

        oFile.Filter = "All files (*.*)|*.*"
        If (oFile.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = System.Windows.Forms.DialogResult.OK) Then
            ' Only failures after a file is chosen are caught here, and each one shows the same
            ' capture-error message.
            Try
                Dim ClassCode As String = ""
                Dim DocClass As New WorkFlowDocumentClass("")
                DocClass.Owner = Window.GetWindow(Me)
                ' Cancelling the document class dialog files the attachment under GEN.
                If DocClass.ShowDialog = True Then
                    ClassCode = WorkFlowDocumentClass.ClassCode
                Else
                    ClassCode = "GEN"
                End If
                ' Saves the chosen file's folder for next time, e.g. C:\Docs\a.pdf stores C:\Docs.
                UpdateUserSettings("TaskAttachmentPath", oFile.FileName.Substring(0, oFile.FileName.LastIndexOf("\")))

                BusyOrNot.SetBusy()

                ' The next free track reference comes from the database and also becomes part of
                ' the storage name.
                Dim nTrackReference As Int64 = Convert.ToInt64(moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString())

                Dim oDoc As New DocItem
                oDoc.TrackReference = nTrackReference
                oDoc.FilePath = oFile.FileName
                oDoc.Type = Globals.Get3CharFileType(oDoc.FilePath)
                oDoc.IMDocID = ""

                oDoc.DocumentName = Path.GetFileNameWithoutExtension(oFile.FileName)

                Dim DocType As String = Globals.Get3CharFileType(oFile.FileName)
                Dim FilePath As String = DocItem.GetEvlavelLocation(MatterCode, oDoc.DocumentName, oDoc.TrackReference)

                ' A Nothing storage location aborts with an error message before any row is
                ' inserted.
                If (FilePath Is Nothing) Then
                    Dim slMessage As New List(Of String)
                    slMessage.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), ResCode.GetResourceString("ErrorHeader"), MessageIcons.IconType.Critical, slMessage, Nothing, 1)
                    Exit Sub
                End If

                ' GetEvlavelLocation's path has no extension, so the picked file's extension is
                ' appended, e.g. report.pdf adds .pdf; a file without one keeps the bare path.
                If Not String.IsNullOrEmpty(Path.GetExtension(oFile.FileName).ToString) Then
                    FilePath = FilePath + Path.GetExtension(oFile.FileName).ToString
                End If

                Dim DictFile As String = "N"
                ' WAV files are flagged as dictation files.
                If UCase(DocType) = "WAV" Then
                    DictFile = "Y"
                End If

                Dim Result As String = ""
                Dim Outresult As OleDbParameter = New OleDbParameter("@Result", Result)
                Dim oParam = New OleDbParameter() _
                          {
                           New OleDbParameter("@DIARYID", Actionid),
                           New OleDbParameter("@TRACKREFERENCE", nTrackReference),
                           New OleDbParameter("@CASECODE", MatterCode),
                           New OleDbParameter("@NAME", ""),
                           New OleDbParameter("@DOCUMENT", oDoc.DocumentName),
                           New OleDbParameter("@FILEPATH", FilePath),
                           New OleDbParameter("@TYPE", DocType.ToUpper()),
                           New OleDbParameter("@DOCCLASS", If(ClassCode = "", "GEN", ClassCode)),
                           New OleDbParameter("@DATEENTERED", Now.ToString("yyyyMMdd HH:mm:ss")),
                           New OleDbParameter("@ENTEREDBY", CurrentUser.msCurrentHandler),
                           New OleDbParameter("@LASTACCESSDATE", Now.ToString("yyyyMMdd HH:mm:ss")),
                           New OleDbParameter("@LASTACCESSBY", CurrentUser.msCurrentHandler),
                           New OleDbParameter("@SYSTEM", "Y"),
                           New System.Data.OleDb.OleDbParameter("@DICTATIONFILE", DictFile),
                           New OleDbParameter("@Source", "Capture"),
                           New OleDbParameter("@Fees", 0),
                           New OleDbParameter("@Outlay", 0),
                           Outresult
                          }

                Outresult.Direction = ParameterDirection.Output
                Outresult.Size = 255

                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("AAInsertDiaryAttchement"), oParam, True)

                ' The insert reports NOCHANGE through @Result when it stores nothing, which this
                ' code treats as the path-length limit being hit.
                If Not Outresult.Value = "NOCHANGE" Then
                    ' oParam(17) is Outresult; its last path segment becomes the document name.
                    Dim Document As String = oParam(17).Value.ToString.Substring(oParam(17).Value.ToString.LastIndexOf("\") + 1)
                    ' Unless the naming method is "T", the text after the last underscore is
                    ' dropped, e.g. a segment Lease_42 gives Lease; a segment with no underscore
                    ' makes Substring throw, which lands in the Catch and shows the capture error.
                    If msDocumentNamingMethod <> "T" Then oDoc.DocumentName = Document.Substring(0, Document.LastIndexOf("_"))

                    'Now Save Actual File as Keyhouse Document
                    oDoc.SaveAsEvlavelDocument(MatterCode, bReadOnlyFiles)
                Else
                    Dim slMessage As New List(Of String)
                    slMessage.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FilePathlimitExceeded"), ResCode.GetResourceString("Tasks"), MessageIcons.IconType.Exclamation, slMessage, Nothing, 1)
                End If

            Catch ex As Exception
                Dim slMessage As New List(Of String)
                slMessage.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), ResCode.GetResourceString("ErrorHeader"), MessageIcons.IconType.Critical, slMessage, Nothing, 1)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes the current action ID against the record number; a failure is logged and not reported
    ''' to the user.
    ''' </summary>
    Private Sub UpdateActionID()

        Try

            Dim Params() As OleDbParameter = _
                {
                    New System.Data.OleDb.OleDbParameter("@ActionID", _ActionID),
                    New System.Data.OleDb.OleDbParameter("@Number", _number)
                }

            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateStrongRoom"), Params, True)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a folder as a diary attachment of type "FOL" under the main window's current
    ''' matter. No file is copied, only the selected path is stored. Any error is shown to the user.
    ''' </summary>
    Private Sub AddLinkItem(actionid As Integer)

        ' The start folder follows the same rule as in LoadAttachments, reading the shared
        ' TaskAttachmentPath setting.
        Try

            Dim bDialog As New System.Windows.Forms.FolderBrowserDialog
            Dim keys() As System.Data.OleDb.OleDbParameter = {New OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
                New OleDbParameter("@Key", "TaskAttachmentPath")}
            Dim value As Object = moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetUserSettings"), keys, True)
            If (value IsNot Nothing) Then
                If (KHNetworkSecurity.NetworkSecurity.DirectoryExists(value)) Then
                    bDialog.SelectedPath = value.ToString
                Else
                    bDialog.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                End If
            Else
                bDialog.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If

            If bDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = System.Windows.Forms.DialogResult.OK Then
                ' A cancelled folder dialog skips the insert entirely, so no track reference is
                ' used up.
                Dim nTrackReference As Int64 = Convert.ToInt64(moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString())

                ' The chosen folder path is stored both as the file path and in the document text
                ' "Link Folder " plus the path.
                Dim FilePath As String = bDialog.SelectedPath

                Dim Result As String = ""
                Dim Outresult As OleDbParameter = New OleDbParameter("@Result", Result)

                Dim oParam = New OleDbParameter() _
                          {
                           New OleDbParameter("@DIARYID", actionid),
                           New OleDbParameter("@TRACKREFERENCE", nTrackReference),
                           New OleDbParameter("@CASECODE", Globals.oMainWindow.moCurrentMatter.MatterCode),
                           New OleDbParameter("@NAME", ""),
                           New OleDbParameter("@DOCUMENT", "Link Folder " & FilePath),
                           New OleDbParameter("@FILEPATH", FilePath),
                           New OleDbParameter("@TYPE", "FOL"),
                           New OleDbParameter("@DOCCLASS", "GEN"),
                           New OleDbParameter("@DATEENTERED", Now.ToString("yyyyMMdd HH:mm:ss")),
                           New OleDbParameter("@ENTEREDBY", CurrentUser.msCurrentHandler),
                           New OleDbParameter("@LASTACCESSDATE", Now.ToString("yyyyMMdd HH:mm:ss")),
                           New OleDbParameter("@LASTACCESSBY", CurrentUser.msCurrentHandler),
                           New OleDbParameter("@SYSTEM", "Y"),
                           New System.Data.OleDb.OleDbParameter("@DICTATIONFILE", "N"),
                           New OleDbParameter("@Source", "Capture"),
                           New OleDbParameter("@Fees", 0),
                           New OleDbParameter("@Outlay", 0),
                           Outresult
                          }

                ' @Result is bound as an output here but not read afterwards, so a NOCHANGE
                ' outcome shows no message.
                Outresult.Direction = ParameterDirection.Output
                Outresult.Size = 255

                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("AAInsertDiaryAttchement"), oParam, True)
            End If

        Catch ex As Exception
            Dim slMessage As New List(Of String)
            slMessage.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), ResCode.GetResourceString("ErrorHeader"), MessageIcons.IconType.Critical, slMessage, Nothing, 1)
        End Try

    End Sub


#End Region

#Region " Control Events "


    ''' <summary>
    ''' Copies the combo's value into the name box only outside loading and only when exactly one
    ''' item is selected; the name box's own handler then matches it back.
    ''' </summary>
    Private Sub cmbFromWhomCode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbFromWhomCode.SelectedIndexChanged
        If mbLoading Then Return
        If cmbFromWhomCode.SelectedItems Is Nothing Then Return
        If cmbFromWhomCode.SelectedItems.Count <> 1 Then Return

        txtDeedsFromWhomName.Text = cmbFromWhomCode.EditValue
    End Sub

    ''' <summary>
    ''' Mirror of the from-whom handler for the to-whom combo and name box.
    ''' </summary>
    Private Sub cmbToWhomCode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbToWhomCode.SelectedIndexChanged
        If mbLoading Then Return
        If cmbToWhomCode.SelectedItems Is Nothing Then Return
        If cmbToWhomCode.SelectedItems.Count <> 1 Then Return

        txtDeedsToWhomName.Text = cmbToWhomCode.EditValue
    End Sub

    ''' <summary>
    ''' Swaps in this window's matter while the associates dialog is open, then reloads both contact
    ''' lists, "F" for from and "T" for to.
    ''' </summary>
    Private Sub btn_AddToProfessional_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim MatterCode As String = Globals.oMainWindow.moCurrentMatter.MatterCode
        Dim matNumber As String = _matterCode

        ' The main window's matter is replaced only when it differs, and Finally puts it back even
        ' if a reload throws.
        If matNumber <> MatterCode Then
            Globals.oMainWindow.moCurrentMatter.MatterCode = _matterCode
        End If

        ' The dialog is built with an empty argument, so it relies on the main window's current
        ' matter set just above.
        Dim oContacts As New CaseAssociatesDialog("")
        oContacts.Owner = Window.GetWindow(Me)
        oContacts.ShowDialog()

        Dim oData2 As DataSet = Nothing

        Try
            oData2 = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", _matterCode, "0", _number, "F")
            ' A DataSet with no tables leaves the combo's existing list in place.
            If (oData2.Tables IsNot Nothing) Then
                If (oData2.Tables.Count > 0) Then
                    cmbFromWhomCode.ItemsSource = oData2.Tables(0)
                End If
            End If
            oData2 = Nothing

            oData2 = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", _matterCode, "0", _number, "T")
            If (oData2.Tables IsNot Nothing) Then
                If (oData2.Tables.Count > 0) Then
                    cmbToWhomCode.ItemsSource = oData2.Tables(0)
                End If
            End If

        Catch
        Finally
            If MatterCode <> matNumber Then
                Globals.oMainWindow.moCurrentMatter.MatterCode = MatterCode
            End If
        End Try
        ' Opens the to-whom list so the newly added contact can be chosen at once.
        cmbToWhomCode.IsPopupOpen = True
    End Sub

    ''' <summary>
    ''' Same flow as btn_AddToProfessional_Click, but it opens the from-whom list at the end.
    ''' </summary>
    Private Sub btn_AddFromProfessional_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim MatterCode As String = Globals.oMainWindow.moCurrentMatter.MatterCode
        Dim matNumber As String = _matterCode

        If matNumber <> MatterCode Then
            Globals.oMainWindow.moCurrentMatter.MatterCode = _matterCode
        End If

        Dim oContacts As New CaseAssociatesDialog("")
        oContacts.Owner = Window.GetWindow(Me)
        oContacts.ShowDialog()

        Dim oData2 As DataSet = Nothing

        Try
            oData2 = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", _matterCode, "0", _number, "F")
            If (oData2.Tables IsNot Nothing) Then
                If (oData2.Tables.Count > 0) Then
                    cmbFromWhomCode.ItemsSource = oData2.Tables(0)
                End If
            End If
            oData2 = Nothing
            oData2 = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", _matterCode, "0", _number, "T")
            If (oData2.Tables IsNot Nothing) Then
                If (oData2.Tables.Count > 0) Then
                    cmbToWhomCode.ItemsSource = oData2.Tables(0)
                End If
            End If

        Catch

        Finally
            If MatterCode <> matNumber Then
                Globals.oMainWindow.moCurrentMatter.MatterCode = MatterCode
            End If
        End Try

        cmbFromWhomCode.IsPopupOpen = True
    End Sub


#End Region


    ''' <summary>
    ''' Matches the typed name against the NAMECOMP column, case-insensitively, and selects the
    ''' matching combo row.
    ''' </summary>
    Private Sub txtDeedsFromWhomName_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles txtDeedsFromWhomName.EditValueChanged
        If mbLoading = True Then Exit Sub
        ' Setting mbLoading stops the SelectedIndex and EditValue changes below from re-entering
        ' through the combo handler or this one.
        mbLoading = True
        Try

            ' The selection is cleared first so a name that matches nothing leaves no row
            ' selected.
            cmbFromWhomCode.SelectedIndex = -1


            ' A combo source that is not a DataTable gives Nothing here; the resulting exception
            ' is swallowed and no row is selected.
            Dim rr As DataRowCollection = TryCast(cmbFromWhomCode.ItemsSource, DataTable).Rows

            ' The loop never exits early, so when several rows match, the last one wins.
            For ix As Integer = 0 To rr.Count - 1
                If rr(ix).Item("NAMECOMP").ToString.ToUpper = txtDeedsFromWhomName.Text.ToUpper Then
                    cmbFromWhomCode.SelectedIndex = ix
                    txtDeedsFromWhomName.EditValue = rr(ix).Item("NAMECOMP")
                    ' The caret position is kept in Tag after the text is replaced with the stored
                    ' NAMECOMP spelling.
                    txtDeedsFromWhomName.Tag = txtDeedsFromWhomName.SelectionStart
                End If
            Next
            rr = Nothing


        Catch ex As Exception
        End Try

        ' Reset outside the Try so a swallowed exception cannot leave the handlers blocked.
        mbLoading = False
    End Sub

    ''' <summary>
    ''' Mirror of the from-whom name handler for the to-whom name box and combo.
    ''' </summary>
    Private Sub txtDeedsToWhomName_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles txtDeedsToWhomName.EditValueChanged
        If mbLoading = True Then Exit Sub
        mbLoading = True

        Try
            cmbToWhomCode.SelectedIndex = -1

            Dim rr As DataRowCollection = TryCast(cmbToWhomCode.ItemsSource, DataTable).Rows
            For ix As Integer = 0 To rr.Count - 1
                If rr(ix).Item("NAMECOMP").ToString.ToUpper = txtDeedsToWhomName.Text.ToUpper Then
                    cmbToWhomCode.SelectedIndex = ix
                    txtDeedsToWhomName.EditValue = rr(ix).Item("NAMECOMP")
                    txtDeedsToWhomName.Tag = txtDeedsToWhomName.SelectionStart
                End If
            Next
            rr = Nothing


        Catch ex As Exception
        End Try

        mbLoading = False
    End Sub
End Class
