''' <summary>
''' The Outlook fields of the system configuration: the grid lists the active fields; its menu adds
''' one picked in OutlookFieldSelectDialog and deletes the focused one. The grid and its TableView
''' are separate objects: focus and selection are kept on the view, while the grid holds the rows.
''' </summary>
Partial Public Class SystemConfigurationDialog

    Private Sub LoadOutlookFields()
        gOutlookFields.ItemsSource = OutlookFields.GetActiveFields
    End Sub

    Private Sub cmAddOutlookField_Click(sender As Object, e As RoutedEventArgs) Handles cmAddOutlookField.Click
        Using oDialog As New OutlookFieldSelectDialog With {.Owner = Me}
            oDialog.ShowDialog()
            If Not oDialog.Cancelled AndAlso oDialog.SelectedOutlookFields IsNot Nothing Then
                oDialog.SelectedOutlookFields.Save()
                LoadOutlookFields()
            End If
        End Using
    End Sub

    Private Sub cmDeleteOutlookField_Click(sender As Object, e As RoutedEventArgs) Handles cmDeleteOutlookField.Click
        Dim oField As OutlookFields = TryCast(gOutlookFields.SelectedItem, OutlookFields)
        If oField IsNot Nothing Then
            oField.Delete()
            LoadOutlookFields()
        End If
    End Sub

End Class
