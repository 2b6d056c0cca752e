' Shows one fee earner's daybook time entries, queried with a Post flag of "N", in a DevExpress
' grid. It totals chargeable and non-chargeable time against a daily limit and lets the user add,
' change, delete and post entries or restart a timer. GetMyDayBook is the hub: it reads up to
' three result tables and fills the grid, the time labels and the progress bar, then refocuses the
' previously focused row through SelectDiaryItem. The daily limit in iProgress must be loaded by
' SetTimeDayBookLimit before GetMyDayBook runs, so the constructor and ReloadPage call them in
' that order. Editing, deleting and timer control go through NewTimerPopup; posting sends XML to
' the database and then reloads both this grid and the popup's grid.
Imports System.Data.OleDb
Imports DorreRa.RibbonBarHome
Imports DorreRa.MessageDialog
Imports System.Xml
Imports KHSkins.KHSkin
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.GridData
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Media
Public Class MyDayBookPage
    Implements ICenterForm, IDisposable


    Private strRowTime As String = 0
    ''' <summary>
    ''' RecordID of the focused row, captured at the start of GetMyDayBook so the same entry can be
    ''' refocused after the grid is refilled; 0 means nothing to restore.
    ''' </summary>
    Private SelectRowID As Integer = 0
    ''' <summary>
    ''' Daily daybook limit in hours, default 7.5, replaced by SetTimeDayBookLimit. The progress bar
    ''' maximum is this value times 60, so 7.5 gives 450 minutes.
    ''' </summary>
    Private iProgress As Decimal = 7.5
    Private WithEvents m_oME As Window
    Private disposedValue As Boolean

    ''' <summary>
    ''' Reapplies the current user's control permissions to this page.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Reloads only while the page is visible. The limit is refreshed first because GetMyDayBook
    ''' derives the remaining time from it.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Me.Visibility = Visibility.Visible Then
            SetTimeDayBookLimit()
            GetMyDayBook()
        End If
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

    ''' <summary>
    ''' Hooks RibbonBarHome.RestartSelectedTimer to StartTimer so the ribbon can restart the
    ''' selected row's timer. Dispose removes the handler again.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler RibbonBarHome.RestartSelectedTimer, AddressOf StartTimer
        ' Replaces column headers with the configurable matter, client and case labels, matched on
        ' FieldName. Columns without a FieldName keep their XAML header.
        For Each x In Me.dxgMyDayBook.Columns
            If x.FieldName IsNot Nothing Then
                If x.FieldName.ToString = "MATTER" Then
                    x.Header = Globals.MatterLabel
                End If
                If x.FieldName.ToString = "DisplayMatter" Then
                    x.Header = GetResourceString("MatterCode", Globals.MatterLabel)
                End If
                If x.FieldName.ToString = "Name" Then
                    x.Header = GetResourceString("ClientName", Globals.ClientLabel)
                End If
                If x.FieldName.ToString = "MatterDetails" Then
                    x.Header = GetResourceString("MatterDetails", Globals.MatterLabel)
                End If
                If x.FieldName.ToString = "CaseTime" Then
                    x.Header = GetResourceString("CaseTime", Globals.CaseLabel)
                End If

            End If
        Next
        Dim rnd As New System.Random


        ' Black brush placed in the page resources under the key MyFillBrush, for XAML that looks
        ' it up.
        Me.Resources("MyFillBrush") = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Black)
        ' The limit is read before the fee earner lookup is filled, so the progress bar maximum is
        ' already set by the time any daybook data arrives.
        SetTimeDayBookLimit()
        LoadFeeEarn()

    End Sub
    ''' <summary>
    ''' Passed to PostDayBookProcess. NoRestrictions sends no updaterestriction attribute;
    ''' SelectedOnly sends "1" and AllExceptToday sends "2".
    ''' </summary>
    Public Enum UpdateRestrictions
        NoRestrictions
        SelectedOnly
        AllExceptToday
    End Enum


    Private Sub bNewDayBookEntry_ItemClick_Change(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        AddDaybook()
    End Sub

    Private Sub bChangeDaybook_ItemClick_Change(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' After the edit, the timer popup's own daybook grid is reloaded so both views show the
        ' same data.
        ChangeDaybook()
        NewTimerPopup.ReloadDaybookGrid(True)
    End Sub

    Private Sub bDeleteDaybook_ItemClick_Change(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        DeleteDaybook()
    End Sub
    Private Sub bPostSelectedDaybook_ItemClick_Change(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        PostSelectedDaybook()
    End Sub
    Private Sub bStartTimer_ItemClick_Change(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        StartTimer()
    End Sub

    Private Sub dxgMyDayBookView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles dxgMyDayBookView.RowDoubleClick
        OpenPostDayBook()
    End Sub
    ''' <summary>
    ''' Handles a change of fee earner in the lookup.
    ''' </summary>
    Private Sub lkFeeEarner_SelectedIndexChanged(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try

            If Me.lkFeeEarner.EditValue Is Nothing Then
                Dim sButtons As New List(Of String)
                sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("SelectHandler"), GetResourceString("MyDayBook"), IconType.Question, sButtons, Nothing, 1)
            End If
            ' Runs even after the "select handler" prompt. With an empty lookup GetMyDayBook fails
            ' on EditValue.ToString, and its own handler logs the error.
            GetMyDayBook()
            NewTimerPopup.SetSystemDayBookValues(Nothing)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Change and Start Timer work on a single entry, so they are disabled when more than one row
    ''' is selected. With no selection, both buttons keep their previous state.
    ''' </summary>
    Private Sub dxgMyDayBook_SelectionChanged(sender As System.Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles dxgMyDayBook.SelectionChanged
        If dxgMyDayBook.GetSelectedRowHandles().Count() <> 0 Then
            If dxgMyDayBook.SelectedItems.Count > 1 Then
                bChangeDaybook.IsEnabled = False
                bStartTimer.IsEnabled = False
            Else
                bChangeDaybook.IsEnabled = True
                bStartTimer.IsEnabled = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Queues a shutdown of the calling thread's dispatcher at Background priority, so work already
    ''' queued at higher priority runs first.
    ''' </summary>
    Private Sub CloseInvokedThread(sender As Object, e As RoutedEventArgs)
        System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvokeShutdown(System.Windows.Threading.DispatcherPriority.Background)
    End Sub
    Private Sub bGotoCase_ItemClick_Change(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim sCasecode As Object
        sCasecode = dxgMyDayBook.GetFocusedRowCellValue("MATTER")
        GoToCaseDiary(sCasecode)
    End Sub

    ''' <summary>
    ''' Go to case is enabled only for exactly one selected row with a non-empty MATTER.
    ''' Convert.ToString turns a null or DBNull cell into "", which keeps the button disabled.
    ''' </summary>
    Private Sub dxgMyDayBook_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dxgMyDayBook.MouseDown
        bGotoCase.IsEnabled = False
        If dxgMyDayBook.SelectedItems.Count = 1 Then
            If Convert.ToString(dxgMyDayBook.GetFocusedRowCellValue("MATTER")) = "" Then
                bGotoCase.IsEnabled = False
            Else
                bGotoCase.IsEnabled = True
            End If
        End If
    End Sub
    Private Sub NewDaybookEntry()
        PostTime(Window.GetWindow(Me), "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' Opens the focused row for editing in NewTimerPopup, keyed by its RecordID.
    ''' </summary>
    Private Sub OpenPostDayBook()
        Try
            If dxgMyDayBook.GetSelectedRowHandles().Count() > 0 Then
                Dim dr As DataRowView = dxgMyDayBook.GetRow(dxgMyDayBookView.FocusedRowHandle)
                If Not dr Is Nothing Then
                    Dim lClosed As Boolean = False

                    ' lClosed is passed in so UpdateDayBookEntry can report how the editor was
                    ' closed. Only a True result together with lClosed opens a fresh blank entry;
                    ' any other outcome reloads the popup grid.
                    If NewTimerPopup.UpdateDayBookEntry(dr("RecordID"), Window.GetWindow(Me), lClosed) AndAlso lClosed Then
                        PostTime(Window.GetWindow(Me), "", "", "", "", "")
                    Else
                        NewTimerPopup.ReloadDaybookGrid(True)
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the grid for the fee earner in lkFeeEarner and recalculates every time label, the
    ''' progress bar and, for the logged-in handler, the window caption and taskbar progress.
    ''' </summary>
    Public Sub GetMyDayBook()
        Try

            SelectRowID = 0


            ' Reset to "00:00" so that the Split(":") parsing below always finds an hh:mm pair,
            ' even when the totals table lacks a chargeable or non-chargeable row.
            Me.lNonChargeableTime.Content = "00:00"
            Me.lChargeableTime.Content = "00:00"
            Me.lTotalTime.Content = "00:00"
            Me.lRemainingTime.Content = "00:00"
            ' With a selection, the focused RecordID is kept for refocusing. Without one, the
            ' remaining time starts as the full limit.
            If dxgMyDayBook.GetSelectedRowHandles().Count() > 0 Then
                Dim dr As DataRowView = dxgMyDayBook.GetRow(dxgMyDayBookView.FocusedRowHandle)
                SelectRowID = dr("RecordID").ToString

                dr = Nothing
            Else

                ' 2000-01-01 midnight only serves as a base for formatting minutes as HH:mm: 7.5
                ' hours adds 450 minutes, which shows "07:30".
                Dim dTimeSpent As DateTime = "2000-01-01"
                dTimeSpent = DateAdd(DateInterval.Minute, CInt(Convert.ToDouble(iProgress) * 60), dTimeSpent)
                Me.lRemainingTime.Content = Format(dTimeSpent, "HH:mm")
                dTimeSpent = Nothing

            End If
            ' The grid is emptied before the query, so a failed query leaves it empty rather than
            ' showing the previous fee earner's rows.
            dxgMyDayBook.ItemsSource = Nothing
            Dim dsMyDayBook As New DataSet
            Dim sParams(1) As OleDb.OleDbParameter


            ' Two parameters: the trimmed fee earner code and a Post flag of "N".
            sParams(0) = New OleDb.OleDbParameter("@FECode", lkFeeEarner.EditValue.ToString.Trim)
            sParams(1) = New OleDb.OleDbParameter("@Post", "N")
            ' When the shared connection object has not been created yet, a new KHData is built
            ' with the application name and the current handler.
            If DBCode.moKHD Is Nothing Then
                Dim oKHData As New EvlavelData.KHData
                oKHData.ApplicationName(GetMyAppName())
                SetCurrentHandler(oKHData)
                dsMyDayBook = oKHData.FillDataSetWithoutTransaction(GetSQLStatement("GetMyDayBook"), sParams, True)
            Else
                dsMyDayBook = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetMyDayBook"), sParams, True)
            End If

            ' Starting value for the bar; it is replaced only when table 2 supplies a
            ' DayBookValue.
            pbMyDayBook.Value = 0.1
            ' Expected tables: 0 holds the grid rows, 1 holds the time totals per charge type and
            ' 2 holds DayBookValue. The totals and remaining time are recalculated only when table
            ' 0 has rows and table 1 exists.
            If dsMyDayBook IsNot Nothing AndAlso dsMyDayBook.Tables.Count > 0 AndAlso dsMyDayBook.Tables(0).Rows.Count > 0 Then
                Me.dxgMyDayBook.ItemsSource = dsMyDayBook.Tables(0)
                If dsMyDayBook.Tables.Count > 1 Then
                    If dsMyDayBook.Tables(1).Rows.Count > 0 Then
                        ' With two total rows, row 0 is taken as chargeable and row 1 as
                        ' non-chargeable, by position. With one row, its ChargeType decides: "N"
                        ' means non-chargeable.
                        If dsMyDayBook.Tables(1).Rows.Count > 1 Then
                            Me.lChargeableTime.Content = dsMyDayBook.Tables(1).Rows(0)("CaseTime").ToString
                            Me.lNonChargeableTime.Content = dsMyDayBook.Tables(1).Rows(1)("CaseTime").ToString

                        Else
                            If dsMyDayBook.Tables(1).Rows(0)("ChargeType").ToString = "N" Then
                                Me.lNonChargeableTime.Content = dsMyDayBook.Tables(1).Rows(0)("CaseTime").ToString
                            Else
                                Me.lChargeableTime.Content = dsMyDayBook.Tables(1).Rows(0)("CaseTime").ToString
                            End If
                        End If

                    End If
                    If dsMyDayBook.Tables.Count > 2 Then
                        If dsMyDayBook.Tables(2).Rows.Count > 0 Then
                            ' DayBookValue is read as minutes against a maximum of iProgress × 60,
                            ' for example 225 of 450 shows a half-filled bar.
                            Me.pbMyDayBook.Value = CType(dsMyDayBook.Tables(2).Rows(0)("DayBookValue").ToString, Double)
                        End If
                    End If
                    ' Adds the two hh:mm totals with a carry: 03:45 + 02:30 gives 75 minutes, so 1
                    ' hour is carried, leaving 15 minutes, and the hours become 3 + 1 + 2 = 6,
                    ' which shows "06:15".
                    Dim sTemp() As String
                    sTemp = Me.lChargeableTime.Content.ToString.Split(":")
                    Dim sTemp2() As String
                    sTemp2 = Me.lNonChargeableTime.Content.ToString.Split(":")
                    Dim iMin As Integer = CInt(sTemp(1))
                    Dim iHour As Integer = CInt(sTemp(0))
                    Dim iMin2 As Integer = CInt(sTemp2(1))
                    Dim iHour2 As Integer = CInt(sTemp2(0))
                    iMin = iMin + iMin2
                    If iMin > 59 Then
                        iHour = iHour + (iMin \ 60)
                        iMin = iMin Mod 60
                    End If
                    iHour = iHour2 + iHour
                    Me.lTotalTime.Content = IIf(iHour.ToString.Length > 1, iHour.ToString, "0" + iHour.ToString) + ":" + IIf(iMin.ToString.Length > 1, iMin.ToString, "0" + iMin.ToString)
                    ' Splits the limit into hours and minutes: 7.5 gives 7 hours and 30 minutes.
                    iHour2 = Int(iProgress)
                    iMin2 = (Convert.ToDouble(iProgress) - Convert.ToDouble(Int(iProgress))) * 60
                    ' Subtracts the total from the limit with a borrow. For 06:45, 30 − 45 is
                    ' negative, so it becomes 30 + 60 − 45 = 45 minutes with 6 hours left, giving
                    ' 00:45.
                    Dim iMin3 = iMin2 - iMin
                    If iMin3 < 0 Then
                        iMin3 = iMin2 + 60 - iMin
                        iHour2 = iHour2 - 1
                    End If
                    iMin = iMin3
                    iHour = iHour2 - iHour
                    ' A total above the limit moves the date before the base, so the label is
                    ' clamped. For 08:00 against 7.5, −1 hour + 30 minutes lands on the previous
                    ' day and "00:00" is shown.
                    Dim d As DateTime = "2000-01-01"
                    d = DateAdd(DateInterval.Hour, iHour, d)
                    d = DateAdd(DateInterval.Minute, iMin, d)
                    If d < "2000-01-01" Then
                        Me.lRemainingTime.Content = "00:00"
                    Else
                        Me.lRemainingTime.Content = Format(d, "HH:mm")
                    End If

                End If

            End If
            ' The caption and taskbar progress describe the logged-in handler only; viewing
            ' another fee earner leaves them untouched.
            If lkFeeEarner.EditValue = CurrentUser.msCurrentHandler Then
                oMainWindow.FormSubHeaderCaption.Content = CurrentUser.msCurrentHandler + " - " + CurrentUser.msCurrentHandlerName + " - " + Me.lTotalTime.Content + " / " + Me.lRemainingTime.Content
                ' Limit in minutes, held as a String and converted implicitly in the arithmetic
                ' below. With 450 and DayBookValue 225, the percentage is 50 and the taskbar
                ' ProgressValue is 0.5; a limit of 0 leaves it at 0.
                Dim sProgress As String = iProgress * 60
                Dim sProgressAsTime As String = "0"
                If dsMyDayBook IsNot Nothing AndAlso dsMyDayBook.Tables.Count > 2 AndAlso dsMyDayBook.Tables(2).Rows.Count > 0 Then sProgressAsTime = dsMyDayBook.Tables(2).Rows(0)("DayBookValue").ToString
                Dim iProgressAsPercent As Integer = 0
                If sProgress <> 0 Then
                    iProgressAsPercent = (CDbl(sProgressAsTime) / sProgress) * 100
                End If
                oMainWindow.TaskbarItemInfo.ProgressValue = iProgressAsPercent / 100
                sProgress = Nothing
                sProgressAsTime = Nothing
                iProgressAsPercent = Nothing
            End If
            ' Refocuses the entry that was focused before the reload. DoNotAllowMakeTimerTopmost
            ' is called both before this and after it.
            If SelectRowID <> 0 Then
                oMainWindow.DoNotAllowMakeTimerTopmost()
                SelectDiaryItem(SelectRowID)
            End If
            oMainWindow.DoNotAllowMakeTimerTopmost()
            SetProgressBarColor()
            dsMyDayBook = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The colour compares logged minutes with minutes since 09:00, not with the daily limit used
    ''' by the bar's maximum.
    ''' </summary>
    Private Sub SetProgressBarColor()
        Try
            ' The local iProgress hides the field and holds a percentage: logged minutes against
            ' minutes since 09:00 (540 = 9 × 60). At 13:00, 240 minutes have passed, so 200 logged
            ' gives 83, which is green. Up to 09:00 there is no target yet, which counts as 100%.
            Dim iProgress As Integer = If(DateAndTime.Now.TimeOfDay.TotalMinutes <= 540, 100, CType((pbMyDayBook.Value / (DateAndTime.Now.TimeOfDay.TotalMinutes - 540) * 100), Integer))
            ' More than 75% shows the green style; 75% or below shows the red one.
            If iProgress > 75 Then
                pbMyDayBook.Style = CType(grdMainGrid.TryFindResource("sGreenStyle"), Style)
            Else
                pbMyDayBook.Style = CType(grdMainGrid.TryFindResource("sRedStyle"), Style)
            End If
            ' The taskbar state follows the same threshold, Normal or Error, but only for the
            ' logged-in handler.
            If lkFeeEarner.EditValue = CurrentUser.msCurrentHandler Then
                If iProgress > 75 Then
                    oMainWindow.TaskbarItemInfo.ProgressState = System.Windows.Shell.TaskbarItemProgressState.Normal
                Else
                    oMainWindow.TaskbarItemInfo.ProgressState = System.Windows.Shell.TaskbarItemProgressState.Error
                End If
            End If
            iProgress = 0
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Selects the first entry whose StopwatchStatus is 0, through the grid row handle for its
    ''' DataTable index.
    ''' </summary>
    Private Sub SelectMyDayBook()
        Dim dt As DataTable = TryCast(dxgMyDayBook.ItemsSource, DataTable)
        If dt Is Nothing OrElse dt.Rows Is Nothing OrElse dt.Rows.Count = 0 Then Return
        Dim i As Integer = 0
        Dim blSelect As Boolean = False
        For i = 0 To dt.Rows.Count - 1
            Dim row As DataRow = dt.Rows(i)
            If Not IsDBNull(row("StopwatchStatus")) Then
                If row("StopwatchStatus") = 0 Then
                    blSelect = True
                    Exit For
                End If
            End If
        Next
        If blSelect = True Then
            ' Selected items are removed one at a time so that only the matched row stays
            ' selected. i still holds the matched index after Exit For.
            While dxgMyDayBook.SelectedItems.Count > 0
                dxgMyDayBook.SelectedItems.Remove(dxgMyDayBook.SelectedItems(0))
            End While
            ' The DataTable index must be converted to a row handle because grid sorting or
            ' grouping can reorder rows.
            Dim nHandle As Integer = dxgMyDayBook.GetRowHandleByListIndex(i)
            dxgMyDayBook.SelectItem(nHandle)
            ' The view takes keyboard focus only while the main window is active; the focused row
            ' handle is set either way.
            If oMainWindow.IsActive Then dxgMyDayBook.View.Focus()
            dxgMyDayBook.View.FocusedRowHandle = nHandle
        End If
        dt = Nothing
        i = Nothing
        blSelect = Nothing
    End Sub
    ''' <summary>
    ''' Fills the fee earner lookup from the "Handlers" master list and preselects the logged-in
    ''' handler.
    ''' </summary>
    Private Sub LoadFeeEarn()

        Try
            Dim sFEnTitle As String = ""

            sFEnTitle = CurrentUser.msCurrentHandler
            Dim dt As New DataTable

            ' Parameters: master name "Handlers", retired flag "N", and the current handler's
            ' code.
            Dim sParams(2) As OleDb.OleDbParameter
            sParams(0) = New OleDb.OleDbParameter("@mastername", "Handlers")
            sParams(1) = New OleDb.OleDbParameter("@retired", "N")
            sParams(2) = New OleDb.OleDbParameter("@Code", sFEnTitle)
            dt = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), sParams)
            lkFeeEarner.ItemsSource = dt
            ' EditValue is set after ItemsSource so the code can be matched against the loaded
            ' rows. If the query fails, the error is logged and the lookup stays empty.
            lkFeeEarner.EditValue = CurrentUser.msCurrentHandler
            dt = Nothing
            sParams = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation and then posts. At least one selected row is required, even though
    ''' what gets posted is governed by nRestrictions.
    ''' </summary>
    Public Sub PostDaybook(ByVal nRestrictions As UpdateRestrictions)
        Try
            If dxgMyDayBook.GetSelectedRowHandles().Count() > 0 Then
                ' Posting for a different fee earner uses a confirmation text that includes their
                ' name.
                If Not CurrentUser.msCurrentHandler = lkFeeEarner.EditValue Then
                    Dim sButtons As New List(Of String)
                    sButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                    sButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                    Dim iResponse As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("PostDayBookOfOthers", lkFeeEarner.Text), GetResourceString("MyDayBook"), IconType.Question, sButtons, Nothing, 1)
                    ' Response 1 is the first button, Yes. Any other response posts nothing.
                    Select Case iResponse
                        Case 1
                            PostDayBookProcess(nRestrictions)
                        Case 2
                            Return
                    End Select
                    sButtons = Nothing
                Else
                    Dim sButtons As New List(Of String)
                    sButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                    sButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                    Dim iResponse As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("PostDayBook"), GetResourceString("MyDayBook"), IconType.Question, sButtons, Nothing, 1)
                    If iResponse = 1 Then PostDayBookProcess(nRestrictions)
                    sButtons = Nothing
                End If
            Else
                Dim sButtons As New List(Of String)
                sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("NoCaseToPost", Globals.CaseMatterLabel), GetResourceString("MyDayBook"), IconType.Warning, sButtons, Nothing, 1)
                sButtons = Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one PostDayBook element carrying the fee earner, the posting handler and the Windows
    ''' account. A failure in FillDataSet is logged and its message shown, and oResults stays Nothing. The closed-matter
    ''' check, the message and the reloads below still run.
    ''' </summary>
    Public Sub PostDayBookProcess(ByVal nRestriction As UpdateRestrictions)
        Dim sMessage As New System.Text.StringBuilder

        Dim oResults As DataSet = Nothing

        Dim iIconType As IconType = IconType.Information

        Dim oXmlDoc As New XmlDocument
        Dim oEl As XmlNode
        Dim oAttr As XmlAttribute
        oEl = oXmlDoc.CreateElement("PostDayBook")
        oXmlDoc.AppendChild(oEl)

        oAttr = oXmlDoc.CreateAttribute("handler")
        oAttr.Value = lkFeeEarner.EditValue
        oEl.Attributes.SetNamedItem(oAttr)

        oAttr = oXmlDoc.CreateAttribute("updbyhandler")
        oAttr.Value = CurrentUser.msCurrentHandler
        oEl.Attributes.SetNamedItem(oAttr)

        oAttr = oXmlDoc.CreateAttribute("user")
        oAttr.Value = System.Security.Principal.WindowsIdentity.GetCurrent.Name
        oEl.Attributes.SetNamedItem(oAttr)

        ' The restriction is sent as its integer value, for example SelectedOnly gives
        ' updaterestriction="1". NoRestrictions leaves the attribute out.
        If Not nRestriction = UpdateRestrictions.NoRestrictions Then
            oAttr = oXmlDoc.CreateAttribute("updaterestriction")
            oAttr.Value = CInt(nRestriction).ToString
            oEl.Attributes.SetNamedItem(oAttr)
        End If

        ' A size of -1 lets the whole XML string be passed without a fixed length.
        Dim oParam1 As New OleDb.OleDbParameter("@XML", OleDbType.VarWChar, -1)
        oParam1.Value = oXmlDoc.OuterXml


        Dim oParams() As System.Data.OleDb.OleDbParameter = {oParam1}
        Try
            oResults = DBCode.moKHD.FillDataSet(GetSQLStatement("PostMyDayBook"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
            sMessage.Append(ex.Message).AppendLine()
            iIconType = IconType.Exclamation
        End Try

        ' Only a returned DataSet is inspected. After a failed call, the message already holds the
        ' exception text.
        If oResults IsNot Nothing Then

            If oResults.Tables.Count > 0 AndAlso oResults.Tables(0).Rows.Count > 0 Then
                ' A first column named TOTAL carries a count of entries still unposted; the
                ' warning icon is used for it only on an unrestricted post. Any other shape is
                ' read as one AxleError message per row.
                If oResults.Tables(0).Columns(0).ColumnName = "TOTAL" Then

                    If oResults.Tables(0).Rows(0)("TOTAL") > 0 Then

                        sMessage.Append(GetResourceString("UnpostedTimeEntry")).AppendLine()
                        sMessage.AppendLine()
                        If nRestriction = UpdateRestrictions.NoRestrictions Then
                            iIconType = IconType.Exclamation
                        End If
                    End If
                Else
                    ' Each error row adds its own line and switches the icon to the warning icon.
                    For Each oRow As DataRow In oResults.Tables(0).Rows
                        sMessage.Append(oRow("AxleError").ToString)
                        sMessage.AppendLine()
                        iIconType = IconType.Exclamation
                    Next
                End If
            End If


            oResults.Dispose()
            oResults = Nothing

        End If
        ' Checks every row still in the grid (not refreshed yet at this point) with one
        ' KY_NETCheckMatterIsClosed call per row. The header line is added only once, tracked by
        ' iCheck.
        Dim iCheck As Integer = 0

        Dim dt As DataTable = New DataTable
        dt = dxgMyDayBook.ItemsSource
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                For i = 0 To dt.Rows.Count - 1
                    Dim params(0) As OleDb.OleDbParameter
                    params(0) = New OleDb.OleDbParameter("@MATTERCODE", dt.Rows(i)("DisplayMatter"))
                    ' A "Y" result, compared in upper case, marks a closed matter; a null result
                    ' converts to "" and is not counted.
                    If Convert.ToString(DBCode.moKHD.ExecuteScalar("KY_NETCheckMatterIsClosed", params, True)).ToUpper = "Y" Then
                        If iCheck = 0 Then
                            sMessage.Append("Cannot post the following closed matter entries ")
                            sMessage.AppendLine()
                            iIconType = IconType.Exclamation
                            iCheck = iCheck + 1
                        End If
                        sMessage.Append(dt.Rows(i)("DisplayMatter"))
                        sMessage.AppendLine()

                    End If

                Next
            End If
        End If


        ' The dialog appears only when an error, a warning or a closed matter was recorded.
        If Not sMessage.ToString = "" Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

            ShowMessage(Window.GetWindow(Me), sMessage.ToString, GetResourceString("MyDayBook"), iIconType, sButtons, Nothing, 1)
            sButtons = Nothing
        End If

        ' Labels and the bar are cleared before the reload; both grids are then refreshed and the
        ' popup is told to clear or close idle timers.
        Me.lNonChargeableTime.Content = ""
        Me.lChargeableTime.Content = ""
        pbMyDayBook.Value = 0
        GetMyDayBook()
        oResults = Nothing
        NewTimerPopup.ReloadDaybookGrid(True)
        NewTimerPopup.ClearNonRunningTimer()
        NewTimerPopup.CloseIfNothingLeft()

    End Sub
    ''' <summary>
    ''' Opens a blank entry and then reloads this grid.
    ''' </summary>
    Public Sub AddDaybook()
        NewDaybookEntry()
        GetMyDayBook()
    End Sub
    ''' <summary>
    ''' Editing needs a selected row; otherwise a warning explains that one must be chosen.
    ''' </summary>
    Private Sub ChangeDaybook()

        Try
            If dxgMyDayBook.GetSelectedRowHandles().Count() > 0 Then
                OpenPostDayBook()
            Else
                Dim sButtons As New List(Of String)
                sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("SelectCaseForChange"), GetResourceString("MyDayBook"), IconType.Warning, sButtons, Nothing, 1)
                sButtons = Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the RecordIDs of the selected rows and hands them, with the owner window, to
    ''' NewTimerPopup.DeleteDaybook.
    ''' </summary>
    Public Sub DeleteDaybook()
        Dim cDayBookIDs As New List(Of Integer)

        Try
            ' An error while reading cells is swallowed, so the list may be partial or empty; it
            ' is still passed on below.
            If dxgMyDayBook.GetSelectedRowHandles IsNot Nothing AndAlso dxgMyDayBook.GetSelectedRowHandles().Count > 0 Then
                For Each cRowHandle As Integer In dxgMyDayBook.GetSelectedRowHandles()
                    cDayBookIDs.Add(dxgMyDayBook.GetCellValue(cRowHandle, "RecordID"))
                Next
            End If
        Catch
        End Try

        ' Any confirmation or empty-list handling is left to NewTimerPopup.DeleteDaybook.
        NewTimerPopup.DeleteDaybook(cDayBookIDs, Window.GetWindow(Me))
    End Sub

    ''' <summary>
    ''' Flags the selected entries for ad hoc posting and then posts with the SelectedOnly
    ''' restriction.
    ''' </summary>
    Public Sub PostSelectedDaybook()
        Dim cDayBookIDs As New List(Of Integer)

        Try
            If dxgMyDayBook.GetSelectedRowHandles IsNot Nothing AndAlso dxgMyDayBook.GetSelectedRowHandles().Count > 0 Then
                For Each cRowHandle As Integer In dxgMyDayBook.GetSelectedRowHandles()
                    cDayBookIDs.Add(dxgMyDayBook.GetCellValue(cRowHandle, "RecordID"))
                Next
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        ' With no IDs collected, nothing is flagged or posted and no message is shown.
        If cDayBookIDs IsNot Nothing AndAlso cDayBookIDs.Count <> 0 Then

            Try
                ' Builds one DayBookItem per ID, for example IDs 12 and 15 give two DayBookItem
                ' children with id="12" and id="15" under AdHocPostDayBook.
                Dim oXmlDoc As New XmlDocument
                Dim oEl As XmlElement
                oEl = oXmlDoc.CreateElement("AdHocPostDayBook")
                oXmlDoc.AppendChild(oEl)
                For Each oDayBookID As Integer In cDayBookIDs
                    Dim oRecord As XmlElement = oXmlDoc.CreateElement("DayBookItem")
                    oEl.AppendChild(oRecord)
                    Dim oAttr As XmlAttribute = oXmlDoc.CreateAttribute("id")
                    oAttr.Value = oDayBookID.ToString
                    oRecord.Attributes.SetNamedItem(oAttr)
                Next

                Dim oParam1 As New OleDb.OleDbParameter("@XML", OleDbType.VarWChar, -1)
                oParam1.Value = oXmlDoc.OuterXml
                Dim oParams() As System.Data.OleDb.OleDbParameter = {oParam1}
                DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("FlagDayBookEntriesForAdHocPosting"), oParams, True)
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

            ' Runs even if flagging failed; that failure has already been logged.
            PostDayBookProcess(UpdateRestrictions.SelectedOnly)
        End If

    End Sub

    ''' <summary>
    ''' Restarts the timer of exactly one selected entry, shared by the ribbon button and the
    ''' RestartSelectedTimer event.
    ''' </summary>
    Public Sub StartTimer()
        Dim cDayBookItemPairs As New Dictionary(Of Integer, Integer)

        Try
            ' Maps each selected row handle to its RecordID so the selection can be checked again
            ' after the popup reloads the grid.
            If dxgMyDayBook.GetSelectedRowHandles IsNot Nothing AndAlso dxgMyDayBook.GetSelectedRowHandles().Count > 0 Then
                For Each cRowHandle As Integer In dxgMyDayBook.GetSelectedRowHandles()
                    cDayBookItemPairs.Add(cRowHandle, dxgMyDayBook.GetCellValue(cRowHandle, "RecordID"))
                Next
            End If
        Catch
            'Do nothing if it fails, no timer will be restarted
        End Try

        ' Zero or several selected rows, including a failure while reading them, end here with a
        ' "select one timer" message.
        If cDayBookItemPairs.Count <> 1 Then
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("SelectOneTimer"), GetResourceString("MyDayBook"), IconType.Information, sButtons, Nothing, 1)
            Exit Sub
        End If

        ' Showing the popup and reloading its grid can change this grid's selection, which is why
        ' the selection is rebuilt below.
        NewTimerPopup.ShowTimerPopup(Nothing)
        NewTimerPopup.ReloadDaybookGrid(False)

        ' A row handle is reselected only if it still holds the same RecordID; otherwise the row
        ' is left unselected.
        dxgMyDayBook.UnselectAll()
        For Each i As Integer In cDayBookItemPairs.Keys
            If dxgMyDayBook.GetCellValue(i, "RecordID") = cDayBookItemPairs(i) Then
                dxgMyDayBook.SelectItem(i)
            End If
        Next

        ' The timer restarts for the stored RecordID whether or not the row could be reselected.
        If cDayBookItemPairs.Count = 1 Then
            dxgMyDayBook.CurrentItem = dxgMyDayBook.SelectedItem
            NewTimerPopup.RestartTimer(cDayBookItemPairs(cDayBookItemPairs.Keys(0)))
        End If

    End Sub

    ''' <summary>
    ''' Loads the daily limit from NewTimerPopup and sizes the progress bar to it in minutes.
    ''' </summary>
    Private Sub SetTimeDayBookLimit()
        Try


            iProgress = NewTimerPopup.TimeDaybookLimit

        Catch ex As Exception
            Application.LogHandledError(ex)
        Finally
            ' Runs even if reading the limit failed, leaving the previous iProgress in use, for
            ' example 7.5 gives a maximum of 450.
            Me.pbMyDayBook.Maximum = iProgress * 60
        End Try
    End Sub
    ''' <summary>
    ''' The DataTable index is mapped to the grid row handle. DataTable column names are looked up
    ''' case-insensitively, so "RECORDID" finds RecordID.
    ''' </summary>
    Public Sub SelectDiaryItem(ByVal nRecordId As Integer)
        Try
            Dim dt As DataTable = TryCast(dxgMyDayBook.ItemsSource, DataTable)
            If dt Is Nothing Then Return
            If dt.Rows Is Nothing Then Return
            If dt.Rows.Count = 0 Then Return
            Dim i As Integer = 0
            Dim blSelect As Boolean = False
            ' When no row matches, blSelect stays False and the current selection is left as it
            ' is.
            For i = 0 To dt.Rows.Count - 1
                Dim row As DataRow = dt.Rows(i)
                If Not IsDBNull(row("RECORDID")) Then
                    If row("RECORDID") = nRecordId Then
                        blSelect = True
                        Exit For
                    End If
                End If
            Next
            If blSelect = True Then
                ' Clears the selection one item at a time so that only the matched entry ends up
                ' selected.
                While dxgMyDayBook.SelectedItems.Count > 0
                    dxgMyDayBook.SelectedItems.Remove(dxgMyDayBook.SelectedItems(0))
                End While
                Dim iRowHandle As Integer = dxgMyDayBook.GetRowHandleByListIndex(i)
                dxgMyDayBook.SelectItem(iRowHandle)
                If oMainWindow.IsActive Then dxgMyDayBook.View.Focus()
                dxgMyDayBook.View.FocusedRowHandle = iRowHandle
            End If
            dt = Nothing
            i = Nothing
            blSelect = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub PrintDaybook()

    End Sub
    Public Sub ReportDashboard()

    End Sub
    Public Sub ReportTOPWIP()

    End Sub
    Public Sub ReportWIPByBillDate()

    End Sub
    Public Sub ReportTimeReport()

    End Sub

    ''' <summary>
    ''' Opens the case diary for the given matter code, reusing an open CaseDiaryPage where one
    ''' exists.
    ''' </summary>
    Private Sub GoToCaseDiary(ByVal casecode As String)
        Try

            BusyOrNot.SetBusy()
            Dim oCaseDiaryPage As CaseDiaryPage
            oCaseDiaryPage = Nothing

            ' Keeps the first CaseDiaryPage found among the centre page's children.
            For Each ctrlCenterForm In oMainWindow.MainCenterForm.gCenterPage.Children
                If oCaseDiaryPage Is Nothing Then oCaseDiaryPage = TryCast(ctrlCenterForm, CaseDiaryPage)
            Next

            ' With no diary page open, the matter is set and the menus are driven to the first
            ' group's Case Diary item. A collapsed page needs the ClientCaseMain menu reactivated;
            ' a visible one only needs the matter changed.
            If oCaseDiaryPage Is Nothing Then
                SetCurrentMatterAndFormFields(casecode)
                With oMainWindow

                    .MainBottomMenu.SetActive("ClientCaseMain")
                    .MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup = .MainSideMenu.ctrSideMenuClientCase.navBar.Groups(0)
                    .MainSideMenu.ctrSideMenuClientCase.navBar.ActiveGroup.SelectedItem = .MainSideMenu.ctrSideMenuClientCase.smCaseDiary
                End With
            Else
                If oCaseDiaryPage.Visibility = Visibility.Collapsed Then
                    SetCurrentMatterAndFormFields(casecode)
                    oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
                ElseIf oCaseDiaryPage.Visibility = Visibility.Visible Then
                    SetCurrentMatterAndFormFields(casecode)
                End If


            End If
            ' Searches again because the navigation above can add the diary page. If none exists
            ' even then, the call below throws and the error is logged.
            For Each ctrlCenterForm In oMainWindow.MainCenterForm.gCenterPage.Children
                If oCaseDiaryPage Is Nothing Then oCaseDiaryPage = TryCast(ctrlCenterForm, CaseDiaryPage)
            Next
            oCaseDiaryPage.FetchDiaryAction(CaseDiaryPage.CaseDiaryRetrievalMode.Interactive)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: only the first call with disposing True unhooks the static event.
    ''' The field resets are part of that first pass.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try

                    ' Without this removal, the static event would keep this page alive and keep
                    ' calling StartTimer after disposal.
                    RemoveHandler RibbonBarHome.RestartSelectedTimer, AddressOf StartTimer

                Catch
                End Try
                m_oME = Nothing
                iProgress = Nothing
                SelectRowID = Nothing
                strRowTime = Nothing

            End If

        End If
        ' Set on every call, so a later Dispose(True) does nothing.
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Public entry point; it runs the disposing path and suppresses finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
