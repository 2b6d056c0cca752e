' Handles several jobs for the task screen on TasksMain. It exports the task grid to PDF, text,
' RTF or Excel and opens the result, and it fills in the team on processed delegations that have
' none. It also loads diary attachments into a document viewer, saves the dock layout, and
' supplies icons for unbound grid columns. Database work goes through DBCode.moKHD with SQL text
' looked up by key from ResCode, so each method builds positional OleDb parameters in the order
' its statement expects. DiaryAttachmentgridbind and Generate_OpenDoc share moDocumentProcessor:
' the first call that runs creates it, and each later call appends to its Documents list instead
' of replacing it. Most errors are caught here and then logged or shown with ShowMessage, not
' rethrown.
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.Threading
Imports KHNetworkSecurity
Imports System.Windows.Threading
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports System.Windows.Media.Effects
Imports System.Windows.Media
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports System.Linq
Imports KHPreviewControl
Imports DevExpress.XtraPrinting
Imports KHSkins.KHSkin

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm

#Region "Variables"
#End Region

#Region "Controls"
#End Region

#Region " Save Grid File "
    ''' <summary>
    ''' FileType picks both the dialog filter and the export routine: 0 is PDF, 1 text, 2 RTF and 3
    ''' Excel. Any other value sets no filter and exports nothing, yet a chosen path that already
    ''' exists is still opened afterwards.
    ''' </summary>
    Public Sub SaveFile(ByVal FileType As Integer)
        Try
            Dim oSaveFileDialog As New Forms.SaveFileDialog
            ' FilterIndex is one-based, so for the Excel filter, which has two entries, 2
            ' preselects the .xlsx entry.
            oSaveFileDialog.FilterIndex = 2
            oSaveFileDialog.RestoreDirectory = True
            '0=pdf
            '1=text
            '2=rtf
            '3=excel
            Select Case FileType
                Case 0
                    oSaveFileDialog.Filter = "PDF Files|*.pdf"
                Case 1
                    oSaveFileDialog.Filter = "TEXT Files|*.txt"
                Case 2
                    oSaveFileDialog.Filter = "RTF Files|*.rtf"
                Case 3
                    oSaveFileDialog.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select

            ' The WPF window is passed through Win32Wrapper as the owner of the WinForms dialog.
            ' Nothing is exported unless the user confirms with OK.
            If oSaveFileDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Forms.DialogResult.OK Then
                Dim sPath As String = ""
                sPath = oSaveFileDialog.FileName

                ' AllowBestFit is set to True only for the export. It is set back to False both
                ' after the export and in the Catch block, so a failed export does not leave it
                ' on.
                dxgTaskView.AllowBestFit = True

                '0=pdf
                '1=text
                '2=rtf
                '3=excel
                Select Case FileType
                    Case 0
                        Dim oPreview As New DocumentPreview()
                        ' PDF goes through a PrintableControlLink instead of a direct grid export
                        ' so that page setup can be applied: landscape, B4, and one page wide.
                        ' CreateDocument must run before ExportToPdf so that there is a built
                        ' document to write.
                        Dim bcllink = New PrintableControlLink(dxgTaskView)
                        bcllink.Landscape = True
                        bcllink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        bcllink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        bcllink.CreateDocument()
                        bcllink.ExportToPdf(sPath)
                    Case 1
                        ' Text export writes straight from the grid, with no page setup.
                        dxgTaskView.ExportToText(sPath)
                    Case 2
                        Dim oPreview As New DocumentPreview()
                        ' RTF uses the same link setup as PDF, so both formats get the same page
                        ' layout; only the final export call differs.
                        Dim bcllink = New PrintableControlLink(dxgTaskView)
                        bcllink.Landscape = True
                        bcllink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        bcllink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        bcllink.CreateDocument()
                        bcllink.ExportToRtf(sPath)

                    Case 3
                        Dim sSplitgridfilename As String()
                        ' The format is read from the text after the last dot of the chosen path,
                        ' compared in lower case. For example, Tasks.v2.XLS gives XLS, then xls,
                        ' so the xls export runs. Any other ending, including a path with no dot,
                        ' goes to the xlsx branch.
                        sSplitgridfilename = sPath.Split(".")

                        If sSplitgridfilename(sSplitgridfilename.Length - 1).ToLower() = "xls" Then
                            dxgTaskView.ExportToXls(sPath)
                        Else
                            Dim view = TryCast(dxgDiary.View, TableView)
                            ' The xlsx options write a single file, export cell values rather than
                            ' display text, and show grid lines.
                            view.ExportToXlsx(sPath, New XlsxExportOptions() With {
                            .ExportMode = XlsxExportMode.SingleFile,
                            .TextExportMode = TextExportMode.Value, .ShowGridLines = True})
                        End If
                End Select
                ' Open the saved file.
                Dim patharray As String()
                patharray = sPath.Split("\")
                ' The saved file is opened with its associated program only when
                ' NetworkSecurity.FileExists finds it at the trimmed path.
                If (NetworkSecurity.FileExists(sPath.Trim())) Then
                    System.Diagnostics.Process.Start(sPath)
                End If

                dxgTaskView.AllowBestFit = False
            End If
        Catch ex As Exception
            dxgTaskView.AllowBestFit = False
            Dim saMsgButton As New List(Of String)
            saMsgButton.Add(GetResourceString("OkButton"))

            ' Any failure in the dialog, the export or the launch ends with a single OK-button
            ' message. The exception itself is not logged here.
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCannotCreate"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, saMsgButton, Nothing, 1)
        End Try
    End Sub
#End Region
#Region " Update Delegation "
    ''' <summary>
    ''' Fetches the delegations for actionid, passing ASSIGNNO 0 and STATUS 2 to the fetch
    ''' statement. Each row whose DELTYPE is Processed and whose TEAM is empty is then updated with
    ''' the current handler's team and the current date and time.
    ''' </summary>
    Public Sub Updatedelegation(ByVal actionid As Integer)

        ' moParams(2) declares an upper bound of 2, which makes three parameters. OleDb binds them
        ' by position, so their order must match the placeholders in CCFetchDiaryDelegations.
        Dim moParams(2) As OleDbParameter

        moParams(0) = New OleDbParameter("@ACTIONID", CType(actionid, Integer))
        moParams(1) = New OleDbParameter("@ASSIGNNO", CType(0, Integer))
        moParams(2) = New OleDbParameter("@STATUS", CType(2, Integer))

        Dim dtedit As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryDelegations"), moParams)

        For Each dts As DataRow In dtedit.Rows
            ' DELTYPE is trimmed before the comparison and the match is case-sensitive, so "
            ' Processed " matches but "processed" does not.
            If dts("DELTYPE").ToString.Trim = "Processed" Then
                ' Rows that already have a team are left alone, so running this again does not
                ' overwrite a team that was set before.
                If dts("TEAM") Is Nothing OrElse IsDBNull(dts("TEAM")) Then
                    Dim moParamsUpdatedelegation(6) As OleDbParameter
                    moParamsUpdatedelegation(0) = New OleDbParameter("@AssignNo", dts("ASSIGNNO"))
                    moParamsUpdatedelegation(1) = New OleDbParameter("@TEAM", CurrentUser.msCurrentHandlerTeam)
                    ' The date is written as an eight-digit year-month-day string rather than as a
                    ' date value.
                    moParamsUpdatedelegation(2) = New OleDbParameter("@DATE", DateTime.Now.ToString("yyyyMMdd"))
                    moParamsUpdatedelegation(3) = New OleDbParameter("@TIME", ConvertToShortTime(DateTime.Now))
                    ' The due date and due time get the same values as @DATE and @TIME, both taken
                    ' from DateTime.Now at the moment the row's parameters are built.
                    moParamsUpdatedelegation(4) = New OleDbParameter("@DUEDATE", DateTime.Now.ToString("yyyyMMdd"))
                    moParamsUpdatedelegation(5) = New OleDbParameter("@DUETIME", ConvertToShortTime(DateTime.Now))
                    moParamsUpdatedelegation(6) = New OleDbParameter("@STATUS", 2)
                    ' Each qualifying row is updated in its own call. This method has no Try, so
                    ' an exception goes to the caller, and rows already updated earlier in the
                    ' loop stay updated.
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CCUpdateDiaryDelegations"), moParamsUpdatedelegation, True)
                End If
            End If

        Next

    End Sub
