' Shared helpers on the timer popup that load the current handler's daybook from the database,
' keep the popup's running-timer caption in step with it, and auto-post, delete, pause or add
' timers. Most routines first check the shared oNewTimerPopup instance and do nothing when it is
' Nothing. DayBook is rebuilt by ReloadDaybookGrid and read by the other routines, so the
' auto-post and add routines reload it first. A StopwatchStatus of 0 marks a running item and 1 a
' paused one. SetSystemDayBookValues turns the same query's extra tables into the header caption,
' the taskbar progress and a refresh of any open MyDayBookPage.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Xml
Imports EvlavelData

Partial Public Class NewTimerPopup
    Inherits Window

    ''' <summary>
    ''' Runs the daybook query for the current handler with post flag "Y", rebuilds DayBook from the
    ''' result and sets the caption from the running items. When bWithSetSystem is True, the same
    ''' DataSet is handed to SetSystemDayBookValues before disposal, so the header totals need no
    ''' second query.
    ''' </summary>
    Public Shared Sub ReloadDaybookGrid(ByVal bWithSetSystem As Boolean)
        BusyOrNot.SetBusy()

        Dim ods As DataSet = Nothing
        Dim strCurrentHandler As String = String.Empty
        strCurrentHandler = CurrentUser.msCurrentHandler

        If Not oNewTimerPopup Is Nothing Then

            ' The handler and "Y" are passed to the query in this order.
            Dim pFeSearch As New OleDbParameter("@FECode", OleDbType.VarChar, 10)
            pFeSearch.Value = strCurrentHandler
            Dim pPostSearch As New OleDbParameter("@Post", OleDbType.Char, 1)
            pPostSearch.Value = "Y"
            Dim pCollectionSearch As New List(Of OleDbParameter) From {pFeSearch, pPostSearch}

            Dim myparms() As OleDbParameter = pCollectionSearch.ToArray
            Try
                ' A failed query is swallowed, leaving ods Nothing, so DayBook keeps its previous
                ' contents.
                ods = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMyDayBook"), myparms, True)
            Catch ex As Exception

            End Try

            If Not ods Is Nothing Then
                ' DayBook is replaced only when a result came back.
                oNewTimerPopup.DayBook = TimerPopupDaybookItem.GetMyDaybook(ods)
            End If

#Region "Starting/Stopping Timers"

            Dim loDaybook As List(Of TimerPopupDaybookItem) = oNewTimerPopup.DayBook
            ' An empty daybook resets the display to a stopped timer with a zeroed clock and exits
            ' early, still passing ods on for the header totals when asked.
            If loDaybook.Count = 0 Then
                oNewTimerPopup.TimerStatus = NewTimerStatus.Stopped
                oNewTimerPopup.lTimerMatter.Text = String.Empty
                oNewTimerPopup.lblTimer.Text = "00:00:00"
                If bWithSetSystem = True Then
                    SetSystemDayBookValues(ods)
                End If

                ' A failure to dispose is ignored.
                Try
                    ods.Dispose()
                Catch ex As Exception

                End Try
                ods = Nothing
                Exit Sub
            End If

            ' If several items are running, the last one in the list sets the caption. An empty
            ' MATTER shows as a blank timer with no tooltip.
            For Each oDayBookItem As TimerPopupDaybookItem In loDaybook
                If oDayBookItem.StopwatchStatus = 0 Then
                    If String.IsNullOrEmpty(oDayBookItem.MATTER) Then
                        oNewTimerPopup.lTimerMatter.Text = "(Blank Timer)"
                        oNewTimerPopup.gTimerName.ToolTip = Nothing
                    Else
                        oNewTimerPopup.lTimerMatter.Text = oDayBookItem.DisplayMatter
                        oNewTimerPopup.gTimerName.ToolTip = oDayBookItem.MatterDetails
                    End If
                End If
            Next

            ' Called before disposal because SetSystemDayBookValues reads this DataSet.
            If bWithSetSystem = True Then
                SetSystemDayBookValues(ods)
            End If

            Try
                ods.Dispose()
            Catch ex As Exception

            End Try
            ods = Nothing

