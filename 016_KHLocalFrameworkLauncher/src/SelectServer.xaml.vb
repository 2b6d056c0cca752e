' Lets the user choose a SQL server either by double-clicking one of the given servers in a grid
' or by typing a name and pressing OK. Both paths set SelectedServer, clear Cancelled and close
' the window. Cancelled starts True, so any other close reports a cancel.
Imports System.Windows
Imports System.Windows.Input

Public Class SelectServerDialog
	Inherits Window

	Public Property Cancelled As Boolean
	Public Property SelectedServer As SQLServer

	Public Sub New(oServers As List(Of SQLServer))
		' This call is required by the designer.
		InitializeComponent()
		' Add any initialization after the InitializeComponent() call.
		gServers.ItemsSource = oServers
		Me.Cancelled = True
	End Sub

	Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
		' Blank text or text starting with a backslash is ignored. The text is split at the first
		' backslash, untrimmed: "HOST\SQLEXPRESS" gives Server "HOST" and Instance "SQLEXPRESS",
		' and "HOST" alone gives an empty Instance.
		If tbManualServerName.Text.Trim() <> "" AndAlso tbManualServerName.Text.IndexOf("\") <> 0 Then
			Dim oServer As New SQLServer()
			If tbManualServerName.Text.IndexOf("\") > -1 Then
				oServer.Server = tbManualServerName.Text.Substring(0, tbManualServerName.Text.IndexOf("\"))
				oServer.Instance = tbManualServerName.Text.Substring(tbManualServerName.Text.IndexOf("\") + 1)
			Else
				oServer.Server = tbManualServerName.Text
				oServer.Instance = ""
			End If
			Me.SelectedServer = oServer
			Me.Cancelled = False
			Me.Close()
		End If
	End Sub

	''' <summary>
	''' Resolves the clicked element's DataContext to a SQLServer the same way the database dialog
	''' does.
	''' </summary>
	Private Sub gServers_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gServers.MouseDoubleClick
		Dim oServer As SQLServer = Nothing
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
					If Not t Is Nothing AndAlso Not t.GetProperty("DataContext") Is Nothing Then
						oOriginalSource = oOriginalSource.DataContext
					End If
				Catch
				End Try
			End If
			If Not oOriginalSource Is Nothing Then
				oServer = TryCast(oOriginalSource, SQLServer)
			End If
		Catch
		End Try
		' Double-clicks on headers or empty space yield no server and keep the dialog open.
		If Not oServer Is Nothing Then
			Me.SelectedServer = oServer
			Me.Cancelled = False
			Me.Close()
		End If
	End Sub

End Class
