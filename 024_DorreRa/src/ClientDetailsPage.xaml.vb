Imports System.Windows.Forms
Imports System.Windows.Controls
Imports System.Windows
Imports System.Management
Imports DevExpress.Xpf.Core

Public Class ClientDetailsPage
    Implements ICenterForm
    Implements IDisposable

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' This must only run while the page is hosted in a window. The page takes its DataContext
        ' from that window, and it is only reassigned when the two differ.
        If Not Me.DataContext Is Window.GetWindow(Me).DataContext Then
            Me.DataContext = Window.GetWindow(Me).DataContext
        End If

        CurrentUser.SetControlAccess(Me)
    End Sub

    Private WithEvents m_oMatterSelector As MatterSelector
    Dim msCurrentMatterCode As String
    Private WithEvents m_oME As Window

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Me.Visibility = Visibility.Visible Then
            'when the page is loaded we need to know what the current matter is by default
            'to prevent the search being done twice (because refresh is called after the user has selected a new matter)
            msCurrentMatterCode = oMainWindow.moCurrentMatter.MatterCode
            ' Assigning this WithEvents field hooks NewMatterSelected, so the page follows the
            ' selected matter only while it is visible.
            m_oMatterSelector = oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
        Else
            ' Clearing the field unhooks the handler, so a hidden page ignores matter changes.
            m_oMatterSelector = Nothing
        End If
    End Sub
    ''' <summary>
    ''' This is only reached while the page is visible and hooked up in ReloadPage.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String) Handles m_oMatterSelector.NewMatterSelected
        Timer.MatterChanged()
    End Sub

#Region " IDisposable Support "

    ' IDisposable
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' There is no cleanup to do. The flag only makes repeated Dispose calls no-ops.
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
