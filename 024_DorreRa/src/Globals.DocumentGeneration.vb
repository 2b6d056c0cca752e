' Generates documents for one diary action in one of two ways, chosen by
' DotNetDocumentGeneratorActive. The in-process path asks the generator for a document list. For
' each document it records an attachment row in the database, copies the file to the path the
' database returns, and can queue the document for a chosen folder, then launches the results. The
' external path runs KHDocGen.exe, waits for it to exit, then fills any Oyez forms listed for the
' action. The Show, Change and Close progress events, the delay flag and list, and the shared Oyez
' field list carry state between GenerateDoc and the code it calls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports KHSkins.KHSkin
Imports DevExpress.Xpf.Scheduler
Imports System.Xml
Imports System.ServiceModel
Imports TelleVia
Imports KHDocManager
Imports KHNetworkSecurity

Partial Public Class Globals

#Region "Events"
    ''' <summary>
    ''' Raised once, just before the in-process loop starts, so listeners can open a progress
    ''' display before any ChangeCopyProgress arrives.
    ''' </summary>
    Public Shared Event ShowCopyProgress As ShowCopyProgressEventHandler
    ''' <summary>
    ''' Carries the current position and the total count. It is raised with the loop index before
    ''' each document and again with index + 1 once that document's database row is returned.
    ''' </summary>
    Public Shared Event ChangeCopyProgress As ChangeCopyProgressEventHandler
    ''' <summary>
    ''' Raised on the early-exit paths and at the end of both generation paths, so a listener may
    ''' receive it more than once in one call.
    ''' </summary>
    Public Shared Event CloseCopyProgress As CloseCopyProgressEventHandler
