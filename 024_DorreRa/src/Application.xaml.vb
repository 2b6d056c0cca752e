Imports System.IO
Imports System.Windows.Threading
Imports System.Xml
Imports DevExpress.Xpf.Core

''' <summary>
''' The program. Its start, in order: the handler for errors nothing catches, the splash screen,
''' the database (its connection errors, then the end, where it cannot be opened), the database
''' version and its update scripts, the licence, the cloud handler, the shared settings, then the
''' main window with the logon page. The windows hand the errors they catch to LogHandledError.
''' </summary>
Class Application

    ''' <summary>True while an unhandled error is being reported; refreshes wait for it.</summary>
    Public Shared IsDoingError As Boolean = False

    ''' <summary>The licence warning shows this many days before the licence expires.</summary>
    Private Const LicenceWarningDays As Integer = 30

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        AddHandler DispatcherUnhandledException, AddressOf Application_DispatcherUnhandledException
        AddHandler KHCommonControls.Globals.LogHandledError, AddressOf LogHandledError

        DXSplashScreen.Show(Of KHSplashScreenWindow)()

        If Not DBCode.OpenDBConnection() Then
            DXSplashScreen.Close()
            ShowConnectionErrors("0001 - Cannot connect to the database" & vbCrLf & DBCode.moKHD.KHError)
            Shutdown()
            Exit Sub
        End If

        Dim sErrors As String = String.Empty
        If Not CheckDatabaseVersion(sErrors) Then
            DXSplashScreen.Close()
            ShowConnectionErrors(sErrors)
            Shutdown()
            Exit Sub
        End If

        If Not CheckLicence() Then
            DXSplashScreen.Close()
            Shutdown()
            Exit Sub
        End If

        If KHData.GetDataValue(String.Empty, KHData.ConnectionInfo.DBType) = "AzureSQL" Then
            Dim sAzureHandler As String = String.Empty
            Globals.SetAzureHandler(CloudEmailAddress(), sAzureHandler)
        End If

        SetSharedSettings()
        Globals.SetDefaultLauncherDatabase()

        Globals.oMainWindow = New DatabaseWindow
        MainWindow = Globals.oMainWindow
        ShutdownMode = ShutdownMode.OnMainWindowClose
        DXSplashScreen.Close()
        Globals.oMainWindow.Show()
    End Sub

