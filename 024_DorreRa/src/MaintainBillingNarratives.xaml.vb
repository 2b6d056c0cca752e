' Shows the billing master entries from the database in a grid and lets the user add, change,
' retire-filter or delete them. LoadGrid runs when the dialog host calls AfterLoad and again
' whenever the retired checkbox changes, querying with master name "Billing" and a Y/N retired
' flag. Insert, change and double-click each open MaintenanceEntryWindow; when it is accepted they
' reload the grid and then use SelectBillItem to reselect the affected row by its trimmed Search
' code. Delete asks for confirmation, runs the delete statement and removes the focused row from
' the grid locally without reloading. The context-menu items reuse the button handlers.
Imports System.ComponentModel
Imports System.Windows
Imports KHSkins
Imports System.Data.OleDb
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars

Public Class MaintainBillingNarrativesWindow
    Implements IDialog
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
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

    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        'This is just in case this window has objects that keep firing events
        'We can overload this function to kill any of those timers in the window

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'use this function to save state information to be used next time user opens this form
    End Sub

    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' An empty code and bill number -1 open the entry window for a new record. Afterwards
            ' the new code is read from MaintenanceEntryWindow.Category_Code so the new row can be
            ' reselected.
            Dim oDlg As New MaintenanceEntryWindow("", "Billing", "", "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}
            If oDlg.ShowDialog Then
                LoadGrid()
                Me.SelectBillItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            If billGrid.VisibleRowCount = 0 Then Exit Sub
            ' The trimmed code is captured before the dialog opens because LoadGrid replaces the
            ' data source. It is used afterwards to find the edited row again.
            Dim str As String = billGrid.GetFocusedRowCellValue("Search").ToString.Trim
            Dim oDlg As New MaintenanceEntryWindow(CStr(billGrid.GetFocusedRowCellValue("Search")), "Billing", CStr(billGrid.GetFocusedRowCellValue("Description")), "", CStr(billGrid.GetFocusedRowCellValue("Retired")), "", CInt(billGrid.GetFocusedRowCellValue("BillNumber")), 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}
            If oDlg.ShowDialog Then
                LoadGrid()
                Me.SelectBillItem(str)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If Me.billGrid.VisibleRowCount = 0 Then Exit Sub

            Dim sl As New List(Of String)
            sl.Add(KHSkin.GetResourceString("YesButton"))
            sl.Add(KHSkin.GetResourceString("NoButton"))

            ' The delete proceeds only when ShowMessage returns 1. The button list holds Yes first
            ' and No second.
            If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, sl, Nothing, 2) = 1 Then
                Dim param(1) As OleDbParameter
                param(0) = New OleDbParameter("@mastername", "Billing")
                param(1) = New OleDbParameter("@code", billGrid.GetFocusedRowCellValue("Search").ToString.Trim)
                ' The record is deleted by its trimmed Search code. The grid row is then removed
                ' in place, so no second query is needed to keep the grid in step.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), param, True)

                Billtableview.DeleteRow(Billtableview.FocusedRowHandle)
                billGrid.RefreshData()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvAddMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvAddMenu.ItemClick
        btn_insert_Click(sender, e)
    End Sub
    Private Sub gvChangeMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub
    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub

    Private Sub Billtableview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles Billtableview.RowDoubleClick
        Dim info As TableViewHitInfo = Nothing
        If e.ChangedButton = Windows.Input.MouseButton.Left Then
            Try
                ' TryCast yields Nothing when the hit info is not a table-view hit, and in that
                ' case no edit dialog opens.
                info = TryCast(e.HitInfo, TableViewHitInfo)
            Catch
            End Try
            If info IsNot Nothing Then
                Try
                    If Me.billGrid.VisibleRowCount = 0 Then Exit Sub
                    Dim str As String = billGrid.GetFocusedRowCellValue("Search").ToString.Trim
                    Dim oDlg As New MaintenanceEntryWindow(CStr(Me.billGrid.GetCellValue(info.RowHandle, "Search")), "Billing", CStr(Me.billGrid.GetCellValue(info.RowHandle, "Description")), "", CStr(Me.billGrid.GetFocusedRowCellValue("Retired")), "", CInt(Me.billGrid.GetFocusedRowCellValue("BillNumber")), 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}
                    If oDlg.ShowDialog Then
                        LoadGrid()
                        Me.SelectBillItem(str)
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the window, which in turn raises Closing and calls KillMyTimers.
    ''' </summary>
    Private Sub MaintainBillingNarratives_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Checking and unchecking both reload, so the grid always matches the checkbox state.
    ''' </summary>
    Private Sub Chk_Retired_Checked(sender As Object, e As RoutedEventArgs) Handles Chk_Retired.Checked
        LoadGrid()
    End Sub

    Private Sub Chk_Retired_Unchecked(sender As Object, e As RoutedEventArgs) Handles Chk_Retired.Unchecked
        LoadGrid()
    End Sub
    Private Sub LoadGrid()
        Try
            Dim param(1) As OleDbParameter
            param(0) = New OleDbParameter("@mastername", "Billing")
            ' IsChecked is a nullable Boolean, and If treats Nothing as False. An indeterminate
            ' checkbox therefore queries with "N" and hides the Retired column.
            param(1) = New OleDbParameter("@retired", If(Chk_Retired.IsChecked, "Y", "N"))

            billGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), param)

            ' The Retired column is shown only when retired rows are included in the query.
            If Chk_Retired.IsChecked Then
                billGrid.Columns("Retired").Visible = True
            Else
                billGrid.Columns("Retired").Visible = False
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub SelectBillItem(ByVal Search As String)

        If billGrid.ItemsSource IsNot Nothing Then
            ' An empty grid, or one not yet loaded, leaves selection and focus untouched.
            If billGrid.VisibleRowCount = 0 Then Exit Sub
            Dim iTotal As Integer = 0

            Dim fs As Boolean = False
            Dim nHandle As Integer = 0
            ' Visible indexes are turned into row handles, and group rows are skipped. Each cell
            ' value is trimmed but the argument is not, and the comparison is exact. For example,
            ' "ABC" matches a cell holding "ABC  " but not "abc".
            For iTotal = 0 To billGrid.VisibleRowCount - 1
                nHandle = billGrid.GetRowHandleByVisibleIndex(iTotal)
                If Not billGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(billGrid.GetCellValue(nHandle, "Search")).Trim = Search Then
                    fs = True
                    Exit For
                End If
            Next iTotal

            If fs Then
                ' The existing selection is cleared first so only the matched row ends up
                ' selected. If nothing matched, the previous selection and focus stay as they
                ' were.
                While (Me.billGrid.SelectedItems.Count > 0)
                    Me.billGrid.SelectedItems.Remove(Me.billGrid.SelectedItems(0))
                End While
                Me.billGrid.SelectItem(nHandle)
                ' The view takes keyboard focus, and then the found row becomes the focused row.
                ' This way a later change or delete acts on that row.
                Me.billGrid.View.Focus()
                Me.billGrid.View.FocusedRowHandle = nHandle
            End If
        End If
    End Sub
End Class
