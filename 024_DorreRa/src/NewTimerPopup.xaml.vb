' A WPF window shows the current handler's daybook of timed entries and a running timer label, and
' most of its logic is reached through shared members the rest of the program calls. One window
' instance is created lazily through oNewTimerPopup, which returns Nothing while no current
' handler is set, so most shared entry points check it before acting. Daybook rows are loaded with
' the "GetMyDayBook" statement and converted by TimerPopupDaybookItem.GetMyDaybook. Entries are
' edited in DaybookEntryDialog and deleted with "DeleteMyDayBook", after which the grid is
' reloaded. The shown timer is tracked by the shared mnTimerRecordID, where 0 means none, and an
' entry with StopwatchStatus 0 is treated as the running one throughout.
Imports System.ComponentModel
Imports System.Windows
Imports DevExpress.Xpf.Grid

Partial Public Class NewTimerPopup
    Inherits System.Windows.Window
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Bindings on the window listen for this event; the DayBook setter raises it with "DayBook" so
    ''' the list display refreshes.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Properties"
    Private WithEvents dtSizeToHeightForBadDisplays As System.Windows.Threading.DispatcherTimer
#End Region

    Private Shared mnSyncRequired As Integer = 0
    Private Shared mnAutoPostTimerOnCaseChange = 0
    ''' <summary>
    ''' Record ID of the entry whose time the label shows, or 0 for none; MinuteAdjustment,
    ''' ClearTimer and UpdateDayBookEntry all test or reset it.
    ''' </summary>
    Private Shared mnTimerRecordID As Integer = 0
    Private Shared mnTimerStartTicks As Long = 0
    Private Shared mnLastMinuteValue As Integer = 0
    ''' <summary>
    ''' Set once, when the class's shared fields are initialised, so it holds the tick count of that
    ''' moment and not of any later timer start.
    ''' </summary>
    Private Shared mdTimerStart As Long = Date.Now.Ticks

    Private WithEvents mdTimerTimer As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Backing list; the getter replaces Nothing with an empty list, so readers of DayBook never
    ''' get Nothing.
    ''' </summary>
    Private moDaybook As List(Of TimerPopupDaybookItem)
    Public Property DayBook() As List(Of TimerPopupDaybookItem)
        Get
            If moDaybook Is Nothing Then moDaybook = New List(Of TimerPopupDaybookItem)
            Return moDaybook
        End Get
        Set(value As List(Of TimerPopupDaybookItem))
            ' When the window is resizable, its height is unlocked before the new list is
            ' published so it can grow, then it is fitted with SizeToContent.Height. The resulting
            ' ActualHeight, read after the second FWDoEvents call, is pinned as both MinHeight and
            ' MaxHeight, so the height stays fixed until the next assignment.
            If Me.ResizeMode = Windows.ResizeMode.CanResize Then Me.MaxHeight = Double.PositiveInfinity
            moDaybook = value
            NotifyPropertyChanged("DayBook")
            FWDoEvents()
            If Me.ResizeMode = Windows.ResizeMode.CanResize Then
                Me.MinHeight = 0
                Me.MaxHeight = Double.PositiveInfinity
                Me.SizeToContent = Windows.SizeToContent.Height
                FWDoEvents()
                Me.MaxHeight = Me.ActualHeight
                Me.MinHeight = Me.ActualHeight
            End If
        End Set
    End Property

    Public Shared ReadOnly Property FullDaybook As List(Of TimerPopupDaybookItem)
        Get
            Dim sFE As String = String.Empty
            Return FullDaybookFor(CurrentUser.msCurrentHandler)
        End Get
    End Property

    ''' <summary>
    ''' Builds two parameters, the fee earner code (VarChar 10) and a post flag of "N", and runs
    ''' "GetMyDayBook". A failing query leaves oDS as Nothing and a failing conversion keeps the
    ''' list created below, so both cases return an empty list rather than throwing.
    ''' </summary>
    Public Shared Function FullDaybookFor(sFE As String) As List(Of TimerPopupDaybookItem)
        Dim oDS As DataSet = Nothing
        ' In VB, (1) declares the upper bound, so this array has two slots, indices 0 and 1.
        Dim oParameters(1) As System.Data.OleDb.OleDbParameter
        Dim oParam As System.Data.OleDb.OleDbParameter
        oParam = New System.Data.OleDb.OleDbParameter("@FECode", OleDb.OleDbType.VarChar, 10)
        oParam.Value = sFE
        oParameters(0) = oParam
        oParam = New System.Data.OleDb.OleDbParameter("@Post", OleDb.OleDbType.Char, 1)
        oParam.Value = "N"
        oParameters(1) = oParam

        Try
            oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMyDayBook"), oParameters, True)
        Catch
        End Try

        Dim oList As New List(Of TimerPopupDaybookItem)

        If oDS IsNot Nothing Then
            Try : oList = TimerPopupDaybookItem.GetMyDaybook(oDS) : Catch : End Try

            Try : oDS.Dispose() : Catch : End Try
            oDS = Nothing
        End If

        Return oList
    End Function

    ''' <summary>
    ''' The Tick handler is detached before the timer stops and is released. Because the field is
    ''' set to Nothing, a second call returns at the first check.
    ''' </summary>
    Public Sub KillMyTimer()
        If mdTimerTimer Is Nothing Then Exit Sub
        RemoveHandler mdTimerTimer.Tick, AddressOf mdTimerTimer_Tick
        Try : mdTimerTimer.Stop() : Catch : End Try
        Try : mdTimerTimer.IsEnabled = False : Catch : End Try
        mdTimerTimer = Nothing
    End Sub

    ''' <summary>
    ''' Reading oNewTimerPopup may create the window, and it returns Nothing when no handler is set.
    ''' Otherwise the display is set to Stopped before "StopAllTimers" runs for the handler's code,
    ''' so it stays stopped even if the statement fails.
    ''' </summary>
    Public Shared Sub KillAllTimers()
        Dim sFeeCode As String = String.Empty
        If oNewTimerPopup Is Nothing Then Exit Sub
        oNewTimerPopup.TimerStatus = NewTimerStatus.Stopped
        sFeeCode = CurrentUser.msCurrentHandler
        If String.IsNullOrEmpty(sFeeCode) Then Exit Sub

        BusyOrNot.SetBusy()
        Dim oParameters(0) As System.Data.OleDb.OleDbParameter
        Dim oParam As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter("@FeeCode", System.Data.OleDb.OleDbType.VarChar, 10)
        oParam.Value = sFeeCode
        oParameters(0) = oParam
        Try
            ' A failed statement is logged, and the display stays stopped.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StopAllTimers"), oParameters, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the field directly so it never creates the window; a height under 40 counts as not
    ''' loaded.
    ''' </summary>
    Public Shared ReadOnly Property PopupLoaded As Boolean
        Get
            If moNewTimerPopup Is Nothing Then Return False
            If moNewTimerPopup.Height < 40 Then Return False
            Return True
        End Get
    End Property

    Private Shared moNewTimerPopup As NewTimerPopup

    ''' <summary>
    ''' The window is created and InitialiseContent is called only on first access while a handler
    ''' is set. With no handler it returns Nothing but keeps any instance already created.
    ''' </summary>
    Private ReadOnly Shared Property oNewTimerPopup As NewTimerPopup
        Get
            If String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then Return Nothing
            If moNewTimerPopup Is Nothing Then
                moNewTimerPopup = New NewTimerPopup
                moNewTimerPopup.InitialiseContent()
            End If
            Return moNewTimerPopup
        End Get
    End Property
    ''' <summary>
    ''' Returns 1 only when the given record is the one shown and the label's seconds part is 30 or
    ''' more. For example, "00:12:45" gives 1 and "00:12:10" gives 0. A record ID of 0 always gives
    ''' 0.
    ''' </summary>
    Public Shared Function MinuteAdjustment(nRecordID As Integer) As Integer
        If mnTimerRecordID <> nRecordID Then Return 0
        If mnTimerRecordID = 0 Then Return 0
        If oNewTimerPopup Is Nothing Then Return 0
        If CInt(CDate(oNewTimerPopup.lblTimer.Text).ToString("ss")) >= 30 Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' Passes 1/1/1900 and empty details as the action date and text, and leaves post-and-new
    ''' enabled.
    ''' </summary>
    Public Shared Function UpdateDayBookEntry(nRecordID As Integer, oOwner As Window, ByRef bSaveAndNew As Boolean) As Boolean
        Return UpdateDayBookEntry(nRecordID, #1/1/1900#, String.Empty, oOwner, bSaveAndNew)
    End Function
    ''' <summary>
    ''' The only overload that disables post-and-new; the caller does not receive the dialog's
    ''' SaveAndNew result.
    ''' </summary>
    Public Shared Function UpdateDayBookEntry(nRecordID As Integer, oOwner As Window) As Boolean
        Dim bSaveAndNew As Boolean = False
        Return UpdateDayBookEntry(nRecordID, #1/1/1900#, String.Empty, oOwner, True, bSaveAndNew)
    End Function

    Public Shared Function UpdateDayBookEntry(nRecordID As Integer, dtActionDate As Date, strActionDetails As String, oOwner As Window, ByRef bSaveAndNew As Boolean) As Boolean
        Return UpdateDayBookEntry(nRecordID, dtActionDate, strActionDetails, oOwner, False, bSaveAndNew)
    End Function
    ''' <summary>
    ''' If the edited entry is running, the timer is paused while the dialog is open. On cancel it
    ''' resumes and catches up; on save the grid is reloaded and the entry's timer is restarted if
    ''' still present. When no entry is running afterwards, the label and the shown record are
    ''' cleared.
    ''' </summary>
    Private Shared Function UpdateDayBookEntry(nRecordID As Integer, dtActionDate As Date, strActionDetails As String, oOwner As Window, bDisablePostAndNew As Boolean, ByRef bSaveAndNew As Boolean) As Boolean
        If oNewTimerPopup Is Nothing Then Return True

        Dim dtNow As Date = Date.Now
        Dim bTimerStopped As Boolean = False
        Dim sCaseRunning As String = String.Empty
        Dim aList As List(Of TimerPopupDaybookItem) = oNewTimerPopup.DayBook

        ' For an Integer, comparing with Nothing compares with 0, so record 0 skips the search.
        If nRecordID <> Nothing AndAlso aList IsNot Nothing Then
            For Each aItem As TimerPopupDaybookItem In aList
                If aItem.RecordID = nRecordID Then
                    If aItem.StopwatchStatus = 0 Then bTimerStopped = True
                    sCaseRunning = aItem.MATTER
                End If
            Next
        End If

        If bTimerStopped Then oNewTimerPopup.TimerStatus = NewTimerPopup.NewTimerStatus.Stopped

        Dim oPopup As New DaybookEntryDialog(nRecordID, dtActionDate, strActionDetails, bDisablePostAndNew)
        oPopup.SaveAndNew = False
        oPopup.Owner = oOwner
        oPopup.ShowDialog()
        If oPopup.Cancelled Then
            If bTimerStopped Then
                oNewTimerPopup.TimerStatus = NewTimerPopup.NewTimerStatus.Started
                ' Adds the seconds the dialog was open so the pause is not lost; for example, 95
                ' seconds open gives AddSeconds(95).
                AddSeconds(CInt(DateDiff(DateInterval.Second, dtNow, Date.Now)))
            End If

            bSaveAndNew = False
            Return False
        End If
        bSaveAndNew = oPopup.SaveAndNew
        ' The grid is reloaded before the edited entry is looked up again, so the search below
        ' sees the saved values.
        ReloadDaybookGrid(False)

        If bTimerStopped Then
            ' Reset before the search; the check after the loop clears the label only if nothing
            ' has set this field again in the meantime.
            mnTimerRecordID = 0
            aList = oNewTimerPopup.DayBook
            If aList IsNot Nothing Then
                For Each aItem As TimerPopupDaybookItem In aList
                    If aItem.RecordID = nRecordID Then
                        ' A negative TimeInMinutes leaves the entry's timer unrestarted.
                        If aItem.TimeInMinutes >= 0 Then
                            oNewTimerPopup.RestartSelectedTimer(aItem, True)
                        End If

                        ' When sync is required and the edit moved the entry to another matter,
                        ' the main window's current matter and top bar follow it.
                        If SyncRequired = True AndAlso sCaseRunning <> aItem.MATTER Then
                            oMainWindow.moCurrentMatter.SetCurrentMatter(aItem.MATTER)
                            Globals.SetTopBarClientCase()
                        End If
                        Return True
                    End If
                Next
            End If
            If mnTimerRecordID = 0 Then
                oNewTimerPopup.lblTimer.Text = "00:00:00"
                oNewTimerPopup.lTimerMatter.Text = String.Empty
            End If
        Else
            aList = oNewTimerPopup.DayBook
            If aList IsNot Nothing Then
                ' Any entry still running leaves the display untouched; only when none runs is the
                ' label cleared.
                For Each aItem In aList
                    If aItem.StopwatchStatus = 0 Then Return True
                Next
            End If
            mnTimerRecordID = 0
            oNewTimerPopup.lblTimer.Text = "00:00:00"
            oNewTimerPopup.lTimerMatter.Text = String.Empty
        End If

        ' Reached only when nothing was restarted, either because the edited entry was not found
        ' or because no entry is running.
        SetSystemDayBookValues(Nothing)

        Return True
    End Function

    ''' <summary>
    ''' Builds a RecordID lookup of the loaded entries so each ID can be checked for a running
    ''' stopwatch. A duplicate RecordID makes Add throw, which the outer Catch logs, so nothing is
    ''' deleted.
    ''' </summary>
    Public Shared Sub DeleteDaybook(RecordIDs As List(Of Integer), oOwner As Window, bWithUserInteraction As Boolean)
        Try
            If oNewTimerPopup Is Nothing Then Exit Sub

            Dim aList As List(Of TimerPopupDaybookItem) = oNewTimerPopup.DayBook
            Dim aDict As New Dictionary(Of Integer, TimerPopupDaybookItem)
            If aList IsNot Nothing Then
                For Each aItem As DorreRa.TimerPopupDaybookItem In aList
                    aDict.Add(aItem.RecordID, aItem)
                Next
            End If

            If RecordIDs.Count > 0 Then
                Dim nResult As Integer = 1
                ' nResult starts at 1, so calls without user interaction skip the prompt and
                ' delete as if confirmed.
                If bWithUserInteraction Then nResult = Globals.ShowMessage(oOwner, ResCode.GetResourceString("DeleteTimeEntry", RecordIDs.Count.ToString()), ResCode.GetResourceString("MyDayBook"), MessageDialog.IconType.Question, New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}, Nothing, 2)

                If nResult = 1 Then
                    For Each nRecordID As Integer In RecordIDs
                        BusyOrNot.SetBusy()

                        Dim bDontDeleteRunningID As Boolean = False
                        ' A running entry needs a second confirmation, and its deletion also
                        ' clears the timer display.
                        If aDict.ContainsKey(nRecordID) AndAlso aDict.Item(nRecordID).StopwatchStatus = 0 Then bDontDeleteRunningID = True

                        If Not bDontDeleteRunningID Then
                            Dim oParams(0) As System.Data.OleDb.OleDbParameter
                            Dim oParam As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter("@RecordID", OleDb.OleDbType.Integer)
                            oParam.Value = nRecordID
                            oParams(0) = oParam
                            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteMyDayBook"), oParams, True)
                        Else
                            nResult = 1
                            If bWithUserInteraction Then nResult = Globals.ShowMessage(oOwner, ResCode.GetResourceString("CurrentTimerDelete"), ResCode.GetResourceString("MyDayBook"), MessageDialog.IconType.Warning, New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}, Nothing, 2)

                            BusyOrNot.SetBusy()
                            If nResult = 1 Then
                                Dim oParams(0) As System.Data.OleDb.OleDbParameter
                                Dim oParam As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter("@RecordID", OleDb.OleDbType.Integer)
                                oParam.Value = nRecordID
                                oParams(0) = oParam
                                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteMyDayBook"), oParams, True)
                                ClearTimer()
                            End If
                        End If
                    Next
                    ' Only interactive calls reload the grid afterwards.
                    If bWithUserInteraction = True Then ReloadDaybookGrid(True)
                End If
            Else
                ' An empty ID list deletes nothing; interactive callers are told to select a case.
                If bWithUserInteraction Then Globals.ShowMessage(oOwner, ResCode.GetResourceString("SelectCaseForDelete"), ResCode.GetResourceString("MyDayBook"), MessageDialog.IconType.Warning, New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}, Nothing, 1)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Shared Sub DeleteDaybook(RecordIDs As List(Of Integer), oOwner As Window)
        DeleteDaybook(RecordIDs, oOwner, True)
    End Sub

    ''' <summary>
    ''' Single-item form; Nothing is ignored, and the owner window comes from GetOwnerWindow.
    ''' </summary>
    Public Sub DeleteDaybook(oItem As TimerPopupDaybookItem)
        If oItem Is Nothing Then Exit Sub
        DeleteDaybook(New List(Of Integer) From {oItem.RecordID}, Me.GetOwnerWindow())
    End Sub

    Public Sub DeleteDaybook()
        Dim aList As New List(Of Integer)
        ' Without a grid or a selection nothing happens and no prompt appears.
        If lvDaybook Is Nothing OrElse lvDaybook.SelectedItems Is Nothing OrElse lvDaybook.SelectedItems.Count = 0 Then Exit Sub
        Dim oItem As TimerPopupDaybookItem
        Try
            For nCtr As Integer = 0 To lvDaybook.SelectedItems.Count - 1
                oItem = Nothing
                ' Each selected row is cast separately, so rows that are not daybook items are
                ' skipped instead of ending the loop.
                Try : oItem = TryCast(lvDaybook.SelectedItems(nCtr), TimerPopupDaybookItem) : Catch : End Try
                If oItem IsNot Nothing Then aList.Add(oItem.RecordID)
            Next
        Catch
        End Try

        DeleteDaybook(aList, Me.GetOwnerWindow())
    End Sub

    ''' <summary>
    ''' Stops the display unconditionally, blanks the matter, resets the label to "00:00:00" and
    ''' forgets the shown record.
    ''' </summary>
    Public Shared Sub ClearTimer()
        If oNewTimerPopup Is Nothing Then Exit Sub
        oNewTimerPopup.TimerStatus = NewTimerStatus.Stopped
        oNewTimerPopup.lTimerMatter.Text = String.Empty
        oNewTimerPopup.lblTimer.Text = "00:00:00"
        mnTimerRecordID = 0
    End Sub

    ''' <summary>
    ''' Same reset as ClearTimer, but only when no loaded entry has StopwatchStatus 0.
    ''' </summary>
    Public Shared Sub ClearNonRunningTimer()
        If oNewTimerPopup Is Nothing Then Exit Sub
        Dim bFound As Boolean = False
        For Each aItem In oNewTimerPopup.DayBook
            If aItem.StopwatchStatus = 0 Then bFound = True
        Next
        If bFound Then Exit Sub
        oNewTimerPopup.TimerStatus = NewTimerStatus.Stopped
        oNewTimerPopup.lTimerMatter.Text = String.Empty
        oNewTimerPopup.lblTimer.Text = "00:00:00"
        mnTimerRecordID = 0
    End Sub

    ''' <summary>
    ''' Exposes the shown record ID without creating the window; 0 means no timer is shown.
    ''' </summary>
    Public Shared ReadOnly Property CurrentTimerID As Integer
        Get
            Return mnTimerRecordID
        End Get
    End Property

    Private Shared WithEvents dtTimerTopmost As System.Windows.Forms.Timer
    Private WithEvents dtDragMove As System.Windows.Threading.DispatcherTimer
    Private Shared miTimeDaybookLimit As Decimal = (-1)
    Private oRotator As Rotator

End Class
