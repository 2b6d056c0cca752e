''' <summary>
''' Edits the controls in one group. The caller sets Item before AfterLoad runs. AfterLoad then
''' picks which "included" column to show and binds the grid to Item.Controls. Each edited cell is
''' saved at once through that row's Save, and a failed save reruns AfterLoad to rebind the grid.
''' Both OK and Cancel clear Item.Controls before closing, and Cancelled reports which path was
''' taken.
''' </summary>
Public Class EvlavelControlGroupDialog
	Implements IDialog
	Public Property Item As EvlavelControlGroupItem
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

	Public Sub AfterLoad() Implements IDialog.AfterLoad
		' With no Item there is nothing to bind, so the dialog cancels at once.
		If Item Is Nothing Then HandleCancel() : Exit Sub
		' A locked group shows colIncluded only on server "dbserver01" with database
		' "evlavelmaster". Any other connection shows colIncludedReadOnly instead. Unlocked groups
		' always show colIncluded.
		If Item.EvlavelLock Then
			If DBCode.moKHD.EvlavelServer.ToLower = "dbserver01" Then
				If DBCode.moKHD.EvlavelDatabase.ToLower = "evlavelmaster" Then
					Me.colIncludedReadOnly.Visible = False
					Me.colIncluded.Visible = True
				Else
					Me.colIncludedReadOnly.Visible = True
					Me.colIncluded.Visible = False
				End If
			Else
				Me.colIncludedReadOnly.Visible = True
				Me.colIncluded.Visible = False
			End If
		Else
			Me.colIncludedReadOnly.Visible = False
			Me.colIncluded.Visible = True
		End If
		tbGroupName.Text = Item.GroupName
		gKHGroupEditor.ItemsSource = Item.Controls
	End Sub
	Public Sub HandleAccepted() Implements IDialog.HandleAccepted
		Cancelled = False
		' Edits are already saved cell by cell, so OK only releases the list.
		Item.Controls = Nothing
		Me.Close()
	End Sub

	Public Sub HandleCancel() Implements IDialog.HandleCancel
		Cancelled = True
		If Item IsNot Nothing Then Item.Controls = Nothing
		Me.Close()
	End Sub

	Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
	End Sub

	Public Sub SaveWindowState() Implements IDialog.SaveWindowState
	End Sub

#End Region

	Private Sub gKHGroupEditorView_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles gKHGroupEditorView.CellValueChanged
		Dim kgir = TryCast(e.Row, EvlavelControlGroupControl)
		If kgir IsNot Nothing Then
			' A failed save reruns AfterLoad, which sets the grid's ItemsSource to Item.Controls
			' again.
			If Not kgir.Save Then AfterLoad()
		End If
	End Sub
End Class
