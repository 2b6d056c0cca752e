' Keeps the current handler's file-sharing state and drives two-way synchronisation between a
' matter's local document folders and folders on remote share servers, which are reached through
' KHFileShare.FileShareHandler connections. Login and enabled state are cached in shared
' dictionaries and flags. CheckFileSharingLogons and CheckFileSharing fill them lazily,
' FileSharingEnabled and FileSharingLoggedIn read them, and Reset or HardReset clear them.
' ShareFolderToggle builds or checks the root, client, matter and folder levels on each mapped
' server, then calls LaunchSynchronizeFolderShares, which runs SynchronizeFolderShares on a worker
' thread, at most one tracked per matter code, exchanging progress and questions with
' FileShareSyncWindow through per-thread parameters. The remaining methods act on folders already
' shared: requesting files, notifying people, sending link invitations, opening folder or
' permission pages, and deleting or renaming server copies when local documents change.
Option Strict Off

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Xml
Imports KHNetworkSecurity
Imports KHSkins

Public Class FileSharingGlobals

    ''' <summary>
    ''' Declares the shell call used by GetDownloadsFolder. The GUID is marshalled as a pointer to
    ''' the structure, and on success the function returns, through pszPath, a string buffer that
    ''' the caller must free with FreeCoTaskMem.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shell32.dll")>
    Private Shared Function SHGetKnownFolderPath(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStruct)> rfid As Guid, dwFlags As UInt32, hToken As System.IntPtr, ByRef pszPath As IntPtr) As Int32
    End Function

    ''' <summary>
    ''' Per document-folder ID, whether CheckFileSharingLogons has already run its check. A True
    ''' entry short-circuits later checks until Reset sets it back to False. CheckFileSharingLogons
    ''' adds the matching moFileSharingLoggedIn entry before it sets True here, so a True entry
    ''' always has a login result beside it for FileSharingLoggedIn to read.
    ''' </summary>
    Private Shared moFileSharingLogonsChecked As New Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' Per document-folder ID, the cached outcome of the last logon check. Folder 0 acts as the
    ''' fallback: a folder whose own lookup finds no logons copies folder 0's result. Reset leaves
    ''' these values in place and only HardReset discards them.
    ''' </summary>
    Private Shared moFileSharingLoggedIn As New Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' Set once CheckFileSharing has asked whether logons exist for folder 0, so the
    ''' FileSharingEnabled getter queries at most once between resets.
    ''' </summary>
    Private Shared mbFileSharingEnabledChecked As Boolean = False
    ''' <summary>
    ''' Whether file sharing counts as switched on. CheckFileSharing seeds it from the folder-0
    ''' logon check, and CheckFileSharingLogons can later overwrite it with the login result of the
    ''' folder it checked, turning sharing on as well as off.
    ''' </summary>
    Private Shared mbFileSharingEnabled As Boolean = False
    ''' <summary>
    ''' Sync worker threads keyed by matter code, reached only through moSync and
    ''' EndSynchronizeFolderShares. An entry can hold Nothing after moSync is set to Nothing; the
    ''' getter removes such an entry the next time it reads that matter.
    ''' </summary>
    Private Shared moSyncThreads As New Dictionary(Of String, Thread)

    ''' <summary>
    ''' Resolves to the sync thread of whichever matter is current in the main window at the moment
    ''' of the call, so the same property refers to different threads as the user switches matters.
    ''' </summary>
    Private Shared Property moSync As Thread
        Get
            Dim MatterCode As String = oMainWindow.moCurrentMatter.MatterCode

            If moSyncThreads.ContainsKey(MatterCode) Then
                ' A Nothing entry is treated as absent and dropped here, which is how the
                ' placeholder left by setting moSync to Nothing gets cleaned up.
                If moSyncThreads.Item(MatterCode) Is Nothing Then
                    moSyncThreads.Remove(MatterCode)
                    Return Nothing
                End If

                Return moSyncThreads.Item(MatterCode)
            End If

            Return Nothing
        End Get
        Set(ByVal value As Thread)
            Dim MatterCode As String = oMainWindow.moCurrentMatter.MatterCode

            ' Replacing the entry for the same matter first stops its old thread: a live thread is
            ' aborted, with any exception from Abort ignored, and the entry is removed.
            ' Dictionary.Add throws on an existing key, so the removal in every branch is what
            ' lets the Add below succeed.
            If moSyncThreads.ContainsKey(MatterCode) Then
                If moSyncThreads.Item(MatterCode) Is Nothing Then
                    moSyncThreads.Remove(MatterCode)
                ElseIf moSyncThreads.Item(MatterCode).IsAlive Then
                    Try
                        moSyncThreads.Item(MatterCode).Abort()
                    Catch
                    End Try
                    moSyncThreads.Remove(MatterCode)
                Else
                    moSyncThreads.Remove(MatterCode)
                End If
            End If

            ' Adds the value even when it is Nothing; that placeholder is what the getter later
            ' removes.
            moSyncThreads.Add(MatterCode, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the file-system path of the known folder whose GUID is parsed below, or an empty
    ''' string if parsing fails. The HRESULT of the shell call is not examined, and PtrToStringUni
    ''' turns a zero pointer into Nothing, so a caller can receive Nothing as well as an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetDownloadsFolder() As String
        Dim sRet As String = String.Empty
        Dim gFolderGUID As System.Guid
        Dim ptrPath As IntPtr

        If System.Guid.TryParse("{374DE290-123F-4565-9164-39C4925E467B}", gFolderGUID) Then
            ' A zero token asks for the folder of the user running the process; the flag value is
            ' passed through as given.
            SHGetKnownFolderPath(gFolderGUID, &H4000, System.IntPtr.Zero, ptrPath)
            sRet = System.Runtime.InteropServices.Marshal.PtrToStringUni(ptrPath)
            ' The shell allocates the path buffer with the COM task allocator, so it is released
            ' with FreeCoTaskMem only after its text has been copied into a managed string;
            ' freeing it first would leave PtrToStringUni reading released memory.
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(ptrPath)
        End If

        Return sRet
    End Function

    ''' <summary>
    ''' Lazy flag: the first read runs CheckFileSharing for the current handler and later reads
    ''' return the cached value until Reset or HardReset clears mbFileSharingEnabledChecked. The
    ''' setter does not mark the value as checked, so a value assigned before the first read is
    ''' overwritten by that read.
    ''' </summary>
    Public Shared Property FileSharingEnabled As Boolean
        Get
            If Not mbFileSharingEnabledChecked Then
                CheckFileSharing(CurrentUser.msCurrentHandler)
            End If
            Return mbFileSharingEnabled
        End Get
        Set(ByVal value As Boolean)
            mbFileSharingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached login state for a document folder, running the prompting check first when
    ''' the folder has never been checked or was reset. The final lookup relies on
    ''' CheckFileSharingLogons creating the moFileSharingLoggedIn entry before any of its exits.
    ''' Example: the first call for folder 12 adds checked(12) as False, runs the check, and returns
    ''' loggedIn(12), which may have been copied from folder 0.
    ''' </summary>
    Public Shared Function FileSharingLoggedIn(ByVal nDocFolderID As Integer) As Boolean
        If Not moFileSharingLogonsChecked.ContainsKey(nDocFolderID) Then
            moFileSharingLogonsChecked.Add(nDocFolderID, False)
        End If
        If Not moFileSharingLogonsChecked.Item(nDocFolderID) Then
            CheckFileSharingLogons(CurrentUser.msCurrentHandler, nDocFolderID)
        End If
        Return moFileSharingLoggedIn.Item(nDocFolderID)
    End Function

    ''' <summary>
    ''' Works out whether the handler has logons for a document folder and records the result,
    ''' falling back to folder 0 when the folder has none of its own. Only an unchecked folder is
    ''' processed; a checked one returns at once. With bWithPrompt False, as on the sync worker
    ''' thread, no dialog appears and an unsuccessful folder-0 result is left unchecked so the next
    ''' call tries again. With prompting, the user is asked whether to be reminded later or have
    ''' sharing switched off.
    ''' </summary>
    Public Shared Sub CheckFileSharingLogons(ByVal sHandler As String,
                                             ByVal nDocFolderID As Integer,
                                             ByVal bWithPrompt As Boolean)

        If Not moFileSharingLogonsChecked.ContainsKey(nDocFolderID) Then
            moFileSharingLogonsChecked.Add(nDocFolderID, False)
        End If

        If Not moFileSharingLogonsChecked.Item(nDocFolderID) Then
            ' The logged-in entry is created before the checked flag is set, which keeps the rule
            ' that every checked folder has a result FileSharingLoggedIn can read.
            If Not moFileSharingLoggedIn.ContainsKey(nDocFolderID) Then
                moFileSharingLoggedIn.Add(nDocFolderID, False)
            End If

            moFileSharingLogonsChecked.Item(nDocFolderID) = True

            ' A Nothing result counts as having no usable logons for this folder. A non-Nothing
            ' result is not used directly; the two-argument lookup below decides the outcome from
            ' its count.
            Dim dataCredentials = FENDAREXHandlerLogon.GetFENDAREXHandlerLogons(sHandler, nDocFolderID, bWithPrompt)

            If dataCredentials Is Nothing Then
                moFileSharingLoggedIn.Item(nDocFolderID) = False
                If nDocFolderID <> 0 Then
                    ' This runs the same check for folder 0, prompting only when this call may.
                    ' Folder 0 never recurses further, because of the nDocFolderID <> 0 tests.
                    CheckFileSharingLogons(sHandler, 0, bWithPrompt)
                    ' Copies folder 0's result but leaves this folder's checked flag True, so
                    ' later calls reuse the copied value until Reset. The empty-list branch below
                    ' copies folder 0's checked flag as well.
                    moFileSharingLoggedIn.Item(nDocFolderID) = moFileSharingLoggedIn.Item(0)
                    Exit Sub
                End If
            Else
                ' Any logon at all in the second lookup means logged in. Example: a list of one
                ' logon for folder 7 gives True; an empty list for folder 7 defers to folder 0 and
                ' copies both its result and its checked flag.
                If FENDAREXHandlerLogon.GetFENDAREXHandlerLogons(sHandler, nDocFolderID).Count > 0 Then
                    moFileSharingLoggedIn.Item(nDocFolderID) = True
                ElseIf nDocFolderID <> 0 Then
                    CheckFileSharingLogons(sHandler, 0, bWithPrompt)
                    moFileSharingLoggedIn.Item(nDocFolderID) = moFileSharingLoggedIn.Item(0)
                    ' Copying folder 0's checked flag means that when folder 0 was left unchecked
                    ' for a retry, this folder is retried along with it.
                    moFileSharingLogonsChecked.Item(nDocFolderID) = moFileSharingLogonsChecked.Item(0)
                    Exit Sub
                End If
            End If

            ' Only folder 0 can reach this point not logged in: any other folder has either left
            ' through the folder-0 fallback or been marked logged in. Without prompting, folder 0
            ' is simply unmarked so a later call checks it again.
            If mbFileSharingEnabled AndAlso Not moFileSharingLoggedIn.Item(nDocFolderID) Then
                If bWithPrompt Then
                    Dim btns As New List(Of String)
                    btns.Add(ResCode.GetResourceString("FileSharingLogInLater"))
                    btns.Add(ResCode.GetResourceString("FileSharingDisable"))
                    Dim nRet As Integer = ShowMessage(oMainWindow, ResCode.GetResourceString("FileSharingNotLoggedIn"), ResCode.GetResourceString("FileSharingNotLoggedInHeader"), MessageDialog.IconType.Question, btns, , 1)
                    ' A result of 1 unmarks folder 0 so the question returns on the next check and
                    ' leaves the enabled flag as it was. Any other result falls through to the
                    ' line after this block, which switches sharing off because the login result
                    ' is False.
                    If nRet = 1 Then
                        moFileSharingLogonsChecked.Item(nDocFolderID) = False
                        Exit Sub
                    End If
                Else
                    moFileSharingLogonsChecked.Item(nDocFolderID) = False
                    Exit Sub
                End If
            End If
            ' Ties the enabled flag to this folder's login result: a successful login switches
            ' sharing on even if it was off, and a failed one that gets this far switches it off.
            mbFileSharingEnabled = moFileSharingLoggedIn.Item(nDocFolderID)
        End If
    End Sub

    ''' <summary>
    ''' Prompting form of the check, used by the UI-thread methods below; the sync worker calls the
    ''' three-argument form with False instead.
    ''' </summary>
    Public Shared Sub CheckFileSharingLogons(ByVal sHandler As String,
                                             ByVal nDocFolderID As Integer)
        CheckFileSharingLogons(sHandler, nDocFolderID, True)
    End Sub

    ''' <summary>
    ''' Seeds mbFileSharingEnabled once from whether any logons exist for folder 0. After the first
    ''' call sHandler has no effect until Reset or HardReset clears the checked flag.
    ''' </summary>
    Public Shared Sub CheckFileSharing(ByVal sHandler As String)
        If Not mbFileSharingEnabledChecked Then
            mbFileSharingEnabledChecked = True
            mbFileSharingEnabled = FENDAREXHandlerLogon.AreThereFENDAREXHandlerLogons(sHandler, 0)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by LaunchSynchronizeFolderShares and performs one pass for
    ''' the matter held in the sync parameters. First, for every server the matter has a matter
    ''' mapping for, it finds or creates the root, client and matter folders where IDs are missing
    ''' and saves them. Then, for each shared folder record, it imports server files, reconciles
    ''' files known on both sides by modification time, and exports local documents the server
    ''' lacks. Each Exit Sub here, like the normal end, sets StopSyncProcess first so the window
    ''' learns the pass is over.
    ''' </summary>
    Public Shared Sub SynchronizeFolderShares()
        BusyOrNot.SetBusy()
        ' Logging in the file-share layer follows a console setting; only the exact text True
        ' turns it on, anything else, including an empty value, turns it off.
        If DBCode.moKHD.GetConsoleValue("FileSharing", "Logging") = "True" Then
            KHFileShare.FileShareHandler.mbLogging = True
        Else
            KHFileShare.FileShareHandler.mbLogging = False
        End If

        ' LaunchSynchronizeFolderShares prepared the parameters and progress slots under this
        ' thread's managed ID before starting it, so reading the ID from the current thread finds
        ' them.
        Dim nCallingThreadID As Integer = Thread.CurrentThread.ManagedThreadId

        ' Create new shares if necessary
        Dim collServerMatterFolders As Dictionary(Of Integer, FileShareMatterMapping) = FileShareMatterMapping.GetFileShareMatterMappings(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode)
        ' Client mappings are keyed by server ID like the matter mappings, so each server's matter
        ' entry can be paired with its client entry.
        Dim collServerClientFolders As Dictionary(Of Integer, FileShareClientMapping) = FileShareClientMapping.GetFileShareClientMappings(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.ClientCode)
        FileShareSyncWindow.Activity(nCallingThreadID) = "Creating newly Shared folders"
        ' Phase one walks only servers that already have a matter mapping for this matter;
        ' cancelling stops before the next server.
        For Each nServerID As Integer In collServerMatterFolders.Keys
            If FileShareSyncWindow.FileSyncParametersObject.CancelProcess Then
                Exit For
            End If
            Dim oServerMatterFolder As FileShareMatterMapping = collServerMatterFolders.Item(nServerID)
            Dim oServerClientFolder As FileShareClientMapping = Nothing
            If collServerClientFolders.ContainsKey(nServerID) Then
                oServerClientFolder = collServerClientFolders.Item(nServerID)
            Else
                ' A server with no client mapping gets an unsaved placeholder with an empty folder
                ' ID, so the client folder is searched for or created below and only then saved.
                oServerClientFolder = New FileShareClientMapping
                oServerClientFolder.ServerID = nServerID
                oServerClientFolder.ClientCode = FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.ClientCode
                oServerClientFolder.ServerFolderID = String.Empty
            End If

            Dim sServerHandlerName As String = oServerMatterFolder.ServerName
            Dim oServer As FileShareRootFolder = FileShareRootFolder.GetFileShareServer(nServerID)
            If oServer Is Nothing Then
                Continue For
            End If

            ' Checks without prompting because no dialog can be shown from this thread; a failed
            ' check is left unchecked so a later pass retries it.
            CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID, False)

            Dim oServerConnection As KHFileShare.iKHShare
            If KHFileShare.FileShareHandler.FileShares.ContainsKey(sServerHandlerName) Then
                oServerConnection = KHFileShare.FileShareHandler.FileShares(sServerHandlerName).FileShareConnection
            Else
                oServerConnection = Nothing
            End If

            ' Servers whose document folder is not logged in are skipped rather than failing the
            ' pass.
            If Not moFileSharingLoggedIn.Item(oServer.ServerDocFolderID) Then
                Continue For
            End If

            '* Get the root folder of the share
            If String.IsNullOrEmpty(oServer.ServerFolderID) Then
                ' Root discovery: when the server record has no root ID, the share's top-level
                ' children are matched by exact name against the configured root name, which
                ' defaults to a fixed value that is then saved as the setting. There is no Exit
                ' For, so if several children carry the name, the last one's ID is what ends up
                ' saved.
                Dim sRootFolderName As String = KHCommonControls.SharedProc.GetConfigurationSetting("FileSharingRootFolderName")
                If String.IsNullOrEmpty(sRootFolderName) Then
                    sRootFolderName = "Evlavel"
                    KHCommonControls.SharedProc.SetConfigurationSetting("FileSharingRootFolderName", sRootFolderName)
                End If

                For Each oRootFolder As KHFileShare.iKHShareFolder In oServerConnection.SharingRootFolder.KHChildFolders
                    If oRootFolder.KHFolderName = sRootFolderName Then
                        oServer.ServerFolderID = oRootFolder.KHFolderId
                        oServer.SaveRootFolder()
                    End If
                Next
            End If

            ' A stored matter folder ID is tested against the server; if GetFolder throws or finds
            ' nothing, the ID is cleared so the folder is found or created again below.
            If Not String.IsNullOrEmpty(oServerMatterFolder.ServerFolderID) Then
                Dim oTestFolder As KHFileShare.iKHShareFolder = Nothing
                Try
                    If oServerConnection IsNot Nothing Then
                        oTestFolder = oServerConnection.GetFolder(oServerMatterFolder.ServerFolderID)
                    End If
                Catch
                End Try
                If oTestFolder Is Nothing Then
                    oServerMatterFolder.ServerFolderID = String.Empty
                End If
            End If

            ' The matter folder, and if needed the client folder, are located or created only when
            ' no usable matter folder ID remains.
            If String.IsNullOrEmpty(oServerMatterFolder.ServerFolderID) Then
                Dim oRootFolder As KHFileShare.iKHShareFolder = Nothing
                Try
                    If oServerConnection IsNot Nothing Then
                        oRootFolder = oServerConnection.GetFolder(oServer.ServerFolderID)
                    End If
                Catch
                End Try
                ' Without a reachable root the matter folder can be neither found nor created, so
                ' the whole pass stops with the insufficient-privileges error rather than moving
                ' to the next server.
                If oRootFolder Is Nothing Then
                    FileShareSyncWindow.FileSyncParametersObject.FileSyncError = True
                    FileShareSyncWindow.FileSyncParametersObject.FileSyncErrorText = ResCode.GetResourceString("FileSharingInsufficientPrivileges")
                    FileShareSyncWindow.FileSyncParametersObject.FileSyncErrorCaption = ResCode.GetResourceString("CannotProceed")
                    FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                    Exit Sub
                End If
                Dim oServerClientFolder2 As KHFileShare.iKHShareFolder = Nothing

                ' Client folder: taken from the saved ID, otherwise searched among the root's
                ' children by the name ClientName (ClientCode), with both sides passed through
                ' MakeFilePathEvenSafer before comparing. A match is saved to the mapping at once.
                If Not String.IsNullOrEmpty(oServerClientFolder.ServerFolderID) Then
                    oServerClientFolder2 = oServerConnection.GetFolder(oServerClientFolder.ServerFolderID)
                Else
                    For Each oFoundClientFolder As KHFileShare.iKHShareFolder In oRootFolder.KHChildFolders
                        If MakeFilePathEvenSafer(oFoundClientFolder.KHFolderName) =
                           MakeFilePathEvenSafer(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.ClientName & " (" & FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.ClientCode & ")") Then
                            oServerClientFolder2 = oFoundClientFolder
                            oServerClientFolder.ServerFolderID = oServerClientFolder2.KHFolderId
                            oServerClientFolder.Save()
                            Exit For
                        End If
                    Next
                End If

                Dim oMatterFolders As KHFileShare.iKHShareFolder = Nothing
                ' The matter folder is searched only among the root's direct children, by the
                ' server's collaboration matter name when one is set, otherwise by MatterCode -
                ' MatterDescription. Example: code M100 and description Lease look for M100 -
                ' Lease. A matter folder created inside the client folder below has another name
                ' and parent, so later passes find it only through the saved ID.
                For Each oFoundMatterFolder As KHFileShare.iKHShareFolder In oRootFolder.KHChildFolders
                    If Not String.IsNullOrEmpty(oServer.ServerCollabMatter) Then
                        If MakeFilePathEvenSafer(oFoundMatterFolder.KHFolderName) =
                           MakeFilePathEvenSafer(oServer.ServerCollabMatter) Then
                            oMatterFolders = oFoundMatterFolder
                            Exit For
                        End If
                    Else
                        If MakeFilePathEvenSafer(oFoundMatterFolder.KHFolderName) =
                           MakeFilePathEvenSafer(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode & " - " & FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterDescription) Then
                            oMatterFolders = oFoundMatterFolder
                            Exit For
                        End If
                    End If
                Next

                ' Creates the client folder under the root when none was found, naming it from the
                ' main window's current matter rather than the sync parameters. If creation
                ' returns Nothing the saved ID is tried; the mapping is saved either way, keeping
                ' whatever ID it holds.
                If oServerClientFolder2 Is Nothing Then
                    oServerClientFolder2 = oServerConnection.CreateFolder(oServer.ServerFolderID, MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientName) & " (" & MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientCode) & ")", MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientName) & " (" & MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientCode) & ")")
                    If oServerClientFolder2 Is Nothing Then
                        Try
                            oServerClientFolder2 = oServerConnection.GetFolder(oServerClientFolder.ServerFolderID)
                        Catch
                        End Try
                    End If
                    If Not oServerClientFolder2 Is Nothing Then
                        oServerClientFolder.ServerFolderID = oServerClientFolder2.KHFolderId
                    End If
                    oServerClientFolder.Save()
                End If

                ' Placement for a missing matter folder: the collaboration matter name under the
                ' root when set; otherwise Description (Code) inside the client folder when its ID
                ' is known, for example Lease (M100); otherwise Code - Description under the root,
                ' for example M100 - Lease.
                If oMatterFolders Is Nothing Then
                    If Not String.IsNullOrEmpty(oServer.ServerCollabMatter) Then
                        oMatterFolders = oServerConnection.CreateFolder(oServer.ServerFolderID, oServer.ServerCollabMatter, oServer.ServerCollabMatter)
                    Else
                        If Not String.IsNullOrEmpty(oServerClientFolder.ServerFolderID) Then
                            oMatterFolders = oServerConnection.CreateFolder(oServerClientFolder.ServerFolderID, MakeFilePathEvenSafer(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterDescription) & " (" & MakeFilePathEvenSafer(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode) & ")", MakeFilePathEvenSafer(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterDescription) & " (" & MakeFilePathEvenSafer(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode) & ")")
                        Else
                            oMatterFolders = oServerConnection.CreateFolder(oServer.ServerFolderID, FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode & " - " & FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterDescription, FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode & " - " & FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterDescription)
                        End If
                    End If
                End If

                ' Only a non-empty returned ID is stored and saved, so a folder object without an
                ' ID leaves the mapping as it was.
                If oMatterFolders IsNot Nothing Then
                    If Not String.IsNullOrEmpty(oMatterFolders.KHFolderId) Then
                        oServerMatterFolder.ServerFolderID = oMatterFolders.KHFolderId
                        oServerMatterFolder.Save()
                    End If
                Else
                    ' A missing matter folder stops the pass only for servers whose
                    ' ServerDocFolderID is not 0; for 0 the loop carries on.
                    If String.IsNullOrEmpty(oServerMatterFolder.ServerFolderID) AndAlso oServer.ServerDocFolderID <> 0 Then
                        FileShareSyncWindow.FileSyncParametersObject.FileSyncError = True
                        FileShareSyncWindow.FileSyncParametersObject.FileSyncErrorText = ResCode.GetResourceString("FileSharingInsufficientPrivileges")
                        FileShareSyncWindow.FileSyncParametersObject.FileSyncErrorCaption = ResCode.GetResourceString("CannotProceed")
                        FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                        Exit Sub
                    End If
                End If
            End If

            ' Final per-server check after any creation attempt, again only when ServerDocFolderID
            ' is not 0: such a server must end with a matter folder ID, or the pass stops with the
            ' no-update message.
            If String.IsNullOrEmpty(oServerMatterFolder.ServerFolderID) AndAlso oServer.ServerDocFolderID <> 0 Then
                FileShareSyncWindow.FileSyncParametersObject.FileSyncError = True
                FileShareSyncWindow.FileSyncParametersObject.FileSyncErrorText = ResCode.GetResourceString("FileSharingNoUpdate")
                FileShareSyncWindow.FileSyncParametersObject.FileSyncErrorCaption = ResCode.GetResourceString("FileSharingNoUpdateHeader")
                FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                Exit Sub
            End If
        Next

        ' Phase two works over the matter's folder records. FolderCount and FolderItem drive the
        ' progress display, with FolderItem advanced once per record whatever happens to it.
        Dim collServerFolders As List(Of FileShareMatterFolder) = FileShareMatterFolder.GetFileShareMatterFolders(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode)
        FileShareSyncWindow.FolderCount(nCallingThreadID) = collServerFolders.Count
        FileShareSyncWindow.FolderItem(nCallingThreadID) = 0

        For Each oServerFolder As FileShareMatterFolder In collServerFolders
            FileShareSyncWindow.Activity(nCallingThreadID) = "Importing from Shared Folders"
            If FileShareSyncWindow.FileSyncParametersObject.CancelProcess Then
                Exit For
            End If

            ' Records not marked shared are only counted for progress.
            If oServerFolder.IsShared Then
                Dim oServer As FileShareRootFolder = FileShareRootFolder.GetFileShareServer(oServerFolder.ServerID)
                Dim sServerHandlerName As String = oServer.ServerName
                Dim nSiteID = oServer.SiteID
                CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID, False)
                ' With no open connection under the server's name the record is skipped.
                ' FolderItem is advanced here because Continue For jumps past the increment at the
                ' end of the loop.
                If Not KHFileShare.FileShareHandler.FileShares.ContainsKey(sServerHandlerName) Then
                    FileShareSyncWindow.FolderItem(nCallingThreadID) += 1
                    Continue For
                End If
                Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(sServerHandlerName).FileShareConnection
                'Create the share folder if necessary
                Dim oServerShareFolder As KHFileShare.iKHShareFolder = Nothing
                ' A record with no server folder ID leaves oServerShareFolder as Nothing, so the
                ' import and export below are skipped for it.
                If Not String.IsNullOrEmpty(oServerFolder.ServerFolderID) Then
                    FileShareSyncWindow.FolderName(nCallingThreadID) = oServerFolder.FolderName
                    Try
                        oServerShareFolder = oServerConnection.GetFolder(oServerFolder.ServerFolderID)
                    Catch
                    End Try
                    ' The stored folder vanished or cannot be read: the record is marked not
                    ' shared, recreation inside the matter folder is tried, and failing that an
                    ' existing child of the matter folder whose MakeFilePathEvenSafer name matches
                    ' is adopted. Only when one of these yields a folder is the record shared
                    ' again under the new ID.
                    If oServerShareFolder Is Nothing Then
                        oServerFolder.IsShared = False
                        Try
                            oServerShareFolder = oServerConnection.CreateFolder(collServerMatterFolders.Item(oServerFolder.ServerID).ServerFolderID, oServerFolder.FolderName, FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode & " - " & FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterDescription)
                        Catch
                        End Try
                        If oServerShareFolder Is Nothing Then
                            For Each oFoundMatterFolder As KHFileShare.iKHShareFolder In oServerConnection.GetFolder(collServerMatterFolders.Item(oServerFolder.ServerID).ServerFolderID).KHChildFolders
                                If MakeFilePathEvenSafer(oFoundMatterFolder.KHFolderName) =
                               MakeFilePathEvenSafer(oServerFolder.FolderName) Then
                                    oServerShareFolder = oFoundMatterFolder
                                    Exit For
                                End If
                            Next
                        End If

                        If oServerShareFolder IsNot Nothing Then
                            oServerFolder.IsShared = True
                            oServerFolder.ServerFolderID = oServerShareFolder.KHFolderId
                        End If

                        ' The folder mapping for this document folder and server is given the
                        ' record's current ID and saved; when the lookup throws, for example
                        ' because no mapping exists for the server, the mapping step is skipped.
                        Dim oMapping As FileShareFolderMapping = Nothing
                        Try
                            oMapping = FileShareFolderMapping.GetFileShareFolderMappings(oServerFolder.DocFolderID).Item(oServerFolder.ServerID)
                        Catch
                        End Try
                        If oMapping IsNot Nothing Then
                            oMapping.ServerFolderID = oServerFolder.ServerFolderID
                            oMapping.Save()
                        End If
                    End If
                End If

                ' Import: each file in the server folder is matched to local documents through
                ' FileShareDocument link records, and FileShareExistingDocs is reset before the
                ' lookups for this folder.
                If oServerFolder.IsShared AndAlso oServerShareFolder IsNot Nothing Then
                    FileShareExistingDocs.Reset()
                    For Each oServerDoc As KHFileShare.iKHShareFile In oServerShareFolder.KHFiles
                        If FileShareSyncWindow.FileSyncParametersObject.CancelProcess Then
                            Exit For
                        End If
                        FileShareSyncWindow.FileName(nCallingThreadID) = oServerDoc.KHFileName
                        ' Link records tie this server file to tracked documents in this document
                        ' folder; only the first record is used.
                        Dim collServerTrackReferenceDocFolders As List(Of FileShareDocument) = FileShareDocument.GetFileShareDocuments(oServerDoc, oServerFolder.ServerID, oServerFolder.DocFolderID)
                        Dim bAlreadyExists As Boolean = False

                        Dim oExistingDoc As DocumentListItem = Nothing
                        If collServerTrackReferenceDocFolders IsNot Nothing AndAlso collServerTrackReferenceDocFolders.Count > 0 Then
                            ' When the linked local document no longer exists the link record is
                            ' deleted here, and the already-exists branch below deletes the server
                            ' file too, so removing a document locally removes its shared copy on
                            ' the next pass.
                            oExistingDoc = FileShareExistingDocs.GetDocument(collServerTrackReferenceDocFolders(0).DocFolderID, collServerTrackReferenceDocFolders(0).TrackReference)
                            If oExistingDoc Is Nothing Then
                                collServerTrackReferenceDocFolders(0).Delete()
                            End If
                            bAlreadyExists = True
                        End If

                        If Not bAlreadyExists Then
                            Dim bIsFileDeleted As Boolean = False
                            Dim nHasFileBeenRead As Integer = 0

                            ' Servers with a non-zero ServerDocFolderID skip the database checks,
                            ' so every unlinked file there is treated as new and downloaded. For
                            ' folder-0 servers, WasFileDeleted flags files whose document was
                            ' deleted, and a non-zero IsFileInSystem result is used as the track
                            ' reference of a document already holding the file. A failing query
                            ' leaves the default, not deleted or 0.
                            If oServer.ServerDocFolderID <> 0 Then
                                bIsFileDeleted = False
                                nHasFileBeenRead = 0
                            Else
                                Try
                                    bIsFileDeleted = CBool(DBCode.ExecuteScalarStayConnected("WasFileDeleted", oServerDoc.KHFileName))
                                Catch
                                End Try
                                If Not bIsFileDeleted Then
                                    Try
                                        nHasFileBeenRead = CInt(DBCode.ExecuteScalarStayConnected("IsFileInSystem", oServerDoc.KHFileName))
                                    Catch
                                    End Try
                                End If
                            End If

                            ' Three outcomes: neither seen nor deleted means download and import;
                            ' deleted means delete from the server; already in the system means
                            ' only a link record is written with that track reference.
                            If nHasFileBeenRead = 0 Then
                                If Not bIsFileDeleted Then
                                    Dim nReadTrackReference As Integer = 0
                                    Dim bDownloaded As Boolean = True

                                    bDownloaded = oServerDoc.KHDownload()
                                    Dim oFile As IO.FileInfo = Nothing
                                    Try
                                        If bDownloaded Then
                                            oFile = New IO.FileInfo(oServerDoc.KHDownloadedTo)
                                        End If
                                    Catch
                                    End Try
                                    ' The download gets the server modification time as both
                                    ' creation and last-write time, so the time comparison on a
                                    ' later pass sees the two sides as equal.
                                    If oFile IsNot Nothing Then
                                        If oFile.Exists Then
                                            NetworkSecurity.FileSetCreationTime(oServerDoc.KHDownloadedTo, oServerDoc.KHModificationDate)
                                            NetworkSecurity.FileSetLastWriteTime(oServerDoc.KHDownloadedTo, oServerDoc.KHModificationDate)
                                        End If
                                    End If

                                    If bDownloaded Then
                                        ' The download is wrapped as a file-drop DataObject so it
                                        ' goes through the same CopyDocuments import path as a
                                        ' file dropped onto the document list.
                                        Dim aCopyFilePaths() As String = New String(0) {oServerDoc.KHDownloadedTo}
                                        Dim oDataObject As New System.Windows.DataObject(System.Windows.DataFormats.FileDrop, aCopyFilePaths)

                                        ' Document class for the import comes from the first row
                                        ' of the user's picked-class setting, defaulting to GEN
                                        ' when there is no row. For either setting read below, an
                                        ' exception, a Nothing result or a data set with no tables
                                        ' stops the whole pass.
                                        Dim sCreateType As String = "GEN"
                                        Dim oDSUserSettings As System.Data.DataSet = Nothing
                                        Try
                                            oDSUserSettings = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassPicked")
                                        Catch
                                            FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                                            Exit Sub
                                        End Try
                                        If oDSUserSettings Is Nothing Then
                                            FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                                            Exit Sub
                                        End If
                                        If oDSUserSettings.Tables.Count = 0 Then
                                            oDSUserSettings.Dispose()
                                            oDSUserSettings = Nothing
                                            FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                                            Exit Sub
                                        End If
                                        If oDSUserSettings.Tables(0).Rows.Count > 0 Then
                                            sCreateType = oDSUserSettings.Tables(0).Rows(0).Item("Value").ToString
                                        End If
                                        oDSUserSettings.Dispose()
                                        oDSUserSettings = Nothing

                                        Try
                                            oDSUserSettings = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassAsk")
                                        Catch
                                            FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                                            Exit Sub
                                        End Try
                                        If oDSUserSettings Is Nothing Then
                                            FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                                            Exit Sub
                                        End If
                                        If oDSUserSettings.Tables.Count = 0 Then
                                            oDSUserSettings.Dispose()
                                            oDSUserSettings = Nothing
                                            FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                                            Exit Sub
                                        End If
                                        oDSUserSettings.Dispose()
                                        oDSUserSettings = Nothing

                                        ' CopyDocuments returns the new track reference; a value
                                        ' of 0 or less means nothing was imported and the linking
                                        ' steps below are skipped.
                                        nReadTrackReference = DocumentListItem.CopyDocuments(String.Empty, oDataObject, FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode, DocumentListItem.GoToWhere.Stay, sCreateType)
                                    End If

                                    If nReadTrackReference > 0 Then
                                        Dim oAttachmentsTable As DataTable = Nothing
                                        Dim nAttachmentTrackReference As Integer = 0

                                        Try
                                            ' The imported item's attachment row supplies the
                                            ' track reference and stored path actually used, and
                                            ' that file's times are set to the server time. With
                                            ' no row, nAttachmentTrackReference stays 0 and the
                                            ' link is recorded with 0.
                                            oAttachmentsTable = DBCode.FillDataSetWithoutTransactionStayConnected("CASEDIARYFetchAttachments", nReadTrackReference.ToString).Tables(0)
                                        Catch
                                        End Try

                                        If oAttachmentsTable IsNot Nothing AndAlso oAttachmentsTable.Rows IsNot Nothing AndAlso oAttachmentsTable.Rows.Count > 0 Then
                                            nAttachmentTrackReference = CInt(oAttachmentsTable.Rows(0).Item("TRACKREFERENCE"))
                                            Try
                                                NetworkSecurity.FileSetCreationTime(CStr(oAttachmentsTable.Rows(0).Item("FILEPATH")), oServerDoc.KHModificationDate)
                                            Catch
                                            End Try
                                            Try
                                                NetworkSecurity.FileSetLastWriteTime(CStr(oAttachmentsTable.Rows(0).Item("FILEPATH")), oServerDoc.KHModificationDate)
                                            Catch
                                            End Try
                                        End If
                                        Try
                                            ' The Try also covers a failed fetch, where the table
                                            ' is Nothing.
                                            oAttachmentsTable.Dispose()
                                        Catch
                                        End Try
                                        oAttachmentsTable = Nothing

                                        ' Links the server file to the new attachment so that the
                                        ' next pass takes the already-exists branch for it instead
                                        ' of importing it again.
                                        Dim oFileShareTrackReferenceDocs As New FileShareDocument
                                        oFileShareTrackReferenceDocs.DocumentID = oServerDoc.KHFileId
                                        oFileShareTrackReferenceDocs.DocFolderID = oServerFolder.DocFolderID
                                        oFileShareTrackReferenceDocs.ServerFolderID = oServerFolder.ServerFolderID
                                        oFileShareTrackReferenceDocs.ServerID = oServerFolder.ServerID
                                        oFileShareTrackReferenceDocs.TrackReference = nAttachmentTrackReference
                                        oFileShareTrackReferenceDocs.Save

                                        ' Builds the request that places the attachment in this
                                        ' document folder, for example <copydocstofolders><copy
                                        ' trackreference="1234"
                                        ' tofolder="56"/></copydocstofolders>.
                                        Dim oFileSharingCopyDocsToFolders As New XmlDocument
                                        Dim oFSCDTF_Root As XmlElement = oFileSharingCopyDocsToFolders.CreateElement("copydocstofolders")
                                        oFileSharingCopyDocsToFolders.AppendChild(oFSCDTF_Root)
                                        Dim oFSCDTF_Copy As XmlElement = oFileSharingCopyDocsToFolders.CreateElement("copy")
                                        oFSCDTF_Root.AppendChild(oFSCDTF_Copy)
                                        Dim oAttrib As XmlAttribute = oFileSharingCopyDocsToFolders.CreateAttribute("trackreference")
                                        oAttrib.Value = nAttachmentTrackReference.ToString
                                        oFSCDTF_Copy.Attributes.SetNamedItem(oAttrib)
                                        oAttrib = oFileSharingCopyDocsToFolders.CreateAttribute("tofolder")
                                        oAttrib.Value = oServerFolder.DocFolderID.ToString
                                        oFSCDTF_Copy.Attributes.SetNamedItem(oAttrib)
                                        DBCode.ExecuteNonQueryStayConnected("CopyDocsToDocFolder", oFileSharingCopyDocsToFolders.OuterXml)

                                        oExistingDoc = Nothing
                                        Try
                                            FileShareExistingDocs.Reset()
                                            oExistingDoc = FileShareExistingDocs.GetDocument(oServerFolder.DocFolderID, nAttachmentTrackReference)
                                        Catch
                                        End Try

                                        ' For folder-0 servers the server file is renamed to the
                                        ' naming scheme used throughout:
                                        ' MakeFilePathEvenSafer(DocumentName), an underscore, the
                                        ' track reference and the stored file's extension.
                                        ' Example: Letter with track reference 1234 and a .docx
                                        ' path becomes Letter_1234.docx when MakeFilePathEvenSafer
                                        ' leaves Letter unchanged.
                                        If oExistingDoc IsNot Nothing AndAlso oServer.ServerDocFolderID = 0 Then
                                            oServerDoc.KHRename(MakeFilePathEvenSafer(oExistingDoc.DocumentName) & "_" & nAttachmentTrackReference.ToString & Path.GetExtension(oExistingDoc.FilePath))
                                        End If
                                    End If
                                Else
                                    oServerDoc.KHDelete()
                                End If
                            Else
                                ' The file already belongs to a local document, so only the link
                                ' is recorded, taking the folder ID from the file's parent on the
                                ' server.
                                Dim oFileShareTrackReferenceDocs As New FileShareDocument
                                oFileShareTrackReferenceDocs.DocFolderID = oServerFolder.DocFolderID
                                oFileShareTrackReferenceDocs.DocumentID = oServerDoc.KHFileId
                                oFileShareTrackReferenceDocs.ServerFolderID = oServerDoc.KHParentId
                                oFileShareTrackReferenceDocs.TrackReference = nHasFileBeenRead
                                oFileShareTrackReferenceDocs.ServerID = oServerFolder.ServerID
                                oFileShareTrackReferenceDocs.Save()
                            End If
                        Else          'Already exists...
                            ' A link whose local document is gone means the document was removed
                            ' locally, so the server copy is deleted.
                            If oExistingDoc Is Nothing Then
                                oServerDoc.KHDelete()
                            Else
                                Dim bReferencedDocExists As Boolean = False
                                ' Nothing for a Date is Date.MinValue, so when the local file is
                                ' missing the server copy always counts as newer and is pulled
                                ' down.
                                Dim dReferencedDocModified As Date = Nothing
                                Try
                                    bReferencedDocExists = NetworkSecurity.FileExists(oExistingDoc.FilePath)
                                Catch
                                End Try
                                If bReferencedDocExists Then
                                    dReferencedDocModified = NetworkSecurity.FileGetLastWriteTime(oExistingDoc.FilePath)
                                End If

                                ' Times within 2 seconds count as equal. Example: local 10:00:00
                                ' against server 10:00:01 does nothing; server 10:00:05 against
                                ' local 10:00:00 pulls the server copy; local 10:00:05 against
                                ' server 10:00:00 pushes the local copy.
                                If Math.Abs((DateDiff(DateInterval.Second, dReferencedDocModified, oServerDoc.KHModificationDate))) >= 2 Then
                                    If dReferencedDocModified < oServerDoc.KHModificationDate Then
                                        Dim oDS As System.Data.DataSet = Nothing
                                        Dim bUpdatedLocal As Boolean = False
                                        Dim nDocumentVersionID As Integer = 0
                                        Try
                                            ' Server copy newer: a new document version record is
                                            ' requested with a note naming the server, the file's
                                            ' creator and its modification time. Its path then
                                            ' receives the current local file before that file is
                                            ' overwritten, so the old content survives as the
                                            ' version.
                                            oDS = DBCode.FillDataSetStayConnected("GetNextDocumentVersion",
                                                                                  collServerTrackReferenceDocFolders.Item(0).TrackReference.ToString,
                                                                                  ResCode.GetResourceString("UpdatedFromFileSharing", _
                                                                                                            oServer.ServerName,
                                                                                                            oServerDoc.KHCreator,
                                                                                                            oServerDoc.KHModificationDate.ToLongDateString & " " & oServerDoc.KHModificationDate.ToLongTimeString))
                                        Catch
                                        End Try

                                        If oDS IsNot Nothing Then
                                            If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso _
                                              oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                                                Dim sMyDocumentVersionPath As String = String.Empty

                                                Try
                                                    nDocumentVersionID = CInt(oDS.Tables(0).Rows(0).Item("id"))
                                                    sMyDocumentVersionPath = CStr(oDS.Tables(0).Rows(0).Item("FilePath"))
                                                Catch
                                                End Try

                                                Try
                                                    ' Order matters: clear the version path, copy the
                                                    ' current local file into it, download if not
                                                    ' already done, then replace the local file and
                                                    ' stamp it with the server time. bUpdatedLocal is
                                                    ' set only when every step up to the stamping
                                                    ' succeeds; any exception leaves it False.
                                                    If NetworkSecurity.FileExists(sMyDocumentVersionPath) Then
                                                        NetworkSecurity.DeleteFileHard(sMyDocumentVersionPath)
                                                    End If
                                                    If bReferencedDocExists Then
                                                        NetworkSecurity.FileCopy(oExistingDoc.FilePath, sMyDocumentVersionPath, True)
                                                    End If
                                                    If String.IsNullOrEmpty(oServerDoc.KHDownloadedTo) Then
                                                        Try
                                                            oServerDoc.KHDownload()
                                                        Catch
                                                        End Try
                                                    End If
                                                    If Not String.IsNullOrEmpty(oServerDoc.KHDownloadedTo) Then
                                                        If NetworkSecurity.FileExists(oServerDoc.KHDownloadedTo) AndAlso _
                                                           NetworkSecurity.FileExists(oExistingDoc.FilePath) Then
                                                            NetworkSecurity.DeleteFileHard(oExistingDoc.FilePath)
                                                        End If
                                                        NetworkSecurity.FileCopy(oServerDoc.KHDownloadedTo, oExistingDoc.FilePath, True)
                                                        NetworkSecurity.FileSetCreationTime(oExistingDoc.FilePath, oServerDoc.KHModificationDate)
                                                        NetworkSecurity.FileSetLastWriteTime(oExistingDoc.FilePath, oServerDoc.KHModificationDate)
                                                        bUpdatedLocal = True
                                                    End If
                                                Catch
                                                End Try
                                            End If
                                            ' If the local file was not replaced, the version
                                            ' record made above is deleted so no empty version
                                            ' remains; otherwise the versioning date is set to the
                                            ' server modification time in yyyy-MM-dd HH:mm:ss
                                            ' form.
                                            If Not bUpdatedLocal Then
                                                If nDocumentVersionID > 0 Then
                                                    DBCode.ExecuteNonQueryStayConnected("DeleteDocumentVersion", nDocumentVersionID.ToString)
                                                End If
                                            Else
                                                DBCode.ExecuteNonQueryStayConnected("SetDocVersioningDate", oExistingDoc.TrackReference.ToString, CurrentUser.msCurrentHandler, oServerDoc.KHModificationDate.ToString("yyyy-MM-dd HH:mm:ss"))
                                            End If
                                            Try
                                                oDS.Dispose()
                                            Catch
                                            End Try
                                            oDS = Nothing
                                        End If
                                    Else
                                        ' Local copy newer: it is staged in a temporary upload
                                        ' folder and uploaded over the server file.
                                        Dim collServerDocs As List(Of KHFileShare.iKHShareFile) = Nothing
                                        ' The loop runs until the upload returns a non-empty list.
                                        ' Nothing or an empty list from the upload, or a declined
                                        ' large file, ends it. A list left empty by the clean-up below makes it try
                                        ' the upload again.
                                        Do Until collServerDocs IsNot Nothing
                                            Dim bContinueUpload As Boolean = True
                                            Dim sOurTempDir As String = IO.Path.Combine(EvlavelTempFolderPath, "FileShareUploads")
                                            Dim sPathToUpload As String = String.Empty
                                            If Not NetworkSecurity.DirectoryExists(sOurTempDir) Then
                                                NetworkSecurity.DirectoryCreate(sOurTempDir)
                                            End If
                                            ' Only the file-name part of the server name is used,
                                            ' and the check below ends the loop without uploading
                                            ' unless the combined path sits directly in the upload
                                            ' folder, compared without case and ignoring trailing
                                            ' separators. Example: a server name of a.docx stages
                                            ' as a.docx in FileShareUploads and passes.
                                            sPathToUpload = IO.Path.Combine(sOurTempDir, IO.Path.GetFileName(oServerDoc.KHFileName))
                                            If Not String.Equals(IO.Path.GetDirectoryName(IO.Path.GetFullPath(sPathToUpload)),
                                                                 IO.Path.GetFullPath(sOurTempDir).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar),
                                                                 StringComparison.OrdinalIgnoreCase) Then
                                                Exit Do
                                            End If
                                            ' A staged copy left from an earlier run is deleted
                                            ' before the new copy is made.
                                            If NetworkSecurity.FileExists(sPathToUpload) Then
                                                NetworkSecurity.DeleteFileHard(sPathToUpload)
                                            End If
                                            If Not NetworkSecurity.FileExists(sPathToUpload) Then
                                                ' Files over 10,000,000 bytes need an answer from
                                                ' the UI side: the worker publishes the file name,
                                                ' clears the continue answer, raises the upload
                                                ' flag, polls every 500 ms until the window side
                                                ' lowers that flag, then reads the answer. The
                                                ' worker stays blocked for as long as the flag stays
                                                ' raised.
                                                If NetworkSecurity.FileLength(oExistingDoc.FilePath) > 10000000 Then
                                                    FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileName = oExistingDoc.FilePath
                                                    FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileContinue = False
                                                    FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileUpload = True
                                                    While FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileUpload
                                                        Thread.Sleep(500)
                                                    End While
                                                    bContinueUpload = FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileContinue
                                                End If
                                                If bContinueUpload Then
                                                    NetworkSecurity.FileCopy(oExistingDoc.FilePath, sPathToUpload)
                                                    NetworkSecurity.FileSetCreationTime(sPathToUpload, NetworkSecurity.FileGetCreationTime(oExistingDoc.FilePath))
                                                    NetworkSecurity.FileSetLastWriteTime(sPathToUpload, NetworkSecurity.FileGetLastWriteTime(oExistingDoc.FilePath))
                                                End If
                                            End If
                                            BusyOrNot.SetBusy()
                                            If bContinueUpload Then
                                                collServerDocs = oServerConnection.UploadFile(collServerTrackReferenceDocFolders(0).ServerFolderID, sPathToUpload, oServerDoc.KHFileName, oExistingDoc.DocumentName)
                                            Else
                                                collServerDocs = Nothing
                                            End If
                                            BusyOrNot.SetBusy()

                                            If collServerDocs Is Nothing Then
                                                Exit Do
                                            Else
                                                If collServerDocs.Count = 0 Then
                                                    Exit Do
                                                Else
                                                    ' Walks the returned list from the end so RemoveAt
                                                    ' does not shift entries not yet visited. Any
                                                    ' returned file other than the one being synced is
                                                    ' treated as an extra copy: the synced file is
                                                    ' downloaded, overwritten with the local content,
                                                    ' the local path switched to that download, and the
                                                    ' extra deleted from the server and from the list.
                                                    ' The synced file itself gives its server time to
                                                    ' the local file, so the next pass sees them as
                                                    ' equal.
                                                    For nOldVersions As Integer = collServerDocs.Count To 1 Step -1
                                                        Dim oOldVersion As KHFileShare.iKHShareFile = collServerDocs(nOldVersions - 1)
                                                        If oOldVersion.KHFileId <> oServerDoc.KHFileId Then
                                                            oServerDoc.KHDownload()
                                                            NetworkSecurity.FileCopy(oExistingDoc.FilePath, oServerDoc.KHDownloadedTo, True)
                                                            oExistingDoc.FilePath = oServerDoc.KHDownloadedTo
                                                            oOldVersion.KHDelete()
                                                            collServerDocs.RemoveAt(nOldVersions - 1)
                                                        Else
                                                            Try
                                                                NetworkSecurity.FileSetLastWriteTime(oExistingDoc.FilePath, oOldVersion.KHModificationDate)
                                                            Catch
                                                            End Try
                                                        End If
                                                    Next
                                                    If collServerDocs.Count = 0 Then
                                                        collServerDocs = Nothing
                                                    End If
                                                End If
                                            End If
                                        Loop
                                        ' Records the link under the existing document's track
                                        ' reference whether or not the upload returned anything.
                                        Dim oFileShareTrackReferenceDocs As New FileShareDocument
                                        oFileShareTrackReferenceDocs.DocFolderID = oServerFolder.DocFolderID
                                        oFileShareTrackReferenceDocs.DocumentID = oServerDoc.KHFileId
                                        oFileShareTrackReferenceDocs.ServerFolderID = oServerFolder.ServerFolderID
                                        oFileShareTrackReferenceDocs.ServerID = oServerFolder.ServerID
                                        oFileShareTrackReferenceDocs.TrackReference = oExistingDoc.TrackReference
                                        oFileShareTrackReferenceDocs.Save()
                                    End If
                                End If

                                ' Compares, without case, the server name with
                                ' MakeFilePathEvenSafer(DocumentName)_TrackReference plus the
                                ' extension; only folder-0 servers are renamed to match.
                                If (MakeFilePathEvenSafer(oExistingDoc.DocumentName) & "_" & oExistingDoc.TrackReference.ToString & Path.GetExtension(oExistingDoc.FilePath)).ToLower <> oServerDoc.KHFileName.ToLower Then
                                    If oServer.ServerDocFolderID = 0 Then
                                        oServerDoc.KHRename(MakeFilePathEvenSafer(oExistingDoc.DocumentName) & "_" & oExistingDoc.TrackReference.ToString & Path.GetExtension(oExistingDoc.FilePath))
                                    End If
                                End If
                            End If
                        End If
                    Next

                    If FileShareSyncWindow.FileSyncParametersObject.CancelProcess Then
                        Exit For
                    End If

                    ' Re-read after the import so the name list below includes files uploaded or
                    ' renamed above.
                    oServerShareFolder = oServerConnection.GetFolder(oServerFolder.ServerFolderID)

                    ' Server files keyed by lower-case name, so the export step can test names
                    ' without regard to case.
                    Dim dictServerFiles As New Dictionary(Of String, KHFileShare.iKHShareFile)

                    For Each oServerFile As KHFileShare.iKHShareFile In oServerShareFolder.KHFiles
                        If FileShareSyncWindow.FileSyncParametersObject.CancelProcess Then
                            Exit For
                        End If
                        dictServerFiles.Add(oServerFile.KHFileName.ToLower, oServerFile)
                    Next

                    If FileShareSyncWindow.FileSyncParametersObject.CancelProcess Then
                        Exit For
                    End If

                    '* Add local files
                    FileShareSyncWindow.Activity(nCallingThreadID) = "Exporting To Shared Folders"
                    ' Export: each local document in this document folder is looked for on the
                    ' server, first under its expected name.
                    For Each oClientFile As DocumentListItem In DocumentListItem.GetDocumentList(FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter, oServerFolder.DocFolderID)
                        If FileShareSyncWindow.FileSyncParametersObject.CancelProcess Then
                            Exit For
                        End If
                        FileShareSyncWindow.FileName(nCallingThreadID) = oClientFile.DocumentName
                        Dim bKeywordThere As Boolean = False
                        ' Expected key: lower-cased MakeFilePathEvenSafer(DocumentName),
                        ' underscore, track reference and extension; for example Letter with track
                        ' reference 1234 and a .docx path gives letter_1234.docx.
                        bKeywordThere = dictServerFiles.ContainsKey((MakeFilePathEvenSafer(oClientFile.DocumentName) & "_" & oClientFile.TrackReference.ToString & Path.GetExtension(oClientFile.FilePath)).ToLower)
                        If Not bKeywordThere Then
                            ' Servers with a non-zero ServerDocFolderID also accept a server file
                            ' whose first link record has the same track reference, or one named
                            ' MakeFilePathEvenSafer(DocumentName) plus the extension without the
                            ' track suffix, such as letter.docx.
                            If oServer.ServerDocFolderID <> 0 Then
                                For Each sServerFileName As String In dictServerFiles.Keys
                                    Dim collServerTrackReferenceDocFolders As List(Of FileShareDocument) = Nothing
                                    Try
                                        collServerTrackReferenceDocFolders = FileShareDocument.GetFileShareDocuments(dictServerFiles.Item(sServerFileName), oServerFolder.ServerID, oServerFolder.DocFolderID)
                                    Catch ex As Exception
                                    End Try
                                    If collServerTrackReferenceDocFolders IsNot Nothing AndAlso collServerTrackReferenceDocFolders.Count > 0 Then
                                        If collServerTrackReferenceDocFolders.Item(0).TrackReference = oClientFile.TrackReference Then
                                            bKeywordThere = True
                                            Exit For
                                        End If
                                    End If
                                    If sServerFileName.ToLower = (MakeFilePathEvenSafer(oClientFile.DocumentName) & Path.GetExtension(oClientFile.FilePath)).ToLower Then
                                        bKeywordThere = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        ' Missing from the server: if the database holds a shared-document ID for
                        ' this document in this folder, it was shared before and its server file
                        ' has gone, so the document is removed from the local folder instead of
                        ' being uploaded again. Only without such an ID is it uploaded.
                        If Not bKeywordThere Then
                            Dim sFileSharingDocumentID As String = String.Empty
                            Dim oFileSharingDoc As DataSet = Nothing
                            Try
                                oFileSharingDoc = DBCode.FillDataSetWithoutTransactionStayConnected("GetFileShareDocumentID", FileShareSyncWindow.FileSyncParametersObject.oCurrentMatter.MatterCode, oClientFile.TrackReference, oClientFile.FilePath, oServerFolder.ServerID)
                            Catch
                            End Try
                            If oFileSharingDoc IsNot Nothing Then
                                If oFileSharingDoc.Tables IsNot Nothing AndAlso oFileSharingDoc.Tables.Count > 0 AndAlso _
                                  oFileSharingDoc.Tables(0).Columns IsNot Nothing AndAlso oFileSharingDoc.Tables(0).Columns.Contains("FileSharingDocumentID") AndAlso _
                                  oFileSharingDoc.Tables(0).Rows IsNot Nothing AndAlso oFileSharingDoc.Tables(0).Rows.Count > 0 Then
                                    For Each oRow As DataRow In oFileSharingDoc.Tables(0).Rows
                                        ' With several rows for this document folder, the last
                                        ' one's ID is the one kept.
                                        If oRow.Item("FileSharingDocFoldersID") = oServerFolder.DocFolderID Then
                                            sFileSharingDocumentID = oRow.Item("FileSharingDocumentID").ToString
                                        End If
                                    Next
                                End If
                                Try
                                    oFileSharingDoc.Dispose()
                                Catch
                                End Try
                                oFileSharingDoc = Nothing
                            End If
                            If Not String.IsNullOrEmpty(sFileSharingDocumentID) Then
                                Dim oDoc As New Xml.XmlDocument
                                ' Removal request, for example <removedocsfromfolders><remove
                                ' trackreference="1234" fromfolder="56"/></removedocsfromfolders>.
                                Dim oRoot As Xml.XmlElement = oDoc.CreateElement("removedocsfromfolders")
                                oDoc.AppendChild(oRoot)
                                Dim oRem As Xml.XmlElement = oDoc.CreateElement("remove")
                                oRoot.AppendChild(oRem)
                                Dim oAttrib As Xml.XmlAttribute = oDoc.CreateAttribute("trackreference")
                                oAttrib.Value = oClientFile.TrackReference.ToString
                                oRem.Attributes.SetNamedItem(oAttrib)
                                oAttrib = oDoc.CreateAttribute("fromfolder")
                                oAttrib.Value = oServerFolder.DocFolderID.ToString
                                oRem.Attributes.SetNamedItem(oAttrib)

                                DBCode.ExecuteNonQueryStayConnected("RemoveDocsFromDocFolder", oDoc.OuterXml)
                            Else
                                Dim collNewVersions As List(Of KHFileShare.iKHShareFile) = Nothing
                                Dim sOurTempDir As String = IO.Path.Combine(EvlavelTempFolderPath, "FileShareUploads")
                                Dim sPathToUpload As String = String.Empty

                                If Not NetworkSecurity.DirectoryExists(sOurTempDir) Then
                                    NetworkSecurity.DirectoryCreate(sOurTempDir)
                                End If

                                ' Staged under the same name the server copy will carry, so the
                                ' upload name and the staged file agree and the export check above
                                ' finds it on later passes.
                                sPathToUpload = IO.Path.Combine(sOurTempDir, MakeFilePathEvenSafer(oClientFile.DocumentName) & "_" & oClientFile.TrackReference.ToString & Path.GetExtension(oClientFile.FilePath))

                                Dim bContinueUpload As Boolean = True
                                Dim bOK As Boolean = True
                                Dim sProblemsUploading As String = String.Empty

                                If NetworkSecurity.FileExists(sPathToUpload) Then
                                    NetworkSecurity.DeleteFileHard(sPathToUpload)
                                End If

                                ' A missing local file or a copy error is added to
                                ' sProblemsUploading, entries separated by a blank line, and sets
                                ' bOK False.
                                If Not NetworkSecurity.FileExists(sPathToUpload) Then
                                    Try
                                        If NetworkSecurity.FileExists(oClientFile.FilePath) Then
                                            If NetworkSecurity.FileLength(oClientFile.FilePath) > 10000000 Then
                                                FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileName = oClientFile.FilePath
                                                FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileContinue = False
                                                FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileUpload = True
                                                While FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileUpload
                                                    Thread.Sleep(500)
                                                End While
                                                bContinueUpload = FileShareSyncWindow.FileSyncParametersObject.FileSyncLargeFileContinue
                                            End If
                                            If bContinueUpload Then
                                                NetworkSecurity.FileCopy(oClientFile.FilePath, sPathToUpload)
                                                NetworkSecurity.FileSetAttributes(sPathToUpload, IO.FileAttributes.Normal)
                                                NetworkSecurity.FileSetCreationTime(sPathToUpload, NetworkSecurity.FileGetCreationTime(oClientFile.FilePath))
                                                NetworkSecurity.FileSetLastWriteTime(sPathToUpload, NetworkSecurity.FileGetLastWriteTime(oClientFile.FilePath))
                                            End If
                                        Else
                                            bOK = False
                                            If Not String.IsNullOrEmpty(sProblemsUploading) Then
                                                sProblemsUploading &= vbCrLf & vbCrLf
                                            End If
                                            sProblemsUploading &= ResCode.GetResourceString("FileNotFoundWithPath", oClientFile.FilePath)
                                        End If
                                    Catch ex As Exception
                                        bOK = False
                                        If Not String.IsNullOrEmpty(sProblemsUploading) Then
                                            sProblemsUploading &= vbCrLf & vbCrLf
                                        End If
                                        sProblemsUploading &= ex.Message
                                    End Try
                                End If

                                Try
                                    ' The upload runs only when a staged file exists. A declined
                                    ' large file is never staged, so it is skipped without being
                                    ' reported as a problem; a Nothing or empty upload result is
                                    ' reported as not uploaded.
                                    If NetworkSecurity.FileExists(sPathToUpload) Then
                                        BusyOrNot.SetBusy()
                                        If bContinueUpload Then
                                            collNewVersions = oServerConnection.UploadFile(oServerShareFolder.KHFolderId, sPathToUpload, MakeFilePathEvenSafer(oClientFile.DocumentName) & "_" & oClientFile.TrackReference.ToString & Path.GetExtension(oClientFile.FilePath), oClientFile.DocumentName)
                                        Else
                                            collNewVersions = Nothing
                                        End If

                                        BusyOrNot.SetBusy()
                                        If collNewVersions Is Nothing Then
                                            bOK = False
                                            If Not String.IsNullOrEmpty(sProblemsUploading) Then
                                                sProblemsUploading &= vbCrLf & vbCrLf
                                            End If
                                            sProblemsUploading &= ResCode.GetResourceString("FileNotUploaded", oClientFile.FilePath)
                                        ElseIf collNewVersions.Count = 0 Then
                                            bOK = False
                                            If Not String.IsNullOrEmpty(sProblemsUploading) Then
                                                sProblemsUploading &= vbCrLf & vbCrLf
                                            End If
                                            sProblemsUploading &= ResCode.GetResourceString("FileNotUploaded", oClientFile.FilePath)
                                        End If
                                    End If
                                Catch ex As Exception
                                    bOK = False
                                    If Not String.IsNullOrEmpty(sProblemsUploading) Then
                                        sProblemsUploading &= vbCrLf & vbCrLf
                                    End If
                                    sProblemsUploading &= ex.Message
                                End Try

                                ' This code runs on the worker thread, so the error dialog goes
                                ' through the application dispatcher; Invoke waits until the
                                ' dialog has been handled before the export goes on.
                                If Not bOK AndAlso Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                                    Application.Current.Dispatcher.Invoke(Sub()
                                                                              ShowUploadSucceedErrors(sProblemsUploading)
                                                                          End Sub, Windows.Threading.DispatcherPriority.Render)
                                End If

                                ' UploadFile can return several server files; each gets a link
                                ' record to this document, and the local last-write time is set to
                                ' each one's server time in turn, so the last in the list wins.
                                If Not collNewVersions Is Nothing Then
                                    For Each oUpdated As KHFileShare.iKHShareFile In collNewVersions
                                        Try
                                            NetworkSecurity.FileSetLastWriteTime(oClientFile.FilePath, oUpdated.KHModificationDate)
                                        Catch
                                        End Try
                                        Dim oFileShareTrackReferenceDocs As New FileShareDocument
                                        oFileShareTrackReferenceDocs.DocFolderID = oServerFolder.DocFolderID
                                        oFileShareTrackReferenceDocs.DocumentID = oUpdated.KHFileId
                                        oFileShareTrackReferenceDocs.ServerFolderID = oServerFolder.ServerFolderID
                                        oFileShareTrackReferenceDocs.ServerID = oServerFolder.ServerID
                                        oFileShareTrackReferenceDocs.TrackReference = oClientFile.TrackReference
                                        oFileShareTrackReferenceDocs.Save()
                                    Next
                                End If

                            End If
                        End If
                    Next

                    If FileShareSyncWindow.FileSyncParametersObject.CancelProcess Then
                        Exit For
                    End If
                End If
            End If
            ' Advanced once per folder record, shared or not.
            FileShareSyncWindow.FolderItem(nCallingThreadID) += 1
        Next
        ' Marks the pass as finished for the window; a cancel also arrives here through the Exit
        ' For statements above.
        FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
    End Sub

    ''' <summary>
    ''' Shows the collected upload problems on the main window; the sync worker calls it through the
    ''' dispatcher.
    ''' </summary>
    Public Shared Sub ShowUploadSucceedErrors(ByVal sUploadSucceededErrors As String)
        Dim btns As New List(Of String)
        btns.Add(KHSkin.GetResourceString("OkButton"))
        ShowMessage(oMainWindow, ResCode.GetResourceString("FileUploadError", sUploadSucceededErrors), ResCode.GetResourceString("HadToSkipItem"), MessageDialog.IconType.Information, btns, , 1)
    End Sub

    ''' <summary>
    ''' Drops every cached logon result and marks sharing unchecked and disabled, so the next
    ''' FileSharingEnabled read queries again from scratch.
    ''' </summary>
    Public Shared Sub HardReset()
        moFileSharingLogonsChecked = New Dictionary(Of Integer, Boolean)
        moFileSharingLoggedIn = New Dictionary(Of Integer, Boolean)
        mbFileSharingEnabledChecked = False
        mbFileSharingEnabled = False
    End Sub

    ''' <summary>
    ''' Keeps cached login results but marks every folder and the enabled flag unchecked, so the
    ''' next FileSharingLoggedIn or FileSharingEnabled call repeats its check. Keys are fetched by
    ''' position, so no For Each over the key collection is open while its values are written.
    ''' </summary>
    Public Shared Sub Reset()
        For nDocFolderID As Integer = 0 To moFileSharingLogonsChecked.Keys.Count - 1
            moFileSharingLogonsChecked.Item(moFileSharingLogonsChecked.Keys(nDocFolderID)) = False
        Next
        mbFileSharingEnabledChecked = False
    End Sub

    ''' <summary>
    ''' Shares a document folder that is not shared, or unshares one that is, across every server it
    ''' maps to. oFolder.FolderIsShared is read as the state at entry throughout, even after the
    ''' database flag changes below. Sharing asks for a purpose first unless the purpose is
    ''' nPublicMulti, flags the folder shared and builds the server folder chain; unsharing first
    ''' checks each mapped folder can still be reached. Both paths then check root access on every
    ''' matter mapping, and start a sync unless the purpose is nPublicMulti.
    ''' </summary>
    Public Shared Sub ShareFolderToggle(ByVal oFolder As KHDocFolderTree.DocFolderItem,
                                        ByVal oOwner As Window,
                                        ByVal nPurpose As FileSharingPurposeWindow.FileSharingPurposes)

        Globals.FWDoEvents()

        '* Stage 1- Logon to Handler(s), if necessary
        If Not FileSharingLoggedIn(oFolder.id) Then
            ' When the folder is not logged in, the open case-document pages are reloaded and, if
            ' sharing is now off, the sharing ribbon controls are hidden; nothing is shared or
            ' unshared on such a call. The other folder actions below begin the same way.
            For Each oFoundCaseDocumentsPage As CaseDocumentsPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDocumentsPages
                oFoundCaseDocumentsPage.ReloadPage()
                oFoundCaseDocumentsPage.RefreshDocumentList()
            Next
            If Not FileSharingEnabled Then
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync2.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbSetup.dp_FileSharing.Visibility = Windows.Visibility.Collapsed
                Exit Sub
            End If
        Else
            Dim collServerFolders As Dictionary(Of Integer, FileShareFolderMapping) = Nothing
            If oFolder.FolderIsShared = "Yes" Then
                collServerFolders = FileShareFolderMapping.GetFileShareFolderMappings(oFolder.id)
            Else
                ' For nPublicMulti no purpose window is created; otherwise it is shown modally
                ' over oOwner unless it reports that validation already passed, and a cancel ends
                ' the toggle before anything changes.
                If nPurpose <> FileSharingPurposeWindow.FileSharingPurposes.nPublicMulti Then
                    Dim oLogonAsync As New FileSharingPurposeWindow(oFolder, nPurpose)
                    If Not oLogonAsync.ValidationAlreadyPassed Then
                        oLogonAsync.Owner = oOwner
                        oLogonAsync.ShowDialog()
                    End If
                    If oLogonAsync.Cancelled Then
                        oLogonAsync = Nothing
                        Exit Sub
                    End If
                    oLogonAsync = Nothing
                End If
            End If

            ' Unsharing needs access to every mapped server folder; a GetFolder result of Nothing
            ' stops with a message and sets StopSyncProcess. Any exception here is swallowed and
            ' that server is passed over.
            If oFolder.FolderIsShared = "Yes" AndAlso collServerFolders IsNot Nothing Then
                For Each nServerID As Integer In collServerFolders.Keys
                    Dim oServFol As FileShareFolderMapping = collServerFolders.Item(nServerID)
                    If Not String.IsNullOrEmpty(oServFol.ServerFolderID) Then
                        Try
                            Dim sServerHandlerName As String = oServFol.ServerName
                            CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServFol.DocFolderID)
                            If KHFileShare.FileShareHandler.FileShares(sServerHandlerName).FileShareConnection.GetFolder(oServFol.ServerFolderID) Is Nothing Then
                                Dim oButtons As New List(Of String)
                                oButtons.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(oMainWindow, ResCode.GetResourceString("FileUnsharingInsufficientPrivileges"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, oButtons, , 1)
                                FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                                Exit Sub
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If

            Dim bKeepGoing As Boolean = True
            If oFolder.FolderIsShared <> "Yes" Then
                ' The folder is flagged shared before the mappings are read again, and flagged
                ' back to not shared at the end if any server step fails.
                DBCode.ExecuteNonQueryStayConnected("FileSharingShareFolder", oFolder.id.ToString, "1")
            End If
            collServerFolders = FileShareFolderMapping.GetFileShareFolderMappings(oFolder.id)

            Dim collServerMatterFolders As Dictionary(Of Integer, FileShareMatterMapping) = FileShareMatterMapping.GetFileShareMatterMappings(oMainWindow.moCurrentMatter.MatterCode)
            Dim collServerClientFolders As Dictionary(Of Integer, FileShareClientMapping) = FileShareClientMapping.GetFileShareClientMappings(oMainWindow.moCurrentMatter.ClientCode)
            For Each nServerID As Integer In collServerFolders.Keys
                ' After the first failure bKeepGoing stays False and the remaining servers are
                ' skipped. An exception inside one server's work counts as a failure.
                If bKeepGoing Then
                    Dim sServerHandlerName As String
                    Dim oServerShare As FileShareFolderMapping = collServerFolders.Item(nServerID)
                    Try
                        Dim oServerShareFolder As KHFileShare.iKHShareFolder = Nothing
                        sServerHandlerName = oServerShare.ServerName
                        CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServerShare.DocFolderID)
                        Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(sServerHandlerName).FileShareConnection
                        Dim oServerParentFolder As KHFileShare.iKHShareFolder = Nothing
                        Dim oServer As FileShareRootFolder = Nothing
                        oServer = FileShareRootFolder.GetFileShareServer(nServerID)
                        If oServer IsNot Nothing Then
                            ' A stored root ID that no longer resolves is cleared and the root is
                            ' rediscovered by its configured name, the same way
                            ' SynchronizeFolderShares does it.
                            If Not String.IsNullOrEmpty(oServer.ServerFolderID) Then
                                Try
                                    oServerParentFolder = oServerConnection.GetFolder(oServer.ServerFolderID)
                                Catch
                                End Try
                                If oServerParentFolder Is Nothing Then
                                    oServer.ServerFolderID = String.Empty
                                End If
                            End If
                            If String.IsNullOrEmpty(oServer.ServerFolderID) Then
                                Dim sRootFolderName As String = KHCommonControls.SharedProc.GetConfigurationSetting("FileSharingRootFolderName")
                                If String.IsNullOrEmpty(sRootFolderName) Then
                                    sRootFolderName = "Evlavel"
                                    KHCommonControls.SharedProc.SetConfigurationSetting("FileSharingRootFolderName", sRootFolderName)
                                End If

                                For Each oRootFolder As KHFileShare.iKHShareFolder In oServerConnection.SharingRootFolder.KHChildFolders
                                    If oRootFolder.KHFolderName = sRootFolderName Then
                                        oServer.ServerFolderID = oRootFolder.KHFolderId
                                        oServer.SaveRootFolder()
                                    End If
                                Next
                            End If

                            oServerParentFolder = Nothing
                            Dim oServerMatterFolder As FileShareMatterMapping = Nothing
                            Dim oServerClientFolder As FileShareClientMapping = Nothing
                            ' Missing matter and client mappings get placeholders that are also
                            ' added to the local dictionaries, so the privilege check after this
                            ' loop covers this server too.
                            If collServerMatterFolders.ContainsKey(nServerID) Then
                                oServerMatterFolder = collServerMatterFolders.Item(nServerID)
                            Else
                                oServerMatterFolder = New FileShareMatterMapping
                                oServerMatterFolder.ServerID = oServer.ServerID
                                oServerMatterFolder.MatterCode = oMainWindow.moCurrentMatter.MatterCode
                                oServerMatterFolder.ServerFolderID = String.Empty
                                collServerMatterFolders.Add(oServerMatterFolder.ServerID, oServerMatterFolder)
                            End If
                            If collServerClientFolders.ContainsKey(nServerID) Then
                                oServerClientFolder = collServerClientFolders.Item(nServerID)
                            Else
                                oServerClientFolder = New FileShareClientMapping
                                oServerClientFolder.ServerID = oServer.ServerID
                                oServerClientFolder.ClientCode = oMainWindow.moCurrentMatter.ClientCode
                                oServerClientFolder.ServerFolderID = String.Empty
                                collServerClientFolders.Add(oServerClientFolder.ServerID, oServerClientFolder)
                            End If

                            If Not String.IsNullOrEmpty(oServerMatterFolder.ServerFolderID) Then
                                Try
                                    oServerParentFolder = oServerConnection.GetFolder(oServerMatterFolder.ServerFolderID)
                                Catch
                                End Try
                                If oServerParentFolder Is Nothing Then
                                    oServerMatterFolder.ServerFolderID = String.Empty
                                End If
                            End If

                            If String.IsNullOrEmpty(oServerMatterFolder.ServerFolderID) Then
                                Dim oRootFolder As KHFileShare.iKHShareFolder = Nothing
                                Dim oMatterFolder As KHFileShare.iKHShareFolder = Nothing
                                Try
                                    oRootFolder = oServerConnection.GetFolder(oServer.ServerFolderID)
                                Catch
                                End Try
                                If oRootFolder IsNot Nothing Then
                                    Dim oClientFolder As KHFileShare.iKHShareFolder = Nothing
                                    If Not String.IsNullOrEmpty(oServerClientFolder.ServerFolderID) Then
                                        oClientFolder = oServerConnection.GetFolder(oServerClientFolder.ServerFolderID)
                                    Else
                                        ' The client folder is looked for through the server's
                                        ' search by client code, comparing MakeFilePathEvenSafer
                                        ' of each result with MakeFilePathEvenSafer(ClientName)
                                        ' (MakeFilePathEvenSafer(ClientCode)).
                                        For Each oFoundRootFolder As KHFileShare.iKHShareFolder In oRootFolder.KHChildFoldersSearch(oMainWindow.moCurrentMatter.ClientCode)
                                            If MakeFilePathEvenSafer(oFoundRootFolder.KHFolderName) = MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientName) & " (" & MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientCode) & ")" Then
                                                oClientFolder = oFoundRootFolder
                                                oServerClientFolder.ServerFolderID = oClientFolder.KHFolderId
                                                oServerClientFolder.Save()
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    If Not String.IsNullOrEmpty(oServer.ServerCollabMatter) Then
                                        For Each oFoundClientFolder As KHFileShare.iKHShareFolder In oRootFolder.KHChildFoldersSearch(oServer.ServerCollabMatter)
                                            If MakeFilePathEvenSafer(oFoundClientFolder.KHFolderName) = MakeFilePathEvenSafer(oServer.ServerCollabMatter) Then
                                                oMatterFolder = oFoundClientFolder
                                                Exit For
                                            End If
                                        Next
                                    Else
                                        For Each oFoundClientFolder As KHFileShare.iKHShareFolder In oRootFolder.KHChildFoldersSearch(oMainWindow.moCurrentMatter.MatterCode)
                                            If MakeFilePathEvenSafer(oFoundClientFolder.KHFolderName) = MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.MatterCode & " - " & oMainWindow.moCurrentMatter.MatterDescription) Then
                                                oMatterFolder = oFoundClientFolder
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    ' A client folder is created only when neither a matter nor a
                                    ' client folder was found. If creation returns Nothing, the
                                    ' root folder is fetched instead and its ID stored as the
                                    ' client folder, so a matter folder created below lands
                                    ' directly under the root.
                                    If oMatterFolder Is Nothing AndAlso oClientFolder Is Nothing Then
                                        oClientFolder = oServerConnection.CreateFolder(oServer.ServerFolderID, MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientName) & " (" & MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientCode) & ")", MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientName) & " (" & MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.ClientCode) & ")")
                                        If oClientFolder Is Nothing Then
                                            Try
                                                oClientFolder = oServerConnection.GetFolder(oServer.ServerFolderID)
                                            Catch
                                            End Try
                                        End If
                                        oServerClientFolder.ServerFolderID = oClientFolder.KHFolderId
                                        oServerClientFolder.Save()
                                    End If
                                End If
                                ' Same naming and placement order as in SynchronizeFolderShares,
                                ' using the main window's current matter.
                                If oMatterFolder Is Nothing Then
                                    If Not String.IsNullOrEmpty(oServer.ServerCollabMatter) Then
                                        oMatterFolder = oServerConnection.CreateFolder(oServer.ServerFolderID, oServer.ServerCollabMatter, oServer.ServerCollabMatter)
                                    ElseIf Not String.IsNullOrEmpty(oServerClientFolder.ServerFolderID) Then
                                        oMatterFolder = oServerConnection.CreateFolder(oServerClientFolder.ServerFolderID, MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.MatterDescription) & " (" & MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.MatterCode) & ")", MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.MatterDescription) & " (" & MakeFilePathEvenSafer(oMainWindow.moCurrentMatter.MatterCode) & ")")
                                    Else
                                        oMatterFolder = oServerConnection.CreateFolder(oServer.ServerFolderID, oMainWindow.moCurrentMatter.MatterCode & " - " & oMainWindow.moCurrentMatter.MatterDescription, oMainWindow.moCurrentMatter.MatterCode & " - " & oMainWindow.moCurrentMatter.MatterDescription)
                                    End If
                                End If
                                If oMatterFolder IsNot Nothing Then
                                    If Not String.IsNullOrEmpty(oMatterFolder.KHFolderId) Then
                                        oServerMatterFolder.ServerFolderID = oMatterFolder.KHFolderId
                                        oServerMatterFolder.Save()
                                    Else
                                        '* Indicate a problem creating a folder...
                                        bKeepGoing = False
                                    End If
                                Else
                                    '* Indicate a problem creating a folder...
                                    bKeepGoing = False
                                End If
                            End If

                            ' Share folder: a stale ID is cleared, then a child of the matter
                            ' folder is searched for by the document folder's name, or by the
                            ' server's collaboration folder name when set, and created with that
                            ' name if absent. Only a non-empty new ID is saved.
                            If bKeepGoing Then
                                oServerShareFolder = Nothing
                                If Not String.IsNullOrEmpty(oServerShare.ServerFolderID) Then
                                    Try
                                        oServerShareFolder = oServerConnection.GetFolder(oServerShare.ServerFolderID)
                                    Catch
                                    End Try
                                    If oServerShareFolder Is Nothing Then
                                        oServerShare.ServerFolderID = String.Empty
                                    End If
                                End If

                                If String.IsNullOrEmpty(oServerShare.ServerFolderID) Then
                                    Dim oMatterFolder As KHFileShare.iKHShareFolder = Nothing
                                    Dim oServerRootFolder As KHFileShare.iKHShareFolder = Nothing
                                    Try
                                        oServerRootFolder = oServerConnection.GetFolder(oServer.ServerFolderID)
                                    Catch
                                    End Try
                                    If oServerRootFolder IsNot Nothing Then
                                        If String.IsNullOrEmpty(oServer.ServerCollabFolder) Then
                                            For Each oFoundMatterFolder As KHFileShare.iKHShareFolder In oServerConnection.GetFolder(oServerMatterFolder.ServerFolderID).KHChildFoldersSearch(oFolder.foldername)
                                                If MakeFilePathEvenSafer(oFoundMatterFolder.KHFolderName) = MakeFilePathEvenSafer(oFolder.foldername) Then
                                                    oMatterFolder = oServerConnection.GetFolder(oFoundMatterFolder.KHFolderId)
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            For Each oFoundMatterFolder2 As KHFileShare.iKHShareFolder In oServerConnection.GetFolder(oServerMatterFolder.ServerFolderID).KHChildFoldersSearch(oServer.ServerCollabFolder)
                                                If MakeFilePathEvenSafer(oFoundMatterFolder2.KHFolderName) = MakeFilePathEvenSafer(oServer.ServerCollabFolder) Then
                                                    oMatterFolder = oServerConnection.GetFolder(oFoundMatterFolder2.KHFolderId)
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    End If

                                    If oMatterFolder Is Nothing Then
                                        If String.IsNullOrEmpty(oServer.ServerCollabFolder) Then
                                            ' A created share folder carries the description
                                            ' MatterCode - MatterDescription, the same description
                                            ' used when SynchronizeFolderShares recreates a
                                            ' vanished folder.
                                            oMatterFolder = oServerConnection.CreateFolder(oServerMatterFolder.ServerFolderID, oFolder.foldername, oMainWindow.moCurrentMatter.MatterCode & " - " & oMainWindow.moCurrentMatter.MatterDescription)
                                        Else
                                            oMatterFolder = oServerConnection.CreateFolder(oServerMatterFolder.ServerFolderID, oServer.ServerCollabFolder, oMainWindow.moCurrentMatter.MatterCode & " - " & oMainWindow.moCurrentMatter.MatterDescription)
                                        End If
                                    End If
                                    If oMatterFolder IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(oMatterFolder.KHFolderId) Then
                                            oServerShare.ServerFolderID = oMatterFolder.KHFolderId
                                            oServerShare.Save()
                                        Else
                                            '* Indicate a problem creating a folder...
                                            bKeepGoing = False
                                        End If
                                    Else
                                        '* Indicate a problem creating a folder...
                                        bKeepGoing = False
                                    End If
                                End If
                            End If
                            oServerParentFolder = Nothing
                        End If
                    Catch ex As Exception
                        bKeepGoing = False
                    End Try
                End If
            Next

            '* Check that you have sharing privileges
            For Each nServerID As Integer In collServerMatterFolders.Keys
                ' Final privilege check: every server with a matter mapping must have a reachable
                ' root folder. Exceptions here are swallowed and leave bKeepGoing unchanged.
                If bKeepGoing Then
                    Dim oServerMatterShare As FileShareMatterMapping = collServerMatterFolders.Item(nServerID)
                    Dim oServer As FileShareRootFolder = Nothing
                    oServer = FileShareRootFolder.GetFileShareServer(oServerMatterShare.ServerID)
                    If oServer IsNot Nothing Then
                        Try
                            Dim sServerHandlerName As String = oServer.ServerName
                            CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                            Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(sServerHandlerName).FileShareConnection
                            Dim oServerParentFolder As KHFileShare.iKHShareFolder = Nothing
                            Try
                                oServerParentFolder = oServerConnection.GetFolder(oServer.ServerFolderID)
                            Catch
                            End Try
                            If oServerParentFolder Is Nothing Then
                                bKeepGoing = False
                            End If
                        Catch
                        End Try
                    End If
                End If
            Next

            ' On failure a newly flagged folder is set back to not shared, while a folder that was
            ' already shared keeps its flag; the message then ends the toggle.
            If Not bKeepGoing Then
                If oFolder.FolderIsShared <> "Yes" Then
                    DBCode.ExecuteNonQueryStayConnected("FileSharingShareFolder", oFolder.id.ToString, "0")
                End If
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(oMainWindow, ResCode.GetResourceString("FileSharingInsufficientPrivileges"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, oButtons, , 1)
                FileShareSyncWindow.FileSyncParametersObject.StopSyncProcess = True
                Exit Sub
            End If

            ' Reaching here with an already shared folder completes the unshare by clearing its
            ' flag.
            If oFolder.FolderIsShared = "Yes" Then
                DBCode.ExecuteNonQueryStayConnected("FileSharingShareFolder", oFolder.id.ToString, "0")
            End If

            If nPurpose <> FileSharingPurposeWindow.FileSharingPurposes.nPublicMulti Then
                LaunchSynchronizeFolderShares()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a background pass for the current matter unless one is already running for it. The
    ''' parameter block, progress slots and sync window are prepared under the new thread's managed
    ''' ID before Start, because SynchronizeFolderShares finds them through
    ''' Thread.CurrentThread.ManagedThreadId, which stays the same once the thread runs.
    ''' </summary>
    Public Shared Sub LaunchSynchronizeFolderShares()
        If moSync IsNot Nothing Then
            If moSync.IsAlive Then
                Exit Sub
            End If
            ' A finished thread is cleared first; through the setter this leaves a Nothing
            ' placeholder that the next assignment replaces.
            moSync = Nothing
        End If

        Dim mySyncProcess As New Thread(New ThreadStart(AddressOf SynchronizeFolderShares))
        mySyncProcess.Name = "StartUpdateShares"
        Dim nCallingThreadID As Integer = mySyncProcess.ManagedThreadId
        ' Registered under the main window's current matter code before the thread starts, so a
        ' later launch for the same matter finds it.
        moSync = mySyncProcess
        ' A fresh CurrentMatter is loaded for the worker, so the pass keeps working on its own
        ' matter object if the main window switches matters meanwhile.
        Dim oCurrMatter As New CurrentMatter
        oCurrMatter.GetMatter(oMainWindow.moCurrentMatter.MatterCode)
        FileShareSyncWindow.FileSyncParametersPrivate(nCallingThreadID).oCurrentMatter = oCurrMatter
        FileShareSyncWindow.FileSyncParametersPrivate(nCallingThreadID).FileSyncError = False
        FileShareSyncWindow.FileSyncParametersPrivate(nCallingThreadID).FileSyncErrorCaption = String.Empty
        FileShareSyncWindow.FileSyncParametersPrivate(nCallingThreadID).FileSyncErrorText = String.Empty
        FileShareSyncWindow.FileSyncParametersPrivate(nCallingThreadID).CancelProcess = False
        FileShareSyncWindow.FileSyncParametersPrivate(nCallingThreadID).StopSyncProcess = False
        FileShareSyncWindow.ShowSyncProcess(nCallingThreadID)
        FileShareSyncWindow.Activity(nCallingThreadID) = String.Empty
        FileShareSyncWindow.FolderName(nCallingThreadID) = String.Empty
        FileShareSyncWindow.FileName(nCallingThreadID) = String.Empty
        ' FolderCount starts at 1 and FolderItem at 0 until the worker sets the real folder count.
        FileShareSyncWindow.FolderCount(nCallingThreadID) = 1
        FileShareSyncWindow.FolderItem(nCallingThreadID) = 0
        System.Windows.Forms.Application.DoEvents()
        ' The apartment state can only be set before Start; the worker runs as STA.
        mySyncProcess.SetApartmentState(System.Threading.ApartmentState.STA)
        mySyncProcess.Start()
    End Sub

    ''' <summary>
    ''' Stops and forgets the sync thread for the matter recorded in the given thread's parameters,
    ''' then removes those parameters. The matter code comes from the parameters rather than the
    ''' main window, so the right thread is targeted even after the user has switched matters.
    ''' </summary>
    Public Shared Sub EndSynchronizeFolderShares(ByVal mnCallingThreadID As Integer)
        Dim oThread As System.Threading.Thread = Nothing
        Dim oSyncParameters As FileShareSyncParameters = FileShareSyncWindow.FileSyncParametersPrivate(mnCallingThreadID)
        If moSyncThreads.ContainsKey(oSyncParameters.oCurrentMatter.MatterCode) Then
            oThread = moSyncThreads.Item(oSyncParameters.oCurrentMatter.MatterCode)
        End If
        If oThread IsNot Nothing Then
            ' Pending UI work runs before the liveness check, so a thread that finishes meanwhile
            ' is only removed, not aborted.
            Globals.FWDoEvents()
            If oThread.IsAlive Then
                oThread.Abort()
            End If
            moSyncThreads.Remove(oSyncParameters.oCurrentMatter.MatterCode)
        End If
        oSyncParameters = Nothing
        FileShareSyncWindow.FileSyncParametersRemove(mnCallingThreadID)
    End Sub

    ''' <summary>
    ''' Asks chosen contacts to upload files into each server folder mapped to a shared document
    ''' folder. For each reachable folder the user picks recipients and wording, access is granted
    ''' to those emails, a file request is created on the server, and it is either mailed through
    ''' Outlook with an Upload button or recorded as a diary step when the API option is chosen. A
    ''' cancel, a refused grant or a failed request ends the method, including for servers not yet
    ''' visited.
    ''' </summary>
    Public Shared Sub RequestFiles(ByVal oFolder As KHDocFolderTree.DocFolderItem,
                                   ByVal oOwner As Window)
        Globals.FWDoEvents()
        '* Logon to Handler(s), if necessary
        If Not FileSharingLoggedIn(oFolder.id) Then
            For Each oFoundCaseDocumentsPage As CaseDocumentsPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDocumentsPages
                oFoundCaseDocumentsPage.ReloadPage()
                oFoundCaseDocumentsPage.RefreshDocumentList()
            Next
            If Not FileSharingEnabled Then
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync2.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbSetup.dp_FileSharing.Visibility = Windows.Visibility.Collapsed
                Exit Sub
            End If
        Else
            Dim collServerFolders As Dictionary(Of Integer, FileShareFolderMapping) = Nothing
            ' Requests only make sense on a shared folder; otherwise a message is shown and
            ' nothing else happens.
            If oFolder.FolderIsShared = "Yes" Then
                collServerFolders = FileShareFolderMapping.GetFileShareFolderMappings(oFolder.id)
            Else
                Dim btns As New List(Of String)
                btns.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(oOwner, ResCode.GetResourceString("FileSharingFolderNotShared"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Information, btns, , 1)
                Exit Sub
            End If

            If collServerFolders IsNot Nothing Then
                For Each nServerID As Integer In collServerFolders.Keys
                    Dim oServerShare As FileShareFolderMapping = collServerFolders.Item(nServerID)
                    Dim oServer As FileShareRootFolder = Nothing
                    oServer = FileShareRootFolder.GetFileShareServer(nServerID)
                    Dim oServerShareFolder As KHFileShare.iKHShareFolder
                    Dim oServerConnection As KHFileShare.iKHShare
                    oServerShareFolder = Nothing
                    If oServer IsNot Nothing Then
                        CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                        oServerConnection = KHFileShare.FileShareHandler.FileShares(oServer.ServerName).FileShareConnection
                        Try
                            oServerShareFolder = oServerConnection.GetFolder(oServerShare.ServerFolderID)
                        Catch
                        End Try
                    End If
                    If oServerShareFolder IsNot Nothing Then
                        Dim sSubject As String = String.Empty
                        Dim sPostMessage As String = String.Empty

                        ' The dialog receives the matter, server type and folder name, and its
                        ' purpose value selects the file-request variant; NotifyUsers and
                        ' LinkInviteFolder use other variants of the same dialog.
                        Dim oSendCredentials As New SelectCaseAssociateEmailsWindow(oMainWindow.moCurrentMatter.MatterCode, oServer.ServerType, oServerShareFolder.KHFolderName, SelectCaseAssociateEmailsWindow.SCEPurpose.FileSharing)
                        Dim colSelectedEmails As List(Of String) = Nothing
                        Dim colSelectedContacts As List(Of String) = Nothing
                        Dim bRequestThroughAPI As Boolean
                        oSendCredentials.Owner = oOwner
                        oSendCredentials.ShowDialog()
                        If Not oSendCredentials.Cancelled Then
                            colSelectedEmails = oSendCredentials.SelectedEmails
                            colSelectedContacts = oSendCredentials.SelectedContacts
                            sSubject = oSendCredentials.Subject
                            sPostMessage = oSendCredentials.Body
                            bRequestThroughAPI = oSendCredentials.SendThroughAPI
                        End If
                        oSendCredentials = Nothing
                        ' A cancelled dialog leaves colSelectedEmails as Nothing, which ends the
                        ' method.
                        If colSelectedEmails Is Nothing Then
                            Exit Sub
                        End If

                        Dim myKHRequest As KHFileShare.iKHRequest = Nothing
                        Dim nWasCount As Integer = colSelectedEmails.Count
                        ' GrantAccessToEmails returns the emails it could grant, and Nothing
                        ' counts as none. Any shortfall, for example 2 granted out of 3 selected,
                        ' stops with a message before any request is made.
                        colSelectedEmails = oServerShareFolder.GrantAccessToEmails(colSelectedEmails)
                        If colSelectedEmails Is Nothing Then
                            colSelectedEmails = New List(Of String)
                        End If
                        If colSelectedEmails.Count < nWasCount Then
                            Dim btns As New List(Of String)
                            btns.Add(KHSkin.GetResourceString("OkButton"))
                            ShowMessage(oOwner, ResCode.GetResourceString("FileSharingUnableToGrantAccess"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, btns, , 1)
                            Exit Sub
                        End If

                        ' An exception from the request call shows its own message and ends the
                        ' method.
                        Try
                            myKHRequest = oServerShareFolder.RequestFiles(bRequestThroughAPI, sSubject, sPostMessage, colSelectedEmails)
                        Catch ex As Exception
                            Dim oButtons As New List(Of String)
                            oButtons.Add(KHSkin.GetResourceString("OkButton"))
                            ShowMessage(oOwner, ex.Message, ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, oButtons, , 1)
                            Exit Sub
                        End Try

                        Dim sEmails As String = String.Empty
                        Dim sContacts As String = String.Empty
                        ' Emails and contacts are read as parallel lists by index. Only entries
                        ' containing @ go into the semicolon-separated recipient list; non-empty
                        ' contact names go into a comma-separated list used in the diary text.
                        For nLoop As Integer = 0 To colSelectedEmails.Count - 1
                            Dim sEmail As String = colSelectedEmails.Item(nLoop)
                            Dim sContact As String = colSelectedContacts.Item(nLoop)

                            If Not String.IsNullOrEmpty(sEmail) AndAlso sEmail.IndexOf("@") > -1 Then
                                If Not String.IsNullOrEmpty(sEmails) Then
                                    sEmails &= ";"
                                End If
                                sEmails &= sEmail
                            End If
                            If Not String.IsNullOrEmpty(sContact) Then
                                If Not String.IsNullOrEmpty(sContacts) Then
                                    sContacts &= ", "
                                End If
                                sContacts &= sContact
                            End If
                        Next

                        ' Without the API option the request link goes out in a mail prepared on
                        ' this machine, and only when at least one address was collected; with the
                        ' option, only a diary step is written here.
                        If Not bRequestThroughAPI Then
                            If Not String.IsNullOrEmpty(sEmails) Then
                                Dim oOutApp As Object = Nothing
                                Try
                                    oOutApp = MailOut.StartOutlook(6, True)
                                Catch
                                End Try
                                If oOutApp Is Nothing Then
                                    Exit Sub
                                End If
                                Dim oOMailItem As Object = Nothing
                                Try
                                    oOMailItem = oOutApp.CreateItem(0)
                                Catch
                                End Try
                                If oOMailItem Is Nothing Then
                                    Exit Sub
                                Else
                                    ' When an add-in object reports IsNewAddin, the matter code
                                    ' and an action code go into an XML block handed to the add-in
                                    ' once the mail window is open. Otherwise the matter code is
                                    ' written onto the item as a named property through its
                                    ' PropertyAccessor. Any failure in finding the add-in leaves
                                    ' bIsNewAddin False and uses the property route.
                                    Dim bIsNewAddin As Boolean = False
                                    Dim oKHAppObject As Object = Nothing
                                    Dim oKHAppObjectXmlDoc As System.Xml.XmlDocument = Nothing
                                    Try
                                        ' TryCast yields Nothing when the object is not the
                                        ' interop Application, and the resulting exception is
                                        ' absorbed by the empty Catch.
                                        Dim oAddins As Microsoft.Office.Core.COMAddIns = TryCast(oOutApp, Microsoft.Office.Interop.Outlook.Application).COMAddIns
                                        Dim oAddinName As Object = "EvlavelOutlookAddin.AddinModule"
                                        oKHAppObject = oAddins.Item(oAddinName).Object
                                        oKHAppObjectXmlDoc = New System.Xml.XmlDocument
                                        oKHAppObjectXmlDoc.AppendChild(oKHAppObjectXmlDoc.CreateElement("NewMailData"))
                                    Catch ex As Exception
                                    End Try
                                    If oKHAppObject IsNot Nothing Then
                                        Try
                                            bIsNewAddin = oKHAppObject.IsNewAddin
                                        Catch
                                        End Try
                                    End If
                                    If Not bIsNewAddin Then
                                        Dim oOutlookPropertyAccessor As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing
                                        Try
                                            oOutlookPropertyAccessor = CType(oOMailItem.PropertyAccessor,
                                                                    Microsoft.Office.Interop.Outlook.PropertyAccessor)
                                        Catch
                                        End Try
                                        If oOutlookPropertyAccessor IsNot Nothing Then
                                            Try
                                                oOutlookPropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}", oMainWindow.moCurrentMatter.MatterCode)
                                            Catch
                                            End Try
                                            Try
                                                ' The accessor is a COM object and is released as
                                                ' soon as the property has been set.
                                                Marshal.ReleaseComObject(oOutlookPropertyAccessor)
                                            Catch
                                            End Try
                                            oOutlookPropertyAccessor = Nothing
                                        End If
                                    Else
                                        ' The XML block gets CaseReference and ActionCode
                                        ' attributes, for example <NewMailData
                                        ' CaseReference="M100" ActionCode="EMI"/>.
                                        Dim oNewMailData As XmlNode = oKHAppObjectXmlDoc.SelectSingleNode("NewMailData")
                                        Dim oNewMailAttribute As XmlAttribute = oKHAppObjectXmlDoc.CreateAttribute("CaseReference")
                                        oNewMailAttribute.Value = oMainWindow.moCurrentMatter.MatterCode
                                        oNewMailData.Attributes.SetNamedItem(oNewMailAttribute)
                                        oNewMailAttribute = oKHAppObjectXmlDoc.CreateAttribute("ActionCode")
                                        oNewMailAttribute.Value = "EMI"
                                        oNewMailData.Attributes.SetNamedItem(oNewMailAttribute)
                                    End If
                                    Try
                                        oOMailItem.To = sEmails
                                    Catch
                                    End Try
                                    Try
                                        oOMailItem.BodyFormat = 2
                                        Dim sHTMLBody As String = "<div><p><span style='font-size:12.0pt;font-family:" & Chr(34) & "Calibri" & Chr(34) & ",sans-serif'>xxx</span><o:p></o:p></p><table border=0 cellspacing=0 cellpadding=0 style='border-collapse:collapse'><tr style='height:24.8pt'><td width=85 valign=top style='width:63.8pt;background:#00DA00;padding:0cm 5.4pt 0cm 5.4pt;height:24.8pt'><p align=center style='text-align:center'><span style='font-size:16.0pt;font-family:" & Chr(34) & "Calibri" & Chr(34) & ",sans-serif;color:black'><a href=" & Chr(34) & "xxxurl" & Chr(34) & "><span style='color:black'>Upload</span></a></span><span style='font-size:16.0pt;font-family:" & Chr(34) & "Calibri" & Chr(34) & ",sans-serif'><o:p></o:p></span></p></td></tr></table><p><o:p>&nbsp;</o:p></p></div>"
                                        ' "xxxurl" is replaced before "xxx" for the same reason as
                                        ' the token order in NotifyUsers. If the request call
                                        ' above returned Nothing, myKHRequest is Nothing. This line then
                                        ' throws, the Catch swallows it, and the mail opens
                                        ' without HTML body or subject.
                                        sHTMLBody = sHTMLBody.Replace("xxxurl", myKHRequest.KHRequestURL)
                                        sHTMLBody = sHTMLBody.Replace("xxx", HTMLEncode(sPostMessage))
                                        ' Setting the plain Body to the marker makes the item's
                                        ' HTMLBody contain it as text between tags; replacing
                                        ' >xxx< then puts the built fragment in its place while
                                        ' keeping the rest of the HTML the item generated.
                                        oOMailItem.Body = "xxx"
                                        oOMailItem.HTMLBody = oOMailItem.HTMLBody.Replace(">xxx<", ">" & sHTMLBody & "<")
                                        oOMailItem.Subject = sSubject
                                    Catch
                                    End Try
                                    Dim oMailForUs As Object = Nothing
                                    Try
                                        oMailForUs = oOMailItem.GetInspector
                                    Catch
                                    End Try
                                    If oMailForUs IsNot Nothing Then
                                        Try
                                            ' The mail is shown for the user to send; nothing is
                                            ' sent automatically on this path.
                                            oMailForUs.Activate()
                                        Catch
                                        End Try
                                        Try
                                            MailOut.BringToFore(oMailForUs)
                                        Catch
                                        End Try
                                        If bIsNewAddin Then
                                            Try
                                                oKHAppObject.SetSendTop(oMailForUs, oKHAppObjectXmlDoc.OuterXml)
                                            Catch ex As Exception
                                            End Try
                                        End If

                                        Try
                                            ' Inspector and item are released explicitly so their
                                            ' COM references do not wait for garbage collection.
                                            Marshal.ReleaseComObject(oMailForUs)
                                        Catch ex As Exception
                                        End Try
                                    End If

                                    Try
                                        Marshal.ReleaseComObject(oOMailItem)
                                    Catch ex As Exception
                                    End Try

                                    Try
                                        oOMailItem = Nothing
                                    Catch
                                    End Try
                                End If
                            End If
                        Else
                            '* Add to diary entry about instructing someone else...
                            sPostMessage &= vbCrLf & vbCrLf & "Server: " & oServerShare.ServerName
                            sPostMessage &= vbCrLf & "Folder: " & oFolder.foldername
                            sPostMessage &= vbCrLf & vbCrLf & "Sent To: " & sContacts

                            ' The server, folder and recipients are appended to the message first;
                            ' the diary step then receives the same UTC time, formatted yyyyMMdd
                            ' HH:mm:ss, in three slots, along with the matter, handler, team and
                            ' the recipient emails.
                            DBCode.ExecuteNonQueryStayConnected("CreateTemplatedDiaryStep", "1", _
                                                                GetUTCTime(Date.Now).ToString("yyyyMMdd HH:mm:ss"), _
                                                                GetUTCTime(Date.Now).ToString("yyyyMMdd HH:mm:ss"), _
                                                                GetUTCTime(Date.Now).ToString("yyyyMMdd HH:mm:ss"), _
                                                                oMainWindow.moCurrentMatter.MatterCode, _
                                                                "ADMFS", _
                                                                CurrentUser.msCurrentHandler, _
                                                                CurrentUser.msCurrentHandlerTeam, _
                                                                sPostMessage, _
                                                                "N", _
                                                                CurrentUser.msCurrentHandlerEmail, _
                                                                sEmails, _
                                                                "", _
                                                                "", _
                                                                "N", _
                                                                sSubject, _
                                                                "", _
                                                                "0", _
                                                                "1")

                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends recipients a link to each mapped server folder of a shared document folder. The link
    ''' is the server's configured client-folder URL with %01 replaced by the folder ID. When the
    ''' dialog chose the API option the mail is sent at once; otherwise it is opened for the user to
    ''' review.
    ''' </summary>
    Public Shared Sub NotifyUsers(ByVal oFolder As KHDocFolderTree.DocFolderItem,
                                  ByVal oOwner As Window)
        Globals.FWDoEvents()
        '* Logon to Handler(s), if necessary
        If Not FileSharingLoggedIn(oFolder.id) Then
            For Each oFoundCaseDocumentsPage As CaseDocumentsPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDocumentsPages
                oFoundCaseDocumentsPage.ReloadPage()
                oFoundCaseDocumentsPage.RefreshDocumentList()
            Next
            If Not FileSharingEnabled Then
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync2.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbSetup.dp_FileSharing.Visibility = Windows.Visibility.Collapsed
                Exit Sub
            End If
        Else
            Dim collServerFolders As Dictionary(Of Integer, FileShareFolderMapping) = Nothing
            If oFolder.FolderIsShared = "Yes" Then
                collServerFolders = FileShareFolderMapping.GetFileShareFolderMappings(oFolder.id)
            Else
                Dim btns As New List(Of String)
                btns.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(oOwner, ResCode.GetResourceString("FileSharingFolderNotShared"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Information, btns, , 1)
                Exit Sub
            End If

            If collServerFolders IsNot Nothing Then
                For Each nServerID As Integer In collServerFolders.Keys
                    Dim oServerShare As FileShareFolderMapping = collServerFolders.Item(nServerID)
                    Dim oServer As FileShareRootFolder = Nothing
                    oServer = FileShareRootFolder.GetFileShareServer(nServerID)
                    If oServer IsNot Nothing Then
                        CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                        Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(oServer.ServerName).FileShareConnection
                        Dim oServerShareFolder As KHFileShare.iKHShareFolder = Nothing
                        Try
                            oServerShareFolder = oServerConnection.GetFolder(oServerShare.ServerFolderID)
                        Catch
                        End Try
                        If oServerShareFolder IsNot Nothing Then
                            Dim sSubject As String = String.Empty
                            Dim sPostMessage As String = String.Empty

                            Dim oSendCredentials As New SelectCaseAssociateEmailsWindow(oMainWindow.moCurrentMatter.MatterCode, oServer.ServerType, oServerShareFolder.KHFolderName, SelectCaseAssociateEmailsWindow.SCEPurpose.Notification)
                            Dim colSelectedEmails As List(Of String) = Nothing
                            Dim colSelectedContacts As List(Of String) = Nothing
                            Dim bNotificationThroughAPI As Boolean
                            ' Example: a template containing %01 and a folder ID F42 gives the
                            ' same template with F42 in place of %01.
                            Dim sFolderLink As String = oServer.ServerClientFolderURL.Replace("%01", oServerShareFolder.KHFolderId)
                            oSendCredentials.Owner = oOwner
                            oSendCredentials.ShowDialog()
                            If Not oSendCredentials.Cancelled Then
                                colSelectedEmails = oSendCredentials.SelectedEmails
                                colSelectedContacts = oSendCredentials.SelectedContacts
                                sSubject = oSendCredentials.Subject
                                sPostMessage = oSendCredentials.Body
                                bNotificationThroughAPI = oSendCredentials.SendThroughAPI
                            End If
                            oSendCredentials = Nothing
                            If colSelectedEmails Is Nothing Then
                                Exit Sub
                            End If
                            Dim sEmails As String = String.Empty
                            Dim sContacts As String = String.Empty
                            For nLoop As Integer = 0 To colSelectedEmails.Count - 1
                                Dim sEmail As String = colSelectedEmails.Item(nLoop)
                                Dim sContact As String = colSelectedContacts.Item(nLoop)

                                If Not String.IsNullOrEmpty(sEmail) AndAlso sEmail.IndexOf("@") > -1 Then
                                    If Not String.IsNullOrEmpty(sEmails) Then
                                        sEmails &= ";"
                                    End If
                                    sEmails &= sEmail
                                End If
                                If Not String.IsNullOrEmpty(sContact) Then
                                    If Not String.IsNullOrEmpty(sContacts) Then
                                        sContacts &= ", "
                                    End If
                                    sContacts &= sContact
                                End If
                            Next
                            If Not String.IsNullOrEmpty(sEmails) Then
                                Dim oOutApp As Object = Nothing
                                Try
                                    oOutApp = MailOut.StartOutlook(6, True)
                                Catch
                                End Try
                                If oOutApp Is Nothing Then
                                    Exit Sub
                                End If
                                Dim oOMailItem As Object = Nothing
                                Try
                                    oOMailItem = oOutApp.CreateItem(0)
                                Catch
                                End Try
                                If oOMailItem Is Nothing Then
                                    Exit Sub
                                Else
                                    Dim bIsNewAddin As Boolean = False
                                    Dim oKHAppObject As Object = Nothing
                                    Dim oKHAppObjectXmlDoc As System.Xml.XmlDocument = Nothing
                                    Try
                                        Dim oAddins As Microsoft.Office.Core.COMAddIns = TryCast(oOutApp, Microsoft.Office.Interop.Outlook.Application).COMAddIns
                                        Dim oAddinName As Object = "EvlavelOutlookAddin.AddinModule"
                                        oKHAppObject = oAddins.Item(oAddinName).Object
                                        oKHAppObjectXmlDoc = New System.Xml.XmlDocument
                                        oKHAppObjectXmlDoc.AppendChild(oKHAppObjectXmlDoc.CreateElement("NewMailData"))
                                    Catch ex As Exception
                                    End Try
                                    If oKHAppObject IsNot Nothing Then
                                        Try
                                            bIsNewAddin = oKHAppObject.IsNewAddin
                                        Catch
                                        End Try
                                    End If
                                    If Not bIsNewAddin Then
                                        Dim oOutlookPropertyAccessor As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing
                                        Try
                                            oOutlookPropertyAccessor = CType(oOMailItem.PropertyAccessor,
                                                                    Microsoft.Office.Interop.Outlook.PropertyAccessor)
                                        Catch
                                        End Try
                                        If oOutlookPropertyAccessor IsNot Nothing Then
                                            Try
                                                oOutlookPropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}", oMainWindow.moCurrentMatter.MatterCode)
                                            Catch
                                            End Try
                                            Try
                                                Marshal.ReleaseComObject(oOutlookPropertyAccessor)
                                            Catch
                                            End Try
                                            oOutlookPropertyAccessor = Nothing
                                        End If
                                    Else
                                        Dim oNewMailData As XmlNode = oKHAppObjectXmlDoc.SelectSingleNode("NewMailData")
                                        Dim oNewMailAttribute As XmlAttribute = oKHAppObjectXmlDoc.CreateAttribute("CaseReference")
                                        oNewMailAttribute.Value = oMainWindow.moCurrentMatter.MatterCode
                                        oNewMailData.Attributes.SetNamedItem(oNewMailAttribute)
                                        oNewMailAttribute = oKHAppObjectXmlDoc.CreateAttribute("ActionCode")
                                        oNewMailAttribute.Value = "EMI"
                                        oNewMailData.Attributes.SetNamedItem(oNewMailAttribute)
                                    End If
                                    Try
                                        oOMailItem.To = sEmails
                                    Catch
                                    End Try
                                    Try
                                        oOMailItem.BodyFormat = 2
                                        Dim sHTMLBody As String = "<div><p><span style='font-size:12.0pt;font-family:" & Chr(34) & "Calibri" & Chr(34) & ",sans-serif'>xxx</span><o:p></o:p></p><table border=0 cellspacing=0 cellpadding=0 style='border-collapse:collapse'><tr style='height:24.8pt'><td valign=top style='background:#00DA00;padding:0cm 5.4pt 0cm 5.4pt;height:24.8pt'><p align=center style='text-align:center'><span style='font-size:16.0pt;font-family:" & Chr(34) & "Calibri" & Chr(34) & ",sans-serif;color:black'><a href=" & Chr(34) & "xxxurl" & Chr(34) & "><span style='color:black'>Go to the &#34;xxxfolder&#34; folder</span></a></span><span style='font-size:16.0pt;font-family:" & Chr(34) & "Calibri" & Chr(34) & ",sans-serif'><o:p></o:p></span></p></td></tr></table><p><o:p>&nbsp;</o:p></p></div>"
                                        ' The tokens xxxfolder and xxxurl both begin with xxx, so
                                        ' they must be replaced before the plain xxx; replacing
                                        ' xxx first would turn them into the message followed by
                                        ' folder or url. The folder name goes in as it is, while
                                        ' the message is HTML-encoded.
                                        sHTMLBody = sHTMLBody.Replace("xxxfolder", oServerShareFolder.KHFolderName)
                                        sHTMLBody = sHTMLBody.Replace("xxxurl", sFolderLink)
                                        sHTMLBody = sHTMLBody.Replace("xxx", HTMLEncode(sPostMessage))
                                        oOMailItem.Body = "xxx"
                                        oOMailItem.HTMLBody = oOMailItem.HTMLBody.Replace(">xxx<", ">" & sHTMLBody & "<")
                                        oOMailItem.Subject = sSubject
                                    Catch
                                    End Try
                                    If bNotificationThroughAPI Then
                                        ' Send dispatches the item without showing it, so the
                                        ' inspector and add-in steps below run only on the other
                                        ' path.
                                        oOMailItem.Send()
                                    Else
                                        Dim oMailForUs As Object = Nothing
                                        Try
                                            oMailForUs = oOMailItem.GetInspector
                                        Catch
                                        End Try
                                        If oMailForUs IsNot Nothing Then
                                            Try
                                                oMailForUs.Activate()
                                            Catch
                                            End Try
                                            Try
                                                MailOut.BringToFore(oMailForUs)
                                            Catch
                                            End Try
                                            If bIsNewAddin Then
                                                Try
                                                    oKHAppObject.SetSendTop(oMailForUs, oKHAppObjectXmlDoc.OuterXml)
                                                Catch ex As Exception
                                                End Try
                                            End If

                                            Try
                                                Marshal.ReleaseComObject(oMailForUs)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If

                                    Try
                                        Marshal.ReleaseComObject(oOMailItem)
                                    Catch ex As Exception
                                    End Try

                                    Try
                                        oOMailItem = Nothing
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens each mapped server folder in the default browser, preferring the URL the connection
    ''' reports and falling back to the server's configured client-folder URL with %01 replaced by
    ''' the folder ID. Servers with no resolvable link are skipped without a message.
    ''' </summary>
    Public Shared Sub ViewFolderInBrowser(ByVal oFolder As KHDocFolderTree.DocFolderItem,
                                          ByVal oOwner As Window)
        Globals.FWDoEvents()
        '* Logon to Handler(s), if necessary
        If Not FileSharingLoggedIn(oFolder.id) Then
            For Each oFoundCaseDocumentsPage As CaseDocumentsPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDocumentsPages
                oFoundCaseDocumentsPage.ReloadPage()
                oFoundCaseDocumentsPage.RefreshDocumentList()
            Next
            If Not FileSharingEnabled Then
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync2.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbSetup.dp_FileSharing.Visibility = Windows.Visibility.Collapsed
                Exit Sub
            End If
        Else
            Dim collServerFolders As Dictionary(Of Integer, FileShareFolderMapping) = Nothing
            If oFolder.FolderIsShared = "Yes" Then
                collServerFolders = FileShareFolderMapping.GetFileShareFolderMappings(oFolder.id)
            Else
                Dim btns As New List(Of String)
                btns.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(oOwner, ResCode.GetResourceString("FileSharingFolderNotShared"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Information, btns, , 1)
                Exit Sub
            End If

            If collServerFolders IsNot Nothing Then
                For Each nServerID As Integer In collServerFolders.Keys
                    Dim oServerShare As FileShareFolderMapping = collServerFolders.Item(nServerID)

                    Dim sFolderLink As String = String.Empty

                    Dim oServer As FileShareRootFolder = Nothing
                    oServer = FileShareRootFolder.GetFileShareServer(nServerID)
                    If oServer IsNot Nothing Then
                        CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                        Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(oServer.ServerName).FileShareConnection

                        '* attempt to retrieve the access URL for the folder
                        Try
                            ' An exception or an empty result from the connection falls back to
                            ' the configured template below.
                            sFolderLink = oServerConnection.KHFolderAccessURL(oServerShare.ServerFolderID)
                        Catch
                        End Try

                        If String.IsNullOrEmpty(sFolderLink) Then
                            Try
                                oServer = Nothing
                                oServer = FileShareRootFolder.GetFileShareServer(nServerID)
                                If oServer IsNot Nothing Then
                                    '* Alternative: the configured client folder URL
                                    sFolderLink = oServer.ServerClientFolderURL.Replace("%01", oServerShare.ServerFolderID)
                                End If
                            Catch
                            End Try
                        End If
                    End If

                    If Not String.IsNullOrEmpty(sFolderLink) Then
                        ' Process.Start with a URL hands it to the shell, which opens it with the
                        ' default handler.
                        System.Diagnostics.Process.Start(sFolderLink)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prepares an invitation for a shared folder owned by this side. For each mapped server it
    ''' collects the folder chain IDs, asks for the credentials to pass on, writes an encrypted
    ''' settings file describing the server and folders, and opens a mail with that file attached.
    ''' Folders that are not shared, or shared but not owned, are refused with a message.
    ''' </summary>
    Public Shared Sub LinkInviteFolder(ByVal oFolder As KHDocFolderTree.DocFolderItem,
                                          ByVal oOwner As Window)
        Globals.FWDoEvents()
        '* Logon to Handler(s), if necessary
        If Not FileSharingLoggedIn(oFolder.id) Then
            For Each oFoundCaseDocumentsPage As CaseDocumentsPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDocumentsPages
                oFoundCaseDocumentsPage.ReloadPage()
                oFoundCaseDocumentsPage.RefreshDocumentList()
            Next
            If Not FileSharingEnabled Then
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync2.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbSetup.dp_FileSharing.Visibility = Windows.Visibility.Collapsed
                Exit Sub
            End If
        Else
            Dim collServerFolders As Dictionary(Of Integer, FileShareFolderMapping) = Nothing
            If oFolder.FolderIsShared = "Yes" Then
                ' Invitations need the folder both shared and owned, each shown by the text Yes.
                If oFolder.FolderIsOurs = "Yes" Then
                    collServerFolders = FileShareFolderMapping.GetFileShareFolderMappings(oFolder.id)
                Else
                    Dim btns As New List(Of String)
                    btns.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(oOwner, ResCode.GetResourceString("FileSharingFolderNotOurs"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Information, btns, , 1)
                    Exit Sub
                End If
            Else
                Dim btns As New List(Of String)
                btns.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(oOwner, ResCode.GetResourceString("FileSharingFolderNotShared"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Information, btns, , 1)
                Exit Sub
            End If

            If collServerFolders IsNot Nothing Then
                For Each nServerID As Integer In collServerFolders.Keys
                    Dim oServerShare As FileShareFolderMapping = collServerFolders.Item(nServerID)

                    Dim oServer As FileShareRootFolder = Nothing
                    oServer = FileShareRootFolder.GetFileShareServer(nServerID)
                    If oServer Is Nothing Then
                        Continue For
                    End If
                    Dim sRootFolder As String = String.Empty
                    Dim sServerType As String = oServer.ServerType
                    Dim sDomain As String = oServer.ServerHost
                    Dim sDomainNamespace As String = oServer.Domain
                    Dim sSiteID As String = oServer.SiteID
                    Dim sClientID As String = Encryption.Encrypt(oServer.ClientID)
                    Dim sClientSecret As String = Encryption.Encrypt(oServer.ClientSecret)
                    Dim sClientUserID As String = String.Empty
                    Dim sClientPassword As String = String.Empty
                    Dim sCollabFolder As String = String.Empty
                    ' The collaboration matter name is MatterCode - MatterDescription cut to 50
                    ' characters and trimmed; a 60-character name keeps its first 50 characters
                    ' minus any trailing spaces.
                    Dim sCollabMatter As String = oMainWindow.moCurrentMatter.MatterCode & " - " & oMainWindow.moCurrentMatter.MatterDescription
                    Dim sFolderFolderID As String = String.Empty
                    Dim sMatterFolderID As String = String.Empty
                    Dim sServerFolderID As String = String.Empty
                    If sCollabMatter.Length > 50 Then
                        sCollabMatter = sCollabMatter.Substring(0, 50).Trim
                    End If

                    If oServer IsNot Nothing Then
                        CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                        Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(oServer.ServerName).FileShareConnection

                        ' IDs of the folder itself, its parent and its grandparent are recorded; a
                        ' parent that cannot be read leaves the higher IDs empty.
                        sFolderFolderID = oServerShare.ServerFolderID
                        Dim oMatterFolder As KHFileShare.iKHShareFolder = oServerConnection.GetFolder(oServerShare.ServerFolderID)
                        If oMatterFolder IsNot Nothing Then
                            sMatterFolderID = oMatterFolder.KHParentId
                            oMatterFolder = oServerConnection.GetFolder(oMatterFolder.KHParentId)
                            If oMatterFolder IsNot Nothing Then
                                sServerFolderID = oMatterFolder.KHParentId
                            End If
                        End If

                        ' The logon dialog opens with the connection's current user name and
                        ' password and skips validation; whatever it returns is encrypted for the
                        ' settings file. Cancelling ends the method.
                        Dim oSharingWith As New LogonDialog(CurrentUser.msCurrentHandler, oServer.ServerID, oServer.ServerHost, oServer.ServerType, oServerConnection)
                        oSharingWith.NoValidation = True
                        oSharingWith.ForPurpose = LogonDialog.FileShareLogonPurpose.LinkInvite
                        oSharingWith.Username = oServerConnection.Username
                        oSharingWith.Password = oServerConnection.Password
                        oSharingWith.Owner = oMainWindow
                        oSharingWith.ShowDialog()
                        If oSharingWith.Cancelled Then
                            Exit Sub
                        End If

                        sClientUserID = Encryption.Encrypt(oSharingWith.Username)
                        sClientPassword = Encryption.Encrypt(oSharingWith.Password)

                        ' The root folder's name and the shared folder's own name go into the
                        ' settings; folders that cannot be read leave these empty.
                        Dim oRootFolder As KHFileShare.iKHShareFolder = Nothing
                        Try
                            oRootFolder = oServerConnection.GetFolder(oServer.ServerFolderID)
                        Catch
                        End Try
                        If oRootFolder IsNot Nothing Then
                            sRootFolder = oRootFolder.KHFolderName
                        End If
                        oRootFolder = Nothing
                        Try
                            oRootFolder = oServerConnection.GetFolder(oServerShare.ServerFolderID)
                        Catch
                        End Try
                        If oRootFolder IsNot Nothing Then
                            sCollabFolder = oRootFolder.KHFolderName
                        End If
                    End If

                    Dim sSubject As String = String.Empty
                    Dim sBody As String = String.Empty
                    Dim oSendCredentials As New SelectCaseAssociateEmailsWindow(oMainWindow.moCurrentMatter.MatterCode, oServer.ServerType, sCollabFolder, SelectCaseAssociateEmailsWindow.SCEPurpose.FileSharingLinkInvite)
                    Dim colSelectedEmails As List(Of String) = Nothing
                    Dim colSelectedContacts As List(Of String) = Nothing
                    Dim bNotificationThroughAPI As Boolean
                    oSendCredentials.Owner = oOwner
                    oSendCredentials.ShowDialog()
                    If Not oSendCredentials.Cancelled Then
                        colSelectedEmails = oSendCredentials.SelectedEmails
                        colSelectedContacts = oSendCredentials.SelectedContacts
                        sSubject = oSendCredentials.Subject
                        sBody = oSendCredentials.Body
                        bNotificationThroughAPI = oSendCredentials.SendThroughAPI
                    End If
                    oSendCredentials = Nothing
                    If colSelectedEmails Is Nothing Then
                        Exit Sub
                    End If
                    Dim sEmails As String = String.Empty
                    Dim sContacts As String = String.Empty
                    For nLoop As Integer = 0 To colSelectedEmails.Count - 1
                        Dim sEmail As String = colSelectedEmails.Item(nLoop)
                        Dim sContact As String = colSelectedContacts.Item(nLoop)

                        If Not String.IsNullOrEmpty(sEmail) AndAlso sEmail.IndexOf("@") > -1 Then
                            If Not String.IsNullOrEmpty(sEmails) Then
                                sEmails &= ";"
                            End If
                            sEmails &= sEmail
                        End If
                        If Not String.IsNullOrEmpty(sContact) Then
                            If Not String.IsNullOrEmpty(sContacts) Then
                                sContacts &= ", "
                            End If
                            sContacts &= sContact
                        End If
                    Next
                    ' Nothing is written or sent when no selected entry contains an @.
                    If Not String.IsNullOrEmpty(sEmails) Then
                        ' The settings XML has a ServerType element and a Server element whose
                        ' attributes carry the host, domain, site, encrypted client ID and secret,
                        ' encrypted user credentials, the root, matter and folder names, and the
                        ' three folder IDs.
                        Dim oFileSharingSettings As New XmlDocument
                        Dim oKHFileSharingSettings As XmlElement = oFileSharingSettings.CreateElement("EvlavelFileSharingSettings")
                        oFileSharingSettings.AppendChild(oKHFileSharingSettings)
                        Dim oFSServerType As XmlElement = oFileSharingSettings.CreateElement("ServerType")
                        oFSServerType.InnerText = sServerType
                        oKHFileSharingSettings.AppendChild(oFSServerType)
                        Dim oFSServer As XmlElement = oFileSharingSettings.CreateElement("Server")
                        oKHFileSharingSettings.AppendChild(oFSServer)
                        Dim oAttrib As XmlAttribute = oFileSharingSettings.CreateAttribute("name")
                        oAttrib.Value = sDomain
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("domain")
                        oAttrib.Value = sDomainNamespace
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("siteid")
                        oAttrib.Value = sSiteID
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("clientid")
                        oAttrib.Value = sClientID
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("clientsecret")
                        oAttrib.Value = sClientSecret
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("rootfolder")
                        oAttrib.Value = sRootFolder
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("collabmatter")
                        oAttrib.Value = sCollabMatter
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("collabfolder")
                        oAttrib.Value = sCollabFolder
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("clientuserid")
                        oAttrib.Value = sClientUserID
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("clientpassword")
                        oAttrib.Value = sClientPassword
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("serverfolderid")
                        oAttrib.Value = sServerFolderID
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("matterfolderid")
                        oAttrib.Value = sMatterFolderID
                        oFSServer.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oFileSharingSettings.CreateAttribute("folderfolderid")
                        oAttrib.Value = sFolderFolderID
                        oFSServer.Attributes.SetNamedItem(oAttrib)

                        ' The file name is Share, the MakeFilePathEvenSafer form of the
                        ' collaboration matter name, the current tick count and the .FENDAREX
                        ' extension, placed in the temp folder; the tick count sets each name
                        ' apart from earlier ones.
                        Dim sFilename As String = "Share" & MakeFilePathEvenSafer(sCollabMatter) & Date.Now.Ticks.ToString & ".FENDAREX"
                        sFilename = Path.Combine(Path.GetTempPath, sFilename)
                        Try
                            If NetworkSecurity.FileExists(sFilename) Then
                                NetworkSecurity.DeleteFileHard(sFilename)
                            End If
                            ' The whole XML text is encrypted before writing, on top of the fields
                            ' already encrypted one by one.
                            NetworkSecurity.FileWriteAllText(sFilename, Encryption.Encrypt(oFileSharingSettings.OuterXml))
                        Catch
                            Try
                                If NetworkSecurity.FileExists(sFilename) Then
                                    NetworkSecurity.DeleteFileHard(sFilename)
                                End If
                            Catch
                            End Try
                            sFilename = String.Empty
                        End Try
                        ' If writing failed or left no file, sFilename is empty and the mail is
                        ' prepared without an attachment.
                        If Not NetworkSecurity.FileExists(sFilename) Then
                            sFilename = String.Empty
                        End If

                        Dim oOutApp As Object = Nothing
                        Try
                            oOutApp = MailOut.StartOutlook(6, True)
                        Catch
                        End Try
                        If oOutApp Is Nothing Then
                            Exit Sub
                        End If

                        Dim oOMailItem As Object = Nothing
                        Try
                            oOMailItem = oOutApp.CreateItem(0)
                        Catch
                        End Try
                        If oOMailItem Is Nothing Then
                            Exit Sub
                        End If

                        Dim bIsNewAddin As Boolean = False
                        Dim oKHAppObject As Object = Nothing
                        Dim oKHAppObjectXmlDoc As System.Xml.XmlDocument = Nothing
                        Try
                            Dim oAddins As Microsoft.Office.Core.COMAddIns = TryCast(oOutApp, Microsoft.Office.Interop.Outlook.Application).COMAddIns
                            Dim oAddinName As Object = "EvlavelOutlookAddin.AddinModule"
                            oKHAppObject = oAddins.Item(oAddinName).Object
                            oKHAppObjectXmlDoc = New System.Xml.XmlDocument
                            oKHAppObjectXmlDoc.AppendChild(oKHAppObjectXmlDoc.CreateElement("NewMailData"))
                        Catch ex As Exception
                        End Try
                        If oKHAppObject IsNot Nothing Then
                            Try
                                bIsNewAddin = oKHAppObject.IsNewAddin
                            Catch
                            End Try
                        End If
                        If Not bIsNewAddin Then
                            Dim oOutlookPropertyAccessor As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing
                            Try
                                oOutlookPropertyAccessor = CType(oOMailItem.PropertyAccessor,
                                                        Microsoft.Office.Interop.Outlook.PropertyAccessor)
                            Catch
                            End Try
                            If oOutlookPropertyAccessor IsNot Nothing Then
                                Try
                                    oOutlookPropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}", oMainWindow.moCurrentMatter.MatterCode)
                                Catch
                                End Try
                                Try
                                    Marshal.ReleaseComObject(oOutlookPropertyAccessor)
                                Catch
                                End Try
                                oOutlookPropertyAccessor = Nothing
                            End If
                        Else
                            Dim oNewMailData As XmlNode = oKHAppObjectXmlDoc.SelectSingleNode("NewMailData")
                            Dim oNewMailAttribute As XmlAttribute = oKHAppObjectXmlDoc.CreateAttribute("CaseReference")
                            oNewMailAttribute.Value = oMainWindow.moCurrentMatter.MatterCode
                            oNewMailData.Attributes.SetNamedItem(oNewMailAttribute)
                            oNewMailAttribute = oKHAppObjectXmlDoc.CreateAttribute("ActionCode")
                            oNewMailAttribute.Value = "EMI"
                            oNewMailData.Attributes.SetNamedItem(oNewMailAttribute)
                        End If
                        Try
                            oOMailItem.To = sEmails
                        Catch
                        End Try
                        ' The body uses the same marker replacement as RequestFiles, with the
                        ' message HTML-encoded and no button.
                        Try
                            oOMailItem.BodyFormat = 2
                            Dim sHTMLBody As String = "<div><p><span style='font-size:12.0pt;font-family:" & Chr(34) & "Calibri" & Chr(34) & ",sans-serif'>xxx</span><o:p></o:p></p><p><o:p>&nbsp;</o:p></p></div>"
                            sHTMLBody = sHTMLBody.Replace("xxx", HTMLEncode(sBody))
                            oOMailItem.Body = "xxx"
                            oOMailItem.HTMLBody = oOMailItem.HTMLBody.Replace(">xxx<", ">" & sHTMLBody & "<")
                            oOMailItem.Subject = sSubject
                        Catch
                        End Try
                        Try
                            If Not String.IsNullOrEmpty(sFilename) Then
                                ' Attachments.Add copies the file into the item, which is why the
                                ' temporary file can be deleted once the mail window is open.
                                oOMailItem.Attachments.Add(sFilename)
                            End If
                        Catch
                        End Try

                        Dim oMailForUs As Object = Nothing
                        Try
                            oMailForUs = oOMailItem.GetInspector
                        Catch
                        End Try
                        If oMailForUs IsNot Nothing Then
                            Try
                                oMailForUs.Activate()
                            Catch
                            End Try
                            Try
                                MailOut.BringToFore(oMailForUs)
                            Catch
                            End Try
                            If bIsNewAddin Then
                                Try
                                    oKHAppObject.SetSendTop(oMailForUs, oKHAppObjectXmlDoc.OuterXml)
                                Catch ex As Exception
                                End Try
                            End If

                            Try
                                Marshal.ReleaseComObject(oMailForUs)
                            Catch ex As Exception
                            End Try
                        End If

                        Try
                            Marshal.ReleaseComObject(oOMailItem)
                        Catch ex As Exception
                        End Try

                        Try
                            oOMailItem = Nothing
                        Catch
                        End Try

                        ' The temporary settings file is removed after the mail has been shown.
                        If Not String.IsNullOrEmpty(sFilename) Then
                            Try
                                If NetworkSecurity.FileExists(sFilename) Then
                                    NetworkSecurity.DeleteFileHard(sFilename)
                                End If
                            Catch
                            End Try
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the permissions page for each mapped server folder, from the connection's permissions
    ''' URL or else the server's configured permissions URL with %01 replaced by the folder ID.
    ''' </summary>
    Public Shared Sub MaintainFolderPermissionsInBrowser(ByVal oFolder As KHDocFolderTree.DocFolderItem,
                                                         ByVal oOwner As Window)
        Globals.FWDoEvents()
        '* Logon to Handler(s), if necessary
        If Not FileSharingLoggedIn(oFolder.id) Then
            For Each oFoundCaseDocumentsPage As CaseDocumentsPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDocumentsPages
                oFoundCaseDocumentsPage.ReloadPage()
                oFoundCaseDocumentsPage.RefreshDocumentList()
            Next
            If Not FileSharingEnabled Then
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbHome.dp_FolderSync2.Visibility = Windows.Visibility.Collapsed
                oMainWindow.MainRibbonBar.grbSetup.dp_FileSharing.Visibility = Windows.Visibility.Collapsed
                Exit Sub
            End If
        Else
            Dim collServerFolders As Dictionary(Of Integer, FileShareFolderMapping) = Nothing
            If oFolder.FolderIsShared = "Yes" Then
                collServerFolders = FileShareFolderMapping.GetFileShareFolderMappings(oFolder.id)
            Else
                Dim btns As New List(Of String)
                btns.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(oOwner, ResCode.GetResourceString("FileSharingFolderNotShared"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Information, btns, , 1)
                Exit Sub
            End If

            If collServerFolders IsNot Nothing Then
                For Each nServerID As Integer In collServerFolders.Keys
                    Dim oServerShare As FileShareFolderMapping = collServerFolders.Item(nServerID)

                    Dim sFolderLink As String = String.Empty

                    Dim oServer As FileShareRootFolder = Nothing
                    oServer = FileShareRootFolder.GetFileShareServer(nServerID)
                    If oServer IsNot Nothing Then
                        CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                        Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(oServer.ServerName).FileShareConnection

                        '* attempt to retrieve the permissions URL for the folder
                        Try
                            sFolderLink = oServerConnection.KHFolderPermissionsURL(oServerShare.ServerFolderID)
                        Catch
                        End Try

                        If String.IsNullOrEmpty(sFolderLink) Then
                            Try
                                oServer = Nothing
                                oServer = FileShareRootFolder.GetFileShareServer(nServerID)
                                If oServer IsNot Nothing Then
                                    '* Alternative: the configured client folder permissions URL
                                    sFolderLink = oServer.ServerClientFolderPermissionsURL.Replace("%01", oServerShare.ServerFolderID)
                                End If
                            Catch
                            End Try
                        End If
                    End If

                    ' When neither source gives a link for a known server, a message names the
                    ' server type; an unknown server is passed over silently.
                    If Not String.IsNullOrEmpty(sFolderLink) Then
                        System.Diagnostics.Process.Start(sFolderLink)
                    ElseIf oServer IsNot Nothing Then
                        Dim btns As New List(Of String)
                        btns.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(oMainWindow, ResCode.GetResourceString("FileSharingNoPermissionsURL", oServer.ServerType), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, btns, , 1)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the server copies of every shared document linked to an action. Returns True when
    ''' sharing is off or when nothing needed deleting. After the first missing server, missing file
    ''' or failed delete, bContinue stays False and later rows delete nothing, so the result tells
    ''' the caller whether every deletion succeeded.
    ''' </summary>
    Public Shared Function DeleteActionShares(ByVal nActionID As Integer) As Boolean
        If Not FileSharingEnabled Then
            Return True
        End If

        Dim bContinue As Boolean = True
        Dim oDataset As DataSet = Nothing
        Try
            ' A failed query leaves oDataset as Nothing and the method returns True.
            oDataset = DBCode.FillDataSetWithoutTransactionStayConnected("GetFileSharingActionDocuments", nActionID)
        Catch
        End Try
        If oDataset IsNot Nothing Then
            If oDataset.Tables IsNot Nothing AndAlso oDataset.Tables.Count > 0 AndAlso _
            oDataset.Tables(0).Columns IsNot Nothing AndAlso oDataset.Tables(0).Columns.Contains("FileSharingDocumentID") AndAlso _
            oDataset.Tables(0).Rows IsNot Nothing AndAlso oDataset.Tables(0).Rows.Count > 0 Then
                For Each oRow As DataRow In oDataset.Tables(0).Rows
                    Dim sFileSharingDocumentID As String = String.Empty
                    Dim nTrackReference As Integer = CInt(oRow.Item("TrackReference"))
                    Dim nDocFolderID As Integer = CInt(oRow.Item("FileSharingDocFoldersID"))
                    sFileSharingDocumentID = oRow.Item("FileSharingDocumentID").ToString

                    Dim oServer As FileShareRootFolder = Nothing
                    If bContinue Then
                        Try
                            oServer = FileShareRootFolder.GetFileShareServer(CInt(oRow.Item("FileSharingServersID")))
                        Catch
                        End Try
                        ' A missing server for one row also stops deletions for all later rows.
                        If oServer Is Nothing Then
                            bContinue = False
                        End If
                    End If

                    ' Rows with an empty shared-document ID have nothing on the server and are
                    ' passed over.
                    If Not String.IsNullOrEmpty(sFileSharingDocumentID) Then
                        If bContinue Then
                            CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                            Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(oServer.ServerName).FileShareConnection
                            Dim oShareFile As KHFileShare.iKHShareFile = Nothing
                            Try
                                oShareFile = oServerConnection.GetFile(sFileSharingDocumentID)
                            Catch
                            End Try
                            If oShareFile IsNot Nothing Then
                                bContinue = oShareFile.KHDelete
                            Else
                                bContinue = False
                            End If
                        End If
                    End If
                Next
            End If
            Try
                oDataset.Dispose()
            Catch
            End Try
            oDataset = Nothing
        End If

        Return bContinue
    End Function

    ''' <summary>
    ''' Same flow as DeleteActionShares, for the shared documents linked to a track reference.
    ''' </summary>
    Public Shared Function DeleteDiaryAttachmentShares(ByVal nParTrackReference As Integer) As Boolean
        If Not FileSharingEnabled Then
            Return True
        End If

        Dim bContinue As Boolean = True
        Dim oDataset As DataSet = Nothing
        Try
            oDataset = DBCode.FillDataSetWithoutTransactionStayConnected("GetFileSharingTrackReferenceDocuments", nParTrackReference)
        Catch
        End Try
        If oDataset IsNot Nothing Then
            If oDataset.Tables IsNot Nothing AndAlso oDataset.Tables.Count > 0 AndAlso _
            oDataset.Tables(0).Columns IsNot Nothing AndAlso oDataset.Tables(0).Columns.Contains("FileSharingDocumentID") AndAlso _
            oDataset.Tables(0).Rows IsNot Nothing AndAlso oDataset.Tables(0).Rows.Count > 0 Then
                For Each oRow As DataRow In oDataset.Tables(0).Rows
                    Dim sFileSharingDocumentID As String = String.Empty
                    Dim nTrackReference As Integer = CInt(oRow.Item("TrackReference"))
                    Dim nDocFolderID As Integer = CInt(oRow.Item("FileSharingDocFoldersID"))
                    sFileSharingDocumentID = oRow.Item("FileSharingDocumentID").ToString

                    Dim oServer As FileShareRootFolder = Nothing
                    If bContinue Then
                        Try
                            oServer = FileShareRootFolder.GetFileShareServer(CInt(oRow.Item("FileSharingServersID")))
                        Catch
                        End Try
                        If oServer Is Nothing Then
                            bContinue = False
                        End If
                    End If

                    If Not String.IsNullOrEmpty(sFileSharingDocumentID) Then
                        If bContinue Then
                            CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                            Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares(oServer.ServerName).FileShareConnection
                            Dim oShareFile As KHFileShare.iKHShareFile = Nothing
                            Try
                                oShareFile = oServerConnection.GetFile(sFileSharingDocumentID)
                            Catch
                            End Try
                            If oShareFile IsNot Nothing Then
                                bContinue = oShareFile.KHDelete
                            Else
                                bContinue = False
                            End If
                        End If
                    End If
                Next
            End If
            Try
                oDataset.Dispose()
            Catch
            End Try
            oDataset = Nothing
        End If

        Return bContinue
    End Function

    ''' <summary>
    ''' Deletes the server copies of one document, across all document folders when nDocFolderID is
    ''' 0, otherwise only in that folder. Returns False when the document cannot be found. Once a
    ''' delete fails or a file is missing on the server, bContinue stays False and no further
    ''' deletes are attempted, though remaining rows are still read.
    ''' </summary>
    Public Shared Function DeleteDiaryAttachmentShare(ByVal nTrackReference As Integer,
                                                      ByVal nDocFolderID As Integer) As Boolean
        Dim oDoc As DocumentListItem = Nothing
        Try
            oDoc = DocumentListItem.GetDocument(nTrackReference)
        Catch
        End Try
        ' A lookup that throws counts the same as a missing document.
        If oDoc Is Nothing Then
            Return False
        End If

        Dim bContinue As Boolean = True
        If FileSharingEnabled Then
            Dim sFileSharingDocumentID As String = String.Empty
            Dim oDataset As DataSet = Nothing
            Try
                oDataset = DBCode.FillDataSetWithoutTransactionStayConnected("GetFileSharingTrackReferenceDocuments", nTrackReference)
            Catch
            End Try
            If oDataset IsNot Nothing Then
                If oDataset.Tables IsNot Nothing AndAlso oDataset.Tables.Count > 0 AndAlso _
                oDataset.Tables(0).Columns IsNot Nothing AndAlso oDataset.Tables(0).Columns.Contains("FileSharingDocumentID") AndAlso _
                oDataset.Tables(0).Rows IsNot Nothing AndAlso oDataset.Tables(0).Rows.Count > 0 Then
                    For Each oRow As DataRow In oDataset.Tables(0).Rows
                        ' Or, unlike OrElse, evaluates both comparisons for every row.
                        If nDocFolderID = 0 Or oRow.Item("FileSharingDocFoldersID") = nDocFolderID Then
                            sFileSharingDocumentID = oRow.Item("FileSharingDocumentID").ToString
                            If Not String.IsNullOrEmpty(sFileSharingDocumentID) Then

                                Dim oServer As FileShareRootFolder = FileShareRootFolder.GetFileShareServer(CInt(oRow.Item("FileSharingServersID")))

                                Dim oServerConnection As KHFileShare.iKHShare = Nothing
                                CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                                oServerConnection = KHFileShare.FileShareHandler.FileShares(oServer.ServerName).FileShareConnection

                                If oServerConnection IsNot Nothing Then
                                    Dim oShareFile As KHFileShare.iKHShareFile = Nothing
                                    Try
                                        oShareFile = oServerConnection.GetFile(sFileSharingDocumentID)
                                    Catch ex As Exception
                                    End Try
                                    If oShareFile IsNot Nothing Then
                                        Try
                                            If bContinue Then
                                                bContinue = oShareFile.KHDelete
                                            End If
                                        Catch
                                        End Try
                                    Else
                                        bContinue = False
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                Try
                    oDataset.Dispose()
                Catch
                End Try
                oDataset = Nothing
            End If
        End If

        Return bContinue
    End Function

    ''' <summary>
    ''' Shows the OAuth2 logon window for the given URL and credentials; sCode is written only when
    ''' the window produces a non-empty code, so otherwise the caller's value stays as it was.
    ''' </summary>
    Public Shared Sub GetShareAuthorisationKey(ByVal sURL As String,
                                               ByVal sUserName As String,
                                               ByVal sPassword As String,
                                               ByRef sCode As String)

        Dim oGetKey As New OAuth2LogonWindow(sURL, sUserName, sPassword)
        oGetKey.Owner = oMainWindow
        oGetKey.ShowDialog()
        If Not String.IsNullOrEmpty(oGetKey.Code) Then
            sCode = oGetKey.Code
        End If

        oGetKey = Nothing
    End Sub

    ''' <summary>
    ''' Renames the server copies of a document after a local rename. Returns True when sharing is
    ''' off and False when the share query fails. Each share needs its document folder logged in,
    ''' and only folder-0 servers are renamed. A missing file, failed rename or failed login makes
    ''' the result False and skips the remaining shares.
    ''' </summary>
    Public Shared Function RenameDocument(ByVal nTrackReference As Integer,
                                          ByVal sDocumentName As String) As Boolean
        If Not FileSharingEnabled Then
            Return True
        End If

        Dim bContinue As Boolean = True
        Dim collFolderShares As New List(Of FileSharingTrackReferenceDocument)
        Dim oDataset As DataSet = Nothing
        Try
            ' A failed query or a Nothing result returns False before any server is contacted.
            oDataset = DBCode.FillDataSetWithoutTransactionStayConnected("GetAllFileSharesForTrackReference", nTrackReference.ToString)
        Catch
            Return False
        End Try
        If oDataset Is Nothing Then
            Return False
        End If
        If oDataset.Tables.Count = 0 Then
            bContinue = False
        End If
        If oDataset.Tables(0).Rows Is Nothing Then
            bContinue = False
        End If
        If bContinue Then
            If oDataset.Tables(0).Rows.Count > 0 Then
                For Each oRow As DataRow In oDataset.Tables(0).Rows
                    Dim oDoc As New FileSharingTrackReferenceDocument
                    oDoc.FileSharingDocumentID = CStr(oRow.Item("FileSharingDocumentID"))
                    oDoc.FileSharingDocFoldersID = CInt(oRow.Item("FileSharingDocFoldersID"))
                    oDoc.FileSharingServersID = CInt(oRow.Item("FileSharingServersID"))
                    oDoc.FilePath = CStr(oRow.Item("FilePath"))
                    collFolderShares.Add(oDoc)
                Next
            End If
        End If
        oDataset.Dispose()
        oDataset = Nothing

        For Each sShare As FileSharingTrackReferenceDocument In collFolderShares
            If bContinue Then
                ' FileSharingLoggedIn runs the prompting check for an unchecked folder, so a
                ' rename can bring up a logon question.
                If Not FileSharingLoggedIn(sShare.FileSharingDocFoldersID) Then
                    bContinue = False
                Else
                    Dim oServer As FileShareRootFolder = Nothing
                    oServer = FileShareRootFolder.GetFileShareServer(sShare.FileSharingServersID)
                    If oServer IsNot Nothing Then
                        CheckFileSharingLogons(CurrentUser.msCurrentHandler, oServer.ServerDocFolderID)
                        ' Unlike the other failures, a missing connection returns False at once
                        ' without trying the remaining shares.
                        If Not KHFileShare.FileShareHandler.FileShares.ContainsKey(oServer.ServerName) Then
                            Return False
                        End If

                        Dim oServerConnection As KHFileShare.iKHShare = KHFileShare.FileShareHandler.FileShares.Item(oServer.ServerName).FileShareConnection
                        Dim oShareFile As KHFileShare.iKHShareFile = Nothing
                        Try
                            oShareFile = oServerConnection.GetFile(sShare.FileSharingDocumentID)
                        Catch
                        End Try
                        If oShareFile Is Nothing Then
                            bContinue = False
                        End If
                        If bContinue Then
                            If oServer.ServerDocFolderID = 0 Then
                                ' KHRename returns Nothing when the rename fails. Example: a new
                                ' name Memo, track reference 88 and a .pdf path give Memo_88.pdf
                                ' when MakeFilePathEvenSafer leaves Memo unchanged.
                                If oShareFile.KHRename(MakeFilePathEvenSafer(sDocumentName) & "_" & nTrackReference.ToString & Path.GetExtension(sShare.FilePath)) Is Nothing Then
                                    bContinue = False
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Return bContinue
    End Function

    ''' <summary>
    ''' Asks whether to upload a large file, showing only its file name, and reports the answer
    ''' through bContinue, which is True only when ShowMessage returns 1. Afterwards pending UI work
    ''' is processed and the busy state is set again.
    ''' </summary>
    Private Shared Sub LargeFileUploadx(ByVal sFile As String,
                                        ByRef bContinue As Boolean)
        Dim btns As New List(Of String)
        btns.Add(KHSkin.GetResourceString("YesButton"))
        btns.Add(KHSkin.GetResourceString("NoButton"))
        sFile = System.IO.Path.GetFileName(sFile)
        Dim nRet As Integer = ShowMessage(oMainWindow, ResCode.GetResourceString("FileSharingLargeFile", sFile), ResCode.GetResourceString("FileSharingLargeFileHeader"), MessageDialog.IconType.Question, btns, , 2)
        If nRet = 1 Then
            bContinue = True
        Else
            bContinue = False
        End If

        Globals.FWDoEvents()
        BusyOrNot.SetBusy()
    End Sub
End Class
