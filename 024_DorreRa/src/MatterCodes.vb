''' <summary>
''' Holds one matter's code and description, each starting as an empty string. Only the two-argument
''' constructor can set them, through private setters, so callers outside the class can read them
''' but never change them. DataStorage.LoadMatters creates one per row it reads from the database.
''' </summary>
Public Class MatterCodes
    Private _matterCode As String = String.Empty
    Private _description As String = String.Empty

    Public Sub New()
        ' Default Constructor
    End Sub
    ' Parameterized Constructor
    Public Sub New(ByVal mCode As String, ByVal desc As String)
        MatterCode = mCode
        Description = desc
    End Sub
    ' Provide the public access to the matter properties.
    Public Property MatterCode() As String
        Get
            Return _matterCode
        End Get
        Private Set(ByVal value As String)
            _matterCode = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Private Set(ByVal value As String)
            _description = value
        End Set
    End Property


End Class
