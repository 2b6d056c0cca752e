' Gives the rest of the program shared, lazily loaded site settings. Each property fills a private
' shared field on its first read from a configuration setting, a revenue or system setting, an INI
' value or a SQL query, and serves the cached value afterwards. Setters update the cached field
' and write the value back to its store, so later reads skip the lookup. The eleven EFT bank
' fields are loaded together by FetchSheriffProperties whenever any one of them is still Nothing.
' The hotfix and upgrade-from version strings are split into integer parts on demand, and a few
' helpers strip the minimize, maximize or system-menu style bits from a WPF window.
Option Explicit On

Imports System.IO
Imports System.Drawing
Imports EvlavelData.KHData
Imports System.Windows.Interop
Imports TelleVia

Partial Public Class Globals
#Region "Globals Definitions"
    ' The stores behind the shared properties below: each is read from its setting on first use
    ' (Nothing or 0 until then).
    Private Shared mbEstFeeRequiredatMatterSetup As Boolean?
    ''' <summary>
    ''' Set to String.Empty before the query runs, so a failed or empty lookup is cached as empty
    ''' and not retried.
    ''' </summary>
    Private Shared msSiteGuid As String
    ''' <summary>
    ''' Cached already trimmed; an empty string here means no server was found, and it stops further
    ''' lookups until the setter runs.
    ''' </summary>
    Private Shared msSMTPServer As String
    ''' <summary>
    ''' Stays Nothing while the query returns nothing usable, so the getter keeps re-querying until
    ''' a row is found.
    ''' </summary>
    Private Shared moStrongRoomAdmin As HandlerListItem
    ''' <summary>
    ''' Its Defined flag marks whether UpdateKPIParameters has loaded all five columns; until then
    ''' each KPIParameters read queries again.
    ''' </summary>
    Private Shared sKPIParameters As structureKPIParameters
    Private Shared msPrintLedgerVisibility As String
    ''' <summary>
    ''' Three states: 0 means not yet read, 1 means enabled and 2 means disabled.
    ''' </summary>
    Private Shared mnClaimSystemEnabled As Integer
    ''' <summary>
    ''' Filled together with the payee fields below by FetchSheriffProperties, from one row.
    ''' </summary>
    Private Shared msSheriffEFTBankName, msSheriffEFTSortCode, msSheriffEFTAccountNumber, msSheriffEFTIBAN, msSheriffEFTBIC, msSheriffEFTOriginalIDNumber As String
    Private Shared msPayeeEFTBankName, msPayeeEFTSortCode, msPayeeEFTAccountNumber, msPayeeEFTIBAN, msPayeeEFTBIC As String
    ''' <summary>
    ''' Nothing until the first read; after that it holds either the configured path or the default
    ''' path beside the assembly.
    ''' </summary>
    Private Shared msEFTGeneratorLocation As String
    ''' <summary>
    ''' The version text plus its four parts, held as integer strings; a part is Nothing until
    ''' ProcessHotfix runs and becomes "0" or a parsed number afterwards.
    ''' </summary>
    Private Shared msHotfixVersion, msHotfixMajor, msHotfixMinor, msHotfixBuild, msHotfixRevision As String
    ''' <summary>
    ''' Same scheme as the hotfix fields, parsed by ProcessCanUpgradeFrom.
    ''' </summary>
    Private Shared msCanUpgradeFromVersion, msCanUpgradeFromMajor, msCanUpgradeFromMinor, msCanUpgradeFromBuild, msCanUpgradeFromRevision As String
#Region "Matters"

#Region "NAS"

#End Region 'NAS

#Region "Setup Data"

#End Region ' Setup Data

#End Region 'Matters

#Region "Time Recording"

#Region "Setup Data"

#End Region 'Setup Data

#End Region 'Time Recording

#Region "Voucher Data"

#Region "Voucher Types"

#End Region 'Voucher Types

#Region "Voucher Suffix"

#End Region 'Voucher Suffix

#Region "Voucher Details"

#End Region 'Voucher Details

#End Region 'Voucher Data

#End Region 'Globals Definitions

#Region "Matters"

    ''' <summary>
    ''' Reads the EstFeeRequiredatMatterSetup configuration setting once and caches it in the
    ''' nullable field. Only "1" or "true", compared after trimming and lowercasing, give True, so "
    ''' TRUE " counts as True while "yes" or an empty value give False.
    ''' </summary>
    Public Shared ReadOnly Property EstFeeRequiredatMatterSetup() As Boolean
        Get
            Dim sRequiredatMatterSetup As String

            If mbEstFeeRequiredatMatterSetup Is Nothing Then

                sRequiredatMatterSetup = KHCommonControls.SharedProc.GetConfigurationSetting("EstFeeRequiredatMatterSetup").Trim.ToLower
                If sRequiredatMatterSetup = Nothing Then
                    mbEstFeeRequiredatMatterSetup = False

                ElseIf String.IsNullOrEmpty(sRequiredatMatterSetup) Then
                    mbEstFeeRequiredatMatterSetup = False

                ElseIf sRequiredatMatterSetup = "1" Or sRequiredatMatterSetup = "true" Then
                    mbEstFeeRequiredatMatterSetup = True

                Else
                    mbEstFeeRequiredatMatterSetup = False
                End If

            End If

            ' The block above always sets the field, so the False fallback only unwraps the
            ' nullable.
            Return If(mbEstFeeRequiredatMatterSetup, False)

        End Get
    End Property

