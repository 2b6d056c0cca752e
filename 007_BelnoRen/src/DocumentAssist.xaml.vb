' Drives a window that shows document-assist fields as a tree, builds bracketed merge codes from
' the focused field and exports or imports field definitions as XML. The constructor gates startup
' on session, logon, skin and database checks, and AfterLoad then fills the tree and contact-type
' lookup. LoadTree refills dtDocument and resets dtIEDocument, the export set that node check
' boxes add to and remove from. Import reads a file, CheckStatus asks the database what each row
' would do and switches the window into an import grid, and btnImport or btnCancel switch it back.
' CopyString and the row double-click handler share the same code-building rules.
Imports DevExpress.Xpf.Grid
Imports ComponentLogon
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Public Class DocumentAssistWindow : Implements IDialog

    ''' <summary>
    ''' Backing field for Cancelled; nothing in this window sets it, so it only changes through the
    ''' property.
    ''' </summary>
    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' IDialog hooks with empty bodies; the window keeps no state of its own for cancel or accept.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' Initial data load: the Common flag maps checked to 0 and unchecked to 1, the same mapping
    ''' every reload in this window uses; the contact-type lookup is filled after the tree.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        If chkcommon.IsChecked = True Then
            LoadTree(0)
        Else
            LoadTree(1)
        End If
        LoadContact()

    End Sub
    ''' <summary>
    ''' Rows currently bound to the tree grid, replaced on each LoadTree; import clones its schema,
    ''' so LoadTree must have run before import.
    ''' </summary>
    Dim dtDocument As DataTable
    ''' <summary>
    ''' Rows the user has ticked for export, with dtDocument's schema; LoadTree replaces it with an
    ''' empty clone, so any reload discards the current ticks.
    ''' </summary>
    Dim dtIEDocument As New DataTable
    Public Sub New()
        Dim oGraph As KHSkins.AppSkin

        ' Looks for other processes with this name; if one runs in a different session than this
        ' one, the application shuts down (or ends when there is no Application object) before any
        ' logon or UI work.
        If System.Diagnostics.Process.GetProcessesByName("BelnoRen").Length > 0 Then
            Dim p() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
            For Each ps As System.Diagnostics.Process In p
                If ps.ProcessName = "BelnoRen" Then
                    If ps.Id <> Process.GetCurrentProcess.Id Then
                        If ps.SessionId <> Process.GetCurrentProcess.SessionId Then
                            If (System.Windows.Application.Current IsNot Nothing) Then
                                Application.Current.Shutdown()
                            Else
                                End
                            End If
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If
        ' A failed logon ends the process outright rather than returning a window without content.
        If LogonHandler.LogonToKeyhouse("DorreRa") = False Then
            End
            Exit Sub
        End If

        oGraph = Nothing
        ' The skin object must be in application resources; without it the process ends, since its
        ' SizeFactor is set below.
        If (System.Windows.Application.Current IsNot Nothing) AndAlso (System.Windows.Application.Current.Resources IsNot Nothing) Then
            oGraph = CType(System.Windows.Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
        End If
        If (oGraph Is Nothing) Then
            End
        End If
        ' OLE DB binds parameters by position, so handler then key must stay in the order the
        ' GetUserSettings statement expects.
        Dim oParams As OleDbParameter() = New OleDbParameter(1) {
            New OleDbParameter("@Handler", LogonHandler.sHandler),
            New OleDbParameter("@key", "FontSizeAdjustment")
        }

        If (DBCode.OpenDBConnection = False) Then
            End
            Exit Sub
        End If
        ' Reads the user's font-size adjustment; when no row comes back the skin keeps its current
        ' size factor.
        Dim dtFontSize As DataTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("GetUserSettings"), oParams, True)
        If (dtFontSize.Rows.Count > 0) Then
            Dim dFontSize As Integer = 100
            ' A value that does not parse as an integer is swallowed and the default of 100 stays
            ' in place.
            Try
                dFontSize = CInt(dtFontSize.Rows(0).Item(0).ToString.Trim)
            Catch ex As Exception
            End Try
            ' Values outside 70 to 120 fall back to 100 rather than being clamped to the edge: 85
            ' stays 85, 65 becomes 100 and 130 becomes 100.
            If (dFontSize < 70) Then
                dFontSize = 100
            ElseIf (dFontSize > 120) Then
                dFontSize = 100
            End If
            ' Set before InitializeComponent, so the factor is already on the skin when the
            ' window's content is created.
            oGraph.SizeFactor = dFontSize
        End If

        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub


    ''' <summary>
    ''' Routes closing through the IDialog timer hook with preview clearing requested.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub


    ''' <summary>
    ''' Remembers the focused row's field name before opening the add dialog, then after a confirmed
    ''' add reloads the tree and tries to reselect that same field; the reselect also runs when the
    ''' dialog is cancelled.
    ''' </summary>
    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        Try
            With Me.DocumentAssistGrid
                Dim sValue As Object
                Dim nrow As Integer = DocumentAssistGridView.FocusedRowHandle
                sValue = .GetCellValue(CInt(nrow.ToString.Trim), "FIELDNAME")
                ' The first argument "True" marks the dialog as adding a new field; the modify
                ' handlers pass "False" together with the focused row's columns.
                Dim oDialog As New AddDocumentAssistDialog("True", "", "", "") With {.Owner = Window.GetWindow(Me)}
                Dim bResult As Boolean? = oDialog.ShowDialog()
                If bResult = True Then
                    If chkcommon.IsChecked = True Then
                        LoadTree(0)
                    Else
                        LoadTree(1)
                    End If
                End If
                SelectDocumentAssists(CStr(sValue))
            End With

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Toolbar twin of btnAdd_Click with identical steps: remember focused field name, run the add
    ''' dialog, reload on success, reselect by field name.
    ''' </summary>
    Private Sub bAddTask_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bAddTask.ItemClick
        Try
            With Me.DocumentAssistGrid
                Dim sValue As Object
                Dim nrow As Integer = DocumentAssistGridView.FocusedRowHandle
                sValue = .GetCellValue(CInt(nrow.ToString.Trim), "FIELDNAME")
                Dim oDialog As New AddDocumentAssistDialog("True", "", "", "") With {.Owner = Window.GetWindow(Me)}
                Dim bResult As Boolean? = oDialog.ShowDialog()
                If bResult = True Then
                    If chkcommon.IsChecked = True Then
                        LoadTree(0)
                    Else
                        LoadTree(1)
                    End If
                End If
                SelectDocumentAssists(CStr(sValue))
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the add dialog in modify mode for the focused row, passing item array positions 3 and
    ''' 4, which this window reads everywhere as the hotkey prefix and the field name, so the
    ''' query's column order must keep them there.
    ''' </summary>
    Private Sub bModifyTask_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bModifyTask.ItemClick
        Try
            Dim nrow As Integer = CInt(DocumentAssistGridView.FocusedRowHandle.ToString.Trim)
            Dim FIELDNAME = Me.DocumentAssistGrid.GetCellValue(nrow, "FIELDNAME")
            ' Rows without a field name, such as group nodes, are skipped so the dialog is only
            ' opened for real fields.
            If Not String.IsNullOrEmpty(FIELDNAME) Then
                Dim oDialog As New AddDocumentAssistDialog("False", "", CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(3), CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(4)) With {.Owner = Window.GetWindow(Me)}
                oDialog.Title = "Change User Defined Field"
                Dim bResult As Boolean? = oDialog.ShowDialog()
                If bResult = True Then
                    If chkcommon.IsChecked = True Then
                        LoadTree(0)
                    Else
                        LoadTree(1)
                    End If
                End If

                ' Reselects by field name after the reload, since LoadTree clears the grid's
                ' ItemsSource and with it the selection.
                SelectDocumentAssists(FIELDNAME)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Menu entry that reuses the same code-building logic as the copy button.
    ''' </summary>
    Private Sub bCopyCode_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bCopyCode.ItemClick
        CopyString()

    End Sub

    ''' <summary>
    ''' Button twin of bModifyTask_ItemClick with the same modify, reload and reselect steps.
    ''' </summary>
    Private Sub barModify_Click(sender As Object, e As RoutedEventArgs) Handles barModify.Click
        Try
            Dim nrow As Integer = CInt(DocumentAssistGridView.FocusedRowHandle.ToString.Trim)
            Dim FIELDNAME = Me.DocumentAssistGrid.GetCellValue(nrow, "FIELDNAME")
            If Not String.IsNullOrEmpty(FIELDNAME) Then
                Dim oDialog As New AddDocumentAssistDialog("False", "", CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(3), CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(4)) With {.Owner = Window.GetWindow(Me)}
                oDialog.Title = "Change User Defined Field"
                Dim bResult As Boolean? = oDialog.ShowDialog()
                If bResult = True Then
                    If chkcommon.IsChecked = True Then
                        LoadTree(0)
                    Else
                        LoadTree(1)
                    End If
                End If

                SelectDocumentAssists(FIELDNAME)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Enables the code options that apply to the focused field's hotkey prefix: CAN: and AUD:
    ''' codes take a contact type and a file variant, LCN: takes only a file variant, and any other
    ''' prefix takes neither.
    ''' </summary>
    Private Sub DocumentAssistGrid_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs) Handles DocumentAssistGrid.SelectedItemChanged
        With DocumentAssistGridView
            If Not .FocusedNode Is Nothing Then
                Dim sHotkey As String = CType(.FocusedNode.Content, DataRowView).Row.ItemArray(3)
                If sHotkey.Trim = "CAN:" Or sHotkey.Trim = "AUD:" Then
                    Me.lkContactTypes.IsEnabled = True
                    Me.cmbFilePrefix.IsEnabled = True
                    ' The number spinner and its label are only shown while the variant combo is
                    ' on "Other", matching how CopyString reads spNo only in that case.
                    If Me.cmbFilePrefix.EditValue = "Other" Then
                        Me.spNo.Visibility = Windows.Visibility.Visible
                        Me.lb99.Visibility = Windows.Visibility.Visible
                    End If
                    ' Each selection of a CAN:, AUD: or LCN: field resets the variant number to 1.
                    Me.spNo.Text = "1"
                Else
                    If sHotkey.Trim = "LCN:" Then
                        Me.lkContactTypes.IsEnabled = False
                        Me.cmbFilePrefix.IsEnabled = True
                        If Me.cmbFilePrefix.EditValue = "Other" Then
                            Me.spNo.Visibility = Windows.Visibility.Visible
                            Me.lb99.Visibility = Windows.Visibility.Visible
                        End If
                        Me.spNo.Text = "1"
                    Else
                        ' For other prefixes the contact type and variant are ignored by
                        ' CopyString, so the controls are disabled and the spinner hidden.
                        Me.lkContactTypes.IsEnabled = False
                        Me.cmbFilePrefix.IsEnabled = False
                        Me.spNo.Visibility = Windows.Visibility.Collapsed
                        Me.lb99.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' The document-name box is shown only while its check box is ticked; CopyString reads the text
    ''' only in that state.
    ''' </summary>
    Private Sub chkdocumentname_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkdocumentname.Unchecked
        txtdocumentname.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub chkdocumentname_Checked(sender As Object, e As RoutedEventArgs) Handles chkdocumentname.Checked
        txtdocumentname.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' The tooltip text doubles as the toggle state: "Expand All" means the tree is to be expanded
    ''' next, and the tooltip and glyph are swapped to offer the opposite action.
    ''' </summary>
    Private Sub barExpand_Click(sender As Object, e As RoutedEventArgs) Handles barExpand.Click
        With DocumentAssistGridView
            If Me.barExpand.ToolTip = "Expand All" Then
                .ExpandAllNodes()
                Me.barExpand.ToolTip = "Contract All"
                Me.barExpand.Glyph = GetImage("Contract.png")
            Else
                .CollapseAllNodes()
                Me.barExpand.ToolTip = "Expand All"
                Me.barExpand.Glyph = GetImage("Expend.png")
            End If
        End With
    End Sub
    ''' <summary>
    ''' Builds an image from the application's embedded Images folder via an absolute pack URI; a
    ''' missing resource name raises from BitmapFrame.Create.
    ''' </summary>
    Private Overloads Function GetImage(resourceName As String) As System.Windows.Media.Imaging.BitmapFrame
        Dim uri As New Uri("pack://application:,,,/Images/" & resourceName, UriKind.Absolute)
        Return System.Windows.Media.Imaging.BitmapFrame.Create(uri)
    End Function

    ''' <summary>
    ''' Shows the variant number spinner only for the "Other" choice, which is the only choice that
    ''' takes a free number.
    ''' </summary>
    Private Sub cmbFilePrefix_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles cmbFilePrefix.SelectedIndexChanged
        If Me.cmbFilePrefix.EditValue = "Other" Then
            Me.spNo.Visibility = Windows.Visibility.Visible
            Me.lb99.Visibility = Windows.Visibility.Visible
        Else
            Me.spNo.Visibility = Windows.Visibility.Collapsed
            Me.lb99.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Reloads the tree for the other Common value while keeping the user's place: the selected
    ''' row's CID is remembered (or its PID when CID is 0), the expand and collapse state is saved
    ''' and restored around the reload, and the row is reselected by CID.
    ''' </summary>
    Private Sub chkcommon_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkcommon.Checked, chkcommon.Unchecked
        Dim nActionID As Object = Nothing
        If Me.DocumentAssistGrid.GetSelectedRowHandles().Length > 0 Then
            nActionID = Me.DocumentAssistGrid.GetCellValue(Me.DocumentAssistGrid.GetSelectedRowHandles()(0), "CID")
            If nActionID = 0 Then
                nActionID = Me.DocumentAssistGrid.GetCellValue(Me.DocumentAssistGrid.GetSelectedRowHandles()(0), "PID")
            End If
        End If
        Dim state As New TreeListViewState(DocumentAssistGridView)
        state.SaveState()
        If chkcommon.IsChecked = True Then
            LoadTree(0)
        Else
            LoadTree(1)
        End If
        state.LoadState()
        ' With no selection nActionID stays Nothing and no reselect is attempted.
        If nActionID IsNot Nothing Then
            SelectDocumentAssists1(nActionID.ToString.Trim)
        End If
    End Sub

    ''' <summary>
    ''' Expanding after a filter change makes matching child rows visible under their parents.
    ''' </summary>
    Private Sub DocumentAssistGrid_FilterChanged(sender As Object, e As RoutedEventArgs) Handles DocumentAssistGrid.FilterChanged
        DocumentAssistGridView.ExpandAllNodes()
    End Sub

    ''' <summary>
    ''' Root nodes are always kept visible whatever the filter says; child nodes are left to the
    ''' grid's normal filtering because Handled stays false for them.
    ''' </summary>
    Private Sub DocumentAssistGridView_CustomNodeFilter(sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListNodeFilterEventArgs) Handles DocumentAssistGridView.CustomNodeFilter
        Try
            If e.Node.ParentNode Is Nothing Then
                e.Visible = True
                e.Handled = True
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Exports the ticked rows, or the whole tree fetched with Common 0 when nothing is ticked, to
    ''' an XML file with its schema so that import can read the same columns back.
    ''' </summary>
    Private Sub barExport_Click(sender As Object, e As RoutedEventArgs) Handles barExport.Click
        Dim saveFileDialog1 As New Microsoft.Win32.SaveFileDialog
        saveFileDialog1.FileName = ""
        saveFileDialog1.DefaultExt = ".xml"
        saveFileDialog1.Filter = "XML documents (.xml)|*.xml"
        Dim bResult As Boolean? = saveFileDialog1.ShowDialog(Window.GetWindow(Me))
        Dim dtData As New DataTable
        If bResult = True Then
            Dim sFilename As String = saveFileDialog1.FileName
            ' An empty export set means no nodes are ticked, so a fresh query supplies every row
            ' instead of writing an empty file.
            If dtIEDocument.Rows.Count <= 0 Then
                Dim oParams As OleDbParameter() = New OleDbParameter(0) {
                    New OleDbParameter("@Common", 0)
                }
                Dim objkhdata As New KeyhouseData.KHData
                dtData = objkhdata.FillDataTable(ResCode.GetSQLStatement("DocumentAssistTree"), oParams, True)

            Else
                dtData = dtIEDocument
            End If
            ' The table name is written into the XML and has to match the name import assigns
            ' before ReadXml.
            dtData.TableName = "Document Assists"
            dtData.WriteXml(sFilename, XmlWriteMode.WriteSchema)
        End If
    End Sub

    ''' <summary>
    ''' Reads an exported XML file into a table shaped like the current tree, then passes it to
    ''' CheckStatus, which compares each row with the database and switches to the import grid.
    ''' </summary>
    Private Sub barImport_Click(sender As Object, e As RoutedEventArgs) Handles barImport.Click
        Try
            Dim openFileDialog1 As New Microsoft.Win32.OpenFileDialog
            openFileDialog1.FileName = ""
            openFileDialog1.DefaultExt = ".xml"
            openFileDialog1.Filter = "XML documents (.xml)|*.xml"
            Dim bResult As Boolean? = openFileDialog1.ShowDialog(Window.GetWindow(Me))
            If bResult = True Then
                Dim sFilename As String = openFileDialog1.FileName
                Dim dtDataImport As New DataTable
                ' Clone copies dtDocument's columns without rows, so the file's data is read into
                ' the same schema the tree uses.
                dtDataImport = dtDocument.Clone
                dtDataImport.Clear()
                dtDataImport.TableName = "Document Assists"
                dtDataImport.ReadXml(sFilename)
                ' A file with no rows gets a message instead of entering import mode.
                If dtDataImport.Rows.Count > 0 Then
                    BusyOrNot.SetBusy()
                    CheckStatus(dtDataImport)
                Else
                    Dim sButtons As List(Of String) = New List(Of String)()
                    sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoViewsAvailable"), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Exclamation, sButtons, Nothing, 1)
                End If
            End If
        Catch ex As Exception
            Dim sButtons As List(Of String) = New List(Of String)()
            sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, sButtons, Nothing, 1)
        End Try
    End Sub
    Private Sub bExpand_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExpand.ItemClick
        DocumentAssistGridView.ExpandAllNodes()
    End Sub

    Private Sub bContract_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bContract.ItemClick
        DocumentAssistGridView.CollapseAllNodes()
    End Sub

    ''' <summary>
    ''' Keeps dtIEDocument in step with the tree's check boxes: ticking a child adds its parent's
    ''' row once, matched by NAME, then the child's row; unticking removes rows whose first column
    ''' equals the node's first column.
    ''' </summary>
    Private Sub DocumentAssistGridView_NodeCheckStateChanged(sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListNodeEventArgs) Handles DocumentAssistGridView.NodeCheckStateChanged
        Dim ROWNUM As Integer = e.Node.RowHandle
        Dim drv As DataRowView
        If e.Node.IsChecked = True Then
            ' Top-level nodes add nothing on their own; they only enter the export set as the
            ' parent of a ticked child.
            If Not e.Node.ParentNode Is Nothing Then
                Dim ROWNUM1 As Integer = e.Node.ParentNode.RowHandle
                drv = DocumentAssistGrid.GetRow(ROWNUM1)
                Dim foundRows As Boolean = True
                For Each row As DataRow In dtIEDocument.Rows()
                    If row("NAME").ToString.Trim = drv("NAME").ToString.Trim Then
                        foundRows = False
                    End If
                Next
                ' The NAME check stops a parent row from being added again when a second child
                ' under it is ticked.
                If foundRows = True Then
                    dtIEDocument.ImportRow(drv.Row)
                End If
            End If
            If Not e.Node.ParentNode Is Nothing Then
                drv = DocumentAssistGrid.GetRow(ROWNUM)
                dtIEDocument.ImportRow(drv.Row)
            End If
        ElseIf e.Node.IsChecked = False Then
            drv = DocumentAssistGrid.GetRow(ROWNUM)
            Dim Rownum1 As Integer = 0
            For Each row As DataRow In dtIEDocument.Rows()
                If row.Item(0) = drv.Item(0) Then
                    dtIEDocument.Rows(Rownum1).Delete()
                End If
                Rownum1 = Rownum1 + 1
            Next
        End If
        ' Commits the deletions so deleted rows leave the table and do not count in the Rows.Count
        ' check used by export.
        dtIEDocument.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Leaves import mode without saving: reloads the tree and re-enables the controls CheckStatus
    ''' disabled; the contact-type and variant controls are left for the selection handler to
    ''' enable.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If chkcommon.IsChecked = True Then
            LoadTree(0)
        Else
            LoadTree(1)
        End If
        Me.StImport.Visibility = System.Windows.Visibility.Collapsed
        Me.barDelete.IsEnabled = True
        Me.barPrint.IsEnabled = True
        Me.btnAdd.IsEnabled = True
        Me.barModify.IsEnabled = True
        Me.barExport.IsEnabled = True
        Me.chkcommon.IsEnabled = True
        Me.barExpand.IsEnabled = True
        Me.chkdocumentname.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Opens a read-only style view of one import row, passing its values as an array in a fixed
    ''' column order, so the order here must match what DocumentAssistView reads.
    ''' </summary>
    Private Sub DocumentImportGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles DocumentImportGrid.MouseDoubleClick
        Dim sFieldName As String = Me.DocumentImportGrid.GetCellValue(Me.DocumentImportGrid.GetSelectedRowHandles()(0), "FIELDNAME").ToString.Trim
        Dim sPrefix As String = Me.DocumentImportGrid.GetCellValue(Me.DocumentImportGrid.GetSelectedRowHandles()(0), "FILEPREFIX").ToString.Trim
        ' Rows with neither field name nor prefix, such as group rows, do not open the view.
        If String.IsNullOrEmpty(sFieldName) And String.IsNullOrEmpty(sPrefix) Then
            Exit Sub
        End If
        Dim dRowImport As DataRow = CType(DocumentImportGrid.GetRow(Me.DocumentImportGrid.GetSelectedRowHandles()(0)), DataRowView).Row
        Dim objDocAssist As Object() = {
            dRowImport("FIELDNAME"),
            dRowImport("FILEPREFIX"),
            dRowImport("TYPE"),
            dRowImport("PROMPT"),
            dRowImport("LENGTH"),
            dRowImport("DECMIAL"),
            dRowImport("FORMAT"),
            dRowImport("INITIALVALUE"),
            dRowImport("CALCINITIALVALUE"),
            dRowImport("OVERRIDEINITIALVALUE"),
            dRowImport("REQUIRED"),
            dRowImport("VALIDATION"),
            dRowImport("HIGH"),
            dRowImport("LOW"),
            dRowImport("SYSTEMFIELD"),
            dRowImport("TOP"),
            dRowImport("LEFT"),
            dRowImport("HEIGHT"),
            dRowImport("WIDTH"),
            dRowImport("FONT"),
            dRowImport("VISIBLE"),
            dRowImport("ENABLED"),
            dRowImport("READONLY"),
            dRowImport("MULTILINE"),
            dRowImport("FORMULA"),
            dRowImport("COMMON"),
            dRowImport("UDFCategory"),
            dRowImport("ISLOCK")}
        Dim mRes As Boolean? = New DocumentAssistView(sFieldName, sPrefix, objDocAssist) With {.Owner = Window.GetWindow(Me)}.ShowDialog()
        If mRes = True Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Writes the import grid's rows back to the database according to each row's Operation:
    ''' "Update" calls ImportValidRows with "False" and "Add" with "True"; "Ignore", blank or any
    ''' other text is skipped.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs) Handles btnImport.Click
        Dim dtImportData As DataTable = CType(DocumentImportGrid.ItemsSource, DataTable)
        For Each dr As DataRow In dtImportData.Rows()
            If Not String.IsNullOrEmpty(dr("Operation").ToString) Then
                If (dr("Operation") = "Update") Then
                    Dim sPrefix As String = dr("FILEPREFIX").ToString.Trim
                    Dim sFieldName As String = dr("FIELDNAME").ToString.Trim
                    ' Rows without both prefix and field name are skipped, matching the rule
                    ' CheckStatus used when assigning operations.
                    If String.IsNullOrEmpty(sPrefix) And String.IsNullOrEmpty(sFieldName) Then
                        Continue For
                    End If
                    ImportValidRows(dr, "False")
                ElseIf (dr("Operation") = "Add") Then
                    Dim sPrefix As String = dr("FILEPREFIX").ToString.Trim
                    Dim sFieldName As String = dr("FIELDNAME").ToString.Trim
                    If String.IsNullOrEmpty(sPrefix) And String.IsNullOrEmpty(sFieldName) Then
                        Continue For
                    Else
                        ImportValidRows(dr, "True")
                    End If
                End If
            End If
        Next
        ' After all rows are written the tree is reloaded and the window returns to its normal
        ' mode, re-enabling the controls CheckStatus disabled.
        If chkcommon.IsChecked = True Then
            LoadTree(0)
        Else
            LoadTree(1)
        End If
        Me.StImport.Visibility = System.Windows.Visibility.Collapsed
        Me.barDelete.IsEnabled = True
        Me.barPrint.IsEnabled = True
        Me.btnAdd.IsEnabled = True
        Me.barModify.IsEnabled = True
        Me.barExport.IsEnabled = True
        Me.chkcommon.IsEnabled = True
        Me.barExpand.IsEnabled = True
        Me.chkdocumentname.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Copies the text chosen in the status combo into the Operation of every import row sharing
    ''' the selected row's PID, then rebinds the grid so the change shows; btnImport reads this
    ''' column.
    ''' </summary>
    Private Sub cmbStatus_PopupClosed(sender As Object, e As DevExpress.Xpf.Editors.ClosePopupEventArgs)
        Dim dtImportData As DataTable = CType(DocumentImportGrid.ItemsSource, DataTable)
        If Not (DocumentImportGrid.ItemsSource Is Nothing) AndAlso (DocumentImportGrid.GetSelectedRowHandles.Length <> 0) Then
            Dim iRowHandle As Integer = Me.DocumentImportGrid.GetSelectedRowHandles()(0)
            Dim nPID As Object = Me.DocumentImportGrid.GetCellValue(iRowHandle, "PID")
            For Each dr As DataRow In dtImportData.Rows()
                If dr("PID") = nPID Then
                    dr("Operation") = CType(e.OriginalSource, DevExpress.Xpf.Editors.ComboBoxEdit).Text
                End If
            Next
            DocumentImportGrid.ItemsSource = dtImportData
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the window; the handler is attached twice through MyClass and Me, which name
    ''' the same window.
    ''' </summary>
    Private Sub DocumentAssist_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyClass.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub LoadTree(_Common As Integer)
        Try

            Me.DocumentAssistGrid.Visibility = Windows.Visibility.Visible
            Me.DocumentImportGrid.Visibility = Windows.Visibility.Collapsed
            Me.DocumentAssistGrid.ItemsSource = Nothing
            Dim oParams As OleDbParameter() = New OleDbParameter(0) {
                New OleDbParameter("@Common", _Common)
            }
            Dim objKHData As New KeyhouseData.KHData
            dtDocument = objKHData.FillDataTable(ResCode.GetSQLStatement("DocumentAssistTree"), oParams, True)
            If dtDocument Is Nothing Then
                Me.DocumentAssistGrid.ItemsSource = Nothing
            Else
                Me.DocumentAssistGrid.ItemsSource = dtDocument
            End If
            ' Resetting the export set to an empty clone means every reload clears any ticked
            ' nodes from it.
            dtIEDocument = dtDocument.Clone
        Catch ex As Exception
            dtIEDocument = New DataTable
            Dim sButtons As List(Of String) = New List(Of String)()
            sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, sButtons, Nothing, 1)
        End Try

    End Sub

    ''' <summary>
    ''' Binds the contact-type lookup used by CAN: and AUD: codes; with no data the lookup is left
    ''' empty.
    ''' </summary>
    Private Sub LoadContact()
        Dim objKHData As New KeyhouseData.KHData
        Dim dtAssociate As DataTable = objKHData.FillDataTable(ResCode.GetSQLStatement("FetchAssociateTypes"), True)
        If (dtAssociate Is Nothing) Then
            Me.lkContactTypes.ItemsSource = Nothing
        Else
            Me.lkContactTypes.ItemsSource = dtAssociate
        End If

    End Sub

    ''' <summary>
    ''' Finds the grid row whose CID equals the given value and makes it the only selected and
    ''' focused row; nothing changes when no row matches or the grid is empty, and errors are
    ''' swallowed.
    ''' </summary>
    Public Sub SelectDocumentAssists1(ByVal nActionID As String)
        Try
            If (Me.DocumentAssistGrid.ItemsSource Is Nothing) Then
                Exit Sub
            Else
                If Me.DocumentAssistGrid.VisibleRowCount = 0 Then
                    Exit Sub
                End If
                Dim iCount As Integer = 0
                Dim blFound As Boolean = False
                ' Scans row handles 0 to the row count minus one, treating a handle as a row
                ' index; after Exit For iCount holds the matching handle.
                For iCount = 0 To dtDocument.Rows.Count - 1
                    If (Me.DocumentAssistGrid.GetCellValue(iCount, "CID")).ToString.Trim = nActionID.Trim Then
                        blFound = True
                        Exit For
                    End If
                Next
                If (blFound = True) Then
                    ' Removes existing selections one at a time so the found row ends up as the
                    ' single selection.
                    While Me.DocumentAssistGrid.SelectedItems.Count > 0
                        Me.DocumentAssistGrid.SelectedItems.Remove(Me.DocumentAssistGrid.SelectedItems(0))
                    End While
                    Me.DocumentAssistGrid.SelectItem(iCount)
                    Me.DocumentAssistGrid.View.Focus()
                    DocumentAssistGrid.View.FocusedRowHandle = iCount
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same search and select steps as SelectDocumentAssists1 but matched on FIELDNAME, used after
    ''' add and modify where the field name is what is known.
    ''' </summary>
    Public Sub SelectDocumentAssists(ByVal nActionID As String)
        Try
            If (Me.DocumentAssistGrid.ItemsSource Is Nothing) Then
                Exit Sub
            Else
                If Me.DocumentAssistGrid.VisibleRowCount = 0 Then
                    Exit Sub
                End If
                Dim iCount As Integer = 0
                Dim blFound As Boolean = False
                For iCount = 0 To dtDocument.Rows.Count - 1
                    If (Me.DocumentAssistGrid.GetCellValue(iCount, "FIELDNAME")).ToString.Trim = nActionID.Trim Then
                        blFound = True
                        Exit For
                    End If
                Next
                If (blFound = True) Then
                    While Me.DocumentAssistGrid.SelectedItems.Count > 0
                        Me.DocumentAssistGrid.SelectedItems.Remove(Me.DocumentAssistGrid.SelectedItems(0))
                    End While
                    Me.DocumentAssistGrid.SelectItem(iCount)
                    Me.DocumentAssistGrid.View.Focus()
                    DocumentAssistGrid.View.FocusedRowHandle = iCount
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds Operation and Status columns to the imported table, asks the database for each row's
    ''' comparison result, maps it to an operation, then shows the table in the import grid and
    ''' disables the tree-only controls until import or cancel.
    ''' </summary>
    Private Sub CheckStatus(dtImport1 As DataTable)
        dtImport1.Columns.Add("Operation", GetType(String))
        dtImport1.Columns.Add("Status", GetType(String))
        If dtImport1.Rows.Count > 0 Then
            BusyOrNot.SetBusy()
            For Each dr As DataRow In dtImport1.Rows()
                Dim sPrefix As String = dr("FILEPREFIX").ToString.Trim
                Dim sFieldName As String = dr("FIELDNAME").ToString.Trim
                ' Rows without prefix and field name get no query, so their Operation and Status
                ' stay empty and btnImport skips them.
                If String.IsNullOrEmpty(sPrefix) And String.IsNullOrEmpty(sFieldName) Then
                    Continue For
                End If
                ' Twenty-seven values in positional order; LOW comes before HIGH and the FORMULA
                ' column is sent as @ACTUALNAME, so the order must match the
                ' DocumentAssistsCheckIE statement, not the column order.
                Dim oParams As OleDbParameter() = New OleDbParameter(26) {
                New OleDbParameter("@FILEPREFIX", dr("FILEPREFIX")),
                New OleDbParameter("@FIELDNAME", dr("FIELDNAME")),
                New OleDbParameter("@TYPE", dr("TYPE")),
                New OleDbParameter("@PROMPT", dr("PROMPT")),
                New OleDbParameter("@LENGTH", dr("LENGTH")),
                New OleDbParameter("@DECMIAL", dr("DECMIAL")),
                New OleDbParameter("@FORMAT", dr("FORMAT")),
                New OleDbParameter("@INITIALVALUE", dr("INITIALVALUE")),
                New OleDbParameter("@CALCINITIALVALUE", dr("CALCINITIALVALUE")),
                New OleDbParameter("@OVERRIDEINITIALVALUE", dr("OVERRIDEINITIALVALUE")),
                New OleDbParameter("@REQUIRED", dr("REQUIRED")),
                New OleDbParameter("@VALIDATION", dr("VALIDATION")),
                New OleDbParameter("@LOW", dr("LOW")),
                New OleDbParameter("@HIGH", dr("HIGH")),
                New OleDbParameter("@SYSTEMFIELD", dr("SYSTEMFIELD")),
                New OleDbParameter("@TOP", dr("TOP")),
                New OleDbParameter("@LEFT", dr("LEFT")),
                New OleDbParameter("@HEIGHT", dr("HEIGHT")),
                New OleDbParameter("@WIDTH", dr("WIDTH")),
                New OleDbParameter("@FONT", dr("FONT")),
                New OleDbParameter("@VISIBLE", dr("VISIBLE")),
                New OleDbParameter("@ENABLED", dr("ENABLED")),
                New OleDbParameter("@READONLY", dr("READONLY")),
                New OleDbParameter("@MULTILINE", dr("MULTILINE")),
                New OleDbParameter("@ACTUALNAME", dr("FORMULA")),
                New OleDbParameter("@COMMON", dr("COMMON")),
                New OleDbParameter("@UDFCategory", dr("UDFCategory"))}
                Dim objResult = New KeyhouseData.KHData().ExecuteScalar((ResCode.GetSQLStatement("DocumentAssistsCheckIE")), oParams, True)
                ' The raw result is kept in Status for display while Operation holds the action to
                ' take.
                dr("Status") = objResult
                ' "=" and "<>(Locked)" become Ignore, "<>" becomes Update and "+" becomes Add; any
                ' other result leaves Operation empty, which btnImport treats as nothing to do.
                If objResult = "=" Then
                    dr("Operation") = "Ignore"
                ElseIf objResult = "<>" Then
                    dr("Operation") = "Update"
                ElseIf objResult = "<>(Locked)" Then
                    dr("Operation") = "Ignore"
                ElseIf objResult = "+" Then
                    dr("Operation") = "Add"
                End If
            Next
        End If
        ' Switches to import mode: the import grid replaces the tree and every control that edits,
        ' exports or builds codes is disabled until btnImport or btnCancel runs.
        Me.DocumentImportGrid.Visibility = Windows.Visibility.Visible
        Me.DocumentAssistGrid.Visibility = Windows.Visibility.Collapsed
        Me.btnAdd.IsEnabled = False
        Me.barModify.IsEnabled = False
        Me.barExport.IsEnabled = False
        Me.chkcommon.IsEnabled = False
        Me.barExpand.IsEnabled = False
        Me.chkdocumentname.IsEnabled = False
        Me.lkContactTypes.IsEnabled = False
        Me.cmbFilePrefix.IsEnabled = False
        Me.barDelete.IsEnabled = False
        Me.barPrint.IsEnabled = False
        Me.StImport.Visibility = System.Windows.Visibility.Visible

        Me.DocumentImportGrid.ItemsSource = Nothing
        If Not dtImport1 Is Nothing Then
            Me.DocumentImportGrid.ItemsSource = dtImport1
            DocumentImportView.ExpandAllNodes()
        End If

    End Sub

    Private Sub ImportValidRows(dtImport As DataRow, _Status As String)
        ' Twenty-eight values, the twenty-seven CheckStatus sends in the same order plus the
        ' status flag last.
        Dim oParams As OleDbParameter() = New OleDbParameter(27) {
            New OleDbParameter("@FILEPREFIX", dtImport("FILEPREFIX")),
            New OleDbParameter("@FIELDNAME", dtImport("FIELDNAME")),
            New OleDbParameter("@TYPE", dtImport("TYPE")),
            New OleDbParameter("@PROMPT", dtImport("PROMPT")),
            New OleDbParameter("@LENGTH", dtImport("LENGTH")),
            New OleDbParameter("@DECMIAL", dtImport("DECMIAL")),
            New OleDbParameter("@FORMAT", dtImport("FORMAT")),
            New OleDbParameter("@INITIALVALUE", dtImport("INITIALVALUE")),
            New OleDbParameter("@CALCINITIALVALUE", dtImport("CALCINITIALVALUE")),
            New OleDbParameter("@OVERRIDEINITIALVALUE", dtImport("OVERRIDEINITIALVALUE")),
            New OleDbParameter("@REQUIRED", dtImport("REQUIRED")),
            New OleDbParameter("@VALIDATION", dtImport("VALIDATION")),
            New OleDbParameter("@LOW", dtImport("LOW")),
            New OleDbParameter("@HIGH", dtImport("HIGH")),
            New OleDbParameter("@SYSTEMFIELD", dtImport("SYSTEMFIELD")),
            New OleDbParameter("@TOP", dtImport("TOP")),
            New OleDbParameter("@LEFT", dtImport("LEFT")),
            New OleDbParameter("@HEIGHT", dtImport("HEIGHT")),
            New OleDbParameter("@WIDTH", dtImport("WIDTH")),
            New OleDbParameter("@FONT", dtImport("FONT")),
            New OleDbParameter("@VISIBLE", dtImport("VISIBLE")),
            New OleDbParameter("@ENABLED", dtImport("ENABLED")),
            New OleDbParameter("@READONLY", dtImport("READONLY")),
            New OleDbParameter("@MULTILINE", dtImport("MULTILINE")),
            New OleDbParameter("@ACTUALNAME", dtImport("FORMULA")),
            New OleDbParameter("@COMMON", dtImport("COMMON")),
            New OleDbParameter("@UDFCategory", dtImport("UDFCategory")),
            New OleDbParameter("@STATUS", _Status)}
        Dim objResult = New KeyhouseData.KHData().ExecuteScalar((ResCode.GetSQLStatement("UpdateDocumentAssistIE")), oParams, True)
        If (objResult <> "True") Then
            Dim sButtons As List(Of String) = New List(Of String)()
            sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), CStr("'" & dtImport("FIELDNAME").ToString.Trim & "' " + objResult), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, sButtons, Nothing, 1)
        End If

    End Sub

    ''' <summary>
    ''' Builds a merge code from the focused row's hotkey prefix and field name and puts it on the
    ''' clipboard; errors, including having no focused node, are swallowed.
    ''' </summary>
    Private Sub CopyString()
        Try
            Dim Hotkey As String = CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(3)
            Dim sFieldName As String = CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(4)
            If String.IsNullOrEmpty(sFieldName) And String.IsNullOrEmpty(Hotkey) Then
                Exit Sub
            End If
            Dim FVariant As String = ""
            ' Maps the variant choice to a two-digit suffix; when no choice matches, FVariant
            ' stays empty and the code ends in a bare "#".
            If Me.cmbFilePrefix.EditValue = "First" Then
                FVariant = "01"
            ElseIf Me.cmbFilePrefix.EditValue = "Second" Then
                FVariant = "02"
            ElseIf Me.cmbFilePrefix.EditValue = "Third" Then
                FVariant = "03"
            ElseIf Me.cmbFilePrefix.EditValue = "Fourth" Then
                FVariant = "04"
            ElseIf Me.cmbFilePrefix.EditValue = "Other" Then
                ' Left-pads the spinner text with zeros and keeps the last two characters: "7"
                ' gives "07", an empty box gives "00" and "123" gives "23".
                FVariant = ("00" + Me.spNo.Text.Trim).Substring(("00" + Me.spNo.Text.Trim).Length - 2)
            ElseIf Me.cmbFilePrefix.EditValue = "Ask user" Then
                FVariant = "??"
            End If

            Dim sCopy As String = ""
            ' CAN: and AUD: codes need a contact type; without one a warning is shown and nothing
            ' is copied.
            If Hotkey.Trim = "CAN:" Or Hotkey.Trim = "AUD:" Then
                If Me.lkContactTypes.EditValue Is Nothing Then
                    Dim sButtons As List(Of String) = New List(Of String)()
                    sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DocumentAssociateType"), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, sButtons, Nothing, 1)
                    Exit Sub
                End If
                If chkdocumentname.IsChecked = True Then
                    ' With hotkey "CAN:", field "NAME", contact type "CL" and variant "First" this
                    ' gives "[CAN:NAME.CL#01]", or "[Letter>CAN:NAME.CL#01]" when the
                    ' document-name box holds "Letter".
                    sCopy = "[" + txtdocumentname.Text.Trim + ">" + Hotkey.Trim + sFieldName.Trim + "." + Me.lkContactTypes.EditValue.ToString.Trim() + "#" + FVariant + "]"
                Else
                    sCopy = "[" + Hotkey.Trim + sFieldName.Trim + "." + Me.lkContactTypes.EditValue.ToString.Trim() + "#" + FVariant + "]"
                End If
            Else
                If Hotkey.Trim = "LCN:" Then
                    If chkdocumentname.IsChecked = True Then
                        ' LCN: codes take a variant but no contact type, e.g. "[LCN:NAME#02]".
                        sCopy = "[" + txtdocumentname.Text.Trim + ">" + Hotkey.Trim + sFieldName.Trim + "#" + FVariant + "]"
                    Else
                        sCopy = "[" + Hotkey.Trim + sFieldName.Trim + "#" + FVariant + "]"
                    End If
                Else
                    If chkdocumentname.IsChecked = True Then
                        ' Any other prefix gives the plain form, e.g. "[ABC:NAME]" with no contact
                        ' type or variant.
                        sCopy = "[" + txtdocumentname.Text.Trim + ">" + Hotkey.Trim + sFieldName.Trim + "]"
                    Else
                        sCopy = "[" + Hotkey.Trim + sFieldName.Trim + "]"
                    End If
                End If
            End If
            My.Computer.Clipboard.SetText(sCopy)
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Button handler for the same copy action as bCopyCode; it has no Handles clause, so its
    ''' wiring comes from the markup.
    ''' </summary>
    Private Sub barCopyCode_Click(sender As Object, e As RoutedEventArgs)
        CopyString()
    End Sub

    ''' <summary>
    ''' Builds the same code as CopyString for the focused row, then writes it over the current
    ''' selection of an active Word.Application document when one can be reached, and finally places
    ''' it on the clipboard and calls Globals.SendStringToFramework.
    ''' </summary>
    Private Sub DocumentAssistGridView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles DocumentAssistGridView.RowDoubleClick
        Dim sHotkey As String
        Dim sFieldName As String
        If Not (Me.DocumentAssistGridView Is Nothing) Then
            Dim DocAssistNode As TreeListNode = Nothing
            ' Reading FocusedNode is guarded so a failure just means nothing is inserted.
            Try
                DocAssistNode = Me.DocumentAssistGridView.FocusedNode
            Catch ex As Exception
            End Try
            If Not (DocAssistNode Is Nothing) Then
                Try
                    sHotkey = CType(DocAssistNode.Content, DataRowView).Row.ItemArray(3)
                    sFieldName = CType(DocAssistNode.Content, DataRowView).Row.ItemArray(4)
                    If String.IsNullOrEmpty(sFieldName) And String.IsNullOrEmpty(sHotkey) Then
                        Exit Sub
                    End If
                    Dim FVariant As String = ""
                    If Me.cmbFilePrefix.EditValue = "First" Then
                        FVariant = "01"
                    ElseIf Me.cmbFilePrefix.EditValue = "Second" Then
                        FVariant = "02"
                    ElseIf Me.cmbFilePrefix.EditValue = "Third" Then
                        FVariant = "03"
                    ElseIf Me.cmbFilePrefix.EditValue = "Fourth" Then
                        FVariant = "04"
                    ElseIf Me.cmbFilePrefix.EditValue = "Other" Then
                        ' Same two-digit padding as CopyString: "5" becomes "05".
                        FVariant = ("00" + Me.spNo.Text.Trim).Substring(("00" + Me.spNo.Text.Trim).Length - 2)
                    ElseIf Me.cmbFilePrefix.EditValue = "Ask user" Then
                        FVariant = "??"
                    End If

                    Dim sCopy As String = ""
                    If sHotkey.Trim = "CAN:" Or sHotkey.Trim = "AUD:" Then
                        If Me.lkContactTypes.EditValue Is Nothing Then
                            Dim sButtons As List(Of String) = New List(Of String)()
                            sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DocumentAssociateType"), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, sButtons, Nothing, 1)
                            Exit Sub
                        End If
                        If chkdocumentname.IsChecked = True Then
                            sCopy = "[" + txtdocumentname.Text.Trim + ">" + sHotkey.Trim + sFieldName.Trim + "." + Me.lkContactTypes.EditValue.ToString.Trim() + "#" + FVariant + "]"
                        Else
                            sCopy = "[" + sHotkey.Trim + sFieldName.Trim + "." + Me.lkContactTypes.EditValue.ToString.Trim() + "#" + FVariant + "]"
                        End If
                    ElseIf sHotkey.Trim = "LCN:" Then
                        If chkdocumentname.IsChecked = True Then
                            sCopy = "[" + txtdocumentname.Text.Trim + ">" + sHotkey.Trim + sFieldName.Trim + "#" + FVariant + "]"
                        Else
                            sCopy = "[" + sHotkey.Trim + sFieldName.Trim + "#" + FVariant + "]"
                        End If
                    Else
                        If chkdocumentname.IsChecked = True Then
                            sCopy = "[" + txtdocumentname.Text.Trim + ">" + sHotkey.Trim + sFieldName.Trim + "]"
                        Else
                            sCopy = "[" + sHotkey.Trim + sFieldName.Trim + "]"
                        End If
                    End If
                    Dim objWord As Object = Nothing
                    'Try to attach to active Word
                    Try
                        ' Attaches to a running instance first; the fallback GetObject with an
                        ' empty path asks COM for a new instance.
                        objWord = System.Runtime.InteropServices.Marshal.GetActiveObject("Word.Application")
                    Catch ex As Exception
                        Try
                            objWord = GetObject("", "Word.Application")
                        Catch exc As Exception
                        End Try
                    End Try
                    If Not (objWord Is Nothing) Then
                        Dim objTempRange As Object = Nothing
                        Try
                            ' Builds a range from the current selection's start and end in the
                            ' active document, so the assigned text replaces whatever is selected,
                            ' or is inserted at the cursor when the selection is empty.
                            Dim objDoc As Object = objWord.ActiveDocument
                            objTempRange = objDoc.Range(objWord.Selection.Range.Start, objWord.Selection.Range.End)
                        Catch ex As Exception
                        End Try
                        If Not (objTempRange Is Nothing) Then
                            objTempRange.Text = sCopy
                        End If
                    End If
                    'Try to do everything on the clipboard
                    Try
                        ' Runs whether or not the document insert worked, so the code is always
                        ' offered to the clipboard and the framework as well.
                        My.Computer.Clipboard.SetText(sCopy)
                        Globals.SendStringToFramework()
                    Catch
                    End Try
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

End Class