#End Region

        End If
    End Sub
    ''' <summary>
    ''' Closes the popup by calling its close-button handler directly, with no sender or event
    ''' arguments, when DayBook is Nothing or empty.
    ''' </summary>
    Public Shared Sub CloseIfNothingLeft()
        If Not oNewTimerPopup Is Nothing Then
            If oNewTimerPopup.DayBook Is Nothing Then
                oNewTimerPopup.xButton_MouseLeftButtonUp(Nothing, Nothing)

            ElseIf oNewTimerPopup.DayBook.Count = 0 Then
                oNewTimerPopup.xButton_MouseLeftButtonUp(Nothing, Nothing)

            End If

        End If
    End Sub
    ''' <summary>
    ''' Resumes a timer only when no DayBook item is running. Items with zero SavedSeconds are never
    ''' restarted.
    ''' </summary>
    Public Shared Sub RestartCurrentTimerIfStopped()
        Dim bAnyRunningTimers As Boolean = False

        If Not oNewTimerPopup Is Nothing Then

            For Each timer As TimerPopupDaybookItem In oNewTimerPopup.DayBook
                If timer.StopwatchStatus = 0 Then
                    bAnyRunningTimers = True
                End If
            Next

            If bAnyRunningTimers = False Then

                For Each timer As TimerPopupDaybookItem In oNewTimerPopup.DayBook
                    ' With no remembered record, the first item with saved seconds is selected in
                    ' the list and restarted. Otherwise only the item matching mnTimerRecordID is
                    ' restarted, and the selection is left alone.
                    If mnTimerRecordID = 0 AndAlso timer.SavedSeconds <> 0 Then
                        oNewTimerPopup.lvDaybook.SelectedItem = timer
                        oNewTimerPopup.RestartSelectedTimer(timer, False)
                        Exit For
                    End If
                    If timer.RecordID = mnTimerRecordID AndAlso timer.SavedSeconds <> 0 Then
                        oNewTimerPopup.RestartSelectedTimer(timer, False)
                        Exit For
                    End If
                Next

            End If
        End If
    End Sub
#Region "Auto Post Timers"
    ''' <summary>
    ''' Returns False without changes when the popup is missing or SyncRequired is False. Otherwise
    ''' it reloads the daybook, which also refreshes the header totals, and deletes qualifying
    ''' running timers. The result tells callers whether any ID was queued.
    ''' </summary>
    Public Shared Function DeleteZeroRunningTimer() As Boolean
        'Auto Posting Timers
        ' so, before the Sync happens, check each timer in the DB and if it is deemed to be a zero record, delete it

        If oNewTimerPopup Is Nothing Then
            Return False
        End If

        Dim zeroRunningTimersDeleted As Boolean = False

        If SyncRequired = True Then

            ReloadDaybookGrid(True)
            Dim loDaybook As List(Of TimerPopupDaybookItem) = oNewTimerPopup.DayBook

            Dim loIdsToDelete As New List(Of Integer)
            If Not loDaybook Is Nothing Then
                For Each oDayBookItem As TimerPopupDaybookItem In loDaybook
                    ' Picks running time ("T") items with a non-empty matter whose minutes plus
                    ' adjustment are under 1. For example, 0 minutes with an adjustment of 0 gives
                    ' 0 and is deleted; 0 with an adjustment of 1 gives 1 and is kept.
                    If oDayBookItem.StopwatchStatus = 0 AndAlso (oDayBookItem.TimeInMinutes + MinuteAdjustment(oDayBookItem.RecordID)) < 1 AndAlso oDayBookItem.MATTER <> vbNullString And oDayBookItem.TimeOrCharge = "T" Then
                        loIdsToDelete.Add(oDayBookItem.RecordID)
                        zeroRunningTimersDeleted = True
                    End If
                Next
            End If

            ' Runs even when no IDs were collected.
            DeleteDaybook(loIdsToDelete, Nothing, False)
        End If

        Return zeroRunningTimersDeleted
    End Function
    ''' <summary>
    ''' Reloads the daybook and posts each running item through UpdateDayBookEntry for the owner
    ''' window. A posting that returns False triggers DeleteZeroRunningTimer, which reloads DayBook
    ''' again. The loop carries on over the list captured at the start.
    ''' </summary>
    Public Shared Sub DoAutoPost(oOwner As Window)
        'Needs to make sure that the timer being posted is not one that has just started being worked on.
        'when a timer is posted here, the minutes field contains the start time accrued so far, so if the timer has just resumed, the minutes field will be
        'incorrectly valued with whatever the minutes field was when the timer was first stopped at the last autoposting
        'the minutes field in the new timer record will only reflect the time accrued when the timer is first started.
        'when the timer is finally posted after it is stopped, the minutes field reflects the start time value
        'so, this is saved in the mnLastMinuteValue variable and referred to in the DoAutoPost calculation when entering the timer record in the daybook
        If oNewTimerPopup Is Nothing Then
            Exit Sub
        End If
        ReloadDaybookGrid(True)
        Dim loDaybook As List(Of TimerPopupDaybookItem) = oNewTimerPopup.DayBook
        If Not loDaybook Is Nothing Then
            For Each oDayBookItem As TimerPopupDaybookItem In loDaybook
                If oDayBookItem.StopwatchStatus = 0 Then
                    If UpdateDayBookEntry(oDayBookItem.RecordID, oOwner) = False Then
                        DeleteZeroRunningTimer()
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same reload and posting as DoAutoPost, but the result of UpdateDayBookEntry is ignored, so
    ''' no zero-timer cleanup follows.
    ''' </summary>
    Public Shared Sub DoAutoPostForNewEmptyTimer(oOwner As Window)
        If oNewTimerPopup Is Nothing Then
            Exit Sub
        End If
        ReloadDaybookGrid(True)
        Dim loDaybook As List(Of TimerPopupDaybookItem) = oNewTimerPopup.DayBook
        If Not loDaybook Is Nothing Then
            For Each oDayBookItem As TimerPopupDaybookItem In loDaybook
                If oDayBookItem.StopwatchStatus = 0 Then
                    UpdateDayBookEntry(oDayBookItem.RecordID, oOwner)
                End If
            Next
        End If
    End Sub

