' Shows occupation master records in a DevExpress grid and lets the user add, change or delete
' them. LoadGrid fills the grid from the "MaintainLoadMaster" statement. Insert, change and row
' double-click open MaintenanceEntryWindow modally; when it returns True the grid is reloaded and
' SelectItem reselects the affected code. Delete asks for confirmation, runs "DeleteMaintain" with
' an output parameter, and removes the row locally only when that output is not 1. Context-menu
' items call the same button handlers, and Escape closes the window.
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports DorreRa.ResCode

Public Class MaintainOccupationWindow
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The constructor loads no data, so the grid is first filled when AfterLoad runs.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub New()

        Me.InitializeComponent()

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Closing calls KillMyTimers(True), whose body here is empty.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btn_insert_Click(sender As Object, e As RoutedEventArgs) Handles btn_insert.Click
        Try

            Dim oOccupation As MaintenanceEntryWindow
            ' An empty code and description open the entry window in add mode for the "Occupation"
            ' category; the trailing arguments are fixed values.
            oOccupation = New MaintenanceEntryWindow("", "Occupation", "", "", "", "", -1, 0, 0, 0)
            oOccupation.Owner = Windows.Window.GetWindow(Me)
            Dim bPass As Boolean? = oOccupation.ShowDialog()

            ' ShowDialog returns a nullable Boolean, so this test passes only for True; False or
            ' Nothing leaves the grid as it is.
            If bPass = True Then
                LoadGrid()
                ' The new record's code is read from the entry window's shared Category_Code
                ' member, not from this grid.
                SelectItem(MaintenanceEntryWindow.Category_Code)

            End If
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Try

            ' With no visible rows there is no focused record to pass to the entry window, so
            ' nothing opens.
            If gvOccupation.VisibleRowCount = 0 Then
                Exit Sub
            End If

            ' The code is trimmed here because SelectItem compares against trimmed Code values,
            ' while the entry window receives the untrimmed values.
            Dim sID As String = gvOccupation.GetFocusedRowCellValue("Code").ToString.Trim

            Dim oOccupation As MaintenanceEntryWindow
            oOccupation = New MaintenanceEntryWindow(CStr(gvOccupation.GetFocusedRowCellValue("Code")), "Occupation", CStr(gvOccupation.GetFocusedRowCellValue("Description")), "", "", "", -1, 0, 0, 0)
            oOccupation.Owner = Windows.Window.GetWindow(Me)
            Dim bPass = oOccupation.ShowDialog

            If bPass = True Then
                LoadGrid()
                SelectItem(sID)

            End If
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try

    End Sub

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Try
            If gvOccupation.VisibleRowCount = 0 Then
                Exit Sub
            End If

            ' Result is read back after ExecuteNonQuery through Output direction and Size 10,
            ' which are set below before the call.
            Dim Result As OleDbParameter = New OleDbParameter("@Result", 0)
            Dim buttonLabel As New List(Of String)
            buttonLabel.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            buttonLabel.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

            ' The delete runs only when ShowMessage returns 1, the first label (Yes) in
            ' buttonLabel.
            If Globals.ShowMessage(Windows.Window.GetWindow(Me), GetResourceString("AboutToDelete"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, buttonLabel, Nothing, 2) = 1 Then

                ' In VB, oParameters(2) declares three slots, indexes 0 to 2.
                Dim oParameters(2) As OleDbParameter
                oParameters(0) = New OleDbParameter("@mastername", "Occupation")
                oParameters(1) = New OleDbParameter("@code", gvOccupation.GetFocusedRowCellValue("Code").ToString.Trim)
                oParameters(2) = Result
                Result.Direction = ParameterDirection.Output
                Result.Size = 10

                DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("DeleteMaintain"), oParameters, True)

                ' An output of 1 shows the "Alreadyexists" warning and leaves the grid untouched.
                ' Any other value removes the focused row from the view without reloading from the
                ' database.
                If CInt(Result.Value.ToString) = 1 Then
                    Dim buttonLabels As New List(Of String)
                    buttonLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Windows.Window.GetWindow(Me), GetResourceString("Alreadyexists", "Occupation", Globals.ClientLabel), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Warning, buttonLabels, Nothing, 1)
                Else
                    Occupationtableview.DeleteRow(Occupationtableview.FocusedRowHandle)
                    gvOccupation.RefreshData()
                End If
            End If

        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Context-menu items reuse the button handlers, so both paths share the same empty-grid checks
    ''' and error logging.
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

    Private Sub Occupationtableview_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles Occupationtableview.RowDoubleClick

        Dim thView As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing

        If e.ChangedButton = MouseButton.Left Then
            Try

                ' TryCast yields Nothing when the hit info is not table-view hit info, and then
                ' the double-click does nothing.
                thView = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)

            Catch
            End Try

            If Not thView Is Nothing Then

                Try
                    If gvOccupation.VisibleRowCount = 0 Then
                        Exit Sub
                    End If

                    ' Reselection after saving uses the focused row's code, whereas the entry
                    ' window is filled from the row under the pointer (thView.RowHandle).
                    Dim sID As String = gvOccupation.GetFocusedRowCellValue("Code").ToString.Trim

                    Dim oOccupation As MaintenanceEntryWindow
                    oOccupation = New MaintenanceEntryWindow(CStr(gvOccupation.GetCellValue(thView.RowHandle, "Code")), "Occupation", CStr(gvOccupation.GetCellValue(thView.RowHandle, "Description")), "", "", "", -1, 0, 0, 0)
                    oOccupation.Owner = Windows.Window.GetWindow(Me)
                    Dim bPass = oOccupation.ShowDialog

                    If bPass = True Then
                        LoadGrid()
                        SelectItem(sID)

                    End If
                Catch ex As Exception
                    DorreRa.Application.LogHandledError(ex)
                End Try

            End If
        End If

    End Sub

    ''' <summary>
    ''' Escape closes the window, which raises Closing and its KillMyTimers call.
    ''' </summary>
    Private Sub MaintainOccupation_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    Private Sub LoadGrid()
        Try
            Dim dtParty As New DataTable
            Dim oParameters(1) As OleDbParameter
            oParameters(0) = New OleDbParameter("@mastername", "Contacts")
            oParameters(1) = New OleDbParameter("@retired", "OCC")
            ' The grid binds directly to the returned DataTable. If the query throws, the error is
            ' logged and the previous ItemsSource stays bound.
            dtParty = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), oParameters)

            gvOccupation.ItemsSource = dtParty
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try


    End Sub


    ''' <summary>
    ''' Walks visible indexes in order, turns each into a row handle, and stops at the first
    ''' non-group row whose trimmed Code equals tax. For example, with visible codes "ACC " and
    ''' "ENG", tax "ENG" matches at index 1. If nothing matches, the selection and focus are left
    ''' unchanged.
    ''' </summary>
    Public Sub SelectItem(tax As String)
        ' With no source or no visible rows there is nothing to search, so the method returns
        ' early.
        If gvOccupation.ItemsSource Is Nothing OrElse gvOccupation.VisibleRowCount = 0 Then Return
        Dim iItem As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0

        For iItem = 0 To gvOccupation.VisibleRowCount - 1

            nHandle = gvOccupation.GetRowHandleByVisibleIndex(iItem)
            Dim sID As String = Convert.ToString(gvOccupation.GetCellValue(nHandle, "Code")).Trim

            If Not gvOccupation.IsGroupRowHandle(nHandle) AndAlso sID = tax Then
                bFound = True
                Exit For
            End If

        Next

        If bFound Then
            ' Removing item 0 repeatedly empties the selection without iterating over the
            ' collection while it changes.
            Do While gvOccupation.SelectedItems.Count > 0
                gvOccupation.SelectedItems.Remove(gvOccupation.SelectedItems(0))
            Loop
            gvOccupation.SelectItem(nHandle)

            ' The view is focused first and then given the matched handle, so keyboard focus lands
            ' on the reselected row.
            gvOccupation.View.Focus()
            gvOccupation.View.FocusedRowHandle = nHandle
        End If
    End Sub

End Class
