' Shows a dialog with the users logged on to the configured database and the free and used space
' on two drives: the drive holding the program and the drive where SQL Server is installed. The
' constructor keeps the first character of the installation path, and Window_Loaded then fills the
' user grid, the program-drive chart and the SQL-drive chart, in that order. The user list and the
' SQL drive details come from the shared database connection and a separate data handler. Each
' step logs its own errors and leaves its part of the window empty or hidden.
Imports System.Windows
Imports EvlavelData
Imports System.IO
Public Class TaskManager
    Implements IDialog
    ''' <summary>
    ''' Holds one character, the drive letter, and is set only by the constructor.
    ''' </summary>
    Private CurrentEvlavelInstallationDrive As String = String.Empty
    ''' <summary>
    ''' The IDialog hooks in this class are left empty. This dialog has no state to save, no timers
    ''' and no accept or cancel work.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    ''' <summary>
    ''' This is the backing field for Cancelled. Nothing in this class sets it except the property
    ''' setter.
    ''' </summary>
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Public Sub New(CurrentInstallationPath As String)

        ' This call is required by the designer.
        InitializeComponent()
        ' Keeps only the first character. For example, "C:\Apps\Evlavel" gives "C". An empty path
        ' makes Substring throw, so the path must have at least one character.
        CurrentEvlavelInstallationDrive = CurrentInstallationPath.Substring(0, 1)
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The steps run in this order. EvlavelDiskSpace has no handler of its own, so an
        ' exception from it skips SQLDiskSpace.
        Try
            LoadLoggedOnUserInfo()
            EvlavelDiskSpace()
            SQLDiskSpace()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Any failure leaves the grid empty, because the old source is cleared first and the error is
    ''' logged and not rethrown.
    ''' </summary>
    Private Sub LoadLoggedOnUserInfo()
        Try
            grdLoggedonUsers.ItemsSource = Nothing
        Catch
        End Try
        Dim oData As DataTable = Nothing
        Try
            Dim sDatabase As String = DBCode.moKHD.EvlavelDatabase
            Dim oParams(0) As OleDb.OleDbParameter
            ' The query text is looked up by key, and its @Database parameter is bound to the name
            ' of the current database.
            oParams(0) = New OleDb.OleDbParameter("@Database", sDatabase)
            oData = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchCurrentLogonUsers"), oParams)
            grdLoggedonUsers.ItemsSource = oData


        Catch ex As Exception
            Application.LogHandledError(ex)
            ' The table is disposed only if it was filled before the failure, for example if
            ' binding the grid threw.
            If Not oData Is Nothing Then
                Try
                    oData.Dispose()
                    oData = Nothing
                Catch
                End Try
            End If
        End Try
    End Sub
    Private Sub EvlavelDiskSpace()
        ' DriveInfo is built only from a single letter. A value that is not a letter skips the
        ' chart, and the labels keep their design-time text.
        If Not String.IsNullOrEmpty(CurrentEvlavelInstallationDrive) AndAlso CurrentEvlavelInstallationDrive.Length = 1 Then
            If Char.IsLetter(CurrentEvlavelInstallationDrive(0)) Then
                Dim oDrive As New DriveInfo(CurrentEvlavelInstallationDrive)
                ' Converts bytes to GB by dividing by 1048576 and then by 1024. For example,
                ' 53687091200 bytes / 1048576 = 51200, and 51200 / 1024 = 50 GB.
                Dim FreeSpaceAvailable As Decimal = CType(((CType(((oDrive.TotalFreeSpace.ToString) / 1048576 / 1024.0), Decimal))), Decimal)
                ' Used space is not read from the drive. It is total size minus free space, both
                ' in GB. For example, 100 GB - 50 GB = 50 GB.
                Dim UsedSpace As Decimal = CType(((oDrive.TotalSize.ToString) / 1048576 / 1024.0) - ((oDrive.TotalFreeSpace.ToString) / 1048576 / 1024.0), Decimal)

                cc1FreeSpace.Value = FreeSpaceAvailable
                cc1UsedSpace.Value = UsedSpace

                cc1FreeSpace.Argument = "Free Space: " + Math.Round(FreeSpaceAvailable, 2).ToString + " GB"
                cc1UsedSpace.Argument = "Used Space: " + Math.Round(UsedSpace, 2).ToString + " GB"
                ' Produces a label such as "C: - Drive Space availability.".
                lblProgramInstalltionPath.Text = CurrentEvlavelInstallationDrive + ":" + " - Drive Space availability."
            End If
        End If
    End Sub
    Private Sub SQLDiskSpace()
        Dim dtSQLDisk As DataTable = Nothing
        Try
            ' GetSQLInstallationDriveInfo already logs errors and returns Nothing. This extra
            ' guard means any failure ends in the hidden-chart branch.
            dtSQLDisk = GetSQLInstallationDriveInfo()
        Catch
        End Try
        ' If there is no table or no rows, the chart is collapsed and tbDNU is shown in its place.
        If dtSQLDisk Is Nothing Then
            ccSQLInstallationDiskSpace.Visibility = Windows.Visibility.Collapsed
            tbDNU.Visibility = Windows.Visibility.Visible
        Else
            If dtSQLDisk.Rows.Count > 0 Then
                ' Only the first row is used. Its FreeSpace and UsedSpace columns are taken as
                ' already being in GB.
                cc2FreeSpace.Value = CType((dtSQLDisk.Rows(0)("FreeSpace").ToString), Double)
                cc2UsedSpace.Value = CType((dtSQLDisk.Rows(0)("UsedSpace").ToString), Double)

                cc2FreeSpace.Argument = "Free Space: " + Math.Round(Convert.ToDecimal(dtSQLDisk.Rows(0)("FreeSpace").ToString), 2).ToString + " GB"
                cc2UsedSpace.Argument = "Used Space: " + Math.Round(Convert.ToDecimal(dtSQLDisk.Rows(0)("UsedSpace").ToString), 2).ToString + " GB"
                ' Takes the first two characters of Drive. For example, "D:\SQL" gives "D:".
                lblSQLInstallationPath.Text = dtSQLDisk.Rows(0)("Drive").ToString.Substring(0, 2) + " - Drive Space availability (SQL Installed Drive)."
            Else
                ccSQLInstallationDiskSpace.Visibility = Windows.Visibility.Collapsed
                tbDNU.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub
    Public Function GetSQLInstallationDriveInfo() As DataTable
        Dim results As DataTable = Nothing

        Dim sEvlavelDatabase As String = DBCode.moKHD.EvlavelDatabase
        Try
            Dim oParams(1) As OleDb.OleDbParameter
            oParams(0) = New OleDb.OleDbParameter("@DatabaseName", sEvlavelDatabase)
            oParams(1) = New OleDb.OleDbParameter("@BackupPath", "")

            ' Uses a new KHData instead of DBCode.moKHD. It is named after the application and
            ' registered as the current handler before the query runs.
            Dim oData As New KHData
            Call oData.ApplicationName(Globals.GetMyAppName)
            Call Globals.SetCurrentHandler(oData)

            ' The procedure receives the database name and an empty backup path. Its result table
            ' becomes the data for the SQL drive chart.
            results = oData.FillDataTableWithoutTransaction("ky_NETDatabaseInstallationPath", oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return results
    End Function

End Class
