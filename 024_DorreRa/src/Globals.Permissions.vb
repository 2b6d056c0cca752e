' Holds process-wide settings and permission answers for the signed-in handler as shared members
' of Globals, each loaded lazily on first read. Boolean answers are cached in integer fields: 0
' means not yet loaded, 1 means True and 2 means False. The first read goes to the user settings
' table, the configuration file, the SAM value or a database scalar, and later reads use the
' field. Permission getters grant everything when KHSkin.IsSupervisor is 0; otherwise they ask the
' database about CurrentUser.msCurrentHandler. Debt ledger defaults cache strings and use Nothing
' as the not-yet-loaded marker.
Option Explicit On
Option Infer Off
Imports System.Security.Principal
Imports System.Security
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports Ionic.Zip
Imports System.Net.Mail
Imports KHNetworkSecurity.KHEncrypt
Imports System.Security.Cryptography
Imports EvlavelData
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.Native
Imports KHSkins
Imports KHCommonControls.SharedProc

Partial Public Class Globals

    ''' <summary>
    ''' Backing flag for ClosingDown. Writing through the property rather than this field is what
    ''' triggers the keep-alive shutdown.
    ''' </summary>
    Private Shared mbClosingDown As Boolean

    'If we are closing down then surely there is no point in 
    'keeping the network alive. So when the ClosingDown flag
    'is switched on we turn off the keep alive timer
    Public Shared Property ClosingDown() As Boolean
        Get
            Return mbClosingDown
        End Get
        Set(value As Boolean)
            mbClosingDown = value
            ' Only a True assignment acts. Assigning False clears the flag, and nothing in this
            ' setter restarts the keep-alive timer.
            If mbClosingDown Then
                StopKeepingNetworkAlive()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tri-state cache: 0 unloaded, 1 use Enter, 2 do not. It stays 0 when the handler has no saved
    ''' row, so the lookup repeats on every read until a row exists or the setter runs.
    ''' </summary>
    Private Shared mnUseEnterInSearches As Integer
    Public Shared Property UseEnterInSearches() As Boolean
        Get
            If mnUseEnterInSearches = 0 Then
                ' OleDb binds parameters by position, not by name, so the handler-then-key order
                ' must match the placeholders in the GetUserSettings statement.
                Dim odParam(1) As OleDbParameter
                odParam(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                odParam(1) = New OleDbParameter("@key", "UseEnterInSearch")
                Dim dtUserSettings As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), odParam)
                ' Only the first column of the first row is read. Any value other than the exact
                ' string True caches 2.
                If dtUserSettings.Rows.Count > 0 Then
                    If dtUserSettings.Rows(0).Item(0) = "True" Then
                        mnUseEnterInSearches = 1 'yes do use it, this is also the default 
                    Else
                        mnUseEnterInSearches = 2 'dont use it
                    End If
                End If
            End If

            ' When no row was found the cache is still 0 at this point, so this read answers
            ' False.
            If mnUseEnterInSearches = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' The setter only changes the cached value and writes nothing to the user settings
            ' table, so the choice lasts for this process.
            If value = True Then
                mnUseEnterInSearches = 1 'yes do use it, this is also the default 
            Else
                mnUseEnterInSearches = 2 'dont use it
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tri-state cache for ClientManualCode. The configuration file is tried first, and the SAM
    ''' value is used only when the configuration gives nothing.
    ''' </summary>
    Private Shared mnClientManualCode As Integer
    Public Shared Property ClientManualCode() As Boolean
        Get
            If mnClientManualCode = 0 Then
                Dim sValue As String = String.Empty
                ' A failing configuration read is swallowed and leaves sValue empty, which sends
                ' the lookup down the SAM fallback below.
                Try
                    sValue = GetConfigurationSetting("ManualClientCode")
                Catch
                End Try

                If Not String.IsNullOrEmpty(sValue) Then
                    ' Any non-empty value other than True counts as False. For example, False, 1
                    ' and yes all cache 2.
                    If sValue = "True" Then
                        mnClientManualCode = 1
                    Else
                        mnClientManualCode = 2
                    End If
                Else
                    ' On the fallback path the SAM answer is copied into the configuration file,
                    ' so the next process start takes the configuration branch instead. Only the
                    ' string 1 means True; any other SAM result writes False.
                    If DBCode.moKHD.GetSAMValue("database", "ClientManualCode") = "1" Then
                        ' Optional - store the value in the config file as they currently use the sam to retrieve the value
                        SetConfigurationSetting("ManualClientCode", "True")
                        mnClientManualCode = 1
                    Else
                        ' Optional - store the value in the config file as they currently use the sam to retrieve the value
                        SetConfigurationSetting("ManualClientCode", "False")
                        mnClientManualCode = 2
                    End If
                End If
            End If

            If mnClientManualCode = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
        Set(value As Boolean)
            ' This setter persists at once to the configuration file and mirrors the value to SAM
            ' as 1 or 0. A SAM write failure is ignored, which can leave the configuration and SAM
            ' holding different values.
            If value = True Then
                mnClientManualCode = 1
                SetConfigurationSetting("ManualClientCode", "True")
                ' Just in case the code checks the SAM file directly in future
                Try
                    DBCode.moKHD.SetSAMValue("database", "ClientManualCode", "1")
                Catch

                End Try
            Else
                mnClientManualCode = 2
                SetConfigurationSetting("ManualClientCode", "False")
                ' Just in case the code checks the SAM file directly in future
                Try
                    DBCode.moKHD.SetSAMValue("database", "ClientManualCode", "0")
                Catch

                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tri-state cache for RetainSearch. It uses the same GetUserSettings lookup and the same rules
    ''' as UseEnterInSearches, so a missing row leaves 0 and reads return False.
    ''' </summary>
    Private Shared mnRetainSearch As Integer
    Public Shared Property RetainSearch() As Boolean
        Get
            If mnRetainSearch = 0 Then
                Dim odParam(1) As OleDbParameter
                odParam(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                odParam(1) = New OleDbParameter("@key", "RetainSearch")
                Dim dtUserSettings As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), odParam)
                If dtUserSettings.Rows.Count > 0 Then
                    If dtUserSettings.Rows(0).Item(0) = "True" Then
                        mnRetainSearch = 1 'yes do retain search 
                    Else
                        mnRetainSearch = 2 'dont retain search
                    End If
                End If
            End If

            If mnRetainSearch = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' Cache only. Nothing is persisted here, unlike ClientManualCode and DoNotReloadGrids.
            If value = True Then
                mnRetainSearch = 1 'yes do retain search 
            Else
                mnRetainSearch = 2 'dont retain search
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tri-state cache whose default is 1, meaning do not reload. It is set before the lookup, so a
    ''' failed or empty lookup still caches True and is not retried.
    ''' </summary>
    Private Shared mnDoNotReloadGrids As Integer

    Public Shared Property DoNotReloadGrids() As Boolean
        Get
            ' With no handler signed in there is nobody to look up. This returns False without
            ' touching the cache, so a read after login still loads the real value.
            If String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then
                Return False
            End If
            If mnDoNotReloadGrids = 0 Then
                ' Set before querying so that True results when no row exists, when the row holds
                ' anything other than False, or when the query throws.
                mnDoNotReloadGrids = 1
                Dim odParam(1) As OleDbParameter
                odParam(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                odParam(1) = New OleDbParameter("@key", "DoNotReloadGrids")
                Dim dtUserSettings As DataTable = Nothing
                Try
                    ' Uses its own short-lived KHData instance rather than DBCode.moKHD, set up
                    ' through ApplicationName and SetCurrentHandler. It is disposed in the Finally
                    ' block whether or not the fill succeeds.
                    Dim u As KHData = New KHData()
                    Try
                        u.ApplicationName(GetMyAppName)
                        SetCurrentHandler(u)
                        dtUserSettings = u.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), odParam)
                    Finally
                        Try
                            u.Dispose()
                        Catch
                        End Try
                    End Try
                Catch ex1 As Exception
                End Try
                ' dtUserSettings stays Nothing when construction or the fill throws, and the cache
                ' then keeps the 1 set above.
                If dtUserSettings IsNot Nothing Then
                    If dtUserSettings.Rows.Count > 0 Then
                        ' Only the exact value False switches back to normal reloading. True, any
                        ' other text or no row at all leave the cache at 1.
                        If dtUserSettings.Rows(0).Item(0) = "False" Then
                            mnDoNotReloadGrids = 2 'Reload as usual
                        End If
                    End If
                    Try
                        ' The table is disposed once read because the answer now lives in the
                        ' cache. Any error from Dispose is ignored.
                        dtUserSettings.Dispose()
                    Catch

                    End Try
                End If
            End If
            If mnDoNotReloadGrids = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
        Set(value As Boolean)
            ' Unlike UseEnterInSearches and RetainSearch, this setter persists the choice through
            ' DatabaseWindow.UpdateUserSettings as well as updating the cache.
            If value = True Then
                ' The cache is updated before the save call, so the in-memory answer changes even
                ' if UpdateUserSettings throws.
                mnDoNotReloadGrids = 1
                DatabaseWindow.UpdateUserSettings("DoNotReloadGrids", "True")
            Else
                mnDoNotReloadGrids = 2
                DatabaseWindow.UpdateUserSettings("DoNotReloadGrids", "False")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cached handler length limit. 0 doubles as the unloaded marker, so a scalar result of 0 is
    ''' queried again on every read.
    ''' </summary>
    Private Shared mnMaxHandlerLength As Integer
    Public Shared ReadOnly Property MaxHandlerLength() As Integer
        Get
            If mnMaxHandlerLength = 0 Then
                mnMaxHandlerLength = DBCode.ExecuteScalarStayConnected("MaxHandlerLength")
            End If
            Return mnMaxHandlerLength
        End Get
    End Property

    ''' <summary>
    ''' Not cached: every read goes to the configuration file, and only the exact string True
    ''' enables folders.
    ''' </summary>
    Public Shared Property UseDocFolders() As Boolean
        Get
            If GetConfigurationSetting("UseDocFolders") = "True" Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                SetConfigurationSetting("UseDocFolders", "True")
            Else
                SetConfigurationSetting("UseDocFolders", "False")
                ' Turning folders off also switches off PromptForFolderWhileGenerating, so the
                ' folder prompt is not left on without folders.
                PromptForFolderWhileGenerating = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read from configuration and trimmed on every access. A blank value falls back to Documents:
    ''' for example, '  Letters ' returns Letters and '   ' returns Documents.
    ''' </summary>
    Public Shared Property DocFolderDefaultRootName As String
        Get
            Dim sName As String = GetConfigurationSetting("DocFolderDefaultRootName")
            If String.IsNullOrEmpty(sName.Trim()) Then
                sName = "Documents"
            End If

            Return sName.Trim
        End Get
        Set(value As String)
            ' The setter applies the same rule before saving, so a blank entry stores Documents
            ' rather than an empty string.
            If String.IsNullOrEmpty(value.Trim()) Then
                value = "Documents"
            End If
            SetConfigurationSetting("DocFolderDefaultRootName", value.Trim)
        End Set
    End Property


    ''' <summary>
    ''' Tri-state cache for strongroom maintenance rights. It is filled on the first read and reused
    ''' for the rest of the process.
    ''' </summary>
    Private Shared mnCanMaintainStrongRoom As Integer
    Public Shared ReadOnly Property CanMaintainStrongRoom() As Boolean
        Get
            If mnCanMaintainStrongRoom = 0 Then
                ' IsSupervisor is compared with 0, the value of System.Windows.Visibility.Visible,
                ' which is the same test CanDestroyMatter spells out. Supervisors get the right
                ' without a database call.
                If KHSkin.IsSupervisor = 0 Then
                    mnCanMaintainStrongRoom = 1
                Else
                    ' Unlike the group checks below, this asks the CanMaintainStrongroom statement
                    ' and reads the result as an Integer. Only the value 1 grants the right; for
                    ' example, 0 or 2 both cache 2.
                    Dim nControl As Integer = DBCode.ExecuteScalarStayConnected("CanMaintainStrongroom", CurrentUser.msCurrentHandler)
                    If nControl = 1 Then
                        mnCanMaintainStrongRoom = 1
                    Else
                        mnCanMaintainStrongRoom = 2
                    End If
                End If
            End If

            If mnCanMaintainStrongRoom = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Tri-state cache for precedent rights, filled once and then reused, so group changes made
    ''' while the program runs are not seen by this getter.
    ''' </summary>
    Private Shared mnCanDoPrecedent As Integer
    Public Shared ReadOnly Property CanDoPrecedents() As Boolean
        Get
            If mnCanDoPrecedent = 0 Then
                ' nControl is a Boolean despite its prefix. The group-membership scalar is
                ' converted to Boolean by Visual Basic's implicit rules, so a numeric result
                ' counts as True when nonzero.
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    ' The group name literal is the only link to the database group, so it must
                    ' stay in step with the group's stored name.
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Precedents")
                End If
                If nControl Then
                    mnCanDoPrecedent = 1
                Else
                    mnCanDoPrecedent = 2
                End If
            End If

            If mnCanDoPrecedent = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same supervisor-or-group pattern as CanDoPrecedents, checking the Bank Details group. An
    ''' exception from the lookup propagates out of the getter and leaves the cache at 0.
    ''' </summary>
    Private Shared mnCanDoBankDetails As Integer
    Public Shared ReadOnly Property CanDoBankDetails() As Boolean
        Get
            If mnCanDoBankDetails = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Bank Details")
                End If
                If nControl Then
                    mnCanDoBankDetails = 1
                Else
                    mnCanDoBankDetails = 2
                End If
            End If

            If mnCanDoBankDetails = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the Document Assist group. The cached answer covers the whole process, not
    ''' just the current screen.
    ''' </summary>
    Private Shared mnCanDoDocAssist As Integer
    Public Shared ReadOnly Property CanDoDocAssist() As Boolean
        Get
            If mnCanDoDocAssist = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Document Assist")
                End If
                If nControl Then
                    mnCanDoDocAssist = 1
                Else
                    mnCanDoDocAssist = 2
                End If
            End If

            If mnCanDoDocAssist = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the Action Flow Setup group.
    ''' </summary>
    Private Shared mnCanDoActionFlowSetup As Integer
    Public Shared ReadOnly Property CanDoActionFlowSetup() As Boolean
        Get
            If mnCanDoActionFlowSetup = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Action Flow Setup")
                End If
                If nControl Then
                    mnCanDoActionFlowSetup = 1
                Else
                    mnCanDoActionFlowSetup = 2
                End If
            End If

            If mnCanDoActionFlowSetup = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the AML Approval group. Supervisors pass without the database being asked.
    ''' </summary>
    Private Shared mnCanDoAMLApproval As Integer
    Public Shared ReadOnly Property CanDoAMLApproval() As Boolean
        Get
            If mnCanDoAMLApproval = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "AML Approval")
                End If
                If nControl Then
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
    ''' Same pattern for the Maintain Client and Case details group.
    ''' </summary>
    Private Shared mnCanMaintainClientAndCaseDetails As Integer
    Public Shared ReadOnly Property CanMaintainClientAndCaseDetails() As Boolean
        Get
            If mnCanMaintainClientAndCaseDetails = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Maintain Client and Case details")
                End If
                If nControl Then
                    mnCanMaintainClientAndCaseDetails = 1
                Else
                    mnCanMaintainClientAndCaseDetails = 2
                End If
            End If

            If mnCanMaintainClientAndCaseDetails = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    'We can destroy a matter if we are a supervisor and the EnableDestroyMatter system Setting is set to True
    Public Shared ReadOnly Property CanDestroyMatter() As Boolean
        Get
            Dim blnCanDestroy As Boolean = False

            ' Not cached, so a change to the EnableDestroyMatter system setting applies on the
            ' next read. And does not short-circuit, so the system setting is read even for
            ' non-supervisors.
            If KHSkin.IsSupervisor = System.Windows.Visibility.Visible And KHCommonControls.CommonMethods.GetSystemSettingsBool("EnableDestroyMatter", False) Then
                blnCanDestroy = True
            End If
            Return blnCanDestroy
        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the Maintain Associate Types group, except that lookup errors are handled
    ''' below.
    ''' </summary>
    Private Shared mnCanMaintainAssociateTypes As Integer
    Public Shared ReadOnly Property CanMaintainAssociateTypes() As Boolean
        Get
            If mnCanMaintainAssociateTypes = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    ' A failing lookup is caught and leaves nControl False, so an error caches a
                    ' denial (2). In the sibling checks the exception propagates instead.
                    Try
                        nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Maintain Associate Types")
                    Catch

                    End Try
                End If
                If nControl Then
                    mnCanMaintainAssociateTypes = 1
                Else
                    mnCanMaintainAssociateTypes = 2
                End If
            End If

            If mnCanMaintainAssociateTypes = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Checks any handler code, not only the current one, with no supervisor bypass and no caching,
    ''' so every call goes to the database. TimeRecorder checks the same group for the current
    ''' handler and caches the answer.
    ''' </summary>
    Public Shared Function CanRecordTime(ByVal sHandlerCode As String) As Boolean
        Return DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", sHandlerCode, "Time Recorders")
    End Function

    ''' <summary>
    ''' Tri-state cache for time ledger maintenance, using the same supervisor-or-group pattern.
    ''' </summary>
    Private Shared mnCanMaintainTimeLedger As Integer
    Public Shared ReadOnly Property CanMaintainTimeLedger() As Boolean
        Get
            If mnCanMaintainTimeLedger = 0 Then


                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Time Ledger Maintenance")
                End If

                If nControl Then
                    mnCanMaintainTimeLedger = 1
                Else
                    mnCanMaintainTimeLedger = 2
                End If
            End If

            If mnCanMaintainTimeLedger = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property


    ''' <summary>
    ''' Same pattern for the Document Reproduction Maintenance group.
    ''' </summary>
    Private Shared mnCanMaintainDocumentReproduction As Integer
    Public Shared ReadOnly Property CanMaintainDocumentReproduction() As Boolean
        Get
            If mnCanMaintainDocumentReproduction = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Document Reproduction Maintenance")
                End If
                If nControl Then
                    mnCanMaintainDocumentReproduction = 1
                Else
                    mnCanMaintainDocumentReproduction = 2
                End If
            End If

            If mnCanMaintainDocumentReproduction = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the Non Modifiable Data group.
    ''' </summary>
    Private Shared mnCanChangeNonModifiableData As Integer
    Public Shared ReadOnly Property CanChangeNonModifiableData() As Boolean
        Get
            If mnCanChangeNonModifiableData = 0 Then
                Dim nControl As Boolean = False
                If KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Non Modifiable Data")
                End If
                If nControl Then
                    mnCanChangeNonModifiableData = 1
                Else
                    mnCanChangeNonModifiableData = 2
                End If
            End If

            If mnCanChangeNonModifiableData = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the Maintain Undertakings group.
    ''' </summary>
    Private Shared mnCanMaintainUndertakings As Integer
    Public Shared ReadOnly Property CanMaintainUndertakings() As Boolean
        Get
            If mnCanMaintainUndertakings = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Maintain Undertakings")
                End If
                If nControl Then
                    mnCanMaintainUndertakings = 1
                Else
                    mnCanMaintainUndertakings = 2
                End If
            End If

            If mnCanMaintainUndertakings = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the Uncomplete Actions group.
    ''' </summary>
    Private Shared mnCanUncompleteActions As Integer
    Public Shared ReadOnly Property CanUncompleteActions() As Boolean
        Get
            If mnCanUncompleteActions = 0 Then
                Dim nControl As Boolean = False
                If KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Uncomplete Actions")
                End If
                If nControl Then
                    mnCanUncompleteActions = 1
                Else
                    mnCanUncompleteActions = 2
                End If
            End If

            If mnCanUncompleteActions = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the Change Day Book Handler group. The property name and the group name
    ''' differ, so search by the literal when tracing it.
    ''' </summary>
    Private Shared mnCanChangeOtherHandlerDaybook As Integer
    Public Shared ReadOnly Property CanChangeOtherHandlerDaybook() As Boolean
        Get
            If mnCanChangeOtherHandlerDaybook = 0 Then
                Dim nControl As Boolean = False
                If KHSkins.KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Change Day Book Handler")
                End If
                If nControl Then
                    mnCanChangeOtherHandlerDaybook = 1
                Else
                    mnCanChangeOtherHandlerDaybook = 2
                End If
            End If

            If mnCanChangeOtherHandlerDaybook = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for editing other handlers' time entries. The group literal is a full sentence
    ''' and has to match it character for character.
    ''' </summary>
    Private Shared mnCanMaintainOtherHandlerTimeEntries As Integer
    Public Shared ReadOnly Property CanMaintainOtherHandlerTimeEntries() As Boolean
        Get
            If mnCanMaintainOtherHandlerTimeEntries = 0 Then
                Dim nControl As Boolean = False
                If KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Can maintain Time Entries belonging to others")
                End If
                If nControl Then
                    mnCanMaintainOtherHandlerTimeEntries = 1
                Else
                    mnCanMaintainOtherHandlerTimeEntries = 2
                End If
            End If

            If mnCanMaintainOtherHandlerTimeEntries = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the System Reports group.
    ''' </summary>
    Private Shared mnCanDoSystemReports As Integer
    Public Shared ReadOnly Property CanDoSystemReports() As Boolean
        Get
            If mnCanDoSystemReports = 0 Then
                Dim nControl As Boolean = False
                If KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "System Reports")
                End If
                If nControl Then
                    mnCanDoSystemReports = 1
                Else
                    mnCanDoSystemReports = 2
                End If
            End If

            If mnCanDoSystemReports = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the Accounts User group. Supervisors count as accounts users too.
    ''' </summary>
    Private Shared mnAccountsUser As Integer
    Public Shared ReadOnly Property AccountsUser() As Boolean
        Get
            If mnAccountsUser = 0 Then
                Dim nControl As Boolean = False
                If KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Accounts User")
                End If
                If nControl Then
                    mnAccountsUser = 1
                Else
                    mnAccountsUser = 2
                End If
            End If

            If mnAccountsUser = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Cached counterpart of CanRecordTime for the current handler. Unlike that function,
    ''' supervisors pass without a database call.
    ''' </summary>
    Private Shared mnTimeRecorder As Integer
    Public Shared ReadOnly Property TimeRecorder() As Boolean
        Get
            If mnTimeRecorder = 0 Then
                Dim nControl As Boolean = False
                If KHSkin.IsSupervisor = 0 Then
                    nControl = True
                Else
                    nControl = DBCode.ExecuteScalarStayConnected("HandlerIsAuthorisedToControlGroup", CurrentUser.msCurrentHandler, "Time Recorders")
                End If
                If nControl Then
                    mnTimeRecorder = 1
                Else
                    mnTimeRecorder = 2
                End If
            End If

            If mnTimeRecorder = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property


