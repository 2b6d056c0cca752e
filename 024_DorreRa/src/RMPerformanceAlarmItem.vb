' Converts the rows returned by the RunPerformanceAlarm SQL statement into a list of plain
' RMPerformanceAlarmItem objects. RunPerformanceAlarm fills a DataSet on the caller's connection,
' checks once which of fourteen known column names the first table has, and then builds one item
' per row, taking each value from a present column or using a default otherwise. The properties
' are get/set wrappers with no checks. The list is created before any work and is what the
' function returns; it is empty when the parameter, the fill or the table is missing.
' ProcessPerformanceAlarm in the alarm handler stores it for PerformanceAlarmRunComplete handlers.
Imports EvlavelData
Imports System.Data.OleDb
''' <summary>
''' One row of a performance alarm result. When built by RunPerformanceAlarm, its string properties
''' are never Nothing: an absent or null column gives an empty string.
''' </summary>
Public Class RMPerformanceAlarmItem
    Private _AlarmMatter As String
    ''' <summary>
    ''' Holds 0 both for a null value and for a column the statement did not return.
    ''' </summary>
    Private _AlarmActionID As Integer
    ''' <summary>
    ''' These two dates hold Date.MinValue for a null or absent column, because Nothing assigned to
    ''' a Date gives that value; consumers must treat it as no date.
    ''' </summary>
    Private _AlarmDate As Date
    Private _AlarmDueDate As Date
    Private _AlarmText As String
    Private _AlarmText2 As String
    Private _AlarmSubject As String
    Private _ClientCode As String
    Private _ClientName As String
    Private _MatterCode As String
    Private _MatterName As String
    Private _MatterDescription As String
    Private _AlarmHandler As String
    Private _AlarmHandlerName As String

    Public Property AlarmMatter() As String
        Get
            Return _AlarmMatter
        End Get
        Set(ByVal value As String)
            _AlarmMatter = value
        End Set
    End Property

    Public Property AlarmActionID() As Integer
        Get
            Return _AlarmActionID
        End Get
        Set(ByVal value As Integer)
            _AlarmActionID = value
        End Set
    End Property

    Public Property AlarmDate() As Date
        Get
            Return _AlarmDate
        End Get
        Set(ByVal value As Date)
            _AlarmDate = value
        End Set
    End Property

    Public Property AlarmDueDate() As Date
        Get
            Return _AlarmDueDate
        End Get
        Set(ByVal value As Date)
            _AlarmDueDate = value
        End Set
    End Property

    Public Property AlarmText() As String
        Get
            Return _AlarmText
        End Get
        Set(ByVal value As String)
            _AlarmText = value
        End Set
    End Property

    Public Property AlarmText2() As String
        Get
            Return _AlarmText2
        End Get
        Set(ByVal value As String)
            _AlarmText2 = value
        End Set
    End Property

    Public Property AlarmSubject() As String
        Get
            Return _AlarmSubject
        End Get
        Set(ByVal value As String)
            _AlarmSubject = value
        End Set
    End Property

    Public Property ClientCode() As String
        Get
            Return _ClientCode
        End Get
        Set(ByVal value As String)
            _ClientCode = value
        End Set
    End Property

    Public Property ClientName() As String
        Get
            Return _ClientName
        End Get
        Set(ByVal value As String)
            _ClientName = value
        End Set
    End Property

    Public Property MatterCode() As String
        Get
            Return _MatterCode
        End Get
        Set(ByVal value As String)
            _MatterCode = value
        End Set
    End Property

    Public Property MatterName() As String
        Get
            Return _MatterName
        End Get
        Set(ByVal value As String)
            _MatterName = value
        End Set
    End Property

    Public Property MatterDescription() As String
        Get
            Return _MatterDescription
        End Get
        Set(ByVal value As String)
            _MatterDescription = value
        End Set
    End Property

    Public Property AlarmHandler() As String
        Get
            Return _AlarmHandler
        End Get
        Set(ByVal value As String)
            _AlarmHandler = value
        End Set
    End Property

    Public Property AlarmHandlerName() As String
        Get
            Return _AlarmHandlerName
        End Get
        Set(ByVal value As String)
            _AlarmHandlerName = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the RunPerformanceAlarm SQL statement with nStatementID on the given connection and
    ''' maps only the first result table; any further tables are ignored. Errors building the
    ''' parameter or filling the DataSet yield an empty list. A value that CInt or CDate cannot
    ''' convert throws out to the caller instead.
    ''' </summary>
    Public Shared Function RunPerformanceAlarm(ByVal omKHD As KHData, ByVal nStatementID As Integer) As List(Of RMPerformanceAlarmItem)
        Dim oResults As DataSet
        Dim oParams() As OleDbParameter = Nothing
        Dim oTempAlarmData As List(Of RMPerformanceAlarmItem)
        ' Column-presence flags, set once per result, so the row loop only reads columns the
        ' statement actually returned. Whichever columns the SQL text selects, absent ones fall
        ' back to defaults instead of throwing.
        Dim bAlarmMatter As Boolean = False
        Dim bAlarmActionID As Boolean = False
        Dim bAlarmDate As Boolean = False
        Dim bAlarmDueDate As Boolean = False
        Dim bAlarmText As Boolean = False
        Dim bAlarmText2 As Boolean = False
        Dim bAlarmSubject As Boolean = False
        Dim bClientCode As Boolean = False
        Dim bClientName As Boolean = False
        Dim bMatterCode As Boolean = False
        Dim bMatterName As Boolean = False
        Dim bMatterDescription As Boolean = False
        Dim bAlarmHandler As Boolean = False
        Dim bAlarmHandlerName As Boolean = False

        ' Created before any work and returned on every path, so callers get an empty list rather
        ' than Nothing when nothing is found.
        oTempAlarmData = New List(Of RMPerformanceAlarmItem)

        Try
            ' Building the parameter is wrapped separately, so a failure there returns the empty
            ' list before any query runs.
            oParams = {New OleDbParameter("@StatementID", nStatementID)}
        Catch
            Return oTempAlarmData
        End Try

        oResults = Nothing

        ' A failed fill is caught and leaves oResults Nothing, which skips straight to returning
        ' the empty list.
        Try
            'run the perfromance alarm
            oResults = omKHD.FillDataSet(ResCode.GetSQLStatement("RunPerformanceAlarm"), oParams, True)
        Catch

        End Try

        ' Each level is checked, so a DataSet with no tables also yields the empty list.
        If oResults IsNot Nothing Then
            If oResults.Tables IsNot Nothing Then
                If oResults.Tables.Count > 0 Then
                    Dim oTable As DataTable = oResults.Tables(0)
                    bAlarmMatter = oTable.Columns.Contains("AlarmMatter")
                    bAlarmActionID = oTable.Columns.Contains("AlarmActionID")
                    bAlarmDate = oTable.Columns.Contains("AlarmDate")
                    bAlarmDueDate = oTable.Columns.Contains("AlarmDueDate")
                    bAlarmText = oTable.Columns.Contains("AlarmText")
                    bAlarmText2 = oTable.Columns.Contains("AlarmText2")
                    bAlarmSubject = oTable.Columns.Contains("AlarmSubject")
                    bClientCode = oTable.Columns.Contains("ClientCode")
                    bClientName = oTable.Columns.Contains("ClientName")
                    bMatterCode = oTable.Columns.Contains("MatterCode")
                    bMatterName = oTable.Columns.Contains("MatterName")
                    bMatterDescription = oTable.Columns.Contains("MatterDescription")
                    bAlarmHandler = oTable.Columns.Contains("AlarmHandler")
                    bAlarmHandlerName = oTable.Columns.Contains("AlarmHandlerName")

                    ' A table with columns but no rows yields an empty list, though the DataSet is
                    ' still disposed below.
                    If Not oResults.Tables(0).Rows Is Nothing AndAlso
                         oResults.Tables(0).Rows.Count > 0 Then

                        For Each oDataRow As DataRow In oResults.Tables(0).Rows
                            Dim oTempItem As New RMPerformanceAlarmItem

                            With oDataRow
                                ' Numeric and date columns are tested for DBNull first, because
                                ' CInt and CDate throw on DBNull. String columns skip that test
                                ' because DBNull.ToString gives an empty string.
                                If bAlarmActionID Then
                                    If Not IsDBNull(.Item("AlarmActionID")) Then
                                        ' CInt also accepts numeric text, so "42" gives 42. Text
                                        ' that is not a number throws out of the whole function,
                                        ' and the rows already built are not returned.
                                        oTempItem.AlarmActionID = CInt(.Item("AlarmActionID"))
                                    Else
                                        oTempItem.AlarmActionID = 0
                                    End If
                                Else
                                    oTempItem.AlarmActionID = 0
                                End If

                                If bAlarmMatter Then
                                    oTempItem.AlarmMatter = .Item("AlarmMatter").ToString
                                Else
                                    oTempItem.AlarmMatter = ""
                                End If

                                If bAlarmDate Then
                                    If Not IsDBNull(.Item("AlarmDate")) Then
                                        ' CDate accepts a stored date or date text; text it cannot
                                        ' parse throws out of the function like a bad action ID.
                                        oTempItem.AlarmDate = CDate(.Item("AlarmDate"))
                                    Else
                                        oTempItem.AlarmDate = Nothing
                                    End If
                                Else
                                    oTempItem.AlarmDate = Nothing
                                End If

                                If bAlarmDueDate Then
                                    If Not IsDBNull(.Item("AlarmDueDate")) Then
                                        oTempItem.AlarmDueDate = CDate(.Item("AlarmDueDate"))
                                    Else
                                        oTempItem.AlarmDueDate = Nothing
                                    End If
                                Else
                                    oTempItem.AlarmDueDate = Nothing
                                End If

                                If bAlarmHandler Then
                                    oTempItem.AlarmHandler = .Item("AlarmHandler").ToString
                                Else
                                    oTempItem.AlarmHandler = ""
                                End If

                                If bAlarmHandlerName Then
                                    oTempItem.AlarmHandlerName = .Item("AlarmHandlerName").ToString
                                Else
                                    oTempItem.AlarmHandlerName = ""
                                End If

                                If bAlarmSubject Then
                                    oTempItem.AlarmSubject = .Item("AlarmSubject").ToString
                                Else
                                    oTempItem.AlarmSubject = ""
                                End If

                                If bAlarmText Then
                                    oTempItem.AlarmText = .Item("AlarmText").ToString
                                Else
                                    oTempItem.AlarmText = ""
                                End If

                                If bAlarmText2 Then
                                    oTempItem.AlarmText2 = .Item("AlarmText2").ToString
                                Else
                                    oTempItem.AlarmText2 = ""
                                End If

                                If bClientCode Then
                                    oTempItem.ClientCode = .Item("ClientCode").ToString
                                Else
                                    oTempItem.ClientCode = ""
                                End If

                                If bClientName Then
                                    oTempItem.ClientName = .Item("ClientName").ToString
                                Else
                                    oTempItem.ClientName = ""
                                End If

                                If bMatterCode Then
                                    oTempItem.MatterCode = .Item("MatterCode").ToString
                                Else
                                    oTempItem.MatterCode = ""
                                End If

                                If bMatterDescription Then
                                    oTempItem.MatterDescription = .Item("MatterDescription").ToString
                                Else
                                    oTempItem.MatterDescription = ""
                                End If

                                If bMatterName Then
                                    oTempItem.MatterName = .Item("MatterName").ToString
                                Else
                                    oTempItem.MatterName = ""
                                End If

                                ' Every row adds one item, even one whose columns are all absent
                                ' or null, so the list length equals the row count of the first
                                ' table.
                                oTempAlarmData.Add(oTempItem)
                            End With
                        Next
                    End If
                End If
            End If

            ' The DataSet is disposed only after all rows are copied, and the items hold plain
            ' values rather than references into it.
            Try
                oResults.Dispose()
            Catch

            End Try
            oResults = Nothing

        End If

        ' Empty when the parameter, the fill or the table checks fail; otherwise it holds one item
        ' per row, in table order.
        Return oTempAlarmData
    End Function
End Class