#End Region

#Region "Adding a Timer"

    ''' <summary>
    ''' Calls the fuller AddTimer with record ID 0, a second 0 and False as the fourth argument,
    ''' passing on the caller's flag about zero timers.
    ''' </summary>
    Public Shared Sub AddTimer(strMatter As String, bZeroTimersAlreadyTakenCareOf As Boolean)
        AddTimer(strMatter, 0, 0, False, bZeroTimersAlreadyTakenCareOf)
    End Sub
    ''' <summary>
    ''' Chooses which AddTimer call to make for a matter. The order is: reuse a running item with
    ''' the same matter; else reuse the first same-matter item with non-negative minutes; else add a
    ''' new timer with True as the fourth argument. Along the way, a same-matter item with negative
    ''' minutes pauses the first running timer.
    ''' </summary>
    Public Shared Sub AddPossibleExistingTimer(ByVal strMatter As String)
        'a new timer has been created, but it may actually be a timer that needs to be resumed, paused or created to join a paused timer
        If Not oNewTimerPopup Is Nothing Then
            ' DeleteZeroRunningTimer reloads before deleting, so this second reload picks up the
            ' list without the deleted rows.
            If DeleteZeroRunningTimer() Then
                ReloadDaybookGrid(True)
            End If
            Dim loDaybook As List(Of TimerPopupDaybookItem) = oNewTimerPopup.DayBook
            If Not loDaybook Is Nothing Then
                'First search, is there a timer already running with this matter?
                For Each oDayBookItem As TimerPopupDaybookItem In loDaybook
                    If oDayBookItem.StopwatchStatus = 0 Then
                        ' VB string equality treats Nothing and an empty matter as equal.
                        If oDayBookItem.MATTER = strMatter Then
                            AddTimer(strMatter, oDayBookItem.RecordID, 0, False, True)
                            Exit Sub
                        End If
                    End If
                Next

                'is there a timer already created for this matter and is it from today
                Dim bMatterMatched As Boolean = False
                For Each oDayBookItem As TimerPopupDaybookItem In loDaybook
                    If oDayBookItem.MATTER = strMatter Then
                        ' Only the first same-matter item with non-negative minutes reaches
                        ' AddTimer; bMatterMatched then ends the outer loop.
                        If oDayBookItem.TimeInMinutes >= 0 Then
                            If bMatterMatched = False Then
                                AddTimer(strMatter, oDayBookItem.RecordID, 0, False, True)
                                bMatterMatched = True
                            End If
                        Else
                            'timer is from a previous day so pause any timers
                            For Each oDayBookItem2 As TimerPopupDaybookItem In loDaybook
                                ' Only the first running item is paused. Its row and in-memory
                                ' status are set to paused, and the rotator, buttons, caption and
                                ' clock return to the stopped state.
                                If oDayBookItem2.StopwatchStatus = 0 Then
                                    BusyOrNot.SetBusy()
                                    Dim pParamRecordID As New OleDbParameter("@RecordID", OleDbType.Integer)
                                    pParamRecordID.Value = oDayBookItem2.RecordID
                                    Dim pCollectionRecord As New List(Of OleDbParameter) From {pParamRecordID}

                                    Dim myparms() As OleDbParameter = pCollectionRecord.ToArray

                                    ' The database row is paused before the item is marked 1, so
                                    ' the list matches the stored state.
                                    moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("PauseDayBookEntry"), myparms, True)

                                    oDayBookItem2.StopwatchStatus = 1

                                    oNewTimerPopup.oRotator.StopRotating()
                                    oNewTimerPopup.gStopTimer.Visibility = Visibility.Collapsed
                                    oNewTimerPopup.gStartTimer.Visibility = Visibility.Visible
                                    oNewTimerPopup.mnTimerStatus = NewTimerStatus.Stopped
                                    oNewTimerPopup.lTimerMatter.Text = String.Empty
                                    oNewTimerPopup.lblTimer.Text = "00:00:00"

                                    oNewTimerPopup.KillMyTimer()

                                    ' With no remembered record, RestartCurrentTimerIfStopped
                                    ' would pick the first item with saved seconds rather than
                                    ' this one.
                                    mnTimerRecordID = 0

                                    Exit For
                                End If
                            Next

                        End If
                    End If
                    ' A reuse ends the scan. A previous-day match does not, so later items with
                    ' the same matter are still checked.
                    If bMatterMatched Then Exit Sub
                Next

                ' Reached when no same-matter item had non-negative minutes, including when only
                ' previous-day items matched.
                If bMatterMatched = False Then
                    'create a new timer
                    AddTimer(strMatter, 0, 0, True, True)
                    Exit Sub
                End If

            End If

            ' Reached only when DayBook is Nothing, since every path through the list branch
            ' exits.
            AddTimer(strMatter, 0, 0, False, True)

        End If

    End Sub

