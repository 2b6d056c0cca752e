' Shows the reserve ledger rows for the current matter in a DevExpress grid, lets the user add,
' edit and delete entries through ReserveLedgerEditor, and exports the grid to PDF, text, RTF or
' Excel. Rebinding runs through gridBind, which ReloadPage and the matter-change handlers call; it
' fetches rows by matter code and then restores a stored view layout. Before each editor opens,
' the mode and row id are placed in the shared status and id properties, and resvalue, kept
' current by the selection handler, supplies that id. The add, modify and delete buttons follow
' whether the current matter is closed. Dispose stores the view name and detaches the handlers
' attached in New and ReloadPage.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports BelnoRen.DocAssist
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.Data.OleDb
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports System.IO
Imports KHFileShare
Imports DevExpress.Xpf.Docking
Imports System.Windows
Imports DevExpress.Utils

Partial Public Class ReserveLedgerPage

    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Set to "ADD" or "Edit" just before each ReserveLedgerEditor is opened, together with id; it
    ''' is shared, so it is not tied to one page instance.
    ''' </summary>
    Public Shared Property status As String
    ''' <summary>
    ''' Id of the focused row as text; it only changes when a focused row has an id, so it keeps its
    ''' last value after the selection is cleared by a rebind.
    ''' </summary>
    Dim resvalue As String
    ''' <summary>
    ''' 0 when adding; when editing it takes resvalue, converted implicitly from text, e.g. "42"
    ''' becomes 42.
    ''' </summary>
    Public Shared Property id As Integer
    Private m_oMatterSelector As MatterSelector

    Dim msCurrentMatterCode As String

    Public Shared Property Damages As New ArrayList
    Public Shared Property Commands As New ArrayList
    ''' <summary>
    ''' Shared across instances: the first bind of any page applies the default view, and every
    ''' later bind, even in a new instance, restores msCurrentView.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' View name captured on matter change and on dispose, and read back by gridBind through
    ''' SetView.
    ''' </summary>
    Private Shared msCurrentView As String = String.Empty
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        'Set control to user access type
        CurrentUser.SetControlAccess(Me)

    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        'Reload the reserve ledger page and data grid
        If Me.Visibility = System.Windows.Visibility.Visible Then

            msCurrentMatterCode = oMainWindow.moCurrentMatter.MatterCode

            ' The selector is taken fresh from the top bar each time the page becomes visible.
            m_oMatterSelector = oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector

            Try
                If Not m_oMatterSelector Is Nothing Then

                    ' Removing before adding keeps repeated reloads from attaching the handler
                    ' twice; removing one that is not attached does nothing.
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected

                End If

            Catch
            End Try

            gridBind()

            'Disable functionality if matters are closed
            If oMainWindow.moCurrentMatter.Closed = True Then

                ' Only the toolbar buttons are changed here; the alt menu items are not touched.
                btnAdd.IsEnabled = False
                btnAdd.Visibility = Windows.Visibility.Collapsed
                btnModify.IsEnabled = False
                btnModify.Visibility = Windows.Visibility.Collapsed
                btnDelete.IsEnabled = False
                btnDelete.Visibility = Windows.Visibility.Collapsed
            Else
                btnAdd.IsEnabled = True
                btnAdd.Visibility = Windows.Visibility.Visible
                btnModify.IsEnabled = True
                btnModify.Visibility = Windows.Visibility.Visible
                btnDelete.IsEnabled = True
                btnDelete.Visibility = Windows.Visibility.Visible
            End If
        Else
            'Clean up event handlers etc.
            Try
                If Not m_oMatterSelector Is Nothing Then

                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected

                End If
            Catch
            End Try

            ' With the reference cleared, CurrentMatterChanged skips its refresh while the page is
            ' hidden, since it needs a selector.
            m_oMatterSelector = Nothing
        End If
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Links the search control to this grid and page so its search and view storage act on
        ' this grid.
        gvReserveLedger_Search.oGrid = gvReserveLedger
        gvReserveLedger_Search.oOwner = Me

        ' Subscribed for the page's lifetime and removed only in Dispose.
        AddHandler oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
    End Sub
    ''' <summary>
    ''' Clears both the search box and the grid's search string so a filter typed for the old matter
    ''' cannot hide the new matter's rows; the view name is saved before the rebind so gridBind
    ''' restores it.
    ''' </summary>
    Private Sub CurrentMatterChanged()

        gvReserveLedger_Search.txtSearch.Text = ""
        gvReserveLedger.View.SearchString = ""

        'Store current view
        msCurrentView = gvReserveLedger_Search.GetViewName()
        gvReserveLedger_Search.StoreCurrentView()

        'Matter selected
        If Me.Visibility = System.Windows.Visibility.Visible AndAlso Not m_oMatterSelector Is Nothing Then
            ' The handler ignores its argument and reads the matter from oMainWindow itself.
            m_oMatterSelector_NewMatterSelected(oMainWindow.moCurrentMatter.MatterCode)
        End If
    End Sub

    ''' <summary>
    ''' Runs the same rebind and closed-matter button logic as ReloadPage, and only while the page
    ''' is visible with a selector attached.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(sMatterCode As String)
        'Matter selected
        If Not m_oMatterSelector Is Nothing AndAlso Me.Visibility = Windows.Visibility.Visible Then
            NewMatterSelected()

            gridBind()

            'Disable functionality if matters are closed
            If oMainWindow.moCurrentMatter.Closed = True Then
                btnAdd.IsEnabled = False
                btnAdd.Visibility = Windows.Visibility.Collapsed
                btnModify.IsEnabled = False
                btnModify.Visibility = Windows.Visibility.Collapsed
                btnDelete.IsEnabled = False
                btnDelete.Visibility = Windows.Visibility.Collapsed
            Else
                btnAdd.IsEnabled = True
                btnAdd.Visibility = Windows.Visibility.Visible
                btnModify.IsEnabled = True
                btnModify.Visibility = Windows.Visibility.Visible
                btnDelete.IsEnabled = True
                btnDelete.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        'Add button clicked
        status = "ADD"
        id = 0


        ' When any row is focused the editor gets the first row, GetRow(0), not the focused one;
        ' e.g. with the third row focused it still receives row 0. With no focused row it gets
        ' Nothing.
        Dim dlg = New ReserveLedgerEditor(If(gvReserveLedger.GetFocusedRow() Is Nothing, Nothing, CType(gvReserveLedger.GetRow(0), DataRowView))) With {.Owner = Window.GetWindow(Me)}
        If dlg.ShowDialog = True Then
            'Successfully added so refresh grid
            gridBind()

        End If

    End Sub

    Private Sub gvReserveLedger_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs) Handles gvReserveLedger.SelectedItemChanged
        'Selected item changed
        If gvReserveLedger.VisibleRowCount > 0 AndAlso Not gvReserveLedger.GetFocusedRowCellValue("id") Is Nothing Then

            ' Stored as text; the modify and delete actions test it against vbNullString.
            resvalue = CStr(gvReserveLedger.GetFocusedRowCellValue("id"))
        End If

    End Sub

    Private Sub gvReserveLedger_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gvReserveLedger.MouseDoubleClick

    End Sub

    Private Sub bExportPDF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportPDF.ItemClick
        'Export to pdf
        Dim i As Integer
        ' SaveFile codes: 0 PDF, 1 text, 2 RTF, 3 Excel.
        i = 0
        SaveFile(i)
    End Sub

    Private Sub bExportExcel_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportExcel.ItemClick
        Dim i As Integer
        i = 3
        SaveFile(i)
    End Sub

    Private Sub bExportTxt_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportTxt.ItemClick
        Dim i As Integer
        i = 1
        SaveFile(i)
    End Sub

    Private Sub bExportRTF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportRTF.ItemClick
        Dim i As Integer
        i = 2
        SaveFile(i)
    End Sub

    Private Sub bAddTask_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bAddTask.ItemClick
        'Add task pressed from alt menu
        status = "ADD"
        id = 0


        ' Same add path as btnAdd_Click, including passing row 0 rather than the focused row.
        Dim dlg = New ReserveLedgerEditor(If(gvReserveLedger.GetFocusedRow() Is Nothing, Nothing, CType(gvReserveLedger.GetRow(0), DataRowView))) With {.Owner = Window.GetWindow(Me)}
        If dlg.ShowDialog = True Then

            gridBind()

        End If

    End Sub

    Private Sub bModifyTask_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bModifyTask.ItemClick
        'Modify reserve ledger
        If resvalue <> vbNullString Then

            ' The id is copied before the dialog opens so it can still be used after gridBind,
            ' which clears the selection.
            Dim value As String = resvalue

            'Show popup
            status = "Edit"
            id = resvalue
            Dim oWin = New ReserveLedgerEditor(Nothing) With {.Owner = Window.GetWindow(Me)}
            If oWin.ShowDialog = True Then
                'Successfully modified so refresh grid
                gridBind()
                ' Re-selects the edited row, since gridBind leaves nothing selected.
                SelectReserve(CInt(value))
            End If
        End If
    End Sub

    Private Sub bDeleteTask_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bDeleteTask.ItemClick
        'Delete grid value
        If resvalue <> vbNullString Then

            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            ' Yes and No are offered; only a result of 1 runs the delete.
            Dim result = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMessage"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, buttons, Nothing, 1)


            If result = 1 Then
                Dim params(0) As OleDbParameter
                params(0) = New OleDbParameter("@id", resvalue)
                ' The statement is looked up by key and bound to the id text held in resvalue.
                DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("RLDeleteReserveLedger"), params, True)
                'Successfully deleted so refresh grid
                gridBind()
            End If

            buttons = Nothing

        End If
    End Sub

    Private Sub btnModify_Click(sender As Object, e As RoutedEventArgs) Handles btnModify.Click
        'Modify reserve ledger
        If resvalue <> vbNullString AndAlso gvReserveLedger.GetFocusedRowCellValue("id") <> vbNullString Then
            Dim value = gvReserveLedger.GetFocusedRowCellValue("id")

            'Show popup
            status = "Edit"
            ' The editor gets resvalue as its id, while the focused cell value is what is
            ' re-selected afterwards.
            id = resvalue
            Dim oWin = New ReserveLedgerEditor(Nothing) With {.Owner = Window.GetWindow(Me)}
            If oWin.ShowDialog = True Then

                'Successfully modified so refresh grid
                gridBind()
                SelectReserve(CInt(value))
            End If
        End If
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        'Delete reserve
        If gvReserveLedger.GetFocusedRowCellValue("id") <> vbNullString Then


            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            Dim result = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMessage"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, buttons, Nothing, 1)

            Select Case result
                Case 1
                    Dim params(0) As OleDbParameter
                    params(0) = New OleDbParameter("@id", resvalue)
                    DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("RLDeleteReserveLedger"), params, True)
                    'Successfully deleted so refresh grid
                    gridBind()

            End Select

            buttons = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Double-click and Enter both use EditReserveLedger, which does not re-select the row after
    ''' rebinding.
    ''' </summary>
    Private Sub ReserveledgerView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles ReserveledgerView.RowDoubleClick
        'Edit value
        EditReserveLedger()
    End Sub

    Private Sub ReserveledgerView_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then

            'Edit value
            EditReserveLedger()
        End If

    End Sub

    Sub gridBind()
        'Bind the grid
        Try

            ' Clearing the source first makes the grid drop the previous matter's rows before the
            ' new table is set.
            gvReserveLedger.ItemsSource = Nothing

            Dim params(0) As OleDbParameter

            ' Rows are filtered by the current matter's code through the named
            ' RLFetchReserveLedger statement.
            params(0) = New OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)

            gvReserveLedger.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("RLFetchReserveLedger"), params)


            'Rename the columns in case of periods in the column name
            For Each oCol In gvReserveLedger.Columns

                ' Each column has its own Try, so a failure on one column does not stop the others
                ' from being renamed.
                Try
                    'Disable focus for columns
                    oCol.AllowFocus = False

                    oCol.Name = MakeFieldNameValid(oCol.FieldName)

                Catch
                End Try
            Next

            gvReserveLedger.CurrentItem = Nothing
            ' Columns(0) throws when the table has no columns; the Catch below then stays silent
            ' because ItemsSource is already set.
            gvReserveLedger.CurrentColumn = gvReserveLedger.Columns(0)
            gvReserveLedger.CurrentColumn = Nothing
            gvReserveLedger.SelectedItem = Nothing
            ' The first bind applies the default view, and later binds restore the name saved
            ' before the rebind.
            If bLoadedBefore Then
                gvReserveLedger_Search.SetView(msCurrentView)
            Else
                gvReserveLedger_Search.SetDefaultView()
            End If
            bLoadedBefore = True

        Catch ex As Exception
            ' A message appears only when the fetch itself failed; errors after the source is
            ' bound are swallowed.
            If gvReserveLedger.ItemsSource Is Nothing Then
                Dim buttons As New List(Of String)
                buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ex.Message, "Reserve Ledger", MessageDialog.IconType.Critical, buttons, Nothing, 1)
                buttons = Nothing
            End If
        End Try
    End Sub
    Sub SaveFile(ByVal FileType As Integer)
        Try
            'Select filename
            Dim dialog = New System.Windows.Forms.SaveFileDialog()

            ' For Excel this preselects the second filter entry, *.xlsx.
            dialog.FilterIndex = 2
            dialog.RestoreDirectory = True
            Select Case FileType
                Case 0
                    dialog.Filter = "PDF Files|*.pdf"
                Case 1
                    dialog.Filter = "TEXT Files|*.txt"
                Case 2
                    dialog.Filter = "RTF Files|*.rtf"
                Case 3
                    dialog.Filter = "Excel File|*.xls|" & _
                          "Excel File|*.xlsx"
            End Select

            'If dialog success
            If dialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Forms.DialogResult.OK Then

                ' Best fit is on only for the export and is turned off again on success and in the
                ' Catch.
                ReserveledgerView.AllowBestFit = True
                Dim FileName As String = ""

                FileName = dialog.FileName

                Select Case FileType
                    Case 0
                        ' PDF and RTF go through a print link: landscape B4 with
                        ' AutoFitToPagesWidth 1, so the grid's width fits on one page.
                        ' CreateDocument must run before the export.
                        Dim oLink As New PrintableControlLink(ReserveledgerView)
                        oLink.Landscape = True
                        oLink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        oLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        oLink.CreateDocument()
                        ' Export the Grid to PDF.
                        oLink.ExportToPdf(FileName)

                    Case 1
                        'export txt
                        ReserveledgerView.ExportToText(FileName)
                    Case 2
                        Dim oLink As New PrintableControlLink(ReserveledgerView)
                        oLink.Landscape = True
                        oLink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        oLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        oLink.CreateDocument()
                        ' Export the Grid to RTF.
                        oLink.ExportToRtf(FileName)


                    Case 3
                        'export 2007
                        Dim aryFileName As String()

                        ' The last dot-separated part is taken as the extension, e.g.
                        ' "claim.v2.xls" gives "xls". The comparison ignores case, so
                        ' "CLAIM.XLS" goes to the xls branch.
                        aryFileName = FileName.Split(".")

                        If String.Equals(aryFileName(aryFileName.Length - 1), "xls", StringComparison.OrdinalIgnoreCase) Then
                            'export 2003
                            ReserveledgerView.ExportToXls(FileName)
                        Else : ReserveledgerView.ExportToXlsx(FileName)
                        End If

                End Select

                'Check if the file that was created exists then open it
                If KHNetworkSecurity.NetworkSecurity.FileExists(FileName.Trim) Then
                    System.Diagnostics.Process.Start(FileName)
                End If

                ReserveledgerView.AllowBestFit = False
            End If

            dialog = Nothing
        Catch ex As Exception
            ReserveledgerView.AllowBestFit = False
            Dim buttons As New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCannotCreate"), "Reserve Ledger", MessageDialog.IconType.Critical, buttons, Nothing, 1)
            buttons = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Finds the row whose id equals nActionID by its position in the bound DataTable, then selects
    ''' and focuses the grid row for that position. If no row matches, the selection is left untouched.
    ''' </summary>
    Public Sub SelectReserve(nActionID As Integer)
        'Sets focus on requested ID 
        Dim oTable = TryCast(gvReserveLedger.ItemsSource, DataTable)

        If Not oTable Is Nothing AndAlso Not oTable.Rows Is Nothing AndAlso oTable.Rows.Count <> 0 Then
            Dim i As Integer = 0, bFound As Boolean = False
            ' Exit For leaves i at the matching position, which is used below as the list index.
            For i = 0 To oTable.Rows.Count - 1
                Dim row As DataRow = oTable.Rows(i)
                If Not IsDBNull(row("id")) AndAlso row("id") = nActionID Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound Then
                ' Clears any existing multi-selection one item at a time so only the target row
                ' ends up selected.
                While gvReserveLedger.SelectedItems.Count > 0
                    gvReserveLedger.SelectedItems.Remove(gvReserveLedger.SelectedItems(0))
                End While

                ' The table position is turned into a row handle because sorting or grouping can
                ' make grid order differ from table order.
                Dim nHandle As Integer = gvReserveLedger.GetRowHandleByListIndex(i)
                gvReserveLedger.SelectItem(nHandle)
                gvReserveLedger.View.Focus()

                ' The view gets keyboard focus first, then its focused row is moved to the handle.
                gvReserveLedger.View.FocusedRowHandle = nHandle
            End If

            oTable = Nothing
        End If
    End Sub

    Private Sub EditReserveLedger()
        'Edit value
        If gvReserveLedger.GetFocusedRowCellValue("id") <> vbNullString Then

            status = "Edit"
            id = resvalue
            Dim oWin = New ReserveLedgerEditor(Nothing) With {.Owner = Window.GetWindow(Me)}
            If oWin.ShowDialog = True Then
                'Successfully modified so refresh grid
                gridBind()
            End If
        End If
    End Sub

#Region " Disposable Support "

    ''' <summary>
    ''' Makes repeated Dispose calls do the cleanup only once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    'Clear up timers etc.
                    Me.Visibility = System.Windows.Visibility.Collapsed
                Catch
                End Try

                ' Saved into the shared field so a later instance's first bind restores this view.
                msCurrentView = gvReserveLedger_Search.GetViewName()
                gvReserveLedger_Search.StoreCurrentView()

                Try

                    If Not m_oMatterSelector Is Nothing Then

                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected

                    End If
                    ' Removes the subscription added in New, so the page no longer hears about
                    ' matter changes.
                    RemoveHandler oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
                Catch
                End Try

                m_oMatterSelector = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Stops the garbage collector from finalizing this object, since cleanup has already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