#Region "DebtLedgerPaymentOption"

#Region "Method"

    ''' <summary>
    ''' Calls dsDebtLedgerPaymentOptions_Init on every read before returning the Method table of the
    ''' shared dataset. Callers get that shared table itself, and Nothing if the dataset holds no
    ''' table of that name.
    ''' </summary>
    Public Shared ReadOnly Property DebtLedgerPaymentMethods As DataTable
        Get

            dsDebtLedgerPaymentOptions_Init()
            Return dsDebtLedgerPaymentOptions.Tables("Method")

        End Get
    End Property

    ''' <summary>
    ''' Nothing marks not loaded, and String.Empty marks loaded with no configured default, so an
    ''' empty configuration is not read again on each access.
    ''' </summary>
    Private Shared msDebtLedgerPaymentDefaultMethod As String

    Public Shared Property DebtLedgerPaymentDefaultMethod() As String
        Get
            If msDebtLedgerPaymentDefaultMethod Is Nothing Then
                Dim sDefaultMethod As String = GetConfigurationSetting("DebtLedgerPaymentDefaultMethod")
                msDebtLedgerPaymentDefaultMethod = String.Empty

                ' Taken together, these two checks mean a missing or empty setting leaves
                ' String.Empty in the cache.
                If sDefaultMethod IsNot Nothing Then

                    If Not String.IsNullOrEmpty(sDefaultMethod) Then
                        msDebtLedgerPaymentDefaultMethod = sDefaultMethod
                    End If

                End If
            End If

            Return msDebtLedgerPaymentDefaultMethod

        End Get
        Set(value As String)

            ' Visual Basic string comparison treats Nothing and an empty string as equal, so
            ' assigning an empty value before the getter has loaded writes nothing. Otherwise the
            ' cache and the configuration file are updated together. Assigning Nothing over a
            ' loaded value resets the cache, so the next read reloads it.
            If value <> msDebtLedgerPaymentDefaultMethod Then
                msDebtLedgerPaymentDefaultMethod = value
                SetConfigurationSetting("DebtLedgerPaymentDefaultMethod", value)
            End If

        End Set
    End Property

#End Region

#Region "Type"

    ''' <summary>
    ''' Same as DebtLedgerPaymentMethods but returns the Type table. The Init call runs on each read
    ''' here as well.
    ''' </summary>
    Public Shared ReadOnly Property DebtLedgerPaymentTypes As DataTable
        Get

            dsDebtLedgerPaymentOptions_Init()
            Return dsDebtLedgerPaymentOptions.Tables("Type")

        End Get
    End Property

    Private Shared msDebtLedgerPaymentDefaultType As String

    ''' <summary>
    ''' Default payment type, cached with the same Nothing-versus-empty rule as
    ''' DebtLedgerPaymentDefaultMethod.
    ''' </summary>
    Public Shared Property DebtLedgerPaymentDefaultType() As String
        Get
            If msDebtLedgerPaymentDefaultType Is Nothing Then
                Dim sDefaultType As String = GetConfigurationSetting("DebtLedgerPaymentDefaultType")
                msDebtLedgerPaymentDefaultType = String.Empty

                If sDefaultType IsNot Nothing Then

                    If Not String.IsNullOrEmpty(sDefaultType) Then
                        msDebtLedgerPaymentDefaultType = sDefaultType
                    End If

                End If
            End If

            Return msDebtLedgerPaymentDefaultType

        End Get
        Set(value As String)

            ' Same change-only write as the method default: an unchanged value does not touch the
            ' configuration file.
            If value <> msDebtLedgerPaymentDefaultType Then
                msDebtLedgerPaymentDefaultType = value
                SetConfigurationSetting("DebtLedgerPaymentDefaultType", value)
            End If

        End Set
    End Property

#End Region

#Region "Status"

    ''' <summary>
    ''' Returns the Status table, which the principal, costs and interest defaults below all draw
    ''' their values from.
    ''' </summary>
    Public Shared ReadOnly Property DebtLedgerPaymentStatuses As DataTable
        Get

            dsDebtLedgerPaymentOptions_Init()
            Return dsDebtLedgerPaymentOptions.Tables("Status")

        End Get
    End Property

#Region "Principal"

    Private Shared msDebtLedgerPaymentDefaultPrincipalStatus As String

    ''' <summary>
    ''' Default status for the principal part of a payment, cached as text with Nothing as the
    ''' unloaded marker.
    ''' </summary>
    Public Shared Property DebtLedgerPaymentDefaultPrincipalStatus() As String
        Get
            If msDebtLedgerPaymentDefaultPrincipalStatus Is Nothing Then
                Dim sDefaultPrincipalStatus As String = GetConfigurationSetting("DebtLedgerPaymentDefaultPrincipalStatus")
                msDebtLedgerPaymentDefaultPrincipalStatus = String.Empty

                If sDefaultPrincipalStatus IsNot Nothing Then

                    If Not String.IsNullOrEmpty(sDefaultPrincipalStatus) Then
                        msDebtLedgerPaymentDefaultPrincipalStatus = sDefaultPrincipalStatus
                    End If

                End If
            End If

            Return msDebtLedgerPaymentDefaultPrincipalStatus

        End Get
        Set(value As String)

            If value <> msDebtLedgerPaymentDefaultPrincipalStatus Then
                msDebtLedgerPaymentDefaultPrincipalStatus = value
                SetConfigurationSetting("DebtLedgerPaymentDefaultPrincipalStatus", value)
            End If

        End Set
    End Property

#End Region

#Region "Costs"

    Private Shared msDebtLedgerPaymentDefaultCostsStatus As String

    ''' <summary>
    ''' Default status for the costs part, loaded and saved exactly like the principal default but
    ''' under its own configuration key.
    ''' </summary>
    Public Shared Property DebtLedgerPaymentDefaultCostsStatus() As String
        Get
            If msDebtLedgerPaymentDefaultCostsStatus Is Nothing Then
                Dim sDefaultCostsStatus As String = GetConfigurationSetting("DebtLedgerPaymentDefaultCostsStatus")
                msDebtLedgerPaymentDefaultCostsStatus = String.Empty

                If sDefaultCostsStatus IsNot Nothing Then

                    If Not String.IsNullOrEmpty(sDefaultCostsStatus) Then
                        msDebtLedgerPaymentDefaultCostsStatus = sDefaultCostsStatus
                    End If

                End If
            End If

            Return msDebtLedgerPaymentDefaultCostsStatus

        End Get
        Set(value As String)

            If value <> msDebtLedgerPaymentDefaultCostsStatus Then
                msDebtLedgerPaymentDefaultCostsStatus = value
                SetConfigurationSetting("DebtLedgerPaymentDefaultCostsStatus", value)
            End If

        End Set
    End Property

#End Region

#Region "Interest"

    Private Shared msDebtLedgerPaymentDefaultInterestStatus As String

    ''' <summary>
    ''' Default status for the interest part, following the same load and save rules.
    ''' </summary>
    Public Shared Property DebtLedgerPaymentDefaultInterestStatus() As String
        Get
            If msDebtLedgerPaymentDefaultInterestStatus Is Nothing Then
                Dim sDefaultInterestStatus As String = GetConfigurationSetting("DebtLedgerPaymentDefaultInterestStatus")
                msDebtLedgerPaymentDefaultInterestStatus = String.Empty

                If sDefaultInterestStatus IsNot Nothing Then

                    If Not String.IsNullOrEmpty(sDefaultInterestStatus) Then
                        msDebtLedgerPaymentDefaultInterestStatus = sDefaultInterestStatus
                    End If

                End If
            End If

            Return msDebtLedgerPaymentDefaultInterestStatus

        End Get
        Set(value As String)

            If value <> msDebtLedgerPaymentDefaultInterestStatus Then
                msDebtLedgerPaymentDefaultInterestStatus = value
                SetConfigurationSetting("DebtLedgerPaymentDefaultInterestStatus", value)
            End If

        End Set
    End Property

