Imports System.Xml

''' <summary>
''' The codes of the documents being generated and their values (ParseItems, keyed by code). The
''' values come from the database in one request (XMLGetCaseFields: a &lt;search case handler&gt;
''' with a &lt;Field ID ACTIONID TRACKREFERENCE&gt; per code, answered by rows of RetrievalCode,
''' Prompt and VALUE); codes that the pipeline has already answered (popups, SYS functions) keep
''' their answers.
''' </summary>
Public Class UDFParsing

    Public Property ParseSettings As New UDFParseSettings
    Public Property ParseItems As New Dictionary(Of String, UDFParseItem)

    ''' <summary>
    ''' Calls fValue for each code between sOpen and sClose that holds ":", and puts its answer in the
    ''' place of the code and its delimiters; Nothing leaves the code as it is. The scan goes on after
    ''' the answer, so a value is never read again as a code. "Dear [cnt:name]," with the value "Ann"
    ''' gives "Dear Ann,".
    ''' </summary>
    Friend Shared Function ReplaceCodes(ByVal sText As String, ByVal sOpen As String, ByVal sClose As String, ByVal fValue As Func(Of String, String)) As String
        If String.IsNullOrEmpty(sText) Then Return sText
        Dim nStart As Integer = sText.IndexOf(sOpen)
        While nStart > -1
            Dim nEnd As Integer = sText.IndexOf(sClose, nStart + sOpen.Length)
            If nEnd = -1 Then Exit While
            Dim sCode As String = sText.Substring(nStart + sOpen.Length, nEnd - nStart - sOpen.Length)
            Dim nNext As Integer = nEnd + sClose.Length
            If sCode.IndexOf(":") > -1 Then
                Dim sValue As String = fValue(sCode)
                If sValue IsNot Nothing Then
                    sText = sText.Substring(0, nStart) & sValue & sText.Substring(nEnd + sClose.Length)
                    nNext = nStart + sValue.Length
                End If
            End If
            If nNext >= sText.Length Then Exit While
            nStart = sText.IndexOf(sOpen, nNext)
        End While
        Return sText
    End Function

    Friend Sub AddItem(ByVal sCode As String)
        If String.IsNullOrEmpty(sCode) OrElse ParseItems.ContainsKey(sCode) Then Exit Sub
        ParseItems.Add(sCode, New UDFParseItem With {.sField = sCode})
    End Sub

    ''' <summary>Adds the codes in brackets in a text, as a document holds them.</summary>
    Friend Sub ReadString(ByVal sText As String)
        ReplaceCodes(sText, "[", "]", Function(sCode As String)
                                          AddItem(sCode)
                                          Return Nothing
                                      End Function)
    End Sub

    ''' <summary>The text with each code in brackets that has an item replaced by its value.</summary>
    Friend Function UpdateString(ByVal sText As String) As String
        Return ReplaceCodes(sText, "[", "]", AddressOf ItemValue)
    End Function

    Private Function ItemValue(ByVal sCode As String) As String
        If Not ParseItems.ContainsKey(sCode) Then Return Nothing
        Return If(ParseItems(sCode).sValue, String.Empty)
    End Function

    ''' <summary>
    ''' Every field of the documents, their SubFields included; a field whose value is put together
    ''' from its SubFields is not asked for itself. The answers to the popups then fill their codes.
    ''' </summary>
    Public Sub BuildParseItemList(ByVal oList As List(Of DocumentToGenerate))
        For Each oDTG As DocumentToGenerate In oList
            If oDTG.Fields Is Nothing Then Continue For
            For Each oField As XmlElement In oDTG.Fields.SelectNodes("//Field")
                If oField.SelectSingleNode("SubFields/Field") Is Nothing Then AddItem(oField.GetAttribute("id"))
            Next
        Next
        If ParseSettings.SysPopups IsNot Nothing Then
            For Each oPopup As SysPopupEntry In ParseSettings.SysPopups
                If oPopup.sValue IsNot Nothing AndAlso ParseItems.ContainsKey(oPopup.sPopup) Then ParseItems(oPopup.sPopup).sValue = oPopup.sValue
            Next
        End If
    End Sub

    ''' <summary>The codes in braces or brackets in the run commands' programs and parameters.</summary>
    Public Sub BuildSysRunParseItemList()
        If ParseSettings.SysRuns Is Nothing Then Exit Sub
        For Each oRun As SysRunEntry In ParseSettings.SysRuns
            For Each sText As String In {oRun.Exe, oRun.Parameters}
                For Each sDelimiters As String In {"{}", "[]"}
                    ReplaceCodes(sText, sDelimiters(0), sDelimiters(1), Function(sCode As String)
                                                                            AddItem(sCode)
                                                                            Return Nothing
                                                                        End Function)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Asks the database for the items that have no value yet, then puts the values into the run
    ''' commands. False when the database could not be asked (the items keep no value).
    ''' </summary>
    Public Function ProcessItems(ByVal oOwner As Object) As Boolean
        Dim bAnswered As Boolean = True
        Dim oXml As New XmlDocument
        Dim oRoot As XmlElement = oXml.CreateElement("search")
        oXml.AppendChild(oRoot)
        oRoot.SetAttribute("case", ParseSettings.sCase)
        oRoot.SetAttribute("handler", ParseSettings.CurrentHandler)
        For Each oItem As UDFParseItem In ParseItems.Values
            If String.IsNullOrEmpty(oItem.sValue) Then
                Dim oField As XmlElement = oXml.CreateElement("Field")
                oRoot.AppendChild(oField)
                oField.SetAttribute("ID", oItem.sField)
                oField.SetAttribute("ACTIONID", ParseSettings.nActionID.ToString)
                oField.SetAttribute("TRACKREFERENCE", ParseSettings.nTrackReference.ToString)
            End If
        Next
        If oRoot.HasChildNodes Then
            Dim oDS As DataSet = DBCode.FillDataSetWithoutTransaction("XMLGetCaseFields", oXml.OuterXml)
            If oDS Is Nothing OrElse oDS.Tables.Count = 0 Then
                bAnswered = False
            Else
                Dim oTable As DataTable = oDS.Tables(0)
                If oTable.Columns.Contains("RetrievalCode") AndAlso oTable.Columns.Contains("VALUE") Then
                    For Each oRow As DataRow In oTable.Rows
                        Dim sCode As String = oRow("RetrievalCode").ToString
                        If ParseItems.ContainsKey(sCode) Then
                            ParseItems(sCode).sValue = oRow("VALUE").ToString
                            If oTable.Columns.Contains("Prompt") Then ParseItems(sCode).sPrompt = oRow("Prompt").ToString
                        End If
                    Next
                End If
                oDS.Dispose()
            End If
        End If
        If ParseSettings.SysRuns IsNot Nothing Then
            For Each oRun As SysRunEntry In ParseSettings.SysRuns
                oRun.Exe = ReplaceCodes(ReplaceCodes(oRun.Exe, "{", "}", AddressOf ItemValue), "[", "]", AddressOf ItemValue)
                oRun.Parameters = ReplaceCodes(ReplaceCodes(oRun.Parameters, "{", "}", AddressOf ItemValue), "[", "]", AddressOf ItemValue)
            Next
        End If
        Return bAnswered
    End Function

End Class
