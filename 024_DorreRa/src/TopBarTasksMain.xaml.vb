''' <summary>
''' Controls keep their default state until RefreshDataContext applies the user's access.
''' </summary>
Public Class TopBarTasksMain
	Implements ICenterBar

#Region "Constructor"
	Public Sub New()
		InitializeComponent()
	End Sub
#End Region


	''' <summary>
	''' Determine what is accessible by current user.
	''' </summary>
	Public Sub RefreshDataContext() Implements ICenterBar.RefreshDataContext
		CurrentUser.SetControlAccess(Me)
	End Sub
End Class
