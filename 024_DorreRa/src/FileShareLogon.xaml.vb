' Shows a file-share logon dialog for one handler and server and returns the entered credentials.
' The caller builds it with the server object that will test the login, and can preset Username,
' Password, ForPurpose and NoValidation before showing it. OK goes through HandleAccepted and
' Cancel goes through HandleCancel, and both set Cancelled before closing. With NoValidation the
' typed values are only kept. Otherwise they are checked with the server's Login, and only a
' successful login stores them encrypted in the database and closes the dialog.
Imports System.Windows
Imports System.Windows.Markup
Partial Public Class LogonDialog
    Implements IDialog
    Public Enum FileShareLogonPurpose
        DefaultPurpose
        LinkInvite
    End Enum

    Public Property NoValidation As Boolean = False
    Public WriteOnly Property ForPurpose As FileShareLogonPurpose
        Set(value As FileShareLogonPurpose)
            mnPurpose = value
            ' Only LinkInvite changes the window, by showing the link message and using the
            ' credentials prompt as both the window title and the form header. DefaultPurpose
            ' leaves the designer text as it is.
            If mnPurpose = FileShareLogonPurpose.LinkInvite Then
                tbLinkMessage.Visibility = Windows.Visibility.Visible
                Me.Title = ResCode.GetResourceString("FileSharingPleaseProvideCredentials")
                dcLoad.FormHeaderCaption.Text = Me.Title
            End If
        End Set
    End Property
    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
    Private msHandler As String
    Private mnServerID As Integer
    Private msUsername As String
    Public Property Username As String
        Get
            Return msUsername
        End Get
        Set(value As String)
            msUsername = value
            ' Any failure while writing to the text box is swallowed, so the backing field still
            ' keeps the value and the getter returns it.
            Try
                tbUsername.Text = value
            Catch
            End Try
        End Set
    End Property
    Private msPassword As String
    Public Property Password As String
        Get
            Return msPassword
        End Get
        Set(value As String)
            msPassword = value
            ' Like Username, the field keeps the value even if the password box cannot be set.
            Try
                tbPassword.Password = value
            Catch
            End Try
        End Set
    End Property

    Private moServer As KHFileShare.iKHShare
    Private mnPurpose As FileShareLogonPurpose = FileShareLogonPurpose.DefaultPurpose
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' This path skips moServer entirely, so the caller receives the typed credentials without
        ' any check and nothing is saved.
        If NoValidation Then
            msUsername = tbUsername.Text
            msPassword = tbPassword.Password
            Cancelled = False
            Me.Close()
            Exit Sub
        End If
        ' The credentials are pushed onto the shared server object before Login, so that object
        ' holds the typed values even when the login fails.
        moServer.Username = tbUsername.Text
        moServer.Password = tbPassword.Password
        ' When the login fails, the dialog stays open and Cancelled is not touched, which lets the
        ' user correct the entry and press OK again.
        If moServer.Login Then
            msUsername = tbUsername.Text
            msPassword = tbPassword.Password
            ' Username and password are encrypted separately and saved against this handler and
            ' server ID, with the ID passed as text.
            DBCode.ExecuteNonQueryStayConnected("FileSharingAddHandlerCredentials", {msHandler, mnServerID.ToString, Encryption.Encrypt(tbUsername.Text), Encryption.Encrypt(tbPassword.Password)})
            Cancelled = False
            Me.Close()
        End If
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    Public Sub New(sHandler As String, nServerID As Integer, sServer As String, sServerType As String, oServer As KHFileShare.iKHShare)
        ' This call is required by the designer.
        InitializeComponent()
        ' These fields are consumed later by HandleAccepted to reach the server and to key the
        ' saved credentials.
        msHandler = sHandler
        mnServerID = nServerID
        moServer = oServer
        ' InitializeComponent has to run before this point, because the text boxes only exist
        ' after it.
        tbServer.Text = sServer
        tbServerType.Text = sServerType
        dcLoad.DoLoaded(Me)
    End Sub
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub
End Class
