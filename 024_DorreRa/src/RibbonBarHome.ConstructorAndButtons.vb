' Sets up the home ribbon bar and handles several of its buttons. The constructor builds captions
' from the configurable labels in Globals and decides whether the document assist tester button is
' shown. It then hooks DataContextChanged. The click handlers work on main window state reached
' through Globals.oMainWindow: adding dictation, resetting the overview layout, folder sync,
' choosing the PDF previewer, showing a single tester window, switching calendar buttons on every
' ribbon bar, and raising a timer restart event.
Option Strict Off

Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.NavBar
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports EvlavelUtilities
Imports EvlavelUtilities.Conversion
Imports EvlavelUtilities.DateTimeFunctions
Imports KHCaseImport
Imports DevExpress.XtraScheduler
Imports EvlavelUtilities.StringHelpers
Imports DevExpress.Printing.Core
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports KHDocManager.Explorer


Imports DorreRa.FoldersTree
Imports KHDtSearchS
Imports KHPreviewControl
Imports KHDocFolderTree.Explorer
Imports KHDestroyMatter

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The label is pluralised by appending "s", so an AssociateLabel of "Associate" gives "Add
        ' Associates".
        dpAssociates_AddAssociates.Caption = "Add " & Globals.AssociateLabel & "s"

        ' Each caption change has its own Try with an empty Catch, so a failure on one element is
        ' swallowed and the remaining captions are still set.
        Try
            If gCase_CaseWorkFlowSetup IsNot Nothing Then
                gCase_CaseWorkFlowSetup.Caption = Globals.CaseLabel & " Work Flow Setup"
            End If
        Catch
        End Try

        Try
            If dpACLedger_SetClientReserve IsNot Nothing Then
                dpACLedger_SetClientReserve.Caption = "Set " & Globals.ClientLabel & " Reserve"
            End If
        Catch
        End Try

        Try
            If dpACLedger_ClientBalances IsNot Nothing Then
                dpACLedger_ClientBalances.Caption = Globals.ClientLabel & " Balances"
            End If
        Catch
        End Try

        Try
            If dpDocuments_DocumentAssistTester IsNot Nothing Then
                ' Both permissions are needed for the button to be shown outright; otherwise its
                ' visibility comes from KHSkins.KHSkin.IsSupervisor.
                If Globals.CanDoDocAssist And Globals.CanDoActionFlowSetup Then
                    dpDocuments_DocumentAssistTester.Visibility = Visibility.Visible
                Else
                    dpDocuments_DocumentAssistTester.Visibility = KHSkins.KHSkin.IsSupervisor
                End If
            End If
        Catch
        End Try

        AddHandler DataContextChanged, AddressOf RibbonBarHome_DataContextChanged

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub dpDictation_Click(sender As Object, e As EventArgs) Handles dpDictation.Click

        ' A closed matter takes no new dictation, and the popup is left as it is.
        If Globals.oMainWindow.moCurrentMatter.Closed Then Exit Sub

        ' The new-item popup is closed and its owner cleared before the dictation is added, so the
        ' popup does not stay open over the new item.
        m_oPopupNewItemOwner = Nothing
        poNewItem.IsOpen = False

        AddDictation()

    End Sub

    Public Sub dpResetPanels_Click(sender As Object, e As EventArgs) Handles dpResetPanels.Click

        'Select the first MyOverviewLink in the collection of pages, if there are any
        Dim oMyOverview As MyOverviewLink = Nothing

        ' Only the first MyOverviewLink among the centre page children is kept. Any later ones are
        ' ignored, and the reset happens only if that first one is visible.
        For Each oChild As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If oMyOverview Is Nothing Then
                oMyOverview = TryCast(oChild, MyOverviewLink)
            End If
        Next

        If oMyOverview IsNot Nothing AndAlso oMyOverview.Visibility = Visibility.Visible Then
            oMyOverview.ResetView()
        End If

    End Sub
#Region "Folder Sync"

    Private Sub dp_FolderSync_Click(sender As Object, e As RoutedEventArgs)

        ' When not logged in to file sharing, every open case documents page is reloaded and its
        ' document list refreshed instead of syncing.
        If Not FileSharingGlobals.FileSharingLoggedIn(0) Then
            For Each oCaseDocPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDocumentsPages()
                oCaseDocPage.ReloadPage()
                oCaseDocPage.RefreshDocumentList()
            Next

            'If not enabled then hide the buttons
            If FileSharingGlobals.FileSharingEnabled = False Then
                ' The buttons are hidden on the main window's ribbon bar, not necessarily on this
                ' instance.
                Globals.oMainWindow.MainRibbonBar.grbHome.dp_FolderSync.Visibility = Visibility.Collapsed
                Globals.oMainWindow.MainRibbonBar.grbHome.dp_FolderSync2.Visibility = Visibility.Collapsed
                Globals.oMainWindow.MainRibbonBar.grbSetup.dp_FileSharing.Visibility = Visibility.Collapsed
            End If
        Else
            ' When logged in, the sync is launched instead of refreshing pages.
            FileSharingGlobals.LaunchSynchronizeFolderShares()
        End If

    End Sub

