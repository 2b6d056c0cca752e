' Holds the shared state and helper routines for the case import desktop code. Cached
' configuration values, labels and permissions are loaded lazily from the database. Modal dialogs
' are built on MessageWindowController, and there are helpers for value formatting, colour
' derivation, visual-tree scanning, folder creation and signalling other processes. Most cached
' values follow one pattern: a shared field starts empty or zero, the first read fills it from
' DBCode or the configuration store, and later reads return the field until a setter overwrites it
' or the process ends. Colour lookups share dictionaries keyed by name plus RGB text, and
' GetColourValues relies on GetColour and GetColourForBlackTextBackground to fill them. Setting
' ClosingDown to True aborts the matter-listing thread and stops the keep-alive timer.
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Xml
Imports System.Data.OleDb
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls

Public Class Globals

#Region "Paths"
    ''' <summary>
    ''' Cached path strings, empty until the matching property's first successful read fills them.
    ''' </summary>
    Private Shared msEvlavelAppPath As String
    Private Shared msEvlavelProgramLocation As String
#End Region

#Region "Flags to stop things continuing when closing down"
    ''' <summary>
    ''' Backing field for ClosingDown. mtListAllMatters is aborted by that property's setter, and
    ''' mtKeepNetworkAlive holds the probe thread started by each keep-alive timer tick.
    ''' </summary>
    Private Shared mbClosingDown As Boolean = False
    Private Shared mtKeepNetworkAlive As System.Threading.Thread
    Private Shared mtListAllMatters As System.Threading.Thread
#End Region

#Region "Configuration Settings"
    ''' <summary>
    ''' Cache for GetTextForegroundColour that maps each colour string already seen to "black" or
    ''' "white", so each string is evaluated only once.
    ''' </summary>
    Private Shared moColors As New Collections.Generic.Dictionary(Of String, String)
#End Region

#Region "List of all matters"
    Public Shared moAllMatters As System.Data.DataTable
    Public Shared moOpenMatters As System.Data.DataTable
    Public Shared moClosedMatters As System.Data.DataTable
#End Region

#Region "Special registry"
    Public Shared DebugLogging As Boolean
    Public Shared IsSAM4 As Boolean

    Public Shared SAM4AccFunctionsLocation As String
#End Region

#Region "App running in IDE"
    Public Shared InIDE As Boolean = False
#End Region

#Region "Configurable Labels"

    Private Shared msCaseMatterLabel As String
    Private Shared msCaseLabel As String
    Private Shared msShowFromToSynopsis As String
    Private Shared msMatterLabel As String
    Private Shared msClientLabel As String
    Private Shared msContactLabel As String
    Private Shared msPartnerLabel As String

#End Region

#Region "Handler Permissions"
    ''' <summary>
    ''' Tri-state caches for the permission properties below: 0 means not yet checked, 1 means
    ''' allowed and 2 means refused. The answer is fetched once per process and is never reset in
    ''' this class.
    ''' </summary>
    Private Shared mnCanDoAMLApproval As Integer = 0
    Private Shared mnCanDoNewClient As Integer = 0

    ''' <summary>
    ''' A handler who is not a supervisor according to KHSkin.IsSupervisor gets True with no
    ''' database call. For a supervisor, HandlerIsAuthorisedToControlGroup is called with the
    ''' logged-on handler and the group "AML Approval", and it must return a non-zero value. The
    ''' result is stored in mnCanDoAMLApproval, so a permission change made in the database is not
    ''' seen until the process restarts.
    ''' </summary>
    Public Shared ReadOnly Property CanDoAMLApproval As Boolean
        Get
            If mnCanDoAMLApproval = 0 Then
                Dim bAllowed As Boolean
                If Not KHSkins.KHSkin.IsSupervisor Then
                    bAllowed = True
                Else
                    bAllowed = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", ComponentLogon.LogonHandler.sHandler, "AML Approval") <> 0
                End If
                If bAllowed Then
                    mnCanDoAMLApproval = 1
                Else
                    mnCanDoAMLApproval = 2
                End If
            End If
            If mnCanDoAMLApproval = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as CanDoAMLApproval, checked against the "New Client" group and cached in
    ''' mnCanDoNewClient.
    ''' </summary>
    Public Shared ReadOnly Property CanDoNewClient As Boolean
        Get
            If mnCanDoNewClient = 0 Then
                Dim bAllowed As Boolean
                If Not KHSkins.KHSkin.IsSupervisor Then
                    bAllowed = True
                Else
                    bAllowed = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", ComponentLogon.LogonHandler.sHandler, "New Client") <> 0
                End If
                If bAllowed Then
                    mnCanDoNewClient = 1
                Else
                    mnCanDoNewClient = 2
                End If
            End If
            If mnCanDoNewClient = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#End Region

#Region "User Variables"
    Public Shared CK As String = ""
    Public Shared sPKH As String = ""
#End Region

#Region "Privileges"
    ''' <summary>
    ''' -1 as an Int64 has all 64 bits set.
    ''' </summary>
    Public Const MaxPrivileges As Int64 = -1
#End Region

#Region "Popup Module - main elements declared here, rest in mdPopup"
    ''' <summary>
    ''' WinForms timer that opens a popup after a short delay; see ShowContextPopup. Because the
    ''' field is declared WithEvents, its Tick stays wired to mdtShowPopup_Tick even after the field
    ''' is replaced by a new timer.
    ''' </summary>
    Private Shared WithEvents mdtShowPopup As System.Windows.Forms.Timer
#End Region

#Region "Make things safer when the Network goes down - no longer used"
    Private Shared WithEvents mdtKeepNetworkAlive As System.Windows.Forms.Timer
#End Region

#Region "Config settings on disk"
    Public Shared Property msSamIni As String
    Public Shared Property msConsoleIni As String
    Public Shared Property msDocumentNamingMethod As String = ""
    Public Shared Property msEvlavelDTSearchIndex As String = ""
    Public Shared Property PerformMoneyLaunderingCheck As Boolean
    Public Shared Property OutlookAutomaticallyConvertsToPDF As Boolean = False
    Public Shared Property MatterCodeSize As Integer
    Public Shared Property ClientCodeSize As Integer
    Public Shared Property FECodeSize As Integer
    Public Shared Property HasClosed As Boolean
    ''' <summary>
    ''' Empty until SupportEmailAddress first loads it from the settings table.
    ''' </summary>
    Private Shared msSupportEmailAddress As String = ""
#End Region

#Region "Track Icons and Colours"
    ''' <summary>
    ''' Colour caches keyed by sName &amp; iRGB as text, for example "Red-1" for the name "Red" with
    ''' iRGB -1. mcolBGStrings and mcolFCStrings are filled together in GetColourValues.
    ''' </summary>
    Private Shared mcolFileColours As New Collections.Generic.Dictionary(Of String, System.Drawing.Color)
    Private Shared mcolBackgroundColours As New Collections.Generic.Dictionary(Of String, System.Drawing.Color)
    Private Shared mcolFCStrings As New Collections.Generic.Dictionary(Of String, String)
    Private Shared mcolBGStrings As New Collections.Generic.Dictionary(Of String, String)
#End Region

