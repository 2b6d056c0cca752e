' Drives the task calendar's selection-dependent behaviour: alarm dialogs, date pushing, the side
' preview pane, and completing or assigning the selected action. Much of the work is deferred
' through short Windows Forms timers. A click or selection change creates and starts a timer, and
' that timer's Tick handler calls KillMyTimers(True) before it opens a dialog or loads data.
' Selecting an appointment sets the delete button from two settings and then chains two 100 ms
' timers that fill the preview. Several handlers read fields by position from the selected
' appointment's Location string split on '|', so the field order in that string must not change.
Imports System.Data.OleDb
Imports System.ServiceModel
Imports EvlavelData
Imports System.Text
Imports DevExpress.Xpf.Scheduler
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors

Partial Public Class TasksCalenderView
    Inherits UserControl
    Implements ICenterForm


    ''' <summary>
    ''' Location field 3 decides the path. Any non-zero numeric value, such as "12", shows only an
    ''' information message with the TakeAlarm text. A zero value, such as "0" or "0.0" (both
    ''' convert to 0 as a Double), opens the alarm dialog in "Action" mode for the selected
    ''' appointment's Id. A non-numeric field or an empty selection throws, and the catch only logs
    ''' the error.
    ''' </summary>
    Private Sub dtAlarmAction_Tick(sender As Object, e As EventArgs) Handles dtAlarmAction.Tick
        Try
            KillMyTimers(True)
            If CType(scTasks.SelectedAppointments(0).Location.Split("|"c)(3), Double) <> 0 Then
                Dim slButtons As New List(Of String)
                slButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("TakeAlarm"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Information, slButtons, Nothing, 1)
            Else
                Dim oSnoozeMaintenance As New RMSetAlarmDialog(CInt(scTasks.SelectedAppointments(0).Id), "Action")
                oSnoozeMaintenance.Owner = Window.GetWindow(Me)
                oSnoozeMaintenance.ShowDialog()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Does not open the dialog directly. dtAlarmCase is a WithEvents field, so assigning a new
    ''' Timer to it attaches dtAlarmCase_Tick to that instance. The dialog then opens from the tick
    ''' about 50 ms later, after this click handler has returned.
    ''' </summary>
    Private Sub bAlarmCase_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            KillMyTimers(True)
            dtAlarmCase = New System.Windows.Forms.Timer()
            dtAlarmCase.Interval = 50
            dtAlarmCase.Start()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the same alarm dialog as the action path, but in "Case" mode and without checking
    ''' Location field 3.
    ''' </summary>
    Private Sub dtAlarmCase_Tick(sender As Object, e As EventArgs) Handles dtAlarmCase.Tick
        Try
            KillMyTimers(True)
            Dim oSnoozeMaintenance As New RMSetAlarmDialog(CInt(scTasks.SelectedAppointments(0).Id), "Case")
            oSnoozeMaintenance.Owner = Window.GetWindow(Me)
            oSnoozeMaintenance.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the calendar tasks once the fetch timer fires.
    ''' </summary>
    Private Sub dtFetchActions_Tick(sender As Object, e As EventArgs) Handles dtFetchActions.Tick
        Try

            KillMyTimers(True)
            LoadCalendarTask()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The remaining date-push buttons call PushDate with a fixed day count of 7, 14 or 31. This
    ''' button instead opens a popup where the date is chosen.
    ''' </summary>
    Private Sub bToDate_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        PopupPushDate.IsOpen = True
    End Sub
    Private Sub bPlus7Days_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        PushDate(7)
    End Sub
    Private Sub bPlus14Days_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        PushDate(14)
    End Sub
    Private Sub bPlus31Days_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        PushDate(31)
    End Sub
    Private Sub bExportPDF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)

    End Sub
    Private Sub bExportExcel_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)

    End Sub
    Private Sub bExportTxt_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)

    End Sub
    Private Sub bExportRTF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)

    End Sub
    ''' <summary>
    ''' Reloads tasks only while this control is visible, so a hidden view does not query the
    ''' database each time the scheduler storage asks for appointments.
    ''' </summary>
    Private Sub SchedulerStorage_FetchAppointments(sender As Object, e As DevExpress.XtraScheduler.FetchAppointmentsEventArgs)
        Try
            If Me.Visibility = Windows.Visibility.Visible Then
                LoadCalendarTask()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Hovering the toggle shows the preview border and forces the viewer to reload. It then sets
    ''' the toggle to a transparent background with blue text to mark the hover.
    ''' </summary>
    Private Sub gPreviewToggle_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles gPreviewToggle.MouseEnter
        bdrPreview.Visibility = Windows.Visibility.Visible
        pvPreview.ForceReload()
        gPreviewToggle.Background = New BrushConverter().ConvertFromString("Transparent")
        tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#2B579A")
    End Sub
    ''' <summary>
    ''' Switches between two states. In the pinned state the toggle is collapsed and the splitter is
    ''' visible, so the preview stays open and can be resized. In the unpinned state the toggle is
    ''' visible and the splitter is hidden, so the preview depends on hovering. The two pin icons
    ''' always show the opposite state to each other.
    ''' </summary>
    Private Sub gPreviewPin_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gPreviewPin.MouseLeftButtonUp
        If gPreviewToggle.Visibility = System.Windows.Visibility.Collapsed Then
            iPreviewPinSet.Visibility = Windows.Visibility.Visible
            iPreviewUnPin.Visibility = Windows.Visibility.Collapsed
            gPreviewToggle.Visibility = Windows.Visibility.Visible
            gsPreviewSplitter.Visibility = Windows.Visibility.Hidden

        Else
            gPreviewToggle.Visibility = Windows.Visibility.Collapsed
            gsPreviewSplitter.Visibility = Windows.Visibility.Visible
            iPreviewUnPin.Visibility = Windows.Visibility.Visible
            iPreviewPinSet.Visibility = Windows.Visibility.Collapsed

        End If
    End Sub
    ''' <summary>
    ''' Any failure while fetching the document leaves msPreviewDoc as an empty string instead of
    ''' passing the exception back to the viewer.
    ''' </summary>
    Private Sub pvPreview_GetIManageDocument(msPreviewIMDocID As String, msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument
        Try
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
        Catch
            msPreviewDoc = String.Empty
        End Try
    End Sub
    ''' <summary>
    ''' The leave event also fires when the pointer moves onto a child element. So the pointer is
    ''' tested against gPreviewWPF's bounds, converted to MainWindow coordinates, and the toggle is
    ''' hidden only if it lies left of, right of, above or below that rectangle. For example, with
    ''' the grid's origin at X=800 and width 400, a pointer at X=1250 is past 1200, so the preview
    ''' hides.
    ''' </summary>
    Private Sub pvPreview_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles pvPreview.MouseLeave

        Dim oMousePosition As Point = Mouse.GetPosition(MainWindow)
        Dim oPosition As Point = gPreviewWPF.TranslatePoint(New Point(0, 0), MainWindow)
        If oMousePosition.X < oPosition.X Then
            HidePreviewToggle()
            Exit Sub
        End If

        If oMousePosition.X > oPosition.X + gPreviewWPF.ActualWidth Then
            HidePreviewToggle()
            Exit Sub
        End If

        If oMousePosition.Y < oPosition.Y Then
            HidePreviewToggle()
            Exit Sub
        End If

        If oMousePosition.Y > oPosition.Y + gPreviewWPF.ActualHeight Then
            HidePreviewToggle()
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Uses the same bounds test as pvPreview_MouseLeave, always measured against gPreviewWPF, so
    ''' leaving either element hides the preview only when the pointer is outside the whole preview
    ''' grid.
    ''' </summary>
    Private Sub gPreviewWPF_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles gPreviewWPF.MouseLeave

        Dim oMousePosition As Point = Mouse.GetPosition(MainWindow)
        Dim oPosition As Point = gPreviewWPF.TranslatePoint(New Point(0, 0), MainWindow)
        If oMousePosition.X < oPosition.X Then
            HidePreviewToggle()
            Exit Sub
        End If

        If oMousePosition.X > oPosition.X + gPreviewWPF.ActualWidth Then
            HidePreviewToggle()
            Exit Sub
        End If

        If oMousePosition.Y < oPosition.Y Then
            HidePreviewToggle()
            Exit Sub
        End If

        If oMousePosition.Y > oPosition.Y + gPreviewWPF.ActualHeight Then
            HidePreviewToggle()
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Copies the width the splitter produced into gPreview, 8 pixels less than the column, then
    ''' sets the column back to Auto. The column then sizes from gPreview. For example, a 520-pixel
    ''' column gives gPreview a width of 512.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs) Handles gsPreviewSplitter.DragCompleted
        gPreview.Width = gMainContainer.ColumnDefinitions(1).ActualWidth - 8
        gMainContainer.ColumnDefinitions(1).Width = GridLength.Auto
    End Sub

    ''' <summary>
    ''' Sets a lower limit during dragging: once the column minus 8 pixels falls under 300, the drag
    ''' is cancelled and gPreview is fixed at 300 wide. FWDoEvents runs between the cancel and the
    ''' resize.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragDelta(sender As Object, e As Primitives.DragDeltaEventArgs) Handles gsPreviewSplitter.DragDelta
        If gMainContainer.ColumnDefinitions(1).ActualWidth - 8 < 300 Then
            gsPreviewSplitter.CancelDrag()
            FWDoEvents()
            gPreview.Width = 300
            gMainContainer.ColumnDefinitions(1).Width = GridLength.Auto
        End If

    End Sub
    ''' <summary>
    ''' Stops and discards its own timer first so this tick acts only once per selection change. If
    ''' the working folder exists, it queues dtAttachmentLoad 100 ms later. Otherwise it empties the
    ''' preview under the KHTasksMain subfolder.
    ''' </summary>
    Private Sub dtDiarySelectedItemChanged_Tick(sender As Object, e As EventArgs) Handles dtDiarySelectedItemChanged.Tick
        If Not dtDiarySelectedItemChanged Is Nothing Then
            dtDiarySelectedItemChanged.Stop()
            dtDiarySelectedItemChanged.Enabled = False
            dtDiarySelectedItemChanged = Nothing
        End If
        BusyOrNot.SetBusy()
        KillMyTimers(True)
        If SCWPFolderExists Then
            dtAttachmentLoad = New System.Windows.Forms.Timer()
            dtAttachmentLoad.Interval = 100
            dtAttachmentLoad.Start()
        Else
            pvPreview.PreviewTempSubfolder = "KHTasksMain"
            pvPreview.Clear()
        End If

    End Sub
    ''' <summary>
    ''' Runs only when an appointment with a non-empty Id is selected. Any pending
    ''' dtDiarySelectedItemChanged timer is discarded before a new 100 ms one starts. Rapid
    ''' selection changes therefore restart the delay, and only the last selection reaches the
    ''' preview load.
    ''' </summary>
    Private Sub scTasks_SelectionChanged(sender As Object, e As EventArgs) Handles scTasks.SelectionChanged
        Dim msReturn As String = "False"
        Dim loparam As OleDbParameter()
        If scTasks.SelectedAppointments.Count > 0 Then
            If scTasks.SelectedAppointments(0).Id <> Nothing Then
                If Not dtDiarySelectedItemChanged Is Nothing Then
                    dtDiarySelectedItemChanged.Stop()
                    dtDiarySelectedItemChanged.Enabled = False
                    dtDiarySelectedItemChanged = Nothing
                End If
                msReturn = "False"

                loparam = New OleDbParameter() {
                    New OleDbParameter("@keyname", "AllowToDeleteAction")
                }

                ' A setting value counts as true only when it is "1" or "true" in any letter case,
                ' such as "TRUE". A null or empty value, or anything else such as "yes", counts as
                ' false.
                msReturn = CStr(DBCode.moKHD.ExecuteScalar("Ky_NETGetSettings", loparam, True))
                If String.IsNullOrEmpty(msReturn) Then
                    msReturn = "False"
                ElseIf msReturn = "1" Or msReturn.ToLower = "true" Then
                    msReturn = "True"
                Else
                    msReturn = "False"
                End If
                If msReturn = "True" Then
                    ' Location field 12 is compared with the current handler. When they match,
                    ' AllowToDeleteAction alone enables delete. When they differ,
                    ' AllowToDeleteOtherAction must also be true, and it is read with the same
                    ' true/false rules.
                    If Convert.ToString(scTasks.SelectedAppointments(0).Location.Split("|"c)(12)) = CurrentUser.msCurrentHandler Then
                        bDeleteTask.IsEnabled = True
                    Else
                        loparam = New OleDbParameter() {
                            New OleDbParameter("@keyname", "AllowToDeleteOtherAction")
                        }

                        msReturn = "False"
                        msReturn = CStr(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetSettings"), loparam, True))
                        If String.IsNullOrEmpty(msReturn) Then
                            msReturn = "False"
                        ElseIf msReturn = "1" Or msReturn.ToLower = "true" Then
                            msReturn = "True"
                        Else
                            msReturn = "False"
                        End If
                        If msReturn = "True" Then
                            bDeleteTask.IsEnabled = True
                        Else
                            bDeleteTask.IsEnabled = False
                        End If
                    End If
                Else
                    bDeleteTask.IsEnabled = False
                End If

                ' Starts the selection timer after the delete button state is set, whichever path
                ' was taken.
                dtDiarySelectedItemChanged = New System.Windows.Forms.Timer()
                dtDiarySelectedItemChanged.Interval = 100
                dtDiarySelectedItemChanged.Start()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Clears nPreviewRow and loads the diary's attachments by the selected Id. If at least one row
    ''' comes back and the working folder exists, the first row is previewed, and its access is
    ''' logged when TRACKREFERENCE is non-zero. Otherwise the preview falls back to the diary's text
    ''' field.
    ''' </summary>
    Private Sub dtAttachmentLoadn_Tick(sender As Object, e As EventArgs) Handles dtAttachmentLoad.Tick
        KillMyTimers(True)
        Try
            If scTasks.SelectedAppointments.Count = 0 Then Exit Sub
            nPreviewRow = 0
            Dim loparam As OleDbParameter()
            loparam = New OleDbParameter() {New OleDbParameter("@DIARYID", scTasks.SelectedAppointments(0).Id)}

            dtPreviewAttachment = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), loparam)
            If dtPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                pvPreview.PreviewTempSubfolder = "KHTasksMain"

                ' Only a non-zero TRACKREFERENCE is logged as a preview access. The same value is
                ' still passed to PreviewFile as an integer.
                If dtPreviewAttachment.Rows(0)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CInt(dtPreviewAttachment.Rows(0)("TRACKREFERENCE")), "Preview")
                End If
                pvPreview.PreviewFile(dtPreviewAttachment.Rows(0)("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(0)("FILEPATH").ToString.Trim, dtPreviewAttachment.Rows(0)("TYPE").ToString.Trim, dtPreviewAttachment.Rows(0)("IMDOCID").ToString.Trim, CInt(dtPreviewAttachment.Rows(0)("TRACKREFERENCE")))
            Else

                ' Fallback path. A Nothing table exits without changing the preview. An empty
                ' table or an empty generated file path clears the preview. Any other result
                ' previews the generated file under the name "Description" with no type, document
                ' id or track reference.
                Dim dtData As New DataTable
                loparam = New OleDbParameter() {New OleDbParameter("@DairyId", scTasks.SelectedAppointments(0).Id)}
                dtData = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CASEDIARYFetchTextField"), loparam)

                If dtData Is Nothing Then Exit Sub
                If dtData.Rows.Count > 0 Then
                    Dim sPreviewString As String = ""
                    Try
                        ' If building the text preview file throws, a message is shown.
                        ' sPreviewString then stays empty, so the preview is cleared below.
                        sPreviewString = pvPreview.CreatePreviewFileForText(Convert.ToString(dtData.Rows(0)("Txt")))
                    Catch ex As Exception
                        Dim slButtons As New List(Of String)
                        slButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), "Please run as administrator", ResCode.GetResourceString("CaseDiary", {CaseLabel}), MessageDialog.IconType.Question, slButtons, Nothing, 1)
                    End Try
                    If sPreviewString = "" Then
                        pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        pvPreview.Clear()
                    Else
                        pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        pvPreview.PreviewFile("Description", sPreviewString, "", "", 0)
                    End If
                Else
                    pvPreview.PreviewTempSubfolder = "KHTasksMain"
                    pvPreview.Clear()
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the table filled by the GetHandlersLookupList statement. The DataTable created on
    ''' the declaration is replaced by that result.
    ''' </summary>
    Public Function LoadHandlersLookup() As DataTable
        Dim odtLookup As New DataTable
        odtLookup = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetHandlersLookupList"))
        Return odtLookup
    End Function

    ''' <summary>
    ''' Follows one of two paths. When Location field 2 is "S" and field 3 is 0, it clears the
    ''' statute date on the matter after a Yes/No confirmation. Otherwise it completes the diary
    ''' action through TaskCompleteAction. In every case that does not throw, including a No answer,
    ''' the calendar view is reloaded at the end.
    ''' </summary>
    Public Sub CompleteAction(Optional Holddate As Boolean = False)

        Dim lStatuteWarningSetting As Long
        Try
            ' actionid is stored in a field, not a local, and holds the selected appointment's Id
            ' as an integer for both paths.
            actionid = CInt(scTasks.SelectedAppointments(0).Id)

            If scTasks.SelectedAppointments(0).Location.Split("|"c)(2) = "S" And Convert.ToInt64(scTasks.SelectedAppointments(0).Location.Split("|"c)(3)) = 0 Then
                Dim slButtons As New List(Of String)
                slButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                slButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                Dim hResult As Integer

                hResult = ShowMessage(Window.GetWindow(Me), "Are you sure you want complete the statute date on this Action " & Convert.ToString(scTasks.SelectedAppointments(0).Id), ResCode.GetResourceString("CaseDiary", {CaseLabel}), MessageDialog.IconType.Warning, slButtons, Nothing, 2)

                ' Button 1 is Yes. A missing StatuteWarning value gives 0. A value that does not
                ' convert to Int64, such as "abc", is swallowed by the empty catch, so
                ' lStatuteWarningSetting keeps its initial 0.
                If hResult = 1 Then
                    If String.IsNullOrEmpty(DBCode.moKHD.GetSAMValue("Risk Management", "StatuteWarning")) Then
                        lStatuteWarningSetting = 0
                    Else
                        Try
                            lStatuteWarningSetting = Convert.ToInt64(DBCode.moKHD.GetSAMValue("Risk Management", "StatuteWarning"))
                        Catch

                        End Try
                    End If
                    ' The statute limit is sent as today's date formatted as an eight-digit
                    ' yyyyMMdd string, together with Location field 0 as the matter code and the
                    ' current handler and team.
                    Dim aoParams() As OleDbParameter = {
                    New OleDbParameter("@MatterCode", scTasks.SelectedAppointments(0).Location.Split("|"c)(0)),
                    New OleDbParameter("@StatuteLimit", DateTime.Now.ToString("yyyyMMdd")),
                    New OleDbParameter("@UserCode", CurrentUser.msCurrentHandler),
                    New OleDbParameter("@TeamCode", CurrentUser.msCurrentHandlerTeam),
                    New OleDbParameter("@SatuteWarning", lStatuteWarningSetting)
                }
                    DBCode.moKHD.ExecuteNonQuery("Ky_NETMATClearStatueDate", aoParams, True)
                End If
            Else
                Dim oParam As OleDbParameter()
                Dim odtTemp As New DataTable
                oParam = New OleDbParameter() {New OleDbParameter("@ACTIONID", actionid)}
                odtTemp = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), oParam)

                ' Only a diary row with STATUS 0 is completed. Any other status skips the
                ' completion and goes straight to the reload.
                If odtTemp.Rows(0)("STATUS") = 0 Then
                    Dim iFlag As Integer = 0
                    ' Next actions are collected only when the action's FNCODE equals the current
                    ' handler. For any other handler the XML stays empty.
                    If odtTemp.Rows(0)("FNCODE") = CurrentUser.msCurrentHandler Then
                        iFlag = 1
                    End If
                    oParam = {New OleDbParameter("@code", CurrentUser.msCurrentHandler)}
                    Dim loTeamCode As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("TaskGetTeamCode"), oParam, True)

                    Dim XMLSTRING As StringBuilder = New StringBuilder()
                    Dim dtnextaction As DataTable
                    If iFlag = 1 Then
                        oParam = {New OleDbParameter("@ActionCode", actionid)}
                        dtnextaction = New DataTable
                        dtnextaction = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("TaskGetNextActionCode"), oParam)
                        If dtnextaction.Rows.Count <> 0 Then
                            ' When NEXTACTIONOPTIONAL is "N" the user picks next actions in a
                            ' dialog. On OK, the picked table is read from CACommon.NextActionXML,
                            ' and the shared _NextActionXML is then cleared so it does not carry
                            ' over to the next completion. On cancel, or when the flag is not "N",
                            ' the rows fetched from the database are used unchanged.
                            If dtnextaction.Rows(0)("NEXTACTIONOPTIONAL") = "N" Then
                                Dim oNextAction As New NextActionSelectionDialog(dtnextaction, odtTemp.Rows(0)("Subject").ToString) With {.Owner = Window.GetWindow(Me)}
                                Dim output1 As Nullable(Of Boolean)
                                output1 = oNextAction.ShowDialog()
                                If output1 = True Then
                                    dtnextaction = CACommon.NextActionXML
                                    CACommon._NextActionXML = Nothing
                                End If
                            End If
                            If Not dtnextaction Is Nothing Then
                                If dtnextaction.Rows.Count Then
                                    ' Wraps each row as a NextAction element with Process Y,
                                    ' escaped Decision and Code, and the On value as Date, all
                                    ' inside one NA root. For example, two rows give
                                    ' <NA><NextAction>…</NextAction><NextAction>…</NextAction></NA>.
                                    ' With no rows the string stays empty.
                                    XMLSTRING.Append("<NA>")
                                    For row As Integer = 0 To dtnextaction.Rows.Count - 1
                                        XMLSTRING.Append("<NextAction>")
                                        XMLSTRING.Append("<Process>Y</Process>")
                                        XMLSTRING.Append("<Decision>" + System.Security.SecurityElement.Escape(Convert.ToString(dtnextaction.Rows(row)("Decision"))) + "</Decision>")
                                        XMLSTRING.Append("<Code>" + System.Security.SecurityElement.Escape(Convert.ToString(dtnextaction.Rows(row)("NextAction"))) + "</Code>")
                                        XMLSTRING.Append("<Date>" + dtnextaction.Rows(row)("On") + "</Date>")
                                        XMLSTRING.Append("</NextAction>")
                                    Next
                                    XMLSTRING.Append("</NA>")
                                End If
                            End If
                        End If
                    End If
                    Dim Arrangement As String = ""
                    ' Asks about an arrangement change only when Location field 10 is non-empty
                    ' and differs from field 11. Answer 1 sends field 10 as @Arrangement. Any
                    ' other answer leaves it empty.
                    If Not scTasks.SelectedAppointments(0).Location.Split("|"c)(10) = "" Then
                        If Not scTasks.SelectedAppointments(0).Location.Split("|"c)(10) = scTasks.SelectedAppointments(0).Location.Split("|"c)(11) Then
                            Dim slButtons As New List(Of String)
                            slButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                            slButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                            Select Case ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChargeArrangementUpdate", scTasks.SelectedAppointments(0).Location.Split("|"c)(11), scTasks.SelectedAppointments(0).Location.Split("|"c)(10)), ResCode.GetResourceString("CaseDiary", {CaseLabel}), MessageDialog.IconType.Question, slButtons, Nothing, 1)
                                Case 1
                                    Arrangement = scTasks.SelectedAppointments(0).Location.Split("|"c)(10)
                                Case 2
                                    Exit Select
                            End Select
                        End If
                    End If

                    ' TakeOwnership is always sent as 0, and HoldDate comes from the optional
                    ' argument, which defaults to False.
                    oParam = {New OleDbParameter("@ActionID", actionid),
                           New OleDbParameter("@CurFee", CurrentUser.msCurrentHandler),
                           New OleDbParameter("@CurTeam", Convert.ToString(loTeamCode)),
                           New OleDbParameter("@NextActionsXML", XMLSTRING.ToString),
                           New OleDbParameter("@TakeOwnership", 0),
                           New OleDbParameter("@HoldDate", Holddate),
                           New OleDbParameter("@Arrangement", Arrangement)
                              }

                    Dim odt As DataTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("TaskCompleteAction"), oParam, True)
                    ' Each row the completion returns is shown as its own information message
                    ' using its ErrorMsg column. An empty result shows nothing.
                    If odt.Rows.Count Then
                        For row As Integer = 0 To odt.Rows.Count - 1
                            Dim slButtons As New List(Of String)
                            slButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            ShowMessage(Window.GetWindow(Me), CStr(odt.Rows(row)("ErrorMsg")), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Information, slButtons, Nothing, 1)
                        Next
                    End If
                End If
            End If
            LoadCalanderView()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the assignment dialog with its date pre-filled from Location field 4. Resources are
    ''' inserted and the calendar reloaded only when the dialog returns True.
    ''' </summary>
    Public Sub AssignAction()
        Try
            Dim AssignActionWindow As New TasksInsertActionAssignmentsDialog(False)
            AssignActionWindow.Owner = Window.GetWindow(Me)
            AssignActionWindow.txtDate.SelectedDate = CDate(scTasks.SelectedAppointments(0).Location.Split("|"c)(4))
            Dim hResult As Nullable(Of Boolean) = AssignActionWindow.ShowDialog()
            If hResult = True Then
                InsertResources()
                LoadCalanderView()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
