Imports System.IO
Imports System.Runtime.InteropServices
Imports EvlavelData
Imports System.Timers

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class QuaraLio
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents moTimer As Timers.Timer
    ''' <summary>
    ''' Refreshed from the registry on every tick, and False until the first tick reads it.
    ''' </summary>
    Private mbDebugMode As Boolean = False
    ''' <summary>
    ''' Holds the sync process started last. It is kept between ticks so that a new one is not
    ''' started while it still runs.
    ''' </summary>
    Private moSyncProcess As Process = Nothing

    <DllImport("advapi32.dll", EntryPoint:="SetServiceStatus", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function SetServiceStatus(handle As IntPtr, ByRef serviceStatus As ServiceStatus) As Boolean
    End Function

    ''' <summary>
    ''' These values are the Win32 SERVICE_* state codes and are passed to the Service Control
    ''' Manager unchanged.
    ''' </summary>
    Public Enum ServiceState
        SERVICE_STOPPED = 1
        SERVICE_START_PENDING = 2
        SERVICE_STOP_PENDING = 3
        SERVICE_RUNNING = 4
        SERVICE_CONTINUE_PENDING = 5
        SERVICE_PAUSE_PENDING = 6
        SERVICE_PAUSED = 7
    End Enum

    ''' <summary>
    ''' This is passed by reference to SetServiceStatus, so its layout and field order must follow
    ''' the Win32 SERVICE_STATUS structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure ServiceStatus
        Public dwServiceType As Integer
        Public dwCurrentState As ServiceState
        Public dwControlsAccepted As Integer
        Public dwWin32ExitCode As Integer
        Public dwServiceSpecificExitCode As Integer
        Public dwCheckPoint As Integer
        Public dwWaitHint As Integer
    End Structure

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New QuaraLio}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim FENDAREXSyncEventLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog()
        CType(FENDAREXSyncEventLog, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'FENDAREXSyncEventLog
        '
        FENDAREXSyncEventLog.Log = "FENDAREXSyncEventsLog"
        FENDAREXSyncEventLog.Source = "QuaraLio"
        '
        'QuaraLio
        '
        Me.ServiceName = "QuaraLio"
        CType(FENDAREXSyncEventLog, System.ComponentModel.ISupportInitialize).EndInit()
        Monitor.ServiceEventLog = FENDAREXSyncEventLog

    End Sub


    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim bSuccess As Boolean
        Dim sSuccessMessage As String
        Dim oKHData As KHData
        Dim sSAMToUse As String
        Dim oServiceStatus As ServiceStatus
        Dim sSqlVar As String
        Dim oDS As DataSet
        Dim bValid As Boolean

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException

        Try
            ' Logging the start is allowed to fail, and the Try keeps a log problem from stopping
            ' the start.
            WriteEventLogEntry("Evlavel File Sharing Service Starting", EventLogEntryType.Information)
        Catch ex As Exception
            'do nothing, this is just to try to record when the Service starts, which is flaky - may be to do with permissions on creating a log, or having sterted a previous version of this service so that permission already exists
        End Try


        'set Service Status Pending
        oServiceStatus = New ServiceStatus()
        ' START_PENDING with a wait hint of 100000 ms (100 seconds) tells the Service Control
        ' Manager to allow time for the database and folder checks before treating the start as
        ' hung.
        oServiceStatus.dwCurrentState = ServiceState.SERVICE_START_PENDING
        oServiceStatus.dwWaitHint = 100000

        Try
            SetServiceStatus(Me.ServiceHandle, oServiceStatus)
        Catch ex As DllNotFoundException
            'advapi32 is Windows' own: where it is missing (Mono), the start goes on without telling the Service Control Manager
        End Try

        'get the Evlavel Data object
        oKHData = Nothing
        Try
            oKHData = New KHData()
            ' KHData connects on first use: the connection is made here, so that KHErrorCode tells of it.
            Dim oConnection As OleDb.OleDbConnection = oKHData.EvlavelConnection

        Catch ex As Exception
            'write the exception to the Event Log
            WriteEventLogEntry("Failed to establish Connection to Evlavel database: " & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)

            'stop the service
            Try
                ' The ExitCode set before Stop is what the Service Control Manager reports for
                ' this stop.
                ExitCode = 4313
                Me.Stop()
                Exit Sub

            Catch
                'must not call Stop() without loop because it will set a status of Stop Pending
                End
            End Try
        End Try

        If oKHData Is Nothing Then
            WriteEventLogEntry("System did not create a Evlavel Data Connection. No errors were raised.", EventLogEntryType.Error)

            Try
                ExitCode = 4313
                Me.Stop()
                Exit Sub

            Catch
                'must not call Stop() without loop because it will set a status of Stop Pending
                End
            End Try
        End If

        ' A positive KHErrorCode means KHData reported an error. The report below collects the
        ' console and sam.ini locations so the log shows which paths the service account could not
        ' reach. Each probe has its own Try so that one failure doesn't hide the others.
        If oKHData.KHErrorCode > 0 Then
            'something has gone wrong in KHData
            sSuccessMessage = oKHData.KHErrorCode.ToString()

            If (oKHData.KHError IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(oKHData.KHError)) Then
                sSuccessMessage &= " - " & oKHData.KHError.Trim
            End If

            sSuccessMessage &= vbCrLf & "Console: "

            Try
                If oKHData.EvlavelConsole Is Nothing Then
                    sSuccessMessage &= " NOT PRESENT"
                ElseIf String.IsNullOrEmpty(oKHData.EvlavelConsole) Then
                    sSuccessMessage &= " BLANK"
                Else
                    sSuccessMessage &= " " & oKHData.EvlavelConsole
                    sSuccessMessage &= vbCrLf & "Console Exists: "
                    Try
                        If System.IO.File.Exists(oKHData.EvlavelConsole) Then
                            sSuccessMessage &= "True"
                        Else
                            sSuccessMessage &= "False"
                        End If
                    Catch ex As Exception
                        sSuccessMessage &= "Error trying to establish Console existence - " & ex.Message
                    End Try
                End If
            Catch
                sSuccessMessage &= " UNABLE TO ESTABLISH"

            End Try

            sSuccessMessage &= vbCrLf & "EXE Path: "
            Try
                If oKHData.EvlavelExePath Is Nothing Then
                    sSuccessMessage &= " NOT PRESENT"
                ElseIf String.IsNullOrEmpty(oKHData.EvlavelExePath) Then
                    sSuccessMessage &= " BLANK"
                Else
                    sSuccessMessage &= " " & oKHData.EvlavelExePath
                    sSuccessMessage &= vbCrLf & "SAM Exists: "
                    ' sam.ini is looked for in EvlavelExePath first, then in the folder of this
                    ' service's own file. An empty result means neither location has it.
                    sSAMToUse = System.IO.Path.Combine(oKHData.EvlavelExePath, "sam.ini")
                    Try
                        If System.IO.File.Exists(sSAMToUse) Then
                            sSuccessMessage &= "True"
                            sSuccessMessage &= vbCrLf & "SAM: " & sSAMToUse
                        Else
                            Dim oGuideUri As Uri
                            oGuideUri = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
                            sSAMToUse = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oGuideUri.LocalPath), "sam.ini")
                            If Not System.IO.File.Exists(sSAMToUse) Then
                                sSAMToUse = String.Empty
                            End If
                            If String.IsNullOrEmpty(sSAMToUse) Then
                                sSuccessMessage &= "False"
                            Else
                                sSuccessMessage &= "True"
                                sSuccessMessage &= vbCrLf & "SAM: " & sSAMToUse
                            End If
                        End If
                    Catch ex As Exception
                        sSuccessMessage &= "Error trying to establish SAM existence - " & ex.Message
                    End Try
                End If
            Catch
                sSuccessMessage &= " UNABLE TO ESTABLISH"

            End Try
            sSuccessMessage &= vbCrLf & vbCrLf & "Please check the ""Log On As"" values for this Service and ensure that you are using Credentials that have full access to the Evlavel Application and the Database from this machine's location"

            WriteEventLogEntry(sSuccessMessage, EventLogEntryType.Error)

            'stop the service
            Try
                ExitCode = 1003
                Me.Stop()
                Exit Sub

            Catch
                'must not call Stop() without loop because it will set a status of Stop Pending
                End
            End Try
        End If

        'normal checks

        bSuccess = True

        'success messages to raise
        '1 - whether a Connection was successfully made to the Database, uses KHData.EvlavelConnection
        '2 - whether Console is present, uses KHData.EvlavelConsole - done not only here but also prior to every Console run
        '3 - whether SAM is present, uses KHData.EvlavelExePath (and then try to see if sam.ini is present)
        '4 - whether the Database Server is present, uses KHData.EvlavelServer
        '5 - whether the Database name is present, uses KHData.EvlavelDatabase


        With oKHData

            If .EvlavelConnection Is Nothing Then
                sSuccessMessage = "Connection to the Database failed. No connection object" & vbCrLf & vbCrLf
            Else
                'Does this check, following from the NEvent article:
                'This line would be unnecessary if you create the connection and open it in the same place in your code, but in this example you will open it in multiple places, so a check must be done to ensure the connection is open before you try to query the database.
                Try
                    ' Open is attempted only if the connection isn't already open. The second
                    ' State test catches an Open that returns without leaving the connection open.
                    If .EvlavelConnection.State <> ConnectionState.Open Then
                        .EvlavelConnection.Open()
                    End If

                    If .EvlavelConnection.State <> ConnectionState.Open Then
                        sSuccessMessage = "Connection to the Database failed. Database left in State: " & .EvlavelConnection.State.ToString & vbCrLf & vbCrLf
                    Else
                        sSuccessMessage = "Connection to the Database succeeded" & vbCrLf & vbCrLf
                    End If
                Catch ex As Exception
                    sSuccessMessage = "Failed to check Database Connection State: " & ex.Message & vbCrLf & vbCrLf
                End Try
            End If


            sSuccessMessage &= "Console: " & .EvlavelConsole & vbCrLf

            ' This is the same sam.ini lookup as in the error report above; here it only feeds the
            ' Information entry.
            sSAMToUse = System.IO.Path.Combine(.EvlavelExePath, "sam.ini")
            If Not System.IO.File.Exists(sSAMToUse) Then
                Dim oGuideUri As Uri
                oGuideUri = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
                sSAMToUse = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oGuideUri.LocalPath), "sam.ini")
                If Not System.IO.File.Exists(sSAMToUse) Then
                    sSAMToUse = String.Empty
                End If
            End If

            sSuccessMessage &= "SAM: " & sSAMToUse & vbCrLf
            sSuccessMessage &= "Server: " & .EvlavelServer & vbCrLf
            sSuccessMessage &= "Database: " & .EvlavelDatabase & vbCrLf

            'raise them all as an Information Success message in the Event Log
            WriteEventLogEntry(sSuccessMessage, EventLogEntryType.Information)


            Try
                ' The folder check needs an open connection. If the connection failed above, that
                ' is only reported in the Information entry, and the service still starts.
                If (.EvlavelConnection IsNot Nothing) AndAlso (.EvlavelConnection.State = ConnectionState.Open) Then
                    'connection is still open, check that we can access the folders

                    sSqlVar = ResCode.GetSQLStatement("Folders")
                    oDS = Nothing
                    Try
                        oDS = DBCode.FillDataSetFromSQLStatement(.EvlavelConnection, sSqlVar)
                    Catch ex As Exception
                        ' A failed folder query is only logged. It does not clear bSuccess, so the
                        ' service still starts.
                        WriteEventLogEntry("Unable to execute SQL Statement" & vbCrLf & sSqlVar & vbCrLf & vbCrLf & ex.Message, EventLogEntryType.Information)
                    End Try
                    If oDS IsNot Nothing Then
                        ' No table, no Folder column or no rows means nothing is checked, and
                        ' bSuccess stays True.
                        If (oDS.Tables IsNot Nothing) AndAlso (oDS.Tables.Count > 0) AndAlso (oDS.Tables(0).Columns IsNot Nothing) AndAlso
                                oDS.Tables(0).Columns.Contains("Folder") AndAlso (oDS.Tables(0).Rows IsNot Nothing) AndAlso (oDS.Tables(0).Rows.Count > 0) Then
                            ' Every row is checked even after a failure, so the log lists all
                            ' unreachable folders before the service stops.
                            For Each tmpRow As DataRow In oDS.Tables(0).Rows
                                bValid = False
                                Try
                                    ' Directory.Exists returns False instead of throwing when the
                                    ' folder can't be reached or the service account lacks
                                    ' permission. Access problems are therefore reported as "does
                                    ' not exist".
                                    bValid = System.IO.Directory.Exists(tmpRow("Folder").ToString.Trim)
                                    If Not bValid Then
                                        bSuccess = False
                                        WriteEventLogEntry("Error trying to access folder: " & tmpRow("Folder").ToString.Trim & " - Folder does not exist", EventLogEntryType.Error)
                                    End If

                                Catch ex As Exception
                                    ' If even reading the Folder value fails, a general message is
                                    ' written instead.
                                    Try
                                        WriteEventLogEntry("Error trying to access folder: " & tmpRow("Folder").ToString.Trim & " - " & ex.Message, EventLogEntryType.Error)
                                    Catch
                                        WriteEventLogEntry("Error trying to access folders. Please check UNCAlias table and SCWPFolder in SystemConfig", EventLogEntryType.Error)
                                    End Try
                                    bSuccess = False

                                End Try

                            Next

                        End If
                        Try
                            oDS.Dispose()
                        Catch
                        End Try
                    End If
                    ' The folder check is the last use of the connection in OnStart, so it is
                    ' closed here and KHData is disposed next.
                    .CloseConnection()
                End If
            Catch
            End Try

            Try
                .Dispose()

            Catch
            End Try

            'dispose of oKHData
            oKHData = Nothing

        End With

        ' Any unreachable folder stops the service before the timer is ever created.
        If Not bSuccess Then
            'write to Event Log here
            WriteEventLogEntry("The Service is unable to access the Network locations that it needs to access in order to perform the functionality required. Please review previous messages in this Event Log for further details" & vbCrLf & vbCrLf &
                               "Please ensure that the necessary Network locations can be reached from this Machine, and that the ""Log On As"" values for this Service are using Credentials that are able to access these locations when running as a Service", EventLogEntryType.Error)


            'stop the service
            Try
                ExitCode = 1003
                Me.Stop()
                Exit Sub

            Catch
                'must not call Stop() without loop because it will set a status of Stop Pending
                End
            End Try
        End If

        Try
            'only set the timer if started successfully
            moTimer = New Timers.Timer(1000)
            moTimer.Enabled = True
            moTimer.Start()

        Catch ex As Exception
            'write the exception to the Event Log
            WriteEventLogEntry("Failed to set Evlavel File Sharing Service timer: " & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)

            Me.Stop()
            Exit Sub

        End Try

        'On Success
        WriteEventLogEntry("Evlavel File Sharing Service Started", EventLogEntryType.Information)

        MyBase.OnStart(args)

    End Sub

    Protected Overrides Sub OnStop()
        WriteEventLogEntry("Evlavel File Sharing Service Stopped", EventLogEntryType.Information)

        MyBase.OnStop()

    End Sub

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()

        'don't autolog the starts and stops, we'll log that ourselves
        AutoLog = False
    End Sub

    Protected Overrides Sub OnPause()
        If mbDebugMode Then
            WriteEventLogEntry("Evlavel File Sharing Service Paused - before disposing FSW", EventLogEntryType.Information)
        End If

        WriteEventLogEntry("Evlavel File Sharing Service Paused", EventLogEntryType.Information)

        MyBase.OnPause()

        If mbDebugMode Then
            WriteEventLogEntry("Evlavel File Sharing Service Paused - after MyBase.OnPause", EventLogEntryType.Information)
        End If
    End Sub

    Protected Overrides Sub OnContinue()
        If mbDebugMode Then
            WriteEventLogEntry("Evlavel File Sharing Service OnContinue (START)", EventLogEntryType.Information)
        End If

        Try

        Catch ex As Exception
            If mbDebugMode Then
                WriteEventLogEntry("Evlavel File Sharing Service OnContinue - Error Restarting FSW" & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)
            End If

        End Try

        WriteEventLogEntry("Evlavel File Sharing Service Restarted", EventLogEntryType.Information)

        MyBase.OnContinue()

        If mbDebugMode Then
            WriteEventLogEntry("Evlavel File Sharing Service OnContinue - After MyBase.OnContinue", EventLogEntryType.Information)
        End If

    End Sub


    Protected Overrides Sub OnShutdown()
        If mbDebugMode Then
            WriteEventLogEntry("Evlavel File Sharing Service OnShutDown (START)", EventLogEntryType.Information)
        End If

        WriteEventLogEntry("Evlavel File Sharing Service Shutdown", EventLogEntryType.Information)

        MyBase.OnShutdown()

        If mbDebugMode Then
            WriteEventLogEntry("Evlavel File Sharing Service OnShutDown After MyBase.OnShutDown()", EventLogEntryType.Information)
        End If
    End Sub

    ''' <summary>
    ''' Logs the exception, then stops with ExitCode 13816. If Stop itself throws, End ends the
    ''' process.
    ''' </summary>
    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Try
            WriteEventLogEntry("Unhandled Exception in Evlavel File Sharing Service:" & vbCrLf & vbCrLf & e.ExceptionObject.ToString, EventLogEntryType.Error)
            WriteEventLogEntry("Evlavel File Sharing Service was terminated", EventLogEntryType.Information)
        Catch
        End Try

        'Close down the Service
        Try
            ExitCode = 13816
            Me.Stop()

        Catch ex As Exception
            End

        End Try

    End Sub

    ''' <summary>
    ''' Thread exceptions get the same handling as CurrentDomain_UnhandledException.
    ''' </summary>
    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        Try
            WriteEventLogEntry("ThreadException in Evlavel File Sharing Service:" & vbCrLf & vbCrLf & e.Exception.ToString, EventLogEntryType.Error)
            WriteEventLogEntry("Evlavel File Sharing Service was terminated", EventLogEntryType.Information)
        Catch
        End Try

        'Close down the Service
        Try
            ExitCode = 13816
            Me.Stop()

        Catch
            End

        End Try

    End Sub

    Private Sub moTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles moTimer.Elapsed
        Dim oRegKey As Microsoft.Win32.RegistryKey
        Dim sRegValue As String
        Dim nIndexPosn As Integer
        Dim sModulePath As String

        oRegKey = Nothing
        Dim sName As String
        Dim sPath As String

        ' The timer is stopped and discarded first so that no second Elapsed can start while this
        ' run is working. The next tick only comes from the new Timer created further down in this
        ' method.
        moTimer.Stop()
        moTimer.Enabled = False
        moTimer.Dispose()
        moTimer = Nothing

        Try
            ' A failure here stops the service with ExitCode 1010, and the timer has already been
            ' discarded at this point.
            oRegKey = GetKHSyncServiceRegistryKey()
        Catch ex As Exception
            Monitor.WriteEventLogEntry("Error reading Current User's software\Evlavel\KHSyncService Registry Key", EventLogEntryType.Error)

            'stop the service
            Try
                ExitCode = 1010
                Me.Stop()
                Exit Sub

            Catch
                'must not call Stop() without loop because it will set a status of Stop Pending
                End
            End Try

        End Try

        'check that the Registry Key is present
        If oRegKey Is Nothing Then
            Monitor.WriteEventLogEntry("Current User's software\Evlavel\KHSyncServices Registry Key returned Nothing", EventLogEntryType.Error)

            'stop the service
            Try
                ExitCode = 1010
                Me.Stop()
                Exit Sub

            Catch
                'must not call Stop() without loop because it will set a status of Stop Pending
                End
            End Try
        End If

        sRegValue = String.Empty
        Try
            If oRegKey IsNot Nothing Then
                ' A missing or empty DebugMode is written back as "False" so the value exists for
                ' an administrator to edit. Any value other than "True" leaves debug mode off.
                sRegValue = CStr(oRegKey.GetValue("DebugMode", String.Empty))
                If sRegValue = String.Empty Then
                    oRegKey.SetValue("DebugMode", "False", Microsoft.Win32.RegistryValueKind.String)

                    'Return the value just set
                    sRegValue = "False"
                End If
            End If

        Catch

        End Try

        ' This is read on every tick, so a registry change takes effect on the next run without a
        ' restart. Only changes of state are logged.
        If sRegValue = "True" Then
            'debug mode
            If Not mbDebugMode Then
                WriteEventLogEntry("Activating Debug Mode", EventLogEntryType.Information)
                mbDebugMode = True
            End If
        Else
            If mbDebugMode Then
                WriteEventLogEntry("Deactivating Debug Mode", EventLogEntryType.Information)
                mbDebugMode = False
            End If
        End If


        'first check that we haven't got a Process open
        If moSyncProcess IsNot Nothing Then
            ' At most one sync process exists at a time. A finished one is disposed and replaced;
            ' a running one only reschedules the check.
            If moSyncProcess.HasExited Then
                moSyncProcess.Dispose()
                moSyncProcess = Nothing
            Else
                'don't set the timer to run again until the previous process run is complete
                moTimer = New Timers.Timer(600000)
                moTimer.Enabled = True
                moTimer.Start()
                Exit Sub
            End If
        End If

        'then we haven't got a Process open, proceed to open
        sName = String.Empty
        sPath = String.Empty
        Try
            'module name
            sName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
            If String.IsNullOrEmpty(sName) Then
                sName = ""
            End If
            ' GetName().ToString() gives the full display name ("Name, Version=..., Culture=...,
            ' PublicKeyToken=..."). Cutting at the first comma leaves the simple name.
            If sName.IndexOf(",") >= 0 Then
                sName = sName.Substring(0, sName.IndexOf(","))
            End If

            'module path
            Dim oGuideUri As Uri
            ' CodeBase is a file URI; LocalPath turns it into a plain file path.
            oGuideUri = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            sPath = oGuideUri.LocalPath

            'chop off the filename and assume that the Sync program is a called FENDAREXSync.exe
            nIndexPosn = sPath.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
            If nIndexPosn >= 0 Then
                sPath = sPath.Substring(0, nIndexPosn + 1) & "FENDAREXSync.exe"
            End If

        Catch ex As Exception
            'not to worry
        End Try

        ' When no path is found, no new Timer is created in either mode, so no further ticks
        ' follow until the service is started again.
        If String.IsNullOrEmpty(sPath) Then
            If mbDebugMode Then
                WriteEventLogEntry("No path found for FENDAREXSync.exe", EventLogEntryType.Information)
                Exit Sub
            End If
        Else
            If mbDebugMode Then
                WriteEventLogEntry("FENDAREXSync.exe Path: " & sPath, EventLogEntryType.Information)
            End If

            ' Process.Start returns Nothing when no new process is started. moSyncProcess then
            ' stays Nothing and the next tick tries again.
            Try
                moSyncProcess = Process.Start(sPath)
            Catch ex As Exception
                WriteEventLogEntry("Failed to start " & sPath & ": " & vbCrLf & vbCrLf & ex.ToString & vbCrLf & ex.Message, EventLogEntryType.Error)
            End Try

            'finally, set timer
            'don't set the timer to run again until the previous process run is complete
            moTimer = New Timers.Timer(600000)
            moTimer.Enabled = True
            moTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Registry.CurrentUser is the hive of the account the service logs on as, so the setting
    ''' belongs to the "Log On As" account. Missing Evlavel and KHSyncService keys are created.
    ''' Returns Nothing, after logging, when any level can't be opened or created.
    ''' </summary>
    Public Shared Function GetKHSyncServiceRegistryKey() As Microsoft.Win32.RegistryKey
        Dim oCurrentUserKey As Microsoft.Win32.RegistryKey
        Dim oEvlavelKey As Microsoft.Win32.RegistryKey
        Dim oKHSyncServiceKey As Microsoft.Win32.RegistryKey


        oCurrentUserKey = Nothing
        Try
            ' Opened for read/write down the subtree, so the caller can SetValue on the key this
            ' returns.
            oCurrentUserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            oCurrentUserKey = Nothing
        End Try

        'check that the Registry Key is present
        If oCurrentUserKey Is Nothing Then
            WriteEventLogEntry("Reading Current User's software Registry Key returned Nothing", EventLogEntryType.Error)
            Return Nothing
        End If

        oEvlavelKey = Nothing
        Try
            oEvlavelKey = oCurrentUserKey.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software\Evlavel Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            oEvlavelKey = Nothing
        End Try

        ' OpenSubKey returns Nothing when the key is missing. A read failure also ends up here and
        ' falls back to creating the key.
        If oEvlavelKey Is Nothing Then
            'it's not there, create it
            Try
                oEvlavelKey = oCurrentUserKey.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                WriteEventLogEntry("Error creating Current User's software\Evlavel Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
                oEvlavelKey = Nothing
            End Try

        End If

        'check that the Registry Key is present
        If oEvlavelKey Is Nothing Then
            WriteEventLogEntry("Reading Current User's software\Evlavel Registry Key returned Nothing", EventLogEntryType.Error)
            Return Nothing
        End If

        oKHSyncServiceKey = Nothing
        Try
            oKHSyncServiceKey = oEvlavelKey.OpenSubKey("KHSyncService", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software\Evlavel\KHSyncServices Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            oKHSyncServiceKey = Nothing
        End Try

        If oKHSyncServiceKey Is Nothing Then
            'create it
            Try
                oKHSyncServiceKey = oEvlavelKey.CreateSubKey("KHSyncService", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                WriteEventLogEntry("Error creating Current User's software\Evlavel\KHSyncServices Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
                oKHSyncServiceKey = Nothing
            End Try
        End If

        Return oKHSyncServiceKey
    End Function

End Class
