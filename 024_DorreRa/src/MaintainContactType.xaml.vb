' Shows contact type master records in a DevExpress grid and lets the user add, edit and delete
' them. LoadGrid fills the grid from a parameterized query. Insert, change and row double-click
' open MaintenanceEntryWindow; when that dialog returns True, they reload the grid and reselect
' the affected code through SelectItem. Delete asks for confirmation and runs a delete statement
' whose output parameter reports a refusal; only when the delete is allowed is the row removed
' from the grid. The context menu items reuse the button handlers, and exceptions are logged
' through Application.LogHandledError rather than rethrown.
Imports DevExpress.Xpf.Grid
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports KHSkins

Public Class MaintainContactTypeWindow
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' Empty code and description open the entry window for a new Contact Type. The new
            ' code is not known in advance, so after success it is read from the shared
            ' MaintenanceEntryWindow.Category_Code.
            Dim odlg As New MaintenanceEntryWindow("", "Contact Type", "", "", "", "", -1, 0, Decimal.Zero, Decimal.Zero)
            odlg.Owner = Window.GetWindow(Me)
            If odlg.ShowDialog Then
                LoadGrid()
                SelectItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            ' With no visible rows there is no focused row, and GetFocusedRowCellValue would have
            ' nothing to edit.
            If gvContactType.VisibleRowCount = 0 Then
                Exit Sub
            End If
            Dim sCode As String
            ' The code is captured before the dialog because LoadGrid replaces ItemsSource and the
            ' focus is lost. It is trimmed to match the trimmed comparison in SelectItem.
            sCode = gvContactType.GetFocusedRowCellValue("Code").ToString.Trim
            Dim odlg As New MaintenanceEntryWindow(gvContactType.GetFocusedRowCellValue("Code"), "Contact Type", gvContactType.GetFocusedRowCellValue("Description"), "", "", "", -1, 0, Decimal.Zero, Decimal.Zero)
            odlg.Owner = Window.GetWindow(Me)
            If odlg.ShowDialog Then
                LoadGrid()
                SelectItem(sCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If gvContactType.VisibleRowCount = 0 Then
                Exit Sub
            End If
            Dim oParam(0 To 2) As OleDbParameter
            ' The output slot exists before the confirmation prompt. Its name, direction and size
            ' are completed only once the user agrees.
            oParam(2) = New OleDbParameter("@Result", 0)
            Dim lst2 As New List(Of String)
            lst2.Add(KHSkin.GetResourceString("YesButton"))
            lst2.Add(KHSkin.GetResourceString("NoButton"))
            Dim iRetval As Integer

            iRetval = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, lst2, Nothing, 2)
            ' Yes is the first button in lst2, so a return of 1 means Yes. Any other result,
            ' including dismissing the box, leaves the record untouched.
            If iRetval <> 1 Then
                Exit Sub
            End If

            oParam(0) = New OleDbParameter("@mastername", "Contact Type")
            oParam(1) = New OleDbParameter("@code", gvContactType.GetFocusedRowCellValue("Code").ToString.Trim)
            oParam(2).Direction = ParameterDirection.Output
            oParam(2).Size = 10
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteMaintain"), oParam, True)
            ' An output value of 1 means the statement refused the delete. The warning is shown
            ' and the grid is left as it was.
            If CInt(oParam(2).Value.ToString) = 1 Then
                Dim lst1 As New List(Of String)
                lst1.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("Alreadyexists", {"Contact Type", Globals.ClientLabel}), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Warning, lst1, Nothing, 1)
                Exit Sub
            End If
            ' The row is removed from the view directly instead of calling LoadGrid, so the
            ' database is not queried again after a successful delete.
            Contacttableview.DeleteRow(Contacttableview.FocusedRowHandle)
            gvContactType.RefreshData()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        btn_insert_Click(sender, e)
    End Sub
    Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub
    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub
    Private Sub contacttableview_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles Contacttableview.RowDoubleClick
        Dim hitInfo As TableViewHitInfo = Nothing
        ' Only a left-button double-click edits. Other buttons return before any hit testing.
        If e.ChangedButton <> Windows.Input.MouseButton.Left Then Exit Sub
        Try
            ' TryCast yields Nothing rather than throwing when the hit info is not a table-view
            ' hit, and such clicks are ignored.
            hitInfo = TryCast(e.HitInfo, TableViewHitInfo)
        Catch
        End Try

        If hitInfo IsNot Nothing Then
            Try
                If gvContactType.VisibleRowCount = 0 Then
                    Exit Sub
                End If
                Dim sCode As String
                sCode = gvContactType.GetFocusedRowCellValue("Code").ToString.Trim
                Dim odlg As New MaintenanceEntryWindow(gvContactType.GetFocusedRowCellValue("Code"), "Contact Type", gvContactType.GetFocusedRowCellValue("Description"), "", "", "", -1, 0, Decimal.Zero, Decimal.Zero)
                odlg.Owner = Window.GetWindow(Me)
                If odlg.ShowDialog Then
                    LoadGrid()
                    SelectItem(sCode)
                End If

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub
    Private Sub MaintainContactType_KeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the dialog without saving anything.
        If e.Key = Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
    Private Sub LoadGrid()
        Try
            Dim oContact As New DataTable

            Dim parameters(1) As OleDbParameter
            parameters(0) = New OleDbParameter("@mastername", "Contacts")
            parameters(1) = New OleDbParameter("@retired", "CCL")
            ' Each call builds a new table from the MaintainLoadMaster statement and replaces the
            ' whole grid source.
            oContact = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), parameters)

            gvContactType.ItemsSource = oContact

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Walks the visible rows in display order and stops at the first non-group row whose trimmed
    ''' Code equals tax. tax itself is not trimmed, so callers pass an already trimmed value. For
    ''' example, a Code of "A1 " matches tax "A1". If nothing matches, the selection and focus stay
    ''' as they were.
    ''' </summary>
    Sub SelectItem(ByVal tax As String)
        If gvContactType.ItemsSource Is Nothing Then
            Exit Sub
        End If
        If gvContactType.VisibleRowCount = 0 Then
            Exit Sub
        End If
        Dim i As Integer = 0
        Dim found As Boolean = False
        Dim nHandle As Integer = 0
        For i = 0 To gvContactType.VisibleRowCount - 1
            nHandle = gvContactType.GetRowHandleByVisibleIndex(i)
            If Not gvContactType.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(gvContactType.GetCellValue(nHandle, "Code")).Trim = tax Then
                found = True
                Exit For
            End If
        Next
        If found = True Then
            ' Existing selections are cleared first so that only the matched row ends up selected.
            Do While gvContactType.SelectedItems.Count > 0
                'Loops while the WPF TableView’s SelectedItems array is not empty 
                gvContactType.SelectedItems.Remove(gvContactType.SelectedItems(0))
                'Removes the first element element from the SelectedItems array 
                'This will cause a deselection event
            Loop
            gvContactType.SelectItem(nHandle)
            gvContactType.View.Focus()
            ' Focusing the same handle makes the change and delete actions, which read the focused
            ' row, act on the row just selected.
            gvContactType.View.FocusedRowHandle = nHandle
        End If
    End Sub

End Class
