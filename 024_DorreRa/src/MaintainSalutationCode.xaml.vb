' Lists the Salutation entries of a master table in a grid and lets the user add, change or delete
' them. The grid is first filled when the host calls AfterLoad, which runs LoadGrid. Insert,
' change and a row double-click each open a MaintenanceEntryWindow; on acceptance they reload the
' grid and reselect a code through SelectSalutationItem. Delete asks for confirmation, runs a
' delete statement, and then removes the focused row from the view instead of reloading. The
' context menu items reuse the button handlers.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Public Class SalutationCodeWindow
    Implements IDialog


    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property


    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub


    ''' <summary>
    ''' The constructor loads no data, so the grid stays empty until the host calls this hook.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub


    ''' <summary>
    ''' Binds a fresh DataTable from the MaintainLoadMaster statement, filtered by master name. If
    ''' the query throws, the error is logged and ItemsSource keeps its previous table.
    ''' </summary>
    Private Sub LoadGrid()
        Try

            Dim dtColor As New DataTable
            Dim paramsColor As OleDbParameter() = _
                        {New OleDbParameter("@mastername", "Salutation"),
                         New OleDbParameter("@retired", "")}

            dtColor = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), paramsColor)
            ColourGrid.ItemsSource = dtColor

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' Unlike change, this passes no existing code or description to the dialog.
            Dim pDlg As New MaintenanceEntryWindow("", "Salutation", "", "", "", "", -1, 0, 0D, 0D)
            pDlg.Owner = Window.GetWindow(Me)
            If pDlg.ShowDialog() = True Then
                LoadGrid()
                ' The entered code is not known here, so the new row is found through the shared
                ' MaintenanceEntryWindow.Category_Code after the reload.
                SelectSalutationItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            ' Without visible rows there is no focused row to read a code from.
            If ColourGrid.VisibleRowCount = 0 Then Exit Sub
            ' The code is kept before the dialog opens because LoadGrid replaces the data source,
            ' and the row must be found again by its code.
            Dim sOldCode As String = ColourGrid.GetFocusedRowCellValue("Code").ToString.Trim

            Dim pDlg As New MaintenanceEntryWindow(CStr(ColourGrid.GetFocusedRowCellValue("Code")), "Salutation", ColourGrid.GetFocusedRowCellValue("Description").ToString.Trim, "", "", "", -1, 0, 0D, 0D)
            pDlg.Owner = Window.GetWindow(Me)
            If pDlg.ShowDialog() = True Then
                LoadGrid()
                SelectSalutationItem(sOldCode)

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If ColourGrid.VisibleRowCount = 0 Then Exit Sub
            Dim oCustomTexts As New List(Of String)
            oCustomTexts.Add(KHSkin.GetResourceString("YesButton"))
            oCustomTexts.Add(KHSkin.GetResourceString("NoButton"))
            ' The dialog shows the Yes and No texts, and deletion goes ahead only when it returns
            ' 1.
            If ShowMessage(Window.GetWindow(Me), GetResourceString("AboutToDelete"), GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, oCustomTexts, Nothing, 2) = 1 Then
                Dim paramsArray As OleDbParameter() =
                    {New OleDbParameter("@mastername", "Salutation"),
                     New OleDbParameter("@code", ColourGrid.GetFocusedRowCellValue("Code").ToString.Trim)}
                ' After the database delete, the row is dropped from the view directly, so the
                ' grid is not queried again.
                moKHD.ExecuteNonQuery(GetSQLStatement("MaintainDeleteMaster"), paramsArray, True)
                colortableview.DeleteRow(colortableview.FocusedRowHandle)
                ColourGrid.RefreshData()

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The menu items share the button logic, so each action behaves the same from either place.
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

    ''' <summary>
    ''' Only a left double-click edits. If the hit info is not a TableViewHitInfo, hi stays Nothing
    ''' and nothing happens.
    ''' </summary>
    Private Sub colortableview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles colortableview.RowDoubleClick
        Dim hi As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        If e.ChangedButton <> MouseButton.Left Then Return
        Try
            hi = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)


        Catch
        End Try

        If hi IsNot Nothing Then
            Try
                If ColourGrid.VisibleRowCount = 0 Then Exit Sub
                ' The code for reselection is read from the focused row, while the dialog below
                ' gets the code and description of the row that was hit.
                Dim sOldCode As String = ColourGrid.GetFocusedRowCellValue("Code").ToString.Trim

                Dim pDlg As New MaintenanceEntryWindow(CStr(ColourGrid.GetCellValue(hi.RowHandle, "Code")), "Salutation", CStr(ColourGrid.GetCellValue(hi.RowHandle, "Description")), "", "", "", -1, 0, 0D, 0D)
                pDlg.Owner = Window.GetWindow(Me)
                If pDlg.ShowDialog() = True Then
                    LoadGrid()
                    SelectSalutationItem(sOldCode)

                End If
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Scans rows by visible index, skipping group rows, and compares each trimmed Code cell with
    ''' Code exactly. The argument itself is not trimmed. For example, a cell "MR " matches "MR" at
    ''' visible index 0. If there is no match, the selection and focus stay unchanged.
    ''' </summary>
    Public Sub SelectSalutationItem(ByVal Code As String)
        If ColourGrid.ItemsSource Is Nothing Then Exit Sub
        If ColourGrid.VisibleRowCount = 0 Then Exit Sub
        Dim iCount As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0

        For iCount = 0 To ColourGrid.VisibleRowCount - 1
            nHandle = ColourGrid.GetRowHandleByVisibleIndex(iCount)
            Dim sCode As String = Convert.ToString(ColourGrid.GetCellValue(nHandle, "Code")).Trim
            If Not ColourGrid.IsGroupRowHandle(nHandle) AndAlso sCode = Code Then
                bFound = True
                Exit For
            End If
        Next
        If bFound = False Then Exit Sub
        ' Existing selections are removed one at a time, so only the found row ends up selected.
        While ColourGrid.SelectedItems.Count > 0
            ColourGrid.SelectedItems.Remove(ColourGrid.SelectedItems(0))
        End While
        ColourGrid.SelectItem(nHandle)


        'Set focus
        ColourGrid.View.Focus()
        ' The focused row is also set because the change and delete handlers act on the focused
        ' row, not on the selection.
        ColourGrid.View.FocusedRowHandle = nHandle
    End Sub

    ''' <summary>
    ''' Escape closes the window with no further checks.
    ''' </summary>
    Private Sub MaintainSalutationCode_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
