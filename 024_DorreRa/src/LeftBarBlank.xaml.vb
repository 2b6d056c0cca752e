' Empty left-bar view whose two button handlers act on the hosting DatabaseWindow. One hides the
' left bar and the other toggles its resizability, and each then saves the window state so the
' change persists.
Imports System.Windows

Public Class LeftBarBlank
    Implements ICenterBar

#Region "Sub RefreshDataContext"
    Public Sub RefreshDataContext() Implements ICenterBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub
#End Region

#Region "Button_Click_2"
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        ' Requires this control to sit inside a DatabaseWindow; otherwise the cast or the member
        ' access below fails.
        Dim oParentWindow As DatabaseWindow = Window.GetWindow(Me)
        oParentWindow.oWindowBarHandler.LeftBarVisible = False
        oParentWindow.SaveWindowState()
    End Sub
#End Region

#Region "Button_Click_8"
    Private Sub Button_Click_8(sender As Object, e As RoutedEventArgs)
        Dim oParentWindow As DatabaseWindow = Window.GetWindow(Me)
        ' Flips the current setting, so each click alternates between resizable and fixed.
        oParentWindow.oWindowBarHandler.LeftBarResizable = Not oParentWindow.oWindowBarHandler.LeftBarResizable
        oParentWindow.SaveWindowState()
    End Sub
#End Region

End Class