#End Region
#Region " Diary Attachment "
    ''' <summary>
    ''' Collects every attachment of the diary entry whose file can be found, shows a message for
    ''' each one that cannot, and passes the list to the shared document processor.
    ''' </summary>
    Public Sub DiaryAttachmentgridbind(ByVal id As Integer)
        Try
            Dim moParams(0) As OleDb.OleDbParameter
            moParams(0) = New OleDbParameter("@DIARYID", id)


            Dim dtTable As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), moParams)

            Dim aDocs As New List(Of NSDocItem)
            For Each dtRow As DataRow In dtTable.Rows
                Dim sPath As String = dtRow("LFILEPATH").ToString.Trim
                If sPath <> Nothing Then
                    ' This check also receives the track reference and 0, unlike the path-only
                    ' check in Generate_OpenDoc. CInt throws if TRACKREFERENCE is not numeric; the
                    ' outer Catch then ends the whole load, and DocumentOpen is not called.
                    If NetworkSecurity.FileExists(CInt(dtRow("TRACKREFERENCE")), 0, sPath.Trim()) Then
                        Dim nsdocitem As New NSDocItem
                        nsdocitem.IMDocID = (dtRow("IMDocID"))
                        nsdocitem.FilePath = dtRow("LFILEPATH").ToString.Trim()
                        nsdocitem.Type = dtRow("TYPE").ToString.Trim().ToUpper
                        nsdocitem.DocumentName = dtRow("NAME").ToString.Trim
                        nsdocitem.TrackReference = dtRow("TRACKREFERENCE").ToString.Trim
                        aDocs.Add(nsdocitem)
                    Else
                        Dim saMsgButton As New List(Of String)
                        saMsgButton.Add(GetResourceString("OkButton"))
                        ' The message shows the FILEPATH column, while the existence check used
                        ' LFILEPATH. One dialog appears for each missing file.
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFoundWithPath", {CStr(dtRow("FILEPATH"))}), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, saMsgButton, Nothing, 1)
                    End If
                End If
            Next

            ' The processor is created once for this control and then reused. OwnerWindow and the
            ' temp folder are set only when it is created.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor
                moDocumentProcessor.OwnerWindow = Me.OwnerWindow
                moDocumentProcessor.msTempFolder = CreateATempFolder(False)
            End If

            ' Documents build up across calls because later loads append rather than replace.
            ' Loading the same diary twice therefore adds its documents to the list a second time.
            If moDocumentProcessor.Documents Is Nothing Then
                moDocumentProcessor.Documents = aDocs
            Else
                For Each d As NSDocItem In aDocs
                    moDocumentProcessor.Documents.Add(d)
                Next
            End If

            ' DocumentOpen runs even when aDocs is empty.
            moDocumentProcessor.DocumentOpen()
        Catch ex As Exception
            ' Errors are written to the log and no message is shown.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ' Opens the diary attachments added after the given track reference, and dictations.
    Public Sub Generate_OpenDoc(ByVal Actionid As Integer, ByVal PreviousTrackNo As Integer)
        ' Unlike DiaryAttachmentgridbind, this considers only rows newer than PreviousTrackNo,
        ' plus every WAV row. For example, with PreviousTrackNo 12, a PDF at track 12 is skipped,
        ' one at 13 is kept, and a WAV at track 5 is still examined.
        Try

            Dim moParams(0) As OleDb.OleDbParameter
            moParams(0) = New OleDbParameter("@DIARYID", Actionid)

            Dim dtTable As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), moParams)
            Dim aDocs As New List(Of NSDocItem)
            For Each dtRow As DataRow In dtTable.Rows
                ' Open latest added attachment file
                If Convert.ToInt64(dtRow("TRACKREFERENCE")) > PreviousTrackNo Or dtRow("TYPE") = "WAV" Then
                    Dim sPath As String = dtRow("LFILEPATH").ToString.Trim
                    If sPath <> Nothing Then
                        ' Here the existence check takes only the path, without the track
                        ' reference.
                        If NetworkSecurity.FileExists(sPath.Trim()) Then
                            If dtRow("TYPE") = "WAV" Then
                                ' A WAV row is added only when TasksCalenderView.CheckDictation
                                ' returns False for its path; when it returns True, the row is
                                ' left out.
                                If TasksCalenderView.CheckDictation(sPath) = False Then
                                    Dim nsdocitem As New NSDocItem
                                    nsdocitem.IMDocID = (dtRow("IMDocID"))
                                    nsdocitem.FilePath = dtRow("LFILEPATH").ToString.Trim()
                                    nsdocitem.Type = dtRow("TYPE").ToString.Trim().ToUpper
                                    nsdocitem.DocumentName = dtRow("NAME").ToString.Trim
                                    nsdocitem.TrackReference = dtRow("TRACKREFERENCE").ToString.Trim
                                    aDocs.Add(nsdocitem)
                                End If
                            Else
                                Dim nsdocitem As New NSDocItem
                                nsdocitem.IMDocID = (dtRow("IMDocID"))
                                nsdocitem.FilePath = dtRow("LFILEPATH").ToString.Trim()
                                nsdocitem.Type = dtRow("TYPE").ToString.Trim().ToUpper
                                nsdocitem.DocumentName = dtRow("NAME").ToString.Trim
                                nsdocitem.TrackReference = dtRow("TRACKREFERENCE").ToString.Trim
                                aDocs.Add(nsdocitem)
                            End If
                        Else
                            Dim saMsgButton As New List(Of String)
                            saMsgButton.Add(GetResourceString("OkButton"))
                            ' Missing files get the same one-per-file message as in
                            ' DiaryAttachmentgridbind.
                            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileNotFoundWithPath", {CStr(dtRow("FILEPATH"))}), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, saMsgButton, Nothing, 1)
                        End If
                    End If
                End If

            Next

            ' Creation and appending follow the same rules as in DiaryAttachmentgridbind, so
            ' documents from either method end up in the same list.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor
                moDocumentProcessor.OwnerWindow = Me.OwnerWindow
                moDocumentProcessor.msTempFolder = CreateATempFolder(False)
            End If

            If moDocumentProcessor.Documents Is Nothing Then
                moDocumentProcessor.Documents = aDocs
            Else
                For Each d As NSDocItem In aDocs
                    moDocumentProcessor.Documents.Add(d)
                Next
            End If

            moDocumentProcessor.DocumentOpen()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
