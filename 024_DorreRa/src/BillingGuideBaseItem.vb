Imports System.ComponentModel

''' <summary>
''' What the billing guide's matters, groups and items share: the record id by which the grids
''' restore their selection, the previously billed flag, and change notification for the grids.
''' </summary>
Public MustInherit Class BillingGuideBaseItem
    Implements INotifyPropertyChanged

    Protected Property mnRecordID As Integer
    Protected Property mbPreviouslyBilled As Boolean

    Public ReadOnly Property RecordID As Integer
        Get
            Return mnRecordID
        End Get
    End Property

    Public Property PreviouslyBilled As Boolean
        Get
            Return mbPreviouslyBilled
        End Get
        Set(value As Boolean)
            mbPreviouslyBilled = value
            NotifyPropertyChanged("PreviouslyBilled")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