#Region "Raise Errors"
    ''' <summary>
    ''' Shared event for reporting exceptions that callers have already handled; subscribers attach
    ''' with AddHandler Globals.LogHandledError. An event can only be raised from its declaring
    ''' class, so RaiseLogHandledError lets other code fire it.
    ''' </summary>
    Public Shared Event LogHandledError(ex As Exception)
    Public Shared Sub RaiseLogHandledError(ex As Exception)
        RaiseEvent LogHandledError(ex)
    End Sub
#End Region

#Region "Some costants"
    Public Const MasterServer As String = "sqlhost.example\sql2005"
    Public Const MasterDatabase As String = "evlavel"

    ''' <summary>
    ''' Win32 ShowWindow command that restores a minimised window, for use with the ShowWindow
    ''' import below.
    ''' </summary>
    Public Const SW_RESTORE = 9
#End Region

    ''' <summary>
    ''' Settings cache; ResetConfigurationSettings sets it back to Nothing.
    ''' </summary>
    Private Shared mcolSettings As Collections.Generic.Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Both captions are read from the skin resources once, when the shared fields of Globals are
    ''' first initialised.
    ''' </summary>
    Public Shared Property gsNo As String = KHSkins.KHSkin.GetResourceString("NoButton")
    Public Shared Property gsYes As String = KHSkins.KHSkin.GetResourceString("YesButton")

    ''' <summary>
    ''' Cached result of the GetSCWPFolder query, empty until SCWPFolder finds a row.
    ''' </summary>
    Private Shared msSCWPFolder As String = ""
    Private Shared mbSCWPFolderExists As Boolean = False

#Region "Maintain DB version control"
    Public Shared DBVersionMajor As Integer
    Public Shared DBVersionMinor As Integer
    Public Shared DBVersionBuild As Integer
    Public Shared DBVersionRevision As Integer
#End Region

#Region "Functions to interface with other windows"
    ''' <summary>
    ''' ANSI Win32 PostMessage, used by TryToPostMessage. It queues the message and returns without
    ''' waiting for the target window to process it, returning non-zero on success.
    ''' </summary>
    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
#End Region

#Region "Getting the OS version"
    ''' <summary>
    ''' ANSI Win32 call that reads a value from an INI-style file into the caller-supplied buffer
    ''' lpReturnedString, whose size is given by nSize. It returns the number of characters copied.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
#End Region

#Region "String manipulation and debugging functions"

    Public Shared Function ListParameters(ByVal sParams() As OleDbParameter) As String

        If sParams Is Nothing Then Return ""

        Dim sRes As String = ""
        For Each p As OleDbParameter In sParams
            sRes &= vbCrLf & "        '" & p.Value.ToString & "' --" & p.ParameterName
        Next

        Return sRes

    End Function

#End Region

#Region "Configuration settings"

    Private Shared Function GetDefaultConfigurationSetting(ByVal sName As String) As String
        Return ""
    End Function

    Public Shared Sub ResetConfigurationSettings()
        mcolSettings = Nothing
    End Sub

#End Region

#Region "Move application to front"
    ''' <summary>
    ''' Win32 imports for bringing a window forward: IsIconic reports whether it is minimised,
    ''' ShowWindow with SW_RESTORE restores it, and SetForegroundWindow activates it.
    ''' </summary>
    Declare Auto Function IsIconic Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    Declare Auto Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Long
    Declare Auto Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As IntPtr
#End Region

