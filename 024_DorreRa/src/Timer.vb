' Tracks one shared stopwatch that records time against a matter and keeps a day book of time
' entries in step with the database. All state lives in shared fields, so the popup window, the
' main window labels and the database calls all read and write the same minutes, seconds, record
' id and matter code. Time is saved by putting the current state into one XML element and sending
' it to the AddTimeDayBook statement, whose returned row becomes the new minutes and record id.
' GetMyDayBook reads unposted entries and fills the total and remaining strings against a daily
' target, and LoadMydayBookPage can advance those strings locally. CloseTimerPopUp and ResetTimer
' save pending time before they clear state, and GlobalPostDaybook closes the popup before it
' posts.
Imports System.Windows.Controls
Imports System.Threading
Imports System.Data.OleDb
Imports System.Windows.Threading
Imports System.ServiceModel
Imports DevExpress.Xpf.Bars
Imports KHSkins
Public Class Timer

#Region "Declarations"

    ''' <summary>
    ''' The current timer popup, or Nothing. CallTimer replaces it and CloseTimerPopUp closes and
    ''' clears it. The reset and label methods below skip their work while it is Nothing.
    ''' </summary>
    Public Shared goPopup As TimerPopup
    Private SelectRowID As Integer = 0
    ''' <summary>
    ''' Record id of the day book row the running time belongs to, where 0 means no row is linked.
    ''' AddTimer sends it as the recordid attribute and then replaces it with the returned RecordID,
    ''' or with 0 when nothing comes back.
    ''' </summary>
    Public Shared iTimerRecordId As Integer = 0
    Public Shared bTimerWindowOpen As Boolean = False
    Public Shared bIsNewDayBookEntry As Boolean = False
    Public Shared bIsUpdateTimeValueRequired As Boolean = False
    Public Shared bIsMatterCodeUpdated As Boolean = False
    Public Shared bIsOpenedFromTimerPopup As Boolean = False
    Public Shared bIsProgressBarValueUpdateRequired As Boolean = False
    ''' <summary>
    ''' Kept at now minus iMinutes, so the start moves back by the minutes already recorded. The
    ''' reset methods set it to the current time because iMinutes is 0 at that point.
    ''' </summary>
    Public Shared TimerStartDate As Date
    ''' <summary>
    ''' Colon-separated, two-part strings with each part padded to two digits. GetMyDayBook writes
    ''' them and LoadMydayBookPage steps them.
    ''' </summary>
    Public Shared strTotalTime As String = "00:00"
    Public Shared strRemainingTime As String = "00:00"
    Private Shared iTimerMinutes As Integer = 0
    ''' <summary>
    ''' Daily target as a decimal, 7.5 until SetTimeDayBookLimit loads the user's TimeDayBookLimit
    ''' setting. GetMyDayBook turns it into the remaining time and the taskbar ratio.
    ''' </summary>
    Private Shared iProgress As Decimal = 7.5D
    Public Shared bIsFromPostTime As Boolean = False
    Public Shared bIsEmptyTimerInvoked As Boolean = False
    ''' <summary>
    ''' Passed as the owner window to every message shown by CheckUnpostDaybook and
    ''' GlobalPostDaybook.
    ''' </summary>
    Private Shared WithEvents m_oME As System.Windows.Window


#End Region

#Region "Class Variables"
    ''' <summary>
    ''' Elapsed time since the last save. AddTimer rounds these to whole minutes, then sets iSeconds
    ''' to 0 and iMinutes to what the database returned.
    ''' </summary>
    Public Shared iSeconds As Integer = 0
    Public Shared iMinutes As Integer = 0
    Public Shared iAdditionalMinutes As Integer = 0
    Public Shared strTimerMatter As String = String.Empty
    Public Shared iTimerRunning As Boolean = False
    Public Shared strUpdatedTimerMatter As String = String.Empty
    Public Shared strTimerRecorderCode As String = String.Empty
    ''' <summary>
    ''' Declared as String but initialised with 0, so it starts as "0". GetMyDayBook stores
    ''' DayBookValue in it and SetProgressBarColor reads it back as a number.
    ''' </summary>
    Public Shared ProgressValue As String = 0
    Public Shared strAdminCode As String = String.Empty
    Public Shared bIsMatterChanged As Boolean = False
    Public Shared strTimerHandlerCode As String = String.Empty
    Public Shared FromTimerTick As Boolean = False
    ''' <summary>
    ''' MatterChanged and Autopostpage both do nothing unless this is True.
    ''' </summary>
    Public Shared bSyncRequired As Boolean = True
    Public Shared bTimerReset As Boolean = False
    ''' <summary>
    ''' Shared WinForms timer. CallTimer and CloseTimerPopUp stop and dispose it. Autopostpage stops
    ''' and restarts it around the entry dialog without checking for Nothing.
    ''' </summary>
    Public Shared dpTimer As Windows.Forms.Timer
    ''' <summary>
    ''' Row count of the first table from GetMyDayBook, reset to 0 at the start of each call.
    ''' CheckUnpostDaybook asks the user to post only when it is not 0.
    ''' </summary>
    Public Shared NoOfUnpostDayBook As Integer = 0