#End Region 'Matters

#Region "Strongroom"
    ''' <summary>
    ''' Looks up the site GUID from the first row of the GetSiteGuid query on the first read. A
    ''' query error, an empty result or a value that cannot be cast to String all leave an empty
    ''' string, which is then served without querying again.
    ''' </summary>
    Public Shared ReadOnly Property SiteGuid() As String
        Get
            'populated now if this is null!
            If msSiteGuid Is Nothing Then
                msSiteGuid = String.Empty
                Dim moTempDataSet As DataSet = Nothing
                Try
                    ' Exceptions from the query are swallowed, which leaves moTempDataSet Nothing
                    ' and the GUID empty.
                    moTempDataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetSiteGuid"), True)
                Catch ex As Exception
                    'do nothing
                End Try

                If moTempDataSet IsNot Nothing Then
                    If moTempDataSet.Tables IsNot Nothing AndAlso moTempDataSet.Tables.Count > 0 Then
                        ' Only the SiteGuid column of the first row is read; any further rows are
                        ' ignored.
                        If moTempDataSet.Tables(0).Rows IsNot Nothing AndAlso moTempDataSet.Tables(0).Rows.Count > 0 Then
                            Try
                                msSiteGuid = CType(moTempDataSet.Tables(0).Rows(0)("SiteGuid"), String)

                            Catch
                                'do nothing
                                msSiteGuid = String.Empty
                            End Try

                        End If
                    End If
                    ' The data set is disposed only on the path where one came back from the
                    ' query.
                    moTempDataSet.Dispose()
                End If
                moTempDataSet = Nothing
            End If
            Return msSiteGuid
        End Get
    End Property

    ''' <summary>
    ''' Resolves the SMTP server name from the EmailSettings configuration setting. If that is empty
    ''' it falls back to the Server key of the enotify EmailSettings section in the alternate INI
    ''' location, and a value found there is trimmed and copied into the configuration setting so
    ''' the first store has it on later reads.
    ''' </summary>
    Public Shared Property SMTPServer() As String
        Get
            If msSMTPServer Is Nothing Then
                ' A failing configuration read is ignored, so the INI fallback still gets its
                ' chance.
                Try
                    msSMTPServer = KHCommonControls.SharedProc.GetConfigurationSetting("EmailSettings")
                Catch
                End Try
                ' Only a missing or empty configuration value triggers the INI fallback.
                If String.IsNullOrEmpty(msSMTPServer) Then
                    Try
                        msSMTPServer = DBCode.moKHD.GetINIValue(INIFileLocations.Alternate, "enotify", "EmailSettings", "Server")
                    Catch
                    End Try
                    'some sites are using the Alternate location rather than the normal one
                    If Not String.IsNullOrEmpty(msSMTPServer) Then
                        msSMTPServer = msSMTPServer.Trim
                        KHCommonControls.SharedProc.SetConfigurationSetting("EmailSettings", msSMTPServer)
                    End If
                End If
            End If
            ' Nothing becomes empty here, so a missing server is cached and neither store is read
            ' again until the setter assigns a value.
            If String.IsNullOrEmpty(msSMTPServer) Then
                msSMTPServer = String.Empty
            End If
            msSMTPServer = msSMTPServer.Trim
            Return msSMTPServer
        End Get
        Set(value As String)
            ' The value must not be Nothing, because .Trim on it would throw before anything
            ' is stored.
            value = value.Trim
            msSMTPServer = value
            ' The value goes to both stores. Only the INI write is guarded, so an exception from
            ' the configuration write reaches the caller after the cache has already been updated.
            KHCommonControls.SharedProc.SetConfigurationSetting("EmailSettings", value)
            Try
                DBCode.moKHD.SetINIValue(INIFileLocations.Alternate, "enotify", "EmailSettings", "Server", value)
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Builds a HandlerListItem from the first row of the GetStrongRoomAdmin query the first time a
    ''' usable row comes back; every later caller then gets that same item.
    ''' </summary>
    Public Shared ReadOnly Property StrongRoomAdmin() As HandlerListItem
        Get
            'only fetch if unassigned
            If moStrongRoomAdmin Is Nothing Then
                Dim sSQL As String
                Dim oUserData As DataSet

                sSQL = ResCode.GetSQLStatement("GetStrongRoomAdmin")
                oUserData = DBCode.moKHD.FillDataSet(sSQL, True)
                ' The code treats a result of 0 from DataSetSafeToUse as meaning table 0 can be
                ' read. Any other result leaves the field Nothing, and this call returns Nothing.
                If CommonMethods.DataSetSafeToUse(oUserData, 0) = 0 Then
                    moStrongRoomAdmin = New HandlerListItem
                    ' CType to String throws on a DBNull column, so the query has to return
                    ' non-null values for each of these columns.
                    moStrongRoomAdmin.Code = CType(oUserData.Tables(0).Rows(0)("Code"), String)
                    moStrongRoomAdmin.Name = CType(oUserData.Tables(0).Rows(0)("Name"), String)
                    moStrongRoomAdmin.Team = CType(oUserData.Tables(0).Rows(0)("Team"), String)
                    moStrongRoomAdmin.ExchangeAlias = CType(oUserData.Tables(0).Rows(0)("ExchangeAlias"), String)
                    moStrongRoomAdmin.Retired = CType(oUserData.Tables(0).Rows(0)("Retired"), String)

                    moStrongRoomAdmin.IsTeamCode = CType(oUserData.Tables(0).Rows(0)("IsTeamCode"), String)
                    moStrongRoomAdmin.Branch = CType(oUserData.Tables(0).Rows(0)("Branch"), String)
                    moStrongRoomAdmin.Nominal = CType(oUserData.Tables(0).Rows(0)("Nominal"), String)
                    moStrongRoomAdmin.Email = CType(oUserData.Tables(0).Rows(0)("Email"), String)
                    moStrongRoomAdmin.TeamName = CType(oUserData.Tables(0).Rows(0)("TeamName"), String)

                    ' Convert.ToBoolean accepts boolean or numeric columns here, and any non-zero
                    ' number gives True.
                    moStrongRoomAdmin.IsFeeEarner = Convert.ToBoolean(oUserData.Tables(0).Rows(0)("IsFeeEarner"))
                    moStrongRoomAdmin.IsPartner = Convert.ToBoolean(oUserData.Tables(0).Rows(0)("IsPartner"))


                End If

            End If

            'now return
            Return moStrongRoomAdmin
        End Get
    End Property

#End Region 'Strongroom

#Region "Funds by Instalment"

#End Region 'Funds by Instalment

#Region "KPI parameters"
    ''' <summary>
    ''' Loads the KPI year and period bounds from the first row of the FetchKPIParameters query into
    ''' the shared structure. Nothing changes unless all five columns pass ColumnSafeToUse, so a
    ''' partial row leaves Defined False and the next KPIParameters read tries again.
    ''' </summary>
    Public Shared Sub UpdateKPIParameters()
        Dim sKPIParams As String
        Dim oKPIParams As DataSet

        sKPIParams = ResCode.GetSQLStatement("FetchKPIParameters")
        oKPIParams = DBCode.moKHD.FillDataSetWithoutTransaction(sKPIParams, True)

        If (CommonMethods.ColumnSafeToUse(oKPIParams, "StartOfYear", 0, 0) = 0 And
            CommonMethods.ColumnSafeToUse(oKPIParams, "FromDate", 0, 0) = 0 And
            CommonMethods.ColumnSafeToUse(oKPIParams, "ToDate", 0, 0) = 0 And
            CommonMethods.ColumnSafeToUse(oKPIParams, "Period", 0, 0) = 0 And
            CommonMethods.ColumnSafeToUse(oKPIParams, "Year", 0, 0) = 0) Then

            sKPIParameters.YearStart = CDate(oKPIParams.Tables(0).Rows(0)("StartOfYear"))
            sKPIParameters.PeriodStart = CDate(oKPIParams.Tables(0).Rows(0)("FromDate"))
            sKPIParameters.PeriodEnd = CDate(oKPIParams.Tables(0).Rows(0)("ToDate"))
            sKPIParameters.Period = CInt(oKPIParams.Tables(0).Rows(0)("Period"))
            sKPIParameters.Year = CInt(oKPIParams.Tables(0).Rows(0)("Year"))

            ' MonthToDate is capped at the period end: if the period ended before this call it
            ' takes PeriodEnd, otherwise the current time. The value is fixed at load time, and
            ' later reads do not advance it, because Defined stops the reload.
            If Now > sKPIParameters.PeriodEnd Then
                sKPIParameters.MonthToDate = sKPIParameters.PeriodEnd
            Else
                sKPIParameters.MonthToDate = Now
            End If
            sKPIParameters.Defined = True
        End If
    End Sub

    ''' <summary>
    ''' Reads load the parameters once, through UpdateKPIParameters; call UpdateKPIParameters
    ''' directly to refresh them. The setter discards its value, so assigning this property changes
    ''' nothing.
    ''' </summary>
    Public Shared Property KPIParameters() As structureKPIParameters
        Get
            If sKPIParameters.Defined = False Then
                UpdateKPIParameters()
            End If
            Return sKPIParameters
        End Get
        Set(value As structureKPIParameters)
            'This is an open set, can't set these values
        End Set
    End Property

    ''' <summary>
    ''' Clears the minimize-box bit in the native window style. WindowInteropHelper gives a zero
    ''' handle until the window has a native source, so call this once the window has been
    ''' initialised or shown.
    ''' </summary>
    Public Shared Sub DisableMinimizeButton(oWin As System.Windows.Window)
        Dim myHelper As WindowInteropHelper = New WindowInteropHelper(oWin)
        Dim wHandle As IntPtr = myHelper.Handle
        Dim iProp As Integer
        iProp = GetWindowLong(wHandle, GWL_Style)
        ' OR followed by subtraction clears the flag whatever its current state. In binary, with
        ' style 1010 and flag 0010, OR gives 1010 and the subtraction gives 1000; with style 1000,
        ' OR gives 1010 and the subtraction again gives 1000.
        iProp = iProp Or WS_MINIMIZEBOX
        iProp = iProp - WS_MINIMIZEBOX
        SetWindowLong(wHandle, GWL_Style, iProp)

    End Sub

    ''' <summary>
    ''' Same bit-clearing steps as DisableMinimizeButton, applied to the maximize box.
    ''' </summary>
    Public Shared Sub DisableMaximizeButton(oWin As System.Windows.Window)
        Dim myHelper As WindowInteropHelper = New WindowInteropHelper(oWin)
        Dim wHandle As IntPtr = myHelper.Handle
        Dim iProp As Integer
        iProp = GetWindowLong(wHandle, GWL_Style)
        iProp = iProp Or WS_MAXIMIZEBOX
        iProp = iProp - WS_MAXIMIZEBOX
        SetWindowLong(wHandle, GWL_Style, iProp)

    End Sub

    ''' <summary>
    ''' Same bit-clearing steps, applied to the system-menu bit.
    ''' </summary>
    Public Shared Sub DisableSysMenu(oWin As System.Windows.Window)
        Dim myHelper As WindowInteropHelper = New WindowInteropHelper(oWin)
        Dim wHandle As IntPtr = myHelper.Handle
        Dim iProp As Integer
        iProp = GetWindowLong(wHandle, GWL_Style)
        iProp = iProp Or WS_SYSMENU
        iProp = iProp - WS_SYSMENU
        SetWindowLong(wHandle, GWL_Style, iProp)

    End Sub
