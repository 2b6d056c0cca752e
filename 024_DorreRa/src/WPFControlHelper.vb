' Finds the first ScrollViewer inside a control's visual tree, so callers can test whether a
' ListView is currently showing its vertical scroll bar.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Public Class WPFControlHelper
	Public Shared Function IsListviewVerticalScrollBarVisible(ByVal oLV As ListView) As Boolean
		Dim sv As ScrollViewer = GetListViewScrollViewer(oLV)
		If (sv Is Nothing) Then
			Return False
		Else
			If (sv.ComputedVerticalScrollBarVisibility = Windows.Visibility.Visible) Then
				Return True
			Else
				Return False
			End If
		End If
	End Function
	Public Shared Function GetListViewScrollViewer(ByVal oLV As ListView) As ScrollViewer
		Return GetScrollViewer(oLV)
	End Function
	Public Shared Function GetScrollViewer(ByVal oDO As DependencyObject) As ScrollViewer
		' The search is depth-first: each child is checked itself before its descendants, and the
		' first match ends the search. A tree with no ScrollViewer, or one not yet built, yields
		' Nothing.
		For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(oDO) - 1
			Dim oChild As DependencyObject = VisualTreeHelper.GetChild(oDO, i)
			Dim sv As ScrollViewer
			sv = TryCast(oChild, ScrollViewer)
			If sv Is Nothing = False Then
				Return sv
			End If
			sv = GetScrollViewer(oChild)
			If sv Is Nothing = False Then
				Return sv
			End If
		Next
		Return Nothing

	End Function
End Class