#End Region

#End Region

#End Region

#Region "Timers"

    ''' <summary>
    ''' Shared WithEvents timers. Declaring them WithEvents lets Handles clauses bind to whichever
    ''' Timer instance is assigned to these fields.
    ''' </summary>
    Private Shared WithEvents mdtShowPopup As System.Windows.Forms.Timer
    Private Shared WithEvents mdtKeepNetworkAlive As System.Windows.Forms.Timer

#End Region

#Region "Other"
    ''' <summary>
    ''' Auto-implemented shared properties with no validation. They hold whatever a caller assigns
    ''' and start as Nothing, or 0 for PerformMoneyLaunderingCheck.
    ''' </summary>
    Public Shared Property msSamIni As String
    Public Shared Property msConsoleIni As String

    Public Shared Property msDocumentNamingMethod As String


    Public Shared Property PerformMoneyLaunderingCheck() As Short

#End Region

#Region "Allow Users To Change Others Action Due Date (Option)"

    ''' <summary>
    ''' Caches the raw setting text. Nothing marks unloaded, and a missing or empty setting is
    ''' cached as False.
    ''' </summary>
    Private Shared msAllowUsersChangeOthersActionDueDate As String

    Public Shared ReadOnly Property AllowUsersChangeOthersActionDueDate() As Boolean
        Get
            If msAllowUsersChangeOthersActionDueDate Is Nothing Then
                Dim sAllowUsersChangeOthersActionDueDate As String = GetConfigurationSetting("AllowUsersChangeOthersActionDueDate")
                msAllowUsersChangeOthersActionDueDate = "False"
                If sAllowUsersChangeOthersActionDueDate IsNot Nothing Then

                    If Not String.IsNullOrEmpty(sAllowUsersChangeOthersActionDueDate) Then
                        msAllowUsersChangeOthersActionDueDate = sAllowUsersChangeOthersActionDueDate
                    End If

                End If
            End If

            Dim bAllow As Boolean
            ' TryParse ignores case and surrounding whitespace, so true or ' TRUE ' allow the
            ' change. Anything unparsable, such as Yes or 1, leaves bAllow False.
            Boolean.TryParse(msAllowUsersChangeOthersActionDueDate, bAllow)
            ' Assigning to the property name inside its own getter sets the return value in Visual
            ' Basic. It does not call a setter, and this property has none.
            AllowUsersChangeOthersActionDueDate = bAllow
        End Get

    End Property

#End Region

End Class
