Imports System.Data.OleDb

''' <summary>
''' The centre page of the current case's associates (CaseAssociateLoadMainGrid, as the matter
''' details read them), opened from the side menu; a double click opens the associate.
''' </summary>
Partial Public Class CaseAssociatesPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Visibility <> Visibility.Visible Then Exit Sub
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode),
                                                New OleDbParameter("@Retired", "Y")}
            gvCaseAssociates.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CaseAssociateLoadMainGrid"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

    Private Sub tvCaseAssociates_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        Dim oRow As DataRowView = TryCast(gvCaseAssociates.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        Globals.EditCaseAssociate(Window.GetWindow(Me), oRow("NAMECODE").ToString.Trim, oRow("CONTYPE").ToString.Trim, CInt(oRow("CONNUM")))
        ReloadPage()
    End Sub

End Class
