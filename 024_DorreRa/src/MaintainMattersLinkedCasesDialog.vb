' A WPF dialog that adds or edits a link from the current matter to another matter, with a
' relationship text. The parameterless constructor opens it in add mode. The three-argument
' constructor preloads an existing link and switches to edit mode, which decides which stored SQL
' statement OK runs. The Link button fills the target through a matter search and refuses the
' current matter itself. OK checks both fields, runs the insert or update, and closes with
' DialogResult True only when the output parameter returns 1.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports KHSkins

Partial Public Class MaintainMattersLinkedCasesDialog
	Inherits Window
	Implements IDialog

	''' <summary>
	''' Set only by the constructors; True sends OK down the update branch and False down the insert
	''' branch.
	''' </summary>
	Dim IsEdit As Boolean
	Private WithEvents m_oME As Window
	Private _recordId As String
	''' <summary>
	''' Kept unchanged after the text box is edited, so the update receives both the old and the new
	''' linked matter.
	''' </summary>
	Private _linkedMatterCode As String
	Private _relationship As String

	Property Cancelled As Boolean Implements IDialog.Cancelled

	Public Sub New(ByVal RecordId As String, ByVal LinkedMatterCode As String, ByVal Relationship As String)

		MyBase.New()
		InitializeComponent()
		Me._recordId = RecordId
		Me._linkedMatterCode = LinkedMatterCode
		Me._relationship = Relationship
		txtLinkTo.Text = Me._linkedMatterCode
		txtRelationship.Text = Me._relationship
		IsEdit = True
		Me.Title = "Change -  Linked " & Globals.CaseLabel & "s"

	End Sub

	Public Sub New()
		MyBase.New()
		InitializeComponent()
		IsEdit = False
	End Sub
	Public Sub AfterLoad() Implements IDialog.AfterLoad

	End Sub
	Public Sub HandleAccepted() Implements IDialog.HandleAccepted

	End Sub
	Public Sub HandleCancel() Implements IDialog.HandleCancel

	End Sub

	Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)

		Dim oSearchResultParam As OleDbParameter = New OleDbParameter("@Result", 0)
		Dim Pars() As OleDbParameter
		Dim result As Integer

		' Link-to is tested first, so when both fields are empty the message asks for a matter.
		If txtLinkTo.Text = "" Or txtRelationship.Text = "" Then
			lblError.Visibility = Visibility.Visible
			lblError.Content = If(txtLinkTo.Text = "", ResCode.GetResourceString("SelectMatter", Globals.MatterLabel), ResCode.GetResourceString("EnterRelationship"))
			Exit Sub
		End If
		Try
			If IsEdit = False Then
				' OleDb binds parameters by position, so this array order must match the
				' placeholders in the SQL text.
				Pars = New OleDbParameter() {New OleDbParameter("@PrimeMatter", Globals.oMainWindow.moCurrentMatter.MatterCode),
												 New OleDbParameter("@LinkedMatter", txtLinkTo.Text),
												 New OleDbParameter("@RelationShip", txtRelationship.Text),
												 oSearchResultParam}

				' The output settings are applied to the same object already placed in the array,
				' so they take effect on the execute below.
				oSearchResultParam.Direction = ParameterDirection.Output
				oSearchResultParam.Size = 255
				DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("LinkMatterInsert"), Pars, True)
				result = CType(oSearchResultParam.Value, Integer)
			Else
				Pars = New OleDbParameter() {New OleDbParameter("@RecordId", Me._recordId),
													New OleDbParameter("@PrimeMatter", Globals.oMainWindow.moCurrentMatter.MatterCode),
													New OleDbParameter("@OldLinkedMatter", Me._linkedMatterCode),
													New OleDbParameter("@LinkedMatter", txtLinkTo.Text),
													New OleDbParameter("@Relationship", txtRelationship.Text),
													oSearchResultParam}

				oSearchResultParam.Direction = ParameterDirection.Output
				oSearchResultParam.Size = 2
				DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("LinkMatterUpdate"), Pars, True)
				result = CType(oSearchResultParam.Value, Integer)

			End If
			' Any other result leaves the dialog open with no message; a thrown exception is only
			' logged and also keeps it open.
			If result = 1 Then
				DialogResult = True
				Me.Close()
			ElseIf result = 2 Then
				Dim PopupButtons As List(Of String) = New List(Of String)
				PopupButtons.Add(KHSkin.GetResourceString("OkButton"))
				Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DuplicateNotAllowed"), ResCode.GetResourceString("LinkedCases", Globals.CaseLabel), MessageDialog.IconType.Exclamation, PopupButtons, Nothing, 1)
			End If
		Catch ex As Exception
			Application.LogHandledError(ex)
		End Try
	End Sub

	Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
		Me.Close()
	End Sub

	Private Sub btnLink_Click(sender As Object, e As RoutedEventArgs)
		Dim search = ""
		Globals.DoMatterSearch(Window.GetWindow(Me), search)
		' An empty search result leaves the current link-to text as it was.
		If Not String.IsNullOrEmpty(search) Then

			' Linking a matter to itself is rejected, and the field is cleared rather than keeping
			' the previous choice.
			If search = Globals.oMainWindow.moCurrentMatter.MatterCode Then
				Dim PopupButtons As List(Of String) = New List(Of String)
				PopupButtons.Add(KHSkin.GetResourceString("OkButton"))
				Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SameCasesNotAllowed", Globals.MatterLabel, Globals.CaseLabel), ResCode.GetResourceString("LinkedCases", Globals.CaseLabel), MessageDialog.IconType.Warning, PopupButtons, Nothing, 1)
				txtLinkTo.Text = ""
			Else
				txtLinkTo.Text = search
			End If
		End If
	End Sub

	Private Sub MaintainMattersLinkedCases_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
		' Escape closes without setting DialogResult, the same as Cancel.
		If e.Key = Key.Escape Then
			Me.Close()
		End If
	End Sub


	Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

	End Sub


	Public Sub SaveWindowState() Implements IDialog.SaveWindowState

	End Sub

End Class
