' Shows a maintenance window for the "KPI Parameters" master record. LoadGrid fills the grid from
' a database query and enables Add only when the grid is empty and Edit only when it has rows.
' Add, Edit and a left double-click on a row all open KpiParameterDialog. When that dialog returns
' True, the grid is reloaded, and after an edit the row with the previously focused Id is
' reselected. Handler errors are logged and not rethrown.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls

Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing

Imports KHCommonControls.MyControls
Imports DorreRa.DBCode
Imports DorreRa.KH_WPF

Imports EvlavelData

Public Class MaintainKpiParametersWindow
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' The constructor loads no data, so the grid is first filled here, once the dialog host runs
    ''' its after-load step.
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


#Region "Form Event Handling"
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

#End Region
#Region "Methods"


    Private Sub cmEditKPI_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmEditKPI.Click
        Try

            If gvKPIParameter.VisibleRowCount = 0 Then Return

            Dim row = gvKPIParameter.GetFocusedRow
            If row IsNot Nothing Then

                ' The Id is read before the dialog opens because LoadGrid replaces the ItemsSource
                ' afterwards. It is passed to SelectKPIItem as a String, so Id 7 is matched
                ' against the cell text "7".
                Dim KPIcode As Integer = gvKPIParameter.GetFocusedRowCellValue("Id")
                Dim dlg As New KpiParameterDialog(row)
                dlg.Owner = Window.GetWindow(Me)
                If dlg.ShowDialog = True Then
                    LoadGrid()
                    SelectKPIItem(KPIcode)
                End If
            End If

        Catch ex As Exception

            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub cmAddKPI_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmAddKPI.Click
        Try

            ' This repeats the button state LoadGrid sets: with any visible row, Add does nothing,
            ' so at most one record is created from this window.
            If gvKPIParameter.VisibleRowCount > 0 Then Return

            Dim dlg As New KpiParameterDialog(Nothing)
            dlg.Owner = Window.GetWindow(Me)
            If dlg.ShowDialog = True Then
                LoadGrid()
                Return
            End If

        Catch ex As Exception

            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub maritaltableview_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles KPIParametertableview.RowDoubleClick
        Dim info As TableViewHitInfo = Nothing
        ' Only a left-button double-click opens the editor.
        If Not e.ChangedButton = Windows.Input.MouseButton.Left Then Return
        Try
            ' TryCast yields Nothing for any other hit-info type, and the empty Catch covers a
            ' failed read, so the next check makes the handler return quietly.
            info = TryCast(e.HitInfo, TableViewHitInfo)
        Catch
        End Try
        If info Is Nothing Then Return
        Try
            If gvKPIParameter.VisibleRowCount = 0 Then Return

            ' As in the Edit button handler, the Id is captured now so the row can be refocused
            ' after the reload.
            Dim Code As Integer = gvKPIParameter.GetFocusedRowCellValue("Id")
            Dim row = gvKPIParameter.GetFocusedRow

            Dim dlg As New KpiParameterDialog(row)
            dlg.Owner = Window.GetWindow(Me)
            If dlg.ShowDialog = True Then
                LoadGrid()
                SelectKPIItem(Code)
            End If
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    'close window on Escape key

    Private Sub MaintainLocation_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

#End Region
#Region "Support Functions"
    Private Sub LoadGrid()
        Try
            Dim dt As New DataTable
            ' OleDb binds parameters by position, not by name, so this order must match the
            ' placeholders in the "MaintainLoadMaster" statement.
            Dim parms() As OleDbParameter = {New OleDbParameter("@mastername", "KPI Parameters"), New OleDbParameter("@retired", "")}
            dt = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MaintainLoadMaster"), parms)

            gvKPIParameter.ItemsSource = dt
            ' Empty-grid state drives which of Add and Edit is enabled, matching the guards in
            ' both click handlers.
            If gvKPIParameter.VisibleRowCount = 0 Then
                cmAddKPI.IsEnabled = True
                cmEditKPI.IsEnabled = False
            Else
                cmAddKPI.IsEnabled = False
                cmEditKPI.IsEnabled = True
            End If
        Catch ex As Exception
            DorreRa.Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub SelectKPIItem(ByVal Code As String)

        If gvKPIParameter.ItemsSource Is Nothing OrElse gvKPIParameter.VisibleRowCount = 0 Then Return

        Dim nCt As Integer = 0
        Dim bFound As Boolean = False
        Dim nHandle As Integer = 0
        For nCt = 0 To gvKPIParameter.VisibleRowCount - 1
            nHandle = gvKPIParameter.GetRowHandleByVisibleIndex(nCt)
            ' Group rows are skipped because they carry no Id. The cell value is converted and
            ' trimmed so that padded text still equals Code. On a match, nHandle keeps that row's
            ' handle.
            If Not gvKPIParameter.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(gvKPIParameter.GetCellValue(nHandle, "Id")).Trim = Code Then
                bFound = True
                Exit For
            End If
        Next

        If bFound = True Then
            ' All current selections are removed one at a time, so the target row ends up as the
            ' only selected row.
            Do While gvKPIParameter.SelectedItems.Count > 0
                gvKPIParameter.SelectedItems.Remove(gvKPIParameter.SelectedItems(0))
            Loop
            gvKPIParameter.SelectItem(nHandle)
            ' The view gets keyboard focus before FocusedRowHandle is set, so the found row is
            ' both focused and selected.
            gvKPIParameter.View.Focus()
            gvKPIParameter.View.FocusedRowHandle = nHandle
        End If

    End Sub
#End Region

End Class
