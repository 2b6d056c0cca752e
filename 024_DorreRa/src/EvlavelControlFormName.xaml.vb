''' <summary>
''' Saves a friendly name for a form name by passing both text boxes to "SetFormFriendlyName". OK
''' closes the dialog with Cancelled False only when the call reports more than zero affected rows;
''' otherwise the dialog stays open. Cancel sets Cancelled True and closes.
''' </summary>
Public Class EvlavelControlFormDialog
	Implements IDialog

#Region "Properties"
	Private _Cancelled As Boolean
	''' <summary>
	''' Sets the Cancel Flag so the calling form knows whether
	''' the user hit OK or not
	''' </summary>
	Public Property Cancelled() As Boolean Implements IDialog.Cancelled
		Get
			Return _Cancelled
		End Get
		Set(ByVal Value As Boolean)
			_Cancelled = Value
		End Set
	End Property

#End Region

#Region "Form Code"

	Public Sub HandleAccepted() Implements IDialog.HandleAccepted
		' A result of zero or less leaves the dialog open so the user can retry or cancel.
		If DBCode.ExecuteNonQueryStayConnected("SetFormFriendlyName", New String() {tbFormName.Text, tbFormFriendlyName.Text}) > 0 Then
			Cancelled = False
			Me.Close()
		End If
	End Sub

	Public Sub HandleCancel() Implements IDialog.HandleCancel
		Cancelled = True
		Me.Close()
	End Sub

	Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
	End Sub

	Public Sub SaveWindowState() Implements IDialog.SaveWindowState
	End Sub
	Public Sub AfterLoad() Implements IDialog.AfterLoad
	End Sub

#End Region

	Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
		HandleAccepted()
	End Sub
	Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
		HandleCancel()
	End Sub
End Class
