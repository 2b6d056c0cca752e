Imports System.IO
Imports EvlavelData
Imports Xunit

''' <summary>
''' ErrorLog.LogError (the reports module's error log) with no database to write to: sam.ini names
''' no server, so spInsertErrorLog cannot run and the error goes to a text file in the program
''' folder that the console ini names. The file name joins the folder with a backslash, which is a
''' plain character under Mono, so the file is looked for under the whole temporary tree.
''' </summary>
Public Class ErrorLogTests
    Implements IDisposable

    Private ReadOnly msRoot As String = Path.Combine(Path.GetTempPath, "elog" & Guid.NewGuid.ToString("N"))
    Private ReadOnly msProgram As String = Path.Combine(msRoot, "program")
    Private ReadOnly msOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

    Public Sub New()
        Directory.CreateDirectory(msProgram)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(msRoot, "config"))
        Using oData As New KHData
            oData.SetConsoleValue("console", "ExePath", msProgram)
        End Using
        File.WriteAllLines(Path.Combine(msProgram, "sam.ini"), {"[database]", "database=Cases"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", msOldConfig)
        Directory.Delete(msRoot, True)
    End Sub

    <Fact>
    Public Sub WithoutADatabaseTheErrorIsWrittenToATextFileInTheProgramFolder()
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
        Assert.Contains("This is the current TargetSite Error Log : ", sText)
        Assert.Contains(NameOf(WithoutADatabaseTheErrorIsWrittenToATextFileInTheProgramFolder), sText)
    End Sub
End Class
