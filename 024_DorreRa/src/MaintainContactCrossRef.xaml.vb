Imports KHNetworkSecurity
Imports DTSearch
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Ribbon
Imports KHSkins.KHSkin

Partial Public Class MaintainContactCrossRefWindow
	Implements IDialog
	Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Private ContactName As String

    Private _ContactCode As String
    Private LinkContactCode As String

    Private _linkToCode As String
    Private _linkToName As String
    Private _relation As String
    Private _OldLinkToCode As String

    Private IsEdit As Boolean = False

    Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

	''' <summary>
	''' New link: LinkContactCode stays unset until a contact is chosen with btnLink.
	''' </summary>
	Public Sub New(ContactCode As String)

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

		'set param and local
		_ContactCode = ContactCode

		'set variable for saving link updating or adding
		IsEdit = False

		'if click new so set title for new 
		Me.Title = ResCode.GetResourceString("CrossRefNew", Globals.ContactLabel)


	End Sub



	''' <summary>
	''' Edit: all inputs are trimmed, and the current link is shown as both code and name.
	''' </summary>
	Public Sub New(ContractCode As String, LinkToCode As String, LinkToName As String, Relation As String)
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.

		'set param and local var 
		_ContactCode = ContractCode.Trim
		' Keeps the link code the row was loaded with, so the update can find the existing row by
		' its old key even after a different contact is picked.
		_OldLinkToCode = LinkToCode.Trim
		'for saving process
		LinkContactCode = LinkToCode.Trim


		'display in txtClientCode and txtLinkTo the Linked Contact with Para LinkToCode And LinkToName
		txtLinkTo.Text = LinkToName.Trim
		txtClientCode.Text = LinkContactCode

		txtRelationship.Text = Relation.Trim

		'set variable for saving link updating or adding
		IsEdit = True


		'set title for update 
		Me.Title = ResCode.GetResourceString("CrossRefEdit", Globals.ContactLabel)

	End Sub

	Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
		Me.Close()
	End Sub

	Private Sub btnSaveCrossRef_Click_1(sender As Object, e As RoutedEventArgs)

		'local var
		Dim mnResult As Integer = 0
		Dim oParam As OleDb.OleDbParameter
		' One output parameter serves both insert and update. The statement returns 1 on success
		' and 2 for a duplicate; any other value leaves the dialog open with no message.
		oParam = New OleDb.OleDbParameter("@Result", 0)

		'check if linked contact is selected or not
		If txtLinkTo.Text = "" Or txtRelationship.Text = "" Then
			lblError.Visibility = Windows.Visibility.Visible
			' When both fields are empty, only the missing-contact message is shown.
			lblError.Content = If(txtLinkTo.Text = "", ResCode.GetResourceString("SelectContact"), ResCode.GetResourceString("EnterRelationship"))
			Exit Sub
		End If

		Try

			If Not IsEdit Then
				'if insert

				Dim aParams(3) As OleDb.OleDbParameter

				aParams(0) = New OleDb.OleDbParameter("@Code", _ContactCode)
				aParams(1) = New OleDb.OleDbParameter("@LinkToCode", LinkContactCode)
				aParams(2) = New OleDb.OleDbParameter("@Relationship", txtRelationship.Text)
				aParams(3) = oParam
				oParam.Direction = ParameterDirection.Output
				oParam.Size = 255

				DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONInsertCrossRef"), aParams, True)

				mnResult = CInt(oParam.Value)

			Else

				'else update
				Dim aParam(4) As OleDb.OleDbParameter

				aParam(0) = New OleDb.OleDbParameter("@OldCode", _ContactCode)
				aParam(1) = New OleDb.OleDbParameter("@OldLinkTo", _OldLinkToCode)
				aParam(2) = New OleDb.OleDbParameter("@NewLinkTo", LinkContactCode)
				aParam(3) = New OleDb.OleDbParameter("@Relationship", txtRelationship.Text)
				aParam(4) = oParam
				oParam.Direction = ParameterDirection.Output
				oParam.Size = 255

				DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONUpdateCrossRef"), aParam, True)

				mnResult = CInt(oParam.Value)

			End If

			'check duplicate row
			If mnResult = 1 Then
				'return true,mean success
				Me.DialogResult = True
				Me.Close()

			Else
				If mnResult = 2 Then
					Dim YesNoButtons As New List(Of String)
					YesNoButtons.Add(GetResourceString("OkButton"))
					Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DuplicateNotAllowed"), ResCode.GetResourceString("CrossReference"), MessageDialog.IconType.Exclamation, YesNoButtons, Nothing, 1)
				End If
			End If

		Catch ex As Exception
			' Database errors are logged and shown; the dialog stays open and DialogResult is not set.
			Application.LogHandledError(ex)
			Dim ErrOkButton As New List(Of String)
			ErrOkButton.Add(GetResourceString("OkButton"))
			Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("CrossReference"), MessageDialog.IconType.Exclamation, ErrOkButton, Nothing, 1)
		End Try

	End Sub

	Private Sub btnLink_Click_1(sender As Object, e As RoutedEventArgs)
		Dim oDlg As New ContactSelectionDialog(False)
		oDlg.Owner = Window.GetWindow(Me)
		oDlg.ShowDialog()

		' The selection dialog is disposed on both the cancel and the selected path.
		If oDlg.Cancelled Then
			oDlg.Dispose()
			oDlg = Nothing
			Exit Sub
		End If

		Dim oLinkContact As ContactInfo = oDlg.SelectedContact

		oDlg.Dispose()
		oDlg = Nothing

		txtClientCode.Text = oLinkContact.Code
		txtLinkTo.Text = oLinkContact.Name

		LinkContactCode = oLinkContact.Code




		'if select matter same as client so not allow to add it
		If oLinkContact.Code = Globals.oMainWindow.moCurrentMatter.ClientCode Then
			' Clears the name and code so the empty-link check in save refuses this pick.
			txtLinkTo.Text = ""
			LinkContactCode = ""

			Dim OkButton As New List(Of String)
			OkButton.Add(GetResourceString("OkButton"))
			Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SameContactNotAllowed", Globals.ContactLabel), ResCode.GetResourceString("CrossReference"), MessageDialog.IconType.Warning, OkButton, Nothing, 1)

		End If

	End Sub

  Private Sub MaintainContactCrossRef_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
    If e.Key = System.Windows.Input.Key.Escape Then
      Me.Close()
    End If
  End Sub

End Class