#Region "Start-up steps"

    ''' <summary>
    ''' Shows why the program cannot start (error codes such as "0001 - ..." one to a paragraph),
    ''' with the settings that the connection was made from.
    ''' </summary>
    Private Shared Sub ShowConnectionErrors(ByVal sErrors As String)
        Dim sSAM As String = Path.Combine(DBCode.moKHD.EvlavelExePath, "sam.ini")
        Dim oWindow As New ConnectionErrorsWindow With {
            .ErrTitle = ResCode.GetResourceString("ErrorHeader"),
            .ErrDetail = DBCode.moKHD.KHError,
            .ErrorList = sErrors,
            .ConsoleINI = DBCode.moKHD.EvlavelConsole,
            .ConsoleINIExists = File.Exists(DBCode.moKHD.EvlavelConsole),
            .SAMINI = sSAM,
            .SAMINIExists = File.Exists(sSAM),
            .EvlavelServer = DBCode.moKHD.EvlavelServer,
            .EvlavelDatabase = DBCode.moKHD.EvlavelDatabase,
            .EvlavelProvider = New Data.Common.DbConnectionStringBuilder With {.ConnectionString = KHData.GetDataValue(String.Empty, KHData.ConnectionInfo.ConnectionString)}("Provider").ToString,
            .ActiveLogon = DBCode.moKHD.CurrentLogon}
        oWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Compares the database's version (statement GetDatabaseVersion) with this program's. An older
    ''' database runs the release's update scripts (UpdateScripts.xml beside the program), a database
    ''' of this release without its hotfix runs the hotfix scripts, and one older than the scripts can
    ''' update (canupgradefrom) cannot be used. False, with the reasons in sErrors, stops the start.
    ''' </summary>
    Private Shared Function CheckDatabaseVersion(ByRef sErrors As String) As Boolean
        Dim sFolder As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
        If Not File.Exists(Path.Combine(sFolder, "UpdateScripts.xml")) Then Return True

        Dim oScripts As New XmlDocument
        oScripts.Load(Path.Combine(sFolder, "UpdateScripts.xml"))
        Dim oUpdatePath As XmlElement = oScripts.DocumentElement
        Globals.CanUpgradeFromVersion = oUpdatePath.GetAttribute("canupgradefrom")
        Globals.HotfixVersion = oUpdatePath.GetAttribute("hotfix")

        Dim oDatabase As Version = Nothing
        If Not Version.TryParse(CStr(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetDatabaseVersion"), True)), oDatabase) Then
            sErrors = "0002 - Database Version is out of date"
            Return False
        End If
        Dim oProgram As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim oCanUpgradeFrom As New Version(Globals.CanUpgradeFromMajor, Globals.CanUpgradeFromMinor, Globals.CanUpgradeFromBuild, Globals.CanUpgradeFromRevision)
        Dim oHotfix As New Version(Globals.HotfixMajor, Globals.HotfixMinor, Globals.HotfixBuild, Globals.HotfixRevision)

        Dim bHotfixOnly As Boolean
        If oDatabase < oCanUpgradeFrom Then
            sErrors = "0002 - Database Version is out of date"
            Return False
        ElseIf oDatabase < oProgram Then
            bHotfixOnly = False
        ElseIf oDatabase < oHotfix Then
            bHotfixOnly = True
        Else
            Return True
        End If

        DXSplashScreen.Close()
        Dim oDialog As New UpdateScriptsDialog(oUpdatePath, Reflection.Assembly.GetExecutingAssembly.Location, sErrors, bHotfixOnly)
        oDialog.ShowDialog()
        sErrors = oDialog.Errors
        Return Not oDialog.Failure
    End Function

    ''' <summary>
    ''' The licence stored in the database (statement FetchLicenseInformation). None: the
    ''' activation window in NewLicense mode (activate, or evaluate while the trial lasts). An
    ''' expired or unreadable one: LicExpired mode. One that expires within LicenceWarningDays: the
    ''' expiry warning. The start goes on only when the window is left with OK (activated,
    ''' evaluating or warned).
    ''' </summary>
    Private Shared Function CheckLicence() As Boolean
        Dim sActivationKey As String = String.Empty
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("FetchLicenseInformation")
        If DBCode.HasDataSetTables(oDS) AndAlso DBCode.HasTableRows(oDS.Tables(0)) Then sActivationKey = oDS.Tables(0).Rows(0)("LicenseKey").ToString

        DXSplashScreen.Close()
        If String.IsNullOrEmpty(sActivationKey) Then
            Return New Activation("NewLicense").ShowDialog() = True
        End If

        Dim oExpired As New Activation("LicExpired")
        Dim nDaysLeft As Integer = -1
        Try
            Dim dExpiry As Date = Date.ParseExact(Encryption.Decrypt(sActivationKey).Split("*"c)(4).Split(":"c)(1), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            nDaysLeft = dExpiry.Subtract(oExpired.GetServerDate()).Days
        Catch ex As Exception
            LogHandledError(ex)
        End Try
        If nDaysLeft < 0 Then Return oExpired.ShowDialog() = True
        oExpired.Close()
        If nDaysLeft <= LicenceWarningDays Then Return New Activation("LicenseWarning", nDaysLeft).ShowDialog() = True
        Return True
    End Function

    ''' <summary>The cloud user's e-mail address: the Windows user's, from the directory.</summary>
    Private Shared Function CloudEmailAddress() As String
        Try
            Return DirectoryServices.AccountManagement.UserPrincipal.Current.EmailAddress
        Catch ex As Exception
            LogHandledError(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The settings that the whole program reads from Globals: the accounts system (statement
    ''' IsSAM4) and its functions program, the local sam.ini that other folders are kept in step
    ''' with, and the licensed name and accounts defaults of the system configuration
    ''' (SYSCONFetchConfigurationSettings).
    ''' </summary>
    Private Shared Sub SetSharedSettings()
        Globals.IsSAM4 = (DBCode.ExecuteScalarStayConnected("IsSAM4") = 1)
        Globals.SAM4AccFunctionsLocation = KHCommonControls.SharedProc.GetConfigurationSetting("SAM4AccFunctionsLocation")
        Globals.LocalFrameworkSAM = DBCode.moKHD.EvlavelExePath

        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("SYSCONFetchConfigurationSettings")
        If DBCode.HasDataSetTables(oDS) AndAlso DBCode.HasTableRows(oDS.Tables(0)) Then
            Dim oRow As DataRow = oDS.Tables(0).Rows(0)
            DBOControlData.DefaultOutlayNominal = oRow("Outlay").ToString.Trim
            DBOControlData.DefaultMISCOUTLAY = oRow("MiscOutlay").ToString.Trim
            DBOControlData.DefaultMISCFENominal = oRow("MiscFe").ToString.Trim
            DBOControlData.DefaultVAT = oRow("DefaultVAT").ToString.Trim
            DBOControlData.ExcludeVAT = oRow("VatExclude").ToString.Trim
            DBOControlData.DefaultVATCODE = oRow("DefaultVATCode").ToString.Trim
            Globals.gLicensedName = oRow("LicenseName").ToString.Trim
        End If
    End Sub

#End Region

#Region "Errors"

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs)
        e.Handled = True
        ApplicationExceptionHandler(sender, e.Exception)
    End Sub

    ''' <summary>
    ''' An error that nothing caught: logged, then shown to the user. A second one while the first
    ''' is shown is only logged.
    ''' </summary>
    Public Shared Sub ApplicationExceptionHandler(ByVal sender As Object, ByVal ex As Exception)
        LogHandledError(ex)
        If IsDoingError Then Exit Sub
        IsDoingError = True
        Try
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Globals.oMainWindow, ex.Message, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, oButtons, Nothing, 1)
        Finally
            IsDoingError = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes a caught error to the database's error log, under the program's name and version and
    ''' the current handler.
    ''' </summary>
    Public Shared Sub LogHandledError(ByVal ex As Exception)
        If ex Is Nothing Then Exit Sub
        ' Each thread has its own connection (DBCode); a thread without one opens it here.
        If DBCode.moKHD Is Nothing Then DBCode.OpenDBConnection()
        Dim oName As Reflection.AssemblyName = Reflection.Assembly.GetExecutingAssembly.GetName
        DBCode.moKHD.LogError(ex, String.Empty, oName.Name, oName.Version.ToString)
    End Sub

    ''' <summary>
    ''' As LogHandledError, with where it happened (sWhere) and what was being done (sWhat).
    ''' </summary>
    Public Shared Sub LogDebugError(ByVal ex As Exception, ByVal sWhere As String, ByVal sWhat As String)
        If ex Is Nothing Then Exit Sub
        ' Each thread has its own connection (DBCode); a thread without one opens it here.
        If DBCode.moKHD Is Nothing Then DBCode.OpenDBConnection()
        Dim oName As Reflection.AssemblyName = Reflection.Assembly.GetExecutingAssembly.GetName
        DBCode.moKHD.LogError(ex, (sWhere & ": " & sWhat).Trim, oName.Name, oName.Version.ToString)
    End Sub

#End Region

End Class