#End Region

    Private Sub cmAdobe_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim oGhostScript As ComboBoxItem = Nothing
        Dim oEvlavelDoc As ComboBoxItem = Nothing

        ' Items are matched by their trimmed content text, and items that are not ComboBoxItems
        ' are skipped. "Adobe" needs no variable because it is the fallback below.
        For Each oItem As Object In cmAdobe.Items
            If TypeOf oItem Is ComboBoxItem Then
                Select Case CType(oItem, ComboBoxItem).Content.ToString.Trim
                    Case "Adobe"
                    Case "Evlavel"
                        oEvlavelDoc = CType(oItem, ComboBoxItem)
                    Case "GhostScript"
                        oGhostScript = CType(oItem, ComboBoxItem)
                End Select
            End If
        Next

        ' The IsNot Nothing checks matter. If an item is absent and nothing is selected, both
        ' sides would be Nothing and the Is comparison would match.
        Dim oKey = RegCode.GetAppRegistryKey()

        ' Any selection other than Evlavel or GhostScript, including no selection, is stored as
        ' "Adobe". The registry value and the previewer setting are always written together.
        If oEvlavelDoc IsNot Nothing And cmAdobe.SelectedItem Is oEvlavelDoc Then
            oKey.SetValue("UseAdobeForPreview", "Evlavel")
            KHPreviewControl.PreviewControl.AdobePreviewer = "Evlavel"
        ElseIf oGhostScript IsNot Nothing And cmAdobe.SelectedItem Is oGhostScript Then
            oKey.SetValue("UseAdobeForPreview", "GhostScript")
            KHPreviewControl.PreviewControl.AdobePreviewer = "GhostScript"
        Else
            oKey.SetValue("UseAdobeForPreview", "Adobe")
            KHPreviewControl.PreviewControl.AdobePreviewer = "Adobe"
        End If

    End Sub

    ' Document Assist Tester.
    Private Sub DocumentAssistTester(sender As Object, e As RoutedEventArgs)
        ' The window is created, owned and refreshed only once. Later clicks just show the
        ' existing instance until it is closed.
        If moDocAssistTester Is Nothing Then
            moDocAssistTester = New DocAssistTesterWindow
            moDocAssistTester.Owner = Window.GetWindow(Me)
            moDocAssistTester.Refresh()
        End If
        moDocAssistTester.Show()
    End Sub

    Private Shared Sub moDocAssistTester_Closed(sender As Object, e As EventArgs) Handles moDocAssistTester.Closed
        ' Clearing the shared field makes the next click build a fresh window, because a closed
        ' WPF window cannot be shown again.
        moDocAssistTester = Nothing
    End Sub

    Private Shared Sub SetCalendarViewButton(sView As String)

        ' Every ribbon bar in the main window's ribbon area is updated, and children that are not
        ' RibbonBar are skipped.
        For Each oChild As Object In Globals.oMainWindow.gRibbon.Children
            Dim oRibbonBar As RibbonBar = Nothing
            Try
                oRibbonBar = TryCast(oChild, RibbonBar)
            Catch

            End Try

            If oRibbonBar Is Nothing Then Continue For

            ' Only the exact text "Tasks" shows the tasks button. Any other value, such as "Day",
            ' shows the standard calendar view button.
            If sView = "Tasks" Then
                oRibbonBar.grbHome.dpCalanderView.Visibility = Visibility.Collapsed
                oRibbonBar.grbHome.dpCalanderViewTasks.Visibility = Visibility.Visible
            Else
                oRibbonBar.grbHome.dpCalanderViewTasks.Visibility = Visibility.Collapsed
                oRibbonBar.grbHome.dpCalanderView.Visibility = Visibility.Visible
            End If
        Next

    End Sub

    Private Sub DaybookRestartTime(sender As Object, e As RoutedEventArgs)
        ' Which timer restarts is left to the subscribers of RestartSelectedTimer.
        RaiseEvent RestartSelectedTimer()
    End Sub

End Class