#End Region
    ''' <summary>
    ''' Writes nSeconds as whole minutes to row iRecordID, then refreshes the popup. The matter sent
    ''' is taken from the row whose RecordID equals mnTimerRecordID. If no such row is found,
    ''' nothing is written. Afterwards the daybook is read again to rebuild DayBook and set the
    ''' caption and TimerStatus.
    ''' </summary>
    Public Shared Sub SetTimerMinutes(ByVal iRecordID As Integer, ByVal nSeconds As Integer, bStopTimer As Boolean)
        If oNewTimerPopup Is Nothing Then
            Exit Sub
        End If

        BusyOrNot.SetBusy()

        Dim lsCurrentHandler As String = String.Empty
        Dim lsMatter As String = String.Empty
        ' Taken before any query, so mdTimerStart reflects the moment of the call rather than the
        ' end of the database round trips.
        Dim ldNow As Long = Now.Ticks
        lsCurrentHandler = CurrentUser.msCurrentHandler

        Dim myContentDS As DataSet = Nothing
        Dim myCanEditCase As Boolean = False

        Dim pFeSearch As New OleDbParameter("@FECode", OleDbType.VarChar, 10)
        pFeSearch.Value = lsCurrentHandler
        Dim pPostSearch As New OleDbParameter("@Post", OleDbType.Char, 1)
        pPostSearch.Value = "Y"
        Dim pCollectionSearch As New List(Of OleDbParameter) From {pFeSearch, pPostSearch}

        Dim myparms() As OleDbParameter = pCollectionSearch.ToArray
        Try
            myContentDS = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMyDayBook"), myparms, True)
        Catch ex As Exception

        End Try

        If Not myContentDS Is Nothing Then
            If myContentDS.Tables.Count > 0 AndAlso myContentDS.Tables(0).Rows.Count > 0 Then
                For Each Row As Object In myContentDS.Tables(0).Rows
                    ' The last matching row supplies the matter; finding a match is what allows
                    ' the update.
                    If Row("RecordID") = mnTimerRecordID Then
                        lsMatter = Row("MATTER")
                        myCanEditCase = True
                    End If
                Next
            End If
            Try
                myContentDS.Dispose()
            Catch ex As Exception

            End Try
            myContentDS = Nothing
        End If

        If myCanEditCase Then

            Try
                Dim xmlDoc As New XmlDocument

                Dim oElement As XmlElement = xmlDoc.CreateElement("tdb")
                xmlDoc.AppendChild(oElement)

                Dim oAttrib As XmlAttribute

                oAttrib = xmlDoc.CreateAttribute("matter")
                oAttrib.Value = lsMatter
                oElement.Attributes.SetNamedItem(oAttrib)

                oAttrib = xmlDoc.CreateAttribute("feeearner")
                oAttrib.Value = lsCurrentHandler
                oElement.Attributes.SetNamedItem(oAttrib)

                oAttrib = xmlDoc.CreateAttribute("minutes")
                ' Integer division drops partial minutes: 119 seconds gives 1, and 59 gives 0.
                oAttrib.Value = (nSeconds \ 60).ToString
                oElement.Attributes.SetNamedItem(oAttrib)

                oAttrib = xmlDoc.CreateAttribute("stopwatchstatus")
                ' 1 marks the row paused and 0 running, the same values StopwatchStatus uses
                ' throughout this class.
                If bStopTimer = True Then
                    oAttrib.Value = "1"
                Else
                    oAttrib.Value = "0"
                End If
                oElement.Attributes.SetNamedItem(oAttrib)

                oAttrib = xmlDoc.CreateAttribute("recordid")
                oAttrib.Value = iRecordID.ToString
                oElement.Attributes.SetNamedItem(oAttrib)

                oAttrib = xmlDoc.CreateAttribute("updatebypass")
                oAttrib.Value = "0"
                oElement.Attributes.SetNamedItem(oAttrib)

                oAttrib = xmlDoc.CreateAttribute("deletebypass")
                If SyncRequired = True Then
                    oAttrib.Value = "0"
                Else
                    oAttrib.Value = "1"
                End If
                oElement.Attributes.SetNamedItem(oAttrib)

                oAttrib = xmlDoc.CreateAttribute("addnew")
                oAttrib.Value = "0"
                oElement.Attributes.SetNamedItem(oAttrib)

                Dim myCurrentDS As New DataSet

                ' The whole XML text is the statement's only parameter.
                Dim X As OleDbParameter = New OleDbParameter("@xml", OleDbType.VarWChar, -1)
                X.Value = xmlDoc.OuterXml
                Dim collection As New List(Of OleDbParameter) From {X}
                Dim myparms6() As OleDbParameter = collection.ToArray

                myCurrentDS = moKHD.FillDataSet(ResCode.GetSQLStatement("AddTimeDayBook"), myparms6, True)

                ' When stopping, the remembered timer state is cleared and then reloaded from the
                ' first returned row. For example, Minutes 5 gives TimeSpan.FromMinutes(5).Ticks =
                ' 3,000,000,000 ticks and mnLastMinuteValue 5. With no rows, all three values stay
                ' 0.
                If bStopTimer = True Then
                    mnTimerRecordID = 0
                    mnTimerStartTicks = 0
                    mnLastMinuteValue = 0
                    mdTimerStart = ldNow
                    If Not myCurrentDS Is Nothing AndAlso myCurrentDS.Tables.Count > 0 AndAlso myCurrentDS.Tables(0).Rows.Count > 0 Then
                        mnTimerStartTicks = TimeSpan.FromMinutes(myCurrentDS.Tables(0).Rows(0)("Minutes")).Ticks
                        mnLastMinuteValue = myCurrentDS.Tables(0).Rows(0)("Minutes")
                        mnTimerRecordID = myCurrentDS.Tables(0).Rows(0)("RecordID")
                    End If
                End If
            Catch ex As Exception
                ' A failure while building or posting the XML is logged and ends the routine
                ' before the reload, leaving DayBook and the caption unchanged.
                Application.LogHandledError(ex)
                Exit Sub
            End Try

            ' New parameter objects are built for the second read.
            pFeSearch = New OleDbParameter("@FECode", OleDbType.VarChar, 10)
            pFeSearch.Value = lsCurrentHandler
            pPostSearch = New OleDbParameter("@Post", OleDbType.Char, 1)
            pPostSearch.Value = "Y"
            pCollectionSearch = New List(Of OleDbParameter) From {pFeSearch, pPostSearch}

            myparms = pCollectionSearch.ToArray
            Try
                myContentDS = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMyDayBook"), myparms, True)
            Catch ex As Exception

            End Try
            Dim gotOne As Boolean = False

            If Not myContentDS Is Nothing Then
                If myContentDS.Tables.Count > 0 AndAlso myContentDS.Tables(0).Rows.Count > 0 Then
                    For Each Row As Object In myContentDS.Tables(0).Rows
                        ' The caption is set only for a running row of the same matter whose
                        ' RecordID equals mnTimerRecordID. After a stop, that is the ID the
                        ' statement returned.
                        If Row("Matter") = lsMatter Then
                            If Row("StopwatchStatus") = 0 Then
                                If Row("RecordID") = mnTimerRecordID Then
                                    If String.IsNullOrEmpty(lsMatter) Then
                                        oNewTimerPopup.lTimerMatter.Text = "(Blank Timer)"
                                        oNewTimerPopup.gTimerName.ToolTip = Nothing
                                    Else
                                        oNewTimerPopup.lTimerMatter.Text = Row("DisplayMatter")
                                        oNewTimerPopup.gTimerName.ToolTip = Row("MatterDetails")
                                    End If
                                    oNewTimerPopup.TimerStatus = NewTimerStatus.Started
                                    gotOne = True
                                End If
                            End If
                        End If
                    Next
                End If
                ' DayBook is rebuilt whenever a result came back, even one with no rows.
                oNewTimerPopup.DayBook = TimerPopupDaybookItem.GetMyDaybook(myContentDS)
            End If
            If Not myContentDS Is Nothing Then
                Try
                    myContentDS.Dispose()
                Catch ex As Exception

                End Try
                myContentDS = Nothing
            End If
            ' With no matching running row, including after a failed read, the status is forced to
            ' Stopped.
            If Not gotOne Then
                oNewTimerPopup.TimerStatus = NewTimerStatus.Stopped
            End If

        End If
    End Sub