#End Region

#Region "Revenue Properties"

#Region "PrintLedgerVisibility"
    ''' <summary>
    ''' Turns the boolean PrintLedgerVisibility system setting (default False) into the text "True"
    ''' or "False" once, and caches that text.
    ''' </summary>
    Public Shared ReadOnly Property PrintLedgerVisibility() As String
        Get
            If msPrintLedgerVisibility Is Nothing Then
                If CommonMethods.GetSystemSettingsBool("PrintLedgerVisibility", False) Then
                    msPrintLedgerVisibility = "True"
                Else
                    msPrintLedgerVisibility = "False"
                End If
            End If

            Return msPrintLedgerVisibility
        End Get
    End Property
    ''' <summary>
    ''' Reads the ClaimSystemEnabled revenue setting (default False) only while the field is 0;
    ''' after that the cached 1 or 2 answers. The setter updates both the cache and the stored
    ''' setting, which receives value.ToString, that is "True" or "False".
    ''' </summary>
    Public Shared Property ClaimSystemEnabled() As Boolean
        Get
            If mnClaimSystemEnabled = 1 Then
                Return True
            ElseIf mnClaimSystemEnabled = 2 Then
                Return False
            Else
                Dim bResult As Boolean = CommonMethods.GetRevenueSettingsBool("ClaimSystemEnabled", False)
                If bResult = True Then
                    mnClaimSystemEnabled = 1
                Else
                    mnClaimSystemEnabled = 2
                End If

                Return bResult
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                mnClaimSystemEnabled = 1
            Else
                mnClaimSystemEnabled = 2
            End If

            CommonMethods.SetRevenueSettings("ClaimSystemEnabled", value.ToString)
        End Set
    End Property
#End Region

#Region "Sheriff EFT Properties"
    ''' <summary>
    ''' Fills all eleven sheriff and payee EFT fields from the first row of the third table returned
    ''' by the SYSCONFetchConfigurationSettings query. When that table has no row the fields keep
    ''' their previous values. Any exception, such as a DBNull column that fails its cast, is logged
    ''' through Application.LogHandledError and is not thrown.
    ''' </summary>
    Public Shared Sub FetchSheriffProperties()

        Dim oEFTData As New DataSet
        Try
            oEFTData = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("SYSCONFetchConfigurationSettings"), True)
            If oEFTData.Tables.Count > 0 Then
                If oEFTData.Tables(2) IsNot Nothing Then
                    If oEFTData.Tables(2).Rows.Count > 0 Then
                        'Individual Sheriff Settings
                        msSheriffEFTBankName = CType(oEFTData.Tables(2).Rows(0).Item("EFTSheriffBankName"), String)
                        msSheriffEFTSortCode = CType(oEFTData.Tables(2).Rows(0).Item("EFTSheriffSortCode"), String)
                        msSheriffEFTAccountNumber = CType(oEFTData.Tables(2).Rows(0).Item("EFTSheriffAccountNumber"), String)
                        msSheriffEFTIBAN = CType(oEFTData.Tables(2).Rows(0).Item("EFTSheriffIBAN"), String)
                        msSheriffEFTBIC = CType(oEFTData.Tables(2).Rows(0).Item("EFTSheriffBIC"), String)
                        msSheriffEFTOriginalIDNumber = CType(oEFTData.Tables(2).Rows(0).Item("EFTSheriffOriginalIDNumber"), String)
                        'Payee Settings
                        msPayeeEFTBankName = CType(oEFTData.Tables(2).Rows(0).Item("EFTPayeeBankName"), String)
                        msPayeeEFTSortCode = CType(oEFTData.Tables(2).Rows(0).Item("EFTPayeeSortCode"), String)
                        msPayeeEFTAccountNumber = CType(oEFTData.Tables(2).Rows(0).Item("EFTPayeeAccountNumber"), String)
                        msPayeeEFTIBAN = CType(oEFTData.Tables(2).Rows(0).Item("EFTPayeeIBAN"), String)
                        msPayeeEFTBIC = CType(oEFTData.Tables(2).Rows(0).Item("EFTPayeeBIC"), String)
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Every sheriff and payee getter works this way: a cached non-Nothing value is returned as it
    ''' is. Otherwise FetchSheriffProperties loads all eleven fields and the getter returns its own
    ''' field, which is still Nothing when the fetch found no row or failed. Setters ignore Nothing;
    ''' any other value is cached and written to the revenue setting named after its column.
    ''' </summary>
    Public Shared Property SheriffEFTBankName() As String
        Get
            If Not msSheriffEFTBankName Is Nothing Then
                If IsDBNull(msSheriffEFTBankName) Then
                    Return ""
                Else
                    Return msSheriffEFTBankName
                End If
            Else
                ' After a successful fetch the other ten getters are served from their cached
                ' fields as well.
                FetchSheriffProperties()
                Return msSheriffEFTBankName
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msSheriffEFTBankName = value
                CommonMethods.SetRevenueSettings("EFTSheriffBankName", value)
            End If
        End Set
    End Property
    Public Shared Property SheriffEFTSortCode() As String
        Get
            If Not msSheriffEFTSortCode Is Nothing Then
                If IsDBNull(msSheriffEFTSortCode) Then
                    Return ""
                Else
                    Return msSheriffEFTSortCode
                End If
            Else
                FetchSheriffProperties()
                Return msSheriffEFTSortCode
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msSheriffEFTSortCode = value
                CommonMethods.SetRevenueSettings("EFTSheriffSortCode", value)
            End If
        End Set
    End Property

    Public Shared Property SheriffEFTAccountNumber() As String
        Get
            If Not msSheriffEFTAccountNumber Is Nothing Then
                If IsDBNull(msSheriffEFTAccountNumber) Then
                    Return ""
                Else
                    Return msSheriffEFTAccountNumber
                End If
            Else
                FetchSheriffProperties()
                Return msSheriffEFTAccountNumber
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msSheriffEFTAccountNumber = value
                CommonMethods.SetRevenueSettings("EFTSheriffAccountNumber", value)
            End If
        End Set
    End Property

    Public Shared Property SheriffEFTIBAN() As String
        Get
            If Not msSheriffEFTIBAN Is Nothing Then
                If IsDBNull(msSheriffEFTIBAN) Then
                    Return ""
                Else
                    Return msSheriffEFTIBAN
                End If
            Else
                FetchSheriffProperties()
                Return msSheriffEFTIBAN
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msSheriffEFTIBAN = value
                CommonMethods.SetRevenueSettings("EFTSheriffIBAN", value)
            End If
        End Set
    End Property

    Public Shared Property SheriffEFTBIC() As String
        Get
            If Not msSheriffEFTBIC Is Nothing Then
                If IsDBNull(msSheriffEFTBIC) Then
                    Return ""
                Else
                    Return msSheriffEFTBIC
                End If
            Else
                FetchSheriffProperties()
                Return msSheriffEFTBIC
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msSheriffEFTBIC = value
                CommonMethods.SetRevenueSettings("EFTSheriffBIC", value)
            End If
        End Set
    End Property

    Public Shared Property SheriffEFTOriginalIDNumber() As String
        Get
            If Not msSheriffEFTOriginalIDNumber Is Nothing Then
                If IsDBNull(msSheriffEFTOriginalIDNumber) Then
                    Return ""
                Else
                    Return msSheriffEFTOriginalIDNumber
                End If
            Else
                FetchSheriffProperties()
                Return msSheriffEFTOriginalIDNumber
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msSheriffEFTOriginalIDNumber = value
                CommonMethods.SetRevenueSettings("EFTSheriffOriginalIDNumber", value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The payee properties follow the same pattern as the sheriff ones above and share the same
    ''' fetch.
    ''' </summary>
    Public Shared Property PayeeEFTBankName() As String
        Get
            If Not msPayeeEFTBankName Is Nothing Then
                If IsDBNull(msPayeeEFTBankName) Then
                    Return ""
                Else
                    Return msPayeeEFTBankName
                End If
            Else
                FetchSheriffProperties()
                Return msPayeeEFTBankName
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msPayeeEFTBankName = value
                CommonMethods.SetRevenueSettings("EFTPayeeBankName", value)
            End If
        End Set
    End Property

    Public Shared Property PayeeEFTSortCode() As String
        Get
            If Not msPayeeEFTSortCode Is Nothing Then
                If IsDBNull(msPayeeEFTSortCode) Then
                    Return ""
                Else
                    Return msPayeeEFTSortCode
                End If
            Else
                FetchSheriffProperties()
                Return msPayeeEFTSortCode
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msPayeeEFTSortCode = value
                CommonMethods.SetRevenueSettings("EFTPayeeSortCode", value)
            End If
        End Set
    End Property

    Public Shared Property PayeeEFTAccountNumber() As String
        Get
            If Not msPayeeEFTAccountNumber Is Nothing Then
                If IsDBNull(msPayeeEFTAccountNumber) Then
                    Return ""
                Else
                    Return msPayeeEFTAccountNumber
                End If
            Else
                FetchSheriffProperties()
                Return msPayeeEFTAccountNumber
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msPayeeEFTAccountNumber = value
                CommonMethods.SetRevenueSettings("EFTPayeeAccountNumber", value)
            End If
        End Set
    End Property

    Public Shared Property PayeeEFTIBAN() As String
        Get
            If Not msPayeeEFTIBAN Is Nothing Then
                If IsDBNull(msPayeeEFTIBAN) Then
                    Return ""
                Else
                    Return msPayeeEFTIBAN
                End If
            Else
                FetchSheriffProperties()
                Return msPayeeEFTIBAN
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msPayeeEFTIBAN = value
                CommonMethods.SetRevenueSettings("EFTPayeeIBAN", value)
            End If
        End Set
    End Property

    Public Shared Property PayeeEFTBIC() As String
        Get
            If Not msPayeeEFTBIC Is Nothing Then
                If IsDBNull(msPayeeEFTBIC) Then
                    Return ""
                Else
                    Return msPayeeEFTBIC
                End If
            Else
                FetchSheriffProperties()
                Return msPayeeEFTBIC
            End If
        End Get
        Set(value As String)
            If Not value Is Nothing And IsDBNull(value) = False Then
                msPayeeEFTBIC = value
                CommonMethods.SetRevenueSettings("EFTPayeeBIC", value)
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns the path of KHGenEFT.exe to run. This is the EFTGeneratorLocation configuration
    ''' setting when it is non-empty, otherwise the file of that name in the folder of the executing
    ''' assembly, with the assembly path first passed through GetUNCPath.
    ''' </summary>
    Public Shared Property EFTGeneratorLocation() As String
        Get
            Dim sKHGenEFTFileName As String = "KHGenEFT.exe"
            Dim sStandardLocation As String =
                    IO.Path.Combine(
                        IO.Path.GetDirectoryName(GetUNCPath(Reflection.Assembly.GetExecutingAssembly.Location)),
                        sKHGenEFTFileName)

            ' A cached empty string, as the setter can leave, gives the standard path on each read
            ' without being replaced.
            If Not msEFTGeneratorLocation Is Nothing Then
                If IsDBNull(msEFTGeneratorLocation) Or String.IsNullOrEmpty(msEFTGeneratorLocation) Then
                    Return sStandardLocation
                Else
                    Return msEFTGeneratorLocation
                End If
            Else
                ' This branch runs only on the first read. Its result, configured or standard, is
                ' cached so the configuration is not read again.
                Dim sEFTLocation As String = KHCommonControls.SharedProc.GetConfigurationSetting("EFTGeneratorLocation")
                If Not sEFTLocation Is Nothing And IsDBNull(sEFTLocation) = False Then
                    If String.IsNullOrEmpty(sEFTLocation) = False Then
                        msEFTGeneratorLocation = sEFTLocation
                    Else
                        msEFTGeneratorLocation = sStandardLocation
                    End If
                Else
                    msEFTGeneratorLocation = sStandardLocation
                End If
                Return msEFTGeneratorLocation
            End If
        End Get
        Set(value As String)
            ' Nothing is ignored. Any other value, including an empty string, is cached and saved
            ' to the configuration setting.
            If Not value Is Nothing And IsDBNull(value) = False Then
                msEFTGeneratorLocation = value
                KHCommonControls.SharedProc.SetConfigurationSetting("EFTGeneratorLocation", value)
            End If

        End Set
    End Property

