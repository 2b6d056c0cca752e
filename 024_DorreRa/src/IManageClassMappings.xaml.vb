' Lets the user review and edit how each Evlavel class maps to an IManage class, subclass and
' folder. The list view is filled from the stored class references. Selecting a row fills and
' shows the edit panel. As the class and subclass boxes change, they are checked against a cached
' folder list. The update button writes the edit to the database, reloads both lists and reselects
' the edited row. The IDialog members record whether the dialog was accepted or cancelled before
' closing it.
#If Not SILVERLIGHT Then
Option Explicit On
Option Strict On
#End If
Imports System.Windows
Imports System.ComponentModel

#Region "IManageClassMappings"

Partial Public Class ClassMappingsWindow
	Inherits Window
	Implements IDialog

	''' <summary>
	''' Cached class/subclass-to-folder rows used by both TextChanged handlers; loaded when the
	''' window is built and reloaded after each update so they match the database.
	''' </summary>
	Private moIManageClassFolders As List(Of cIManageClassFolder) = cIManageClassFolder.ListIManageClassFolders()

#Region "Properties"

	''' <summary>
	''' Starts False, so a window closed without either handler reports not cancelled.
	''' </summary>
	Private _Cancelled As Boolean
	''' <summary>
	''' Returns True if the User Cancels out of the Dialog
	''' </summary>
	Public Property Cancelled() As Boolean Implements IDialog.Cancelled
		Get
			Return _Cancelled
		End Get
		Set(ByVal value As Boolean)
			_Cancelled = value
		End Set
	End Property

#End Region 'Properties

#Region "Methods"

	Public Sub AfterLoad() Implements IDialog.AfterLoad
	End Sub

