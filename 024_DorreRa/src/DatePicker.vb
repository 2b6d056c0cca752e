''' <summary>
''' The program's date field, which the views place as local:DatePicker: KHCommonControls' field
''' (EditValue is the date, or Nothing while empty), raising EditValueChanged when the date changes.
''' </summary>
Public Class DatePicker
    Inherits KHCommonControls.DatePicker

    Public Event EditValueChanged As EventHandler

    Shared Sub New()
        EditValueProperty.OverrideMetadata(GetType(DatePicker), New FrameworkPropertyMetadata(New PropertyChangedCallback(AddressOf OnEditValueChanged)))
    End Sub

    Private Shared Sub OnEditValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, DatePicker).RaiseEditValueChanged()
    End Sub

    Private Sub RaiseEditValueChanged()
        RaiseEvent EditValueChanged(Me, EventArgs.Empty)
    End Sub

End Class
