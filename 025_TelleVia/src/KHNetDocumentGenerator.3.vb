Imports Ionic.Zip
Imports System.IO
Imports System.Xml
Imports EvlavelCOMInterfaces
Imports System.Data.SqlClient
Imports KHNetComplexProcessing
Imports EvlavelData
Imports KHNetworkSecurity
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Threading

Partial Public Class KHNetDocumentGenerator
#Region "Variables"
    'Folder used as temporary caches for the document generation process
#End Region

#Region "Events"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Prepares every document marked IncludeDocument and returns those that got a TempFile and
    ''' TempLocation. All of them share one temp folder created for this call.
    ''' </summary>
    Friend Shared Function PrepareDocuments(oOwner As System.Windows.Window, oCompleteList As List(Of DocumentToGenerate)) As List(Of DocumentToGenerate)
        BusyOrNot.SetBusy()
        Dim oList As List(Of DocumentToGenerate)
        Dim sTempFolder As String = String.Empty
        Dim oPrepared As New Dictionary(Of String, DocumentToGenerate)
        oList = oCompleteList
        Dim oResultList As New List(Of DocumentToGenerate)
        Dim iTotal, iCurrent As Integer
        ' The total counts only included documents, so progress runs from 1 to that total.
        RaiseEvent ShowPrepareProgress()
        iTotal = 0
        iCurrent = 0
        For Each oDoc As DocumentToGenerate In oList
            If oDoc.IncludeDocument Then
                iTotal += 1
            End If
        Next
        For Each oDTG As DocumentToGenerate In oList
            If oDTG.IncludeDocument Then
                iCurrent += 1
                RaiseEvent ChangePrepareProgress(iCurrent, iTotal)
                ' The temp folder is created on the first included document, so a list with none
                ' included creates no folder.
                If String.IsNullOrEmpty(sTempFolder) Then
                    sTempFolder = CreateATempFolder(False)
                End If
                ' A document already in oPrepared reuses that entry's temp file instead of being
                ' copied and converted again.
                If Not oPrepared.ContainsKey(oDTG.Document) Then
                    Dim oResult As KHDocManager.DocManagerResult = Nothing
                    ' Kept before FilePathUNC is overridden with the cached path, so the mirror
                    ' written later lands beside the stored template and not beside the local
                    ' copy.
                    Dim sOriginalPath As String = oDTG.FilePathUNC
                    Dim sFolder As String = Path.GetDirectoryName(oDTG.FilePathUNC)
                    Dim sSubFolder As String = String.Empty
                    Dim sAzureName As String = String.Empty
                    Try
                        If Globals.UseAzureBlobStorage Then
                            ' The blob name is the path relative to EvlavelDocGenFolderPath with
                            ' ".mirror" added, so "C:\Gen\A\b.doc" under "C:\Gen" gives
                            ' "A\b.doc.mirror". A shorter path throws in Substring and leaves the
                            ' name empty.
                            sAzureName = oDTG.FilePathUNC.Substring(EvlavelDocGenFolderPath.Length + 1) & ".mirror"
                        End If
                    Catch ex As Exception
                    End Try
                    ' Only files outside EvlavelApplicationFolderPath are cached locally; the
                    ' prefix test ignores case. Files already inside keep their own directory as
                    ' sFolder.
                    If oDTG.FilePathUNC.ToLower().IndexOf(EvlavelApplicationFolderPath.ToLower()) <> 0 Then
                        If sFolder.ToLower().IndexOf(NetworkSecurity.PrecedentsFolder.ToLower()) = 0 Then
                            ' Peels folder names off until the precedents root is reached, so
                            ' "\\srv\P\Wills\2" under "\\srv\P" gives "Wills\2". If neither root
                            ' matches, sSubFolder stays empty and the file goes into the local
                            ' Precedents root.
                            Do While sFolder.Length > NetworkSecurity.PrecedentsFolder.Length
                                If Not String.IsNullOrEmpty(sSubFolder) Then
                                    sSubFolder = "\" & sSubFolder
                                End If
                                sSubFolder = Path.GetFileName(sFolder) & sSubFolder
                                sFolder = Path.GetDirectoryName(sFolder)
                            Loop
                        ElseIf sFolder.ToLower().IndexOf(msEvlavelDocGenFolderPath.ToLower()) = 0 Then
                            Do While sFolder.Length > msEvlavelDocGenFolderPath.Length
                                If Not String.IsNullOrEmpty(sSubFolder) Then
                                    sSubFolder = "\" & sSubFolder
                                End If
                                sSubFolder = Path.GetFileName(sFolder) & sSubFolder
                                sFolder = Path.GetDirectoryName(sFolder)
                            Loop
                        End If
                        sFolder = Path.Combine(EvlavelApplicationFolderPath, "Precedents")
                        If Not NetworkSecurity.DirectoryExists(sFolder) Then
                            NetworkSecurity.DirectoryCreate(sFolder)
                        End If
                        ' Recreates the relative folder chain one level at a time under the local
                        ' Precedents folder, creating each level that is missing.
                        Do While Not String.IsNullOrEmpty(sSubFolder)
                            If sSubFolder.IndexOf("\") > -1 Then
                                sFolder = Path.Combine(sFolder, sSubFolder.Substring(0, sSubFolder.IndexOf("\")))
                                sSubFolder = sSubFolder.Substring(sSubFolder.IndexOf("\") + 1)
                            Else
                                sFolder = Path.Combine(sFolder, sSubFolder)
                                sSubFolder = String.Empty
                            End If
                            If Not NetworkSecurity.DirectoryExists(sFolder) Then
                                NetworkSecurity.DirectoryCreate(sFolder)
                            End If
                        Loop
                    End If
                    Dim sFileName As String = Path.GetFileNameWithoutExtension(oDTG.FilePathUNC)
                    Dim sExtension As String = Path.GetExtension(oDTG.FilePathUNC)
                    Dim sTargetExtension As String = sExtension
                    ' Word-type formats become .docx and spreadsheet formats become .xlsx. Any
                    ' other extension is kept and copied as it is.
                    Select Case sExtension.ToLower()
                        Case ".htm", ".html", ".docx", ".doc", ".rtf", ".txt", ".wps", ".odt"
                            sTargetExtension = ".docx"
                        Case ".xls", ".xlsx", ".csv", ".ods"
                            sTargetExtension = ".xlsx"
                    End Select
                    Dim sTargetPath As String = Path.Combine(sFolder, sFileName & sTargetExtension)
                    Dim sSourcePath As String = String.Empty
                    Dim bUseMirror As Boolean = False
                    ' A mirror beside the template is used only when it exists and its write time
                    ' is no more than one second older than the template's. If either time cannot
                    ' be read, the template itself is used.
                    sSourcePath = oDTG.FilePathUNC & ".mirror"
                    Try
                        If NetworkSecurity.FileExists(sSourcePath) Then
                            Dim dMirrorTime As Date = NetworkSecurity.FileGetLastWriteTime(sSourcePath)
                            Dim dOriginalTime As Date = NetworkSecurity.FileGetLastWriteTime(oDTG.FilePathUNC)
                            If dMirrorTime >= dOriginalTime.AddSeconds(-1) Then
                                bUseMirror = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    If Not bUseMirror Then
                        sSourcePath = oDTG.FilePathUNC
                    Else
                        ' The mirror already holds the converted format, so treating its extension
                        ' as the target makes it copy straight to the target path with no
                        ' conversion.
                        sExtension = sTargetExtension
                    End If
                    If sExtension.ToLower() = sTargetExtension.ToLower() Then
                        If Not NetworkSecurity.FileExists(sTargetPath) Then
                            NetworkSecurity.FileCopy(sSourcePath, sTargetPath)
                            ' The copy takes the source's write time, not the copy time, so the
                            ' "older than source" test recopies only when the source really
                            ' changes.
                            NetworkSecurity.FileSetLastWriteTime(sTargetPath, NetworkSecurity.FileGetLastWriteTime(sSourcePath))
                        ElseIf NetworkSecurity.FileGetLastWriteTime(sTargetPath) < NetworkSecurity.FileGetLastWriteTime(sSourcePath) Then
                            NetworkSecurity.FileCopy(sSourcePath, sTargetPath, True)
                            NetworkSecurity.FileSetLastWriteTime(sTargetPath, NetworkSecurity.FileGetLastWriteTime(sSourcePath))
                        End If
                        oDTG.OverrideFilePathUNC(sTargetPath)
                    Else
                        ' The format differs, so the copy is kept in its original format next to
                        ' the converted target. Any old target is deleted before conversion, so a
                        ' failed conversion cannot leave a stale target in place. Conversion
                        ' errors are swallowed.
                        Dim sCopyPath As String = Path.Combine(sFolder, sFileName & sExtension)
                        If Not NetworkSecurity.FileExists(sCopyPath) Then
                            NetworkSecurity.FileCopy(sSourcePath, sCopyPath)
                            NetworkSecurity.FileSetLastWriteTime(sCopyPath, NetworkSecurity.FileGetLastWriteTime(sSourcePath))
                            If NetworkSecurity.FileExists(sTargetPath) Then
                                NetworkSecurity.DeleteFileHard(sTargetPath)
                            End If
                            Try
                                oResult = KHDocManager.DocManager.ConvertDocument(sCopyPath, "")
                            Catch ex As Exception
                            End Try
                        ElseIf NetworkSecurity.FileGetLastWriteTime(sCopyPath) < NetworkSecurity.FileGetLastWriteTime(sSourcePath) Then
                            NetworkSecurity.FileCopy(sSourcePath, sCopyPath, True)
                            NetworkSecurity.FileSetLastWriteTime(sCopyPath, NetworkSecurity.FileGetLastWriteTime(sSourcePath))
                            If NetworkSecurity.FileExists(sTargetPath) Then
                                NetworkSecurity.DeleteFileHard(sTargetPath)
                            End If
                            Try
                                oResult = KHDocManager.DocManager.ConvertDocument(sCopyPath, "")
                            Catch ex As Exception
                            End Try
                        End If
                        ' FilePathUNC points at the target path even when no conversion ran on
                        ' this pass.
                        oDTG.OverrideFilePathUNC(sTargetPath)
                    End If
                    If bUseMirror Then
                        ' Seven is the length of ".mirror". The mirror is copied into the temp
                        ' folder under the name without that suffix.
                        NetworkSecurity.FileCopy(sSourcePath, Path.Combine(sTempFolder, Path.GetFileName(sSourcePath).Substring(0, Path.GetFileName(sSourcePath).Length - 7)))
                        oDTG.TempFile = Path.Combine(sTempFolder, Path.GetFileName(oDTG.FilePathUNC))
                        oDTG.TempLocation = sTempFolder
                        oResultList.Add(oDTG)
                    Else
                        oResult = KHDocManager.DocManager.ConvertDocument(oDTG.FilePathUNC, sTempFolder)
                        If oResult.DocManagerException Is Nothing Then
                            If oResult.DocManagerAdditionalOutputCode <> KHDocManager.DocManagerResult.AdditionalOutputCode.NoConversionRequired Then
                                Dim sOriginalExtension As String = Path.GetExtension(oDTG.FilePathUNC).ToLower()
                                Dim sOutputExtension As String = Path.GetExtension(oResult.Output).ToLower()
                                If Not String.IsNullOrEmpty(sOriginalExtension) And Not String.IsNullOrEmpty(sOutputExtension) Then
                                    ' The converter changed the content but kept the extension.
                                    ' The template is converted in place and saved as its mirror,
                                    ' so later runs can take the mirror and skip conversion. The
                                    ' mirror goes to blob storage under sAzureName, or next to the
                                    ' original path. Failures here are ignored.
                                    If sOriginalExtension = sOutputExtension Then
                                        Try
                                            Dim oUpdateResult As KHDocManager.DocManagerResult = KHDocManager.DocManager.ConvertDocument(oDTG.FilePathUNC, "")
                                            ' Raised only when the in-place conversion reports an
                                            ' error code. Storing the mirror is still attempted.
                                            If oUpdateResult.DocManagerExceptionCode <> KHDocManager.DocManagerResult.ExceptionCode.None Then
                                                RaiseEvent ErrorUpdatingPrecedent(oOwner, oDTG.FilePathUNC, oUpdateResult)
                                            End If
                                            Try
                                                If Globals.UseAzureBlobStorage Then
                                                    Try
                                                        KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(oUpdateResult.Output, sAzureName, Globals.AzureBlobStorageTemplatesFolder, Nothing)
                                                    Catch
                                                    End Try
                                                Else
                                                    NetworkSecurity.FileCopy(oUpdateResult.Output, sOriginalPath & ".mirror", True)
                                                End If
                                            Catch
                                            End Try
                                        Catch
                                        End Try
                                    Else
                                        ' The extension changed, so the converted file is written
                                        ' next to the file now at FilePathUNC, and the move is
                                        ' recorded with RelocatePrecedent. The extension argument
                                        ' is uppercase with no dot, so ".docx" is passed as
                                        ' "DOCX".
                                        Try
                                            NetworkSecurity.FileCopy(oResult.Output, Path.Combine(Path.GetDirectoryName(oDTG.FilePathUNC), Path.GetFileNameWithoutExtension(oDTG.FilePathUNC) & sOutputExtension), True)
                                            DBCode.ExecuteNonQuery("RelocatePrecedent", New String() {oDTG.Document, sOutputExtension.Replace(".", "").ToUpper(), Path.Combine(Path.GetDirectoryName(oDTG.FilePath), Path.GetFileNameWithoutExtension(oDTG.FilePathUNC) & sOutputExtension)})
                                        Catch
                                        End Try
                                    End If
                                End If
                            End If
                            ' When the converter reports no output path, the file is assumed to
                            ' sit in the temp folder under its own name.
                            If Not String.IsNullOrEmpty(oResult.Output) Then
                                oDTG.TempFile = oResult.Output
                            Else
                                oDTG.TempFile = Path.Combine(sTempFolder, Path.GetFileName(oDTG.FilePathUNC))
                            End If
                            oDTG.TempLocation = sTempFolder
                            oResultList.Add(oDTG)
                        ElseIf oResult.DocManagerExceptionCode = KHDocManager.DocManagerResult.ExceptionCode.UnsupportedFileType Then
                            oDTG.TempLocation = sTempFolder
                            oDTG.TempFile = Path.Combine(sTempFolder, Path.GetFileName(oDTG.FilePathUNC))
                            NetworkSecurity.FileCopy(oDTG.FilePathUNC, oDTG.TempFile)
                            oResultList.Add(oDTG)
                        Else
                            ' When retrieval fails, a text note naming the precedent and the error
                            ' is converted in its place. If that conversion also fails, the
                            ' document is left out of the result.
                            Dim sErrorFile As String = String.Empty
                            Try
                                ' Falls back to the document identifier when the path yields no
                                ' usable file name.
                                sErrorFile = Path.GetFileNameWithoutExtension(oDTG.FilePathUNC)
                            Catch
                                sErrorFile = oDTG.Document
                            End Try
                            sErrorFile = Path.Combine(sTempFolder, sErrorFile & ".txt")
                            oDTG.TempLocation = sTempFolder
                            Dim sMessage As String = "Error retrieving Precedent"
                            sMessage &= vbCrLf
                            sMessage &= vbCrLf & "Precedent: " & oDTG.Document & " - " & oDTG.Name
                            sMessage &= vbCrLf & "Error: " & oResult.DocManagerException.Message
                            If Not String.IsNullOrEmpty(oResult.DocManagerAdditionalOutput) Then
                                sMessage &= vbCrLf & "Additional information: " & oResult.DocManagerAdditionalOutput
                            End If
                            sMessage &= vbCrLf
                            sMessage &= vbCrLf & "Please review your Precedents"
                            NetworkSecurity.FileWriteAllText(sErrorFile, sMessage)
                            oResult = KHDocManager.DocManager.ConvertDocument(sErrorFile, sTempFolder)
                            If oResult.DocManagerException Is Nothing Then
                                oDTG.TempFile = oResult.Output
                                oResultList.Add(oDTG)
                            End If
                        End If
                    End If
                Else
                    Dim oExisting As DocumentToGenerate = Nothing
                    Try
                        oExisting = oPrepared(oDTG.Document)
                    Catch
                    End Try
                    If oExisting IsNot Nothing Then
                        oDTG.TempLocation = oExisting.TempLocation
                        oDTG.TempFile = oExisting.TempFile
                        oResultList.Add(oDTG)
                    End If
                End If
            End If
        Next
        RaiseEvent ClosePrepareProgress()
        Return oResultList
    End Function

    ''' <summary>
    ''' Fields is reset to an empty Fields root first, so unknown extensions or read failures leave
    ''' an empty set. The reader's returned exception is not used.
    ''' </summary>
    Private Shared Sub GetFieldNames(oDTG As DocumentToGenerate)
        Dim sExtension As String = Path.GetExtension(oDTG.TempFile)
        Dim oXml As New XmlDocument
        Dim oRoot As XmlElement = oXml.CreateElement("Fields")
        oXml.AppendChild(oRoot)
        oDTG.Fields = oXml
        If Not String.IsNullOrEmpty(sExtension) Then
            If sExtension.Substring(0, 1) = "." Then
                sExtension = sExtension.Substring(1)
            End If
            sExtension = sExtension.ToLower()
            If Not String.IsNullOrEmpty(sExtension) Then
                If sExtension = "docx" Then
                    ReadDocXRuns(oDTG)
                End If
                If sExtension = "xlsx" Then
                    ReadXlsXRuns(oDTG)
                End If
                If sExtension = "sdlt" Then
                    ReadSDLTRuns(oDTG)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the generated file's extension, compared without the dot and ignoring case.
    ''' Other extensions get no insertion.
    ''' </summary>
    Private Shared Sub InsertFieldNames(oDTG As DocumentToGenerate, oParser As UDFParsing)
        Dim sExtension As String = Path.GetExtension(oDTG.TempGenFile)
        If Not String.IsNullOrEmpty(sExtension) Then
            If sExtension.Substring(0, 1) = "." Then
                sExtension = sExtension.Substring(1)
            End If
            sExtension = sExtension.ToLower()
            If Not String.IsNullOrEmpty(sExtension) Then
                If sExtension = "docx" Then
                    InsertDocXRuns(oDTG, oParser)
                End If
                If sExtension = "xlsx" Then
                    InsertXlsXRuns(oDTG, oParser)
                End If
                If sExtension = "sdlt" Then
                    InsertSDLTRuns(oDTG, oParser)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the shared strings part is scanned for fields. Returns the first exception met, or
    ''' Nothing. The archive is disposed and the scratch folder cleared in every case.
    ''' </summary>
    Private Shared Function ReadXlsXRuns(oDTG As DocumentToGenerate) As Exception
        Dim oZip As ZipFile = Nothing
        Dim oException As Exception = Nothing
        Dim sFile As String = oDTG.TempFile
        Dim sTempFolder As String = CreateATempFolder(False)
        Try
            oZip = New ZipFile(sFile)
        Catch ex As Exception
            oException = ex
        End Try
        If oException Is Nothing Then
            Try
                ' The entry keeps its "xl" folder when extracted, hence the "xl\sharedStrings.xml"
                ' path below.
                oZip.ExtractSelectedEntries("sharedStrings.xml", "xl", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "xl\sharedStrings.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                If oZip IsNot Nothing Then
                    oZip.Dispose()
                    oZip = Nothing
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        ' Runs only when an earlier step failed and skipped the first dispose. Errors here are
        ' ignored so the first exception is the one returned.
        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try
        ClearFolder(sTempFolder, True)
        Return oException
    End Function

    ''' <summary>
    ''' Scans the body, numbered headers and footers, footnotes, endnotes, comments and
    ''' commentsExtended in that order. The first failure stops all later parts and is returned.
    ''' </summary>
    Private Shared Function ReadDocXRuns(oDTG As DocumentToGenerate) As Exception
        Dim oZip As ZipFile = Nothing
        Dim oException As Exception = Nothing
        Dim sFile As String = oDTG.TempFile
        ' Each call gets its own scratch folder, and parts are extracted there with overwrite.
        Dim sTempFolder As String = CreateATempFolder(False)
        Try
            oZip = New ZipFile(sFile)
        Catch ex As Exception
            oException = ex
        End Try
        If oException Is Nothing Then
            Try
                oZip.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\document.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                ' Headers are read as header1, header2 and so on. Scanning stops at the first
                ' missing number.
                Dim iHeader As Integer = 1
                Do
                    Dim sEntry As String = "header" & iHeader.ToString() & ".xml"
                    oZip.ExtractSelectedEntries(sEntry, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                    Dim sXmlPath As String = Path.Combine(sTempFolder, "word\" & sEntry)
                    If Not NetworkSecurity.FileExists(sXmlPath) Then
                        Exit Do
                    End If
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                    iHeader += 1
                Loop
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                Dim iFooter As Integer = 1
                Do
                    Dim sEntry As String = "footer" & iFooter.ToString() & ".xml"
                    oZip.ExtractSelectedEntries(sEntry, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                    Dim sXmlPath As String = Path.Combine(sTempFolder, "word\" & sEntry)
                    If Not NetworkSecurity.FileExists(sXmlPath) Then
                        Exit Do
                    End If
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                    iFooter += 1
                Loop
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                oZip.ExtractSelectedEntries("footnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\footnotes.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                oZip.ExtractSelectedEntries("endnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\endnotes.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                oZip.ExtractSelectedEntries("comments.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\comments.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                oZip.ExtractSelectedEntries("commentsExtended.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Dim sXmlPath As String = Path.Combine(sTempFolder, "word\commentsExtended.xml")
                If NetworkSecurity.FileExists(sXmlPath) Then
                    Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = sXmlPath}
                    oProcessor.ProcessXMLFields()
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        If oException Is Nothing Then
            Try
                If oZip IsNot Nothing Then
                    oZip.Dispose()
                    oZip = Nothing
                End If
            Catch ex As Exception
                oException = ex
            End Try
        End If
        Try
            If oZip IsNot Nothing Then
                oZip.Dispose()
                oZip = Nothing
            End If
        Catch ex As Exception
        End Try
        ClearFolder(sTempFolder, True)
        Return oException
    End Function

    ''' <summary>
    ''' Reads the file at FilePath directly as XML rather than TempFile. It always returns Nothing,
    ''' and any exception reaches the caller.
    ''' </summary>
    Private Shared Function ReadSDLTRuns(oDTG As DocumentToGenerate) As Exception
        Dim oProcessor As New XMLProcessor With {.oDTG = oDTG, .sPath = oDTG.FilePath}
        oProcessor.ProcessXMLFields()
        Return Nothing
    End Function
#End Region
End Class
