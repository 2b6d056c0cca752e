Imports System.Windows

Public Class NewDatabaseName
	Inherits Window

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

	End Sub

	Public Property DatabaseName As String

	Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
		' A whitespace-only name is rejected, the dialog stays open and DatabaseName stays unset.
		If Not String.IsNullOrEmpty(tbDBName.Text.Trim()) Then
			Me.DatabaseName = tbDBName.Text.Trim()
			Me.DialogResult = True
			Me.Close()
		End If
	End Sub

End Class
