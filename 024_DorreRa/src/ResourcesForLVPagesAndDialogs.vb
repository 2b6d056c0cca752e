Imports System.Windows

''' <summary>
''' Shared handlers that forward list-view events to the window hosting the sender. A window that
''' does not implement ResourcesForLVPagesAndDialogsInterface simply drops the event.
''' </summary>
Public Class ResourcesForLVPagesAndDialogs
	''' <summary>
	''' Passes the event to the interface
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Public Sub ListViewItemDoubleClick(ByVal sender As Object, ByVal e As Windows.Input.MouseButtonEventArgs)
		Dim oInterface As ResourcesForLVPagesAndDialogsInterface
		oInterface = TryCast(Window.GetWindow(sender), ResourcesForLVPagesAndDialogsInterface)
		If oInterface Is Nothing = False Then
			oInterface.ListViewItemDoubleClick(sender, e)
		End If
	End Sub

	''' <summary>
	''' Passes the event to the interface
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Public Sub GridColumnSizeChanged(ByVal sender As Object, ByVal e As Windows.Input.MouseButtonEventArgs)
		Dim oInterface As ResourcesForLVPagesAndDialogsInterface
		oInterface = TryCast(Window.GetWindow(sender), ResourcesForLVPagesAndDialogsInterface)
		If oInterface Is Nothing = False Then
			oInterface.GridColumnSizeChanged(sender, e)
		End If

	End Sub

End Class
