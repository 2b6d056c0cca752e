Imports System.IO
Imports System.Xml
Imports TelleVia
Imports Xunit

''' <summary>
''' The codes of a document's XML parts, as the generator reads and fills them in a .docx
''' (word/document.xml), an .xlsx (xl/sharedStrings.xml), a form (.sdlt) and the custom properties.
''' </summary>
Public Class XMLProcessorTests
    Implements IDisposable

    Private Const W As String = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
    Private ReadOnly msFolder As String = Path.Combine(Path.GetTempPath, "TelleViaTests" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(msFolder, True)
    End Sub

    Private Function Part(ByVal sName As String, ByVal sXml As String) As String
        Dim sPath As String = Path.Combine(msFolder, sName)
        File.WriteAllText(sPath, sXml)
        Return sPath
    End Function

    Private Shared Function WordPart(ParamArray sTexts() As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><w:document xmlns:w=""" & W & """><w:body>" &
            String.Concat(sTexts.Select(Function(s) "<w:p><w:r><w:t xml:space=""preserve"">" & s & "</w:t></w:r></w:p>")) &
            "<w:p><w:r><w:instrText> DOCPROPERTY [doc:prop] </w:instrText></w:r></w:p></w:body></w:document>"
    End Function

    Private Shared Function FieldIds(ByVal oDTG As DocumentToGenerate) As String()
        Return oDTG.Fields.SelectNodes("Fields/Field").Cast(Of XmlElement).Select(Function(o) o.GetAttribute("id")).ToArray
    End Function

    Private Shared Function Texts(ByVal sPath As String) As String()
        Dim oXml As New XmlDocument
        oXml.Load(sPath)
        Return oXml.SelectNodes("//*[local-name()='t']").Cast(Of XmlElement).Select(Function(o) o.InnerText).ToArray
    End Function

    <Fact>
    Public Sub ReadingAWordPartListsEachCodeOnceAndNothingElse()
        Dim oDTG As New DocumentToGenerate
        Dim sPath As String = Part("document.xml", WordPart("Dear [cnt:name], re [mat:description]", "[cnt:name] [no code] at 12:30"))
        Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sPath}
        oProcessor.ProcessXMLFields()
        Assert.Equal({"cnt:name", "mat:description"}, FieldIds(oDTG))
        Assert.False(oProcessor.Save)
    End Sub

    <Fact>
    Public Sub ReadingAFormListsTheCodesOfItsValues()
        Dim oDTG As New DocumentToGenerate
        Dim sPath As String = Part("SDLT.sdlt", "<SDLTXML><SDLT><Buyer isText=""False"" Value=""[can:x.buyer#01]""/><Note isText=""True"" Value=""paid in full""/></SDLT></SDLTXML>")
        Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sPath}
        oProcessor.ProcessXMLFields()
        Assert.Equal({"can:x.buyer#01"}, FieldIds(oDTG))
    End Sub

    <Fact>
    Public Sub FillingAWordPartPutsEachFieldsValueInPlaceOfItsCode()
        Dim oDTG As New DocumentToGenerate
        oDTG.Fields.LoadXml("<Fields>" &
            "<Field id=""cnt:name""/>" &
            "<Field id=""can:x.vendor#02"" substitutes=""can:x.vendor#??""/>" &
            "<Field id=""can:x.buyer#@&amp;"" action=""&amp;""><SubFields><Field id=""can:x.buyer#01""/><Field id=""can:x.buyer#02""/><Field id=""can:x.buyer#03""/></SubFields></Field>" &
            "</Fields>")
        Dim oItems As New Dictionary(Of String, UDFParseItem)
        For Each oPair In {({"cnt:name", "Ann [cnt:name]"}), ({"can:x.vendor#02", "Bob"}), ({"can:x.vendor#??", "wrong"}),
                           ({"can:x.buyer#01", "Cy"}), ({"can:x.buyer#02", "Di"}), ({"can:x.buyer#03", "Ed"})}
            oItems.Add(oPair(0), New UDFParseItem With {.sField = oPair(0), .sValue = oPair(1)})
        Next
        Dim sPath As String = Part("document.xml", WordPart("Dear [cnt:name],", "Sold by [can:x.vendor#??] to [can:x.buyer#@&amp;]", "[zz:unknown]"))
        Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sPath, .ParseItems = oItems}
        oProcessor.ProcessXMLFields()
        Assert.True(oProcessor.Save)
        Assert.Equal({"Dear Ann [cnt:name],", "Sold by Bob to Cy, Di & Ed", "[zz:unknown]"}, Texts(sPath))
    End Sub

    <Fact>
    Public Sub FillingAWorkbooksSharedStringsCoversPlainAndRichText()
        Dim oDTG As New DocumentToGenerate
        oDTG.Fields.LoadXml("<Fields><Field id=""mat:ref""/><Field id=""mat:fee""/></Fields>")
        Dim oItems As New Dictionary(Of String, UDFParseItem) From {
            {"mat:ref", New UDFParseItem With {.sField = "mat:ref", .sValue = "C100/1"}},
            {"mat:fee", New UDFParseItem With {.sField = "mat:fee"}}}
        Dim sPath As String = Part("sharedStrings.xml", "<sst xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><si><t>[mat:ref]</t></si><si><r><t>Fee: [mat:fee]</t></r></si></sst>")
        Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sPath, .ParseItems = oItems}
        oProcessor.ProcessXMLFields()
        oProcessor.Save()
        Assert.Equal({"C100/1", "Fee: "}, Texts(sPath))
    End Sub

    <Fact>
    Public Sub ThePrecedentsOwnPropertiesAreTakenOutOfTheCustomProperties()
        Dim sPath As String = Part("custom.xml", "<Properties xmlns=""http://schemas.openxmlformats.org/officeDocument/2006/custom-properties"">" &
            "<property pid=""2"" name=""EvlavelTrackReference""/><property pid=""3"" name=""Client""/><property pid=""4"" name=""EvlavelVersionNumber""/></Properties>")
        Dim oProcessor As New XMLProcessor With {.oDTG = New DocumentToGenerate, .sPath = sPath}
        oProcessor.RemovePrecedentProps()
        Assert.True(oProcessor.Save)
        Assert.Equal("Client", File.ReadAllText(sPath).Split({"name="""}, StringSplitOptions.None)(1).Split(""""c)(0))
        Assert.Equal(1, File.ReadAllText(sPath).Split({"<property"}, StringSplitOptions.None).Length - 1)
    End Sub

End Class