#End Region

#Region "Properties"
    ''' <summary>
    ''' Read-only view of iTimerRecordId from outside the class. The methods here write the public
    ''' field directly.
    ''' </summary>
    Public Shared Property TimerRecordId() As Integer
        Get
            Return iTimerRecordId
        End Get
        Private Set(ByVal value As Integer)
            iTimerRecordId = value
        End Set
    End Property
    Private Shared Property TimerMinutes() As Integer
        Get
            Return iTimerMinutes
        End Get
        Set(ByVal value As Integer)
            iTimerMinutes = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until AddTimeWriteOffTable runs. The property below gets and sets this same
    ''' field.
    ''' </summary>
    Public Shared dtTimeWriteOff As DataTable = Nothing
    Public Shared Property GetTimeWriteOff() As DataTable
        Get
            Return dtTimeWriteOff
        End Get
        Set(ByVal value As DataTable)
            dtTimeWriteOff = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the table only once, so later calls keep the existing table and its rows. No column
    ''' type is given, so DataTable creates them as String columns.
    ''' </summary>
    Public Shared Sub AddTimeWriteOffTable()
        If dtTimeWriteOff Is Nothing Then
            dtTimeWriteOff = New DataTable()
            dtTimeWriteOff.Columns.Add("Id")
            dtTimeWriteOff.Columns.Add("Type")
            dtTimeWriteOff.Columns.Add("FeeEarn")
            dtTimeWriteOff.Columns.Add("Name")
            dtTimeWriteOff.Columns.Add("WipMins")
            dtTimeWriteOff.Columns.Add("WipValue")
            dtTimeWriteOff.Columns.Add("Rate")
        End If
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Stops and disposes any previous timer and closes any previous popup before it opens a new
    ''' one for strMatterCode, so the earlier popup is not left open behind the new one. dpTimer is
    ''' left Nothing here.
    ''' </summary>
    Public Shared Sub CallTimer(ByVal strMatterCode As String)
        If dpTimer IsNot Nothing Then
            dpTimer.Stop()
            dpTimer.Dispose()
            dpTimer = Nothing
        End If
        If goPopup IsNot Nothing Then
            goPopup.Close()
            goPopup = Nothing
        End If

        goPopup = New TimerPopup(strMatterCode)
        bTimerWindowOpen = True
        goPopup.Show()

    End Sub
    Public Shared Sub AddTimer(ByVal strMatter As String, Optional ByVal iStopwatchStatus As Integer = 0, Optional ByVal bAddNew As Boolean = False)
        Try
            ' The fee earner code is resolved only while the cached value is empty. It takes the
            ' current matter's task handler when one is set, otherwise the signed-in user's
            ' handler, and later calls reuse it.
            If strTimerHandlerCode = String.Empty Then
                If Not Globals.oMainWindow.moCurrentMatter.TaskCurrentHandler = Nothing Then
                    strTimerHandlerCode = Globals.oMainWindow.moCurrentMatter.TaskCurrentHandler
                Else
                    strTimerHandlerCode = CurrentUser.msCurrentHandler
                End If
            End If

            Dim oXDoc As New System.Xml.XmlDocument
            Dim oElement As System.Xml.XmlElement = oXDoc.CreateElement("tdb")
            oXDoc.AppendChild(oElement)

            Dim oAttribute As System.Xml.XmlAttribute
            oAttribute = oXDoc.CreateAttribute("matter")
            oAttribute.Value = strMatter
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("feeearner")
            oAttribute.Value = strTimerHandlerCode
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("minutes")
            ' Rounds to whole minutes, with more than 30 seconds going up: 12 minutes 31 seconds
            ' sends 13, and 12 minutes 30 seconds sends 12.
            oAttribute.Value = (iMinutes + IIf(iSeconds > 30, 1, 0)).ToString
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("stopwatchstatus")
            oAttribute.Value = iStopwatchStatus.ToString
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("recordid")
            oAttribute.Value = iTimerRecordId.ToString
            oElement.Attributes.SetNamedItem(oAttribute)

            ' Both bypass flags are always sent as 0 from here, and addnew is 1 only when bAddNew
            ' is True.
            oAttribute = oXDoc.CreateAttribute("updatebypass")
            oAttribute.Value = "0"
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("deletebypass")
            oAttribute.Value = "0"
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("addnew")
            If bAddNew Then
                oAttribute.Value = "1"
            Else
                oAttribute.Value = "0"
            End If

            oElement.Attributes.SetNamedItem(oAttribute)

            Dim dtResults As New DataSet
            Dim sqlXML As OleDbParameter
            sqlXML = New OleDbParameter("@xml", OleDbType.VarWChar, -1)
            sqlXML.Value = oXDoc.OuterXml

            Dim params() As OleDbParameter = {sqlXML}

            dtResults = DBCode.moKHD.FillDataSet((ResCode.GetSQLStatement("AddTimeDayBook")), params, True)

            If dtResults IsNot Nothing Then
                If dtResults.Tables.Count > 0 Then
                    If dtResults.Tables(0).Rows.Count > 0 Then
                        ' The database's minute count replaces the local one. Seconds restart from
                        ' 0 because they were already rounded into the minutes that were sent.
                        iMinutes = dtResults.Tables(0).Rows(0)("Minutes")
                        iSeconds = 0
                        iTimerRecordId = dtResults.Tables(0).Rows(0)("RecordID")
                    Else
                        iTimerRecordId = 0
                    End If
                Else
                    iTimerRecordId = 0
                End If
            Else
                iTimerRecordId = 0
            End If

            ' Status 0 marks the stopwatch as running. Any other status leaves iTimerRunning as it
            ' is, so ResetTimer's call with 1 does not set it.
            If iStopwatchStatus = 0 Then
                iTimerRunning = True
            End If

            ' Back-dates the start by the stored minutes so that now minus TimerStartDate matches
            ' the saved total. This line is skipped when an exception occurs earlier.
            TimerStartDate = DateTime.Now.AddMinutes(-iMinutes)

        Catch ex As Exception
            Application.ApplicationExceptionHandler(Nothing, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Sends the same XML and applies the same result as AddTimer. It differs in two ways: it does
    ''' not move TimerStartDate, and it catches any exception and does nothing with it.
    ''' </summary>
    Public Shared Sub AddTimerFromTick(ByVal strMatter As String, Optional ByVal iStopwatchStatus As Integer = 0, Optional ByVal bAddNew As Boolean = False)
        Try
            If strTimerHandlerCode = String.Empty Then
                If Not Globals.oMainWindow.moCurrentMatter.TaskCurrentHandler = Nothing Then
                    strTimerHandlerCode = Globals.oMainWindow.moCurrentMatter.TaskCurrentHandler
                Else
                    strTimerHandlerCode = CurrentUser.msCurrentHandler
                End If
            End If

            Dim oXDoc As New System.Xml.XmlDocument
            Dim oElement As System.Xml.XmlElement = oXDoc.CreateElement("tdb")
            oXDoc.AppendChild(oElement)

            Dim oAttribute As System.Xml.XmlAttribute
            oAttribute = oXDoc.CreateAttribute("matter")
            oAttribute.Value = strMatter
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("feeearner")
            oAttribute.Value = strTimerHandlerCode
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("minutes")
            oAttribute.Value = (iMinutes + IIf(iSeconds > 30, 1, 0)).ToString
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("stopwatchstatus")
            oAttribute.Value = iStopwatchStatus.ToString
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("recordid")
            oAttribute.Value = iTimerRecordId.ToString
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("updatebypass")
            oAttribute.Value = "0"
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("deletebypass")
            oAttribute.Value = "0"
            oElement.Attributes.SetNamedItem(oAttribute)

            oAttribute = oXDoc.CreateAttribute("addnew")
            If bAddNew Then
                oAttribute.Value = "1"
            Else
                oAttribute.Value = "0"
            End If

            oElement.Attributes.SetNamedItem(oAttribute)

            Dim dtResults As New DataSet
            Dim sqlXML As OleDbParameter
            sqlXML = New OleDbParameter("@xml", OleDbType.VarWChar, -1)
            sqlXML.Value = oXDoc.OuterXml

            Dim params() As OleDbParameter = {sqlXML}

            dtResults = DBCode.moKHD.FillDataSet((ResCode.GetSQLStatement("AddTimeDayBook")), params, True)

            If dtResults IsNot Nothing Then
                If dtResults.Tables.Count > 0 Then
                    If dtResults.Tables(0).Rows.Count > 0 Then
                        iMinutes = dtResults.Tables(0).Rows(0)("Minutes")
                        iSeconds = 0
                        iTimerRecordId = dtResults.Tables(0).Rows(0)("RecordID")
                    Else
                        iTimerRecordId = 0
                    End If
                Else
                    iTimerRecordId = 0
                End If
            Else
                iTimerRecordId = 0
            End If

            If iStopwatchStatus = 0 Then
                iTimerRunning = True
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' When a MyDayBookPage is among the center page's children, the first one found reloads its
    ''' day book. Otherwise the shared total and remaining strings are stepped locally by one unit
    ''' of their second part, with no query.
    ''' </summary>
    Public Shared Sub LoadMydayBookPage()
        Try

            Dim AddX As MyDayBookPage = Nothing

            For Each AddXTab In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                If AddX Is Nothing Then
                    AddX = TryCast(AddXTab, MyDayBookPage)
                End If
            Next

            If AddX IsNot Nothing Then
                AddX.GetMyDayBook()
            Else
                Dim straRemainingTime As String = strRemainingTime
                Dim straTotalTime As String = strTotalTime
                ' Both strings must hold two colon-separated numeric parts. Anything else throws
                ' and is only logged, and the strings stay unchanged.
                Dim aRemainingTime() As String = straRemainingTime.Split(CType(":", Char))
                Dim aTotalTime() As String = straTotalTime.Split(CType(":", Char))

                ' Remaining counts down with a borrow and stops at 00:00: 01:00 becomes 00:59,
                ' 00:05 becomes 00:04, and 00:00 stays 00:00.
                If Convert.ToInt32(aRemainingTime(1)) > 0 Then
                    aRemainingTime(1) = Convert.ToInt32(aRemainingTime(1)) - 1
                Else
                    If Convert.ToInt32(aRemainingTime(0)) > 0 Then
                        aRemainingTime(1) = 59
                        aRemainingTime(0) = Convert.ToInt32(aRemainingTime(0)) - 1
                    Else
                        aRemainingTime(0) = 0
                        aRemainingTime(1) = 0
                    End If
                End If
                ' Total counts up and rolls the second part over after 59, so 06:59 becomes 07:00.
                ' The first part has no upper limit, so 99:59 becomes 100:00.
                If Convert.ToInt32(aTotalTime(1)) < 59 Then
                    aTotalTime(1) = Convert.ToInt32(aTotalTime(1)) + 1
                Else
                    aTotalTime(1) = 0
                    If Convert.ToInt32(aTotalTime(0)) >= 0 Then
                        aTotalTime(0) = Convert.ToInt32(aTotalTime(0)) + 1
                    End If
                End If
                ' Parts of one character get a leading 0, so a first part of 7 and a second part
                ' of 5 give 07:05.
                strRemainingTime = IIf(aRemainingTime(0).Length > 1, aRemainingTime(0), "0" & aRemainingTime(0)) + ":" + IIf(aRemainingTime(1).Length > 1, aRemainingTime(1), "0" & aRemainingTime(1))
                strTotalTime = IIf(aTotalTime(0).Length > 1, aTotalTime(0), "0" & aTotalTime(0)) + ":" + IIf(aTotalTime(1).Length > 1, aTotalTime(1), "0" & aTotalTime(1))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while the popup is open, the timer is running and syncing is on. The first check
    ''' marks a change when the current matter differs from strTimerMatter. The second branch marks
    ''' a change and clears the popup display whenever frmAutoPostDayBook is False and the matter
    ''' object does not suppress the event. Autopostpage arranges this by clearing that flag first.
    ''' </summary>
    Public Shared Sub MatterChanged()
        If bTimerWindowOpen AndAlso iTimerRunning AndAlso bSyncRequired Then
            If Not Globals.oMainWindow.moCurrentMatter.MatterCode = strTimerMatter Then
                bIsMatterChanged = True
            End If
            ' Cleared on every call that passes the guard, whether or not the matter differs.
            bIsEmptyTimerInvoked = False
            If Not frmAutoPostDayBook AndAlso Not Globals.oMainWindow.moCurrentMatter.DoNotRaiseCurrentMatterChangedEvent Then
                bIsMatterChanged = True
                IsMatterChanged()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Loads the admin code for a day book record into strAdminCode with the GetAdminCodebyRecordID
    ''' statement. Nothing here catches errors, so failures reach the caller.
    ''' </summary>
    Public Shared Sub SetAdminCodebyRecordID(ByVal iRecordID As Integer)
        Dim params() As OleDbParameter = _
               {New OleDbParameter("@RecordID", iRecordID)}
        strAdminCode = DBCode.moKHD.ExecuteScalar((ResCode.GetSQLStatement("GetAdminCodebyRecordID")), params, True).ToString
    End Sub

    ''' <summary>
    ''' Asks the open popup to reload its day book. It does nothing when no popup is open, and
    ''' failures are only logged.
    ''' </summary>
    Public Shared Sub RefreshTimerPopUp()
        Try
            If goPopup IsNot Nothing Then
                goPopup.GetMyDayBook()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Changes only the popup label; strTimerMatter is left as it was.
    ''' </summary>
    Public Shared Sub SetTimerMatterCode(ByVal strMatterCode As String)
        Try
            If goPopup IsNot Nothing Then
                goPopup.lTimerMatter.Content = strMatterCode
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The save condition matches AddTimer's rounding, so a save happens only when the rounded
    ''' value would be at least one minute. For example, 0 minutes 30 seconds is dropped and 0
    ''' minutes 31 seconds saves 1. The save runs before the timer and popup are torn down, while
    ''' the current values are still in place.
    ''' </summary>
    Public Shared Sub CloseTimerPopUp()
        If bTimerWindowOpen Then
            If (iMinutes > 0) Or (iSeconds > 30) Then
                AddTimer(strTimerMatter, 0, False)
            End If
            If dpTimer IsNot Nothing Then
                dpTimer.Stop()
                dpTimer.Dispose()
                dpTimer = Nothing
            End If
            If goPopup IsNot Nothing Then
                goPopup.Close()
                goPopup = Nothing
            End If
            iTimerRunning = False
        End If

    End Sub

    ''' <summary>
    ''' Saves with stopwatch status 1 before clearing anything, because AddTimer reads
    ''' strTimerMatter, iMinutes, iSeconds and iTimerRecordId. Moving the save below the clearing
    ''' would send an empty matter, 0 minutes and record id 0. It also sets bTimerReset, and it does
    ''' nothing at all when no popup exists.
    ''' </summary>
    Public Shared Sub ResetTimer()
        Try
            If goPopup IsNot Nothing Then
                AddTimer(strTimerMatter, 1)
                goPopup.StopTimer()
                goPopup.lblTimer.Content = "00:00:00"
                goPopup.lTimerMatter.Content = String.Empty
                strTimerMatter = String.Empty
                iTimerRecordId = 0
                iSeconds = 0
                iMinutes = 0
                ' iMinutes is already 0, so this sets the start to the current time.
                TimerStartDate = DateTime.Now.AddMinutes(-iMinutes)
                goPopup.ShowLess()
                bTimerReset = True
                iTimerRunning = False
                bIsMatterChanged = False
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the same display and state as ResetTimer but saves nothing first. It leaves
    ''' iTimerRunning and bTimerReset as they were.
    ''' </summary>
    Public Shared Sub ChargeResetTimer()
        Try
            If goPopup IsNot Nothing Then
                goPopup.StopTimer()
                goPopup.lblTimer.Content = "00:00:00"
                goPopup.lTimerMatter.Content = String.Empty
                strTimerMatter = String.Empty
                iTimerRecordId = 0
                iSeconds = 0
                iMinutes = 0
                TimerStartDate = DateTime.Now.AddMinutes(-iMinutes)
                goPopup.ShowLess()
                bIsMatterChanged = False
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Points the popup and main window timer labels at the current matter and zeroes both
    ''' displayed tickers. The stored minutes, seconds and strTimerMatter are not changed here.
    ''' </summary>
    Public Shared Sub IsMatterChanged()
        Try
            If goPopup IsNot Nothing Then
                goPopup.lblTimer.Content = "00:00:00"
                goPopup.lTimerMatter.Content = Globals.oMainWindow.moCurrentMatter.MatterCode
                Globals.oMainWindow.lblMWTimerDetails.Content = "Current Case Timer : " + Globals.oMainWindow.moCurrentMatter.MatterCode
                Globals.oMainWindow.lblMWTicker.Content = "00:00:00"
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the shared timer state without touching the popup, the timer or the database. Because
    ''' iMinutes is set to 0 first, TimerStartDate becomes the current time.
    ''' </summary>
    Public Shared Sub ResetTimerParameters()
        bIsEmptyTimerInvoked = False
        iMinutes = 0
        iSeconds = 0
        iTimerRecordId = 0
        iTimerRunning = False
        strTimerMatter = String.Empty
        strUpdatedTimerMatter = String.Empty
        TimerStartDate = DateTime.Now.AddMinutes(-iMinutes)
    End Sub

    ''' <summary>
    ''' Reads the user's TimeDayBookLimit setting into iProgress. When DBCode.moKHD is not set, a
    ''' new data object is made and bound to the current handler for this one query. An empty value
    ''' keeps the previous target. A value that implicit conversion cannot turn into a Decimal
    ''' throws, and that is logged and also keeps the previous target.
    ''' </summary>
    Public Shared Sub SetTimeDayBookLimit()
        Try
            Dim dtSettings As DataTable
            Try
                Dim params() As OleDbParameter = _
                {New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                New OleDbParameter("@key", "TimeDayBookLimit")}
                If DBCode.moKHD Is Nothing Then
                    Dim oKHData As New KeyhouseData.KHData
                    Globals.SetCurrentHandler(oKHData)
                    dtSettings = oKHData.FillDataTable((ResCode.GetSQLStatement("GetUserSettings")), params, True)
                Else
                    dtSettings = DBCode.moKHD.FillDataTable((ResCode.GetSQLStatement("GetUserSettings")), params, True)
                End If

                If dtSettings.Rows.Count > 0 Then
                    Dim strValue As String = dtSettings.Rows(0)("Value")
                    If Not String.IsNullOrEmpty(strValue) Then
                        iProgress = strValue
                    End If
                End If
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Loads the current handler's unposted entries and derives three results. The row count of the
    ''' first table becomes the unposted count. Up to two CaseTime rows in the second table give the
    ''' total time. DayBookValue in the third table gives the taskbar progress. The total and
    ''' remaining strings stay 00:00 when the first table is empty or there is no second table, and
    ''' either way they are copied to the shared fields and the sub-header caption.
    ''' </summary>
    Public Shared Sub GetMyDayBook()
        Dim sPreviousTime As String = "00:00"
        Dim sFirstTime As String = "00:00"
        Dim sTotalTime As String = "00:00"
        Dim sRemainingTime As String = "00:00"

        NoOfUnpostDayBook = 0

        Try
            ' Splits the target's text on a period, so 7.5 gives two parts and 8 gives one. The
            ' second part only chooses the branch below; the fraction itself comes from the
            ' numeric value.
            Dim aAutoProgress() As String = iProgress.ToString().Split(CType(".", Char))
            Dim dsPopUpResult As New DataSet

            Dim params() As OleDbParameter = _
              {New OleDbParameter("@FECode", CurrentUser.msCurrentHandler),
               New OleDbParameter("@Post", "N")}



            If DBCode.moKHD Is Nothing Then
                Dim oKHData As New KeyhouseData.KHData
                Globals.SetCurrentHandler(oKHData)
                dsPopUpResult = oKHData.FillDataSetWithoutTransaction((ResCode.GetSQLStatement("GetMyDayBook")), params, True)
            Else
                dsPopUpResult = DBCode.moKHD.FillDataSetWithoutTransaction((ResCode.GetSQLStatement("GetMyDayBook")), params, True)
            End If

            If dsPopUpResult IsNot Nothing AndAlso dsPopUpResult.Tables.Count > 0 AndAlso dsPopUpResult.Tables(0).Rows.Count > 0 Then
                NoOfUnpostDayBook = dsPopUpResult.Tables(0).Rows.Count

                If dsPopUpResult.Tables.Count > 1 Then

                    If (dsPopUpResult.Tables(1).Rows.Count > 0) Then

                        ' With two or more rows, row 0 fills the previous time and row 1 the first
                        ' time, and later rows are ignored. With one row, a ChargeType of N
                        ' decides which of the two it fills, and the other stays 00:00.
                        If dsPopUpResult.Tables(1).Rows.Count > 1 Then
                            sPreviousTime = dsPopUpResult.Tables(1).Rows(0)("CaseTime").ToString
                            sFirstTime = dsPopUpResult.Tables(1).Rows(1)("CaseTime").ToString
                        Else
                            If dsPopUpResult.Tables(1).Rows(0)("ChargeType").ToString = "N" Then
                                sFirstTime = dsPopUpResult.Tables(1).Rows(0)("CaseTime").ToString
                            Else
                                sPreviousTime = dsPopUpResult.Tables(1).Rows(0)("CaseTime").ToString
                            End If

                        End If
                    End If

                    If dsPopUpResult.Tables.Count > 2 Then
                        If dsPopUpResult.Tables(2).Rows.Count > 0 Then
                            ProgressValue = dsPopUpResult.Tables(2).Rows(0)("DayBookValue").ToString

                            ' The target times 60 is the divisor. With the default 7.5 it is 450,
                            ' so a DayBookValue of 225 gives 50, and the taskbar shows 0.5.
                            ' Assigning to the Integer rounds the percentage to a whole number.
                            Dim ProgressMinutes As String = iProgress * 60
                            Dim DayBookMinutes As String = dsPopUpResult.Tables(2).Rows(0)("DayBookValue").ToString
                            Dim Result As Integer = (CDbl(DayBookMinutes) / CDbl(ProgressMinutes)) * 100
                            Globals.oMainWindow.TaskbarItemInfo.ProgressValue = Result / 100


                        End If
                    End If


                    ' Each CaseTime must contain a colon. The two times are added part by part,
                    ' with whole sixties carried from the second part into the first. For example,
                    ' 03:45 plus 02:30 gives 75 in the second part, which becomes 1 carried and 15
                    ' left, so the total is 06:15.
                    Dim aCurrentTime() As String = sPreviousTime.Split(CType(":", Char))
                    Dim aFirstTime() As String = sFirstTime.Split(CType(":", Char))
                    Dim iCurrentSeconds As Integer = CInt(aCurrentTime(1))
                    Dim iCurrentMinutes As Integer = CInt(aCurrentTime(0))
                    Dim iFirstSeconds As Integer = CInt(aFirstTime(1))
                    Dim iFirstMinutes As Integer = CInt(aFirstTime(0))
                    iCurrentSeconds += iFirstSeconds

                    If iCurrentSeconds > 59 Then
                        iCurrentMinutes += iCurrentSeconds \ 60
                        iCurrentSeconds = iCurrentSeconds Mod 60
                    End If
                    iCurrentMinutes = iFirstMinutes + iCurrentMinutes

                    sTotalTime = IIf(iCurrentMinutes.ToString.Length > 1, iCurrentMinutes.ToString, "0" & iCurrentMinutes.ToString) + ":" + IIf(iCurrentSeconds.ToString.Length > 1, iCurrentSeconds.ToString, "0" & iCurrentSeconds.ToString)

                    ' Converts the decimal target into the same two-part form as the time strings.
                    ' The whole part is taken as is and the fraction is turned into sixtieths from
                    ' its numeric value. For 7.5, 0.5*60 = 30, giving 7:30. For 7.25, 0.25*60 =
                    ' 15, giving 7:15.
                    If aAutoProgress.Length > 1 Then
                        iFirstSeconds = (iProgress - Math.Truncate(iProgress)) * 60
                        iFirstMinutes = CInt(aAutoProgress(0))
                    Else
                        iFirstMinutes = CInt(aAutoProgress(0))
                        iFirstSeconds = 0
                    End If

                    ' Subtracts the total from the target with a borrow. A target of 7:30 minus
                    ' 06:15 gives 01:15. A target of 7:30 minus 06:45 borrows to leave 45 in the
                    ' second part and 0 in the first, giving 00:45.
                    Dim TempSeconds As Integer = iFirstSeconds - iCurrentSeconds
                    If TempSeconds < 0 Then
                        TempSeconds = iFirstSeconds + 60 - iCurrentSeconds
                        iFirstMinutes = iFirstMinutes - 1
                    End If
                    iCurrentSeconds = TempSeconds
                    iCurrentMinutes = iFirstMinutes - iCurrentMinutes
                    ' When the target is reached or passed, neither branch runs and the remaining
                    ' time stays 00:00 instead of going negative.
                    If iCurrentMinutes > 0 Then
                        sRemainingTime = IIf(iCurrentMinutes.ToString.Length > 1, iCurrentMinutes.ToString, "0" & iCurrentMinutes.ToString) + ":" + IIf(iCurrentSeconds.ToString.Length > 1, iCurrentSeconds.ToString, "0" & iCurrentSeconds.ToString)
                    ElseIf iCurrentMinutes = 0 And iCurrentSeconds > 0 Then
                        sRemainingTime = IIf(iCurrentMinutes.ToString.Length > 1, iCurrentMinutes.ToString, "0" & iCurrentMinutes.ToString) + ":" + IIf(iCurrentSeconds.ToString.Length > 1, iCurrentSeconds.ToString, "0" & iCurrentSeconds.ToString)
                    End If
                End If
            End If

            strTotalTime = sTotalTime
            strRemainingTime = sRemainingTime


            Globals.oMainWindow.FormSubHeaderCaption.Content = CurrentUser.msCurrentHandler & " - " & CurrentUser.msCurrentHandlerName & " - " & sTotalTime & " / " & sRemainingTime
            SetProgressBarColor()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Compares ProgressValue with the minutes elapsed since 540 minutes past midnight. The taskbar
    ''' bar is Normal above 75 percent and Error otherwise. For example, a value of 300 at 15:00
    ''' gives 300 / 360 * 100 = 83, so the bar is Normal.
    ''' </summary>
    Private Shared Sub SetProgressBarColor()
        Try
            Dim Progress As Integer = CInt(CDbl(ProgressValue) / (Now.TimeOfDay.TotalMinutes - 540) * 100)
            If (Progress) > 75 Then
                Globals.oMainWindow.TaskbarItemInfo.ProgressState = Windows.Shell.TaskbarItemProgressState.Normal
            Else
                Globals.oMainWindow.TaskbarItemInfo.ProgressState = Windows.Shell.TaskbarItemProgressState.Error
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Starts True, which keeps MatterChanged from running its second branch. Autopostpage clears
    ''' it around its MatterChanged calls.
    ''' </summary>
    Public Shared frmAutoPostDayBook As Boolean = True
    ''' <summary>
    ''' Decides in Autopostpage whether the entry dialog is shown before the matter change is
    ''' applied.
    ''' </summary>
    Public Shared IsRequiredAutoPostDayBookVisible As Boolean = False
    ''' <summary>
    ''' Returns whether the caller may go on. It returns True at once while auto logging off, and
    ''' True when a fresh GetMyDayBook finds no unposted rows. Otherwise the user chooses: the first
    ''' button posts and returns True, the second returns True without posting, and the third
    ''' returns False. Any other result also gives False, because the flag starts False and there is
    ''' no other case.
    ''' </summary>
    Public Shared Function CheckUnpostDaybook() As Boolean


        If Globals.IsAutoLoggingOff Then
            Return True
        End If


        Dim bUpostDayBook As Boolean = False
        GetMyDayBook()
        If NoOfUnpostDayBook <> 0 Then

            Dim dOptions As New List(Of String)
            dOptions.Add(KHSkin.GetResourceString("YesButton"))
            dOptions.Add(KHSkin.GetResourceString("NoButton"))
            dOptions.Add(KHSkin.GetResourceString("CancelButton"))
            Select Case Globals.ShowMessage(m_oME, ResCode.GetResourceString("UnPostItemsText"), ResCode.GetResourceString("MyDayBook"), MessageIcons.IconType.Question, dOptions, Nothing, 1)
                Case 1
                    GlobalPostDaybook()
                    bUpostDayBook = True
                Case 2
                    bUpostDayBook = True
                Case 3
                    bUpostDayBook = False
            End Select

        Else
            bUpostDayBook = True
        End If

        Return bUpostDayBook

    End Function

    ''' <summary>
    ''' Closes the popup first, so any pending time is saved through CloseTimerPopUp before the
    ''' PostMyDayBook statement runs.
    ''' </summary>
    Public Shared Sub GlobalPostDaybook()
        Try
            CloseTimerPopUp()

            Dim ds As DataSet = Nothing

            Try
                ' Both paths pass the same four values in the same order: fee earner, an empty
                ' client group, the updating handler and the Windows account name. The first path
                ' makes its own data object when DBCode.moKHD is not set.
                If DBCode.moKHD Is Nothing Then
                    Dim oKHData As New KeyhouseData.KHData
                    Globals.SetCurrentHandler(oKHData)
                    Dim params() As OleDbParameter = _
                     {New OleDbParameter("@FECode", CurrentUser.msCurrentHandler),
                      New OleDbParameter("@HSEClientGroup", ""),
                      New OleDbParameter("@UpdByHandler", CurrentUser.msCurrentHandler),
                      New OleDbParameter("@User", System.Security.Principal.WindowsIdentity.GetCurrent.Name)}

                    ds = oKHData.FillDataSet((ResCode.GetSQLStatement("PostMyDayBook")), params, True)
                Else
                    ds = DBCode.FillDataSetStayConnected("PostMyDayBook", {CurrentUser.msCurrentHandler, "", CurrentUser.msCurrentHandler, System.Security.Principal.WindowsIdentity.GetCurrent.Name})
                End If
            Catch ex As Exception
                ' A failed post is logged and its message is shown to the user. ds stays Nothing,
                ' so none of the result handling below runs.
                Application.LogHandledError(ex)
                Dim dOptions As New List(Of String)
                dOptions.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(m_oME, ex.Message, ResCode.GetResourceString("MyDayBook"), MessageIcons.IconType.Exclamation, dOptions, Nothing, 1)
            End Try


            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first column's name decides how the result is read. A TOTAL column
                        ' holds a count, and a warning is shown when it is above 0. Any other
                        ' shape is treated as a list of errors, with one message per row taken
                        ' from AxleError.
                        If ds.Tables(0).Columns(0).ColumnName = "TOTAL" Then
                            If ds.Tables(0).Rows(0)("TOTAL") > 0 Then
                                Dim dOptions As New List(Of String)
                                dOptions.Add(KHSkin.GetResourceString("OkButton"))
                                Dim iIndex As Integer = Globals.ShowMessage(m_oME, ResCode.GetResourceString("UnpostedTimeEntry"), ResCode.GetResourceString("MyDayBook"), MessageIcons.IconType.Warning, dOptions, Nothing, 1)
                            End If
                        Else
                            For Each dr As DataRow In ds.Tables(0).Rows
                                Dim dOptions As New List(Of String)
                                dOptions.Add(KHSkin.GetResourceString("OkButton"))
                                Dim iIndex As Integer = Globals.ShowMessage(m_oME, dr("AxleError").ToString, ResCode.GetResourceString("MyDayBook"), MessageIcons.IconType.Exclamation, dOptions, Nothing, 1)
                            Next
                        End If
                    End If

                End If
                ds.Dispose()
                ds = Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Shared bTimerRunningStatus As Boolean = False
    Public Shared IsSaveandFinish As Boolean = False

    ''' <summary>
    ''' Applies a matter change to the running timer, and shows the entry dialog first when
    ''' IsRequiredAutoPostDayBookVisible is set. On that path dpTimer must not be Nothing, because
    ''' it is stopped and restarted without a check.
    ''' </summary>
    Public Shared Sub Autopostpage(ByVal _Me As Object)

        If bTimerWindowOpen AndAlso bSyncRequired Then


            If IsRequiredAutoPostDayBookVisible Then

                ' The timer stays stopped for as long as the modal dialog is open, so it does not
                ' tick while the entry is edited.
                dpTimer.Stop()
                bIsUpdateTimeValueRequired = True
                frmAutoPostDayBook = True
                ' The dialog opens for the current record id, owned by the window that holds _Me
                ' and kept on top.
                Dim frmPostTime As New DaybookEntryDialog(iTimerRecordId, #1/1/1900#, "")
                frmPostTime.Owner = System.Windows.Window.GetWindow(_Me)
                frmPostTime.Topmost = True
                frmPostTime.ShowDialog()

                strUpdatedTimerMatter = Globals.oMainWindow.moCurrentMatter.MatterCode
                ' Cleared only for this MatterChanged call so that its second branch runs, then
                ' set back to True before the timer restarts.
                frmAutoPostDayBook = False
                MatterChanged()
                frmAutoPostDayBook = True
                dpTimer.Start()
            Else
                ' On this path the flag stays False after the call, so later MatterChanged calls
                ' also run the second branch until the dialog path sets it back to True.
                frmAutoPostDayBook = False
                strUpdatedTimerMatter = Globals.oMainWindow.moCurrentMatter.MatterCode
                MatterChanged()

            End If
        End If

    End Sub

#End Region

End Class
