' Asks for a handler code and password to approve releasing high-value cheques, and closes with
' Cancelled False only when the credentials check out and the handler is either flagged as a
' supervisor or authorised for the "Release High Value Cheques" group. The OK handler normalises
' the code, rejects blank input and loads the handler's stored password, active and supervisor
' values. It then runs the activation, active and password checks in that order before the two
' authority checks. Callers read Cancelled after the window closes. Failures show a message and
' leave the window open, except an empty table set, which just returns.
Imports System.Windows

Public Class ChequeReleaseApprovalWindow
    Implements IDialog

    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' Starts False and is changed only by HandleAccepted and HandleCancel.
    ''' </summary>
    Public Property Cancelled As Boolean = False Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' Set before Close so the flag is final when the caller resumes.
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtHandlerCode.Text = CurrentUser.msCurrentHandler
        ' Called last so the window handed to dcLoad.DoLoaded already shows the current handler
        ' code.
        dcLoad.DoLoaded(Me)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        Dim thisHandler As String = txtHandlerCode.Text
        ' The check is case-insensitive, so "SupportDesk" and "admin" both become the stored code
        ' ADM; any other code is only upper-cased, so "jb1" is looked up as "JB1".
        If thisHandler.ToLower = "supportdesk" Then
            thisHandler = "ADM"
        ElseIf thisHandler.ToLower = "admin" Then
            thisHandler = "ADM"
        End If
        thisHandler = thisHandler.ToUpper

        If LoginInsufficientData(thisHandler) Then Exit Sub

        Dim sCheckPassword As String = ""
        Dim sActive As String = ""
        Dim sSupervisor As String = ""

        Dim dsTemp As DataSet = Nothing
        Try
            dsTemp = DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerNETLogon", thisHandler)
            ' No result table at all ends the click without a message; an empty table instead
            ' leaves the password blank and falls through to the generic logon-problem message.
            If dsTemp.Tables.Count = 0 Then
                Exit Sub
            End If
            If dsTemp.Tables(0).Rows.Count = 0 Then
                sCheckPassword = ""
                sActive = ""
                sSupervisor = ""
            Else
                sCheckPassword = dsTemp.Tables(0).Rows(0)("Password").ToString
                sActive = dsTemp.Tables(0).Rows(0)("Active").ToString
                sSupervisor = dsTemp.Tables(0).Rows(0)("Supervisor").ToString
            End If
        Catch ex As Exception
            Dim errButts As New List(Of String)
            errButts.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Me, ex.Message, ResCode.GetResourceString("LogonProblemsHeader"), MessageDialog.IconType.Exclamation, errButts, Nothing, 1)
            Exit Sub
        End Try
        Try
            ' A failed dispose is ignored because the needed values are already held as strings.
            dsTemp.Dispose()
        Catch ex As Exception
        End Try
        If Not sCheckPassword = "" Then
            If LoginCheckWork(thisHandler, sCheckPassword, sActive) Then Exit Sub
            ' Supervisor status is stored as a hash of "Yes" keyed by the code plus "Supervisor".
            ' A match accepts at once; otherwise the group-authorisation query must return
            ' non-zero.
            If HashString("Yes", thisHandler & "Supervisor") = sSupervisor Then
                HandleAccepted()
                Exit Sub
            End If
            'Might not be Supervisor but does it have the right group
            If DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", thisHandler, "Release High Value Cheques") <> 0 Then
                HandleAccepted()
                Exit Sub
            End If
        End If

        ' Reached when no stored password exists or neither authority check passed.
        Dim butts As New List(Of String)
        Dim lb As New List(Of String)

        butts.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
        lb.Add(Nothing)

        Dim result = ShowMessage(Me, ResCode.GetResourceString("LogonProblems"), ResCode.GetResourceString("LogonProblemsHeader"), MessageDialog.IconType.Exclamation, butts, lb, 1)

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    ''' <summary>
    ''' Returns True whenever the code or password is blank, so the caller stops either way. The
    ''' dialog answer only decides whether the password box is cleared and the blank field focused;
    ''' results 0 and 2 leave the box as it is.
    ''' </summary>
    Private Function LoginInsufficientData(sHandler As String) As Boolean
        If sHandler.Trim = "" Or txtPassword.Password.Trim = "" Then
            Dim likes As New List(Of String)
            likes.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            likes.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
            Dim result = ShowMessage(Me, ResCode.GetResourceString("PasswordBlank"), ResCode.GetResourceString("PasswordBlankHeader"), MessageDialog.IconType.Question, likes, Nothing, 1)
            If result = 0 OrElse result = 2 Then
                Return True
            Else
                txtPassword.Password = ""
                If sHandler.Trim = "" Then
                    txtHandlerCode.Focus()
                Else
                    txtPassword.Focus()
                End If
                Return True
            End If
        Else
            Return False
        End If
    End Function


    Private Function LoginPendingActivation(sHandler As String, sWork2 As String) As Boolean
        ' An Active value equal to the hash of "No" for this handler marks the account as not yet
        ' activated.
        If sWork2 = HashString("No", sHandler) Then
            Dim likes As New List(Of String)
            likes.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim result = ShowMessage(Me, ResCode.GetResourceString("HandlerActivationPending"), ResCode.GetResourceString("HandlerActivationPendingHeader"), MessageDialog.IconType.Exclamation, likes, Nothing, 1)
            Return True
        End If
        Return False
    End Function

    Private Function LoginCheckWork(sHandler As String, sWork As String, sWork2 As String) As Boolean
        If LoginPendingActivation(sHandler, sWork2) Then Return True

        ' Non-ADM handlers must have Active equal to the hash of "Yes"; ADM skips this test but
        ' still needs the right password.
        Dim thisPsword = HashString("Yes", sHandler)
        If Not sHandler = "ADM" Then
            If Not thisPsword = sWork2 Then
                Dim likes As New List(Of String)
                Dim desc As New List(Of String)
                likes.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                desc.Add(Nothing)
                Dim result = ShowMessage(Me, ResCode.GetResourceString("LogonProblems"), ResCode.GetResourceString("LogonProblemsHeader"), MessageDialog.IconType.Exclamation, likes, desc, 1)
                Return True
            End If
        End If

        ' The typed password is hashed with the handler code and compared with the stored value; a
        ' True result from this function means a message was shown and the login must stop.
        thisPsword = HashString(txtPassword.Password, sHandler)

        If Not sWork = thisPsword Then
            ' A wrong password closes the database connection before the message is shown.
            DBCode.CloseDBConnection()
            Dim likes As New List(Of String)
            Dim desc As New List(Of String)
            likes.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            desc.Add(Nothing)
            Dim result = ShowMessage(Me, ResCode.GetResourceString("LogonProblems"), ResCode.GetResourceString("LogonProblemsHeader"), MessageDialog.IconType.Exclamation, likes, desc, 2)
            Return True
        End If
        Return False
    End Function

    Private Sub ChequeReleaseApproval_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' On activation, focus moves to the password box unless the handler box already has focus.
        If txtHandlerCode.IsFocused = True Then Exit Sub
        txtPassword.Focus()
    End Sub
End Class
