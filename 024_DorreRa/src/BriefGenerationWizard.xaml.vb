' Finishes a brief generation run in a WPF window. A progress reader shows the stage written to a
' BriefProgress.xml file in the temp folder, and a timer tick copies the generated files from the
' brief temp folder to their final place. The tick handler reads the brief's stored track
' references from the database. These decide whether the files go to the case diary through
' CopyBriefToDiary or are copied beside the brief's location, either on the network share or in
' Azure blob storage under MatterUniqueID\ID paths. mnOption selects which of the XML, Word and
' PDF files are handled, and the classic flag changes both the PDF handling and what is opened at
' the end. A successful run closes the window after opening the result, while failed copies point
' the user to the temp folder in Explorer.
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports KHSkins.KHSkin
Imports KHNetworkSecurity
Imports KHNetworkSecurity.NetworkSecurity
Imports KHDTSearchS
Imports obdanor.ReportWrapper
Imports KHLitera.Connector
Imports System.ComponentModel.Composition.Primitives
Imports System.Management

#If Not NoEvlavel Then
Imports NDde
#End If

Imports KHAzureFunctions
Imports KHAzureFunctions.AzureFunctions

Partial Public Class BriefGenerationWizard
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' The brief information
    ''' </summary>
    ''' <remarks></remarks>
    Private oBrief As BriefInfo

    ''' <summary>
    ''' Brief path, to check if directory exists
    ''' </summary>
    ''' <remarks></remarks>
    Private msBriefPath As String
    ''' <summary>
    ''' The brief temporary folder
    ''' </summary>
    ''' <remarks></remarks>
    Private msBriefTempFolder As String


    ''' <summary>
    ''' Classic generator flag. The timer tick reads it once and then sets it to True, and the value
    ''' it read decides whether PDFOnly also stores Word output, whether the temp PDF is launched
    ''' early and whether the PDF is opened at the end.
    ''' </summary>
    Private mbClassicBriefGenerator As Boolean

    ''' <summary>
    ''' Enum of options for generating brief
    ''' </summary>
    ''' <remarks></remarks>
    Private mnOption As briefgenerationoptions

    ''' <summary>
    ''' Windows Forms timer whose Tick runs tmrGenProgress_Tick on the thread that created it; the
    ''' handler stops, disposes and clears it on its first tick.
    ''' </summary>
    Private WithEvents tmrGenProgress As System.Windows.Forms.Timer

    'Brief Progress Rename
    Private Sub CheckBrief64Progress()
        ' Each step below returns quietly on any failure, so a missing, half-written or malformed
        ' progress file just leaves the previous progress text on screen.
        Dim sProgressFileLocation As String = String.Empty
        Try
            ' The progress file sits in a LanneVanTemp subfolder of the user's temp path; this
            ' method only reads it and never changes or deletes it.
            sProgressFileLocation = Path.Combine(Path.GetTempPath, "LanneVanTemp", "BriefProgress.xml")
        Catch ex As Exception
            Exit Sub
        End Try
        Try
            If (Not IO.File.Exists(sProgressFileLocation)) Then Exit Sub
        Catch
            Exit Sub
        End Try
        'Load Brief Progress XML 
        'Check for NodeName : Progress

        Dim xmlBriefProgress As Xml.XmlDocument = Nothing
        Try
            xmlBriefProgress = New Xml.XmlDocument
            ' Load can fail while the file is being rewritten; that case exits without touching
            ' the label.
            xmlBriefProgress.Load(sProgressFileLocation)
        Catch
            Exit Sub
        End Try
        Dim xmlcurrentNode As Xml.XmlNode = Nothing
        Try
            ' SelectSingleNode on the document itself matches only a root element named Progress,
            ' so a file with any other root gives Nothing and exits.
            xmlcurrentNode = xmlBriefProgress.SelectSingleNode("Progress")
            If (xmlcurrentNode Is Nothing) Then Exit Sub
        Catch
            Exit Sub
        End Try
        Dim attr As Xml.XmlAttribute = Nothing
        Try
            attr = xmlcurrentNode.Attributes.GetNamedItem("stage")
        Catch
            Exit Sub
        End Try
        ' A missing stage attribute leaves the message empty, and the empty string still
        ' overwrites the label text.
        Dim strMessage As String = String.Empty
        If Not (attr Is Nothing) Then
            strMessage = attr.Value
        End If
        ' Only the footer stage carries counters: stage "Adding Footer", doc "3" and docs "10"
        ' show "Adding Footer 3/10", and without docs it shows "Adding Footer 3".
        If strMessage = "Adding Footer" Then
            attr = xmlcurrentNode.Attributes.GetNamedItem("doc")
            If Not (attr Is Nothing) Then
                strMessage += " " & attr.Value
            End If
            attr = xmlcurrentNode.Attributes.GetNamedItem("docs")
            If Not (attr Is Nothing) Then
                strMessage += "/" & attr.Value
            End If
        End If
        BGenAddDocsProgress.Text = strMessage
        FWDoEvents()
    End Sub

    ''' <summary>
    ''' Performs the whole store-and-open sequence from one tick. It captures the classic flag,
    ''' stops the timer and checks the window is still open. It then copies the XML, Word and PDF
    ''' outputs as mnOption requires, optionally files them to the diary, reports the outcome and
    ''' opens or shows the result.
    ''' </summary>
    Private Sub tmrGenProgress_Tick(sender As Object, e As EventArgs) Handles tmrGenProgress.Tick
        ' The classic flag is read into bClassic before the field is set to True; every later
        ' classic decision in this handler uses this captured value.
        Dim bClassic As Boolean = mbClassicBriefGenerator
        mbClassicBriefGenerator = True

        ' Stopping and releasing the timer here keeps further ticks from re-entering this handler
        ' while the message boxes below wait on the user.
        If mbClassicBriefGenerator Then
            'Stop timer
            If Not tmrGenProgress Is Nothing Then
                Try : tmrGenProgress.Stop() : Catch : End Try
                Try : tmrGenProgress.Dispose() : Catch : End Try
                tmrGenProgress = Nothing
            End If
        End If
        SetBusy()
        ' Invoke with Render priority runs the text change synchronously on the window's
        ' dispatcher before the busy indicator is made visible.
        Dispatcher.Invoke(Sub()
                              BGenAddDocsProgress.Text = "Copying Brief to Storage. Please wait."
                          End Sub, DispatcherPriority.Render)

        BGenBusy.Visibility = Visibility.Visible
        FWDoEvents()
        SetBusy()

        ' If the window is closing or already closed, the timers are killed and nothing is copied
        ' or shown.
        If ClosingDown Or mbFormClosed Then
            Try : KillMyTimers(True) : Catch exc As Exception : End Try
            Exit Sub
        End If

        'Copy brief to network
        Dim strBriefDocument As String
        Dim strBriefLocation As String
        Dim strBriefExtLocation As String

        Dim bUpdateDiary As Boolean
        Dim lstMsgs As List(Of String)

        Dim iActionID As Integer
        Dim iPDFProcTrackRef As Integer
        Dim iXMLTrackRef As Integer
        Dim iBriefTrackRef As Integer

        ' Track references start at zero, and only a non-zero reference found in the lookup
        ' switches the run to diary mode without asking.
        bUpdateDiary = False
        lstMsgs = New List(Of String)
        iPDFProcTrackRef = 0
        iXMLTrackRef = 0
        iBriefTrackRef = 0
        iActionID = 0
        Try
            Dim lstButtons As List(Of String)
            Dim lstOkButtons As List(Of String)
            ' XML-only runs skip the database lookup and the diary: the new Brief.xml replaces the
            ' one in msBriefPath, and any copy failure is rethrown to the outer Catch, which
            ' reports it and closes the window.
            If mnOption = briefgenerationoptions.XMLOnly Then
                Try
                    If NetworkSecurity.FileExists(Path.Combine(msBriefPath, "Brief.xml")) Then
                        Try : NetworkSecurity.DeleteFileHard(Path.Combine(msBriefPath, "Brief.xml")) : Catch : End Try
                    End If
                    NetworkSecurity.FileCopy(Path.Combine(msBriefTempFolder, "Brief.xml"), Path.Combine(msBriefPath, "Brief.xml"))
                Catch ex As Exception
                    Throw

                End Try

                ' Here strBriefLocation is Location with its extension removed, so X\Brief.pdf
                ' becomes X\Brief; the Word and PDF blocks below do not run for XMLOnly.
                strBriefLocation = oBrief.Location.Substring(0, oBrief.Location.Length - Path.GetExtension(oBrief.Location).Length)
            Else
                ' OleDb binds parameters by position, so the array order BriefID then DocumentType
                ' must follow the placeholder order in the GetBriefLocation statement.
                Dim prmBriefID As New OleDb.OleDbParameter("BriefID", OleDb.OleDbType.Integer)
                prmBriefID.Value = oBrief.ID

                Dim prmDocumentType As New OleDb.OleDbParameter("DocumentType", OleDb.OleDbType.Integer)
                prmDocumentType.Value = 0

                Dim prmS(1) As OleDb.OleDbParameter
                prmS(0) = prmBriefID
                prmS(1) = prmDocumentType

                Dim dt As DataSet = Nothing
                Try
                    ' A failed lookup is rethrown and reaches the outer Catch, which reports a
                    ' copy failure and closes the window.
                    dt = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetBriefLocation"), prmS, True)
                Catch
                    Throw
                End Try

                If Not dt Is Nothing Then
                    If Not dt.Tables Is Nothing AndAlso dt.Tables.Count > 0 AndAlso Not dt.Tables(0).Rows Is Nothing AndAlso dt.Tables(0).Rows.Count > 0 Then
                        ' Each row with both FilePath and TrackReference is sorted by a substring
                        ' test on the lower-cased path: ".pdf" anywhere in it sets the PDF
                        ' reference, otherwise ".xml" sets the XML one, and anything else sets the
                        ' brief reference. A later row of the same kind overwrites an earlier one,
                        ' and ActionID comes from the last row read whose reference is non-zero.
                        For Each dr As DataRow In dt.Tables(0).Rows

                            If Not dr.IsNull("FilePath") Then
                                strBriefExtLocation = dr("FilePath")
                                If Not dr.IsNull("TrackReference") Then
                                    If strBriefExtLocation.ToLower.IndexOf(".pdf") > -1 Then
                                        iPDFProcTrackRef = dr("TrackReference")
                                        If iPDFProcTrackRef <> 0 Then iActionID = dr("ActionID")
                                    ElseIf strBriefExtLocation.ToLower.IndexOf(".xml") > -1 Then
                                        iXMLTrackRef = dr("TrackReference")
                                        If iXMLTrackRef <> 0 Then iActionID = dr("ActionID")
                                    Else
                                        iBriefTrackRef = dr("TrackReference")
                                        If iBriefTrackRef <> 0 Then iActionID = dr("ActionID")
                                    End If
                                End If
                            End If
                        Next
                    End If
                    'Mark the dataset as Nothing to release
                    Try
                        ' The dataset is disposed as soon as the references are read, and errors
                        ' from disposal are ignored.
                        dt.Dispose()
                    Catch
                    End Try
                    dt = Nothing
                End If

                If iBriefTrackRef <> 0 Or iPDFProcTrackRef <> 0 Or iXMLTrackRef <> 0 Then
                    bUpdateDiary = True
                End If

                ' With no stored references the user is asked. A result of 1 (Yes is listed first)
                ' turns diary mode on, and any other result keeps the plain file copy.
                If Not bUpdateDiary Then
                    lstButtons = New List(Of String)
                    lstButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                    lstButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                    Dim iMsgResult As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefCopyCaseDiary"), GetResourceString("BriefCopyCaseDiaryHeader"), MessageDialog.IconType.Question, lstButtons, Nothing, 1)
                    If iMsgResult = 1 Then bUpdateDiary = True
                End If

                ' Outside classic mode, when not filing to the diary, the temp PDF is launched
                ' right away; the opening step at the end opens nothing for non-classic runs that
                ' have a PDFVersion unless the option is WordOnly.
                If Not bClassic AndAlso mnOption <> briefgenerationoptions.XMLOnly AndAlso Not bUpdateDiary Then
                    SimpleLaunch(Window.GetWindow(Me), Path.Combine(msBriefTempFolder, "Brief.pdf"))
                End If

                Try
                    ' On a network share the old Brief.xml in msBriefPath is removed, and any
                    ' error, including one from the existence check, is ignored.
                    If Not UseAzureBlobStorage Then
                        If NetworkSecurity.FileExists(Path.Combine(msBriefPath, "Brief.xml")) Then
                            Try : NetworkSecurity.DeleteFileHard(Path.Combine(msBriefPath, "Brief.xml")) : Catch : End Try
                        End If
                    End If
                Catch ex As Exception

                End Try
                strBriefLocation = oBrief.Location
                ' Outside diary mode the XML is stored next to the brief: on the share as Location
                ' with its extension swapped for .xml, or in Azure as MatterUniqueID\ID.xml after
                ' any existing blob is deleted. Failures are swallowed, so a missing XML copy does
                ' not stop the Word and PDF steps.
                If (Not bUpdateDiary) Then
                    Try
                        If Not UseAzureBlobStorage Then
                            NetworkSecurity.FileCopy(Path.Combine(msBriefTempFolder, "Brief.xml"), strBriefLocation.Substring(0, strBriefLocation.LastIndexOf(".")) & ".xml", True)
                        Else
                            Dim strUploadPath As String = oBrief.MatterUniqueID.ToString & "\" & oBrief.ID.ToString & ".xml"
                            If AzureFunctions.DocumentExistsInAzure(strUploadPath, AzureBlobStorageBriefs).ErrorCode = AzureResult.AzureResultCode.Success Then
                                'File already exists online, so delete it to avoid potential conflicts.
                                AzureFunctions.DeleteAzureDocument(strUploadPath, AzureBlobStorageBriefs)
                            End If
                            AzureFunctions.UploadDocumentToAzure(Path.Combine(msBriefTempFolder, "Brief.xml"), strUploadPath, AzureBlobStorageBriefs)
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    ' In diary mode no copy is made here; the path is queued in lstMsgs for
                    ' CopyBriefToDiary, together with the Word and PDF temp paths added below.
                    lstMsgs.Add(Path.Combine(msBriefTempFolder, "Brief.xml"))
                End If

                ' Existing files at Location and at its .docx sibling are removed before the new
                ' copies are written. Location must contain a dot, because LastIndexOf returning
                ' -1 makes Substring throw, and that sends the run to the outer Catch.
                If Not UseAzureBlobStorage Then
                    'Delete PDF and DOC files - not needed at this stage
                    If NetworkSecurity.FileExists(strBriefLocation) Then
                        Try : NetworkSecurity.DeleteFileHard(strBriefLocation) : Catch ex As Exception : End Try
                    End If

                    'Delete PDF and DOC files - not needed at this stage
                    If NetworkSecurity.FileExists(strBriefLocation.Substring(0, strBriefLocation.LastIndexOf(".")) & ".docx") Then
                        Try : NetworkSecurity.DeleteFileHard(strBriefLocation.Substring(0, strBriefLocation.LastIndexOf(".")) & ".docx") : Catch ex As Exception : End Try
                    End If
                End If

            End If
            BGenBusy.Visibility = Visibility.Visible
            ' Word output is handled for WordOnly, WordAndPDF, PDFOptimised and, outside classic
            ' mode, PDFOnly.
            If (mnOption = briefgenerationoptions.WordOnly Or mnOption = briefgenerationoptions.WordAndPDF Or mnOption = briefgenerationoptions.PDFOptimised Or (mnOption = briefgenerationoptions.PDFOnly And Not bClassic)) Then
                ' msBriefTempFolder is joined by plain concatenation here, so it must end with a
                ' path separator for the Brief.docx path to be right.
                strBriefDocument = msBriefTempFolder & "Brief.docx"
                ' A missing temp document stops the handler with a message; the window stays open,
                ' and nothing further is copied or filed to the diary.
                If Not NetworkSecurity.FileExists(strBriefDocument) Then
                    BGenBusy.Visibility = Visibility.Hidden
                    lstButtons = New List(Of String)
                    lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefNotStoredTemp", {strBriefDocument}), GetResourceString("BriefNotStoredHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                    Exit Sub
                Else
                    lstMsgs.Add(strBriefDocument)
                End If
                If Not bUpdateDiary Then
                    Dim bSuccess As Boolean
                    ' A successful copy or upload ends the loop. A failed share copy offers Retry
                    ' only when a file already exists at the target .docx path: a result of 1
                    ' repeats the copy, and Cancel, or no file at the target, ends the loop. The
                    ' existence check after the loop then decides whether failure is reported.
                    ' Azure errors are not caught here and reach the outer Catch.
                    Do
                        bSuccess = False
                        If Not UseAzureBlobStorage Then
                            Try
                                NetworkSecurity.FileCopy(strBriefDocument, strBriefLocation.Substring(0, strBriefLocation.LastIndexOf(".")) & ".docx", True)
                                bSuccess = True
                            Catch ex As Exception
                            End Try
                        Else
                            Dim strUploadPath As String = oBrief.MatterUniqueID.ToString & "\" & oBrief.ID.ToString & ".docx"
                            If AzureFunctions.DocumentExistsInAzure(strUploadPath, AzureBlobStorageBriefs).ErrorCode = AzureResult.AzureResultCode.Success Then
                                'File already exists online, so delete it to avoid potential conflicts.
                                AzureFunctions.DeleteAzureDocument(strUploadPath, AzureBlobStorageBriefs)
                            End If
                            AzureFunctions.UploadDocumentToAzure(strBriefDocument, strUploadPath, AzureBlobStorageBriefs)
                            bSuccess = True
                        End If
                        If Not bSuccess Then
                            If NetworkSecurity.FileExists(strBriefLocation.Substring(0, strBriefLocation.LastIndexOf(".")) & ".docx") Then
                                lstButtons = New List(Of String)
                                lstButtons.Add(GetResourceString("CopyBriefRetry"))
                                lstButtons.Add(GetResourceString("CopyBriefCancel"))
                                Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("UnableToCopyBriefDoc"), GetResourceString("UnableToCopyBriefHeader"), MessageDialog.IconType.Question, lstButtons, Nothing, 1)
                                If imr <> 1 Then Exit Do
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Loop
                    ' The outcome is confirmed by looking for the stored file rather than trusting
                    ' the loop. If it is absent, the user is told, the temp folder is opened in
                    ' Explorer so the local copy can be found, and the handler stops without
                    ' closing the window.
                    If UseAzureBlobStorage Then
                        If AzureFunctions.DocumentExistsInAzure(oBrief.MatterUniqueID.ToString & "\" & oBrief.ID.ToString & ".docx", AzureBlobStorageBriefs).ErrorCode <> AzureResult.AzureResultCode.Success Then
                            lstButtons = New List(Of String)
                            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedCopy"), GetResourceString("BriefGenFailedHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                            imr = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedLocal"), GetResourceString("BriefGenFailedLocalHeader"), MessageDialog.IconType.Information, lstButtons, Nothing, 1)
                            System.Diagnostics.Process.Start("explorer.exe", msBriefTempFolder)
                            Exit Sub
                        End If
                    Else
                        If Not NetworkSecurity.FileExists(strBriefLocation.Substring(0, strBriefLocation.LastIndexOf(".")) & ".docx") Then
                            lstButtons = New List(Of String)
                            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedCopy"), GetResourceString("BriefGenFailedHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                            imr = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedLocal"), GetResourceString("BriefGenFailedLocalHeader"), MessageDialog.IconType.Information, lstButtons, Nothing, 1)
                            System.Diagnostics.Process.Start("explorer.exe", msBriefTempFolder)
                            Exit Sub
                        End If
                    End If

                End If

            End If

            ' PDF output is handled for PDFOnly, WordAndPDF and PDFOptimised; its temp path is
            ' queued for the diary before the file's existence is checked.
            If (mnOption = briefgenerationoptions.PDFOnly Or mnOption = briefgenerationoptions.WordAndPDF Or mnOption = briefgenerationoptions.PDFOptimised) Then
                strBriefDocument = msBriefTempFolder & "Brief.pdf"
                lstMsgs.Add(strBriefDocument)
                If Not NetworkSecurity.FileExists(strBriefDocument) Then
                    lstButtons = New List(Of String)
                    lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefNotStoredTemp", {strBriefDocument}), GetResourceString("BriefNotStoredHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                    Exit Sub
                Else
                    BGenBusy.Visibility = Visibility.Visible
                    If Not bUpdateDiary Then
                        Dim bSuccess As Boolean
                        ' Same retry rules as the Word loop, with the existing-target test made on
                        ' Location itself.
                        Do
                            bSuccess = False
                            If Not UseAzureBlobStorage Then
                                Try
                                    ' The PDF is written to Location itself, with no extension
                                    ' change, overwriting any file already there.
                                    NetworkSecurity.FileCopy(strBriefDocument, strBriefLocation, True)
                                    bSuccess = True
                                Catch ex As Exception
                                End Try
                            Else
                                Dim strUploadPath As String = oBrief.MatterUniqueID.ToString & "\" & oBrief.ID.ToString & ".pdf"
                                If AzureFunctions.DocumentExistsInAzure(strUploadPath, AzureBlobStorageBriefs).ErrorCode = AzureResult.AzureResultCode.Success Then
                                    'File already exists online, so delete it to avoid potential conflicts.
                                    AzureFunctions.DeleteAzureDocument(strUploadPath, AzureBlobStorageBriefs)
                                End If
                                AzureFunctions.UploadDocumentToAzure(strBriefDocument, strUploadPath, AzureBlobStorageBriefs)
                                bSuccess = True
                            End If
                            If Not bSuccess Then
                                If NetworkSecurity.FileExists(strBriefLocation) Then
                                    lstButtons = New List(Of String)
                                    lstButtons.Add(GetResourceString("CopyBriefRetry"))
                                    lstButtons.Add(GetResourceString("CopyBriefCancel"))
                                    Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("UnableToCopyBriefPDF"), GetResourceString("UnableToCopyBriefHeader"), MessageDialog.IconType.Question, lstButtons, Nothing, 1)
                                    If imr <> 1 Then Exit Do
                                Else
                                    Exit Do
                                End If
                            Else
                                Exit Do
                            End If
                        Loop

                        ' Same verification as for the Word file, except that the busy indicator
                        ' is also hidden before stopping.
                        If UseAzureBlobStorage Then
                            If AzureFunctions.DocumentExistsInAzure(oBrief.MatterUniqueID.ToString & "\" & oBrief.ID.ToString & ".pdf", AzureBlobStorageBriefs).ErrorCode <> AzureResult.AzureResultCode.Success Then
                                lstButtons = New List(Of String)
                                lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedCopy"), GetResourceString("BriefGenFailedHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                                imr = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedLocal"), GetResourceString("BriefGenFailedLocalHeader"), MessageDialog.IconType.Information, lstButtons, Nothing, 1)
                                System.Diagnostics.Process.Start("explorer.exe", msBriefTempFolder)
                                BGenBusy.Visibility = Visibility.Hidden
                                Exit Sub
                            End If
                        Else
                            If Not NetworkSecurity.FileExists(strBriefLocation) Then
                                lstButtons = New List(Of String)
                                lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedCopy"), GetResourceString("BriefGenFailedHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                                imr = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedLocal"), GetResourceString("BriefGenFailedLocalHeader"), MessageDialog.IconType.Information, lstButtons, Nothing, 1)
                                System.Diagnostics.Process.Start("explorer.exe", msBriefTempFolder)
                                BGenBusy.Visibility = Visibility.Hidden
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If

            ' In Azure mode, non-classic runs remove any MatterUniqueID\ID.doc blob left under
            ' this brief; errors from the check or the delete are ignored.
            If UseAzureBlobStorage Then
                If Not bClassic Then
                    Dim strUploadPath As String = oBrief.MatterUniqueID.ToString & "\" & oBrief.ID.ToString & ".doc"
                    Try
                        If AzureFunctions.DocumentExistsInAzure(strUploadPath, AzureBlobStorageBriefs).ErrorCode = AzureResult.AzureResultCode.Success Then
                            'File already exists online, so delete it to avoid potential conflicts.
                            AzureFunctions.DeleteAzureDocument(strUploadPath, AzureBlobStorageBriefs)
                        End If
                    Catch
                    End Try
                End If
            End If

            ' Diary mode passes the brief, the ActionID found, the three track references, the
            ' queued temp paths and the classic flag to CopyBriefToDiary. False leaves the window
            ' open with a failure message; on success the brief takes that ActionID, which is
            ' still 0 when diary mode came from the user's Yes.
            If bUpdateDiary = True Then
                If Not CopyBriefToDiary(oBrief, iActionID, iPDFProcTrackRef, iBriefTrackRef, iXMLTrackRef, lstMsgs, bClassic) Then
                    lstButtons = New List(Of String)
                    lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedDiary"), GetResourceString("BriefGenFailedHeader"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
                    BGenBusy.Visibility = Visibility.Hidden
                    Exit Sub
                End If
                oBrief.ActionID = iActionID
            End If
            BGenBusy.Visibility = Visibility.Hidden

            'Brief copied, so open for user/ show in folder
            lstOkButtons = New List(Of String)
            lstOkButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ' The success message is shown before any document is opened, and the window closes
            ' only after the opening step.
            Dim imsgr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefGenSuccess"), GetResourceString("BriefGenSuccessHeader"), MessageDialog.IconType.Information, lstOkButtons, Nothing, 1)
            'Open pdf brief if mnoption is not "WordOnly" else open .Doc, or just .Pdf if no .doc is available.

            If mnOption = briefgenerationoptions.XMLOnly Then
                If String.IsNullOrEmpty(oBrief.Folder) Then
                    If Not String.IsNullOrEmpty(msBriefPath) AndAlso NetworkSecurity.DirectoryExists(msBriefPath) Then
                        BriefInfo.OpenBriefFolder(msBriefPath, GetWindow(Me))
                    End If
                Else
                    BriefInfo.OpenBriefFolder(oBrief.Folder, GetWindow(Me))
                End If
            ElseIf mnOption = briefgenerationoptions.WordOnly Then
                If String.IsNullOrEmpty(oBrief.WordVersion) Then
                    oBrief.OpenDoc(BriefInfo.BriefDocType.PDF, GetWindow(Me))
                Else
                    oBrief.OpenDoc(BriefInfo.BriefDocType.Word, GetWindow(Me))
                End If
            ElseIf oBrief.PDFVersion = "" Then
                oBrief.OpenDoc(BriefInfo.BriefDocType.Word, GetWindow(Me))
            ElseIf bClassic Then
                oBrief.OpenDoc(BriefInfo.BriefDocType.PDF, GetWindow(Me))
            End If

            Close()
        Catch ex As Exception
            'Unable to locate document stored at temp location, so close down and disable.
            Dim lstErrorButtons As New List(Of String)
            ' Any exception thrown above, such as the rethrown XML copy error, a database failure
            ' or an Azure call failure, is reported as a failed copy. The temp folder is then
            ' shown so the generated files can still be found, and the window is closed.
            lstErrorButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim imr As Integer = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedCopy"), GetResourceString("BriefGenFailedHeader"), MessageDialog.IconType.Exclamation, lstErrorButtons, Nothing, 1)
            imr = ShowMessage(GetWindow(Me), GetResourceString("BriefGenFailedLocal"), GetResourceString("BriefGenFailedLocalHeader"), MessageDialog.IconType.Information, lstErrorButtons, Nothing, 1)
            System.Diagnostics.Process.Start("explorer.exe", msBriefTempFolder)
            Close()
        End Try

    End Sub

End Class
