''' <summary>
''' The centre page of the system log (SYSFetchSystemLog: the errors that Application.LogHandledError
''' records through spInsertErrorLog), as CenterPage.GetSystemLogCenterPage shows it.
''' </summary>
Partial Public Class SystemLogCenterPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Visibility <> Visibility.Visible Then Exit Sub
        Try
            gvSystemLog.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("SYSFetchSystemLog"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

End Class
