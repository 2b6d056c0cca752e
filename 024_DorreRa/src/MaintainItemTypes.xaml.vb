' Lists the item-type master records in a grid and lets the user add, edit or delete them.
' LoadGrid fills the grid from a parameterised master query when the dialog host calls AfterLoad.
' Add, change and double-click open ItemTypeDialog modally; when it is not cancelled, the grid is
' reloaded and the row whose code the dialog reports is reselected. Delete asks for confirmation,
' runs a delete statement for the focused code, then removes the row from the view without
' reloading. Context-menu items go through the same handlers as the buttons.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports KHSkins
Public Class MaintainItemTypesWindow
    Implements IDialog
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal Value As Boolean)
            _Cancelled = Value
        End Set
    End Property
    ''' <summary>
    ''' This and the other empty IDialog members below have no body, so the host's calls to them do
    ''' nothing; KillMyTimers is also called from Closing with True.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' The grid is filled here rather than in the constructor, so it stays empty until the dialog
    ''' host calls AfterLoad.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Please use this section to start your code.
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btn_insert_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_insert.Click
        Try
            ' An empty code is passed here, while the change and double-click paths pass the
            ' focused TYPECODE.
            Dim oDialog As New ItemTypeDialog("")
            oDialog.Owner = Window.GetWindow(Me)
            oDialog.ShowDialog()
            Dim Cancelled As Boolean = oDialog.Cancelled
            ' ChangedCode is read after the modal dialog returns, because LoadGrid replaces the
            ' ItemsSource and the previous selection is lost.
            Dim sKey As String = oDialog.ChangedCode
            If Not (Cancelled) Then
                LoadGrid()
                SelectItemTypeItem(sKey)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_change_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_change.Click
        Try
            ' With no visible rows there is no focused row to read a TYPECODE from.
            If ItemTypeGrid.VisibleRowCount = 0 Then
                Exit Sub
            End If
            Dim sTypeKey As String = ItemTypeGrid.GetFocusedRowCellValue("TYPECODE").ToString.Trim
            ' The dialog receives the untrimmed cell value. The trimmed sTypeKey above is replaced
            ' by ChangedCode before it is ever used.
            Dim oDialog As New ItemTypeDialog(CStr(ItemTypeGrid.GetFocusedRowCellValue("TYPECODE")))
            oDialog.Owner = Window.GetWindow(Me)
            oDialog.ShowDialog()
            Dim Cancelled As Boolean = oDialog.Cancelled
            sTypeKey = oDialog.ChangedCode
            If Not (Cancelled) Then
                LoadGrid()
                SelectItemTypeItem(sTypeKey)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_delete_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_delete.Click
        Try
            If ItemTypeGrid.VisibleRowCount = 0 Then
                Exit Sub
            End If
            Dim slButtons As New List(Of String) From {KHSkin.GetResourceString("YesButton"), KHSkin.GetResourceString("NoButton")}
            Dim iRet As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, slButtons, Nothing, 2)
            ' Any return other than 1 from the Yes/No prompt ends the handler before anything is
            ' deleted.
            If iRet <> 1 Then Exit Sub
            Dim sParams(1) As System.Data.OleDb.OleDbParameter
            ' "Item Types" is the same master name LoadGrid sends, so both statements work on the
            ' same set of records.
            sParams(0) = New System.Data.OleDb.OleDbParameter("@mastername", "Item Types")
            sParams(1) = New System.Data.OleDb.OleDbParameter("@code", ItemTypeGrid.GetFocusedRowCellValue("TYPECODE").ToString.Trim)
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), sParams, True)
            ' The database delete runs first, so a failing statement throws into the Catch before
            ' the row leaves the view. The grid is not reloaded; only the local row is removed.
            colortableview.DeleteRow(colortableview.FocusedRowHandle)
            ItemTypeGrid.RefreshData()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvAddMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        ' The handlers do not use sender or e, so the menu items call them directly.
        Call btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        Call btn_change_Click(sender, e)
    End Sub

    Private Sub gvDeleteMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        Call btn_delete_Click(sender, e)
    End Sub

    Private Sub colortableview_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles colortableview.RowDoubleClick
        Dim hi As TableViewHitInfo = Nothing
        If (e.ChangedButton = System.Windows.Input.MouseButton.Left) Then
            Try
                ' A hit that is not a TableViewHitInfo leaves hi as Nothing, and the double-click
                ' is ignored.
                hi = TryCast(e.HitInfo, TableViewHitInfo)
            Catch
                'hi remains null
            End Try
            If hi IsNot Nothing Then
                Try
                    If ItemTypeGrid.VisibleRowCount = 0 Then
                        Exit Sub
                    End If
                    ' The focused row is edited, not the row named by the hit info.
                    Dim sTypeKey As String = ItemTypeGrid.GetFocusedRowCellValue("TYPECODE").ToString.Trim
                    Dim oDialog As New ItemTypeDialog(sTypeKey)
                    oDialog.Owner = Window.GetWindow(Me)
                    oDialog.ShowDialog()
                    Dim Cancelled As Boolean = oDialog.Cancelled
                    sTypeKey = oDialog.ChangedCode
                    If Not (Cancelled) Then
                        LoadGrid()
                        SelectItemTypeItem(sTypeKey)
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub

    Private Sub MaintainItemTypes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub LoadGrid()
        Try
            Dim dt As DataTable = New DataTable
            Dim sParams(1) As System.Data.OleDb.OleDbParameter
            sParams(0) = New System.Data.OleDb.OleDbParameter("@mastername", "Item Types")
            sParams(1) = New System.Data.OleDb.OleDbParameter("@retired", "")
            dt = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), sParams)
            ' Assigning a new DataTable discards the current selection and focus, which is why
            ' callers follow this with SelectItemTypeItem.
            ItemTypeGrid.ItemsSource = dt
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans visible rows in order and stops at the first non-group row whose trimmed TYPECODE
    ''' equals Code exactly; Code itself is not trimmed. For example, with visible codes "A " and
    ''' "B", a Code of "B" matches at visible index 1. With no match, the selection and focus are
    ''' left unchanged.
    ''' </summary>
    Public Sub SelectItemTypeItem(ByVal Code As String)
        If ItemTypeGrid.ItemsSource Is Nothing Then Exit Sub
        If ItemTypeGrid.VisibleRowCount = 0 Then Exit Sub
        Dim intCount As Integer = 0
        Dim bMatch As Boolean = False
        Dim nHandle As Integer = 0
        Dim iRows As Integer = ItemTypeGrid.VisibleRowCount - 1
        For intCount = 0 To iRows
            nHandle = ItemTypeGrid.GetRowHandleByVisibleIndex(intCount)
            If Not ItemTypeGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(ItemTypeGrid.GetCellValue(nHandle, "TYPECODE")).Trim = Code Then
                bMatch = True
                Exit For
            End If
        Next
        If bMatch = False Then Exit Sub
        ' Existing selections are removed one at a time, so only the matched row ends up selected.
        Do While ItemTypeGrid.SelectedItems.Count > 0
            ItemTypeGrid.SelectedItems.Remove(ItemTypeGrid.SelectedItems.Item(0))
        Loop
        ' nHandle still holds the handle of the row at which the search loop exited.
        ItemTypeGrid.SelectItem(nHandle)
        ' The view is focused before FocusedRowHandle is set, so the focused row is the one just
        ' matched.
        ItemTypeGrid.View.Focus()
        ItemTypeGrid.View.FocusedRowHandle = nHandle

    End Sub

End Class
