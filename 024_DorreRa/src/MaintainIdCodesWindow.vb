' Shows the "ID Code" master records in a grid and lets the user add, change or delete them
' through buttons, context menu items or a row double-click. Add and change open a modal
' MaintenanceEntryWindow, and only when it returns True is the grid reloaded from the
' "MaintainLoadMaster" statement and the affected code reselected through SelectnationalItem.
' Delete asks for confirmation, runs "MaintainDeleteMaster" and then removes the row from the view
' rather than reloading. Every handler logs its exceptions instead of letting them escape.
#Region "Imports"
Imports EvlaVel.Globals

Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports KHSkins
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Controls

#End Region

Partial Public Class MaintainIdCodesWindow
    Inherits Window
    Implements IDialog

#Region "Class Level Variables"


#End Region

#Region "IDialog Implementation"
    ''' <summary>
    ''' Auto-implemented and never assigned in this class, so it stays False unless a caller sets
    ''' it.
    ''' </summary>
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    ''' <summary>
    ''' The grid is first filled here through the IDialog contract; the constructor does not load
    ''' it.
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
    ''' <summary>
    ''' KillMyTimers has an empty body, so closing currently does nothing extra.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
#End Region
    Private Sub LoadGrid()
        Try
            ' The master name selects the ID Code records, and @retired is passed as an empty
            ' string. On failure the error is logged and the grid keeps its previous ItemsSource.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@mastername", "ID Code"), New OleDb.OleDbParameter("@retired", "")}
            IDGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' Empty code, description and category open the entry window in add mode. ShowDialog
            ' returns a nullable Boolean, and both False and Nothing skip the reload.
            Dim bol As Boolean? = New MaintenanceEntryWindow("", "ID Code", "", "", "", "", -1, 0, 0, 0) With {.Owner = Window.GetWindow(Me)}.ShowDialog
            If bol = True Then
                LoadGrid()
                ' The new code is read from the shared Category_Code member of
                ' MaintenanceEntryWindow, which is how the added record is located after the
                ' reload.
                SelectnationalItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            ' Without a visible row there is no focused row to read, so the handler leaves early.
            If IDGrid.VisibleRowCount = 0 Then Exit Sub

            ' The code is captured before the dialog opens, because LoadGrid replaces the
            ' ItemsSource and the focused row is lost.
            Dim strCode As String = IDGrid.GetFocusedRowCellValue("Code").ToString().Trim()
            Dim bol As Boolean? = New MaintenanceEntryWindow(IDGrid.GetFocusedRowCellValue("Code"), "ID Code", IDGrid.GetFocusedRowCellValue("Description"), "", IDGrid.GetFocusedRowCellValue("Category").ToString(), "", -1, 0, 0, 0) With {.Owner = Window.GetWindow(Me)}.ShowDialog
            If bol = True Then
                LoadGrid()
                SelectnationalItem(strCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If IDGrid.VisibleRowCount = 0 Then Exit Sub

            Dim list = New List(Of String)
            list.Add(KHSkin.GetResourceString("YesButton"))
            list.Add(KHSkin.GetResourceString("NoButton"))
            ' Yes is the first entry in the button list, and only a result of 1 deletes the
            ' record.
            Dim result = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, list, Nothing, 2)
            If result = 1 Then
                Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@mastername", "ID Code"), New OleDb.OleDbParameter("@code", IDGrid.GetFocusedRowCellValue("Code").ToString().Trim())}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), oParams, True)
                ' The row is removed from the view locally instead of re-querying the database.
                IDTableView.DeleteRow(IDTableView.FocusedRowHandle)
                IDGrid.RefreshData()    'Very important to refresh Data for navigational buttons to work
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvAddMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvAddMenu.ItemClick
        ' Each menu item reuses the matching button handler, so both paths behave the same.
        btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub
    Private Sub StatusCodeGridtableview_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles IDTableView.RowDoubleClick
        Dim myHitInfo As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        ' Only a left-button double-click opens the editor.
        If e.ChangedButton <> MouseButton.Left Then Return

        Try
            myHitInfo = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
        Catch
        End Try

        If myHitInfo Is Nothing Then Return
        Try
            If IDGrid.VisibleRowCount = 0 Then Exit Sub

            Dim strCode As String = IDGrid.GetFocusedRowCellValue("Code").ToString().Trim()
            ' Code and Description come from the clicked row handle, while Category and the code
            ' reselected afterward come from the focused row.
            Dim bol As Boolean? = New MaintenanceEntryWindow(IDGrid.GetCellValue(myHitInfo.RowHandle, "Code"), "ID Code", IDGrid.GetCellValue(myHitInfo.RowHandle, "Description"), "", IDGrid.GetFocusedRowCellValue("Category").ToString(), "", -1, 0, 0, 0) With {.Owner = Window.GetWindow(Me)}.ShowDialog
            If bol = True Then
                LoadGrid()
                SelectnationalItem(strCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
    Public Sub SelectnationalItem(ByVal Code As String)
        If IDGrid.ItemsSource Is Nothing Then Exit Sub

        If IDGrid.VisibleRowCount = 0 Then Exit Sub
        Dim i As Integer = 0
        Dim bMatch As Boolean = False
        Dim nHandle As Integer = 0
        ' Walks the visible indices, skips group rows and compares the trimmed Code text exactly.
        ' For example, with a group row at index 0 and "A1 " at index 1, searching "A1" stops at
        ' index 1 and keeps that row's handle.
        Do While i <= IDGrid.VisibleRowCount - 1
            nHandle = IDGrid.GetRowHandleByVisibleIndex(i)
            If Not IDGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(IDGrid.GetCellValue(nHandle, "Code")).Trim() = Code Then
                bMatch = True
                Exit Do
            End If
            i = i + 1
        Loop
        If bMatch = True Then
            ' Clears the existing selection one item at a time so that only the matched row stays
            ' selected.
            Do While IDGrid.SelectedItems.Count > 0
                IDGrid.SelectedItems.Remove(IDGrid.SelectedItems(0))
            Loop
            IDGrid.SelectItem(nHandle)
            IDGrid.View.Focus()
            ' Setting FocusedRowHandle makes the matched row the focused row, which the change and
            ' delete handlers read from.
            IDGrid.View().FocusedRowHandle = nHandle
        End If
    End Sub
    Private Sub MaintainIDCode_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Escape closes the window without setting Cancelled.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

End Class
