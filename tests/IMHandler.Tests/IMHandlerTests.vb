Imports System.IO
Imports Xunit

''' <summary>
''' The command-line filer (019) as it is started, in its own process with a fresh temporary folder,
''' a home with no console ini and an empty document store: the work-folder rules that every start
''' runs before the database logon, and a store that the logon cannot serve.
''' </summary>
Public Class IMHandlerTests
    Implements IDisposable

    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath, "imh" & Guid.NewGuid.ToString("N"))
    Private ReadOnly msTemp As String = Path.Combine(msFolder, "tmp")
    Private ReadOnly msStore As String = Path.Combine(msFolder, "store")
    Private ReadOnly msWork As String = Path.Combine(msTemp, "IMHandlerWrk")
    Private ReadOnly msToday As String = Date.Today.ToString("yyyyMMdd")

    Public Sub New()
        Directory.CreateDirectory(msTemp)
        Directory.CreateDirectory(Path.Combine(msFolder, "home"))
        Directory.CreateDirectory(msStore)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
    End Sub

    ''' <summary>Runs IMHandler.exe with the switches and returns the times of its start and end (HHmmss).</summary>
    Private Function Run(ParamArray aSwitches() As String) As String()
        Dim sExe As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(IMHandlerTests).Assembly.CodeBase).LocalPath), "IMHandler.exe")
        Dim oInfo As New ProcessStartInfo("mono", """" & sExe & """ " & String.Join(" ", aSwitches)) With {.UseShellExecute = False}
        oInfo.EnvironmentVariables("TMPDIR") = msTemp
        oInfo.EnvironmentVariables("HOME") = Path.Combine(msFolder, "home")
        oInfo.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        oInfo.EnvironmentVariables("WORKSITE_STORE") = msStore
        Dim sStart As String = Date.Now.ToString("HHmmss")
        Using oRun As Process = Process.Start(oInfo)
            Assert.True(oRun.WaitForExit(60000))
            Assert.Equal(0, oRun.ExitCode)
        End Using
        Return {sStart, Date.Now.ToString("HHmmss")}
    End Function

    Private Function MakeFolder(ParamArray aParts() As String) As String
        Dim sPath As String = Path.Combine(msWork, Path.Combine(aParts))
        Directory.CreateDirectory(sPath)
        Return sPath
    End Function

    <Fact>
    Public Sub Start_DeletesOtherDaysWorkFolders_KeepsTodays_AndMakesTheRunFolder()
        File.WriteAllText(Path.Combine(MakeFolder("20000101", "120000"), "IMHandler.log"), "old")
        MakeFolder(msToday, "000001")

        Dim aTimes() As String = Run()

        Assert.False(Directory.Exists(Path.Combine(msWork, "20000101")))
        Assert.Equal({msToday}, Directory.GetDirectories(msWork).Select(Function(s) Path.GetFileName(s)))
        Dim aRuns() As String = Directory.GetDirectories(Path.Combine(msWork, msToday)).Select(Function(s) Path.GetFileName(s)).Where(Function(s) s <> "000001").ToArray
        Assert.Single(aRuns)
        Assert.InRange(aRuns(0), aTimes(0), aTimes(1))
        Assert.True(Directory.Exists(Path.Combine(msWork, msToday, "000001")))
    End Sub

    <Fact>
    Public Sub Start_DeletesTheLogLeftInItsRunFolder_AndNoOther()
        Dim dNow As Date = Date.Now
        For nSecond As Integer = 0 To 20
            Dim sLog As String = Path.Combine(MakeFolder(msToday, dNow.AddSeconds(nSecond).ToString("HHmmss")), "IMHandler.log")
            File.WriteAllText(sLog, "an earlier run")
        Next

        Dim aTimes() As String = Run()

        Dim aCleared() As String = Directory.GetDirectories(Path.Combine(msWork, msToday)).Where(Function(s) Not File.Exists(Path.Combine(s, "IMHandler.log"))).Select(Function(s) Path.GetFileName(s)).ToArray
        Assert.Single(aCleared)
        Assert.InRange(aCleared(0), aTimes(0), aTimes(1))
    End Sub

    <Fact>
    Public Sub Store_WithoutTheDatabaseLogon_FilesNothing()
        Run("-store:yes", "-tr:12", "-docname:Reply")

        Assert.Empty(Directory.GetFileSystemEntries(msStore))
    End Sub

End Class
