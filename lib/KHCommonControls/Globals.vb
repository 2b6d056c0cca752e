Imports LanneVan

''' <summary>
''' What the library's callers share: the diagnostic-log switch, the errors that the library
''' catches, handed on to whoever listens, and the system settings for Azure blob storage and the
''' PDF previewer.
''' </summary>
Public Class Globals

    ''' <summary>While True, callers write their extra diagnostic lines.</summary>
    Public Shared DebugLogging As Boolean

    Public Shared Event LogHandledError(ByVal ex As Exception)

    Public Shared Sub RaiseLogHandledError(ByVal ex As Exception)
        RaiseEvent LogHandledError(ex)
    End Sub


    ' Moved down from DorreRa's Globals (Globals.UserSettings.vb), so that the parts below it (TelleVia) reach them.
    Shared mnUseAzureBlobStorage As Integer
    Public Shared Property UseAzureBlobStorage() As Boolean
        Get
            ' Only an exact "True" enables blob storage. A failed read counts as false.
            If mnUseAzureBlobStorage = 0 Then
                ' Defaulting to false
                mnUseAzureBlobStorage = 2
                Dim liReturn As String = String.Empty
                Try
                    liReturn = KHCommonControls.SharedProc.GetConfigurationSetting("UseAzureBlobStorage")
                Catch
                    liReturn = "False"
                End Try
                If liReturn = "True" Then
                    mnUseAzureBlobStorage = 1
                End If
            End If
            ' Reading this property also pushes the account name and key into AzureFunctions, even
            ' when blob storage is off. Code that reads it is what supplies those credentials, and
            ' any failure is ignored.
            Try
                KHAzureFunctions.AzureFunctions.AccountName = AzureBlobStorageAccountName
            Catch
            End Try

            Try
                KHAzureFunctions.AzureFunctions.AccountKey = AzureBlobStorageAccountKey
            Catch
            End Try
            If mnUseAzureBlobStorage = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseAzureBlobStorage", "True")
                mnUseAzureBlobStorage = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UseAzureBlobStorage", "False")
                mnUseAzureBlobStorage = 2
            End If
        End Set
    End Property

    Shared msAzureBlobStorageAccountName As String
    Public Shared Property AzureBlobStorageAccountName() As String
        Get
            If msAzureBlobStorageAccountName Is Nothing Then
                Dim lsValue As String = String.Empty
                Try
                    lsValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountName")
                    If Not String.IsNullOrEmpty(lsValue) Then
                        lsValue = Encryption.Decrypt(lsValue)
                    End If
                Catch
                    lsValue = String.Empty
                End Try
                ' A missing setting, a failed read or a failed decrypt all end as an empty name,
                ' which is then cached.
                If String.IsNullOrEmpty(lsValue) Then
                    lsValue = String.Empty
                End If
                msAzureBlobStorageAccountName = lsValue
            End If
            Return msAzureBlobStorageAccountName
        End Get
        Set(ByVal Value As String)
            ' The cache holds the plain name, while storage holds only the encrypted form. The
            ' cache is set before storage is written, so a failed write still leaves the new name
            ' in use for this session.
            msAzureBlobStorageAccountName = Value
            Value = Encryption.Encrypt(Value)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountName", Value)
        End Set
    End Property

    ' Breaking the key into chunks (like we do with connection strings) because long strings seem to be truncated
    Shared msAzureBlobStorageAccountKey As String
    ''' <summary>
    ''' The key is stored encrypted in 100-character chunks: "AzureBlobStorageAccountKeyCOUNT" holds
    ''' the chunk count, and "AzureBlobStorageAccountKey0", "AzureBlobStorageAccountKey1" and so on
    ''' hold the pieces in order.
    ''' </summary>
    Public Shared Property AzureBlobStorageAccountKey() As String
        Get
            If msAzureBlobStorageAccountKey Is Nothing Then
                Dim lsResult As String = String.Empty
                Dim lnCount As Integer = 0
                Try
                    Dim lsCount As String = String.Empty
                    lsCount = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKeyCOUNT")
                    If Not String.IsNullOrEmpty(lsCount) Then
                        lnCount = CInt(lsCount)
                    End If
                Catch
                    ' A COUNT that is not numeric makes CInt throw, and that lands here. The empty
                    ' result is cached, so the key is not read again.
                    msAzureBlobStorageAccountKey = String.Empty
                    Return String.Empty
                End Try
                If lnCount = 0 Then
                    msAzureBlobStorageAccountKey = String.Empty
                    Return String.Empty
                Else
                    Try
                        ' Every chunk up to COUNT must be present. One missing or unreadable chunk
                        ' makes the whole key empty, because a partial concatenation would not
                        ' decrypt.
                        For lnIndex As Integer = 0 To lnCount - 1
                            Dim lsPart As String = String.Empty
                            Try
                                lsPart = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKey" & lnIndex.ToString)
                            Catch
                                msAzureBlobStorageAccountKey = String.Empty
                                Return String.Empty
                            End Try
                            If String.IsNullOrEmpty(lsPart) Then
                                msAzureBlobStorageAccountKey = String.Empty
                                Return String.Empty
                            Else
                                lsResult = lsResult & lsPart
                            End If
                        Next
                        If Not String.IsNullOrEmpty(lsResult) Then
                            lsResult = Encryption.Decrypt(lsResult)
                        End If
                    Catch
                        lsResult = String.Empty
                    End Try
                    If String.IsNullOrEmpty(lsResult) Then
                        lsResult = String.Empty
                    End If
                    msAzureBlobStorageAccountKey = lsResult
                End If
            End If
            Return msAzureBlobStorageAccountKey
        End Get
        Set(ByVal Value As String)
            ' The plain key is cached before it is encrypted and written, so a failed write still
            ' leaves the new key in use for this session.
            msAzureBlobStorageAccountKey = Value
            Value = Encryption.Encrypt(Value)
            Dim loList As New List(Of String)()
            ' Each pass cuts off 100 characters until 100 or fewer remain. An encrypted value of
            ' 250 characters gives chunks of 100, 100 and 50, and COUNT is 3. A value of exactly
            ' 200 gives two chunks of 100.
            Do Until Len(Value) <= 100
                Dim lsPart As String = Value.Substring(0, 100)
                loList.Add(lsPart)
                Value = Value.Substring(100)
            Loop
            If Not String.IsNullOrEmpty(Value) Then
                loList.Add(Value)
            End If
            ' Readers trust COUNT to bound the loop, so chunks left over from an earlier, longer
            ' key are ignored rather than appended. An empty encrypted value gives a COUNT of 0,
            ' and the getter then returns an empty key.
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountKeyCOUNT", loList.Count.ToString)
            For ctr As Integer = 0 To loList.Count - 1
                KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountKey" & ctr.ToString, loList.Item(ctr))
            Next
        End Set
    End Property

    Shared msAzureBlobStorageTemplatesFolder As String
    Public Shared Property AzureBlobStorageTemplatesFolder() As String
        Get
            If msAzureBlobStorageTemplatesFolder Is Nothing Then
                Dim lsFoldername As String = String.Empty
                Try
                    lsFoldername = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageTemplatesFolder")
                Catch
                    lsFoldername = "templates"
                End Try
                ' The same fallback rule applies, with "templates" as the default.
                If String.IsNullOrEmpty(lsFoldername) Then
                    lsFoldername = "templates"
                End If
                msAzureBlobStorageTemplatesFolder = lsFoldername
            End If
            Return msAzureBlobStorageTemplatesFolder
        End Get
        Set(ByVal Value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageTemplatesFolder", Value)
            msAzureBlobStorageTemplatesFolder = Value
        End Set
    End Property

    Shared msPreferredAdobePreviewer As String
    Public Shared Property PreferredAdobePreviewer() As String
        Get
            If msPreferredAdobePreviewer Is Nothing Then
                msPreferredAdobePreviewer = String.Empty
                Dim lsAdobePreviewer As String = String.Empty
                Try
                    lsAdobePreviewer = KHCommonControls.SharedProc.GetConfigurationSetting("PreferredAdobePreviewer")
                Catch
                End Try
                ' Only three previewer names are accepted. "MoonPDF Viewer" is rewritten to
                ' "Evlavel Viewer" and saved back, so a read can change stored configuration. Any
                ' other value becomes an empty string.
                Select Case lsAdobePreviewer
                    Case "Adobe Viewer", "Evlavel Viewer", "GhostScript Viewer"
                        msPreferredAdobePreviewer = lsAdobePreviewer
                    Case "MoonPDF Viewer"
                        msPreferredAdobePreviewer = "Evlavel Viewer"
                        KHCommonControls.SharedProc.SetConfigurationSetting("PreferredAdobePreviewer", "Evlavel Viewer")
                    Case Else
                        msPreferredAdobePreviewer = String.Empty
                End Select
            End If
            Return msPreferredAdobePreviewer
        End Get
        Set(ByVal value As String)
            ' The normalized value, not the raw argument, is what gets persisted.
            Select Case value
                Case "Adobe Viewer", "Evlavel Viewer", "GhostScript Viewer"
                    msPreferredAdobePreviewer = value
                Case "MoonPDF Viewer"
                    msPreferredAdobePreviewer = "Evlavel Viewer"
                Case Else
                    msPreferredAdobePreviewer = String.Empty
            End Select
            KHCommonControls.SharedProc.SetConfigurationSetting("PreferredAdobePreviewer", msPreferredAdobePreviewer)
        End Set
    End Property

    ''' <summary>
    ''' Returns the registry previewer code. When the preferred previewer differs from the last one
    ''' recorded, its code is returned instead.
    ''' </summary>
    Public Shared Function GetAdobeViewer() As String
        Dim loReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        Dim lsLastPreferred As String = String.Empty
        Dim lsPreferredAdobePreviewer As String = PreferredAdobePreviewer
        Try
            lsLastPreferred = loReg.GetValue("LastPreferredAdobePreviewer", String.Empty)
        Catch
        End Try
        ' When the registry has no value, "Adobe" is assumed.
        Dim lsUseAdobeForPreview As String = loReg.GetValue("UseAdobeForPreview", "Adobe")
        ' Make sure that we only have to deal with three types of preferred adobe viewers.
        If Not String.IsNullOrEmpty(lsPreferredAdobePreviewer) Then
            If lsPreferredAdobePreviewer = "MoonPDF Viewer" Then
                lsPreferredAdobePreviewer = "Evlavel Viewer"
            End If
            ' The first time a preference is seen, or whenever it changes, the registry records
            ' it. The returned code then follows the preference instead of the stored registry
            ' value.
            If String.IsNullOrEmpty(lsLastPreferred) Then
                loReg.SetValue("LastPreferredAdobePreviewer", lsPreferredAdobePreviewer)
                If lsPreferredAdobePreviewer = "Evlavel Viewer" Then
                    lsUseAdobeForPreview = "Evlavel"
                ElseIf lsPreferredAdobePreviewer = "Adobe Viewer" Then
                    lsUseAdobeForPreview = "Adobe"
                ElseIf lsPreferredAdobePreviewer = "GhostScript Viewer" Then
                    lsUseAdobeForPreview = "GhostScript"
                ElseIf lsPreferredAdobePreviewer = "MoonPDF Viewer" Then
                    lsUseAdobeForPreview = "Evlavel"
                End If
            ElseIf lsLastPreferred <> lsPreferredAdobePreviewer Then
                loReg.SetValue("LastPreferredAdobePreviewer", lsPreferredAdobePreviewer)
                If lsPreferredAdobePreviewer = "Evlavel Viewer" Then
                    lsUseAdobeForPreview = "Evlavel"
                ElseIf lsPreferredAdobePreviewer = "Adobe Viewer" Then
                    lsUseAdobeForPreview = "Adobe"
                ElseIf lsPreferredAdobePreviewer = "GhostScript Viewer" Then
                    lsUseAdobeForPreview = "GhostScript"
                ElseIf lsPreferredAdobePreviewer = "MoonPDF Viewer" Then
                    lsUseAdobeForPreview = "Evlavel"
                End If
            End If
        End If

        ' Older registry values "True" and "False" are rewritten to "Adobe" and "Evlavel", so
        ' callers only see these codes.
        If lsUseAdobeForPreview = "False" Then
            loReg.SetValue("UseAdobeForPreview", "Evlavel")
            lsUseAdobeForPreview = "Evlavel"
        ElseIf lsUseAdobeForPreview = "True" Then
            loReg.SetValue("UseAdobeForPreview", "Adobe")
            lsUseAdobeForPreview = "Adobe"
        End If
        Return lsUseAdobeForPreview
    End Function

    ' Moved down from the program's Globals, so that the lookup control (MyLookupControl), which
    ' the parts share, reaches it; the program's callers still name it on Globals.
    Public Shared Function MakeFieldNameValid(ByVal sOriginal As String) As String
        ' Empty input gives "novalue". Other characters are dropped, not replaced, so "Client-Ref
        ' 1" becomes "ClientRef1" and input with no letters or digits gives "".
        If String.IsNullOrEmpty(sOriginal) Then sOriginal = "novalue"
        Dim sSend As String = ""
        For I As Integer = 0 To sOriginal.Length - 1
            Dim sChar As String = sOriginal.Substring(I, 1)
            Select Case True
                Case sChar >= "a" And sChar <= "z"
                    sSend = sSend & sChar
                Case sChar >= "A" And sChar <= "Z"
                    sSend = sSend & sChar
                Case sChar >= "0" And sChar <= "9"
                    sSend = sSend & sChar
            End Select
        Next
        Return sSend
    End Function

End Class
