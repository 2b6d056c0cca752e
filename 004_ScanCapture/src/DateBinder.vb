''' <summary>
''' Gives tomorrow's date at midnight through a bindable read-only property.
''' </summary>
Public Class DateBinder
    Public ReadOnly Property TodayPlusOne As DateTime
        Get
            Return DateAdd(DateInterval.Day, 1, DateTime.Today)
        End Get
    End Property
End Class
