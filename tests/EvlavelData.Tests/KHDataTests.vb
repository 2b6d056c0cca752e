Imports System.IO
Imports EvlavelData
Imports Xunit

''' <summary>
''' KHData's settings and connection, each test on its own console ini and sam.ini: the user's
''' application data folder (XDG_CONFIG_HOME under Mono) is pointed at a fresh temporary folder, and
''' the console ini's ExePath at the folder that holds sam.ini. OLE DB does not run under Mono, so
''' the connection is followed up to its Open.
''' </summary>
Public Class KHDataTests
    Implements IDisposable

    Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath, "khd" & Guid.NewGuid.ToString("N"))
    Private ReadOnly msProgram As String = Path.Combine(msRoot, "program")
    Private ReadOnly msOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

    Public Sub New()
        Directory.CreateDirectory(msProgram)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(msRoot, "config"))
        Using oData As New KHData
            oData.SetConsoleValue("console", "ExePath", msProgram)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", msOldConfig)
        Directory.Delete(msRoot, True)
    End Sub

    Private Sub WriteSAM(ParamArray aLines() As String)
        File.WriteAllLines(Path.Combine(msProgram, "sam.ini"), aLines)
    End Sub

    <Fact>
    Public Sub TheConsoleIniNamesTheProgramFolderWhereSamIniIsReadAndWritten()
        WriteSAM("[Database]", "Server = SQLHOST\LAW", "; a comment", "", "[Site]", "PREFIX=AB")
        Using oData As New KHData
            Assert.Equal(Path.Combine(msRoot, "config", "Evlavel", "console.ini"), oData.EvlavelConsole)
            Assert.Equal(msProgram, oData.EvlavelExePath)
            Assert.Equal("SQLHOST\LAW", oData.EvlavelServer)
            Assert.Equal("AB", oData.GetSAMValue("site", "prefix"))
            Assert.Equal(String.Empty, oData.GetSAMValue("database", "database"))

            oData.SetSAMValue("database", "database", "Cases")
            oData.SetSAMValue("Site", "Prefix", "CD")
            oData.SetSAMValue("CASE", "DocumentNamingMethod", "T")
        End Using

        Dim aLines = File.ReadAllLines(Path.Combine(msProgram, "sam.ini"))
        Assert.Equal({"[Database]", "Server = SQLHOST\LAW", "; a comment", "database=Cases", "", "[Site]", "Prefix=CD", "[CASE]", "DocumentNamingMethod=T"}, aLines)
        Using oData As New KHData
            Assert.Equal("Cases", oData.EvlavelDatabase)
            Assert.Equal("T", oData.DocumentNamingMethod)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutAProgramFolderSamIniIsReadBesideTheProgram()
        Using oData As New KHData
            oData.SetConsoleValue("console", "ExePath", String.Empty)
            Assert.Equal(String.Empty, oData.EvlavelExePath)
            Assert.Equal(String.Empty, oData.EvlavelServer)
            oData.SetConsoleValue("console", "ExePath", Path.Combine(msRoot, "nowhere"))
            Assert.False(File.Exists(Path.Combine(msRoot, "nowhere", "sam.ini")))
            Assert.Equal(String.Empty, oData.EvlavelServer)
        End Using
    End Sub

    <Fact>
    Public Sub OtherIniFilesLieBesideSamIniOrBesideTheConsoleIni()
        WriteSAM("[database]")
        Using oData As New KHData
            oData.SetINIValue(KHData.INIFileLocations.KeySearch_ini, "keysearch", "DocumentSearch", "Enable", "1")
            Assert.Equal("1", oData.GetINIValue(KHData.INIFileLocations.SAM, "keysearch", "DocumentSearch", "Enable"))
            Assert.True(File.Exists(Path.Combine(msProgram, "keysearch.ini")))

            oData.SetINIValue(KHData.INIFileLocations.Alternate, "enotify", "EmailSettings", "Server", "mail.local")
            Assert.True(File.Exists(Path.Combine(msRoot, "config", "Evlavel", "enotify.ini")))
            Assert.Equal("mail.local", oData.GetINIValue(KHData.INIFileLocations.Alternate, "enotify", "EmailSettings", "Server"))
            Assert.Equal(String.Empty, oData.GetINIValue(KHData.INIFileLocations.SAM, "enotify", "EmailSettings", "Server"))
        End Using
    End Sub

    <Fact>
    Public Sub TheConnectionStringComesFromSamIni()
        WriteSAM("[database]", "server=SQLHOST\LAW", "database=Cases", "WindowsLogon=1")
        Dim sConnection = KHData.GetDataValue("key", KHData.ConnectionInfo.ConnectionString)
        Dim oBuilder As New Data.Common.DbConnectionStringBuilder With {.ConnectionString = sConnection}
        Assert.StartsWith("SQL", oBuilder("Provider").ToString)
        Assert.Equal("SQLHOST\LAW", oBuilder("Data Source"))
        Assert.Equal("Cases", oBuilder("Initial Catalog"))
        Assert.Equal("SSPI", oBuilder("Integrated Security"))
        Assert.Equal("SQL", KHData.GetDataValue("key", KHData.ConnectionInfo.DBType))

        WriteSAM("[database]", "server=tcp:firm.database.windows.net,1433", "database=Cases", "WindowsLogon=0")
        oBuilder.ConnectionString = KHData.GetDataValue("key", KHData.ConnectionInfo.ConnectionString)
        Assert.False(oBuilder.ContainsKey("Integrated Security"))
        Assert.Equal("AzureSQL", KHData.GetDataValue("key", KHData.ConnectionInfo.DBType))
    End Sub

    <Fact>
    Public Sub WithNoServerThereIsNoConnectionAndTheErrorSaysSo()
        Using oData As New KHData
            Assert.Null(oData.EvlavelConnection)
            Assert.Equal(1, oData.KHErrorCode)
            Assert.Contains("sam.ini", oData.KHError)
            Assert.Throws(Of InvalidOperationException)(Function() oData.FillDataTableWithoutTransaction("ky_CurrentYearPeriod"))
        End Using
    End Sub

    <Fact>
    Public Sub AServerThatCannotBeReachedLeavesTheConnectionClosedAndReportsWhy()
        WriteSAM("[database]", "server=127.0.0.1,1", "database=Cases", "WindowsLogon=1")
        Using oData As New KHData
            oData.ApplicationName("Tests")
            Dim oConnection = oData.EvlavelConnection
            Assert.False(oData.ConnectionIsOpen)
            Assert.Equal(2, oData.KHErrorCode)
            Assert.StartsWith("Cannot connect to 127.0.0.1,1: ", oData.KHError)
            Dim oError = Assert.Throws(Of InvalidOperationException)(Function() oData.ExecuteScalar("SELECT 1", True))
            Assert.Equal(oData.KHError, oError.Message)
        End Using
    End Sub

    ''' <summary>
    ''' ErrorLog.LogError (the reports module's error log) with no server in sam.ini: spInsertErrorLog
    ''' cannot run, so the error goes to a text file in the program folder. The file name joins the
    ''' folder with a backslash, a plain character under Mono, so it is looked for under the whole tree.
    ''' </summary>
    <Fact>
    Public Sub WithoutADatabaseErrorLogWritesTheErrorToATextFileInTheProgramFolder()
        WriteSAM("[database]", "database=Cases")
        Dim oError As Exception
        Try
            Throw New InvalidOperationException("The report file is missing.")
        Catch ex As Exception
            oError = ex
        End Try

        Call New ErrorLog().LogError(oError)

        Dim aFiles = Directory.GetFiles(msRoot, "*LOGUserID0Date*.txt", SearchOption.AllDirectories)
        Assert.Single(aFiles)
        Assert.StartsWith(msProgram, aFiles(0))
        Dim sText As String = File.ReadAllText(aFiles(0))
        Assert.StartsWith("This is the current Error Logged Time : ", sText)
        Assert.Contains("This is the current Error Message : " & Environment.NewLine & "--------------------------------------------" & Environment.NewLine & "The report file is missing.", sText)
        Assert.Contains(NameOf(WithoutADatabaseErrorLogWritesTheErrorToATextFileInTheProgramFolder), sText)
    End Sub

End Class
