' Holds process-wide shared state and helpers for a desktop application: plain case settings,
' email addresses read lazily from configuration, per-user folder paths under local application
' data, file name sanitizers, a keyed hash and message-dialog wrappers. Each folder property
' builds its path one level at a time, creating missing directories through NetworkSecurity. It
' stores the result in its shared field only after every level succeeds, so a failure returns an
' empty string and the next read tries again. The email getters read configuration only while
' their field is empty. Every message wrapper returns the default button unseen while
' IsAutoLoggingOff is set, and otherwise calls ShowMessageWithTimeOutAndOptions.
Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.CompilerServices
Imports System.Data
Imports System.ServiceModel.Security
Imports System.Web
Imports System.Collections.Generic
Imports System.Windows.Controls
Imports KHNetworkSecurity
Imports BelnoRen
Imports LanneVan
Imports KHCommonControls
Imports KHAzureFunctions

Partial Public Class Globals
    ''' <summary>
    ''' When True, each message wrapper below skips its dialog and returns the caller's default
    ''' button, so no prompt waits for input.
    ''' </summary>
    Public Shared IsAutoLoggingOff As Boolean
    ''' <summary>
    ''' Caches for the folder properties below; empty means not built yet or the last attempt
    ''' failed, and the getter rebuilds on every read until one succeeds.
    ''' </summary>
    Private Shared msEvlavelAppPath As String
    Private Shared msEvlavelDocGenFolderPath As String
    Private Shared msEvlavelProgramLocation As String

    ''' <summary>
    ''' Empty until the matching property reads configuration or a caller sets it; an empty
    ''' configured value keeps it empty, so configuration is read again on every get.
    ''' </summary>
    Private Shared msSupportEmailAddress As String

    Private Shared msSalesEmailAddress As String

    Private Shared msAdminEmailAddress As String

    Private Shared msInfoEmailAddress As String

    ''' <summary>
    ''' Appended to the prefix to form the HMAC key in HashString, so changing it changes every hash
    ''' produced afterwards.
    ''' </summary>
    Public Shared CK As String

    Private Shared _OutlookAutomaticallyConvertsToPDF As Boolean
    Private Shared _MatterCodeSize As Integer
    Private Shared _ClientCodeSize As Integer
    Private Shared _FECodeSize As Integer
    Private Shared _HasClosed As Boolean
    Private Shared _gsNo As String
    Private Shared _gsYes As String
    Private Shared _StrongRoomAdminHandlerCode As String
    Private Shared _StrongRoomAdminEmailId As String

#Region "Case-specific info"
    ''' <summary>
    ''' Plain shared storage with no checks; values last for the whole process and are seen by every
    ''' caller.
    ''' </summary>
    Public Shared Property OutlookAutomaticallyConvertsToPDF As Boolean
        Get
            Return _OutlookAutomaticallyConvertsToPDF
        End Get
        Set(ByVal value As Boolean)
            _OutlookAutomaticallyConvertsToPDF = value
        End Set
    End Property
    Public Shared Property MatterCodeSize As Integer
        Get
            Return _MatterCodeSize
        End Get
        Set(ByVal value As Integer)
            _MatterCodeSize = value
        End Set
    End Property
    Public Shared Property ClientCodeSize As Integer
        Get
            Return _ClientCodeSize
        End Get
        Set(ByVal value As Integer)
            _ClientCodeSize = value
        End Set
    End Property
    Public Shared Property FECodeSize As Integer
        Get
            Return _FECodeSize
        End Get
        Set(ByVal value As Integer)
            _FECodeSize = value
        End Set
    End Property
    Public Shared Property HasClosed As Boolean
        Get
            Return _HasClosed
        End Get
        Set(ByVal value As Boolean)
            _HasClosed = value
        End Set
    End Property
    Public Shared Property gsNo As String
        Get
            Return _gsNo
        End Get
        Set(ByVal value As String)
            _gsNo = value
        End Set
    End Property
    Public Shared Property gsYes As String
        Get
            Return _gsYes
        End Get
        Set(ByVal value As String)
            _gsYes = value
        End Set
    End Property
    Public Shared Property StrongRoomAdminHandlerCode As String
        Get
            Return _StrongRoomAdminHandlerCode
        End Get
        Set(ByVal value As String)
            _StrongRoomAdminHandlerCode = value
        End Set
    End Property
    Public Shared Property StrongRoomAdminEmailId As String
        Get
            Return _StrongRoomAdminEmailId
        End Get
        Set(ByVal value As String)
            _StrongRoomAdminEmailId = value
        End Set
    End Property
