' Shows the "Interest" master codes in a DevExpress grid and lets the user add, change or delete
' them. LoadGrid fetches the rows with a named SQL statement, filtered by the retired checkbox,
' and binds the resulting DataTable to the grid. Insert, change and row double-click open a
' MaintenanceEntryWindow; when it returns True, the grid is reloaded and SelectItem re-focuses the
' affected code. Delete asks for confirmation and runs a statement whose output parameter can
' block the row's removal. Context-menu items forward to the button handlers.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input

Partial Public Class InterestCodeWindow
    Inherits System.Windows.Window

    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

        ' The grid is first filled through this IDialog hook rather than in the constructor.
        LoadGrid()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' KillMyTimers has an empty body here, so closing does nothing beyond this call.
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btn_insert_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_insert.Click
        Try
            Dim boE As Boolean?

            ' The insert dialog opens with an empty code and description for the "Interest"
            ' master. ShowDialog returns Boolean?, so a Nothing result fails the "= True" test
            ' just as False does.
            boE = New MaintenanceEntryWindow("", "Interest", "", "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}.ShowDialog()

            If boE = True Then
                LoadGrid()
                ' The new code is read through the MaintenanceEntryWindow class, not the instance,
                ' so it holds whatever the last saved entry set.
                SelectItem(MaintenanceEntryWindow.Category_Code)
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


    End Sub

    Private Sub btn_change_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_change.Click
        Try

            ' With no visible rows there is no focused row, and
            ' GetFocusedRowCellValue(...).ToString would throw.
            If gvInterestCode.VisibleRowCount = 0 Then Exit Sub


            ' The trimmed code is captured before the dialog because LoadGrid replaces the
            ' ItemsSource, which loses the focused row. SelectItem later matches trimmed cell
            ' values against it.
            Dim boSelected As String = gvInterestCode.GetFocusedRowCellValue("Code").ToString.Trim
            Dim boE As Boolean?

            boE = New MaintenanceEntryWindow(CStr(gvInterestCode.GetFocusedRowCellValue("Code")), "Interest", CStr(gvInterestCode.GetFocusedRowCellValue("Description")), "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}.ShowDialog()

            If boE = True Then
                LoadGrid()
                SelectItem(boSelected)
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_delete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_delete.Click
        Try


            If gvInterestCode.VisibleRowCount = 0 Then Exit Sub


            ' This output parameter is created with value 0 and put in the array first. Its
            ' Direction and Size are set afterwards on the same object, before execution.
            Dim boolean_found As New OleDbParameter("@Result", 0)

            Dim boList As New List(Of String)
            boList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            boList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

            ' Only a return of 1 goes on with the delete; Yes is the first entry of boList.
            If Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, boList, Nothing, 2) = 1 Then

                Dim sqlParam() As OleDbParameter = {New OleDbParameter("@mastername", "Interest"), New OleDbParameter("@code", gvInterestCode.GetFocusedRowCellValue("Code").ToString.Trim), boolean_found}
                boolean_found.Direction = ParameterDirection.Output
                boolean_found.Size = 10
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteMaintain"), sqlParam, True)

                ' A result of 1 shows a warning and leaves the row in place. The value goes
                ' through ToString before CInt, so a non-numeric value throws and is logged by the
                ' Catch.
                If CInt(boolean_found.Value.ToString) = 1 Then
                    Dim boList2 As New List(Of String)
                    boList2.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                    Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("Alreadyexists", "Interest", Globals.ClientLabel), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Warning, boList2, Nothing, 1)
                    Exit Sub
                End If

                ' The row is removed from the view's bound data rather than by reloading from the
                ' database. RefreshData then redraws the grid.
                InterestTableview.DeleteRow(InterestTableview.FocusedRowHandle)
                gvInterestCode.RefreshData()
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The three menu handlers reuse the button logic, so menu and button actions behave the same.
    ''' </summary>
    Private Sub gvAddMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub

    ''' <summary>
    ''' This mirrors btn_change_Click but runs only on a left-button double-click whose hit info is
    ''' a TableViewHitInfo.
    ''' </summary>
    Private Sub contacttableview_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles InterestTableview.RowDoubleClick
        Dim info As TableViewHitInfo = Nothing
        If e.ChangedButton = MouseButton.Left Then
            Try
                ' TryCast yields Nothing for any other hit-info type instead of throwing, which
                ' makes the If below skip the edit.
                info = TryCast(e.HitInfo, TableViewHitInfo)
            Catch
            End Try
            If info IsNot Nothing Then
                Try


                    If gvInterestCode.VisibleRowCount = 0 Then Exit Sub

                    Dim boSelected As String = gvInterestCode.GetFocusedRowCellValue("Code").ToString.Trim
                    Dim boE As Boolean?

                    boE = New MaintenanceEntryWindow(CStr(gvInterestCode.GetFocusedRowCellValue("Code")), "Interest", CStr(gvInterestCode.GetFocusedRowCellValue("Description")), "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}.ShowDialog()

                    If boE = True Then
                        LoadGrid()
                        SelectItem(boSelected)
                    End If


                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub

    Private Sub MaintainContactType_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Closing here goes through Window_Closing like any other close.
        If e.Key = Key.Escape Then Me.Close()

    End Sub

    Private Sub chk_retired_Click(sender As Object, e As Windows.RoutedEventArgs) Handles chk_retired.Click
        LoadGrid()
    End Sub


    ''' <summary>
    ''' On failure the error is logged and the grid keeps its previous ItemsSource.
    ''' </summary>
    Private Sub LoadGrid()

        Try

            Dim resultDt As New DataTable
            Dim sqlParam() As OleDbParameter = {
                                                    New OleDbParameter("@mastername", "Interest"),
                                                    New OleDbParameter("@retired", If(chk_retired.IsChecked, "Y", "N"))}

            resultDt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), sqlParam)
            gvInterestCode.ItemsSource = resultDt

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the rows in visible order, skipping group rows, and compares each trimmed Code with
    ''' tax. For example, a stored "AB  " matches tax "AB". If nothing matches, the selection and
    ''' focus are left unchanged.
    ''' </summary>
    Public Sub SelectItem(ByVal tax As String)


        If gvInterestCode.ItemsSource Is Nothing Then Exit Sub

        If gvInterestCode.VisibleRowCount = 0 Then Exit Sub

        Dim Row As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0

        ' Exit For leaves nHandle on the matching row's handle; bFound guards against using it
        ' after a full pass, when it holds the last row's handle.
        For Row = 0 To gvInterestCode.VisibleRowCount - 1
            nHandle = gvInterestCode.GetRowHandleByVisibleIndex(Row)
            If Not gvInterestCode.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(gvInterestCode.GetCellValue(nHandle, "Code")).Trim = tax Then
                bFound = True
                Exit For
            End If
        Next

        If bFound = True Then
            ' Existing selections are removed one at a time from the front until the collection is
            ' empty, so only the matched row ends up selected.
            While gvInterestCode.SelectedItems.Count > 0
                gvInterestCode.SelectedItems.Remove(gvInterestCode.SelectedItems(0))
            End While

            gvInterestCode.SelectItem(nHandle)
            ' The view is focused first and then given the focused row handle, so keyboard focus
            ' lands on the matched row.
            gvInterestCode.View.Focus()

            gvInterestCode.View.FocusedRowHandle = nHandle

        End If
    End Sub


End Class
