Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Lets a user log on to a server and database given to the constructor, which also shows them in
''' the form. The login button passes the server text, user and password to IManageHandler.Logon. A
''' null or empty result shows a failure message and keeps the window open. Any other result stores
''' the user ID and password, sets Cancelled to False and closes the window. A masked password box
''' and a plain text box mirror each other, and clicking the image swaps which one is visible.
''' </summary>
Public Class IManageCredentials
#Region "Public Properties"
    ''' <summary>
    ''' Starts as True, so a window closed without a successful logon reports itself as cancelled.
    ''' </summary>
    Public Property Cancelled As Boolean = True
    Public Property UserID As String = String.Empty
    Public Property Password As String = String.Empty
#End Region
#Region "Private Variables"
    Private msServer As String = String.Empty
    Private msDatabase As String = String.Empty
    Private msCurrentUser As String = String.Empty
    Private msCurrentPassword As String = String.Empty
#End Region
#Region "Events"
    ''' <summary>
    ''' Swaps the masked and plain boxes and focuses the one now shown. Opacity 0.65 marks the plain
    ''' view and 0.25 the masked one. Both boxes hold the same text, so switching keeps what was
    ''' typed.
    ''' </summary>
    Private Sub ShowPassword(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        If tbLoginPassword.Visibility = Visibility.Visible Then
            tbLoginViewPassword.Visibility = Visibility.Visible
            tbLoginPassword.Visibility = Visibility.Hidden
            imgShowPassword.Opacity = 0.65
            tbLoginViewPassword.Focus()
        Else
            tbLoginPassword.Visibility = Visibility.Visible
            tbLoginViewPassword.Visibility = Visibility.Hidden
            imgShowPassword.Opacity = 0.25
            tbLoginPassword.Focus()
        End If
    End Sub
#End Region
#Region "Constructors and Destructors"
    Public Sub New(ByVal sIManageServer As String, ByVal sIManageDatabase As String)
        ' This call is required by the designer.
        InitializeComponent()

        Me.tbLoginServer.Text = sIManageServer
        Me.msServer = sIManageServer
        Me.tbLoginDatabase.Text = sIManageDatabase
        Me.msDatabase = sIManageDatabase
    End Sub
#End Region
#Region "Button Events"
    Private Sub btnLogin_Click(sender As Object, e As RoutedEventArgs) Handles btnLogin.Click
        If tbLoginServer.Text.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
            MsgBox("Not supported in .NET Framework 4.0. Please upgrade to a newer Operating System.")
            Return
        End If

        ' Only whether Logon returns null or empty matters here; its returned text is not kept.
        If String.IsNullOrEmpty(IManageHandler.Logon( _
                                tbLoginServer.Text, _
                                tbLoginUser.Text, _
                                tbLoginPassword.Password)) = True Then

            Dim buttonNames As List(Of String) = New List(Of String)
            buttonNames.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim resultStrLogout As String = String.Empty
            resultStrLogout = ResCode.GetResourceString("IManageLoginFailed", resultStrLogout)
            Globals.ShowMessage(Windows.Window.GetWindow(Me), resultStrLogout, ResCode.GetResourceString("IManageLoginHeader"), MessageDialog.IconType.Critical, buttonNames, Nothing, 1)
        Else
            Me.Cancelled = False
            Me.UserID = tbLoginUser.Text
            Me.Password = tbLoginPassword.Password
            Me.Close()
        End If
    End Sub
#End Region
#Region "Password Events"
    Private Sub tbLoginPassword_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles tbLoginPassword.PasswordChanged
        ' Each handler writes only when the two values differ, so once they match the other
        ' handler's change event does not bounce the value back again.
        If Not tbLoginViewPassword.Text = tbLoginPassword.Password Then
            tbLoginViewPassword.Text = tbLoginPassword.Password
        End If
    End Sub
    Private Sub tbLoginViewPassword_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbLoginViewPassword.TextChanged
        If Not tbLoginPassword.Password = tbLoginViewPassword.Text Then
            tbLoginPassword.Password = tbLoginViewPassword.Text
        End If
    End Sub
#End Region

End Class
