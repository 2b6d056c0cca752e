''' <summary>
''' The views' date field (local:DatePicker): KHCommonControls' date field under the program's name,
''' with SelectedDate, the name some of the program's code gives its date (the same value as EditValue).
''' </summary>
Public Class DatePicker
    Inherits KHCommonControls.DatePicker

    Public Property SelectedDate As Date?
        Get
            Return EditValue
        End Get
        Set(ByVal value As Date?)
            EditValue = value
        End Set
    End Property

End Class
