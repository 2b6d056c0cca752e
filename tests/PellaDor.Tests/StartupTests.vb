Imports System.IO
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon
Imports Xunit

''' <summary>The PowerPoint add-in's start-up, as the example host does the host's part.</summary>
Public Class StartupTests

    <Fact>
    Public Sub StartingPutsTheAddinFolderOnThePathAndLoadsTheCaseRibbon()
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        Try
            ' An entry of the process's own, e.g. from the user PATH, stays on it.
            Dim sOwn As String = Path.Combine(Path.GetTempPath, "own-tools")
            Environment.SetEnvironmentVariable("PATH", sPath & Path.PathSeparator & sOwn)
            Dim aRibbons() As IRibbonExtension = OfficeAddinHost.Host.Start(New PellaDor.ThisAddIn(New Factory, Nothing))

            Dim sFolder As String = Path.GetDirectoryName(New Uri(GetType(PellaDor.ThisAddIn).Assembly.CodeBase).LocalPath)
            Assert.Contains(sFolder, Environment.GetEnvironmentVariable("PATH"))
            Assert.Contains(sOwn, Environment.GetEnvironmentVariable("PATH"))
            Dim oRibbon As RibbonBase = Assert.Single(aRibbons)
            Dim oGroup As RibbonGroup = Assert.Single(Assert.Single(oRibbon.Tabs).Groups)
            Assert.Equal({"Save to Case", "Find in Case", "About this Addin"}, oGroup.Items.Select(Function(o) o.Label).ToArray)
        Finally
            Environment.SetEnvironmentVariable("PATH", sPath)
        End Try
    End Sub

End Class
