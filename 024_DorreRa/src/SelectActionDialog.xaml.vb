Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' Lists every action (FetchAllActions) so that the ones selected are added to a case plan, for
''' the case plan set-up (CaseWorkflowSetupDialog), which reloads the plan's actions afterwards.
''' </summary>
Public Class SelectActionDialog
    Implements IDialog

    Private ReadOnly msCaseType As String

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub New(ByVal sCaseType As String)
        InitializeComponent()
        msCaseType = sCaseType
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Try
            gActions.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchAllActions"), New OleDbParameter() {})
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds each selected action to the plan, then closes.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Try
            For Each oRow As Object In gActions.SelectedItems
                Dim sAction As String = TryCast(oRow, DataRowView)?("CODE").ToString.Trim
                If String.IsNullOrEmpty(sAction) Then Continue For
                Dim aParams() As OleDbParameter = {New OleDbParameter("@CaseType", msCaseType), New OleDbParameter("@ActionCode", sAction)}
                moKHD.ExecuteNonQuery(GetSQLStatement("CaseWorkflowSetupAddAction"), aParams, True)
            Next
            Cancelled = False
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        DialogResult = False
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

End Class
