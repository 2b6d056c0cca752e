Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' The SDLT forms (master "SDLTForm"), added and changed through the maintenance entry form
''' (MaintenanceEntryWindow), for the SDLT form parameters window (MaintainSdltParameterForm).
''' </summary>
Public Class MaintainSDLTFormCreationWindow
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub LoadGrid()
        Try
            Dim aParams() As OleDbParameter = {New OleDbParameter("@mastername", "SDLTForm"), New OleDbParameter("@retired", "")}
            SDLTFormGrid.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), aParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_insert_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_insert.Click
        Dim oEntry As New MaintenanceEntryWindow("", "SDLTForm", "", "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}
        If oEntry.ShowDialog() = True Then LoadGrid()
    End Sub

    Private Sub btn_change_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_change.Click
        If SDLTFormGrid.VisibleRowCount = 0 Then Exit Sub
        Dim oEntry As New MaintenanceEntryWindow(SDLTFormGrid.GetFocusedRowCellValue("Code"), "SDLTForm", SDLTFormGrid.GetFocusedRowCellValue("Description"), "", "", "", -1, 0, 0D, 0D) With {.Owner = Window.GetWindow(Me)}
        If oEntry.ShowDialog() = True Then LoadGrid()
    End Sub

    Private Sub btn_delete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_delete.Click
        If SDLTFormGrid.VisibleRowCount = 0 Then Exit Sub
        Dim lButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
        If ShowMessage(Window.GetWindow(Me), GetResourceString("AboutToDelete"), GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, lButtons, Nothing, 2) <> 1 Then Exit Sub
        Try
            Dim aParams() As OleDbParameter = {New OleDbParameter("@mastername", "SDLTForm"), New OleDbParameter("@code", SDLTFormGrid.GetFocusedRowCellValue("Code").ToString.Trim)}
            moKHD.ExecuteNonQuery(GetSQLStatement("MaintainDeleteMaster"), aParams, True)
            LoadGrid()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
