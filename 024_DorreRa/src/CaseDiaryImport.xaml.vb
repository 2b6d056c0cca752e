Imports KHSkins

''' <summary>
''' The Maintenance ribbon's case diary import: the first sheet of a spreadsheet (its first row names
''' the columns) is shown, and Import sends each row to the diary (ImportDiaryFromExcel), its
''' columns as the parameters by their names, with the handler who imports it.
''' </summary>
Public Class CaseDiaryImportDialog
    Implements IDisposable

    Private moSheet As DataTable

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnBrowse.Click
        Dim oDialog As New System.Windows.Forms.OpenFileDialog()
        oDialog.Filter = "Excel documents (*.xls, *.xlsx)|*.xls;*.xlsx"
        oDialog.Title = "Open " & Globals.CaseLabel & " Diary Spreadsheet"
        If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        txtFilePath.Text = oDialog.FileName
        moSheet = ReadFirstSheet(oDialog.FileName)
        grdImport.ItemsSource = moSheet
        btnImport.IsEnabled = moSheet IsNot Nothing AndAlso moSheet.Rows.Count > 0
    End Sub

    ''' <summary>
    ''' The first sheet through the Office OLE DB provider (HDR=YES: the first row names the columns);
    ''' Nothing, after a message, when the file cannot be read.
    ''' </summary>
    Private Function ReadFirstSheet(ByVal sFile As String) As DataTable
        BusyOrNot.SetBusy()
        Dim oBuilder As New OleDb.OleDbConnectionStringBuilder()
        oBuilder.Provider = "Microsoft.ACE.OLEDB.12.0"
        oBuilder.DataSource = sFile
        oBuilder("Extended Properties") = "Excel 12.0 Xml;HDR=YES;IMEX=1"
        Try
            Using oConn As New OleDb.OleDbConnection(oBuilder.ConnectionString)
                oConn.Open()
                Dim oSchema As DataTable = oConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)
                If oSchema Is Nothing OrElse oSchema.Rows.Count = 0 Then Return Nothing
                Dim sSheet As String = oSchema.Rows(0)("TABLE_NAME").ToString
                Dim oTable As New DataTable
                Using oAdapter As New OleDb.OleDbDataAdapter("SELECT * FROM [" & sSheet.Replace("]", "]]") & "]", oConn)
                    oAdapter.Fill(oTable)
                End Using
                Return oTable
            End Using
        Catch ex As InvalidOperationException
            ShowImportMessage(ResCode.GetResourceString("InstallDrivers"))
        Catch ex As OleDb.OleDbException
            ShowImportMessage(ResCode.GetResourceString("FileInUseException"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return Nothing
    End Function

    Private Sub ShowImportMessage(ByVal sMessage As String)
        Dim lstButtons As New List(Of String) From {KHSkin.GetResourceString("OkButton")}
        Globals.ShowMessage(Me, sMessage, ResCode.GetResourceString("ImportCaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
    End Sub

    Private Sub btnImport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnImport.Click
        If moSheet Is Nothing Then Exit Sub
        BusyOrNot.SetBusy()
        Dim nImported As Integer = 0
        Dim sbFailed As New System.Text.StringBuilder
        For nRow As Integer = 0 To moSheet.Rows.Count - 1
            Dim oParams As New List(Of OleDb.OleDbParameter)
            oParams.Add(New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler))
            For Each oColumn As DataColumn In moSheet.Columns
                oParams.Add(New OleDb.OleDbParameter("@" & oColumn.ColumnName.Replace(" ", String.Empty), moSheet.Rows(nRow)(oColumn)))
            Next
            Try
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ImportDiaryFromExcel"), oParams.ToArray, True)
                nImported += 1
            Catch ex As Exception
                Application.LogHandledError(ex)
                sbFailed.AppendLine("Row " & (nRow + 2).ToString & ": " & ex.Message)
            End Try
        Next
        ShowImportMessage(nImported.ToString & " of " & moSheet.Rows.Count.ToString & " row(s) imported." & If(sbFailed.Length > 0, vbCrLf & sbFailed.ToString, String.Empty))
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        grdImport.ItemsSource = Nothing
        If moSheet IsNot Nothing Then moSheet.Dispose()
        moSheet = Nothing
    End Sub

End Class
