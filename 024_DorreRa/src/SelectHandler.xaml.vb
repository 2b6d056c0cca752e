' Lets the user pick a handler code from a list loaded when the dialog's AfterLoad runs, with the
' first entry preselected. OK closes the dialog only when the entered value matches a listed
' handler's Code, unless allowBlankValue is set. Cancel sets Cancelled before closing.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Interop
Imports KHSkins

Public Class SelectHandlerDialog
	Implements IDialog
	Property Cancelled As Boolean Implements IDialog.Cancelled

	Public Sub HandleCancel() Implements IDialog.HandleCancel

	End Sub

	Public Sub HandleAccepted() Implements IDialog.HandleAccepted

	End Sub

	Private Sub AfterLoad() Implements IDialog.AfterLoad
		Load()
	End Sub
	''' <summary>
	''' When True, OK skips the code check and closes with whatever value is entered, even none.
	''' </summary>
	Public allowBlankValue As Boolean = False

	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
	End Sub
	Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
	End Sub
	Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		KillMyTimers(True)
	End Sub

	Public Sub SaveWindowState() Implements IDialog.SaveWindowState
	End Sub

	Private Sub Load()
		leHandler.ItemsSource = HandlerListItem.GetAllHandlers(False)
		leHandler.gList.SelectItem(0)
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
		Me.Cancelled = True
		Me.Close()
	End Sub

	Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
		Dim bOK As Boolean = False
		' The Code check runs only when blanks are not allowed; bOK stays False if no Code equals
		' EditValue, for example a typed code missing from the list.
		If Not allowBlankValue Then
			For Each oHandler As HandlerListItem In leHandler.gList.ItemsSource
				If oHandler.Code = leHandler.EditValue Then
					bOK = True
					Exit For
				End If
			Next
		End If

		If allowBlankValue Or bOK Then
			Me.Close()
		Else
			Dim lButtons As List(Of String) = New List(Of String)()
			lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
			' A failed check leaves the dialog open and shows a message offering a single OK
			' button.
			Dim index As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectHandler"), ResCode.GetResourceString("SelectHandler"), MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)

			' Focus returns to the handler editor only when the message returns 1.
			If index = 1 Then leHandler.Focus()
		End If
	End Sub

End Class
