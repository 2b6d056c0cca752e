Imports System.Windows

''' <summary>
''' The ribbon's Setup tab (RibbonBar.grbSetup): the system, user and control set-up windows. Each
''' opens as a dialog owned by the main window. File Sharing is hidden while file sharing is off.
''' </summary>
Public Class RibbonBarSetup
    Implements IRibbonBar

    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Dispatches the tab's buttons by their x:Name, as the Maintain tab does.
    ''' </summary>
    Private Sub ClickRibbonBarItem(sender As Object, e As RoutedEventArgs)
        Dim oBarItem As ImageButton = TryCast(sender, ImageButton)
        If oBarItem Is Nothing Then Exit Sub

        Dim oWindow As Window = Nothing
        Select Case oBarItem.Name
            Case "dp_SystemConfiguration"
                oWindow = New SystemConfigurationDialog
            Case "dp_FileSharing"
                oWindow = New FileSharingSetupWindow
            Case "dp_NewUser"
                oWindow = New NewUserDialog
            Case "dp_ChangePassword"
                oWindow = New ChangePasswordDialog
            Case "dp_SecurityNetGroups"
                oWindow = New SecurityNetGroupsWindow
            Case "dp_ControlManager"
                oWindow = New KeyhouseControlManagerDialog
            Case "dp_ControlProfiles"
                oWindow = New EvlavelControlProfilesDialog
            Case "dp_ControlGroups"
                oWindow = New EvlavelControlGroupsWindow
            Case "dp_ControlAccess"
                oWindow = New EvlavelControlAccessDialog
        End Select

        If oWindow IsNot Nothing Then
            oWindow.Owner = Window.GetWindow(Me)
            oWindow.ShowDialog()
        End If
    End Sub

End Class
