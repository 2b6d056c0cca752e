Imports TelleVia
Imports Xunit

''' <summary>
''' The user-defined field codes of a diary e-mail (DiaryItem): UDFParser reads the codes out of the
''' template's text and fills the text with their values.
''' </summary>
Public Class UDFParserTests

    <Fact>
    Public Sub CodesAreReadOnceAndFilledWhereTheyHaveAValue()
        Dim sTemplate As String = "Dear [CL:NAME], re [MT:DESC] and [CL:NAME]; [REF] stays, as does [XX:NONE]."
        Dim oItems As New Dictionary(Of String, UDFParseItem)
        UDFParser.ReadString(sTemplate, oItems)

        ' Only bracketed text with a colon is a code, and each code is read once.
        Assert.Equal({"CL:NAME", "MT:DESC", "XX:NONE"}, oItems.Keys.ToArray())

        oItems("CL:NAME").sValue = "Mr [A:B] Smith"
        oItems("MT:DESC").sValue = "Sale"
        oItems.Remove("XX:NONE")

        ' Values are put in once: brackets inside a value are not read as codes again.
        Assert.Equal("Dear Mr [A:B] Smith, re Sale and Mr [A:B] Smith; [REF] stays, as does [XX:NONE].",
                     UDFParser.ParseString(sTemplate, New UDFParseSettings, oItems))
    End Sub

End Class
