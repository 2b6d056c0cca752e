' Shows the UDFCategory master records in a DevExpress grid and lets the user add, change or
' delete them. AfterLoad fills the grid through LoadGrid, which runs the MaintainLoadMaster
' statement. Insert, change and a left row double-click each open MaintenanceEntryWindow modally.
' When that window is accepted, the grid is reloaded and SelectLoactionItem refocuses the affected
' row by its trimmed ID. Delete asks for confirmation, runs MaintainDeleteMaster, then removes the
' focused row from the view without reloading.
Option Explicit On

Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports KHCommonControls
Imports KHSkins
Imports KHSkins.KHSkin
Imports System.Data.OleDb

Public Class MaintainAddUDFCategoryWindow
    Inherits System.Windows.Window
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' AfterLoad is the only IDialog member here with a body, and the grid stays empty until it
    ''' runs.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btn_insert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_insert.Click
        Try
            ' Empty strings and -1 open the entry window for a new record, so the code to reselect
            ' has to be read back from FrmEdit.Category_Code afterwards.
            Dim FrmEdit As New MaintenanceEntryWindow("", "UDFCategory", "", "", "", "", -1, 0, 0, 0)
            FrmEdit.Owner = Window.GetWindow(Me)
            ' ShowDialog returns a nullable Boolean, and a False or Nothing result skips the
            ' reload, leaving the grid untouched.
            If FrmEdit.ShowDialog Then
                LoadGrid()
                Me.SelectLoactionItem(FrmEdit.Category_Code)
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub btn_change_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_change.Click
        Try
            Dim SelectedCode As String
            Dim FrmEdit As MaintenanceEntryWindow
            ' With no visible rows there is no focused row, so GetFocusedRowCellValue would yield
            ' Nothing and the ToString call would throw.
            If gvCategory.VisibleRowCount = 0 Then Return
            ' The code is captured before the dialog opens because LoadGrid replaces ItemsSource,
            ' which loses the current focus.
            SelectedCode = gvCategory.GetFocusedRowCellValue("ID").ToString.Trim
            FrmEdit = New MaintenanceEntryWindow(gvCategory.GetFocusedRowCellValue("ID"), "UDFCategory", "", gvCategory.GetFocusedRowCellValue("UDFCategory"), "", gvCategory.GetFocusedRowCellValue("Full"), -1, 0, 0, 0)
            FrmEdit.Owner = Window.GetWindow(Me)


            If FrmEdit.ShowDialog Then
                LoadGrid()
                Me.SelectLoactionItem(SelectedCode)
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_delete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_delete.Click
        Try

            Dim oParamArray() As OleDbParameter
            If gvCategory.VisibleRowCount = 0 Then Return

            Dim btnText As New System.Collections.Generic.List(Of String)
            btnText.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            btnText.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

            ' Only a result of 1 proceeds to the delete; btnText lists the Yes text first.
            If ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, btnText, Nothing, 2) = 1 Then
                ' OleDb parameters bind by position, so this order must match the placeholders in
                ' the SQL statement.
                ReDim oParamArray(1)
                oParamArray(0) = New OleDbParameter("@mastername", "UDFCategory")
                oParamArray(1) = New OleDbParameter("@code", gvCategory.GetFocusedRowCellValue("ID").ToString.Trim)
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), oParamArray, True)
                ' The row is removed locally instead of reloading. If ExecuteNonQuery throws, the
                ' Catch skips this step, so the view keeps the row.
                Me.Categorytableview.DeleteRow(Categorytableview.FocusedRowHandle)
                Me.gvCategory.RefreshData()
            End If

        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvAddMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        ' The menu items reuse the button handlers, so both paths share the same guards and reload
        ' behaviour.
        Me.btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        Me.btn_change_Click(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        Me.btn_delete_Click(sender, e)
    End Sub

    Private Sub maritaltableview_RowDoubleClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles Categorytableview.RowDoubleClick
        Dim oRowHandle As TableViewHitInfo = Nothing


        ' Only a left-button double-click edits. TryCast gives Nothing instead of throwing when
        ' the hit info is not table-view hit info.
        If e.ChangedButton = MouseButton.Left Then
            Try
                oRowHandle = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch ex As System.Exception
            End Try

            If Not oRowHandle Is Nothing Then
                Dim SelectedCode As String

                Dim FrmEdit As MaintenanceEntryWindow

                Try
                    If gvCategory.VisibleRowCount = 0 Then Return
                    SelectedCode = gvCategory.GetFocusedRowCellValue("ID").ToString.Trim
                    FrmEdit = New MaintenanceEntryWindow(gvCategory.GetFocusedRowCellValue("ID"), "UDFCategory", "", gvCategory.GetFocusedRowCellValue("UDFCategory"), "", gvCategory.GetFocusedRowCellValue("Full"), -1, 0, 0, 0)
                    FrmEdit.Owner = Window.GetWindow(Me)
                    If FrmEdit.ShowDialog Then
                        LoadGrid()
                        Me.SelectLoactionItem(SelectedCode)
                    End If
                Catch ex As System.Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub

    Private Sub MaintainAddUDFCategory_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Closing here raises Closing, which runs Window_Closing.
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Close()
        End If

    End Sub


    Private Sub LoadGrid()
        Try

            Dim oParamArray() As OleDbParameter
            ReDim oParamArray(1)
            oParamArray(0) = New OleDbParameter("@mastername", "UDFCategory")
            ' The retired filter is sent as an empty string.
            oParamArray(1) = New OleDbParameter("@retired", "")

            Dim dstCategories As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParamArray)
            ' A new DataTable replaces the previous source on every call, which drops the existing
            ' selection and focus.
            gvCategory.ItemsSource = dstCategories
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans visible rows in order, skipping group rows, and stops at the first row whose trimmed
    ''' ID equals Code. For IDs "A " and "B" with Code "B", the match is at visible index 1. If
    ''' nothing matches, the selection is left unchanged.
    ''' </summary>
    Public Sub SelectLoactionItem(ByVal Code As String)
        Dim rH As Integer
        Dim bFound As Boolean
        Dim nHandle As Integer


        ' With no source or no visible rows there is nothing to scan, and VisibleRowCount - 1
        ' would give an empty loop anyway.
        If gvCategory.ItemsSource Is Nothing Then Exit Sub
        If gvCategory.VisibleRowCount = 0 Then Exit Sub

        rH = 0
        bFound = False
        For rH = 0 To gvCategory.VisibleRowCount - 1

            nHandle = gvCategory.GetRowHandleByVisibleIndex(rH)
            If Not gvCategory.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(gvCategory.GetCellValue(nHandle, "ID")).Trim = Code Then
                bFound = True
                Exit For
            End If

        Next

        If bFound = True Then
            ' Existing selections are cleared one by one so that only the target row ends up
            ' selected.
            While gvCategory.SelectedItems.Count > 0
                gvCategory.SelectedItems.Remove(gvCategory.SelectedItems(0))
            End While
            gvCategory.SelectItem(nHandle)
            ' The view takes keyboard focus before FocusedRowHandle is set, so the highlighted row
            ' is also the one arrow keys move from.
            gvCategory.View.Focus()
            gvCategory.View.FocusedRowHandle = nHandle
        End If


    End Sub

End Class
