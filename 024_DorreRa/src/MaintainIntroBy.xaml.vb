' A maintenance dialog for the "IntroBy" master list, driven by its host through the IDialog
' interface. When the host calls AfterLoad, LoadGrid fills DepartmentGrid from the
' "MaintainLoadMaster" statement with @retired set to N. Retiredcheck reloads it with Y and shows
' the third column. Insert, change and row double-click open MaintenanceEntryWindow modally; on a
' True result they reload the grid and reselect the affected code through SelectDepartmentItem.
' Delete confirms first, runs "MaintainDeleteMaster" and drops the focused row locally; the
' context-menu items forward to the button handlers.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid

Public Class DepartmentMaintenanceWindow
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The grid is filled only when the host raises AfterLoad, not in the constructor, so the
    ''' window starts empty until then.
    ''' </summary>
    Private Sub Wizard_AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Closing routes through KillMyTimers, which has no body here, so nothing is released on
    ''' close.
    ''' </summary>
    Private Sub Window_Closing(sender As System.Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub LoadGrid()
        Try

            Dim odt As New DataTable
            Dim oParams() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@mastername", "IntroBy"), New OleDbParameter("@retired", "N")}
            ' The returned table replaces the empty one created above, which is never used.
            odt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParams)
            DepartmentGrid.ItemsSource = odt
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shares LoadGrid's query but passes Y. Column index 2 is made visible here, and LoadGrid
    ''' never hides it again.
    ''' </summary>
    Public Sub Retiredcheck()
        Try
            Dim odt As New DataTable

            Dim oParams() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@mastername", "IntroBy"), New OleDbParameter("@retired", "Y")}
            odt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParams)
            DepartmentGrid.ItemsSource = odt
            DepartmentGrid.Columns(2).Visible = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub btn_insert_Click(sender As System.Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            Dim retVal As Nullable(Of Boolean)
            ' An empty code with -1 and zero values opens the entry window for a new item. After
            ' success, the new code is read back from the window's Shared Category_Code.
            Dim dlg As New MaintenanceEntryWindow("", "IntroBy", "", "", "", "", -1, 0, 0D, 0D) With {
                .Owner = Window.GetWindow(Me)
            }

            retVal = dlg.ShowDialog()
            ' ShowDialog returns a Nullable(Of Boolean); a Nothing result counts as False here, so
            ' the grid is reloaded only on an explicit True.
            If retVal Then
                LoadGrid()
                SelectDepartmentItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_change_Click_1(sender As System.Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            ' With no visible rows the focused cell value would be Nothing and ToString would
            ' throw, so the handler exits first.
            If DepartmentGrid.VisibleRowCount = 0 Then
                Exit Sub
            End If

            Dim sCode As String
            ' The code is captured before the dialog, because LoadGrid replaces the items source
            ' and can move focus.
            sCode = DepartmentGrid.GetFocusedRowCellValue("Code").ToString.Trim

            Dim retVal As Nullable(Of Boolean)
            Dim dlg As New MaintenanceEntryWindow(DepartmentGrid.GetFocusedRowCellValue("Code").ToString.Trim, "IntroBy", DepartmentGrid.GetFocusedRowCellValue("Description").ToString.Trim, "", "", "", -1, 0, 0D, 0D) With {
            .Owner = Window.GetWindow(Me)
            }

            retVal = dlg.ShowDialog()
            If retVal Then
                LoadGrid()
                SelectDepartmentItem(sCode)

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_delete_Click(sender As System.Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If DepartmentGrid.VisibleRowCount = 0 Then
                Exit Sub
            End If
            Dim answer As Integer
            Dim oCommands As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
            Dim sMessage As String = ResCode.GetResourceString("AboutToDelete")
            Dim sHeading As String = ResCode.GetResourceString("AboutToDeleteHeader")
            answer = Globals.ShowMessage(Window.GetWindow(Me),
                                      sMessage, sHeading, MessageDialog.IconType.Question, oCommands, Nothing, 2)
            ' Only an answer of 1 runs the delete; any other answer leaves the data untouched.
            If answer = 1 Then
                Dim oParams() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@mastername", "IntroBy"), New OleDbParameter("@code", DepartmentGrid.GetFocusedRowCellValue("Code").ToString.Trim)}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), oParams, True)
                ' The row is removed from the view instead of reloading, so no second query runs
                ' and the other rows keep their place.
                departmentgridview.DeleteRow(departmentgridview.FocusedRowHandle)
                DepartmentGrid.RefreshData()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvAddMenu_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click_1(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub

    Private Sub departmentgridview_RowDoubleClick(sender As System.Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles departmentgridview.RowDoubleClick
        Dim BarRowHit As TableViewHitInfo = Nothing

        If e.ChangedButton = MouseButton.Left Then
            ' Make sure the mouse was over a data row using the hit test.
            Try
                ' TryCast yields Nothing when the hit info is not a TableViewHitInfo, and that
                ' skips the dialog.
                BarRowHit = TryCast(e.HitInfo, TableViewHitInfo)

            Catch etest As Exception

            End Try
            If Not BarRowHit Is Nothing Then
                Try
                    Dim sCode As String

                    ' The dialog is filled from the clicked row's handle, while the code used for
                    ' reselection comes from the focused row.
                    sCode = DepartmentGrid.GetFocusedRowCellValue("Code").ToString.Trim
                    Dim retVal As Nullable(Of Boolean)

                    Dim dlg As New MaintenanceEntryWindow(DepartmentGrid.GetCellValue(BarRowHit.RowHandle, "Code").ToString().Trim(), "IntroBy", DepartmentGrid.GetCellValue(BarRowHit.RowHandle, "Description").ToString().Trim(), "", "", "", -1, 0, 0D, 0D) With {
                    .Owner = Window.GetWindow(Me)
                    }

                    retVal = dlg.ShowDialog()
                    If retVal Then
                        LoadGrid()
                        SelectDepartmentItem(sCode)
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks visible indices in order, skipping group rows, and compares each trimmed Code with the
    ''' argument exactly and case-sensitively, so a stored "AB " matches "AB". The first match wins.
    ''' If nothing matches, the current selection and focus are left as they are.
    ''' </summary>
    Public Sub SelectDepartmentItem(Code As String)
        If DepartmentGrid.ItemsSource Is Nothing Then Exit Sub
        If DepartmentGrid.VisibleRowCount = 0 Then Exit Sub
        Dim nEntry As Integer = 0
        Dim bentryfound As Boolean = False
        Dim nHandle As Integer = 0
        For nEntry = 0 To DepartmentGrid.VisibleRowCount - 1
            nHandle = DepartmentGrid.GetRowHandleByVisibleIndex(nEntry)
            If Not DepartmentGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(DepartmentGrid.GetCellValue(nHandle, "Code")).Trim = Code Then
                bentryfound = True
                Exit For
            End If
        Next
        If bentryfound Then
            ' Selected items are removed one at a time until the list is empty, so only the
            ' matched row stays selected.
            While DepartmentGrid.SelectedItems.Count > 0
                DepartmentGrid.SelectedItems.Remove(DepartmentGrid.SelectedItems(0))
            End While
            DepartmentGrid.SelectItem(nHandle)
            DepartmentGrid.View.Focus()
            DepartmentGrid.View.FocusedRowHandle = nHandle
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the window from either key source, so the dialog can be dismissed without the
    ''' mouse.
    ''' </summary>
    Private Sub MaintainDepartments_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub

End Class
