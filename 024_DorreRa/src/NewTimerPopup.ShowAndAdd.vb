' Shared helpers on the timer popup window keep two per-user timer preferences, show the popup,
' and start or pause daybook timers against a matter or an existing record. Both preference
' properties cache their setting in a field as 0 (not read yet), 1 (on) or 2 (off), so the user
' setting is fetched only once, and both repaint popup controls as they change. AddTimer checks
' the in-memory daybook for a conflicting running timer and may ask the user whether to restart a
' paused timer or start a new one. It then pauses the current timer through
' StopCurrentlyRunningTimer, sends an XML request to the AddTimeDayBook statement and reloads the
' daybook. The shared fields mnTimerRecordID, mnTimerStartTicks, mnLastMinuteValue and
' mdTimerStart describe the current timer: AddTimer sets them and StopCurrentlyRunningTimer reads
' them to work out elapsed minutes. Most members return early, or return False, while
' oNewTimerPopup is Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.ServiceModel
Imports EvlavelData
Imports System.Xml

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class NewTimerPopup
    Inherits System.Windows.Window

    ''' <summary>
    ''' The getter loads the flag from the TimerSyncSettings user setting on first use. Every read
    ''' also repaints the time-slip button, shown when the flag is on and collapsed when it is off,
    ''' so a caller that only queries the flag still keeps the button in step.
    ''' </summary>
    Public Shared Property SyncRequired As Boolean
        Get
            If oNewTimerPopup Is Nothing Then Return False
            If mnSyncRequired = 0 Then
                If CommonMethods.GetUserSettingsBool(CurrentUser.msCurrentHandler, "TimerSyncSettings", False) Then
                    mnSyncRequired = 1
                Else
                    mnSyncRequired = 2

                End If
            End If
            If mnSyncRequired = 1 Then
                oNewTimerPopup.btnPopupTimeSlip.Visibility = Visibility.Visible
                Return True
            Else
                oNewTimerPopup.btnPopupTimeSlip.Visibility = Visibility.Collapsed
                Return False

            End If
        End Get
        Set(value As Boolean)
            If oNewTimerPopup Is Nothing Then Exit Property
            ' The checkbox handlers are detached while IsChecked is set below, so the change made
            ' here does not re-enter chkSyncRequired_CheckChanged. They are attached again at the
            ' end on both branches.
            RemoveHandler oNewTimerPopup.chkSyncRequired.Checked, AddressOf oNewTimerPopup.chkSyncRequired_CheckChanged
            RemoveHandler oNewTimerPopup.chkSyncRequired.Unchecked, AddressOf oNewTimerPopup.chkSyncRequired_CheckChanged
            If value = True Then
                CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "TimerSyncSettings", "True")
                mnSyncRequired = 1
                oNewTimerPopup.btnPopupTimeSlip.Visibility = Visibility.Visible
                oNewTimerPopup.chkSyncRequired.IsChecked = True
            Else
                CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "TimerSyncSettings", "False")
                mnSyncRequired = 2
                oNewTimerPopup.btnPopupTimeSlip.Visibility = Visibility.Collapsed
                oNewTimerPopup.chkSyncRequired.IsChecked = False
            End If
            AddHandler oNewTimerPopup.chkSyncRequired.Checked, AddressOf oNewTimerPopup.chkSyncRequired_CheckChanged
            AddHandler oNewTimerPopup.chkSyncRequired.Unchecked, AddressOf oNewTimerPopup.chkSyncRequired_CheckChanged
        End Set
    End Property

    ''' <summary>
    ''' Paints the letter-A indicator from the cached auto-post flag. When the flag has not been
    ''' loaded yet, reading the AutoPostTimerOnCaseChange property loads it and does the painting
    ''' itself, so the local value is not needed further.
    ''' </summary>
    Private Shared Sub SetAPT()
        If oNewTimerPopup Is Nothing Then Exit Sub
        If mnAutoPostTimerOnCaseChange = 0 Then
            Dim bAPTOCC As Boolean = AutoPostTimerOnCaseChange
        ElseIf mnAutoPostTimerOnCaseChange = 1 Then
            oNewTimerPopup.tbLetterA.Foreground = Brushes.Red
            oNewTimerPopup.tbLetterAOnOff.Text = "on"
        Else
            oNewTimerPopup.tbLetterA.Foreground = Brushes.DarkGray
            oNewTimerPopup.tbLetterAOnOff.Text = "off"
        End If
    End Sub
    ''' <summary>
    ''' Unlike SyncRequired, the getter repaints the letter-A indicator only on the first load;
    ''' later reads return the cached value without touching the UI, and SetAPT repaints from the
    ''' cache.
    ''' </summary>
    Public Shared Property AutoPostTimerOnCaseChange As Boolean
        Get
            If oNewTimerPopup Is Nothing Then Return False
            If mnAutoPostTimerOnCaseChange = 0 Then
                If CommonMethods.GetUserSettingsBool(CurrentUser.msCurrentHandler, "RequestAutoPostTimerOnCaseChange", False) Then
                    mnAutoPostTimerOnCaseChange = 1
                    oNewTimerPopup.tbLetterA.Foreground = Brushes.Red
                    oNewTimerPopup.tbLetterAOnOff.Text = "on"
                Else
                    mnAutoPostTimerOnCaseChange = 2
                    oNewTimerPopup.tbLetterA.Foreground = Brushes.DarkGray
                    oNewTimerPopup.tbLetterAOnOff.Text = "off"
                End If
            End If
            If mnAutoPostTimerOnCaseChange = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If oNewTimerPopup Is Nothing Then Exit Property
            ' The setter always persists the value and repaints, even when it equals the cached
            ' one.
            If value = True Then
                CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "RequestAutoPostTimerOnCaseChange", "True")
                mnAutoPostTimerOnCaseChange = 1
                oNewTimerPopup.tbLetterA.Foreground = Brushes.Red
                oNewTimerPopup.tbLetterAOnOff.Text = "on"
            Else
                CommonMethods.SetUserSettings(CurrentUser.msCurrentHandler, "RequestAutoPostTimerOnCaseChange", "False")
                mnAutoPostTimerOnCaseChange = 2
                oNewTimerPopup.tbLetterA.Foreground = Brushes.DarkGray
                oNewTimerPopup.tbLetterAOnOff.Text = "off"
            End If
        End Set
    End Property

    Public Shared Function TimerIsLoaded() As Boolean
        If oNewTimerPopup Is Nothing Then Return False
        Return oNewTimerPopup.IsLoaded
    End Function

    ''' <summary>
    ''' True only when the popup exists, has been loaded and its Visibility is Visible; a hidden or
    ''' collapsed popup counts as not visible.
    ''' </summary>
    Public Shared Function TimerIsVisible() As Boolean
        If oNewTimerPopup Is Nothing Then Return False
        If oNewTimerPopup.IsLoaded = False Then Return False
        If oNewTimerPopup.Visibility = Visibility.Visible Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Does nothing when no popup exists. A popup that was hidden has all timers killed and its
    ''' daybook grid reloaded with False before it is shown again. With no owner it is made topmost;
    ''' otherwise the given window owns it.
    ''' </summary>
    Public Shared Sub ShowTimerPopup(oOwner As Window)
        If oNewTimerPopup IsNot Nothing Then
            If oNewTimerPopup.Visibility = Visibility.Hidden Then
                KillAllTimers()
                ReloadDaybookGrid(False)
            End If
            If oOwner Is Nothing Then
                oNewTimerPopup.Topmost = True
            Else
                oNewTimerPopup.Owner = oOwner
            End If
            oNewTimerPopup.Show()
        End If
    End Sub

    Public Shared Sub ClearPopup()
        moNewTimerPopup = Nothing
    End Sub

    ''' <summary>
    ''' Picks the parent for message dialogs: the popup when it exists, is loaded and is visible;
    ''' otherwise the main window.
    ''' </summary>
    Private Shared Function GetOwnerWindow() As System.Windows.Window
        Dim oOwnerWindow As System.Windows.Window = Nothing
        If oNewTimerPopup IsNot Nothing Then
            If oNewTimerPopup.IsLoaded Then
                If oNewTimerPopup.Visibility = Visibility.Visible Then
                    oOwnerWindow = oNewTimerPopup
                End If
            End If
        End If
        If oOwnerWindow Is Nothing Then
            oOwnerWindow = Globals.oMainWindow
        End If
        Return oOwnerWindow
    End Function

    ''' <summary>
    ''' Starts a timer for an existing daybook record when iRecordID is not 0, or for a matter when
    ''' iRecordID is 0, then records it in the database and refreshes the popup. StopwatchStatus 0
    ''' marks a running entry and 1 a paused one, as StopCurrentlyRunningTimer sets 1 after pausing.
    ''' </summary>
    Public Shared Sub AddTimer(strMatter As String, iRecordID As Integer, iStopwatchStatus As Integer, bAddNew As Boolean, bZeroTimersAlreadyTakenCareOf As Boolean)

        If oNewTimerPopup Is Nothing Then Exit Sub
        Dim iTimeInMinutes As Integer = 0
        Dim sFeeEarner As String = String.Empty
        ' Start time for the new timer. Every branch that shows a dialog clears this to 0.
        Dim mdThisTime As Long = Date.Now.Ticks
        Dim oDayBook As List(Of TimerPopupDaybookItem) = FullDaybook
        Dim bAlreadyStoppedRunningTimer As Boolean = False

        If oDayBook IsNot Nothing Then
            ' Reactivating a record: refuse when that record is already running; otherwise deal
            ' with the current timer and pause whatever is running before the add call.
            If iRecordID <> 0 Then
                'Check the timer we want to reactivate isn't already running!!!!
                For Each ooTimerPopupDaybookItem In oDayBook
                    If ooTimerPopupDaybookItem.RecordID = iRecordID Then
                        If ooTimerPopupDaybookItem.StopwatchStatus = 0 Then
                            'Return error message
                            Dim oControls As New List(Of String)
                            oControls.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Dim oOwnerWindow As System.Windows.Window = GetOwnerWindow()
                            mdThisTime = 0L
                            Globals.ShowMessage(oOwnerWindow, ResCode.GetResourceString("TimerAlreadyRunning", {Globals.CaseLabel}), ResCode.GetResourceString("TimerAlreadyRunningHeader"), MessageDialog.IconType.Information, oControls, Nothing, 1)
                            Exit Sub
                        End If
                    End If
                Next

                ' The flag is still False at this point on this path, so the current timer is
                ' always examined here.
                If bAlreadyStoppedRunningTimer = False Then
                    ' If the current timer's entry is paused, it is passed to RestartSelectedTimer
                    ' with False and zero-length running entries are removed before the running
                    ' timer is stopped.
                    If mnTimerRecordID <> 0 Then
                        For Each oTimerPopupDaybookItem In oNewTimerPopup.DayBook
                            If oTimerPopupDaybookItem.RecordID = mnTimerRecordID Then
                                If oTimerPopupDaybookItem.StopwatchStatus = 1 Then
                                    oNewTimerPopup.RestartSelectedTimer(oTimerPopupDaybookItem, False)
                                    DeleteZeroRunningTimer()
                                    bAlreadyStoppedRunningTimer = True
                                End If
                            End If
                        Next
                    End If
                End If
                StopCurrentlyRunningTimer()
            Else
                ' A non-empty matter is checked against its existing posted entries. An empty
                ' matter skips every check and goes straight to starting a blank timer.
                If String.IsNullOrEmpty(strMatter) = False Then

                    'Now check if a timer against this matter already exists
                    Dim iTimeEntries As Integer = 0
                    Dim iRecordIDIfThisRunning As Integer = 0
                    Dim iLastRecordID As Integer = 0

                    ' Counts this matter's posted (Post = Y) entries that do not have negative
                    ' minutes. iRecordIDIfThisRunning is set when one of them is the current
                    ' timer, and iLastRecordID keeps the first such record met in daybook order.
                    For Each ooTimerPopupDaybookItem In oDayBook
                        If ooTimerPopupDaybookItem.DisplayMatter = strMatter Then
                            'so this matter has at least one timer 
                            'does it already exist
                            If ooTimerPopupDaybookItem.StopwatchStatus = 0 Then
                                'Return error message
                                Dim oControls As New List(Of String)
                                oControls.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                Dim oOwnerWindow As System.Windows.Window = GetOwnerWindow()
                                mdThisTime = 0L
                                Globals.ShowMessage(oOwnerWindow, ResCode.GetResourceString("TimerAlreadyRunning", {Globals.CaseLabel}), ResCode.GetResourceString("TimerAlreadyRunningHeader"), MessageDialog.IconType.Information, oControls, Nothing, 1)
                                Exit Sub
                            ElseIf String.IsNullOrEmpty(strMatter) = False And ooTimerPopupDaybookItem.Post = "Y" And ooTimerPopupDaybookItem.TimeInMinutes < 0 Then
                                'ignored
                            ElseIf String.IsNullOrEmpty(strMatter) = False And ooTimerPopupDaybookItem.Post = "Y" Then
                                If ooTimerPopupDaybookItem.RecordID = mnTimerRecordID Then
                                    iRecordIDIfThisRunning = ooTimerPopupDaybookItem.RecordID
                                End If
                                If iLastRecordID = 0 Then
                                    iLastRecordID = ooTimerPopupDaybookItem.RecordID
                                End If
                                iTimeEntries += 1
                            End If
                        End If
                    Next

                    ' When the caller did not force a new entry, the count decides: 0 entries
                    ' means add new, 1 asks whether to restart or start new, and more than 1 asks
                    ' whether to start new or choose from the list.
                    If bAddNew = False Then

                        If iTimeEntries = 0 Then
                            'no timer for this matter, must flag for a new timer
                            bAddNew = True
                        ElseIf iTimeEntries = 1 Then
                            '1 entry exists - so query if restart or new
                            Dim oControls As New List(Of String)
                            oControls.Add(ResCode.GetResourceString("AlreadyHasPausedTimerRestart"))
                            oControls.Add(ResCode.GetResourceString("AlreadyHasPausedTimerNew"))

                            Dim oOwnerWindow As System.Windows.Window = GetOwnerWindow()
                            mdThisTime = 0L
                            ' Button 1 is restart and button 2 is new, in the order they were
                            ' added to oControls. Any other result falls through to the add with
                            ' bAddNew still False.
                            Dim iMsgResults = Globals.ShowMessage(oOwnerWindow, ResCode.GetResourceString("AlreadyHasPausedTimer", {Globals.CaseLabel}), ResCode.GetResourceString("AlreadyHasPausedTimerHeader"), MessageDialog.IconType.Question, oControls, Nothing, 1)

                            If iMsgResults = 2 Then
                                'new
                                bAddNew = True
                                ' Before a new entry is added, a paused current timer for this
                                ' matter goes through RestartSelectedTimer. The flag then stops
                                ' the later block from handling it a second time.
                                If iRecordIDIfThisRunning <> 0 Then
                                    For Each oTimerPopupDaybookItem In oNewTimerPopup.DayBook
                                        If oTimerPopupDaybookItem.RecordID = iRecordIDIfThisRunning Then
                                            If oTimerPopupDaybookItem.StopwatchStatus = 1 Then
                                                oNewTimerPopup.RestartSelectedTimer(oTimerPopupDaybookItem, False)
                                                DeleteZeroRunningTimer()
                                                bAlreadyStoppedRunningTimer = True
                                            End If
                                        End If
                                    Next
                                End If
                            ElseIf iMsgResults = 1 Then
                                'restart
                                If iRecordIDIfThisRunning <> 0 Then
                                    'already running return quickly
                                    oNewTimerPopup.TimerStatus = NewTimerStatus.Started
                                    ' The matter's entry is already the current timer, so marking
                                    ' the popup Started resumes it without a database add.
                                    Exit Sub
                                Else
                                    'check if daybook has any running timers which need stopping
                                    Dim bNotRunning As Boolean = False
                                    ' bNotRunning becomes True when any daybook entry is running.
                                    ' Only when no entry is running does the code resume the
                                    ' remembered entry directly.
                                    For Each oTimerPopupDaybookItem In oNewTimerPopup.DayBook
                                        If oTimerPopupDaybookItem.StopwatchStatus = 0 Then
                                            bNotRunning = True
                                        End If
                                    Next

                                    If bNotRunning = False Then
                                        For Each oTimerPopupDaybookItem In oNewTimerPopup.DayBook
                                            If oTimerPopupDaybookItem.RecordID = iLastRecordID Then
                                                ' An entry with no saved seconds is not resumed
                                                ' here. Control then falls through to the database
                                                ' add with bAddNew False, as it also does when
                                                ' another timer is running.
                                                If oTimerPopupDaybookItem.SavedSeconds <> 0 Then
                                                    oNewTimerPopup.lvDaybook.SelectedItem = oTimerPopupDaybookItem
                                                    mnTimerRecordID = oTimerPopupDaybookItem.RecordID
                                                    oNewTimerPopup.TimerStatus = NewTimerStatus.Started
                                                    Exit Sub
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            'more than 1
                            Dim oControls As New List(Of String)
                            oControls.Add(ResCode.GetResourceString("AlreadyHasPausedTimerNew"))
                            oControls.Add(ResCode.GetResourceString("AlreadyHasPausedTimersChoose"))

                            Dim oOwnerWindow As System.Windows.Window = GetOwnerWindow()
                            mdThisTime = 0L
                            ' Here button 1 is new and button 2 is choose, the reverse of the
                            ' single-entry dialog. The message receives the case label and the
                            ' entry count.
                            Dim iMsgResults = Globals.ShowMessage(oOwnerWindow, ResCode.GetResourceString("AlreadyHasPausedTimers", {Globals.CaseLabel, iTimeEntries.ToString}), ResCode.GetResourceString("AlreadyHasPausedTimerHeader"), MessageDialog.IconType.Question, oControls, Nothing, 1)

                            If iMsgResults = 1 Then
                                'new
                                bAddNew = True
                                If iRecordIDIfThisRunning <> 0 Then
                                    For Each oTimerPopupDaybookItem In oNewTimerPopup.DayBook
                                        If oTimerPopupDaybookItem.RecordID = iRecordIDIfThisRunning Then
                                            If oTimerPopupDaybookItem.StopwatchStatus = 1 Then
                                                oNewTimerPopup.RestartSelectedTimer(oTimerPopupDaybookItem, False)
                                                DeleteZeroRunningTimer()
                                                bAlreadyStoppedRunningTimer = True
                                            End If
                                        End If
                                    Next
                                End If
                            ElseIf iMsgResults = 2 Then
                                'choose
                                If moNewTimerPopup Is Nothing Then
                                    ' Choose always leaves without adding. The grid is reloaded
                                    ' with True when the popup field is empty or the list is
                                    ' missing or has no items; otherwise the current list is left
                                    ' for the user to pick from.
                                    ReloadDaybookGrid(True)
                                    Exit Sub
                                End If

                                If oNewTimerPopup.lvDaybook.ItemsSource Is Nothing Then
                                    ReloadDaybookGrid(True)
                                    Exit Sub
                                End If

                                Dim oList As List(Of TimerPopupDaybookItem) = Nothing
                                Try
                                    ' TryCast gives Nothing instead of throwing when ItemsSource
                                    ' is some other collection type, and the Nothing check below
                                    ' handles that case.
                                    oList = TryCast(oNewTimerPopup.lvDaybook.ItemsSource, List(Of TimerPopupDaybookItem))
                                Catch
                                End Try
                                If oList Is Nothing Then
                                    ReloadDaybookGrid(True)
                                    Exit Sub
                                End If
                                If oList.Count = 0 Then
                                    ReloadDaybookGrid(True)
                                    Exit Sub
                                End If
                                Exit Sub
                            End If
                        End If

                        ' If no dialog path has already handled it, a paused current timer goes
                        ' through RestartSelectedTimer before the running timer is paused. This
                        ' matter's entry is tried first, then the global current record.
                        If bAlreadyStoppedRunningTimer = False Then
                            If iRecordIDIfThisRunning <> 0 Then
                                For Each oTimerPopupDaybookItem In oNewTimerPopup.DayBook
                                    If oTimerPopupDaybookItem.RecordID = iRecordIDIfThisRunning Then
                                        If oTimerPopupDaybookItem.StopwatchStatus = 1 Then
                                            oNewTimerPopup.RestartSelectedTimer(oTimerPopupDaybookItem, False)
                                            DeleteZeroRunningTimer()
                                            bAlreadyStoppedRunningTimer = True
                                        End If
                                    End If
                                Next
                            ElseIf mnTimerRecordID <> 0 Then
                                For Each oTimerPopupDaybookItem In oNewTimerPopup.DayBook
                                    If oTimerPopupDaybookItem.RecordID = mnTimerRecordID Then
                                        If oTimerPopupDaybookItem.StopwatchStatus = 1 Then
                                            oNewTimerPopup.RestartSelectedTimer(oTimerPopupDaybookItem, False)
                                            DeleteZeroRunningTimer()
                                            bAlreadyStoppedRunningTimer = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Zero-length running entries are removed before the running timer is paused,
                    ' on both the matter path and the blank path.
                    DeleteZeroRunningTimer()
                    StopCurrentlyRunningTimer()
                Else
                    DeleteZeroRunningTimer()
                    StopCurrentlyRunningTimer()
                End If
            End If
            ' A reactivated record keeps its existing minutes, taken from the last daybook item
            ' with that ID; a new entry sends 0.
            If iRecordID <> 0 Then
                For Each oTimerPopupDaybookItem In oDayBook
                    If oTimerPopupDaybookItem.RecordID = iRecordID Then
                        iTimeInMinutes = oTimerPopupDaybookItem.TimeInMinutes
                    End If
                Next
            End If
        End If

        sFeeEarner = CurrentUser.msCurrentHandler
        Try
            ' Builds a single-element request. For example, matter M, handler H, record 0, status
            ' 0 and bAddNew True give <tdb matter='M' feeearner='H' minutes='0'
            ' stopwatchstatus='0' recordid='0' updatebypass='0' deletebypass='1' addnew='1'/>.
            Dim oDoc As New XmlDocument
            Dim oNode As XmlElement = oDoc.CreateElement("tdb")
            oDoc.AppendChild(oNode)

            Dim oAttr As XmlAttribute = oDoc.CreateAttribute("matter")
            oAttr.Value = strMatter
            oNode.Attributes.SetNamedItem(oAttr)

            oAttr = oDoc.CreateAttribute("feeearner")
            oAttr.Value = sFeeEarner
            oNode.Attributes.SetNamedItem(oAttr)

            oAttr = oDoc.CreateAttribute("minutes")
            oAttr.Value = iTimeInMinutes.ToString
            oNode.Attributes.SetNamedItem(oAttr)

            oAttr = oDoc.CreateAttribute("stopwatchstatus")
            oAttr.Value = iStopwatchStatus.ToString
            oNode.Attributes.SetNamedItem(oAttr)

            oAttr = oDoc.CreateAttribute("recordid")
            oAttr.Value = iRecordID.ToString
            oNode.Attributes.SetNamedItem(oAttr)

            oAttr = oDoc.CreateAttribute("updatebypass")
            oAttr.Value = "0"
            oNode.Attributes.SetNamedItem(oAttr)

            oAttr = oDoc.CreateAttribute("deletebypass")
            oAttr.Value = "1"
            oNode.Attributes.SetNamedItem(oAttr)

            oAttr = oDoc.CreateAttribute("addnew")
            If bAddNew = True Then
                oAttr.Value = "1"
            Else
                oAttr.Value = "0"
            End If
            oNode.Attributes.SetNamedItem(oAttr)

            BusyOrNot.SetBusy()
            Dim oData As New DataSet
            Dim oParams(0) As OleDb.OleDbParameter
            Dim oParam0 As New OleDb.OleDbParameter("@xml", OleDb.OleDbType.VarWChar, -1)
            oParam0.Value = oDoc.OuterXml
            oParams(0) = oParam0
            ' If the call throws, the error is logged and the record ID, ticks and last minute
            ' value are cleared in the Catch below.
            oData = DBCode.moKHD.FillDataSet(ResCode.GetSQLStatement("AddTimeDayBook"), oParams, True)
            ' The current-timer fields are cleared before the result is read, so an empty result
            ' leaves record 0 as the current timer.
            mnTimerRecordID = 0
            mnTimerStartTicks = 0
            mnLastMinuteValue = 0
            ' mdThisTime is 0 after any dialog, so the start is then taken as now, after the user
            ' answered, and the time spent in the dialog is not counted.
            If mdThisTime <> 0L Then
                mdTimerStart = mdThisTime
            Else
                mdTimerStart = Date.Now.Ticks
            End If
            If oData IsNot Nothing Then
                If oData.Tables.Count > 0 Then
                    If oData.Tables(0).Rows.Count > 0 Then
                        ' The first row gives the minutes already on the record and its ID. The
                        ' minutes become the starting offset in ticks; for example, 12 minutes
                        ' gives 7,200,000,000 ticks. They also become the last saved minute count,
                        ' so StopCurrentlyRunningTimer only saves once the total passes it.
                        mnTimerStartTicks = TimeSpan.FromMinutes(oData.Tables(0).Rows(0).Item("Minutes")).Ticks
                        mnLastMinuteValue = oData.Tables(0).Rows(0).Item("Minutes")
                        mnTimerRecordID = oData.Tables(0).Rows(0).Item("RecordID")
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
            mnTimerRecordID = 0
            mnTimerStartTicks = 0
            mnLastMinuteValue = 0
        End Try

        ' The daybook is reloaded for the handler's posted entries. A failed query leaves oDS
        ' Nothing, and the popup's DayBook then keeps its old contents.
        BusyOrNot.SetBusy()
        Dim oDS As DataSet = Nothing
        Dim oParamFE As New OleDb.OleDbParameter("@FECode", OleDb.OleDbType.VarChar, 10)
        oParamFE.Value = sFeeEarner
        Dim oParamPost As New OleDb.OleDbParameter("@Post", OleDb.OleDbType.Char, 1)
        oParamPost.Value = "Y"
        Dim oParamlist(1) As OleDb.OleDbParameter
        oParamlist(0) = oParamFE
        oParamlist(1) = oParamPost
        Try
            oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMyDayBook"), oParamlist, True)
        Catch
        End Try
        Dim bThisStarted As Boolean = False
        If oDS IsNot Nothing Then
            If oDS.Tables.Count > 0 Then
                If oDS.Tables(0).Rows.Count > 0 Then
                    For Each oRow In oDS.Tables(0).Rows
                        ' Looks for the entry just added: same matter, running, and carrying the
                        ' record ID the add returned. This is done only when the caller asked for
                        ' a running status.
                        If oRow.item("Matter") = strMatter Then
                            If oRow.item("StopwatchStatus") = 0 Then
                                If oRow.item("RecordID") = mnTimerRecordID Then
                                    If iStopwatchStatus = 0 Then
                                        If String.IsNullOrEmpty(strMatter) Then
                                            oNewTimerPopup.lTimerMatter.Text = "(Blank Timer)"
                                            oNewTimerPopup.gTimerName.ToolTip = Nothing
                                        Else
                                            oNewTimerPopup.lTimerMatter.Text = oRow.item("DisplayMatter")
                                            oNewTimerPopup.gTimerName.ToolTip = oRow.item("MatterDetails")
                                        End If
                                        ' The status is read back after being set. When it reads
                                        ' Started, the daybook is fetched again before the loop
                                        ' ends, so the list is rebuilt from the later result.
                                        oNewTimerPopup.TimerStatus = NewTimerStatus.Started

                                        If oNewTimerPopup.TimerStatus = NewTimerStatus.Started Then
                                            bThisStarted = True
                                            oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMyDayBook"), oParamlist, True)
                                            Exit For
                                        Else
                                            ' The entry still counts as started here, so the
                                            ' status is not forced to Stopped below.
                                            bThisStarted = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' The grid data is rebuilt from whichever result set is current, before that DataSet
            ' is disposed.
            oNewTimerPopup.DayBook = TimerPopupDaybookItem.GetMyDaybook(oDS)
        End If
        If oDS IsNot Nothing Then
            Try
                oDS.Dispose()
            Catch

            End Try
            oDS = Nothing
        End If
        ' With no started matching entry, the popup is set to Stopped.
        If bThisStarted = False Then
            oNewTimerPopup.TimerStatus = NewTimerStatus.Stopped
        End If

        SetSystemDayBookValues(Nothing)
    End Sub

    ''' <summary>
    ''' Pauses the current timer. It saves the timer's minutes when they have grown, runs
    ''' PauseDayBookEntry for it, marks the daybook item paused and resets the popup's stop and
    ''' start controls. KillAllTimers runs afterwards whether or not a timer was running.
    ''' </summary>
    Private Shared Sub StopCurrentlyRunningTimer()
        If oNewTimerPopup Is Nothing Then Exit Sub
        If oNewTimerPopup.TimerStatus = NewTimerStatus.Started Then
            ' Elapsed length is the minutes the record had at start, plus the time since
            ' mdTimerStart, plus 30 seconds. For example, 12 minutes stored and 4 min 45 s run
            ' give 17 min 15 s, which is 1035 seconds or 17 minutes.
            Dim iLastTimerLengthInTicks As Long = mnTimerStartTicks
            Dim iNowTicks As Long = DateTime.Now.Ticks - mdTimerStart
            Dim iThisTimerLengthInTicks As Long = iLastTimerLengthInTicks + iNowTicks
            'Add 30 seconds to allow for possible delay and stopping the Stopwatch
            iThisTimerLengthInTicks = iThisTimerLengthInTicks + TimeSpan.FromSeconds(30).Ticks
            Dim iMinutes As Integer = CInt(TimeSpan.FromTicks(iThisTimerLengthInTicks).TotalSeconds \ 60)
            ' Only a rise above the last saved minute count writes to the database. With
            ' mnLastMinuteValue 12, the 17 above saves 1035 seconds, and 17 becomes the new last
            ' value.
            If iMinutes > mnLastMinuteValue Then
                Dim iSeconds As Integer = CInt(TimeSpan.FromTicks(iThisTimerLengthInTicks).TotalSeconds)
                SetTimerMinutes(mnTimerRecordID, iSeconds, True)
                mnLastMinuteValue = iMinutes
                SetSystemDayBookValues(Nothing)
            End If
            BusyOrNot.SetBusy()
            Dim oParam As New OleDb.OleDbParameter("@RecordID", OleDb.OleDbType.Integer)
            oParam.Value = mnTimerRecordID
            Dim oParams(0) As OleDb.OleDbParameter
            oParams(0) = oParam
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("PauseDayBookEntry"), oParams, True)

            Dim oDaybook As List(Of DorreRa.TimerPopupDaybookItem) = oNewTimerPopup.DayBook

            ' Only the first item with the current record ID is updated. Each UI step has its own
            ' Try, so a failure in one step does not skip the status change or KillMyTimer.
            For Each oDayBookItem As TimerPopupDaybookItem In oDaybook
                If oDayBookItem.RecordID = mnTimerRecordID Then
                    oDayBookItem.StopwatchStatus = 1
                    Try
                        oNewTimerPopup.oRotator.StopRotating()
                        oNewTimerPopup.gStopTimer.Visibility = Visibility.Collapsed
                        oNewTimerPopup.gStartTimer.Visibility = Visibility.Visible
                    Catch
                    End Try
                    Try
                        ' Sets the field mnTimerStatus directly, not the TimerStatus property.
                        oNewTimerPopup.mnTimerStatus = NewTimerStatus.Stopped
                    Catch
                    End Try
                    Try
                        oNewTimerPopup.KillMyTimer()
                        Exit For
                    Catch
                        Exit For
                    End Try
                End If
            Next
        End If
        KillAllTimers()

    End Sub

End Class