#Region "My DayBook"
    ''' <summary>
    ''' Daily time target in hours, loaded on first read; -1 means not yet loaded. A temporary
    ''' KHData is set up when moKHD is Nothing. The setter caches the value and saves it to user
    ''' settings, so later reads need no query.
    ''' </summary>
    Public Shared Property TimeDaybookLimit As Decimal
        Get
            If miTimeDaybookLimit = -1 Then
                Try
                    ' The default is cached before the query, so a failed lookup keeps 7.5 and is
                    ' not retried on later reads.
                    miTimeDaybookLimit = 7.5D
                    BusyOrNot.SetBusy()
                    Dim oparms(1) As OleDbParameter
                    oparms(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                    oparms(1) = New OleDbParameter("@key", "TimeDayBookLimit")

                    Dim myData As DataTable
                    If moKHD Is Nothing Then
                        Dim myCloneData As New KHData()

                        myCloneData.ApplicationName(GetMyAppName)
                        SetCurrentHandler(myCloneData)

                        myData = myCloneData.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oparms)
                    Else
                        myData = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oparms)
                    End If
                    If myData.Rows.Count > 0 Then
                        Dim strLimitInDB As String = myData.Rows(0).Item("Value")
                        ' A stored value that is empty or zero keeps 7.5. A value CDec cannot
                        ' parse lands in the Catch with the default kept.
                        If Not String.IsNullOrEmpty(strLimitInDB) AndAlso CDec(strLimitInDB) <> 0 Then
                            miTimeDaybookLimit = CDec(strLimitInDB)
                        End If
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If

            Return miTimeDaybookLimit
        End Get
        Set(value As Decimal)
            miTimeDaybookLimit = value
            DatabaseWindow.UpdateUserSettings("TimeDayBookLimit", miTimeDaybookLimit.ToString)

        End Set
    End Property

    ''' <summary>
    ''' Builds the header caption (handler, name, total recorded, remaining to target) and sets the
    ''' taskbar progress and colour. A passed DataSet is used as is and left for the caller to
    ''' dispose; otherwise the daybook is queried here. Table 0 must have rows, and a second table
    ''' must exist, before any totals are read.
    ''' </summary>
    Public Shared Sub SetSystemDayBookValues(ByVal oAlreadyRetrievedDS As DataSet)
        Try
            BusyOrNot.SetBusy()

            'this code is used to update the Total time recorded in the system, and chargeable time
            Dim lsMyTime As String = "00:00"
            Dim lsMyChargeTime As String = "00:00"
            Dim lsMyNonChargeTime As String = "00:00"
            Dim lsMyNonChargeTimeDiff As String = "00:00"
            Dim lsValue As String = String.Empty
            Dim lDailyLimit As Decimal = TimeDaybookLimit
            ' The limit's text is split on "." to find a fractional part; only a "." separator
            ' produces two parts.
            Dim laDailyLimit() As String = lDailyLimit.ToString.Split(".")

            Dim ods As DataSet
            If oAlreadyRetrievedDS Is Nothing Then
                Dim pFeSearch As New OleDbParameter("@FECode", OleDbType.VarChar, 10)
                pFeSearch.Value = CurrentUser.msCurrentHandler
                Dim pPostSearch As New OleDbParameter("@Post", OleDbType.Char, 1)
                pPostSearch.Value = "Y"
                Dim pCollectionSearch As New List(Of OleDbParameter) From {pFeSearch, pPostSearch}

                Dim myparms() As OleDbParameter = pCollectionSearch.ToArray
                If moKHD Is Nothing Then
                    Dim myCloneData As New KHData()

                    myCloneData.ApplicationName(GetMyAppName)
                    SetCurrentHandler(myCloneData)

                    ods = myCloneData.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMyDayBook"), myparms, True)
                Else
                    ods = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetMyDayBook"), myparms, True)
                End If
            Else
                ods = oAlreadyRetrievedDS
            End If

            If Not ods Is Nothing Then
                If ods.Tables.Count > 0 AndAlso ods.Tables(0).Rows.Count > 0 AndAlso ods.Tables.Count > 1 Then

                    If ods.Tables(1).Rows.Count > 0 Then
                        ' With two rows, the first CaseTime goes to lsMyNonChargeTime and the
                        ' second to lsMyChargeTime. With one row, ChargeType "N" sends it to
                        ' lsMyChargeTime. Both are only summed, so the split does not change the
                        ' totals.
                        If ods.Tables(1).Rows.Count > 1 Then
                            lsMyNonChargeTime = ods.Tables(1).Rows(0).Item("CaseTime").ToString
                            lsMyChargeTime = ods.Tables(1).Rows(1).Item("CaseTime").ToString
                        Else
                            If ods.Tables(1).Rows(0).Item("ChargeType").ToString = "N" Then
                                lsMyChargeTime = ods.Tables(1).Rows(0).Item("CaseTime").ToString
                            Else
                                lsMyNonChargeTime = ods.Tables(1).Rows(0).Item("CaseTime").ToString
                            End If
                        End If
                    End If

                    If ods.Tables.Count > 2 Then
                        If ods.Tables(2).Rows.Count > 0 Then

                            lsValue = ods.Tables(2).Rows(0).Item("DayBookValue").ToString

                            ' The target is converted to minutes. For example, a DayBookValue of
                            ' 270 against 7.5 × 60 = 450 gives 60 percent, and the taskbar gets
                            ' 0.6. The percentage is an integer, so progress moves in
                            ' whole-percent steps.
                            Dim lsOldDailyLimit As String = CStr(TimeDaybookLimit * 60)
                            Dim iProgressBarPercent As Integer

                            iProgressBarPercent = CDbl(ods.Tables(2).Rows(0).Item("DayBookValue").ToString) / CDbl(lsOldDailyLimit) * 100
                            Globals.oMainWindow.TaskbarItemInfo.ProgressValue = iProgressBarPercent / 100
                        End If
                    End If

                    ' Both totals are "hh:mm" text, and minutes over 59 carry into hours. For
                    ' example, 03:45 plus 02:30 gives 75 minutes, carried to 4 hours 15, then 4 +
                    ' 2 = 6, shown as 06:15.
                    Dim laMyTime() As String = lsMyNonChargeTime.Split(":")
                    Dim laMyChargeTime() As String = lsMyChargeTime.Split(":")

                    Dim iCurrentMinutes As Int32 = CInt(laMyTime(1))
                    Dim iCurrentHours As Int32 = CInt(laMyTime(0))

                    Dim iNonChargeMinutes = CInt(laMyChargeTime(1))
                    Dim iNonChargeHours = CInt(laMyChargeTime(0))

                    iCurrentMinutes += iNonChargeMinutes
                    If iCurrentMinutes > 59 Then
                        iCurrentHours += iCurrentMinutes \ 60
                        iCurrentMinutes = iCurrentMinutes Mod 60
                    End If

                    iCurrentHours = iNonChargeHours + iCurrentHours

                    ' Values below 10 get a leading zero; larger hour counts print in full.
                    lsMyTime = IIf(iCurrentHours.ToString.Length > 1, iCurrentHours.ToString, "0" & iCurrentHours.ToString) + ":" + IIf(iCurrentMinutes.ToString.Length > 1, iCurrentMinutes.ToString, "0" & iCurrentMinutes.ToString)

                    Dim iDailyLimit As Int32
                    Dim iLimitMinutes As Int32
                    Dim iLimitHours As Int32


                    ' The target's fraction is taken from its numeric value (7.5 gives 0.5 * 60
                    ' = 30 minutes, 7.25 gives 0.25 * 60 = 15). The Int32
                    ' assignment rounds, so 7.33 gives 19.8, stored as 20.
                    If laDailyLimit.Length > 1 Then
                        iDailyLimit = (lDailyLimit - Math.Truncate(lDailyLimit)) * 60
                        iLimitHours = CInt(laDailyLimit(0))
                    Else
                        iLimitHours = CInt(laDailyLimit(0))
                        iDailyLimit = 0
                    End If

                    ' Remaining time is the target minus the total, borrowing an hour when minutes
                    ' go negative. With a 7.5 target and 06:45 recorded: 30 − 45 < 0, so 30 + 60 −
                    ' 45 = 45 and hours 7 − 1 − 6 = 0, giving 00:45.
                    Dim iDiff As Int32 = iDailyLimit - iCurrentMinutes
                    If iDiff < 0 Then
                        iDiff = iDailyLimit + 60 - iCurrentMinutes
                        iLimitHours -= 1
                    End If
                    iCurrentMinutes = iDiff
                    iLimitHours = iLimitHours - iCurrentHours

                    ' Once the target is met or passed, the remaining text stays at its "00:00"
                    ' default.
                    If iLimitHours > 0 Then
                        lsMyNonChargeTimeDiff = IIf(iLimitHours.ToString.Length > 1, iLimitHours.ToString, "0" & iLimitHours.ToString) + ":" + IIf(iCurrentMinutes.ToString.Length > 1, iCurrentMinutes.ToString, "0" & iCurrentMinutes.ToString)
                    ElseIf iLimitHours = 0 And iCurrentMinutes > 0 Then
                        lsMyNonChargeTimeDiff = IIf(iLimitHours.ToString.Length > 1, iLimitHours.ToString, "0" & iLimitHours.ToString) + ":" + IIf(iCurrentMinutes.ToString.Length > 1, iCurrentMinutes.ToString, "0" & iCurrentMinutes.ToString)
                    End If

                End If

                ' Only a DataSet fetched here is disposed; a passed one belongs to the caller.
                If oAlreadyRetrievedDS Is Nothing Then
                    Try
                        ods.Dispose()
                    Catch ex As Exception

                    End Try
                    ods = Nothing
                End If
            End If


            ' Also runs when the query gave no usable rows, in which case it shows the "00:00"
            ' defaults.
            Globals.oMainWindow.FormSubHeaderCaption.Content = CurrentUser.msCurrentHandler + " - " + CurrentUser.msCurrentHandlerName + " - " + lsMyTime + " / " + lsMyNonChargeTimeDiff
            SetProgressBarColor(lsValue)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        ' Outside the Try, so the page reload still happens when the caption update failed. The
        ' first MyDayBookPage among the centre page's children is used.
        Dim opage As MyDayBookPage = Nothing

        For Each form As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If opage Is Nothing Then
                opage = TryCast(form, MyDayBookPage)
            End If
        Next

        If Not opage Is Nothing Then
            opage.GetMyDayBook()
        End If

    End Sub

#End Region

End Class
