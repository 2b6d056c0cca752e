' Lists the records of the "Category Type" master table in a DevExpress grid and lets the user
' add, edit or delete them. AfterLoad fills the grid through LoadGrid. Insert, change and row
' double-click open MaintenanceEntryWindow modally; when it returns True, the grid is reloaded and
' the affected code is reselected through SelectCategoryItem. Delete asks for confirmation, runs a
' parameterized delete, then removes the focused row from the view instead of reloading.
' Context-menu items reuse the button handlers, and every handler logs and swallows its
' exceptions.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports KHSkins.KHSkin
Imports DevExpress.Xpf.Grid
Public Class CategoryTypeDialog
    Implements IDialog
    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    ''' <summary>
    ''' The grid stays empty until this IDialog hook runs, since the constructor only initializes
    ''' the designer components.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' KillMyTimers is empty in this class, so closing does nothing extra here.
        KillMyTimers(True)

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
#Region "code for buttons and menuitems"
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' A new entry starts with an empty code and description. The created code is read
            ' afterwards from the shared MaintenanceEntryWindow.Category_Code, because this dialog
            ' cannot know it beforehand.
            Dim ocat As New MaintenanceEntryWindow("", "Category Type", "", "", "", "", -1, 0, 0, 0) With {.Owner = Window.GetWindow(Me)}
            If ocat.ShowDialog = True Then
                LoadGrid()
                SelectCategoryItem(MaintenanceEntryWindow.Category_Code)
            End If


        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            ' Without visible rows there is no focused row to read, so GetFocusedRowCellValue
            ' would fail.
            If categoryGrid.VisibleRowCount = 0 Then Exit Sub
            ' The code is captured before the dialog opens because LoadGrid replaces ItemsSource,
            ' which can move the focus.
            Dim SelectedCategoryType As String = categoryGrid.GetFocusedRowCellValue("CategoryType").ToString.Trim
            Dim ocat As MaintenanceEntryWindow = New MaintenanceEntryWindow(categoryGrid.GetFocusedRowCellValue("CategoryType"), "Category Type", categoryGrid.GetFocusedRowCellValue("Description"), "", "", "", -1, 0, 0, 0) With {.Owner = Window.GetWindow(Me)}
            If ocat.ShowDialog = True Then
                LoadGrid()
                SelectCategoryItem(SelectedCategoryType)
            End If

        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If categoryGrid.VisibleRowCount = 0 Then Exit Sub
            Dim buttons As List(Of String) = New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            buttons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            ' The delete runs only when ShowMessage returns 1, meaning the first button (Yes) was
            ' chosen.
            If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, buttons, Nothing, 2) = 1 Then
                Dim oParams(1) As OleDbParameter
                oParams(0) = New System.Data.OleDb.OleDbParameter("@mastername", "Category Type")
                oParams(1) = New System.Data.OleDb.OleDbParameter("@code", categoryGrid.GetFocusedRowCellValue("CategoryType").ToString.Trim)
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), oParams, True)
                ' After the database delete succeeds, the row is dropped locally rather than by
                ' calling LoadGrid, so the current sort and scroll position stay as they are.
                Categorytableview.DeleteRow(Categorytableview.FocusedRowHandle)
                categoryGrid.RefreshData()
            End If
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        ' The context-menu entries call the button handlers directly, so both paths behave
        ' identically.
        btn_insert_Click(sender, e)
    End Sub
    Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub
    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub
    Private Sub Categorytableview_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles Categorytableview.RowDoubleClick
        Dim oTableViewInfo As TableViewHitInfo = Nothing
        ' Only a left-button double-click opens the editor.
        If e.ChangedButton = Input.MouseButton.Left Then
            'Get the row
            Try
                ' TryCast yields Nothing instead of throwing when the hit info is not table-view
                ' hit info. That Nothing is caught by the check below.
                oTableViewInfo = TryCast(e.HitInfo, TableViewHitInfo)
            Catch
            End Try
            If oTableViewInfo Is Nothing Then
                Exit Sub
            End If
            Try
                If categoryGrid.VisibleRowCount = 0 Then Exit Sub
                Dim SelectedCategoryType As String = categoryGrid.GetFocusedRowCellValue("CategoryType").ToString.Trim
                ' The editor is filled from the row under the mouse, using its row handle, rather
                ' than from the focused row.
                Dim ocat As MaintenanceEntryWindow = New MaintenanceEntryWindow(categoryGrid.GetCellValue(oTableViewInfo.RowHandle, "CategoryType"), "Category Type", categoryGrid.GetCellValue(oTableViewInfo.RowHandle, "Description"), "", "", "", -1, 0, 0, 0) With {.Owner = Window.GetWindow(Me)}
                If ocat.ShowDialog = True Then
                    LoadGrid()
                    SelectCategoryItem(SelectedCategoryType)
                End If

            Catch ex As Exception
                DorreRa.Application.LogHandledError(ex)
            End Try
        End If
    End Sub
    Private Sub MaintainCategoryType_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the window from anywhere inside it, because both Me.KeyDown and
        ' MyBase.KeyDown are handled.
        If e.Key = Key.Escape Then Me.Close()
    End Sub
#End Region
#Region "code for grid"
    Private Sub LoadGrid()
        Try
            Dim oParams(1) As OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@mastername", "Category Type")
            oParams(1) = New System.Data.OleDb.OleDbParameter("@retired", "")
            categoryGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), oParams)
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Scans the visible rows in order and stops at the first one whose trimmed CategoryType equals
    ''' the argument exactly, so the match is case-sensitive. For example, with rows "A " and "B", a
    ''' call with "B" matches at visible index 1. The method does nothing when there is no data or
    ''' no match.
    ''' </summary>
    Public Sub SelectCategoryItem(ByVal CategoryType As String)
        If categoryGrid.ItemsSource Is Nothing Then Exit Sub
        If categoryGrid.VisibleRowCount = 0 Then
            Exit Sub
        End If
        'Find the category type in the grid and select it
        Dim nRow As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0
        ' Each visible index is turned into a row handle before GetCellValue.
        For nRow = 0 To categoryGrid.VisibleRowCount - 1
            nHandle = categoryGrid.GetRowHandleByVisibleIndex(nRow)
            ' Group rows are skipped because they carry no CategoryType cell. Convert.ToString
            ' keeps a null cell from throwing before Trim.
            If Not categoryGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(categoryGrid.GetCellValue(nHandle, "CategoryType")).Trim = CategoryType Then
                bFound = True
                Exit For
            End If
        Next
        If bFound = True Then
            ' The existing selection is cleared item by item, so only the found row ends up
            ' selected.
            Do While categoryGrid.SelectedItems.Count > 0
                categoryGrid.SelectedItems.Remove(categoryGrid.SelectedItems(0))
            Loop
            categoryGrid.SelectItem(nHandle)
            ' The view gets focus before FocusedRowHandle is set. This lets keyboard input and
            ' later GetFocusedRowCellValue calls in the change and delete handlers act on the
            ' reselected row.
            categoryGrid.View.Focus()
            categoryGrid.View.FocusedRowHandle = nHandle
        End If
    End Sub

#End Region

End Class
