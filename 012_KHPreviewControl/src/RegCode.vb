''' <summary>
''' What the preview finds out about this machine: Ghostscript, which renders PDF pages to images,
''' and Adobe Acrobat or Reader, whose plug-in shows a PDF in the browser.
''' </summary>
Public Class RegCode

    Private Shared mbGhostScriptChecked As Boolean = False
    Private Shared mbGhostScriptActive As Boolean = False
    Public Shared Function IsGhostscriptActive() As Boolean
        ' The check runs once per process, and a False result is cached too. Ghostscript installed
        ' while the app is running is not seen until restart.
        If RegCode.mbGhostScriptChecked = False Then
            RegCode.mbGhostScriptChecked = True
            Dim rkMe As Microsoft.Win32.RegistryKey = Nothing
            Try
                ' The presence of the uninstall key is the only test. The native view, the
                ' Wow6432Node view and the explicit 64-bit view are tried in turn, so the key is
                ' found whichever bitness the app and Ghostscript use.
                rkMe = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
            Catch ex As Exception
                rkMe = Nothing
            End Try
            If rkMe Is Nothing Then
                Try
                    rkMe = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432node\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                Catch ex As Exception
                    rkMe = Nothing
                End Try
            End If
            If rkMe Is Nothing Then
                Try
                    rkMe = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                    rkMe = rkMe.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
                Catch ex As Exception
                End Try
            End If
            If rkMe IsNot Nothing Then
                RegCode.mbGhostScriptActive = True
                RegCode.msGhostScriptFolder = CStr(rkMe.GetValue("InstallLocation", ""))
                rkMe.Dispose()
                rkMe = Nothing
            End If
        End If
        Return RegCode.mbGhostScriptActive
    End Function

    Private Shared msGhostScriptFolder As String = String.Empty

    ''' <summary>
    ''' The Ghostscript console program (gswin64c.exe or gswin32c.exe) in the folder its installer
    ''' recorded (InstallLocation) or in its bin folder; empty where there is none.
    ''' </summary>
    Public Shared ReadOnly Property GhostScriptPath As String
        Get
            If IsGhostscriptActive() AndAlso String.IsNullOrEmpty(msGhostScriptFolder) = False Then
                For Each sProgram As String In {"gswin64c.exe", "gswin32c.exe"}
                    For Each sFolder As String In {msGhostScriptFolder, IO.Path.Combine(msGhostScriptFolder, "bin")}
                        If IO.File.Exists(IO.Path.Combine(sFolder, sProgram)) Then Return IO.Path.Combine(sFolder, sProgram)
                    Next
                Next
            End If
            Return String.Empty
        End Get
    End Property

    Private Shared mbAcrobatChecked As Boolean = False
    Private Shared mbAcrobatActive As Boolean = False

    ''' <summary>
    ''' Whether Acrobat or Reader has registered its browser control (the ProgID AcroPDF.PDF). Checked
    ''' once per process.
    ''' </summary>
    Public Shared Function IsAcrobatActive() As Boolean
        If RegCode.mbAcrobatChecked = False Then
            RegCode.mbAcrobatChecked = True
            Try
                Using rkMe As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("AcroPDF.PDF", False)
                    RegCode.mbAcrobatActive = rkMe IsNot Nothing
                End Using
            Catch
            End Try
        End If
        Return RegCode.mbAcrobatActive
    End Function

End Class