#End Region
    ''' <summary>
    ''' Public shared timestamp that the external path sets to Date.Now before the launch, after the
    ''' start, after the wait and after Oyez processing, so other code can read when the latest of
    ''' these steps ended.
    ''' </summary>
    Public Shared dGenerateOrLaunchFinished As Date

    ''' <summary>
    ''' Selects the KHDocGen.exe folder. True uses the 32bit\ClarionComponentsSAM4 subfolder beside
    ''' the running assembly, and False uses the 32bit subfolder.
    ''' </summary>
    Public Shared IsSAM4 As Boolean

    ''' <summary>
    ''' Holds the Oyez field list of the document being filled. It is set just before FillOyezForm
    ''' and cleared to Nothing right after the copy-back.
    ''' </summary>
    Private Shared moOyezFields As List(Of UDFOyezParseItem)

    ''' <summary>
    ''' Reset to False at the start of every GenerateDoc call. It is read after in-process
    ''' generation to decide whether to show the precedent delay message.
    ''' </summary>
    Private Shared mbUnnecessaryDocGenDelays As Boolean
    ''' <summary>
    ''' A fresh list is created per call. After in-process generation its entries are joined with
    ''' newlines into the explanation text shown when the user asks for detail.
    ''' </summary>
    Private Shared moDocGenDelayPrecedents As List(Of String)

    ''' <summary>
    ''' Returns False when the user cancels the folder prompt, when no documents come back, when
    ''' KHDocGen.exe is missing or when it cannot start. It returns True otherwise, even if single
    ''' documents failed and were only reported with a message.
    ''' </summary>
    Public Shared Function GenerateDoc(ByVal nActionID As Integer, ByVal sHandler As String, ByVal oOwnerWindow As Object) As Boolean
        ' Both delay fields must be reset before generation runs, because the end of the
        ' in-process path reports whatever they hold at that point.
        mbUnnecessaryDocGenDelays = False
        moDocGenDelayPrecedents = New List(Of String)
        CloseScanCaptures()
        Dim nFolderID As Integer = 0


        Dim bAskForFolder As Boolean

        Dim oDoc As New Xml.XmlDocument
        ' This document collects one copy element per generated document. It is only sent to the
        ' database when the user picked a folder at the start.
        Dim oRoot As Xml.XmlElement = oDoc.CreateElement("copydocstofolders")
        oDoc.AppendChild(oRoot)

        ' The case, client, matter and associate labels are pushed to the generator before
        ' GetDocumentsToGenerate is called, so the document list is built with this installation's
        ' labels.
        If DotNetDocumentGeneratorActive Then
            TelleVia.KHNetDocumentGenerator.CaseLabel = Globals.CaseLabel
            TelleVia.KHNetDocumentGenerator.ClientLabel = Globals.ClientLabel
            TelleVia.KHNetDocumentGenerator.MatterLabel = Globals.MatterLabel
            TelleVia.KHNetDocumentGenerator.AssociateLabel = Globals.AssociateLabel

            ' The folder is asked for once, before any document is generated. Every document from
            ' this call is then queued for the same folder ID.
            bAskForFolder = Globals.PromptForFolderWhileGenerating
            If bAskForFolder Then
                Dim oFolder As New SelectFolderDialog
                oFolder.Owner = Window.GetWindow(oOwnerWindow)
                oFolder.ShowDialog()
                ' A cancelled dialog ends the call before anything is generated or written to the
                ' database.
                If oFolder.Cancelled Then
                    RaiseEvent CloseCopyProgress()
                    Return False
                Else
                    nFolderID = oFolder.SelectedDocFolder
                End If
                oFolder = Nothing
            End If
            If Not System.Windows.Application.Current Is Nothing AndAlso Not System.Windows.Application.Current.Resources Is Nothing AndAlso System.Windows.Application.Current.Resources.Contains("MyAppSkin") Then
                Try
                    Dim o As Object = System.Windows.Application.Current.Resources("MyAppSkin")
                Catch
                End Try
            End If
            Dim oCollectionOfDocsToGenerate As List(Of DocumentToGenerate) = Nothing
            ' Nothing and an empty list are handled the same way below: progress is closed and
            ' False is returned, and SetActionGenerated is never run.
            oCollectionOfDocsToGenerate = TelleVia.KHNetDocumentGenerator.GetDocumentsToGenerate(oOwnerWindow, nActionID)

            Dim sErrorMessage As String = String.Empty

            If oCollectionOfDocsToGenerate Is Nothing Then
                RaiseEvent CloseCopyProgress()
                Return False
            End If
            If oCollectionOfDocsToGenerate.Count = 0 Then
                RaiseEvent CloseCopyProgress()
                Return False
            End If

            Dim iCurrentIndex As Integer = 0
            ' Documents are processed strictly in list order. Index 0 of the list also supplies
            ' the action subject after the loop.
            RaiseEvent ShowCopyProgress()
            Do While iCurrentIndex < oCollectionOfDocsToGenerate.Count
                RaiseEvent ChangeCopyProgress(iCurrentIndex, oCollectionOfDocsToGenerate.Count)
                Dim sPostGenerationSQL() As String = {}
                Dim sDocumentExtension As String = String.Empty
                Dim bFileExists As Boolean = False
                ' A document whose temporary file path is empty or does not exist is skipped
                ' silently. It gets no attachment row, no copy and no folder entry, and the loop
                ' moves on.
                If Not String.IsNullOrEmpty(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile) Then
                    Try
                        bFileExists = NetworkSecurity.FileExists(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile)
                    Catch
                    End Try
                End If
                If bFileExists Then
                    sDocumentExtension = Path.GetExtension(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile)
                    ' Removes the leading dot so the stored type is bare, e.g. "report.docx" gives
                    ' ".docx" and then "docx".
                    If Not String.IsNullOrEmpty(sDocumentExtension) AndAlso sDocumentExtension.Substring(0, 1) = "." Then
                        sDocumentExtension = sDocumentExtension.Substring(1)
                    End If
                    ' A PDF conversion is only used when the converter reports Response 0. In that
                    ' case TempGenFile is swapped for the converted file and the type becomes
                    ' "pdf". Any other response, or an exception, keeps the original file and
                    ' extension.
                    If oCollectionOfDocsToGenerate(iCurrentIndex).ConvertToPDF Then
                        Try
                            Dim oResult As LanneVan.ConverterResult = LanneVan.Pose.ConvertToPDF(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile, Path.GetDirectoryName(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile))
                            If oResult.Response = 0 Then
                                oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile = oResult.ConvertedFile
                                sDocumentExtension = "pdf"
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                    Dim oOutput As DataTable = Nothing

                    Try
                        ' Builds a single CreateDiaryAttachment element whose attributes describe
                        ' the new attachment: action ID, document and display names, file path,
                        ' type, class, UTC timestamps, the current handler, and fixed values for
                        ' system and source.
                        Dim oCAXML As New Xml.XmlDocument
                        Dim oCARoot As Xml.XmlElement = oCAXML.CreateElement("CreateDiaryAttachment")
                        oCAXML.AppendChild(oCARoot)
                        Dim oCAAttr As Xml.XmlAttribute = oCAXML.CreateAttribute("diaryid")
                        oCAAttr.Value = nActionID.ToString
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("name")
                        oCAAttr.Value = oCollectionOfDocsToGenerate(iCurrentIndex).Document
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("docname")
                        oCAAttr.Value = oCollectionOfDocsToGenerate(iCurrentIndex).Name
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("document")
                        oCAAttr.Value = oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("type")
                        oCAAttr.Value = sDocumentExtension
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("docclass")
                        oCAAttr.Value = oCollectionOfDocsToGenerate(iCurrentIndex).DocClass
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("dateentered")
                        ' Both timestamps are the UTC time formatted as "yyyyMMdd HH:mm:ss": year,
                        ' month and day run together, then a space and a 24-hour time.
                        oCAAttr.Value = Format(GetUTCTime(DateTime.Now), "yyyyMMdd HH:mm:ss")
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("enterby")
                        oCAAttr.Value = CurrentUser.msCurrentHandler
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("lastaccessed")
                        oCAAttr.Value = Format(GetUTCTime(DateTime.Now), "yyyyMMdd HH:mm:ss")
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("lastaccessedby")
                        oCAAttr.Value = CurrentUser.msCurrentHandler
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("system")
                        oCAAttr.Value = "N"
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("dictationfile")
                        oCAAttr.Value = String.Empty
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        oCAAttr = oCAXML.CreateAttribute("source")
                        oCAAttr.Value = "Case"
                        oCARoot.Attributes.SetNamedItem(oCAAttr)
                        ' The file's text is added as a documenttext child only when FileText
                        ' returns something non-empty. A read failure is ignored and the
                        ' attachment is created without text.
                        Try
                            Dim sFileBodyText As String = String.Empty
                            sFileBodyText = KHNetworkSecurity.NetworkSecurity.FileText(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile)
                            If Not String.IsNullOrEmpty(sFileBodyText) Then
                                Dim oDocRev As Xml.XmlElement = oCAXML.CreateElement("documenttext")
                                oDocRev.InnerText = sFileBodyText
                                oCARoot.AppendChild(oDocRev)
                            End If
                        Catch
                        End Try
                        ' A size of -1 with VarWChar passes the whole serialized XML as one
                        ' unbounded Unicode string parameter.
                        Dim oXMLParam1 As New System.Data.OleDb.OleDbParameter("pXML", OleDbType.VarWChar, -1)
                        oXMLParam1.Value = oCAXML.OuterXml
                        ' The returned row must supply CaseCode, NewTrackReference, Path and
                        ' UNCPath, which are read below. A database exception shows the NoGen
                        ' message with the document name and leaves oOutput as Nothing, so the
                        ' document is skipped.
                        oOutput = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("CreateDiaryAttachment"), New OleDb.OleDbParameter() {oXMLParam1}, True)
                    Catch ex As Exception
                        oOutput = Nothing
                        Dim oMessageButtons As New List(Of String)
                        oMessageButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        ShowMessage(oOwnerWindow, ResCode.GetResourceString("NoGen", New String() {oCollectionOfDocsToGenerate(iCurrentIndex).Name}), ResCode.GetResourceString("NoGenHeader"), MessageDialog.IconType.Exclamation, oMessageButtons, Nothing, 1)
                    End Try
                    ' An empty result skips the document. It is then not copied, not added to
                    ' the folder list, and no message is shown.
                    If Not oOutput Is Nothing AndAlso oOutput.Rows.Count = 0 Then
                        oOutput.Dispose()
                        oOutput = Nothing
                    End If
                    If Not oOutput Is Nothing Then
                        RaiseEvent ChangeCopyProgress(iCurrentIndex + 1, oCollectionOfDocsToGenerate.Count)
                        ' Only the first returned row is used. The track reference and case code
                        ' in it tie the copied file and any folder entry to the new attachment.
                        Dim oRow As DataRow = oOutput.Rows(0)
                        Dim sCaseCode As String = oRow("CaseCode").ToString
                        Dim iTrackReference As Integer = CInt(oRow("NewTrackReference"))
                        Dim sPath As String = CStr(oRow("Path"))
                        Dim sUNCPath As String = CStr(oRow("UNCPath"))
                        ' The properties are written into the temporary file before it is copied,
                        ' so both copy attempts below carry the track reference and case code.
                        DocManager.SetEvlavelDocumentProperties(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile, SiteGuid, iTrackReference.ToString, sCaseCode, "1")
                        Dim sTargetFolder As String = Path.GetDirectoryName(sUNCPath)
                        Try
                            ' The target folder is only created for file-share storage. When
                            ' UseAzureBlobStorage is set, this step is skipped, and any failure
                            ' here is ignored so the copy below decides the outcome.
                            If Not UseAzureBlobStorage Then
                                If Not NetworkSecurity.DirectoryExists(sTargetFolder) Then
                                    Try
                                        NetworkSecurity.DirectoryCreate(sTargetFolder)
                                    Catch
                                    End Try
                                End If
                            End If
                        Catch
                        End Try
                        Dim sNewExtension As String
                        Try
                            ' The extension is passed in upper case without its dot, e.g.
                            ' "\\share\case\123.docx" gives "DOCX".
                            sNewExtension = Path.GetExtension(sUNCPath)
                            If Not String.IsNullOrEmpty(sNewExtension) Then
                                If sNewExtension.Substring(0, 1) = "." Then
                                    sNewExtension = sNewExtension.Substring(1).ToUpper
                                Else
                                    sNewExtension = sNewExtension.ToUpper
                                End If
                            End If
                            ' The UNC path is tried first and the plain Path second. Only when
                            ' both copies fail is an IOException thrown, which the Catch below
                            ' turns into the NoGen message naming the UNC path.
                            If Not NSDocItem.CopyToNewPath(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile, sUNCPath, sNewExtension, iTrackReference, 0, sCaseCode, False) Then
                                If Not NSDocItem.CopyToNewPath(oCollectionOfDocsToGenerate(iCurrentIndex).TempGenFile, sPath, sNewExtension, iTrackReference, 0, sCaseCode, False) Then
                                    Throw New IOException(sUNCPath)
                                End If
                            End If
                            ' TargetUNC and GeneratedTrackReference are only set after a
                            ' successful copy. LaunchGeneratedDocuments receives the list
                            ' afterwards with these values filled in per document.
                            oCollectionOfDocsToGenerate(iCurrentIndex).TargetUNC = sUNCPath
                            oCollectionOfDocsToGenerate(iCurrentIndex).GeneratedTrackReference = iTrackReference
                            If IManageHandler.bImanageActive Then
                                IManageHandler.StoreFile(iTrackReference.ToString)
                            End If
                        Catch ex As Exception
                            Dim oMessageButtons As New List(Of String)
                            oMessageButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                            ShowMessage(oOwnerWindow, ResCode.GetResourceString("NoGen", New String() {sUNCPath}), ResCode.GetResourceString("NoGenHeader"), MessageDialog.IconType.Exclamation, oMessageButtons, Nothing, 1)
                        End Try

                        ' This entry is added whether or not the copy above succeeded, as long as
                        ' the database returned a row. Example: two documents and folder 7 give
                        ' two copy elements, each with tofolder="7".
                        If bAskForFolder Then
                            Dim oNewCopy As Xml.XmlElement = oDoc.CreateElement("copy")
                            oRoot.AppendChild(oNewCopy)
                            Dim oCopyAttr As Xml.XmlAttribute = oDoc.CreateAttribute("trackreference")
                            oCopyAttr.Value = iTrackReference.ToString
                            oNewCopy.Attributes.SetNamedItem(oCopyAttr)
                            oCopyAttr = oDoc.CreateAttribute("tofolder")
                            oCopyAttr.Value = nFolderID.ToString
                            oNewCopy.Attributes.SetNamedItem(oCopyAttr)

                        End If
                        oOutput.Dispose()
                        oOutput = Nothing
                    End If
                End If

                iCurrentIndex += 1
            Loop
            RaiseEvent CloseCopyProgress()

            ' The action is marked as generated after the loop, even when single documents were
            ' skipped or failed.
            DBCode.ExecuteNonQueryStayConnected("SetActionGenerated", New String() {nActionID.ToString})
            ' The collected XML is only sent when a folder was chosen, so without the prompt no
            ' folder copy is made.
            If bAskForFolder Then
                DBCode.ExecuteNonQueryStayConnected("CopyDocsToDocFolder", New String() {oDoc.OuterXml})
            End If
            ' Launching happens before Cleanup, so the generator's temporary state is still
            ' present while the documents are opened.
            LaunchGeneratedDocuments(oCollectionOfDocsToGenerate, oOwnerWindow)
            TelleVia.KHNetDocumentGenerator.Cleanup()
            If Not oCollectionOfDocsToGenerate Is Nothing AndAlso oCollectionOfDocsToGenerate.Count > 0 Then
                ' The subject is always taken from the first document's Name, even if that
                ' document was skipped in the loop.
                DBCode.ExecuteNonQueryStayConnected("SetGeneratedActionSubject", New String() {nActionID.ToString, oCollectionOfDocsToGenerate(0).Name})
            End If
            RaiseEvent CloseCopyProgress()
            ' The delay message offers two buttons. A choice of 2, the second button added, joins
            ' the recorded precedents one per line, e.g. "A" and "B" become "A", newline, "B", and
            ' shows them in a follow-up message.
            If mbUnnecessaryDocGenDelays Then
                Dim oMessageButtons As New List(Of String)
                oMessageButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                oMessageButtons.Add(ResCode.GetResourceString("WhatCanIDo"))
                Dim iChoice As Integer = ShowMessage(oOwnerWindow, ResCode.GetResourceString("ErrorProcessingPrecedent"), ResCode.GetResourceString("ErrorProcessingPrecedentHeader"), MessageDialog.IconType.Information, oMessageButtons, Nothing, 1)
                If iChoice = 2 Then
                    Dim sExplanation As String = String.Empty
                    For Each sRecord As String In moDocGenDelayPrecedents
                        If Not String.IsNullOrEmpty(sExplanation) Then
                            sExplanation &= vbNewLine
                        End If
                        sExplanation &= sRecord
                    Next
                    oMessageButtons = New List(Of String)
                    oMessageButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(oOwnerWindow, ResCode.GetResourceString("ErrorProcessingPrecedentExplanation", New String() {sExplanation}), ResCode.GetResourceString("ErrorProcessingPrecedentHeader"), MessageDialog.IconType.Information, oMessageButtons, Nothing, 1)
                End If
            End If
            ' True here means the in-process path ran to the end. It does not mean every document
            ' was attached and copied.
            Return True
        Else
            Dim bDocGenExist As Boolean = False
            Dim sCopyPath As String
            ' The exe path is built from the UNC form of the running assembly's folder, e.g. an
            ' assembly in C:\App gives C:\App\32bit\KHDocGen.exe, or the ClarionComponentsSAM4
            ' subfolder when IsSAM4 is set.
            If Globals.IsSAM4 Then
                sCopyPath = Path.Combine(Path.GetDirectoryName(GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly().Location)), "32bit", "ClarionComponentsSAM4")
            Else
                sCopyPath = Path.Combine(Path.GetDirectoryName(GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly().Location)), "32bit")
            End If

            ' A failed existence check counts as missing, which leads to DocGenMissing and a
            ' return of False.
            Dim s As String = Path.Combine(sCopyPath, "KHDocGen.exe")
            Try
                bDocGenExist = NetworkSecurity.FileExists(s)
            Catch

            End Try


            If Not bDocGenExist Then
                RaiseEvent CloseCopyProgress()
                DocGenMissing(oOwnerWindow)
                Return False
            Else
                Dim bConverted As Boolean
                ' Called with the folder the exe will run from, before the process is started.
                BringLocalSamUpToDate(sCopyPath)
                dGenerateOrLaunchFinished = Date.Now
                bConverted = False
                Dim oDocGen As New Process
                oDocGen.StartInfo.FileName = s
                oDocGen.StartInfo.WorkingDirectory = Globals.EvlavelProgramLocation
                ' The process is started through the shell with no output redirection. Results are
                ' only taken from the database afterwards, not from the process.
                oDocGen.StartInfo.UseShellExecute = True
                oDocGen.StartInfo.RedirectStandardOutput = False
                ' Arguments are name=value pairs separated by a space, e.g. action 42 and handler
                ' ABC give "diaryid=42 user=ABC".
                oDocGen.StartInfo.Arguments = "diaryid=" & nActionID.ToString & " user=" & sHandler
                Try
                    LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Starting KHDocGen.exe diaryid=" & nActionID.ToString & " user=" & sHandler, Nothing)
                Catch

                End Try

                Try
                    ' bConverted holds Process.Start's result. The wait below only happens when
                    ' Start returns True.
                    bConverted = oDocGen.Start
                Catch ex As Exception
                    Try
                        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Failed to start KHDocGen.exe", ex)
                    Catch
                    End Try
                    Try
                        oDocGen.Dispose()
                    Catch

                    End Try
                    RaiseEvent CloseCopyProgress()
                    ' A start failure is treated like a missing exe: it is logged, the Process is
                    ' disposed, progress is closed and False is returned.
                    DocGenMissing(oOwnerWindow)
                    Return False
                End Try
                dGenerateOrLaunchFinished = Date.Now
                If Not oDocGen Is Nothing Then
                    Try
                        ' Waiting here blocks the Oyez step until KHDocGen.exe has exited, so the
                        ' Oyez list reflects the documents it produced.
                        If bConverted Then
                            WaitForProcessToExit.DoWaitForProcessToExit(oDocGen, oOwnerWindow)
                        End If
                        Try
                            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Exited from KHDocGen.exe", Nothing)
                        Catch

                        End Try
                    Catch

                    End Try
                    ' Close and Dispose are each wrapped separately, so a failure in one does not
                    ' stop the other or the Oyez step.
                    Try
                        oDocGen.Close()
                    Catch

                    End Try
                    Try
                        oDocGen.Dispose()
                    Catch
                    End Try
                    oDocGen = Nothing
                End If
                dGenerateOrLaunchFinished = Date.Now
                Try
                    LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "after KHDocGen.exe - Oyez functionality Start", Nothing)
                Catch

                End Try
                'DO OYEZ PROCESSING HERE
                Dim oOyezOutput As DataSet = Nothing
                Dim oDocsToOyez As New List(Of OyezDocItem)
                Try
                    ' A failed query leaves oOyezOutput as Nothing, and then no Oyez forms are
                    ' filled.
                    oOyezOutput = DBCode.FillDataSetWithoutTransactionStayConnected("OyezGetDIAOyezList", New String() {nActionID.ToString})
                Catch

                End Try
                If Not oOyezOutput Is Nothing Then
                    ' The first table is only read when it has rows and all four columns
                    ' TrackReference, CaseCode, FilePath and TemplateFilePath. Otherwise the list
                    ' stays empty.
                    If Not oOyezOutput.Tables Is Nothing AndAlso
                        oOyezOutput.Tables.Count > 0 AndAlso
                        Not oOyezOutput.Tables(0).Rows Is Nothing AndAlso
                        oOyezOutput.Tables(0).Rows.Count > 0 AndAlso
                        Not oOyezOutput.Tables(0).Columns Is Nothing AndAlso
                        (oOyezOutput.Tables(0).Columns.Contains("TrackReference") And
                        oOyezOutput.Tables(0).Columns.Contains("CaseCode") And
                        oOyezOutput.Tables(0).Columns.Contains("FilePath") And
                        oOyezOutput.Tables(0).Columns.Contains("TemplateFilePath")) Then
                        For Each oRow As Object In oOyezOutput.Tables(0).Rows
                            ' Rows with a null TrackReference are skipped. CaseCode and both paths
                            ' are turned into text with ToString.
                            If Not IsDBNull(oRow.item("TrackReference")) Then
                                Dim oOyez As New OyezDocItem With {.TrackReference = oRow.item("TrackReference"), .MatterCode = oRow.item("CaseCode").ToString, .TemplateFilePath = oRow.item("TemplateFilePath").ToString, .FilePath = oRow.item("FilePath").ToString}
                                oDocsToOyez.Add(oOyez)
                            End If
                        Next
                    End If
                    Try
                        oOyezOutput.Dispose()
                    Catch
                    End Try
                    oOyezOutput = Nothing
                End If
                Dim sOyezFile As String
                Dim oOyezParseOptions As UDFParseSettings
                Dim oOyezParseItems As Dictionary(Of String, UDFParseItem)
                For Each oOyezDoc As OyezDocItem In oDocsToOyez
                    ' Documents with an empty template path are skipped. Each remaining document
                    ' gets fresh parse settings, items and fields, so nothing carries over from
                    ' the previous one.
                    If oOyezDoc.TemplateFilePath <> "" Then
                        Dim oOyezDisplayException As Exception = Nothing
                        oOyezParseOptions = New UDFParseSettings
                        oOyezParseOptions.sCase = oOyezDoc.MatterCode
                        oOyezParseOptions.nActionID = nActionID
                        oOyezParseItems = New Dictionary(Of String, UDFParseItem)
                        Dim oOyezFields As New List(Of UDFOyezParseItem)
                        ' The template is read into the parse items and the field list first.
                        ' ProcessItems then resolves the items using this document's case code and
                        ' the action ID.
                        UDFParser.ReadOyez(oOyezDoc.TemplateFilePath, oOyezParseItems, oOyezFields)
                        UDFParser.ProcessItems(oOyezParseItems, oOyezParseOptions)
                        ' The field list and the Oyez client are held in shared fields only while
                        ' this one form is filled, and both are cleared after the copy-back.
                        moOyezFields = oOyezFields
                        OyezClient = New OyezHandler.Oyez
                        sOyezFile = String.Empty
                        Try
                            ' The work file sits in the temp folder under a tick-based name that
                            ' keeps the source extension, e.g. ticks 123 and "form.pdf" give
                            ' "OYZ_123.pdf".
                            sOyezFile = Path.Combine(EvlavelTempFolderPath, "OYZ_" & System.DateTime.Now.Ticks.ToString & Path.GetExtension(oOyezDoc.FilePath))
                        Catch
                        End Try
                        If Not String.IsNullOrEmpty(sOyezFile) Then
                            ' The source is copied to the work file with overwrite on, so the form
                            ' is filled on the copy rather than on the stored file.
                            If NetworkSecurity.FileExists(oOyezDoc.FilePath) Then
                                NetworkSecurity.FileCopy(oOyezDoc.FilePath, sOyezFile, True)
                            End If
                        End If
                        Try
                            ' The same path is given as input and output, so the work file is
                            ' filled in place. An exception is kept and only rethrown after the
                            ' cleanup below.
                            OyezClient.FillOyezForm(sOyezFile, sOyezFile, True)
                        Catch ex As Exception
                            oOyezDisplayException = ex
                        End Try
                        Try
                            ' The filled work file overwrites the stored document. A failed
                            ' copy-back is ignored.
                            NetworkSecurity.FileCopy(sOyezFile, oOyezDoc.FilePath, True)
                        Catch

                        End Try

                        ' The shared state is cleared and the work file deleted before any kept
                        ' exception is rethrown, so a failing form still leaves no temporary file
                        ' behind.
                        moOyezFields = Nothing
                        OyezClient = Nothing
                        Try
                            If NetworkSecurity.FileExists(sOyezFile) Then
                                NetworkSecurity.DeleteFileHard(sOyezFile)
                            End If
                        Catch
                        End Try
                        ' A rethrown fill exception leaves GenerateDoc at this point, so later
                        ' documents in the list are not processed and the final progress event is
                        ' not raised.
                        If Not oOyezDisplayException Is Nothing Then
                            Throw oOyezDisplayException
                        End If
                    End If
                Next
                dGenerateOrLaunchFinished = Date.Now
                Try
                    LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "after KHDocGen.exe - Oyez functionality End", Nothing)
                Catch

                End Try

                RaiseEvent CloseCopyProgress()

                ' Reached once every listed Oyez form has been filled without an exception.
                Return True
            End If
        End If
    End Function

End Class
