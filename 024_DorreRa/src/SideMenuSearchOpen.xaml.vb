' A side-menu user control whose item clicks switch the main window between search and list pages.
' Each click handler works through the shared Globals.oMainWindow: it sets the bottom menu's
' active key, often loads a page into the center form, sets the ribbon's view, tab and visibility,
' and ends by refreshing the window's data context. The matter handlers first scan the center
' page's children and load a page only when none of the wanted type is present. Advanced search
' focuses its search box after a half-second WinForms timer rather than at once. Three label
' properties build localized captions once and cache them in shared fields.
Imports System.Windows
Imports System.Windows.Controls
Imports DorreRa.FormResizeHelper
Imports KeyhouseData.Xpf
Imports KeyhouseData
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.NavBar
Imports KHWPFMatSearch
Imports SysHelpers = KeyhouseData.VBHelpers
Imports XpfHelpers = KeyhouseData.Xpf.VBHelpers

Partial Public Class SideMenuSearchOpen : Inherits UserControl
    Implements ISideBar
    ''' <summary>
    ''' Shared caches for the three label properties below. An empty string means "not yet built",
    ''' and because the fields are Shared the first value built is reused by every instance.
    ''' </summary>
    Private Shared msAllMattersLabel As String = String.Empty
    Private Shared msMyMattersLabel As String = String.Empty
    Private Shared msRecentMattersLabel As String = String.Empty
    ''' <summary>
    ''' Holds the nav item whose handler last loaded a page. The matter handlers set it only on the
    ''' branch that loads a page, so it stays unchanged when a page is already present.
    ''' </summary>
    Public moCurrentItem As NavBarItem
    ''' <summary>
    ''' Applies the current user's access rules to this control's items, then shows Print Ledger
    ''' only when the global setting is exactly "True"; the comparison is case-sensitive, so "true"
    ''' hides it.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ISideBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
        If Globals.PrintLedgerVisibility = "True" Then
            smPrintLedger.IsVisible = True
        Else
            smPrintLedger.IsVisible = False
        End If

    End Sub

    ''' <summary>
    ''' The bottom menu is switched first, whether or not a page is then loaded.
    ''' </summary>
    Private Sub smAllMatters_Click(sender As Object, e As EventArgs) Handles smAllMatters.Click
        Globals.oMainWindow.MainBottomMenu.SetActive("SearchOpenAll")
        With Globals.oMainWindow
            Dim myObjCases As CaseSearchPage = Nothing
            ' Keeps the first CaseSearchPage found among the center children; later matches are
            ' ignored.
            For Each item In .MainCenterForm.gCenterPage.Children
                If myObjCases Is Nothing Then myObjCases = TryCast(item, CaseSearchPage)
            Next
            ' When any CaseSearchPage is already present the handler returns here, leaving
            ' moCurrentItem, the ribbon and the data context untouched.
            If Not myObjCases Is Nothing Then
                Exit Sub
            Else
                moCurrentItem = smAllMatters
                ' The index picks the search mode: 0 here, 1 for My Matters, 2 for Recent Matters.
                .MainCenterForm.GetCaseSearchPage(0)
                .MainRibbonBar.grbHome.SetView("SearchOpenRecent")
                .MainRibbonBar.SetCurrentTab("Case")
                .MainRibbonBar.Visibility = Visibility.Visible
                ' Refreshing last lets the window pick up the page and ribbon state set just
                ' above.
                .RefreshDataContext()
            End If
        End With

    End Sub

    Private Sub smMyMatters_Click(sender As Object, e As EventArgs) Handles smMyMatters.Click
        Globals.oMainWindow.MainBottomMenu.SetActive("SearchOpenMyMatter")
        With Globals.oMainWindow
            Dim myObjCases As CaseSearchPage = Nothing
            For Each item In .MainCenterForm.gCenterPage.Children
                If myObjCases Is Nothing Then myObjCases = TryCast(item, CaseSearchPage)
            Next
            ' A page is loaded only when no CaseSearchPage sits among the center children.
            If Not myObjCases Is Nothing Then
                If myObjCases.Visibility = Visibility.Visible Then
                End If
            Else
                moCurrentItem = smMyMatters
                .MainCenterForm.GetCaseSearchPage(1)
                .MainRibbonBar.grbHome.SetView("SearchOpenMyMatter")
                .MainRibbonBar.SetCurrentTab("Case")
                .MainRibbonBar.Visibility = Visibility.Visible
                .RefreshDataContext()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Looks for a CaseSearchMyViewPage rather than a CaseSearchPage. The item behind this handler
    ''' is hidden by the constructor when no UDF views exist.
    ''' </summary>
    Private Sub smMyView_Click(sender As Object, e As EventArgs) Handles smMyView.Click
        Globals.oMainWindow.MainBottomMenu.SetActive("SearchOpenMyView")
        With Globals.oMainWindow
            Dim myObjCases As CaseSearchMyViewPage = Nothing
            For Each item In .MainCenterForm.gCenterPage.Children
                If myObjCases Is Nothing Then myObjCases = TryCast(item, CaseSearchMyViewPage)
            Next
            If myObjCases Is Nothing Then
                moCurrentItem = smMyView
                .MainCenterForm.GetMyViewPage()
                .MainRibbonBar.grbHome.SetView("SearchOpenMyView")
                .MainRibbonBar.SetCurrentTab("Case")
                .MainRibbonBar.Visibility = Visibility.Visible
                .RefreshDataContext()
            End If
        End With
    End Sub


    Private Sub smRecentMatters_Click(sender As Object, e As EventArgs) Handles smRecentMatters.Click
        Globals.oMainWindow.MainBottomMenu.SetActive("SearchOpenRecent")
        With Globals.oMainWindow
            Dim myObjCases As CaseSearchPage = Nothing
            For Each item In .MainCenterForm.gCenterPage.Children
                If myObjCases Is Nothing Then myObjCases = TryCast(item, CaseSearchPage)
            Next
            If Not myObjCases Is Nothing Then
                If myObjCases.Visibility = Visibility.Visible Then
                End If
            Else
                moCurrentItem = smRecentMatters

                .MainCenterForm.GetCaseSearchPage(2)
                .MainRibbonBar.grbHome.SetView("SearchOpenRecent")
                .MainRibbonBar.SetCurrentTab("Case")
                .MainRibbonBar.Visibility = Visibility.Visible
                .RefreshDataContext()
            End If
        End With

    End Sub

    ''' <summary>
    ''' Switches to the advanced search and pumps pending UI work through FWDoEvents, then starts a
    ''' fresh timer whose tick moves keyboard focus into the search control.
    ''' </summary>
    Private Sub smAdvancedSearch_Click(sender As Object, e As EventArgs) Handles smAdvancedSearch.Click
        Globals.oMainWindow.MainBottomMenu.SetActive("SearchOpenAdvanced")
        Globals.FWDoEvents()
        ' A timer left from an earlier click is stopped and disposed before it is replaced, so
        ' rapid clicks leave one pending tick. The empty Try blocks swallow errors from a timer
        ' that is already disposed.
        If dtAMFocusOnSearch IsNot Nothing Then
            Try : dtAMFocusOnSearch.Stop() : Catch : End Try
            Try : dtAMFocusOnSearch.Dispose() : Catch : End Try
        End If
        ' 500 ms delay. Because the field is WithEvents, assigning a new timer attaches the Tick
        ' handler to it automatically.
        dtAMFocusOnSearch = New Windows.Forms.Timer With {.Interval = 500}
        dtAMFocusOnSearch.Start()
    End Sub

#Region "FocusOnSearch"
    Private WithEvents dtAMFocusOnSearch As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot handler: the timer stops, disposes and clears itself before doing any work, so each
    ''' click gives at most one focus attempt.
    ''' </summary>
    Private Sub dtAMFocusOnSearch_Tick(sender As Object, e As EventArgs) Handles dtAMFocusOnSearch.Tick
        If dtAMFocusOnSearch IsNot Nothing Then
            Try : dtAMFocusOnSearch.Stop() : Catch : End Try
            Try : dtAMFocusOnSearch.Dispose() : Catch : End Try
        End If
        dtAMFocusOnSearch = Nothing

        ' Every CaseSearchAdvancedPage in the center page is searched. Inside its SearchHost grid,
        ' each AdvancedMatterSearchFmw gets focus and then FocusOnSearch(True). Nothing happens if
        ' none is found.
        For Each item In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
            If TypeOf item Is CaseSearchAdvancedPage Then
                Dim oGrid As Grid = CType(item, CaseSearchAdvancedPage).SearchHost
                For Each otemp In oGrid.Children
                    If (TypeOf otemp Is AdvancedMatterSearchFmw) Then
                        CType(otemp, AdvancedMatterSearchFmw).Focus()
                        CType(otemp, AdvancedMatterSearchFmw).FocusOnSearch(True)
                    End If
                Next
            End If
        Next

    End Sub
#End Region

    ''' <summary>
    ''' Only the bottom menu and data context change here; the ribbon's tab and visibility are left
    ''' as they were.
    ''' </summary>
    Private Sub smDocumentSearch_Click(sender As Object, e As EventArgs) Handles smDocumentSearch.Click
        With Globals.oMainWindow
            .MainBottomMenu.SetActive("SearchOpenDocuments")
            .RefreshDataContext()
        End With
    End Sub

    Private Sub smMyBills_Click(sender As Object, e As EventArgs) Handles smMyBills.Click
        With Globals.oMainWindow
            .MainBottomMenu.SetActive("SearchOpenBills")
            .MainRibbonBar.Visibility = Visibility.Visible
            .RefreshDataContext()
        End With

    End Sub

    Private Sub smMyCheques_Click(sender As Object, e As EventArgs) Handles smMyCheques.Click
        With Globals.oMainWindow
            .MainBottomMenu.SetActive("SearchOpenCheques")
            .MainRibbonBar.Visibility = Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    ''' <summary>
    ''' Phone log sets its view on the grbPhoneLog ribbon group, not on grbHome.
    ''' </summary>
    Private Sub smPhoneLog_Click(sender As Object, e As EventArgs) Handles smPhoneLog.Click
        With Globals.oMainWindow
            .MainBottomMenu.SetActive("SearchOpenPhoneLog")
            .MainRibbonBar.grbPhoneLog.SetView("PhoneLog")
            .RefreshDataContext()
        End With
    End Sub

    ''' <summary>
    ''' My Contact reuses the grbPhoneLog group, setting its view to "Case".
    ''' </summary>
    Private Sub smMyContact_Click(sender As Object, e As EventArgs) Handles smMyContact.Click
        With Globals.oMainWindow
            .MainBottomMenu.SetActive("SearchOpenMyContactPage")
            .MainRibbonBar.grbPhoneLog.SetView("Case")
            .MainRibbonBar.Visibility = Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    Private Sub smMyProfessionalAssociates_Click(sender As Object, e As EventArgs) Handles smMyProfessionalAssociates.Click
        With Globals.oMainWindow
            .MainBottomMenu.SetActive("SearchOpenProfessionalAssociates")
            .MainRibbonBar.SetCurrentTab("Home")
            .RefreshDataContext()
        End With
    End Sub

    ''' <summary>
    ''' The item enquiry page is loaded first, so the scan below can find the StrongRoomFileManager
    ''' it places in the center page.
    ''' </summary>
    Private Sub smItemEnquiry_Click(sender As Object, e As EventArgs) Handles smItemEnquiry.Click
        With Globals.oMainWindow
            .MainCenterForm.GetStrongRoomItemEnquiryPage("ItemEnquiry")
            .MainRibbonBar.grbHome.SetView("SearchOpenStrongRoomItemEnquiry")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Visibility.Visible

            '' force the controls attached to the user to display correctly
            Dim myObjSRFM As StrongRoomFileManager = Nothing
            ' Uses the first StrongRoomFileManager among the center children.
            For Each item In .MainCenterForm.gCenterPage.Children
                If myObjSRFM Is Nothing Then myObjSRFM = TryCast(item, StrongRoomFileManager)
            Next
            ' The access mode is passed to the file manager only while it is visible.
            If myObjSRFM.Visibility = Visibility.Visible Then
                myObjSRFM.SetStrongRoomAccessFrom("ItemEnquiry")
            End If

            .RefreshDataContext()
            myObjSRFM = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Returns the first selected NavBarItem in the active group, skipping entries of other types.
    ''' Returns Nothing when no item is selected.
    ''' </summary>
    Private Function GetCurrentItem() As NavBarItem
        For i As Integer = 0 To navBar.ActiveGroup.Items.Count - 1
            Dim oTemp As NavBarItem = Nothing
            oTemp = TryCast(navBar.ActiveGroup.Items(i), NavBarItem)
            If Not oTemp Is Nothing Then
                If oTemp.IsSelected Then
                    Return oTemp
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reapplies user access and Print Ledger visibility each time the control is shown or hidden,
    ''' so setting changes appear on the next show.
    ''' </summary>
    Private Sub SideMenuSearchOpen_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        RefreshDataContext()
    End Sub

    Private Sub smTemplateLibrary_Click(sender As Object, e As EventArgs) Handles smTemplateLibrary.Click
        With Globals.oMainWindow
            .MainBottomMenu.SetActive("SearchOpenTemplateLibary")
            .MainRibbonBar.SetCurrentTab("Home")
            .RefreshDataContext()
        End With
    End Sub

    Private Sub smFirmUndertakings_Click(sender As Object, e As EventArgs) Handles smFirmUndertakings.Click
        With Globals.oMainWindow
            .MainCenterForm.GetFirmUndertakingPage()
            .MainRibbonBar.grbHome.SetView("Undertakings")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub
    ''' <summary>
    ''' My View is hidden when UDFView.ListUDFViews returns no views. This is checked once here, so
    ''' views added later do not reveal it.
    ''' </summary>
    Sub New()
        InitializeComponent()
        If UDFView.ListUDFViews().Count = 0 Then smMyView.IsVisible = False
    End Sub

    ''' <summary>
    ''' Unlike the matter handlers, this one sets moCurrentItem and loads the "FULL" print log page
    ''' without checking for an existing page and without changing the bottom menu.
    ''' </summary>
    Private Sub smPrintLedger_Click(sender As Object, e As EventArgs) Handles smPrintLedger.Click
        moCurrentItem = smPrintLedger
        With Globals.oMainWindow
            .MainCenterForm.GetPrintLogPage("FULL")
            .MainRibbonBar.grbHome.SetView("PrintLedger")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    ''' <summary>
    ''' Returns the cached caption if it has one. Otherwise it reads Globals.MatterLabel, where an
    ''' error leaves it empty, and formats the "AllMattersLabel" resource with it. If resource
    ''' lookup throws, it falls back to "All Matters". When MatterLabel is empty the empty string is
    ''' cached, so the next call tries again. Example: MatterLabel "Case" caches whatever
    ''' GetResourceString("AllMattersLabel", {"Case"}) returns.
    ''' </summary>
    Public ReadOnly Property AllMattersLabel As String
        Get
            If Not String.IsNullOrEmpty(msAllMattersLabel) Then
                Return msAllMattersLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = Globals.MatterLabel
            Catch
            End Try
            Try
                If Not String.IsNullOrEmpty(sLabel) Then
                    sLabel = ResCode.GetResourceString("AllMattersLabel", New String() {sLabel})
                End If
            Catch
                sLabel = "All Matters"
            End Try
            msAllMattersLabel = sLabel
            Return sLabel
        End Get
    End Property

    ''' <summary>
    ''' Same build-and-cache steps as AllMattersLabel, using the "MyMattersLabel" resource and "My
    ''' Matters" as the fallback.
    ''' </summary>
    Public ReadOnly Property MyMattersLabel As String
        Get
            If Not String.IsNullOrEmpty(msMyMattersLabel) Then
                Return msMyMattersLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = Globals.MatterLabel
            Catch
            End Try
            Try
                If Not String.IsNullOrEmpty(sLabel) Then
                    sLabel = ResCode.GetResourceString("MyMattersLabel", New String() {sLabel})
                End If
            Catch
                sLabel = "My Matters"
            End Try
            msMyMattersLabel = sLabel
            Return sLabel
        End Get
    End Property

    ''' <summary>
    ''' Same build-and-cache steps as AllMattersLabel, using the "RecentMattersLabel" resource and
    ''' "Recent Matters" as the fallback.
    ''' </summary>
    Public ReadOnly Property RecentMattersLabel As String
        Get
            If Not String.IsNullOrEmpty(msRecentMattersLabel) Then
                Return msRecentMattersLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = Globals.MatterLabel
            Catch
            End Try
            Try
                If Not String.IsNullOrEmpty(sLabel) Then
                    sLabel = ResCode.GetResourceString("RecentMattersLabel", New String() {sLabel})
                End If
            Catch
                sLabel = "Recent Matters"
            End Try
            msRecentMattersLabel = sLabel
            Return sLabel
        End Get
    End Property

End Class
