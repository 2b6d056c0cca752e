Imports System.IO
Imports System.Threading
Imports EvlavelData
Imports KHCaseImport
Imports Xunit

''' <summary>
''' The checks that the import makes on its files and the connection that each of its threads holds.
''' </summary>
Public Class ChecksTests
    Implements IDisposable

    Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath, "kci" & Guid.NewGuid.ToString("N"))
    Private ReadOnly msFile As String = Path.Combine(msRoot, "Cases.xlsx")

    Public Sub New()
        Directory.CreateDirectory(msRoot)
        File.WriteAllText(msFile, "sheet")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msRoot, True)
    End Sub

    <Fact>
    Public Sub FastChecksTellAFileFromAFolderAndFromNothing()
        Assert.True(FastChecks.FastFileExists(msFile))
        Assert.False(FastChecks.FastFileExists(msRoot))
        Assert.False(FastChecks.FastFileExists(Path.Combine(msRoot, "Missing.xlsx")))
        Assert.True(FastChecks.FastDirectoryExists(msRoot))
        Assert.False(FastChecks.FastDirectoryExists(msFile))
    End Sub

    <Fact>
    Public Sub FastChecksOnSeveralThreadsEachGetTheirOwnAnswer()
        Dim sMissing As String = Path.Combine(msRoot, "Missing.xlsx")
        Dim nWrong As Integer = 0
        Dim aThreads As New List(Of Thread)
        For i As Integer = 0 To 7
            Dim bFile As Boolean = (i Mod 2 = 0)
            aThreads.Add(New Thread(Sub()
                                        For j As Integer = 1 To 100
                                            If FastChecks.FastFileExists(If(bFile, msFile, sMissing)) <> bFile Then Interlocked.Increment(nWrong)
                                        Next
                                    End Sub))
        Next
        aThreads.ForEach(Sub(t) t.Start())
        aThreads.ForEach(Sub(t) t.Join())
        Assert.Equal(0, nWrong)
    End Sub

    <Fact>
    Public Sub RobustChecksAnswerFalseWithTheFailedStepRatherThanThrow()
        Dim sError As String = "left over"
        Assert.True(RobustChecks.FileExists(msFile, sError))
        Assert.Equal(String.Empty, sError)
        Assert.False(RobustChecks.FileExists(Path.Combine(msRoot, "Missing.xlsx"), sError))
        Assert.Equal(String.Empty, sError)

        ' No path, and a path that cannot name a file: both are logged through this thread's
        ' connection (none here) and come back False.
        Assert.False(RobustChecks.FileExists(String.Empty))
        Assert.False(RobustChecks.FileExists("Cases" & ChrW(0) & ".xlsx", sError))
        Assert.StartsWith("Error trying to get File Info: ", sError)
    End Sub

    <Fact>
    Public Sub EachThreadHoldsItsOwnConnection()
        Dim oData As New KHData
        DBCode.moKHD = oData
        Try
            Assert.Same(oData, DBCode.moKHD)
            ' Handing the same connection over again keeps it.
            DBCode.moKHD = oData
            Assert.Same(oData, DBCode.moKHD)

            Dim oOther As KHData = oData
            Dim oThread As New Thread(Sub() oOther = DBCode.moKHD)
            oThread.Start()
            oThread.Join()
            Assert.Null(oOther)
        Finally
            DBCode.moKHD = Nothing
        End Try
        Assert.Null(DBCode.moKHD)
    End Sub

End Class
