''' <summary>
''' A code's value, worked out as a document's codes are: a code on its own (mat:description), or a
''' text whose codes stand in brackets ("Dear [cnt:name]"), which comes back with the codes replaced.
''' A text with no code comes back as it is. Prompt is what the database says of the code.
''' </summary>
Public Class ParserOutput

    Public Property Code As String
    Public Property Value As String
    Public Property Prompt As String

    ''' <summary>One code; Nothing when its value could not be asked for.</summary>
    Public Shared Function ParseCode(ByVal sCode As String, ByVal sHandler As String, ByVal sMatter As String, ByVal sActionID As String, ByVal sTrackReference As String) As ParserOutput
        Dim oOutputs As List(Of ParserOutput) = ParseCode(New List(Of String) From {sCode}, sHandler, sMatter, sActionID, sTrackReference)
        If oOutputs Is Nothing Then Return Nothing
        Return oOutputs(0)
    End Function

    ''' <summary>
    ''' One output per code, in the codes' order, all from one request; Nothing when the values could
    ''' not be asked for.
    ''' </summary>
    Public Shared Function ParseCode(ByVal oCodes As List(Of String), ByVal sHandler As String, ByVal sMatter As String, ByVal sActionID As String, ByVal sTrackReference As String) As List(Of ParserOutput)
        Dim oParsing As New UDFParsing
        oParsing.ParseSettings.CurrentHandler = sHandler
        oParsing.ParseSettings.sCase = sMatter
        oParsing.ParseSettings.nActionID = CInt(Val(sActionID))
        oParsing.ParseSettings.nTrackReference = CInt(Val(sTrackReference))
        For Each sCode As String In oCodes
            If String.IsNullOrEmpty(sCode) Then Continue For
            If sCode.IndexOf("[") > -1 Then
                oParsing.ReadString(sCode)
            ElseIf sCode.IndexOf(":") > -1 Then
                oParsing.AddItem(sCode)
            End If
        Next
        If oParsing.ParseItems.Count > 0 AndAlso Not oParsing.ProcessItems(Nothing) Then Return Nothing
        Dim oOutputs As New List(Of ParserOutput)
        For Each sCode As String In oCodes
            Dim oOutput As New ParserOutput With {.Code = sCode, .Value = sCode}
            If Not String.IsNullOrEmpty(sCode) Then
                If sCode.IndexOf("[") > -1 Then
                    oOutput.Value = oParsing.UpdateString(sCode)
                    Dim oPrompts As New List(Of String)
                    UDFParsing.ReplaceCodes(sCode, "[", "]", Function(sItem As String)
                                                                 If oParsing.ParseItems.ContainsKey(sItem) AndAlso Not String.IsNullOrEmpty(oParsing.ParseItems(sItem).sPrompt) Then oPrompts.Add(oParsing.ParseItems(sItem).sPrompt)
                                                                 Return Nothing
                                                             End Function)
                    oOutput.Prompt = String.Join(vbCrLf, oPrompts)
                ElseIf oParsing.ParseItems.ContainsKey(sCode) Then
                    oOutput.Value = oParsing.ParseItems(sCode).sValue
                    oOutput.Prompt = oParsing.ParseItems(sCode).sPrompt
                End If
            End If
            oOutputs.Add(oOutput)
        Next
        Return oOutputs
    End Function

End Class
