Imports System.Windows

''' <summary>
''' The views' date field (local:DatePicker): KHCommonControls' date field under the program's name,
''' with the members the program's code uses: DateTime and SelectedDate (the date, as EditValue),
''' IsReadOnly and EditValueChanged.
''' </summary>
Public Class DatePicker
    Inherits KHCommonControls.DatePicker

    Public Event EditValueChanged As EventHandler

    ''' <summary>The date, or Nothing while the field is empty (the same value as EditValue).</summary>
    Public Property DateTime As Date?
        Get
            Return EditValue
        End Get
        Set(ByVal value As Date?)
            EditValue = value
        End Set
    End Property

    ''' <summary>The date, or Nothing while the field is empty (the same value as EditValue).</summary>
    Public Property SelectedDate As Date?
        Get
            Return EditValue
        End Get
        Set(ByVal value As Date?)
            EditValue = value
        End Set
    End Property

    ''' <summary>A read-only field shows its date and takes no typing or picking.</summary>
    Public Property IsReadOnly As Boolean
        Get
            Return DateDisplay.IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            DateDisplay.IsReadOnly = value
            PopUpCalendarButton.IsEnabled = Not value
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property Is EditValueProperty Then RaiseEvent EditValueChanged(Me, EventArgs.Empty)
    End Sub

End Class
