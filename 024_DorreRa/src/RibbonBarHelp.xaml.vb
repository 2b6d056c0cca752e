' Holds the help ribbon bar. A shared click handler uses the button name to open the about,
' licence or task manager dialog modally, open the manual through the shell, or start the external
' updater. Any name it does not recognise is shown in a debug message. RefreshDataContext
' reapplies user access and sets the update button's visibility from IsSupervisor.
' KeyhouseDeployedPath trims the program location to its parent folder, and both the updater and
' the task manager receive that folder.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.IO


Public Class RibbonBarHelp
    Implements IRibbonBar
    Private WithEvents m_oME As Window


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
        ' Because this runs after SetControlAccess, the supervisor flag has the last word on this
        ' button's Visibility.
        Me.gHelp_SoftwareUpdate.Visibility = KHSkins.KHSkin.IsSupervisor
    End Sub

    Private Sub ClickRibbonBarItem(sender As Object, e As Windows.RoutedEventArgs)
        Dim oItem As ImageButton = TryCast(sender, ImageButton)
        If oItem IsNot Nothing Then
            Select Case oItem.Name

                Case "gHelp_About"
                    Dim oVersionInfo As New AboutWindow
                    oVersionInfo.Owner = Window.GetWindow(Me)
                    oVersionInfo.ShowDialog()
                Case "gHelp_Manual"
                    Dim sProgram As String = "http://support.example/downloads/SQLVersions/Docs/Manuals/FrameWork/"
                    Dim ps As New Process
                    ps.StartInfo.FileName = sProgram
                    ' Shell execute lets the system's default handler open the address. Disposing
                    ' the Process object right after only frees its handle and does not end the
                    ' launched program.
                    ps.StartInfo.UseShellExecute = True
                    ps.StartInfo.RedirectStandardOutput = False
                    ps.Start()
                    ps.Dispose()

                Case "gHelp_SoftwareUpdate"
                    CurrentVersionInfo()
                Case "gHelp_Registration"
                    GetLicenseInformation()
                Case "gHelp_Taskmanager"
                    GetTaskManager()
                Case Else
                    Dim lstButtons As New List(Of String)
                    lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ' Any button name not matched above is shown with its Name as a debug message,
                    ' so a new button without a case here shows up this way.
                    Globals.ShowMessage(Window.GetWindow(Me), oItem.Name, ResCode.GetResourceString("DebugMessage"), MessageDialog.IconType.Information, lstButtons, Nothing, 1)

            End Select
        End If
    End Sub

    Private Sub CurrentVersionInfo()

        Dim CurrentVersionString = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        Dim UpdateServerString As String = DBCode.moKHD.KeyhouseServer()
        Dim UpdateDatabaseString As String = DBCode.moKHD.KeyhouseDatabase()

        Dim UpdateInstanceString As String = Encryption.Decrypt(DBCode.moKHD.Keyhouse)
        Dim TDFString As String = Encryption.Decrypt(DBCode.moKHD.TDF)


        ' For a program location such as C:\App\Bin\, the updater is given the parent folder
        ' C:\App\.
        Dim UpdateCurrentPath As String = KeyhouseDeployedPath(Globals.EvlavelProgramLocation)

        ' Spaces in the path travel as ?, which ObroVio turns back into spaces
        UpdateCurrentPath = UpdateCurrentPath.Replace(" ", "?")

        Dim updateProcessRL As Process = Nothing

        Try

            ' The exe is looked for directly in the program location, so that location must end
            ' with a backslash for the joined path to be valid.
            If KHNetworkSecurity.NetworkSecurity.FileExists(Globals.EvlavelProgramLocation + "ObroVio.exe") = True Then

                ' The values form one comma-separated string in a fixed order, handed over on
                ' ObroVio's standard input so that the decrypted values stay off the command line.
                ' A comma inside any value shifts every field after it.
                Dim oStartInfo As New System.Diagnostics.ProcessStartInfo(Globals.EvlavelProgramLocation + "ObroVio.exe")
                oStartInfo.UseShellExecute = False
                oStartInfo.RedirectStandardInput = True
                updateProcessRL = System.Diagnostics.Process.Start(oStartInfo)
                updateProcessRL.StandardInput.WriteLine(CurrentVersionString + "," + UpdateServerString + "," + UpdateDatabaseString + "," + UpdateInstanceString + "," + TDFString + "," + UpdateCurrentPath)
                updateProcessRL.StandardInput.Close()

            Else

                Dim lstButtons As New List(Of String)
                lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ComponentMissing"), ResCode.GetResourceString("CheckForUpdate"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)

            End If
        Catch ex As Exception

            Dim lstErrorButtons As New List(Of String)
            lstErrorButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ' A failure while starting or writing to the updater is shown with the exception's own
            ' message. The process object is then released, and the inner Try swallows the error
            ' when no process was started.
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("CheckForUpdate"), MessageDialog.IconType.Exclamation, lstErrorButtons, Nothing, 1)

            Try
                updateProcessRL.Dispose()
            Catch

            End Try

            updateProcessRL = Nothing

        End Try

    End Sub
    Public Function KeyhouseDeployedPath(ByVal InstallationPath As String) As String
        Dim sDeployedPath As String = String.Empty
        ' The path is split on backslashes and all but the last two pieces are kept, each followed
        ' by a backslash. C:\App\Bin\ splits into C:, App, Bin and an empty piece, giving C:\App\.
        ' Without a trailing backslash one more folder is dropped: C:\App\Bin gives C:\. Fewer
        ' than three pieces, as with C:\, give an empty string.
        Dim sPathStrArray() As String = InstallationPath.Split("\"c)

        For iIndec1 As Integer = 0 To (sPathStrArray.Count - 3)
            sDeployedPath = sDeployedPath + sPathStrArray(iIndec1)
            'Add Slash only if necessary
            If iIndec1 <> sPathStrArray.Count - 2 Then
                sDeployedPath = sDeployedPath + "\"
            End If
        Next
        KeyhouseDeployedPath = sDeployedPath
    End Function

    Private Sub GetLicenseInformation()

        Dim winActivation As New Activation("LicenseInfo")
        winActivation.Owner = Window.GetWindow(Me)
        winActivation.ShowDialog()
    End Sub

    Private Sub GetTaskManager()
        Dim keyhouseDeployedLocation As String = KeyhouseDeployedPath(Globals.EvlavelProgramLocation)
        ' The task manager receives the parent folder computed above rather than the program
        ' location itself.
        Dim winTaskManager As New TaskManager(keyhouseDeployedLocation)
        winTaskManager.Owner = Window.GetWindow(Me)
        winTaskManager.ShowDialog()
    End Sub

End Class
