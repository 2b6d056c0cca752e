' Shows permission groups and their users in a grid and lets the user add or edit a group through
' MaintenanceEntryWindow. The IDialog AfterLoad hook calls LoadGrid, which runs one named SQL
' statement returning two tables: one of groups and one of user rows tagged with a GroupID. Each
' group is built into a GroupData holding the user rows with a matching GroupID. Insert and
' change, from the buttons or the context menu items, open the entry dialog in "GroupModule" mode
' and rebuild the grid only when it returns True. After a change, the edited group is found again
' by name and refocused.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input
Public Class MaintainPermissionGroupWindow
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' The grid stays empty until the dialog host calls this hook.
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
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    Private Sub LoadGrid()
        Try
            Dim oDs As New DataSet
            ' Table 0 holds one row per group and table 1 holds the user rows; the loops below
            ' rely on that order.
            oDs = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetModuleGroupsAndUsers"), True)
            Try
                Dim ModuleGroups As New List(Of GroupData)
                For Each GroupRow In oDs.Tables(0).Rows
                    Dim Group As New GroupData
                    Group.GroupID = GroupRow("GroupID")
                    Group.GroupName = GroupRow("GroupName")
                    Group.Description = GroupRow("Description")
                    Group.Users = New List(Of UserData)
                    With Group
                        ' Every user row is scanned for every group, and only its GroupID column
                        ' is compared. For example, group 3 collects each user row whose GroupID
                        ' is 3. Rows with a null or empty GroupID are skipped.
                        For Each UserRow In oDs.Tables(1).Rows
                            For Each dc As DataColumn In oDs.Tables(1).Columns
                                If Not IsDBNull(UserRow(dc.ColumnName)) AndAlso Not String.IsNullOrEmpty(UserRow(dc.ColumnName).ToString) Then
                                    If dc.ColumnName = "GroupID" Then
                                        If UserRow(dc.ColumnName) = GroupRow(dc.ColumnName) Then
                                            .Users.Add(New UserData With {.HandlerCode = UserRow("Code").ToString, .HandlerName = UserRow("Name").ToString, .TeamCode = UserRow("Team").ToString})
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End With
                    ModuleGroups.Add(Group)
                Next
                ' Assigning a new list replaces the grid rows, so the change handler reselects the
                ' edited group afterwards.
                ModuleGroupGrid.ItemsSource = ModuleGroups
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try
            ' Empty name and description open the dialog for a new group. ShowDialog returns a
            ' nullable Boolean, so a False or Nothing result leaves the grid as it is.
            If New MaintenanceEntryWindow("", "GroupModule", "", "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}.ShowDialog = True Then LoadGrid()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try
            If ModuleGroupGrid.VisibleRowCount = 0 Then Exit Sub
            ' The name is read before LoadGrid replaces the rows. It is trimmed to match the
            ' trimmed comparison in SelectModuleGroupItem.
            Dim SelectedGroupName As String = ModuleGroupGrid.GetFocusedRowCellValue("GroupName").ToString.Trim
            If New MaintenanceEntryWindow(ModuleGroupGrid.GetFocusedRowCellValue("GroupName").ToString.Trim, "GroupModule", ModuleGroupGrid.GetFocusedRowCellValue("Description").ToString.Trim, "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}.ShowDialog = True Then
                LoadGrid()
                SelectModuleGroupItem(SelectedGroupName)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub gvAddMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvAddMenu.ItemClick
        ' Menu items reuse the button handlers so both paths behave the same.
        btn_insert_Click(sender, e)
    End Sub
    Private Sub gvChangeMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        btn_change_Click(sender, e)
    End Sub
    Public Sub SelectModuleGroupItem(GroupName As String)
        If ModuleGroupGrid.ItemsSource IsNot Nothing AndAlso ModuleGroupGrid.VisibleRowCount <> 0 Then
            Dim index As Integer = 0
            Dim Found As Boolean = False
            ' Linear search over visible row handles, where the first trimmed GroupName match
            ' wins. If no row matches, the selection is left untouched.
            For index = 0 To ModuleGroupGrid.VisibleRowCount - 1
                If ModuleGroupGrid.GetCellValue(index, "GroupName").ToString.Trim = GroupName Then
                    Found = True
                    Exit For
                End If
            Next
            If Found = True Then
                ' Existing selections are removed one at a time so that only the found row stays
                ' selected.
                While ModuleGroupGrid.SelectedItems.Count > 0
                    ModuleGroupGrid.SelectedItems.Remove(ModuleGroupGrid.SelectedItems(0))
                End While
                ModuleGroupGrid.SelectItem(index)
                ' The view takes keyboard focus before the focused row handle is set, so the
                ' highlighted row is also the active one.
                ModuleGroupGrid.View.Focus()
                ModuleGroupGrid.View.FocusedRowHandle = index
            End If
        End If
    End Sub
    Private Sub MaintainPermissionGroup_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
''' <summary>
''' One grid row; Users holds the nested user list built in LoadGrid.
''' </summary>
Public Class GroupData
    Public Property GroupID As Integer
    Public Property GroupName As String
    Public Property Description As String
    Public Property Users As List(Of UserData)
End Class
''' <summary>
''' One group member, filled from the Code, Name and Team columns of the user table.
''' </summary>
Public Class UserData
    Private _ID As String
    Private _GroupCode As String
    Private _HandlerName As String
    Public Property HandlerCode As String
    Public Property HandlerName As String
        Get
            Return _HandlerName
        End Get
        Set(value As String)
            _HandlerName = value
        End Set
    End Property
    Public Property TeamCode As String
    Public Property TeamName As String
End Class
