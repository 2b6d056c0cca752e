' Exposes program-wide settings as shared properties, each cached in a shared backing field so
' that its store is read only while the field still holds its not-yet-loaded value. Settings come
' from three places: the configuration store through KHCommonControls.SharedProc, per-user rows
' read and written through the GetUserSettings and SetUserSettings statements keyed by
' CurrentUser.msCurrentHandler, and the application registry key for the device ID. The integer
' caches behind Boolean properties use 0 for not yet loaded, 1 for on and 2 for off. The
' auto-logoff properties depend on each other: the global switch forces the user switch on, and
' while it is on the effective time is the smaller of the user and global times. Setting either
' time also turns its switch on or off, and that setter then calls
' oMainWindow.CheckActivityMonitor.
Partial Public Class Globals
    ' The Azure blob storage and PDF previewer settings and the diagnostic-log switch moved down to
    ' KHCommonControls' Globals, which the parts below the program share; the program's callers
    ' still name them on Globals.
    Inherits KHCommonControls.Globals

#Region " Properties "

    ''' <summary>
    ''' Three-way cache: 0 means not yet read, 1 is stored "Y", 2 is stored "U", 3 is anything else.
    ''' </summary>
    Shared mnUseDotNetSAM4Billing As Integer
    Public Shared Property UseDotNetSAM4Billing() As Integer
        Get
            ' Only an unread cache goes to the configuration store, so a value changed there by
            ' other means is not seen until this setter runs. For example "Y" gives 1, "U" gives
            ' 2, and an empty or unknown value such as "N" gives 3.
            If mnUseDotNetSAM4Billing = 0 Then
                Dim lsSetting As String = KHCommonControls.SharedProc.GetConfigurationSetting("UseDotNetSAM4Billing")
                If lsSetting = "Y" Then
                    mnUseDotNetSAM4Billing = 1

                ElseIf lsSetting = "U" Then
                    mnUseDotNetSAM4Billing = 2
                Else
                    mnUseDotNetSAM4Billing = 3
                End If
            End If
            Return mnUseDotNetSAM4Billing
        End Get
        Set(ByVal value As Integer)
            ' Any value other than 1 or 2 is stored as "N" and cached as 3; for example, setting 0
            ' or 5 makes the getter return 3 afterwards.
            If value = 1 Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseDotNetSAM4Billing", "Y")
                mnUseDotNetSAM4Billing = 1
            Else
                If value = 2 Then
                    KHCommonControls.SharedProc.SetConfigurationSetting("UseDotNetSAM4Billing", "U")
                    mnUseDotNetSAM4Billing = 2
                Else
                    KHCommonControls.SharedProc.SetConfigurationSetting("UseDotNetSAM4Billing", "N")
                    mnUseDotNetSAM4Billing = 3
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-user cache behind a Boolean property: 0 not yet read, 1 true, 2 false.
    ''' </summary>
    Shared mnUseDotNetSAM4BillingUserPreference As Integer
    Public Shared Property UseDotNetSAM4BillingUserPreference() As Boolean
        Get
            ' The cache is set to false before the query runs. If the query throws, the exception
            ' propagates, but later reads return False without querying again.
            If mnUseDotNetSAM4BillingUserPreference = 0 Then
                ' Defaulting to false (original SAM4 code)
                mnUseDotNetSAM4BillingUserPreference = 2

                Dim oParams(1) As OleDb.OleDbParameter
                oParams(0) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                oParams(1) = New OleDb.OleDbParameter("@key", "UseDotNetSAM4BillingUserPreference")

                ' GetUserSettings is given the current handler and the setting key; only the first
                ' column of the first row is used.
                Dim loDT As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParams)

                ' With no stored row the cached false stands. Any stored text other than exactly
                ' "True" also counts as false.
                If loDT.Rows.Count > 0 Then
                    If loDT.Rows(0).Item(0) = "True" Then
                        mnUseDotNetSAM4BillingUserPreference = 1
                    Else
                        mnUseDotNetSAM4BillingUserPreference = 2
                    End If
                End If

            End If
            If mnUseDotNetSAM4BillingUserPreference = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Writes the user's row first and then updates the cache, so a failed write leaves the
            ' previous cached value in place.
            If Value = True Then
                Call DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "UseDotNetSAM4BillingUserPreference", "True")
                mnUseDotNetSAM4BillingUserPreference = 1
            Else
                Call DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "UseDotNetSAM4BillingUserPreference", "False")
                mnUseDotNetSAM4BillingUserPreference = 2
            End If
        End Set
    End Property


    ''' <summary>
    ''' This will hold the handler associated with the Azure authentication
    ''' </summary>
    ''' <remarks></remarks>
    Shared msAzureHandler As String

    ''' <summary>
    ''' The handler associated with the Azure authentication
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property AzureHandler() As String
        Get
            Return msAzureHandler
        End Get
        Set(ByVal Value As String)
            msAzureHandler = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached device ID; once set it is never reread from the registry during this run.
    ''' </summary>
    Shared msAzureDeviceID As String

    Public Shared Property AzureDeviceID() As String
        Get
            ' The registry holds the encrypted form so the same ID survives restarts; only the
            ' decrypted form is cached and returned.
            If msAzureDeviceID Is Nothing Then
                Dim loRegOld As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
                Dim lsRandomID As String = loRegOld.GetValue("RO", "")
                ' On first use there is no stored value, so a new GUID is encrypted and written
                ' back before being decrypted below.
                If String.IsNullOrEmpty(lsRandomID) Then
                    lsRandomID = Encryption.Encrypt(Guid.NewGuid.ToString)
                    loRegOld.SetValue("RO", lsRandomID)
                End If

                lsRandomID = Encryption.Decrypt(lsRandomID)

                msAzureDeviceID = lsRandomID

            End If
            Return msAzureDeviceID
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

#Region "User Changeable Settings"
    ''' <summary>
    ''' Folder name cache; Nothing means not yet read.
    ''' </summary>
    Shared msAzureBlobStorageClientFolder As String
    Public Shared Property AzureBlobStorageClientFolder() As String
        Get
            If msAzureBlobStorageClientFolder Is Nothing Then
                Dim lsFoldername As String = String.Empty
                ' Both a throwing configuration read and an empty result fall back to
                ' "clientdocuments", so the getter never returns an empty name from configuration.
                Try
                    lsFoldername = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientFolder")
                Catch
                    lsFoldername = "clientdocuments"
                End Try
                If String.IsNullOrEmpty(lsFoldername) Then
                    lsFoldername = "clientdocuments"
                End If
                msAzureBlobStorageClientFolder = lsFoldername
            End If
            Return msAzureBlobStorageClientFolder
        End Get
        Set(ByVal Value As String)
            ' The value is stored and cached as given, with no default applied. Setting Nothing
            ' makes the next read go back to configuration; setting an empty string is returned as
            ' empty until the next restart.
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageClientFolder", Value)
            msAzureBlobStorageClientFolder = Value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern as the client folder, with "clientdocumentversions" as the fallback for a
    ''' failed or empty read.
    ''' </summary>
    Shared msAzureBlobStorageClientVersionsFolder As String
    Public Shared Property AzureBlobStorageClientVersionsFolder() As String
        Get
            If msAzureBlobStorageClientVersionsFolder Is Nothing Then
                Dim lsFoldername As String = String.Empty
                Try
                    lsFoldername = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientVersionsFolder")
                Catch
                    lsFoldername = "clientdocumentversions"
                End Try
                If String.IsNullOrEmpty(lsFoldername) Then
                    lsFoldername = "clientdocumentversions"
                End If
                msAzureBlobStorageClientVersionsFolder = lsFoldername
            End If
            Return msAzureBlobStorageClientVersionsFolder
        End Get
        Set(ByVal Value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageClientVersionsFolder", Value)
            msAzureBlobStorageClientVersionsFolder = Value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern, with "briefmirrors" as the fallback.
    ''' </summary>
    Shared msAzureBlobStorageBriefMirrors As String
    Public Shared Property AzureBlobStorageBriefMirrors() As String
        Get
            If msAzureBlobStorageBriefMirrors Is Nothing Then
                Dim lsFoldername As String = String.Empty
                Try
                    lsFoldername = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageBriefMirrors")
                Catch
                    lsFoldername = "briefmirrors"
                End Try
                If String.IsNullOrEmpty(lsFoldername) Then
                    lsFoldername = "briefmirrors"
                End If
                msAzureBlobStorageBriefMirrors = lsFoldername
            End If
            Return msAzureBlobStorageBriefMirrors
        End Get
        Set(ByVal Value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageBriefMirrors", Value)
            msAzureBlobStorageBriefMirrors = Value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy pattern, with "briefs" as the fallback.
    ''' </summary>
    Shared msAzureBlobStorageBriefs As String
    Public Shared Property AzureBlobStorageBriefs() As String
        Get
            If msAzureBlobStorageBriefs Is Nothing Then
                Dim lsFoldername As String = String.Empty
                Try
                    lsFoldername = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageBriefs")
                Catch
                    lsFoldername = "briefs"
                End Try
                If String.IsNullOrEmpty(lsFoldername) Then
                    lsFoldername = "briefs"
                End If
                msAzureBlobStorageBriefs = lsFoldername
            End If
            Return msAzureBlobStorageBriefs
        End Get
        Set(ByVal Value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageBriefs", Value)
            msAzureBlobStorageBriefs = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Per-user cache: 0 not yet read, 1 true, 2 false.
    ''' </summary>
    Shared mnDisableAttachmentPasting As Integer
    Public Shared Property DisableAttachmentPasting() As Boolean
        Get
            ' Loaded the same way as the billing preference, through GetUserSettings with the
            ' "DisableAttachmentPasting" key, with no guard around the query.
            If mnDisableAttachmentPasting = 0 Then
                ' Defaulting to false
                mnDisableAttachmentPasting = 2

                Dim oParams(1) As OleDb.OleDbParameter
                oParams(0) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                oParams(1) = New OleDb.OleDbParameter("@key", "DisableAttachmentPasting")

                Dim loDT As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParams)

                If loDT.Rows.Count > 0 Then
                    If loDT.Rows(0).Item(0) = "True" Then
                        mnDisableAttachmentPasting = 1
                    Else
                        mnDisableAttachmentPasting = 2
                    End If
                End If

            End If
            If mnDisableAttachmentPasting = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Only the cache and the user's row change here; nothing else is notified.
            If Value = True Then
                Call DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "DisableAttachmentPasting", "True")
                mnDisableAttachmentPasting = 1
            Else
                Call DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "DisableAttachmentPasting", "False")
                mnDisableAttachmentPasting = 2
            End If
        End Set
    End Property

    Shared mnAutoLogoff As Integer
    ' 1 - on
    ' 2 - off
    ' other - haven't checked them.
    Public Shared Property AutoLogoff() As Boolean
        Get
            ' The global switch wins before the user setting is consulted, so with global
            ' auto-logoff on this returns True even for a user who stored "False".
            If GlobalAutoLogoff Then
                Return True
            End If
            ' Unlike the attachment and billing preferences, the query is skipped when
            ' DBCode.moKHD is Nothing and its exceptions are swallowed. In either case the cached
            ' false stays, and the database is not retried until a setter runs.
            If mnAutoLogoff = 0 Then
                ' Defaulting to false
                mnAutoLogoff = 2
                Dim loDT As DataTable = Nothing
                Dim oParams(1) As OleDb.OleDbParameter
                oParams(0) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                oParams(1) = New OleDb.OleDbParameter("@key", "AutoLogoff")
                Try
                    If DBCode.moKHD IsNot Nothing Then
                        loDT = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParams)
                    End If
                Catch ex As Exception

                End Try

                If loDT IsNot Nothing Then
                    If loDT.Rows.Count > 0 Then
                        If loDT.Rows(0).Item(0) = "True" Then
                            mnAutoLogoff = 1
                        Else
                            mnAutoLogoff = 2
                        End If
                    End If
                End If
            End If
            If mnAutoLogoff = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Returns to the cache before calling CheckActivityMonitor, so the monitor sees the
            ' new value through this property.
            If Value = True Then
                Call DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "AutoLogoff", "True")
                mnAutoLogoff = 1
            Else
                Call DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "AutoLogoff", "False")
                mnAutoLogoff = 2
            End If
            ' Runs on both branches, after the cache is updated.
            oMainWindow.CheckActivityMonitor()
        End Set
    End Property

    ''' <summary>
    ''' The getter loads only while this field is negative. A cached 0 means no time is set, and the
    ''' default then applies.
    ''' </summary>
    Shared mnAutoLogoffTime As Integer
    Public Shared Property AutoLogoffTime() As Integer
        Get
            ' 120 is the default, but Global Auto Logoff Time may be less, in which case we should go with that shorter time.
            ' I am checking the global value every time because I worry it may change.
            If mnAutoLogoffTime < 0 Then ' Defaulting
                ' 120 is kept when the database is missing, the query fails, no row exists, or the
                ' stored text does not parse to a positive number.
                mnAutoLogoffTime = 120
                Dim loDT As DataTable = Nothing
                Dim oParams(1) As OleDb.OleDbParameter
                oParams(0) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                oParams(1) = New OleDb.OleDbParameter("@key", "AutoLogoffTime")
                Try
                    If DBCode.moKHD IsNot Nothing Then
                        loDT = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParams)
                    End If

                Catch ex As Exception

                End Try
                If loDT IsNot Nothing Then
                    If loDT.Rows.Count > 0 Then
                        Dim lnTime As Integer = 0
                        Try
                            ' TryParse leaves lnTime at 0 on failure; for example a stored "abc"
                            ' gives 0, so 120 stays.
                            Integer.TryParse(loDT.Rows(0).Item(0), lnTime)
                        Catch ex As Exception

                        End Try
                        If lnTime > 0 Then
                            mnAutoLogoffTime = lnTime
                        End If
                    End If
                End If
            End If
            ' Example: with a user time of 90 and global auto-logoff on at 60, this returns 60;
            ' with the global time at 150 it returns 90.
            If mnAutoLogoffTime > 0 Then
                If GlobalAutoLogoff Then
                    If GlobalAutoLogoffTime < mnAutoLogoffTime Then
                        Return GlobalAutoLogoffTime
                    End If
                End If
                Return mnAutoLogoffTime
            Else
                ' A cached 0 or negative value behaves like the 120 default, still capped by a
                ' shorter global time, for example 45.
                If GlobalAutoLogoff Then
                    If GlobalAutoLogoffTime < 120 Then
                        Return GlobalAutoLogoffTime
                    End If
                End If
                Return 120
            End If
        End Get
        Set(ByVal Value As Integer)
            ' A positive time also turns the user switch on. That assignment is skipped while the
            ' global switch is on, because AutoLogoff already reads True.
            If Value > 0 Then
                Call DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "AutoLogoffTime", Value.ToString)
                mnAutoLogoffTime = Value
                If Not AutoLogoff Then
                    AutoLogoff = True
                End If
            Else
                ' Zero or a negative value is stored as "0", and the user switch is turned off
                ' when it currently reads on. With global auto-logoff on, AutoLogoff still reads
                ' True, so its setter runs and writes "False".
                Call DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "AutoLogoffTime", "0")
                mnAutoLogoffTime = 0
                If AutoLogoff Then
                    AutoLogoff = False
                End If
            End If
        End Set
    End Property

    Shared mnGlobalAutoLogoff As Integer
    ' 1 - on
    ' 2 - off
    ' other - haven't checked them.
    Public Shared Property GlobalAutoLogoff() As Boolean
        Get
            ' Read from configuration rather than per user; a throwing read leaves the empty
            ' result, which counts as off.
            If mnGlobalAutoLogoff = 0 Then
                ' Defaulting to false
                mnGlobalAutoLogoff = 2
                Dim lsResult As String = String.Empty
                Try
                    lsResult = KHCommonControls.SharedProc.GetConfigurationSetting("GlobalAutoLogoff")
                Catch
                End Try
                ' Only an exact "Y" turns the switch on.
                If lsResult = "Y" Then
                    mnGlobalAutoLogoff = 1
                Else
                    mnGlobalAutoLogoff = 2
                End If
            End If
            If mnGlobalAutoLogoff = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Stores "Y" or "N", then lets the main window re-evaluate its activity monitor, as
            ' the user switch does.
            If Value = True Then
                KHCommonControls.SharedProc.SetConfigurationSetting("GlobalAutoLogoff", "Y")
                mnGlobalAutoLogoff = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("GlobalAutoLogoff", "N")
                mnGlobalAutoLogoff = 2
            End If
            oMainWindow.CheckActivityMonitor()
        End Set
    End Property

    ''' <summary>
    ''' The getter loads only while this field is exactly -1; any other value, 0 included, is
    ''' returned as cached.
    ''' </summary>
    Shared mnLastActionMonth As Integer
    ' this defaults to 6.
    Public Shared Property LastActionMonth() As Integer
        Get
            If mnLastActionMonth = -1 Then
                mnLastActionMonth = 6
                Dim lsResult As String = String.Empty
                Try
                    lsResult = KHCommonControls.SharedProc.GetConfigurationSetting("LastActionMonth")
                Catch
                End Try
                Dim lnResult As Integer = -1
                ' For example "12" gives 12, while "0", "-3" or "abc" leave 6.
                If Integer.TryParse(lsResult, lnResult) Then
                    If lnResult > 0 Then
                        mnLastActionMonth = lnResult
                    Else
                        mnLastActionMonth = 6
                    End If
                Else
                    mnLastActionMonth = 6
                End If
            End If
            Return mnLastActionMonth
        End Get
        Set(ByVal Value As Integer)
            ' A non-positive value is never stored; it is replaced by 6 both in configuration and
            ' in the cache.
            If Value > 0 Then
                KHCommonControls.SharedProc.SetConfigurationSetting("LastActionMonth", Value.ToString)
                mnLastActionMonth = Value
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("LastActionMonth", "6")
                mnLastActionMonth = 6
            End If
        End Set
    End Property

    Shared mnGlobalAutoLogoffTime As Integer
    ' negative means haven't checked it.
    ' this defaults to 120.
    Public Shared Property GlobalAutoLogoffTime() As Integer
        Get
            ' Loads once while negative. Any failed, empty, unparsable or non-positive
            ' configuration value keeps 120.
            If mnGlobalAutoLogoffTime < 0 Then
                mnGlobalAutoLogoffTime = 120
                Dim lsResult As String = String.Empty
                Try
                    lsResult = KHCommonControls.SharedProc.GetConfigurationSetting("GlobalAutoLogoffTime")
                Catch ex As Exception

                End Try
                If Not String.IsNullOrEmpty(lsResult) Then
                    Dim lnResult As Integer = 0
                    Try
                        Integer.TryParse(lsResult, lnResult)
                    Catch

                    End Try
                    If lnResult > 0 Then
                        mnGlobalAutoLogoffTime = lnResult
                    End If
                End If
            End If
            ' A cached 0, left by the setter, reads back as 120.
            If mnGlobalAutoLogoffTime > 0 Then
                Return mnGlobalAutoLogoffTime
            End If
            Return 120
        End Get
        Set(ByVal Value As Integer)
            ' Mirrors the user time setter: a positive time turns the global switch on, and zero
            ' or less stores "0" and turns it off. Each switch change calls CheckActivityMonitor
            ' through GlobalAutoLogoff.
            If Value > 0 Then
                KHCommonControls.SharedProc.SetConfigurationSetting("GlobalAutoLogoffTime", Value.ToString)
                mnGlobalAutoLogoffTime = Value
                If Not GlobalAutoLogoff Then
                    GlobalAutoLogoff = True
                End If
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("GlobalAutoLogoffTime", "0")
                mnGlobalAutoLogoffTime = 0
                If GlobalAutoLogoff Then
                    GlobalAutoLogoff = False
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Configuration-backed cache: 0 not yet read, 1 true, 2 false.
    ''' </summary>
    Shared mnOutlookCheckDAT As Integer
    Public Shared Property OutlookCheckDAT() As Boolean
        Get
            If mnOutlookCheckDAT = 0 Then
                Dim lsResult As String = KHCommonControls.SharedProc.GetConfigurationSetting("OutlookCheckDAT")
                ' Only the exact text "True" counts as on; this getter has no try block, so a
                ' failing configuration read propagates.
                If lsResult = "True" Then
                    mnOutlookCheckDAT = 1
                Else
                    mnOutlookCheckDAT = 2
                End If
            End If
            If mnOutlookCheckDAT = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                KHCommonControls.SharedProc.SetConfigurationSetting("OutlookCheckDAT", "True")
                mnOutlookCheckDAT = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("OutlookCheckDAT", "False")
                mnOutlookCheckDAT = 2
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cached domain text; Nothing means not yet read.
    ''' </summary>
    Shared msFirmDomainAddress As String
    Public Shared Property FirmDomainAddress() As String
        Get
            If msFirmDomainAddress Is Nothing Then
                Dim lsResult As String = KHCommonControls.SharedProc.GetConfigurationSetting("FirmDomainAddress")
                ' An empty or missing value is cached as String.Empty, so the configuration store
                ' is not read again during this run.
                If String.IsNullOrEmpty(lsResult) Then
                    msFirmDomainAddress = String.Empty
                Else
                    msFirmDomainAddress = lsResult
                End If

            End If
            Return msFirmDomainAddress
        End Get
        Set(ByVal Value As String)
            ' Stored and cached as given; setting Nothing makes the next read go back to
            ' configuration.
            KHCommonControls.SharedProc.SetConfigurationSetting("FirmDomainAddress", Value)
            msFirmDomainAddress = Value
        End Set
    End Property

#End Region


End Class
