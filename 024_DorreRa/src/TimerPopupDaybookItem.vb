''' <summary>
''' One entry of the handler's time day book as the timer popup lists it: a row of the first table that
''' the GetMyDayBook statement returns. StopwatchStatus 0 is a running timer and 1 a paused one;
''' negative minutes mark an entry from an earlier day, which cannot be restarted.
''' </summary>
Public Class TimerPopupDaybookItem

    Public Property RecordID As Integer
    ''' <summary>The matter code as stored; empty, or "~", for a blank timer.</summary>
    Public Property MATTER As String = String.Empty
    ''' <summary>The matter as shown to the user.</summary>
    Public Property DisplayMatter As String = String.Empty
    Public Property MatterDetails As String = String.Empty
    ''' <summary>The client's name.</summary>
    Public Property Name As String = String.Empty
    Public Property StopwatchStatus As Integer
    Public Property TimeInMinutes As Integer
    ''' <summary>The time recorded, as "hh:mm".</summary>
    Public Property CaseTime As String = String.Empty
    ''' <summary>"T" for time, "C" for a charge.</summary>
    Public Property TimeOrCharge As String = "T"
    Public Property Post As String = String.Empty
    Public Property Comment As String = String.Empty
    Public Property EntryDate As Date?
    ''' <summary>The seconds recorded when the timer was last paused in this session; the minutes when loaded.</summary>
    Public Property SavedSeconds As Integer

    ''' <summary>
    ''' The entries of the day book, one a row of the first table, in the order the statement gives them.
    ''' A data set with no tables gives an empty list.
    ''' </summary>
    Public Shared Function GetMyDaybook(ByVal oDS As DataSet) As List(Of TimerPopupDaybookItem)
        Dim oList As New List(Of TimerPopupDaybookItem)
        If oDS Is Nothing OrElse oDS.Tables.Count = 0 Then Return oList
        For Each oRow As DataRow In oDS.Tables(0).Rows
            Dim oItem As New TimerPopupDaybookItem
            oItem.RecordID = CInt(Value(oRow, 0, "RecordID"))
            oItem.MATTER = CStr(Value(oRow, String.Empty, "Matter")).Trim
            oItem.DisplayMatter = CStr(Value(oRow, oItem.MATTER, "DisplayMatter")).Trim
            oItem.MatterDetails = CStr(Value(oRow, String.Empty, "MatterDetails"))
            oItem.Name = CStr(Value(oRow, String.Empty, "Name"))
            oItem.StopwatchStatus = CInt(Value(oRow, 1, "StopwatchStatus"))
            oItem.TimeInMinutes = CInt(Value(oRow, 0, "Minutes", "Time"))
            oItem.CaseTime = CStr(Value(oRow, String.Format("{0:00}:{1:00}", Math.Abs(oItem.TimeInMinutes) \ 60, Math.Abs(oItem.TimeInMinutes) Mod 60), "CaseTime"))
            oItem.TimeOrCharge = CStr(Value(oRow, "T", "TimeOrCharge")).Trim
            oItem.Post = CStr(Value(oRow, String.Empty, "Post")).Trim
            oItem.Comment = CStr(Value(oRow, String.Empty, "Comment"))
            Dim oDate As Object = Value(oRow, Nothing, "Date")
            If oDate IsNot Nothing AndAlso IsDate(oDate) Then oItem.EntryDate = CDate(oDate)
            oItem.SavedSeconds = Math.Max(oItem.TimeInMinutes, 0) * 60
            oList.Add(oItem)
        Next
        Return oList
    End Function

    ''' <summary>The value of the first of the columns that the row holds and that is not null; else the default.</summary>
    Private Shared Function Value(ByVal oRow As DataRow, ByVal oDefault As Object, ByVal ParamArray sColumns() As String) As Object
        For Each sColumn As String In sColumns
            If oRow.Table.Columns.Contains(sColumn) AndAlso Not IsDBNull(oRow(sColumn)) Then Return oRow(sColumn)
        Next
        Return oDefault
    End Function

End Class