#Region "Closing Down Flag"
    ''' <summary>
    ''' Setting True aborts mtListAllMatters if it is still running, ignoring any error from the
    ''' abort, and then stops the keep-alive timer. Setting False only stores the flag; nothing is
    ''' restarted.
    ''' </summary>
    Public Shared Property ClosingDown() As Boolean
        Get
            Return mbClosingDown
        End Get
        Set(value As Boolean)
            mbClosingDown = value
            If mbClosingDown Then
                If mtListAllMatters IsNot Nothing Then
                    Try
                        If mtListAllMatters.IsAlive Then
                            mtListAllMatters.Abort()
                        End If
                    Catch ex As Exception
                    End Try
                End If

                StopKeepingNetworkAlive()
            End If
        End Set
    End Property

#End Region

#Region "New functions"

    Public Shared ReadOnly Property SCWPFolderExists As Boolean
        Get
            Return mbSCWPFolderExists
        End Get
    End Property

    Public Shared Property SupportEmailAddress As String
        Get

            If String.IsNullOrEmpty(msSupportEmailAddress) Then

                Dim sRes As String = String.Empty
                Dim oTab As DataTable = Nothing
                Dim sKey As String = "SupportEmailAddress"
                Dim oParams() As System.Data.OleDb.OleDbParameter

                Try

                    oParams = New System.Data.OleDb.OleDbParameter() _
                   {
                       New System.Data.OleDb.OleDbParameter("@keyname", sKey)
                   }

                    Dim sql As String = KHCaseImport.ResCode.GetSQLStatement("GetSettings")
                    oTab = DBCode.moKHD.FillDataTable(sql, oParams, True)

                    If oTab.Rows.Count > 0 Then
                        sRes = oTab.Rows(0)("KeyValue").ToString
                    End If

                Catch ex As Exception

                    sRes = ""

                Finally

                    If oTab IsNot Nothing Then
                        ' The table is disposed whether or not the query succeeded; the string
                        ' already copied into sRes is not affected.
                        oTab.Dispose()
                    End If
                    oParams = Nothing

                End Try

                msSupportEmailAddress = sRes

            End If

            Return msSupportEmailAddress


        End Get
        Set(value As String)
            ' Assigning a value bypasses the database, and assigning an empty string makes the
            ' next read query again.
            msSupportEmailAddress = value
        End Set
    End Property

    ''' <summary>
    ''' The name differs by user domain, machine and Windows session. Domain CORP, machine PC1 and
    ''' session 2 give "KHDesktop_CORP-PC1_2", so two sessions on one machine get different names.
    ''' </summary>
    Public Shared Function GetMyAppName() As String

        Dim ps As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()

        Return "KHDesktop_" & CKName() & "_" & ps.SessionId.ToString()

    End Function
    ''' <summary>
    ''' Drops everything from the first dot onward, so a process named "App.vshost" yields "App".
    ''' EvlavelAppPath uses this as its last folder name.
    ''' </summary>
    Public Shared Function GetMyRunName() As String
        Dim sName As String = System.Diagnostics.Process.GetCurrentProcess().ProcessName
        Dim nDot As Integer = sName.IndexOf(".")
        If nDot > -1 Then
            sName = sName.Substring(0, nDot)
        End If

        Return sName

    End Function

    ''' <summary>
    ''' Also used as the middle part of GetMyAppName. It identifies the domain and machine, not the
    ''' user.
    ''' </summary>
    Public Shared Function CKName() As String
        Return System.Environment.UserDomainName & "-" & System.Environment.MachineName
    End Function

    ''' <summary>
    ''' Returns the folder of the executing assembly, including the trailing backslash, computed
    ''' once and then cached. For an assembly at C:\Prog\X.dll it returns "C:\Prog\".
    ''' </summary>
    Public Shared ReadOnly Property EvlavelProgramLocation() As String
        Get
            If Not String.IsNullOrEmpty(msEvlavelProgramLocation) Then Return msEvlavelProgramLocation
            msEvlavelProgramLocation = System.Reflection.Assembly.GetExecutingAssembly().Location
            msEvlavelProgramLocation = msEvlavelProgramLocation.Substring(0, (msEvlavelProgramLocation.LastIndexOf("\") + 1))
            Return msEvlavelProgramLocation
        End Get
    End Property

    ''' <summary>
    ''' Builds a per-program working folder of the form &lt;base&gt;\Evlavel\&lt;GetMyRunName&gt;.
    ''' The base is the user's roaming application data folder, falling back to the temp folder, and
    ''' both subfolders are created if missing. Any failure returns an empty string, which is not
    ''' cached, so callers must test for empty and a later call retries.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelAppPath() As String
        Get
            If Not String.IsNullOrEmpty(msEvlavelAppPath) Then Return msEvlavelAppPath
            Dim sDir As String = ""
            Try
                sDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
            Catch ex As Exception

            End Try
            If sDir = "" Then
                Try
                    sDir = System.IO.Path.GetTempPath()
                Catch ex As Exception

                End Try
            End If
            Dim bExists As Boolean = False
            If sDir = "" Then Return "" ' we've had it (very unlikely)
            Try
                ' The trailing backslash is removed so that appending "\Evlavel" does not produce
                ' a doubled separator; the temp path normally ends in one.
                If Right(sDir, 1) = "\" Then
                    sDir = sDir.Substring(0, sDir.Length - 1)
                End If
            Catch ex As Exception

            End Try
            Try : bExists = System.IO.Directory.Exists(sDir) : Catch ex As Exception : End Try
            If bExists = False Then Return "" ' we've had it (very unlikely)

            ' So, we have a temp directory.  Carry on

            sDir &= "\Evlavel"
            Try
                If System.IO.Directory.Exists(sDir) = False Then
                    System.IO.Directory.CreateDirectory(sDir)
                End If
            Catch ex As Exception
                Return "" ' prob out of memory
            End Try

            sDir &= "\" & GetMyRunName()
            Try
                If System.IO.Directory.Exists(sDir) = False Then
                    System.IO.Directory.CreateDirectory(sDir)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' Cached only after both folders exist.
            msEvlavelAppPath = sDir

            Return sDir

        End Get
    End Property

    ''' <summary>
    ''' Moves sPath to the front of this process's PATH, or adds it there if absent, using a
    ''' case-insensitive search for sPath followed by a semicolon. Example: PATH "C:\a;C:\b" and
    ''' sPath "C:\b" give working text "C:\a;C:\b;", a match at index 5, head "C:\a;", an empty tail
    ''' and result "C:\b;C:\a;". Only the process environment changes, so child processes started
    ''' later inherit it but other processes do not. An empty sPath does nothing, and every error is
    ''' swallowed.
    ''' </summary>
    Friend Shared Sub AddPathToEnvPath(ByVal sPath As String)
        Dim sWKPath As String
        Dim nWKStart As Integer
        Dim nWKEnder As Integer
        Dim sWKNew As String = ""
        Dim sWKTail As String = ""

        Try
            ' get the path first

            If sPath <> "" Then
                sWKPath = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
                ' A semicolon is appended so that the last entry also matches the sPath & ";"
                ' search.
                sWKPath &= ";"
                nWKStart = sWKPath.ToLower.IndexOf((sPath & ";").ToLower)
                If nWKStart > -1 Then
                    nWKEnder = sWKPath.IndexOf(";", nWKStart)
                    sWKNew = sWKPath.Substring(0, nWKStart)
                    Try
                        ' When the match is the last entry, nWKEnder + 1 equals the length, and
                        ' Substring then returns an empty tail.
                        sWKTail = sWKPath.Substring(nWKEnder + 1)
                    Catch ex As Exception

                    End Try
                Else
                    sWKNew = sWKPath
                    sWKTail = ""
                End If
                sWKPath = sPath & ";" & sWKNew & sWKTail

                ' put it back - it'll have a ";" on the end

                Environment.SetEnvironmentVariable("PATH", sWKPath, EnvironmentVariableTarget.Process)

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Replaces each character that Windows forbids in a file name (backslash, slash, ?, :, *,
    ''' double quote, &lt;, &gt; and |) with an underscore, so "a/b:c" becomes "a_b_c" and the
    ''' length never changes. Slashes and colons are replaced too, so pass a single name rather than
    ''' a full path. sOrg must not be Nothing.
    ''' </summary>
    Public Shared Function MakeFilePathSafe(ByVal sOrg As String) As String
        Dim nLen As Integer = sOrg.Length
        Dim i As Integer

        Dim sBit As String

        MakeFilePathSafe = ""
        For i = 1 To nLen

            sBit = sOrg.Substring(i - 1, 1)
            Select Case sBit
                Case "\", "/", "?", ":", "*", Chr(34), "<", ">", "|"
                    MakeFilePathSafe &= "_"
                Case Else
                    MakeFilePathSafe &= sBit
            End Select

        Next i

    End Function

    ''' <summary>
    ''' Keeps only characters in the ranges a to z, A to Z and 0 to 9 and drops everything else, so
    ''' "Client Ref-1" becomes "ClientRef1". Nothing or empty input becomes "novalue", but input
    ''' with no kept characters, such as "---", returns an empty string.
    ''' </summary>
    Public Shared Function MakeFieldNameValid(ByVal sOriginal As String) As String
        If String.IsNullOrEmpty(sOriginal) Then sOriginal = "novalue"
        MakeFieldNameValid = ""
        Dim sBit As String
        Dim i As Integer
        For i = 0 To sOriginal.Length - 1
            sBit = sOriginal.Substring(i, 1)
            Select Case True
                Case (sBit >= "a" And sBit <= "z")
                    MakeFieldNameValid &= sBit
                Case (sBit >= "A" And sBit <= "Z")
                    MakeFieldNameValid &= sBit
                Case (sBit >= "0" And sBit <= "9")
                    MakeFieldNameValid &= sBit
                Case Else
                    ' don't include
            End Select
        Next i
    End Function

    ''' <summary>
    ''' Computes HMAC-SHA512 of StringToHash keyed with sPrefix &amp; CK, both encoded as UTF-32
    ''' (four bytes per character), and returns it as Base64: 64 hash bytes give an 88-character
    ''' string. CK is part of the key, so it must be set before hashing. The same text hashes
    ''' differently under a different CK or prefix.
    ''' </summary>
    Public Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String) As String
        Dim ue As New UTF32Encoding()
        Dim key As Byte() = ue.GetBytes(sPrefix & CK)
        Dim valueBytes As Byte() = ue.GetBytes(StringToHash)

        Dim hasher As New HMACSHA512(key)
        Return Convert.ToBase64String(hasher.ComputeHash(valueBytes))

    End Function

    ''' <summary>
    ''' Shows the dialog through ShowMessageWithOptions with no do-not-show options and not topmost.
    ''' It then writes a LogDesktopMessage row with the text, the title, start and stop times as
    ''' "yyyyMMdd HH:mm:ss.fff", the returned number, and the handler code followed by the current
    ''' handler's name in brackets. The log is written only after the dialog closes, so the two
    ''' times span the user's answer. A failing log call reaches the caller after the user has
    ''' already answered.
    ''' </summary>
    Public Shared Function ShowDesktopMessage(ByVal oOwner As System.Windows.Window, _
                                              ByVal sMessage As String, _
                                              ByVal sTitle As String, _
                                              ByVal nIcon As MessageWindowController.IconType, _
                                              ByVal sButtons As List(Of String), _
                                              ByVal sTooltips As List(Of String), _
                                              ByVal nDefaultButton As Integer, _
                                              ByVal sExtraInformation As String) As Integer

        Dim x As Boolean = False
        Dim y As Boolean = False
        Dim startTime As String = Format(Date.Now, "yyyyMMdd HH:mm:ss.fff")
        ' x and y receive the do-not-show flags, which this method discards.
        Dim response As Integer = ShowMessageWithOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, False, False, x, y, False)
        Dim stoptime As String = Format(Date.Now, "yyyyMMdd HH:mm:ss.fff")


        DBCode.ExecuteNonQueryStayConnected("LogDesktopMessage", _
                                     sMessage, _
                                     sTitle, _
                                     startTime, _
                                     stoptime, _
                                     response.ToString, _
                                     ComponentLogon.LogonHandler.sHandler & " (" & CurrentUser.msCurrentHandlerName & ")", _
                                     "0", _
                                     sExtraInformation, _
                                     "0")
        Return response


    End Function



    ''' <summary>
    ''' Plain modal dialog with no do-not-show options and no logging; returns
    ''' MessageWindowController.ActionPicked.
    ''' </summary>
    Public Shared Function ShowMessage(ByVal oOwner As System.Windows.Window, _
                                       ByVal sMessage As String, _
                                       ByVal sTitle As String, _
                                       ByVal nIcon As MessageWindowController.IconType, _
                                       ByVal sButtons As List(Of String), _
                                       ByVal sTooltips As List(Of String), _
                                       ByVal nDefaultButton As Integer) As Integer

        Dim x As Boolean = False
        Dim y As Boolean = False
        Return ShowMessageWithOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, False, False, x, y, False)


    End Function

    ''' <summary>
    ''' Same as ShowMessage, except the dialog is forced topmost.
    ''' </summary>
    Public Shared Function ShowTopmostMessage(ByVal oOwner As System.Windows.Window, _
                                       ByVal sMessage As String, _
                                       ByVal sTitle As String, _
                                       ByVal nIcon As MessageWindowController.IconType, _
                                       ByVal sButtons As List(Of String), _
                                       ByVal sTooltips As List(Of String), _
                                       ByVal nDefaultButton As Integer) As Integer

        Dim x As Boolean = False
        Dim y As Boolean = False
        Return ShowMessageWithOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, False, False, x, y, True)


    End Function


    ''' <summary>
    ''' Copies all inputs onto a new MessageWindowController, shows it modally, and copies back the
    ''' button picked and both do-not-show check results. The ByRef flags are cleared first, so they
    ''' stay False if showing the window throws. A Nothing tooltip list is replaced by an empty
    ''' list, while sButtons is passed as given. ShowDialog blocks until the window closes and must
    ''' run on a WPF UI thread.
    ''' </summary>
    Public Shared Function ShowMessageWithOptions(ByVal oOwner As System.Windows.Window, _
                                                  ByVal sMessage As String, _
                                                  ByVal sTitle As String, _
                                                  ByVal nIcon As MessageWindowController.IconType, _
                                                  ByVal sButtons As List(Of String), _
                                                  ByVal sTooltips As List(Of String), _
                                                  ByVal nDefaultButton As Integer, _
                                                  ByVal bShowDoNotShowAgain As Boolean, _
                                                  ByVal bShowDoNotShowAgainAndRemember As Boolean, _
                                                  ByRef DoNotShowAgainPicked As Boolean, _
                                                  ByRef DoNotShowAgainAndRememberPicked As Boolean, _
                                                  ByVal ShowTopMost As Boolean) As Integer


        DoNotShowAgainPicked = False
        DoNotShowAgainAndRememberPicked = False

        Dim oWin As New MessageWindowController
        oWin.Title = sTitle
        oWin.TheMessage = sMessage
        oWin.MessageIcon = nIcon
        ' force the buttons in
        oWin.sButtons = sButtons
        If sTooltips Is Nothing Then
            oWin.sToolTips = New List(Of String)
        Else
            oWin.sToolTips = sTooltips
        End If
        oWin.nDefaultButton = nDefaultButton
        oWin.ShowDoNotShow = bShowDoNotShowAgain
        oWin.ShowDoNotShowAndRemember = bShowDoNotShowAgainAndRemember
        oWin.Owner = oOwner

        ' Topmost is only ever switched on here; False leaves the window's own default.
        If ShowTopMost Then
            oWin.Topmost = True
        End If

        oWin.ShowDialog()
        DoNotShowAgainPicked = oWin.DoNotShowPicked
        DoNotShowAgainAndRememberPicked = oWin.DoNotShowAndRememberPicked
        Dim nRes As Integer = oWin.ActionPicked
        oWin = Nothing
        Return nRes

    End Function

    ''' <summary>
    ''' Same as ShowMessageWithOptions, plus a row in the window's gBottomControls area holding a
    ''' "Document Class:" label and a lookup. The lookup is filled from the ListDocumentClasses data
    ''' set, showing ClassDescription and storing ClassCode. sDocumentClassPicked supplies the
    ''' initial selection and, after the dialog closes, receives the chosen code. If the classes
    ''' cannot be loaded, 0 is returned without showing the window and sDocumentClassPicked is left
    ''' as it was.
    ''' </summary>
    Public Shared Function ShowMessageWithDocumentClassSelector(ByVal oOwner As System.Windows.Window, _
                                                  ByVal sMessage As String, _
                                                  ByVal sTitle As String, _
                                                  ByVal nIcon As MessageWindowController.IconType, _
                                                  ByVal sButtons As List(Of String), _
                                                  ByVal sTooltips As List(Of String), _
                                                  ByVal nDefaultButton As Integer, _
                                                  ByVal bShowDoNotShowAgain As Boolean, _
                                                  ByVal bShowDoNotShowAgainAndRemember As Boolean, _
                                                  ByRef DoNotShowAgainPicked As Boolean, _
                                                  ByRef DoNotShowAgainAndRememberPicked As Boolean, _
                                                  ByVal ShowTopMost As Boolean, _
                                                  ByRef sDocumentClassPicked As String) As Integer

        DoNotShowAgainPicked = False
        DoNotShowAgainAndRememberPicked = False

        Dim oWin As New MessageWindowController
        oWin.Title = sTitle
        oWin.TheMessage = sMessage
        oWin.MessageIcon = nIcon
        ' force the buttons in
        oWin.sButtons = sButtons
        If sTooltips Is Nothing Then
            oWin.sToolTips = New List(Of String)
        Else
            oWin.sToolTips = sTooltips
        End If
        oWin.nDefaultButton = nDefaultButton
        oWin.ShowDoNotShow = bShowDoNotShowAgain
        oWin.ShowDoNotShowAndRemember = bShowDoNotShowAgainAndRemember
        oWin.Owner = oOwner

        If ShowTopMost Then
            oWin.Topmost = True
        End If


        ' Column 0 sizes itself to the label, and column 1 takes the remaining width for the
        ' lookup.
        Dim oRes As System.Windows.Controls.Grid = New System.Windows.Controls.Grid

        Dim oColDef As System.Windows.Controls.ColumnDefinition
        oColDef = New System.Windows.Controls.ColumnDefinition
        oColDef.Width = System.Windows.GridLength.Auto
        oRes.ColumnDefinitions.Add(oColDef)
        oColDef = New System.Windows.Controls.ColumnDefinition
        oColDef.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)
        oRes.ColumnDefinitions.Add(oColDef)

        oRes.SetValue(Grid.RowProperty, 0)


        Dim oLabel As TextBlock = New TextBlock
        oLabel.VerticalAlignment = System.Windows.VerticalAlignment.Center
        oLabel.Margin = New System.Windows.Thickness(10, 5, 5, 5)
        oLabel.SetValue(Grid.ColumnProperty, 0)
        oLabel.Text = "Document Class:"
        oRes.Children.Add(oLabel)


        Dim oLookup As MyLookupControl = Nothing
        Dim oDS As DataSet = Nothing
        Try
            ' Loaded before the lookup is created, so a failed load returns early without adding
            ' anything to the window.
            oDS = DBCode.FillDataSetStayConnected("ListDocumentClasses")
        Catch ex As Exception
            Return 0
        End Try

        If oDS Is Nothing Then
            Return 0
        End If

        If oDS.Tables.Count = 0 Then
            oDS.Dispose()
            oDS = Nothing
            Return 0
        End If

        oLookup = New MyLookupControl
        oLookup.Name = "oDocClass"

        oLookup.SetValue(Grid.ColumnProperty, 1)
        oLookup.VerticalAlignment = System.Windows.VerticalAlignment.Center
        oLookup.VerticalContentAlignment = System.Windows.VerticalAlignment.Center
        oLookup.Margin = New System.Windows.Thickness(5)
        oRes.Children.Add(oLookup)


        If oDS Is Nothing Then
        Else
            oLookup.ItemsSource = oDS.Tables(0)
            oLookup.DisplayMember = "ClassDescription"
            oLookup.ValueMember = "ClassCode"
            oLookup.EditValue = sDocumentClassPicked
        End If
        oDS.Dispose()
        oDS = Nothing

        oWin.gBottomControls.Children.Add(oRes)

        oWin.ShowDialog()

        Try
            ' EditValue is read inside Try, so a value that cannot convert to String leaves the
            ' caller's code unchanged.
            sDocumentClassPicked = oLookup.EditValue
        Catch ex As Exception
        End Try

        DoNotShowAgainPicked = oWin.DoNotShowPicked
        DoNotShowAgainAndRememberPicked = oWin.DoNotShowAndRememberPicked
        Dim nRes As Integer = oWin.ActionPicked
        ' The added controls are detached from the grid and the window before the references are
        ' dropped.
        oRes.Children.Remove(oLookup)
        oRes.Children.Remove(oLabel)
        oLookup = Nothing
        oLabel = Nothing
        oWin.gBottomControls.Children.Remove(oRes)
        oRes = Nothing
        oWin = Nothing
        Return nRes

    End Function


    ''' <summary>
    ''' Opens the popup after a 100 ms delay on a WinForms timer. A second call before the timer
    ''' fires disposes the pending timer and replaces moPopup, so only the latest popup opens.
    ''' </summary>
    Public Shared Sub ShowContextPopup(ByVal oPopup As System.Windows.Controls.Primitives.Popup)
        ' have to do this to get It show properly
        moPopup = oPopup
        If mdtShowPopup IsNot Nothing Then mdtShowPopup.Dispose()
        mdtShowPopup = New System.Windows.Forms.Timer
        mdtShowPopup.Interval = 100
        mdtShowPopup.Enabled = True
    End Sub

    Private Shared moPopup As System.Windows.Controls.Primitives.Popup

    ''' <summary>
    ''' Runs once per timer: the timer is stopped and disposed before the popup opens, and moPopup
    ''' is cleared afterwards so the popup is not held. Errors from setting IsOpen are ignored.
    ''' </summary>
    Private Shared Sub mdtShowPopup_Tick(sender As Object, e As EventArgs) Handles mdtShowPopup.Tick
        mdtShowPopup.Enabled = False
        mdtShowPopup.Dispose()
        mdtShowPopup = Nothing
        Try
            If moPopup IsNot Nothing Then
                moPopup.IsOpen = True
            End If
        Catch ex As Exception
        End Try
        moPopup = Nothing
    End Sub


#End Region

#Region "Checking and Formatting to HTML"

#End Region

#Region "Dealing with Nullables"
    ''' <summary>
    ''' Formats with "N2" in the current culture, so 1234.5 gives "1,234.50" under an English
    ''' culture. Nothing, DBNull, or a value CDbl cannot convert all give that culture's zero,
    ''' "0.00".
    ''' </summary>
    Public Shared Function ConvertToCurrency(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return 0.ToString("N2")
        If IsDBNull(oValue) Then Return 0.ToString("N2")
        Try
            Return (CDbl(oValue)).ToString("N2")
        Catch ex As Exception
            Return 0.ToString("N2")
        End Try

    End Function
    ''' <summary>
    ''' Negative values are shown as their absolute value in brackets, so -1234.5 gives
    ''' "(1,234.50)". Conversion is to Decimal, so a number outside Decimal's range also falls back
    ''' to "0.00".
    ''' </summary>
    Public Shared Function ConvertToCurrencyWithParentheses(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return 0.ToString("N2")
        If IsDBNull(oValue) Then Return 0.ToString("N2")
        Try
            Dim dValue As Decimal = CDec(oValue)
            If dValue >= 0 Then
                Return dValue.ToString("N2")
            Else
                dValue = -dValue
                Return "(" & dValue.ToString("N2") & ")"
            End If
        Catch ex As Exception
            Return 0.ToString("N2")
        End Try

    End Function
    ''' <summary>
    ''' nPlaces picks the format, so 3 gives "N3" and 2.5 becomes "2.500". Failures return zero with
    ''' the same number of places.
    ''' </summary>
    Public Shared Function ConvertToDec(ByVal oValue As Object, ByVal nPlaces As Integer) As String
        If oValue Is Nothing Then Return 0.ToString("N" & nPlaces.ToString)
        If IsDBNull(oValue) Then Return 0.ToString("N" & nPlaces.ToString)
        Try
            Return (CDbl(oValue)).ToString("N" & nPlaces.ToString)
        Catch ex As Exception
            Return 0.ToString("N" & nPlaces.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Uses the culture's short date pattern. Nothing, DBNull, or a value CDate cannot parse give
    ''' an empty string; the two time functions below follow the same rules with 24-hour "HH:mm" and
    ''' "HH:mm:ss".
    ''' </summary>
    Public Shared Function ConvertToShortDate(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            Return (CDate(oValue)).ToString("d")
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Function ConvertToShortTime(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            Return (CDate(oValue)).ToString("HH:mm")
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Function ConvertToLongTime(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            Return (CDate(oValue)).ToString("HH:mm:ss")
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

#Region "Other formatting"

    ''' <summary>
    ''' Produces a one-line summary. It trims the text, turns each CRLF into a space and collapses
    ''' runs of spaces. Text longer than nLength + 20 is cut to that length, then cut back to its
    ''' last space if that space is at index nLength or later. With nLength 10, a 40-character
    ''' sentence is cut to 30 characters and then to its last space at index 10 to 29; with no such
    ''' space it stays 30 long. Results can exceed nLength by up to 20 characters.
    ''' </summary>
    Public Shared Function CreateShortenedText(ByVal oValue As Object, ByVal nLength As Integer) As String
        Dim sDescrip As String

        Try
            If oValue Is Nothing Then
                sDescrip = ""
            ElseIf IsDBNull(oValue) Then
                sDescrip = ""
            Else
                sDescrip = oValue.ToString
            End If
        Catch ex As Exception
            sDescrip = ""
        End Try
        ' Only CRLF pairs are replaced; a lone LF or CR is kept.
        sDescrip = sDescrip.Trim.Replace(vbCrLf, " ")

        ' get rid of double spaces
        While sDescrip.IndexOf("  ") > -1
            ' Repeated in a loop because one pass of Replace turns three spaces into two.
            sDescrip = sDescrip.Replace("  ", " ")
        End While
        If sDescrip.Length > nLength + 20 Then
            sDescrip = sDescrip.Substring(0, nLength + 20)
            ' Because the space must be at index nLength or later, the shortened text is never
            ' shorter than nLength characters.
            If sDescrip.LastIndexOf(" ") > nLength - 1 Then
                sDescrip = sDescrip.Substring(0, sDescrip.LastIndexOf(" "))
            End If

        End If
        Return sDescrip

    End Function

#End Region

#Region "Track Icons and Colours for file"

    ' black shouldn't be used much, but do nothing really
    ' White is a problem, as it does not show on a printout, or in a black background item
    '
    ' So, if the background is too dark, use a white foreground, unless it's actually specified as black

    Public Shared Function GetColour(ByVal sName As String, ByVal iRGB As Integer) As System.Drawing.Color

        ' Returns a cached Color for the name and RGB pair. iRGB -1 means use the named colour: a
        ' known name such as "Red" is returned as is, and an unknown name gives Transparent. Any
        ' other iRGB is read as 0xRRGGBB with the alpha forced to 255, so 255 gives opaque blue
        ' and &HFF0000 gives opaque red. Every result, including Transparent after a failure,
        ' stays cached for the life of the process.
        Dim sKey As String = sName & iRGB.ToString
        If mcolFileColours.ContainsKey(sKey) Then Return mcolFileColours(sKey)

        Try
            Dim oColor As System.Drawing.Color
            If iRGB = -1 Then
                ' derive from the name
                oColor = System.Drawing.Color.FromName(sName)
                ' FromName returns a colour with every ARGB bit zero for a name it does not know,
                ' so a non-zero value means the name was recognised.
                If oColor.ToArgb <> 0 Then
                    mcolFileColours.Add(sKey, oColor)
                    Return oColor
                End If
                ' if app type is SMA, (strName = "Black"), force it anyway
                If sName.ToLower = "black" Then
                    mcolFileColours.Add(sKey, oColor)
                    Return oColor
                End If
            End If

            ' if iRGB = -1, we know run always set strColor to a valid RGB value
            If iRGB = -1 Then
                oColor = System.Drawing.Color.Transparent
                mcolFileColours.Add(sKey, oColor)
                Return oColor
            End If

            ' Or with &HFF000000 sets the alpha byte to 255, whatever the top byte of iRGB held.
            oColor = System.Drawing.Color.FromArgb(iRGB Or &HFF000000)
            mcolFileColours.Add(sKey, oColor)

            Return oColor


        Catch ex As Exception

            ' A failure still caches Transparent under the key, so the same input is not retried.
            Dim oColor As System.Drawing.Color
            oColor = System.Drawing.Color.Transparent
            mcolFileColours.Add(sKey, oColor)
            Return oColor

        End Try

    End Function

    ''' <summary>
    ''' Returns the background and foreground colours as "#FFRRGGBB" strings, or as "Transparent".
    ''' On a cache miss it computes the lightened background and the plain colour, stores both
    ''' strings, and calls itself once. That second call finds the key and fills the ByRef results.
    ''' </summary>
    Public Shared Sub GetColourValues(ByVal sName As String, ByVal iRGB As Integer, ByRef sColourBG As String, ByRef sColour As String)
        Dim sKey As String = sName & iRGB.ToString
        If mcolBGStrings.ContainsKey(sKey) Then
            sColourBG = mcolBGStrings(sKey)
            sColour = mcolFCStrings(sKey)
        Else


            Dim oColor As Color = GetColourForBlackTextBackground(sName, iRGB)
            mcolBGStrings.Add(sKey, Globals.GetColourCode(oColor))
            oColor = GetColour(sName, iRGB)
            mcolFCStrings.Add(sKey, Globals.GetColourCode(oColor))

            GetColourValues(sName, iRGB, sColourBG, sColour)
        End If


    End Sub


    ''' <summary>
    ''' Lightens the colour for sName and iRGB until its HSL brightness is at least 0.8, so black
    ''' text stays readable on it. White, at brightness 1.0, comes back unchanged; darker colours go
    ''' through repeated ControlPaint.Light steps of 0.2. Transparent is returned as is. Results are
    ''' cached under the same key format as GetColour.
    ''' </summary>
    Public Shared Function GetColourForBlackTextBackground(ByVal sName As String, ByVal iRGB As Integer) As System.Drawing.Color

        Dim sKey As String = sName & iRGB.ToString
        If mcolBackgroundColours.ContainsKey(sKey) Then Return mcolBackgroundColours(sKey)

        Dim colFore As Color = GetColour(sName, iRGB)

        If colFore.Name = "Transparent" Then
            mcolBackgroundColours.Add(sKey, colFore)
            Return colFore
        End If

        Dim fVal As Single = colFore.GetBrightness()
        Do While fVal < 0.8
            colFore = System.Windows.Forms.ControlPaint.Light(colFore, 0.2)
            fVal = colFore.GetBrightness()
        Loop
        mcolBackgroundColours.Add(sKey, colFore)
        Return colFore


    End Function

    ''' <summary>
    ''' Writes the alpha as FF regardless of the colour's own alpha, so Color.Red gives "#FFFF0000".
    ''' Only a colour whose Name is "Transparent", as GetColour's Transparent value is, yields that
    ''' word instead.
    ''' </summary>
    Public Shared Function GetColourCode(ByVal oColor As Color) As String
        If oColor.Name = "Transparent" Then
            Return "Transparent"
        End If
        Return String.Format("#FF{0:X2}{1:X2}{2:X2}", oColor.R, oColor.G, oColor.B)
    End Function

#End Region

#Region "List of controls"

    ''' <summary>
    ''' Walks the WPF visual tree depth-first from oOwner and collects every Visual with a non-empty
    ''' Name. The children of a named element are skipped when its short type name is one of the
    ''' listed text or check controls, or its full type name starts with KHButtons, KHCaseImport or
    ''' KHWPFMatSearch. Unnamed elements are not added, but their children are still visited. The
    ''' list passed in is the one added to and returned.
    ''' </summary>
    Public Shared Function GetAllMyControls(ByVal oOwner As Object, Optional ByVal oSoFar As List(Of Media.Visual) = Nothing) As List(Of Media.Visual)

        ' oOwner should be an WPF Window object
        If oSoFar Is Nothing Then oSoFar = New List(Of Media.Visual)

        Dim oV As Media.Visual = Nothing

        Try
            oV = TryCast(oOwner, Media.Visual)
        Catch ex As Exception

        End Try
        If oV Is Nothing Then

        Else

            Dim sName As String = ""
            Dim sType As String = ""

            Dim bDo As Boolean = False

            Try
                ' Name is read late-bound through Object, so a visual without a Name member throws
                ' and is treated as unnamed.
                sName = CObj(oV).Name
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sName) Then
            Else

                Try
                    sType = oV.GetType.Name
                Catch ex As Exception
                End Try
                Select Case sType
                    Case "TextBox"
                        bDo = True
                    Case "TextBlock"
                        bDo = True
                    Case "TextEdit"
                        bDo = True
                    Case "Label"
                        bDo = True
                    Case "CheckBox"
                        bDo = True
                    Case "RadioButton"
                        bDo = True
                End Select
                If Not bDo Then
                    Try
                        sType = oV.GetType.FullName
                    Catch ex As Exception

                    End Try
                    ' IndexOf returning 0 means the full type name begins with that namespace
                    ' text.
                    If sType.IndexOf("KHButtons") = 0 Then
                        bDo = True
                    ElseIf sType.IndexOf("KHCaseImport") = 0 Then
                        bDo = True
                    ElseIf sType.IndexOf("KHWPFMatSearch") = 0 Then
                        bDo = True
                    End If
                End If

                oSoFar.Add(oV)
            End If

            ' if this one is to go onto the popup, we can skip it's children
            If bDo Then
            Else
                Dim i As Integer
                ' Children are visited in index order, so the list follows depth-first tree order.
                For i = 0 To Media.VisualTreeHelper.GetChildrenCount(oV) - 1

                    Dim oChildVisual As Media.Visual = Nothing
                    oChildVisual = TryCast(Media.VisualTreeHelper.GetChild(oV, i), Media.Visual)
                    If oChildVisual Is Nothing Then
                    Else
                        GetAllMyControls(oChildVisual, oSoFar)
                    End If

                Next
            End If

        End If

        Return oSoFar

    End Function


#End Region

#Region "New getting server connections"

    ''' <summary>
    ''' Reads SCWPFOLDER from the first row of the first table returned by GetSCWPFolder and caches
    ''' it. If the query fails or returns no row, the result is empty and the next read queries
    ''' again. A DBNull in the column makes CStr throw; that error is swallowed and the result stays
    ''' empty.
    ''' </summary>
    Public Shared ReadOnly Property SCWPFolder() As String
        Get
            If String.IsNullOrEmpty(msSCWPFolder) Then
                Dim oDS As DataSet = Nothing
                Try
                    oDS = DBCode.FillDataSetStayConnected("GetSCWPFolder")
                    If oDS IsNot Nothing Then
                        If oDS.Tables.Count > 0 Then
                            If oDS.Tables(0).Rows.Count > 0 Then
                                msSCWPFolder = CStr(oDS.Tables(0).Rows(0)("SCWPFOLDER"))
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
                If oDS IsNot Nothing Then
                    Try
                        oDS.Dispose()
                    Catch ex As Exception

                    End Try
                    oDS = Nothing
                End If
            End If
            Return msSCWPFolder
        End Get
    End Property

#End Region

#Region "Keeping network alive"

    ' change these methods to controll a thread
    Public Shared Sub StopKeepingNetworkAlive()
        ' Stops and releases the keep-alive timer if one is assigned. A probe thread that has
        ' already started is left to finish.
        If mdtKeepNetworkAlive IsNot Nothing Then

            mdtKeepNetworkAlive.Stop()
            mdtKeepNetworkAlive.Enabled = False
            mdtKeepNetworkAlive = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each tick aborts any probe thread still running from the previous tick, then starts a new
    ''' thread that checks whether the SCWPFolder path exists. The result is not kept. The folder
    ''' access happens on that thread, so a slow or unreachable share blocks it rather than the UI
    ''' thread running the timer. On first use, reading SCWPFolder there also runs its database
    ''' query on that thread.
    ''' </summary>
    Private Shared Sub mdtKeepNetworkAlive_Tick(sender As Object, e As EventArgs) Handles mdtKeepNetworkAlive.Tick

        If mtKeepNetworkAlive IsNot Nothing Then
            If mtKeepNetworkAlive.IsAlive Then
                mtKeepNetworkAlive.Abort()
            End If
            mtKeepNetworkAlive = Nothing
        End If

        mtKeepNetworkAlive = New System.Threading.Thread(Sub()
                                                      Dim bRes As Boolean = CheckDirectoryFunction(Globals.SCWPFolder)
                                                  End Sub)
        mtKeepNetworkAlive.Start()

    End Sub

    Private Shared Function CheckDirectoryFunction(ByVal path As String) As Boolean

        Return System.IO.Directory.Exists(path)

    End Function

#End Region

#Region "Waiting for quiet times"

    ''' <summary>
    ''' Blocks the caller until every process with that name has an idle message loop.
    ''' WaitForInputIdle is called with no timeout, so this can wait indefinitely. Processes without
    ''' a GUI throw, and those errors are ignored.
    ''' </summary>
    Public Shared Sub WaitForQuietTime(ByVal sApplicationName As String)
        Dim oFrameworks() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName(sApplicationName)
        For Each p As System.Diagnostics.Process In oFrameworks
            Try
                p.WaitForInputIdle()
            Catch ex As Exception

            End Try
        Next
    End Sub

#End Region

#Region "Work out forecolor from background"

#Region "Notes"
    'this works from the fact that the R G B values mean
    'R = br * sqrt(.299)
    'G = bg * sqrt(.587)
    'B = bb * sqrt(.114)
    'for a color to produce a white foreground we need:
    'R >= 0x00A7
    'G >= 0x00A7
    'B >= 0x00A7
    'I haven't really thought too much about this or researched if it's the actual color levels that will produce white
    'but it seems in the real world 0xA7 is a good value to threshold the nearest color as black or white
    'to avoid a bit of aliasing I just work it the other way round: I will have black if any color components 
    'less than 0xA7. Since I want to really connect the bg colours not to 'look at' the ones that are close to black
    'I also make sure that Alpha and Red are also 0
#End Region



    ''' <summary>
    ''' Returns "black" or "white" for text on the given background. A value containing "#" is read
    ''' as hex using only its last six digits, so "#FFFFFFFF" and "#FFFFFF" both give R, G and B of
    ''' 255. Any other value is looked up as a colour name, and an unknown name gives all channels
    ''' zero. Each string's answer is cached in moColors; a Nothing value returns "black" and is not
    ''' cached.
    ''' </summary>
    Public Shared Function GetTextForegroundColour(ByVal value As String) As String
        'Return an appropiate brush, eg. Black, White, Highlight, that will show up against the background for which a color is specified

        Dim sValue As String
        Dim sRGB As String
        Dim br As Decimal
        Dim bg As Decimal
        Dim bb As Decimal

        Try
            sValue = value.ToString

        Catch ex As Exception
            Return "black"
        End Try

        If moColors.ContainsKey(sValue) Then Return moColors(sValue)

        ' some stuff in here for if we try to store stuff like "white" for RGB
        Dim c As Color
        If sValue.IndexOf("#") = -1 Then
            ' not starting with #, so must be the name of a standard color, and will have no brightness.
            Try
                c = System.Drawing.Color.FromName(sValue)
            Catch ex As Exception
                moColors.Add(sValue, "black")
                Return "black"
            End Try
            ' But - if the user has defined they want the item to have, say, "blue" as their background colour
            ' because "blue" is dark, their assumption will be that the letters should be light, and vice versa.
            ' So we will assume that named colors are opposite, brightness wise, to what we want to see.
            ' If you want black on white, use #7F7F7F - half way gray - as the desired background!


        Else
            Try
                sRGB = sValue.Substring(1)
                If sRGB.Length > 6 Then
                    sRGB = sRGB.Substring(sRGB.Length - 6)
                End If

                ' Prefixing "&H" lets CInt parse the hex. Six digits never reach the alpha byte,
                ' which is not used below.
                c = Color.FromArgb(CInt("&H" & sRGB))

            Catch ex As Exception
                moColors.Add(sValue, "black")
                Return "black"
            End Try

        End If


        br = CDec(c.R)
        bg = CDec(c.G)
        bb = CDec(c.B)

        ' A weighted brightness of 167 or more gives black. "#7F7F7F" gives sqrt(127² × 1.0) =
        ' 127, so white; "blue" (0, 0, 255) gives sqrt(0.114 × 65025), about 86, also white;
        ' "#FFFFFF" gives 255, so black.
        If CDec(Math.Sqrt((0.299 * br * br) + (0.587 * bg * bg) + (0.114 * bb * bb))) >= 167 Then
            moColors.Add(sValue, "black")
            Return "black"
        Else
            moColors.Add(sValue, "white")
            Return "white"
        End If

    End Function

#End Region

#Region "Try to create a given path if it doesn't exist already"

    ''' <summary>
    ''' Creates each folder of sPath in turn and returns False as soon as one cannot be created. A
    ''' last segment with a dot after the last backslash is taken as a file name and dropped;
    ''' otherwise a trailing backslash is added so the last segment is created too. For
    ''' "C:\a\b\file.txt" the path becomes "C:\a\b\", and "C:\a" then "C:\a\b" are created. When the
    ''' only dot lies before the last backslash, as in "C:\a.b\file", nothing is appended and "file"
    ''' is not created. Nothing, empty, or fewer than three characters returns False.
    ''' </summary>
    Public Shared Function CheckAndCreatePath(ByVal sPath As String) As Boolean
        ' path has to end "with \filename.xxx" or "\" otherwise, the file bit will
        ' be treated as a folder and created accordingly
        If String.IsNullOrEmpty(sPath) Then Return False
        If sPath.Length < 3 Then Return False

        Dim nLastSlash As Integer = sPath.LastIndexOf("\")
        Dim nLastDot As Integer = sPath.LastIndexOf(".")
        If nLastDot > -1 Then
            ' we have to have a slash if there's a dot
            If nLastDot > nLastSlash Then
                sPath = sPath.Substring(0, nLastSlash) & "\"
            End If
        Else
            ' add a slash on the end unless we already have one
            If nLastSlash < sPath.Length - 1 Then
                sPath &= "\"
            End If
        End If

        Dim sWKStr As String
        Dim nNext As Integer

        ' For "\\srv\sh\d\", the first backslash found from index 2 is at 5 and the next is at 8,
        ' so "\\srv\sh" is checked first and then "\\srv\sh\d". For "C:\a\", the drive root "C:"
        ' is skipped and "C:\a" comes first.
        nNext = sPath.IndexOf("\", 2) ' beyond the first 2 chars so we don't get confused about "\\SERVER\folder bit" etc
        If nNext > -1 Then
            nNext += 1 ' from the above version nNext was 1 beyond the position of "\" - this doesn't matter in this case
            nNext = sPath.IndexOf("\", nNext)
        End If

        Do While nNext > -1
            sWKStr = sPath.Substring(0, nNext)
            Try
                If Not System.IO.Directory.Exists(sWKStr) Then
                    System.IO.Directory.CreateDirectory(sWKStr)
                End If
            Catch ex As Exception
                Return False
            End Try
            nNext += 1
            nNext = sPath.IndexOf("\", nNext)
        Loop

        Return True

    End Function

#End Region

#Region "Wake up the app"

    ''' <summary>
    ''' Signals another running process by posting message 4099 with wParam and lParam 0 to its main
    ''' window. The first qualifying process in the list is used, and when none qualifies nothing is
    ''' sent. The result of TryToPostMessage is not checked here.
    ''' </summary>
    Public Shared Sub SendStringToFramework()

        Dim WK As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
        Dim oFrameworks() As System.Diagnostics.Process
        Dim oFramework As System.Diagnostics.Process = Nothing
        Dim i As Integer = 0
        ' The vshost name is tried only when no plain DorreRa process is found. Only a process
        ' in this Windows session that is not this process is used.
        oFrameworks = System.Diagnostics.Process.GetProcessesByName("DorreRa")
        If oFrameworks.Length = 0 Then
            oFrameworks = System.Diagnostics.Process.GetProcessesByName("DorreRa.vshost")
        End If
        Do While i < oFrameworks.Length
            If oFrameworks(i).SessionId = WK.SessionId Then
                If oFrameworks(i).Id <> WK.Id Then
                    oFramework = oFrameworks(i)
                    Exit Do
                End If
            End If
            i += 1
        Loop
        If oFramework Is Nothing Then
        Else
            ' dont actually do anything if not, for now
            TryToPostMessage(CInt(oFramework.MainWindowHandle), 4099, 0)
        End If


    End Sub

    ''' <summary>
    ''' Retries PostMessage every 200 ms until it returns non-zero or about five seconds pass.
    ''' Between attempts it pumps WinForms messages with DoEvents so this thread's windows keep
    ''' responding. DateDiff in seconds counts second boundaries crossed, so the real limit falls
    ''' between four and five seconds. True means only that the message was queued.
    ''' </summary>
    Public Shared Function TryToPostMessage(ByVal nHandle As Integer, ByVal nMessage As Integer, ByVal nParm As Integer) As Boolean
        Dim dtStart As Date = Now
        Dim nRes As Integer

        Do While DateDiff(DateInterval.Second, dtStart, Now) < 5
            nRes = 0
            Try
                nRes = PostMessage(nHandle, nMessage, nParm, 0)
            Catch ex As Exception

            End Try
            ' Relies on VB converting a non-zero Integer to True.
            If nRes Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(200)
            System.Windows.Forms.Application.DoEvents()
        Loop
        If nRes = 0 Then
            Return False
        Else
            Return True
        End If


    End Function

#End Region

#Region "Function to get Case/Matter - configurable"
    ''' <summary>
    ''' Returns the cached label if there is one. Otherwise it reads the "CaseMatterLabel"
    ''' configuration setting, falling back to "Case/Matter" when the setting is empty or the read
    ''' throws. The value found is cached, so a later change to the stored setting is not seen by
    ''' this process. The setter ignores empty values; otherwise it updates the cache and writes the
    ''' setting. CaseLabel, MatterLabel, ClientLabel, ContactLabel and PartnerLabel below work the
    ''' same way with their own setting names and defaults.
    ''' </summary>
    Public Shared Property CaseMatterLabel() As String
        Get
            If Not String.IsNullOrEmpty(msCaseMatterLabel) Then
                Return msCaseMatterLabel
            End If
            Dim sRes As String = String.Empty
            Try
                sRes = KHCommonControls.SharedProc.GetConfigurationSetting("CaseMatterLabel")
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sRes) Then sRes = "Case/Matter"
            msCaseMatterLabel = sRes
            Return msCaseMatterLabel
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                msCaseMatterLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("CaseMatterLabel", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The cache holds the text "True" or "False". An empty or unreadable setting counts as True.
    ''' Only a stored value equal to "False" gives False, so values such as "0" or "No" also give
    ''' True. The setter writes the setting every time, even when the value is unchanged.
    ''' </summary>
    Public Shared Property ShowFromToSynopsis() As Boolean
        Get
            If Not String.IsNullOrEmpty(msShowFromToSynopsis) Then
                If msShowFromToSynopsis = "False" Then
                    Return False
                Else
                    Return True
                End If

            End If
            Dim sRes As String = String.Empty
            Try
                sRes = KHCommonControls.SharedProc.GetConfigurationSetting("ShowFromToSynopsis")
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sRes) Then
                msShowFromToSynopsis = "True"
            Else
                If sRes = "False" Then
                    msShowFromToSynopsis = "False"
                Else
                    msShowFromToSynopsis = "True"
                End If
            End If
            Return CBool(msShowFromToSynopsis)
        End Get
        Set(value As Boolean)
            If value Then
                msShowFromToSynopsis = "True"
            Else
                msShowFromToSynopsis = "False"
            End If
            KHCommonControls.SharedProc.SetConfigurationSetting("ShowFromToSynopsis", msShowFromToSynopsis)
        End Set
    End Property

    Public Shared Property CaseLabel() As String
        Get
            If Not String.IsNullOrEmpty(msCaseLabel) Then
                Return msCaseLabel
            End If
            Dim sRes As String = String.Empty
            Try
                sRes = KHCommonControls.SharedProc.GetConfigurationSetting("CaseLabel")
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sRes) Then sRes = "Case"
            msCaseLabel = sRes
            Return msCaseLabel
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                msCaseLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("CaseLabel", value)
            End If
        End Set
    End Property
    Public Shared Property MatterLabel() As String
        Get
            If Not String.IsNullOrEmpty(msMatterLabel) Then
                Return msMatterLabel
            End If
            Dim sRes As String = String.Empty
            Try
                sRes = KHCommonControls.SharedProc.GetConfigurationSetting("MatterLabel")
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sRes) Then sRes = "Matter"
            msMatterLabel = sRes
            Return msMatterLabel
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                msMatterLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("MatterLabel", value)
            End If
        End Set
    End Property

    Public Shared Property ClientLabel() As String
        Get
            If Not String.IsNullOrEmpty(msClientLabel) Then
                Return msClientLabel
            End If
            Dim sRes As String = String.Empty
            Try
                sRes = KHCommonControls.SharedProc.GetConfigurationSetting("ClientLabel")
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sRes) Then sRes = "Client"
            msClientLabel = sRes
            Return msClientLabel
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                msClientLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("ClientLabel", value)
            End If
        End Set
    End Property


    Public Shared Property ContactLabel() As String
        Get
            If Not String.IsNullOrEmpty(msContactLabel) Then
                Return msContactLabel
            End If
            Dim sRes As String = String.Empty
            Try
                sRes = KHCommonControls.SharedProc.GetConfigurationSetting("ContactLabel")
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sRes) Then sRes = "Contact"
            msContactLabel = sRes
            Return msContactLabel
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                msContactLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("ContactLabel", value)
            End If
        End Set
    End Property

    Public Shared Property PartnerLabel() As String
        Get
            If Not String.IsNullOrEmpty(msPartnerLabel) Then
                Return msPartnerLabel
            End If
            Dim sRes As String = String.Empty
            Try
                sRes = KHCommonControls.SharedProc.GetConfigurationSetting("PartnerLabel")
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sRes) Then sRes = "Partner"
            msPartnerLabel = sRes
            Return msPartnerLabel
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                msPartnerLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("PartnerLabel", value)
            End If
        End Set
    End Property

#End Region

End Class
