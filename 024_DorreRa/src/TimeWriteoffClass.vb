''' <summary>
''' Keeps one process-wide DataTable of time write-off rows, readable and replaceable through the
''' shared property, and creates it with seven columns the first time AddTimeWriteOffTable runs.
''' </summary>
Public Class TimeWriteoffClass
    Public Shared dtTimeWriteOff As DataTable = Nothing

    Public Shared Property GetTimeWriteOff() As DataTable
        Get
            Return dtTimeWriteOff
        End Get
        Set(ByVal value As DataTable)
            dtTimeWriteOff = value
        End Set
    End Property

    Public Shared Sub AddTimeWriteOffTable()
        ' Repeat calls keep the existing table and its rows, including a table assigned through
        ' the property.
        If dtTimeWriteOff Is Nothing Then
            dtTimeWriteOff = New DataTable()
            ' Columns added without a type are String, so WipMins, WipValue and Rate hold text.
            dtTimeWriteOff.Columns.Add("Id")
            dtTimeWriteOff.Columns.Add("Type")
            dtTimeWriteOff.Columns.Add("FeeEarn")
            dtTimeWriteOff.Columns.Add("Name")
            dtTimeWriteOff.Columns.Add("WipMins")
            dtTimeWriteOff.Columns.Add("WipValue")
            dtTimeWriteOff.Columns.Add("Rate")
        End If
    End Sub
End Class
