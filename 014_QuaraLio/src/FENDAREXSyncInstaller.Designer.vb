<System.ComponentModel.RunInstaller(True)> Partial Class FENDAREXSyncInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.InstallQuaraLio = New System.ServiceProcess.ServiceInstaller()
        Me.FENDAREXSyncProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        '
        'InstallQuaraLio
        '
        Me.InstallQuaraLio.Description = "Evlavel File Sharing Sync Service"
        Me.InstallQuaraLio.DisplayName = "Evlavel File Sharing Sync Service"
        Me.InstallQuaraLio.ServiceName = "QuaraLio"
        '
        'FENDAREXSyncProcessInstaller
        '
        Me.FENDAREXSyncProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.FENDAREXSyncProcessInstaller.Password = Nothing
        Me.FENDAREXSyncProcessInstaller.Username = Nothing
        '
        'FENDAREXSyncInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.InstallQuaraLio, Me.FENDAREXSyncProcessInstaller})

    End Sub

    Friend WithEvents InstallQuaraLio As System.ServiceProcess.ServiceInstaller
    Friend WithEvents FENDAREXSyncProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
End Class
