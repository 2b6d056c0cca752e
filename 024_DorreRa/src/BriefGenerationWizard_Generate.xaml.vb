' Produces a "mirror" of a brief's source document, either under the mirror folder or, for tracked
' documents when blob storage is in use, in a local staging folder whose contents are then
' uploaded to the brief-mirror blob container. CreateMirrorDoc first prepares the output folder,
' then obtains the source file, downloading it to a local copy in blob mode. It then dispatches on
' the file extension, either to the classic per-type mirror routines or to a single conversion to
' PDF, depending on mbClassicBriefGenerator. Any failure on that path ends in
' CreateMirrorFallback. A per-call scratch folder under the system temp path is created first and
' removed last.
Imports System.Windows.Threading
Imports System.IO
Imports System.Xml.Serialization
Imports TelleVia.DocGen
Imports KHBriefAssistant.Functions
Imports KHAzureFunctions
Imports KHNetworkSecurity
Imports Ionic.Zip

Partial Public Class BriefGenerationWizard
    Inherits System.Windows.Window

#Region " Variables "
    'allows for me to put the classic of brief into the previous version of brief gen

#End Region

#Region " Mirror Functions "

    ''' <summary>
    ''' Returns False at once only if folder preparation throws; otherwise returns the outcome after
    ''' the fallback and the upload step have run.
    ''' </summary>
    Private Function CreateMirrorDoc(oBD As BriefDocInfo) As Boolean
        BusyOrNot.SetBusy()

        Dim sFirstPath As String = oBD.MirrorOriginal
        Dim sMirrorPath As String = oBD.MirrorPath
        Dim azurestoragemirror As String = oBD.MirrorPath
        Try
            ' Local mode applies when blob storage is off or TrackReference is 0: the mirror
            ' folder is wiped and recreated, and azurestoragemirror is cleared so the upload step
            ' later is skipped.
            If Globals.UseAzureBlobStorage = False Or oBD.TrackReference = 0 Then
                If NetworkSecurity.DirectoryExists(sMirrorPath) Then
                    NetworkSecurity.DirectoryDelete(sMirrorPath, True, True)
                End If
                If Not NetworkSecurity.DirectoryExists(sMirrorPath) Then NetworkSecurity.DirectoryCreate(sMirrorPath)
                azurestoragemirror = String.Empty
            Else
                ' Blob mode builds the staging folder
                ' EvlavelTempFolderPath\MoveActionTemp\MatterUniqueID\TrackReference and empties
                ' the leaf so leftover files are not uploaded; for example, MatterUniqueID 42 and
                ' TrackReference 7 give ...\MoveActionTemp\42\7. The original MirrorPath is kept
                ' in azurestoragemirror as the blob prefix.
                If Not NetworkSecurity.DirectoryExists(Globals.EvlavelTempFolderPath) Then NetworkSecurity.DirectoryCreate(Globals.EvlavelTempFolderPath)
                If Not NetworkSecurity.DirectoryExists(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp")) Then NetworkSecurity.DirectoryCreate(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"))
                If Not NetworkSecurity.DirectoryExists(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", oBD.MatterUniqueID.ToString)) Then NetworkSecurity.DirectoryCreate(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", oBD.MatterUniqueID.ToString))
                If NetworkSecurity.DirectoryExists(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", oBD.MatterUniqueID.ToString, oBD.TrackReference.ToString)) Then NetworkSecurity.DirectoryDelete(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", oBD.MatterUniqueID.ToString, oBD.TrackReference.ToString), True, True)
                If Not NetworkSecurity.DirectoryExists(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", oBD.MatterUniqueID.ToString, oBD.TrackReference.ToString)) Then NetworkSecurity.DirectoryCreate(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", oBD.MatterUniqueID.ToString, oBD.TrackReference.ToString))
                azurestoragemirror = sMirrorPath
                sMirrorPath = IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", oBD.MatterUniqueID.ToString, oBD.TrackReference.ToString)
            End If
        Catch ex As Exception
            ' A folder error stops the method before the scratch folder exists, so there is
            ' nothing to clean up.
            Return False
        End Try


        Dim sFirstET As String = ""
        Try
            ' The extension is the text after the last dot, upper-cased: "Brief.final.docx" gives
            ' "DOCX". With no dot, LastIndexOf is -1 and the whole path is taken, which matches no
            ' case; a null path leaves the value empty.
            sFirstET = sFirstPath.Substring(sFirstPath.LastIndexOf(".") + 1).ToUpper
        Catch ex As Exception
        End Try

        ' A GUID with its hyphens stripped names a unique scratch folder for each call; only the
        ' classic routines and the fallback receive this name.
        Dim sNewFolder As String = System.Guid.NewGuid.ToString.Replace("-", "")
        Dim sTempDir As String = System.IO.Path.GetTempPath
        If Microsoft.VisualBasic.Right(sTempDir, 1) <> "\" Then sTempDir &= "\"
        sTempDir &= sNewFolder
        If Not NetworkSecurity.DirectoryExists(sTempDir) Then NetworkSecurity.DirectoryCreate(sTempDir)

        Dim bDocExists As Boolean = False
        Try
            ' The source is copied into the MoveActionTemp root, outside the per-track staging
            ' folder, so the downloaded original is not uploaded with the mirror. sFirstPath is
            ' redirected only if that local copy actually appears.
            If Globals.UseAzureBlobStorage = True And oBD.TrackReference <> 0 Then
                'If acting on a group, pull file from azure
                bDocExists = NetworkSecurity.FileExists(oBD.MatterUniqueID, oBD.TrackReference, 0, oBD.MirrorOriginal)
                If bDocExists = True Then NetworkSecurity.FileCopy(oBD.TrackReference, 0, IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", IO.Path.GetFileName(oBD.MirrorOriginal)))
                If File.Exists(IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", IO.Path.GetFileName(oBD.MirrorOriginal))) Then
                    sFirstPath = IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", IO.Path.GetFileName(oBD.MirrorOriginal))
                Else
                    bDocExists = False
                End If
            Else
                bDocExists = NetworkSecurity.FileExists(sFirstPath)
            End If
        Catch ex As Exception
            ' Any error while checking or downloading is treated as a missing source, which routes
            ' to the fallback.
            bDocExists = False
        End Try
        If bDocExists = True Then
            'no need for downloading groups isnt in here, do not need to differentiate since pages each have own image (ex. they are not overwritten if used as an attachment)
            If mbClassicBriefGenerator = True Then
                ' Each classic routine receives the source, the output folder and the scratch
                ' folder name; an unlisted extension sets False and goes to the fallback.
                Select Case sFirstET
                    Case "MSG", "OFT"
                        bDocExists = CreateMirrorMSG(sFirstPath, sMirrorPath, sNewFolder)
                    Case "PDF"
                        bDocExists = CreateMirrorPDF(sFirstPath, sMirrorPath, sNewFolder, String.Empty)
                    Case "TIF", "TIFF"
                        bDocExists = CreateMirrorTIF(sFirstPath, sMirrorPath, sNewFolder)
                    Case "DOC", "DOCX", "RTF", "TXT", "HTM", "HTML"
                        bDocExists = CreateMirrorWord(sFirstPath, sMirrorPath, sNewFolder, False)
                    Case "XLS", "XLSX", "CSV"
                        bDocExists = CreateMirrorExcel(sFirstPath, sMirrorPath, sNewFolder)
                    Case "PPT", "PPTX"
                        bDocExists = CreateMirrorPowerpoint(sFirstPath, sMirrorPath, sNewFolder)
                    Case "JPG", "JPEG", "JPE", "JIF", "GIF", "BMP", "PNG"
                        bDocExists = CreateMirrorIMG(sFirstPath, sMirrorPath, sNewFolder)
                    Case Else
                        bDocExists = False
                End Select
            Else
                ' The non-classic path accepts a wider set of types, such as ODT, EML and XPS. It
                ' converts each one into a single output named "Document" in the mirror folder and
                ' tags it with the brief's section, name, source path and track reference.
                Select Case sFirstET
                    Case "PDF", "DOC", "DOCX", "RTF", "ODT", "TXT", "XLS", "XLSX", "XLSB", "XLT", "XLTX", "XLTM", "XLSM", "ODX", "CSV", "TSV", "PNG", "JPG", "BMP", "JPEG", "JPE", "JIF", "G3N", "TIF", "TIFF", "GIF", "MSG", "EML", "HTML", "HTM", "XHTML", "MHTML", "XPS", "OXPS"
                        Dim oConvertToPDF As LanneVan.BriefInformation = Nothing
                        Dim oRetPdf As LanneVan.ConverterResult = Nothing
                        Try
                            oConvertToPDF = New LanneVan.BriefInformation()
                            oConvertToPDF.SectionName = oBD.Section
                            oConvertToPDF.SectionNumber = oBD.SectionID
                            oConvertToPDF.LastPageNumber = 0
                            oConvertToPDF.DocumentName = oBD.DocumentName

                            oConvertToPDF.OriginalFilePath = sFirstPath
                            oConvertToPDF.OriginalTrackReference = CStr(oBD.TrackReference)

                            oRetPdf = LanneVan.Pose.ConvertToPDF(sFirstPath, sMirrorPath, "Document", True, oConvertToPDF)
                            If oRetPdf.Response = LanneVan.Pose.ConverterResponse.ok Then
                                Try
                                    ' The converted file takes the source's last-write time; if
                                    ' stamping fails, the mirror is counted as failed.
                                    IO.File.SetLastWriteTime(oRetPdf.ConvertedFile, IO.File.GetLastWriteTime(sFirstPath))
                                Catch
                                    bDocExists = False
                                End Try
                            Else
                                bDocExists = False
                            End If
                        Catch
                            bDocExists = False
                        End Try
                    Case Else
                        bDocExists = False
                End Select
            End If
        End If

        ' The fallback covers a missing source, an unsupported type, a failed routine or a failed
        ' conversion, and its result decides the upload and the return value.
        If bDocExists = False Then bDocExists = CreateMirrorFallback(sFirstPath, sMirrorPath, sNewFolder, String.Empty)
        If bDocExists = True Then
            'push files to azure
            If Globals.UseAzureBlobStorage = True Then
                ' An empty azurestoragemirror means local mode, so nothing is uploaded, even with
                ' blob storage switched on.
                If Not String.IsNullOrEmpty(azurestoragemirror) Then
                    Dim pagenumber As Integer = 1
                    Dim filename As String = String.Empty
                    If mbClassicBriefGenerator = True Then
                        ' 10000 plus the page number with its first digit dropped gives a
                        ' four-digit page number: page 1 becomes "10001", then "0001", giving
                        ' Page_0001.png. Deletion proceeds page by page until the first page that
                        ' is missing, which clears the pages of a longer earlier mirror; a gap
                        ' stops the loop.
                        filename = azurestoragemirror & "\" & "Page_" & (10000 + pagenumber).ToString.Substring(1) & ".png"
                        Do While AzureFunctions.DocumentExistsInAzure(filename, Globals.AzureBlobStorageBriefMirrors).ErrorCode = AzureResult.AzureResultCode.Success
                            AzureFunctions.DeleteAzureDocument(filename, Globals.AzureBlobStorageBriefMirrors)
                            pagenumber += 1
                            filename = azurestoragemirror & "\" & "Page_" & (10000 + pagenumber).ToString.Substring(1) & ".png"
                        Loop
                    Else
                        ' The non-classic mirror is a single Document.pdf blob, replaced as a
                        ' whole.
                        filename = azurestoragemirror & "\Document.pdf"
                        If AzureFunctions.DocumentExistsInAzure(filename, Globals.AzureBlobStorageBriefMirrors).ErrorCode = AzureResult.AzureResultCode.Success Then
                            AzureFunctions.DeleteAzureDocument(filename, Globals.AzureBlobStorageBriefMirrors)
                        End If
                    End If
                    If Directory.Exists(sMirrorPath) Then
                        ' Every file in the staging folder is uploaded under the same prefix with
                        ' its file name; upload results are not checked and do not affect the
                        ' return value.
                        For Each Filecreated As String In Directory.GetFiles(sMirrorPath)
                            filename = azurestoragemirror & "\" & System.IO.Path.GetFileName(Filecreated)
                            AzureFunctions.UploadDocumentToAzure(Filecreated, filename, Globals.AzureBlobStorageBriefMirrors)
                        Next
                    End If
                End If
            End If
        End If

        ' Removing the scratch folder is best effort; errors are ignored and do not change the
        ' result.
        Try
            If NetworkSecurity.DirectoryExists(sTempDir) Then
                NetworkSecurity.DirectoryDelete(sTempDir, True)
            End If
        Catch ex As Exception
        End Try

        Return bDocExists

    End Function

#End Region

End Class
