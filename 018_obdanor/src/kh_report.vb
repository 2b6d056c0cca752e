' Holds process-wide shared state for the reporting module: a reference to the current
' main_windows and a set of export settings. It also provides ErrorMsg, which appends a timestamp
' and an exception's stack trace to Error.txt in the working directory.
Imports System
Imports System.IO
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.Controls

Public Class kh_report
    ''' <summary>
    ''' Each main_windows constructor assigns this, so it refers to the most recently created
    ''' window.
    ''' </summary>
    Public Shared omain As main_windows
    Sub New()

    End Sub

    Public Shared ExcelDataonly As String
    Public Shared ExportImages As Boolean
    Public Shared ExportObjectFormatting As Boolean
    Public Shared MaintainColumnAlignment As Boolean
    Public Shared ExportPageHeaderAndPageFooter As Boolean
    Public Shared SimplifyPageHeaders As Boolean
    Public Shared MaintainRelativeObjectPosition As Boolean
    Public Shared UseWorksheetFunctionsForSummaries As Boolean
    Public Shared ExcelAreaType As String
    Public Shared ColumnWidth As Double
    Public Shared ExcelExportType As Integer
    Public Sub ErrorMsg(ByVal ex As Exception)
        Try
            ' Opening with OpenOrCreate and closing at once only makes sure Error.txt exists
            ' before the append below; any failure in this method is swallowed.
            Dim errfile As New FileStream("Error.txt", FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim errwrite As New StreamWriter(errfile)
            errwrite.Close()
            errfile.Close()
            Using errfile1 As New FileStream("Error.txt", FileMode.Append, FileAccess.Write)
                Using errwrite1 As New StreamWriter(errfile1)
                    errwrite1.WriteLine(Now)
                    errwrite1.WriteLine(Environment.NewLine)
                    errwrite1.WriteLine(ex.StackTrace.ToString())
                    errwrite1.WriteLine(Environment.NewLine)
                End Using
            End Using
        Catch exx As Exception

        End Try
    End Sub
End Class