#End Region
#Region "Settings Stuff"
    ''' <summary>
    ''' ResetConfigurationSettings clears this to Nothing.
    ''' </summary>
    Private Shared mcolSettings As Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' When AzureHandler is null or empty the date passes through unchanged; otherwise
    ''' Date.ToLocalTime converts it by its Kind, returning a Local value as is and treating an
    ''' Unspecified one as UTC.
    ''' </summary>
    Public Shared Function GetLocalTime(ByVal dDate As Date) As Date
        If String.IsNullOrEmpty(AzureHandler) = True Then
            GetLocalTime = dDate
            Exit Function
        End If
        Return dDate.ToLocalTime
    End Function
    ''' <summary>
    ''' Mirror of GetLocalTime: no conversion without an AzureHandler, otherwise ToUniversalTime,
    ''' which treats an Unspecified value as local time.
    ''' </summary>
    Public Shared Function GetUTCTime(ByVal dDate As Date) As Date
        If String.IsNullOrEmpty(AzureHandler) = True Then
            GetUTCTime = dDate
            Exit Function
        End If
        Return dDate.ToUniversalTime
    End Function
    ''' <summary>
    ''' With bIgnoreDateOnly set, a value whose hour, minute and second are all zero counts as a
    ''' plain date and is returned unconverted, while 00:00:05 on the same day is converted.
    ''' Milliseconds are not checked, so 00:00:00.500 still counts as midnight.
    ''' </summary>
    Public Shared Function GetLocalTime(ByVal dDate As Date, ByVal bIgnoreDateOnly As Boolean) As Date
        If String.IsNullOrEmpty(AzureHandler) = True Then
            GetLocalTime = dDate
            Exit Function
        End If
        If bIgnoreDateOnly = True Then
            If dDate.Hour > 0 Then
                Return dDate.ToLocalTime
            ElseIf dDate.Minute > 0 Then
                Return dDate.ToLocalTime
            ElseIf dDate.Second > 0 Then
                Return dDate.ToLocalTime
            Else
                Return dDate
            End If
        Else
            Return dDate.ToLocalTime
        End If
    End Function
    Public Shared Function ListParameters(ByVal sParams() As Data.OleDb.OleDbParameter) As String
        Dim sSend As String = ""
        If sParams Is Nothing Then Return ""
        For Each oParam As Data.OleDb.OleDbParameter In sParams
            sSend = sSend & vbCrLf & "        '" & oParam.Value.ToString & "' --" & oParam.ParameterName
        Next
        Return sSend
    End Function
    ''' <summary>
    ''' Returns an empty string for every name.
    ''' </summary>
    Private Shared Function GetDefaultConfigurationSetting(ByVal sName As String) As String

        Return ""

    End Function
    Public Shared Sub ResetConfigurationSettings()
        mcolSettings = Nothing
    End Sub
#End Region

#Region "For Singleton-ish Exception objects"
    ''' <summary>
    ''' Tri-state flag: zero means not yet checked, so the check runs only while it is still zero;
    ''' afterwards only a value of 1 yields True and any other value yields False.
    ''' </summary>
    Private Shared mnSCWPFolderExists As Integer
    Public Shared ReadOnly Property SCWPFolderExists As Boolean
        Get
            If mnSCWPFolderExists = 0 Then
                CheckSCWPFolderExists(NetworkSecurity.SCWPFolder)
            End If
            If mnSCWPFolderExists = 1 Then Return True
            If mnSCWPFolderExists Then Return False
            Return False
        End Get
    End Property

