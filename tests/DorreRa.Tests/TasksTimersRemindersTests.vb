Imports System.Data
Imports System.Xml
Imports DorreRa
Imports Xunit

' Tasks, timers and reminders: the task list's query parameters, the timer popup's day book entries and the
' reminder alarms' status lists (the rules that load without WPF).
Public Class TasksTimersRemindersTests

    Private Shared Function Attributes(ByVal sXML As String) As XmlAttributeCollection
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(sXML)
        Return oDoc.DocumentElement.Attributes
    End Function

    <Fact>
    Public Sub TaskListParametersCarryTheHandlerPeriodAndPage()
        CurrentUser.mnCurrentHandlerPrivileges = 5
        Dim oSettings = TasksMainLoadTasksSettings.GetTaskMainLoadTasksSettings("AB", False, "OVERDUE", "2024-03-01", "2024-03-31", "", False, 10, 60, "smith")
        Dim oAttributes = Attributes(oSettings.ParameterXML)
        Assert.Equal("AB", oAttributes("HandlerID").Value)
        Assert.Equal("20240301", oAttributes("FromDate").Value)
        Assert.Equal("20240331", oAttributes("ToDate").Value)
        Assert.Equal("0", oAttributes("TaskListMode").Value)
        Assert.Equal("0", oAttributes("IsOutstandingOnly").Value)
        Assert.Equal("5", oAttributes("BitWiseID").Value)
        Assert.Equal("10", oAttributes("From").Value)
        Assert.Equal("60", oAttributes("To").Value)
        Assert.Equal("smith", oAttributes("Search").Value)
    End Sub

    <Fact>
    Public Sub TaskListLeavesOutDatesThatAreNoDatesOrNotAfter1800AndTheDefaultFilters()
        Dim oAttributes = Attributes(TasksMainLoadTasksSettings.GetTaskMainLoadTasksSettings("AB", True, "", "not a date", "1800-01-01").ParameterXML)
        Assert.Null(oAttributes("FromDate"))
        Assert.Null(oAttributes("ToDate"))
        Assert.Null(oAttributes("IsOutstandingOnly"))
        Assert.Null(oAttributes("Search"))
        Assert.Equal("1", oAttributes("TaskListMode").Value)
    End Sub

    <Fact>
    Public Sub RowsToSelectOutsideTheListGiveTheirOwnDefaults()
        Dim oSettings = TasksMainLoadTasksSettings.GetTaskMainLoadTasksSettings()
        oSettings.SelectDiaryItem(42)
        oSettings.SelectDiaryItem(42)
        oSettings.SelectDiaryRow(3)
        Assert.Equal(1, oSettings.ItemsToSelectCount)
        Assert.Equal(42, oSettings.ItemToSelect(0))
        Assert.Equal(0, oSettings.ItemToSelect(1))
        Assert.Equal(-1, oSettings.RowToSelect(-1))
    End Sub

    Private Shared Function DayBook() As DataSet
        Dim oTable As New DataTable
        For Each sColumn As String In {"RecordID", "Matter", "DisplayMatter", "StopwatchStatus", "Minutes", "Post"}
            oTable.Columns.Add(sColumn)
        Next
        oTable.Rows.Add(7, "C100.0045", "C100/45", 0, 12, "Y")
        oTable.Rows.Add(8, "", DBNull.Value, 1, -30, "N")
        Dim oDS As New DataSet
        oDS.Tables.Add(oTable)
        Return oDS
    End Function

    <Fact>
    Public Sub DayBookEntriesAreReadFromTheFirstTable()
        Dim oList = TimerPopupDaybookItem.GetMyDaybook(DayBook())
        Assert.Equal(2, oList.Count)
        Assert.Equal(7, oList(0).RecordID)
        Assert.Equal("C100/45", oList(0).DisplayMatter)
        Assert.Equal(0, oList(0).StopwatchStatus)
        Assert.Equal(720, oList(0).SavedSeconds)
        Assert.Equal("00:12", oList(0).CaseTime)
        Assert.Equal("Y", oList(0).Post)
    End Sub

    <Fact>
    Public Sub AnEntryFromAnEarlierDayKeepsItsNegativeMinutesAndNoSavedTime()
        Dim oItem = TimerPopupDaybookItem.GetMyDaybook(DayBook())(1)
        Assert.Equal(-30, oItem.TimeInMinutes)
        Assert.Equal(0, oItem.SavedSeconds)
        Assert.Equal(String.Empty, oItem.DisplayMatter)
        Assert.Equal("T", oItem.TimeOrCharge)
        Assert.Empty(TimerPopupDaybookItem.GetMyDaybook(New DataSet))
    End Sub

    <Fact>
    Public Sub AlarmStatusListFollowsTheFixedOrder()
        Assert.Equal("<status><description value=""Active"" /><description value=""On hold"" /></status>", RMAlarmItem.StatusXML(True, False, False, True, False))
        Assert.Equal("<status />", RMAlarmItem.StatusXML(False, False, False, False, False))
        Assert.Equal("<status><description value=""Attention"" /><description value=""Active"" /></status>", RMAlarmItem.StatusXML("Attention", "Active"))
    End Sub

End Class
