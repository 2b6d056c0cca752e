' Shows the outlay code master records in a grid and lets the user add, change and delete them.
' AfterLoad fills the grid through LoadGrid, which asks moKHD for the master entries named "Outlay
' Code". Insert, change and a row double-click open a MaintenanceEntryWindow owned by this window.
' When that window returns True, the grid is reloaded and SelectLoactionItem focuses the affected
' code again. Delete asks for confirmation, runs a delete statement, then removes the focused row
' locally without reloading, while the context menu items reuse the button handlers.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf
Imports obdanor
Imports KHDocManager
Imports KHSkinDefs
Imports KHSkins
Imports KHTranLibrary
Imports DialogStyles

Public Class MaintainOutlayCodesDialog
    Implements IDialog

#Region " Public Properties "
    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

#Region " Handle Cancel Accepted "
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
#End Region
    ''' <summary>
    ''' The grid is filled only here, not in the constructor, so it stays empty until the caller
    ''' runs AfterLoad through IDialog.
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

#Region "Timers"
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Closing the window, including through Escape, passes through here to KillMyTimers.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

#End Region

#Region "User Functions"
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub

#End Region

#Region "Button Click Events"
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' A new entry starts with an empty code and description. The code to select afterwards
            ' is read from the shared MaintenanceEntryWindow.Category_Code once the entry window
            ' has closed.
            Dim oDialog As New MaintenanceEntryWindow("", "Outlay Code", "", "", "", "", -1, 0, 0D, 0D)
            oDialog.Owner = Window.GetWindow(Me)
            If oDialog.ShowDialog Then
                LoadGrid()
                SelectLoactionItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            ' With no visible rows there is no focused record to edit, so the handler does
            ' nothing.
            If gvOutlaycode.VisibleRowCount = 0 Then
                Exit Sub
            End If
            ' The trimmed code is kept before the dialog opens because LoadGrid replaces the data
            ' source, and the record must be found again by its value.
            Dim sCode As String = gvOutlaycode.GetFocusedRowCellValue("Code").ToString.Trim
            Dim oDialog As New MaintenanceEntryWindow(gvOutlaycode.GetFocusedRowCellValue("Code"), "Outlay Code", gvOutlaycode.GetFocusedRowCellValue("Description"), "", "", "", -1, 0, 0D, 0D)
            oDialog.Owner = Window.GetWindow(Me)
            If oDialog.ShowDialog Then
                LoadGrid()
                SelectLoactionItem(sCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If gvOutlaycode.VisibleRowCount = 0 Then
                Exit Sub
            End If
            Dim mButtons As New List(Of String)
            mButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            mButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            ' The record is deleted only when ShowMessage returns 1; any other result leaves the
            ' record and the grid unchanged.
            If ShowMessage(Window.GetWindow(Me), GetResourceString("AboutToDelete"), GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, mButtons, Nothing, 2) = 1 Then
                Dim params(1) As OleDbParameter

                ' OleDb binds parameters by position rather than by name, so this order must match
                ' the placeholders in the MaintainDeleteMaster statement.
                params(0) = New OleDbParameter("@mastername", "Outlay Code")
                params(1) = New OleDbParameter("@code", gvOutlaycode.GetFocusedRowCellValue("Code").ToString.Trim)

                moKHD.ExecuteNonQuery(GetSQLStatement("MaintainDeleteMaster"), params, True)

                ' The row is removed from the view instead of calling LoadGrid. The removed row is
                ' the focused one, whose code was just sent to the delete.
                maritaltableview.DeleteRow(maritaltableview.FocusedRowHandle)
                gvOutlaycode.RefreshData()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Menu Item Clicks"
    ''' <summary>
    ''' The menu handlers pass their own sender and arguments on, which works because the button
    ''' handlers use neither.
    ''' </summary>
    Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub

#End Region

#Region "Grid Double Click"
    Private Sub maritaltableview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles maritaltableview.RowDoubleClick
        Dim hInfo As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        ' Only a left-button double-click whose hit info is a TableViewHitInfo opens the editor.
        If e.ChangedButton = MouseButton.Left Then
            Try
                hInfo = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch ex As Exception
            End Try
            If hInfo IsNot Nothing Then
                Try
                    If gvOutlaycode.VisibleRowCount = 0 Then
                        Exit Sub
                    End If
                    ' The code used for reselection comes from the focused row, while the editor
                    ' is filled from the row under the pointer through hInfo.RowHandle.
                    Dim sCode As String = gvOutlaycode.GetFocusedRowCellValue("Code").ToString.Trim
                    Dim oDialog As New MaintenanceEntryWindow(gvOutlaycode.GetCellValue(hInfo.RowHandle, "Code"), "Outlay Code", gvOutlaycode.GetCellValue(hInfo.RowHandle, "Description"), "", "", "", -1, 0, 0D, 0D)
                    oDialog.Owner = Window.GetWindow(Me)
                    If oDialog.ShowDialog Then
                        LoadGrid()
                        SelectLoactionItem(sCode)
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub
#End Region

#Region "KeyDown Events"
    ''' <summary>
    ''' Escape closes the window from either handled event, which then raises Closing.
    ''' </summary>
    Private Sub MaintainLocation_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
#End Region

    Private Sub LoadGrid()
        Try
            Dim dt As New DataTable
            Dim params(1) As OleDbParameter

            params(0) = New OleDbParameter("@mastername", "Outlay Code")
            ' This positional parameter passes an empty string for the retired filter of
            ' MaintainLoadMaster.
            params(1) = New OleDbParameter("@retired", "")

            dt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), params)
            ' Assigning a new table drops the current selection, which is why callers run
            ' SelectLoactionItem after reloading.
            gvOutlaycode.ItemsSource = dt
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The method walks rows by visible index, skips group rows and compares trimmed codes exactly,
    ''' so a cell "A1 " matches "A1" but not "a1". If no row matches, the selection and focus stay
    ''' as they were.
    ''' </summary>
    Public Sub SelectLoactionItem(Code As String)
        If gvOutlaycode.ItemsSource Is Nothing Then Exit Sub
        If gvOutlaycode.VisibleRowCount = 0 Then
            Exit Sub
        End If
        Dim xx As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0
        For xx = 0 To gvOutlaycode.VisibleRowCount - 1
            nHandle = gvOutlaycode.GetRowHandleByVisibleIndex(xx)
            If Not gvOutlaycode.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(gvOutlaycode.GetCellValue(nHandle, "Code")).Trim = Code Then
                bFound = True
                Exit For
            End If
        Next

        If bFound Then
            ' Selected items are removed one at a time from the front until none remain, so only
            ' the matched row ends up selected.
            While Me.gvOutlaycode.SelectedItems.Count > 0
                Me.gvOutlaycode.SelectedItems.Remove(Me.gvOutlaycode.SelectedItems(0))
            End While
            gvOutlaycode.SelectItem(nHandle)
            gvOutlaycode.View.Focus()
            gvOutlaycode.View.FocusedRowHandle = nHandle
        End If
    End Sub


End Class
