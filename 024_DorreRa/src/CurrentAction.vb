''' <summary>
''' Holds the identifiers, owner and workflow of an action as settable values; each defaults to an
''' empty string except DocumentAction, which starts True.
''' </summary>
Public Class CurrentAction
    Private msActionID As String = String.Empty
    Public Property CopyActionID As String = String.Empty
    Public Property PhoneActionID As String = String.Empty
    Public Property DocumentAction As Boolean = True
    Public Property DocumentActionOwner As String = String.Empty
    Public Property Caseworkflow As String = String.Empty
    Public Property ActionID As String
        Get
            Return msActionID
        End Get
        Set(value As String)
            msActionID = value
        End Set
    End Property
End Class
