Imports System.Windows

Public Class CurrentCasePage
    Implements ICenterForm
    Implements IDisposable

    Private WithEvents m_oME As Window

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' The page shares its host window's DataContext. The page must be in a window when this is
        ' called.
        If Not Me.DataContext Is Window.GetWindow(Me).DataContext Then
            Me.DataContext = Window.GetWindow(Me).DataContext
        End If

        CurrentUser.SetControlAccess(Me)
    End Sub


    ''' <summary>
    ''' There is no reload work to do here. Unlike the client page, this page does not follow the
    ''' matter selector.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

#Region " IDisposable Support "

    ' IDisposable
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Nothing is released here. The flag just marks the page as disposed, so later calls do
        ' nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
