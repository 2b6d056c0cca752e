' Maintains the Location master records in a DevExpress grid, where the user can add, change and
' delete entries. LoadGrid fills gvLoaction from the MaintainLoadMaster statement, filtered by the
' retired checkbox. It runs when the dialog host calls AfterLoad, after a successful edit, and
' whenever the checkbox toggles. Insert and change open a modal MaintenanceEntryWindow; when it
' returns True, the grid is reloaded and SelectLoactionItem refocuses the affected row by its
' trimmed Code. Delete asks for confirmation, runs MaintainDeleteMaster, then removes the row from
' the view without reloading.
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins.KHSkin
Imports DevExpress.Xpf.Grid

Public Class MaintainLocationWindow : Inherits System.Windows.Window : Implements IDialog
#Region "IDIALOG INTERFACE ITEMS"
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' N O T H I N G   N E E D E D
    End Sub
    ''' <summary>
    ''' The constructor loads no data, so the grid stays empty until the host calls AfterLoad.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub
#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


#Region "Timer Controls - Preview Pane"
    ''' <summary>
    ''' This sub kills all timers associated with this window.
    ''' </summary>
    ''' <param name="bClearPreview">True to reset the preview panel to default state. </param>
    ''' <remarks></remarks>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        'Nothing needed here.
    End Sub
#End Region

#Region "Window Closing Events"
    ''' <summary>
    ''' This function handles the Window.Closing Event in order
    ''' to stop any timers that were started by this Window.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    ''' <summary>
    ''' Use this function to save the size of the window before it is closed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'Not Neeeded
    End Sub
#End Region

