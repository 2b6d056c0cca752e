''' <summary>
''' Pick list of the fee earners that the caller hands in. After Close, SelectedFeeEarner is the
''' chosen one, or Nothing when the dialog was cancelled.
''' </summary>
Public Class FeeEarnerPickerDialog

    Public Property SelectedFeeEarner As HandlerListItem

    Public Sub New(oFeeEarners As List(Of HandlerListItem))
        InitializeComponent()
        gFeeEarners.ItemsSource = oFeeEarners
    End Sub

    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ' Exactly one selected row is required, otherwise OK does nothing.
        If gFeeEarners.SelectedItems.Count = 1 Then
            SelectedFeeEarner = CType(gFeeEarners.SelectedItems(0), HandlerListItem)
            Close()
        End If
    End Sub

End Class
