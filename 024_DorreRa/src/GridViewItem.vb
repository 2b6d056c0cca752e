''' <summary>
''' Carries the stored settings of one grid view: an identifier, a name, settings text for the
''' control and for the query, default and shared flags, and an optional source DataRow. It has no
''' logic; every property reads and writes its field without checks.
''' </summary>
Public Class GridViewItem
    Dim _id As Integer
    Dim _View As String
    Dim _ControlSettings As String
    Dim _QuerySettings As String
    Dim _IsDefault As Boolean
    Dim _IsShared As Boolean
    ''' <summary>
    ''' Only a reference to the row is kept; nothing here copies its columns into the other
    ''' properties, so they can differ from the row's values.
    ''' </summary>
    Dim _Row As DataRow

    Public Property id As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property

    Public Property View As String
        Get
            Return _View
        End Get
        Set(ByVal value As String)
            _View = value
        End Set
    End Property

    Public Property ControlSettings As String
        Get
            Return _ControlSettings
        End Get
        Set(ByVal value As String)
            _ControlSettings = value
        End Set
    End Property

    Public Property QuerySettings As String
        Get
            Return _QuerySettings
        End Get
        Set(ByVal value As String)
            _QuerySettings = value
        End Set
    End Property

    Public Property IsDefault As Boolean
        Get
            Return _IsDefault
        End Get
        Set(ByVal value As Boolean)
            _IsDefault = value
        End Set
    End Property

    Public Property IsShared As Boolean
        Get
            Return _IsShared
        End Get
        Set(ByVal value As Boolean)
            _IsShared = value
        End Set
    End Property

    Public Property Row As DataRow
        Get
            Return _Row
        End Get
        Set(ByVal value As DataRow)
            _Row = value
        End Set
    End Property

End Class