#Region "Private Methods"
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' Blank code and description open the entry window with no existing record to edit.
            Dim insertLocation As New MaintenanceEntryWindow("", "Location", "", "", "", "", -1, 0, 0, 0)
            insertLocation.Owner = GetWindow(Me)
            If insertLocation.ShowDialog() Then
                LoadGrid()
                ' The new record's code is read from the Shared member Category_Code rather than
                ' from the insertLocation instance.
                SelectLoactionItem(MaintenanceEntryWindow.Category_Code)
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try

            ' With no visible rows there is no focused row, so GetFocusedRowCellValue would return
            ' Nothing and ToString would throw.
            If gvLoaction.VisibleRowCount = 0 Then Exit Sub
            ' The code is captured before the dialog opens because LoadGrid replaces ItemsSource,
            ' after which the focus can no longer identify the edited row.
            Dim gridCode As String = gvLoaction.GetFocusedRowCellValue("Code").ToString.Trim
            ' The focused row's Code, Description, Retired and Full values are passed in so the
            ' entry window starts from the current record.
            Dim changeLocation As New MaintenanceEntryWindow(gvLoaction.GetFocusedRowCellValue("Code"), "Location", gvLoaction.GetFocusedRowCellValue("Description"), "", gvLoaction.GetFocusedRowCellValue("Retired"), gvLoaction.GetFocusedRowCellValue("Full"), -1, 0, 0, 0)
            changeLocation.Owner = GetWindow(Me)

            If changeLocation.ShowDialog() Then
                LoadGrid()
                SelectLoactionItem(gridCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If gvLoaction.VisibleRowCount = 0 Then Exit Sub
            Dim sButtons As New List(Of String)
            sButtons.Add(GetResourceString("YesButton"))
            sButtons.Add(GetResourceString("NoButton"))
            ' The buttons are added Yes then No, so a return of 1 means the user chose Yes.
            Dim iRet% = ShowMessage(GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, sButtons, Nothing, 2)
            If iRet = 1 Then
                Dim oParamelist As OleDbParameter() = {New OleDbParameter("@mastername", "Location"), New OleDbParameter("@code", gvLoaction.GetFocusedRowCellValue("Code").ToString.Trim)}
                ' The delete is keyed on the master name "Location" plus the trimmed code, the
                ' same master name that LoadGrid queries.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), oParamelist, True)
                ' The row is removed locally instead of calling LoadGrid, so the grid keeps its
                ' current rows and position; RefreshData then redraws it.
                maritaltableview.DeleteRow(maritaltableview.FocusedRowHandle)
                gvLoaction.RefreshData()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Menu items forward to the button handlers with ItemClickEventArgs as e; the handlers never
    ''' read e, so the mismatch is harmless.
    ''' </summary>
    Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        Me.btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        Me.btn_change_Click(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        Me.btn_delete_Click(sender, e)
    End Sub

    Private Sub maritaltableview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles maritaltableview.RowDoubleClick
        Dim info As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        ' Only a left-button double-click opens the editor.
        If e.ChangedButton <> MouseButton.Left Then
            Return
        End If
        Try
            ' TryCast yields Nothing when the hit is not a table-view hit, and the next line then
            ' ends the handler.
            info = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
        Catch
        End Try
        If info Is Nothing Then Exit Sub
        Try


            If gvLoaction.VisibleRowCount = 0 Then Exit Sub
            Dim gridCode As String = gvLoaction.GetFocusedRowCellValue("Code").ToString.Trim
            ' Code and Description are read from the row under the pointer through info.RowHandle.
            Dim changeLocation As New MaintenanceEntryWindow(gvLoaction.GetCellValue(info.RowHandle, "Code"), "Location", gvLoaction.GetCellValue(info.RowHandle, "Description"), "", gvLoaction.GetFocusedRowCellValue("Retired"), gvLoaction.GetFocusedRowCellValue("Full"), -1, 0, 0, 0)
            changeLocation.Owner = GetWindow(Me)

            If changeLocation.ShowDialog() Then
                LoadGrid()
                SelectLoactionItem(gridCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try
    End Sub
    ''' <summary>
    ''' This method used to escape the window.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub MaintainLocation_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub Chk_Retired_Checked(sender As Object, e As RoutedEventArgs) Handles chk_retired.Checked
        LoadGrid()
    End Sub

    Private Sub Chk_Retired_Unchecked(sender As Object, e As RoutedEventArgs) Handles chk_retired.Unchecked
        LoadGrid()
    End Sub
#End Region

#Region "Location Methods"

    Private Sub LoadGrid()
        Try
            Dim dtMaritals As New DataTable
            ' A checked box sends "Y"; unchecked or indeterminate (IsChecked is Nothing) sends
            ' "N".
            Dim oParamlist As OleDbParameter() = {New OleDbParameter("@mastername", "Location"), New OleDbParameter("@retired", If(chk_retired.IsChecked, "Y", "N"))}
            dtMaritals = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParamlist)
            gvLoaction.ItemsSource = dtMaritals

            ' The Retired column is shown only when retired records are included, since it is what
            ' distinguishes them.
            If chk_retired.IsChecked Then
                gvLoaction.Columns("Retired").Visible = True
            Else
                gvLoaction.Columns("Retired").Visible = False
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans visible rows in order and compares each trimmed Code with the argument, skipping group
    ''' rows, which carry no Code. For example, with visible codes "A " and "B" and a search for
    ''' "B", index 0 trims to "A" and fails, while index 1 matches and keeps its handle. When
    ''' nothing matches, the selection and focus are left unchanged.
    ''' </summary>
    Public Sub SelectLoactionItem(Code As String)
        If gvLoaction.ItemsSource Is Nothing OrElse gvLoaction.VisibleRowCount = 0 Then Exit Sub
        Dim index As Integer = 0
        Dim isFound As Boolean = False
        Dim nHandle As Integer = 0
        For index = 0 To gvLoaction.VisibleRowCount - 1
            nHandle = gvLoaction.GetRowHandleByVisibleIndex(index)
            If Not gvLoaction.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(gvLoaction.GetCellValue(nHandle, "Code")).Trim = Code Then
                isFound = True
                Exit For
            End If
        Next

        If isFound Then
            ' Existing selections are removed one at a time so that only the found row ends up
            ' selected.
            Do While gvLoaction.SelectedItems.Count > 0
                gvLoaction.SelectedItems.Remove(gvLoaction.SelectedItems(0))
            Loop
            gvLoaction.SelectItem(nHandle)
            ' The view is focused before FocusedRowHandle is set, making the row current for the
            ' change and delete handlers that read the focused row.
            gvLoaction.View.Focus()
            gvLoaction.View.FocusedRowHandle = nHandle
        End If
    End Sub
#End Region

End Class
