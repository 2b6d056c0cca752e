' Shows the marital status master list in a DevExpress grid and lets the user add, edit, or delete
' its entries. LoadGrid runs a stored SQL statement for the "Maritals" master, filtered by the
' retired check box, and binds the resulting DataTable to the grid. Add and edit open a
' MaintenanceEntryWindow as a modal dialog. If the dialog returns True, the grid is reloaded and
' the affected code is reselected through SelectMaritalItem. Delete asks for confirmation, runs
' the delete statement, and then removes the focused row from the grid without requerying. The
' context menu items and a left double-click go through the same code as the buttons.
Imports System.Data
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports KHNetInfo
Imports KHSkins
Imports DevExpress.Xpf.Grid
Imports KHNetInfo.Serialize

Public Class MaintainMaritalStatusWindow
    Implements IDialog


#Region "Interface"

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel


    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The first grid load happens here, when the dialog host calls AfterLoad, and not in the
    ''' constructor.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub
#End Region


    Public Sub New()

        ' This call is required by the MaintainMaritalStatus.xaml  
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' KillMyTimers has an empty body in this class, so closing the window releases nothing
        ' here.
        KillMyTimers(True)
    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub LoadGrid()

        Try
            Dim DT As New DataTable
            DT = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), _
                                                       New OleDbParameter("@mastername", "Maritals"), _
                                                       New OleDbParameter("@retired", If(chk_retired.IsChecked, "Y", "N")))
            MaritalGrid.ItemsSource = DT
            ' The Retired column is shown only while retired rows are included, because only then
            ' can it hold anything but the default.
            If chk_retired.IsChecked = True Then
                MaritalGrid.Columns.Item("Retired").Visible = True
            Else
                MaritalGrid.Columns.Item("Retired").Visible = False
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_insert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_insert.Click
        Dim RetVal As Boolean?

        Try
            ' A new record starts with an empty code and description. After the dialog closes, the
            ' code to select is read from the shared MaintenanceEntryWindow.Category_Code. A
            ' Nothing dialog result fails the "= True" test, so the grid is not reloaded.
            RetVal = (New MaintenanceEntryWindow("", "Maritals", "", "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}).ShowDialog()
            If RetVal = True Then
                LoadGrid()
                SelectMaritalItem(MaintenanceEntryWindow.Category_Code)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_change_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_change.Click
        Dim RetVal As Boolean?
        Try
            If MaritalGrid.VisibleRowCount = 0 Then Return
            ' The code is captured and trimmed before the dialog opens, because LoadGrid replaces
            ' the data source and the focused row with it.
            Dim sCodeReturn As String = MaritalGrid.GetFocusedRowCellValue("Code").ToString.Trim()
            RetVal = (New MaintenanceEntryWindow(CType(MaritalGrid.GetFocusedRowCellValue("Code"), String),
                                           "Maritals",
                                           CType(MaritalGrid.GetFocusedRowCellValue("Description"), String),
                                           "",
                                           CType(MaritalGrid.GetFocusedRowCellValue("Retired"), String),
                                           "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}).ShowDialog()

            If RetVal = True Then
                LoadGrid()
                SelectMaritalItem(sCodeReturn)
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_delete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_delete.Click
        Dim style As System.Windows.Window
        Dim parameters As List(Of String) = New List(Of String)
        Dim msgText As String
        Dim msgHeader As String

        Try
            If MaritalGrid.VisibleRowCount = 0 Then Return
            parameters.Add(KHSkin.GetResourceString("YesButton"))
            parameters.Add(KHSkin.GetResourceString("NoButton"))

            msgText = ResCode.GetResourceString("AboutToDelete")
            msgHeader = ResCode.GetResourceString("AboutToDeleteHeader")

            style = Window.GetWindow(Me)
            ' The Yes and No captions are passed in that order. Only a return value of 1 goes on
            ' to delete; any other value leaves the record untouched.
            If Globals.ShowMessage(style, msgText, msgHeader, MessageDialog.IconType.Question, parameters, Nothing, 2) = 1 Then
                Dim params2 As OleDbParameter() = {New OleDbParameter("@mastername", "Maritals"),
                                       New OleDbParameter("@code", MaritalGrid.GetFocusedRowCellValue("Code").ToString().Trim())}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MaintainDeleteMaster"), params2, True)
                ' The row is removed locally rather than through LoadGrid, so the current filter
                ' and grid state stay as they are after a successful delete.
                maritaltableview.DeleteRow(maritaltableview.FocusedRowHandle)
                MaritalGrid.RefreshData()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub gvAddMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvAddMenu.ItemClick
        ' The menu items forward to the button handlers. Those handlers never read sender or e, so
        ' passing the menu's ItemClickEventArgs is harmless.
        btn_insert_Click(sender, e)
    End Sub

    Private Sub gvChangeMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub


    Private Sub gvDeleteMenu_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        btn_delete_Click(sender, e)
    End Sub

    Private Sub maritaltableview_RowDoubleClick(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles maritaltableview.RowDoubleClick
        Dim info As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        Dim RetVal As Boolean?

        ' This repeats btn_change_Click, but only for a left-button double-click whose hit info is
        ' a TableViewHitInfo. Other buttons and hit types are ignored.
        If e.ChangedButton = MouseButton.Left Then
            Try
                info = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch
            End Try
            If Not (info Is Nothing) Then

                Try

                    If MaritalGrid.VisibleRowCount = 0 Then Return
                    Dim sCodeReturn As String = MaritalGrid.GetFocusedRowCellValue("Code").ToString.Trim()
                    RetVal = (New MaintenanceEntryWindow(CType(MaritalGrid.GetFocusedRowCellValue("Code"), String),
                                                   "Maritals",
                                                   CType(MaritalGrid.GetFocusedRowCellValue("Description"), String),
                                                   "",
                                                   CType(MaritalGrid.GetFocusedRowCellValue("Retired"), String),
                                                   "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}).ShowDialog()
                    If RetVal = True Then
                        LoadGrid()
                        SelectMaritalItem(sCodeReturn)
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The search walks the rows by visible index, skips group rows, and compares each trimmed Code
    ''' cell to the argument exactly. For example, a stored "M  " matches the argument "M". The
    ''' argument itself is not trimmed, and nothing changes if no row matches.
    ''' </summary>
    Public Sub SelectMaritalItem(Code As String)
        Dim pos As Integer = 0
        Dim Found As Boolean = False
        Dim nHandle As Integer = 0

        If MaritalGrid.ItemsSource Is Nothing Then Return
        If MaritalGrid.VisibleRowCount = 0 Then Exit Sub

        'look for the code 
        For pos = 0 To MaritalGrid.VisibleRowCount - 1
            nHandle = MaritalGrid.GetRowHandleByVisibleIndex(pos)
            If Not MaritalGrid.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(MaritalGrid.GetCellValue(nHandle, "Code")).Trim = Code Then
                Found = True
                Exit For
            End If
        Next pos

        If Found Then
            ' Index 0 is removed until the collection is empty, so the found row ends up as the
            ' only selected item.
            Do While MaritalGrid.SelectedItems.Count > 0
                MaritalGrid.SelectedItems.Remove(MaritalGrid.SelectedItems(0))
            Loop
            ' Focus is set on the view before FocusedRowHandle, so the highlighted row is also the
            ' one that later edits and deletes act on.
            MaritalGrid.SelectItem(nHandle)
            MaritalGrid.View.Focus()
            MaritalGrid.View.FocusedRowHandle = nHandle
        End If
    End Sub

    Private Sub MaintainMaritalStatus_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the window directly. The Closing handler still runs, so it goes through
        ' the same path as any other close.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Both Checked and Unchecked reload the grid, so the query filter and the Retired column
    ''' always follow the box's state.
    ''' </summary>
    Private Sub chk_retired_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chk_retired.Checked
        LoadGrid()
    End Sub

    Private Sub chk_retired_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chk_retired.Unchecked
        LoadGrid()
    End Sub
End Class
