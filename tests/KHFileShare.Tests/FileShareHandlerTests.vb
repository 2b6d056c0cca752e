Imports KHFileShare
Imports Xunit

''' <summary>
''' The file-sharing set-up and logon jobs: a server's share is opened by name for its type, and
''' signing in asks the program for the OAuth2 code before anything is sent.
''' </summary>
Public Class FileShareHandlerTests
    Implements IDisposable

    Private ReadOnly msName As String = "srv" & Guid.NewGuid.ToString("N")

    Public Sub Dispose() Implements IDisposable.Dispose
        If FileShareHandler.FileShares.ContainsKey(msName) Then FileShareHandler.FileShares(msName).Kill()
    End Sub

    <Fact>
    Public Sub AShareFileServerIsRegisteredByNameNotSignedInAndReplacedThenForgottenByKill()
        Dim oFirst = FileShareHandler.GetDisconnectedFileShare("acct", "sharefile.eu", msName, "Citrix ShareFile", 1, "", "id1", "secret1")
        Assert.Same(oFirst, FileShareHandler.FileShares(msName))
        Assert.True(oFirst.FileShareConnection.Expired)
        Assert.Equal("sharefile.eu", oFirst.FileShareConnection.Domain)
        Assert.Equal("id1", oFirst.FileShareConnection.ClientID)

        Dim oSecond = FileShareHandler.GetDisconnectedFileShare("acct", "sharefile.eu", msName, "Citrix ShareFile", 1, "", "id2", "secret2")
        Assert.Same(oSecond, FileShareHandler.FileShares(msName))

        oSecond.Kill()
        Assert.False(FileShareHandler.FileShares.ContainsKey(msName))
        Assert.Null(oSecond.FileShareConnection)
    End Sub

    <Fact>
    Public Sub AServerTypeNoClientServesIsRefusedAndNotRegistered()
        Assert.Throws(Of NotSupportedException)(Function() FileShareHandler.GetDisconnectedFileShare("h", "d", msName, "Unknown portal", 9, "", "", ""))
        Assert.False(FileShareHandler.FileShares.ContainsKey(msName))
    End Sub

    <Fact>
    Public Sub LoginAsksTheConnectionsHandlerThenTheSharedOneAndFailsWithoutACode()
        Dim oShare = FileShareHandler.GetDisconnectedFileShare("acct", "sharefile.com", msName, "Citrix ShareFile", 1, "", "my id", "secret")
        oShare.FileShareConnection.Username = "user@example.org"
        oShare.FileShareConnection.Password = "pw"
        Dim colAsked As New List(Of String)
        Dim sURL As String = Nothing
        Dim oOwn As AuthorisationKeyHandler = Sub(u, n, p, ByRef c)
                                                  colAsked.Add("own:" & n & ":" & p)
                                                  sURL = u
                                              End Sub
        Dim oShared As AuthorisationKeyHandler = Sub(u, n, p, ByRef c) colAsked.Add("shared")
        AddHandler oShare.FileShareConnection.GetAuthorisationKey, oOwn
        AddHandler FileShareHandler.GetAuthorisationKey, oShared
        Try
            Assert.False(oShare.FileShareConnection.Login())
        Finally
            RemoveHandler FileShareHandler.GetAuthorisationKey, oShared
        End Try
        Assert.Equal({"own:user@example.org:pw", "shared"}, colAsked.ToArray)
        Assert.StartsWith("https://acct.sharefile.com/oauth/authorize?response_type=code&client_id=my%20id&redirect_uri=", sURL)
        Assert.True(oShare.FileShareConnection.Expired)
    End Sub

    <Fact>
    Public Sub ACodeTheServerDoesNotTakeLeavesTheSessionClosed()
        ' The token request goes to a port where nothing listens, as when the server cannot be reached.
        Dim oShare = FileShareHandler.GetDisconnectedFileShare("127.0.0", "1:1", msName, "Citrix ShareFile", 1, "", "id", "secret")
        oShare.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.ProxyDont
        AddHandler oShare.FileShareConnection.GetAuthorisationKey, Sub(u, n, p, ByRef c) c = "code123"
        Assert.False(oShare.FileShareConnection.Login())
        Assert.True(oShare.FileShareConnection.Expired)
        Assert.Null(oShare.FileShareConnection.SharingRootFolder())
    End Sub
End Class
