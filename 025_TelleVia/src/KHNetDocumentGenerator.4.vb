Imports System.Xml
Imports TelleVia.UDFParsing
Imports System.Windows
Imports System.IO
Imports System.IO.Packaging
Imports ComponentLogon.DocLogon
Imports EvlavelData
Imports KHNetworkSecurity
Imports Ionic.Zip
Imports TelleVia.UserDefinedFunctions
Imports KHCommonControls.AutoText
Imports KHDocManager

Partial Public Class KHNetDocumentGenerator

#Region "Protected Instance Methods"

#Region "Template Generation"

    ''' <summary>
    ''' Fills merge fields in an xlsx file in place. Only cells that use the shared string table
    ''' are touched; sheet files are never opened. Returns Nothing on success, otherwise the
    ''' first exception, after which the remaining steps are skipped.
    ''' </summary>
    Private Shared Function InsertXlsXRuns(ByVal oDTG As DocumentToGenerate, ByVal oParser As UDFParsing) As Exception
        Dim oZIP As ZipFile = Nothing
        Dim oException As Exception = Nothing

        Dim sDocPath As String = oDTG.TempGenFile
        Dim sTempFolder As String = CreateATempFolder(False)

        Try
            oZIP = New ZipFile(sDocPath)
        Catch oExcept As Exception
            oException = oExcept
        End Try

        If oException Is Nothing Then
            Try
                ' The entry keeps its archive path, so it lands under sTempFolder\xl. That is
                ' why the path below includes "xl\".
                oZIP.ExtractSelectedEntries("sharedStrings.xml", "xl", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "xl\sharedStrings.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    ' If Save returns False, the archive entry is left as it was.
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "xl\sharedStrings.xml"), "xl")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        ' Changes made by UpdateFile stay in the ZipFile object until Save. Saving only when
        ' every step succeeded means a failed run leaves the file on disk untouched.
        If oException Is Nothing Then
            Try
                oZIP.Save()
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        ' This first Dispose reports its own failure to the caller. The block below is a
        ' silent fallback for the error paths, where oZIP has not yet been released.
        If oException Is Nothing Then
            Try
                If oZIP IsNot Nothing Then
                    oZIP.Dispose()
                    oZIP = Nothing
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        ' This block is reached with oZIP still set only after an earlier failure. Any
        ' exception here is dropped so that the first error stays the one returned.
        Try
            If oZIP IsNot Nothing Then
                oZIP.Dispose()
                oZIP = Nothing
            End If
        Catch
        End Try

        ' The temp folder is always cleared, whatever happened above.
        ClearFolder(sTempFolder, True)

        Return oException
    End Function


    ''' <summary>
    ''' Insert the Runs for the various Metadata Tags into the XML Nodes of the Document.xml, and into the Headers and Footers.xml
    ''' </summary>
    Private Shared Function InsertDocXRuns(ByVal oDTG As DocumentToGenerate, ByVal oParser As UDFParsing) As Exception
        Dim oZIP As ZipFile = Nothing
        Dim oException As Exception = Nothing

        Dim sDocPath As String = oDTG.TempGenFile
        Dim sTempFolder As String = CreateATempFolder(False)

        Try
            oZIP = New ZipFile(sDocPath)
        Catch oExcept As Exception
            oException = oExcept
        End Try

        If oException Is Nothing Then
            Try
                ' The old properties are removed before any field is processed. A failure in
                ' this step is not reported, and oException stays Nothing, so the text parts
                ' are still filled.
                oZIP.ExtractSelectedEntries("custom.xml", "docProps", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                Dim sPath As String = Path.Combine(sTempFolder, "docProps\custom.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.RemovePrecedentProps()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "docProps\custom.xml"), "docProps")
                    End If
                End If
            Catch
            End Try
        End If

        If oException Is Nothing Then
            Try
                ' Every part goes to the same temp folder. OverwriteSilently lets each
                ' extraction replace a file left by an earlier one.
                oZIP.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\document.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        ' UpdateFile replaces the entry of that name in the "word" folder of
                        ' the archive.
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\document.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        ' Header parts must be numbered consecutively from 1. The loop stops at the first
        ' number with no matching part, so with header1 and header3 only header1 is filled.
        If oException Is Nothing Then
            Try
                Dim i As Integer = 1
                While True
                    Dim sName As String = "header" & i.ToString & ".xml"
                    oZIP.ExtractSelectedEntries(sName, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                    Dim sPath As String = Path.Combine(sTempFolder, "word\" & sName)
                    If NetworkSecurity.FileExists(sPath) Then
                        Dim xmlProc As XMLProcessor = New XMLProcessor
                        xmlProc.oDTG = oDTG
                        xmlProc.sPath = sPath
                        xmlProc.ParseItems = oParser.ParseItems
                        xmlProc.ProcessXMLFields()
                        If xmlProc.Save Then
                            oZIP.UpdateFile(Path.Combine(sTempFolder, "word\" & sName), "word")
                        End If
                    Else
                        Exit While
                    End If
                    i += 1
                End While
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        ' Footers follow the same rule as headers: numbered from 1, and the scan stops at the
        ' first gap.
        If oException Is Nothing Then
            Try
                Dim i As Integer = 1
                While True
                    Dim sName As String = "footer" & i.ToString & ".xml"
                    oZIP.ExtractSelectedEntries(sName, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                    Dim sPath As String = Path.Combine(sTempFolder, "word\" & sName)
                    If NetworkSecurity.FileExists(sPath) Then
                        Dim xmlProc As XMLProcessor = New XMLProcessor
                        xmlProc.oDTG = oDTG
                        xmlProc.sPath = sPath
                        xmlProc.ParseItems = oParser.ParseItems
                        xmlProc.ProcessXMLFields()
                        If xmlProc.Save Then
                            oZIP.UpdateFile(Path.Combine(sTempFolder, "word\" & sName), "word")
                        End If
                    Else
                        Exit While
                    End If
                    i += 1
                End While
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If


        ' Footnotes, endnotes, comments and commentsExtended are optional parts. When a part
        ' is absent, its step does nothing and still counts as a success.
        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("footnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\footnotes.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\footnotes.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("endnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\endnotes.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\endnotes.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("comments.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\comments.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\comments.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("commentsExtended.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                'Do the processing...
                Dim sPath As String = Path.Combine(sTempFolder, "word\commentsExtended.xml")
                If NetworkSecurity.FileExists(sPath) Then
                    Dim xmlProc As XMLProcessor = New XMLProcessor
                    xmlProc.oDTG = oDTG
                    xmlProc.sPath = sPath
                    xmlProc.ParseItems = oParser.ParseItems
                    xmlProc.ProcessXMLFields()
                    If xmlProc.Save Then
                        oZIP.UpdateFile(Path.Combine(sTempFolder, "word\commentsExtended.xml"), "word")
                    End If
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        ' Save runs only if every part was processed without error, so the document is never
        ' written half-filled.
        If oException Is Nothing Then
            Try
                oZIP.Save()
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                If oZIP IsNot Nothing Then
                    oZIP.Dispose()
                    oZIP = Nothing
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        Try
            If oZIP IsNot Nothing Then
                oZIP.Dispose()
                oZIP = Nothing
            End If
        Catch
        End Try

        ClearFolder(sTempFolder, True)

        Return oException
    End Function

    ''' <summary>
    ''' Insert the Runs from the replacement tags in SDLT files into their appropriate Documents.  Typically these will be lists of
    ''' Template instructions or something similar.
    ''' </summary>
    Private Shared Function InsertSDLTRuns(ByVal oDTG As DocumentToGenerate, ByVal oParser As UDFParsing) As Exception
        ' Works on TempGenFile directly as one XML file, with no zip step. Always returns
        ' Nothing, so an error from the processor reaches the caller as a thrown exception.
        ' The result of Save is not checked.
        Dim oException As Exception = Nothing

        Dim sPath As String = oDTG.TempGenFile
        Dim xmlProc As XMLProcessor = New XMLProcessor
        xmlProc.oDTG = oDTG
        xmlProc.sPath = sPath
        xmlProc.ParseItems = oParser.ParseItems
        xmlProc.ProcessXMLFields()
        xmlProc.Save()

        Return oException
    End Function


    ''' <summary>
    ''' Returns the text of the body paragraphs of a docx, one line per paragraph. sResult is
    ''' cleared first. After a failure it may still hold the text gathered before the error.
    ''' </summary>
    Friend Shared Function ReadPlainTextDocX(ByVal sPath As String, ByRef sResult As String) As Exception
        Dim oZIP As ZipFile = Nothing
        Dim oException As Exception = Nothing

        sResult = String.Empty

        Dim sTempFolder As String = CreateATempFolder(False)

        Try
            oZIP = New ZipFile(sPath)
        Catch oExcept As Exception
            oException = oExcept
        End Try

        If oException Is Nothing Then
            Try
                oZIP.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)

                Dim sFile As String = Path.Combine(sTempFolder, "word\document.xml")
                If NetworkSecurity.FileExists(sFile) Then
                    Dim oDoc As XmlDocument = New XmlDocument
                    oDoc.Load(sFile)
                    Dim ns As XmlNamespaceManager = New XmlNamespaceManager(oDoc.NameTable)
                    ns.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")

                    'LOOP
                    For Each para As XmlElement In oDoc.SelectNodes("w:document/w:body/w:p", ns)
                        'I add a carriage return here if sResult is set...
                        If Not String.IsNullOrEmpty(sResult) Then
                            sResult = sResult & vbCrLf
                        End If

                        ' A paragraph with no runs still added its separator above, so it
                        ' shows up as an empty line.
                        If para.SelectNodes("w:r", ns).Count > 0 Then
                            ' Only runs directly under the paragraph are read. Runs nested in
                            ' other elements of the paragraph are skipped.
                            For Each oRun As XmlElement In para.SelectNodes("w:r", ns)
                                'second loop to look for any "breaks" (which could be line-breaks or:
                                '       paragraph breaks or page breaks) 
                                'Make sure that we insert a cariage return for these situations as well..
                                'these are the only ones with children at the same level as w:r
                                For Each oChildNode As XmlElement In oRun.ChildNodes
                                    If oChildNode.Name = "w:br" Then
                                        'add a carriage return for line breaks, paragraph breaks or page breaks
                                        sResult = sResult & vbCrLf
                                    ElseIf oChildNode.Name = "w:t" Then
                                        ' Only the first child is taken, and only when it is
                                        ' an XmlText node. Any other kind of child adds
                                        ' nothing.
                                        If oChildNode.ChildNodes IsNot Nothing AndAlso oChildNode.ChildNodes.Count <> 0 Then
                                            Dim item As XmlText = TryCast(oChildNode.ChildNodes.Item(0), XmlText)
                                            If item IsNot Nothing Then
                                                sResult = sResult & item.InnerText
                                            End If
                                        End If
                                    End If
                                Next
                            Next 'oRun as XmlElement In para.SelectNodes("w:r", ns)
                        End If
                    Next 'para As XmlElement In oDoc.SelectNodes("w:document/w:body/w:p", ns)
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        If oException Is Nothing Then
            Try
                If oZIP IsNot Nothing Then
                    oZIP.Dispose()
                    oZIP = Nothing
                End If
            Catch oExcept As Exception
                oException = oExcept
            End Try
        End If

        Try
            If oZIP IsNot Nothing Then
                oZIP.Dispose()
                oZIP = Nothing
            End If
        Catch
        End Try

        ClearFolder(sTempFolder, True)

        Return oException
    End Function

#End Region

#End Region

End Class
