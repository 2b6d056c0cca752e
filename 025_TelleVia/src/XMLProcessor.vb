Imports System.Xml

''' <summary>
''' Reads or fills the codes in brackets of one XML part of a document: the text of a Word part
''' (w:t), of a workbook's shared strings (t), or the Value attributes of an SDLT form. Without
''' ParseItems, ProcessXMLFields adds each code to oDTG.Fields as &lt;Field id="code"/&gt;; with them,
''' it puts each code's value in its place. A code stands for the field whose substitutes (the code
''' before a document was copied per associate or contact) or id is the code; a field with SubFields
''' takes their values, joined as its action says ("," a list, "&amp;" a list ending in " &amp; ",
''' "r" one per line).
''' </summary>
Public Class XMLProcessor

    Private Shared ReadOnly msPrecedentProperties() As String = {"EvlavelSiteID", "EvlavelTrackReference", "EvlavelMatterReference", "EvlavelVersionNumber"}

    Public Property oDTG As DocumentToGenerate
    Public Property sPath As String
    Public Property ParseItems As Dictionary(Of String, UDFParseItem)

    Private moXml As XmlDocument
    Private mbChanged As Boolean

    Private Sub Load()
        If moXml IsNot Nothing Then Exit Sub
        moXml = New XmlDocument With {.PreserveWhitespace = True}
        moXml.Load(sPath)
    End Sub

    Public Sub ProcessXMLFields()
        Load()
        If moXml.DocumentElement.Name = "SDLTXML" Then
            For Each oAttr As XmlAttribute In moXml.SelectNodes("//@Value")
                oAttr.Value = Process(oAttr.Value)
            Next
        Else
            For Each oText As XmlElement In moXml.SelectNodes("//*[local-name()='t']")
                For Each oNode As XmlNode In oText.ChildNodes
                    If TypeOf oNode Is XmlText Then oNode.Value = Process(oNode.Value)
                Next
            Next
        End If
    End Sub

    Private Function Process(ByVal sText As String) As String
        Dim sResult As String = UDFParsing.ReplaceCodes(sText, "[", "]", Function(sCode As String)
                                                                              If ParseItems Is Nothing Then
                                                                                  AddField(sCode)
                                                                                  Return Nothing
                                                                              End If
                                                                              Return FieldValue(sCode)
                                                                          End Function)
        If sResult <> sText Then mbChanged = True
        Return sResult
    End Function

    Private Function Fields() As XmlElement
        If oDTG.Fields Is Nothing OrElse oDTG.Fields.DocumentElement Is Nothing Then
            oDTG.Fields = New XmlDocument
            oDTG.Fields.AppendChild(oDTG.Fields.CreateElement("Fields"))
        End If
        Return oDTG.Fields.DocumentElement
    End Function

    Private Sub AddField(ByVal sCode As String)
        For Each oField As XmlElement In Fields.SelectNodes("Field")
            If oField.GetAttribute("id") = sCode Then Exit Sub
        Next
        Dim oNew As XmlElement = oDTG.Fields.CreateElement("Field")
        oNew.SetAttribute("id", sCode)
        Fields.AppendChild(oNew)
    End Sub

    Private Function ItemValue(ByVal sId As String) As String
        If Not ParseItems.ContainsKey(sId) Then Return Nothing
        Return If(ParseItems(sId).sValue, String.Empty)
    End Function

    Private Function FieldValue(ByVal sCode As String) As String
        Dim oFound As XmlElement = Nothing
        For Each oField As XmlElement In Fields.SelectNodes("Field")
            If oField.GetAttribute("substitutes") = sCode Then
                oFound = oField
                Exit For
            ElseIf oFound Is Nothing AndAlso Not oField.HasAttribute("substitutes") AndAlso oField.GetAttribute("id") = sCode Then
                oFound = oField
            End If
        Next
        If oFound Is Nothing Then Return ItemValue(sCode)
        Dim oSubFields As XmlNodeList = oFound.SelectNodes("SubFields/Field")
        If oSubFields.Count = 0 Then Return ItemValue(oFound.GetAttribute("id"))
        Dim oValues As New List(Of String)
        For Each oSub As XmlElement In oSubFields
            Dim sValue As String = ItemValue(oSub.GetAttribute("id"))
            If Not String.IsNullOrEmpty(sValue) Then oValues.Add(sValue)
        Next
        Select Case oFound.GetAttribute("action").TrimEnd("?"c)
            Case "&"
                If oValues.Count < 2 Then Return String.Join("", oValues)
                Return String.Join(", ", oValues.Take(oValues.Count - 1)) & " & " & oValues.Last
            Case "r"
                Return String.Join(vbCrLf, oValues)
            Case Else
                Return String.Join(", ", oValues)
        End Select
    End Function

    ''' <summary>
    ''' Takes the precedent's own Evlavel properties (site, track reference, matter and version) out
    ''' of a document's custom properties, so that the new document does not pass for the precedent.
    ''' </summary>
    Public Sub RemovePrecedentProps()
        Load()
        For Each oProperty As XmlElement In moXml.SelectNodes("//*[local-name()='property']")
            If msPrecedentProperties.Contains(oProperty.GetAttribute("name")) Then
                oProperty.ParentNode.RemoveChild(oProperty)
                mbChanged = True
            End If
        Next
    End Sub

    ''' <summary>Writes the part back when something in it changed; True when it did.</summary>
    Public Function Save() As Boolean
        If Not mbChanged Then Return False
        moXml.Save(sPath)
        Return True
    End Function

End Class
