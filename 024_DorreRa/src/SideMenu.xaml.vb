Imports System.Windows

''' <summary>
''' The main window's side menu (DatabaseWindow.MainSideMenu): one menu per section, shown while
''' the current view is in that section (the view's name starts with the section's name).
''' </summary>
Partial Public Class SideMenu
    Inherits Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shows the section's menu, then refreshes every menu (each returns at once while hidden).
    ''' </summary>
    Public Sub RefreshDataContext()
        ShowFor(ctrSideMenuClientCase, "ClientCase")
        ShowFor(ctrSideMenuSearchOpen, "SearchOpen")
        ShowFor(ctrSideMenuTasks, "Tasks")
        ShowFor(ctrSideMenuTimeCosting, "TimeCosting")

        For Each oMenu As Object In gBar.Children
            Dim oSideBar As ISideBar = TryCast(oMenu, ISideBar)
            If oSideBar IsNot Nothing Then oSideBar.RefreshDataContext()
        Next
    End Sub

    Private Shared Sub ShowFor(ByVal oMenu As UIElement, ByVal sSection As String)
        Dim sView As String = If(KHSkins.KHSkin.CurrentView, "")
        Dim nVisibility As Visibility = If(sView.StartsWith(sSection, StringComparison.Ordinal), Visibility.Visible, Visibility.Collapsed)
        If oMenu.Visibility <> nVisibility Then oMenu.Visibility = nVisibility
    End Sub

End Class
