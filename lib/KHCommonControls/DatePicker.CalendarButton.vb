Imports System.Windows.Controls

' The calendar button of the date field, which 024's alarm detail locks with the field (RMAlarmDetail.xaml.vb).
Partial Public Class DatePicker

    ''' <summary>The button that opens the calendar.</summary>
    Public ReadOnly Property PopUpCalendarButton As Button
        Get
            Return btnCalendar
        End Get
    End Property

End Class
