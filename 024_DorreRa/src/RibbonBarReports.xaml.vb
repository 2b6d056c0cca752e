' Provides the reports ribbon bar, which shows or hides its supervisor-only groups and opens
' report windows from its buttons. RefreshDataContext applies the current user's control access
' and then sets visibility from KHSkin.IsSupervisor. ClickRibbonBarItem computes the shared
' rIsSupervisor flag on each click, then routes by button name to a helper. Each helper opens a
' window owned by the ribbon's host window.
Imports obdanor
Imports System.Windows
Imports System.Windows.Controls

Public Class RibbonBarReports
    Implements IRibbonBar

    ''' <summary>
    ''' Control access is applied first, and then the supervisor setting overrides the visibility of
    ''' these groups. IsSupervisor is itself a Visibility value, so it is assigned directly, and
    ''' only when it differs.
    ''' </summary>
    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
        If gReportsSetup.Visibility <> KHSkins.KHSkin.IsSupervisor Then
            gReportsSetup.Visibility = KHSkins.KHSkin.IsSupervisor
        End If
        If gUserReportsPermission.Visibility <> KHSkins.KHSkin.IsSupervisor Then
            gUserReportsPermission.Visibility = KHSkins.KHSkin.IsSupervisor
        End If

        ' Only Visible shows the report group button; Hidden or Collapsed from IsSupervisor both
        ' collapse it.
        If KHSkins.KHSkin.IsSupervisor = Visibility.Visible Then
            dpTypes_ReportGroupModule.Visibility = Visibility.Visible
        Else
            dpTypes_ReportGroupModule.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Starts False and is overwritten on every click before any report window reads it.
    ''' </summary>
    Private rIsSupervisor As Boolean

    Public Sub New()
        rIsSupervisor = False
        InitializeComponent()
    End Sub

    Private Sub ClickRibbonBarItem(sender As Object, e As RoutedEventArgs)
        Dim o_sender As ImageButton = TryCast(sender, ImageButton)
        ' Supervisor status or either handler-maintenance permission sets the flag passed to the
        ' report windows. It is recomputed on every click for the current user.
        If ((KHSkins.KHSkin.IsSupervisor = Visibility.Visible) Or (Globals.CanChangeOtherHandlerDaybook) Or (Globals.CanMaintainOtherHandlerTimeEntries)) Then
            rIsSupervisor = True
        Else
            rIsSupervisor = False
        End If
        If Not o_sender Is Nothing Then
            ' The button names must match the XAML names exactly; any other name shows that name
            ' in an information message with one OK button.
            Select Case o_sender.Name
                Case "dpReports_Setup"
                    ReportSetup()
                Case "dpReports_PermissionSetup"
                    ShowReportPermission()
                Case "dpReports_SystemReports"
                    ShowReports("SR")
                Case "dpReports_UserReports"
                    ShowReports("UR")
                Case "dpReports_BillingReports"
                    ShowReports("BR")
                Case "dpTypes_ReportGroupModule"
                    MaintainReportGroup()
                Case Else
                    Dim wButtons As New List(Of String)
                    wButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), o_sender.Name, ResCode.GetResourceString("DebugMessage"), MessageDialog.IconType.Information, wButtons, Nothing, 1)
            End Select
        End If
    End Sub

    Private Sub ReportSetup()
        Dim wWindow As Window
        ' The report code is empty here, while ShowReports passes "SR", "UR" or "BR". Show is
        ' non-modal, so several report windows can stay open.
        wWindow = New main_windows("", CurrentUser.msCurrentHandler, rIsSupervisor)
        wWindow.Owner = Window.GetWindow(Me)
        wWindow.Show()
    End Sub

    Private Sub ShowReports(ByVal sName As String)
        Dim wWindow As Window
        wWindow = New main_windows(sName, CurrentUser.msCurrentHandler, rIsSupervisor)
        wWindow.Owner = Window.GetWindow(Me)
        wWindow.Show()
    End Sub

    Private Sub ShowReportPermission()
        Dim wWindow As Window
        ' ShowDialog is modal and blocks the ribbon until the window is closed.
        wWindow = New MaintainSetModulePermissionWindow
        wWindow.Owner = Window.GetWindow(Me)
        wWindow.ShowDialog()
    End Sub

    Private Sub MaintainReportGroup()
        Dim wWindow As Window
        wWindow = New MaintainPermissionGroupWindow
        wWindow.Owner = Window.GetWindow(Me)
        wWindow.ShowDialog()
    End Sub
End Class
