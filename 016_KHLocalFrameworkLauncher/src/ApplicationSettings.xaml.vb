' A WPF settings window collects two locations for DorreRa.exe: a local path on a fixed drive, and
' a network path kept in UNC form. On load it guesses the network location from the running
' assembly's folder, using the Windows mpr.dll connection API to turn a mapped drive letter into a
' UNC path. Each browse button opens a file dialog and checks that the chosen name ends in
' \dorrera.exe. It then runs the local or network check and, only if that passes, stores the path
' in both the text box and the matching property. Validate runs after every change and also gates
' the OK button, which ends the hosting dialog with a True result.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Public Class ApplicationSettings

#Region "WNetGetConnection Dll"
    ''' <summary>
    ''' GetUNCPath passes a drive such as "K:" and a space-filled string as the buffer, with the
    ''' buffer's length as the size, and treats a return of zero as success.
    ''' </summary>
    Private Declare Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionA" (ByVal lpszLocalName As String, ByVal lpszRemoteName As String, ByRef cbRemoteName As Integer) As Integer
#End Region

    ''' <summary>
    ''' Within this class it is set only by the local browse button, after CheckLocalPath accepts
    ''' the path; while it is empty, Validate fails.
    ''' </summary>
    Public Property LocalLocation As String

    ''' <summary>
    ''' Within this class it only receives paths starting with "\\", either from the load-time guess
    ''' or from the network browse button after CheckNetworkPath accepts the path.
    ''' </summary>
    Public Property NetworkLocation As String

    Private Sub ApplicationSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Application.DisableMinimizeButton(Me)
        Application.DisableMaximizeButton(Me)

        Dim sPath As String

        ' For example, if the assembly runs as K:\apps\Launcher.exe and K: maps to \\srv\share,
        ' the result is \\srv\share\apps\DorreRa.exe; a run from a fixed drive keeps its C:\ form
        ' and is not used.
        sPath = Reflection.Assembly.GetExecutingAssembly.Location
        sPath = GetUNCPath(sPath)
        sPath = sPath.Substring(0, sPath.LastIndexOf("\"))
        sPath = IO.Path.Combine(sPath, "DorreRa.exe")

        ' Only a UNC result is taken, and the file's existence is not checked here; Validate
        ' reports a missing file.
        If Not String.IsNullOrEmpty(sPath) AndAlso sPath.Length > 2 AndAlso sPath.Substring(0, 2) = "\\" Then
            tbNetworkLocation.Text = sPath
            NetworkLocation = sPath
        End If

        Validate()

    End Sub

    Private Sub ApplicationSettings_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Resetting to Height after each resize lets the window grow and shrink as Validate shows
        ' or collapses the error panel, while any width the user chose is kept.
        SizeToContent = SizeToContent.Height
    End Sub

    Private Sub btnSelectLocalLocation_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectLocalLocation.Click
        Dim dlg As System.Windows.Forms.FileDialog
        Dim sPath As String = String.Empty
        Dim iPos As Integer

        dlg = New System.Windows.Forms.OpenFileDialog

        dlg.CheckPathExists = True
        ' The file need not exist yet, so a folder without DorreRa.exe can be chosen;
        ' CheckLocalPath then requires that folder to be empty.
        dlg.CheckFileExists = False
        dlg.FileName = "DorreRa.exe"
        dlg.Filter = "DorreRa.exe|DorreRa.exe"

        If dlg.ShowDialog() = Forms.DialogResult.OK Then
            sPath = dlg.FileName
            iPos = sPath.ToLower.LastIndexOf("\dorrera.exe")
            ' This is a case-insensitive check that the name ends in "\dorrera.exe". The
            ' leading backslash rejects names like "xdorrera.exe".
            If iPos > -1 AndAlso sPath.Substring(iPos).ToLower = "\dorrera.exe" Then
                ' file path ends with \dorrera.exe as it should. Check path
                If CheckLocalPath(sPath) Then
                    ' On any rejection the earlier LocalLocation and text box value stay as they
                    ' were.
                    tbLocalLocation.Text = dlg.FileName
                    LocalLocation = dlg.FileName
                End If
            End If
        End If
        dlg.Dispose()
        dlg = Nothing

        ' Validate runs even after a cancel or a rejected choice, so the message always matches
        ' the stored values.
        Validate()

    End Sub

    Private Sub btnSelectNetworkLocation_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectNetworkLocation.Click
        Dim dlg As System.Windows.Forms.FileDialog
        Dim sPath As String = String.Empty
        Dim iPos As Integer
        Dim bKDrive As Boolean = False
        Dim sKPath As String = String.Empty
        Dim bHDrive As Boolean = False
        Dim sHPath As String = String.Empty
        Dim bNDrive As Boolean = False
        Dim sNPath As String = String.Empty
        Dim bTDrive As Boolean = False
        Dim sTPath As String = String.Empty

        dlg = New System.Windows.Forms.OpenFileDialog

        dlg.CheckPathExists = True
        ' Unlike the local dialog, the network file must already exist.
        dlg.CheckFileExists = True
        dlg.FileName = "DorreRa.exe"
        dlg.Filter = "DorreRa.exe|DorreRa.exe"

        ' Check for mapped network drives
        Dim dInfo() As IO.DriveInfo
        ' Only the mapped network drives K:, H:, N: and T: are looked at, each converted to its
        ' UNC root for use as the dialog's start folder.
        dInfo = IO.DriveInfo.GetDrives
        For Each d In dInfo
            If d.DriveType = IO.DriveType.Network Then
                Select Case d.Name.ToLower
                    Case "k:\"
                        bKDrive = True
                        sKPath = GetUNCPath("K:\")
                    Case "h:\"
                        bHDrive = True
                        sHPath = GetUNCPath("H:\")
                    Case "n:\"
                        bNDrive = True
                        sNPath = GetUNCPath("N:\")
                    Case "t:\"
                        bTDrive = True
                        sTPath = GetUNCPath("T:\")
                End Select
            End If
        Next

        ' Select Case True takes the first flag that is set, in the order K, H, N, T, whatever
        ' order the drives were listed in; for example, with both H: and T: mapped, the dialog
        ' starts at H:'s UNC root.
        Select Case True
            Case bKDrive
                dlg.InitialDirectory = sKPath
            Case bHDrive
                dlg.InitialDirectory = sHPath
            Case bNDrive
                dlg.InitialDirectory = sNPath
            Case bTDrive
                dlg.InitialDirectory = sTPath
        End Select

        If dlg.ShowDialog() = Forms.DialogResult.OK Then
            sPath = dlg.FileName
            iPos = sPath.ToLower.LastIndexOf("\dorrera.exe")
            If iPos > -1 AndAlso sPath.Substring(iPos).ToLower = "\dorrera.exe" Then
                ' file path ends with \dorrera.exe as it should. Check path
                If CheckNetworkPath(sPath) Then
                    ' CheckNetworkPath converted only its own copy, so the path is converted again
                    ' here; for example, K:\apps\DorreRa.exe is stored as
                    ' \\srv\share\apps\DorreRa.exe.
                    sPath = GetUNCPath(sPath)
                    tbNetworkLocation.Text = sPath
                    NetworkLocation = sPath
                End If
            End If
        End If
        dlg.Dispose()
        dlg = Nothing

        Validate()

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' When validation fails, the window stays open with the error panel visible.
        If Validate() = True Then
            Dim w As Window

            w = Window.GetWindow(Me)
            ' In WPF, setting DialogResult on a window shown with ShowDialog ends the dialog, and
            ' ShowDialog then returns True.
            w.DialogResult = True
            w.Close()
        End If
    End Sub

    Private Function Validate() As Boolean
        Dim sMessage As String = String.Empty
        Dim bResult As Boolean = True

        ' All three error elements start collapsed, and the end of the method shows or hides them
        ' together according to the result.
        tbMessage.Visibility = Visibility.Collapsed
        tbTFINTBA.Visibility = Visibility.Collapsed
        gError.Visibility = Visibility.Collapsed

        If String.IsNullOrEmpty(LocalLocation) Then
            bResult = False
            ' A newline is added only when earlier text exists, so the first message has no blank
            ' line before it.
            If Not String.IsNullOrEmpty(sMessage) Then
                sMessage &= vbNewLine
            End If
            sMessage &= "- Please select a valid Local Location for DorreRa.exe"
        Else
            Try
                ' The Boolean result is ignored: a local file that does not exist yet is allowed,
                ' and only an exception from the check counts as an error.
                IO.File.Exists(LocalLocation)
            Catch ex As Exception
                bResult = False
                If Not String.IsNullOrEmpty(sMessage) Then
                    sMessage &= vbNewLine
                End If
                sMessage &= "- Error checking local file location" & vbNewLine & ex.Message
            End Try
        End If

        If String.IsNullOrEmpty(NetworkLocation) Then
            bResult = False
            If Not String.IsNullOrEmpty(sMessage) Then
                sMessage &= vbNewLine
            End If
            sMessage &= "- Please select a valid Network Location for DorreRa.exe"
        Else
            Try
                ' A network file must exist, so a False result here is an error as well.
                If IO.File.Exists(NetworkLocation) = False Then
                    bResult = False
                    If Not String.IsNullOrEmpty(sMessage) Then
                        sMessage &= vbNewLine
                    End If
                    sMessage &= "- DorreRa.exe was not found at Network location"
                End If
            Catch ex As Exception
                bResult = False
                If Not String.IsNullOrEmpty(sMessage) Then
                    sMessage &= vbNewLine
                End If
                sMessage &= "- Error checking network file location" & vbNewLine & ex.Message
            End Try
        End If

        ' The text is set even when the result is valid, which clears any earlier message.
        tbMessage.Text = sMessage
        If bResult = True Then
            tbMessage.Visibility = Visibility.Collapsed
            tbTFINTBA.Visibility = Visibility.Collapsed
            gError.Visibility = Visibility.Collapsed
        Else
            tbMessage.Visibility = Visibility.Visible
            tbTFINTBA.Visibility = Visibility.Visible
            gError.Visibility = Visibility.Visible
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Returns True only for a path on a fixed drive whose folder exists and either already holds
    ''' the file or is completely empty; only the non-empty folder case tells the user why.
    ''' </summary>
    Private Function CheckLocalPath(ByVal sPath As String) As Boolean
        Dim bExists As Boolean = False
        Dim sDrive As String = String.Empty
        Dim bLocal As Boolean = False

        ' Confirms path is:
        ' - Not a network (UNC) path.
        ' - There is an actual drive present for the path.
        ' - The drive for the path is a local drive.
        ' - The directory for the path either contains the file or is empty.
        If String.IsNullOrEmpty(sPath) = True Then
            Return False
        End If
        If sPath.Length < 3 Then
            Return False
        End If
        If sPath.Substring(0, 2) = "\\" Then
            Return False
        End If
        ' The first three characters, such as "c:\", are compared in lower case with each drive's
        ' name; a drive that is missing, removable, mapped or optical leaves bLocal False.
        sDrive = sPath.Substring(0, 3).ToLower
        For Each d In IO.DriveInfo.GetDrives
            If d.ToString.ToLower = sDrive Then
                If d.DriveType = IO.DriveType.Fixed Then
                    bLocal = True
                End If
                Exit For
            End If
        Next
        If bLocal = False Then
            Return False
        End If

        ' For example, "C:\Tools\DorreRa.exe" gives the folder "C:\Tools"; for a file in a drive
        ' root such as "C:\DorreRa.exe" the folder is "C:", with no trailing backslash.
        Dim iPos As Integer = sPath.LastIndexOf("\")
        If iPos < 0 Then
            Return False
        End If

        ' Check base directory
        Try
            ' Any exception while checking is treated the same as a folder that does not exist.
            bExists = IO.Directory.Exists(sPath.Substring(0, iPos))
        Catch
        End Try
        If Not bExists Then
            Return False
        End If

        ' Check for file
        Try
            ' An existing DorreRa.exe is accepted whatever else the folder holds.
            bExists = IO.File.Exists(sPath)
        Catch
        End Try
        If bExists Then
            Return True
        End If

        ' Detected a preexisting path with no specific file selected. Check if directory has any content.
        Dim edSub As IEnumerable(Of String) = Nothing
        Dim edAll As IEnumerable(Of String) = Nothing

        Try
            edSub = IO.Directory.EnumerateDirectories(sPath.Substring(0, iPos))
            edAll = IO.Directory.EnumerateFiles(sPath.Substring(0, iPos), "*.*", IO.SearchOption.AllDirectories)
        Catch
        End Try
        ' If either enumeration could not be created, the exception was swallowed and the variable
        ' is still Nothing, so the path is rejected.
        If edSub Is Nothing Then
            Return False
        End If
        If edAll Is Nothing Then
            Return False
        End If
        ' bEmpty ends up True when the folder holds any subfolder, or any file at any depth.
        Dim bEmpty As Boolean = False
        If edSub.Count > 0 Then
            bEmpty = True
        ElseIf edAll.Count > 0 Then
            bEmpty = True
        End If
        If bEmpty = False Then
            ' Directory empty. Good
            Return True
        End If

        MsgBox("You cannot use this location. It already contains other files. Please clear out the location manually or pick a different location", MsgBoxStyle.Exclamation, "Cannot use this location")
        Return False

    End Function

    Private Function CheckNetworkPath(ByVal sPath As String) As Boolean
        Dim bExists As Boolean = False
        Dim sDrive As String = String.Empty

        ' Confirms path is a network location
        If String.IsNullOrEmpty(sPath) = True Then
            Return False
        End If
        If sPath.Length < 3 Then
            Return False
        End If
        ' A path without "\\" passes only if it names an existing file whose drive converts to a
        ' UNC path; for example, C:\x\DorreRa.exe keeps its "C:" prefix and returns False.
        If sPath.Substring(0, 2) <> "\\" Then
            ' Path may be a mapped network drive. Check if there is a file with the same name as the selected path.
            Try
                If IO.File.Exists(sPath) Then
                    sPath = GetUNCPath(sPath)
                End If
            Catch
            End Try
            If sPath.Substring(0, 2) <> "\\" Then
                ' Path is still not to a network resource. Return false
                Return False
            End If
        End If

        ' Only the local copy was converted, and the folder and file checks below use that
        ' converted UNC form.
        Dim iPos As Integer = sPath.LastIndexOf("\")
        If iPos < 0 Then
            Return False
        End If

        ' Check base directory
        Try
            bExists = IO.Directory.Exists(sPath.Substring(0, iPos))
        Catch
        End Try
        If Not bExists Then
            Return False
        End If

        ' Check for file
        Try
            bExists = IO.File.Exists(sPath)
        Catch
        End Try
        If bExists Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Turns a path on a mapped network drive into UNC form by replacing its drive letter with the
    ''' remote name; paths that are already UNC, not on a network drive, or whose lookup fails come
    ''' back unchanged.
    ''' </summary>
    Private Shared Function GetUNCPath(ByVal sFilePath As String) As String

        Dim sReturnPath As String
        Dim sPath As String
        Dim iRc As Integer
        Dim iDriveType As Integer
        Dim sBuff As String
        Dim dInfo As IO.DriveInfo()
        Dim d As IO.DriveInfo

        dInfo = IO.DriveInfo.GetDrives
        Dim r As New System.Text.StringBuilder

        If sFilePath.StartsWith("\\") Then
            sReturnPath = sFilePath
            Return sReturnPath
        End If

        sBuff = Space(160)
        sReturnPath = ""
        ' This assumes a path of at least three characters in drive form, such as "K:\...", which
        ' matches DriveInfo names.
        sPath = sFilePath.Substring(0, 3)
        For Each d In dInfo
            ' If no drive name matches, iDriveType stays 0, which is not Network, so the path is
            ' returned unchanged.
            If d.Name = sPath Then iDriveType = d.DriveType : Exit For
        Next

        If iDriveType = IO.DriveType.Network Then
            iRc = WNetGetConnection(sFilePath.Substring(0, 2), sBuff, sBuff.Length)
            If iRc = 0 Then
                sBuff = sBuff.Trim
                ' The API writes a NUL-terminated name into the space-padded buffer, so copy up to
                ' the first NUL. For example, if K: maps to "\\srv\share", then
                ' "K:\apps\DorreRa.exe" becomes "\\srv\share\apps\DorreRa.exe".
                For x As Integer = 0 To sBuff.Length - 1
                    If Not Asc(sBuff.Chars(x)) > 0 Then Exit For
                    r.Append(sBuff.Chars(x))
                Next
                r.Append(sFilePath.Substring(2))
                sReturnPath = r.ToString
                r = Nothing
                Return sReturnPath
            End If

            ' A nonzero return from the API means no remote name was found, so the original
            ' drive-letter path is returned.
            Return sFilePath
        End If

        Return sFilePath

    End Function

End Class
