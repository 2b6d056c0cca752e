Imports EvlavelData
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports System.IO
Imports System.Data.OleDb
Imports DevExpress.Xpf.LayoutControl
Imports System.Text
Imports Ionic.Zip


Public Class ImportData

    Dim obj As New IxvoNix
    Private importdataset As New System.Data.DataSet
    Private param() As OleDbParameter

    Private targetdir As String

    ''' <summary>
    ''' Runs the whole import: it unpacks the chosen zip, reads files\exportdata.xml into
    ''' importdataset, and writes groups, then reports with their parameters and group links,
    ''' through obj. It copies each report file into the report folder and fills a results grid.
    ''' Rows the grid marks "Already Exists" are left for overwrite_table to handle.
    ''' </summary>
    Private Sub btn_import_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_import.Click
        Try
            ' The loading panel is turned off again on each early exit and in the outer handler,
            ' so every path out of the method needs to reset it.
            ImportGrid.ShowLoadingPanel = True
            ImportGrid.ItemsSource = vbNull
            ' The tables from any earlier import are dropped first, so ReadXml below does not mix
            ' old rows into this run's Group, Report and Parameter tables.
            importdataset.Tables.Clear()
            Dim fd As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
            Dim result As Boolean? = fd.ShowDialog()
            Dim selectedfile As FileInfo
            If result Then
                If fd.FileName = "" Then
                    MsgBox("Please Select the File")
                    ImportGrid.ShowLoadingPanel = False
                    Exit Sub
                Else
                    selectedfile = New FileInfo(fd.FileName)
                    ' The extension is lower-cased before the check, so "Export.ZIP" is accepted
                    ' as well as "export.zip".
                    If selectedfile.Extension.ToLower <> ".zip" Then
                        MsgBox("Please Choose appropriate file")
                        ImportGrid.ShowLoadingPanel = False
                        Exit Sub
                    End If
                    If Not selectedfile.Exists Then
                        MsgBox("File not found")
                        ImportGrid.ShowLoadingPanel = False
                        Exit Sub
                    End If
                End If
            End If
            'Unzip the Exported File
            Dim zipfilepath As String = fd.FileName
            ' The extraction folder is the zip path without its extension, e.g.
            ' "C:\Exp\reports.zip" becomes "C:\Exp\reports". It is also written to lbl_dir,
            ' because overwrite_table reads the folder back from that label.
            targetdir = zipfilepath.Substring(0, zipfilepath.LastIndexOf("."))
            lbl_dir.Content = zipfilepath.Substring(0, zipfilepath.LastIndexOf("."))

            ' The root gets exactly one trailing separator, so a sibling folder such as
            ' "C:\Exp\reports2" does not pass the prefix test below.
            Dim extractroot As String = Path.GetFullPath(targetdir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Using zip As ZipFile = ZipFile.Read(zipfilepath)
                For Each el As ZipEntry In zip
                    ' Each entry name is resolved against the root and skipped when the result
                    ' lands outside it. For example, with root "C:\Exp\reports\", the entry
                    ' "..\x.rpt" resolves to "C:\Exp\x.rpt" and is not extracted.
                    Dim entrypath As String = Path.GetFullPath(Path.Combine(extractroot, el.FileName))
                    If Not entrypath.StartsWith(extractroot, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    ' Existing files in the extraction folder are replaced without a prompt, so
                    ' importing the same zip twice refreshes its contents.
                    el.Extract(targetdir, ExtractExistingFileAction.OverwriteSilently)
                Next el
            End Using
            ' Everything after this point depends on the XML sitting in a "files" subfolder of the
            ' extracted archive. The report files are also read from that same subfolder later.
            If Not File.Exists(targetdir & "\files\exportdata.xml") Then
                MsgBox("Export.xml file not found. Please make sure you import correct file")
                ImportGrid.ShowLoadingPanel = False
                Exit Sub
            End If
            ' ReadXml creates one table per element type. The code below expects tables named
            ' "Group", "Report" and "Parameter", and a missing table makes the outer handler log
            ' the error and stop.
            importdataset.ReadXml(targetdir & "\files\exportdata.xml")
            ' This is the results table bound to the grid. overwrite_table reads its cells back by
            ' these exact column headers, so renaming a column here breaks the overwrite pass.
            Dim Import_dataset As New System.Data.DataSet
            Import_dataset.Tables.Add()
            Import_dataset.Tables(0).Columns.Add("Name")
            Import_dataset.Tables(0).Columns.Add("Filename")
            Import_dataset.Tables(0).Columns.Add("Group")
            Import_dataset.Tables(0).Columns.Add("File Status")
            Import_dataset.Tables(0).Columns.Add("DB Status")
            Import_dataset.Tables(0).Columns.Add("Report Type")
            ' Holds the index of the next row to fill in the results table. It only grows when a
            ' report row was actually added, so skipped reports leave no gap.
            Dim importrowcount As Integer = 0
            Dim reportid As String
            Dim tempReportGroup() As String = New String() {}
            'Import Group Information
            For i As Integer = 0 To importdataset.Tables("Group").Rows.Count - 1
                ' Each group goes to spimportxml with the "Group" function and empty report
                ' fields. The value returned in reportid is not used before the report loop
                ' assigns it again.
                param = {New OleDb.OleDbParameter("@reportname", ""), _
            New OleDb.OleDbParameter("@reportfilename", ""), _
            New OleDb.OleDbParameter("@groupname", importdataset.Tables("Group").Rows(i).Item(1)), _
            New OleDb.OleDbParameter("@function", "Group"), _
            New OleDb.OleDbParameter("@reporttype", ""), _
            New OleDb.OleDbParameter("@Notes", ""), New OleDb.OleDbParameter("@Synopsis", ""), _
            New OleDb.OleDbParameter("@CreatedDate", DBNull.Value)}
                reportid = obj.ExecuteScalar("spimportxml", param, True)
            Next
            'Import Report Information
            For i As Integer = 0 To importdataset.Tables("Report").Rows.Count - 1
                ' Each report has its own handler, so one bad report is logged and the loop moves
                ' on to the next report.
                Try

                    ' A report is imported only when both its name (column 1) and its file name
                    ' (column 2) are non-empty. Any other row is skipped and gets no grid row.
                    If importdataset.Tables("Report").Rows(i).Item(1) <> "" And importdataset.Tables("Report").Rows(i).Item(2) <> "" Then

                        ' The grid row is added before the database call, so it stays in the grid
                        ' even if a later step for this report throws.
                        Import_dataset.Tables(0).Rows.Add()
                        Import_dataset.Tables(0).Rows(importrowcount).Item(0) = importdataset.Tables("Report").Rows(i).Item(1)
                        Import_dataset.Tables(0).Rows(importrowcount).Item(1) = importdataset.Tables("Report").Rows(i).Item(2)
                        Import_dataset.Tables(0).Rows(importrowcount).Item(2) = importdataset.Tables("Report").Rows(i).Item(3)
                        ' After the grid has taken the original value, the table's file name is
                        ' cut to its bare name when it contains a folder. For example,
                        ' "C:\Rep\sales.rpt" becomes "sales.rpt". All later copies and database
                        ' calls for this report use that bare name.
                        importdataset.Tables("Report").Rows(i).Item(2) = IIf(Path.GetDirectoryName(importdataset.Tables("Report").Rows(i).Item(2)) = "", importdataset.Tables("Report").Rows(i).Item(2), Path.GetFileName(importdataset.Tables("Report").Rows(i).Item(2)))
                        Dim selectstatus As String = importdataset.Tables("Report").Rows(i).Item(4).ToString.Trim()
                        ' Column 4 holds a one-letter type code. A code outside S, B, U and P
                        ' leaves the "Report Type" cell empty.
                        Select Case selectstatus
                            Case "S"
                                Import_dataset.Tables(0).Rows(importrowcount).Item(5) = "System Report"
                            Case "B"
                                Import_dataset.Tables(0).Rows(importrowcount).Item(5) = "Billing Report"
                            Case "U"
                                Import_dataset.Tables(0).Rows(importrowcount).Item(5) = "User Report"
                            Case "P"
                                Import_dataset.Tables(0).Rows(importrowcount).Item(5) = "Partner Report"
                        End Select

                        Dim notes As String = ""
                        Dim synopsis As String = ""
                        Dim createddate As String = ""
                        ' Notes and synopsis are read only when the XML supplied more than five or
                        ' six columns. Otherwise they are sent as empty strings.
                        If importdataset.Tables("Report").Columns.Count > 5 Then
                            notes = importdataset.Tables("Report").Rows(i).Item(5).ToString.Trim()
                        End If
                        If importdataset.Tables("Report").Columns.Count > 6 Then
                            synopsis = importdataset.Tables("Report").Rows(i).Item(6).ToString.Trim()
                        End If
                        ' A Report table without a CreatedDate column throws here. The handler
                        ' turns that into an empty string, which is then sent as DBNull.
                        Try
                            createddate = importdataset.Tables("Report").Rows(i).Item("CreatedDate").ToString()

                        Catch ex As Exception
                            createddate = ""
                        End Try

                        param = {New OleDb.OleDbParameter("@reportname", importdataset.Tables("Report").Rows(i).Item(1)), New OleDb.OleDbParameter("@reportfilename", importdataset.Tables("Report").Rows(i).Item(2)), New OleDb.OleDbParameter("@groupname", ""), New OleDb.OleDbParameter("@function", "Report"), New OleDb.OleDbParameter("@reporttype", importdataset.Tables("Report").Rows(i).Item(4).ToString.Trim), New OleDb.OleDbParameter("@Notes", notes), New OleDb.OleDbParameter("@Synopsis", synopsis), New OleDb.OleDbParameter("@CreatedDate", IIf(createddate = "", DBNull.Value, createddate))}
                        ' The scalar result is compared as text. The value "False" sends the
                        ' report down the "Already Exists" branch, and any other value is used as
                        ' the new report's id.
                        reportid = obj.ExecuteScalar("spimportxml", param, True)
                        'Insert Parameter Into the Report
                        If reportid <> "False" Then
                            ' Every Parameter row is scanned for each report, and it is matched on
                            ' column 0 against the report name. Parameters therefore follow their
                            ' report by name, not by any id in the XML.
                            For j As Integer = 0 To importdataset.Tables("Parameter").Rows.Count - 1
                                If importdataset.Tables("Parameter").Rows(j).Item(0) = importdataset.Tables("Report").Rows(i).Item(1) Then
                                    Dim sequenceno As String = ""
                                    Try
                                        ' The seqno column is optional. When it is absent, the
                                        ' sequence number stays an empty string.
                                        sequenceno = importdataset.Tables("Parameter").Rows(j).Item("seqno").ToString()

                                    Catch ex As Exception

                                    End Try
                                    ' The new report id is converted to decimal here. A
                                    ' non-numeric id or parameter length throws, and the
                                    ' per-report handler logs it, so the parameters after it are
                                    ' not written.
                                    param = {New OleDb.OleDbParameter("@userprompt", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("userprompt"))}, New OleDb.OleDbParameter("@parametername", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("parametername"))}, New OleDb.OleDbParameter("@parametervalue", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("parametervalue"))}, New OleDb.OleDbParameter("@parameterformat", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("parameterformat"))}, New OleDb.OleDbParameter("@parametertype", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("parametertype"))}, New OleDb.OleDbParameter("@parameterlength", SqlDbType.Decimal) With {.Value = Convert.ToDecimal(importdataset.Tables("Parameter").Rows(j).Item("parameterlength"))}, New OleDb.OleDbParameter("@defaultvalue", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("defaultvalue"))}, New OleDb.OleDbParameter("@requiredfield", SqlDbType.Char) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("requiredfield"))}, New OleDb.OleDbParameter("@userrequest", SqlDbType.Char) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("userrequest"))}, New OleDb.OleDbParameter("@infile", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("infile"))}, New OleDb.OleDbParameter("@controltype", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("controltype"))}, New OleDb.OleDbParameter("@listoption", SqlDbType.VarChar) With {.Value = Convert.ToString(importdataset.Tables("Parameter").Rows(j).Item("listoption"))}, New OleDb.OleDbParameter("@reportid", SqlDbType.Decimal) With {.Value = Convert.ToDecimal(reportid)}, New OleDb.OleDbParameter("@paramid", SqlDbType.Decimal) With {.Value = 0}, New OleDb.OleDbParameter("@SeqNo", SqlDbType.Int) With {.Value = sequenceno}}
                                    obj.ExecuteNonQuery("report_parameter_insert", param, True)
                                End If
                            Next
                            'Copy the report to default path
                            Dim targetpath As String = ""
                            Dim defaultpath As String = ""
                            ' The report folder comes from the DefaultReportpath setting. When the
                            ' lookup fails or returns no row, defaultpath stays empty and the
                            ' fallback folder is used.
                            param = {New OleDb.OleDbParameter("@paramid", "DefaultReportpath")}
                            Try
                                defaultpath = obj.FillDataTableWithoutTransaction("BelneFenReportGetSettings", param).Rows(0).Item("KeyValue")
                            Catch ex As Exception

                            End Try
                            ' A configured folder is created when it is missing. If creation
                            ' fails, the whole import stops, and the grid is not bound for the
                            ' reports already processed.
                            If (IIf(IsDBNull(defaultpath), "", defaultpath) <> "") Then
                                Try
                                    targetpath = defaultpath & "\"
                                    If Not Directory.Exists(defaultpath) Then
                                        Directory.CreateDirectory(defaultpath)
                                    End If
                                Catch ex As Exception
                                    MsgBox("Error creating Default Path '" & _
           defaultpath & _
           "'." & vbCrLf & vbCrLf & "The Network location may not exist, or you may not have" & _
           vbCrLf & "sufficient privileges to access this location.", 16, "Report")
                                    ImportGrid.ShowLoadingPanel = False
                                    Exit Sub
                                End Try

                            Else
                                ' Without a configured folder, files go to a ReportsCR folder
                                ' under the path returned by obj.EvlavelExePath().
                                targetpath = obj.EvlavelExePath() & "\ReportsCR\"
                                If Not File.Exists(targetpath) Then
                                    Try
                                        If Not Directory.Exists(targetpath) Then
                                            Directory.CreateDirectory(targetpath)
                                        End If
                                    Catch ex As Exception
                                        MsgBox("Error creating Default Path '" & _
               targetpath & _
               "'." & vbCrLf & vbCrLf & "The Network location may not exist, or you may not have" & _
               vbCrLf & "sufficient privileges to access this location.", 16, "Report")
                                        ImportGrid.ShowLoadingPanel = False
                                        Exit Sub
                                    End Try
                                End If
                            End If
                            ' A file already present in the target folder is never replaced here;
                            ' its File Status is marked "Already Exists". For example, with
                            ' targetpath "D:\Rep\" and file "sales.rpt", the check is on
                            ' "D:\Rep\sales.rpt".
                            If File.Exists(IIf(Path.GetDirectoryName(System.Convert.ToString(importdataset.Tables("Report").Rows(i).Item(2))) = "", targetpath & System.Convert.ToString(importdataset.Tables("Report").Rows(i).Item(2)), System.Convert.ToString(importdataset.Tables("Report").Rows(i).Item(2))).ToString()) Then
                                Import_dataset.Tables(0).Rows(importrowcount).Item(3) = "Already Exists"
                            Else
                                'copy the report from import folder to the default path
                                If File.Exists(targetdir + "\files\" + importdataset.Tables("Report").Rows(i).Item(2)) Then
                                    Try
                                        File.Copy(targetdir + "\files\" + importdataset.Tables("Report").Rows(i).Item(2), targetpath + importdataset.Tables("Report").Rows(i).Item(2))
                                        Import_dataset.Tables(0).Rows(importrowcount).Item(3) = "Success"
                                    Catch ex As Exception
                                        Import_dataset.Tables(0).Rows(importrowcount).Item(3) = "Cannot copy the file"
                                    End Try

                                Else
                                    Import_dataset.Tables(0).Rows(importrowcount).Item(3) = "File not found in the Import File"
                                End If
                            End If

                            ' DB Status is Success whenever the report insert returned an id,
                            ' whatever happened to the file copy.
                            Import_dataset.Tables(0).Rows(importrowcount).Item(4) = "Success"


                            ' Column 3 may list several groups separated by commas. For example,
                            ' "Sales,,Finance" splits into "Sales", "" and "Finance", and the
                            ' empty piece is skipped.
                            Dim Temp_reportgroup() As String = Split(System.Convert.ToString(importdataset.Tables("Report").Rows(i).Item(3)), ",")
                            For rowcount As Integer = 0 To UBound(Temp_reportgroup)
                                If Temp_reportgroup(rowcount) <> "" Then
                                    ' Each group link is tried on its own, so a failed link is
                                    ' logged without stopping the others or the report.
                                    Try
                                        param = {New OleDb.OleDbParameter("@reportname", SqlDbType.VarChar) With {.Value = importdataset.Tables("Report").Rows(i).Item(1)}, New OleDb.OleDbParameter("@groupname", SqlDbType.VarChar) With {.Value = Temp_reportgroup(rowcount)}}
                                        obj.ExecuteNonQuery("SpReportGroupimport", param, True)
                                    Catch ex As Exception
                                        Dim err As New ErrorLog
                                        err.LogError(ex)
                                    End Try
                                End If

                            Next

                        ElseIf reportid = "False" Then
                            ' The report already exists in the database, so nothing is written to
                            ' it. Only the file copy is attempted, and unlike the branch above,
                            ' the fallback ReportsCR folder is not created when missing.
                            Dim targetpath As String = ""
                            Dim defaultpath As String = ""
                            param = {New OleDb.OleDbParameter("@paramid", "DefaultReportpath")}
                            Try
                                defaultpath = obj.FillDataTableWithoutTransaction("BelneFenReportGetSettings", param).Rows(0).Item("KeyValue")
                            Catch ex As Exception

                            End Try
                            If (IIf(IsDBNull(defaultpath), "", defaultpath) <> "") Then
                                Try
                                    targetpath = defaultpath & "\"
                                    If Not Directory.Exists(defaultpath) Then
                                        Directory.CreateDirectory(defaultpath)
                                    End If
                                Catch ex As Exception
                                    MsgBox("Error creating Default path '" & _
          defaultpath & _
          "'." & vbCrLf & vbCrLf & "The Network location may not exist, or you may not have" & _
         vbCrLf & "sufficient privileges to access this location.", 16, "Report")
                                    ImportGrid.ShowLoadingPanel = False
                                    Exit Sub
                                End Try

                            Else
                                targetpath = obj.EvlavelExePath() & "\ReportsCR\"
                            End If
                            If File.Exists(IIf(Path.GetDirectoryName(importdataset.Tables("Report").Rows(i).Item(2)) = "", targetpath + importdataset.Tables("Report").Rows(i).Item(2), importdataset.Tables("Report").Rows(i).Item(2)).ToString()) Then
                                Import_dataset.Tables(0).Rows(importrowcount).Item(3) = "Already Exists"
                            Else
                                'copy the report from import folder to the default path
                                If File.Exists(targetdir + "\files\" + importdataset.Tables("Report").Rows(i).Item(2)) Then
                                    Try
                                        File.Copy(targetdir + "\files\" + importdataset.Tables("Report").Rows(i).Item(2), targetpath + importdataset.Tables("Report").Rows(i).Item(2))
                                        Import_dataset.Tables(0).Rows(importrowcount).Item(3) = "Success"
                                    Catch ex As Exception
                                        Import_dataset.Tables(0).Rows(importrowcount).Item(3) = "Cannot copy the file"
                                    End Try

                                Else
                                    Import_dataset.Tables(0).Rows(importrowcount).Item(3) = "File not found in the Import File"
                                End If
                            End If
                            ' This status is what overwrite_table looks for when it decides which
                            ' reports to write again.
                            Import_dataset.Tables(0).Rows(importrowcount).Item(4) = "Already Exists"
                        End If
                        ' The counter advances only after a report's row has been fully handled.
                        importrowcount = importrowcount + 1
                    End If

                Catch ex As Exception
                    'A report that failed keeps its row, so the next report does not write over it.
                    importrowcount = Import_dataset.Tables(0).Rows.Count
                    ' The failure is only logged; the grid row keeps whatever statuses were set
                    ' before the error.
                    Dim err As New ErrorLog
                    err.LogError(ex)
                End Try


            Next
            ' The grid is bound only after every report has been tried. The overwrite button
            ' appears from then on, because overwrite_table works from this grid.
            ImportGrid.ItemsSource = Import_dataset.Tables(0)
            ImportGrid.ShowLoadingPanel = False
            btn_overwrite.Visibility = Windows.Visibility.Visible

        Catch ex As Exception
            ' After an outer failure the grid stays unbound, and the overwrite button keeps
            ' whatever visibility it had.
            ImportGrid.ShowLoadingPanel = False
            Dim err As New ErrorLog
            err.LogError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Second pass, started from the overwrite button. For each visible grid row, it rewrites
    ''' reports marked "Already Exists" in the database, with fresh parameters, and copies again the
    ''' files whose copy did not succeed. It depends on importdataset and lbl_dir still holding what
    ''' the last import left.
    ''' </summary>
    Private Sub overwrite_table()
        Try
            ' The extraction folder is read back from the label and the label is then cleared.
            ' From here on, only targetdir knows the folder.
            targetdir = lbl_dir.Content
            lbl_dir.Content = ""
            Dim selectstatus As String = ""
            ' Only rows the grid currently shows are processed, so rows hidden by a grid filter
            ' are left untouched.
            For i As Integer = 0 To ImportGrid.VisibleRowCount - 1
                Try
                    'The grid leaves out skipped reports and may be sorted, so its row is found in the report table by name.
                    Dim reportrow As Integer = -1
                    ' The first Report row with a matching name wins. When none matches, reportrow
                    ' stays -1, and reading row -1 below throws into this row's handler.
                    For r As Integer = 0 To importdataset.Tables("Report").Rows.Count - 1
                        If importdataset.Tables("Report").Rows(r).Item(1).ToString() = Convert.ToString(ImportGrid.GetCellValue(i, "Name")) Then
                            reportrow = r
                            Exit For
                        End If
                    Next
                    ' The grid text is turned back into its one-letter code. selectstatus is
                    ' declared before the loop, so a text matching none of the cases keeps the
                    ' previous row's code.
                    Select Case CType(ImportGrid.GetCellValue(i, "Report Type"), Object).ToString.Trim
                        Case "System Report"
                            selectstatus = "S"
                        Case "Billing Report"
                            selectstatus = "B"
                        Case "User Report"
                            selectstatus = "U"
                        Case "Partner Report"
                            selectstatus = "P"
                    End Select
                    ' Only reports whose database insert was refused during import are written
                    ' again. Rows already marked Success are not sent to the database again.
                    If ImportGrid.GetCellValue(i, "DB Status") = "Already Exists" Then
                        Dim reportid As Object
                        Dim createddate As String = ""
                        Try
                            createddate = importdataset.Tables("Report").Rows(reportrow).Item("CreatedDate").ToString()
                        Catch ex As Exception
                            createddate = ""
                        End Try

                        ' For system reports the grid file name, which still holds any original
                        ' folder, is cut to its bare name, so "C:\Rep\sales.rpt" is sent as
                        ' "sales.rpt". Other types send the grid value unchanged.
                        param = {New OleDb.OleDbParameter("@reportname", ImportGrid.GetCellValue(i, "Name")), New OleDb.OleDbParameter("@reportfilename", IIf(selectstatus = "S", IIf(Path.GetDirectoryName(CStr(ImportGrid.GetCellValue(i, "Filename"))) = "", CType(ImportGrid.GetCellValue(i, "Filename"), Object), Path.GetFileName(CStr(ImportGrid.GetCellValue(i, "Filename")))), CType(ImportGrid.GetCellValue(i, "Filename"), Object))), New OleDb.OleDbParameter("@reporttype", selectstatus), New OleDb.OleDbParameter("@ReportGroup", CType(ImportGrid.GetCellValue(i, "Group"), Object)), New OleDb.OleDbParameter("@Notes", If(importdataset.Tables("Report").Columns.Count > 5, importdataset.Tables("Report").Rows(reportrow).Item(5).ToString, "")), New OleDb.OleDbParameter("@Synopsis", If(importdataset.Tables("Report").Columns.Count > 6, importdataset.Tables("Report").Rows(reportrow).Item(6).ToString.Trim, "")), New OleDb.OleDbParameter("@CreateDate", If(createddate = "", DBNull.Value, importdataset.Tables("Report").Rows(reportrow).Item("CreatedDate")))}
                        ' The returned value is used as the id of the overwritten report. A
                        ' non-numeric value makes the decimal conversion throw, and the row's
                        ' handler logs it.
                        reportid = obj.ExecuteScalar("SpOverwriteImportData", param, True)
                        param = {New OleDb.OleDbParameter("@reportname", SqlDbType.Decimal) With {.Value = Convert.ToDecimal(reportid.ToString())}}
                        ' The report's old parameters are deleted before the XML ones are inserted
                        ' again. Without this order, each overwrite would add a second copy of
                        ' every parameter.
                        obj.ExecuteNonQuery("BelneFenReportDeleteReportParameter", param, True)
                        For j As Integer = 0 To importdataset.Tables("Parameter").Rows.Count - 1
                            If importdataset.Tables("Parameter").Rows(j).Item(0) = ImportGrid.GetCellValue(i, "Name") Then
                                Dim sequenceno As String = ""
                                Try
                                    sequenceno = importdataset.Tables("Parameter").Rows(j).Item("seqno").ToString()

                                Catch ex As Exception

                                End Try

                                ' Unlike the import, which reads parameter columns by name, these
                                ' columns are read by position 1 to 12. The XML's column order
                                ' must therefore match that layout.
                                param = {New OleDb.OleDbParameter("@userprompt", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(1).ToString()}, New OleDb.OleDbParameter("@parametername", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(2).ToString()}, New OleDb.OleDbParameter("@parametervalue", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(3).ToString()}, New OleDb.OleDbParameter("@parameterformat", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(4).ToString()}, New OleDb.OleDbParameter("@parametertype", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(5).ToString()}, New OleDb.OleDbParameter("@parameterlength", SqlDbType.Decimal) With {.Value = Convert.ToDecimal(importdataset.Tables("Parameter").Rows(j).Item(6))}, New OleDb.OleDbParameter("@defaultvalue", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(7).ToString()}, New OleDb.OleDbParameter("@requiredfield", SqlDbType.Char) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(8).ToString()}, New OleDb.OleDbParameter("@userrequest", SqlDbType.Char) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(9).ToString()}, New OleDb.OleDbParameter("@infile", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(10).ToString()}, New OleDb.OleDbParameter("@controltype", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(11).ToString()}, New OleDb.OleDbParameter("@listoption", SqlDbType.VarChar) With {.Value = importdataset.Tables("Parameter").Rows(j).Item(12).ToString()}, New OleDb.OleDbParameter("@reportid", SqlDbType.Decimal) With {.Value = Convert.ToDecimal(reportid.ToString())}, New OleDb.OleDbParameter("@paramid", SqlDbType.Decimal) With {.Value = 0}, New OleDb.OleDbParameter("@SeqNo", SqlDbType.Int) With {.Value = sequenceno}}
                                obj.ExecuteNonQuery("report_parameter_insert", param, True)
                            End If
                        Next
                        'Update dbstatus column to Success
                        ImportGrid.SetCellValue(i, "DB Status", "Success")
                        ' Refreshing the row makes the changed status show up in the grid right
                        ' away.
                        ImportGrid.RefreshRow(i)
                    End If
                    'If copying the report is fails. Try to over write the report.
                    If ImportGrid.GetCellValue(i, "File Status") <> "Success" Then
                        Dim targetpath As String = ""
                        Dim defaultpath As String = ""
                        param = {New OleDb.OleDbParameter("@paramid", "DefaultReportpath")}
                        Try
                            ' The report folder is resolved the same way as during import: the
                            ' configured setting first, then ReportsCR under the application path.
                            defaultpath = obj.FillDataTableWithoutTransaction("BelneFenReportGetSettings", param).Rows(0).Item("KeyValue")
                        Catch ex As Exception

                        End Try
                        If (IIf(IsDBNull(defaultpath), "", defaultpath) <> "") Then
                            Try
                                targetpath = defaultpath & "\"
                                If Not Directory.Exists(defaultpath) Then
                                    Directory.CreateDirectory(defaultpath)
                                End If
                            Catch ex As Exception
                                MsgBox("Error creating Default path '" & _
            defaultpath & _
            "'." & vbCrLf & vbCrLf & "The Network location may not exist, or you may not have" & _
           vbCrLf & "sufficient privileges to access this location.", 16, "Report")

                                ' A folder that cannot be created ends the whole overwrite, so the
                                ' rows after this one are not processed.
                                Exit Sub
                            End Try

                        Else
                            targetpath = obj.EvlavelExePath() & "\ReportsCR\"
                        End If
                        Dim reportpath = IIf(Path.GetDirectoryName(CStr(ImportGrid.GetCellValue(i, "Filename"))) = "", targetpath + importdataset.Tables("Report").Rows(reportrow).Item(2), importdataset.Tables("Report").Rows(reportrow).Item(2)).ToString()
                        ' Only system reports, type code "S", have their file copied again. Other
                        ' types keep their earlier File Status even when their copy did not
                        ' succeed.
                        If importdataset.Tables("Report").Rows(reportrow).Item(4).ToString.Trim = "S" Then
                            Dim report As String = importdataset.Tables("Report").Rows(reportrow).Item(2)
                            Try
                                If Path.GetDirectoryName(report) <> "" Then
                                    ' The copy passes True to replace any existing file. The
                                    ' source and target both use the bare file name, so a name
                                    ' that still holds a folder is reduced before the copy.
                                    System.IO.File.Copy(targetdir + "\files\" + Path.GetFileName(importdataset.Tables("Report").Rows(reportrow).Item(2)), targetpath + Path.GetFileName(importdataset.Tables("Report").Rows(reportrow).Item(2)), True)
                                Else
                                    System.IO.File.Copy(targetdir + "\files\" + importdataset.Tables("Report").Rows(reportrow).Item(2), targetpath + importdataset.Tables("Report").Rows(reportrow).Item(2), True)
                                End If

                            Catch ex As Exception
                                ' A failed overwrite shows the full target path and then stops the
                                ' whole pass, like a folder failure does.
                                MsgBox("Unable to overwrite the Report" & vbCrLf & vbCrLf & "Please ensure that the following is a valid network location" & vbCrLf & "and that you have the necessary permissions to overwrite it:" & vbCrLf & "'" + targetpath + importdataset.Tables("Report").Rows(reportrow).Item(2) + "'", 16, "Cannot Overwrite Report")
                                Exit Sub
                            End Try


                            ' File Status changes to Success only when the copy finished without
                            ' throwing.
                            ImportGrid.SetCellValue(i, "File Status", "Success")

                            ImportGrid.RefreshRow(i)
                        End If
                    End If
                Catch ex As Exception
                    Dim err As New ErrorLog
                    err.LogError(ex)
                End Try
            Next
        Catch ex As Exception
            Dim err As New ErrorLog
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks before overwriting, because the overwrite replaces database rows and report files.
    ''' Answering No leaves everything as it is and the button still visible.
    ''' </summary>
    Private Sub btn_overwrite_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_overwrite.Click
        Try
            Dim response As MsgBoxResult
            response = MsgBox("Are you sure you want to overwrite it?", MsgBoxStyle.YesNo)
            If response = MsgBoxResult.Yes Then
                overwrite_table()
                ' The button is hidden once the overwrite has run, because overwrite_table has
                ' cleared lbl_dir and a second run would no longer have the extraction folder.
                btn_overwrite.Visibility = Windows.Visibility.Hidden
            Else
            End If
        Catch ex As Exception
            Dim err As New ErrorLog
            err.LogError(ex)
        End Try


    End Sub
End Class
