Imports System.Xml
Imports TelleVia
Imports Xunit

''' <summary>The codes asked for, the values put into run commands and popups, and ParseCode.</summary>
Public Class ParsingTests

    <Fact>
    Public Sub FieldsMadeOfSubFieldsAreNotAskedForAndPopupsTakeTheirAnswers()
        Dim oDTG As New DocumentToGenerate
        oDTG.Fields.LoadXml("<Fields><Field id=""udf:colour""/><Field id=""sys:dpopup(Colour?,red,blue)""/>" &
            "<Field id=""can:x.buyer#@,"" action="",""><SubFields><Field id=""can:x.buyer#01""/></SubFields></Field></Fields>")
        Dim oParsing As New UDFParsing
        oParsing.ParseSettings.SysPopups = New List(Of SysPopupEntry) From {New SysPopupEntry With {.oDTG = oDTG, .sPopup = "sys:dpopup(Colour?,red,blue)", .sValue = "blue"}}
        oParsing.BuildParseItemList(New List(Of DocumentToGenerate) From {oDTG})
        Assert.Equal({"udf:colour", "sys:dpopup(Colour?,red,blue)", "can:x.buyer#01"}, oParsing.ParseItems.Keys.ToArray)
        Assert.Equal("blue", oParsing.ParseItems("sys:dpopup(Colour?,red,blue)").sValue)
    End Sub

    <Fact>
    Public Sub RunCommandsGetTheValuesOfTheirCodes()
        Dim oRun As New SysRunEntry With {.Exe = "C:\Apps\{sys:tool}.exe", .Parameters = "-case [mat:code] -x"}
        Dim oParsing As New UDFParsing
        oParsing.ParseSettings.SysRuns = New List(Of SysRunEntry) From {oRun}
        oParsing.BuildSysRunParseItemList()
        Assert.Equal({"sys:tool", "mat:code"}, oParsing.ParseItems.Keys.ToArray)
        oParsing.ParseItems("sys:tool").sValue = "stamp"
        oParsing.ParseItems("mat:code").sValue = "C100"
        Assert.True(oParsing.ProcessItems(Nothing))
        Assert.Equal("C:\Apps\stamp.exe", oRun.Exe)
        Assert.Equal("-case C100 -x", oRun.Parameters)
    End Sub

    <Fact>
    Public Sub APopupsQuestionAndOptionsComeFromItsCode()
        Dim oPopup As New SysPopupEntry With {.sPopup = "sys:dpopup(‘Which colour?’, ""red"" ,blue)"}
        Assert.Equal("Which colour?", oPopup.Prompt)
        Assert.Equal({"red", "blue"}, oPopup.Options)
        oPopup.sPopup = "sys:dpopup"
        Assert.Equal("sys:dpopup", oPopup.Prompt)
        Assert.Empty(oPopup.Options)
    End Sub

    <Fact>
    Public Sub ParseCodeGivesOneOutputPerCodeInOrderAndLeavesTextsWithoutCodes()
        Dim oOutputs As List(Of ParserOutput) = ParserOutput.ParseCode(New List(Of String) From {"Due at noon", "[no code]", ""}, "ADM", "", "", "")
        Assert.Equal({"Due at noon", "[no code]", ""}, oOutputs.Select(Function(o) o.Value).ToArray)
    End Sub

    <Fact>
    Public Sub ParseCodeGivesNothingWhenTheDatabaseCannotBeAsked()
        Assert.Null(ParserOutput.ParseCode("Dear [cnt:name]", "ADM", "C100", "", ""))
        Assert.Null(ParserOutput.ParseCode(New List(Of String) From {"mat:description", "Due 12:30"}, "ADM", "C100", "5", "7"))
    End Sub

End Class
