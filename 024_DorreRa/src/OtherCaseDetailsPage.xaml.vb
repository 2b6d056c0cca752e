Imports System.Data.OleDb

''' <summary>
''' The centre page of the current case's other details (its UDF: fields and values), opened from
''' the side menu; the ribbon's other-case group adds, deletes, clears and imports them.
''' </summary>
Partial Public Class OtherCaseDetailsPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Visibility = Visibility.Visible Then PageLoadData()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

    ''' <summary>The case's fields and values (OtherCaseDetailsFetchMainGrid, as the client page reads its own).</summary>
    Public Sub PageLoadData()
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)}
            gvOtherCaseDetails.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("OtherCaseDetailsFetchMainGrid"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>A field is picked and added to the case, then its value is asked for.</summary>
    Public Sub OtherCaseAdd()
        Dim oAdd As New OtherCaseDetailsAddDialog With {.Owner = Window.GetWindow(Me)}
        If oAdd.ShowDialog() = True AndAlso OtherCaseDetailsAddDialog.srdDetailsOCD <> String.Empty Then
            EditField(OtherCaseDetailsAddDialog.srdDetailsOCD)
        End If
        PageLoadData()
    End Sub

    Private Sub EditField(ByVal sFieldName As String)
        Dim oPrompt As New UdfFieldPrompt("UDF:", sFieldName, UdfFieldPrompt.MatterStatus.MatterExists) With {.Owner = Window.GetWindow(Me)}
        oPrompt.ShowDialog()
    End Sub

    Private Sub tvOtherCaseDetails_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        Dim oField As Object = gvOtherCaseDetails.GetFocusedRowCellValue("FIELDNAME")
        If oField Is Nothing Then Exit Sub
        EditField(oField.ToString.Trim)
        PageLoadData()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        gvOtherCaseDetails.ItemsSource = Nothing
    End Sub

End Class
