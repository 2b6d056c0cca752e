''' <summary>
''' The service's event-log writer. Entries go to the event log that the service names in its
''' InitializeComponent (and that its installer registers), under the service's source. The first
''' entry registers the source with that log, which needs the right to create it.
''' </summary>
Module Monitor

    Friend ServiceEventLog As EventLog

    Public Sub WriteEventLogEntry(ByVal sMessage As String, ByVal eType As EventLogEntryType)
        ServiceEventLog.WriteEntry(sMessage, eType)
    End Sub

End Module
