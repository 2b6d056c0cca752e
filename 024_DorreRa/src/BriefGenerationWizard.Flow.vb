Imports System.IO
Imports System.Windows.Threading
Imports System.Xml

''' <summary>
''' The wizard's own flow, which no file held: the pages in order (program, documents checked,
''' mirrors to regenerate, render settings, mirrors made, output settings, ready), the brief
''' produced out of process by KHBrief64 (64Bit folder) from %TEMP%\LanneVanTemp\BriefRequest.xml,
''' its progress read back, and the brief recorded in the case diary.
''' </summary>
Partial Public Class BriefGenerationWizard

    Private oPageHandler As BriefGenPageHandler
    Private WithEvents mdtStart As System.Windows.Forms.Timer
    ''' <summary>
    ''' Reads KHBrief64's progress while it runs; stopped when it has ended.
    ''' </summary>
    Private WithEvents mdtBrief64 As System.Windows.Forms.Timer
    Private moBrief64 As Process
    Private mbDisposed As Boolean

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled

    ''' <param name="oSourceBrief">the brief with its sections loaded (the brief page's)</param>
    ''' <param name="nBriefID">read afresh when no brief is handed in</param>
    Public Sub New(ByVal oSourceBrief As BriefInfo, ByVal nBriefID As Integer)
        InitializeComponent()
        oBrief = oSourceBrief
        If oBrief Is Nothing Then oBrief = BriefInfo.GetBrief(nBriefID)
        Try
            msBriefPath = Path.GetDirectoryName(oBrief.Location)
        Catch
            msBriefPath = String.Empty
        End Try
        msBriefTempFolder = Globals.CreateATempFolder(False)
        If Not msBriefTempFolder.EndsWith("\") Then msBriefTempFolder &= "\"
        mnOption = briefgenerationoptions.NoSelectionMade
        oPageHandler = New BriefGenPageHandler
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.BriefProgramSelector
        DataContext = oPageHandler
    End Sub

#Region "IDialog"

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        BGenProgamSelectorNew.IsChecked = True
        cboReadyToGo.SelectedIndex = 4
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        If mdtStart IsNot Nothing Then mdtStart.Stop()
        mdtStart = Nothing
        If mdtBrief64 IsNot Nothing Then mdtBrief64.Stop()
        mdtBrief64 = Nothing
        If tmrGenProgress IsNot Nothing Then tmrGenProgress.Stop()
        tmrGenProgress = Nothing
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub BriefGenerationWizard_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AfterLoad()
    End Sub

    Private Sub BriefGenerationWizard_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        mbFormClosed = True
        KillMyTimers(True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mbDisposed Then Exit Sub
        KillMyTimers(True)
        If moBrief64 IsNot Nothing Then moBrief64.Dispose()
        moBrief64 = Nothing
        mbDisposed = True
    End Sub

#End Region

#Region "Pages"

    Private Function BriefSections() As List(Of BriefSectionItem)
        Dim oSections As New List(Of BriefSectionItem)
        If oBrief IsNot Nothing AndAlso oBrief.oSections IsNot Nothing Then
            For Each oSection As BriefSectionItem In oBrief.oSections
                ' Section 0 holds the matter's documents that are not in the brief.
                If oSection.SectionID <> 0 Then oSections.Add(oSection)
            Next
        End If
        oSections.Sort(Function(a, b) a.Sequence.CompareTo(b.Sequence))
        Return oSections
    End Function

    ''' <summary>
    ''' A document's mirror: under the brief's folder by track reference, or (blob storage) the
    ''' blob prefix matter\track reference.
    ''' </summary>
    Private Sub SetMirror(ByVal oBD As BriefDocInfo)
        oBD.MirrorOriginal = oBD.FileLocation
        If Globals.UseAzureBlobStorage AndAlso oBD.TrackReference <> 0 Then
            oBD.MirrorPath = oBD.MatterUniqueID.ToString & "\" & oBD.TrackReference.ToString
        Else
            oBD.MirrorPath = Path.Combine(msBriefPath, "Mirror", If(oBD.TrackReference <> 0, oBD.TrackReference.ToString, "R" & oBD.recordid.ToString))
        End If
        Dim sMirror As String = MirrorFile(oBD)
        oBD.MirrorUpToDate = False
        Try
            If File.Exists(sMirror) AndAlso File.Exists(oBD.MirrorOriginal) Then
                oBD.MirrorUpToDate = File.GetLastWriteTime(sMirror) >= File.GetLastWriteTime(oBD.MirrorOriginal)
            End If
        Catch
        End Try
        oBD.MirrorRegenerate = Not oBD.MirrorUpToDate
    End Sub

    ''' <summary>
    ''' The local file that stands for the document in the brief: its first page image (classic)
    ''' or its PDF copy, in the mirror folder or, for blob storage, in the local staging folder.
    ''' </summary>
    Private Function MirrorFile(ByVal oBD As BriefDocInfo) As String
        Dim sFolder As String = oBD.MirrorPath
        If Globals.UseAzureBlobStorage AndAlso oBD.TrackReference <> 0 Then
            sFolder = Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", oBD.MatterUniqueID.ToString, oBD.TrackReference.ToString)
        End If
        Return Path.Combine(sFolder, If(mbClassicBriefGenerator, "Page_0001.png", "Document.pdf"))
    End Function

    ''' <summary>
    ''' After the program is chosen: every document of the brief is checked against its mirror,
    ''' then the list of mirrors to regenerate is shown.
    ''' </summary>
    Private Sub StartBriefGenerator()
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.LoadingPage
        Dim oSections As List(Of BriefSectionItem) = BriefSections()
        Dim oContext As New CheckDocumentsContext(Nothing)
        oContext.Wizard = Me
        oContext.SectionList = oSections
        For Each oSection As BriefSectionItem In oSections
            oContext.Section = oSection
            oContext.ResetCheckProgress()
            For Each oBD As BriefDocInfo In oSection.SectionDocuments
                SetMirror(oBD)
                oContext.DocInfo = oBD
                oContext.AdvanceCheckProgress()
                Globals.FWDoEvents()
                If Globals.ClosingDown Or mbFormClosed Then Exit Sub
            Next
        Next
        oContext.ShowPreprocessingPage()
    End Sub

    ''' <summary>
    ''' The mirrors marked for regeneration are made again, section by section.
    ''' </summary>
    Private Sub ProcessDocuments()
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.ProcessDocsPage
        Dim oSections As List(Of BriefSectionItem) = BriefSections()
        pbProcessDocsSection.Value = 0
        pbProcessDocsSection.Maximum = oSections.Count
        Dim oContext As New ProcessDocsContext(Nothing)
        oContext.Wizard = Me
        For Each oSection As BriefSectionItem In oSections
            oContext.Section = oSection
            oContext.ResetProcessDocsSection()
            For Each oBD As BriefDocInfo In oSection.SectionDocuments
                oContext.DocInfo = oBD
                oContext.AdvanceProcessDocsDocument()
                Globals.FWDoEvents()
                If Globals.ClosingDown Or mbFormClosed Then Exit Sub
                If oBD.MirrorRegenerate Then
                    oBD.MirrorUpToDate = CreateMirrorDoc(oBD)
                    oBD.MirrorRegenerate = Not oBD.MirrorUpToDate
                End If
            Next
        Next
        BusyOrNot.SetBusy()
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.OutputSettingsPage
    End Sub

    Private Sub btnBGenPrepNext_Click(sender As Object, e As RoutedEventArgs) Handles btnBGenPrepNext.Click
        If mbClassicBriefGenerator Then
            oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.RenderSettingsPage
        Else
            ProcessDocuments()
        End If
    End Sub

    Private Sub btnBGenRendPrevious_Click(sender As Object, e As RoutedEventArgs) Handles btnBGenRendPrevious.Click
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.PreprocessingPage
    End Sub

    ''' <summary>
    ''' The classic mirrors are drawn at the print quality chosen.
    ''' </summary>
    Private Sub btnBGenRendNext_Click(sender As Object, e As RoutedEventArgs) Handles btnBGenRendNext.Click
        If radPrintQuality72.IsChecked Then
            KHBriefAssistant.Functions.MirrorResolution = 72
        ElseIf radPrintQuality300.IsChecked Then
            KHBriefAssistant.Functions.MirrorResolution = 300
        Else
            KHBriefAssistant.Functions.MirrorResolution = 150
        End If
        ProcessDocuments()
    End Sub

    Private Sub btnBGenOutpPrevious_Click(sender As Object, e As RoutedEventArgs) Handles btnBGenOutpPrevious.Click
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.PreprocessingPage
    End Sub

    Private Sub btnBGenOutpNext_Click(sender As Object, e As RoutedEventArgs) Handles btnBGenOutpNext.Click
        ShowReadyPage()
    End Sub

    Private Sub btnBGenReadyPrevious_Click(sender As Object, e As RoutedEventArgs) Handles btnBGenReadyPrevious.Click
        oPageHandler.CurrentPage = BriefGenPageHandler.BriefGenWizardPages.OutputSettingsPage
    End Sub

    Private Sub btnBGenReadyFinish_Click(sender As Object, e As RoutedEventArgs) Handles btnBGenReadyFinish.Click
        If cboReadyToGo.SelectedIndex < 0 Then Exit Sub
        mnOption = CType(cboReadyToGo.SelectedIndex, briefgenerationoptions)
        InitAddDocsPage()
        GenerateBrief()
    End Sub

    Private Sub btnBGenCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnBGenPrepCancel.Click, btnBGenRendCancel.Click, btnBGenOutpCancel.Click, btnBGenReadyCancel.Click
        HandleCancel()
    End Sub

#End Region

#Region "KHBrief64"

    ''' <summary>
    ''' The request KHBrief64 reads: the brief's settings and one Document per document, in section
    ''' order (or by date when that order is chosen).
    ''' </summary>
    Private Function BriefRequest() As XmlDocument
        Dim oXml As New XmlDocument
        Dim oRequest As XmlElement = oXml.CreateElement("BriefRequest")
        oXml.AppendChild(oRequest)
        Dim bWord As Boolean = mnOption = briefgenerationoptions.WordOnly OrElse mnOption = briefgenerationoptions.WordAndPDF OrElse mnOption = briefgenerationoptions.PDFOptimised OrElse mnOption = briefgenerationoptions.PDFOnly
        Dim bPDF As Boolean = mnOption = briefgenerationoptions.PDFOnly OrElse mnOption = briefgenerationoptions.WordAndPDF OrElse mnOption = briefgenerationoptions.PDFOptimised
        oRequest.SetAttribute("folder", msBriefTempFolder)
        oRequest.SetAttribute("word", XmlConvert.ToString(bWord))
        oRequest.SetAttribute("pdf", XmlConvert.ToString(bPDF))
        oRequest.SetAttribute("toc", "true")
        oRequest.SetAttribute("name", oBrief.TITLE)
        oRequest.SetAttribute("author", oBrief.Author)
        oRequest.SetAttribute("description", oBrief.DESCRIPTION)
        oRequest.SetAttribute("tocfont", cboOutputTOCFontName.Text)
        oRequest.SetAttribute("tocfontsize", cboOutputTOCFont.Text)
        oRequest.SetAttribute("toctitlebold", XmlConvert.ToString(chkOutputTOCBold.IsChecked.GetValueOrDefault()))
        oRequest.SetAttribute("tocleftalign", XmlConvert.ToString(chkOutputLeftAlignTOC.IsChecked.GetValueOrDefault()))
        oRequest.SetAttribute("tocpagebysection", XmlConvert.ToString(cboOutputPageNumbering.SelectedIndex = 1))
        oRequest.SetAttribute("toclastpage", XmlConvert.ToString(chkOutputPageTotals.IsChecked.GetValueOrDefault()))
        oRequest.SetAttribute("footer", XmlConvert.ToString(Not chkOutputNoFooter.IsChecked.GetValueOrDefault()))
        oRequest.SetAttribute("footerfont", cboOutputFooterFontName.Text)
        oRequest.SetAttribute("footerfontsize", cboOutputFooterFont.Text)
        oRequest.SetAttribute("footerbold", XmlConvert.ToString(chkOutputFooterBold.IsChecked.GetValueOrDefault()))
        oRequest.SetAttribute("footerhighcontrast", XmlConvert.ToString(chkOutputHighContrast.IsChecked.GetValueOrDefault()))
        If cbUseBespokeValues.IsChecked.GetValueOrDefault() Then
            oRequest.SetAttribute("tocsectionheader", txtAsposeBespokeTOCSectionNaming.Text)
            oRequest.SetAttribute("tocpagination", txtAsposeBespokeTOCPage.Text)
            oRequest.SetAttribute("leftfooter", txtAsposeBespokeFooter.Text)
        End If

        Dim nSection As Integer = 0
        For Each oSection As BriefSectionItem In BriefSections()
            nSection += 1
            Dim oDocs As New List(Of BriefDocInfo)(oSection.SectionDocuments)
            If cboOutputOrder.SelectedIndex = 1 Then
                oDocs.Sort(Function(a, b) a.DocumentDateTime.CompareTo(b.DocumentDateTime))
            Else
                oDocs.Sort(Function(a, b) a.SortOrder.CompareTo(b.SortOrder))
            End If
            For Each oBD As BriefDocInfo In oDocs
                ' An entry for each file the chosen generator made: the page images (classic) or the PDF.
                Dim sMirror As String = MirrorFile(oBD)
                For Each sPath As String In If(mbClassicBriefGenerator, MirrorPages(Path.GetDirectoryName(sMirror)), New List(Of String) From {sMirror})
                    Dim oDocument As XmlElement = oXml.CreateElement("Document")
                    oDocument.SetAttribute("section", nSection.ToString)
                    oDocument.SetAttribute("sectionname", oSection.Section)
                    oDocument.SetAttribute("name", oBD.DocumentName)
                    oDocument.SetAttribute("date", XmlConvert.ToString(oBD.DocumentDateTime, XmlDateTimeSerializationMode.Local))
                    oDocument.SetAttribute("path", sPath)
                    oRequest.AppendChild(oDocument)
                Next
            Next
        Next
        Return oXml
    End Function

    ''' <summary>
    ''' Writes Brief.xml (the brief as requested) into the temp folder and, unless only that is
    ''' wanted, has KHBrief64 produce Brief.pdf / Brief.docx there; the copy to storage follows.
    ''' </summary>
    Private Sub GenerateBrief()
        BGenBusy.Visibility = Visibility.Visible
        SetAddingDocumentsStatus()
        Dim oRequest As XmlDocument = BriefRequest()
        pbAddDocsDocuments.Maximum = Math.Max(1, oRequest.DocumentElement.SelectNodes("Document").Count)
        oRequest.Save(Path.Combine(msBriefTempFolder, "Brief.xml"))

        If mnOption = briefgenerationoptions.XMLOnly Then
            StartCopyToStorage()
            Exit Sub
        End If

        Dim sExe As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "64Bit", "KHBrief64.exe")
        Dim sRequestFolder As String = Path.Combine(Path.GetTempPath, "LanneVanTemp")
        Try
            If Not Directory.Exists(sRequestFolder) Then Directory.CreateDirectory(sRequestFolder)
            Dim sProgress As String = Path.Combine(sRequestFolder, "BriefProgress.xml")
            If File.Exists(sProgress) Then File.Delete(sProgress)
            oRequest.Save(Path.Combine(sRequestFolder, "BriefRequest.xml"))
            moBrief64 = Process.Start(New ProcessStartInfo(sExe) With {.UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(sExe)})
        Catch ex As Exception
            Application.LogHandledError(ex)
            BGenBusy.Visibility = Visibility.Hidden
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Me, ResCode.GetResourceString("BriefGenFailedCopy"), ResCode.GetResourceString("BriefGenFailedHeader"), MessageDialog.IconType.Exclamation, oButtons, Nothing, 1)
            ReturnToReadyPage()
            Exit Sub
        End Try
        mdtBrief64 = New System.Windows.Forms.Timer
        mdtBrief64.Interval = 500
        mdtBrief64.Start()
    End Sub

    Private Sub mdtBrief64_Tick(sender As Object, e As EventArgs) Handles mdtBrief64.Tick
        CheckBrief64Progress()
        If Globals.ClosingDown Or mbFormClosed Then
            KillMyTimers(True)
            Exit Sub
        End If
        If moBrief64 IsNot Nothing AndAlso Not moBrief64.HasExited Then Exit Sub
        mdtBrief64.Stop()
        mdtBrief64 = Nothing
        CheckBrief64Progress()
        StartCopyToStorage()
    End Sub

    Private Sub StartCopyToStorage()
        tmrGenProgress = New System.Windows.Forms.Timer
        tmrGenProgress.Interval = 100
        tmrGenProgress.Start()
    End Sub

#End Region

#Region "Case diary"

    ''' <summary>
    ''' Records the brief's files in the case diary: files already there (a track reference) take
    ''' the new copy; the others are added to the brief's action (made when there is none) and
    ''' marked as the brief's attachments. iActionID comes back as the action used.
    ''' </summary>
    Private Function CopyBriefToDiary(ByVal oSourceBrief As BriefInfo, ByRef iActionID As Integer, ByVal iPDFTrackRef As Integer, ByVal iBriefTrackRef As Integer, ByVal iXMLTrackRef As Integer, ByVal lstFiles As List(Of String), ByVal bClassic As Boolean) As Boolean
        Dim oNew As New XmlDocument
        Dim oRoot As XmlElement = oNew.CreateElement("copydocs")
        oNew.AppendChild(oRoot)
        Try
            For Each sFile As String In lstFiles
                If Not File.Exists(sFile) Then Continue For
                Dim nTrackRef As Integer
                Select Case Path.GetExtension(sFile).ToLower
                    Case ".pdf" : nTrackRef = iPDFTrackRef
                    Case ".xml" : nTrackRef = iXMLTrackRef
                    Case Else : nTrackRef = iBriefTrackRef
                End Select
                If nTrackRef <> 0 Then
                    Dim oExisting As DocumentListItem = DocumentListItem.GetDocument(nTrackRef)
                    If oExisting IsNot Nothing AndAlso Not String.IsNullOrEmpty(oExisting.FilePath) Then
                        KHNetworkSecurity.NetworkSecurity.FileCopy(sFile, oExisting.FilePath, True)
                        Continue For
                    End If
                End If
                Dim oDoc As XmlElement = oNew.CreateElement("doc")
                oDoc.SetAttribute("imdocid", String.Empty)
                oDoc.SetAttribute("trackreference", "0")
                oDoc.SetAttribute("filepath", sFile)
                oRoot.AppendChild(oDoc)
            Next
            If oRoot.ChildNodes.Count = 0 Then Return True
            If iActionID = 0 Then
                Dim sNow As String = Format(Globals.GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss")
                Dim oDS As DataSet = DBCode.FillDataSetStayConnected("CreateDefaultDocumentDiaryStep", {"1", sNow, sNow, sNow, oSourceBrief.MatterCode, CurrentUser.msCurrentHandler, CurrentUser.msCurrentHandlerTeam, oSourceBrief.TITLE, "Y", "", "", "", "", "", oSourceBrief.TITLE, "", "0", "1"})
                If oDS IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(oDS.Tables(0).Rows(0)("NewActionID")) Then
                    iActionID = CInt(oDS.Tables(0).Rows(0)("NewActionID"))
                End If
                If oDS IsNot Nothing Then oDS.Dispose()
                If iActionID = 0 Then Return False
            End If
            Return DocumentListItem.CopyDocuments(oNew.OuterXml, Nothing, iActionID, oSourceBrief, DocumentListItem.GoToWhere.Stay, String.Empty) <> 0
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return False
        End Try
    End Function

#End Region

End Class
