Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports KHNetworkSecurity
Imports KHSkins

''' <summary>
''' The action window's own loading and saving: the lookups and the stored action (CCFetchAllDiary)
''' or a new action's defaults, the checks before a save, the save itself (CCInsertDiaryDetails/CCModifyDiaryDetails)
''' and what the caller is told afterwards, the matter and action code pickers, the action's
''' attachments and delegations, and the commands of the ribbon that act on them.
''' </summary>
Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' A command runs only on a single click; while a click is still being handled (for example
    ''' the save that ticking Complete starts) a second one is let through the dispatcher instead.
    ''' </summary>
    Private Enum ClickStateEnum
        SingleClick = 0
        DoubleClick = 1
    End Enum

#Region "Loading"

    ''' <summary>
    ''' Resets what a previous load of this window left: messages, descriptions and popups. The
    ''' dates and times that the caller passed stay.
    ''' </summary>
    Private Sub clear()
        lblErrorMessage.Content = String.Empty
        lblCaseDescription.Text = String.Empty
        lblActionDescription.Text = String.Empty
        PopupIn.IsOpen = False
        PopupNotes.IsOpen = False
        PopupSDLT.IsOpen = False
        ClickState = ClickStateEnum.SingleClick
    End Sub

    Private Shared Function LoadMaster(ByVal sMasterName As String, ByVal sRetired As String) As DataTable
        Dim oParams As OleDbParameter() = {New OleDbParameter("@mastername", sMasterName), New OleDbParameter("@retired", sRetired)}
        Return DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParams)
    End Function

    ''' <summary>
    ''' Fills the lookups, then shows the stored action, or a new action's defaults: the open
    ''' matter, today, the current handler and team, normal priority and the kind of item asked for.
    ''' </summary>
    Public Sub LoadData()
        lkFeeHandler.ItemsSource = LoadMaster("Handlers", "N")
        lkTeam.ItemsSource = LoadMaster("Teams", "N")
        lkActionStatus.ItemsSource = LoadMaster("Action Status", "")
        lkFlag.ItemsSource = LoadMaster("Flags", "")
        If Globals.dtNarratives Is Nothing Then
            Globals.dtNarratives = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetIntellisense"), {New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)})
        End If

        Dim oAction As DataRow = Nothing
        If ActionStatus <> "ADD" AndAlso actionid <> 0 Then
            Dim dtAction As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), {New OleDbParameter("@ACTIONID", actionid)})
            If dtAction IsNot Nothing AndAlso dtAction.Rows.Count > 0 Then oAction = dtAction.Rows(0)
        End If

        If oAction Is Nothing Then
            category = CategoryOf(StatusUpdate)
            txtCase.Text = If(String.IsNullOrEmpty(_CaseCode), Globals.oMainWindow.moCurrentMatter.MatterCode, _CaseCode)
            If txtDate.EditValue Is Nothing Then txtDate.EditValue = Date.Today
            If txtDueDate.EditValue Is Nothing Then txtDueDate.EditValue = txtDate.EditValue
            lkFeeHandler.EditValue = CurrentUser.msCurrentHandler
            lkTeam.EditValue = CurrentUser.msCurrentHandlerTeam
            SetPriority("N")
            RaNone.IsChecked = True
            fnCode = CurrentUser.msCurrentHandler
            CompleteActionStatus = "0"
            lblActionid.Content = String.Empty
        Else
            _CaseCode = oAction("CASECODE").ToString.Trim
            txtCase.Text = _CaseCode
            txtActionCode.Text = oAction("ACTIONCODE").ToString.Trim
            If Not IsDBNull(oAction("DATE")) Then txtDate.EditValue = Globals.GetLocalTime(CDate(oAction("DATE")))
            If Not IsDBNull(oAction("DUEDATE")) Then txtDueDate.EditValue = Globals.GetLocalTime(CDate(oAction("DUEDATE")), True)
            txtSubject.Text = oAction("SUBJECT").ToString
            txtnotes.Text = oAction("TEXT1").ToString
            txtOtherNotes.Text = oAction("TEXT2").ToString
            fnCode = oAction("FNCODE").ToString.Trim
            lkFeeHandler.EditValue = fnCode
            lkTeam.EditValue = oAction("TEAMCODE").ToString.Trim
            SetPriority(oAction("PRIORITY").ToString.Trim)
            PMileStone.IsChecked = (oAction("HIGHLIGHTED").ToString.Trim = "Y")
            PBillable.IsChecked = (oAction("BILLABLE").ToString.Trim = "1")
            PProcesseds.IsChecked = (oAction("PROCESSSTATUS").ToString.Trim = "1")
            PKYC.IsChecked = (oAction("KYC").ToString.Trim = "Y")
            CompleteActionStatus = oAction("STATUS").ToString.Trim
            PComplete.IsChecked = (CompleteActionStatus = "1")
            category = oAction("ACTIONTYPE").ToString.Trim
            Select Case oAction("PUBLISH").ToString.Trim
                Case "P" : RaPublish.IsChecked = True
                Case "E" : RaExport.IsChecked = True
                Case "A" : RaAll.IsChecked = True
                Case Else : RaNone.IsChecked = True
            End Select
            If Not IsDBNull(oAction("Flag")) Then lkFlag.EditValue = oAction("Flag")
            If Not IsDBNull(oAction("ACTIONSTATUS")) Then lkActionStatus.EditValue = oAction("ACTIONSTATUS").ToString.Trim
            txtStartTime.Text = oAction("DYSTARTTIME").ToString.Trim
            txtEndTime.Text = oAction("DYENDTIME").ToString.Trim
            txtLocation.Text = oAction("Location").ToString.Trim
            cmbHiringType.EditValue = oAction("HearingType").ToString.Trim
            lblFrom.Content = oAction("ADDRESSTO").ToString.Trim
            lblEmail.Content = oAction("EMAILADDRESS").ToString.Trim
            If category = "T" Then txtCaller.Text = oAction("SUBJECT").ToString
            Arrangement = oAction("Arrangement").ToString.Trim
            lblActionid.Content = actionid.ToString
        End If
        SetCategory(category)

        Dim sCase As String = ValidateCaseCode()
        If sCase IsNot Nothing Then lblCaseDescription.Text = sCase
        If Not String.IsNullOrEmpty(txtActionCode.Text) Then
            Dim sActionDescription As String = ValidateActionCode()
            If sActionDescription <> "0" Then lblActionDescription.Text = sActionDescription
        End If

        DiaryDate = If(txtDate.EditValue, Date.Today)
        DueDate = If(txtDueDate.EditValue, DiaryDate)
        msOriginalSubject = txtSubject.Text

        ' The attachments, delegations and the page the window opens on follow once it is shown.
        If dtPostLoad IsNot Nothing Then dtPostLoad.Stop()
        dtPostLoad = New System.Windows.Forms.Timer With {.Interval = 10}
        dtPostLoad.Start()
    End Sub

    ''' <summary>
    ''' The action's attachments and delegations; the page the window opens on follows the kind of
    ''' item asked for.
    ''' </summary>
    Private Sub PostLoad()
        If actionid <> 0 Then
            DiaryAttachmentgridbind(actionid)
            DiaryDelegations(actionid, 2, 0)
        End If
        Select Case StatusUpdate
            Case StatusUpdateType.ShowAssignment, StatusUpdateType.AssignAction
                tasktab.SelectedItem = TabAction
            Case StatusUpdateType.Appointment
                TaskSubTab.SelectedItem = tabSubAppoinment
            Case StatusUpdateType.PhoneMessage
                TaskSubTab.SelectedItem = tabSubCaller
        End Select
        bTakeAction.IsEnabled = (actionid <> 0 AndAlso fnCode <> CurrentUser.msCurrentHandler)
        dpActionUpdate.IsEnabled = (actionid <> 0 AndAlso CompleteActionStatus = "0")
        If Globals.oMainWindow.moCurrentMatter.Closed Then ClosedCaseCheck(False)
    End Sub

    ''' <summary>
    ''' The action type (ACTIONTYPE) of each kind of item the window is asked to add.
    ''' </summary>
    Private Function CategoryOf(ByVal nType As StatusUpdateType) As String
        Select Case nType
            Case StatusUpdateType.PhoneMessage : Return "T"
            Case StatusUpdateType.Note : Return "N"
            Case StatusUpdateType.Appointment : Return "P"
            Case StatusUpdateType.Reminder : Return "R"
            Case StatusUpdateType.CourtDate : Return "O"
            Case StatusUpdateType.CriticalDate : Return "C"
            Case StatusUpdateType.StatuteDate : Return "S"
            Case Else : Return "A"
        End Select
    End Function

    Private Sub SetCategory(ByVal sCategory As String)
        Select Case sCategory
            Case "F" : CFixedDate.IsChecked = True
            Case "N" : CNote.IsChecked = True
            Case "P" : CAppoinment.IsChecked = True
            Case "R" : CReminder.IsChecked = True
            Case "E" : CEmail.IsChecked = True
            Case "D" : CDictation.IsChecked = True
            Case "T" : CMessage.IsChecked = True
            Case "U" : Cundertaking.IsChecked = True
            Case "S" : CStatute.IsChecked = True
            Case "C" : CCritical.IsChecked = True
            Case "O" : CCourt.IsChecked = True
            Case "M" : CScanned.IsChecked = True
            Case "Q" : CCheque.IsChecked = True
            Case "K" : CPhotoID.IsChecked = True
            Case "I" : CNonPhotoID.IsChecked = True
            Case "V" : CCorporateID.IsChecked = True
            Case Else : CAction.IsChecked = True
        End Select
    End Sub

    Private Function GetCategory() As String
        If CFixedDate.IsChecked Then Return "F"
        If CNote.IsChecked Then Return "N"
        If CAppoinment.IsChecked Then Return "P"
        If CReminder.IsChecked Then Return "R"
        If CEmail.IsChecked Then Return "E"
        If CDictation.IsChecked Then Return "D"
        If CMessage.IsChecked Then Return "T"
        If Cundertaking.IsChecked Then Return "U"
        If CStatute.IsChecked Then Return "S"
        If CCritical.IsChecked Then Return "C"
        If CCourt.IsChecked Then Return "O"
        If CScanned.IsChecked Then Return "M"
        If CCheque.IsChecked Then Return "Q"
        If CPhotoID.IsChecked Then Return "K"
        If CNonPhotoID.IsChecked Then Return "I"
        If CCorporateID.IsChecked Then Return "V"
        Return "A"
    End Function

    Private Sub SetPriority(ByVal sPriority As String)
        Select Case sPriority
            Case "H"
                PHigh.IsChecked = True
                bHigh.IsChecked = True
            Case "L"
                PLow.IsChecked = True
                bLow.IsChecked = True
            Case Else
                PNormal.IsChecked = True
                bNormal.IsChecked = True
        End Select
    End Sub

    ''' <summary>
    ''' Plays the dictation of a dictation action (TaskGetDictationFile); other actions have none.
    ''' </summary>
    Private Sub ActionPlay()
        If actionid = 0 OrElse GetCategory() <> "D" Then Exit Sub
        Try
            Dim oDt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("TaskGetDictationFile"), {New OleDbParameter("@Actionid", actionid)})
            If oDt Is Nothing OrElse oDt.Rows.Count = 0 Then Exit Sub
            Dim oDocs As New List(Of NSDocItem)
            For Each oRow As DataRow In oDt.Rows
                If NetworkSecurity.FileExists(CStr(oRow("Filepath"))) Then
                    oDocs.Add(New NSDocItem With {.IMDocID = CStr(oRow("IMDocID")), .FilePath = CStr(oRow("Filepath")), .Type = CStr(oRow("TYPE")),
                                                  .DocumentName = CStr(oRow("DocumentName")), .TrackReference = CInt(oRow("TrackReference"))})
                End If
            Next
            If oDocs.Count = 0 Then Exit Sub
            moDocumentProcessor.MatterCode = txtCase.Text.Trim
            moDocumentProcessor.Documents = oDocs
            moDocumentProcessor.DocumentOpen()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Checks and pickers"

    ''' <summary>
    ''' True when the entry can be saved: it has a date, its due date is not before it, and the
    ''' times are times.
    ''' </summary>
    Private Function ValidateInvalidError() As Boolean
        lblErrorMessage.Content = String.Empty
        If txtDate.EditValue Is Nothing Then
            lblErrorMessage.Content = ResCode.GetResourceString("EnterDate")
            Return False
        End If
        If txtDueDate.EditValue IsNot Nothing AndAlso txtDueDate.EditValue.Value.Date < txtDate.EditValue.Value.Date Then
            lblErrorMessage.Content = ResCode.GetResourceString("CantSetDueDateError")
            Return False
        End If
        Dim dTime As Date
        For Each sTime As String In {txtStartTime.Text, txtEndTime.Text, txtTime.Text}
            If Not String.IsNullOrEmpty(sTime) AndAlso Not Date.TryParse(sTime, dTime) Then
                lblErrorMessage.Content = ResCode.GetResourceString("InvalidTime", sTime)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' "Name" and "Description" of the matter typed (ValidateEnteredCase); Nothing for none.
    ''' </summary>
    Private Function ValidateCaseCode() As String
        If String.IsNullOrEmpty(txtCase.Text.Trim) Then Return Nothing
        Dim oCheck As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ValidateEnteredCase"), {New OleDbParameter("@Code", txtCase.Text.Trim)}, True)
        If oCheck Is Nothing OrElse Convert.ToString(oCheck) = "0" Then Return Nothing
        Dim dtMatter As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetMatterDatailsForTimeDayBook"), {New OleDbParameter("@Matter", txtCase.Text.Trim)})
        If dtMatter Is Nothing OrElse dtMatter.Rows.Count = 0 Then Return Nothing
        Return dtMatter.Rows(0)("Name").ToString.Trim & Environment.NewLine & dtMatter.Rows(0)("MatterDecription").ToString.Trim
    End Function

    ''' <summary>
    ''' The action code's description (ValidateEnteredActionCode); "0" for a code that is not one.
    ''' </summary>
    Private Function ValidateActionCode() As String
        Return Convert.ToString(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ValidateEnteredActionCode"), {New OleDbParameter("@ActionCode", txtActionCode.Text.Trim)}, True))
    End Function

    ''' <summary>
    ''' Picks the matter in the matter search; a matter that is open unlocks the window again.
    ''' </summary>
    Private Sub LoadCasePopup()
        Dim o As KHWPFMatSearch.MatterListEntry = Nothing
        Globals.DoMatterSearch(Window.GetWindow(Me), o)
        If o Is Nothing Then Exit Sub
        txtCase.Text = o.Matter
        _CaseCode = o.Matter
        lblCaseDescription.Text = o.Name & Environment.NewLine & o.Description
        ClosedCaseCheck(ValidateCaseCode() IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Picks the action code in the action search.
    ''' </summary>
    Private Sub LoadActionCodePopup()
        Dim oSearch As New frmActionSearch(txtActionCode.Text.Trim) With {.Owner = Window.GetWindow(Me)}
        If oSearch.ShowDialog() = True Then
            txtActionCode.Text = frmActionSearch.code
            lblActionDescription.Text = frmActionSearch.Description
        End If
    End Sub

    Private Sub btnAction1_Click(sender As Object, e As RoutedEventArgs) Handles btnAction1.Click
        LoadActionCodePopup()
    End Sub

    ''' <summary>
    ''' A matter that is closed, or not one, takes no save and no change of attachments.
    ''' </summary>
    Private Sub ClosedCaseCheck(ByVal bCaseOpen As Boolean)
        btnSave.IsEnabled = bCaseOpen
        bSave.IsEnabled = bCaseOpen
        For Each oItem As DevExpress.Xpf.Bars.BarItem In {bAddAttachment, bAddLinktoFolder, bChangeAttachment, bDeleteAction, bCut, bpaste, bAddDocument, bAddLinkDocument, bModifyDocument, bDeleteDocument, bAddAction, bUpdateAction, bDelete}
            oItem.IsEnabled = bCaseOpen
        Next
    End Sub

#End Region

#Region "Saving"

    ''' <summary>
    ''' The Save button saves through the same checks as the ribbon's Save and then closes the
    ''' window; ticking Complete saves and keeps it open.
    ''' </summary>
    Private Sub btnSave_Click_1(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        mbSaved = False
        bSave_ItemClick(sender, Nothing)
        If mbSaved AndAlso sender IsNot PComplete Then Me.Close()
    End Sub

    Private mbSaved As Boolean = False

    ''' <summary>
    ''' Writes the entry (CCModifyDiaryDetails); a new one is inserted (CCInsertDiaryDetails) and takes the
    ''' id returned and its owner's delegation. The opener and any page showing the action are told its id.
    ''' </summary>
    Private Sub SaveDiary()
        Try
            Dim dDate As Date = Globals.GetUTCTime(If(txtDate.EditValue, Date.Today))
            Dim oDueDate As Object = If(txtDueDate.EditValue.HasValue, CObj(Globals.GetUTCTime(txtDueDate.EditValue.Value)), DBNull.Value)
            Dim sPriority As String = If(PHigh.IsChecked, "H", If(PLow.IsChecked, "L", "N"))
            Dim sPublish As String = If(RaPublish.IsChecked, "P", If(RaExport.IsChecked, "E", If(RaAll.IsChecked, "A", "N")))
            Dim sCategory As String = GetCategory()
            Dim sSubject As String = If(sCategory = "T" AndAlso txtSubject.Text.Trim = "", txtCaller.Text, txtSubject.Text)
            Dim oResult As New OleDbParameter("@Result", 0) With {.Size = 100, .Direction = ParameterDirection.Output}
            Dim oParams As OleDbParameter() = {
                New OleDbParameter("@CASECODE", txtCase.Text.Trim),
                New OleDbParameter("@DATE", dDate),
                New OleDbParameter("@STATUS", If(PComplete.IsChecked, 1, 0)),
                New OleDbParameter("@ACTIONCODE", txtActionCode.Text.Trim),
                New OleDbParameter("@ACTIONSTATUS", If(lkActionStatus.EditValue, DBNull.Value)),
                New OleDbParameter("@ACTIONTYPE", sCategory),
                New OleDbParameter("@PROCESSTYPE", DBNull.Value),
                New OleDbParameter("@FNCODE", If(lkFeeHandler.EditValue, CurrentUser.msCurrentHandler)),
                New OleDbParameter("@TEAMCODE", If(lkTeam.EditValue, CurrentUser.msCurrentHandlerTeam)),
                New OleDbParameter("@TEXT1", txtnotes.Text),
                New OleDbParameter("@TEXT2", txtOtherNotes.Text),
                New OleDbParameter("@DELEGATEDFNR", DBNull.Value),
                New OleDbParameter("@DELEGATEDDATE", DBNull.Value),
                New OleDbParameter("@DELEGATEDBACKDATE", DBNull.Value),
                New OleDbParameter("@DEFERRED", DBNull.Value),
                New OleDbParameter("@DUEDATE", oDueDate),
                New OleDbParameter("@PUBLISH", sPublish),
                New OleDbParameter("@DYSTARTTIME", If(txtStartTime.Text.Trim = "", Globals.ConvertToShortTime(Now), txtStartTime.Text.Trim)),
                New OleDbParameter("@DYENDTIME", If(txtEndTime.Text.Trim = "", CObj(DBNull.Value), txtEndTime.Text.Trim)),
                New OleDbParameter("@DURATION", 0),
                New OleDbParameter("@ACTIONID", actionid),
                New OleDbParameter("@ORGINALACTIONID", 0),
                New OleDbParameter("@PRIORITY", sPriority),
                New OleDbParameter("@HIGHLIGHTED", If(PMileStone.IsChecked, "Y", "N")),
                New OleDbParameter("@MILESTEONETYPE", DBNull.Value),
                New OleDbParameter("@ATTACHMENTS", If(dtAttchment IsNot Nothing AndAlso dtAttchment.Rows.Count > 0, "Y", "N")),
                New OleDbParameter("@PROCESSSTATUS", If(PProcesseds.IsChecked, 1, 0)),
                New OleDbParameter("@WORKPROCESS", 0),
                New OleDbParameter("@BILLABLE", If(PBillable.IsChecked, 1, 0)),
                New OleDbParameter("@BILLDESCRIPTION", DBNull.Value),
                New OleDbParameter("@EMAILADDRESS", DBNull.Value),
                New OleDbParameter("@ADDRESSTO", DBNull.Value),
                New OleDbParameter("@CCTo", DBNull.Value),
                New OleDbParameter("@BCCTo", DBNull.Value),
                New OleDbParameter("@EMAIL", DBNull.Value),
                New OleDbParameter("@SUBJECT", sSubject),
                New OleDbParameter("@DELEGATIONSTATUS", 0),
                New OleDbParameter("@DRAFTBILLNO", DBNull.Value),
                New OleDbParameter("@CHEQUEREQNO", DBNull.Value),
                New OleDbParameter("@TxmSent", 0),
                New OleDbParameter("@Location", txtLocation.Text.Trim),
                New OleDbParameter("@HearingType", If(cmbHiringType.EditValue, DBNull.Value)),
                New OleDbParameter("@ForCopy", DBNull.Value),
                New OleDbParameter("@TxmDate", DBNull.Value),
                New OleDbParameter("@TxmSeqNo", DBNull.Value),
                New OleDbParameter("@Flag", If(lkFlag.EditValue, 0)),
                New OleDbParameter("@KYC", If(PKYC.IsChecked, "Y", "N")),
                oResult}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement(If(actionid = 0, "CCInsertDiaryDetails", "CCModifyDiaryDetails")), oParams, True)

            If actionid = 0 Then
                Integer.TryParse(Convert.ToString(oResult.Value), actionid)
                InsertDelegation("Y", "Created", Convert.ToString(If(lkFeeHandler.EditValue, CurrentUser.msCurrentHandler)), Convert.ToString(lkTeam.EditValue))
            End If
            ActionStatus = "Modify"
            CompleteActionStatus = If(PComplete.IsChecked, "1", "0")
            msOriginalSubject = txtSubject.Text
            lblActionid.Content = actionid.ToString
            mbSaved = True

            MyDialogResult = True
            RaiseEvent ReloadAction(actionid)
            If oTasksAddActionData IsNot Nothing AndAlso oTasksAddActionData.oTaskAddActionResult IsNot Nothing Then
                oTasksAddActionData.DialogResult = True
                oTasksAddActionData.OriginalActionID = actionid
                oTasksAddActionData.Text1 = txtnotes.Text
                oTasksAddActionData.Subject = txtSubject.Text
                oTasksAddActionData.oTaskAddActionResult.RaiseResult(oTasksAddActionData)
            End If
            If oCDI IsNot Nothing AndAlso Globals.DoNotReloadGrids Then oCDI.Reload()
        Catch ex As Exception
            Application.LogHandledError(ex)
            lblErrorMessage.Content = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Leaves a new entry unsaved: anything already stored for it (its attachments) goes, and the
    ''' caller is told nothing was added.
    ''' </summary>
    Private Sub CancelAction()
        If ActionStatus = "ADD" AndAlso actionid <> 0 Then
            DiaryItem.DeleteAction(actionid)
        End If
        MyDialogResult = False
        If mbFormIsModal Then Me.DialogResult = False
        If oTasksAddActionData IsNot Nothing AndAlso oTasksAddActionData.oTaskAddActionResult IsNot Nothing Then
            oTasksAddActionData.DialogResult = False
            oTasksAddActionData.oTaskAddActionResult.RaiseResult(oTasksAddActionData)
        End If
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
        If IsLoaded Then Me.Close()
    End Sub

    ''' <summary>
    ''' Completing the action from the ribbon ticks Complete, which saves it.
    ''' </summary>
    Private Sub dpActionUpdate_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles dpActionUpdate.ItemClick
        PComplete.IsChecked = True
    End Sub

    ''' <summary>
    ''' A note typed in the notes popup is added to the action's notes, dated.
    ''' </summary>
    Private Sub dpActionNote_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles dpActionNote.ItemClick
        txtExtraNotes.Text = String.Empty
        PopupNotes.IsOpen = True
    End Sub

    Private Sub btnNotesOk_Click(sender As Object, e As RoutedEventArgs) Handles btnNotesOk.Click
        PopupNotes.IsOpen = False
        If String.IsNullOrEmpty(txtExtraNotes.Text) Then Exit Sub
        txtnotes.Text = txtnotes.Text & If(txtnotes.Text = "", "", Environment.NewLine) & Date.Now.ToString("g") & " " & CurrentUser.msCurrentHandler & ": " & txtExtraNotes.Text
    End Sub

    Private Sub btnNotesCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnNotesCancel.Click
        PopupNotes.IsOpen = False
    End Sub

    Private Sub dpActionGenerateDoc_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles dpActionGenerateDoc.ItemClick
        If actionid = 0 Then Exit Sub
        If Not Globals.DocGenExists() Then
            Globals.DocGenMissing(Me)
            Exit Sub
        End If
        If Globals.GenerateDoc(actionid, CurrentUser.msCurrentHandler, Me) Then
            DiaryAttachmentgridbind(actionid)
            RaiseEvent ReloadAction(actionid)
        End If
    End Sub

#End Region

#Region "Attachments"

    ''' <summary>
    ''' The action's attachments (CCFetchDiaryAttachments).
    ''' </summary>
    Private Sub DiaryAttachmentgridbind(ByVal nActionID As Integer)
        dtAttchment = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), {New OleDbParameter("@DIARYID", nActionID)})
        gvDiaryAttachment.ItemsSource = dtAttchment
    End Sub

    ''' <summary>
    ''' The properties of one of the action's attachments.
    ''' </summary>
    Private Sub ModifyDocument(ByVal nTrackReference As Integer)
        For Each oRow As DataRow In dtAttchment.Rows
            If CInt(oRow("TRACKREFERENCE")) = nTrackReference Then
                Dim sSubject As String = txtSubject.Text
                If CACommon.ModifyDocument(nTrackReference, oRow("TYPE").ToString.Trim, oRow("FILEPATH").ToString.Trim, actionid, sSubject, GetCategory(), Me) Then
                    DiaryAttachmentgridbind(actionid)
                End If
                Exit For
            End If
        Next
    End Sub

    Private Function FocusedTrackReference() As Integer
        Dim oValue As Object = gvDiaryAttachment.GetFocusedRowCellValue("TRACKREFERENCE")
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CInt(oValue)
    End Function

    Private Sub HistoryDocument(ByVal nTrackReference As Integer)
        Dim oHistoryWindow As DocumentHistoryWindow = Nothing
        Try
            oHistoryWindow = New DocumentHistoryWindow(DocumentListItem.GetDocument(nTrackReference)) With {.Owner = Me}
            oHistoryWindow.msTempFolder = Globals.CreateATempFolder(False)
            oHistoryWindow.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        Finally
            If oHistoryWindow IsNot Nothing Then oHistoryWindow.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Attachments hang on the saved action: an entry not saved yet is saved first. False when it still has no id.
    ''' </summary>
    Private Function SavedFirst(sender As Object) As Boolean
        If actionid = 0 Then bSave_ItemClick(sender, Nothing)
        Return actionid <> 0
    End Function

    ''' <summary>
    ''' A file picked from disk is filed with the action; an entry not saved yet is saved first.
    ''' </summary>
    Private Sub bAddAttachment_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bAddAttachment.ItemClick, bAddDocument.ItemClick
        If Not SavedFirst(sender) Then Exit Sub
        Dim oDialog As New Forms.OpenFileDialog With {.Filter = "All files (*.*)|*.*", .Title = ResCode.GetResourceString("OpenFile")}
        If oDialog.ShowDialog(New Win32Wrapper(Me)) = Forms.DialogResult.OK Then
            AddAttachment(oDialog.FileName)
            RaiseEvent ReloadAction(actionid)
        End If
    End Sub

    ''' <summary>
    ''' A folder is linked to the action: an attachment of type FOL named after its path.
    ''' </summary>
    Private Sub bAddLinktoFolder_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bAddLinktoFolder.ItemClick, bAddLinkDocument.ItemClick
        If Not SavedFirst(sender) Then Exit Sub
        Dim oDialog As New Forms.FolderBrowserDialog()
        If oDialog.ShowDialog(New Win32Wrapper(Me)) = Forms.DialogResult.OK Then
            Dim nTrackReference As Long = Convert.ToInt64(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString())
            Globals.InsertDiaryAttachment(actionid, nTrackReference, txtCase.Text.Trim, String.Empty, "Link Folder " & oDialog.SelectedPath, oDialog.SelectedPath, "FOL", "GEN", Date.Now, CurrentUser.msCurrentHandler, Date.Now, CurrentUser.msCurrentHandler, "Y", String.Empty, "Capture", 0, 0, String.Empty)
            DiaryAttachmentgridbind(actionid)
            RaiseEvent ReloadAction(actionid)
        End If
    End Sub

    Private Sub bChangeAttachment_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bChangeAttachment.ItemClick, bModifyDocument.ItemClick
        Dim nTrackReference As Integer = FocusedTrackReference()
        If nTrackReference <> 0 Then ModifyDocument(nTrackReference)
    End Sub

    ''' <summary>
    ''' Deletes the focused attachment after the user confirms.
    ''' </summary>
    Private Sub bDeleteAction_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bDeleteAction.ItemClick, bDeleteDocument.ItemClick
        Dim nTrackReference As Integer = FocusedTrackReference()
        If nTrackReference = 0 Then Exit Sub
        Dim sButtons As New List(Of String) From {KHSkin.GetResourceString("YesButton"), KHSkin.GetResourceString("NoButton")}
        If Globals.ShowMessage(Me, ResCode.GetResourceString("ConfirmDeleteAttachment"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, sButtons, Nothing, 2) <> 1 Then Exit Sub
        DiaryItemAtt.DeleteAttachment(nTrackReference, Convert.ToString(gvDiaryAttachment.GetFocusedRowCellValue("FILEPATH")).Trim, Me)
        DiaryAttachmentgridbind(actionid)
        RaiseEvent ReloadAction(actionid)
    End Sub

    ''' <summary>
    ''' Keeps the selected attachments for a paste on this or another action; a cut removes them
    ''' here once pasted.
    ''' </summary>
    Private Sub KeepSelectedAttachments(ByVal sCopyOrCut As String)
        CACommon.dtCaseAttchment = Nothing
        If dtAttchment Is Nothing Then Exit Sub
        For Each nRow As Integer In gvDiaryAttachment.GetSelectedRowHandles
            If CACommon.dtCaseAttchment Is Nothing Then CACommon.dtCaseAttchment = dtAttchment.Clone
            For Each oRow As DataRow In dtAttchment.Rows
                If oRow("TRACKREFERENCE") = gvDiaryAttachment.GetCellValue(nRow, "TRACKREFERENCE") Then CACommon.dtCaseAttchment.ImportRow(oRow)
            Next
        Next
        If CACommon.dtCaseAttchment Is Nothing Then Exit Sub
        Clipboard.Clear()
        CACommon._CopyOrCut = sCopyOrCut
        bCut.Glyph = New BitmapImage(New Uri("pack://application:,,,/Images/" & If(sCopyOrCut = "Cut", "Cut1.png", "Cut.png"), UriKind.Absolute))
        bcopy.Glyph = New BitmapImage(New Uri("pack://application:,,,/Images/" & If(sCopyOrCut = "Copy", "CopyIcon1.png", "CopyIcon.png"), UriKind.Absolute))
        bpaste.IsEnabled = Not Globals.oMainWindow.moCurrentMatter.Closed
    End Sub

    Private Sub bCut_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bCut.ItemClick
        KeepSelectedAttachments("Cut")
    End Sub

    Private Sub bcopy_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bcopy.ItemClick
        KeepSelectedAttachments("Copy")
    End Sub

    Private Sub dpActionOpenAttachment_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles dpActionOpenAttachment.ItemClick
        If dtAttchment Is Nothing Then Exit Sub
        Dim oDocs As New List(Of NSDocItem)
        For Each nRow As Integer In gvDiaryAttachment.GetSelectedRowHandles
            If Convert.ToString(gvDiaryAttachment.GetCellValue(nRow, "TYPE")).Trim = "FOL" Then Continue For
            oDocs.Add(New NSDocItem With {.IMDocID = Convert.ToString(gvDiaryAttachment.GetCellValue(nRow, "IMDocID")), .FilePath = Convert.ToString(gvDiaryAttachment.GetCellValue(nRow, "FILEPATH")).Trim,
                                          .Type = Convert.ToString(gvDiaryAttachment.GetCellValue(nRow, "TYPE")).Trim.ToUpper, .DocumentName = Convert.ToString(gvDiaryAttachment.GetCellValue(nRow, "NAME")),
                                          .TrackReference = CInt(gvDiaryAttachment.GetCellValue(nRow, "TRACKREFERENCE"))})
        Next
        If oDocs.Count = 0 Then Exit Sub
        moDocumentProcessor.MatterCode = txtCase.Text.Trim
        moDocumentProcessor.Documents = oDocs
        moDocumentProcessor.DocumentOpen()
    End Sub

    ''' <summary>
    ''' Compares the first two selected attachments (Workshare, Word or Litera) and attaches the
    ''' result to the action.
    ''' </summary>
    Private Sub CompareAttachments(ByVal sHow As String)
        If gvDiaryAttachment.SelectedItems Is Nothing OrElse gvDiaryAttachment.SelectedItems.Count < 2 Then Exit Sub
        Dim oItems(1) As NSDocItem
        For i As Integer = 0 To 1
            Dim oRow As DataRow = DirectCast(gvDiaryAttachment.SelectedItems(i), DataRowView).Row
            oItems(i) = New NSDocItem With {.IMDocID = oRow("IMDocID").ToString, .FilePath = oRow("FILEPATH").ToString.Trim, .Type = oRow("TYPE").ToString.Trim.ToUpper,
                                            .DocumentName = oRow("DOCUMENT").ToString, .TrackReference = CInt(oRow("TRACKREFERENCE"))}
        Next
        Dim sTempFolder As String = Globals.CreateATempFolder(True)
        Dim sResult As String
        Select Case sHow
            Case "Workshare" : sResult = DocumentProcessor.CompareWorksharewithReturn(oItems(0), oItems(1), sTempFolder, Me)
            Case "Litera" : sResult = DocumentProcessor.CompareLiterawithReturn(oItems(0), oItems(1), sTempFolder, Me)
            Case Else : sResult = DocumentProcessor.CompareWordwithReturn(oItems(0), oItems(1), sTempFolder, Me)
        End Select
        If sResult <> "" AndAlso NetworkSecurity.FileExists(sResult) Then
            If CACommon.DoPasteDocsToAction(New DataObject(DataFormats.FileDrop, New String() {sResult}), actionid, txtSubject.Text.Trim, Me) Then
                DiaryAttachmentgridbind(actionid)
            End If
        End If
    End Sub

    Private Sub CompareWithWorkshare()
        CompareAttachments("Workshare")
    End Sub

    Private Sub CompareWithWord()
        CompareAttachments("Word")
    End Sub

    Private Sub CompareWithLitera()
        CompareAttachments("Litera")
    End Sub

#End Region

#Region "Delegations"

    ''' <summary>
    ''' The action's delegations (CCFetchDiaryDelegations), shown on the Assignments page.
    ''' </summary>
    Private Sub DiaryDelegations(ByVal nActionID As Integer, ByVal nStatus As Integer, ByVal nAssignNo As Integer)
        Dim oParams As OleDbParameter() = {New OleDbParameter("@ACTIONID", nActionID), New OleDbParameter("@ASSIGNNO", nAssignNo), New OleDbParameter("@STATUS", nStatus)}
        dtDiaryDelegations = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryDelegations"), oParams)
        If dtDiaryDelegations Is Nothing Then dtDiaryDelegations = New DataTable
        gvAction.ItemsSource = dtDiaryDelegations
    End Sub

    ''' <summary>
    ''' Writes one delegation of the action (XMLDiaryDelegation), as the task list does.
    ''' </summary>
    Private Sub InsertDelegation(ByVal sOwner As String, ByVal sDelType As String, ByVal sHandler As String, ByVal sTeam As String)
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xDel As System.Xml.XmlElement = xmlDoc.CreateElement("del")
        xmlDoc.AppendChild(xDel)
        xDel.SetAttribute("actionid", actionid.ToString)
        xDel.SetAttribute("handler", sHandler)
        If Not String.IsNullOrEmpty(sTeam) Then xDel.SetAttribute("team", sTeam)
        xDel.SetAttribute("status", "0")
        xDel.SetAttribute("owner", sOwner)
        xDel.SetAttribute("delegate", Convert.ToString(If(lkFeeHandler.EditValue, CurrentUser.msCurrentHandler)))
        xDel.SetAttribute("delegatestatus", "0")
        xDel.SetAttribute("actiontype", GetCategory())
        xDel.SetAttribute("fromhandler", CurrentUser.msCurrentHandler)
        xDel.SetAttribute("deltype", sDelType)
        xDel.SetAttribute("crruser", CurrentUser.msCurrentHandler)
        Dim sResult As String = Convert.ToString(DBCode.ExecuteScalarStayConnected("XMLDiaryDelegation", New String() {xmlDoc.OuterXml}))
        If sResult <> "0" AndAlso sResult <> "" Then
            Globals.ShowMessage(Me, sResult, ResCode.GetResourceString("DelegateError"), MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
        End If
    End Sub

    ''' <summary>
    ''' Before a released delegation is deleted, the action is delegated back to its handler.
    ''' </summary>
    Private Sub DiaryDelegationInsert()
        InsertDelegation("Y", "Processed", Convert.ToString(If(lkFeeHandler.EditValue, CurrentUser.msCurrentHandler)), Convert.ToString(lkTeam.EditValue))
    End Sub

    ''' <summary>
    ''' Assigns the action to the handler picked in the assignment dialog: released to them, or
    ''' delegated with the note of the release before.
    ''' </summary>
    Private Sub bAddAction_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bAddAction.ItemClick
        If actionid = 0 Then Exit Sub
        Dim frmAssign As New TasksInsertActionAssignmentsDialog(False) With {.Owner = Me}
        If frmAssign.ShowDialog() <> True Then Exit Sub
        If TasksInsertActionAssignmentsDialog.ReleaseAction = ReleaseOption.BEFORE Then
            InsertDelegation("N", "Delegated", TasksInsertActionAssignmentsDialog.CCode, TasksInsertActionAssignmentsDialog.CTeam)
        Else
            InsertDelegation("Y", "Released", TasksInsertActionAssignmentsDialog.CCode, TasksInsertActionAssignmentsDialog.CTeam)
        End If
        DiaryDelegations(actionid, 2, 0)
    End Sub

    ''' <summary>
    ''' Changes the focused assignment: it goes, and the one picked in the dialog takes its place.
    ''' </summary>
    Private Sub bUpdateAction_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bUpdateAction.ItemClick
        Dim oAssignNo As Object = gvAction.GetFocusedRowCellValue("ASSIGNNO")
        If actionid = 0 OrElse oAssignNo Is Nothing Then Exit Sub
        Dim frmAssign As New TasksInsertActionAssignmentsDialog(False) With {.Owner = Me}
        If frmAssign.ShowDialog() <> True Then Exit Sub
        Dim oParams As OleDbParameter() = {New OleDbParameter("@ASSIGNNO", oAssignNo), New OleDbParameter("@CODE", lkFeeHandler.EditValue), New OleDbParameter("@ACTIONID", actionid)}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CCDeleteDiaryDelegations"), oParams, True)
        InsertDelegation("Y", "Released", TasksInsertActionAssignmentsDialog.CCode, TasksInsertActionAssignmentsDialog.CTeam)
        DiaryDelegations(actionid, 2, 0)
    End Sub

#End Region

#Region "Outlook"

    ''' <summary>
    ''' The action as an Outlook appointment (1) or task (3), shown for the user to keep.
    ''' </summary>
    Private Sub ShowInOutlook(ByVal nItemType As Integer)
        Try
            Dim oApp As Object = CaseDiaryPage.GetOutlook()
            If oApp Is Nothing Then Exit Sub
            Dim oItem As Object = oApp.CreateItem(nItemType)
            oItem.Subject = txtSubject.Text
            oItem.Body = txtCase.Text & Environment.NewLine & lblCaseDescription.Text & Environment.NewLine & "EvlavelID : " & actionid.ToString & Environment.NewLine & txtnotes.Text
            If nItemType = 1 Then
                oItem.Start = If(txtDate.EditValue, Date.Today)
                oItem.End = If(txtDueDate.EditValue, If(txtDate.EditValue, Date.Today))
                oItem.Location = txtLocation.Text
            Else
                oItem.DueDate = If(txtDueDate.EditValue, Date.Today)
            End If
            oItem.Save()
            oItem.Display()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bviaOutlook_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bviaOutlook.ItemClick
        ShowInOutlook(1)
    End Sub

    Private Sub bCreateOutlookTask_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bCreateOutlookTask.ItemClick
        ShowInOutlook(3)
    End Sub

#End Region

#Region "Images"

    Private Function Getimage(ByVal resourceName As String) As BitmapImage
        Return New BitmapImage(New Uri("pack://application:,,,/Images/Tasks/" & resourceName, UriKind.Absolute))
    End Function

    Private Function GetResourceName(ByVal sKey As String) As String
        Return CaseDiaryPage.GetResourceName(sKey)
    End Function

#End Region

End Class
