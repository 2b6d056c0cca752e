' Checks that the drive letters returned by the GetDriveMappings query point at the expected UNC
' shares, and leads the user through remapping any that are missing, disconnected or pointed
' elsewhere. The application closes when a remap is refused or fails. The check is written to run
' off the UI thread: every dialog and timer call is marshalled through
' Application.Current.Dispatcher.Invoke. The keep-alive timer is stopped while the check runs and
' restarted afterwards unless Azure blob storage is in use. The file also holds general helpers
' for opening a KHData connection, waiting for processes to go idle, picking black or white text
' for a colour, creating a folder chain and emptying folders. Folder existence, creation,
' enumeration and deletion all go through KHNetworkSecurity.NetworkSecurity.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Threading
Imports EvlavelData
Imports Microsoft.Win32
Imports System.IO
Partial Public Class Globals
    ''' <summary>
    ''' Cache shared by every GetTextForegroundColour call, keyed by the colour text exactly as
    ''' passed in, with "black" or "white" as the value. Each key is added once, after a ContainsKey
    ''' miss.
    ''' </summary>
    Private Shared moColors As Dictionary(Of String, String)

    ''' <summary>
    ''' Builds a new KHData, names it after the application and registers it through
    ''' SetCurrentHandler. Returns Nothing if any of those steps throws, if reading its connection
    ''' throws, or if the connection exists but is not open; each of those failures disposes the
    ''' object first. On success the object is returned undisposed, so disposing it falls to the
    ''' caller.
    ''' </summary>
    Public Shared Function GetThreadConnection() As KHData
        Dim oConn As OleDbConnection = Nothing
        Dim oData As KHData = Nothing
        Try
            oData = New KHData()
            oData.ApplicationName(GetMyAppName())
            SetCurrentHandler(oData)
        Catch
            If oData IsNot Nothing Then
                Try
                    oData.Dispose()
                Catch : End Try
                oData = Nothing
            End If
        End Try
        If oData Is Nothing Then Return Nothing
        Try
            ' Reading EvlavelConnection can throw, so it is guarded separately. A connection of
            ' Nothing is not treated as a failure, and the KHData is still returned.
            oConn = oData.EvlavelConnection
        Catch
            Try
                oData.Dispose()
            Catch : End Try
            Return Nothing
        End Try
        If Not oConn Is Nothing Then
            If oConn.State <> ConnectionState.Open Then
                Try
                    oData.Dispose()
                Catch : End Try
                Try
                    ' Clearing oData here makes the final Return hand back Nothing for a
                    ' connection that did not open.
                    oData = Nothing
                Catch : End Try
            End If
            ' Only drops the local reference; the connection itself is neither closed nor disposed
            ' here.
            oConn = Nothing
        End If

        Return oData
    End Function

