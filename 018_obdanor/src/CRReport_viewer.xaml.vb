Imports System.IO
Imports System.Windows
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

''' <summary>
''' The report viewer that the criteria dialog opens. It loads the report file, gives it the
''' criteria (the Name and Value rows of the first table) and the database logon, shows the report
''' with the criteria it ran with, and exports it to PDF or, through the Excel export options, to
''' Excel. ExportToEmailAsPDF, called before Show, makes it export the report to PDF as one of the
''' attachments of a new e-mail instead. Rerun closes it and raises oCReportResult.ResultReturned,
''' so that the criteria dialog opens again.
''' </summary>
Partial Public Class CRReport_viewer
    Public oCReportResult As CReportResult
    Private err As New ErrorLog
    Private moReport As New ReportDocument
    Private msEmailRecipient As String
    Private msEmailSubject As String
    Private msEmailBody As String
    Private mlEmailAttachments As List(Of String) = Nothing
    Private mnEmailAttachmentIndex As Integer

    ''' <summary>
    ''' sPath is the report file's full path. A failure to load is logged and shown in the window.
    ''' </summary>
    Public Sub New(ByVal dsCriteria As DataSet, ByVal sReportID As String, ByVal sPath As String)
        InitializeComponent()
        Try
            moReport.Load(sPath)
            Title = Path.GetFileNameWithoutExtension(sPath)
            txt_report.Text = sPath
            If dsCriteria IsNot Nothing AndAlso dsCriteria.Tables.Count > 0 Then
                ' Values reach the report as strings, as ExportReport.PDF passes them.
                For Each oRow As DataRow In dsCriteria.Tables(0).Rows
                    moReport.SetParameterValue(Convert.ToString(oRow("Name")), Convert.ToString(oRow("Value")))
                    txt_report.Text &= vbCrLf & Convert.ToString(oRow("Name")) & ": " & Convert.ToString(oRow("Value"))
                Next
            End If
            SetLogon()
        Catch ex As Exception
            err.LogError(ex)
            txt_report.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' An Azure database logs on with the parts that ReportModule.GetConnUserPwd took from its
    ''' connection string (the port keeps its comma, so server and port join as "host,1433"); any
    ''' other with sam.ini's encrypted logon and the open connection's server and database.
    ''' </summary>
    Private Sub SetLogon()
        If ReportModule.DBType = "AzureSQL" Then
            moReport.SetDatabaseLogon(AzureUsername, AzurePassword, AzureServer & AzurePort, AzureDatabase)
        Else
            Using oData As New KHData
                moReport.SetDatabaseLogon(CRVEncryption.Decrypt(oData.Evlavel), CRVEncryption.Decrypt(oData.TDF), oData.EvlavelConnection().DataSource, oData.EvlavelConnection().Database)
            End Using
        End If
    End Sub

    Private Sub ExportTo(ByVal eFormat As ExportFormatType, ByVal oFormatOptions As IExportFormatOptions, ByVal sFile As String)
        With moReport.ExportOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = eFormat
            .DestinationOptions = New DiskFileDestinationOptions With {.DiskFileName = sFile}
            .FormatOptions = oFormatOptions
        End With
        moReport.Export()
    End Sub

    Public Sub ExportToEmailAsPDF(sRecipient As String, sSubject As String, sBody As String, lAttachments As List(Of String), nAttachmentIndex As Integer)
        msEmailRecipient = sRecipient
        msEmailSubject = sSubject
        msEmailBody = sBody
        mlEmailAttachments = lAttachments
        mnEmailAttachmentIndex = nAttachmentIndex
    End Sub

    ''' <summary>
    ''' In e-mail mode the report is exported to the attachment at the given index, a new Outlook
    ''' message with the recipient, subject, body and every attachment is shown for the user to
    ''' send, and the viewer closes.
    ''' </summary>
    Private Sub CRReport_viewer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If mlEmailAttachments Is Nothing Then Exit Sub
        Try
            ExportTo(ExportFormatType.PortableDocFormat, New PdfRtfWordFormatOptions, mlEmailAttachments(mnEmailAttachmentIndex))
            Dim oMail As Object = CreateObject("Outlook.Application").CreateItem(0)
            oMail.To = msEmailRecipient
            oMail.Subject = msEmailSubject
            oMail.Body = msEmailBody
            For Each sFile As String In mlEmailAttachments
                oMail.Attachments.Add(sFile)
            Next
            oMail.Display()
        Catch ex As Exception
            err.LogError(ex)
            MsgBox(ex.Message)
        End Try
        Close()
    End Sub

    Private Sub btn_pdf_Click(sender As Object, e As RoutedEventArgs) Handles btn_pdf.Click
        Dim oSave As New Microsoft.Win32.SaveFileDialog With {.Filter = "PDF (*.pdf)|*.pdf", .FileName = Title}
        If oSave.ShowDialog(Me) <> True Then Exit Sub
        Try
            ExportTo(ExportFormatType.PortableDocFormat, New PdfRtfWordFormatOptions, oSave.FileName)
        Catch ex As Exception
            err.LogError(ex)
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The Excel export options dialog leaves its choice in kh_report: type 0 is Excel, 1 Excel
    ''' data only, 2 an Excel workbook of data only with the options of the dialog's lower part
    ''' (a column width of 0 sizes the columns by the objects in ExcelAreaType).
    ''' </summary>
    Private Sub btn_excel_Click(sender As Object, e As RoutedEventArgs) Handles btn_excel.Click
        Dim oOptions As New ExcelExportOptions With {.Owner = Me}
        If oOptions.ShowDialog() <> True Then Exit Sub
        Dim oSave As New Microsoft.Win32.SaveFileDialog With {.FileName = Title,
            .Filter = If(kh_report.ExcelExportType = 2, "Excel Workbook (*.xlsx)|*.xlsx", "Excel (*.xls)|*.xls")}
        If oSave.ShowDialog(Me) <> True Then Exit Sub
        Try
            Select Case kh_report.ExcelExportType
                Case 0
                    ExportTo(ExportFormatType.Excel, Nothing, oSave.FileName)
                Case 1
                    ExportTo(ExportFormatType.ExcelRecord, Nothing, oSave.FileName)
                Case Else
                    Dim oDataOnly As New ExcelDataOnlyFormatOptions With {
                        .ExportObjectFormatting = kh_report.ExportObjectFormatting,
                        .ExportImages = kh_report.ExportImages,
                        .ExportPageHeaderAndPageFooter = kh_report.ExportPageHeaderAndPageFooter,
                        .SimplifyPageHeaders = kh_report.SimplifyPageHeaders,
                        .MaintainColumnAlignment = kh_report.MaintainColumnAlignment,
                        .MaintainRelativeObjectPosition = kh_report.MaintainRelativeObjectPosition,
                        .UseWorksheetFunctionsForSummaries = kh_report.UseWorksheetFunctionsForSummaries,
                        .ExcelUseConstantColumnWidth = kh_report.ColumnWidth <> 0,
                        .ExcelConstantColumnWidth = kh_report.ColumnWidth}
                    If kh_report.ColumnWidth = 0 Then
                        oDataOnly.ExcelAreaType = [Enum].Parse(GetType(AreaSectionKind), kh_report.ExcelAreaType)
                    End If
                    ExportTo(ExportFormatType.ExcelWorkbook, oDataOnly, oSave.FileName)
            End Select
        Catch ex As Exception
            err.LogError(ex)
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The viewer closes before the result is raised, because the criteria dialog that answers it
    ''' opens modally.
    ''' </summary>
    Private Sub btn_rerun_Click(sender As Object, e As RoutedEventArgs) Handles btn_rerun.Click
        Close()
        If oCReportResult IsNot Nothing Then oCReportResult.RaiseResult()
    End Sub

    Private Sub btn_close_Click(sender As Object, e As RoutedEventArgs) Handles btn_close.Click
        Close()
    End Sub

    Private Sub CRReport_viewer_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        moReport.Close()
        moReport.Dispose()
    End Sub
End Class
