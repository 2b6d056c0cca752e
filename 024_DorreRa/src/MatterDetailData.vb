''' <summary>
''' Every read of DataSource calls DataStorage.MatterDetails, which reloads the matters from the
''' database.
''' </summary>
Public Class MatterDetailData

    Public ReadOnly Property DataSource() As MatterDetails
        Get
            Return DataStorage.MatterDetails
        End Get
    End Property

End Class
