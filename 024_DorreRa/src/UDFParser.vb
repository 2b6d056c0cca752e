' Replaces bracketed field codes such as [CASE:NAME] in plain text, HTML and Word documents with
' case values returned by the database. Each pass has three phases that share one dictionary keyed
' by the code text: a read phase (ReadString, ReadWordXMLDoc, ReadOyez) collects each distinct
' code that contains a colon, ProcessItems sends them all in one XML request and fills sPrompt and
' sValue on the matching items, and an update phase (UpdateString, UpdateHTML, UpdateWordXMLDoc)
' writes the values back in place of the codes. The phases must run in that order, because the
' update phase only substitutes codes already present in the dictionary. Word files are converted
' to .docx through Word automation, unzipped into a cached folder beside the source, copied to a
' dated temp work area, rewritten there and zipped to the target path.
Imports Ionic.Zip
Imports KHNetworkSecurity

''' <summary>
''' All members are Shared and the class keeps no fields, so every piece of state moves between
''' methods through the dictionary and settings passed as arguments.
''' </summary>
Public Class UDFParser
    ''' <summary>
    ''' Runs ParseString on three sample files (HTML, MHT and plain text) and writes a processed
    ''' copy of each. Passing Nothing for the items makes ParseString collect and resolve the codes
    ''' of each file separately.
    ''' </summary>
    Public Shared Sub Test()
        Dim oSettings As TelleVia.UDFParseSettings

        oSettings = New TelleVia.UDFParseSettings
        ' ProcessItems sends this value as the case attribute of the search request.
        oSettings.sCase = "LAV002/0001"

        Dim sHTML As String
        sHTML = NetworkSecurity.FileReadAllText("C:\Users\TestUser\Desktop\Samples\hello world.html")
        sHTML = ParseString(sHTML, oSettings, Nothing)
        NetworkSecurity.FileWriteAllText("C:\Users\TestUser\Desktop\Samples\hello world processed.html", sHTML)

        sHTML = NetworkSecurity.FileReadAllText("C:\Users\TestUser\Desktop\Samples\hello world.mht")
        sHTML = ParseString(sHTML, oSettings, Nothing)
        NetworkSecurity.FileWriteAllText("C:\Users\TestUser\Desktop\Samples\hello world processed.mht", sHTML)

        sHTML = NetworkSecurity.FileReadAllText("C:\Users\TestUser\Desktop\Samples\hello world.txt")
        sHTML = ParseString(sHTML, oSettings, Nothing)
        NetworkSecurity.FileWriteAllText("C:\Users\TestUser\Desktop\Samples\hello world processed.txt", sHTML)

    End Sub
    ''' <summary>
    ''' Keeps only today's subfolder under the KHFWUDFZip temp folder and removes every other
    ''' subfolder, so work areas left by ParseWord on earlier days are cleared. Any exception is
    ''' swallowed, so a failure leaves the folders partly cleaned without telling the caller.
    ''' </summary>
    Public Shared Sub ClearTemp()
        Dim sTodayTemp As String
        Dim sExtractPath As String
        Dim sSubTempDir As String

        sExtractPath = System.IO.Path.GetTempPath
        ' Adds a trailing backslash only when it is missing, so "KHFWUDFZip" becomes its own
        ' folder and is not appended to the last folder name.
        If sExtractPath.LastIndexOf("\") <> sExtractPath.Length - 1 Then
            sExtractPath &= "\"
        End If
        sExtractPath &= "KHFWUDFZip"
        ' Folder names use the yyyyMMdd stamp, the same one ParseWord uses for its daily work
        ' folder.
        sTodayTemp = Date.Now.ToString("yyyyMMdd")

        Try
            If Not NetworkSecurity.DirectoryExists(sExtractPath) Then
                NetworkSecurity.DirectoryCreate(sExtractPath)
            End If
            If NetworkSecurity.DirectoryGetDirectories(sExtractPath).Length > 0 Then
                For Each sSubTempDir In NetworkSecurity.DirectoryGetDirectories(sExtractPath)
                    ' Compares the last path segment with today's stamp; any subfolder whose name
                    ' differs, whatever it is, is deleted.
                    If sSubTempDir.Substring(sSubTempDir.LastIndexOf("\") + 1) <> sTodayTemp Then
                        ' The inner Try lets one folder that cannot be deleted be skipped while
                        ' the loop goes on with the rest.
                        Try
                            If NetworkSecurity.DirectoryExists(sSubTempDir) Then
                                NetworkSecurity.DirectoryDelete(sSubTempDir, True)
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If

            ' Today's folder is recreated here so it exists after the cleanup.
            If Not NetworkSecurity.DirectoryExists(sExtractPath & "\" & sTodayTemp) Then
                NetworkSecurity.DirectoryCreate(sExtractPath & "\" & sTodayTemp)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills the codes in a Word file and writes the result to sWordTarget. It always returns an
    ''' empty string, so the rewritten file is the only output. The work area is
    ''' TEMP\KHFWUDFZip\&lt;yyyyMMdd&gt;\&lt;HHmmss&gt;. The extracted package under
    ''' ROOT_&lt;name&gt; beside the source is reused until the source file is newer than that
    ''' folder.
    ''' </summary>
    Public Shared Function ParseWord(ByVal sWordFileDoc As String,
                                 ByVal sWordTarget As String,
                                 ByVal oUDFParseSettings As TelleVia.UDFParseSettings) As String
        Dim WordApp As Microsoft.Office.Interop.Word.Application
        Dim WordDoc As Microsoft.Office.Interop.Word.Document
        Dim sExtractPath As String
        Dim bCheckGrammarAsYouType As Boolean
        Dim bCheckGrammarWithSpelling As Boolean
        Dim bContextualSpeller As Boolean
        Dim bCheckSpellingAsYouType As Boolean
        Dim sTodayTemp As String

        Dim sWordFile As String
        Dim sWordPath As String
        Dim sFolderName As String
        Dim sFolderPath As String
        Dim nSlashIndex As Integer
        Dim nDotIndex As Integer


        ' Shared by every read and update call below, so a code found in a header is also replaced
        ' in the body and in the footers.
        Dim _parseItems As New Generic.Dictionary(Of String, TelleVia.UDFParseItem)

        sExtractPath = System.IO.Path.GetTempPath
        If sExtractPath.LastIndexOf("\") <> sExtractPath.Length - 1 Then
            sExtractPath &= "\"
        End If
        sExtractPath &= "KHFWUDFZip"
        sTodayTemp = Date.Now.ToString("yyyyMMdd")

        If Not NetworkSecurity.DirectoryExists(sExtractPath) Then
            NetworkSecurity.DirectoryCreate(sExtractPath)
        End If
        sExtractPath &= "\" & sTodayTemp

        ' Today's folder is removed and recreated on every call, so work areas from earlier calls
        ' on the same day are discarded.
        If NetworkSecurity.DirectoryExists(sExtractPath) Then
            NetworkSecurity.DirectoryDelete(sExtractPath, True)
        End If
        If Not NetworkSecurity.DirectoryExists(sExtractPath) Then
            NetworkSecurity.DirectoryCreate(sExtractPath)
        End If

        ' A per-call subfolder named by the time of day with seconds keeps the converted .docx,
        ' the work copy and the output zip together.
        sExtractPath &= "\" & Date.Now.ToString("HHmmss")
        If Not NetworkSecurity.DirectoryExists(sExtractPath) Then
            NetworkSecurity.DirectoryCreate(sExtractPath)
        End If

        ' Splits the path at the last backslash. For "C:\docs\Letter.doc" this gives sWordFile
        ' "Letter.doc", sWordPath "C:\docs", sFolderName "ROOT_Letter" and sFolderPath
        ' "C:\docs\ROOT_Letter".
        nSlashIndex = sWordFileDoc.LastIndexOf("\")
        If nSlashIndex < 0 Then
            sWordFile = sWordFileDoc
            sWordPath = ""
        Else
            sWordFile = sWordFileDoc.Substring(nSlashIndex + 1)
            sWordPath = sWordFileDoc.Substring(0, nSlashIndex)
        End If
        ' Only the text after the last dot is dropped, so "a.b.doc" gives "ROOT_a.b", and a name
        ' without a dot such as "Letter" gives "ROOT_Letter".
        nDotIndex = sWordFile.LastIndexOf(".")
        If nDotIndex < 0 Then
            sFolderName = "ROOT_" & sWordFile
        Else
            sFolderName = "ROOT_" & sWordFile.Substring(0, nDotIndex)
        End If
        ' With no directory part the cache folder is a relative path and resolves against the
        ' current working directory.
        If Not String.IsNullOrEmpty(sWordPath) Then
            sFolderPath = sWordPath & "\"
        Else
            sFolderPath = ""
        End If
        sFolderPath &= sFolderName

        'If the doc has been modified after the folder has been extracted, reextract
        If (NetworkSecurity.DirectoryExists(sFolderPath)) _
            AndAlso NetworkSecurity.DirectoryGetLastWriteTimeUtc(sFolderPath) < NetworkSecurity.FileGetLastWriteTimeUtc(sWordFileDoc) Then

            ' The cached folder is treated as stale when its last write time is older than the
            ' document's, and it is rebuilt below.
            NetworkSecurity.DirectoryDelete(sFolderPath, True)
        End If

        ' Word is started only when no valid cached folder exists; otherwise the cached package is
        ' reused as it is.
        If Not NetworkSecurity.DirectoryExists(sFolderPath) Then
            'BISOGNA ESTRARRE
            ' Create a new instance of Word.
            WordApp = New Microsoft.Office.Interop.Word.Application
            Dim bOptionsChanged As Boolean = False
            Try
                ' Open the document
                Dim docs As Microsoft.Office.Interop.Word.Documents
                docs = WordApp.Documents

                ' Opening through Word lets any format Word can read, not only .docx, be converted
                ' to the default package format by the SaveAs below.
                Dim openedDoc As Microsoft.Office.Interop.Word.Document = docs.Open(sWordFileDoc)
                WordDoc = openedDoc

                'reset ignore all during spell check
                WordApp.ResetIgnoreAll()


                'document is running spell and grammar while typing which annoys the user
                'also it won't let the user to save if they have any red or blue lines under the text
                WordDoc.SpellingChecked = False
                ' Marks the document as not yet checked so Word does not treat it as already
                ' spell- and grammar-checked.
                WordDoc.GrammarChecked = False

                ' Each application option is read before it is switched off, so the Finally block
                ' can put back the user's own settings.
                bCheckGrammarAsYouType = WordApp.Options.CheckGrammarAsYouType
                WordApp.Options.CheckGrammarAsYouType = False
                bCheckGrammarWithSpelling = WordApp.Options.CheckGrammarWithSpelling
                WordApp.Options.CheckGrammarWithSpelling = False
                bContextualSpeller = WordApp.Options.ContextualSpeller
                WordApp.Options.ContextualSpeller = False
                bCheckSpellingAsYouType = WordApp.Options.CheckSpellingAsYouType
                WordApp.Options.CheckSpellingAsYouType = False
                ' Set only after all four originals are stored, so Finally never writes back
                ' values that were never read.
                bOptionsChanged = True

                ' Save the document
                WordDoc.SaveAs(sExtractPath & "\" & sFolderName & ".docx", Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocumentDefault)


                ' Quit Word.
                WordDoc.Close(False)
                ' Releasing the COM reference before Quit lets the Word process exit instead of
                ' staying alive through a pending reference.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(WordDoc)
                WordDoc = Nothing
            Finally
                ' This runs even when Open or SaveAs throws, so the options and the Word instance
                ' are handled on both paths.
                If bOptionsChanged Then
                    WordApp.Options.CheckSpellingAsYouType = bCheckSpellingAsYouType
                    WordApp.Options.ContextualSpeller = bContextualSpeller
                    WordApp.Options.CheckGrammarWithSpelling = bCheckGrammarWithSpelling
                    WordApp.Options.CheckGrammarAsYouType = bCheckGrammarAsYouType
                End If

                WordApp.Quit(False)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(WordApp)
            End Try

            ' A .docx is a zip package, so extracting it gives the folder of XML parts
            ' (word\document.xml and the rest) that the read and update phases work on.
            NetworkSecurity.DirectoryCreate(sFolderPath)

            ' Read in a File.
            Using zip As ZipFile = ZipFile.Read(sExtractPath & "\" & sFolderName & ".docx")
                ' Extract the files in the zip.
                zip.ExtractAll(sFolderPath)
            End Using

            ' The intermediate .docx is no longer needed once its parts are in the cache folder.
            NetworkSecurity.DeleteFileHard(sExtractPath & "\" & sFolderName & ".docx")
        End If


        'TO EXTRACT THE UDFs from sWORD
        'READ FROM FOLDER
        'UPDATE IN FOLDER
        'PACK IN ZIP AREA
        'SAVE AS TARGET PATH 
        If NetworkSecurity.DirectoryExists(sFolderPath) Then
            ' Edits go to a copy inside the work area, so the cached folder keeps the unfilled
            ' codes for later calls with different case data.
            CopyDirectory(sFolderPath, sExtractPath & "\" & sFolderName)

            ' The read phase covers the body, the headers and footers numbered from 1 until the
            ' first missing number, then the footnotes, endnotes, comments and extended comments.
            ' Missing parts are skipped inside ReadWordXMLDoc.
            ReadWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\document.xml", _parseItems)
            Dim nHead As Integer
            nHead = 1
            ' For example, with header1.xml and header3.xml but no header2.xml, only header1.xml
            ' is read.
            While NetworkSecurity.FileExists(sExtractPath & "\" & sFolderName & "\word\header" & nHead.ToString & ".xml")
                ReadWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\header" & nHead.ToString & ".xml", _parseItems)
                nHead += 1
            End While
            Dim nFoot As Integer
            nFoot = 1
            While NetworkSecurity.FileExists(sExtractPath & "\" & sFolderName & "\word\footer" & nFoot.ToString & ".xml")
                ReadWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\footer" & nFoot.ToString & ".xml", _parseItems)
                nFoot += 1
            End While
            ReadWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\footnotes.xml", _parseItems)
            ReadWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\endnotes.xml", _parseItems)
            ReadWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\comments.xml", _parseItems)
            ReadWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\commentsExtended.xml", _parseItems)

            ' Resolves all codes collected from every part in one database request.
            ProcessItems(_parseItems, oUDFParseSettings)

            ' The update phase walks the same list of parts, so each code read earlier is replaced
            ' wherever it appears.
            UpdateWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\document.xml", _parseItems)
            nHead = 1
            While NetworkSecurity.FileExists(sExtractPath & "\" & sFolderName & "\word\header" & nHead.ToString & ".xml")
                UpdateWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\header" & nHead.ToString & ".xml", _parseItems)
                nHead += 1
            End While
            nFoot = 1
            While NetworkSecurity.FileExists(sExtractPath & "\" & sFolderName & "\word\footer" & nFoot.ToString & ".xml")
                UpdateWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\footer" & nFoot.ToString & ".xml", _parseItems)
                nFoot += 1
            End While
            UpdateWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\footnotes.xml", _parseItems)
            UpdateWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\endnotes.xml", _parseItems)
            UpdateWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\comments.xml", _parseItems)
            UpdateWordXMLDoc(sExtractPath & "\" & sFolderName & "\word\commentsExtended.xml", _parseItems)

            ' Zips the whole work copy as the new document package.
            Using zipArchive As New ZipFile(sExtractPath & "\" & sFolderName & ".zip")
                zipArchive.AddDirectory(sExtractPath & "\" & sFolderName)
                zipArchive.Save()
            End Using
            ' The zip is copied over the target with overwrite set, so the target holds a Word
            ' package whatever extension it has.
            NetworkSecurity.FileCopy(sExtractPath & "\" & sFolderName & ".zip", sWordTarget, True)
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Loads one document part, joins codes that Word split across runs, adds every code found in
    ''' its text nodes to the dictionary, and saves the part. Saving keeps the joined runs, so
    ''' UpdateWordXMLDoc later sees each code as whole text. A missing part leaves both the file and
    ''' the dictionary unchanged.
    ''' </summary>
    Private Shared Sub ReadWordXMLDoc(ByVal sDocName As String, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem))
        If NetworkSecurity.FileExists(sDocName) Then
            Dim oXMLDoc As New Xml.XmlDocument
            oXMLDoc.Load(sDocName)
            Dim xmlnsmngr As New Xml.XmlNamespaceManager(oXMLDoc.NameTable)
            xmlnsmngr.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
            ' Only text elements that contain "[" can start a code that was split across runs.
            For Each xElem As Xml.XmlElement In oXMLDoc.SelectNodes(".//w:t[contains(text(), ""["")]", xmlnsmngr)
                If xElem.ChildNodes.Count = 1 Then
                    Dim oTxtThis As Xml.XmlText = Nothing
                    Dim oTxtNext As Xml.XmlText = Nothing
                    Dim oTxtLast As Xml.XmlText = Nothing
                    oTxtThis = TryCast(xElem.ChildNodes.Item(0), Xml.XmlText)
                    If Not oTxtThis Is Nothing Then
                        Dim sCheck As String = oTxtThis.Value
                        ' The text is taken as an open code when its last "[" comes after its last
                        ' ":" or its last "]", for example "see [CASE". The next sibling of its
                        ' run must be a w:r holding exactly one w:t with one child.
                        If ((sCheck.LastIndexOf(":") < sCheck.LastIndexOf("[")) _
                            Or (sCheck.LastIndexOf("]") < sCheck.LastIndexOf("["))) _
                            AndAlso (Not xElem.ParentNode Is Nothing) _
                            AndAlso (Not xElem.ParentNode.NextSibling Is Nothing) _
                            AndAlso (xElem.ParentNode.NextSibling.Name = "w:r") _
                            AndAlso (xElem.ParentNode.NextSibling.SelectNodes("w:t", xmlnsmngr).Count = 1) _
                            AndAlso (xElem.ParentNode.NextSibling.SelectNodes("w:t", xmlnsmngr).Item(0).ChildNodes.Count = 1) Then

                            oTxtNext = TryCast(xElem.ParentNode.NextSibling.SelectNodes("w:t", xmlnsmngr).Item(0).ChildNodes.Item(0), Xml.XmlText)
                        End If
                    End If

                    ' The third piece must likewise sit in the run right after the run of the
                    ' middle piece, with one w:t holding one child.
                    If Not oTxtNext Is Nothing _
                        AndAlso (Not oTxtNext.ParentNode Is Nothing) _
                        AndAlso (Not oTxtNext.ParentNode.ParentNode Is Nothing) _
                        AndAlso (Not oTxtNext.ParentNode.ParentNode.NextSibling Is Nothing) _
                        AndAlso (oTxtNext.ParentNode.ParentNode.NextSibling.Name = "w:r") _
                        AndAlso (oTxtNext.ParentNode.ParentNode.NextSibling.SelectNodes("w:t", xmlnsmngr).Count = 1) _
                        AndAlso (oTxtNext.ParentNode.ParentNode.NextSibling.SelectNodes("w:t", xmlnsmngr).Item(0).ChildNodes.Count = 1) Then

                        oTxtLast = TryCast(oTxtNext.ParentNode.ParentNode.NextSibling.SelectNodes("w:t", xmlnsmngr).Item(0).ChildNodes.Item(0), Xml.XmlText)
                    End If
                    If Not oTxtLast Is Nothing Then
                        ' Joins the three pieces. "[CASE" + ":" + "REF]" gives "[CASE:REF]"; the
                        ' last ":" comes after the last "[" and the last "]" after that ":", so
                        ' the split is accepted. Only splits over exactly three runs are joined
                        ' here.
                        Dim sCheck As String = oTxtThis.Value & oTxtNext.Value & oTxtLast.Value
                        If (sCheck.LastIndexOf(":") > sCheck.LastIndexOf("[")) _
                            AndAlso (sCheck.LastIndexOf("]") > sCheck.LastIndexOf(":")) Then

                            ' The first and third runs are removed and the middle run keeps the
                            ' joined text, so the code takes on the formatting of the middle run.
                            oTxtThis.ParentNode.ParentNode.ParentNode.RemoveChild(oTxtThis.ParentNode.ParentNode)
                            oTxtLast.ParentNode.ParentNode.ParentNode.RemoveChild(oTxtLast.ParentNode.ParentNode)
                            oTxtNext.Value = sCheck
                        End If
                    End If

                End If
            Next
            ' Second pass over every text element, including those just joined, to collect the
            ' codes.
            For Each xElem As Xml.XmlElement In oXMLDoc.SelectNodes(".//w:t", xmlnsmngr)
                For Each xTxtE As Xml.XmlNode In xElem.ChildNodes
                    ReadXMLTextNode(xTxtE, oParseItems)
                Next
            Next
            oXMLDoc.Save(sDocName)
        End If
    End Sub
    ''' <summary>
    ''' Nodes other than XmlText are skipped, so only real text content is scanned for codes.
    ''' </summary>
    Private Shared Sub ReadXMLTextNode(ByVal oTxtE As Xml.XmlNode, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem))
        Dim oTxtNode As Xml.XmlText = TryCast(oTxtE, Xml.XmlText)
        If Not oTxtNode Is Nothing Then
            ReadString(oTxtNode.Value, oParseItems)
        End If
    End Sub
    ''' <summary>
    ''' Scans left to right for "[" and the next "]" and takes the text between them as a code. Only
    ''' codes with a colon are added, and a code already present is kept as it is. For "Dear
    ''' [C:NAME], ref [X]" it adds "C:NAME" and skips "X". A "[" with no "]" after it ends the scan.
    ''' Keys use the default case-sensitive comparer.
    ''' </summary>
    Public Shared Sub ReadString(ByVal sValue As String, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem))
        Dim nStartIndex As Integer = -1
        Dim nEndIndex As Integer = -1
        Dim sCode As String
        Dim oPI As TelleVia.UDFParseItem

        nStartIndex = sValue.IndexOf("[")
        While nStartIndex > -1
            nEndIndex = sValue.IndexOf("]", nStartIndex)
            If nEndIndex = -1 Then
                nStartIndex = -1
            Else
                sCode = sValue.Substring(nStartIndex + 1, nEndIndex - nStartIndex - 1)
                If Not oParseItems.ContainsKey(sCode) AndAlso sCode.IndexOf(":") > -1 Then
                    oPI = New TelleVia.UDFParseItem
                    oPI.sField = sCode
                    oParseItems.Add(sCode, oPI)
                End If
                ' The search starts again from the closing "]", so text inside one code is never
                ' read as the start of another.
                nStartIndex = sValue.IndexOf("[", nEndIndex)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Loads a template through the OyezGetTemplate procedure and, from its second table, links
    ''' each mapping row not marked as ignored to a parse item keyed by FilePrefix, FieldName and
    ''' SUFFIX. The Oyez entry holds the same UDFParseItem object as the dictionary, so values that
    ''' ProcessItems fills in later can be read through oOyezParseItems. It therefore has to run
    ''' before ProcessItems.
    ''' </summary>
    Public Shared Sub ReadOyez(ByVal sTemplatePath As String, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem), ByVal oOyezParseItems As Generic.List(Of TelleVia.UDFOyezParseItem))
        Dim dsReport As System.Data.DataSet = Nothing

        Try
            ' A database error is swallowed; dsReport stays Nothing and no items are added.
            dsReport = DBCode.FillDataSetWithoutTransactionStayConnected("OyezGetTemplate", sTemplatePath)
        Catch
        End Try

        If Not dsReport Is Nothing Then
            If Not dsReport.Tables Is Nothing Then
                'TEMPLATE INFO
                If dsReport.Tables.Count > 0 Then
                    If Not dsReport.Tables.Item(0).Rows Is Nothing AndAlso dsReport.Tables.Item(0).Rows.Count > 0 Then

                        If Not dsReport.Tables.Item(0).Columns Is Nothing Then
                            If dsReport.Tables.Item(0).Columns.Contains("FilePath") Then
                                If Not IsDBNull(dsReport.Tables.Item(0).Rows(0).Item("FilePath")) Then
                                    Dim sFilePath As String = dsReport.Tables.Item(0).Rows(0).Item("FilePath").ToString
                                End If
                            End If
                            If dsReport.Tables.Item(0).Columns.Contains("TemplateID") Then
                                If Not IsDBNull(dsReport.Tables.Item(0).Rows(0).Item("TemplateID")) Then
                                    Dim nTemplateID As Integer = CInt(dsReport.Tables.Item(0).Rows(0).Item("TemplateID"))
                                End If
                            End If
                            If dsReport.Tables.Item(0).Columns.Contains("Name") Then
                                If Not IsDBNull(dsReport.Tables.Item(0).Rows(0).Item("Name")) Then
                                    Dim sName As String = dsReport.Tables.Item(0).Rows(0).Item("Name").ToString
                                End If
                            End If
                        End If

                    End If
                End If


                'MAPPING INFO 
                If dsReport.Tables.Count > 1 Then
                    If Not dsReport.Tables.Item(1).Rows Is Nothing AndAlso dsReport.Tables.Item(1).Rows.Count > 0 Then
                        ' All six columns must be present; otherwise no mapping row is used.
                        If dsReport.Tables.Item(1).Columns.Contains("FilePrefix") _
                            And dsReport.Tables.Item(1).Columns.Contains("FieldName") _
                            And dsReport.Tables.Item(1).Columns.Contains("SUFFIX") _
                           And dsReport.Tables.Item(1).Columns.Contains("OyezFieldName") _
                           And dsReport.Tables.Item(1).Columns.Contains("OyezPageNumber") _
                            And dsReport.Tables.Item(1).Columns.Contains("Ignore") Then

                            Dim oMapping As System.Data.DataRow
                            For Each oMapping In dsReport.Tables.Item(1).Rows
                                ' Compared exactly and case-sensitively with "No"; any other text
                                ' skips the row.
                                If oMapping.Item("Ignore").ToString = "No" Then

                                    Dim oOyezParseItem As New TelleVia.UDFOyezParseItem
                                    oOyezParseItem.sOyezFieldName = oMapping.Item("OyezFieldName").ToString
                                    ' Defaults to page 0 when the database value is DBNull.
                                    oOyezParseItem.nOyezPageNumber = 0
                                    If Not IsDBNull(oMapping.Item("OyezPageNumber")) Then
                                        oOyezParseItem.nOyezPageNumber = CInt(oMapping.Item("OyezPageNumber"))
                                    End If

                                    ' Each part is trimmed before joining, so prefix "CASE:",
                                    ' field " NAME " and an empty suffix give the key "CASE:NAME".
                                    Dim sFieldName As String = oMapping.Item("FilePrefix").ToString.Trim & _
                                                               oMapping.Item("FieldName").ToString.Trim & _
                                                               oMapping.Item("SUFFIX").ToString.Trim

                                    ' Keys without a colon are dropped, in line with ReadString
                                    ' and UpdateString, which never read or replace such codes.
                                    If sFieldName.IndexOf(":") > -1 Then
                                        ' An existing item is reused rather than replaced, so text
                                        ' codes and Oyez fields that share a key share one value.
                                        If Not oParseItems.ContainsKey(sFieldName) Then
                                            Dim oElem As New TelleVia.UDFParseItem
                                            oElem.sField = sFieldName
                                            oParseItems.Add(sFieldName, oElem)
                                            oOyezParseItem.oOyezParseItem = oElem
                                        Else
                                            oOyezParseItem.oOyezParseItem = oParseItems.Item(sFieldName)
                                        End If
                                        oOyezParseItems.Add(oOyezParseItem)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

            End If

            Try
                dsReport.Dispose()
            Catch
            End Try

            dsReport = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Replaces known codes in every text node of one document part and saves the part; a missing
    ''' part is skipped. It relies on ReadWordXMLDoc having joined split codes first.
    ''' </summary>
    Private Shared Sub UpdateWordXMLDoc(ByVal sDocName As String, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem))
        If NetworkSecurity.FileExists(sDocName) Then
            Dim oXMLDoc As New Xml.XmlDocument
            oXMLDoc.Load(sDocName)
            Dim xmlnsmngr As New Xml.XmlNamespaceManager(oXMLDoc.NameTable)
            xmlnsmngr.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
            For Each xElem As Xml.XmlElement In oXMLDoc.SelectNodes(".//w:t", xmlnsmngr)
                For Each xTxtE As Xml.XmlNode In xElem.ChildNodes
                    UpdateXMLTextNode(xTxtE, oParseItems)
                Next
            Next
            oXMLDoc.Save(sDocName)
        End If
    End Sub
    Private Shared Sub UpdateXMLTextNode(ByVal oTxtE As Xml.XmlNode, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem))
        Dim oTxtNode As Xml.XmlText = TryCast(oTxtE, Xml.XmlText)
        If Not oTxtNode Is Nothing Then
            oTxtNode.Value = UpdateString(oTxtNode.Value, oParseItems)
        End If
    End Sub

    ''' <summary>
    ''' Replaces each [code] whose key is in the dictionary with that item's sValue and leaves
    ''' unknown codes as written. For "A[x:y]B" with value "12": the code spans index 1 to 5, the
    ''' string becomes "A12B", and the search starts again at 3, the end of the inserted value, so a
    ''' "[" inside a value is never expanded again.
    ''' </summary>
    Private Shared Function UpdateString(ByVal sValue As String, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem)) As String
        Dim nStartIndex As Integer = -1
        Dim nEndIndex As Integer = -1
        Dim sCode As String

        If String.IsNullOrEmpty(sValue) Then Return sValue

        nStartIndex = sValue.IndexOf("[")
        While nStartIndex > -1
            nEndIndex = sValue.IndexOf("]", nStartIndex)
            If nEndIndex = -1 Then
                nStartIndex = -1
            Else
                sCode = sValue.Substring(nStartIndex + 1, nEndIndex - nStartIndex - 1)
                ' The colon test keeps a code without a colon literal even when a caller-supplied
                ' dictionary contains it.
                If oParseItems.ContainsKey(sCode) AndAlso sCode.IndexOf(":") > -1 Then
                    Dim nNewEndIndex As Integer = (sValue.Substring(0, nStartIndex) & oParseItems.Item(sCode).sValue).Length
                    sValue = sValue.Substring(0, nStartIndex) & oParseItems.Item(sCode).sValue & sValue.Substring(nEndIndex + 1)
                    nEndIndex = nNewEndIndex
                End If
                ' For an unknown code the search starts again from its own "]".
                nStartIndex = sValue.IndexOf("[", nEndIndex)
            End If
        End While

        Return sValue
    End Function

    ''' <summary>
    ''' Rebuilds the HTML with text between tags sent through UpdateHTMLSubString and each
    ''' "&lt;...&gt;" tag copied unchanged, so brackets inside tags and attributes are never
    ''' replaced. For "&lt;p&gt;[C:N]&lt;/p&gt;" the empty text before "&lt;p&gt;" is processed,
    ''' "&lt;p&gt;" is copied, "[C:N]" is replaced by the encoded value, and "&lt;/p&gt;" is copied.
    ''' </summary>
    Private Shared Function UpdateHTML(ByVal sValue As String, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem)) As String
        Dim nPointer As Integer = 0
        Dim nTagIndex As Integer = -1
        Dim sTmp As String

        If String.IsNullOrEmpty(sValue) Then
            Return ""
        End If

        sTmp = sValue
        sValue = ""
        nTagIndex = sTmp.IndexOf("<")
        If nTagIndex = -1 Then
            nTagIndex = sTmp.Length
        End If
        ' Each pass handles the text from nPointer up to the next "<", then the tag up to its ">".
        While nTagIndex > -1
            sValue &= UpdateHTMLSubString(sTmp.Substring(nPointer, nTagIndex - nPointer), oParseItems)
            nPointer = nTagIndex
            nTagIndex = sTmp.IndexOf(">", nPointer)
            If nTagIndex = -1 Then
                nTagIndex = sTmp.Length
            Else
                sValue &= sTmp.Substring(nPointer, nTagIndex - nPointer + 1)
                nPointer = nTagIndex + 1
                nTagIndex = sTmp.IndexOf("<", nPointer)
                If nTagIndex = -1 AndAlso nPointer < sTmp.Length Then
                    sValue &= sTmp.Substring(nPointer + 1)
                End If
            End If
        End While

        Return sValue
    End Function
    ''' <summary>
    ''' Works like UpdateString, but each value goes through Globals.HTMLEncode before it is
    ''' inserted into the markup. The restart index is measured after encoding, so it lands just
    ''' past the encoded value even when encoding makes the text longer.
    ''' </summary>
    Private Shared Function UpdateHTMLSubString(ByVal sValue As String, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem)) As String
        Dim nStartIndex As Integer = -1
        Dim nEndIndex As Integer = -1
        Dim sCode As String

        If String.IsNullOrEmpty(sValue) Then Return sValue

        nStartIndex = sValue.IndexOf("[")
        While nStartIndex > -1
            nEndIndex = sValue.IndexOf("]", nStartIndex)
            If nEndIndex = -1 Then
                nStartIndex = -1
            Else
                sCode = sValue.Substring(nStartIndex + 1, nEndIndex - nStartIndex - 1)
                If oParseItems.ContainsKey(sCode) AndAlso sCode.IndexOf(":") > -1 Then
                    Dim nNewEndIndex As Integer = (sValue.Substring(0, nStartIndex) & Globals.HTMLEncode(oParseItems.Item(sCode).sValue)).Length
                    sValue = sValue.Substring(0, nStartIndex) & Globals.HTMLEncode(oParseItems.Item(sCode).sValue) & sValue.Substring(nEndIndex + 1)
                    nEndIndex = nNewEndIndex
                End If
                nStartIndex = sValue.IndexOf("[", nEndIndex)
            End If
        End While

        Return sValue
    End Function


    ''' <summary>
    ''' Copies files and then subfolders recursively. Files are copied with overwrite off, so a file
    ''' already at the destination makes CopyTo throw; ParseWord copies into a freshly created work
    ''' folder.
    ''' </summary>
    Private Shared Sub CopyDirectory(ByVal sSource As String, ByVal sDestination As String)
        Dim oSourceDir = New System.IO.DirectoryInfo(sSource)
        Dim oSubDirs = oSourceDir.GetDirectories()

        If oSourceDir.Exists Then
            If Not NetworkSecurity.DirectoryExists(sDestination) Then
                NetworkSecurity.DirectoryCreate(sDestination)
            End If

            Dim sTempPath As String
            Dim oFile As System.IO.FileInfo
            For Each oFile In oSourceDir.GetFiles()
                sTempPath = System.IO.Path.Combine(sDestination, oFile.Name)
                oFile.CopyTo(sTempPath, False)
            Next

            ' Each subfolder is copied into a same-named folder under the destination, which keeps
            ' the package layout, for example word\document.xml.
            For Each subdir In oSubDirs
                sTempPath = System.IO.Path.Combine(sDestination, subdir.Name)
                CopyDirectory(subdir.FullName, sTempPath)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds one request of the form &lt;search case handler&gt;&lt;Field ID ACTIONID
    ''' TRACKREFERENCE/&gt;...&lt;/search&gt; from every collected code and passes it to
    ''' XMLGetCaseFields. It copies Prompt and VALUE from each returned row onto the item whose key
    ''' equals RetrievalCode. If the result is missing, has no rows or lacks any of the three
    ''' columns, the data set is disposed and no item changes. Database errors are swallowed the
    ''' same way.
    ''' </summary>
    Public Shared Sub ProcessItems(ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem), ByVal oParseSettings As TelleVia.UDFParseSettings)

        Dim oXml As New System.Xml.XmlDocument
        Dim oDoc As System.Data.DataSet
        Dim bHasData As Boolean
        Dim oElem As System.Xml.XmlElement
        Dim oAttr As System.Xml.XmlAttribute
        Dim oRoot As System.Xml.XmlElement
        Dim oItem As TelleVia.UDFParseItem
        Dim oRow As System.Data.DataRow

        oRoot = oXml.CreateElement("search")
        oXml.AppendChild(oRoot)
        oAttr = oXml.CreateAttribute("case")
        oAttr.Value = oParseSettings.sCase
        oRoot.Attributes.SetNamedItem(oAttr)
        oAttr = oXml.CreateAttribute("handler")
        ' The handler comes from CurrentUser, so results may depend on the signed-in handler as
        ' well as the case.
        oAttr.Value = CurrentUser.msCurrentHandler
        oRoot.Attributes.SetNamedItem(oAttr)

        ' One Field per distinct code. An empty dictionary still sends a search element with no
        ' Field children.
        For Each oItem In oParseItems.Values
            oElem = oXml.CreateElement("Field")
            oRoot.AppendChild(oElem)
            oAttr = oXml.CreateAttribute("ID")
            oAttr.Value = oItem.sField
            oElem.Attributes.SetNamedItem(oAttr)
            oAttr = oXml.CreateAttribute("ACTIONID")
            oAttr.Value = oParseSettings.nActionID.ToString
            oElem.Attributes.SetNamedItem(oAttr)
            oAttr = oXml.CreateAttribute("TRACKREFERENCE")
            oAttr.Value = oParseSettings.nTrackReference.ToString
            oElem.Attributes.SetNamedItem(oAttr)
        Next

        oDoc = Nothing
        Try
            oDoc = DBCode.FillDataSetWithoutTransactionStayConnected("XMLGetCaseFields", oXml.OuterXml)
        Catch
        End Try

        bHasData = False
        If Not oDoc Is Nothing Then
            If Not oDoc.Tables Is Nothing AndAlso oDoc.Tables.Count > 0 Then
                bHasData = True
            End If
            If Not bHasData Then
                Try
                    oDoc.Dispose()
                    oDoc = Nothing
                Catch
                End Try
            Else
                ' Each failed check disposes the data set and ends processing, so the row loop
                ' only runs once all three columns are known to exist.
                bHasData = False
                If oDoc.Tables.Item(0).Rows Is Nothing Then
                    Try
                        oDoc.Dispose()
                        oDoc = Nothing
                    Catch
                    End Try
                ElseIf oDoc.Tables.Item(0).Rows.Count = 0 Then
                    Try
                        oDoc.Dispose()
                        oDoc = Nothing
                    Catch
                    End Try
                ElseIf oDoc.Tables.Item(0).Columns Is Nothing Then
                    Try
                        oDoc.Dispose()
                        oDoc = Nothing
                    Catch
                    End Try
                ElseIf Not oDoc.Tables.Item(0).Columns.Contains("RetrievalCode") Then
                    Try
                        oDoc.Dispose()
                        oDoc = Nothing
                    Catch
                    End Try
                ElseIf Not oDoc.Tables.Item(0).Columns.Contains("Prompt") Then
                    Try
                        oDoc.Dispose()
                        oDoc = Nothing
                    Catch
                    End Try
                ElseIf Not oDoc.Tables.Item(0).Columns.Contains("VALUE") Then
                    Try
                        oDoc.Dispose()
                        oDoc = Nothing
                    Catch
                    End Try
                Else
                    For Each oRow In oDoc.Tables.Item(0).Rows

                        oItem = Nothing
                        Try
                            ' CStr on a DBNull RetrievalCode throws; the Catch turns that into a
                            ' skipped row.
                            If Not String.IsNullOrEmpty(CStr(oRow.Item("RetrievalCode"))) _
                           AndAlso oParseItems.ContainsKey(CStr(oRow.Item("RetrievalCode"))) Then
                                oItem = oParseItems.Item(CStr(oRow.Item("RetrievalCode")))
                            End If
                        Catch
                        End Try

                        If Not oItem Is Nothing Then
                            ' A DBNull Prompt or VALUE leaves the item's earlier value. When two
                            ' rows share a code, the later row wins.
                            If Not IsDBNull(oRow.Item("Prompt")) Then oItem.sPrompt = CStr(oRow.Item("Prompt"))
                            If Not IsDBNull(oRow.Item("VALUE")) Then oItem.sValue = CStr(oRow.Item("VALUE"))
                        End If

                    Next
                    Try
                        oDoc.Dispose()
                        oDoc = Nothing
                    Catch
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the codes in a string and returns the result. Nothing or an empty string returns "".
    ''' With no dictionary it collects and resolves the codes of this string itself; a supplied
    ''' dictionary is used as it is, with no database call, so it must already be processed. A
    ''' string that contains "&lt;html" followed later by "&lt;/html&gt;" (case-insensitive) is
    ''' split into the text before, the HTML block and the text after. Only the HTML block gets
    ''' tag-aware, encoded replacement.
    ''' </summary>
    Public Shared Function ParseString(ByVal sString As String, ByVal oUDFParseSettings As TelleVia.UDFParseSettings, ByVal oParseItems As Generic.Dictionary(Of String, TelleVia.UDFParseItem)) As String
        Dim bIsHtml As Boolean
        Dim nHtmlTagStart As Integer
        Dim nHtmlTagEnd As Integer
        Dim sFirstPart As String
        Dim sSecondPart As String
        Dim sThirdPart As String
        Dim sFirstPartParsed As String
        If String.IsNullOrEmpty(sString) Then Return ""
        If oParseItems Is Nothing Then
            oParseItems = New Generic.Dictionary(Of String, TelleVia.UDFParseItem)
            ReadString(sString, oParseItems)
            ProcessItems(oParseItems, oUDFParseSettings)
        End If

        bIsHtml = True
        nHtmlTagStart = sString.IndexOf("<html", 0, StringComparison.CurrentCultureIgnoreCase)
        If nHtmlTagStart < 0 Then
            bIsHtml = False
        End If
        If bIsHtml Then
            ' The closing tag is searched for only from the opening tag onward, so a "</html>"
            ' that appears before "<html" does not count.
            nHtmlTagEnd = sString.IndexOf("</html>", nHtmlTagStart, StringComparison.CurrentCultureIgnoreCase)
            If nHtmlTagEnd < 0 Then
                bIsHtml = False
            End If
        End If

        If Not bIsHtml Then
            Return UpdateString(sString, oParseItems)
        Else
            sFirstPart = sString.Substring(0, nHtmlTagStart)
            ' 7 is the length of "</html>", so the middle part ends just after the closing tag.
            ' With "<html" at 2 and "</html>" at 20, it takes the 25 characters from index 2 to
            ' 26.
            sSecondPart = sString.Substring(nHtmlTagStart, nHtmlTagEnd - nHtmlTagStart + 7)
            ' Text follows the closing tag only when the string runs past it; otherwise the third
            ' part is empty.
            If sString.Length > nHtmlTagEnd + 7 Then
                sThirdPart = sString.Substring(nHtmlTagEnd + 7)
            Else
                sThirdPart = ""
            End If
            sFirstPartParsed = UpdateString(sFirstPart, oParseItems)
            sSecondPart = UpdateHTML(sSecondPart, oParseItems)
            sThirdPart = UpdateString(sThirdPart, oParseItems)
            sString = sFirstPartParsed & sSecondPart & sThirdPart
            Return sString
        End If

    End Function

End Class