#Region "Handle Cancel"

	''' <summary>
	''' HandleAccepted sets the Return Values
	'''   and Closes the Window
	''' 
	''' </summary>
	''' <remarks></remarks>
	Public Sub HandleAccepted() Implements IDialog.HandleAccepted
		Cancelled = False
		Me.Close()
	End Sub
	''' <summary>
	''' HandleCancel sets the Return Values to Nothing
	'''   and Closes the Window
	''' </summary>
	''' <remarks></remarks>
	Public Sub HandleCancel() Implements IDialog.HandleCancel
		' Cancelled is set before Close so callers reading it after the window closes see the
		' final value.
		Cancelled = True
		Me.Close()
	End Sub

#End Region 'Handle Cancel

	Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

	End Sub
	Public Sub SaveWindowState() Implements IDialog.SaveWindowState
	End Sub

#End Region 'Methods

#Region "Events"

#End Region 'Events

	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

		Me.lvMappings.ItemsSource = cIManageClassReference.ListIManageClassReferences()
		' Runs after ItemsSource is assigned, so the list is already filled when DoLoaded receives
		' the window.
		Me.dcLoad.DoLoaded(Me)

	End Sub

	Private Sub lvMappings_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvMappings.SelectionChanged
		' A cleared selection, as after btnCancel or a failed reselect in btnUpdate, hides the
		' edit panel.
		If Me.lvMappings.SelectedItem Is Nothing Then
			Me.gUpdateMapping.Visibility = System.Windows.Visibility.Collapsed
		Else
			Dim selectedIManageClassReference As cIManageClassReference = TryCast(Me.lvMappings.SelectedItem, cIManageClassReference)
			If selectedIManageClassReference Is Nothing Then
				Me.gUpdateMapping.Visibility = System.Windows.Visibility.Collapsed
			Else
				' Each assignment raises the TextChanged handlers below, which may write their own
				' folder into tbIManageFolder; the folder is assigned last so the stored value is
				' what shows.
				Me.tbEvlavelClass.Text = selectedIManageClassReference.EvlavelClass
				Me.tbEvlavelClassDescription.Text = selectedIManageClassReference.EvlavelClassDescription
				Me.tbIManageClass.Text = selectedIManageClassReference.IManageClass
				Me.tbIManageSubClass.Text = selectedIManageClassReference.IManageSubClass
				Me.tbIManageFolder.Text = selectedIManageClassReference.IManageFolder
				Me.gUpdateMapping.Visibility = System.Windows.Visibility.Visible
			End If
		End If

	End Sub

	Private Sub tbIManageSubClass_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles tbIManageSubClass.TextChanged
		Dim classCount As Integer = 0
		Dim sIManageClass As String = String.Empty
		For Each oIManageClassFolder In Me.moIManageClassFolders
			' Matching ignores case: typing "abc" where a row holds "ABC" rewrites the box to
			' "ABC" and exits. That assignment raises this handler again, which now finds an exact
			' match and fills the folder.
			If oIManageClassFolder.IManageSubClass.ToLower() = Me.tbIManageSubClass.Text.ToLower() Then
				If Not Me.tbIManageSubClass.Text = oIManageClassFolder.IManageSubClass Then
					Me.tbIManageSubClass.Text = oIManageClassFolder.IManageSubClass
					Exit Sub
				Else
					' If several rows match, the folder of the last one is kept.
					sIManageClass = oIManageClassFolder.IManageFolder
					Me.tbIManageFolder.Text = sIManageClass
				End If
			End If
		Next
		' Only other mappings are counted. The mapping being edited is the one whose EvlavelClass
		' equals the key box.
		For Each oIManageClassReference As cIManageClassReference In Me.lvMappings.ItemsSource
			If Not oIManageClassReference.EvlavelClass = Me.tbEvlavelClass.Text Then
				' When no row matched, sIManageClass is still empty, so other mappings with an
				' empty folder are what get counted.
				If oIManageClassReference.IManageFolder = sIManageClass Then
					classCount += 1
				End If
			End If
		Next
		' Any other mapping already using the folder locks the folder box, tints it with the info
		' brush and explains why in the subclass tooltip; otherwise all three are restored.
		If classCount > 0 Then
			Me.tbIManageSubClass.Focus()
			Me.tbIManageSubClass.ToolTip = ResCode.GetResourceString("IManageSubClassAlreadyInUse")
			Me.tbIManageFolder.IsHitTestVisible = False
			Me.tbIManageFolder.Focusable = False
			Me.tbIManageFolder.Background = SystemColors.InfoBrush
		Else
			Me.tbIManageSubClass.ToolTip = Nothing
			Me.tbIManageFolder.IsHitTestVisible = True
			Me.tbIManageFolder.Focusable = True
			Me.tbIManageFolder.Background = SystemColors.WindowBrush
		End If
	End Sub

	Private Sub tbIManageClass_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles tbIManageClass.TextChanged
		Dim classCount As Integer = 0

		Dim sFolder As String = String.Empty

		For Each oIManageClassFolder In Me.moIManageClassFolders
			' Same case-correcting lookup as the subclass handler, but keyed on the class box.
			If oIManageClassFolder.IManageClass.ToLower() = Me.tbIManageClass.Text.ToLower() Then
				If Not Me.tbIManageClass.Text = oIManageClassFolder.IManageClass Then
					Me.tbIManageClass.Text = oIManageClassFolder.IManageClass
					Exit Sub
				Else
					sFolder = oIManageClassFolder.IManageFolder
					Me.tbIManageFolder.Text = sFolder
				End If
			End If
		Next
		For Each oIManageClassReference As cIManageClassReference In Me.lvMappings.ItemsSource
			If Not oIManageClassReference.EvlavelClass = Me.tbEvlavelClass.Text Then
				If oIManageClassReference.IManageFolder = sFolder Then
					classCount += 1
				End If
			End If
		Next
		If classCount > 0 Then
			Me.tbIManageClass.Focus()
			Me.tbIManageClass.ToolTip = ResCode.GetResourceString("IManageClassAlreadyInUse")
			Me.tbIManageFolder.IsHitTestVisible = False
			Me.tbIManageFolder.Focusable = False
			Me.tbIManageFolder.Background = SystemColors.InfoBrush
		Else
			Me.tbIManageClass.ToolTip = Nothing
			Me.tbIManageFolder.IsHitTestVisible = True
			Me.tbIManageFolder.Focusable = True
			Me.tbIManageFolder.Background = SystemColors.WindowBrush
		End If
	End Sub

	Private Sub btnUpdate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnUpdate.Click
		' Text and Text.Trim are both tested so a blank or whitespace-only class or folder is
		' rejected; the click then does nothing and shows no message.
		If Not String.IsNullOrEmpty(Me.tbIManageClass.Text) AndAlso
				Not String.IsNullOrEmpty(Me.tbIManageClass.Text.Trim) AndAlso
				Not String.IsNullOrEmpty(Me.tbIManageFolder.Text) AndAlso
				Not String.IsNullOrEmpty(Me.tbIManageFolder.Text.Trim) Then
			Dim iManageSubClass As String = String.Empty
			' A whitespace-only subclass is sent as an empty string; any other subclass is sent
			' untrimmed.
			If Not String.IsNullOrEmpty(Me.tbIManageSubClass.Text.Trim) Then
				iManageSubClass = Me.tbIManageSubClass.Text
			End If
			' Parameters are positional: key class, IManage class, folder, subclass.
			DBCode.ExecuteNonQueryStayConnected("UpdateIManageClassReference", {Me.tbEvlavelClass.Text, Me.tbIManageClass.Text, Me.tbIManageFolder.Text, iManageSubClass})
			Me.lvMappings.ItemsSource = cIManageClassReference.ListIManageClassReferences()
			Me.moIManageClassFolders = cIManageClassFolder.ListIManageClassFolders
			' The reload replaces the list items, so the edited row is found again by its
			' EvlavelClass key and reselected, which refills the panel.
			For Each oIManageClassReference As cIManageClassReference In Me.lvMappings.ItemsSource
				If oIManageClassReference.EvlavelClass = Me.tbEvlavelClass.Text Then
					Me.lvMappings.SelectedItem = oIManageClassReference
					Exit Sub
				End If
			Next
			' No row with that key remains, so clearing the selection hides the panel.
			Me.lvMappings.SelectedItem = Nothing
		End If
	End Sub

	Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
		' Only discards the edit by unselecting, which hides the panel; it does not close the
		' dialog.
		Me.lvMappings.UnselectAll()
	End Sub

End Class

#End Region 'IManageClassMappings
