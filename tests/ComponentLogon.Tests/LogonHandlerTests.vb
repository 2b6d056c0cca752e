Imports System.IO
Imports ComponentLogon
Imports Xunit

''' <summary>
''' The logon without a database: the console ini (under XDG_CONFIG_HOME, pointed at a fresh
''' temporary folder) names a program folder whose sam.ini names a server that cannot be reached.
''' </summary>
Public Class LogonHandlerTests
    Implements IDisposable

    Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath, "lgn" & Guid.NewGuid.ToString("N"))
    Private ReadOnly msOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

    Public Sub New()
        Dim sConsole = Path.Combine(msRoot, "config", "Evlavel")
        Directory.CreateDirectory(sConsole)
        File.WriteAllLines(Path.Combine(sConsole, "console.ini"), {"[console]", "ExePath=" & msRoot})
        File.WriteAllLines(Path.Combine(msRoot, "sam.ini"), {"[database]", "server=127.0.0.1,1", "database=Cases", "WindowsLogon=1"})
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(msRoot, "config"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", msOldConfig)
        Directory.Delete(msRoot, True)
    End Sub

    <Fact>
    Public Sub WithoutADatabaseTheLogonFailsUnderBothNamesAndLeavesNoHandler()
        Assert.False(LogonHandler.LogonToEvlavel("DorreRa"))
        Assert.Equal(String.Empty, LogonHandler.sHandler)
        Assert.False(LogonHandler.LogonToKeyhouse("DorreRa"))
        Assert.Equal(String.Empty, LogonHandler.sHandler)
    End Sub

End Class