#End Region
#Region "Individualizing the Evlavel Email addresses here for both App and WebApp"
    ''' <summary>
    ''' Setting a value overrides configuration; setting an empty value makes the next get read
    ''' configuration again.
    ''' </summary>
    Public Shared Property SupportEmailAddress As String
        Get
            If String.IsNullOrEmpty(msSupportEmailAddress) Then
                ' The configuration key equals the property name; the sales, admin and info
                ' addresses below follow the same lazy pattern.
                msSupportEmailAddress = SharedProc.GetConfigurationSetting("SupportEmailAddress")
            End If
            Return msSupportEmailAddress
        End Get
        Set(ByVal value As String)
            msSupportEmailAddress = value
        End Set
    End Property
    Public Shared Property SalesEmailAddress As String
        Get
            If String.IsNullOrEmpty(msSalesEmailAddress) Then
                msSalesEmailAddress = SharedProc.GetConfigurationSetting("SalesEmailAddress")
            End If
            Return msSalesEmailAddress
        End Get
        Set(ByVal value As String)
            msSalesEmailAddress = value
        End Set
    End Property
    Public Shared Property AdminEmailAddress As String
        Get
            If String.IsNullOrEmpty(msAdminEmailAddress) Then
                msAdminEmailAddress = SharedProc.GetConfigurationSetting("AdminEmailAddress")
            End If
            Return msAdminEmailAddress
        End Get
        Set(ByVal value As String)
            msAdminEmailAddress = value
        End Set
    End Property
    Public Shared Property InfoEmailAddress As String
        Get
            If String.IsNullOrEmpty(msInfoEmailAddress) Then
                msInfoEmailAddress = SharedProc.GetConfigurationSetting("InfoEmailAddress")
            End If
            Return msInfoEmailAddress
        End Get
        Set(ByVal value As String)
            msInfoEmailAddress = value
        End Set
    End Property
#End Region

