' Turns WPF ribbon-bar button clicks into parameterless events for reordering a brief, opening its
' properties, and moving a document to the top, up, down or bottom. A subscriber handles these
' events and does the actual work. RefreshDataContext, required by IRibbonBar, reapplies the
' current user's control access to the whole bar. ClickRibbonBarItem serves as a generic click
' handler that shows the clicked button's name in an information dialog.
Imports System.Windows
Imports System.Windows.Media.Animation

Public Class RibbonBarBriefTOC
    Implements IRibbonBar

    ''' <summary>
    ''' These events pass no arguments, so handlers must find the affected brief or document through
    ''' their own state.
    ''' </summary>
    Public Delegate Sub ReorderBriefEventHandler()
    Public Event ReorderBrief As ReorderBriefEventHandler

    Public Delegate Sub BriefPropertiesEventHandler()
    Public Event BriefProperties As BriefPropertiesEventHandler

    Public Delegate Sub DocumentManagerBriefTopEventHandler()
    Public Event DocumentManagerBriefTop As DocumentManagerBriefTopEventHandler

    Public Delegate Sub DocumentManagerBriefUpEventHandler()
    Public Event DocumentManagerBriefUp As DocumentManagerBriefUpEventHandler

    Public Delegate Sub DocumentManagerBriefDownEventHandler()
    Public Event DocumentManagerBriefDown As DocumentManagerBriefDownEventHandler

    Public Delegate Sub DocumentManagerBriefBottomEventHandler()
    Public Event DocumentManagerBriefBottom As DocumentManagerBriefBottomEventHandler

    Private WithEvents m_oME As System.Windows.Window

    ''' <summary>
    ''' Passes the bar itself so the user's access settings apply to its controls.
    ''' </summary>
    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext
        'Set right-click authorizations on ribbonbar
        Call CurrentUser.SetControlAccess(Me)
    End Sub

    Private Sub ClickRibbonBarItem(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Cast the sender object into a ribbonbar item
        Dim oItem As ImageButton = TryCast(sender, ImageButton)

        ' A sender that is not an ImageButton is ignored without any message.
        If oItem IsNot Nothing Then

            ' Get the name of the clicked item
            Dim sItemName As String = oItem.Name

            ' The dialog gets a single button whose label comes from the skin's resources.
            Dim oButtons As New List(Of String)

            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), oItem.Name, ResCode.GetResourceString("DebugMessage"), MessageDialog.IconType.Information, oButtons, Nothing, 1)

        End If
    End Sub

    ''' <summary>
    ''' Each Raise handler forwards the click unchanged and leaves the routed event's Handled flag
    ''' as it was.
    ''' </summary>
    Private Sub RaiseDocumentManagerBriefTop(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent DocumentManagerBriefTop()
    End Sub

    Private Sub RaiseDocumentManagerBriefUp(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent DocumentManagerBriefUp()
    End Sub

    Private Sub RaiseDocumentManagerBriefDown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent DocumentManagerBriefDown()
    End Sub

    Private Sub RaiseDocumentManagerBriefBottom(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RaiseEvent DocumentManagerBriefBottom()
    End Sub

    Private Sub RaiseReorderBrief(sender As Object, e As RoutedEventArgs)
        RaiseEvent ReorderBrief()
    End Sub


    Private Sub RaiseBriefProperties(sender As Object, e As RoutedEventArgs)
        RaiseEvent BriefProperties()
    End Sub
End Class
