' Lists the HandlerChargeGroup master records in a grid and lets the user add, change and delete
' them. LoadGrid fills the grid from the "MaintainLoadMaster" statement and replaces the data
' source each time it runs. Add and change open MaintenanceEntryWindow as a modal child. When that
' window returns True, the grid is reloaded and SelectnationalItem re-selects the affected code.
' Delete asks Yes/No, runs "MaintainDeleteMaster" and removes the focused row from the view
' without reloading. Menu items reuse the button handlers, a double-click edits the clicked row,
' and Escape closes the window.
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins
Imports KHCommonControls
Imports DevExpress.Xpf.Grid

Public Class MaintainChargeGroupsWindow
     Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    ''' <summary>
    ''' The constructor loads no data, so the grid stays empty until this IDialog callback runs
    ''' LoadGrid.
    ''' </summary>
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
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Closing by any route, including Escape, passes through here, so timer cleanup runs on
        ' every close.
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    ''' <summary>
    ''' Each call binds a new DataTable, which drops the current selection and focus, so callers
    ''' re-select a row afterwards. On an exception the error is logged and the previous ItemsSource
    ''' stays bound.
    ''' </summary>
    Private Sub LoadGrid()
        Try
            Dim oTable As New DataTable

            ' OleDb binds parameters by position, so the array order must match the placeholders
            ' in the statement.
            Dim oParams(1) As OleDb.OleDbParameter
            oParams(0) = New OleDb.OleDbParameter("@mastername", "HandlerChargeGroup")
            oParams(1) = New OleDb.OleDbParameter("@retired", "")
            oTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), oParams)
            nationalGrid.ItemsSource = oTable

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            Dim dlg As New MaintenanceEntryWindow("", "HandlerChargeGroup", "", "", "", "", -1, 0, 0, 0)
            dlg.Owner = Window.GetWindow(Me)
            Dim bResult As Boolean? = dlg.ShowDialog
            ' A nullable Boolean compared with True counts as True only for a True result, so
            ' False or Nothing skips the reload.
            If bResult = True Then
                LoadGrid()
                ' The new code is known only to the entry window, so it is read from its shared
                ' Category_Code member.
                SelectnationalItem(MaintenanceEntryWindow.Category_Code)
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            ' Without this guard, GetFocusedRowCellValue would run against an empty grid.
            If nationalGrid.VisibleRowCount = 0 Then Exit Sub

            ' The code is captured before the dialog opens, because LoadGrid rebinds the grid and
            ' loses the focused row.
            Dim sCategoryCode As String = (nationalGrid.GetFocusedRowCellValue("Code")).ToString.Trim
            Dim dlg As New MaintenanceEntryWindow(CStr(nationalGrid.GetFocusedRowCellValue("Code")), "HandlerChargeGroup", CStr(nationalGrid.GetFocusedRowCellValue("Name")), "", CStr(nationalGrid.GetFocusedRowCellValue("DefaultRate")), "", -1, 0, 0, 0)
            dlg.Owner = Window.GetWindow(Me)
            Dim bResult As Boolean? = dlg.ShowDialog

            If bResult = True Then
                LoadGrid()
                SelectnationalItem(sCategoryCode)
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If nationalGrid.VisibleRowCount = 0 Then Exit Sub
            Dim sButtons As New List(Of String)
            sButtons.Add(KHSkin.GetResourceString("YesButton"))
            sButtons.Add(KHSkin.GetResourceString("NoButton"))

            Dim iResult As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("AboutToDelete"), GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, sButtons, Nothing, 2)

            If iResult = 1 Then  'Yes Button
                Dim params(1) As OleDb.OleDbParameter
                params(0) = New OleDb.OleDbParameter("@mastername", "HandlerChargeGroup")
                params(1) = New OleDb.OleDbParameter("@code", (nationalGrid.GetFocusedRowCellValue("Code")).ToString.Trim)
                ' If this statement throws, the handler stops here, so the row stays in the grid
                ' and the error is only logged.
                moKHD.ExecuteNonQuery(GetSQLStatement("MaintainDeleteMaster"), params, True)
                ' The row is removed from the view instead of calling LoadGrid, which keeps the
                ' database round trip to the single delete.
                nationaltableview.DeleteRow(nationaltableview.FocusedRowHandle)
                nationalGrid.RefreshData()
            End If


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

    Private Sub nationaltableview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles nationaltableview.RowDoubleClick
        Dim hi As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing

        ' Only a left-button double-click opens the editor.
        If e.ChangedButton <> Input.MouseButton.Left Then Exit Sub
        Try
            hi = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
        Catch
        End Try
        If hi Is Nothing Then Exit Sub

        Try
            If nationalGrid.VisibleRowCount = 0 Then Exit Sub

            Dim sCategoryCode As String = (nationalGrid.GetFocusedRowCellValue("Code")).ToString.Trim
            ' Field values come from the clicked row through hi.RowHandle, not from the focused
            ' row.
            Dim dlg As New MaintenanceEntryWindow(CStr(nationalGrid.GetCellValue(hi.RowHandle, "Code")), "HandlerChargeGroup", CStr(nationalGrid.GetCellValue(hi.RowHandle, "Name")), "", CStr(nationalGrid.GetCellValue(hi.RowHandle, "DefaultRate")), "", -1, 0, 0, 0)
            dlg.Owner = Window.GetWindow(Me)
            Dim bResult As Boolean? = dlg.ShowDialog

            If bResult = True Then
                LoadGrid()
                SelectnationalItem(sCategoryCode)
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Scans visible rows in order, skips group rows, and compares each trimmed Code with the
    ''' argument exactly. For example, a stored "AB " matches "AB", but the argument itself is not
    ''' trimmed. If no row matches, the selection and focus are left unchanged.
    ''' </summary>
    Public Sub SelectnationalItem(ByVal Code As String)
        If nationalGrid.ItemsSource Is Nothing Then Exit Sub

        If nationalGrid.VisibleRowCount = 0 Then Exit Sub

        Dim x As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0

        For x = 0 To nationalGrid.VisibleRowCount - 1
            nHandle = nationalGrid.GetRowHandleByVisibleIndex(x)
            If Not nationalGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(nationalGrid.GetCellValue(nHandle, "Code")).Trim = Code Then
                bFound = True
                Exit For
            End If
        Next x

        If bFound = True Then
            ' Items are removed from index 0 until the collection is empty, which avoids changing
            ' the collection while enumerating it.
            Do While nationalGrid.SelectedItems.Count > 0
                nationalGrid.SelectedItems.Remove(nationalGrid.SelectedItems(0))
            Loop
            nationalGrid.SelectItem(nHandle)
            nationalGrid.View.Focus()

            nationalGrid.View.FocusedRowHandle = nHandle

        End If
    End Sub

    ''' <summary>
    ''' The same handler is wired to both Me.KeyDown and MyBase.KeyDown, so Escape closes the window
    ''' through either event.
    ''' </summary>
    Private Sub MaintainChargeGroups_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