#Region "WNetGetConnection"
    ''' <summary>
    ''' Runs the drive-mapping check only for users outside the built-in Administrators role, and
    ''' only when the CheckDriveMapping registry value is "True". Afterwards it always records
    ''' whether the given folder exists, in mnSCWPFolderExists. Any exception is swallowed by the
    ''' outer Catch, and the timer restart below sits after that Try, so a stopped timer is still
    ''' restarted.
    ''' </summary>
    Private Shared Sub CheckSCWPFolderExists(ByVal sSCWPFolder As String)
        Dim bStoppedNetworkTimer As Boolean = False
        ' The dialogs and timer calls below need the WPF application's dispatcher, so without one
        ' there is nothing to do and mnSCWPFolderExists stays unchanged.
        If Application.Current Is Nothing Then Exit Sub
        If Application.Current.Dispatcher Is Nothing Then Exit Sub
        Try
            Dim oIdent As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
            Dim oPrincipal As New System.Security.Principal.WindowsPrincipal(oIdent)
            If oPrincipal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator) = False Then
                If RegCode.GetAppRegistryKey.GetValue("CheckDriveMapping", "False") = "True" Then
                    If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                        ' Invoke is synchronous, so the timer is stopped before any drive is
                        ' probed.
                        Application.Current.Dispatcher.Invoke(Sub()
                                                                  StopKTATimer()
                                                              End Sub, System.Windows.Threading.DispatcherPriority.Render)
                    End If
                    ' Set only once the timer has actually been stopped, so the restart at the end
                    ' pairs with this stop.
                    bStoppedNetworkTimer = True
                    Dim odsDrives As DataSet = Nothing
                    Dim bDrivesLoaded As Boolean = False
                    Try
                        ' A failed query is swallowed, which leaves odsDrives as Nothing and skips
                        ' the whole check.
                        odsDrives = DBCode.FillDataSetStayConnected("GetDriveMappings", New String() {})
                    Catch : End Try
                    If odsDrives IsNot Nothing Then
                        If odsDrives.Tables IsNot Nothing Then
                            If odsDrives.Tables.Count > 0 Then
                                If odsDrives.Tables(0).Columns IsNot Nothing Then
                                    ' Both columns must be present, because every branch below
                                    ' reads Drive and UNC by name.
                                    If odsDrives.Tables(0).Columns.Contains("UNC") And odsDrives.Tables(0).Columns.Contains("Drive") Then
                                        If odsDrives.Tables(0).Rows IsNot Nothing Then
                                            bDrivesLoaded = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If bDrivesLoaded Then
                        For Each oDrive As DataRow In odsDrives.Tables(0).Rows
                            Dim oDriveInfo As DriveInfo = Nothing
                            Try
                                ' A Drive value that DriveInfo rejects leaves oDriveInfo as
                                ' Nothing, and that row is skipped.
                                oDriveInfo = New DriveInfo(oDrive("Drive"))
                            Catch : End Try
                            If Not oDriveInfo Is Nothing Then
                                ' A drive that is not ready is classified by its type.
                                ' NoRootDirectory means the letter is not mapped at all, and
                                ' Network means a mapping exists but its share cannot be reached.
                                ' Any other type that is not ready is ignored.
                                If Not oDriveInfo.IsReady Then
                                    If oDriveInfo.DriveType = DriveType.NoRootDirectory Then
                                        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                                            ' Each dialog is shown synchronously on the UI thread,
                                            ' so rows are handled one at a time, and the loop
                                            ' waits for the user's answer.
                                            Application.Current.Dispatcher.Invoke(Sub()
                                                                                      MappedDriveDoesNotExist(oDrive("Drive"), oDrive("UNC"))
                                                                                  End Sub, System.Windows.Threading.DispatcherPriority.Render)
                                        End If
                                    ElseIf oDriveInfo.DriveType = DriveType.Network Then
                                        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                                            Application.Current.Dispatcher.Invoke(Sub()
                                                                                      MappedDriveDisconnected(oDrive("Drive"), oDrive("UNC"))
                                                                                  End Sub, System.Windows.Threading.DispatcherPriority.Render)
                                        End If
                                    End If
                                Else
                                    ' Normalises the Drive value to a letter and colon for
                                    ' WNetGetConnection; for example " h:\ " becomes "h:".
                                    Dim sDrive As String = oDrive("Drive").ToString.Trim.Substring(0, 1) & ":"
                                    ' A 160-space buffer receives the remote name, and its length
                                    ' is passed in so the call knows how much room there is.
                                    Dim sRN As String = Space(160)
                                    Dim oSB As New System.Text.StringBuilder
                                    Dim nRN As Integer
                                    Dim sExistingUNC As String = String.Empty
                                    Dim lLenRN As Integer = sRN.Length
                                    nRN = WNetGetConnection(sDrive, sRN, lLenRN)
                                    ' A zero return is treated as success. The buffer is trimmed
                                    ' of spaces and then copied only up to the first Chr(0), so a
                                    ' result of "\\srv\share" followed by a NUL and padding yields
                                    ' just "\\srv\share".
                                    If nRN = 0 Then
                                        sRN = sRN.Trim
                                        Dim c As Char
                                        Dim x As Integer
                                        For x = 0 To sRN.Length - 1
                                            c = sRN(x)
                                            If Asc(c) > 0 Then oSB.Append(c) Else Exit For
                                        Next
                                        sExistingUNC = oSB.ToString
                                    End If
                                    ' Compared case-insensitively after trimming the expected UNC.
                                    ' If WNetGetConnection returned non-zero, sExistingUNC stays
                                    ' empty, so any ready drive whose expected UNC is not blank is
                                    ' reported as wrongly mapped.
                                    If sExistingUNC.ToLower <> oDrive("UNC").ToString.Trim.ToLower Then
                                        If Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
                                            Application.Current.Dispatcher.Invoke(Sub()
                                                                                      MappedDriveWronglyMapped(oDrive("Drive"), sExistingUNC, oDrive("UNC"))
                                                                                  End Sub, System.Windows.Threading.DispatcherPriority.Render)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' 0 means the folder has not been checked yet; the first check stores 1 if it exists
            ' or 2 if not, and later calls keep that answer.
            If mnSCWPFolderExists = 0 Then
                If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sSCWPFolder) Then
                    mnSCWPFolderExists = 1
                Else
                    mnSCWPFolderExists = 2
                End If
            End If
        Catch
        End Try
        If bStoppedNetworkTimer = True AndAlso Application.Current IsNot Nothing AndAlso Application.Current.Dispatcher IsNot Nothing Then
            ' When Azure blob storage is in use the timer is left stopped; StartKTATimer also
            ' checks this flag.
            If Not UseAzureBlobStorage Then
                Application.Current.Dispatcher.Invoke(Sub()
                                                          StartKTATimer()
                                                      End Sub, System.Windows.Threading.DispatcherPriority.Render)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does nothing if the keep-alive timer has not been created.
    ''' </summary>
    Private Shared Sub StopKTATimer()
        If mdtKeepNetworkAlive IsNot Nothing Then mdtKeepNetworkAlive.Stop()
    End Sub
    Private Shared Sub StartKTATimer()
        If UseAzureBlobStorage Then Exit Sub
        If mdtKeepNetworkAlive IsNot Nothing Then mdtKeepNetworkAlive.Start()
    End Sub
    ''' <summary>
    ''' Offers three buttons, which the returned index maps as 1 = map now, 2 = cancel and 3 = stop
    ''' checking. Cancel stops the keep-alive and ends the process with End. Disabling the check
    ''' writes "False" to CheckDriveMapping, so later runs skip it, and returns without mapping.
    ''' Otherwise the method maps the letter to the UNC and confirms the drive is ready, ending the
    ''' process if either step fails.
    ''' </summary>
    Private Shared Sub MappedDriveDoesNotExist(ByVal sDrive, ByVal sUNC)
        ' For a Drive value of "H" the displayed letter is "H:\".
        Dim sDriveLetter = sDrive + ":\"
        Dim asLabels As New List(Of String)
        asLabels.Add(ResCode.GetResourceString("MapNow"))
        asLabels.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
        asLabels.Add(ResCode.GetResourceString("MapDisable"))
        Dim nResult As Integer = ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDoesNotExist", {sDriveLetter, sUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Question, asLabels, Nothing, 1)
        If nResult = 2 Then
            StopKeepingNetworkAlive()
            End
        ElseIf nResult = 3 Then
            RegCode.GetAppRegistryKey.SetValue("CheckDriveMapping", "False")
            asLabels = New List(Of String)
            asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            nResult = ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveCheckDisabled"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, asLabels, Nothing, 1)
            Exit Sub
        End If
        ' Describes a disk connection from the letter and colon to the trimmed UNC, with the UNC
        ' also used as the comment and no provider set.
        Dim nr As New Networking.NetResource
        nr.dwType = Networking.ResourceType.Disk
        nr.dwDisplayType = Networking.ResourceDisplayType.Generic
        nr.lpLocalName = sDrive.ToString.Trim.Substring(0, 1) & ":"
        nr.lpRemoteName = sUNC.ToString.Trim
        nr.lpProvider = Nothing
        nr.lpComment = sUNC.ToString.Trim
        ' Connects with a zero window handle, no user name or password and zero flags; any
        ' non-zero return is treated as failure.
        Dim nRes As Integer = Networking.WNetAddConnection3(0, nr, Nothing, Nothing, 0)
        If nRes <> 0 Then
            asLabels = New List(Of String)
            asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            nResult = ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDoesNotExist2", {sDriveLetter, sUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
            ' The failure dialog has only an OK button, so its result 1 leads to shutting down.
            If nResult = 1 Then
                StopKeepingNetworkAlive()
                End
            End If
        End If
        Try
            ' Success is confirmed by the drive reporting ready. A DriveInfo constructor exception
            ' lands in the Catch and also ends the process.
            Dim oDriveInfo As New DriveInfo(sDrive)
            If Not oDriveInfo.IsReady Then
                asLabels = New List(Of String)
                asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDoesNotExist2", {sDriveLetter, sUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
                StopKeepingNetworkAlive()
                End
            End If
        Catch
            asLabels = New List(Of String)
            asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDoesNotExist2", {sDriveLetter, sUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
            StopKeepingNetworkAlive()
            End
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same three-button choice as MappedDriveDoesNotExist. Mapping again first
    ''' force-cancels the current connection on that letter and waits for it to disappear. The user
    ''' then confirms the removal, and the letter is connected to the expected UNC. Each failure
    ''' path stops the keep-alive and ends the process.
    ''' </summary>
    Private Shared Sub MappedDriveWronglyMapped(ByVal sDrive, ByVal sExistingUNC, ByVal sShouldBeUNC)
        Dim sDriveLetter = sDrive + ":\"
        Dim asLabels As New List(Of String)
        asLabels.Add(ResCode.GetResourceString("MapNow"))
        asLabels.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
        asLabels.Add(ResCode.GetResourceString("MapDisable"))
        ' The message receives the letter, the expected UNC and the UNC currently mapped, in that
        ' order.
        Dim nResult As Integer = ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveIsWrong", {sDriveLetter, sShouldBeUNC, sExistingUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Question, asLabels, Nothing, 1)
        If nResult = 2 Then
            StopKeepingNetworkAlive()
            End
        ElseIf nResult = 3 Then
            RegCode.GetAppRegistryKey.SetValue("CheckDriveMapping", "False")
            asLabels = New List(Of String)
            asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            nResult = ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveCheckDisabled"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, asLabels, Nothing, 1)
            Exit Sub
        End If
        Dim nr As New Networking.NetResource
        nr.dwType = Networking.ResourceType.Disk
        nr.dwDisplayType = Networking.ResourceDisplayType.Generic
        nr.lpLocalName = sDrive.ToString.Trim.Substring(0, 1) & ":"
        nr.lpRemoteName = sShouldBeUNC.ToString.Trim
        nr.lpProvider = Nothing
        nr.lpComment = sShouldBeUNC.ToString.Trim
        Dim nOptions As Integer = 0
        ' Passed as the force argument, so the existing connection is cancelled even if it has
        ' open files.
        Dim nForce As Integer = 1
        Dim nCancel As Integer = Networking.WNetCancelConnection2(nr.lpLocalName, nOptions, nForce)
        ' Once the cancel has succeeded, waits in 5-second steps until the old letter no longer
        ' resolves as a folder. A failed cancel removes nothing, so there is nothing to wait for;
        ' a mapping that then fails is reported below. This runs inside Dispatcher.Invoke, so the
        ' UI thread is held for the whole wait.
        Do Until nCancel <> 0 OrElse KHNetworkSecurity.NetworkSecurity.DirectoryExists(nr.lpLocalName) = False
            System.Threading.Thread.Sleep(5000)
        Loop
        ' A blocking MsgBox, which pauses the flow until the user clicks OK. The 5-second sleep
        ' after it gives the removal more time before the letter is reused.
        MsgBox("Please confirm that the original " & nr.lpLocalName & " drive has now been removed. Click OK when ready",
                                   MsgBoxStyle.Information, "Check removal")
        System.Threading.Thread.Sleep(5000)
        ' Non-zero means the new connection failed; the process then ends without trying again.
        Dim nRes As Integer = Networking.WNetAddConnection3(0, nr, Nothing, Nothing, 0)
        If nRes <> 0 Then
            asLabels = New List(Of String)
            asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDoesNotExist2", {sDriveLetter, sShouldBeUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
            StopKeepingNetworkAlive()
            End
        End If
        Try
            ' As in MappedDriveDoesNotExist, a drive that is not ready or a DriveInfo exception is
            ' treated as a failed mapping.
            Dim oDriveInfo As New DriveInfo(sDrive)
            If Not oDriveInfo.IsReady Then
                asLabels = New List(Of String)
                asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDoesNotExist2", {sDriveLetter, sShouldBeUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
                StopKeepingNetworkAlive()
                End
            End If
        Catch
            asLabels = New List(Of String)
            asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDoesNotExist2", {sDriveLetter, sShouldBeUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
            StopKeepingNetworkAlive()
            End
        End Try
    End Sub
    ''' <summary>
    ''' Has only two buttons, so the returned index is 1 = map again or 2 = cancel, and no option to
    ''' disable the check is offered. Cancel stops the keep-alive and ends the process.
    ''' </summary>
    Private Shared Sub MappedDriveDisconnected(ByVal sDrive, ByVal sShouldBeUNC)
        Dim sDriveLetter = sDrive + ":\"
        Dim asLabels As New List(Of String)
        asLabels.Add(ResCode.GetResourceString("MapDriveAgain"))
        asLabels.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
        Dim nResult As Integer = ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDisconnected", {sDriveLetter, sShouldBeUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Question, asLabels, Nothing, 1)
        If nResult = 2 Then
            StopKeepingNetworkAlive()
            End
        End If
        Dim nr As New Networking.NetResource
        nr.dwType = Networking.ResourceType.Disk
        nr.dwDisplayType = Networking.ResourceDisplayType.Generic
        nr.lpLocalName = sDrive.ToString.Trim.Substring(0, 1) & ":"
        nr.lpRemoteName = sShouldBeUNC.ToString.Trim
        nr.lpProvider = Nothing
        nr.lpComment = sShouldBeUNC.ToString.Trim
        ' The stale connection is force-cancelled before reconnecting; its return value is
        ' ignored, so reconnecting is tried whatever the cancel returns.
        Networking.WNetCancelConnection2(nr.lpLocalName, 0, 1)
        ' The letter is reconnected straight away, with no wait for the cancel to take effect.
        ' That differs from MappedDriveWronglyMapped.
        Dim nRes As Integer = Networking.WNetAddConnection3(0, nr, Nothing, Nothing, 0)
        If nRes <> 0 Then
            asLabels = New List(Of String)
            asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDisconnected2", {sDriveLetter, sShouldBeUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
            StopKeepingNetworkAlive()
            End
        End If
        Try
            Dim oDriveInfo As New DriveInfo(sDrive)
            If Not oDriveInfo.IsReady Then
                asLabels = New List(Of String)
                asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDisconnected2", {sDriveLetter, sShouldBeUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
                StopKeepingNetworkAlive()
                End
            End If
        Catch
            asLabels = New List(Of String)
            asLabels.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ' The Catch branch uses the MapDriveDoesNotExist2 message, while the not-ready branch
            ' above uses MapDriveDisconnected2.
            ShowMessage(oMainWindow, ResCode.GetResourceString("MapDriveDoesNotExist2", {sDriveLetter, sShouldBeUNC}), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, asLabels, Nothing, 1)
            StopKeepingNetworkAlive()
            End
        End Try
    End Sub
#End Region

    Private Shared Function CheckDirectoryFunction(ByVal path As String) As Boolean
        Return KHNetworkSecurity.NetworkSecurity.DirectoryExists(path)
    End Function
    ''' <summary>
    ''' Waits in turn for each process with the given name to reach an idle input state.
    ''' GetProcessesByName expects the name without a ".exe" extension. Errors from
    ''' WaitForInputIdle, such as a process with no graphical interface, are swallowed, and the wait
    ''' moves on to the next process.
    ''' </summary>
    Public Shared Sub WaitForQuietTime(ByVal sApplicationName As String)
        Dim oProcess() As Process = System.Diagnostics.Process.GetProcessesByName(sApplicationName)
        For Each p As Process In oProcess
            Try
                p.WaitForInputIdle()
            Catch ex As Exception
                'No need to report errors
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns "black" or "white" for text drawn on the given colour, caching the answer per input
    ''' string. Null input makes ToString throw, which returns "black" without caching it. A value
    ''' containing "#" is read as hex: the text after the first character is trimmed to its last six
    ''' digits and parsed as RGB. So "#80FF0000" becomes FF0000, red 255, which gives a brightness
    ''' of about 139 and therefore "white". Any other value is looked up as a named colour.
    ''' </summary>
    Public Shared Function GetTextForegroundColour(ByVal value As String) As String
        Dim sValue As String
        Try
            sValue = value.ToString
        Catch ex As Exception
            Return "black"
        End Try
        If moColors.ContainsKey(sValue) Then
            Return moColors.Item(sValue)
        End If
        Dim oColor As System.Drawing.Color
        If sValue.IndexOf("#") = -1 Then
            Try
                ' An unknown name does not throw here; it yields a colour whose components are all
                ' zero, so it scores 0 and gets "white".
                oColor = System.Drawing.Color.FromName(sValue)
            Catch
                moColors.Add(sValue, "black")
                Return "black"
            End Try
        Else
            Dim Sh As String
            Try
                Sh = sValue.Substring(1)
                If Sh.Length > 6 Then Sh = Sh.Substring(Sh.Length - 6)
                ' The parsed integer has no alpha byte, but only R, G and B are read below, so
                ' alpha does not affect the result.
                oColor = Color.FromArgb(CInt("&H" & Sh))
            Catch ex As Exception
                moColors.Add(sValue, "black")
                Return "black"
            End Try
        End If
        Dim dRed As Decimal = oColor.R
        Dim dGreen As Decimal = oColor.G
        Dim dBlue As Decimal = oColor.B
        'The closer the threshold is to 0, the more likely it is that dark text will be used.
        'The closer the threshold is to 255, the more likely it is that light text will be used.
        Dim myThreshold As Decimal = Math.Sqrt(0.299 * dRed * dRed + 0.587 * dGreen * dGreen + 0.114 * dBlue * dBlue)
        If myThreshold >= 167 Then
            moColors.Add(sValue, "black") 'ForegroundColor = Black
            Return "black"
        Else
            moColors.Add(sValue, "white") 'ForegroundColor = White
            Return "white"
        End If
    End Function

    ''' <summary>
    ''' Creates every missing folder along the path, after passing it through GetUNCPath. Returns
    ''' False for an empty path, a path shorter than 3 characters, or the first failed check or
    ''' create; folders created before a failure are left in place. A final segment containing a
    ''' period is taken as a file name and cut off. If the path has no period at all, a trailing
    ''' backslash is added so that its last segment is created too.
    ''' </summary>
    Public Shared Function CheckAndCreatePath(ByVal sPath As String) As Boolean
        If String.IsNullOrEmpty(sPath) Then Return False
        If sPath.Length < 3 Then Return False
        sPath = GetUNCPath(sPath)

        Dim driveRoot As String
        Dim lastBackSlash As Int32 = sPath.LastIndexOf("\")
        Dim lastPeriod = sPath.LastIndexOf(".")
        If lastPeriod > -1 Then
            If lastPeriod > lastBackSlash Then
                sPath = sPath.Substring(0, lastBackSlash) & "\"
            End If
        Else
            If lastBackSlash < sPath.Length - 1 Then sPath &= "\"
        End If

        ' Starting the search at index 2 skips a leading "\\" or "C:", and the second search steps
        ' past one more separator. So the first folder checked is "C:\Data" or "\\srv\share", and
        ' never a bare drive or server root.
        Dim nextBackSlash As Int32 = sPath.IndexOf("\", 2)
        If nextBackSlash > -1 Then nextBackSlash = sPath.IndexOf("\", nextBackSlash + 1)
        ' Works on each prefix ending just before a backslash, shortest first. If GetUNCPath
        ' leaves it unchanged, "C:\Data\Sub\file.txt" becomes "C:\Data\Sub\", and the loop checks
        ' "C:\Data" and then "C:\Data\Sub".
        Do While nextBackSlash > -1
            driveRoot = sPath.Substring(0, nextBackSlash)
            Try
                If Not KHNetworkSecurity.NetworkSecurity.DirectoryExists(driveRoot) Then
                    KHNetworkSecurity.NetworkSecurity.DirectoryCreate(driveRoot)
                End If
            Catch ex As Exception
                Return False
            End Try
            nextBackSlash = sPath.IndexOf("\", nextBackSlash + 1)
        Loop
        Return True
    End Function
    ''' <summary>
    ''' Empties the named folder under the user's temp path and then deletes it. Each file or folder
    ''' that cannot be removed is skipped, so one locked item does not stop the rest. GetTempPath
    ''' returns a path ending in a separator, so the plain concatenations name the same folder as
    ''' Path.Combine.
    ''' </summary>
    Public Shared Sub ClearTempSubfolder(ByVal sFolderName As String)
        Dim sTempFolderPath As String = System.IO.Path.GetTempPath()
        If KHNetworkSecurity.NetworkSecurity.DirectoryExists(Path.Combine(sTempFolderPath, sFolderName)) Then
            ' Names are copied into a list before anything is deleted, so deleting does not happen
            ' while the folder is still being enumerated.
            Dim oFiles As IEnumerable(Of String) = KHNetworkSecurity.NetworkSecurity.DirectoryEnumerateFiles(sTempFolderPath & sFolderName)
            Dim oFilesList As New List(Of String)
            For i As Integer = 0 To oFiles.Count - 1
                oFilesList.Add(oFiles.ElementAtOrDefault(i))
            Next
            For i As Integer = 0 To oFilesList.Count - 1
                Try
                    KHNetworkSecurity.NetworkSecurity.DeleteFileHard(oFilesList(i))
                Catch ex As Exception

                End Try
            Next
            Dim oDirs As IEnumerable(Of String) = KHNetworkSecurity.NetworkSecurity.DirectoryEnumerateDirectories(sTempFolderPath & sFolderName)
            Dim oDirsList As New List(Of String)
            For i As Integer = 0 To oDirs.Count - 1
                oDirsList.Add(oDirs.ElementAtOrDefault(i))
            Next
            For i As Integer = 0 To oDirsList.Count - 1
                Try
                    ClearFolder(oDirsList(i), True)
                Catch ex As Exception
                End Try
            Next
            Try
                ' The subfolders have already been cleared, so this call mainly removes the
                ' remaining folder itself, because it passes True.
                ClearFolder(Path.Combine(sTempFolderPath, sFolderName), True)
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Depth first, it deletes the files in sPath, then clears and removes each subfolder through a
    ''' recursive call with True. Only after that does it delete sPath itself, and only when
    ''' bDeleteFolderItself is True. A missing folder is a no-op, and every individual failure is
    ''' swallowed.
    ''' </summary>
    Public Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)
        If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sPath) Then
            Dim oFiles As IEnumerable(Of String) = KHNetworkSecurity.NetworkSecurity.DirectoryEnumerateFiles(sPath)
            Dim oFilesList As New List(Of String)
            For i As Integer = 0 To oFiles.Count - 1
                oFilesList.Add(oFiles.ElementAtOrDefault(i))
            Next
            For i As Integer = 0 To oFilesList.Count - 1
                Try
                    KHNetworkSecurity.NetworkSecurity.DeleteFileHard(oFilesList(i), False)
                Catch ex As Exception
                End Try
            Next
            Dim oDirs As IEnumerable(Of String) = KHNetworkSecurity.NetworkSecurity.DirectoryEnumerateDirectories(sPath)
            Dim oDirsList As New List(Of String)
            For i As Integer = 0 To oDirs.Count - 1
                oDirsList.Add(oDirs.ElementAtOrDefault(i))
            Next
            For i As Integer = 0 To oDirsList.Count - 1
                Try
                    ClearFolder(oDirsList(i), True)
                Catch ex As Exception
                End Try
            Next
            Try
                If bDeleteFolderItself Then
                    ' The recursive flag also removes anything the passes above could not delete;
                    ' if this throws, the folder is left as it is.
                    KHNetworkSecurity.NetworkSecurity.DirectoryDelete(sPath, True)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class
