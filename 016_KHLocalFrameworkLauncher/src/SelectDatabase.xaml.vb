' Shows the given databases in a grid and lets the user pick one by double-clicking a row.
' Cancelled starts True and is cleared only when a double-click resolves to a SQLDatabase, which
' is stored in SelectedDatabase before the window closes.
Imports System.Windows
Imports System.Windows.Input

Public Class SelectDatabaseDialog
	Inherits Window

	Public Property Cancelled As Boolean
	Public Property SelectedDatabase As SQLDatabase

	Public Sub New(oDatabases As List(Of SQLDatabase))
		' This call is required by the designer.
		InitializeComponent()
		' Add any initialization after the InitializeComponent() call.
		gDatabases.ItemsSource = oDatabases
		' Callers check Cancelled after closing; closing any other way leaves it True.
		Me.Cancelled = True
	End Sub

	Private Sub gDatabases_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gDatabases.MouseDoubleClick
		Dim oDatabase As SQLDatabase = Nothing
		Try
			Dim oOriginalSource As Object = Nothing
			If Not e Is Nothing AndAlso Not e.OriginalSource Is Nothing Then oOriginalSource = e.OriginalSource
			If Not oOriginalSource Is Nothing Then
				Try
					Dim t As System.Type = Nothing
					Try
						t = oOriginalSource.GetType()
					Catch
					End Try
					' The original source is the clicked visual element, so its DataContext is
					' read late-bound to reach the bound row item.
					If Not t Is Nothing AndAlso Not t.GetProperty("DataContext") Is Nothing Then
						oOriginalSource = oOriginalSource.DataContext
					End If
				Catch
				End Try
			End If
			If Not oOriginalSource Is Nothing Then
				oDatabase = TryCast(oOriginalSource, SQLDatabase)
			End If
		Catch
		End Try
		' Clicks that don't resolve to a SQLDatabase leave the dialog open.
		If Not oDatabase Is Nothing Then
			Me.SelectedDatabase = oDatabase
			Me.Cancelled = False
			Me.Close()
		End If
	End Sub

End Class
