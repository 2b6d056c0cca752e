' Maintains the KYCType master list in a grid window that is opened as a dialog. Rows are loaded
' through moKHD with the shared MaintainLoadMaster statement, filtered by master name and retired
' flag. Insert, change and double-click open a MaintenanceEntryWindow. When that window is
' accepted, the grid reloads and the affected code is reselected through SelectDepartmentItem.
' Delete runs MaintainDeleteMaster and then removes the focused row locally. The selection handler
' keeps the change button and menu item disabled for rows whose Editable value is "False", and the
' double-click path checks that button.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports DevExpress.Xpf.Grid

Partial Public Class KycTypeMaintenanceWindow
    Inherits Window

    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' Called through the IDialog contract after the window is shown, so the grid is filled only
    ''' then and not in the constructor.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub
    Public Sub New()

        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Routes closing through the same KillMyTimers hook the IDialog contract exposes, passing True
    ''' for bClearPreview.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' Fills the grid with the non-retired KYCType rows. A failure is logged and leaves the grid's
    ''' current ItemsSource in place.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            Dim oDt As New DataTable
            ' OleDb binds parameters by position, so this order (master name, then retired flag)
            ' must match the placeholders in the MaintainLoadMaster statement.
            Dim oParameter(1) As System.Data.OleDb.OleDbParameter
            oParameter(0) = New System.Data.OleDb.OleDbParameter("@mastername", "KYCType")
            oParameter(1) = New System.Data.OleDb.OleDbParameter("@retired", "N")
            oDt = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParameter)
            DepartmentGrid.ItemsSource = oDt
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the grid contents with the retired KYCType rows and makes the third column visible.
    ''' A later LoadGrid call switches the data back to non-retired rows but does not hide that
    ''' column again.
    ''' </summary>
    Sub Retiredcheck()
        Try
            Dim oDt As New DataTable
            Dim oParameter(1) As System.Data.OleDb.OleDbParameter
            oParameter(0) = New System.Data.OleDb.OleDbParameter("@mastername", "KYCType")
            oParameter(1) = New System.Data.OleDb.OleDbParameter("@retired", "Y")                   'Check for retired Y record in the table
            oDt = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParameter)
            DepartmentGrid.ItemsSource = oDt

            DepartmentGrid.Columns(2).Visible = True

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty code and description tell the entry window to create a new KYCType record.
    ''' </summary>
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click

        Try
            Dim oManageKYCType As New MaintenanceEntryWindow("", "KYCType", "", "", "", "", -1, 0, 0, 0) With {.Owner = GetWindow(Me)}

            If oManageKYCType.ShowDialog Then
                LoadGrid()
                ' The new record's code is read from the shared Category_Code member of
                ' MaintenanceEntryWindow once the dialog has been accepted.
                SelectDepartmentItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_change_Click_1(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            Dim strDept As String
            ' The guard stops GetFocusedRowCellValue from being read when the grid shows no rows.
            If DepartmentGrid.VisibleRowCount = 0 Then Return
            ' The code is captured before LoadGrid replaces the data source, so the same record
            ' can be refocused afterwards.
            strDept = DepartmentGrid.GetFocusedRowCellValue("Code").ToString.Trim
            Dim oManageKYCType As New MaintenanceEntryWindow(DepartmentGrid.GetFocusedRowCellValue("Code").ToString.Trim, "KYCType", DepartmentGrid.GetFocusedRowCellValue("Description").ToString.Trim, "", "", "", -1, 0, 0, 0) With {.Owner = GetWindow(Me)}

            If oManageKYCType.ShowDialog Then
                LoadGrid()
                SelectDepartmentItem(strDept)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Dim oResult As Integer
        Dim oButtonList As List(Of String)
        Dim oParameter(1) As System.Data.OleDb.OleDbParameter
        Try
            If DepartmentGrid.VisibleRowCount = 0 Then Return
            oButtonList = New List(Of String)
            oButtonList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            oButtonList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            ' The button list puts Yes first, and the delete runs only when ShowMessage returns 1.
            oResult = ShowMessage(GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, oButtonList, Nothing, 2)
            If oResult = 1 Then
                oParameter(0) = New System.Data.OleDb.OleDbParameter("@mastername", "KYCType")
                oParameter(1) = New System.Data.OleDb.OleDbParameter("@code", DepartmentGrid.GetFocusedRowCellValue("Code").ToString.Trim)
                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), oParameter, True)
                ' The row is removed from the view directly instead of reloading from the
                ' database, which keeps the rest of the grid's state.
                departmentgridview.DeleteRow(departmentgridview.FocusedRowHandle)
                DepartmentGrid.RefreshData()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click_1(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Only a left-button double-click on a data cell opens the editor. The code and description
    ''' come from the row under the pointer (oView.RowHandle), not from the focused row.
    ''' </summary>
    Private Sub departmentgridview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles departmentgridview.RowDoubleClick
        Dim oView As TableViewHitInfo = Nothing

        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            Try
                '' Get the hit-information.
                oView = TryCast(e.HitInfo, TableViewHitInfo)
            Catch
                '' Intentionally empty.
            End Try

            If Not (oView Is Nothing) Then
                ' The change button's enabled state doubles as the editable check, so rows marked
                ' non-editable cannot be opened this way either.
                If btn_change.IsEnabled Then
                    Try
                        Dim StrDept As String
                        StrDept = DepartmentGrid.GetFocusedRowCellValue("Code").ToString.Trim
                        Dim oManageMatterType As New MaintenanceEntryWindow(DepartmentGrid.GetCellValue(oView.RowHandle, "Code").ToString.Trim, "KYCType", DepartmentGrid.GetCellValue(oView.RowHandle, "Description").ToString.Trim, "", "", "", -1, 0, 0, 0) With {.Owner = GetWindow(Me)}

                        If oManageMatterType.ShowDialog Then
                            LoadGrid()
                            SelectDepartmentItem(StrDept)
                        End If

                    Catch ex As Exception
                        Application.LogHandledError(ex)
                    End Try
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Scans the visible rows in display order, skips group rows, and compares each trimmed Code
    ''' cell with the argument, which is not trimmed here. For example, if visible index 3 holds
    ''' "ABC", its handle is selected and focused. If no row matches, the selection is left as it
    ''' was.
    ''' </summary>
    Public Sub SelectDepartmentItem(ByVal Code As String)
        Dim i As Integer = 0
        Dim blnFound As Boolean = False
        Dim nHandle As Integer = 0
        If Not DepartmentGrid.ItemsSource Is Nothing Then
            If DepartmentGrid.VisibleRowCount = 0 Then Return
            i = 0
            blnFound = False

            For i = 0 To DepartmentGrid.VisibleRowCount - 1
                nHandle = DepartmentGrid.GetRowHandleByVisibleIndex(i)
                If Not DepartmentGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(DepartmentGrid.GetCellValue(nHandle, "Code")).Trim = Code Then
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound Then

                'still nened to select the row
                While DepartmentGrid.SelectedItems.Count > 0
                    ' Existing selections are removed one at a time so that only the matched row
                    ' stays selected after SelectItem.
                    DepartmentGrid.SelectedItems.Remove(DepartmentGrid.SelectedItems.Item(0))
                End While

                DepartmentGrid.SelectItem(nHandle)
                DepartmentGrid.View.Focus()
                ' Setting the focused handle as well as the selection keeps
                ' GetFocusedRowCellValue, used by change and delete, pointing at this row.
                DepartmentGrid.View.FocusedRowHandle = nHandle

            End If
        End If
    End Sub
    ''' <summary>
    ''' Escape closes the window from anywhere in it.
    ''' </summary>
    Private Sub MaintainDepartments_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Windows.Input.Key.Escape Then Close()
    End Sub

    ''' <summary>
    ''' When the selection becomes empty, both controls keep their previous state. Otherwise the
    ''' first selected row's Editable value is compared as text, so only the exact string "False"
    ''' disables editing.
    ''' </summary>
    Private Sub DepartmentGrid_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs) Handles DepartmentGrid.SelectedItemChanged

        If DepartmentGrid.SelectedItems.Count = 0 Then
        Else
            If Convert.ToString(DepartmentGrid.GetCellValue(DepartmentGrid.GetSelectedRowHandles()(0), "Editable")) = "False" Then
                Me.btn_change.IsEnabled = False
                Me.gvChangeMenu.IsEnabled = False
            Else
                Me.btn_change.IsEnabled = True
                Me.gvChangeMenu.IsEnabled = True
            End If
        End If

    End Sub

End Class