#End Region 'Revenue Properties

#Region "Hotfix Version Info"

    ''' <summary>
    ''' The setter stores Nothing as an empty string and clears the four parts, so the next
    ''' HotfixMajor, HotfixMinor, HotfixBuild or HotfixRevision read parses the new text.
    ''' </summary>
    Public Shared Property HotfixVersion() As String
        Get
            Return msHotfixVersion
        End Get
        Set(value As String)
            'reset computed values
            msHotfixMajor = Nothing
            msHotfixMinor = Nothing
            msHotfixBuild = Nothing
            msHotfixRevision = Nothing

            If String.IsNullOrEmpty(value) Then
                value = String.Empty
            End If
            msHotfixVersion = value

        End Set
    End Property

    ''' <summary>
    ''' Each part getter parses only while its part is Nothing or empty. ProcessHotfix sets all four
    ''' parts at once, so one parse serves all four until HotfixVersion is set again.
    ''' </summary>
    Public Shared ReadOnly Property HotfixMajor() As Integer
        Get
            If String.IsNullOrEmpty(msHotfixMajor) Then
                'do populate...
                ProcessHotfix()
            End If
            ' ProcessHotfix leaves every part as "0" or as the text of an Integer, so CInt here
            ' always receives an integer string.
            Return CInt(msHotfixMajor)
        End Get
    End Property

    Public Shared ReadOnly Property HotfixMinor() As Integer
        Get
            If String.IsNullOrEmpty(msHotfixMinor) Then
                'do populate...
                ProcessHotfix()
            End If
            Return CInt(msHotfixMinor)
        End Get
    End Property

    Public Shared ReadOnly Property HotfixBuild() As Integer
        Get
            If String.IsNullOrEmpty(msHotfixBuild) Then
                'do populate...
                ProcessHotfix()
            End If
            Return CInt(msHotfixBuild)
        End Get
    End Property

    Public Shared ReadOnly Property HotfixRevision() As Integer
        Get
            If String.IsNullOrEmpty(msHotfixRevision) Then
                'do populate...
                ProcessHotfix()
            End If
            Return CInt(msHotfixRevision)
        End Get
    End Property

    Private Shared Sub ProcessHotfix()

        msHotfixMajor = "0"
        msHotfixMinor = "0"
        msHotfixBuild = "0"
        msHotfixRevision = "0"

        'set content of hotfix version - major part
        If String.IsNullOrEmpty(msHotfixVersion) = False Then
            Dim nDotPos As Integer = msHotfixVersion.IndexOf(".")
            If nDotPos >= 0 Then
                Try
                    ' CInt drops leading zeros, so "05" is stored as "5". A part that does not
                    ' convert, such as the empty major in ".1.2.3", ends the parse here and leaves
                    ' every part at "0".
                    msHotfixMajor = CInt(msHotfixVersion.Substring(0, nDotPos)).ToString
                Catch
                    Return
                End Try

                'now get minor:
                Dim nDotPos2 As Integer = msHotfixVersion.IndexOf(".", nDotPos + 1)
                If nDotPos2 >= 0 Then
                    Try
                        ' An empty minor, as in "5..3.1", fails to convert, so the major keeps its
                        ' value and the minor, build and revision stay "0".
                        msHotfixMinor = CInt(msHotfixVersion.Substring(nDotPos + 1, nDotPos2 - nDotPos - 1)).ToString
                    Catch
                        Return
                    End Try

                    'now get build:
                    nDotPos = nDotPos2
                    nDotPos2 = msHotfixVersion.IndexOf(".", nDotPos + 1)
                    If nDotPos2 >= 0 Then
                        Try
                            msHotfixBuild = CInt(msHotfixVersion.Substring(nDotPos + 1, nDotPos2 - nDotPos - 1)).ToString
                        Catch
                            Return
                        End Try
                        'now get revision
                        Try
                            ' The revision takes the rest of the string; if that does not convert,
                            ' the revision stays "0" while the earlier parts keep their parsed
                            ' values.
                            msHotfixRevision = CInt(msHotfixVersion.Substring(nDotPos2 + 1)).ToString
                        Catch
                            'and do nothing if this fails - no revision
                        End Try

                    End If
                End If
            End If

        End If
    End Sub
