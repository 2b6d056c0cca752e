Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The service's tick, run as its timer runs it: the sync program (FENDAREXSync.exe, in the
''' service's folder) starts when none runs or the last one has ended, and not while it runs; the
''' tick reads, and first seeds, the debug mode in the registry.
''' </summary>
Public Class QuaraLioTests
    Implements IDisposable

    Private Const SYNC_INTERVAL As Double = 600000

    Private ReadOnly moService As New Global.QuaraLio.QuaraLio
    Private ReadOnly msSavedDebugMode As Object
    Private moRunning As Process

    Public Sub New()
        Using oKey As RegistryKey = Global.QuaraLio.QuaraLio.GetKHSyncServiceRegistryKey()
            msSavedDebugMode = oKey.GetValue("DebugMode")
            oKey.DeleteValue("DebugMode", False)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim oTimer As Timers.Timer = CType(Member("moTimer"), Timers.Timer)
        If oTimer IsNot Nothing Then oTimer.Dispose()
        If moRunning IsNot Nothing AndAlso Not moRunning.HasExited Then moRunning.Kill()
        Using oKey As RegistryKey = Global.QuaraLio.QuaraLio.GetKHSyncServiceRegistryKey()
            oKey.DeleteValue("DebugMode", False)
            If msSavedDebugMode IsNot Nothing Then oKey.SetValue("DebugMode", msSavedDebugMode)
        End Using
        moService.Dispose()
    End Sub

    Private Function Member(ByVal sName As String) As Object
        Dim oType As Type = GetType(Global.QuaraLio.QuaraLio)
        Dim oField As FieldInfo = oType.GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic)
        If oField IsNot Nothing Then Return oField.GetValue(moService)
        Return oType.GetProperty(sName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(moService)
    End Function

    Private Sub SetMember(ByVal sName As String, ByVal oValue As Object)
        Dim oType As Type = GetType(Global.QuaraLio.QuaraLio)
        Dim oField As FieldInfo = oType.GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic)
        If oField IsNot Nothing Then
            oField.SetValue(moService, oValue)
        Else
            oType.GetProperty(sName, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(moService, oValue)
        End If
    End Sub

    ''' <summary>One tick, as the service's running timer hands it over.</summary>
    Private Sub Tick()
        SetMember("moTimer", New Timers.Timer(1000))
        GetType(Global.QuaraLio.QuaraLio).GetMethod("moTimer_Elapsed", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(moService, {Nothing, Nothing})
    End Sub

    Private Shared Function StartSleep(ByVal nSeconds As Integer) As Process
        Return Process.Start(New ProcessStartInfo("sleep", nSeconds.ToString) With {.UseShellExecute = False})
    End Function

    Private Sub AssertSyncRanFromTheServiceFolder(ByVal oSync As Process)
        Assert.NotNull(oSync)
        Dim sServiceFolder As String = IO.Path.GetDirectoryName(New Uri(GetType(Global.QuaraLio.QuaraLio).Assembly.CodeBase).LocalPath)
        Assert.Equal(IO.Path.Combine(sServiceFolder, "FENDAREXSync.exe"), oSync.StartInfo.FileName)
        Assert.True(oSync.WaitForExit(30000))
        Assert.Equal(0, oSync.ExitCode)
    End Sub

    Private Sub AssertNextTickInTenMinutes()
        Dim oTimer As Timers.Timer = CType(Member("moTimer"), Timers.Timer)
        Assert.Equal(SYNC_INTERVAL, oTimer.Interval)
        Assert.True(oTimer.Enabled)
    End Sub

    <Fact>
    Public Sub Tick_StartsTheSyncProgram_WhenNoneRuns()
        Tick()

        AssertSyncRanFromTheServiceFolder(CType(Member("moSyncProcess"), Process))
        AssertNextTickInTenMinutes()
    End Sub

    <Fact>
    Public Sub Tick_StartsTheSyncProgramAgain_WhenTheLastOneEnded()
        Dim oEnded As Process = StartSleep(0)
        Assert.True(oEnded.WaitForExit(10000))
        SetMember("moSyncProcess", oEnded)

        Tick()

        Dim oSync As Process = CType(Member("moSyncProcess"), Process)
        Assert.NotSame(oEnded, oSync)
        AssertSyncRanFromTheServiceFolder(oSync)
        AssertNextTickInTenMinutes()
    End Sub

    <Fact>
    Public Sub Tick_StartsNoSync_WhileTheLastOneRuns()
        Dim oRunning As Process = StartSleep(60)
        moRunning = oRunning
        SetMember("moSyncProcess", oRunning)

        Tick()

        Assert.Same(oRunning, Member("moSyncProcess"))
        Assert.False(oRunning.HasExited)
        AssertNextTickInTenMinutes()
    End Sub

    <Fact>
    Public Sub Tick_KeepsTheNextTick_WhenTheSyncProgramIsMissing()
        Dim sSync As String = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(Global.QuaraLio.QuaraLio).Assembly.CodeBase).LocalPath), "FENDAREXSync.exe")
        IO.File.Move(sSync, sSync & ".away")
        Try
            Tick()
        Finally
            IO.File.Move(sSync & ".away", sSync)
        End Try

        Assert.Null(Member("moSyncProcess"))
        AssertNextTickInTenMinutes()
    End Sub

    <Fact>
    Public Sub Tick_SeedsDebugModeOff_AndTurnsItOnWhenTheRegistrySaysTrue()
        moRunning = StartSleep(60)
        SetMember("moSyncProcess", moRunning)

        Tick()

        Using oKey As RegistryKey = Global.QuaraLio.QuaraLio.GetKHSyncServiceRegistryKey()
            Assert.Equal("False", oKey.GetValue("DebugMode"))
            Assert.False(CBool(Member("mbDebugMode")))
            oKey.SetValue("DebugMode", "True")
        End Using

        Tick()

        Using oKey As RegistryKey = Global.QuaraLio.QuaraLio.GetKHSyncServiceRegistryKey()
            Assert.Equal("True", oKey.GetValue("DebugMode"))
        End Using
        Assert.True(CBool(Member("mbDebugMode")))
    End Sub

End Class
