''' <summary>
''' Holds one string, read and written unchanged through the HandlerCode property, with no
''' validation.
''' </summary>
Public Class cHandlerActivation

	Private _HandlerCode As String

	Public Property HandlerCode As String
		Get
			Return _HandlerCode
		End Get
		Set(ByVal value As String)
			_HandlerCode = value
		End Set
	End Property

End Class
