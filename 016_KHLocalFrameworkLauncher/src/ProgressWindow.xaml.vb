''' <summary>
''' Shows the current folder and file in the rFolder and rFile runs.
''' </summary>
Public Class ProgressWindow

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub
End Class
