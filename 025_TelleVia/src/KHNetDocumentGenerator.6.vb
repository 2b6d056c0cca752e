Imports System.Xml
Imports EvlavelData
Imports KHSkins

Partial Public Class KHNetDocumentGenerator

    ''' <summary>
    ''' Scans each distinct document once and sorts its sys: ids into popups, run commands and plain
    ''' system fields. On return oSYSPopups is Nothing when the user cancelled a popup, so callers
    ''' must test for Nothing rather than for an empty list.
    ''' </summary>
    Private Shared Sub ProcessSYSFieldsForDocumentsToGenerate(ByVal sCaseCode As String,
                                                       ByVal nActionID As Integer,
                                                       ByVal sCurrentHandler As String,
                                                       ByVal oOwner As Windows.Window,
                                                       ByVal oList As List(Of DocumentToGenerate),
                                                       ByVal bIgnoreSysPopups As Boolean,
                                                       ByRef oSYSPopups As List(Of SysPopupEntry),
                                                       ByRef oSYSRuns As List(Of SysRunEntry))

        Dim oDocumentDictionary As New Dictionary(Of String, DocumentToGenerate)
        Dim oSYSFieldsDictionary As New Dictionary(Of String, String)
        oSYSPopups = New List(Of SysPopupEntry)
        oSYSRuns = New List(Of SysRunEntry)

        For Each oDocumentToGenerate In oList
            ' A document listed more than once is scanned only for its first entry, and its popups
            ' point to that entry.
            If oDocumentDictionary.ContainsKey(oDocumentToGenerate.Document) Then
                Continue For
            End If
            oDocumentDictionary.Add(oDocumentToGenerate.Document, oDocumentToGenerate)

            GetFieldNames(oDocumentToGenerate)

            ' Fields is read only after GetFieldNames has been called for this entry. Each Field
            ' is expected to carry an id attribute.
            For Each oNode As XmlNode In oDocumentToGenerate.Fields.SelectNodes("Fields/Field")
                Dim xIdAttrib As XmlAttribute = oNode.Attributes.GetNamedItem("id")
                ' "sys:dpopup" and "sys:run" also start with "sys:", so they must be tested before
                ' the general case. Any id containing "sys:runtime" falls through to the plain
                ' system fields.
                If xIdAttrib.Value.IndexOf("sys:dpopup") = 0 Then
                    Dim oSysPopup As New SysPopupEntry
                    oSysPopup.oDTG = oDocumentToGenerate
                    oSysPopup.sPopup = xIdAttrib.Value
                    oSYSPopups.Add(oSysPopup)
                ElseIf (xIdAttrib.Value.IndexOf("sys:run") = 0) And (xIdAttrib.Value.IndexOf("sys:runtime") = -1) Then
                    Dim oRunP As SysRunEntry = ProcessSysRun(xIdAttrib.Value)
                    If oRunP IsNot Nothing Then
                        oSYSRuns.Add(oRunP)
                    End If
                ElseIf xIdAttrib.Value.IndexOf("sys:") = 0 Then
                    ' One key per id across all documents, with an empty value. Popups, by
                    ' contrast, are listed per document.
                    If Not oSYSFieldsDictionary.ContainsKey(xIdAttrib.Value) Then oSYSFieldsDictionary.Add(xIdAttrib.Value, "")
                End If
            Next

        Next

        If Not ProcessSYSFields(oSYSFieldsDictionary, oOwner, oSYSPopups, sCaseCode, nActionID, sCurrentHandler, bIgnoreSysPopups) Then
            oSYSPopups = Nothing
        End If

    End Sub

    Private Shared Function ProcessSYSFields(oSYSFields As Dictionary(Of String, String),
                                             oOwner As Windows.Window,
                                             oSysPopups As List(Of SysPopupEntry),
                                             ByVal sCaseCode As String,
                                             ByVal nActionID As Integer,
                                             ByVal sCurrentHandler As String) As Boolean

        ' Popups are shown by default.
        Return ProcessSYSFields(oSYSFields, oOwner, oSysPopups, sCaseCode, nActionID, sCurrentHandler, False)

    End Function

    ''' <summary>
    ''' Popups are shown in list order as modal dialogs. The first cancel stops the rest and returns
    ''' False. With bIgnoreSysPopups set or an empty list the result is True.
    ''' </summary>
    Private Shared Function ProcessSYSFields(oSYSFields As Dictionary(Of String, String),
                                             oOwner As Windows.Window,
                                             oSysPopups As List(Of SysPopupEntry),
                                             ByVal sCaseCode As String,
                                             ByVal nActionID As Integer,
                                             ByVal sCurrentHandler As String,
                                             ByVal bIgnoreSysPopups As Boolean) As Boolean

        Dim bProceed As Boolean = True
        Dim oFieldsXML As New XmlDocument
        Dim oFieldsXMLE As XmlElement = oFieldsXML.CreateElement("SYSFields")
        oFieldsXML.AppendChild(oFieldsXMLE)

        Dim [oF] As XmlAttribute = oFieldsXML.CreateAttribute("case")
        [oF].Value = sCaseCode
        oFieldsXMLE.Attributes.SetNamedItem([oF])

        For Each KV As KeyValuePair(Of String, String) In oSYSFields

            Dim xFieldE As XmlElement
            Dim nColonPos As Integer = KV.Key.IndexOf(":")

            If nColonPos > -1 Then
                xFieldE = oFieldsXML.CreateElement("SYS")
                oFieldsXMLE.AppendChild(xFieldE)

                ' Only keys whose prefix is "SYS:" in any case get a name attribute, taken after
                ' the first colon, so "sys:abc" gives name "abc".
                If KV.Key.Substring(0, nColonPos + 1).ToUpper = "SYS:" Then
                    Dim sFieldName As String = KV.Key.Substring(nColonPos + 1)
                    [oF] = oFieldsXML.CreateAttribute("name")
                    [oF].Value = sFieldName
                    xFieldE.Attributes.SetNamedItem([oF])
                End If

            End If

        Next

        If Not bIgnoreSysPopups Then
            For Each Popup As SysPopupEntry In oSysPopups
                bProceed = PromptForPopups(sCaseCode, nActionID, sCurrentHandler, oOwner, Popup)
                If Not bProceed Then Exit For
            Next
        End If

        Return bProceed

    End Function

    Private Shared Function PromptForPopups(ByVal sCaseCode As String,
                                            ByVal nActionID As Integer,
                                            ByVal sCurrentHandler As String,
                                            oOwner As Windows.Window,
                                            TheSysPopup As SysPopupEntry) As Boolean

        Dim bReturn As Boolean = True
        Dim PromptForPopupsW As New SysPopupDialog(sCaseCode, nActionID, sCurrentHandler, TheSysPopup)
        PromptForPopupsW.Owner = oOwner
        PromptForPopupsW.ShowDialog()
        ' Only the dialog's Cancelled flag aborts; any other close counts as proceed.
        bReturn = Not PromptForPopupsW.Cancelled
        Return bReturn

    End Function

    Private Shared Function ProcessSysRun(sStatement As String) As SysRunEntry

        Dim toReturn As SysRunEntry
        Dim sExe As String
        Dim sParams As String
        Dim nRunMode As SysRunEntry.RunModes
        Dim sSysRun As String = sStatement

        ' Typographic single and double quotes become straight ones so the quote checks below
        ' recognise them. Statement still receives the text as passed in.
        sSysRun = sSysRun.Replace("‘", "'")
        sSysRun = sSysRun.Replace("’", "'")
        sSysRun = sSysRun.Replace(ChrW(&H201C), """")
        sSysRun = sSysRun.Replace(ChrW(&H201D), """")

        If String.IsNullOrEmpty(sSysRun) Then Return Nothing
        If sSysRun.IndexOf("(") < 0 Then Return Nothing
        If sSysRun.LastIndexOf(")") < 0 Then Return Nothing
        ' Keeps only the trimmed text between the first "(" and the last ")", so brackets inside
        ' the command survive. Example: sys:run("C:\x\y.exe" -a,1) leaves a 17-character text with
        ' its comma at 15, giving exe C:\x\y.exe, parameters -a and mode Wait.
        sSysRun = sSysRun.Substring(sSysRun.IndexOf("(") + 1, (sSysRun.LastIndexOf(")") - (sSysRun.IndexOf("(") + 1))).Trim
        If sSysRun.Length < 3 Then Return Nothing

        ' A comma within the last three characters of the inner text is read as the run-mode
        ' separator. Only "1" after it means Wait; anything else means NoWait, and the suffix is
        ' cut off either way. With no comma LastIndexOf gives -1, so the whole text is the
        ' command. Example: "notepad.exe,1" has length 13 and its comma at 11, which is not below
        ' 10, so the mode is Wait and the command becomes "notepad.exe".
        If sSysRun.LastIndexOf(",") < (sSysRun.Length - 3) Then
            nRunMode = SysRunEntry.RunModes.NoWait
        Else
            If sSysRun.Substring(sSysRun.LastIndexOf(",") + 1).Trim = "1" Then
                nRunMode = SysRunEntry.RunModes.Wait
            Else
                nRunMode = SysRunEntry.RunModes.NoWait
            End If
            sSysRun = sSysRun.Substring(0, sSysRun.LastIndexOf(",")).Trim
        End If
        If String.IsNullOrEmpty(sSysRun) Then Return Nothing
        If sSysRun.Length < 3 Then Return Nothing

        Dim bQuoted As Boolean = False
        ' A leading single quote is taken off before splitting and put back at the front of the
        ' parameters, so a closing quote at the end stays paired. 'notepad.exe file.txt' gives exe
        ' notepad.exe and parameters 'file.txt'.
        If sSysRun.Substring(0, 1) = "'" Then
            bQuoted = True
            sSysRun = sSysRun.Substring(1)
        End If

        If sSysRun.Substring(0, 1) = """" Then
            ' An unclosed double quote or an empty quoted name returns Nothing, and the caller
            ' then adds no run entry.
            If sSysRun.IndexOf("""", 1) < 0 Then Return Nothing
            sExe = sSysRun.Substring(1, sSysRun.IndexOf("""", 1) - 1)
            If bQuoted Then
                sParams = "'"
            Else
                sParams = ""
            End If
            sParams += sSysRun.Substring(sSysRun.IndexOf("""", 1) + 1).Trim
            If String.IsNullOrEmpty(sExe) Then Return Nothing
        Else
            If sSysRun.IndexOf(" ") < 0 Then
                If bQuoted Then
                    ' With a leading quote and no space, the last character is dropped as the
                    ' closing quote: 'calc.exe' gives calc.exe.
                    sExe = sSysRun.Trim.Substring(0, sSysRun.Trim.Length - 1)
                Else
                    sExe = sSysRun
                End If
                sParams = String.Empty
            Else
                sExe = sSysRun.Substring(0, sSysRun.IndexOf(" "))
                If bQuoted Then
                    sParams = "'"
                Else
                    sParams = ""
                End If
                sParams += sSysRun.Substring(sSysRun.IndexOf(" ") + 1).Trim
            End If
        End If

        toReturn = New SysRunEntry
        With toReturn
            .RunMode = nRunMode
            .Statement = sStatement
            .Exe = sExe
            .Parameters = sParams
        End With

        Return toReturn

    End Function

    Private Shared Sub ProcessUDFsForDocumentsToGenerate(ByVal oList As List(Of DocumentToGenerate), ByVal nActionID As Integer, ByVal sCaseCode As String, ByVal bIterative As Boolean)

        Dim oDocumentDictionary As New Dictionary(Of String, DocumentToGenerate)
        Dim oUDFDictionary As New Dictionary(Of String, String)
        Dim oAUDDictionary As New Dictionary(Of String, String)

        For Each oDocumentToGenerate In oList

            Dim bFirst As Boolean = False
            If Not oDocumentDictionary.ContainsKey(oDocumentToGenerate.Document) Then
                bFirst = True
                oDocumentDictionary.Add(oDocumentToGenerate.Document, oDocumentToGenerate)
            End If

            ' The first pass loads field names for every entry, repeats included. The iterative
            ' pass reuses Fields as already pruned and scans every entry, not only the first per
            ' document.
            If Not bIterative Then
                GetFieldNames(oDocumentToGenerate)
            End If

            If bFirst Or bIterative Then

                Dim oFieldsE As XmlElement = oDocumentToGenerate.Fields.SelectSingleNode("Fields")
                If oFieldsE Is Nothing Then Continue For

                Dim oFieldL As XmlNodeList = oFieldsE.SelectNodes("Field")
                If oFieldL Is Nothing Then Continue For

                Dim nFieldCount As Integer = oFieldL.Count
                Dim nCount As Integer = 0
                While nCount < nFieldCount
                    ' The list is selected again on every pass so that the index matches the
                    ' current children after earlier removals.
                    Dim oFieldE As XmlElement = oFieldsE.SelectNodes("Field").Item(nCount)

                    Dim xIdAttrib As XmlAttribute = Nothing
                    ' In the non-iterative pass a field carrying a "substitutes" attribute ends up
                    ' with no attribute here and is removed below; only the iterative pass reads
                    ' its id. Fields without "substitutes" always use their id.
                    xIdAttrib = oFieldE.Attributes.GetNamedItem("substitutes")
                    If xIdAttrib Is Nothing Then
                        xIdAttrib = oFieldE.Attributes.GetNamedItem("id")
                    ElseIf bIterative Then
                        'at this stage we do want the IDs
                        xIdAttrib = oFieldE.Attributes.GetNamedItem("id")
                    Else
                        'but only want substitute in the parsing
                        xIdAttrib = Nothing
                    End If

                    ' A field is dropped when it has no usable attribute, an empty value or a
                    ' value without a colon. Every kept field therefore has a prefixed id.
                    If xIdAttrib Is Nothing Then
                        'This will remove Incorrectly installed (Revised) forms
                        oFieldsE.RemoveChild(oFieldE)
                        ' Removing a field shifts the following ones down one index, so only
                        ' nFieldCount drops here. nCount advances only past kept fields.
                        nFieldCount -= 1
                    ElseIf String.IsNullOrEmpty(xIdAttrib.Value) Then
                        oFieldsE.RemoveChild(oFieldE)
                        nFieldCount -= 1
                    ElseIf xIdAttrib.Value.IndexOf(":") < 0 Then
                        oFieldsE.RemoveChild(oFieldE)
                        nFieldCount -= 1
                    Else
                        ' The branches are exclusive and tried in this order, so an id holding
                        ' both a udf and an aud or aus reference yields only the udf entry.
                        If xIdAttrib.Value.IndexOf("udf:") = 0 Then
                            'In case we have any stray usf fields in pre-18 forms
                            'We haven't now but leaving in for safety
                            If Not oUDFDictionary.ContainsKey(xIdAttrib.Value) Then oUDFDictionary.Add(xIdAttrib.Value, "")
                        ElseIf xIdAttrib.Value.IndexOf("udf:", 1, System.StringComparison.CurrentCultureIgnoreCase) > 0 Then
                            ' Example: "if(udf:'Name',x)" is lowered, cut from "udf:" to
                            ' "udf:'name',x)", cut at ")" and then at "," to "udf:'name'", and
                            ' stripped of quotes to "udf:name".
                            Dim sPossibleUDFField As String = xIdAttrib.Value.ToLower
                            sPossibleUDFField = sPossibleUDFField.Substring(sPossibleUDFField.IndexOf("udf:"))
                            If sPossibleUDFField.IndexOf(")") > -1 Then
                                sPossibleUDFField = sPossibleUDFField.Substring(0, sPossibleUDFField.IndexOf(")"))
                            End If
                            If sPossibleUDFField.IndexOf(",") > -1 Then
                                sPossibleUDFField = sPossibleUDFField.Substring(0, sPossibleUDFField.IndexOf(","))
                            End If
                            sPossibleUDFField = sPossibleUDFField.Replace("‘", "")
                            sPossibleUDFField = sPossibleUDFField.Replace("’", "")
                            sPossibleUDFField = sPossibleUDFField.Replace("‛", "")
                            sPossibleUDFField = sPossibleUDFField.Replace(ChrW(&H201C), "")
                            sPossibleUDFField = sPossibleUDFField.Replace("'", "")
                            sPossibleUDFField = sPossibleUDFField.Replace("""", "")

                            If Not oUDFDictionary.ContainsKey(sPossibleUDFField) Then oUDFDictionary.Add(sPossibleUDFField, "")

                        ElseIf xIdAttrib.Value.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            'Allow for more than 1 udf()
                            Dim sPossibleUDFField As String = xIdAttrib.Value

                            ' The +5 skips "udf(" and the one character after it, taken as the
                            ' opening quote. The -1 at ")" drops the closing quote, so
                            ' "udf('abc')" gives "udf:abc". Each pass continues after the last
                            ' "udf(" found, so every occurrence is collected; a missing ")" ends
                            ' the scan.
                            Do While sPossibleUDFField.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) > -1
                                'The Do loop is breaking the line into the next udf(IF( case!!!

                                sPossibleUDFField = sPossibleUDFField.Substring(sPossibleUDFField.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) + 5)
                                If sPossibleUDFField.IndexOf(")") < 0 Then
                                    'there is a problem in this string, can we use it
                                    Exit Do

                                Else
                                    'Get this far then extract it
                                    Dim sUDFfunction As String = "udf:" & sPossibleUDFField.Substring(0, sPossibleUDFField.IndexOf(")") - 1)

                                    If Not oUDFDictionary.ContainsKey(sUDFfunction.ToLower) Then
                                        oUDFDictionary.Add(sUDFfunction.ToLower, "")
                                    End If
                                End If
                            Loop
                        ElseIf xIdAttrib.Value.IndexOf("aud:",
                                                           0,
                                                           StringComparison.CurrentCultureIgnoreCase) > -1 Or
                            xIdAttrib.Value.IndexOf("aus:",
                                                    0,
                                                    StringComparison.CurrentCultureIgnoreCase) > -1 Then

                            Dim sPossibleAUDField As String = xIdAttrib.Value.ToLower
                            Dim sAudField As String = String.Empty

                            Dim AUSLoc As Integer = -1
                            Dim AUDLoc As Integer = -1
                            Dim AudFieldTerminator As Integer = -1

                            ' The id is already lowered, so both prefixes match in lowercase. The
                            ' earlier of the two is taken on each pass.
                            AUSLoc = sPossibleAUDField.IndexOf("aus:")
                            AUDLoc = sPossibleAUDField.IndexOf("aud:")

                            While AUDLoc > -1 Or AUSLoc > -1
                                If AUDLoc < 0 Then
                                    sPossibleAUDField = sPossibleAUDField.Substring(AUSLoc)
                                ElseIf AUSLoc < 0 Then
                                    sPossibleAUDField = sPossibleAUDField.Substring(AUDLoc)
                                ElseIf AUDLoc < AUSLoc Then
                                    sPossibleAUDField = sPossibleAUDField.Substring(AUDLoc)
                                Else
                                    sPossibleAUDField = sPossibleAUDField.Substring(AUSLoc)
                                End If

                                ' The search for the end of a field starts at the first "#" in the
                                ' remaining text, or at 0 when there is none. It stops at the
                                ' first of , space ) + - * / \ @. The remainder always begins with
                                ' "aud:" or "aus:", so the terminator is at least 4, each pass
                                ' consumes text and the loop ends.
                                AudFieldTerminator = sPossibleAUDField.IndexOf("#")
                                If AudFieldTerminator = -1 Then
                                    'Allow GEN files that do not contain a #00 in them
                                    ' Something like (AUS:MDCASEPRPAYMNT.CASE.02 + AUD: MDCASEPRPAYMNT.TASK.32 + AUD:MD_CASEDEBTOR.TASK.42)
                                    AudFieldTerminator = 0
                                End If
                                Dim sTerminatorChar As String
                                'A more minimal version of KHSSFieldsToSample.vb function GetNextOperandPartLoop()
                                While AudFieldTerminator < sPossibleAUDField.Length
                                    sTerminatorChar = sPossibleAUDField.Substring(AudFieldTerminator, 1)
                                    Select Case sTerminatorChar
                                        Case ","
                                            GoTo FoundAUD
                                        Case " "
                                            GoTo FoundAUD
                                        Case ")"
                                            GoTo FoundAUD
                                        Case "+"
                                            GoTo FoundAUD
                                        Case "-"
                                            GoTo FoundAUD
                                        Case "*"
                                            GoTo FoundAUD
                                        Case "/"
                                            GoTo FoundAUD
                                        Case "\"
                                            GoTo FoundAUD
                                        Case "@"
                                            GoTo FoundAUD
                                    End Select
                                    AudFieldTerminator += 1
                                End While
FoundAUD:
                                ' Example: "aud:mdcase.task.32#01)" stops at the ")" at 21, giving
                                ' "aud:mdcase.task.32#01". "aud:x.y)" stops at 7, giving
                                ' "aud:x.y", which becomes "aud:x.y#00". With no terminator the
                                ' rest is taken and the remainder emptied.
                                sAudField = sPossibleAUDField.Substring(0, AudFieldTerminator)
                                If sAudField.Length > 0 AndAlso sAudField.IndexOf("#") < 0 Then
                                    'So that #00 is tagged on if necessary
                                    sAudField &= "#00"
                                End If
                                If AudFieldTerminator < sPossibleAUDField.Length Then
                                    sPossibleAUDField = sPossibleAUDField.Substring(AudFieldTerminator)
                                Else
                                    sPossibleAUDField = String.Empty
                                End If
                                sAudField = sAudField.Replace("‘", "")
                                sAudField = sAudField.Replace("’", "")
                                sAudField = sAudField.Replace("‛", "")
                                sAudField = sAudField.Replace(ChrW(&H201C), "")
                                sAudField = sAudField.Replace("'", "")
                                sAudField = sAudField.Replace("""", "")

                                If Not oAUDDictionary.ContainsKey(sAudField) Then
                                    oAUDDictionary.Add(sAudField, "")
                                End If

                                AUSLoc = sPossibleAUDField.IndexOf("aus:")
                                AUDLoc = sPossibleAUDField.IndexOf("aud:")
                            End While
                        End If
                        nCount += 1
                    End If
                End While

            End If

        Next

        'Only run this on the very first Action/WP and
        'not iteratively, there shouldn't be any asked for UDFs
        'after the first one...
        If Not bIterative Then
            ProcessUDFs(oUDFDictionary, nActionID, sCaseCode)
        End If
        ' AUD prompts run in both passes.
        ProcessAUDs(oAUDDictionary, nActionID, sCaseCode)

    End Sub

    Private Shared Sub ProcessUDFs(oUDFs As Dictionary(Of String, String), nActionID As Integer, sCaseCode As String)

        Dim oFieldsXML As New XmlDocument
        Dim oFieldsXMLE As XmlElement = oFieldsXML.CreateElement("UDFS")
        oFieldsXML.AppendChild(oFieldsXMLE)

        Dim [oF] As XmlAttribute = oFieldsXML.CreateAttribute("case")
        [oF].Value = sCaseCode
        oFieldsXMLE.Attributes.SetNamedItem([oF])

        For Each KV As KeyValuePair(Of String, String) In oUDFs

            Dim xFieldE As XmlElement
            Dim nColonPos As Integer = KV.Key.IndexOf(":")

            If nColonPos > -1 Then
                xFieldE = oFieldsXML.CreateElement("UDF")
                oFieldsXMLE.AppendChild(xFieldE)

                If KV.Key.Substring(0, nColonPos + 1).ToUpper = "UDF:" Then
                    Dim sFieldName As String = KV.Key.Substring(nColonPos + 1)
                    [oF] = oFieldsXML.CreateAttribute("name")
                    [oF].Value = sFieldName
                    xFieldE.Attributes.SetNamedItem([oF])
                End If

            End If

        Next

        ' One UDF element per key plus the case code is sent; the database decides which fields
        ' are missing or must be prompted for.
        PromptForMissingUDFs(oFieldsXML)

    End Sub

    Private Shared Sub ProcessAUDs(oAUDs As Dictionary(Of String, String), nActionID As Integer, sCaseCode As String)


        Dim oFieldsXML As New XmlDocument
        Dim oFieldsXMLE As XmlElement = oFieldsXML.CreateElement("AUDS")
        oFieldsXML.AppendChild(oFieldsXMLE)

        Dim [oF] As XmlAttribute = oFieldsXML.CreateAttribute("case")
        [oF].Value = sCaseCode
        oFieldsXMLE.Attributes.SetNamedItem([oF])

        For Each KV As KeyValuePair(Of String, String) In oAUDs

            Dim xFieldE As XmlElement
            Dim nColonPos As Integer = KV.Key.IndexOf(":")
            If nColonPos > -1 Then
                xFieldE = oFieldsXML.CreateElement("AUD")
                oFieldsXMLE.AppendChild(xFieldE)

                Select Case KV.Key.Substring(0, nColonPos + 1).ToUpper
                    Case "AUD:", "AUS:"

                        Dim sFieldName As String = String.Empty
                        Dim sTypeName As String = String.Empty
                        Dim nFieldNumber As String = String.Empty
                        sFieldName = KV.Key.Substring(nColonPos + 1)

                        ' Splits at the first "." only, so the type keeps any later dots.
                        ' "aud:mdcase.task.32#01" gives name "mdcase", type "task.32" and number
                        ' "01". Without a "." the type stays empty.
                        If sFieldName.IndexOf(".") > -1 Then
                            sTypeName = sFieldName.Substring(sFieldName.IndexOf(".") + 1)
                            sFieldName = sFieldName.Substring(0, sFieldName.IndexOf("."))
                        End If
                        If sTypeName.IndexOf("#") > -1 Then
                            nFieldNumber = sTypeName.Substring(sTypeName.IndexOf("#") + 1)
                            sTypeName = sTypeName.Substring(0, sTypeName.IndexOf("#"))
                        Else
                            ' Keys built by ProcessUDFsForDocumentsToGenerate always contain "#",
                            ' so this default applies only to keys from elsewhere.
                            nFieldNumber = "01"
                        End If
                        ' Only the first two characters are kept, so "#123" becomes "12".
                        If nFieldNumber.Length > 2 Then
                            nFieldNumber = nFieldNumber.Substring(0, 2)
                        End If

                        Dim num As Integer
                        ' An empty or non-integer number leaves this element out of the request.
                        ' The attribute writes below then only touch the detached element.
                        If Not Integer.TryParse(nFieldNumber, num) Then
                            oFieldsXMLE.RemoveChild(xFieldE)
                        End If

                        [oF] = oFieldsXML.CreateAttribute("name")
                        [oF].Value = sFieldName
                        xFieldE.Attributes.SetNamedItem([oF])

                        [oF] = oFieldsXML.CreateAttribute("type")
                        [oF].Value = sTypeName
                        xFieldE.Attributes.SetNamedItem([oF])

                        [oF] = oFieldsXML.CreateAttribute("number")
                        [oF].Value = nFieldNumber
                        xFieldE.Attributes.SetNamedItem([oF])
                End Select
            End If

        Next

        ' Elements removed above for a bad number are not part of this request.
        PromptForMissingAUDs(oFieldsXML)

    End Sub

    Private Shared Sub InsertUDFsForDocumentsToGenerate(oList As List(Of DocumentToGenerate), ByVal oParser As UDFParsing)

        Dim oDocumentDictionary As New Dictionary(Of String, DocumentToGenerate)
        Dim oUDFDictionary As New Dictionary(Of String, String)

        ' Only documents with IncludeDocument set are counted, so the total matches the number of
        ' ChangeGenProgress steps.
        RaiseEvent ShowGenProgress()

        Dim nTotalCount As Integer = 0
        Dim nCount As Integer = 0
        For Each orec As DocumentToGenerate In oList
            If orec.IncludeDocument Then nTotalCount += 1
        Next

        For Each orec As DocumentToGenerate In oList
            If orec.IncludeDocument Then
                nCount += 1
                RaiseEvent ChangeGenProgress(nCount, nTotalCount)
                orec.TempGenLocation = CreateATempFolder(False)
                ' TempGenFile is built from the sanitized Name and the extension of TempFile. The
                ' copy is made before InsertFieldNames runs on the record.
                orec.TempGenFile = System.IO.Path.Combine(orec.TempGenLocation, MakeFilePathEvenSafer(orec.Name) & System.IO.Path.GetExtension(orec.TempFile))
                KHNetworkSecurity.NetworkSecurity.FileCopy(orec.TempFile, orec.TempGenFile)
                InsertFieldNames(orec, oParser)
            End If
        Next

        RaiseEvent CloseGenProgress()

    End Sub

    Private Shared Sub ProcessSYSFunctions(oOwner As Windows.Window, oParser As UDFParsing)

        ' Only "sys:" items still without a value go to the DoSysFunction handler, which returns
        ' the value through sValue. With no handler the value stays empty.
        For Each sKey As String In oParser.ParseItems.Keys
            If sKey.IndexOf("sys:") = 0 Then
                Dim sValue As String = String.Empty
                With oParser.ParseItems(sKey)
                    If String.IsNullOrEmpty(.sValue) Then
                        RaiseEvent DoSysFunction(oOwner, sKey, sValue)
                        .sValue = sValue
                    End If
                End With
            End If
        Next

    End Sub

    Public Shared Sub PromptForMissingUDFs(oXML As System.Xml.XmlDocument)

        Dim oDS As DataSet = Nothing

        Try

            ' Any database failure is swallowed and leaves oDS Nothing, which is handled as
            ' nothing to prompt for.
            oDS = DBCode.FillDataSet("GetMissingOrMustPromptUDFs",
                                         {oXML.OuterXml})
        Catch ex As Exception
            'return empty over an error
        End Try

        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            ' Cancel is the default button. Choosing it sets HardCancelC and raises no prompts.
            If RepeatAfterListChange AndAlso MsgBox("The document(s) you are generating require you to" & vbCrLf &
                          "select individuals or items from a list." & vbCrLf & vbCrLf &
                          "The program prompted you to enter such data." & vbCrLf & vbCrLf &
                          "The Generation cannot complete until all the required" & vbCrLf &
                          "information has been entered.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information Or MsgBoxStyle.DefaultButton2, "Please select required items") = MsgBoxResult.Cancel Then
                HardCancelC = True
            Else
                For Each orec As DataRow In oDS.Tables(0).Rows
                    ' One event per returned row. FIELDNAME must not be null, since CStr fails on
                    ' DBNull.
                    RaiseEvent PromptForMissingUDF(CStr(orec("FIELDNAME")))
                Next
            End If
        End If

        Try
            If oDS IsNot Nothing Then
                oDS.Dispose()
            End If
        Catch
        End Try
        Try
            oDS = Nothing
        Catch
        End Try

    End Sub

    Public Shared Sub PromptForMissingAUDs(oXML As System.Xml.XmlDocument)

        Dim oDS As DataSet = Nothing

        Try

            oDS = DBCode.FillDataSet("GetMissingOrMustPromptAUDs",
                                         {oXML.OuterXml})
        Catch ex As Exception
            'return empty over an error
        End Try

        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            If RepeatAfterListChange AndAlso MsgBox("The document(s) you are generating require you to" & vbCrLf &
                          "select individuals or items from a list." & vbCrLf & vbCrLf &
                          "The program prompted you to enter such data." & vbCrLf & vbCrLf &
                          "The Generation cannot complete until all the required" & vbCrLf &
                          "information has been entered.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Information Or MsgBoxStyle.DefaultButton2, "Please select required items") = MsgBoxResult.Cancel Then
                HardCancelC = True
            Else
                For Each orec As DataRow In oDS.Tables(0).Rows
                    ' FIELDTYPE must also be non-null, and FIELDNUMBER must convert to an integer.
                    RaiseEvent PromptForMissingAUD(CStr(orec("FIELDNAME")), CStr(orec("FIELDTYPE")), CInt(orec("FIELDNUMBER")))
                Next
            End If
        End If

        Try
            If oDS IsNot Nothing Then
                oDS.Dispose()
            End If
        Catch
        End Try
        Try
            oDS = Nothing
        Catch
        End Try

    End Sub

#Region "Case Associates"

    ''' <summary>
    ''' The handler returns the chosen associate through the ByRef arguments; with no handler they
    ''' keep the caller's values.
    ''' </summary>
    Friend Shared Sub RaiseMaintainCaseAssociates(oOwner As Windows.Window, sAssociateType As String, nForceNewConnum As Integer, ByRef NewAssociateCode As String, ByRef NewAssociateType As String)
        RaiseEvent MaintainCaseAssociates(oOwner, sAssociateType, nForceNewConnum, NewAssociateCode, NewAssociateType)
    End Sub

    Friend Shared Sub RaiseEditCaseAssociate(oOwner As Windows.Window, sNameCode As String, sAssociateType As String, nSeq As Integer)
        RaiseEvent EditCaseAssociate(oOwner, sNameCode, sAssociateType, nSeq)
    End Sub

#End Region

#Region "System Contacts"

    Friend Shared Sub RaiseEditClientContact(oOwner As Windows.Window,
                                          ContactCode As String,
                                          OtherContactDetailsInitials As String,
                                          OtherContactDetailsFullName As String,
                                          OtherContactDetailsHomePhone As String,
                                          OtherContactDetailsFWorkPhone As String,
                                          OtherContactDetailsMobile As String,
                                          OtherContactDetailsFirstName As String,
                                          OtherContactDetailsSurname As String,
                                          OtherContactDetailsSalutation As String,
                                          OtherContactDetailsPPSNumber As String,
                                          OtherContactDetailsTitle As String,
                                          OtherContactDetailsAddress As String,
                                          OtherContactDetailsEamilAddress As String,
                                          OtherContactDetailsDOB As String,
                                          OtherContactDetailsMarriageDate As String,
                                          OtherContactDetailsOccupation As String,
                                          OtherContactDetailsDateofDeath As String,
                                          OtherContactDetailsMaritalStatus As String,
                                          OtherContactDetailsFaxNumber As String,
                                          OtherContactDetailsPostalCode As String,
                                          OtherContactDetailsCounty As String,
                                          OtherContactDetailsClientNumber As String)

        RaiseEvent EditClientContact(oOwner,
                                    ContactCode,
                                    OtherContactDetailsInitials,
                                    OtherContactDetailsFullName,
                                    OtherContactDetailsHomePhone,
                                    OtherContactDetailsFWorkPhone,
                                    OtherContactDetailsMobile,
                                    OtherContactDetailsFirstName,
                                    OtherContactDetailsSurname,
                                    OtherContactDetailsSalutation,
                                    OtherContactDetailsPPSNumber,
                                    OtherContactDetailsTitle,
                                    OtherContactDetailsAddress,
                                    OtherContactDetailsEamilAddress,
                                    OtherContactDetailsDOB,
                                    OtherContactDetailsMarriageDate,
                                    OtherContactDetailsOccupation,
                                    OtherContactDetailsDateofDeath,
                                    OtherContactDetailsMaritalStatus,
                                    OtherContactDetailsFaxNumber,
                                    OtherContactDetailsPostalCode,
                                    OtherContactDetailsCounty,
                                    OtherContactDetailsClientNumber
                                    )

    End Sub

    Friend Shared Sub RaiseMaintainClientContacts(oOwner As Windows.Window)
        RaiseEvent MaintainClientContacts(oOwner)
    End Sub

#End Region

End Class
