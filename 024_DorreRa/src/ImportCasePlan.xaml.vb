Imports System.Windows
Imports System.Data.OleDb
Imports System.IO
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors


''' <summary>
''' Previews an imported case plan and writes the parts the user keeps into the database. The
''' constructor fills two grids from the import DataSet. LoadUDF lists user-defined fields, and
''' CreateTreeStruct lists the plan, its actions and their documents as a tree. Each row is marked
''' Add, Update or Ignore after a lookup against existing data. Once the user has adjusted Operation
''' values, the Import button runs ImportdatatoDB. It walks both grid tables, calls one writer per
''' kind of row, places document files in the precedent folder or blob storage, adds document
''' classes and closes the window. The grids' ItemsSource tables and the stored DataSet copy carry
''' the state from building to importing.
''' </summary>
Public Class ImportCasePlanDialog
    Inherits Window
    Implements IDialog


    ''' <summary>
    ''' Holds the copy of the import DataSet that ImportdatatoDB reads; the constructor replaces the
    ''' empty DataSet created here. Tables are addressed by position: 0 plan, 1 actions, 2 follow-up
    ''' actions, 3 dependent actions, 4 documents, 5 sequences, 6 UDF definitions, 7 plan-to-UDF
    ''' links, 8 optional document classes.
    ''' </summary>
    Private oImportedDataset As New DataSet
    Private oZipPath As String

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>
    ''' CreateTreeStruct reads the DataSet passed in, before the copy is stored. Later, the import
    ''' matches grid rows back to the stored copy by their codes.
    ''' </summary>
    Public Sub New(ImportDataset As DataSet, ZipPath As String)
        InitializeComponent()
        CreateTreeStruct(ImportDataset)
        oImportedDataset = ImportDataset.Copy
        oZipPath = ZipPath
    End Sub
    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Writes the text picked in the Operation combo box into the focused row's Operation cell,
    ''' which ImportdatatoDB reads later. Any value other than Ignore makes that row import.
    ''' Exceptions here are discarded without logging.
    ''' </summary>
    Private Sub CmdOperation_PopupClosed_1(sender As Object, e As ClosePopupEventArgs)
        Try
            dxgImportGrid.BeginDataUpdate()
            ' The focused row handle of the tree view identifies the row being edited. The new
            ' value replaces the Add, Update or Ignore text set by CreateTreeStruct.
            dxgImportGrid.SetCellValue(dxgImportGridView.FocusedRowHandle, "Operation", DirectCast(sender, ComboBoxEdit).Text)
            dxgImportGrid.EndDataUpdate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Import works on the stored DataSet copy together with the grids' current rows, including any
    ''' Operation values the user changed.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs) Handles btnImport.Click
        ImportdatatoDB(oImportedDataset)
    End Sub

    Private Sub btncancel_Click(sender As Object, e As RoutedEventArgs) Handles btncancel.Click
        Try
            Me.Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub ImportCasePlan_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the window without importing, the same way as the Cancel button.
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds the tree table shown in dxgImportGrid in three passes: plan rows from table 0,
    ''' actions from table 1 and documents from table 4. IDs count up from 1 across all passes, so a
    ''' row's index in dt is always its ID minus 1. Each row runs CheckImportCasePlanData with a
    ''' table name, code, name and owning code. A first cell of "1" means Add; otherwise the
    ''' returned record is compared with the imported row to choose Ignore or Update. Any exception
    ''' is logged, and the grid is then left without a source.
    ''' </summary>
    Private Sub CreateTreeStruct(ByVal oDataset As DataSet)
        Try

            ' Columns are added without a type, so every value, including ID and ParentID, is
            ' stored as text.
            Dim dt As DataTable = New DataTable
            ' The UDF grid is filled first, using the first plan row's WKCODE for every field. An
            ' empty table 0 makes Rows(0) throw here, so neither grid is filled.
            LoadUDF(oDataset.Tables(6), oDataset.Tables(0).Rows(0)("WKCODE"))
            dt.Columns.Add("ID")
            dt.Columns.Add("ParentID")
            dt.Columns.Add("Code")
            dt.Columns.Add("Name")
            dt.Columns.Add("Status")
            dt.Columns.Add("Operation")
            dt.Columns.Add("From")
            Dim params() As OleDbParameter
            Dim cnt = 0
            ' Plan rows are roots with ParentID 0. Their lookup sends TEMPLATE as the table name
            ' and an empty @WKCODE.
            For i = 0 To oDataset.Tables(0).Rows.Count - 1
                dt.Rows.Add()
                dt.Rows(i)("ID") = i + 1
                dt.Rows(i)("ParentID") = 0
                dt.Rows(i)("Code") = oDataset.Tables(0).Rows(i)("WKCODE")
                dt.Rows(i)("Name") = oDataset.Tables(0).Rows(i)("WKDESC")
                params = New OleDbParameter() { _
                New OleDbParameter("@Table", "TEMPLATE"), _
                New OleDbParameter("@Code", oDataset.Tables(0).Rows(i)("WKCODE")), _
                New OleDbParameter("@NAME", oDataset.Tables(0).Rows(i)("WKDESC")), _
                New OleDbParameter("@WKCODE", "")}
                ' Only the first cell of the first result row is read. An empty result makes
                ' Rows(0) throw, which stops the whole tree build through the outer handler.
                Dim dtable = moKHD.FillDataTable(GetSQLStatement("CheckImportCasePlanData"), params, True)


                ' "1" marks an item with no matching record, so the row is offered as Add.
                If dtable.Rows(0)(0) = "1" Then
                    dt.Rows(i)("Status") = "+"
                    dt.Rows(i)("Operation") = "Add"
                Else
                    ' CheckTemplate receives the existing record first and the imported plan row
                    ' second. The first differing column makes it return False, and the row is
                    ' then marked for Update.
                    If CheckTemplate(dtable.Rows(0), oDataset.Tables(0).Rows(i)) Then
                        dt.Rows(i)("Status") = "="
                        dt.Rows(i)("Operation") = "Ignore"
                    Else
                        dt.Rows(i)("Status") = "<>"
                        dt.Rows(i)("Operation") = "Update"
                    End If
                End If
                ' The From text selects the writer branch in ImportdatatoDB and must match the
                ' Case labels there exactly.
                dt.Rows(i)("From") = "Templates"
                cnt = cnt + 1
            Next

            ' Actions follow directly after the plan rows. Example: one plan row and three actions
            ' give the actions IDs 2, 3 and 4, each with ParentID 1.
            For i = 0 To oDataset.Tables(1).Rows.Count - 1
                dt.Rows.Add()
                ' cnt counts the rows already in dt. Incrementing it before the assignments makes
                ' it the new row's ID, and cnt - 1 becomes its index.
                cnt = cnt + 1
                dt.Rows(cnt - 1)("ID") = cnt
                Try
                    ' Every action is given ParentID 1, the ID of the first plan row, so all
                    ' actions sit under that row.
                    dt.Rows(cnt - 1)("ParentID") = 1
                Catch ex As Exception
                    dt.Rows(cnt - 1)("ParentID") = 0
                End Try

                dt.Rows(cnt - 1)("Code") = oDataset.Tables(1).Rows(i)("ACTIONCODE")
                dt.Rows(cnt - 1)("Name") = oDataset.Tables(1).Rows(i)("DESC")
                params = New OleDbParameter() { _
                New OleDbParameter("@Table", "TEMPLATEACTION"), _
                New OleDbParameter("@Code", oDataset.Tables(1).Rows(i)("ACTIONCODE")), _
                New OleDbParameter("@NAME", oDataset.Tables(1).Rows(i)("DESC")), _
                 New OleDbParameter("@WKCODE", oDataset.Tables(0).Rows(0)("WKCODE"))}
                ' The action lookup sends TEMPLATEACTION as the table name and the first plan
                ' row's WKCODE as the owning code.
                Dim dtable = moKHD.FillDataTable(GetSQLStatement("CheckImportCasePlanData"), params, True)

                If dtable.Rows(0)(0) = "1" Then
                    dt.Rows(cnt - 1)("Status") = "+"
                    dt.Rows(cnt - 1)("Operation") = "Add"
                Else
                    ' Actions also have a result of "2", which marks the row Update without
                    ' comparing columns. Any other value falls through to CheckTemplateAction.
                    If dtable.Rows(0)(0) = "2" Then
                        dt.Rows(cnt - 1)("Status") = "<>"
                        dt.Rows(cnt - 1)("Operation") = "Update"
                    Else
                        If CheckTemplateAction(dtable.Rows(0), oDataset.Tables(1).Rows(i)) Then
                            dt.Rows(cnt - 1)("Status") = "="
                            dt.Rows(cnt - 1)("Operation") = "Ignore"
                        Else
                            dt.Rows(cnt - 1)("Status") = "<>"
                            dt.Rows(cnt - 1)("Operation") = "Update"
                        End If
                    End If

                End If
                dt.Rows(cnt - 1)("From") = "TemplatesAction"

            Next

            ' Each document is attached to a row whose Code equals the document's ACTION, searched
            ' among all rows added so far, plan rows included; the first returned match is used.
            ' Example: rows 1 (plan) and 2 to 4 (actions), with a document whose ACTION equals row
            ' 3's Code, give the document ParentID 3. A document matching no row becomes a root
            ' with ParentID 0.
            For s = 0 To oDataset.Tables(4).Rows.Count - 1
                Dim dr As DataRow() = dt.Select("Code='" + oDataset.Tables(4).Rows(s)("ACTION") + "'")
                dt.Rows.Add()
                cnt = cnt + 1
                dt.Rows(cnt - 1)("ID") = cnt
                Dim wkcode As String = ""
                Try

                    ' An empty match leaves wkcode empty, so the lookup below then runs with no
                    ' owning code.
                    If dr.Count > 0 Then
                        dt.Rows(cnt - 1)("ParentID") = dr(0).ItemArray(0)
                        ' ItemArray(2) of the matched row is its Code column. wkcode therefore
                        ' holds the parent action's code, or the plan's code if a plan row
                        ' matched, and is sent as @WKCODE for the document lookup.
                        wkcode = dr(0).ItemArray(2)
                    Else

                        dt.Rows(cnt - 1)("ParentID") = 0
                        wkcode = ""
                    End If
                Catch ex As Exception
                    dt.Rows(cnt - 1)("ParentID") = 0
                    wkcode = ""
                End Try

                dt.Rows(cnt - 1)("Code") = oDataset.Tables(4).Rows(s)("CODE")
                dt.Rows(cnt - 1)("Name") = oDataset.Tables(4).Rows(s)("NAME")
                params = New OleDbParameter() { _
                New OleDbParameter("@Table", "TEMPLATEDOCUMENT"), _
                New OleDbParameter("@Code", oDataset.Tables(4).Rows(s)("CODE")), _
                New OleDbParameter("@NAME", oDataset.Tables(4).Rows(s)("NAME")), _
                 New OleDbParameter("@WKCODE", wkcode)}
                Dim dtable = moKHD.FillDataTable(GetSQLStatement("CheckImportCasePlanData"), params, True)

                ' Documents have only the "1" result; every other result goes to
                ' CheckTemplateDocument, with the existing record first.
                If dtable.Rows(0)(0) = "1" Then
                    dt.Rows(cnt - 1)("Status") = "+"
                    dt.Rows(cnt - 1)("Operation") = "Add"
                Else
                    If CheckTemplateDocument(dtable.Rows(0), oDataset.Tables(4).Rows(s)) Then
                        dt.Rows(cnt - 1)("Status") = "="
                        dt.Rows(cnt - 1)("Operation") = "Ignore"
                    Else
                        dt.Rows(cnt - 1)("Status") = "<>"
                        dt.Rows(cnt - 1)("Operation") = "Update"
                    End If

                End If
                dt.Rows(cnt - 1)("From") = "TemplatesDocument"
            Next

            ' The tree view builds its hierarchy from ID and ParentID. IDs start at 1, so ParentID
            ' 0 points at no row.
            Me.dxgImportGrid.ItemsSource = dt
            Me.dxgImportGridView.KeyFieldName = "ID"
            Me.dxgImportGridView.ParentFieldName = "ParentID"
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the UDF grid table with one row per row of table 6, in the same order, so
    ''' dtnew.Rows(l) is always the row just added. Each field runs CheckCaseImportUDF with its
    ''' prefix, field name and the plan code WTcode. Result "1" gives Add, "2" gives Add to plan,
    ''' and anything else compares definitions through checkCaseUDF to pick Ignore or Update. These
    ''' Operation texts drive the Select Case in ImportdatatoDB. Failures are logged, and the UDF
    ''' grid is then left unset.
    ''' </summary>
    Private Sub LoadUDF(ByVal UDFds As DataTable, ByVal WTcode As String)
        Try


            Dim dt2 As DataTable
            Dim dtnew As New DataTable
            dtnew.Columns.Add("FilePrefix")
            dtnew.Columns.Add("FileName")
            dtnew.Columns.Add("Status")
            dtnew.Columns.Add("Operation")

            For l = 0 To UDFds.Rows.Count - 1
                Dim params() As OleDbParameter = New OleDbParameter() { _
                                 New OleDbParameter("@FILEPREFIX", UDFds.Rows(l)("FILEPREFIX")), _
                                 New OleDbParameter("@FIELDNAME", UDFds.Rows(l)("FIELDNAME")), _
                                 New OleDbParameter("@WTCODE", WTcode)}

                ' dt2 is replaced on each pass and only its first row is used. An empty result
                ' throws at Rows(0) and ends the loop through the outer handler.
                dt2 = moKHD.FillDataTable(GetSQLStatement("CheckCaseImportUDF"), params, True)
                dtnew.Rows.Add()
                ' The FileName column holds FIELDNAME. ImportdatatoDB uses it, together with
                ' FilePrefix, to find the field again in tables 6 and 7.
                dtnew.Rows(l)("FilePrefix") = UDFds.Rows(l)("FILEPREFIX")
                dtnew.Rows(l)("FileName") = UDFds.Rows(l)("FIELDNAME")

                If dt2.Rows(0)(0) = "1" Then
                    dtnew.Rows(l)("Status") = "+"
                    dtnew.Rows(l)("Operation") = "Add"
                Else
                    ' "2" is listed as Add to plan: the definition itself is left alone and only
                    ' the link to the plan is written later.
                    If dt2.Rows(0)(0) = "2" Then
                        dtnew.Rows(l)("Status") = "+"
                        dtnew.Rows(l)("Operation") = "Add to plan"
                    Else
                        ' checkCaseUDF takes the imported row first and the database row second,
                        ' the reverse of the plan, action and document checks. Each test is an
                        ' equality of the two values, so the order does not change the result.
                        If checkCaseUDF(UDFds.Rows(l), dt2.Rows(0)) Then
                            dtnew.Rows(l)("Status") = "="
                            dtnew.Rows(l)("Operation") = "Ignore"
                        Else
                            dtnew.Rows(l)("Status") = "<>"
                            dtnew.Rows(l)("Operation") = "Update"
                        End If
                    End If

                End If
            Next
            ' The grid's ItemsSource is the table ImportdatatoDB later reads back for the UDF
            ' Operation values.
            Me.dxgImportUDF.ItemsSource = dtnew

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the grid choices in a fixed order: tree rows in grid table order, then UDF rows,
    ''' then document classes from table 8, and the window closes only if no exception escapes. Each
    ''' writer catches and logs its own errors, so one failed row does not stop the others. An
    ''' exception raised in this method itself is logged and leaves the dialog open, and no rollback
    ''' of earlier writes is issued here.
    ''' </summary>
    Private Sub ImportdatatoDB(ByVal Ds As DataSet)
        Try
            Dim dt As New DataTable
            ' This is the table built by CreateTreeStruct, holding the current Operation values,
            ' including those changed in the combo box.
            dt = Me.dxgImportGrid.ItemsSource
            For Each dr As DataRow In dt.Rows
                ' Add and Update are not told apart here; both call the same writer with the
                ' imported row.
                If dr("Operation") <> "Ignore" Then
                    Dim frm = dr("From")
                    Select Case frm
                        Case "Templates"
                            ' The grid row's Code locates the plan row in table 0, and
                            ' UpdateCaseplan writes only the first match.
                            Dim row = Ds.Tables(0).Select("WKCODE='" + dr("Code") + "'")
                            UpdateCaseplan(row)

                        Case "TemplatesAction"
                            Dim row = Ds.Tables(1).Select("ACTIONCODE='" + dr("Code") + "'")
                            ' Actions are written with the trimmed WKCODE of the first plan row as
                            ' the plan code.
                            UpdateCaseplanAction(row, System.Convert.ToString(Ds.Tables(0).Rows(0)("WKCODE")).Trim())
                            ' The follow-up rows from table 2, the dependent-action rows from
                            ' table 3 and the sequence rows from table 5 are selected by the
                            ' action code. An action marked Ignore therefore also skips all of its
                            ' linked rows.
                            Dim rownext = Ds.Tables(2).Select("action='" + dr("Code") + "'")
                            UpdateCaseplanNextAction(rownext)
                            Dim rowDependent = Ds.Tables(3).Select("actioncode='" + dr("Code") + "'")
                            UpdateCaseplanDependentAction(rowDependent)
                            Dim rowsequence = Ds.Tables(5).Select("actioncode='" + dr("Code") + "'")
                            updatesequence(rowsequence)


                        Case "TemplatesDocument"
                            ' rowDocument holds every document row with this Code. The writer
                            ' stores all of them, but the file name below comes from the first.
                            Dim rowDocument = Ds.Tables(4).Select("Code='" + dr("Code") + "'")

                            ' Column 4 holds the document's source path, and only its file-name
                            ' part is kept: "X:\old\Letter.docx" gives "Letter.docx". An empty
                            ' Select result makes rowDocument(0) throw, which ends the remaining
                            ' import through the outer handler.
                            Dim fileName As String = System.IO.Path.GetFileName(rowDocument(0).ItemArray(4).ToString().Trim())
                            Dim sPrecedentFolder As String = Globals.PrecedentFolder
                            ' The record points to the precedent folder plus the plan's WKDESC.
                            ' With PrecedentFolder "P:\Prec" and WKDESC "Alpha", the writer stores
                            ' "P:\Prec\Alpha\Letter.docx". This write comes before any file
                            ' placement, so the record exists even when the file steps below are
                            ' skipped.
                            UpdateCaseplanActionDocument(rowDocument, sPrecedentFolder.Trim() + "\" + Ds.Tables(0).Rows(0)("WKDESC"))


                            ' File placement runs only when the first plan row's WKCODE is not
                            ' empty.
                            Dim templateFolder As String = Ds.Tables(0).Rows(0)("WKCODE")
                            Dim SubFolder As String = ""
                            If templateFolder <> "" Then
                                ' SubFolder is a backslash followed by WKDESC, for example
                                ' "\Alpha". The Substring(1) branches below remove that leading
                                ' backslash.
                                SubFolder = "\" + Ds.Tables(0).Rows(0)("WKDESC")

                                If SubFolder <> "" Then
                                    ' An empty precedent folder reaches the Continue For in the
                                    ' matching Else, which moves straight to the next grid row.
                                    If sPrecedentFolder <> "" Then
                                        sPrecedentFolder = sPrecedentFolder.Trim()

                                        ' The destination must resolve inside the precedent
                                        ' folder. A WKDESC such as "..\Other" resolves elsewhere,
                                        ' and the row is skipped without copying or uploading.
                                        If Not IsPathInsideFolder(sPrecedentFolder, sPrecedentFolder + SubFolder) Then
                                            Continue For
                                        End If

                                        ' Source files are looked for under a CaseWorkFlowExport
                                        ' folder in the temp folder path, created here if missing.
                                        ' If that fails, the folder becomes an empty string, and
                                        ' the paths below are built relative to the current
                                        ' directory.
                                        Dim CaseWorkFlowExportFolder As String = Globals.EvlavelTempFolderPath
                                        CaseWorkFlowExportFolder = System.IO.Path.Combine(CaseWorkFlowExportFolder, "CaseWorkFlowExport")
                                        ' create the CaseWorkFlowExport folder if it doesn't exists in EvlavelTempFolderPath
                                        Try
                                            If Not KHNetworkSecurity.NetworkSecurity.DirectoryExists(CaseWorkFlowExportFolder) Then
                                                KHNetworkSecurity.NetworkSecurity.DirectoryCreate(CaseWorkFlowExportFolder)
                                            End If
                                        Catch ex As Exception
                                            CaseWorkFlowExportFolder = System.String.Empty
                                        End Try

                                        Dim sFileName As String = System.String.Empty
                                        Dim sTemplateFolder As String = System.String.Empty
                                        Try
                                            ' sFileName is the export folder joined with the last
                                            ' segment of the plan's wkpath; for example
                                            ' "C:\Plans\Alpha" gives "<export>\Alpha". It serves
                                            ' as the second folder to search, with the document
                                            ' file name appended. A null wkpath makes CStr throw,
                                            ' leaving sFileName empty.
                                            sFileName = Path.Combine(CaseWorkFlowExportFolder, System.IO.Path.GetFileName(CStr(Ds.Tables(0).Rows(0).Item("wkpath"))))
                                        Catch ex As Exception

                                        End Try

                                        ' sTemplateFolder is the export folder plus WKDESC without
                                        ' its leading backslash, for example "<export>\Alpha". It
                                        ' is the first place the document file is looked for.
                                        Try
                                            If String.IsNullOrEmpty(SubFolder) Then
                                                sTemplateFolder = CaseWorkFlowExportFolder
                                            Else
                                                If SubFolder.Substring(0, 1) = "\" Then
                                                    sTemplateFolder = Path.Combine(CaseWorkFlowExportFolder, SubFolder.Trim().Substring(1))
                                                Else
                                                    sTemplateFolder = Path.Combine(CaseWorkFlowExportFolder, SubFolder.Trim())
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        ' With blob storage the file is uploaded instead of
                                        ' copied. The blob name is WKDESC, a backslash and the
                                        ' file name, for example "Alpha\Letter.docx", under
                                        ' Globals.AzureBlobStorageTemplatesFolder.
                                        If Globals.UseAzureBlobStorage Then
                                            ' delete blob if exists
                                            Dim azureTemplateFolder As String = System.String.Empty

                                            If Not String.IsNullOrEmpty(SubFolder) Then
                                                If SubFolder.Trim().Substring(0, 1) = "\" Then
                                                    azureTemplateFolder = SubFolder.Trim().Substring(1)
                                                Else
                                                    azureTemplateFolder = SubFolder.Trim()
                                                End If
                                            End If

                                            ' The trailing backslash is added only when the folder
                                            ' part is non-empty. An empty WKDESC therefore yields
                                            ' just the file name.
                                            If Not String.IsNullOrEmpty(azureTemplateFolder) Then
                                                If azureTemplateFolder.Substring(azureTemplateFolder.Length - 1) <> "\" Then
                                                    azureTemplateFolder = azureTemplateFolder + "\"
                                                End If
                                            End If

                                            If Not String.IsNullOrEmpty(fileName) Then
                                                If fileName.Substring(0, 1) = "\" Then
                                                    azureTemplateFolder = azureTemplateFolder + fileName.Substring(1)
                                                Else
                                                    azureTemplateFolder = azureTemplateFolder + fileName
                                                End If
                                            End If

                                            Dim azureResult As KHAzureFunctions.AzureResult = Nothing

                                            ' azureResult ends up Nothing, which allows the
                                            ' upload, when the existence check throws or reports a
                                            ' non-zero ErrorCode. It also ends up Nothing when the
                                            ' blob was found and the delete threw or returned
                                            ' ErrorCode 0. It stays set only when a found blob
                                            ' could not be deleted, and then no upload is tried.
                                            Try
                                                azureResult = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(azureTemplateFolder, Globals.AzureBlobStorageTemplatesFolder)
                                            Catch ex As Exception

                                            End Try

                                            If Not azureResult Is Nothing Then
                                                If azureResult.ErrorCode = 0 Then
                                                    azureResult = Nothing
                                                    Try
                                                        azureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(azureTemplateFolder, Globals.AzureBlobStorageTemplatesFolder)
                                                    Catch ex As Exception

                                                    End Try

                                                    If Not azureResult Is Nothing Then
                                                        If azureResult.ErrorCode = 0 Then
                                                            azureResult = Nothing
                                                        End If
                                                    End If
                                                Else
                                                    azureResult = Nothing
                                                End If
                                            End If

                                            If azureResult Is Nothing Then
                                                If KHNetworkSecurity.NetworkSecurity.FileExists(sTemplateFolder + "\" + fileName) Then
                                                    ' upload document to blob
                                                    Try
                                                        ' Upload errors are logged and the loop continues
                                                        ' with the next grid row.
                                                        KHAzureFunctions.AzureFunctions.UploadDocumentToAzure((sTemplateFolder + "\" + fileName), azureTemplateFolder, Globals.AzureBlobStorageTemplatesFolder)
                                                    Catch ex As Exception
                                                        Application.LogHandledError(ex)
                                                    End Try
                                                ElseIf KHNetworkSecurity.NetworkSecurity.FileExists(sFileName + "\" + fileName) Then
                                                    ' upload document to blob
                                                    Try
                                                        KHAzureFunctions.AzureFunctions.UploadDocumentToAzure((sFileName + "\" + fileName), azureTemplateFolder, Globals.AzureBlobStorageTemplatesFolder)
                                                    Catch ex As Exception
                                                        Application.LogHandledError(ex)
                                                    End Try

                                                End If
                                            End If
                                        Else
                                            ' Without blob storage the file is copied into the
                                            ' precedent folder plus SubFolder, for example
                                            ' "P:\Prec\Alpha", the same folder the database record
                                            ' points at.
                                            Dim sDestinationFolder As String = sPrecedentFolder + SubFolder
                                            ' create the destination folder if it doesn't exists
                                            If Not KHNetworkSecurity.NetworkSecurity.DirectoryExists(sDestinationFolder) Then
                                                ' A destination folder that cannot be created skips
                                                ' this row's copy through Continue For.
                                                Try
                                                    KHNetworkSecurity.NetworkSecurity.DirectoryCreate(sDestinationFolder)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            Try
                                                ' The two source locations are the same as for the
                                                ' upload and are tried in the same order. The True
                                                ' argument overwrites an existing file at the
                                                ' destination, and copy errors are logged.
                                                If KHNetworkSecurity.NetworkSecurity.FileExists(sTemplateFolder + "\" + fileName) Then
                                                    KHNetworkSecurity.NetworkSecurity.FileCopy((sTemplateFolder + "\" + fileName), sDestinationFolder + "\" + fileName, True)
                                                ElseIf KHNetworkSecurity.NetworkSecurity.FileExists(sFileName + "\" + fileName) Then
                                                    KHNetworkSecurity.NetworkSecurity.FileCopy((sFileName + "\" + fileName), sDestinationFolder + "\" + fileName, True)
                                                End If
                                            Catch ex As Exception
                                                Application.LogHandledError(ex)
                                            End Try
                                        End If
                                    Else
                                        Continue For
                                    End If
                                End If
                            End If

                        Case Else

                    End Select
                End If
            Next


            ' UDF rows are applied after all tree rows. Add and Update both write the field
            ' definition from table 6 and then the plan link from table 7. Add to plan writes only
            ' the link, and Ignore or any other text does nothing.
            Dim Udfdt As New DataTable
            Udfdt = Me.dxgImportUDF.ItemsSource
            For Each dr As DataRow In Udfdt.Rows
                Dim op = dr("Operation")
                Select Case op
                    Case "Add"
                        ' The definition is found by field name and file prefix, the pair LoadUDF
                        ' stored in FileName and FilePrefix.
                        Dim row = Ds.Tables(6).Select("FIELDNAME='" + dr("FileName") + "' and FILEPREFIX='" + dr("FilePrefix") + "'")
                        updateUDFTable(row)
                        ' The link row is found by the first plan row's WKCODE together with the
                        ' field name and prefix, so only links for that plan are written.
                        Dim row1 = Ds.Tables(7).Select("UDWKCODE='" + Ds.Tables(0).Rows(0)("WKCODE") + "' and UDUVCODE='" + dr("FileName") + "' and UDFILE='" + dr("FilePrefix") + "'")
                        updateCaseUDF(row1)
                    Case "Add to plan"
                        ' Add to plan skips updateUDFTable, so an existing field definition is
                        ' left as it is.
                        Dim row = Ds.Tables(7).Select("UDWKCODE='" + Ds.Tables(0).Rows(0)("WKCODE") + "' and UDUVCODE='" + dr("FileName") + "' and UDFILE='" + dr("FilePrefix") + "'")
                        updateCaseUDF(row)
                    Case "Update"
                        Dim row = Ds.Tables(6).Select("FIELDNAME='" + dr("FileName") + "' and FILEPREFIX='" + dr("FilePrefix") + "'")
                        updateUDFTable(row)
                        Dim row1 = Ds.Tables(7).Select("UDWKCODE='" + Ds.Tables(0).Rows(0)("WKCODE") + "' and UDUVCODE='" + dr("FileName") + "' and UDFILE='" + dr("FilePrefix") + "'")
                        updateCaseUDF(row1)


                End Select
            Next

            ' Document classes are imported only when the DataSet has a ninth table with rows.
            ' Each row is executed with CaseImportDocClass regardless of any grid choice.
            If Ds.Tables.Count >= 9 Then
                If Not Ds.Tables(8) Is Nothing Then
                    If Ds.Tables(8).Rows.Count > 0 Then
                        For intrw As Int32 = 0 To Ds.Tables(8).Rows.Count - 1
                            Dim params() As OleDbParameter = New OleDbParameter() { _
                               New OleDbParameter("@CLASSCODE", Ds.Tables(8).Rows(intrw).Item("CLASSCODE")), _
                               New OleDbParameter("@CLASSDESCRIPTION", Ds.Tables(8).Rows(intrw).Item("CLASSDESCRIPTION")), _
                               New OleDbParameter("@Retired", Ds.Tables(8).Rows(intrw).Item("Retired"))}


                            moKHD.ExecuteNonQuery(GetSQLStatement("CaseImportDocClass"), params, True)
                        Next
                    End If
                End If
            End If

            ' Reached only when no exception has escaped the steps above; otherwise the handler
            ' logs it and the dialog stays open.
            Me.Close()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when candidatePath, after full-path normalisation, equals baseFolder or lies
    ''' below it. Both paths lose trailing separators and get exactly one back, so "C:\Prec2\" does
    ''' not start with "C:\Prec\" and is not taken as inside "C:\Prec". The comparison ignores case.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal baseFolder As String, ByVal candidatePath As String) As Boolean
        Try
            Dim sBase As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar
            Dim sCandidate As String = Path.GetFullPath(candidatePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar
            Return sCandidate.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any exception, such as one from GetFullPath on an empty or invalid path, counts as
            ' outside, so the caller skips the document.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one plan from the first of the selected rows, using column positions 0 to 12 of table
    ''' 0. The stored values therefore depend on the column order of the imported table, not on its
    ''' column names. An empty array makes dtrow(0) throw; the error is logged and nothing is
    ''' written.
    ''' </summary>
    Private Sub UpdateCaseplan(ByVal dtrow() As DataRow)
        Try


            Dim params() As OleDbParameter = New OleDbParameter() { _
               New OleDbParameter("@WKTYPE", dtrow(0).ItemArray(0)), _
               New OleDbParameter("@WKCODE", dtrow(0).ItemArray(1)), _
               New OleDbParameter("@WKDESC", dtrow(0).ItemArray(2)), _
               New OleDbParameter("@WKACTION", dtrow(0).ItemArray(3)), _
               New OleDbParameter("@WKACCSRN", dtrow(0).ItemArray(4)), _
               New OleDbParameter("@WKSRNLIT", dtrow(0).ItemArray(5)), _
               New OleDbParameter("@WKSRNCON", dtrow(0).ItemArray(6)), _
               New OleDbParameter("@WKSRNPRB", dtrow(0).ItemArray(7)), _
               New OleDbParameter("@WKSRNDRC", dtrow(0).ItemArray(8)), _
               New OleDbParameter("@WKSRNGEN", dtrow(0).ItemArray(9)), _
               New OleDbParameter("@WKPATH", dtrow(0).ItemArray(10)), _
                New OleDbParameter("@Dept", dtrow(0).ItemArray(11)), _
                New OleDbParameter("@SourceMatter", dtrow(0).ItemArray(12))}


            ' The scalar returned by ImportAddCasePlan is not used.
            moKHD.ExecuteScalar(GetSQLStatement("ImportAddCasePlan"), params, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the first selected action row through ImportAddTemplateActions. CaseWorkCode is the
    ''' plan code supplied by the caller rather than a column of the row. An empty array throws at
    ''' dtrow(0) and is logged.
    ''' </summary>
    Private Sub UpdateCaseplanAction(ByVal dtrow() As DataRow, ByVal CaseWorkCode As String)
        Try

            ' Values are taken by position, in an order unlike the parameter order: @DESC comes
            ' from column 15, @WKTCODE from 28 and @Flag from 30. Reordering the columns of table
            ' 1 changes what is stored.
            Dim params() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@ACTIONCODE", dtrow(0).ItemArray(0)),
               New OleDbParameter("@DESC", dtrow(0).ItemArray(15)), _
               New OleDbParameter("@WKTCODE", dtrow(0).ItemArray(28)), _
               New OleDbParameter("@ACTTYPE", dtrow(0).ItemArray(2)), _
               New OleDbParameter("@ACTIONCATEGORY", dtrow(0).ItemArray(1)), _
               New OleDbParameter("@STATUS", dtrow(0).ItemArray(25)), _
               New OleDbParameter("@PROCESSTYPE", dtrow(0).ItemArray(22)), _
               New OleDbParameter("@PUBLISHER", dtrow(0).ItemArray(23)), _
               New OleDbParameter("@UPDATEFIELD", dtrow(0).ItemArray(26)), _
               New OleDbParameter("@UPDATEVALUE", dtrow(0).ItemArray(27)), _
                New OleDbParameter("@HIGHLIGHTED", dtrow(0).ItemArray(18)), _
                New OleDbParameter("@MILESTONETYPE", dtrow(0).ItemArray(19)), _
                New OleDbParameter("@PRIORITY", dtrow(0).ItemArray(21)), _
                New OleDbParameter("@NEXTACTIONOPTIONAL", dtrow(0).ItemArray(20)), _
                New OleDbParameter("@BILLABLE", dtrow(0).ItemArray(10)), _
               New OleDbParameter("@EMAIL", dtrow(0).ItemArray(17)), _
                New OleDbParameter("@BILLDESCRIPTION", dtrow(0).ItemArray(11)), _
               New OleDbParameter("@AssignActionTo", dtrow(0).ItemArray(6)), _
               New OleDbParameter("@ASSIGNHANDLER", dtrow(0).ItemArray(3)), _
               New OleDbParameter("@AssignTeamActionTo", dtrow(0).ItemArray(29)), _
               New OleDbParameter("@ASSIGNTEAM", dtrow(0).ItemArray(4)), _
                New OleDbParameter("@ChargeValue", dtrow(0).ItemArray(13)), _
                New OleDbParameter("@Arrangement", dtrow(0).ItemArray(5)), _
                New OleDbParameter("@ChargeInterest", dtrow(0).ItemArray(12)), _
                New OleDbParameter("@Description", dtrow(0).ItemArray(16)), _
                New OleDbParameter("@AutoPopulate", dtrow(0).ItemArray(9)), _
                New OleDbParameter("@RequiredAction", dtrow(0).ItemArray(24)), _
                New OleDbParameter("@AuthorisationRequired", dtrow(0).ItemArray(8)), _
                New OleDbParameter("@Authby", dtrow(0).ItemArray(7)), _
               New OleDbParameter("@ConfirmByPW", dtrow(0).ItemArray(14)), _
                New OleDbParameter("@CASEWORKCODE", CaseWorkCode), _
                New OleDbParameter("@Flag", dtrow(0).ItemArray(30))}
            moKHD.ExecuteScalar(GetSQLStatement("ImportAddTemplateActions"), params, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes every selected follow-up row, taking the six values from columns 0 to 5 in order. An
    ''' empty array writes nothing.
    ''' </summary>
    Private Sub UpdateCaseplanNextAction(ByVal dtrow() As DataRow)
        Try
            For j = 0 To dtrow.Count - 1
                Dim params As OleDbParameter() = New OleDbParameter() { _
                       New OleDbParameter("@Action", dtrow(j).ItemArray(0)), _
                       New OleDbParameter("@NextAction", dtrow(j).ItemArray(1)), _
                       New OleDbParameter("@Decision", dtrow(j).ItemArray(2)), _
                       New OleDbParameter("@Optional", dtrow(j).ItemArray(3)), _
                       New OleDbParameter("@WhenType", dtrow(j).ItemArray(4)), _
                       New OleDbParameter("@When", dtrow(j).ItemArray(5))}

                ' An exception on one row ends this call's loop, so the later follow-up rows for
                ' the same action are not written; the caller continues.
                moKHD.ExecuteScalar(GetSQLStatement("ImportFollowupActions"), params, True)

            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each dependent-action row. The record ID comes from column 2, the time-frame amount
    ''' from column 3 and the time frame from column 5, while Status is read by column name.
    ''' </summary>
    Private Sub UpdateCaseplanDependentAction(ByVal dtrow() As DataRow)
        Try
            For j = 0 To dtrow.Count - 1
                Dim params As OleDbParameter() = New OleDbParameter() { _
                        New OleDbParameter("@RecordID", dtrow(j).ItemArray(2)), _
                        New OleDbParameter("@ActionCode", dtrow(j).ItemArray(0)), _
                       New OleDbParameter("@DependentActionCode", dtrow(j).ItemArray(1)), _
                       New OleDbParameter("@TimeFrame", dtrow(j).ItemArray(5)), _
                       New OleDbParameter("@TimeFramAmount", dtrow(j).ItemArray(3)), _
                       New OleDbParameter("@Status", dtrow(j)("STATUS"))}

                moKHD.ExecuteScalar(GetSQLStatement("DependentActionInsert"), params, True)

            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each selected document row through ImportActionDocuments, with values taken by column
    ''' position. The stored path is filepath, a backslash and the file-name part of column 4, so
    ''' with the default empty filepath it would be "\Letter.docx".
    ''' </summary>
    Private Sub UpdateCaseplanActionDocument(ByVal dtrow() As DataRow, Optional ByVal filepath As String = "")
        Try
            For j = 0 To dtrow.Count - 1

                Dim params As OleDbParameter() = New OleDbParameter() { _
                       New OleDbParameter("@Code", dtrow(j).ItemArray(0)), _
                       New OleDbParameter("@DICTATION", dtrow(j).ItemArray(1)), _
                       New OleDbParameter("@OPENDURINGDICTATION", dtrow(j).ItemArray(6)), _
                       New OleDbParameter("@OverWrite", dtrow(j).ItemArray(7)), _
                       New OleDbParameter("@STORE", dtrow(j).ItemArray(8)), _
                       New OleDbParameter("@FilePath", filepath + "\" + System.IO.Path.GetFileName(dtrow(j).ItemArray(4))), _
                       New OleDbParameter("@Name", dtrow(j).ItemArray(5)), _
                       New OleDbParameter("@Type", dtrow(j).ItemArray(10)), _
                       New OleDbParameter("@Docclass", dtrow(j).ItemArray(2)), _
                       New OleDbParameter("@StartToken", dtrow(j).ItemArray(9)), _
                       New OleDbParameter("@EndToken", dtrow(j).ItemArray(3)), _
                       New OleDbParameter("@ActionCode", dtrow(j).ItemArray(11)), _
                       New OleDbParameter("@OPTIONAL", dtrow(j).ItemArray(13))}


                ' Each row is sent separately; an exception stops the remaining rows of this call
                ' and is logged below.
                moKHD.ExecuteScalar(GetSQLStatement("ImportActionDocuments"), params, True)

            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each sequence row through UpdateImportsequence, using columns 0 to 3 in order. An
    ''' empty array writes nothing.
    ''' </summary>
    Private Sub updatesequence(ByVal dtrow() As DataRow)
        Try
            For j = 0 To dtrow.Count - 1

                Dim params As OleDbParameter() = New OleDbParameter() { _
                      New OleDbParameter("@WORKTYPE", dtrow(j).ItemArray(0)), _
                      New OleDbParameter("@ACTIONCODE", dtrow(j).ItemArray(1)), _
                      New OleDbParameter("@SEQ", dtrow(j).ItemArray(2)), _
                      New OleDbParameter("@FORCOPY", dtrow(j).ItemArray(3))}

                moKHD.ExecuteScalar(GetSQLStatement("UpdateImportsequence"), params, True)

            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each UDF definition through ImportUDF. Parameters follow column positions 0 to 27,
    ''' which are in alphabetical order of the parameter names.
    ''' </summary>
    Private Sub updateUDFTable(ByVal dt() As DataRow)
        Try
            For j = 0 To dt.Count - 1

                Dim params As OleDbParameter() = New OleDbParameter() { _
                      New OleDbParameter("@ACTUALNAME", dt(j).ItemArray(0)), _
                      New OleDbParameter("@CALCINITIALVALUE", dt(j).ItemArray(1)), _
                      New OleDbParameter("@COMMON", dt(j).ItemArray(2)), _
                       New OleDbParameter("@DECMIAL", dt(j).ItemArray(3)), _
                      New OleDbParameter("@ENABLED", dt(j).ItemArray(4)), _
                      New OleDbParameter("@FIELDNAME", dt(j).ItemArray(5)), _
                      New OleDbParameter("@FILEPREFIX", dt(j).ItemArray(6)), _
                       New OleDbParameter("@FONT", dt(j).ItemArray(7)), _
                       New OleDbParameter("@FORMAT", dt(j).ItemArray(8)), _
                       New OleDbParameter("@HEIGHT", dt(j).ItemArray(9)), _
                       New OleDbParameter("@HIGH", dt(j).ItemArray(10)), _
                       New OleDbParameter("@INITIALVALUE", dt(j).ItemArray(11)), _
                       New OleDbParameter("@ISLOCK", dt(j).ItemArray(12)), _
                       New OleDbParameter("@LEFT", dt(j).ItemArray(13)), _
                       New OleDbParameter("@LENGTH", dt(j).ItemArray(14)), _
                       New OleDbParameter("@LOW", dt(j).ItemArray(15)), _
                       New OleDbParameter("@MULTILINE", dt(j).ItemArray(16)), _
                       New OleDbParameter("@OVERRIDEINITIALVALUE", dt(j).ItemArray(17)), _
                       New OleDbParameter("@PROMPT", dt(j).ItemArray(18)), _
                       New OleDbParameter("@READONLY", dt(j).ItemArray(19)), _
                       New OleDbParameter("@REQUIRED", dt(j).ItemArray(20)), _
                       New OleDbParameter("@SYSTEMFIELD", dt(j).ItemArray(21)), _
                       New OleDbParameter("@TOP", dt(j).ItemArray(22)), _
                       New OleDbParameter("@TYPE", dt(j).ItemArray(23)), _
                        New OleDbParameter("@UDFCategory", dt(j).ItemArray(24)), _
                       New OleDbParameter("@VALIDATION", dt(j).ItemArray(25)), _
                       New OleDbParameter("@VISIBLE", dt(j).ItemArray(26)), _
                       New OleDbParameter("@WIDTH", dt(j).ItemArray(27))}

                moKHD.ExecuteScalar(GetSQLStatement("ImportUDF"), params, True)

            Next
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each plan-to-UDF link from columns 0 to 4 of table 7 through ImportCasePlanUDF.
    ''' </summary>
    Private Sub updateCaseUDF(ByVal dt() As DataRow)
        Try
            For j = 0 To dt.Count - 1

                Dim params As OleDbParameter() = New OleDbParameter() {
                    New OleDbParameter("@IncludeInMatterCopy", dt(j).ItemArray(0)),
                    New OleDbParameter("@UDFILE", dt(j).ItemArray(1)),
                    New OleDbParameter("@UDSEQ", dt(j).ItemArray(2)),
                    New OleDbParameter("@UDUVCODE", dt(j).ItemArray(3)),
                    New OleDbParameter("@UDWKCODE", dt(j).ItemArray(4))}

                moKHD.ExecuteScalar(GetSQLStatement("ImportCasePlanUDF"), params, True)


            Next

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when every listed column is equal in the imported definition (left) and
    ''' the existing one (right). It stops at the first mismatch with False. If a comparison throws,
    ''' for instance on a missing column, the error is logged and the last assigned result is
    ''' returned: False if the first column failed, otherwise True from the previous match.
    ''' </summary>
    Private Function checkCaseUDF(ByVal LeftdataRow As DataRow, ByVal rightdatarow As DataRow) As Boolean
        Dim bequl As Boolean = False
        Try


            ' Each column repeats the same step: a match records True and moves on, and a mismatch
            ' returns False at once.
            If LeftdataRow("ACTUALNAME") = rightdatarow("ACTUALNAME") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("CALCINITIALVALUE") = rightdatarow("CALCINITIALVALUE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("COMMON") = rightdatarow("COMMON") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("ENABLED") = rightdatarow("ENABLED") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("FIELDNAME") = rightdatarow("FIELDNAME") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("FILEPREFIX") = rightdatarow("FILEPREFIX") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("FONT") = rightdatarow("FONT") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("FORMAT") = rightdatarow("FORMAT") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("HEIGHT") = rightdatarow("HEIGHT") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("HIGH") = rightdatarow("HIGH") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("INITIALVALUE") = rightdatarow("INITIALVALUE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("ISLOCK") = rightdatarow("ISLOCK") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("LEFT") = rightdatarow("LEFT") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("LENGTH") = rightdatarow("LENGTH") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("LOW") = rightdatarow("LOW") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("MULTILINE") = rightdatarow("MULTILINE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("OVERRIDEINITIALVALUE") = rightdatarow("OVERRIDEINITIALVALUE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("PROMPT") = rightdatarow("PROMPT") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            ' The definition is compared on DECIMAL here, whereas updateUDFTable sends column 3 as
            ' @DECMIAL.
            If LeftdataRow("DECIMAL") = rightdatarow("DECIMAL") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("READONLY") = rightdatarow("READONLY") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("REQUIRED") = rightdatarow("REQUIRED") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("SYSTEMFIELD") = rightdatarow("SYSTEMFIELD") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("TOP") = rightdatarow("TOP") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("TYPE") = rightdatarow("TYPE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("UDFCategory") = rightdatarow("UDFCategory") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("VALIDATION") = rightdatarow("VALIDATION") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("VISIBLE") = rightdatarow("VISIBLE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WIDTH") = rightdatarow("WIDTH") Then
                bequl = True
            Else
                bequl = False
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' Reached when all columns match (True), when the last column differs (False) or after a
        ' logged exception.
        Return bequl
    End Function

    ''' <summary>
    ''' Compares the existing plan record (left) with the imported plan row (right) on thirteen
    ''' columns, WKTYPE through SourceMatter. These are named like UpdateCaseplan's parameters. The
    ''' result is False at the first difference, and exceptions are handled as in checkCaseUDF.
    ''' </summary>
    Private Function CheckTemplate(ByVal LeftdataRow As DataRow, ByVal rightdatarow As DataRow) As Boolean
        Dim bequl As Boolean = False
        Try
            If LeftdataRow("WKTYPE") = rightdatarow("WKTYPE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKCODE") = rightdatarow("WKCODE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKDESC") = rightdatarow("WKDESC") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKACTION") = rightdatarow("WKACTION") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKACCSRN") = rightdatarow("WKACCSRN") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKSRNLIT") = rightdatarow("WKSRNLIT") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKSRNCON") = rightdatarow("WKSRNCON") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKSRNPRB") = rightdatarow("WKSRNPRB") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKSRNDRC") = rightdatarow("WKSRNDRC") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKSRNGEN") = rightdatarow("WKSRNGEN") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKPATH") = rightdatarow("WKPATH") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("Dept") = rightdatarow("Dept") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("SourceMatter") = rightdatarow("SourceMatter") Then
                bequl = True
            Else
                bequl = False
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' True here means every column from WKTYPE to SourceMatter matched, so the plan row is
        ' shown as Ignore.
        Return bequl
    End Function

    ''' <summary>
    ''' Compares the existing action record (left) with the imported action row (right), column by
    ''' column in the listed order, and returns False at the first difference. A matching pair marks
    ''' the grid row Ignore. Exceptions are logged and the last assigned result is returned.
    ''' </summary>
    Private Function CheckTemplateAction(ByVal LeftdataRow As DataRow, ByVal rightdatarow As DataRow) As Boolean
        Dim bequl As Boolean = False
        Try
            If LeftdataRow("ACTIONCODE") = rightdatarow("ACTIONCODE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("ACTIONCATEGORY") = rightdatarow("ACTIONCATEGORY") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("ACTTYPE") = rightdatarow("ACTTYPE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("SASSIGNHANDLER") = rightdatarow("SASSIGNHANDLER") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("ASSIGNTEAM") = rightdatarow("ASSIGNTEAM") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("Arrangement") = rightdatarow("Arrangement") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("AssignActionTo") = rightdatarow("AssignActionTo") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("Authby") = rightdatarow("Authby") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("AuthorisationRequired") = rightdatarow("AuthorisationRequired") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("AutoPopulate") = rightdatarow("AutoPopulate") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("BILLABLE") = rightdatarow("BILLABLE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("BILLDESCRIPTION") = rightdatarow("BILLDESCRIPTION") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("ChargeInterest") = rightdatarow("ChargeInterest") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("ChargeValue") = rightdatarow("ChargeValue") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("ConfirmByPW") = rightdatarow("ConfirmByPW") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("DESC") = rightdatarow("DESC") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("Description") = rightdatarow("Description") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("EMAIL") = rightdatarow("EMAIL") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("HIGHLIGHTED") = rightdatarow("HIGHLIGHTED") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("MILESTONETYPE") = rightdatarow("MILESTONETYPE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("NEXTACTIONOPTIONAL") = rightdatarow("NEXTACTIONOPTIONAL") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("PRIORITY") = rightdatarow("PRIORITY") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("PROCESSTYPE") = rightdatarow("PROCESSTYPE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("PUBLISHER") = rightdatarow("PUBLISHER") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("RequiredAction") = rightdatarow("RequiredAction") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("STATUS") = rightdatarow("STATUS") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("UPDATEFIELD") = rightdatarow("UPDATEFIELD") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("UPDATEVALUE") = rightdatarow("UPDATEVALUE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("WKTCODE") = rightdatarow("WKTCODE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("Flag") = rightdatarow("Flag") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("AssignTeamActionTo") = rightdatarow("AssignTeamActionTo") Then
                bequl = True
            Else
                bequl = False
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' True only if every column through AssignTeamActionTo matched, unless an exception cut
        ' the checks short.
        Return bequl
    End Function

    ''' <summary>
    ''' Compares the existing document record (left) with the imported document row (right) on
    ''' eleven columns, CODE through TYPE. It returns False at the first difference, so a differing
    ''' FILEPATH alone is enough to mark the document for Update.
    ''' </summary>
    Private Function CheckTemplateDocument(ByVal LeftdataRow As DataRow, ByVal rightdatarow As DataRow) As Boolean
        Dim bequl As Boolean = False
        Try
            If LeftdataRow("CODE") = rightdatarow("CODE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("DICTATION") = rightdatarow("DICTATION") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("DOCCLASS") = rightdatarow("DOCCLASS") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("EndToken") = rightdatarow("EndToken") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("FILEPATH") = rightdatarow("FILEPATH") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("NAME") = rightdatarow("NAME") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("OPENDURINGDICTATION") = rightdatarow("OPENDURINGDICTATION") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("OverWrite") = rightdatarow("OverWrite") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("STORE") = rightdatarow("STORE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("StartToken") = rightdatarow("StartToken") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
            If LeftdataRow("TYPE") = rightdatarow("TYPE") Then
                bequl = True
            Else
                bequl = False
                Return bequl
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' False is returned at the first mismatch, True after all eleven columns match, and the
        ' last assigned value after a logged exception.
        Return bequl
    End Function

End Class
