''' <summary>
''' Holds whether a report group is authorised, along with that group's name and numeric ID. These
''' are three independent read-write values that the class never checks against one another.
''' </summary>
Public Class ReportPrivileges

	Private _IsAuthorised As Boolean
	Private _GroupName As String
	Private _GroupID As Integer

	Public Property IsAuthorised() As Boolean
		Get
			Return Me._IsAuthorised
		End Get
		Set(ByVal value As Boolean)
			Me._IsAuthorised = value
		End Set
	End Property

	Public Property GroupName() As String
		Get
			Return Me._GroupName
		End Get
		Set(ByVal value As String)
			Me._GroupName = value
		End Set
	End Property

	Public Property GroupID() As Integer
		Get
			Return Me._GroupID
		End Get
		Set(ByVal value As Integer)
			Me._GroupID = value
		End Set
	End Property
End Class