#End Region

#Region "CanUpgradeFrom Version Info"

    ''' <summary>
    ''' The setter clears the four parsed parts, so the next CanUpgradeFromMajor,
    ''' CanUpgradeFromMinor, CanUpgradeFromBuild or CanUpgradeFromRevision read parses the new text.
    ''' </summary>
    Public Shared Property CanUpgradeFromVersion() As String
        Get
            Return msCanUpgradeFromVersion
        End Get
        Set(value As String)

            'reset computed values
            msCanUpgradeFromMajor = Nothing
            msCanUpgradeFromMinor = Nothing
            msCanUpgradeFromBuild = Nothing
            msCanUpgradeFromRevision = Nothing

            If String.IsNullOrEmpty(value) Then
                msCanUpgradeFromVersion = String.Empty
            End If
            msCanUpgradeFromVersion = value

        End Set
    End Property

    ''' <summary>
    ''' The parts are parsed on demand in the same way as the hotfix parts, and one
    ''' ProcessCanUpgradeFrom call fills all four.
    ''' </summary>
    Public Shared ReadOnly Property CanUpgradeFromMajor() As Integer
        Get
            If String.IsNullOrEmpty(msCanUpgradeFromMajor) Then
                'do populate...
                ProcessCanUpgradeFrom()
            End If
            Return CInt(msCanUpgradeFromMajor)
        End Get
    End Property

    Public Shared ReadOnly Property CanUpgradeFromMinor() As Integer
        Get
            If String.IsNullOrEmpty(msCanUpgradeFromMinor) Then
                'do populate...
                ProcessCanUpgradeFrom()
            End If
            Return CInt(msCanUpgradeFromMinor)
        End Get
    End Property

    Public Shared ReadOnly Property CanUpgradeFromBuild() As Integer
        Get
            If String.IsNullOrEmpty(msCanUpgradeFromBuild) Then
                'do populate...
                ProcessCanUpgradeFrom()
            End If
            Return CInt(msCanUpgradeFromBuild)
        End Get
    End Property

    Public Shared ReadOnly Property CanUpgradeFromRevision() As Integer
        Get
            If String.IsNullOrEmpty(msCanUpgradeFromRevision) Then
                'do populate...
                ProcessCanUpgradeFrom()
            End If
            Return CInt(msCanUpgradeFromRevision)
        End Get
    End Property

    Private Shared Sub ProcessCanUpgradeFrom()

        msCanUpgradeFromMajor = "0"
        msCanUpgradeFromMinor = "0"
        msCanUpgradeFromBuild = "0"
        msCanUpgradeFromRevision = "0"

        'set content of CanUpgradeFrom version - major part
        If String.IsNullOrEmpty(msCanUpgradeFromVersion) = False Then
            Dim nDotPos As Integer = msCanUpgradeFromVersion.IndexOf(".")
            If nDotPos >= 0 Then
                Try
                    msCanUpgradeFromMajor = CInt(msCanUpgradeFromVersion.Substring(0, nDotPos)).ToString
                Catch
                    Return
                End Try

                'now get minor:
                Dim nDotPos2 As Integer = msCanUpgradeFromVersion.IndexOf(".", nDotPos + 1)
                If nDotPos2 >= 0 Then
                    Try
                        msCanUpgradeFromMinor = CInt(msCanUpgradeFromVersion.Substring(nDotPos + 1, nDotPos2 - nDotPos - 1)).ToString
                    Catch
                        Return
                    End Try

                    'now get build:
                    nDotPos = nDotPos2
                    nDotPos2 = msCanUpgradeFromVersion.IndexOf(".", nDotPos + 1)
                    If nDotPos2 >= 0 Then
                        Try
                            msCanUpgradeFromBuild = CInt(msCanUpgradeFromVersion.Substring(nDotPos + 1, nDotPos2 - nDotPos - 1)).ToString
                        Catch
                            Return
                        End Try
                        'now get revision
                        Try
                            ' A revision that does not convert stays "0", and the other three
                            ' parts keep their values.
                            msCanUpgradeFromRevision = CInt(msCanUpgradeFromVersion.Substring(nDotPos2 + 1)).ToString
                        Catch
                            'and do nothing if this fails - no revision
                        End Try

                    End If
                End If
            End If

        End If
    End Sub

#End Region

End Class
