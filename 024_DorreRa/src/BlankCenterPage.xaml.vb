Imports System.Windows

Public Class BlankCenterPage
    Implements ICenterForm

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        Me.DataContext = Nothing

        Dim objCurrent As Window
        ' GetWindow returns Nothing before the page is placed in a window, so this must run after
        ' it is hosted.
        objCurrent = Window.GetWindow(Me)
        Me.DataContext = objCurrent.DataContext

        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

End Class
