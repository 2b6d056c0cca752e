Imports System.IO
Imports KHCaseDocs
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' The rules of CaseDoc that hold without a database (this machine has no sam.ini server), with a
''' word processor (the Office stand-in) as the add-in hands it in.
''' </summary>
Public Class CaseDocTests

    Private Shared Function NewDocument(ByVal oApp As Word.Application) As Word.Document
        Return oApp.Documents.Add()
    End Function

    Private Shared Function Text(ByVal oDoc As Word.Document) As String
        Return oDoc.Range().Text
    End Function

    <Fact>
    Public Sub WithoutADatabaseCommandsAreRefusedTheReasonIsLoggedAndTheLabelIsCase()
        Dim sLog As String = Path.GetTempPath & "KHCaseWordLog.txt"
        Dim nBefore As Long = If(File.Exists(sLog), New FileInfo(sLog).Length, 0)

        Assert.False(CaseDoc.IsDBCompatible)
        Assert.Contains("cannot be reached", File.ReadAllText(sLog).Substring(CInt(nBefore)))
        Assert.Equal("Case", CaseDoc.CaseLabel)
    End Sub

    <Fact>
    Public Sub FindInCaseTellsNoApplicationNoDocumentAndADocumentNeverFiled()
        Dim oCaseDoc As New CaseDoc
        Assert.Equal(CaseDoc.FindInCaseReturnCodes.NoBookmarkSupport, oCaseDoc.FindInCase())

        oCaseDoc.moWordApp = New Word.Application
        Assert.Equal(CaseDoc.FindInCaseReturnCodes.iRetNoDocument, oCaseDoc.FindInCase())

        NewDocument(oCaseDoc.moWordApp)
        Assert.Equal(CaseDoc.FindInCaseReturnCodes.iRetNotFound, oCaseDoc.FindInCase())
        Assert.Equal(CaseDoc.FindInCaseReturnCodes.DocNotInCase, oCaseDoc.FindInCase())
    End Sub

    <Fact>
    Public Sub SaveFailsWithAReasonWhenNoDocumentIsOpenOrTheStoreCannotBeReached()
        Dim oCaseDoc As New CaseDoc With {.moWordApp = New Word.Application}
        Assert.NotEqual(0, oCaseDoc.SaveToCase())
        Assert.Equal("No document is open.", oCaseDoc.sKHDErrorString)

        ' A document in Case (it has a track reference) whose stored copy cannot be looked up is not saved.
        Dim sFile As String = Path.Combine(Path.GetTempPath, "cdt" & Guid.NewGuid.ToString("N") & ".docx")
        File.WriteAllText(sFile, "before")
        Try
            Dim oDoc As Word.Document = oCaseDoc.moWordApp.Documents.Open(sFile)
            oDoc.CustomDocumentProperties.Add("EvlavelTrackReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "42")
            File.WriteAllText(sFile, "stored")
            Assert.NotEqual(0, oCaseDoc.SaveAsVersion())
            Assert.NotEqual("", oCaseDoc.sKHDErrorString)
            Assert.Equal("stored", File.ReadAllText(sFile))
        Finally
            File.Delete(sFile)
        End Try
    End Sub

    <Fact>
    Public Sub TrackReferenceFieldsShowTheDocumentsPropertiesAndFollowThemOnUpdate()
        Dim oCaseDoc As New CaseDoc With {.moWordApp = New Word.Application}
        Dim oDoc As Word.Document = NewDocument(oCaseDoc.moWordApp)
        Dim oProperties As Object = oDoc.CustomDocumentProperties
        oProperties.Add("EvlavelTrackReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "1234")
        oProperties.Add("EvlavelVersionNumber", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "2")

        oCaseDoc.moWordApp.Selection.TypeText("Ref: ")
        oCaseDoc.DocumentVersionInfo(True)
        oCaseDoc.moWordApp.Selection.TypeText(" and ")
        oCaseDoc.DocumentVersionInfo(False)
        Assert.Equal("Ref: 1234/2 and 1234", Text(oDoc))

        oProperties.Item("EvlavelVersionNumber").Value = "3"
        oCaseDoc.UpdateDocFields()
        Assert.Equal("Ref: 1234/3 and 1234", Text(oDoc))
    End Sub

End Class
