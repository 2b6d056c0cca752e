''' <summary>
''' Hands the report viewer's Rerun back to the criteria dialog that opened it: the viewer raises
''' ResultReturned as it closes for a rerun, and the dialog opens again with the same report.
''' </summary>
Public Class CReportResult
    Public Event ResultReturned()

    ''' <summary>
    ''' RaiseEvent can only be used inside the declaring class, so the viewer goes through this
    ''' method.
    ''' </summary>
    Public Sub RaiseResult()
        RaiseEvent ResultReturned()
    End Sub
End Class
