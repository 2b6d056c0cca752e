' Lists the "National" master records in a DevExpress grid and lets the user add, change or delete
' them. The grid is first filled in AfterLoad, which the IDialog host calls; LoadGrid runs the
' "MaintainLoadMaster" statement for the "National" master name. Insert, change and a row
' double-click each open a MaintenanceEntryWindow. When that dialog returns True, the grid is
' reloaded and SelectnationalItem refocuses the affected code. The context menu items forward to
' the button handlers, and Escape closes the window.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports KHSkins
Public Class MaintainNationalitiesWindow
    Implements IDialog

#Region "Dialog Support"
    Private _Cancelled As Boolean

    ''' <summary>
    ''' Only stores the flag for the IDialog host; nothing in this class sets it.
    ''' </summary>
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal Value As Boolean)
            _Cancelled = Value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The constructor loads no data, so the grid stays empty until the host calls this.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub
#End Region

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    Private Sub LoadGrid()
        Try
            Dim dtField As New DataTable
            ' OleDb binds parameters by position, so this order must match the placeholders in the
            ' "MaintainLoadMaster" statement.
            Dim oparams() As OleDb.OleDbParameter = _
            {New OleDb.OleDbParameter("@mastername", "National"), _
              New OleDb.OleDbParameter("@retired", "")}
            dtField = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oparams)
            ' The new DataTable replaces the whole ItemsSource, which clears any selection. If the
            ' query fails, the error is logged and the grid keeps its old contents.
            nationalGrid.ItemsSource = dtField
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_insert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles btn_insert.Click
        Try
            ' An empty code and the -1 / 0 arguments open the entry window for a new record. The
            ' new code is then read from the shared MaintenanceEntryWindow.Category_Code, not from
            ' the dialog instance.
            Dim dlg As New MaintenanceEntryWindow("", "National", "", "", "", "", -1, False, 0, 0) With {.Owner = Window.GetWindow(Me)}
            If dlg.ShowDialog Then
                LoadGrid()
                SelectnationalItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_change_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles btn_change.Click
        Try
            If nationalGrid.VisibleRowCount = 0 Then Exit Sub
            ' The code is captured before the dialog opens, because LoadGrid rebinds the grid and
            ' loses the focused row. A null Code cell makes ToString throw, and that error is
            ' logged.
            Dim sCode As String = nationalGrid.GetFocusedRowCellValue("Code").ToString.Trim
            Dim dlg As New MaintenanceEntryWindow(nationalGrid.GetFocusedRowCellValue("Code"), "National", nationalGrid.GetFocusedRowCellValue("Description"), "", "", "", -1, False, 0, 0) With {.Owner = Window.GetWindow(Me)}
            If dlg.ShowDialog Then
                LoadGrid()
                SelectnationalItem(sCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_delete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) _
    Handles btn_delete.Click
        Try

            If nationalGrid.VisibleRowCount = 0 Then Exit Sub
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkin.GetResourceString("NoButton"))
            ' Yes is listed first and No second; the delete runs only when ShowMessage returns 1.
            If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, buttons, Nothing, 2) = 1 Then
                Dim param() As OleDb.OleDbParameter = _
                    {New OleDb.OleDbParameter("@mastername", "National"), _
                    New OleDb.OleDbParameter("@code", nationalGrid.GetFocusedRowCellValue("Code").ToString.Trim)}
                ' The database row is removed first. The focused row is then deleted from the view
                ' itself, so the grid is not requeried after a delete.
                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), param, True)
                nationaltableview.DeleteRow(nationaltableview.FocusedRowHandle)
                nationalGrid.RefreshData()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub gvAddMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        ' The button handlers ignore sender and e, so the menu item reuses the same logic with its
        ' own arguments.
        Call btn_insert_Click(sender, e)
    End Sub
    Private Sub gvChangeMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        Call btn_change_Click(sender, e)
    End Sub
    Private Sub gvDeleteMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        Call btn_delete_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Acts only on left-button double-clicks whose hit info is a TableViewHitInfo. The dialog is
    ''' filled from the row under the pointer, and the code to reselect is taken from the focused
    ''' row.
    ''' </summary>
    Private Sub nationaltableview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles nationaltableview.RowDoubleClick
        Dim hi As TableViewHitInfo = Nothing
        If e.ChangedButton = Input.MouseButton.Left Then
            Try
                hi = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch
            End Try
            If (Not hi Is Nothing) Then
                Try
                    If nationalGrid.VisibleRowCount = 0 Then Exit Sub
                    Dim sCode As String = nationalGrid.GetFocusedRowCellValue("Code").ToString.Trim
                    Dim dlg As New MaintenanceEntryWindow(nationalGrid.GetCellValue(hi.RowHandle, "Code"), "National", nationalGrid.GetCellValue(hi.RowHandle, "Description"), "", "", "", -1, False, 0, 0) With {.Owner = Window.GetWindow(Me)}
                    If dlg.ShowDialog Then
                        LoadGrid()
                        SelectnationalItem(sCode)
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks the visible rows in display order and skips group rows. It compares each trimmed Code
    ''' cell with the argument exactly, and the argument is not trimmed. For example, a cell holding
    ''' "GB " matches "GB", but a cell holding "gb" does not. If no row matches, the selection and
    ''' focus are left unchanged.
    ''' </summary>
    Public Sub SelectnationalItem(ByVal Code As String)
        If nationalGrid.ItemsSource Is Nothing Then Exit Sub
        If nationalGrid.VisibleRowCount = 0 Then Exit Sub
        Dim I As Integer = 0
        Dim Found As Boolean = False
        Dim nHandle As Integer = 0
        For I = 0 To nationalGrid.VisibleRowCount - 1
            nHandle = nationalGrid.GetRowHandleByVisibleIndex(I)
            If Not nationalGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(nationalGrid.GetCellValue(nHandle, "Code")).Trim = Code Then
                Found = True
                Exit For
            End If
        Next
        If Found Then
            ' The first selected item is removed repeatedly until the collection is empty, so only
            ' the matched row ends up selected.
            Do While nationalGrid.SelectedItems.Count > 0
                nationalGrid.SelectedItems.Remove(nationalGrid.SelectedItems(0))
            Loop
            nationalGrid.SelectItem(nHandle)
            ' The view is focused before FocusedRowHandle is set, which moves keyboard focus to
            ' the grid on the matched row.
            nationalGrid.View.Focus()
            nationalGrid.View.FocusedRowHandle = nHandle
        End If
    End Sub
    Private Sub MaintainNationalities_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Escape closes the window, and Window_Closing then runs KillMyTimers.
        If e.Key = System.Windows.Input.Key.Escape Then Me.Close()
    End Sub
End Class
