''' <summary>
''' The start of the capture window that Windows' Send To menu opens (the shortcut that
''' MainWindow.CreateSendToShortcut makes): one folder sent is captured as a folder, files sent
''' are captured as those files.
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim oWindow As ScanCapture.MainWindow
        If args.Length = 1 AndAlso IO.Directory.Exists(args(0)) Then
            oWindow = New ScanCapture.MainWindow(args(0))
        Else
            oWindow = New ScanCapture.MainWindow(args)
            oWindow.selectFiles = args
        End If
        Dim oApp As New System.Windows.Application
        oApp.Run(oWindow)
    End Sub

End Module
