' Ribbon buttons for the Office add-in, each forwarding its click to a matching method on the
' add-in instance reached through Globals.ThisAddIn, so the saving, searching and about behaviour
' lives in that class rather than here.
Imports Microsoft.Office.Tools.Ribbon


Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Tools


Public Class CaseRibbon

    ''' <summary>
    ''' Runs when the ribbon loads but does no setup.
    ''' </summary>
    Private Sub Ribbon1_Load(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnAbout_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnAbout.Click
        Globals.ThisAddIn.About()
    End Sub

    Private Sub btnSaveToCase_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnSaveToCase.Click
        Globals.ThisAddIn.SaveToCase()
    End Sub

    Private Sub btnFindInCase_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnFindInCase.Click
        Globals.ThisAddIn.FindInCase()
    End Sub
End Class
