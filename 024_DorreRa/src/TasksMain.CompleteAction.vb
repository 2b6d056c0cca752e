' Completes the diary actions selected in the task grid, and maps action codes to image resource
' names. CompleteAction walks each selected TaskItem and takes one of three paths: it clears a
' statute date after confirmation, refuses an undertaking the user cannot maintain, or re-reads
' the action from the database. On that third path, an action whose status is still 0 gets an
' optional next-actions XML string, a prompt about a charge arrangement change, and a run of the
' completion statement. Rows returned by that statement are shown as error messages; on success
' the action's attachment files may be made read-only. After the loop the task controls are reset,
' the grid is reloaded and the last completed action id is handed to the load settings, while
' SelectDiaryItem finds and selects a given id in the grid's collection.
Imports EvlavelData
Imports System.ComponentModel
Imports System.IO
Imports System.Data.OleDb
Imports System.ServiceModel
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.Windows
Imports KHSkins
Imports KHNetworkSecurity

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Maps a one-letter action type code to the file name of its icon image. Any other code,
    ''' including an empty string, returns String.Empty, so callers can test for no image. A Nothing
    ''' argument fails at the ToString call.
    ''' </summary>
    Private Function GetActionTypeResourceName(ByVal action As String) As String
        Select Case action.ToString()
            Case "A" : Return "Action.png" 'SBALT
            Case "C" : Return "CIcon.ico" 'SBC
            Case "D" : Return "DictationsIcon.png" 'SBDIC
            Case "E" : Return "Email.png" 'SBEML
            Case "F" : Return "FixedAction.png" 'SBFIX
            Case "I" : Return "NonPhotoID.png" 'SBNPHOTO
            Case "K" : Return "PhotoID128.png" 'SBPHOTO
            Case "M" : Return "M Sign.png" 'SBM
            Case "N" : Return "Notes.png" 'SBNOT
            Case "O" : Return "CourtIcon.ico" 'SBOS
            Case "P" : Return "Appointments.png" 'SBPHONE
            Case "Q" : Return "ChequeRequestIcon.png" 'SBQRD
            Case "R" : Return "ReminderIcon.png" 'SBREM
            Case "S" : Return "S Sign.png" 'SBS
            Case "T" : Return "PhoneMsg.png" 'SBTEL
            Case "U" : Return "U Sign.png" 'SBU
            Case "V" : Return "CorporateEntitiesIcon.png" 'SBINT
            Case "X" : Return "SMS16.png" 'SBSMS
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' A second code-to-image map for other images. Besides letter codes it accepts the words
    ''' "COMPLETED", "GENERATE" and "paste" and the digits "1" and "2". Several letters also appear
    ''' in GetActionTypeResourceName but map to different files, e.g. "P" gives appointment.png here
    ''' and Appointments.png there, so the two maps are not interchangeable. Unknown codes return
    ''' String.Empty.
    ''' </summary>
    Private Function GetResourceName(ByVal action As String) As String
        Select Case action
            Case "COMPLETED" : Return "Taken.png"
            Case "GENERATE" : Return "generate256.png"
            Case "H" : Return "HighPriority.png"
            Case "L" : Return "Priority_Low.png"
            Case "P" : Return "appointment.png"
            Case "N" : Return "Note128.png"
            Case "E" : Return "Email128.png"
            Case "T" : Return "PhoneMessage128.png"
            Case "U" : Return "LetterUIcon.png"
            Case "S" : Return "LetterSIcon.ico"
            Case "M" : Return "LetterMIcon.ico"
            Case "C" : Return "CIcon.ico"
            Case "O" : Return "CourtIcon.ico"
            Case "1" : Return "HandLogo128.png"
            Case "2" : Return "HandLogo128 Tickv1.png"
            Case "A" : Return "Completed_Flag.png"
            Case "paste" : Return "paste32x32.png"
            Case "F" : Return "FixedAction.png"
            Case "K" : Return "PhotoID128.png"
            Case "I" : Return "NonPhotoID.png"
            Case Else : Return String.Empty
        End Select
    End Function

    Public Sub CompleteAction(Optional Holddate As Boolean = False)
        If dxgDiary IsNot Nothing Then
            If dxgDiary.SelectedItems IsNot Nothing AndAlso dxgDiary.SelectedItems.Count > 0 Then
                ' Holds the id of the latest item whose completion returned no error rows. A value
                ' of 0 means none completed, so no row is requested for reselection. With three
                ' items selected where the last fails, it keeps the second item's id.
                Dim lngNewDiaryID As Integer = 0
                Try
                    For Each selecteditem In dxgDiary.SelectedItems
                        Dim item As TaskItem = Nothing
                        Try
                            ' Selections that are not TaskItem instances become Nothing and are
                            ' skipped.
                            item = TryCast(selecteditem, TaskItem)
                        Catch

                        End Try

                        If item IsNot Nothing Then
                            'statute dates
                            If item.ACTIONTYPE = "S" And item.DStatus = 0 Then
                                Dim options As New List(Of String)
                                options.Add(KHSkin.GetResourceString("YesButton"))
                                options.Add(KHSkin.GetResourceString("NoButton"))

                                Dim nClickedOption = ShowMessage(Window.GetWindow(Me), "Are you sure you want complete the statute date on this Action " & Convert.ToString(item.ACTIONID), ResCode.GetResourceString("CaseDiary", CaseLabel), MessageDialog.IconType.Warning, options, Nothing, 2)

                                ' Options are added Yes then No, and only a return of 1 clears the
                                ' statute date; any other answer leaves the item untouched.
                                If nClickedOption = 1 Then
                                    'clear statute
                                    Dim lngSWarning As Long

                                    ' The StatuteWarning value from the "Risk Management" settings
                                    ' is read up to twice. Empty or missing gives 0, and "30"
                                    ' gives 30. A value that cannot convert, such as "abc", is
                                    ' swallowed by the Catch, so lngSWarning keeps its default of
                                    ' 0.
                                    If String.IsNullOrEmpty(DBCode.moKHD.GetSAMValue("Risk Management", "StatuteWarning")) Then
                                        lngSWarning = 0
                                    Else
                                        Try
                                            lngSWarning = Convert.ToInt64(DBCode.moKHD.GetSAMValue("Risk Management", "StatuteWarning"))
                                        Catch
                                        End Try
                                    End If

                                    ' VB array bounds are inclusive, so oData(4) holds five
                                    ' parameters, indices 0 to 4.
                                    Dim oData(4) As OleDb.OleDbParameter
                                    oData(0) = New OleDb.OleDbParameter("@MatterCode", item.CASECODE)
                                    ' The statute limit is sent as today's date in yyyyMMdd text
                                    ' form, eight digits, not as a Date value.
                                    oData(1) = New OleDb.OleDbParameter("@StatuteLimit", Date.Now.ToString("yyyyMMdd"))
                                    oData(2) = New OleDb.OleDbParameter("@UserCode", CurrentUser.msCurrentHandler)
                                    oData(3) = New OleDb.OleDbParameter("@TeamCode", CurrentUser.msCurrentHandlerTeam)
                                    oData(4) = New OleDb.OleDbParameter("@SatuteWarning", lngSWarning)
                                    ' This call has no local Try, so a failure goes to the outer
                                    ' Catch and stops processing of the remaining selected items.
                                    DBCode.moKHD.ExecuteNonQuery("Ky_NETMATClearStatueDate", oData, True)
                                End If
                            ElseIf item.ACTIONTYPE = "U" And CanMaintainUndertakings = False Then
                                Dim options As New List(Of String)
                                options.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(Window.GetWindow(Me), GetResourceString("NotAuthorisedToMaintainUndertakings"), GetResourceString("CaseDiary", CaseLabel), MessageDialog.IconType.Information, options, Nothing, 1)
                            Else
                                Dim oDataSet As DataTable = Nothing

                                'CHECK IF ACTION IS ALREADY COMPLETED
                                Dim oData(0) As OleDb.OleDbParameter
                                oData(0) = New OleDb.OleDbParameter("@ACTIONID", item.ACTIONID)
                                Try
                                    ' The action is re-read by id so the decision uses the stored
                                    ' status rather than the grid's copy. If no row comes back,
                                    ' Rows(0) throws and the Catch below logs it, skipping this
                                    ' item.
                                    oDataSet = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CCFetchAllDiary"), oData)
                                    If Not oDataSet Is Nothing Then
                                        ' Only status 0 proceeds; an action found in any other
                                        ' status is skipped with no message.
                                        If oDataSet.Rows(0).Item("STATUS") = 0 Then
                                            'ACTION IS STILL IN PROGRESS CI
                                            Dim nTakeOwnership As Integer = 0
                                            ' nTakeOwnership marks whether the action's FNCODE is
                                            ' the current handler. It gates only the what-next
                                            ' prompt below; the @TakeOwnership parameter itself is
                                            ' always sent as 0.
                                            If oDataSet.Rows(0).Item("FNCODE") = CurrentUser.msCurrentHandler Then nTakeOwnership = 1


                                            Dim oDataS(0) As OleDb.OleDbParameter
                                            oDataS(0) = New OleDbParameter("@code", CurrentUser.msCurrentHandler)
                                            ' The handler's team is looked up for @CurTeam.
                                            ' Convert.ToString turns a Nothing or DBNull result
                                            ' into an empty string.
                                            Dim recoTeam As Object = DBCode.moKHD.ExecuteScalar(GetSQLStatement("TaskGetTeamCode"), oDataS, True)

                                            Dim sNextActions As Text.StringBuilder = New StringBuilder(String.Empty)

                                            Dim oParams(1) As OleDb.OleDbParameter
                                            oParams(0) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                                            oParams(1) = New OleDb.OleDbParameter("@key", "CompleteActionWhatNextPrompt")

                                            ' The next-action list is built only when the user's
                                            ' setting for this prompt is not the text "True" and
                                            ' the current handler owns the action. Otherwise
                                            ' sNextActions stays empty and an empty string is sent
                                            ' as @NextActionsXML.
                                            If Not DBCode.moKHD.ExecuteScalar("Ky_NETGetUserSettings", oParams, True) = "True" AndAlso nTakeOwnership = 1 Then
                                                Dim aPro As DataTable = Nothing

                                                'ASK WHAT NEXT?
                                                Dim oParam(0) As OleDb.OleDbParameter
                                                oParam(0) = New OleDb.OleDbParameter("@ActionCode", item.ACTIONID)
                                                Try
                                                    aPro = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("TaskGetNextActionCode"), oParam)
                                                    If aPro IsNot Nothing AndAlso aPro.Rows IsNot Nothing AndAlso aPro.Rows.Count <> 0 Then
                                                        ' When the first row's NEXTACTIONOPTIONAL is "N",
                                                        ' the user picks next actions in a dialog.
                                                        ' Confirming replaces aPro with the table from
                                                        ' CACommon.NextActionXML, whose backing field is
                                                        ' then cleared, while cancelling keeps every fetched
                                                        ' row. Any other value uses all fetched rows without
                                                        ' a dialog.
                                                        If aPro.Rows(0)("NEXTACTIONOPTIONAL") = "N" Then
                                                            Dim x As New NextActionSelectionDialog(aPro, oDataSet.Rows(0).Item("Subject").ToString())
                                                            x.Owner = Window.GetWindow(Me)
                                                            If x.ShowDialog() = True Then
                                                                aPro = CACommon.NextActionXML
                                                                CACommon._NextActionXML = Nothing

                                                            End If
                                                        End If

                                                        ' Builds one NextAction element per row inside an NA
                                                        ' root, each with Process set to Y. For a row with
                                                        ' Decision "A&B" and NextAction "X1", the Decision
                                                        ' and Code text come out as A&amp;B and X1, because
                                                        ' SecurityElement.Escape encodes XML special
                                                        ' characters. The On value is appended as it is.
                                                        If aPro IsNot Nothing AndAlso aPro.Rows.Count <> 0 Then
                                                            sNextActions.Append("<NA>")
                                                            For i As Integer = 0 To aPro.Rows.Count - 1 Step 1
                                                                sNextActions.Append("<NextAction>")
                                                                sNextActions.Append("<Process>Y</Process>")
                                                                sNextActions.Append("<Decision>" + System.Security.SecurityElement.Escape(Convert.ToString(aPro.Rows(i)("Decision"))) + "</Decision>")
                                                                sNextActions.Append("<Code>" + System.Security.SecurityElement.Escape(Convert.ToString(aPro.Rows(i)("NextAction"))) + "</Code>")
                                                                sNextActions.Append("<Date>" + aPro.Rows(i)("On") + "</Date>")
                                                                sNextActions.Append("</NextAction>")
                                                            Next
                                                            sNextActions.Append("</NA>")
                                                        End If
                                                    End If
                                                Catch
                                                Finally
                                                    ' The empty Catch above means a failure while
                                                    ' fetching or building the list is ignored, and
                                                    ' completion continues with whatever text was
                                                    ' already appended. aPro is disposed whether it came
                                                    ' from the query or from the dialog.
                                                    If aPro IsNot Nothing Then
                                                        Try
                                                            aPro.Dispose()
                                                        Catch : End Try
                                                        aPro = Nothing
                                                    End If
                                                End Try

                                            End If

                                            Dim sArrangement As String = ""
                                            ' The user is asked only when the item has an
                                            ' Arrangement that differs from its ChargeArrangement.
                                            ' Answering Yes sends item.Arrangement; No, or no
                                            ' difference, sends an empty @Arrangement.
                                            If Not String.IsNullOrEmpty(item.Arrangement) AndAlso item.Arrangement <> item.ChargeArrangement Then
                                                Dim options As New List(Of String)
                                                options.Add(KHSkin.GetResourceString("YesButton"))
                                                options.Add(KHSkin.GetResourceString("NoButton"))

                                                Dim clickedOption = ShowMessage(Window.GetWindow(Me), GetResourceString("ChargeArrangementUpdate", item.ChargeArrangement, item.Arrangement), GetResourceString("CaseDiary", CaseLabel), MessageDialog.IconType.Question, options, Nothing, 1)

                                                If clickedOption = 1 Then
                                                    sArrangement = item.Arrangement
                                                End If
                                            End If

                                            'FETCH ALL ACTION DETAILS
                                            Dim oDataS1(6) As OleDb.OleDbParameter
                                            ' OleDb binds parameters by position, so these seven
                                            ' (indices 0 to 6) must stay in the order of the
                                            ' placeholders in the TaskCompleteAction statement.
                                            oDataS1(0) = New OleDbParameter("@ActionID", item.ACTIONID)
                                            oDataS1(1) = New OleDbParameter("@CurFee", CurrentUser.msCurrentHandler)
                                            oDataS1(2) = New OleDbParameter("@CurTeam", Convert.ToString(recoTeam))
                                            oDataS1(3) = New OleDbParameter("@NextActionsXML", sNextActions.ToString())
                                            oDataS1(4) = New OleDbParameter("@TakeOwnership", 0)
                                            oDataS1(5) = New OleDbParameter("@HoldDate", Holddate)
                                            oDataS1(6) = New OleDbParameter("@Arrangement", sArrangement)

                                            Dim dsRes As DataTable = Nothing
                                            Dim bCheckCompleted As Boolean = True
                                            Try
                                                ' Any row returned by the completion statement is
                                                ' treated as a failure. Each row's ErrorMsg is shown
                                                ' in its own dialog and the action is not counted as
                                                ' completed. An empty or missing result means
                                                ' success.
                                                dsRes = DBCode.moKHD.FillDataTable(GetSQLStatement("TaskCompleteAction"), oDataS1, True)
                                                If dsRes IsNot Nothing AndAlso dsRes.Rows IsNot Nothing AndAlso dsRes.Rows.Count <> 0 Then
                                                    bCheckCompleted = False

                                                    For j As Integer = 0 To dsRes.Rows.Count - 1 Step 1
                                                        Dim options As New List(Of String)
                                                        options.Add(KHSkin.GetResourceString("OkButton"))
                                                        ShowMessage(Window.GetWindow(Me), dsRes.Rows(j)("ErrorMsg"), GetResourceString("Tasks"), MessageDialog.IconType.Information, options, Nothing, 1)
                                                    Next
                                                End If
                                                If bCheckCompleted = True Then
                                                    ' Recorded for reselection after the reload; with
                                                    ' several successes, the last one wins.
                                                    lngNewDiaryID = item.ACTIONID

                                                    'MAKEREADONLY
                                                    If CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False) Then
                                                        Dim oDSet As DataTable = Nothing
                                                        Dim oDPar(0) As OleDb.OleDbParameter
                                                        oDPar(0) = New OleDb.OleDbParameter("@DIARYID", CInt(item.ACTIONID))
                                                        Try
                                                            oDSet = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CCFetchDiaryAttachments"), oDPar)
                                                            If oDSet Is Nothing = False Then
                                                                If oDSet.Rows.Count > 0 Then
                                                                    For i As Integer = 0 To oDSet.Rows.Count - 1
                                                                        ' Each file has its own Try, so one missing or
                                                                        ' locked file does not stop the others. Failures in
                                                                        ' this step are ignored, and the action stays
                                                                        ' completed.
                                                                        Try
                                                                            If NetworkSecurity.FileExists(oDSet.Rows(i).Item("FILEPATH")) Then
                                                                                NetworkSecurity.FileSetAttributes(oDSet.Rows(i).Item("FILEPATH"), FileAttributes.ReadOnly)
                                                                            End If
                                                                        Catch
                                                                        End Try
                                                                    Next
                                                                End If
                                                            End If
                                                        Catch
                                                        Finally
                                                            If oDSet IsNot Nothing Then
                                                                Try
                                                                    oDSet.Dispose()
                                                                Catch
                                                                End Try
                                                                oDSet = Nothing
                                                            End If
                                                        End Try
                                                    End If
                                                End If
                                            Catch ex As System.Exception
                                                ' Any exception from completion or attachment
                                                ' handling is logged and its message shown. The loop
                                                ' then moves on to the next selected item.
                                                Application.LogHandledError(ex)
                                                Dim options As New List(Of String)
                                                options.Add(KHSkin.GetResourceString("OkButton"))
                                                ShowMessage(Window.GetWindow(Me), ex.Message, GetResourceString("Tasks"), MessageDialog.IconType.Warning, options, Nothing, 1)
                                            Finally
                                                ' Each DataTable is disposed in a Finally so it is
                                                ' released whether the step succeeded or threw.
                                                If dsRes IsNot Nothing Then
                                                    Try
                                                        dsRes.Dispose()
                                                    Catch : End Try
                                                    dsRes = Nothing
                                                End If
                                            End Try
                                        End If
                                    End If
                                Catch ex As System.Exception
                                    ' Logs failures of the status check, including an empty
                                    ' result; the item is skipped without a message to the user.
                                    Application.LogHandledError(ex)
                                Finally
                                    If Not oDataSet Is Nothing Then
                                        Try
                                            oDataSet.Dispose()
                                        Catch
                                        End Try
                                        oDataSet = Nothing
                                    End If
                                End Try
                            End If
                        End If
                    Next

                    'LOAD TASKS SETTINGS
                    Dim oTasksSettings As TasksMainLoadTasksSettings = Nothing

                    ' After all items, the task controls are reset to either the selected handler
                    ' or the selected team with the current date range. If SetTaskControls returns
                    ' False, the method exits without reloading. A Nothing EditValue throws here
                    ' and is logged by the outer Catch.
                    If Not IsTeamView Then
                        Dim strHandler As String = dxlookupHandler.EditValue.ToString()
                        If Not SetTaskControls(strHandler, True, "NOCHANGE", dtFromDate.DateTime, dtToDate.DateTime, "", 0, 5000) Then Exit Sub
                    Else
                        Dim strTeamCode As String = dxlookupTeam.EditValue.ToString()
                        If Not SetTaskControls("", False, "NOCHANGE", dtFromDate.DateTime, dtToDate.DateTime, strTeamCode, 0, 5000) Then Exit Sub
                    End If

                    oTasksSettings = SetTasksMainLoadTasksSettings()

                    'SELECT TASKITEM
                    If lngNewDiaryID > 0 Then
                        ' The completed action's id is handed to the load settings only when one
                        ' was recorded, before LoadTasks reloads the grid with those settings.
                        oTasksSettings.SelectDiaryItem(lngNewDiaryID)
                    End If

                    'RELOAD THE GRID
                    LoadTasks(oTasksSettings)
                Catch ex As System.Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects and focuses the row whose ACTIONID equals nActionID. It does nothing in four cases:
    ''' the grid has no source, it shows no rows, its source is not an ObservableCollection(Of
    ''' TaskItem), or no item matches. With duplicate ids, the first match is used.
    ''' </summary>
    Public Sub SelectDiaryItem(nActionID As Integer)
        If dxgDiary.ItemsSource Is Nothing = False Then
            If dxgDiary.VisibleRowCount > 0 Then
                Dim oDiary As ObservableCollection(Of TaskItem) = Nothing
                oDiary = TryCast(dxgDiary.ItemsSource, ObservableCollection(Of TaskItem))
                If oDiary Is Nothing = False Then
                    Dim item As TaskItem = Nothing

                    Dim blnFound As Boolean
                    Dim nIndex As Integer = -1
                    blnFound = False
                    ' Linear search in collection order, stopping at the first match.
                    For Each i As TaskItem In oDiary
                        nIndex += 1
                        If i.ACTIONID = nActionID Then
                            blnFound = True
                            item = i
                            Exit For
                        End If
                    Next

                    If blnFound Then
                        ' The existing selection is cleared first so only the found item ends up
                        ' selected. CurrentItem is set to Nothing before it is set to the item, so
                        ' the final assignment is a change even if the item was already current,
                        ' and it comes after the view takes focus.
                        dxgDiary.UnselectAll()
                        dxgDiary.CurrentItem = Nothing
                        dxgDiary.SelectedItem = item
                        dxgDiary.View.Focus()
                        dxgDiary.CurrentItem = item

                    End If
                End If
            End If
        End If
    End Sub

End Class
