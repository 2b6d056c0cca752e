' Runs deferred click actions for the case diary page from timer ticks. The diary-grid handler
' loads the attachments of the one selected diary entry. A configuration setting and two
' per-handler user settings then decide whether it asks the user to choose between opening a
' document and the action details, opens a document directly, or calls ModifyExistingAction. The
' two attachment-grid handlers work on the selected attachment rows: one refreshes stored document
' text by track reference, and the other opens a folder in the shell or passes document rows to
' the shared moDocumentProcessor. Each handler first stops and releases its own timer field, and
' the processor is created on first use and reused after that.
Imports System.Data.OleDb
Imports System.Windows
Imports KHNetworkSecurity
Imports KHSkins
Imports KHCommonControls

Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl

#Region "Declarations"

    'These are used if the call to OpenDiaryEntry is over two calls, As WordMLFilesHaveBeenWrittenToDisk

#End Region

#Region "Code for the Diary Grid"

    '''<summary>
    ''' A function which uses the selected data in the grid to display information to the user, based on the row that is selected. This may be opening an item or Diary entry for mod/preview
    ''' or other function linked to the row in question
    '''</summary>
    '''<remarks></remarks>
    Private Sub mdtDoDiaryDoubleClick_Tick(sender As Object, e As EventArgs) Handles mdtDoDiaryDoubleClick.Tick
        DiaryItem.LogDiary(System.Reflection.MethodInfo.GetCurrentMethod.Name, Nothing)

        ' Stopping the timer, disabling it and setting the WithEvents field to Nothing removes the
        ' Handles binding, so the timer acts as a one-shot and this body runs once until the field
        ' is assigned again.
        If Not mdtDoDiaryDoubleClick Is Nothing Then
            'We may get extra calls after we called kill timer at the beginning.
            mdtDoDiaryDoubleClick.Stop()
            mdtDoDiaryDoubleClick.Enabled = False
            mdtDoDiaryDoubleClick = Nothing
        End If

        ' Only a single selected row is acted on; with no selection or a multi-selection the tick
        ' does nothing.
        If grdDiary58.SelectedItems Is Nothing OrElse grdDiary58.SelectedItems.Count <> 1 Then
            Return
        End If

        ' Passing the selection check does not guarantee a CaseDiaryItem, so a Nothing result also
        ' ends the tick without any action.
        Dim loCaseDiaryItem As CaseDiaryItem = GetFirstSelectedDiaryItem()

        If loCaseDiaryItem Is Nothing Then
            Return
        End If

        ' OleDb binds parameters by position rather than by name, so the order of this array must
        ' match the order of the placeholders in the CCFetchDiaryAttachments statement text. The
        ' entry's ACTIONID is the lookup key.
        Dim loParams As OleDbParameter() = New OleDbParameter() _
                {
                    New OleDbParameter("@DIARYID", loCaseDiaryItem.ACTIONID)
                }

        Dim loAttachmentsTbl As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), loParams)

        ' Passed to the choice dialog and read afterwards. When True, the user has asked not to be
        ' asked again, and the choice and suppression settings below are stored accordingly.
        Dim lbDontAskForOpeningMethod As Boolean = False

        ' An entry with no attachments has nothing to open, so it goes straight to
        ' ModifyExistingAction in the final Else.
        If loAttachmentsTbl.Rows.Count > 0 Then

            Dim lsSetting As String = String.Empty

            ' A failure reading the setting is swallowed and leaves lsSetting empty, which the
            ' default step below then handles.
            Try
                lsSetting = SharedProc.GetConfigurationSetting("ShowCaseDocument")

            Catch
            End Try

            ' A missing or empty setting is written back as "True", so on first use the document
            ' path is enabled and later runs read the stored value. Any other stored value, such
            ' as "False", ends in ModifyExistingAction.
            If String.IsNullOrEmpty(lsSetting) Then
                SharedProc.SetConfigurationSetting("ShowCaseDocument", "True")
                lsSetting = "True"
            End If

            If lsSetting = "True" Then
                Dim loTempTbl As DataTable

                loParams = New OleDbParameter() _
                        {
                            New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                            New OleDbParameter("@key", "CaseDocumentOpen")
                        }

                ' The per-handler key CaseDocumentOpen controls whether the choice dialog is shown
                ' for this handler.
                loTempTbl = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), loParams)
                ' A handler with no stored row gets both CaseDocumentOpen and
                ' CaseDocumentOpenChoice seeded as "True" and is then re-read. Without the
                ' re-read, loTempTbl would still have zero rows and this double-click would open
                ' nothing at all.
                If loTempTbl.Rows.Count = 0 Then
                    loParams = New OleDbParameter() _
                        {
                            New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                            New OleDbParameter("@key", "CaseDocumentOpen"),
                            New OleDbParameter("@value", "True")
                        }

                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), loParams, True)

                    loParams = New OleDbParameter() _
                        {
                            New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                            New OleDbParameter("@key", "CaseDocumentOpenChoice"),
                            New OleDbParameter("@value", "True")
                        }

                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), loParams, True)

                    loParams = New OleDbParameter() _
                        {
                            New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                            New OleDbParameter("@key", "CaseDocumentOpen")
                        }

                    loTempTbl = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), loParams)
                End If

                ' If the read still returns no row, nothing is opened and no setting is written
                ' for this tick.
                If loTempTbl.Rows.Count > 0 Then
                    ' CBool accepts text such as "True", "False" or a number. Any other text
                    ' throws an InvalidCastException, which is not caught in this method.
                    If CBool(loTempTbl.Rows(0)("Value").ToString().Trim()) Then
                        Dim loButtonList As List(Of String) = New List(Of String)()
                        loButtonList.Add(KHSkin.GetResourceString("OpenDocument"))
                        loButtonList.Add(KHSkin.GetResourceString("OpenActionDetails"))

                        ' The result is matched against the button positions in loButtonList: 1 is
                        ' OpenDocument and 2 is OpenActionDetails. Any other result matches no
                        ' Case, and only the CaseDocumentOpen write after the Select runs.
                        Select Case Globals.ShowMessageWithOptions(System.Windows.Window.GetWindow(Me),
                               ResCode.GetResourceString("OpenDocument"),
                               ResCode.GetResourceString("CaseDiary", {Globals.CaseLabel}),
                               MessageDialog.IconType.Question,
                               loButtonList,
                               Nothing,
                               2,
                               False,
                               True,
                               False,
                               lbDontAskForOpeningMethod,
                               True)

                            Case 1 'open document
                                ' Remembering the "open document" choice stores
                                ' CaseDocumentOpenChoice = "True". The silent path in the Else
                                ' below reads this value to open the document without asking.
                                If lbDontAskForOpeningMethod Then
                                    loParams = New OleDbParameter() _
                                        {
                                            New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                                            New OleDbParameter("@key", "CaseDocumentOpenChoice"),
                                            New OleDbParameter("@value", "True")
                                        }

                                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), loParams, True)
                                End If

                                ' For e-mail entries (ACTIONTYPE "E"), the MSG attachment with the
                                ' lowest TRACKREFERENCE is chosen. For example, MSG rows with 42
                                ' and then 17 first keep 42 and then replace it with 17. If there
                                ' is no MSG row at all, the first attachment row is opened
                                ' instead.
                                If loCaseDiaryItem.ACTIONTYPE = "E" Then
                                    Dim lstRows() As DataRow = loAttachmentsTbl.Select("TYPE = 'MSG'")
                                    Dim loRow As DataRow = Nothing

                                    For i As Integer = 0 To lstRows.Count - 1
                                        If loRow Is Nothing Then
                                            loRow = lstRows(i)
                                        ElseIf loRow("TRACKREFERENCE") > lstRows(i)("TRACKREFERENCE") Then
                                            loRow = lstRows(i)
                                        End If
                                    Next

                                    If Not loRow Is Nothing Then
                                        Dim lstDocRows As List(Of NSDocItem) = New List(Of NSDocItem)
                                        Dim loDocRow As NSDocItem = New NSDocItem()

                                        loDocRow.IMDocID = loRow("IMDocID")
                                        loDocRow.FilePath = loRow("FILEPATH")
                                        loDocRow.Type = loRow("TYPE").ToString.Trim().ToUpper
                                        loDocRow.DocumentName = loRow("NAME")
                                        loDocRow.TrackReference = loRow("TRACKREFERENCE")
                                        loDocRow.MatterCode = loRow("CASECODE")

                                        lstDocRows.Add(loDocRow)

                                        ' The processor is created once per page and reused, and
                                        ' its temp folder is created at that time. Later opens
                                        ' only replace Documents.
                                        If moDocumentProcessor Is Nothing Then
                                            moDocumentProcessor = New DocumentProcessor()
                                            moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                                            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                                        End If

                                        ' Documents is replaced with a one-item list before
                                        ' DocumentOpen, so only this chosen attachment is opened.
                                        moDocumentProcessor.Documents = lstDocRows
                                        moDocumentProcessor.DocumentOpen()
                                    Else
                                        Dim lstDocRows As List(Of NSDocItem) = New List(Of NSDocItem)
                                        Dim loDocRow As NSDocItem = New NSDocItem()

                                        loDocRow.IMDocID = loAttachmentsTbl.Rows(0)("IMDocID")
                                        loDocRow.FilePath = loAttachmentsTbl.Rows(0)("FILEPATH")
                                        loDocRow.Type = loAttachmentsTbl.Rows(0)("TYPE").ToString.Trim().ToUpper
                                        loDocRow.DocumentName = loAttachmentsTbl.Rows(0)("NAME")
                                        loDocRow.TrackReference = loAttachmentsTbl.Rows(0)("TRACKREFERENCE")
                                        loDocRow.MatterCode = loAttachmentsTbl.Rows(0)("CASECODE")

                                        lstDocRows.Add(loDocRow)

                                        If moDocumentProcessor Is Nothing Then
                                            moDocumentProcessor = New DocumentProcessor()
                                            moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                                            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                                        End If

                                        moDocumentProcessor.Documents = lstDocRows
                                        moDocumentProcessor.DocumentOpen()
                                    End If
                                ElseIf loAttachmentsTbl.Rows(0)("TYPE") = "FOL" Then
                                    Dim FilePath As Object

                                    FilePath = dxgAttachments.GetFocusedRowCellValue("FILEPATH")

                                    ' For a missing folder, an error dialog shows the path.
                                    ' Otherwise Process.Start hands the folder path to the Windows
                                    ' shell to open.
                                    If NetworkSecurity.DirectoryExists(FilePath) = False Then
                                        Dim loOkButtonList As List(Of String) = New List(Of String)
                                        loOkButtonList.Add(KHSkin.GetResourceString("OkButton"))
                                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FolderNotExists", {FilePath}), ResCode.GetResourceString("HeaderError"), MessageDialog.IconType.Critical, loOkButtonList, Nothing, 1)
                                    Else
                                        System.Diagnostics.Process.Start(FilePath)
                                    End If
                                Else
                                    ' Any other attachment type opens the first fetched attachment
                                    ' row through the shared processor.
                                    Dim lstDocRows As List(Of NSDocItem) = New List(Of NSDocItem)
                                    Dim loDocRow As NSDocItem = New NSDocItem()

                                    loDocRow.IMDocID = loAttachmentsTbl.Rows(0)("IMDocID")
                                    loDocRow.FilePath = loAttachmentsTbl.Rows(0)("FILEPATH")
                                    loDocRow.Type = loAttachmentsTbl.Rows(0)("TYPE").ToString.Trim().ToUpper
                                    loDocRow.DocumentName = loAttachmentsTbl.Rows(0)("NAME")
                                    loDocRow.TrackReference = loAttachmentsTbl.Rows(0)("TRACKREFERENCE")
                                    loDocRow.MatterCode = loAttachmentsTbl.Rows(0)("CASECODE")

                                    lstDocRows.Add(loDocRow)

                                    If moDocumentProcessor Is Nothing Then
                                        moDocumentProcessor = New DocumentProcessor()
                                        moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                                        moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                                    End If

                                    moDocumentProcessor.Documents = lstDocRows
                                    moDocumentProcessor.DocumentOpen()
                                End If

                            ' Remembering the "action details" choice stores
                            ' CaseDocumentOpenChoice = "False", so the silent path later goes
                            ' straight to ModifyExistingAction.
                            Case 2 'modify Existing CI
                                If lbDontAskForOpeningMethod Then
                                    loParams = New OleDbParameter() _
                                        {
                                            New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                                            New OleDbParameter("@key", "CaseDocumentOpenChoice"),
                                            New OleDbParameter("@value", "False")
                                        }

                                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), loParams, True)
                                End If

                                ModifyExistingAction(loCaseDiaryItem)
                        End Select

                        ' Runs after the Select whatever was chosen. CaseDocumentOpen becomes
                        ' "False" when the user asked not to be asked again, which suppresses the
                        ' dialog next time; otherwise it stays "True". If the box was ticked but
                        ' neither button returned, CaseDocumentOpen still becomes "False" while
                        ' CaseDocumentOpenChoice keeps its earlier value.
                        Dim lsOpenValue As String = "True"

                        If lbDontAskForOpeningMethod Then
                            lsOpenValue = "False"
                        End If

                        loParams = New OleDbParameter() _
                            {
                                New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                                New OleDbParameter("@key", "CaseDocumentOpen"),
                                New OleDbParameter("@value", lsOpenValue)
                            }

                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), loParams, True)
                    Else
                        ' The dialog is suppressed, so the stored CaseDocumentOpenChoice decides:
                        ' no table or no row leads to ModifyExistingAction, "True" opens a
                        ' document as in Case 1, and anything else leads to ModifyExistingAction.
                        Dim loTempTbl2 As DataTable

                        loParams = New OleDbParameter() _
                            {
                                New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                                New OleDbParameter("@key", "CaseDocumentOpenChoice")
                            }

                        loTempTbl2 = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), loParams)

                        If loTempTbl2 Is Nothing Then
                            ModifyExistingAction(loCaseDiaryItem)
                        ElseIf loTempTbl2.Rows.Count = 0 Then
                            ModifyExistingAction(loCaseDiaryItem)
                        ElseIf loTempTbl2.Rows(0)(0).ToString.Trim = "True" Then
                            If loCaseDiaryItem.ACTIONTYPE = "E" Then
                                ' Here the sort is done by Select with TrackReference ascending,
                                ' so row 0 is the lowest track reference. Unlike the dialog path,
                                ' when no MSG attachment exists nothing is opened.
                                Dim lstRows() As DataRow = loAttachmentsTbl.Select("TYPE = 'MSG'", "TrackReference ASC")

                                If lstRows.Count <> 0 Then
                                    Dim lstDocRows As List(Of NSDocItem) = New List(Of NSDocItem)
                                    Dim loDocRow As NSDocItem = New NSDocItem()

                                    loDocRow.IMDocID = lstRows(0)("IMDocID")
                                    loDocRow.FilePath = lstRows(0)("FILEPATH")
                                    loDocRow.Type = lstRows(0)("TYPE").ToString.Trim().ToUpper
                                    loDocRow.DocumentName = lstRows(0)("NAME")
                                    loDocRow.TrackReference = lstRows(0)("TRACKREFERENCE")
                                    loDocRow.MatterCode = lstRows(0)("CASECODE")

                                    lstDocRows.Add(loDocRow)

                                    If moDocumentProcessor Is Nothing Then
                                        moDocumentProcessor = New DocumentProcessor()
                                        moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                                        moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                                    End If

                                    moDocumentProcessor.Documents = lstDocRows
                                    moDocumentProcessor.DocumentOpen()
                                End If
                            ElseIf loAttachmentsTbl.Rows(0)("TYPE") = "FOL" Then
                                Dim FilePath As Object

                                FilePath = dxgAttachments.GetFocusedRowCellValue("FILEPATH")

                                If NetworkSecurity.DirectoryExists(FilePath) = False Then
                                    Dim loButtonList As List(Of String) = New List(Of String)
                                    loButtonList.Add(KHSkin.GetResourceString("OkButton"))
                                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FolderNotExists", {FilePath}), ResCode.GetResourceString("HeaderError"), MessageDialog.IconType.Critical, loButtonList, Nothing, 1)
                                Else
                                    System.Diagnostics.Process.Start(FilePath)
                                End If
                            Else
                                ' Other types open the first fetched attachment row, as in Case 1.
                                Dim lstDocRows As List(Of NSDocItem) = New List(Of NSDocItem)
                                Dim loDocRow As NSDocItem = New NSDocItem()

                                loDocRow.IMDocID = loAttachmentsTbl.Rows(0)("IMDocID")
                                loDocRow.FilePath = loAttachmentsTbl.Rows(0)("FILEPATH")
                                loDocRow.Type = loAttachmentsTbl.Rows(0)("TYPE").ToString.Trim().ToUpper
                                loDocRow.DocumentName = loAttachmentsTbl.Rows(0)("NAME")
                                loDocRow.TrackReference = loAttachmentsTbl.Rows(0)("TRACKREFERENCE")
                                loDocRow.MatterCode = loAttachmentsTbl.Rows(0)("CASECODE").ToString.Trim

                                lstDocRows.Add(loDocRow)

                                If moDocumentProcessor Is Nothing Then
                                    moDocumentProcessor = New DocumentProcessor()
                                    moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                                    moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
                                End If

                                moDocumentProcessor.Documents = lstDocRows
                                moDocumentProcessor.DocumentOpen()
                            End If
                        Else
                            ' Any stored choice other than "True" goes to the action details.
                            ModifyExistingAction(loCaseDiaryItem)
                        End If
                    End If
                End If
            Else
                ' Reached when ShowCaseDocument holds anything other than "True", so the document
                ' path is switched off for every handler.
                ModifyExistingAction(loCaseDiaryItem)
            End If
        Else
            ' Reached when the entry has no attachments.
            ModifyExistingAction(loCaseDiaryItem)
        End If

        ' The attachments table is released after whichever branch ran.
        If Not loAttachmentsTbl Is Nothing Then
            loAttachmentsTbl.Dispose()
        End If

        loAttachmentsTbl = Nothing
    End Sub

#End Region

#Region " Updates when you select the diary items "

    '''<summary>
    ''' This function updates the document text of the selected attachments
    '''</summary>
    '''<remarks></remarks>
    Private Sub mdtDoDocumentTextClick_Tick(sender As Object, e As EventArgs) Handles mdtDoDocumentTextClick.Tick
        DiaryItem.LogDiary(System.Reflection.MethodInfo.GetCurrentMethod.Name, Nothing)

        ' The same one-shot release as in the diary handler, so this text update runs once per
        ' timer assignment.
        If Not mdtDoDocumentTextClick Is Nothing Then
            'called from we may get extra calls after we called kill timer at the beginning.
            mdtDoDocumentTextClick.Stop()
            mdtDoDocumentTextClick.Enabled = False
            mdtDoDocumentTextClick = Nothing
        End If

        ' Acts only when the attachment grid shows rows. KillMyTimers(True) is called before the
        ' selection is read.
        If dxgAttachments.VisibleRowCount <> 0 Then
            KillMyTimers(True)
            ' With no selected attachment there is nothing to refresh, so the tick returns.
            If dxgAttachments.SelectedItems Is Nothing OrElse dxgAttachments.SelectedItems.Count = 0 Then
                Return
            End If

            Dim loDialogDetails As IList = dxgAttachments.SelectedItems
            Dim lstDocRows As List(Of NSDocItem) = New List(Of NSDocItem)

            ' For Each casts every selected item to DataRowView, so the selection must hold
            ' data-row views. An item of another type throws.
            For Each loRowView As DataRowView In loDialogDetails
                Dim loRow As DataRow = loRowView.Row

                ' Folder rows have no document text and are skipped.
                If loRow("TYPE").ToString.Trim.ToUpper <> "FOL" Then
                    Dim lnTrackRef As Integer = 0

                    ' A TRACKREFERENCE that cannot be read or converted, for example a DBNull, is
                    ' swallowed and leaves 0.
                    Try
                        lnTrackRef = loRow("TRACKREFERENCE")
                    Catch
                    End Try

                    ' A track reference of 0 means there is no document to refresh, so
                    ' UpdateDocumentText is called only for non-zero values.
                    If Not lnTrackRef = 0 Then
                        Globals.UpdateDocumentText(lnTrackRef)
                    End If
                End If
            Next
        End If
    End Sub

    '''<summary>
    ''' Handles the Attachment grid view, and enables the double clicking of an attachment to open it from the tree
    '''</summary>
    '''<remarks></remarks>
    Private Sub mdtDoAttDoubleClick_Tick(sender As Object, e As EventArgs) Handles mdtDoAttDoubleClick.Tick
        DiaryItem.LogDiary(System.Reflection.MethodInfo.GetCurrentMethod.Name, Nothing)

        ' The same one-shot timer release as in the other handlers.
        If Not mdtDoAttDoubleClick Is Nothing Then
            'We may get extra calls after we called kill timer at the beginning.
            mdtDoAttDoubleClick.Stop()
            mdtDoAttDoubleClick.Enabled = False
            mdtDoAttDoubleClick = Nothing
        End If

        ' The body is wrapped so that any exception, including ones from the shell or the
        ' processor, is logged through Application.LogHandledError instead of leaving the timer
        ' tick.
        Try
            If dxgAttachments.VisibleRowCount = 0 Then
                Return
            End If

            ' KillMyTimers(True) runs only after confirming the grid has rows, before the
            ' selection is inspected.
            KillMyTimers(True)
            If dxgAttachments.SelectedItems Is Nothing Then
                Return
            End If

            If dxgAttachments.SelectedItems.Count = 0 Then
                Return
            End If

            Dim loDialogDetails As IList = dxgAttachments.SelectedItems
            Dim lstDocRows As List(Of NSDocItem) = New List(Of NSDocItem)

            ' The first folder row in the selection ends the handler, whether or not the folder
            ' opens. For example, a selection of document A, folder B and document C opens only
            ' folder B: A has been collected but is never passed to DocumentOpen, and C is not
            ' read.
            For Each loRowView As DataRowView In loDialogDetails
                Dim loRow As DataRow = loRowView.Row

                If loRow("TYPE").ToString.Trim.ToUpper = "FOL" Then

                    Dim FilePath As Object

                    FilePath = loRow("FILEPATH")

                    ' A missing folder shows the error dialog and exits, so no document in the
                    ' selection is opened either.
                    If NetworkSecurity.DirectoryExists(FilePath) = False Then
                        Dim loButtonList As List(Of String) = New List(Of String)
                        loButtonList.Add(KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FolderNotExists", {FilePath}), ResCode.GetResourceString("HeaderError"), MessageDialog.IconType.Critical, loButtonList, Nothing, 1)
                        Exit Sub
                    End If
                    System.Diagnostics.Process.Start(FilePath)

                    Exit Sub
                Else
                    ' Each non-folder row becomes an NSDocItem copied field by field from the
                    ' attachment row. The type is trimmed and upper-cased, as in the other
                    ' handlers.
                    Dim lsFilepath As String = loRow("FILEPATH").ToString()
                    Dim loDocRow As NSDocItem = New NSDocItem()

                    loDocRow.IMDocID = loRow("IMDocID")
                    loDocRow.FilePath = lsFilepath
                    loDocRow.Type = loRow("TYPE").ToString.Trim().ToUpper
                    loDocRow.DocumentName = loRow("NAME")
                    loDocRow.TrackReference = loRow("TRACKREFERENCE")
                    loDocRow.MatterCode = loRow("CASECODE")

                    lstDocRows.Add(loDocRow)
                End If
            Next

            ' The shared processor is created on first use and then reused, just as in the diary
            ' handler.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor()
                moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
            End If

            ' All non-folder rows in the selection are passed together, so one DocumentOpen call
            ' handles a multi-selection.
            moDocumentProcessor.Documents = lstDocRows
            moDocumentProcessor.DocumentOpen()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

End Class
