' Exports a Crystal Reports report to a PDF file on disk. PDF looks up the report's .rpt file
' through the "Load_reports_name" procedure and prefixes DefaultPath when the stored name has no
' folder. It then loads the report, applies the caller's parameters and the database logon, and
' exports. The KHData instance and DefaultPath are built on first use and cached in shared fields,
' so later calls reuse them. DataSetSafeToUse must return 0 before any result row is read.
Imports System.Data.OleDb
Imports System.Data
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports EvlavelData


Public Class ExportReport

    ''' <summary>
    ''' Shared cache for the data-access object used by every call in this class; it is Nothing
    ''' until moKHD is first read.
    ''' </summary>
    Private Shared _moKHD As KHData = Nothing
    Private Shared ReadOnly Property moKHD() As KHData
        Get
            ' If the constructor throws, the exception is shown in a message box and the field
            ' stays Nothing. That access returns Nothing, and the next access tries to build it
            ' again.
            If _moKHD Is Nothing Then
                Try
                    _moKHD = New KHData
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
            End If
            Return _moKHD
        End Get
    End Property

    ' Get defaultReportPath
    Private Shared sDefaultPath As String = Nothing
    Private Shared ReadOnly Property DefaultPath() As String
        Get
            ' The settings lookup runs again while the cached value is Nothing or empty, so a
            ' lookup that found no row is retried on each access; once a path is found it is kept.
            If sDefaultPath Is Nothing Or String.IsNullOrEmpty(sDefaultPath) Then
                Dim params() As OleDbParameter = {New OleDbParameter("@keyname", "DefaultReportpath")}
                Dim ds As DataSet = moKHD.FillDataSetWithoutTransaction("ky_NETGetSettings", params, True)
                If DataSetSafeToUse(ds) = 0 Then
                    ' Takes the first column of the first row and appends a trailing backslash so
                    ' a bare file name can be joined directly, e.g. C:\Reports becomes C:\Reports\
                    ' and then C:\Reports\Sales.rpt.
                    sDefaultPath = CStr(ds.Tables(0).Rows(0).Item(0))
                    If Not sDefaultPath.EndsWith("\") Then
                        sDefaultPath &= "\"
                    End If
                End If
            End If
            Return sDefaultPath
        End Get
    End Property

#Region "Functions"

    Public Shared Sub PDF(ReportID As Integer, Parameters As Dictionary(Of String, String), ExportPath As String)

        ' Any file already at ExportPath is deleted first, even if the report is later not found
        ' and nothing is exported.
        If System.IO.File.Exists(ExportPath) Then
            System.IO.File.Delete(ExportPath)
        End If

        Dim RPTFile As String = ""
        Dim params() As OleDbParameter = {New OleDbParameter("@id", ReportID),
                                            New OleDbParameter("@report_type", ""),
                                            New OleDbParameter("@UserCode", "ADM"),
                                            New OleDbParameter("@Supervisor", "Yes")}
        Dim ds As DataSet = moKHD.FillDataSetWithoutTransaction("Load_reports_name", params, True)

        ' If the lookup gives no usable row, RPTFile stays empty and the existence check below
        ' ends the method with its message.
        If DataSetSafeToUse(ds) = 0 Then
            RPTFile = CStr(ds.Tables(0).Rows(0).Item("File Name"))
            Dim sType As String = CStr(ds.Tables(0).Rows(0).Item("report_type"))

            ' A stored name with no folder part, e.g. Sales.rpt, becomes DefaultPath &
            ' "Sales.rpt"; a name that already has a folder is used as stored.
            If System.IO.Path.GetDirectoryName(RPTFile) = "" Then
                RPTFile = ExportReport.DefaultPath & RPTFile
            End If

        End If

        ' A missing report file is reported in a message box and the method returns without
        ' throwing, so the caller gets no error.
        If Not IO.File.Exists(RPTFile) Then
            MsgBox("Report not found at: " & RPTFile)
            Exit Sub
        End If

        ' Errors from Load, the parameters and the logon happen outside the inner Try, so they reach
        ' the caller; the document is still closed in the Finally block.
        Dim rpt As New ReportDocument
        Try
        rpt.Load(RPTFile)

        'setting the parameters
        If Parameters IsNot Nothing Then
            ' Each entry is set by name as a string value, so every key must match a parameter
            ' name defined in the report.
            For Each p As KeyValuePair(Of String, String) In Parameters
                Dim key As String = p.Key
                Dim value As String = p.Value
                rpt.SetParameterValue(key, value)
            Next
        End If

        ' Logon user and password come from two KHData values passed through
        ' CRVEncryption.Decrypt; server and database come from the connection returned by
        ' EvlavelConnection.
        Dim sEvlavel As String = CRVEncryption.Decrypt(moKHD.Evlavel)
        Dim sKeyTDF As String = CRVEncryption.Decrypt(moKHD.TDF)
        Dim sServer As String = moKHD.EvlavelConnection().DataSource
        Dim sDatabase As String = moKHD.EvlavelConnection().Database
        rpt.SetDatabaseLogon(sEvlavel, sKeyTDF, sServer, sDatabase)


        ' Export errors are shown in a message box and not rethrown, so the caller cannot tell
        ' from the return that no PDF was written.
        Try
            Dim DestinationOptions As New CrystalDecisions.Shared.DiskFileDestinationOptions
            Dim FormatOptions As New CrystalDecisions.Shared.PdfRtfWordFormatOptions
            Dim strTempFolder As String = ExportPath
            ExportPath = ""

            ' A ".RPT" in the given path becomes ".pdf", e.g. C:\Out\A.RPT gives C:\Out\A.pdf.
            ' Replace compares case-sensitively by default, so a path without the upper-case
            ' ".RPT" is used unchanged.
            strTempFolder = Replace(strTempFolder, ".RPT", ".pdf")

            DestinationOptions.DiskFileName = strTempFolder

            ' Sends the output to a disk file in PDF format, using default
            ' PdfRtfWordFormatOptions.
            With rpt.ExportOptions
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = DestinationOptions
                .FormatOptions = FormatOptions
            End With

            rpt.Export()

        Catch ex As Exception

            MsgBox(ex.ToString)
        End Try


        Finally
        ' Runs whether Load, the parameters, the logon or the export failed, so the report
        ' document is always closed and disposed.
        rpt.Close()
        rpt.Dispose()
        rpt = Nothing
        End Try
    End Sub


#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Determin if dataset has all the expected tables and rows before handling data.
    ''' </summary>
    ''' <param name="dsData">Dataset to check.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function DataSetSafeToUse(ByRef dsData As DataSet) As Integer
        ' Returns 0 only when the first table exists and has a first row. Codes 1 to 7 name the
        ' first check that failed, in order; callers in this class only compare the result with 0.
        If dsData Is Nothing Then
            Return 1
        ElseIf dsData.Tables Is Nothing Then
            Return 2
        ElseIf dsData.Tables.Count <= 0 Then
            Return 3
        ElseIf dsData.Tables(0) Is Nothing Then
            Return 4
        ElseIf dsData.Tables(0).Rows Is Nothing Then
            Return 5
        ElseIf dsData.Tables(0).Rows.Count <= 0 Then
            Return 6
        ElseIf dsData.Tables(0).Rows(0) Is Nothing Then
            Return 7
        Else
            Return 0
        End If
    End Function

#End Region

End Class
