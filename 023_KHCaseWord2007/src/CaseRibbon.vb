''' <summary>
''' Forwards each ribbon button click to the matching method on Globals.ThisAddIn and keeps no state
''' of its own. Only the save handler adds logic: it refreshes document fields after the save
''' reports success.
''' </summary>
Public Class CaseRibbon

    Private Sub Ribbon1_Load(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnSaveToCase_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnSaveToCase.Click
        Dim iSuccess As Integer = 0
        ' SaveToCase returns an integer status, and only 0 counts as success, so any other value
        ' skips the field refresh below.
        iSuccess = Globals.ThisAddIn.SaveToCase()

        If iSuccess = 0 Then
            ' Exceptions from the refresh are swallowed, so a failed refresh after a successful
            ' save shows nothing to the user.
            Try
                Globals.ThisAddIn.UpdateDocFields()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub btnAbout_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnAbout.Click
        Globals.ThisAddIn.About()
    End Sub

    Private Sub btnFindInCase_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnFindInCase.Click
        Globals.ThisAddIn.FindInCase()
    End Sub

    Private Sub btnInsertTrackRef_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnInsertTrackRef.Click
        Globals.ThisAddIn.InsertTrackRef()
    End Sub

    Private Sub btnInsertTrackRefAndVersion_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnInsertTrackRefAndVersion.Click
        Globals.ThisAddIn.InsertTrackRefAndVersion()
    End Sub

    Private Sub btnUpdateDocFields_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnUpdateDocFields.Click
        ' Unlike the save path, nothing catches errors here, so they leave the handler.
        Globals.ThisAddIn.UpdateDocFields()
    End Sub

    Private Sub btnDocInfo_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles btnDocInfo.Click
        Globals.ThisAddIn.ShowDocInfo()
    End Sub
End Class