#End Region
#Region "Validate dates"
    ''' <summary>
    ''' Returns True only when neither dtFromDate nor dtToDate reports a validation error. Or checks
    ''' both pickers every time.
    ''' </summary>
    Private Function ValidateInvalidError() As Boolean
        Dim inValidcount As Boolean = True
        If dtFromDate.HasValidationError Or dtToDate.HasValidationError Then
            inValidcount = False
        End If
        Return inValidcount
    End Function
#End Region

#Region "Dock"
    ''' <summary>
    ''' Builds an XML layout under an XtraSerializer root with PreviewSettings, ActionSettings and
    ''' AttachSettings sections. It then saves the layout as the dxdoTaskDockLayout setting of the
    ''' current handler, under the owner name TaskManager.
    ''' </summary>
    Public Sub StoreCasediaryLayout()
        Try
            Dim sLayout As String = ""
            Dim xmlDoc As New System.Xml.XmlDocument()

            'Add root element
            Dim xmlRoot As System.Xml.XmlElement = xmlDoc.CreateElement("XtraSerializer")
            xmlDoc.AppendChild(xmlRoot)

            If Not xmlRoot Is Nothing Then

                'Dock
                Dim xmlpreviewsettings As System.Xml.XmlElement = xmlDoc.CreateElement("PreviewSettings")
                xmlRoot.AppendChild(xmlpreviewsettings)

                Dim xmlpreviewState As System.Xml.XmlElement = xmlDoc.CreateElement("PreviewState")
                xmlpreviewsettings.AppendChild(xmlpreviewState)
                ' A visible toggle strip means the preview is in auto-hide mode. When the strip is
                ' not visible, the preview is recorded as Docked.
                If gPreviewToggle.Visibility = Visibility.Visible Then
                    xmlpreviewState.InnerText = "AutoHide"
                Else
                    xmlpreviewState.InnerText = "Docked"
                End If

                Dim xmlPreviewWidth As System.Xml.XmlElement = xmlDoc.CreateElement("PreviewWidth")
                xmlpreviewsettings.AppendChild(xmlPreviewWidth)
                Try
                    ' The width is stored as at least 300. An ActualWidth of 0 is stored as 300,
                    ' while 452.5 is stored as 452.5. Double.ToString uses the current culture, so
                    ' the decimal separator follows the user's locale.
                    If gPreview.ActualWidth < 300 Then
                        xmlPreviewWidth.InnerText = "300"
                    Else
                        xmlPreviewWidth.InnerText = gPreview.ActualWidth.ToString
                    End If
                Catch
                    xmlPreviewWidth.InnerText = "300"
                End Try

                Dim xmlactionsettings As System.Xml.XmlElement = xmlDoc.CreateElement("ActionSettings")
                xmlRoot.AppendChild(xmlactionsettings)

                ' ActionState, ActionWidth and AttachState are written as empty elements, so the
                ' saved XML keeps the same structure whatever the preview state.
                Dim xmlactionState As System.Xml.XmlElement = xmlDoc.CreateElement("ActionState")
                xmlactionsettings.AppendChild(xmlactionState)

                Dim xmlactionWidth As System.Xml.XmlElement = xmlDoc.CreateElement("ActionWidth")
                xmlactionsettings.AppendChild(xmlactionWidth)


                Dim xmlattachsettings As System.Xml.XmlElement = xmlDoc.CreateElement("AttachSettings")
                xmlRoot.AppendChild(xmlattachsettings)

                Dim xmlattachState As System.Xml.XmlElement = xmlDoc.CreateElement("AttachState")
                xmlattachsettings.AppendChild(xmlattachState)

                ' No XML declaration node was added, so InnerXml holds just the root element and
                ' its children.
                sLayout = xmlDoc.InnerXml

            End If

            ' The four parameters are bound by position, so their order must match the
            ' placeholders in CaseDiarySetSettings.
            Dim moSaveParams(3) As OleDb.OleDbParameter
            moSaveParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            moSaveParams(1) = New OleDbParameter("@ControlName", "dxdoTaskDockLayout")
            moSaveParams(2) = New OleDbParameter("@OwnerName", "TaskManager")
            moSaveParams(3) = New OleDbParameter("@ControlSettings", sLayout)
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseDiarySetSettings"), moSaveParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Reads the whole file into memory in one call. FileInfo.Length throws if the file does not
    ''' exist, and CType to Integer throws OverflowException for files longer than Integer.MaxValue
    ''' bytes.
    ''' </summary>
    Private Function GetfilterImage(ByVal sIdentifier As String) As Byte()
        Dim data As Byte() = Nothing
        Dim fileinfo As New FileInfo(sIdentifier)
        Dim numBytes As Long = fileinfo.Length
        Dim fstream As New FileStream(sIdentifier, FileMode.Open, FileAccess.Read)
        Dim br As New BinaryReader(fstream)
        data = br.ReadBytes(CType(numBytes, Integer))
        numBytes = 0
        fstream.Close()
        fstream.Dispose()
        br.Close()
        Return data
    End Function
    ''' <summary>
    ''' Collapses the preview only in auto-hide mode, and only when the preview's context menu is
    ''' not open, so the panel stays visible while that menu is in use. The toggle strip is then
    ''' recolored in gray shades.
    ''' </summary>
    Private Sub HidePreviewToggle()
        If gPreviewToggle.Visibility = Visibility.Visible AndAlso Not pvPreview.IsShowingContextMenu Then
            bdrPreview.Visibility = Visibility.Collapsed
            gPreviewToggle.Background = New System.Windows.Media.BrushConverter().ConvertFromString("#FFABABAB")
            tbPreviewToggle.Foreground = New System.Windows.Media.BrushConverter().ConvertFromString("#FF444444")
        End If
    End Sub
 
    ''' <summary>
    ''' Supplies cell images for unbound icon columns. It reads the TaskItem at the row's
    ''' ListSourceRowIndex from the ObservableCollection bound to dxgDiary. Only requests for data
    ''' (IsGetData) are handled; requests to store a value are ignored.
    ''' </summary>
    Private Sub GridControl_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs)
        Try
            If e.Column.FieldName = "ActionTypeIcon" Or e.Column.FieldName = "DelegationStatusIcon" Then
                If e.IsGetData Then
                    If Not String.IsNullOrEmpty(e.ListSourceRowIndex) Then
                        ' An empty collection ends the handler before any item is read by index.
                        If CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem)).Count = 0 Then
                            Exit Sub
                        End If
                        Select Case e.Column.FieldName
                            Case "DiaryStatusIcon"
                                Dim dstatus As Short
                                If Not String.IsNullOrEmpty(CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).DStatus) Then
                                    dstatus = CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).DStatus
                                End If


                                Dim sgenerate As String = ""
                                If Not String.IsNullOrEmpty(CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).WORKPROCESS) Then
                                    sgenerate = CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).WORKPROCESS
                                End If
                                Dim diaryimagename As String

                                If dstatus = "1" Then
                                    diaryimagename = GetResourceName("COMPLETED")
                                    If Not String.IsNullOrEmpty(diaryimagename) Then
                                        e.Value = GetImage(diaryimagename)
                                    End If
                                ElseIf sgenerate = "1" And dstatus <> "1" Then
                                    Dim wpimagename As String = GetResourceName("GENERATE")
                                    If Not String.IsNullOrEmpty(wpimagename) Then
                                        e.Value = GetImage(wpimagename)
                                    End If
                                End If

                            Case "ActionTypeIcon"

                                Dim actiontype As String = ""
                                If Not String.IsNullOrEmpty(CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).ACTIONTYPE) Then
                                    actiontype = CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).ACTIONTYPE
                                End If
                                ' GetActionTypeResourceName maps the action type to a resource
                                ' name. When it returns an empty name, e.Value is left unset and
                                ' the cell shows no image.
                                Dim icone As String = GetActionTypeResourceName(actiontype)
                                If Not String.IsNullOrEmpty(icone) Then
                                    e.Value = GetImage(icone)
                                End If
                            Case "DelegationStatusIcon"
                                ' DELEGATIONSTATUS is converted to Short and stays 0 when it is
                                ' empty; that number is what GetResourceName receives. A
                                ' non-numeric value throws, the empty Catch swallows it, and the
                                ' cell gets no image.
                                Dim delegatedstatus As Short
                                If Not String.IsNullOrEmpty(CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).DELEGATIONSTATUS) Then
                                    delegatedstatus = CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).DELEGATIONSTATUS
                                End If

                                Dim valueName As String = GetResourceName(delegatedstatus)
                                If Not String.IsNullOrEmpty(valueName) Then
                                    e.Value = GetImage(valueName)
                                End If
                        End Select
                        If Not String.IsNullOrEmpty(CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).HIGHLIGHTED) Then
                            If CType(dxgDiary.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of TaskItem))(e.ListSourceRowIndex).HIGHLIGHTED = "Y" Then

                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception


        End Try
    End Sub
End Class
