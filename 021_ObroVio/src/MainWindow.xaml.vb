Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml
Imports DevExpress.Xpf.Grid
Imports Ionic.Zip
Imports EvlavelData

''' <summary>
''' Wizard window for the update. It checks a remote version file, then runs six numbered steps on a
''' worker thread: disk space, download, extract, database backup, SQL scripts and file copy. Each
''' step's status is held in dtCurrentStatus and shown in the grid. Fields filled during the check
''' (Latest*, ScriptList, ReadMeFilePath) are read later by the worker, so the check must run before
''' the update. Worker-side steps touch controls only through Dispatcher.BeginInvoke, which queues
''' the change and returns without waiting.
''' </summary>
Public Class MainWindow
    ''' <summary>
    ''' Filled from the first row of the first table in the downloaded version XML by
    ''' FetchLatestVersion. The four version parts are joined with dots and compared in
    ''' CheckLatestUpdate.
    ''' </summary>
    Private LatestApplicationName As String
    Private LatestMajorVersion As String
    Private LatestMinorVersion As String
    Private LatestBugFixVersion As String
    Private LatestBuildVersion As String
    ''' <summary>
    ''' Output of the backup stored procedure. UpdateInstallationProcess copies it into
    ''' txtBackupPath on every status change, so the box stays empty until BackupDatabase succeeds.
    ''' </summary>
    Private BackupPath As String = String.Empty
    Private CurrentApplicationName As String
    ''' <summary>
    ''' Set by FetchCurrentVersion from the four dot-separated parts of ApplicationVersion.
    ''' </summary>
    Private CurrentMajorVersion As String
    Private CurrentMinorVersion As String
    Private CurrentBugFixVersion As String
    Private CurrentBuildVersion As String
    Private ApplicationDatabase As String
    Private ApplicationDBPassword As String
    Private ApplicationServer As String
    ''' <summary>
    ''' Four-part dotted version of the installed application. It is also used in the title text and
    ''' in the name of the archive that CopyNewFiles writes.
    ''' </summary>
    Private ApplicationVersion As String
    Private ApplicationDBUserName As String
    ''' <summary>
    ''' Path relative to the application directory. It is taken from the third table of the version
    ''' XML and opened by btnFinish_Click when chkOpenReadMe is ticked.
    ''' </summary>
    Private ReadMeFilePath As String = String.Empty
    ''' <summary>
    ''' Shared switch read only by ExecuteScripts. "1" runs sqlcmd without -U/-P, so it signs in
    ''' with the Windows account; any other value passes the SQL user name and password.
    ''' </summary>
    Public Shared WindowsLogon As String = "0"


    'FTP Details
    Private LatestFileName As String
    ''' <summary>
    ''' Full address of the version XML. DownloadUpdateFile and ExtractDownloadedFile derive the
    ''' package address by replacing "version.xml" inside this value, so it must contain that file
    ''' name.
    ''' </summary>
    Private ftpServerIP As String = System.Configuration.ConfigurationManager.AppSettings("FTPURL")
    ''' <summary>
    ''' Credentials used for both the version file and the package download, read once when the
    ''' window object is created.
    ''' </summary>
    Private ftpUserId As String = System.Configuration.ConfigurationManager.AppSettings("Username")
    Private ftpPassword As String = System.Configuration.ConfigurationManager.AppSettings("Password")

    'Scripts
    Dim LatestVersionNumber As String = String.Empty

    ''' <summary>
    ''' Status table behind the grid, with Id, Action and Status text columns. It is built once per
    ''' instance by BuildUpdateActionTable and changed through UpdateInstallationProcess.
    ''' </summary>
    Private dtCurrentStatus As System.Data.DataTable = New System.Data.DataTable
    ''' <summary>
    ''' Runs UpdateProcess off the UI thread. Its progress events drive the progress bar, and its
    ''' completion re-enables the check button.
    ''' </summary>
    Private worker As BackgroundWorker = New BackgroundWorker()
    ''' <summary>
    ''' Last percentage passed to ReportCurrentStatus, so the next call animates from there rather
    ''' than from zero.
    ''' </summary>
    Private CurrentProcessStatus As Integer = 0

    'Path
    Private CurrentInstallationPath As String = String.Empty
    ''' <summary>
    ''' Single drive letter taken from the first character of the installation path. Every log path
    ''' is built as "&lt;letter&gt;:\ErrorLog\...".
    ''' </summary>
    Private CurrentEvlavelInstallationDrive As String = String.Empty
    ''' <summary>
    ''' Drive letter of the SQL Server path returned by GetSQLInstallationPath. It is checked for
    ''' free space only when it differs from the installation drive.
    ''' </summary>
    Private CurrentSQLInstallationDrive As String = String.Empty
    Private sqlConnectionString As String
    Private _TotalDBSize As String = String.Empty




    ''' <summary>
    ''' Script file names from the second table of the version XML, relative to the extracted
    ''' package folder and run in list order by ExecuteScripts. An empty list or an empty first
    ''' entry means there are no scripts.
    ''' </summary>
    Dim ScriptList As New ArrayList

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        ApplicationVersion = "5.4.6.1031"
        ApplicationServer = "sqlserver.example"
        ApplicationDatabase = "evlavel"
        ApplicationDBUserName = "appuser"
        ApplicationDBPassword = System.Configuration.ConfigurationManager.AppSettings("DBPassword")
        CurrentInstallationPath = "D:\old version1"
        ' The drive letter is the first character, e.g. "D:\old version1" gives "D", which all
        ' error-log paths then use.
        CurrentEvlavelInstallationDrive = CurrentInstallationPath.Substring(0, 1)

        ' Must run once per instance, because a second call would add the Id column again and
        ' throw.
        BuildUpdateActionTable()
        ' BackupDatabase prefixes this string with an OLE DB provider; the same parts are passed
        ' one by one to sqlcmd in ExecuteScripts.
        sqlConnectionString = "Server=" & ApplicationServer & ";Database=" & ApplicationDatabase & ";User Id=" & ApplicationDBUserName & ";Password=" & ApplicationDBPassword
        txtCurrentVersionNumber.Text = "Evlavel v" + ApplicationVersion

        ' Required for worker.ReportProgress in ReportCurrentStatus; without it ReportProgress
        ' throws InvalidOperationException.
        worker.WorkerReportsProgress = True
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted
        AddHandler worker.ProgressChanged, AddressOf worker_ProgressChanged
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="_ApplicationVersion"></param>
    ''' <param name="_ApplicationServer"></param>
    ''' <param name="_ApplicationDatabase"></param>
    ''' <param name="_ApplicationDBUserName"></param>
    ''' <param name="_ApplicationDBPassword"></param>
    ''' <param name="_CurrentInstallationPath"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal _ApplicationVersion As String, ByVal _ApplicationServer As String, ByVal _ApplicationDatabase As String, _
                   ByVal _ApplicationDBUserName As String, ByVal _ApplicationDBPassword As String, ByVal _CurrentInstallationPath As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        ApplicationVersion = _ApplicationVersion
        ApplicationServer = _ApplicationServer
        ApplicationDatabase = _ApplicationDatabase
        ApplicationDBUserName = _ApplicationDBUserName
        ApplicationDBPassword = _ApplicationDBPassword
        ' Any "?" in the passed path becomes a space, e.g. "C:\Program?Files\App" becomes
        ' "C:\Program Files\App".
        CurrentInstallationPath = _CurrentInstallationPath.Replace("?", " ")
        CurrentEvlavelInstallationDrive = CurrentInstallationPath.Substring(0, 1)
        BuildUpdateActionTable()
        sqlConnectionString = "Server=" & ApplicationServer & ";Database=" & ApplicationDatabase & ";User Id=" & ApplicationDBUserName & ";Password=" & ApplicationDBPassword
        txtCurrentVersionNumber.Text = "Evlavel v" + ApplicationVersion
        worker.WorkerReportsProgress = True
        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted
        AddHandler worker.ProgressChanged, AddressOf worker_ProgressChanged
    End Sub

    ''' <summary>
    ''' The wait cursor covers CheckForLatestVersion, which runs synchronously on the UI thread,
    ''' including its network and database calls.
    ''' </summary>
    Private Sub btnWizardCheckForUpdate_Click(sender As Object, e As RoutedEventArgs)
        Cursor = Cursors.Wait
        CheckForLatestVersion()
        Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Checks SQL Database size
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckSQLSize()
        ' Called for its side effect of refreshing _TotalDBSize from the database; the returned
        ' path is discarded here.
        GetSQLInstallationPath()
        ' The same 9000 limit makes BackupDatabase skip the backup and mark step 4 as Warning, so
        ' this message is the only prompt to back up by hand.
        If _TotalDBSize > 9000 Then
            MessageBox.Show("Database Size is too large, Please take manual DB backup before running automatic update.", "Warning")
        End If
    End Sub

    ''' <summary>
    ''' Cancel / Close button event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Update File Button click event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnUpdate_Click(sender As Object, e As RoutedEventArgs)
        ' UpdateProcess then runs on a pool thread and collapses the Update button itself.
        ' RunWorkerAsync throws if the worker is still busy.
        worker.RunWorkerAsync()
        ' Stays disabled until worker_RunWorkerCompleted, so CheckForLatestVersion cannot run
        ' during the update.
        btnWizardCheckForUpdate.IsEnabled = False
    End Sub

    ''' <summary>
    ''' worker RunWorkerCompleted event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' Set only for exceptions that escape UpdateProcess. Each step catches its own errors and
        ' reports them in the grid, so those never reach this message box.
        If e.[Error] IsNot Nothing Then
            MessageBox.Show(e.[Error].Message)
        End If
        ' Re-enabled on success and failure alike.
        btnWizardCheckForUpdate.IsEnabled = True
    End Sub

    ''' <summary>
    ''' worker DoWork event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub worker_DoWork(sender As Object, e As DoWorkEventArgs)
        ' Runs on a thread-pool thread, so every control change inside it must go through the
        ' dispatcher.
        UpdateProcess()
    End Sub

    ''' <summary>
    ''' worker ProgressChanged event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub worker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        ' Raised on the UI thread, so the progress bar can be set directly.
        pgUpdateStatus.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' dxgUpdateStatus Row double click event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub gKHControlsView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gKHControlsView.RowDoubleClick
        ' Guards against a double click on an empty grid.
        If dxgUpdateStatus.VisibleRowCount > 0 Then
            ' Any status other than "Success" opens the log, including "Pending" and "Warning",
            ' not only the "Failed (...)" texts.
            If dxgUpdateStatus.GetFocusedRowCellValue("Status") <> "Success" Then
                OpenErrorLog()
            End If
        End If
    End Sub

    Private Sub btnFinish_Click(sender As Object, e As RoutedEventArgs)
        ' Open ReadMe / run application
        Try
            ' IsChecked is a nullable Boolean; an unset value counts as not checked here.
            If chkOpenReadMe.IsChecked Then
                If ReadMeFilePath <> "" Then
                    ' ReadMeFilePath is relative to the updater's own directory, the same
                    ' directory CopyNewFiles copies the new files into.
                    If File.Exists(My.Application.Info.DirectoryPath & "\" & ReadMeFilePath) Then
                        ' Process.Start with a document path opens it with the program associated
                        ' with its extension.
                        System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\" & ReadMeFilePath)
                    End If
                End If
            End If
            If chkRunEvlavelExe.IsChecked Then
                ' Starts the executable from the updated directory; it has the same process name
                ' that KillProcess stopped before the copy.
                If File.Exists(My.Application.Info.DirectoryPath & "\" & "DorreRa.exe") Then
                    System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\" & "DorreRa.exe")
                End If
            End If
        Catch ex As Exception
            ' Launch failures are only logged, and the window closes regardless.
            WriteErrorLog(ex)
        End Try

        Me.Close()
    End Sub

    Private Sub dxgUpdateStatus_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs) Handles dxgUpdateStatus.CustomUnboundColumnData
        ' Maps each row's Status text to an icon URI. Only the exact texts "Success", "Pending"
        ' and "Warning" get their own icons. Every "Failed (...)" variant, and any call that is
        ' not a get-data request, falls through to the failed icon.
        If e.IsGetData And e.GetListSourceFieldValue("Status") = "Success" Then
            'Icon
            Dim uriSource As New System.Uri("/Images/Success.png", UriKind.Relative)
            e.Value = uriSource
        ElseIf e.IsGetData And e.GetListSourceFieldValue("Status") = "Pending" Then
            Dim uriSource As New System.Uri("/Images/Pending.png", UriKind.Relative)
            e.Value = uriSource
        ElseIf e.IsGetData And e.GetListSourceFieldValue("Status") = "Warning" Then
            Dim uriSource As New System.Uri("/Images/Warning.png", UriKind.Relative)
            e.Value = uriSource
        Else
            Dim uriSource As New System.Uri("/Images/Failed.png", UriKind.Relative)
            e.Value = uriSource
        End If
    End Sub

    ''' <summary>
    ''' Build Update Action table
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BuildUpdateActionTable()
        ' The columns are created without a type, so Id and Status hold strings.
        ' UpdateInstallationProcess finds rows with a Select filter on Id.
        dtCurrentStatus.Columns.Add("Id")
        dtCurrentStatus.Columns.Add("Action")
        dtCurrentStatus.Columns.Add("Status")
        ' Row order matters: SkipDBBackupAndScript deletes by position and relies on index 4 being
        ' the scripts step (Id 5).
        dtCurrentStatus.Rows.Add(("1"), ("Checking for free disk space (Min 2 GB free space Required)"), ("Pending"))
        dtCurrentStatus.Rows.Add(("2"), ("Downloading latest version from FTP Server"), ("Pending"))
        dtCurrentStatus.Rows.Add(("3"), ("Extracting Setup files"), ("Pending"))
        dtCurrentStatus.Rows.Add(("4"), ("Backing up database"), ("Pending"))
        dtCurrentStatus.Rows.Add(("5"), ("Executing scripts in database"), ("Pending"))
        dtCurrentStatus.Rows.Add(("6"), ("Installing new version"), ("Pending"))

    End Sub

    ''' <summary>
    ''' Skip the script step if there are no scripts
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SkipDBBackupAndScript()
        ' Index 4 is Id 5 in the order BuildUpdateActionTable creates, so the database backup row
        ' (Id 4) stays in the grid.
        dtCurrentStatus.Rows(4).Delete()
        ' AcceptChanges removes the deleted row physically. Select("Id = 5") then no longer finds
        ' it, so FetchLatestVersion will not delete a second row on a later check. ExecuteScripts
        ' never updates Id 5 when the list is empty.
        dtCurrentStatus.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Check for internet connection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckForInternetConnection() As Boolean
        ' Any failure to open the page, whether DNS, proxy or timeout, counts as offline. The
        ' stream is opened only to prove reachability, and nothing is read from it.
        Try
            Using client = New Net.WebClient()
                Using stream = client.OpenRead("http://google.com")
                    Return True
                End Using
            End Using
        Catch ex As Exception
            WriteErrorLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetch latest version details from FTP site
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FetchLatestVersion() As Boolean
        ' Returns False when the download is empty or any parsing step throws; either case stops
        ' the check in CheckForLatestVersion.
        Dim blnResult As Boolean = True
        Try
            'Connection established and check for latest version
            Dim strVersionText As String
            ' An empty result means the download failed and FetchDataFromFTPSite has already
            ' logged it.
            strVersionText = FetchDataFromFTPSite(ftpServerIP)
            If strVersionText <> "" Then
                Dim dtVersionText As New System.Data.DataTable
                Dim doc As New XmlDocument()
                Dim ds As New DataSet()

                doc.LoadXml(strVersionText)
                ' ReadXml infers one table per repeating element. The code reads table 0 as the
                ' version row, table 1 as the script names and table 2 as the read-me path.
                ds.ReadXml(New System.Xml.XmlTextReader(New StringReader(doc.DocumentElement.OuterXml)))

                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows().Count > 0 Then
                        ' Item returns Object, and assigning it to the String fields relies on
                        ' VB's implicit conversion. A missing column throws into the catch block
                        ' below.
                        LatestApplicationName = ds.Tables(0).Rows(0).Item("ApplicationName")
                        LatestMajorVersion = ds.Tables(0).Rows(0).Item("Major")
                        LatestMinorVersion = ds.Tables(0).Rows(0).Item("Minor")
                        LatestBugFixVersion = ds.Tables(0).Rows(0).Item("BugFix")
                        LatestBuildVersion = ds.Tables(0).Rows(0).Item("Build")
                        LatestFileName = ds.Tables(0).Rows(0).Item("FileName")
                    End If
                End If

                'Fetch Scripts
                If ds.Tables.Count > 1 Then
                    ' A first row whose first cell is empty is treated as "no scripts".
                    If Not ds.Tables(1).Rows()(0)(0).ToString = "" Then
                        For ScriptCount = 0 To ds.Tables(1).Rows.Count - 1
                            ' Appends to ScriptList rather than replacing it, keeping the names in
                            ' XML order.
                            ScriptList.Add(ds.Tables(1).Rows(ScriptCount).Item("Scripts").ToString)
                        Next
                    End If
                End If
                ' Drops the scripts row from the grid when there is nothing to run. The Select
                ' check stops a later call from deleting another row.
                If (ScriptList.Count = 0 OrElse CStr(ScriptList(0)) = String.Empty) AndAlso dtCurrentStatus.Select("Id = 5").Length > 0 Then
                    SkipDBBackupAndScript()
                    ' Resetting to Nothing first forces the grid to rebind even though the same
                    ' table object is assigned again.
                    dxgUpdateStatus.ItemsSource = Nothing
                    dxgUpdateStatus.ItemsSource = dtCurrentStatus
                End If

                'Fetch Documents (ReadMe) For Current Build
                If ds.Tables.Count > 2 Then
                    If Not ds.Tables(2).Rows()(0)(0).ToString = "" Then
                        ReadMeFilePath = ds.Tables(2).Rows()(0)(0).ToString
                    End If
                End If
            Else
                blnResult = False
                ' This message covers any empty response, whether from bad credentials, a wrong
                ' address or no connection.
                MessageBox.Show("Unable to connect server, Please check credentials.", "Wrong Credentials", MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If

        Catch ex As Exception
            WriteErrorLog(ex)
            blnResult = False
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Fetch data from given FTP site
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FetchDataFromFTPSite(ByVal path As Object) As String
        ' Starts empty, so any failure returns "", which FetchLatestVersion reads as a failed
        ' connection.
        Dim strMessage As String = String.Empty
        Try
            Using wc = New Net.WebClient
                wc.Credentials = New System.Net.NetworkCredential(ftpUserId, ftpPassword)
                strMessage = wc.DownloadString(ftpServerIP)
            End Using
        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
        Return strMessage
    End Function

    ''' <summary>
    ''' Fetch current application version
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub FetchCurrentVersion()
        Dim ver() As String
        ' ApplicationVersion must have four dot-separated parts; fewer makes the indexing throw,
        ' which CheckForLatestVersion catches and logs.
        ver = ApplicationVersion.Split(CChar("."))
        CurrentMajorVersion = ver(0)
        CurrentMinorVersion = ver(1)
        CurrentBugFixVersion = ver(2)
        CurrentBuildVersion = ver(3)
    End Sub

    ''' <summary>
    ''' Compare latest available version with user existing version and notify for update
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckLatestUpdate() As Boolean
        Dim blnResult As Boolean = False
        Try
            ' Display form with a leading "v", used for the labels in CheckForLatestVersion.
            LatestVersionNumber = "v" & LatestMajorVersion & "." & LatestMinorVersion & "." & LatestBugFixVersion & "." & LatestBuildVersion
            Dim latestversion As New Version(LatestMajorVersion & "." & LatestMinorVersion & "." & LatestBugFixVersion & "." & LatestBuildVersion)
            Dim currentversion As New Version(CurrentMajorVersion & "." & CurrentMinorVersion & "." & CurrentBugFixVersion & "." & CurrentBuildVersion)
            If latestversion > currentversion Then
                'Updates Available
                blnResult = True
            End If
        Catch ex As Exception
            ' A non-numeric or missing part makes the Version constructor throw. The result then
            ' stays False, and the user is told the application is up to date.
            WriteErrorLog(ex)
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Kill Evlavel process
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub KillProcess()
        Try
            Dim aProcess() As System.Diagnostics.Process
            ' Returns every running process with that name, given without ".exe". Each is killed
            ' so its files are not locked when CopyNewFiles overwrites them.
            aProcess = System.Diagnostics.Process.GetProcessesByName("DorreRa")
            For Each Proc In aProcess
                ' Kill does not wait for the process to exit, and a failure on one process jumps
                ' to the catch and skips the rest.
                Proc.Kill()
            Next

        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Update installation process table
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <param name="Status"></param>
    ''' <remarks></remarks>
    Private Sub UpdateInstallationProcess(ByVal Id As String, ByVal Status As String)
        ' Select returns the matching rows, and the first one gets the new status, so a row with
        ' this Id must exist.
        dtCurrentStatus.Select("Id = " & Id)(0).Item("Status") = Status
        ' Also rewrites the path box with BackupPath, replacing any text UpdateCurrentProgress put
        ' there.
        txtBackupPath.Text = BackupPath
        ' Must run on the UI thread; worker-side callers queue it with Dispatcher.BeginInvoke.
        dxgUpdateStatus.ItemsSource = dtCurrentStatus
    End Sub

    ''' <summary>
    ''' Update Current Process display
    ''' </summary>
    ''' <param name="Process"></param>
    ''' <param name="displayText"></param>
    ''' <remarks></remarks>
    Private Sub UpdateCurrentProgress(ByVal Process As String, ByVal displayText As String)
        ' Reuses the backup path box as a live status line, e.g. "Extracting -> :
        ' setup/readme.txt". The next status change puts BackupPath back.
        txtBackupPath.Text = Process & " : " & displayText
    End Sub

    ''' <summary>
    ''' Check for minimum 2 GB Free space available in the hard drive
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckForDiskFreeSpace() As Boolean
        Dim blnResult As Boolean = True
        Try
            'Evlavel installation path drive
            Dim DriveItem As New IO.DriveInfo(CurrentEvlavelInstallationDrive)
            ' Free bytes are divided by 1048576 and then by 1024 to get gigabytes. For example,
            ' 3,221,225,472 bytes gives 3072 and then 3, which passes; anything below 2 fails the
            ' step.
            If CDec(DriveItem.TotalFreeSpace.ToString / 1048576 / 1024) < 2 Then
                Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("1", "Failed (View Error Log)")))
                Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
                blnResult = False
            Else
                ' Queries the database for the SQL Server path, which also refreshes _TotalDBSize.
                ' Only the first character is kept as the drive letter, and an empty path makes
                ' Substring throw into the catch block.
                CurrentSQLInstallationDrive = GetSQLInstallationPath.Substring(0, 1)
                If Not CurrentSQLInstallationDrive = "" Then
                    'Sql installation Path drive
                    If CurrentEvlavelInstallationDrive <> CurrentSQLInstallationDrive Then
                        DriveItem = New IO.DriveInfo(CurrentSQLInstallationDrive)
                        If CDec(DriveItem.TotalFreeSpace.ToString / 1048576 / 1024) < 2 Then
                            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("1", "Failed (Min 2GB Free Space required)")))
                            Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
                            blnResult = False
                        Else
                            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("1", "Success")))
                            blnResult = True
                        End If
                    Else
                        Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("1", "Success")))
                        blnResult = True
                    End If
                Else
                    Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("1", "Failed (Min 2GB Free Space required for SQL)")))
                    Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
                    Return False
                End If

            End If
        Catch ex As Exception
            ' Any exception, including a failed drive or database lookup, marks step 1 as failed
            ' and stops the update.
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("1", "Failed (View Error Log)")))
            Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
            WriteErrorLog(ex)
            Return False
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Initialize the check for update / Next process depending on the condition
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckForLatestVersion()
        Try
            ' The button caption doubles as wizard state. "Check for update" runs the check and
            ' "Next" moves to the progress page; the caption switches to "Next" only when an
            ' update is found.
            If btnWizardCheckForUpdate.Content = "Check for update" Then
                Dim blnResult As Boolean = CheckForInternetConnection()
                If blnResult = True Then
                    'Fetch Latest Version
                    blnResult = FetchLatestVersion()
                    ' FetchLatestVersion must succeed first, because it fills the Latest* fields
                    ' that CheckLatestUpdate compares.
                    If blnResult Then
                        'Current Version
                        FetchCurrentVersion()
                        'Compare Latest Version
                        blnResult = CheckLatestUpdate()
                        If blnResult = True Then
                            txtUpdateStatus.Text = "Update is available, Do you wish to udpate your current version?"
                            txtLatestVersion.Text = "Evlavel " & LatestVersionNumber
                            chkRunEvlavelExe.Content = "Run Evlavel Framework " & LatestVersionNumber
                            txtUpdateStatus.Visibility = Windows.Visibility.Visible
                            txtCurrentVersionNumber.Foreground = Brushes.Red
                            txtCheckUpdate.Visibility = Windows.Visibility.Hidden
                            txtNote1.Visibility = Windows.Visibility.Visible
                            txtNote2.Visibility = Windows.Visibility.Visible
                            btnWizardCheckForUpdate.Content = "Next"
                            txtUpdateStatus.Foreground = Brushes.Green
                            ' Warns about a database above the size limit before the user starts
                            ' the update.
                            CheckSQLSize()
                        Else
                            txtUpdateStatus.Visibility = Windows.Visibility.Visible
                            txtCheckUpdate.Visibility = Windows.Visibility.Hidden
                            txtNote1.Visibility = Windows.Visibility.Collapsed
                            txtNote2.Visibility = Windows.Visibility.Collapsed
                            txtUpdateStatus.Text = "Your current application is up-to-date."
                            txtUpdateStatus.Foreground = Brushes.Green
                        End If
                    End If
                Else
                    txtUpdateStatus.Visibility = Windows.Visibility.Visible
                    txtUpdateStatus.Text = "Unable to reach FTP server. Please check your internet connection"
                    txtUpdateStatus.Foreground = Brushes.Red
                End If
            ElseIf btnWizardCheckForUpdate.Content = "Next" Then
                ' Page 1 holds the step grid and the Update button; page 2, selected by
                ' UpdateProcess on success, holds the finish options.
                fvUpdateWizard.SelectedIndex = 1
                dxgUpdateStatus.ItemsSource = dtCurrentStatus
            End If
        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Download latest version setup file from the FTP Website and save it in the temp folder
    ''' </summary>
    ''' <remarks></remarks>
    Public Function DownloadUpdateFile() As Boolean
        Dim blnResult As Boolean = True
        Try
            ' The package is saved in the user's temp folder under its own file name, e.g.
            ' %Temp%\Setup.zip.
            Dim strpath As String = System.Environment.GetEnvironmentVariable("Temp") & "\" & LatestFileName
            If File.Exists(System.Environment.GetEnvironmentVariable("Temp") & "\" & LatestFileName) Then
                My.Computer.Network.DownloadFile(ftpServerIP.Replace("version.xml", LatestFileName), strpath, ftpUserId, ftpPassword, False, 10000, True)
            Else
                My.Computer.Network.DownloadFile(ftpServerIP.Replace("version.xml", LatestFileName), strpath, ftpUserId, ftpPassword, False, 10000, True)
            End If
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("2", "Success")))
            blnResult = True
        Catch ex As Exception
            WriteErrorLog(ex)
            ' Marks step 2 failed and turns the bar red; UpdateProcess then stops the chain.
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("2", "Failed (View Error Log)")))
            Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
            blnResult = False
        End Try
        Return blnResult

    End Function

    ''' <summary>
    ''' Extract the update file into the temp folder for installation
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ExtractDownloadedFile() As Boolean
        Dim blnResult As Boolean = False
        Try
            'Temp Path
            Dim FilePath As String
            Dim strpath As String = System.Environment.GetEnvironmentVariable("Temp") & "\" & LatestFileName

            ' A missing package is downloaded again. If that also fails, ZipFile.Read below throws
            ' and step 3 fails.
            If Not File.Exists(strpath) Then
                DownloadUpdateFile()
            End If

            FilePath = ftpServerIP.Replace("version.xml", LatestFileName)

            ' Entries are extracted into the temp folder itself. ExecuteScripts and CopyNewFiles
            ' read from %Temp%\<package name without .zip>, so the archive's entries must sit
            ' under a top-level folder of that name.
            FilePath = System.Environment.GetEnvironmentVariable("Temp")

            ' Deleting the previous extraction first keeps files from an older package out of the
            ' copy; e.g. Setup.zip maps to %Temp%\Setup.
            If Directory.Exists(FilePath & "\" & Replace(LatestFileName, ".zip", "")) Then
                Directory.Delete(FilePath & "\" & Replace(LatestFileName, ".zip", ""), True)
            End If

            'Extract Zip file
            Using zip1 As ZipFile = ZipFile.Read(strpath)
                ' Iterate over each zip entry extracting it to the temp directory
                Dim currentEntry As ZipEntry
                For Each currentEntry In zip1
                    ' OverwriteSilently replaces any file already in the temp folder without
                    ' prompting.
                    currentEntry.Extract(FilePath, ExtractExistingFileAction.OverwriteSilently)
                    ' Copied into a local declared inside the loop, so each queued progress update
                    ' shows its own entry name.
                    Dim entryName As String = currentEntry.FileName
                    Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateCurrentProgress("Extracting ->", entryName)))
                Next
            End Using
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("3", "Success")))
            blnResult = True
        Catch ex As Exception
            WriteErrorLog(ex)
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("3", "Failed (View Error Log)")))
            Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
            blnResult = False
        End Try
        Return blnResult

    End Function

    ''' <summary>
    ''' Backup current database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BackupDatabase() As Boolean
        Dim blnResult As Boolean = True
        '  Get PATH FROM  SQL SERVER FOR BACKUP
        Dim parBackupPath As New OleDbParameter("@BackupPath", blnResult)
        Dim dbConnection As OleDbConnection = Nothing
        Try
            ' Above the size limit no backup is taken: step 4 becomes "Warning" and True is
            ' returned, so the update continues. _TotalDBSize was last refreshed by
            ' GetSQLInstallationPath during the disk check.
            If _TotalDBSize > 9000 Then
                Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("4", "Warning")))
                Return blnResult
            End If
            ' SQLOLEDB is the OLE DB provider for SQL Server; the rest is the string built in the
            ' constructor.
            dbConnection = New OleDbConnection("Provider=SQLOLEDB;" & sqlConnectionString)
            Dim sqlCommand As New OleDbCommand
            sqlCommand.CommandText = "ky_NETDatabaseBackup"
            sqlCommand.CommandType = CommandType.StoredProcedure
            sqlCommand.Connection = dbConnection
            ' Allows the backup procedure up to 3600 seconds, one hour.
            sqlCommand.CommandTimeout = 3600

            ' The password is replaced with asterisks before the connection string is written to
            ' ScriptRunning.txt.
            Dim logConnectionString As String = dbConnection.ConnectionString
            If Not String.IsNullOrEmpty(ApplicationDBPassword) Then
                logConnectionString = logConnectionString.Replace(ApplicationDBPassword, "*****")
            End If
            WriteErrorLogProc(logConnectionString)
            dbConnection.Open()

            ' OLE DB passes these parameters by position, so the order, DatabaseName then
            ' BackupPath, must match the procedure.
            sqlCommand.Parameters.Add(New OleDbParameter("@DatabaseName", ApplicationDatabase))
            sqlCommand.Parameters.Add(New OleDbParameter("@BackupPath", ""))
            sqlCommand.Parameters("@BackupPath").Direction = ParameterDirection.Output
            ' Output strings need an explicit size; 3000 characters bounds the returned path.
            sqlCommand.Parameters("@BackupPath").Size = 3000

            sqlCommand.ExecuteNonQuery()
            ' Index 1 is @BackupPath, given the order above. The next UpdateInstallationProcess
            ' call shows this value in txtBackupPath.
            BackupPath = sqlCommand.Parameters(1).Value
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("4", "Success")))
            blnResult = True
            dbConnection.Close()
        Catch ex As Exception
            WriteErrorLog(ex)
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("4", "Failed (View Error Log)")))
            Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
            blnResult = False
        Finally
            ' Runs on every path and closes the connection even when the catch block was taken.
            If dbConnection IsNot Nothing Then dbConnection.Dispose()
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Fetch SQL Server Installation path
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSQLInstallationPath() As String
        Dim strBackupPath As String = String.Empty
        Dim parBackupPath As New OleDbParameter("@BackupPath", strBackupPath)
        Dim parTotalDBSize As New OleDbParameter("@TotalDBSize", strBackupPath)
        Try
            ' Passed to the stored procedure in this order: database name, then the two outputs.
            Dim parameters() As OleDbParameter = {New OleDbParameter("@DatabaseName", ApplicationDatabase), parBackupPath, parTotalDBSize}
            parBackupPath.Size = 3000
            parBackupPath.Direction = ParameterDirection.Output
            ' Allows 20 characters for the database size text.
            parTotalDBSize.Size = 20
            parTotalDBSize.Direction = ParameterDirection.Output
            Dim dataAccess As New EvlavelData.KHData
            ' The output values are read back from the same parameter objects after the call
            ' returns.
            dataAccess.ExecuteNonQuery("ky_NETDatabaseInstallationPath", parameters, True)
            strBackupPath = parBackupPath.Value
            ' When an exception skips this line, _TotalDBSize keeps its previous value and an
            ' empty path is returned.
            _TotalDBSize = parTotalDBSize.Value

        Catch ex As Exception
            WriteErrorLog(ex)
        End Try
        Return strBackupPath
    End Function

    ''' <summary>
    ''' Quote a value as a single command line argument
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function QuoteCommandArgument(ByVal value As String) As String
        ' Nothing becomes an empty quoted argument "".
        If value Is Nothing Then value = String.Empty
        ' Embedded double quotes are escaped with a backslash, e.g. ab"c becomes "ab\"c".
        Dim escaped As String = value.Replace(Chr(34), "\" & Chr(34))
        ' A trailing backslash is doubled so it does not escape the closing quote: C:\dir\ becomes
        ' "C:\dir\\".
        If escaped.EndsWith("\") Then escaped &= "\"
        Return Chr(34) & escaped & Chr(34)
    End Function

    ''' <summary>
    ''' Execute Update Scripts
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ExecuteScripts() As Boolean
        Dim blnResult As Boolean = True
        Dim CommandLine As String = String.Empty
        Dim proc As Process
        ' Combined log on the installation drive, also written by WriteErrorLog and opened by
        ' OpenErrorLog.
        Dim ErrorLog As String = (CurrentEvlavelInstallationDrive & ":\ErrorLog\KHErrorLog.txt")
        ' sqlcmd writes each script's output to this file, and -o replaces it on every run, so its
        ' text is collected after each script.
        Dim ScriptOutputLog As String = (CurrentEvlavelInstallationDrive & ":\ErrorLog\ScriptOutput.txt")
        ' Accumulates the output of every script, so the "Msg" check below sees all runs and not
        ' just the last.
        Dim ScriptOutputText As String = String.Empty
        Try
            If ScriptList.Count > 0 Then
                ' An empty first entry means there are no scripts. Step 5 is left untouched
                ' because SkipDBBackupAndScript removed its row.
                If ScriptList(0) = "" Then
                    blnResult = True
                Else
                    For i As Integer = 0 To ScriptList.Count - 1
                        Dim Script As String = (System.Environment.GetEnvironmentVariable("Temp") & "\" & Replace(LatestFileName,
                                          ".zip", "") & "\" & ScriptList.Item(i))
                        proc = New System.Diagnostics.Process()
                        ' sqlcmd is found through the PATH. UseShellExecute False is needed for
                        ' CreateNoWindow to take effect.
                        proc.StartInfo.FileName = "SQLCMD"
                        proc.StartInfo.UseShellExecute = False
                        proc.StartInfo.RedirectStandardOutput = False

                        ' Without -U and -P, sqlcmd signs in with the current Windows account.
                        If WindowsLogon = "1" Then
                            'Windows Auth
                            proc.StartInfo.Arguments = "-S " & QuoteCommandArgument(ApplicationServer) & " -d " & QuoteCommandArgument(ApplicationDatabase) & " -i " & Chr(34) & Script &
                                Chr(34) & " -o " & Chr(34) & ScriptOutputLog & Chr(34)
                        Else
                            ' Server, database, user and password go through QuoteCommandArgument;
                            ' the script and output paths are wrapped in quotes directly.
                            proc.StartInfo.Arguments = "-S " & QuoteCommandArgument(ApplicationServer) & " -d " & QuoteCommandArgument(ApplicationDatabase) & " -U " & QuoteCommandArgument(ApplicationDBUserName) & " -P " & _
                                                        QuoteCommandArgument(ApplicationDBPassword) & " -i " & Chr(34) & Script & Chr(34) & " -o " & Chr(34) & ScriptOutputLog & Chr(34)
                        End If
                        proc.StartInfo.CreateNoWindow = True
                        Try
                            proc.Start()
                            ' WaitForExit has no timeout, so a long script holds the worker and
                            ' the progress bar until it ends. Success is judged only from the
                            ' output text below.
                            proc.WaitForExit()
                            proc.Dispose()
                            If File.Exists(ScriptOutputLog) Then
                                Dim TextOfScriptLog As String = System.IO.File.ReadAllText(ScriptOutputLog)
                                ScriptOutputText &= TextOfScriptLog
                                ' Each script's output is also appended to the combined log, which
                                ' a double click on a failed row opens.
                                System.IO.File.AppendAllText(ErrorLog, TextOfScriptLog)
                            End If
                        Catch ex As Exception
                            WriteErrorLog(ex)
                            proc.Dispose()
                            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("5", "Failed (View Error Log)")))
                            Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
                            blnResult = False
                            ' The first script that cannot be started or read stops the loop, and
                            ' the remaining scripts are not run.
                            Exit For
                        End Try
                    Next
                    If blnResult AndAlso File.Exists(ScriptOutputLog) Then
                        Dim TextOfErrorLog As String = ScriptOutputText
                        If TextOfErrorLog.Length > 0 Then
                            ' SQL Server error lines begin with "Msg <number>, Level ...". Any
                            ' "Msg" anywhere in the combined output marks step 5 failed and stops
                            ' the update before any file is copied.
                            If TextOfErrorLog.Contains("Msg") Then
                                Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("5", "Failed (View Error Log)")))
                                Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
                                blnResult = False
                            Else
                                Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("5", "Success")))
                                blnResult = True
                            End If
                        Else
                            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("5", "Success")))
                            blnResult = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteErrorLog(ex)
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("5", "Failed (View Error Log)")))
            Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Foreground = Brushes.Red))
            blnResult = False
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Copy the new files to destination folder
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CopyNewFiles() As Boolean
        Dim blnResult As Boolean = True

        Try
            ' Archives the current application directory before overwriting it. Every top-level
            ' file and each subdirectory, under its own name, go into a zip named after the
            ' current version in the installation path. If the installation path does not exist,
            ' no archive is made and copying still goes ahead.
            If Directory.Exists(CurrentInstallationPath) = True Then
                Try
                    Using zip1 As ZipFile = New ZipFile()
                        Dim dirs() As String = Directory.GetFiles(My.Application.Info.DirectoryPath)
                        zip1.AddFiles(dirs)
                        Dim dirss() As String = Directory.GetDirectories(My.Application.Info.DirectoryPath)
                        For Each subDir In dirss
                            zip1.AddDirectory(subDir, System.IO.Path.GetFileName(subDir))
                            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateCurrentProgress("Compressing...", subDir)))
                        Next
                        ' BestSpeed trades archive size for a shorter wait during the update.
                        zip1.CompressionLevel = Ionic.Zlib.CompressionLevel.BestSpeed
                        zip1.Save(System.IO.Path.Combine(CurrentInstallationPath, String.Format("Evlavel V{0}.zip", ApplicationVersion)))
                    End Using
                    blnResult = True
                Catch ex As Exception
                    WriteErrorLog(ex)
                    Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("6", "Failed (View Error Log)")))
                    blnResult = False
                End Try
            End If

        Catch ex As Exception
            WriteErrorLog(ex)
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("6", "Failed (View Error Log)")))
            blnResult = False
        End Try

        ' A failed archive stops here, before any file in the application directory is replaced.
        If Not blnResult Then
            Return blnResult
        End If

        Try
            'Extracted new versions files and sub directories
            Dim dirs() As String = Directory.GetFiles(System.Environment.GetEnvironmentVariable("Temp") & "\" & Replace(LatestFileName, ".zip", ""))
            Dim dirss() As String = Directory.GetDirectories(System.Environment.GetEnvironmentVariable("Temp") & "\" & Replace(LatestFileName, ".zip", ""))

            'Copy files and folder to the destination
            Dim fname As String = String.Empty
            Dim dirName As String = String.Empty
            Dim prevDirName As String = String.Empty

            ' Shows the target directory, the updater's own directory, which receives all the new
            ' files.
            Me.Dispatcher.BeginInvoke(New Action(Sub() txtApplicationPath.Text = My.Application.Info.DirectoryPath))

            For Each Dir As String In dirs
                Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateCurrentProgress("Copying...", Dir)))
                Try
                    Dim pathParts() = Dir.Split(CChar("\"))
                    ' The last path segment is the file name, e.g. %Temp%\Setup\app.dll gives
                    ' app.dll.
                    fname = (pathParts(pathParts.Count - 1))
                    ' Overwrites the existing file; a locked target throws and is handled below.
                    My.Computer.FileSystem.CopyFile(Dir, My.Application.Info.DirectoryPath & "\" & fname, True)
                Catch ex As Exception
                    ' If copying ObroVio.exe fails, the new copy is written beside it as
                    ' 1_ObroVio.exe. For any other file the error is rethrown, failing step 6,
                    ' unless the target is a module loaded into this process; in that case the old
                    ' file is kept.
                    If fname = "ObroVio.exe" Then
                        My.Computer.FileSystem.CopyFile(Dir, My.Application.Info.DirectoryPath & "\" & "1_" & fname, True)
                    ElseIf Not Process.GetCurrentProcess().Modules.Cast(Of ProcessModule)().Any(Function(m) String.Equals(m.FileName, My.Application.Info.DirectoryPath & "\" & fname, StringComparison.OrdinalIgnoreCase)) Then
                        ' A file that the updater itself has loaded stays locked and keeps its old copy.
                        Throw
                    End If
                End Try
            Next

            For Each g In dirss
                Try
                    Dim d1 As New DirectoryInfo(g)
                    ' Clears the read-only flag on each extracted subdirectory before its contents
                    ' are copied. A failure is shown but does not stop the update.
                    d1.Attributes = d1.Attributes And Not FileAttributes.ReadOnly
                Catch ex As Exception
                    MessageBox.Show("Directories " & ex.Message)
                End Try
            Next

            For Each item In dirss

                Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateCurrentProgress("Copying...", item)))
                Try
                    Dim pathParts() = item.Split(CChar("\"))
                    dirName = pathParts(pathParts.Count - 1)
                    If Directory.Exists(My.Application.Info.DirectoryPath & "\" & dirName) Then
                        ' CopyDirectory with overwrite True merges into the existing folder,
                        ' replacing files of the same name and keeping files the package lacks.
                        My.Computer.FileSystem.CopyDirectory(item, My.Application.Info.DirectoryPath & "\" & dirName, True)
                    Else
                        Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\" & dirName)
                        My.Computer.FileSystem.CopyDirectory(item, My.Application.Info.DirectoryPath & "\" & dirName, True)
                    End If

                Catch ex As Exception
                    ' Directory copy errors are shown and the loop moves on to the next folder;
                    ' they do not fail step 6.
                    MessageBox.Show("Directories" & ex.Message)
                End Try
            Next

            blnResult = True
        Catch ex As Exception
            WriteErrorLog(ex)
            Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("6", "Failed (View Error Log)")))
            blnResult = False
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Update Process initialization
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateProcess()
        'Progress bar
        Me.Dispatcher.BeginInvoke(New Action(Sub() btnUpdate.Visibility = Windows.Visibility.Collapsed))
        ' Steps run in a fixed chain, each only if the one before returned True: disk space,
        ' download, extract, backup, scripts, stopping the running application, copy. A failed
        ' step has already marked its row and turned the bar red, so the else branches below only
        ' rebind the grid.
        Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Visibility = Windows.Visibility.Visible))

        'Check for free disk space
        If CheckForDiskFreeSpace() Then
            'Fresh datasource for grid control
            Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
            ' The progress targets 10, 30, 50, 75, 90, 95 and 100 mark the end of each step.
            ReportCurrentStatus(10)

            ' Download the ZIP file
            If DownloadUpdateFile() Then
                ReportCurrentStatus(30)
                Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                If ExtractDownloadedFile() Then
                    ReportCurrentStatus(50)
                    Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                    'database backup
                    If BackupDatabase() Then
                        ReportCurrentStatus(75)
                        Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                        If ExecuteScripts() Then
                            ReportCurrentStatus(90)
                            'Copy new files
                            Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                            ' The running application is stopped only after the scripts succeed,
                            ' just before its files are overwritten.
                            KillProcess()
                            ReportCurrentStatus(95)
                            Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                            If CopyNewFiles() Then
                                ReportCurrentStatus(100)
                                ' Step 6 is marked successful only here; CopyNewFiles reports only
                                ' its failures.
                                Me.Dispatcher.BeginInvoke(New Action(Sub() UpdateInstallationProcess("6", "Success")))
                                ' A short pause lets the last progress and status updates show
                                ' before the bar is hidden.
                                System.Threading.Thread.Sleep(100)
                                Me.Dispatcher.BeginInvoke(New Action(Sub() pgUpdateStatus.Visibility = Windows.Visibility.Collapsed))
                                ' Page 2 holds the finish options handled by btnFinish_Click.
                                Me.Dispatcher.BeginInvoke(New Action(Sub() fvUpdateWizard.SelectedIndex = 2))
                            Else
                                Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                            End If
                        Else
                            Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                        End If
                    Else
                        Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                    End If
                Else
                    Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
                End If
            Else
                Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
            End If
        Else
            Me.Dispatcher.BeginInvoke(New Action(Sub() dxgUpdateStatus.ItemsSource = dtCurrentStatus))
        End If

    End Sub

    ''' <summary>
    ''' Report current update status
    ''' </summary>
    ''' <param name="CurrentStatus"></param>
    ''' <remarks></remarks>
    Private Sub ReportCurrentStatus(ByVal CurrentStatus As Integer)
        ' Animates the bar in 0.1 steps with 20 ms pauses. Going from 10 to 30 takes about 200
        ' steps, roughly 4 seconds of extra time on the worker. The Double passed to
        ' ReportProgress is converted to Integer.
        For i As Double = CurrentProcessStatus To CurrentStatus Step 0.1
            System.Threading.Thread.Sleep(20)
            worker.ReportProgress(i)
        Next
        ' Stored so the next call continues from this value.
        CurrentProcessStatus = CurrentStatus
    End Sub

    ''' <summary>
    ''' View error log text file on the installation drive
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OpenErrorLog()
        ' Opens the combined log with its associated program; the file has to exist already.
        System.Diagnostics.Process.Start(String.Format("{0}:\ErrorLog\KHErrorLog.txt", CurrentEvlavelInstallationDrive))
    End Sub

    ''' <summary>
    ''' Write / Log errors on the installation drive
    ''' </summary>
    ''' <param name="ex"></param>
    ''' <remarks></remarks>
    Private Sub WriteErrorLog(ByVal ex As Exception)
        Try
            Dim strPath As String = String.Format("{0}:\ErrorLog\KHErrorLog.txt", CurrentEvlavelInstallationDrive)

            ' The folder is created on first use so that AppendAllText can create the file.
            If Not Directory.Exists(String.Format("{0}:\ErrorLog\", CurrentEvlavelInstallationDrive)) Then
                Directory.CreateDirectory(String.Format("{0}:\ErrorLog\", CurrentEvlavelInstallationDrive))
            End If

            ' Both branches append; the new-file branch only adds a "Start Error Log" header
            ' before the first entry. Each entry is a timestamped heading, the full exception text
            ' including the stack trace, and three line breaks.
            If File.Exists(strPath) Then
                System.IO.File.AppendAllText(strPath, String.Format("Error Occured at-- {0:dd-MMM-yyyy H:mm:ss}{1}", DateTime.Now, Environment.NewLine))
                System.IO.File.AppendAllText(strPath, ex.ToString)
                System.IO.File.AppendAllText(strPath, Environment.NewLine & Environment.NewLine & Environment.NewLine)
            Else
                IO.File.AppendAllText(strPath, String.Format("Start Error Log for today{0}Error Message in  Occured at-- {1:dd-MMM-yyyy H:mm:ss}{0}", Environment.NewLine, DateTime.Now))
                System.IO.File.AppendAllText(strPath, ex.ToString)
                System.IO.File.AppendAllText(strPath, Environment.NewLine & Environment.NewLine & Environment.NewLine)
            End If

        Catch ex1 As Exception
            ' If logging itself fails, the message is shown in a box instead.
            MessageBox.Show(ex1.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Write script execution log on the installation drive
    ''' </summary>
    ''' <param name="Scripts"></param>
    ''' <remarks></remarks>
    Private Sub WriteErrorLogProc(ByVal Scripts As String)
        Try
            Dim strPath As String = String.Format("{0}:\ErrorLog\ScriptRunning.txt", CurrentEvlavelInstallationDrive)

            If Not Directory.Exists(String.Format("{0}:\ErrorLog\", CurrentEvlavelInstallationDrive)) Then
                Directory.CreateDirectory(String.Format("{0}:\ErrorLog\", CurrentEvlavelInstallationDrive))
            End If
            ' WriteAllText replaces the file, so ScriptRunning.txt holds only the latest entry,
            ' such as the masked connection string from BackupDatabase.
            System.IO.File.WriteAllText(strPath, String.Format("Start Error Log for today{0}Error Message in  Occured at-- {1:dd-MMM-yyyy H:mm:ss}{0}", Environment.NewLine, DateTime.Now))
            System.IO.File.AppendAllText(strPath, Scripts)
            System.IO.File.AppendAllText(strPath, Environment.NewLine & Environment.NewLine & Environment.NewLine)

        Catch ex1 As Exception
            MessageBox.Show(ex1.Message)
        End Try
    End Sub
End Class
