' Drives a dialog that lets the current handler replace their password. The old password is
' checked against the first row returned by GetHandlerNETLogon, both when its box loses focus and
' again on save. That check also stores the decoded Active flag in _Active, which the save step
' passes back through HashString. The new and confirmation boxes are validated live as they
' change. On save the new text must match, pass CommonMethods.CheckPasswordStandard and be
' accepted by ChangeHandlerActivation before the window closes, with each failure shown in the
' message text beside the relevant box.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.XtraRichEdit.Model
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Partial Public Class ChangePasswordDialog
    Inherits Window

    Implements IDialog

#Region "Interface Routines"

    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        ' The caption carries the handler name, so the user can see whose password is being
        ' changed.
        Dialog.FormHeaderCaption.Text = "Change Password" + " (" + CurrentUser.msCurrentHandler + " )"
    End Sub

#End Region

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing

        KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    ''' <summary>
    ''' Holds the Active column of the first GetHandlerNETLogon row after Active() has turned it
    ''' into "Yes" or "No". Only VerifyOldPassword sets it, so btnSave_Click must run that check
    ''' before reading it.
    ''' </summary>
    Private _Active As String

    Private Sub passwordConfirm_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        ' Clears the message as soon as both boxes hold the same text and otherwise keeps
        ' prompting, so it also prompts while the confirmation is only partly typed.
        If Equals(NewPasswordBox.Text, PBConfirmPwd.Text) Then
            txtErrorMessage.Text = ""
            Exit Sub
        End If
        txtErrorMessage.Text = "Please verify your password"
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        If String.IsNullOrEmpty(PBOldPwd.Text) Then
            txtoldPsw.Text = "Please enter the old password"
            Exit Sub
        End If
        ' Besides checking the old password, this call fills _Active, which the hashing further
        ' down depends on.
        If Not VerifyOldPassword() Then
            Exit Sub
        End If
        ' VerifyOldPassword clears txtoldPsw on success, so this test passes whenever the check
        ' above returned True.
        If String.IsNullOrEmpty(txtoldPsw.Text) Then
            If String.IsNullOrEmpty(NewPasswordBox.Text) Then
                NewPasswordMessage.Text = "Please enter the password"
                Exit Sub
            End If
            ' Continues only when no policy message is still pending from
            ' PBNewPwd_EditValueChanged.
            If String.IsNullOrEmpty(NewPasswordMessage.Text) Then
                If Not String.IsNullOrEmpty(NewPasswordBox.Text) Then
                    NewPasswordMessage.Text = ""
                ElseIf Not String.IsNullOrEmpty(txtErrorMessage.Text) Then
                    Exit Sub
                End If

                If Not Equals(NewPasswordBox.Text, PBConfirmPwd.Text) Then
                    txtErrorMessage.Text = "Please verify your password"
                    Exit Sub
                End If
                txtErrorMessage.Text = ""

                ' Both values use the handler name as the second HashString argument, the same
                ' pairing that VerifyOldPassword and Active() use when reading stored values.
                Dim sPassword As String = HashString(PBConfirmPwd.Text, CurrentUser.msCurrentHandler)
                Dim sActive As String = HashString(Me._Active, CurrentUser.msCurrentHandler)

                Dim li As List(Of String) = New List(Of String)
                li.Add(KHSkin.GetResourceString("OkButton"))
                ' The policy is checked again here because the live check skips texts one
                ' character long.
                If CommonMethods.CheckPasswordStandard(NewPasswordBox.Password) Then

                    Dim isPasswordUsedRecently As Integer = DBCode.ExecuteNonQueryStayConnected("ChangeHandlerActivation", _
                       New String() {CurrentUser.msCurrentHandler, sActive, sPassword, ""})
                    ' A result of -1 from ChangeHandlerActivation is reported as a recently used
                    ' password, and the dialog stays open so another can be chosen.
                    If CType(isPasswordUsedRecently, Integer) = -1 Then
                        Dim result = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RecentlyUsedPasswordError"), ResCode.GetResourceString("ResetPasswordErrorHeader"), MessageDialog.IconType.Exclamation, li, Nothing, 1)
                        Exit Sub

                    End If

                Else
                    NewPasswordMessage.Text = ResCode.GetResourceString("RequiredPasswordPolicy")
                    ' The info button gives access to the full policy text through btnInfo_Click.
                    btnInfo.Visibility = Visibility.Visible
                    Exit Sub
                End If

                ' Closing is reached only after every check above has passed.
                Close()

            End If
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub PBOldPwd_LostFocus(sender As Object, e As RoutedEventArgs) Handles PBOldPwd.LostFocus
        If String.IsNullOrEmpty(PBOldPwd.Text) Then
            txtoldPsw.Text = "Please enter the old password"
            Exit Sub
        End If
        VerifyOldPassword()
    End Sub

    Private Function VerifyOldPassword() As Boolean
        ' Active() must return at least one row for the handler, because Rows(0) on an empty table
        ' throws.
        Dim currentUserAndPasswordDS As DataTable = Active()
        Dim sPassword As String = HashString(PBOldPwd.Text, CurrentUser.msCurrentHandler)
        _Active = currentUserAndPasswordDS.Rows(0)("Active").ToString
        ' The stored Password column is compared with HashString of the typed text, so plain text
        ' is never compared.
        If Not Equals(currentUserAndPasswordDS.Rows(0)("Password"), sPassword) Then
            txtoldPsw.Text = ResCode.GetResourceString("OldPasswordIncorrect")
            Return False
        End If
        txtoldPsw.Text = ""
        Return True
    End Function

    Private Sub MaintainChangePassword_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the window the same way Cancel does, without saving.
        If e.Key = Key.Escape Then
            Close()

        End If
    End Sub

    Private Function Active() As DataTable

        ' Loads the handler's logon row and rewrites its encoded Active and Supervisor flags and
        ' marker columns as plain "Yes" or "No".
        Dim ds As DataTable = DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerNETLogon", New String() {CurrentUser.msCurrentHandler}).Tables(0)
        For Each row In ds.Rows
            ' Active counts as "Yes" only if it equals HashString("Yes", handler); any other
            ' stored value, including empty, becomes "No".
            If row("Active") = HashString("Yes", CurrentUser.msCurrentHandler) Then
                row("Active") = "Yes"
            Else
                row("Active") = "No"
            End If
            ' Supervisor uses the handler name with "Supervisor" appended as the second argument,
            ' so its stored value differs from Active's even though both encode "Yes".
            If row("Supervisor") = HashString("Yes", CurrentUser.msCurrentHandler & "Supervisor") Then
                row("Supervisor") = "Yes"
            Else
                row("Supervisor") = "No"
            End If

            ' This runs after Supervisor has been decoded, so the marker rules below see "Yes" or
            ' "No". ReadOnly is cleared so the assignments are allowed.
            For Each oDC As DataColumn In ds.Columns
                oDC.ReadOnly = False
                If Not String.IsNullOrEmpty(row(oDC.ColumnName)) Then
                    ' ***NULL*** and ***NO*** both take the row's Supervisor value, so for a
                    ' supervisor every such column reads "Yes". ***YES*** always becomes "Yes",
                    ' and any other value is left unchanged.
                    If row(oDC.ColumnName).ToString = "***NULL***" Then
                        If row("Supervisor") = "Yes" Then
                            row(oDC.ColumnName) = "Yes"
                        Else
                            row(oDC.ColumnName) = "No"
                        End If

                    ElseIf row(oDC.ColumnName).ToString = "***YES***" Then
                        row(oDC.ColumnName) = "Yes"

                    ElseIf row(oDC.ColumnName).ToString = "***NO***" Then
                        If row("Supervisor") = "Yes" Then
                            row(oDC.ColumnName) = "Yes"

                        Else
                            row(oDC.ColumnName) = "No"
                        End If

                    End If
                End If
            Next

        Next
        Return ds
    End Function
    Private Sub PBNewPwd_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        NewPasswordMessage.Text = String.Empty
        btnInfo.Visibility = Visibility.Hidden
        ' A one-character entry such as "a" shows no policy message. From "ab" onward every change
        ' is checked.
        If NewPasswordBox.Text.Length > 1 Then
            If Not CommonMethods.CheckPasswordStandard(NewPasswordBox.Password) Then
                NewPasswordMessage.Text = ResCode.GetResourceString("RequiredPasswordPolicy")
                btnInfo.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Sub btnInfo_Click(sender As Object, e As RoutedEventArgs)
        ' The tooltip is set only on the first click, and each click also shows the policy text in
        ' a message dialog.
        btnInfo.ToolTip = ResCode.GetResourceString("PasswordInfo")
        Dim li As List(Of String) = New List(Of String)
        li.Add(KHSkin.GetResourceString("OkButton"))
        Dim result = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PasswordInfo"), ResCode.GetResourceString("PolicyRequirement"), MessageDialog.IconType.Information, li, Nothing, 1)

    End Sub


End Class
