Imports System.IO
Imports KHCommonControls
Imports Xunit

''' <summary>
''' The system configuration without a database: the console ini (under XDG_CONFIG_HOME, pointed at
''' a fresh temporary folder) names a program folder whose sam.ini names a server that cannot be
''' reached, so each call goes as far as OLE DB.
''' </summary>
<Collection("Settings without a database")>
Public Class SharedProcTests
    Implements IDisposable

    Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath, "khc" & Guid.NewGuid.ToString("N"))
    Private ReadOnly msOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
    Private ReadOnly moErrors As New List(Of Exception)

    Public Sub New()
        Dim sConsole = Path.Combine(msRoot, "config", "Evlavel")
        Directory.CreateDirectory(sConsole)
        File.WriteAllLines(Path.Combine(sConsole, "console.ini"), {"[console]", "ExePath=" & msRoot})
        File.WriteAllLines(Path.Combine(msRoot, "sam.ini"), {"[database]", "server=127.0.0.1,1", "database=Cases", "WindowsLogon=1"})
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(msRoot, "config"))
        AddHandler Globals.LogHandledError, AddressOf moErrors.Add
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Globals.LogHandledError, AddressOf moErrors.Add
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", msOldConfig)
        Directory.Delete(msRoot, True)
    End Sub

    <Fact>
    Public Sub SettingsGoToTheDatabaseAndAFailureIsHandedOnNotThrown()
        SharedProc.SetConfigurationSetting("DestroyMatterMonthsLastActivity", "12")
        Assert.Equal(String.Empty, SharedProc.GetConfigurationSetting("DestroyMatterMonthsLastActivity"))

        ' Each call's failure is handed on: under Mono OLE DB itself is not implemented, elsewhere the
        ' connection is refused.
        Assert.Equal(2, moErrors.Count)
        Assert.All(moErrors, Sub(ex) Assert.True(TypeOf ex Is NotImplementedException OrElse ex.Message = DBCode.moKHD.KHError, ex.ToString))

        ' Without a setting the labels take the default term.
        Assert.Equal("Fee Earner", SharedProc.FeeEarnerLabel)
        Assert.Equal("FE", SharedProc.FELabel)
        Assert.Equal("F/E", SharedProc.FSlashELabel)
    End Sub

End Class
