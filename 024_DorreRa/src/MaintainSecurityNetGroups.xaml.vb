' Shows security net groups in an editable grid, each with the handlers that belong to it, and
' saves a renamed group as soon as its cell changes. LoadGrid builds the rows from a two-table
' data set: groups come from the first table, and members come from the second table's per-group
' columns. CellValueChanged passes the edited row to SaveSNG, which refuses an empty name for a
' group applied to a matter or handler and otherwise saves and reloads. Accept and cancel set
' Cancelled before closing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input

Public Class SecurityNetGroupsWindow
    Implements IDialog
    Private _Cancelled As Boolean
    ''' <summary>
    ''' The grid stays empty until this dialog hook runs.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    ''' <summary>
    ''' Any exception, such as a missing table or column, is logged and skipped, and the grid keeps
    ''' its previous ItemsSource.
    ''' </summary>
    Private Sub LoadGrid()
        Dim TGData As New List(Of ParentData)
        Dim oDS As DataSet = Nothing

        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GETHandlersAndGroups")

            For Each dr1 As DataRow In oDS.Tables(0).Rows
                Dim tg As New ParentData With {
                    .GroupID = dr1("GroupID"),
                    .GroupName = dr1("GroupName"),
                    .InUse = dr1("InUse"),
                    .AppliedToMatter = dr1("AppliedToMatter"),
                    .AppliedToHandler = dr1("AppliedToHandler"),
                    .ID = New List(Of ChildData)
                }

                ' The second table has one column per group name, and a handler belongs to a group
                ' when that column holds exactly ***YES***. For example, group Finance gains every
                ' row whose Finance cell is ***YES***. A group whose name matches no column ends
                ' with an empty ID list.
                For Each dr2 In oDS.Tables(1).Rows
                    For Each col As DataColumn In oDS.Tables(1).Columns
                        ' DBNull cells are filtered out before the cell is used as a string.
                        If Not IsDBNull(dr2.item(col.ColumnName)) Then
                            If Not String.IsNullOrEmpty(dr2.Item(col.ColumnName)) AndAlso col.ColumnName = dr1("GroupName") Then
                                If dr2.Item(col.ColumnName) = "***YES***" Then
                                    tg.ID.Add(New ChildData With {.HandlerCode = dr2.Item("HandlerCode"), .HandlerName = dr2.Item("HandlerName"), .TeamCode = dr2.Item("TeamCode"), .TeamName = dr2.Item("TeamName")})
                                End If
                            End If
                        End If
                    Next
                Next

                TGData.Add(tg)
            Next

            grdSecurityGroups.ItemsSource = TGData
            ' The second column is opened for editing only after the source is bound, and edits in
            ' it raise CellValueChanged.
            grdSecurityGroups.Columns(1).AllowEditing = DevExpress.Utils.DefaultBoolean.True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' The menu opens only when exactly one row is selected. A null selection or any other count
    ''' closes it and marks the event handled.
    ''' </summary>
    Private Sub gSNG_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles grdSecurityGroups.ContextMenuOpening
        If grdSecurityGroups.SelectedItems Is Nothing Then
            grdSecurityGroups.ContextMenu.IsOpen = False
            e.Handled = True
        ElseIf Not grdSecurityGroups.SelectedItems.Count = 1 Then
            grdSecurityGroups.ContextMenu.IsOpen = False
            e.Handled = True
        End If
    End Sub

    Private Sub gSNGView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles grdSecurityGroupsView.CellValueChanged
        If Not e Is Nothing AndAlso Not e.Row Is Nothing Then
            ' Each cell edit saves straight away through SaveSNG, keyed by the focused row's GroupID.
            ' A refused empty name reloads the grid; otherwise it reloads only when the save succeeds.
            Dim oRow As ParentData = DirectCast(e.Row, ParentData)
            ' GroupID is read from the focused row, while the applied flags come from e.Row.
            SaveSNG(New List(Of ParentData) From {New ParentData With {.GroupID = grdSecurityGroups.GetFocusedRowCellValue("GroupID"), .GroupName = CStr(e.Value), .AppliedToMatter = oRow.AppliedToMatter, .AppliedToHandler = oRow.AppliedToHandler}})
        End If
    End Sub

    ''' <summary>
    ''' Only the first list item is used, and an empty name counts as a deletion. The matter check
    ''' runs first, so a group applied to both gets the matter message. Both refusals reload the
    ''' grid to restore the old name. An empty name on an unapplied group still goes on to the save.
    ''' </summary>
    Private Sub SaveSNG(oSNG As List(Of ParentData))
        If String.IsNullOrEmpty(oSNG(0).GroupName) Then
            If oSNG(0).AppliedToMatter = gsYes Then
                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotDeleteSNGMatter"), ResCode.GetResourceString("CannotDeleteSNGHeader"), MessageDialog.IconType.Exclamation, asButtons, Nothing, 1)
                LoadGrid()
                Exit Sub
            ElseIf oSNG(0).AppliedToHandler = gsYes Then
                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotDeleteSNGHandler"), ResCode.GetResourceString("CannotDeleteSNGHeader"), MessageDialog.IconType.Exclamation, asButtons, Nothing, 1)
                LoadGrid()
                Exit Sub
            End If
        End If

        ' When the save returns False the grid is not reloaded, so the edited value stays on
        ' screen.
        If SecurityNetGroupItem.SaveSecurityNetGroup(oSNG(0).GroupID, oSNG(0).GroupName) Then
            LoadGrid()
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the window directly, so Cancelled keeps whatever value it already had.
    ''' </summary>
    Private Sub MaintainSecurityNetGroups_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
            Exit Sub
        End If
    End Sub
End Class

''' <summary>
''' One grid row per group. ID holds its member handlers, and LoadGrid fills in only their handler
''' and team codes and names.
''' </summary>
Public Class ParentData
    Public Property GroupID As Integer
    Public Property GroupName As String
    Public Property InUse As String
    Public Property AppliedToMatter As String
    Public Property AppliedToHandler As String
    Public Property ID As List(Of ChildData)
End Class
Public Class ChildData
    Public Property ID As String
    Public Property GroupCode As String
    Public Property HandlerCode As String
    Public Property HandlerName As String
    Public Property TeamCode As String
    Public Property TeamName As String
End Class
