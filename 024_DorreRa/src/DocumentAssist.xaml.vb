' Shows document-assist fields as a tree and lets the user insert them as bracketed tags into the
' active Word document, add or modify them, and move them between databases as XML. Every refresh
' goes through LoadTree, which refills dtDocument and resets dtIEDocument to an empty copy of its
' schema. Ticking tree nodes fills dtIEDocument, and export writes it out, or the whole tree when
' nothing is ticked. Import reads a file into a copy of dtDocument's schema, has the database
' grade each row in CheckStatus, and switches the window to the import grid. btnImport_Click then
' applies the graded rows through ImportValidRows and returns the window to the tree view.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Bars
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class DocumentAssistWindow
    Implements IDialog
    ''' <summary>
    ''' Part of the IDialog contract; nothing in this class ever sets it to True.
    ''' </summary>
    Public Property Cancelled() As Boolean = False Implements IDialog.Cancelled
    ''' <summary>
    ''' Table from the last LoadTree call. It provides the schema for imported files, and its row
    ''' count bounds the row search in both SelectDocumentAssists methods.
    ''' </summary>
    Dim dtDocument As DataTable
    ''' <summary>
    ''' Passed as the owner window to ShowMessage in the Word-insert and import-apply paths.
    ''' </summary>
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Rows ticked in the tree for export. It has dtDocument's columns and is reset to an empty
    ''' clone on every LoadTree.
    ''' </summary>
    Dim dtIEDocument As New DataTable

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    'Handle this during the windows Load Event
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' A ticked chkcommon loads the tree with @Common = 0, and an unticked one loads it with
        ' @Common = 1. The same mapping is repeated wherever the tree is reloaded.
        If chkcommon.IsChecked = True Then
            LoadTree(0)
        Else
            LoadTree(1)
        End If
        LoadContact()
    End Sub

    Public Sub New()

        ' Binds DataContext to the "DorreRa.KHSkin" path before InitializeComponent, so the XAML
        ' bindings resolve against it as soon as the controls are created.
        Me.SetBinding(FrameworkElement.DataContextProperty, "DorreRa.KHSkin")

        ' This call is required by the designer.

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Sets the DocumentAction flag on the main window's current action whenever this window
        ' closes, whether it was accepted or cancelled.
        Globals.oMainWindow.moCurrentAction.DocumentAction = True
        KillMyTimers(True)
    End Sub
    'Save Window State
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub
    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAdd.Click
        Try
            ' The focused row's FIELDNAME is captured before the dialog opens, so the same field
            ' can be reselected after the tree is rebuilt.
            Dim ID As Object = DocumentAssistGrid.GetCellValue(DocumentAssistGridView.FocusedRowHandle, "FIELDNAME")
            ' The "True" first argument opens the dialog in add mode, and the three empty strings
            ' leave its remaining inputs blank.
            Dim documentassist As New AddDocumentAssistDialog("True", "", "", "")
            documentassist.Owner = Window.GetWindow(Me)
            ' The tree is reloaded only when the dialog returns True. The earlier selection is
            ' restored either way.
            If documentassist.ShowDialog() = True Then
                If chkcommon.IsChecked = True Then
                    LoadTree(0)
                Else
                    LoadTree(1)
                End If
            End If
            SelectDocumentAssists(ID)
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toolbar-item version of btnAdd_Click with the same steps: remember the focused field, open
    ''' the add dialog, reload on OK, reselect.
    ''' </summary>
    Private Sub bAddTask_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bAddTask.ItemClick
        Try
            Dim ID As Object = DocumentAssistGrid.GetCellValue(DocumentAssistGridView.FocusedRowHandle, "FIELDNAME")
            Dim documentassist As New AddDocumentAssistDialog("True", "", "", "")
            documentassist.Owner = Window.GetWindow(Me)
            If documentassist.ShowDialog() = True Then
                If chkcommon.IsChecked = True Then
                    LoadTree(0)
                Else
                    LoadTree(1)
                End If
            End If
            SelectDocumentAssists(ID)
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)

        End Try
    End Sub

    Private Sub bModifyTask_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bModifyTask.ItemClick
        Try
            Dim ID As Object = DocumentAssistGrid.GetCellValue(DocumentAssistGridView.FocusedRowHandle, "FIELDNAME")
            ' Only runs when the focused row has a field name. With nothing focused, or an empty
            ' FIELDNAME, no dialog opens.
            If Not String.IsNullOrEmpty(CStr(ID)) Then
                ' Opens the dialog in edit mode ("False"), passing the row's fourth and fifth
                ' columns. The double-click handler reads these same columns as the document
                ' prefix and the field name.
                Dim documentassist As New AddDocumentAssistDialog("False", "", CStr(CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(3)), CStr(CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(4)))
                documentassist.Owner = Window.GetWindow(Me)
                If documentassist.ShowDialog() = True Then
                    If chkcommon.IsChecked = True Then
                        LoadTree(0)
                    Else
                        LoadTree(1)
                    End If
                End If
                SelectDocumentAssists(ID)
            End If
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Button version of bModifyTask_ItemClick with identical behaviour.
    ''' </summary>
    Private Sub barModify_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barModify.Click
        Try
            Dim ID As Object = DocumentAssistGrid.GetCellValue(DocumentAssistGridView.FocusedRowHandle, "FIELDNAME")
            If Not String.IsNullOrEmpty(CStr(ID)) Then
                Dim documentassist As New AddDocumentAssistDialog("False", "", CStr(CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(3)), CStr(CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(4)))
                documentassist.Owner = Window.GetWindow(Me)
                If documentassist.ShowDialog() = True Then
                    If chkcommon.IsChecked = True Then
                        LoadTree(0)
                    Else
                        LoadTree(1)
                    End If
                End If
                SelectDocumentAssists(ID)
            End If
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub DocumentAssistGrid_SelectedItemChanged(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles DocumentAssistGrid.SelectedItemChanged
        If DocumentAssistGridView.FocusedNode Is Nothing Then

        Else
            ' The trimmed fourth column decides which insert options apply. "CAN:" rows enable
            ' both the contact-type lookup and the prefix combo, "LCN:" rows enable only the
            ' prefix combo, and all others disable both and hide the number spinner.
            Select Case CStr(CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(3)).Trim()
                Case "CAN:"
                    lkContactTypes.IsEnabled = True
                    cmbFilePrefix.IsEnabled = True
                    ' The spinner and its label are shown only if "Other" is already chosen, and
                    ' they are not hidden here otherwise. In both cases the spinner text is reset
                    ' to "1".
                    If cmbFilePrefix.EditValue = "Other" Then
                        spNo.Visibility = Windows.Visibility.Visible
                        lb99.Visibility = Windows.Visibility.Visible
                    End If
                    spNo.Text = "1"

                Case "LCN:"
                    lkContactTypes.IsEnabled = False
                    cmbFilePrefix.IsEnabled = True
                    If cmbFilePrefix.EditValue = "Other" Then
                        spNo.Visibility = Windows.Visibility.Visible
                        lb99.Visibility = Windows.Visibility.Visible
                    End If
                    spNo.Text = "1"
                Case Else
                    lkContactTypes.IsEnabled = False
                    cmbFilePrefix.IsEnabled = False
                    spNo.Visibility = Windows.Visibility.Collapsed
                    lb99.Visibility = Windows.Visibility.Collapsed
            End Select
        End If
    End Sub

    Private Sub chkdocumentname_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkdocumentname.Unchecked
        txtdocumentname.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub chkdocumentname_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkdocumentname.Checked
        txtdocumentname.Visibility = Windows.Visibility.Visible
    End Sub


    Private Sub barExpand_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barExpand.Click
        ' The tooltip text serves as the toggle state: "Expand All" means the nodes are currently
        ' collapsed.
        If barExpand.ToolTip = "Expand All" Then
            DocumentAssistGridView.ExpandAllNodes()
            barExpand.ToolTip = "Contract All"
            ' Glyph and tooltip are swapped together so the next click does the opposite action.
            barExpand.Glyph = GetImage("Contract.png")
        Else
            DocumentAssistGridView.CollapseAllNodes()
            barExpand.ToolTip = "Expand All"
            barExpand.Glyph = GetImage("Expend.png")
        End If
    End Sub

    Private Function GetImage(ByVal resourceName As String) As BitmapFrame
        ' Builds a pack URI into the application's resources under Images/, so the file name must
        ' match an embedded image.
        Dim uri As Uri = New Uri("pack://application:,,,/Images/" + resourceName, UriKind.Absolute)
        Return BitmapFrame.Create(uri)
    End Function
    Private Sub DocumentAssistGrid_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DocumentAssistGrid.MouseDoubleClick
        Try
            Dim strInsertText As String
            Dim strResponseGroupSeq As String
            ' Fourth and fifth columns of the focused row: the document prefix, such as "CAN:" or
            ' "LCN:", and the field name.
            Dim documentname As String = CStr(CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(3))
            Dim fieldname As String = CStr(CType(DocumentAssistGridView.FocusedNode.Content, DataRowView).Row.ItemArray(4))
            ' Proceeds when at least one of the two values is non-empty, and does nothing only
            ' when both are empty.
            If Not (String.IsNullOrEmpty(fieldname) And String.IsNullOrEmpty(documentname)) Then
                strResponseGroupSeq = ""
                ' The prefix combo maps to a two-digit sequence: "First" to "01", up to "Forth" to
                ' "04". "Other" uses the trimmed spinner text, "Ask user" gives "??", and any
                ' other value leaves the sequence empty.
                If cmbFilePrefix.EditValue = "First" Then
                    strResponseGroupSeq = "01"
                ElseIf cmbFilePrefix.EditValue = "Second" Then
                    strResponseGroupSeq = "02"
                ElseIf cmbFilePrefix.EditValue = "Third" Then
                    strResponseGroupSeq = "03"
                ElseIf cmbFilePrefix.EditValue = "Forth" Then
                    strResponseGroupSeq = "04"
                ElseIf cmbFilePrefix.EditValue = "Other" Then
                    strResponseGroupSeq = spNo.Text.Trim
                ElseIf cmbFilePrefix.EditValue = "Ask user" Then
                    strResponseGroupSeq = "??"
                End If

                strInsertText = ""
                ' "CAN:" tags need a contact type. With prefix "Second", field "Name" and type
                ' value "T", the tag is "[CAN:Name.T#02]". With the document-name box ticked and
                ' "Letter" typed, it becomes "[Letter>CAN:Name.T#02]".
                If documentname.Trim = "CAN:" Then
                    ' Without a chosen contact type, a warning is shown and nothing is inserted
                    ' into Word.
                    If lkContactTypes.EditValue Is Nothing Then
                        Dim controlList As New List(Of String)
                        controlList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        DorreRa.Globals.ShowMessage(m_oME, ResCode.GetResourceString("DocumentAssociateType"), ResCode.GetResourceString("DocumentAssists"), MessageDialog.IconType.Warning, controlList, Nothing, 1)
                        Exit Sub
                    Else
                        If chkdocumentname.IsChecked = True Then
                            strInsertText = "[" & txtdocumentname.Text.Trim & ">" & documentname.Trim & fieldname.Trim & "." & lkContactTypes.EditValue.ToString().Trim & "#" & strResponseGroupSeq & "]"
                        Else

                            strInsertText = "[" & documentname.Trim & fieldname.Trim & "." & lkContactTypes.EditValue.ToString().Trim & "#" & strResponseGroupSeq & "]"
                        End If
                    End If
                ElseIf documentname.Trim = "LCN:" Then
                    If chkdocumentname.IsChecked = True Then
                        strInsertText = "[" & txtdocumentname.Text.Trim & ">" & documentname.Trim & fieldname.Trim & "#" & strResponseGroupSeq & "]"
                    Else
                        strInsertText = "[" & documentname.Trim & fieldname.Trim & "#" & strResponseGroupSeq & "]"
                    End If
                Else
                    If chkdocumentname.IsChecked = True Then
                        strInsertText = "[" & txtdocumentname.Text.Trim & ">" & documentname.Trim & fieldname.Trim & "]"
                    Else
                        strInsertText = "[" & documentname.Trim & fieldname.Trim & "]"
                    End If
                End If
                Dim oWord As Microsoft.Office.Interop.Word.Application
                ' Attaches to a running Word instance. If Word is not running, or it has no active
                ' document, the exception is caught by the empty Catch and the double-click has no
                ' visible effect.
                oWord = System.Runtime.InteropServices.Marshal.GetActiveObject("Word.Application")
                With oWord.ActiveDocument
                    Dim rngWord As Microsoft.Office.Interop.Word.Range
                    ' Builds a range over the current Word selection, so setting its Text replaces
                    ' the selected text, or inserts at the caret when nothing is selected.
                    rngWord = .Range(oWord.Selection.Range.Start, oWord.Selection.Range.End)

                    With rngWord
                        .Text = strInsertText
                    End With
                End With
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Sub cmbFilePrefix_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmbFilePrefix.SelectedIndexChanged
        ' The sequence spinner is only meaningful for "Other", so it and its label are shown only
        ' for that choice.
        If cmbFilePrefix.EditValue = "Other" Then
            spNo.Visibility = Windows.Visibility.Visible
            lb99.Visibility = Windows.Visibility.Visible
        Else
            spNo.Visibility = Windows.Visibility.Collapsed
            lb99.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub chkcommon_CheckedChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkcommon.Checked, chkcommon.Unchecked
        Dim ID As Object = Nothing
        ' Remembers the selected row by CID, falling back to its PID when CID is 0, so the same
        ' node can be reselected after the reload. With no row selected nothing is reselected.
        If DocumentAssistGrid.GetSelectedRowHandles().Length > 0 Then
            ID = DocumentAssistGrid.GetCellValue(DocumentAssistGrid.GetSelectedRowHandles()(0), "CID")
            If ID = 0 Then
                ID = DocumentAssistGrid.GetCellValue(DocumentAssistGrid.GetSelectedRowHandles()(0), "PID")
            End If
        End If
        ' The tree's view state is captured before the reload and re-applied after it, because
        ' LoadTree replaces the grid's ItemsSource.
        Dim state As TreeListViewState = New TreeListViewState(DocumentAssistGridView)
        state.SaveState()
        If chkcommon.IsChecked = True Then
            LoadTree(0)
        Else
            LoadTree(1)
        End If
        state.LoadState()
        If ID IsNot Nothing Then
            ' Reselects by CID through SelectDocumentAssists1, not by FIELDNAME, since the
            ' remembered value came from the CID or PID column.
            SelectDocumentAssists1(ID.ToString().Trim())
        End If
    End Sub

    Private Sub DocumentAssistGrid_FilterChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DocumentAssistGrid.FilterChanged
        ' Expands every node after a filter change, so matching child rows are not left hidden
        ' under collapsed parents.
        DocumentAssistGridView.ExpandAllNodes()
    End Sub

    Private Sub DocumentAssistGridView_CustomNodeFilter(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.TreeList.TreeListNodeFilterEventArgs) Handles DocumentAssistGridView.CustomNodeFilter
        Try
            ' Root nodes are always kept visible and marked handled. Child nodes fall through to
            ' the grid's normal filter.
            If e.Node.ParentNode Is Nothing Then
                e.Visible = True
                e.Handled = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub barExport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barExport.Click
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.FileName = ""
        dlg.DefaultExt = ".xml"
        dlg.Filter = "XML documents (.xml)|*.xml"
        ' The dialog returns a nullable Boolean. Only an explicit True proceeds, so closing the
        ' dialog without choosing a file exports nothing.
        Dim result? As Boolean = dlg.ShowDialog(Window.GetWindow(Me))
        Dim dtExport As New DataTable

        If result = True Then
            Dim filename As String = dlg.FileName
            ' With no ticked nodes, the whole tree is exported using @Common = 0, whatever the
            ' current checkbox state. Otherwise only the ticked rows in dtIEDocument are written.
            If dtIEDocument.Rows.Count <= 0 Then
                Dim args(0) As OleDb.OleDbParameter
                args(0) = New OleDb.OleDbParameter("@Common", 0)
                dtExport = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("DocumentAssistTree"), args, True)
            Else
                dtExport = dtIEDocument
            End If
            ' WriteXml needs a table name. Import sets the same name so ReadXml maps the elements
            ' back. WriteSchema embeds the column definitions in the file.
            dtExport.TableName = "Document Assists"
            dtExport.WriteXml(filename, XmlWriteMode.WriteSchema)
        End If
    End Sub

    Private Sub barImport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barImport.Click
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog()
            dlg.FileName = ""
            dlg.DefaultExt = ".xml"
            dlg.Filter = "XML documents (.xml)|*.xml"
            Dim result? As Boolean = dlg.ShowDialog(Window.GetWindow(Me))
            Dim dtImport As DataTable
            Dim controlList As List(Of String)
            If result = True Then
                ' Open document
                Dim filename As String = dlg.FileName
                dtImport = New DataTable
                ' The import table takes dtDocument's columns, and so depends on a tree having
                ' been loaded first.
                dtImport = dtDocument.Clone
                dtImport.Clear()
                dtImport.TableName = "Document Assists"
                Dim settings As New System.Xml.XmlReaderSettings()
                ' DTD processing is prohibited and no resolver is set, so the file cannot pull in
                ' DTDs or external resources while it is being read.
                settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
                settings.XmlResolver = Nothing
                Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(filename, settings)
                    dtImport.ReadXml(reader)
                End Using
                ' A file with at least one row goes to CheckStatus for grading. An empty file only
                ' produces a message, and the tree stays as it was.
                If dtImport.Rows.Count > 0 Then
                    BusyOrNot.SetBusy()
                    CheckStatus(dtImport)
                Else
                    controlList = New List(Of String)
                    controlList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoViewsAvailable"), ResCode.GetResourceString("DocumentAssists"), MessageDialog.IconType.Exclamation, controlList, Nothing, 1)
                End If
            End If
        Catch ex As Exception
            ' Read or grading failures are logged, and their message is shown to the user.
            DorreRa.Application.LogHandledError(ex)
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("DocumentAssists"), MessageDialog.IconType.Exclamation, sButtons, Nothing, 1)
        End Try
    End Sub

    Private Sub bExpand_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bExpand.ItemClick
        DocumentAssistGridView.ExpandAllNodes()
    End Sub

    Private Sub bContract_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bContract.ItemClick
        DocumentAssistGridView.CollapseAllNodes()
    End Sub

    Private Sub DocumentAssistGridView_NodeCheckStateChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.TreeList.TreeListNodeEventArgs) Handles DocumentAssistGridView.NodeCheckStateChanged
        ' Keeps dtIEDocument in step with the tick boxes. Ticking a root node adds nothing.
        ' Ticking a child adds its parent row, unless one with the same trimmed NAME is already
        ' there, and then the child row itself.
        Dim nRow As Integer = e.Node.RowHandle
        If e.Node.IsChecked = True Then
            If Not e.Node.ParentNode Is Nothing Then
                Dim nHandle As Integer = e.Node.ParentNode.RowHandle
                Dim Row As DataRowView = DocumentAssistGrid.GetRow(nHandle)
                Dim nValid As Boolean = True
                ' The scan does not stop at the first match; it only clears nValid, so one
                ' matching NAME is enough to skip the parent row.
                For Each drValid As DataRow In dtIEDocument.Rows
                    If drValid("NAME").ToString().Trim = Row("NAME").ToString().Trim Then
                        nValid = False
                    End If
                Next
                If nValid = True Then
                    dtIEDocument.ImportRow(Row.Row)
                End If
            End If
            If Not e.Node.ParentNode Is Nothing Then

                Dim Row As DataRowView = DocumentAssistGrid.GetRow(nRow)
                dtIEDocument.ImportRow(Row.Row)
            End If
        ElseIf e.Node.IsChecked = False Then
            ' Unticking deletes every collected row whose first column equals the node's first
            ' column.
            Dim Row As DataRowView = DocumentAssistGrid.GetRow(nRow)
            Dim nRowH As Integer = 0
            For Each dr As DataRow In dtIEDocument.Rows
                If dr(0) = Row(0) Then
                    ' Delete only marks the row, because AcceptChanges has left every row
                    ' Unchanged. The collection is therefore not shortened during the loop, and
                    ' nRowH stays aligned with the enumeration.
                    dtIEDocument.Rows(nRowH).Delete()
                End If
                nRowH = nRowH + 1
            Next
        End If
        ' Commits the changes, which physically removes the rows marked deleted and leaves every
        ' remaining row Unchanged for the next call.
        dtIEDocument.AcceptChanges()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        ' Discards the import by reloading the tree, which hides the import grid. It then
        ' re-enables the controls that CheckStatus disabled, except the contact-type lookup and
        ' the prefix combo, which the tree's selection handler turns back on.
        If chkcommon.IsChecked = True Then
            LoadTree(0)
        Else
            LoadTree(1)
        End If
        StImport.Visibility = Windows.Visibility.Collapsed
        barDelete.IsEnabled = True
        barPrint.IsEnabled = True
        btnAdd.IsEnabled = True
        barModify.IsEnabled = True
        barExport.IsEnabled = True
        chkcommon.IsEnabled = True
        barExpand.IsEnabled = True
        chkdocumentname.IsEnabled = True
    End Sub

    Private Sub DocumentImportGrid_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DocumentImportGrid.MouseDoubleClick
        Dim fieldName As String = DocumentImportGrid.GetCellValue(DocumentImportGrid.GetSelectedRowHandles()(0), "FIELDNAME").ToString().Trim()
        Dim FilePrefix As String = DocumentImportGrid.GetCellValue(DocumentImportGrid.GetSelectedRowHandles()(0), "FILEPREFIX").ToString().Trim()
        ' Import rows with both FILEPREFIX and FIELDNAME blank open nothing.
        If (String.IsNullOrEmpty(fieldName) And String.IsNullOrEmpty(FilePrefix)) Then
            Exit Sub
        Else
            Dim importdocumentassist As DataRow = CType(DocumentImportGrid.GetRow(DocumentImportGrid.GetSelectedRowHandles()(0)), DataRowView).Row
            Dim arr() As Object
            ' ReDim to 27 gives 28 slots, indices 0 to 27, filled in the order DocumentAssistView
            ' receives them. In this array HIGH comes before LOW, the reverse of the parameter
            ' order used for the database calls.
            ReDim arr(27)
            arr(0) = importdocumentassist("FIELDNAME")
            arr(1) = importdocumentassist("FILEPREFIX")
            arr(2) = importdocumentassist("TYPE")
            arr(3) = importdocumentassist("PROMPT")
            arr(4) = importdocumentassist("LENGTH")
            arr(5) = importdocumentassist("DECMIAL")
            arr(6) = importdocumentassist("FORMAT")
            arr(7) = importdocumentassist("INITIALVALUE")
            arr(8) = importdocumentassist("CALCINITIALVALUE")
            arr(9) = importdocumentassist("OVERRIDEINITIALVALUE")
            arr(10) = importdocumentassist("REQUIRED")
            arr(11) = importdocumentassist("VALIDATION")
            arr(12) = importdocumentassist("HIGH")
            arr(13) = importdocumentassist("LOW")
            arr(14) = importdocumentassist("SYSTEMFIELD")
            arr(15) = importdocumentassist("TOP")
            arr(16) = importdocumentassist("LEFT")
            arr(17) = importdocumentassist("HEIGHT")
            arr(18) = importdocumentassist("WIDTH")
            arr(19) = importdocumentassist("FONT")
            arr(20) = importdocumentassist("VISIBLE")
            arr(21) = importdocumentassist("ENABLED")
            arr(22) = importdocumentassist("READONLY")
            arr(23) = importdocumentassist("MULTILINE")
            arr(24) = importdocumentassist("FORMULA")
            arr(25) = importdocumentassist("COMMON")
            arr(26) = importdocumentassist("UDFCategory")
            arr(27) = importdocumentassist("ISLOCK")

            Dim documentassist As DocumentAssistView = New DocumentAssistView(fieldName, FilePrefix, arr)
            documentassist.Owner = Window.GetWindow(Me)
            ' The dialog's result is not used, and no grid data is changed here.
            If documentassist.ShowDialog() = True Then
            Else
            End If
        End If
    End Sub

    Private Sub btnImport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnImport.Click
        Dim dtDoc As DataTable = CType(DocumentImportGrid.ItemsSource, DataTable)
        ' Applies each graded row according to its Operation: "Update" calls ImportValidRows with
        ' "False", and "Add" calls it with "True". "Ignore" and empty operations are skipped, as
        ' are rows whose FILEPREFIX and FIELDNAME are both blank.
        For Each dr As DataRow In dtDoc.Rows
            If Not String.IsNullOrEmpty(dr("Operation").ToString()) Then
                If dr("Operation") = "Update" Then
                    If Not (String.IsNullOrEmpty(dr("FILEPREFIX").ToString().Trim) And String.IsNullOrEmpty(dr("FIELDNAME").ToString().Trim)) Then
                        ImportValidRows(dr, "False")
                    End If
                ElseIf dr("Operation") = "Add" Then
                    If Not (String.IsNullOrEmpty(dr("FILEPREFIX").ToString().Trim) And String.IsNullOrEmpty(dr("FIELDNAME").ToString().Trim)) Then
                        ImportValidRows(dr, "True")
                    End If
                End If
            End If
        Next
        ' After the rows are applied, the tree is reloaded and the window returns from import mode
        ' to the normal view.
        If chkcommon.IsChecked = True Then
            LoadTree(0)
        Else
            LoadTree(1)
        End If
        StImport.Visibility = Windows.Visibility.Collapsed
        barDelete.IsEnabled = True
        barPrint.IsEnabled = True
        btnAdd.IsEnabled = True
        barModify.IsEnabled = True
        barExport.IsEnabled = True
        chkcommon.IsEnabled = True
        barExpand.IsEnabled = True
        chkdocumentname.IsEnabled = True
    End Sub

    Private Sub cmbStatus_PopupClosed(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.ClosePopupEventArgs)
        ' Copies the combo's text into the Operation column of every import row whose PID equals
        ' the selected row's PID. This lets the user override the operation chosen by CheckStatus
        ' before applying.
        Dim dtDoc As DataTable = CType(DocumentImportGrid.ItemsSource, DataTable)
        If DocumentImportGrid.ItemsSource Is Nothing Then
            Exit Sub
        Else
            If DocumentImportGrid.GetSelectedRowHandles().Length = 0 Then
                Exit Sub
            Else
                Dim nHandle As Integer = DocumentImportGrid.GetSelectedRowHandles()(0)
                Dim PID As Object = DocumentImportGrid.GetCellValue(nHandle, "PID")
                For Each dr As DataRow In dtDoc.Rows
                    If dr("PID") = PID Then
                        dr("Operation") = CType(e.OriginalSource, DevExpress.Xpf.Editors.ComboBoxEdit).Text
                    End If
                Next
                ' Re-assigning the same table refreshes the grid so the new Operation values are
                ' displayed.
                DocumentImportGrid.ItemsSource = dtDoc
            End If
        End If
    End Sub

    Private Sub LoadTree(ByVal _Common As Integer)
        Try
            ' Any reload also leaves import mode, because it shows the tree grid and hides the
            ' import grid.
            DocumentAssistGrid.Visibility = Windows.Visibility.Visible
            DocumentImportGrid.Visibility = Windows.Visibility.Collapsed
            ' ItemsSource is cleared first so the grid lets go of the old table before the new one
            ' is attached.
            DocumentAssistGrid.ItemsSource = Nothing
            Dim args(0) As OleDb.OleDbParameter
            args(0) = New OleDb.OleDbParameter("@Common", _Common)
            dtDocument = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("DocumentAssistTree"), args, True)

            If dtDocument Is Nothing Then
                DocumentAssistGrid.ItemsSource = Nothing

            Else
                DocumentAssistGrid.ItemsSource = dtDocument
            End If
            ' Resets the export selection to an empty table with the new columns, so earlier ticks
            ' do not survive a reload. If the query returned Nothing, the Clone throws and the
            ' Catch leaves dtIEDocument as an empty untyped table.
            dtIEDocument = dtDocument.Clone
        Catch ex As Exception
            dtIEDocument = New DataTable
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub LoadContact()
        ' Fills the contact-type lookup used when building "CAN:" tags. A Nothing result leaves
        ' the lookup empty.
        Dim dtReceipts As DataTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("FetchAssociateTypes"), True)
        If dtReceipts Is Nothing Then
            lkContactTypes.ItemsSource = Nothing
        Else
            lkContactTypes.ItemsSource = dtReceipts
        End If
    End Sub
    ''' <summary>
    ''' Selects and focuses the first row whose trimmed CID equals nActionID. The loop index is used
    ''' as the grid row handle and bounded by dtDocument's row count. Any error is swallowed,
    ''' leaving the selection unchanged.
    ''' </summary>
    Public Sub SelectDocumentAssists1(ByVal nActionID As String)
        Try
            If DocumentAssistGrid.ItemsSource Is Nothing Then
                Exit Sub
            End If
            If DocumentAssistGrid.VisibleRowCount = 0 Then
                Exit Sub
            End If

            Dim indx As Integer = 0
            Dim found As Boolean = False
            For indx = 0 To dtDocument.Rows.Count - 1
                If ((DocumentAssistGrid.GetCellValue(indx, "CID").ToString().Trim()) = nActionID.Trim()) Then
                    found = True
                    Exit For
                End If
            Next
            If found = True Then
                ' Existing selections are removed one at a time, so only the matched row ends up
                ' selected.
                While DocumentAssistGrid.SelectedItems.Count > 0
                    DocumentAssistGrid.SelectedItems.Remove(DocumentAssistGrid.SelectedItems(0))
                End While
                DocumentAssistGrid.SelectItem(indx)
                DocumentAssistGrid.View.Focus()
                DocumentAssistGrid.View.FocusedRowHandle = indx
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as SelectDocumentAssists1, but it matches on the trimmed FIELDNAME column. The add and
    ''' modify handlers use it to restore the field that was focused before the dialog.
    ''' </summary>
    Public Sub SelectDocumentAssists(ByVal nActionID As String)
        Try
            If DocumentAssistGrid.ItemsSource Is Nothing Then
                Exit Sub
            End If
            If DocumentAssistGrid.VisibleRowCount = 0 Then
                Exit Sub
            End If

            Dim indx As Integer = 0
            Dim found As Boolean = False
            For indx = 0 To dtDocument.Rows.Count - 1
                If ((DocumentAssistGrid.GetCellValue(indx, "FIELDNAME").ToString().Trim()) = nActionID.Trim()) Then
                    found = True
                    Exit For
                End If
            Next
            If found = True Then
                While DocumentAssistGrid.SelectedItems.Count > 0
                    DocumentAssistGrid.SelectedItems.Remove(DocumentAssistGrid.SelectedItems(0))
                End While
                DocumentAssistGrid.SelectItem(indx)
                DocumentAssistGrid.View.Focus()
                DocumentAssistGrid.View.FocusedRowHandle = indx
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub CheckStatus(ByVal dtImport1 As DataTable)
        ' Adds the Operation and Status columns that the import grid, the status combo and
        ' btnImport_Click all rely on.
        dtImport1.Columns.Add("Operation", GetType(System.String))
        dtImport1.Columns.Add("Status", GetType(System.String))
        If dtImport1.Rows.Count > 0 Then
            BusyOrNot.SetBusy()
            For Each dr As DataRow In dtImport1.Rows
                ' Rows with both FILEPREFIX and FIELDNAME blank are left ungraded, so their
                ' Operation stays empty and btnImport_Click skips them.
                If Not (String.IsNullOrEmpty(dr("FILEPREFIX").ToString().Trim) And String.IsNullOrEmpty(dr("FIELDNAME").ToString().Trim)) Then

                    ' OLE DB binds parameters by position, so this order must match the
                    ' placeholders in the DocumentAssistsCheckIE statement. The FORMULA value is
                    ' sent under the @ACTUALNAME label.
                    Dim args(26) As OleDb.OleDbParameter
                    args(0) = New OleDb.OleDbParameter("@FILEPREFIX", dr("FILEPREFIX"))
                    args(1) = New OleDb.OleDbParameter("@FIELDNAME", dr("FIELDNAME"))
                    args(2) = New OleDb.OleDbParameter("@TYPE", dr("TYPE"))
                    args(3) = New OleDb.OleDbParameter("@PROMPT", dr("PROMPT"))
                    args(4) = New OleDb.OleDbParameter("@LENGTH", dr("LENGTH"))
                    args(5) = New OleDb.OleDbParameter("@DECMIAL", dr("DECMIAL"))
                    args(6) = New OleDb.OleDbParameter("@FORMAT", dr("FORMAT"))
                    args(7) = New OleDb.OleDbParameter("@INITIALVALUE", dr("INITIALVALUE"))
                    args(8) = New OleDb.OleDbParameter("@CALCINITIALVALUE", dr("CALCINITIALVALUE"))
                    args(9) = New OleDb.OleDbParameter("@OVERRIDEINITIALVALUE", dr("OVERRIDEINITIALVALUE"))
                    args(10) = New OleDb.OleDbParameter("@REQUIRED", dr("REQUIRED"))
                    args(11) = New OleDb.OleDbParameter("@VALIDATION", dr("VALIDATION"))
                    args(12) = New OleDb.OleDbParameter("@LOW", dr("LOW"))
                    args(13) = New OleDb.OleDbParameter("@HIGH", dr("HIGH"))
                    args(14) = New OleDb.OleDbParameter("@SYSTEMFIELD", dr("SYSTEMFIELD"))
                    args(15) = New OleDb.OleDbParameter("@TOP", dr("TOP"))
                    args(16) = New OleDb.OleDbParameter("@LEFT", dr("LEFT"))
                    args(17) = New OleDb.OleDbParameter("@HEIGHT", dr("HEIGHT"))
                    args(18) = New OleDb.OleDbParameter("@WIDTH", dr("WIDTH"))
                    args(19) = New OleDb.OleDbParameter("@FONT", dr("FONT"))
                    args(20) = New OleDb.OleDbParameter("@VISIBLE", dr("VISIBLE"))
                    args(21) = New OleDb.OleDbParameter("@ENABLED", dr("ENABLED"))
                    args(22) = New OleDb.OleDbParameter("@READONLY", dr("READONLY"))
                    args(23) = New OleDb.OleDbParameter("@MULTILINE", dr("MULTILINE"))
                    args(24) = New OleDb.OleDbParameter("@ACTUALNAME", dr("FORMULA"))
                    args(25) = New OleDb.OleDbParameter("@COMMON", dr("COMMON"))
                    args(26) = New OleDb.OleDbParameter("@UDFCategory", dr("UDFCategory"))
                    Dim ret As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DocumentAssistsCheckIE"), args, True)
                    dr("Status") = ret
                    ' Maps the database verdict to an operation: "=" and "<>(Locked)" become
                    ' Ignore, "<>" becomes Update, and "+" becomes Add. Any other result leaves
                    ' Operation empty, which btnImport_Click treats as nothing to do.
                    If ret = "=" Then
                        dr("Operation") = "Ignore"
                    ElseIf ret = "<>" Then
                        dr("Operation") = "Update"
                    ElseIf ret = "<>(Locked)" Then
                        dr("Operation") = "Ignore"
                    ElseIf ret = "+" Then
                        dr("Operation") = "Add"
                    End If
                End If
            Next
        End If
        ' Switches to import mode. The tree is hidden and every editing, export and insert control
        ' is disabled until btnImport_Click or btnCancel_Click restores them.
        DocumentImportGrid.Visibility = Windows.Visibility.Visible
        DocumentAssistGrid.Visibility = Windows.Visibility.Collapsed
        btnAdd.IsEnabled = False
        barModify.IsEnabled = False
        barExport.IsEnabled = False
        chkcommon.IsEnabled = False
        barExpand.IsEnabled = False
        chkdocumentname.IsEnabled = False
        lkContactTypes.IsEnabled = False
        cmbFilePrefix.IsEnabled = False
        barDelete.IsEnabled = False
        barPrint.IsEnabled = False
        StImport.Visibility = Windows.Visibility.Visible
        DocumentImportGrid.ItemsSource = Nothing
        If Not dtImport1 Is Nothing Then
            DocumentImportGrid.ItemsSource = dtImport1
            DocumentImportView.ExpandAllNodes()
        End If
    End Sub
    Private Sub ImportValidRows(ByVal dtImport As DataRow, ByVal _Status As String)
        ' Sends the same 27 positional values as CheckStatus plus a 28th @STATUS flag, "True" for
        ' an add and "False" for an update. The statement is expected to return "True" on success.
        Dim args(27) As OleDb.OleDbParameter
        args(0) = New OleDb.OleDbParameter("@FILEPREFIX", dtImport("FILEPREFIX"))
        args(1) = New OleDb.OleDbParameter("@FIELDNAME", dtImport("FIELDNAME"))
        args(2) = New OleDb.OleDbParameter("@TYPE", dtImport("TYPE"))
        args(3) = New OleDb.OleDbParameter("@PROMPT", dtImport("PROMPT"))
        args(4) = New OleDb.OleDbParameter("@LENGTH", dtImport("LENGTH"))
        args(5) = New OleDb.OleDbParameter("@DECMIAL", dtImport("DECMIAL"))
        args(6) = New OleDb.OleDbParameter("@FORMAT", dtImport("FORMAT"))
        args(7) = New OleDb.OleDbParameter("@INITIALVALUE", dtImport("INITIALVALUE"))
        args(8) = New OleDb.OleDbParameter("@CALCINITIALVALUE", dtImport("CALCINITIALVALUE"))
        args(9) = New OleDb.OleDbParameter("@OVERRIDEINITIALVALUE", dtImport("OVERRIDEINITIALVALUE"))
        args(10) = New OleDb.OleDbParameter("@REQUIRED", dtImport("REQUIRED"))
        args(11) = New OleDb.OleDbParameter("@VALIDATION", dtImport("VALIDATION"))
        args(12) = New OleDb.OleDbParameter("@LOW", dtImport("LOW"))
        args(13) = New OleDb.OleDbParameter("@HIGH", dtImport("HIGH"))
        args(14) = New OleDb.OleDbParameter("@SYSTEMFIELD", dtImport("SYSTEMFIELD"))
        args(15) = New OleDb.OleDbParameter("@TOP", dtImport("TOP"))
        args(16) = New OleDb.OleDbParameter("@LEFT", dtImport("LEFT"))
        args(17) = New OleDb.OleDbParameter("@HEIGHT", dtImport("HEIGHT"))
        args(18) = New OleDb.OleDbParameter("@WIDTH", dtImport("WIDTH"))
        args(19) = New OleDb.OleDbParameter("@FONT", dtImport("FONT"))
        args(20) = New OleDb.OleDbParameter("@VISIBLE", dtImport("VISIBLE"))
        args(21) = New OleDb.OleDbParameter("@ENABLED", dtImport("ENABLED"))
        args(22) = New OleDb.OleDbParameter("@READONLY", dtImport("READONLY"))
        args(23) = New OleDb.OleDbParameter("@MULTILINE", dtImport("MULTILINE"))
        args(24) = New OleDb.OleDbParameter("@ACTUALNAME", dtImport("FORMULA"))
        args(25) = New OleDb.OleDbParameter("@COMMON", dtImport("COMMON"))
        args(26) = New OleDb.OleDbParameter("@UDFCategory", dtImport("UDFCategory"))
        args(27) = New OleDb.OleDbParameter("@STATUS", _Status)
        Dim ret As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("UpdateDocumentAssistIE"), args, True)
        ' Any other return value is shown next to the quoted field name. For example, field
        ' "Amount" with a returned text of "exists" produces the message "'Amount' exists".
        ' Processing still continues with the remaining rows.
        If ret <> "True" Then
            Dim controlList As List(Of String)
            controlList = New List(Of String)
            controlList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            DorreRa.Globals.ShowMessage(m_oME, "'" + dtImport("FIELDNAME").ToString().Trim() + "' " + ret, ResCode.GetResourceString("DocumentAssists"), MessageDialog.IconType.Warning, controlList, Nothing, 1)
        End If
    End Sub
End Class