#Region "dtSearch stuff"
    ''' <summary>
    ''' True when at least one index with Include equal to 1 has a folder that can be found; other
    ''' indices are ignored, and an error while probing one index counts it as missing.
    ''' </summary>
    Public Shared ReadOnly Property HasValidDTSearchIndices() As Boolean
        Get
            If EvlavelDTSearchIndices Is Nothing Then Return False
            If EvlavelDTSearchIndices.Count = 0 Then Return False
            Dim bSend As Boolean = False

            For Each oIndex As DTSearchIndex In EvlavelDTSearchIndices
                If oIndex.Include = 1 Then
                    Try
                        ' Set before every probe so that a folder that cannot be reached is given
                        ' up on after the FastChecks timeout rather than blocking; once bSend is
                        ' True the remaining indices are still probed.
                        FastChecks.Timeout = 1000
                        If FastChecks.FastDirectoryExists(oIndex.IndexPath) Then bSend = True
                    Catch
                    End Try
                End If
            Next
            Return bSend
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Combines CKName with the Windows session id, e.g. KHDesktop_CORP-WS01_2, so the name differs
    ''' per domain, machine and session.
    ''' </summary>
    Public Shared Function GetMyAppName() As String
        Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
        Return "KHDesktop_" & Globals.CKName & "_" & proc.SessionId.ToString
    End Function
    ''' <summary>
    ''' Cuts the process name at its first dot, e.g. App.vshost becomes App, and returns a name
    ''' without a dot whole. The result becomes a folder level under Evlavel in the folder
    ''' properties, keeping each executable's files apart.
    ''' </summary>
    Public Shared Function GetMyRunName() As String
        Dim proc As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
        Dim sSend As String = proc.ProcessName
        Dim nIndex As Integer = sSend.IndexOf(".")
        If nIndex > -1 Then sSend = sSend.Substring(0, nIndex)
        Return sSend
    End Function
    ''' <summary>
    ''' Domain name and machine name joined by a hyphen; used by GetMyAppName.
    ''' </summary>
    Public Shared Function CKName() As String
        Return System.Environment.UserDomainName & "-" & Environment.MachineName
    End Function

    ''' <summary>
    ''' Builds LocalApplicationData\Evlavel\&lt;run name&gt;\Temp, falling back to the system temp
    ''' folder, and creates each level if it is missing.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get
            ' Each lookup failure below is swallowed; an empty result moves on to the next option
            ' or ends in an empty return.
            Dim s As String = ""
            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
                Return msEvlavelTempFolderPath
            End If
            Try
                s = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception

            End Try
            ' The system temp folder is used only when local application data yields nothing.
            If s = "" Then
                Try
                    s = Path.GetTempPath
                Catch ex As Exception

                End Try
            End If

            Dim bExists As Boolean = False
            If s = "" Then
                Return ""
            End If
            Try
                ' A trailing backslash is removed before the existence check; Path.Combine below
                ' joins either form.
                If Right(s, 1) = "\" Then
                    s = s.Substring(0, s.Length - 1)
                End If
            Catch ex As Exception

            End Try
            Try
                bExists = NetworkSecurity.DirectoryExists(s)
            Catch ex As Exception

            End Try
            ' If the base folder does not exist, nothing is created and the empty string tells
            ' callers there is no temp area.
            If bExists = False Then
                Return ""
            End If
            s = Path.Combine(s, "Evlavel")
            Try
                If NetworkSecurity.DirectoryExists(s) = False Then
                    NetworkSecurity.DirectoryCreate(s)
                End If
            Catch ex As Exception
                Return ""
            End Try
            s = Path.Combine(s, GetMyRunName())
            Try
                If NetworkSecurity.DirectoryExists(s) = False Then
                    NetworkSecurity.DirectoryCreate(s)
                End If
            Catch ex As Exception
                Return ""
            End Try
            s = Path.Combine(s, "Temp")
            Try
                If NetworkSecurity.DirectoryExists(s) = False Then
                    NetworkSecurity.DirectoryCreate(s)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' Cached only after all three levels exist, so a failure at any level leaves the cache
            ' empty and the whole path is rebuilt on the next read.
            msEvlavelTempFolderPath = s
            Return s
        End Get
    End Property
    Public Shared ReadOnly Property EvlavelProgramLocation() As String
        Get
            If Not String.IsNullOrEmpty(msEvlavelProgramLocation) Then
                Return msEvlavelProgramLocation
            End If
            ' Keeps the executing assembly's folder including its trailing backslash, e.g.
            ' C:\Apps\Evlavel\Tool.dll gives C:\Apps\Evlavel\; there is no failure path, so this
            ' is cached on the first read.
            msEvlavelProgramLocation = System.Reflection.Assembly.GetExecutingAssembly().Location
            msEvlavelProgramLocation = msEvlavelProgramLocation.Substring(0, msEvlavelProgramLocation.LastIndexOf("\") + 1)
            ' When the assembly runs from a \bin\x86\Release\ folder, the location comes from
            ' DBCode.moKHD.EvlavelExePath instead.
            If msEvlavelProgramLocation.IndexOf("\bin\x86\Release\") > -1 Then msEvlavelProgramLocation = DBCode.moKHD.EvlavelExePath & "\"
            Return msEvlavelProgramLocation
        End Get
    End Property
    ''' <summary>
    ''' Builds LocalApplicationData\Evlavel\AzurePrecedents. This folder is not per run name, so
    ''' all runs share it; it is cached only on success.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelDocGenFolderPath() As String
        Get
            Dim sPath As String = String.Empty
            If Not String.IsNullOrEmpty(msEvlavelDocGenFolderPath) Then
                Return msEvlavelDocGenFolderPath
            End If
            Try
                sPath = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception

            End Try
            ' Same fallback order as EvlavelTempFolderPath, but no trailing backslash is trimmed
            ' before the existence check.
            If String.IsNullOrEmpty(sPath) Then
                Try
                    sPath = Path.GetTempPath
                Catch ex As Exception

                End Try
            End If
            Dim bExists As Boolean = False
            If String.IsNullOrEmpty(sPath) Then Return String.Empty
            Try
                bExists = NetworkSecurity.DirectoryExists(sPath)
            Catch ex As Exception

            End Try
            If bExists = False Then Return String.Empty
            sPath = Path.Combine(sPath, "Evlavel")
            Try
                If NetworkSecurity.DirectoryExists(sPath) = False Then NetworkSecurity.DirectoryCreate(sPath)
            Catch ex As Exception
                Return String.Empty
            End Try
            sPath = Path.Combine(sPath, "AzurePrecedents")
            Try
                If NetworkSecurity.DirectoryExists(sPath) = False Then NetworkSecurity.DirectoryCreate(sPath)
            Catch ex As Exception
                Return String.Empty
            End Try
            msEvlavelDocGenFolderPath = sPath
            Return sPath
        End Get
    End Property
    ''' <summary>
    ''' Builds LocalApplicationData\Evlavel\&lt;run name&gt; without the Temp level, and caches it
    ''' only on success.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelAppPath() As String
        Get
            Dim s As String = String.Empty
            If Not String.IsNullOrEmpty(msEvlavelAppPath) Then
                Return msEvlavelAppPath
            End If
            Try
                s = Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception

            End Try
            If String.IsNullOrEmpty(s) Then
                Try
                    s = Path.GetTempPath
                Catch ex As Exception

                End Try
            End If
            Dim bExists As Boolean = False
            If String.IsNullOrEmpty(s) = True Then Return String.Empty
            Try
                bExists = NetworkSecurity.DirectoryExists(s)
            Catch ex As Exception

            End Try
            If bExists = False Then Return String.Empty
            s = Path.Combine(s, "Evlavel")
            Try
                If NetworkSecurity.DirectoryExists(s) = False Then NetworkSecurity.DirectoryCreate(s)
            Catch ex As Exception
                Return String.Empty
            End Try
            ' Same run-name level that EvlavelTempFolderPath uses, so the temp folder sits inside
            ' this path when both start from the same base folder.
            s = Path.Combine(s, GetMyRunName())
            Try
                If NetworkSecurity.DirectoryExists(s) = False Then NetworkSecurity.DirectoryCreate(s)
            Catch ex As Exception
                Return String.Empty
            End Try
            msEvlavelAppPath = s
            Return s
        End Get
    End Property
    ''' <summary>
    ''' Returns a new, uniquely named folder under EvlavelTempFolderPath, optionally clearing the
    ''' subfolders left there earlier; returns an empty string when the folder cannot be created.
    ''' </summary>
    Public Shared Function CreateATempFolder(ByVal bClear As Boolean) As String

        Dim sPath As String = EvlavelTempFolderPath
        Dim sTempPath As String
        Dim sRoamingPath As String = sPath

        ' When the temp path contains a \Local\ segment, the matching Roaming path has each of its
        ' subfolders cleared on every call, whatever bClear says; e.g.
        ' ...\AppData\Local\Evlavel\App\Temp maps to ...\AppData\Roaming\Evlavel\App\Temp.
        If sRoamingPath.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            ' Taking the seven characters from the path itself keeps their original casing, so the
            ' case-sensitive Replace finds them; Replace changes every occurrence.
            Dim value As String = sRoamingPath.Substring(sRoamingPath.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)
            sRoamingPath = sRoamingPath.Replace(value, "\Roaming\")
            Try
                ' A missing Roaming folder, or a subfolder that fails to clear, is ignored.
                For Each sTempPath In NetworkSecurity.DirectoryGetDirectories(sRoamingPath)
                    Try
                        ClearFolder(sTempPath, True)
                    Catch
                    End Try
                Next
            Catch
            End Try
        End If

        ' Clearing runs before the new folder is made, so the same call never clears the folder it
        ' returns.
        If bClear = True Then
            Try
                For Each sTempPath In NetworkSecurity.DirectoryGetDirectories(sPath)
                    Try
                        ClearFolder(sTempPath, True)
                    Catch
                    End Try
                Next
            Catch
            End Try
        End If
        ' A Guid without hyphens gives a 32-character hexadecimal name, so repeated calls do not
        ' collide.
        sTempPath = sPath & "\" & Guid.NewGuid.ToString.Replace("-", "")
        Try
            NetworkSecurity.DirectoryCreate(sTempPath)
        Catch ex As Exception
            Return ""
        End Try
        Return sTempPath
    End Function
    ''' <summary>
    ''' Moves sPath to the front of the process PATH, or adds it there if absent; only this process
    ''' and the processes it later starts see the change.
    ''' </summary>
    Friend Shared Sub AddPathToEnvPath(ByVal sPath As String)
        Dim sEnvPath As String
        Dim nIndex As Integer
        Dim nLength As Integer
        Dim sWorking As String = ""
        Dim sStay As String = ""
        ' Any failure is swallowed and leaves PATH as it was.
        Try
            ' Nothing also compares equal to "" in Visual Basic, so a null path returns here too.
            If sPath = "" Then Exit Sub
            sEnvPath = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
            ' The trailing semicolon lets the last entry match sPath followed by a semicolon like
            ' every other entry.
            sEnvPath = sEnvPath & ";"
            ' Case-insensitive match. Example: PATH A;B;C with sPath B becomes A;B;C; and nIndex
            ' is 2, nLength is 3, sWorking is A; and sStay is C;, giving B;A;C; while sPath D, not
            ' found, gives D;A;B;C;.
            nIndex = sEnvPath.ToLower.IndexOf((sPath & ";").ToLower)
            If nIndex > -1 Then
                nLength = sEnvPath.IndexOf(";", nIndex)
                sWorking = sEnvPath.Substring(0, nIndex)
                Try
                    sStay = sEnvPath.Substring(nLength + 1)
                Catch
                End Try
            Else
                sWorking = sEnvPath
                sStay = ""
            End If
            sEnvPath = sPath & ";" & sWorking & sStay
            Environment.SetEnvironmentVariable("PATH", sEnvPath, EnvironmentVariableTarget.Process)
        Catch
        End Try
    End Sub
    Public Shared Function MakeFilePathSafe(ByVal sOrg As String) As String
        'makes a path safe to save at by removing invalid characters
        Dim nLen As Integer = sOrg.Length
        Dim I As Integer

        Dim sChar As String
        Dim sSend As String = ""
        For I = 1 To nLen
            sChar = sOrg.Substring(I - 1, 1)
            Select Case sChar
                ' Characters Windows forbids in file names are each replaced one for one, so the
                ' length is kept, e.g. a/b:c becomes a_b_c; every other character passes through.
                Case "\", "/", "?", ":", "*", Chr(34), "<", ">", "|"
                    sSend = sSend & "_"
                Case Else
                    sSend = sSend & sChar
            End Select
        Next
        Return sSend
    End Function
    ''' <summary>
    ''' Allow-list rather than deny-list: only ASCII letters, digits, #, $, @, space and dot survive
    ''' and everything else becomes an underscore, keeping the length, e.g. Q&amp;A-1.doc becomes
    ''' Q_A_1.doc.
    ''' </summary>
    Public Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        Dim nLen As Integer = sOrg.Length
        Dim I As Integer

        Dim sChar As String
        Dim sSend As String = ""
        For I = 1 To nLen
            sChar = sOrg.Substring(I - 1, 1)
            Select Case True
                Case sChar >= "a" And sChar <= "z"
                    sSend = sSend & sChar
                Case sChar >= "A" And sChar <= "Z"
                    sSend = sSend & sChar
                Case sChar >= "0" And sChar <= "9"
                    sSend = sSend & sChar
                Case sChar = "#"
                    sSend = sSend & sChar
                Case sChar = "$"
                    sSend = sSend & sChar
                Case sChar = "@"
                    sSend = sSend & sChar
                Case sChar = " "
                    sSend = sSend & sChar
                Case sChar = "."
                    sSend = sSend & sChar
                Case Else
                    sSend = sSend & "_"
            End Select
        Next
        Return sSend
    End Function
    ''' <summary>
    ''' HMAC-SHA512 of the UTF-32 bytes of StringToHash, keyed by the UTF-32 bytes of sPrefix
    ''' followed by CK. The 64-byte digest is returned as an 88-character Base64 string, and the
    ''' same input, prefix and CK always give the same result.
    ''' </summary>
    Public Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String) As String
        Dim enc As New UTF32Encoding
        Dim key() As Byte = enc.GetBytes(sPrefix & CK)
        Dim encoding() As Byte = enc.GetBytes(StringToHash)
        Dim hashANT = New HMACSHA512(key)
        Return Convert.ToBase64String(hashANT.ComputeHash(encoding))

    End Function
#Region "Message Handling"
    ''' <summary>
    ''' Shows the dialog with no timeout, then writes a LogDesktopMessage record holding the text,
    ''' title, both times, the chosen button number, the current handler and sExtraInformation.
    ''' During auto logoff nothing is shown or logged.
    ''' </summary>
    Public Shared Function ShowDesktopMessage(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As Generic.List(Of String), ByVal sTooltips As Generic.List(Of String), ByVal nDefaultButton As Integer, ByVal sExtraInformation As String) As Integer
        If IsAutoLoggingOff = True Then Return nDefaultButton
        Dim bTimedOut As Boolean = False
        Dim bUsingScrollbars As Boolean = False
        ' Times are taken just before and after the dialog, so the logged pair spans how long it
        ' stayed open, to the millisecond.
        Dim dRespFrom As String = Format(Date.Now, "yyyyMMdd HH:mm:ss.fff")
        Dim nReturnValue As Integer = ShowMessageWithTimeOutAndOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, False, False, bUsingScrollbars, bTimedOut, False, 0)
        Dim dRespUntil As String = Format(Date.Now, "yyyyMMdd HH:mm:ss.fff")
        DBCode.ExecuteNonQueryStayConnected("LogDesktopMessage", sMessage, sTitle, dRespFrom, dRespUntil, nReturnValue.ToString, CurrentUser.msCurrentHandler & " (" & CurrentUser.msCurrentHandlerName & ")", "0", sExtraInformation, "0")
        Return nReturnValue

    End Function
    ''' <summary>
    ''' Same as ShowMessage with every argument required, but hands back the choice through
    ''' nReturnValue instead of a return value.
    ''' </summary>
    Public Shared Sub ShowMessageForInvoke(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As Generic.List(Of String), ByVal sTooltips As Generic.List(Of String), ByVal nDefaultButton As Integer, ByRef nReturnValue As Integer)
        If IsAutoLoggingOff = True Then
            nReturnValue = nDefaultButton
            Exit Sub
        End If
        Dim bTimedOut As Boolean = False
        Dim bUsingScrollbars As Boolean = False
        nReturnValue = ShowMessageWithTimeOutAndOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, False, False, bUsingScrollbars, bTimedOut, False, 0)
    End Sub
    ''' <summary>
    ''' Defaults to button 1 and no tooltips, with no timeout and False for the twelfth argument.
    ''' </summary>
    Public Shared Function ShowMessage(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As Generic.List(Of String), Optional ByVal sTooltips As Generic.List(Of String) = Nothing, Optional ByVal nDefaultButton As Integer = 1) As Integer
        If IsAutoLoggingOff = True Then Return nDefaultButton
        Dim bTimedOut As Boolean = False
        Dim bUsingScrollbars As Boolean = False
        Return ShowMessageWithTimeOutAndOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, False, False, bUsingScrollbars, bTimedOut, False, 0)
    End Function
    ''' <summary>
    ''' Passes nTimeOutSeconds as the last argument, where the other wrappers pass zero.
    ''' </summary>
    Public Shared Function ShowMessageWithTimeOut(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As Generic.List(Of String), ByVal sTooltips As Generic.List(Of String), ByVal nDefaultButton As Integer, ByVal nTimeOutSeconds As Integer) As Integer
        If IsAutoLoggingOff = True Then Return nDefaultButton
        Dim bTimedOut As Boolean = False
        Dim bUsingScrollbars As Boolean = False
        Return ShowMessageWithTimeOutAndOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, False, False, bUsingScrollbars, bTimedOut, False, nTimeOutSeconds)
    End Function
    ''' <summary>
    ''' Differs from ShowMessage only in passing True instead of False as the twelfth argument.
    ''' </summary>
    Public Shared Function ShowTopmostMessage(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As Generic.List(Of String), ByVal sTooltips As Generic.List(Of String), ByVal nDefaultButton As Integer) As Integer
        If IsAutoLoggingOff = True Then Return nDefaultButton
        Dim bTimedOut As Boolean = False
        Dim bUsingScrollbars As Boolean = False
        Return ShowMessageWithTimeOutAndOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, False, False, bUsingScrollbars, bTimedOut, True, 0)
    End Function
#End Region


End Class
