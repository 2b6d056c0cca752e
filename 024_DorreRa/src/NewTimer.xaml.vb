' Handles the toolbar actions of a diary action window: posting a new running timer entry to the
' daybook, printing an action report, emailing the action's attachments directly or through
' templates, showing an attachment's history, and keeping the first attachment's name in step with
' a changed subject. The posting, print and history handlers do their work only when the shared
' ClickState is 0, and they reset it to 0 afterwards. Print runs ProcessSubject before SaveDiary,
' so a subject change is either applied to the attachment and the database or the print is
' cancelled before anything is saved. Both email paths build the same NSDocItem list from
' attachment rows. The grid handler at the end supplies status icons.
Imports DorreRa.Globals
Imports System.Data
Imports System.Data.OleDb
Imports EvlaVel.Globals
Imports KHNetworkSecurity
Imports KHNetworkSecurity.NetworkSecurity
Imports KHSkins
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports DorreRa.FileSharingGlobals
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Only the value "Modify" makes ProcessSubject go past its early returns and reconcile the
    ''' subject with the attachment.
    ''' </summary>
    Private ActionStatus As String
    ''' <summary>
    ''' Created on the first email and then reused, so its owner window and temp folder persist
    ''' across later emails from this window.
    ''' </summary>
    Private moDocumentProcessor As DocumentProcessor
    ''' <summary>
    ''' When empty, both email paths fall back to the matter code of the main window's current
    ''' matter.
    ''' </summary>
    Private _CaseCode As String
    Private msTempFolder As String
    ''' <summary>
    ''' Used as the owner window for the rename prompt in ProcessSubject.
    ''' </summary>
    Private WithEvents m_oME As Window


    ''' <summary>
    ''' Posts a new daybook time entry for the case shown. The whole request is sent to the database
    ''' as one XML document, and the returned record is then filled in with the date and notes.
    ''' </summary>
    Private Sub dpActionPostTime_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles dpActionPostTime.ItemClick
        Dim sFEToUse As String
        Dim nRecordID As Integer
        ' Work is done only when ClickState is 0; the reset and the grid reload at the end run in
        ' either case.
        If ClickState = 0 Then
            Try
                ' The fee earner defaults to the current handler and is replaced by
                ' DaybookEntryDialog.msForFE whenever that is set.
                sFEToUse = CurrentUser.msCurrentHandler
                Dim dset As New DataSet

                Dim doc As New Xml.XmlDocument
                Dim pi As Xml.XmlElement

                ' Every value travels as an attribute on a single root element named tdb, and the
                ' serialized document becomes the only query parameter.
                pi = doc.CreateElement("tdb")
                doc.AppendChild(pi)

                Dim nodeAtt = doc.CreateAttribute("matter")
                nodeAtt.Value = txtCase.Text.Trim
                pi.Attributes.SetNamedItem(nodeAtt)

                nodeAtt = doc.CreateAttribute("feeearner")
                If Not String.IsNullOrEmpty(DaybookEntryDialog.msForFE) Then
                    sFEToUse = DaybookEntryDialog.msForFE
                End If
                nodeAtt.Value = sFEToUse
                pi.Attributes.SetNamedItem(nodeAtt)

                ' The entry is sent with zero minutes, stopwatchstatus 1 and recordid 0, and the
                ' bypass and addnew flags are all sent as 1.
                nodeAtt = doc.CreateAttribute("minutes")
                nodeAtt.Value = "0"
                pi.Attributes.SetNamedItem(nodeAtt)

                nodeAtt = doc.CreateAttribute("stopwatchstatus")
                nodeAtt.Value = "1"
                pi.Attributes.SetNamedItem(nodeAtt)

                nodeAtt = doc.CreateAttribute("recordid")
                nodeAtt.Value = "0"
                pi.Attributes.SetNamedItem(nodeAtt)

                nodeAtt = doc.CreateAttribute("updatebypass")
                nodeAtt.Value = "1"
                pi.Attributes.SetNamedItem(nodeAtt)

                nodeAtt = doc.CreateAttribute("deletebypass")
                nodeAtt.Value = "1"
                pi.Attributes.SetNamedItem(nodeAtt)

                nodeAtt = doc.CreateAttribute("addnew")
                nodeAtt.Value = "1"
                pi.Attributes.SetNamedItem(nodeAtt)

                Dim params(0) As OleDb.OleDbParameter
                params(0) = New OleDb.OleDbParameter("@xml", OleDb.OleDbType.VarWChar, -1)
                ' Value holds a string copy of the XML at this moment, so later attribute changes
                ' reach the query only if the parameter is rebuilt, which the retry branch below
                ' does.
                params(0).Value = doc.OuterXml

                ' bTryAgain is cleared at the top of every pass, so another pass happens only if
                ' UpdateDayBookEntry sets it through its last argument.
                Dim bTryAgain As Boolean = True
                While bTryAgain
                    nRecordID = 0
                    bTryAgain = False
                    dset = DBCode.moKHD.FillDataSet(ResCode.GetSQLStatement("AddTimeDayBook"), params, True)
                    If Not dset Is Nothing Then
                        If dset.Tables.Count > 0 Then
                            If dset.Tables(0).Rows.Count > 0 Then
                                ' The new record's id is read from the first row of the first
                                ' table; an empty result leaves it at 0.
                                nRecordID = Convert.ToInt32(dset.Tables(0).Rows(0)("RecordID"))
                                ' The date falls back to today when none is picked. The notes are
                                ' trimmed and capped: 999 characters or fewer pass whole, and
                                ' longer text keeps its first 1000 (1500 gives 1000). If the
                                ' update reports failure, the record just created is deleted, so
                                ' no half-filled entry is left behind.
                                If Not NewTimerPopup.UpdateDayBookEntry(CInt((dset.Tables(0).Rows(0)("RecordID"))), CDate(IIf(txtDate.DateTime Is Nothing, Date.Today, txtDate.DateTime)), CStr(txtnotes.Text.Trim().Substring(0, IIf(txtnotes.Text.Trim().Length <= 999, txtnotes.Text.Trim().Length, 1000))), GetWindow(Me), bTryAgain) Then
                                    NewTimerPopup.DeleteDaybook(New List(Of Integer) From {Convert.ToInt32(dset.Tables(0).Rows(0)("RecordID"))}, GetWindow(sender), False)
                                End If
                            End If
                        End If
                        ' The dataset is disposed and dropped after each pass; any error while
                        ' doing so is ignored.
                        Try
                            dset.Dispose()
                        Catch
                        End Try
                        Try
                            dset = Nothing
                        Catch
                        End Try
                    End If
                    ' Before a retry the matter is refreshed from the daybook record with the same
                    ' id, so the resend uses the stored matter rather than the text box. A MATTER
                    ' of "~" marks a matterless entry and is sent as an empty string.
                    If bTryAgain Then
                        Try
                            If Not String.IsNullOrEmpty(DaybookEntryDialog.msForFE) Then
                                sFEToUse = DaybookEntryDialog.msForFE
                            End If
                            ' The full daybook for the chosen fee earner is scanned for the record
                            ' id returned by the last pass.
                            Dim daybookItems As List(Of TimerPopupDaybookItem) = NewTimerPopup.FullDaybookFor(sFEToUse)
                            For Each daybookItem As TimerPopupDaybookItem In daybookItems
                                If daybookItem.RecordID = nRecordID Then
                                    'We want to check for this particular item the MATTER.
                                    nodeAtt = pi.Attributes.GetNamedItem("matter")
                                    If daybookItem.MATTER = "~" Then
                                        'We have null'ed this out because it is matterless.
                                        nodeAtt.Value = String.Empty
                                    Else
                                        nodeAtt.Value = daybookItem.MATTER
                                    End If
                                End If
                            Next
                            ' The fee earner is worked out again with the same rule as before: the
                            ' override if it is set, otherwise the current handler.
                            nodeAtt = pi.Attributes.GetNamedItem("feeearner")
                            If String.IsNullOrEmpty(DaybookEntryDialog.msForFE) Then
                                sFEToUse = CurrentUser.msCurrentHandler
                            End If
                            nodeAtt.Value = sFEToUse

                            ' The parameter is rebuilt from the edited document, because the
                            ' earlier one still holds the old XML text.
                            params(0) = New OleDb.OleDbParameter("@xml", OleDb.OleDbType.VarWChar, -1)
                            params(0).Value = doc.OuterXml
                        Catch

                        End Try

                    End If

                End While

            Catch ex As Exception
                ' Any failure, including a failed insert, is logged, and the method still goes on
                ' to reset ClickState and reload the grid.
                Application.LogHandledError(ex)
            End Try
        ElseIf System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
            System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                                                             Dim produceValue As New Func(Of Integer)(Function() 7)
                                                                                                             produceValue.Invoke()
                                                                                                         End Sub))
        End If
        ClickState = 0
        ' The daybook grid is reloaded even when nothing was posted, so it always reflects what is
        ' in the database.
        NewTimerPopup.ReloadDaybookGrid(True)
    End Sub

    ''' <summary>
    ''' Prints the action report. Before printing, the action code is validated, the subject is
    ''' reconciled with the attachment, and the diary is saved, so the report shows stored data.
    ''' </summary>
    Private Sub dpPrint_ItemClick(sender As Object, e As ItemClickEventArgs) Handles dpPrint.ItemClick
        Try
            If ClickState = 0 Then
                BusyOrNot.SetBusy()
                ' An empty code is never validated, because a cleared action stores no code at
                ' all.
                If Not String.IsNullOrEmpty(txtActionCode.Text) Then
                    'We only launch the action popup if the entry is an actual code. It is possible for a user to clear the action, and NO code is stored in the DB - we dont need to validate that.
                    'Indeed we CANT validate that because it is null!
                    Dim sValid As String = ValidateActionCode()
                    'Before anything else do we need to validate the actioncode?
                    If sValid = "0" Then
                        ' A validation result of "0" opens the action code lookup instead of
                        ' printing.
                        LoadActionCodePopup()
                        Exit Sub
                    End If
                End If

                'Before anything else, we need to be sure that we don't force the user to go to lookups each time.
                If ProcessSubject() = False Then
                    ' A False result means the user was told that the file is open or could not be
                    ' renamed, so the save and the print are both skipped.
                    Exit Sub
                End If
                SaveDiary()
                Dim params(0) As OleDb.OleDbParameter
                params(0) = New OleDb.OleDbParameter("@reportname", "Action Report")
                ' The report id is looked up by the report name; a missing result becomes 0 before
                ' it is passed on.
                Dim oLongIDType As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), params, True)

                ' The action id is passed to the report as a single "ActionId;<id>" parameter
                ' string.
                Dim FullScreen = New obdanor.DynamicParameter(CInt(IIf(oLongIDType = Nothing, 0, Convert.ToInt64(oLongIDType))), Nothing, Nothing, Nothing, "ActionId;" & Convert.ToString(Me.actionid), "Yes", "", True)
                FullScreen.Owner = Window.GetWindow(Me)
                FullScreen.ShowDialog()
            ElseIf System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                                                                 Dim produceValue As New Func(Of Integer)(Function() 7)
                                                                                                                 produceValue.Invoke()
                                                                                                             End Sub))
            End If
            ClickState = 0
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Emails the action's attachments. The attachment table is rebound for the current action
    ''' first, so the email uses the stored rows rather than whatever the grid showed.
    ''' </summary>
    Private Sub dpActionEmail_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles dpActionEmail.ItemClick
        Dim sSubject As String = String.Empty
        Dim sMatter As String

        DiaryAttachmentgridbind(actionid)
        Dim docItems As New List(Of NSDocItem)
        If dtAttchment IsNot Nothing AndAlso dtAttchment.Rows.Count > 0 Then
            For Each dr As DataRow In dtAttchment.Rows
                Dim docItem As New NSDocItem
                With docItem
                    .IMDocID = dr("IMDocID").ToString
                    .FilePath = dr("FilePath").ToString
                    .Type = dr("TYPE").ToString.Trim.ToUpper
                    .DocumentName = dr("Document").ToString
                    ' TrackReference is converted to an integer, while the other fields are copied
                    ' as text; TYPE is trimmed and upper-cased.
                    .TrackReference = CInt(dr("TrackReference"))
                End With
                docItems.Add(docItem)
            Next
        End If

        ' The processor is created only once; it gets this window as owner and a fresh temp folder
        ' for the documents it writes out.
        If (moDocumentProcessor Is Nothing) Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
            ' make a temp location for the temp documents
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If
        If String.IsNullOrEmpty(_CaseCode) Then
            sMatter = Globals.oMainWindow.moCurrentMatter.MatterCode
        Else
            sMatter = _CaseCode
        End If
        moDocumentProcessor.MatterCode = sMatter
        ' No recipient and an empty subject are set, so only the body, from
        ' FetchActionTextForEmail, and the documents are filled in.
        moDocumentProcessor.OverrideSendTo = ""
        moDocumentProcessor.OverrideSubject = sSubject
        moDocumentProcessor.OverrideBody = FetchActionTextForEmail()
        moDocumentProcessor.Documents = docItems
        moDocumentProcessor.DocumentEmail()

    End Sub

    ''' <summary>
    ''' Sends the template emails linked to the action code.
    ''' </summary>
    Private Sub dpActionEmailTemplate_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles dpActionEmailTemplate.ItemClick
        Dim sActionCode As String = txtActionCode.Text
        ' Any answer other than 1 from HasTemplateEmails means the code has no templates, so the
        ' user is offered a plain email instead.
        If DBCode.ExecuteScalarStayConnected("HasTemplateEmails", {sActionCode}) <> 1 Then
            Dim dsBoxes As New List(Of String)
            dsBoxes.Add(ResCode.GetResourceString("NoTemplateEmailYes"))
            dsBoxes.Add(KHSkin.GetResourceString("CancelButton"))
            Dim result = ShowMessage(GetWindow(Me), ResCode.GetResourceString("NoTemplateEmail"), ResCode.GetResourceString("NoTemplateEmailHeader"), MessageDialog.IconType.Question, dsBoxes, Nothing, 1)
            ' Choosing the first button sends a plain email and then still carries on to the
            ' template step below; any other choice leaves without sending anything.
            If result = 1 Then
                Try
                    dpActionEmail_ItemClick(sender, e)
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            Else
                Exit Sub
            End If
        End If

        ' For an Integer, comparing with Nothing compares with 0, so the template step is skipped
        ' when there is no saved action.
        If actionid <> Nothing Then
            ProcessTemplateEmails(actionid)
        End If
    End Sub

    ''' <summary>
    ''' Builds the document list from the rows currently bound to the attachment grid, not from a
    ''' fresh query, and passes it with the matter and action code to
    ''' DiaryItem.PrepareTemplateEmails.
    ''' </summary>
    Private Sub ProcessTemplateEmails(ByVal nActionID As Integer)
        Dim di As New DiaryItem
        di.ActionID = nActionID

        Dim docItems As New List(Of NSDocItem)

        ' An action id of 0 leaves the list empty, so template emails are prepared without
        ' attachments.
        If nActionID <> Nothing Then
            Dim dt = CType(gvDiaryAttachment.ItemsSource, DataTable)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim docItem As New NSDocItem
                    With docItem
                        .IMDocID = dr("IMDocID").ToString
                        .FilePath = dr("FilePath").ToString
                        .Type = dr("TYPE").ToString.Trim.ToUpper
                        .DocumentName = dr("Document").ToString
                        .TrackReference = CInt(dr("TrackReference"))
                    End With
                    docItems.Add(docItem)
                Next
            End If
        End If
        ' The matter falls back to the main window's current matter when no case code is set, the
        ' same as in the plain email path.
        di.PrepareTemplateEmails(docItems, If(String.IsNullOrEmpty(_CaseCode), Globals.oMainWindow.moCurrentMatter.MatterCode, _CaseCode), txtActionCode.Text)

    End Sub

    ''' <summary>
    ''' Shows history for the attachment focused in the grid.
    ''' </summary>
    Private Sub bHistory_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bHistory.ItemClick

        Try
            If ClickState = 0 Then
                ' Each attachment row whose TRACKREFERENCE equals the focused row's value is
                ' passed to HistoryDocument, so duplicate references would open history more than
                ' once.
                For Each Row As DataRow In dtAttchment.Rows
                    If Row("TRACKREFERENCE") = gvDiaryAttachment.GetFocusedRowCellValue("TRACKREFERENCE") Then
                        HistoryDocument(Row("TRACKREFERENCE"))
                    End If
                Next
            ElseIf System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
                System.Windows.Application.Current.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                                                                 Dim produceValue As New Func(Of Integer)(Function() 7)
                                                                                                                 produceValue.Invoke()
                                                                                                             End Sub))
            End If
            ClickState = 0
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the caller may continue and False when it must stop. It returns early with
    ''' True when the subject is unchanged, when the window is not in Modify mode, or when there is
    ''' no saved action.
    ''' </summary>
    Private Function ProcessSubject() As Boolean
        'If the users text (in the subject box) is different to the subject stored with the action
        'item (in dtaction) then we must ask the user if they want the action item renamed or not.
        'Only attachments which have a filename the same as the action item's subject, are changed.
        'A user prompt is not required if the action subject and attachment name are the same when first loaded.

        Dim nTrackReference As Integer

        Dim dtResult As Integer
        Dim sOptions As List(Of String)
        Dim moForm As Window
        Dim bAskAgain As Boolean, bSettingsON As Boolean = False


        ' For a message entry, a non-blank subject is also copied into the caller field before the
        ' change check.
        If CMessage.IsChecked AndAlso Not String.IsNullOrEmpty(txtSubject.Text) AndAlso Not txtSubject.Text.Trim() = "" Then
            txtCaller.Text = txtSubject.Text
        End If

        If txtSubject.Text = msOriginalSubject Then
            Return True
        End If
        Try
            If Not ActionStatus = "Modify" Then
                ' Window which allows users to view attachments
                'can have subject renamed.
                Return True
            Else
                If actionid = 0 Then
                    Return True
                Else

                    Dim sFileName As String = String.Empty
                    Dim bFileExists As Boolean = False
                    Dim bFileInUse As Boolean = False


                    ' Only the first attachment row is considered: its file path and track
                    ' reference drive the rename.
                    If TypeOf (gvDiaryAttachment.ItemsSource) Is DataTable AndAlso Not TryCast(gvDiaryAttachment.ItemsSource, DataTable).Rows Is Nothing AndAlso TryCast(gvDiaryAttachment.ItemsSource, DataTable).Rows.Count > 0 Then

                        sFileName = gvDiaryAttachment.GetCellValue(0, "FILEPATH").ToString
                        nTrackReference = CInt(gvDiaryAttachment.GetCellValue(0, "TRACKREFERENCE"))

                        Try
                            ' If the existence check throws, the file is treated as missing, so
                            ' the in-use checks below are skipped.
                            bFileExists = FileExists(sFileName)
                        Catch
                        End Try
                    End If
                    'The subject and attahcment has changed. Now we have to check if its the first attachment then.
                    Dim params(3) As OleDb.OleDbParameter
                    params(0) = New OleDb.OleDbParameter("@ActionID", actionid)
                    params(1) = New OleDb.OleDbParameter("@Text", txtSubject.Text.Trim())
                    params(2) = New OleDb.OleDbParameter("@From", "Case Diary")
                    params(3) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)

                    ' The result decides the path: 1 renames without asking and stores setting
                    ' "Y", 2 changes nothing, and any other value asks the user first.
                    Dim Result As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DocumentManagerGetDocDetails"), params, True)

                    If Result = 1 Then
                        If Not String.IsNullOrEmpty(txtSubject.Text.Trim()) Then
                            If bFileExists Then
                                ' A file whose attributes cannot be reset to Normal counts as in
                                ' use. Otherwise bFileInUse is set to True before FileIsInUse
                                ' runs, so a check that throws also leaves the file marked as in
                                ' use.
                                Try
                                    FileSetAttributes(sFileName, IO.FileAttributes.Normal)
                                Catch
                                    bFileInUse = True
                                End Try
                                If Not bFileInUse Then
                                    Try
                                        bFileInUse = True
                                        bFileInUse = FileIsInUse(sFileName)
                                    Catch
                                    End Try
                                End If
                            End If
                            ' An open file stops everything: the user sees its path, nothing is
                            ' renamed or saved, and False is returned.
                            If bFileInUse = True Then
                                'we suddenly need to know if the file is open and if a new name is going to be alllowed. Dont go on - throw error here.
                                Dim options2 As New List(Of String)
                                options2.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(GetWindow(Me), ResCode.GetResourceString("FileOpen", New String() {sFileName}), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Exclamation, options2, Nothing, 1)
                                Return False
                            Else
                                'Option 2: the subject and attachment have changed in the first attachment.
                                If gvDiaryAttachment.GetCellValue(0, "DOCUMENT") IsNot Nothing AndAlso gvDiaryAttachment.GetCellValue(0, "DOCUMENT").ToString.Trim <> txtSubject.Text.Trim Then

                                    If RenameDocument(nTrackReference, txtSubject.Text.Trim) = False Then
                                        Dim options2 As New List(Of String)
                                        options2.Add(KHSkin.GetResourceString("OkButton"))
                                        ShowMessage(GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, options2, Nothing, 1)
                                        'macro settings are not on or at least one file is missing 
                                        Return False
                                    End If
                                End If
                                ' The new subject is stored with setting "Y". The document name is
                                ' then refreshed and the grid rebound, so row 0 shows the new name
                                ' on the next check.
                                Dim params2(4) As OleDb.OleDbParameter
                                params2(0) = New OleDb.OleDbParameter("@ActionID", actionid)
                                params2(1) = New OleDb.OleDbParameter("@Text", txtSubject.Text.Trim())
                                params2(2) = New OleDb.OleDbParameter("@From", "Case Diary")
                                params2(3) = New OleDb.OleDbParameter("@settings", "Y")
                                params2(4) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)

                                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateSubjectandAttachment"), params2, True)
                                If gvDiaryAttachment.GetCellValue(0, "DOCUMENT") IsNot Nothing Then RenameDocumentName()
                                DiaryAttachmentgridbind(actionid)
                            End If
                        End If
                    ElseIf Not Result = 2 Then
                        ' Reset before the prompt, so only the prompt can turn it on; its state
                        ' after the prompt decides what setting is stored.
                        bSettingsON = False
                        If Not txtSubject.Text.Trim = "" Then

                            sOptions = New List(Of String)
                            sOptions.Add(gsYes)
                            sOptions.Add(gsNo)
                            moForm = m_oME
                            ' The prompt defaults to the second option, No, and reports through
                            ' bSettingsON whether the settings choice was ticked.
                            dtResult = ShowMessageWithOptions(moForm, ResCode.GetResourceString("AttNameAsSubject"), ResCode.GetResourceString("DocMgr"), MessageDialog.IconType.Question, sOptions, Nothing, 2, False, True, bAskAgain, bSettingsON, True)
                            If dtResult = 1 Then
                                UpdateSubjectAndAttachment = True
                                Dim bsettingsONY As String = ""
                                ' Setting "Y" is stored only when the box was ticked; otherwise an
                                ' empty setting is sent with the rename.
                                If bSettingsON = True Then
                                    bsettingsONY = "Y"
                                End If

                                'Option 2: the subject and attachment have changed in the first attachment.
                                If bFileExists Then
                                    Try
                                        FileSetAttributes(sFileName, IO.FileAttributes.Normal)
                                    Catch
                                        bFileInUse = True
                                    End Try
                                    If Not bFileInUse Then
                                        Try
                                            bFileInUse = True
                                            bFileInUse = FileIsInUse(sFileName)
                                        Catch
                                        End Try
                                    End If
                                End If
                                If bFileInUse = True Then
                                    'we suddenly need to know if the file is open and if a new name is going to be alllowed. Dont go on - throw error here.
                                    Dim options2 As New List(Of String)
                                    options2.Add(KHSkin.GetResourceString("OkButton"))
                                    ShowMessage(GetWindow(Me), ResCode.GetResourceString("FileOpen", New String() {sFileName}), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Exclamation, options2, Nothing, 1)
                                    Return False
                                Else
                                    If gvDiaryAttachment.GetCellValue(0, "DOCUMENT") IsNot Nothing AndAlso gvDiaryAttachment.GetCellValue(0, "DOCUMENT").ToString.Trim <> txtSubject.Text.Trim Then

                                        If RenameDocument(nTrackReference, txtSubject.Text.Trim) = False Then
                                            Dim options2 As New List(Of String)
                                            options2.Add(KHSkin.GetResourceString("OkButton"))
                                            ShowMessage(GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, options2, Nothing, 1)
                                            'macro settings are not on or at least one file is missing 
                                            Return False
                                        End If
                                    End If
                                    Dim params2(4) As OleDb.OleDbParameter
                                    params2(0) = New OleDb.OleDbParameter("@ActionID", actionid)
                                    params2(1) = New OleDb.OleDbParameter("@Text", txtSubject.Text.Trim())
                                    params2(2) = New OleDb.OleDbParameter("@From", "Case Diary")
                                    params2(3) = New OleDb.OleDbParameter("@settings", bsettingsONY)
                                    params2(4) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)

                                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateSubjectandAttachment"), params2, True)
                                    If gvDiaryAttachment.GetCellValue(0, "DOCUMENT") IsNot Nothing Then RenameDocumentName()
                                    DiaryAttachmentgridbind(actionid)
                                End If
                            ElseIf dtResult = 2 Then
                                ' Answering No renames nothing. The database is called only when
                                ' the box was ticked, and then with setting "N".
                                UpdateSubjectAndAttachment = False
                                Dim bsettingsONN As String = ""
                                If bSettingsON = True Then
                                    bsettingsONN = "N"
                                    Dim params2(4) As OleDb.OleDbParameter
                                    params2(0) = New OleDb.OleDbParameter("@ActionID", actionid)
                                    params2(1) = New OleDb.OleDbParameter("@Text", txtSubject.Text.Trim())
                                    params2(2) = New OleDb.OleDbParameter("@From", "Case Diary")
                                    params2(3) = New OleDb.OleDbParameter("@settings", bsettingsONN)
                                    params2(4) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)

                                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateSubjectandAttachment"), params2, True)
                                End If
                            End If
                        End If
                    End If

                End If
            End If

        Catch ex As Exception
            ' On any error the baseline subject is left unchanged, so the next call compares
            ' against the old subject again.
            Application.LogHandledError(ex)
            Return False
        End Try
        ' After success, the current subject becomes the baseline, so later calls return at once
        ' unless the subject changes again.
        Me.msOriginalSubject = Me.txtSubject.Text
        Return True


    End Function

    Private Sub txtSubject_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtSubject.LostFocus
    End Sub

    ''' <summary>
    ''' Supplies the unbound STATUSICON column of the action grid from the STATUS field of the
    ''' matching DataTable row.
    ''' </summary>
    Private Sub GridControl_CustomUnboundColumnData_ActionAssignments(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.GridColumnDataEventArgs)
        Try
            If e.Column.FieldName = "STATUSICON" Then
                If e.IsGetData Then
                    Dim dr As DataRow = Nothing

                    If Not String.IsNullOrEmpty(e.ListSourceRowIndex) Then
                        ' An empty table means there is no row to read, so no value is supplied.
                        If CType(gvAction.ItemsSource, DataTable).Rows.Count = 0 Then
                            Exit Sub
                        End If
                        dr = IIf(IsNothing(CType(gvAction.ItemsSource, DataTable).Rows(e.ListSourceRowIndex)), Nothing, CType(gvAction.ItemsSource, DataTable).Rows(e.ListSourceRowIndex))
                        Select Case e.Column.FieldName
                            Case "STATUSICON"
                                ' Only rows whose trimmed STATUS is "1" get an icon; a STATUS with
                                ' no resource name leaves the cell empty.
                                If dr("STATUS").ToString.Trim = "1" Then
                                    If Not String.IsNullOrEmpty(dr("STATUS")) Then
                                        Dim sImageName As String = GetResourceName(dr("STATUS"))
                                        If Not String.IsNullOrEmpty(sImageName) Then
                                            e.Value = Getimage(sImageName)
                                        End If
                                    End If
                                End If
                            Case Else
                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

End Class
