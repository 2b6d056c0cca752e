''' <summary>
''' Messages to the user, the case label and the wake-up call to the main program, as Document
''' Assist calls them.
''' </summary>
Friend NotInheritable Class Globals

    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer

    ''' <summary>
    ''' Shows the message with its icon and an OK button. The callers offer one button, so the
    ''' answer is always nDefaultButton.
    ''' </summary>
    Friend Shared Function ShowMessage(ByVal oOwner As Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As KHSkins.IconType,
                                       ByVal sButtons As List(Of String), ByVal sTooltips As List(Of String), ByVal nDefaultButton As Integer) As Integer
        Dim aImages() As MessageBoxImage = {MessageBoxImage.Information, MessageBoxImage.Question, MessageBoxImage.Warning, MessageBoxImage.Exclamation, MessageBoxImage.Error}
        If oOwner Is Nothing Then
            MessageBox.Show(sMessage, sTitle, MessageBoxButton.OK, aImages(nIcon))
        Else
            MessageBox.Show(oOwner, sMessage, sTitle, MessageBoxButton.OK, aImages(nIcon))
        End If
        Return nDefaultButton
    End Function

    ''' <summary>The term for a case: the CaseLabel setting, or "Case" when it is not set.</summary>
    Friend Shared ReadOnly Property CaseLabel As String
        Get
            Dim sLabel As String = String.Empty
            Try
                sLabel = SharedProc.GetConfigurationSetting("CaseLabel")
            Catch
            End Try
            Return If(String.IsNullOrEmpty(sLabel), "Case", sLabel)
        End Get
    End Property

    ''' <summary>
    ''' Tells DorreRa of this Windows session (message 4099 to its main window) to paste the code
    ''' on the clipboard into its Document Assist windows. Nothing happens when it does not run.
    ''' </summary>
    Friend Shared Sub SendStringToFramework()
        Dim oMe As Process = Process.GetCurrentProcess
        For Each oFramework As Process In Process.GetProcessesByName("DorreRa")
            If oFramework.SessionId = oMe.SessionId AndAlso oFramework.Id <> oMe.Id Then
                PostMessage(oFramework.MainWindowHandle, 4099, IntPtr.Zero, IntPtr.Zero)
                Exit For
            End If
        Next
    End Sub

End Class
