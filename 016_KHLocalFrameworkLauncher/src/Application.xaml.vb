' Starts a locally installed DorreRa.exe after bringing its folder up to date from a network copy
' and, when asked, pointing its sam.ini at a chosen SQL Server database. Application_Startup does
' all the work in a fixed order: it reads the local folder and network executable paths from the
' per-user registry key built by GetAppRegistryKey, shows ApplicationSettings when they do not
' check out, and compares the two executables with GetFileVersion. When they differ it ends
' running DorreRa and BelnoRen processes and calls DoUpdate, which mirrors the network folder
' while writing progress into the shared oProg window. It then adjusts settings through an
' EvlavelData.KHData instance and the local sam.ini, read and written by GetSAMValue and
' SetSAMValue, can scan for servers and databases, and finally starts the local executable and
' shuts itself down. The Shared helpers quote XPath literals, pick an OLE DB provider for the
' master connection and clear window style bits.
Imports System.Windows
Imports Microsoft.Win32

Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Lower-cased full path of this launcher's own assembly, set first thing in
    ''' Application_Startup. DoUpdate compares each lower-cased target path against it to skip the
    ''' running launcher file, so it must be set before DoUpdate runs.
    ''' </summary>
    Private sMe As String
    ''' <summary>
    ''' Window style bits from the Windows API; each Disable helper removes exactly one of them from
    ''' the value read through GWL_Style.
    ''' </summary>
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_SYSMENU As Integer = &H80000
    ''' <summary>
    ''' Index passed to GetWindowLong and SetWindowLong to select the window style value.
    ''' </summary>
    Private Const GWL_Style As Integer = (-16)
    ''' <summary>
    ''' Progress window shared by Application_Startup and DoUpdate. DoUpdate writes its rFolder and
    ''' rFile text directly, so Startup must create and show it before the first DoUpdate call; it
    ''' stays Nothing when no update is needed.
    ''' </summary>
    Private oProg As ProgressWindow

    ''' <summary>
    ''' Ansi user32 entry points that read and write a window's style value; the Disable helpers
    ''' call them with the handle from WindowInteropHelper.
    ''' </summary>
    Private Declare Ansi Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal prmlngWindowHandle As Integer, ByVal prmlngIndex As Integer) As Integer

    Private Declare Ansi Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    ''' <summary>
    ''' Reads one key from an INI file into a caller-supplied buffer and returns the number of
    ''' characters copied; GetSAMValue supplies a 256-space string as that buffer.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" ( _
            ByVal lpSectionName As String, _
            ByVal lpKeyName As String, _
            ByVal lpDefault As String, _
            ByVal lpReturnedString As String, _
            ByVal nSize As Int32, _
            ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Writes one key into an INI file, adding the section or key as needed; SetSAMValue uses it
    ''' for sam.ini.
    ''' </summary>
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" ( _
            ByVal sSection As String, _
            ByVal sKeyName As String, _
            ByVal lpString As String, _
            ByVal lpFileName As String) As Boolean

    ''' <summary>
    ''' Runs the whole launch sequence. Every Exit Sub is preceded by Shutdown, and the handler ends
    ''' with Shutdown too, so the launcher never stays open once this handler has returned normally.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        Dim oKHLocal As RegistryKey = Nothing
        Dim sLocalDorreRa As String = String.Empty
        Dim sNetworkDorreRa As String = String.Empty
        Dim bPromptForDatabase As Boolean = False
        Dim sDatabaseList As String = String.Empty
        Dim bLocalExists As Boolean = False
        Dim bNetworkExists As Boolean = False
        Dim nMajorLocal As Integer
        Dim nMinorLocal As Integer
        Dim nBuildLocal As Integer
        Dim nRevisionLocal As Integer
        ' Stays Nothing, the smallest Date, when GetFileVersion cannot read the local file, which
        ' makes any readable network file count as newer.
        Dim dModifyDateLocal As Date
        Dim nMajorNetwork As Integer
        Dim nMinorNetwork As Integer
        Dim nBuildNetwork As Integer
        Dim nRevisionNetwork As Integer
        ' Stays Nothing when the network file cannot be read, which turns off the date part of the
        ' update test.
        Dim dModifyDateNetwork As Date
        ' Declared as Object, so EvlavelConsole, GetConsoleValue, SetConsoleValue and Dispose are
        ' resolved late, at run time, on the KHData instance created through reflection.
        Dim oKHData As Object
        Dim sExeName As String
        Dim sLocalSAM As String
        Dim sNetworkSAM As String
        Dim bShowAddDatabase As Boolean
        Dim sNewDB As String
        Dim oDatabaseXml As Xml.XmlDocument
        Dim oDatabases As Xml.XmlElement

        'Get the path to this file
        sMe = Reflection.Assembly.GetExecutingAssembly.Location.ToLower

        'Get Registry Key
        Try
            ' A failure to open or create the key is swallowed here; the Nothing check below then
            ' ends the application, because all settings are read from and saved back to this key.
            oKHLocal = Me.GetAppRegistryKey
        Catch
        End Try

        If oKHLocal Is Nothing Then
            Me.Shutdown()
            Exit Sub
        End If

        'Get values from registry if any exist
        Try
            ' Each value is read in its own Try, so one missing or unreadable value keeps its
            ' default without skipping the others.
            sLocalDorreRa = oKHLocal.GetValue("LocalDorreRa", String.Empty).ToString
        Catch
        End Try
        Try
            sNetworkDorreRa = oKHLocal.GetValue("NetworkDorreRa", String.Empty).ToString
        Catch
        End Try
        Try
            ' The stored text is converted with CType; text that does not parse as a Boolean
            ' throws and leaves the default False.
            bPromptForDatabase = CType(oKHLocal.GetValue("PromptForDatabase", "False").ToString, Boolean)
        Catch
        End Try
        Try
            ' XML list saved by an earlier run, shaped as a Databases root holding database
            ' elements with default, server, database and displayname attributes.
            sDatabaseList = oKHLocal.GetValue("DatabaseList", String.Empty).ToString
        Catch
        End Try

        'Test the registry settings
        If String.IsNullOrEmpty(sLocalDorreRa) Then
            bLocalExists = False
        Else
            Try
                ' The local setting names a folder, so Directory.Exists is used; the network
                ' setting names the executable itself, so File.Exists is used below.
                bLocalExists = IO.Directory.Exists(sLocalDorreRa)
            Catch
            End Try
        End If
        If String.IsNullOrEmpty(sNetworkDorreRa) Then
            bNetworkExists = False
        Else
            Try
                bNetworkExists = IO.File.Exists(sNetworkDorreRa)
            Catch
            End Try
        End If
        ' If either path fails, ApplicationSettings is shown and the paths it returns replace both
        ' registry values before they are checked again.
        If Not bLocalExists Or Not bNetworkExists Then
            'Prompt for settings
            Dim oAppSettings As New ApplicationSettings
            Dim oResult As Boolean? = oAppSettings.ShowDialog
            ' ShowDialog returns a Boolean?, and VB treats Nothing as False in an If, so a
            ' cancelled or closed dialog ends the application.
            If oResult Then
                sLocalDorreRa = oAppSettings.LocalLocation
                sNetworkDorreRa = oAppSettings.NetworkLocation
            Else
                Me.Shutdown()
                Exit Sub
            End If
            oAppSettings = Nothing
        End If

        'Validate locations
        bLocalExists = False
        bNetworkExists = False
        If String.IsNullOrEmpty(sLocalDorreRa) Then
            bLocalExists = False
        Else
            Dim nLocation As Integer = 0
            Try
                ' The local setting must be a folder, so a trailing \DorreRa.exe is removed
                ' ignoring case. For example, C:\App\DorreRa.exe becomes C:\App.
                nLocation = sLocalDorreRa.ToLower.LastIndexOf("\dorrera.exe")
                'verify that DorreRa.exe is not specified (sometimes it is)
                If nLocation > -1 Then
                    sLocalDorreRa = sLocalDorreRa.Substring(0, nLocation)
                End If
            Catch
            End Try
            Try
                bLocalExists = IO.Directory.Exists(sLocalDorreRa)
            Catch
            End Try
        End If
        If String.IsNullOrEmpty(sNetworkDorreRa) Then
            bNetworkExists = False
        Else
            Try
                ' The network setting must be the full executable path. For example, X:\Share
                ' becomes X:\Share\DorreRa.exe.
                If sNetworkDorreRa.ToLower.LastIndexOf("\dorrera.exe") < 0 Then
                    'verify that DorreRa.exe is actually specified
                    If sNetworkDorreRa.Substring(sNetworkDorreRa.Length - 1) <> "\" Then
                        sNetworkDorreRa = sNetworkDorreRa & "\"
                    End If
                    sNetworkDorreRa = sNetworkDorreRa & "DorreRa.exe"
                End If
            Catch
            End Try
            Try
                bNetworkExists = IO.File.Exists(sNetworkDorreRa)
            Catch
            End Try
        End If
        ' Unlike the first test, a failure here shows a message and exits instead of prompting
        ' again, so at most one settings dialog appears per start.
        If Not bLocalExists Or Not bNetworkExists Then
            MsgBox("Your local application settings are invalid. This program will now exit.", MsgBoxStyle.Exclamation, "Cannot launch Evlavel")
            Me.Shutdown()
            Exit Sub
        End If
        Try
            'verify that DorreRa.exe is actually specified
            If sNetworkDorreRa.ToLower.LastIndexOf("\dorrera.exe") < 0 Then
                If sNetworkDorreRa.Substring(sNetworkDorreRa.Length - 1) <> "\" Then
                    sNetworkDorreRa = sNetworkDorreRa & "\"
                End If
                sNetworkDorreRa = sNetworkDorreRa & "DorreRa.exe"
            End If
        Catch
        End Try

        ' The cleaned paths are written back, so the next start passes the first test without
        ' showing ApplicationSettings as long as both still exist.
        oKHLocal.SetValue("LocalDorreRa", sLocalDorreRa)
        oKHLocal.SetValue("NetworkDorreRa", sNetworkDorreRa)

        'See if we need to do an update
        GetFileVersion(sNetworkDorreRa, nMajorNetwork, nMinorNetwork, nBuildNetwork, nRevisionNetwork, dModifyDateNetwork)
        GetFileVersion(IO.Path.Combine(sLocalDorreRa, "DorreRa.exe"), nMajorLocal, nMinorLocal, nBuildLocal, nRevisionLocal, dModifyDateLocal)
        If nMajorLocal <> nMajorNetwork Or _
           nMinorLocal <> nMinorNetwork Or _
           nBuildLocal <> nBuildNetwork Or _
           nRevisionLocal <> nRevisionNetwork Or _
           (dModifyDateLocal < dModifyDateNetwork And dModifyDateNetwork <> Nothing) Then
            ' Running DorreRa and BelnoRen processes are killed so their files are not
            ' locked during the copy. Each Kill and Dispose has its own Try, so one failure does
            ' not stop the rest.
            Dim aProcesses() As Process = Nothing
            Try
                aProcesses = Process.GetProcessesByName("DorreRa")
            Catch
            End Try
            If Not aProcesses Is Nothing Then
                If aProcesses.Count > 0 Then
                    For nProc As Integer = 0 To aProcesses.Count - 1
                        Try
                            aProcesses(nProc).Kill()
                        Catch
                        End Try
                        Try
                            aProcesses(nProc).Dispose()
                        Catch
                        End Try
                    Next
                End If
            End If
            aProcesses = Nothing
            Try
                aProcesses = Process.GetProcessesByName("BelnoRen")
            Catch
            End Try
            If Not aProcesses Is Nothing Then
                If aProcesses.Count > 0 Then
                    For nProc As Integer = 0 To aProcesses.Count - 1
                        Try
                            aProcesses(nProc).Kill()
                        Catch
                        End Try
                        Try
                            aProcesses(nProc).Dispose()
                        Catch
                        End Try
                    Next
                End If
            End If
            aProcesses = Nothing

            ' Shown Topmost and without ShowDialog, so DoUpdate can change its text while the copy
            ' runs on this same thread.
            oProg = New ProgressWindow
            oProg.Topmost = True
            oProg.Show()
            ' Invoking the empty DummySub at Render priority makes the dispatcher first process
            ' queued work of that priority and higher, so the progress window is drawn before the
            ' blocking copy starts.
            Dispatcher.Invoke(Sub() DummySub(), System.Windows.Threading.DispatcherPriority.Render)

            ' After a failed update the local DorreRa.exe is deleted, so the next start finds it
            ' missing, sees a version difference and copies again rather than launching a partly
            ' updated folder.
            If Not DoUpdate(sNetworkDorreRa, sLocalDorreRa) Then
                'try to delete the DorreRa.exe file 
                Try
                    Try
                        ' Setting Normal clears a read-only flag so Delete can remove the file;
                        ' its own Try lets Delete still be tried if this step fails.
                        IO.File.SetAttributes(IO.Path.Combine(sLocalDorreRa, "DorreRa.exe"), IO.FileAttributes.Normal)
                    Catch
                    End Try
                    IO.File.Delete(IO.Path.Combine(sLocalDorreRa, "DorreRa.exe"))
                Catch
                End Try
                Try
                    oProg.Close()
                Catch
                End Try
                Try
                    oProg = Nothing
                Catch
                End Try
                Me.Shutdown()
                Exit Sub
            End If
        End If
        Try
            ' oProg exists only when an update ran, so it is checked for Nothing and for being
            ' loaded before Close.
            If Not oProg Is Nothing Then
                If oProg.IsLoaded Then
                    oProg.Close()
                End If
            End If
        Catch
        End Try
        Try
            oProg = Nothing
        Catch
        End Try

        'Setup and launch
        Dim oAssembly As Reflection.Assembly = Reflection.Assembly.LoadFile(IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "EvlavelData.dll"))
        oKHData = Nothing
        oKHData = oAssembly.CreateInstance("EvlavelData.KHData")

        'verify that the Evlavel Console exists
        sExeName = String.Empty
        Try
            ' EvlavelConsole is read late-bound; any failure, including a missing member, is
            ' swallowed and leaves sExeName empty, which selects the recovery branch below.
            If IO.File.Exists(oKHData.EvlavelConsole.ToString) Then
                sExeName = oKHData.EvlavelConsole.ToString
            End If
        Catch
        End Try
        ' With no console found, the network DorreRa.exe runs once and the launcher waits for
        ' it to exit. KHData is then recreated and checked once more. A second failure exits.
        If String.IsNullOrEmpty(sExeName) Then
            oKHData.Dispose()
            oKHData = Nothing
            'this probably means we have an out of date installation
            'run the Framework once in network mode to redo the local installation
            Dim oStartInfo As New ProcessStartInfo
            oStartInfo.FileName = sNetworkDorreRa
            oStartInfo.UseShellExecute = False
            ' Runs the network executable directly, without the shell, and blocks this handler
            ' until it exits.
            Dim oProc As Process = Process.Start(oStartInfo)
            oProc.WaitForExit()
            oProc.Dispose()
            'try again to setup
            oKHData = oAssembly.CreateInstance("EvlavelData.KHData")
            Try
                If IO.File.Exists(oKHData.EvlavelConsole.ToString) Then
                    sExeName = oKHData.EvlavelConsole.ToString
                End If
            Catch
            End Try
            If String.IsNullOrEmpty(sExeName) Then
                Me.Shutdown()
                Exit Sub
            End If
        End If

        'Manually set the local path settings 
        If oKHData.GetConsoleValue("console", "Path") <> sLocalDorreRa Then
            oKHData.SetConsoleValue("console", "Path", sLocalDorreRa)
        End If
        If oKHData.GetConsoleValue("console", "ExePath") <> sLocalDorreRa Then
            oKHData.SetConsoleValue("console", "ExePath", sLocalDorreRa)
        End If

        'get the sam paths
        sLocalSAM = IO.Path.Combine(sLocalDorreRa, "sam.ini")
        ' sam.ini is expected beside the network executable; GetDirectoryName strips the file
        ' name, so X:\Share\DorreRa.exe gives X:\Share\sam.ini.
        sNetworkSAM = IO.Path.Combine(IO.Path.GetDirectoryName(sNetworkDorreRa), "sam.ini")

        Try
            ' The network sam.ini is copied only when the local one is missing, so local database
            ' settings survive later starts; DoUpdate likewise copies .ini files only when absent.
            If Not IO.File.Exists(sLocalSAM) Then
                IO.File.Copy(sNetworkSAM, sLocalSAM)
            End If
            ' Checked again in case the copy produced nothing; any exception from Exists or Copy,
            ' such as a missing network sam.ini, also ends the application.
            If Not IO.File.Exists(sLocalSAM) Then
                Me.Shutdown()
                Exit Sub
            End If
        Catch ex As Exception
            Me.Shutdown()
            Exit Sub
        End Try

        bShowAddDatabase = False
        sNewDB = String.Empty
        oDatabases = Nothing
        ' This document lives for the rest of the handler: the prompt dialog receives it, and both
        ' the add branch and the default branch below read, change or save it.
        oDatabaseXml = New Xml.XmlDocument
        If bPromptForDatabase Then
            If Not String.IsNullOrEmpty(sDatabaseList) Then
                'Load the database list from the registry if it exists
                oDatabaseXml.LoadXml(sDatabaseList)
                ' Selecting from the document itself finds only a root element named Databases.
                oDatabases = oDatabaseXml.SelectSingleNode("Databases")
            Else
                'Otherwise, create it and add the current SAM settings
                oDatabases = oDatabaseXml.CreateElement("Databases")
                oDatabaseXml.AppendChild(oDatabases)

                ' Seeds a new list from the database section of the local sam.ini, making the
                ' current server and database the default entry, with the database name as its
                ' display name.
                Dim sServer As String = GetSAMValue(sLocalSAM, "database", "server")
                Dim sDatabase As String = GetSAMValue(sLocalSAM, "database", "database")
                ' An empty or * database name adds no entry, leaving an empty Databases element
                ' for the dialog.
                Select Case sDatabase
                    Case String.Empty, "*"
                        'No point in adding it
                    Case Else
                        Dim oXElement As Xml.XmlElement = oDatabaseXml.CreateElement("database")
                        oDatabases.AppendChild(oXElement)
                        Dim oXAttrib As Xml.XmlAttribute = oDatabaseXml.CreateAttribute("default")
                        oXAttrib.Value = "True"
                        oXElement.Attributes.SetNamedItem(oXAttrib)
                        oXAttrib = oDatabaseXml.CreateAttribute("server")
                        oXAttrib.Value = sServer
                        oXElement.Attributes.SetNamedItem(oXAttrib)
                        oXAttrib = oDatabaseXml.CreateAttribute("database")
                        oXAttrib.Value = sDatabase
                        oXElement.Attributes.SetNamedItem(oXAttrib)
                        oXAttrib = oDatabaseXml.CreateAttribute("displayname")
                        oXAttrib.Value = sDatabase
                        oXElement.Attributes.SetNamedItem(oXAttrib)
                End Select
            End If
            Dim oPFD As New PromptForDatabase
            ' The dialog gets this same XmlDocument object, so any change it makes is what the
            ' code below reads.
            oPFD.oDatabases = oDatabaseXml
            Dim oResult As Boolean? = oPFD.ShowDialog
            ' Cancelling ends the application. PromptAgain False turns the prompt off for later
            ' starts, and NewDatabase selects the server scan below, using NewDatabaseName as the
            ' display name of the new entry.
            If oResult Then
                If Not oPFD.PromptAgain Then
                    oKHLocal.SetValue("PromptForDatabase", "False")
                End If
                bShowAddDatabase = oPFD.NewDatabase
                If bShowAddDatabase Then
                    sNewDB = oPFD.NewDatabaseName
                End If
            Else
                Me.Shutdown()
                Exit Sub
            End If
        End If

        If bShowAddDatabase Then
            Dim oDataSet As DataTable = Nothing
            Try
                ' Asks the network for visible SQL Server instances; the returned table has
                ' ServerName and InstanceName columns, and any failure leaves oDataSet Nothing so
                ' the scan yields no servers.
                oDataSet = System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources
            Catch ex As Exception

            End Try
            Dim oServers As New List(Of SQLServer)
            If Not oDataSet Is Nothing Then
                If Not oDataSet.Rows Is Nothing Then
                    If oDataSet.Rows.Count > 0 Then
                        For nRow As Integer = 0 To oDataSet.Rows.Count - 1
                            Dim oServer As New SQLServer
                            oServer.Server = oDataSet.Rows(nRow).Item("ServerName").ToString
                            oServer.Instance = oDataSet.Rows(nRow).Item("InstanceName").ToString
                            oServers.Add(oServer)
                        Next
                    End If
                End If
                oDataSet.Dispose()
                oDataSet = Nothing
            End If
            Dim oSelServer As SQLServer = Nothing
            Dim oSelDB As SQLDatabase = Nothing
            ' With no servers found the rest is skipped and the launch goes on with sam.ini
            ' unchanged; one server is taken without asking; several open SelectServerDialog,
            ' whose cancel ends the application.
            If oServers.Count > 0 Then
                If oServers.Count = 1 Then
                    oSelServer = oServers(0)
                Else
                    Dim oSS As New SelectServerDialog(oServers)
                    oSS.ShowDialog()
                    If oSS.Cancelled Then
                        oSS = Nothing
                        Me.Shutdown()
                        Exit Sub
                    End If
                    oSelServer = oSS.SelectedServer
                    oSS = Nothing
                End If
            End If
            If Not oSelServer Is Nothing Then
                Dim sConnectionString As String = ""
                Dim sProviderString As String = ""
                ' Fills the connection string for the master database; it stays empty when no
                ' known OLE DB provider is registered, and opening then fails below.
                GetMasterConnectionString(oSelServer.Server, oSelServer.Instance, sConnectionString, sProviderString)
                Dim oObjectConnection As New OleDb.OleDbConnection
                ' A failed open disposes the connection and sets it to Nothing, which skips the
                ' database query and leaves oSelDB Nothing, so sam.ini is not changed.
                Try
                    oObjectConnection.ConnectionString = sConnectionString
                    oObjectConnection.Open()
                Catch
                    If Not oObjectConnection Is Nothing Then
                        Try
                            oObjectConnection.Dispose()
                        Catch
                        End Try
                        oObjectConnection = Nothing
                    End If
                End Try
                Dim oKHDBs As New List(Of SQLDatabase)
                If Not oObjectConnection Is Nothing Then
                    If oObjectConnection.State = ConnectionState.Open Then
                        Dim oCommand As OleDb.OleDbCommand = Nothing
                        Dim sSQL As String = ""
                        Dim oAdapter As OleDb.OleDbDataAdapter = Nothing
                        Dim oDBList As DataTable = Nothing
                        oCommand = oObjectConnection.CreateCommand
                        oCommand.CommandType = CommandType.Text
                        ' Lists every database on the server; each name is then tested for a
                        ' casemaster table.
                        oCommand.CommandText = "SELECT DB.[name] FROM master.sys.databases DB"
                        Try
                            oAdapter = New OleDb.OleDbDataAdapter
                            oAdapter.SelectCommand = oCommand
                            ' AddWithKey and Passthrough let Fill build the table's columns from
                            ' the result itself, so the name column exists without a prepared
                            ' schema.
                            oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                            oAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                            oDBList = New DataTable
                            oAdapter.Fill(oDBList)
                        Catch ex As Exception
                            Try
                                oAdapter.Dispose()
                            Catch
                            End Try
                            Try
                                oCommand.Dispose()
                            Catch
                            End Try
                        End Try
                        If Not oDBList Is Nothing Then
                            If Not oDBList.Rows Is Nothing Then
                                Dim nRow As Integer = 0
                                Dim oThisTable As DataTable = Nothing
                                ' For each database a batch returns one row whose
                                ' IsEvlavelDatabase is 1 when that database's sys.tables holds a
                                ' casemaster table, otherwise 0.
                                While nRow < oDBList.Rows.Count
                                    oCommand = oObjectConnection.CreateCommand
                                    oCommand.CommandType = CommandType.Text
                                    sSQL = ""
                                    sSQL &= "IF EXISTS"
                                    sSQL &= vbCrLf & "  (SELECT TOP 1 1"
                                    ' Closing brackets in the name are doubled so it stays a
                                    ' single bracketed identifier; a database named a]b is written
                                    ' as [a]]b].
                                    sSQL &= vbCrLf & "     FROM [" & oDBList.Rows(nRow).Item("name").ToString.Replace("]", "]]") & "].[sys].[tables] [T]"
                                    sSQL &= vbCrLf & "    WHERE [T].[name] = 'casemaster')"
                                    sSQL &= vbCrLf & "  BEGIN"
                                    sSQL &= vbCrLf & "    SELECT 1 AS [IsEvlavelDatabase]"
                                    sSQL &= vbCrLf & "  END"
                                    sSQL &= vbCrLf & "ELSE"
                                    sSQL &= vbCrLf & "  BEGIN"
                                    sSQL &= vbCrLf & "    SELECT 0 AS [IsEvlavelDatabase]"
                                    sSQL &= vbCrLf & "  END"
                                    oCommand.CommandText = sSQL
                                    oAdapter = Nothing
                                    Try
                                        oAdapter = New OleDb.OleDbDataAdapter
                                        oAdapter.SelectCommand = oCommand
                                        oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                        oAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                                        ' A new table is made for each database, so a Fill that
                                        ' throws leaves an empty table, which the Rows.Count test
                                        ' below skips.
                                        oThisTable = New DataTable
                                        oAdapter.Fill(oThisTable)
                                    Catch ex As Exception
                                        Try
                                            oAdapter.Dispose()
                                        Catch
                                        End Try
                                        Try
                                            oCommand.Dispose()
                                        Catch
                                        End Try
                                    End Try
                                    If Not oThisTable Is Nothing Then
                                        If Not oThisTable.Rows Is Nothing Then
                                            If oThisTable.Rows.Count > 0 Then
                                                ' Only a 1 in the first row adds the database, and
                                                ' its name is taken from the outer list, not from
                                                ' the check result.
                                                If CType(oThisTable.Rows(0).Item("IsEvlavelDatabase"), Integer) = 1 Then
                                                    Dim oDB As New SQLDatabase
                                                    oDB.Name = oDBList.Rows(nRow).Item("name").ToString
                                                    oKHDBs.Add(oDB)
                                                End If
                                            End If
                                        End If
                                        ' Disposed and set to Nothing on each pass, so the next
                                        ' database starts with no leftover result.
                                        oThisTable.Dispose()
                                        oThisTable = Nothing
                                    End If
                                    nRow += 1
                                End While
                            End If
                            oDBList.Dispose()
                        End If
                    End If
                    If Not oKHDBs Is Nothing Then
                        If oKHDBs.Count > 0 Then
                            ' One matching database is taken without asking; several open
                            ' SelectDatabaseDialog. Cancelling that dialog, unlike the server
                            ' dialog, does not exit: oSelDB stays Nothing and the launch goes on
                            ' with sam.ini unchanged.
                            If oKHDBs.Count = 1 Then
                                oSelDB = oKHDBs(0)
                            Else
                                Dim oDBS As New SelectDatabaseDialog(oKHDBs)
                                oDBS.ShowDialog()
                                If Not oDBS.Cancelled Then
                                    oSelDB = oDBS.SelectedDatabase
                                End If
                                oDBS = Nothing
                            End If
                        End If
                    End If
                End If
                If Not oSelDB Is Nothing Then
                    'save the settings
                    If Not String.IsNullOrEmpty(oSelServer.Instance) Then
                        SetSAMValue(sLocalSAM, "database", "server", oSelServer.Server & "\" & oSelServer.Instance)
                    Else
                        SetSAMValue(sLocalSAM, "database", "server", oSelServer.Server)
                    End If
                    SetSAMValue(sLocalSAM, "database", "database", oSelDB.Name)
                    ' An entry is added only when no database element already has this display
                    ' name; XPathLiteral quotes sNewDB so quote characters in it stay inside the
                    ' literal.
                    If oDatabases.SelectNodes("database[@displayname=" & XPathLiteral(sNewDB) & "]").Count = 0 Then
                        'add this database to the list and save it
                        Dim oAttrib As Xml.XmlAttribute
                        ' The first entry marked default="True" is set to False before the new
                        ' entry is added, so the new one becomes the default on the next prompt.
                        If Not oDatabases.SelectSingleNode("database[@default=" & Chr(34) & "True" & Chr(34) & "]") Is Nothing Then
                            oAttrib = oDatabases.SelectSingleNode("database[@default=" & Chr(34) & "True" & Chr(34) & "]").Attributes.GetNamedItem("default")
                            oAttrib.Value = "False"
                        End If

                        Dim oNewDB As Xml.XmlElement = oDatabaseXml.CreateElement("database")
                        oDatabases.AppendChild(oNewDB)
                        oAttrib = oDatabaseXml.CreateAttribute("default")
                        oAttrib.Value = "True"
                        oNewDB.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oDatabaseXml.CreateAttribute("server")
                        If Not String.IsNullOrEmpty(oSelServer.Instance) Then
                            oAttrib.Value = oSelServer.Server & "\" & oSelServer.Instance
                        Else
                            oAttrib.Value = oSelServer.Server
                        End If
                        oNewDB.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oDatabaseXml.CreateAttribute("database")
                        oAttrib.Value = oSelDB.Name
                        oNewDB.Attributes.SetNamedItem(oAttrib)
                        oAttrib = oDatabaseXml.CreateAttribute("displayname")
                        oAttrib.Value = sNewDB
                        oNewDB.Attributes.SetNamedItem(oAttrib)
                        'save the database list
                        oKHLocal.SetValue("DatabaseList", oDatabaseXml.OuterXml)
                    End If
                End If
                ' The connection is closed and disposed whether or not a database was chosen.
                If Not oObjectConnection Is Nothing Then
                    Try
                        oObjectConnection.Close()
                    Catch
                    End Try
                    Try
                        oObjectConnection.Dispose()
                    Catch
                    End Try
                    oObjectConnection = Nothing
                End If
            End If
        Else
            ' Without a new database, whichever entry is marked default="True" after the prompt is
            ' written into sam.ini, and the list is saved to the registry, including a list seeded
            ' from sam.ini on this start.
            If bPromptForDatabase Then
                If oDatabases Is Nothing Then
                    oDatabases = oDatabaseXml.SelectSingleNode("Databases")
                End If
                Dim oCheck As Xml.XmlElement = oDatabases.SelectSingleNode("database[@default=" & Chr(34) & "True" & Chr(34) & "]")
                If Not oCheck Is Nothing Then
                    Dim oAttrib As Xml.XmlAttribute
                    ' The server attribute is copied as stored, so a value like DB01\SQLEXPRESS
                    ' keeps its instance part.
                    oAttrib = oCheck.Attributes.GetNamedItem("server")
                    SetSAMValue(sLocalSAM, "database", "server", oAttrib.Value)
                    oAttrib = oCheck.Attributes.GetNamedItem("database")
                    SetSAMValue(sLocalSAM, "database", "database", oAttrib.Value)
                    'save the database list
                    oKHLocal.SetValue("DatabaseList", oDatabaseXml.OuterXml)
                End If
            End If
        End If

        'start the evlavel
        Dim oStart As New ProcessStartInfo
        ' The local copy is started without the shell, and the launcher shuts down at once without
        ' waiting for it.
        oStart.FileName = IO.Path.Combine(sLocalDorreRa, "DorreRa.exe")
        oStart.UseShellExecute = False
        Process.Start(oStart)
        Me.Shutdown()
    End Sub

    ''' <summary>
    ''' This opens or creates HKCU\Software\Evlavel\&lt;name&gt; with write access. The name is the
    ''' assembly's full name up to the first comma, for example "KHLocalFrameworkLauncher,
    ''' Version=..." gives KHLocalFrameworkLauncher. It returns Nothing if any level cannot be
    ''' opened or created.
    ''' </summary>
    Friend Shared Function GetAppRegistryKey() As RegistryKey
        Dim sAppName As String = ""

        Try
            sAppName = Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            ' If the name has no comma, IndexOf gives -1 and Substring throws; the exception is
            ' swallowed and sAppName keeps the whole name read on the line before.
            sAppName = sAppName.Substring(0, sAppName.IndexOf(","))
        Catch ex As Exception

        End Try
        ' Unknown is used only when reading the assembly name itself failed.
        If String.IsNullOrEmpty(sAppName) Then
            sAppName = "Unknown"
        End If

        'HKEY_CURRENT_USER\Software\Evlavel\{Application Name}
        Dim oSoftware As RegistryKey = Nothing
        Try
            ' Each level is opened first and created only when opening throws or returns Nothing,
            ' so existing keys and their values are kept.
            oSoftware = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oSoftware Is Nothing Then
            Try
                oSoftware = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oSoftware Is Nothing Then Return Nothing
        Dim oEvlavel As RegistryKey = Nothing
        Try
            oEvlavel = oSoftware.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oEvlavel Is Nothing Then
            Try
                oEvlavel = oSoftware.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oEvlavel Is Nothing Then Return Nothing
        Dim oApp As RegistryKey = Nothing
        Try
            oApp = oEvlavel.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oApp Is Nothing Then
            Try
                oApp = oEvlavel.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oApp Is Nothing Then Return Nothing
        ' The returned key stays open for writing; Application_Startup keeps it for the whole
        ' launch and saves paths, the prompt flag and the database list through it.
        Return oApp
    End Function

    Private Sub GetFileVersion(ByVal sPath As String, ByRef nMajor As Integer, ByRef nMinor As Integer, ByRef nBuild As Integer, ByRef nRevision As Integer, ByRef dModifyDate As Date)
        nMajor = 0
        nMinor = 0
        nBuild = 0
        nRevision = 0
        dModifyDate = Nothing

        Dim oFVInfo As FileVersionInfo = Nothing
        Try
            If Not IO.File.Exists(sPath) Then
                ' Leaving here skips the FileInfo step as well, so every output keeps its reset
                ' value.
                Exit Sub
            End If
            oFVInfo = FileVersionInfo.GetVersionInfo(sPath)
        Catch
        End Try

        Dim oFileInfo As IO.FileInfo = Nothing
        Try
            oFileInfo = New IO.FileInfo(sPath)
        Catch
        End Try

        ' The date is set only when version information was read, so a file whose version could
        ' not be read keeps a Nothing date even if it exists.
        If Not oFVInfo Is Nothing Then
            nMajor = oFVInfo.FileMajorPart
            nMinor = oFVInfo.FileMinorPart
            nBuild = oFVInfo.FileBuildPart
            ' FilePrivatePart is the fourth part of the file version, for example 7 in 4.2.0.7.
            nRevision = oFVInfo.FilePrivatePart
            If Not oFileInfo Is Nothing Then
                dModifyDate = oFileInfo.LastWriteTime
            End If
        End If

    End Sub

    ''' <summary>
    ''' Copies newer files from a network folder into a local folder and recurses into subfolders,
    ''' creating them locally as needed. It returns False as soon as a non-.ini file fails, and each
    ''' caller level passes that False straight up, so one error stops the whole update.
    ''' </summary>
    Private Function DoUpdate(ByVal sNetworkDorreRa As String, ByVal sLocalDorreRa As String) As Boolean
        oProg.rFolder.Text = sLocalDorreRa
        oProg.rFile.Text = String.Empty
        ' Flushes rendering so the new folder name shows before the folder is listed.
        Dispatcher.Invoke(Sub() DummySub(), System.Windows.Threading.DispatcherPriority.Render)

        ' At the top level the executable name is removed to get its folder; recursive calls pass
        ' folder paths, which are used unchanged unless they contain that text.
        If sNetworkDorreRa.ToLower.IndexOf("\dorrera.exe") > -1 Then
            sNetworkDorreRa = IO.Path.GetDirectoryName(sNetworkDorreRa)
        End If

        'we'll assume all paths come into this as valid, otherwise it wouldn't have gotten here
        Dim oDirs As IEnumerable(Of String) = IO.Directory.EnumerateDirectories(sNetworkDorreRa)
        ' Only this folder's own files and subfolders are listed; deeper levels are handled by the
        ' recursion at the end.
        Dim oFiles As IEnumerable(Of String) = IO.Directory.EnumerateFiles(sNetworkDorreRa)

        'loop the files
        For Each sFile As String In oFiles
            oProg.rFile.Text = sFile
            Dispatcher.Invoke(Sub() DummySub(), System.Windows.Threading.DispatcherPriority.Render)

            'set up some variables that change on a per-file basis
            Dim sExt As String = String.Empty
            ' .ini files skip the date and version test and are copied only when missing locally,
            ' so local settings such as sam.ini are kept.
            Dim bCheckDate As Boolean = True
            Try
                sExt = IO.Path.GetExtension(sFile).ToLower
            Catch
            End Try
            If sExt = ".ini" Then
                bCheckDate = False
            Else
                bCheckDate = True
            End If
            Dim sTargetFile As String = IO.Path.Combine(sLocalDorreRa, IO.Path.GetFileName(sFile))

            'check to make sure we aren't copying over our current app
            If bCheckDate Then
                ' The launcher's own file is skipped because it is running; the comparison is on
                ' lower-cased full paths, so it only matches when the target folder is the
                ' launcher's folder.
                If sTargetFile.ToLower <> sMe Then
                    'check to see if the network file is newer than our current file
                    Try
                        ' GetLastWriteTime returns a fixed early placeholder time for a missing
                        ' local file, so a file that exists only on the network is copied by this
                        ' date test.
                        Dim dModifyNetwork As Date = IO.File.GetLastWriteTime(sFile)
                        Dim dModifyLocal As Date = IO.File.GetLastWriteTime(sTargetFile)
                        If dModifyNetwork > dModifyLocal Then
                            IO.File.Copy(sFile, sTargetFile, True)
                        Else
                            Dim oFVNetwork As FileVersionInfo = Nothing
                            Dim oFVLocal As FileVersionInfo = Nothing
                            oFVNetwork = FileVersionInfo.GetVersionInfo(sFile)
                            oFVLocal = FileVersionInfo.GetVersionInfo(sTargetFile)
                            If Not oFVNetwork Is Nothing AndAlso Not oFVLocal Is Nothing Then
                                If oFVNetwork.FileMajorPart > oFVLocal.FileMajorPart Then
                                    IO.File.Copy(sFile, sTargetFile, True)
                                ElseIf oFVNetwork.FileMajorPart >= oFVLocal.FileMajorPart Then
                                    If oFVNetwork.FileMinorPart > oFVLocal.FileMinorPart Then
                                        IO.File.Copy(sFile, sTargetFile, True)
                                    ElseIf oFVNetwork.FileMinorPart >= oFVLocal.FileMinorPart Then
                                        If oFVNetwork.FileBuildPart > oFVLocal.FileBuildPart Then
                                            IO.File.Copy(sFile, sTargetFile, True)
                                        ElseIf oFVNetwork.FileBuildPart >= oFVLocal.FileBuildPart Then
                                            If oFVNetwork.FilePrivatePart > oFVLocal.FilePrivatePart Then
                                                IO.File.Copy(sFile, sTargetFile, True)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Any failure in the date test, the version read or the copy shows the
                        ' file pair with the exception message and aborts the update with False.
                        MsgBox("error copying " & sFile & " to " & sTargetFile & vbCrLf & ex.Message, MsgBoxStyle.OkOnly, "error")
                        Return False
                    End Try
                End If
            Else
                ' Errors while copying an .ini file are ignored and the loop goes on.
                Try
                    If Not IO.File.Exists(sTargetFile) Then
                        IO.File.Copy(sFile, sTargetFile, False)
                    End If
                Catch
                End Try
            End If
        Next

        ' Subfolders are processed after all files of this folder; each gets a local folder of the
        ' same name before the recursive call fills it.
        For Each sDir As String In oDirs
            'get the new paths
            Dim sTargetPath As String = IO.Path.Combine(sLocalDorreRa, IO.Path.GetFileName(sDir))

            'Create the target path if it doesn't exist
            If Not IO.Directory.Exists(sTargetPath) Then
                IO.Directory.CreateDirectory(sTargetPath)
            End If

            'recursively run through the subdirectories
            If Not DoUpdate(sDir, sTargetPath) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Does nothing; it is the delegate passed to Dispatcher.Invoke at Render priority so pending
    ''' drawing happens before long work continues.
    ''' </summary>
    Public Shared Sub DummySub()

    End Sub

    ''' <summary>
    ''' XPath 1.0 string literals cannot escape quotes, so the value is wrapped in whichever quote
    ''' it lacks. With both kinds present it is split at each double quote and joined with concat:
    ''' a"b'c becomes concat("a", '"', "b'c").
    ''' </summary>
    Private Shared Function XPathLiteral(ByVal sValue As String) As String
        If Not sValue.Contains(ControlChars.Quote) Then Return ControlChars.Quote & sValue & ControlChars.Quote
        If Not sValue.Contains("'") Then Return "'" & sValue & "'"
        Return "concat(" & ControlChars.Quote & sValue.Replace(ControlChars.Quote, ControlChars.Quote & ", '" & ControlChars.Quote & "', " & ControlChars.Quote) & ControlChars.Quote & ")"
    End Function

    ''' <summary>
    ''' Clears WS_MINIMIZEBOX from the window style. OR-ing the bit in before subtracting it removes
    ''' exactly that bit whether or not it was set, so a style of &amp;HCF0000 becomes &amp;HCD0000.
    ''' </summary>
    Public Shared Sub DisableMinimizeButton(ByVal oWin As Window)
        Dim oHelper As Interop.WindowInteropHelper = New Interop.WindowInteropHelper(oWin)
        ' The window needs a native handle first; WindowInteropHelper.Handle is zero until the
        ' window's source has been created.
        Dim nHandle As IntPtr = oHelper.Handle

        'Get the window's current style based upon its handle
        Dim nStyle As Integer = GetWindowLong(nHandle, GWL_Style)
        nStyle = nStyle Or WS_MINIMIZEBOX
        nStyle = nStyle - WS_MINIMIZEBOX
        'Set the windows style
        SetWindowLong(nHandle, GWL_Style, nStyle)
    End Sub

    ''' <summary>
    ''' Same bit clearing for WS_MAXIMIZEBOX: &amp;H10000 is OR-ed in and then subtracted, so
    ''' &amp;HCF0000 becomes &amp;HCE0000 and other bits stay as they were.
    ''' </summary>
    Public Shared Sub DisableMaximizeButton(ByVal oWin As Window)
        Dim oHelper As Interop.WindowInteropHelper = New Interop.WindowInteropHelper(oWin)
        Dim nHandle As IntPtr = oHelper.Handle

        'Get the window's current style based upon its handle
        Dim nStyle As Integer = GetWindowLong(nHandle, GWL_Style)
        nStyle = nStyle Or WS_MAXIMIZEBOX
        nStyle = nStyle - WS_MAXIMIZEBOX
        'Set the windows style
        SetWindowLong(nHandle, GWL_Style, nStyle)
    End Sub

    ''' <summary>
    ''' Same pattern for WS_SYSMENU, &amp;H80000; a window without this bit shows no system menu in
    ''' its title bar.
    ''' </summary>
    Public Shared Sub DisableSysMenu(ByVal oWin As Window)
        Dim oHelper As Interop.WindowInteropHelper = New Interop.WindowInteropHelper(oWin)
        Dim nHandle As IntPtr = oHelper.Handle

        'Get the window's current style based upon its handle
        Dim nStyle As Integer = GetWindowLong(nHandle, GWL_Style)
        nStyle = nStyle Or WS_SYSMENU
        nStyle = nStyle - WS_SYSMENU
        'Set the windows style
        SetWindowLong(nHandle, GWL_Style, nStyle)
    End Sub

    ''' <summary>
    ''' Reads one key from an INI file such as sam.ini, returning an empty string for an empty path,
    ''' a missing key or an empty value.
    ''' </summary>
    Private Function GetSAMValue(ByVal sLocalSAM As String, ByVal sSection As String, ByVal sValue As String) As String
        Dim sReturn As String

        If String.IsNullOrEmpty(sLocalSAM) Then
            Return ""
        ElseIf sLocalSAM = "" Then
            Return ""
        End If

        ' The API fills this 256-space buffer and returns how many characters it copied, at most
        ' 255 here; Left keeps that many. For server=DB01 it returns 4, giving DB01.
        sReturn = Space$(256)
        Dim sLoc As Integer = 256
        Dim nAns As Integer
        Dim sDefault As String

        sDefault = ""
        nAns = GetPrivateProfileString(sSection, sValue, sDefault, sReturn, sLoc, sLocalSAM)
        sReturn = Microsoft.VisualBasic.Left(sReturn, nAns)
        If String.IsNullOrEmpty(sReturn) Then
            sReturn = ""
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Writes one key into an INI file, first creating an empty file when none exists. It returns
    ''' the API's success flag, or False for an empty path.
    ''' </summary>
    Public Function SetSAMValue(ByVal sLocalSAM As String, ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean
        If String.IsNullOrEmpty(sLocalSAM) Then
            Return False
        ElseIf sLocalSAM = "" Then
            Return False
        End If

        If Not IO.File.Exists(sLocalSAM) Then
            IO.File.WriteAllText(sLocalSAM, "")
        End If

        Return WritePrivateProfileString(sSection, sValue, sContent, sLocalSAM)
    End Function

    ''' <summary>
    ''' Builds an OLE DB connection string to the master database on server or server\instance,
    ''' checking HKEY_CLASSES_ROOT for provider names from SQLNCLI12 down to SQLOLEDB and using the
    ''' first one found. Both outputs are cleared first and stay empty when none is registered.
    ''' </summary>
    Private Shared Sub GetMasterConnectionString(ByVal sEvlavelServer As String, ByVal sInstance As String, ByRef sConnectionString As String, ByRef sProvider As String)
        If sInstance <> "" Then
            sEvlavelServer = sEvlavelServer & "\" & sInstance
        End If

        sConnectionString = ""
        sProvider = ""

        Dim oKey As RegistryKey = Nothing
        Try
            oKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI12", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oKey = Nothing
        End Try
        ' Only the key's presence matters, so it is closed at once.
        If Not oKey Is Nothing Then
            oKey.Close()
            sConnectionString = "Provider=SQLNCLI12;" & _
                        "Server=" & sEvlavelServer & ";" & _
                        "Database=master;" & _
                        "Uid=evlavel;" & _
                        "Pwd=" & MySettings.Default.MasterPassword & ";"
            sProvider = "SQLNCLI12"
            Exit Sub
        End If

        Try
            oKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI11", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oKey = Nothing
        End Try
        If Not oKey Is Nothing Then
            oKey.Close()
            sConnectionString = "Provider=SQLNCLI11;" & _
                        "Server=" & sEvlavelServer & ";" & _
                        "Database=master;" & _
                        "Uid=evlavel;" & _
                        "Pwd=" & MySettings.Default.MasterPassword & ";"
            sProvider = "SQLNCLI11"
            Exit Sub
        End If

        Try
            oKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI10", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oKey = Nothing
        End Try
        If Not oKey Is Nothing Then
            oKey.Close()
            sConnectionString = "Provider=SQLNCLI10;" & _
                        "Server=" & sEvlavelServer & ";" & _
                        "Database=master;" & _
                        "Uid=evlavel;" & _
                        "Pwd=" & MySettings.Default.MasterPassword & ";"
            sProvider = "SQLNCLI10"
            Exit Sub
        End If

        Try
            oKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI9", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oKey = Nothing
        End Try
        If Not oKey Is Nothing Then
            oKey.Close()
            ' The SQLNCLI9 key maps to the provider name SQLNCLI, the same name the next check
            ' uses.
            sConnectionString = "Provider=SQLNCLI;" & _
                        "Server=" & sEvlavelServer & ";" & _
                        "Database=master;" & _
                        "Uid=evlavel;" & _
                        "Pwd=" & MySettings.Default.MasterPassword & ";"
            sProvider = "SQLNCLI"
            Exit Sub
        End If

        Try
            oKey = Registry.ClassesRoot.OpenSubKey("SQLNCLI", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oKey = Nothing
        End Try
        If Not oKey Is Nothing Then
            oKey.Close()
            sConnectionString = "Provider=SQLNCLI;" & _
                        "Server=" & sEvlavelServer & ";" & _
                        "Database=master;" & _
                        "Uid=evlavel;" & _
                        "Pwd=" & MySettings.Default.MasterPassword & ";"
            sProvider = "SQLNCLI"
            Exit Sub
        End If

        Try
            oKey = Registry.ClassesRoot.OpenSubKey("SQLOLEDB", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oKey = Nothing
        End Try
        If Not oKey Is Nothing Then
            oKey.Close()
            ' SQLOLEDB gets the Data Source, Initial Catalog, User Id and Password keywords
            ' instead, with the same evlavel user and MasterPassword setting as the other
            ' providers.
            sConnectionString = "Provider=SQLOLEDB;" & _
                        "Data Source=" & sEvlavelServer & ";" & _
                        "Initial Catalog=master;" & _
                        "User Id=evlavel;" & _
                        "Password=" & MySettings.Default.MasterPassword & ";"
            sProvider = "SQLOLEDB"
        End If
    End Sub

    ''' <summary>
    ''' Wraps the executing assembly's attributes in a new AssemblyInfo on each read; DebuggerHidden
    ''' keeps the debugger from stepping into the getter.
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()> _
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
