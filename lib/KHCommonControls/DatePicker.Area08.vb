Partial Public Class DatePicker

    ''' <summary>
    ''' The date, or Nothing while the field is empty: EditValue under the name DorreRa's views use
    ''' (the ledger comment of MaintenanceNotificationDialog).
    ''' </summary>
    Public Property DateTime As Date?
        Get
            Return EditValue
        End Get
        Set(ByVal value As Date?)
            EditValue = value
        End Set
    End Property

End Class
