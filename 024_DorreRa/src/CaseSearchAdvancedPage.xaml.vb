' Hosts an advanced matter search control in a page and turns a chosen result into the current
' matter. ReloadPage adds the search control to SearchHost only while the page is visible. The
' control's ItemSelected event, wired through the WithEvents field, hands the chosen matter on to
' the client case view. Dispose drops the held references and empties SearchHost.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Public Class CaseSearchAdvancedPage
    Inherits UserControl
    Implements ICenterForm, IDisposable

    Private WithEvents m_oME As Window
    Private mbLoading As Boolean
    ''' <summary>
    ''' Declared WithEvents, so assigning it in ReloadPage hooks khAMS_ItemSelected, and setting it
    ''' to Nothing unhooks the handler.
    ''' </summary>
    Private WithEvents khAMS As KHWPFMatSearch.AdvancedMatterSearchFmw

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        ' When the page is not visible, FWDoEvents is called once and visibility is checked again
        ' before deciding whether to attach the search control.
        If Me.Visibility <> Visibility.Visible Then FWDoEvents()
        If Me.Visibility = Visibility.Visible Then
            CurrentMatter.UpdateSelectControls(True)
            khAMS = AMS
            SearchHost.Children.Add(khAMS)
        Else
            khAMS = Nothing
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub khAMS_ItemSelected(ByVal oItem As KHWPFMatSearch.MatterListEntry) Handles khAMS.ItemSelected
        ' The current matter is set first; only then is the ClientCaseMain menu entry made active.
        SetCurrentMatterAndFormFields(oItem.Matter)
        oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
    End Sub

    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.khAMS = Nothing
                Me.m_oME = Nothing
                Me.SearchHost.Children.RemoveRange(0, Me.SearchHost.Children.Count)
            End If
        End If
        ' This is set even when disposing is False, so any later call skips the cleanup block.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
