Imports DevExpress.Xpf.Grid
Imports TelleVia

''' <summary>
''' Interaction logic for DocAssistTester.xaml
''' </summary>
Partial Public Class DocAssistTesterWindow
	Implements IDialog

	''' <summary>
	''' 14 Feb 2022
	''' Empty stub, needed for interface
	''' </summary>
	''' <remarks></remarks>
	Public Sub AfterLoad() Implements IDialog.AfterLoad

	End Sub

#Region " Implements IDialog "

	''' <summary>
	''' Use this to handle whether or not to process results
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property Cancelled() As Boolean Implements IDialog.Cancelled

	''' <summary>
	''' Previous behaviour on OK, now redundant
	''' </summary>
	''' <remarks></remarks>
	Public Sub HandleAccepted() Implements IDialog.HandleAccepted
		' Set before closing so a caller reading Cancelled after Close sees the outcome.
		Me.Cancelled = False
		Me.Close()
	End Sub

	''' <summary>
	''' Previous behaviour on Cancel, now redundant
	''' </summary>
	''' <remarks></remarks>
	Public Sub HandleCancel() Implements IDialog.HandleCancel
		Me.Cancelled = True
		Me.Close()
	End Sub

	''' <summary>
	''' Empty stub, needed for interface
	''' </summary>
	''' <param name="bClearPreview"></param>
	''' <remarks></remarks>
	Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
	End Sub

	''' <summary>
	''' Empty stub, needed for interface
	''' </summary>
	''' <remarks></remarks>
	Public Sub SaveWindowState() Implements IDialog.SaveWindowState
	End Sub

#End Region

	''' <summary>
	''' Initialises the window
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.dcLoad.DoLoaded(Me)

	End Sub

	''' <summary>
	''' Refreshes the data on screen
	''' </summary>
	''' <remarks></remarks>
	Public Sub Refresh()
		Dim thiscases As CaseDiaryPage = Nothing
		Dim thistask As TasksMain = Nothing
		Me.tbMatterCode.Text = oMainWindow.moCurrentMatter.MatterCode
		Me.tbMatterDescription.Text = oMainWindow.moCurrentMatter.MatterDescription
		' Cleared first so details from an earlier refresh don't stay when nothing is selected
		' now.
		Me.tbActionID.Text = String.Empty
		Me.tbAction.Text = String.Empty
		Me.tbTrackReference.Text = String.Empty
		Me.tbDocument.Text = String.Empty
		Me.tbResult.Text = String.Empty
		'old VM wrecks this but whatever, go with latest tab
		For Each oObject In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
			' Only the first visible page of each type in Children is kept; a hidden match is
			' reset to Nothing so later children are still checked.
			If thiscases Is Nothing Then
				thiscases = TryCast(oObject, CaseDiaryPage)
				If thiscases IsNot Nothing Then If thiscases.Visibility <> Windows.Visibility.Visible Then thiscases = Nothing
			End If
			If thistask Is Nothing Then
				thistask = TryCast(oObject, TasksMain)
				If thistask IsNot Nothing Then If thistask.Visibility <> Windows.Visibility.Visible Then thistask = Nothing
			End If

		Next

		'In priority order
		If thistask IsNot Nothing AndAlso thistask.dxgDiary.SelectedItem IsNot Nothing Then
			Dim otask As TaskItem = Nothing
			Try
				otask = TryCast(thistask.dxgDiary.SelectedItem, TaskItem)
			Catch
			End Try
			If otask IsNot Nothing Then
				Me.tbMatterCode.Text = otask.CASECODE.Trim
				Me.tbMatterDescription.Text = otask.MatterDescription.Trim
				Me.tbActionID.Text = otask.ACTIONID.ToString.Trim
				Me.tbAction.Text = otask.Synopsis.Trim
			End If
		End If
		' Runs after the task block, so a selected diary action replaces the task's action ID and
		' synopsis, while the matter code stays as the task or current matter set it.
		If thiscases IsNot Nothing Then
			If thiscases.grdDiary58.SelectedItem IsNot Nothing Then
				Dim odiaryitem As CaseDiaryItem = Nothing
				Try
					odiaryitem = TryCast(thiscases.grdDiary58.SelectedItem, CaseDiaryItem)
				Catch
				End Try
				If odiaryitem IsNot Nothing Then
					Me.tbActionID.Text = odiaryitem.ACTIONID.ToString.Trim
					Me.tbAction.Text = odiaryitem.Synopsis.Trim
				End If
			End If

			If thiscases.dxgAttachments.SelectedItem IsNot Nothing Then
				Dim odata As Data.DataRowView = Nothing
				Try
					odata = TryCast(thiscases.dxgAttachments.SelectedItem, Data.DataRowView)
				Catch
				End Try
				If odata IsNot Nothing Then
					Me.tbTrackReference.Text = odata.Row.Item("TRACKREFERENCE").ToString.Trim
					Me.tbDocument.Text = odata.Item("DOCUMENT").ToString.Trim
				End If
			End If
		End If
	End Sub

	Private Sub btnRefresh_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRefresh.Click
		Refresh()
	End Sub

	Private Sub btnTest_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnTest.Click
		Try
			Dim attachID As String = ""
			Dim trackRef As String = ""
			' The track reference is passed only with an action ID, so a selected attachment alone
			' is ignored.
			If Not String.IsNullOrEmpty(Me.tbActionID.Text) Then
				attachID = Me.tbActionID.Text
				If Not String.IsNullOrEmpty(Me.tbTrackReference.Text) Then
					trackRef = Me.tbTrackReference.Text
				End If
			End If
			Dim oParser As ParserOutput = ParserOutput.ParseCode(Me.txtTestCode.Text, CurrentUser.msCurrentHandler, Me.tbMatterCode.Text, attachID, trackRef)
			' Nothing from the parser means no data, which is different from an empty value.
			If oParser Is Nothing Then
				Me.tbResult.Text = "Error getting Data"
				Exit Sub
			End If
			Dim bProblem As Boolean = False
			' An empty value counts as a problem even if the code parsed, so the prompt decides
			' what to show.
			If String.IsNullOrEmpty(oParser.Value) Then bProblem = True
			If Not bProblem Then
				Me.tbResult.Text = oParser.Value
			Else
				If String.IsNullOrEmpty(oParser.Prompt) Then
					Me.tbResult.Text = "Returned empty data. Is the code correctly formatted?"
				Else
					' Only prompts containing "***" are shown as they are; any other prompt gives
					' a generic message.
					If oParser.Prompt.IndexOf("***") > -1 Then
						Me.tbResult.Text = oParser.Prompt
					Else
						Me.tbResult.Text = "<No value returned>"
					End If
				End If
			End If
		Catch ex As Exception
			' On an exception the result text keeps whatever it showed before.
			Application.LogHandledError(ex)
		End Try
	End Sub

End Class
