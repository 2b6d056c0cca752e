''' <summary>
''' Switches the central area between its pages and reuses an existing page of a type rather than
''' building another. Each Get method first calls HideLoadedControls with its own class name, which
''' collapses and reloads the other tracked pages and disposes some of them. The NoRemove and
''' GetOpen lookups are the exceptions and skip that step. A Get method then searches
''' gCenterPage.Children, mostly from the last child back, for a page of its type, reloading the
''' other ICenterForm children it passes. A page that is found is made visible and reloaded;
''' otherwise a new page is named, added to mcLoadedControls and then to gCenterPage.Children, shown
''' and reloaded. Many Get methods also paint the top bar's gBG with a brush fixed per page, and
''' RefreshDataContext pushes a data refresh to every ICenterForm child.
''' </summary>
Public Class CenterPage

    'Major change to how we handle multiple controls.  We now only keep a single version of each control at any time.
    'This negates the need to try to recreate the controls when being checked or unchecked, they simply need to reload the data,
    'which saves rewriting the code from the Constructor to recriate the object.
    'However, we need to hang onto a generic pointer for these objects so that we can turn off the current control when its not needed,
    'and turn on the correct one when its needed.

    Private mcLoadedControls As New List(Of UIElement)

    ''' <summary>
    ''' Call this function to give loaded central controls opportunity to refresh data context when the user changes database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshDataContext()
        ' Every ICenterForm child of gCenterPage gets RefreshDataContext, whether it is visible or
        ' collapsed, because a hidden page stays in gCenterPage.Children unless HideLoadedControls
        ' disposed it. Children that do not implement Pages.ICenterForm are skipped. This loop
        ' walks gCenterPage.Children, not mcLoadedControls, so a child that no Get method created
        ' is reached too.
        For Each ctr In gCenterPage.Children
            Dim oRefresh = TryCast(ctr, Pages.ICenterForm)
            If oRefresh IsNot Nothing Then
                oRefresh.RefreshDataContext()
            End If
        Next
        ' Access rules are applied to this page against the state the refreshes left. They are
        ' applied again at the end of the method, after the blank and logon pages' Visibility may
        ' have been changed to match the skin.
        CurrentUser.SetControlAccess(Me)
        ' Visibility is assigned only when it differs from KHSkins.KHSkin.IsBlankView. That value
        ' is compared and assigned directly as a Visibility.
        If khBlankPage.Visibility <> KHSkins.KHSkin.IsBlankView Then
            khBlankPage.Visibility = KHSkins.KHSkin.IsBlankView
        End If
        ' The logon page is synced to KHSkins.KHSkin.IsLogonView on its own, apart from the blank
        ' page, so the two can end up in any combination the skin reports.
        If khLogonPage.Visibility <> KHSkins.KHSkin.IsLogonView Then
            khLogonPage.Visibility = KHSkins.KHSkin.IsLogonView
        End If
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Walks mcLoadedControls from the last index down to 0 and, for each entry, runs only the
    ''' first Case of the Select Case True whose test holds, so the order of the Cases decides what
    ''' happens to each control. sExcept is compared with TypeName, the short class name, so callers
    ''' pass the class name such as "CaseSummaryPage", not the control's Name. The walk runs
    ''' backward because the IDisposable case removes entries from the list: removing index n leaves
    ''' indices 0 to n-1 where they were, so the countdown still visits each remaining entry exactly
    ''' once.
    ''' </summary>
    Public Sub HideLoadedControls(sExcept As String)
        ' nCount starts at the last index; an empty list gives -1, the loop body never runs and
        ' the method only logs entry and exit.
        Dim nCount As Integer = mcLoadedControls.Count - 1
        Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Entered HideLoadedControls", Nothing)

        Dim oLoadedCTR As UIElement
        While nCount >= 0
            oLoadedCTR = mcLoadedControls(nCount)
            Select Case True
                ' The six page types tested before the sExcept case are always collapsed and, if
                ' they were showing, reloaded, even when one of them is the page being requested.
                ' They never reach the IDisposable case, so they stay loaded for reuse. For
                ' example GetCaseDiaryPage passes "CaseDiaryPage", yet a visible diary page still
                ' takes its typed branch here: it is collapsed and reloaded, and GetCaseDiaryPage
                ' then makes it visible and reloads it a second time.
                Case TypeOf oLoadedCTR Is TasksMain
                    ' ReloadPage runs only when the control was not already collapsed, so a page
                    ' hidden by an earlier pass is not reloaded again on every navigation.
                    If oLoadedCTR.Visibility <> Visibility.Collapsed Then
                        oLoadedCTR.Visibility = Visibility.Collapsed
                        ' TryCast gives Nothing for a control that does not implement
                        ' Pages.ICenterForm; such a control is only collapsed.
                        Dim oIcenterform = TryCast(oLoadedCTR, Pages.ICenterForm)
                        If oIcenterform IsNot Nothing Then
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About To Reload TasksMain", Nothing)
                            ' The reload happens after Visibility has been set to Collapsed, so
                            ' the page reloads while it is hidden.
                            oIcenterform.ReloadPage()
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Reload TasksMain", Nothing)
                        End If
                    End If
                Case TypeOf oLoadedCTR Is TasksCalenderView
                    If oLoadedCTR.Visibility <> Visibility.Collapsed Then
                        oLoadedCTR.Visibility = Visibility.Collapsed
                        Dim oIcenterform = TryCast(oLoadedCTR, Pages.ICenterForm)
                        If oIcenterform IsNot Nothing Then
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About to Reload Tasks Calendar View", Nothing)
                            oIcenterform.ReloadPage()
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Reload Tasks Calendar View", Nothing)
                        End If
                    End If
                Case TypeOf oLoadedCTR Is CaseDiaryPage
                    If oLoadedCTR.Visibility <> Visibility.Collapsed Then
                        oLoadedCTR.Visibility = Visibility.Collapsed
                        Dim oIcenterform = TryCast(oLoadedCTR, Pages.ICenterForm)
                        If oIcenterform IsNot Nothing Then
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About to Reload Case Diary", Nothing)
                            oIcenterform.ReloadPage()
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Reload Case Diary", Nothing)
                        End If
                    End If
                Case TypeOf oLoadedCTR Is CaseDocumentsPage
                    If oLoadedCTR.Visibility <> Visibility.Collapsed Then
                        oLoadedCTR.Visibility = Visibility.Collapsed
                        Dim oIcenterform = TryCast(oLoadedCTR, Pages.ICenterForm)
                        If oIcenterform IsNot Nothing Then
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About to Reload Case Documents", Nothing)
                            oIcenterform.ReloadPage()
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Reload Case Documents", Nothing)
                        End If
                    End If
                Case TypeOf oLoadedCTR Is CaseSearchPage
                    If oLoadedCTR.Visibility <> Visibility.Collapsed Then
                        oLoadedCTR.Visibility = Visibility.Collapsed
                        Dim oIcenterform = TryCast(oLoadedCTR, Pages.ICenterForm)
                        If oIcenterform IsNot Nothing Then
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About to Reload Case Search Page", Nothing)
                            oIcenterform.ReloadPage()
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Reload Case Search Page", Nothing)
                        End If
                    End If
                ' PrintLedgerPage is the last of the typed Cases. Any type placed above the
                ' sExcept case behaves like these six: it is collapsed even when it is the
                ' requested page and it is never disposed.
                Case TypeOf oLoadedCTR Is PrintLedgerPage
                    If oLoadedCTR.Visibility <> Visibility.Collapsed Then
                        oLoadedCTR.Visibility = Visibility.Collapsed
                        Dim oIcenterform = TryCast(oLoadedCTR, Pages.ICenterForm)
                        If oIcenterform IsNot Nothing Then
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About to Reload Print Ledger Page", Nothing)
                            oIcenterform.ReloadPage()
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Reload Print Ledger Page", Nothing)
                        End If
                    End If
                ' A control whose class name equals sExcept is left as it is, keeping whatever
                ' Visibility it has; the calling Get method sets it Visible afterwards. A
                ' MyDayBookPage is also spared when sExcept is "TimeCostingMain", so it is neither
                ' collapsed nor disposed while that page is requested. The pairing works one way
                ' only. Because this Case comes after the six typed Cases, it never protects those
                ' types.
                Case TypeName(oLoadedCTR) = sExcept OrElse (sExcept = "TimeCostingMain" And TypeName(oLoadedCTR) = "MyDayBookPage")
                ' Any remaining control that implements IDisposable is destroyed instead of
                ' hidden. It is taken out of gCenterPage.Children and mcLoadedControls before
                ' Dispose runs, so neither collection keeps it. The next Get call for its type
                ' then finds nothing and creates a new instance.
                Case TypeOf oLoadedCTR Is IDisposable
                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About to Dispose Loaded Control", Nothing)
                    gCenterPage.Children.Remove(oLoadedCTR)
                    mcLoadedControls.Remove(oLoadedCTR)
                    CType(oLoadedCTR, IDisposable).Dispose()
                    oLoadedCTR = Nothing
                    Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Disposing Loaded Control", Nothing)
                ' A control that is neither a typed page, nor excepted, nor IDisposable is treated
                ' like the typed pages: it is collapsed and, if it was showing and is an
                ' ICenterForm, reloaded.
                Case Else
                    If oLoadedCTR.Visibility <> Visibility.Collapsed Then
                        oLoadedCTR.Visibility = Visibility.Collapsed
                        Dim oIcenterform = TryCast(oLoadedCTR, Pages.ICenterForm)
                        If oIcenterform IsNot Nothing Then
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About to Reload Loaded Control", Nothing)
                            oIcenterform.ReloadPage()
                            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Reloading Loaded Control", Nothing)
                        End If
                    End If
            End Select
            ' The countdown runs after every Case, including the IDisposable one whose removal
            ' just shortened the list by one entry.
            nCount -= 1
        End While
        Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "About to exit HideLoadedControls", Nothing)
    End Sub

    ''' <summary>
    ''' Shows the MyOverviewLink page and returns it, reusing one already in gCenterPage.Children or
    ''' creating it. Nothing is returned if any guarded step throws. Most Get methods below repeat
    ''' this sequence step for step, changing only the page class, the sExcept string, the Name and
    ''' the top bar brush.
    ''' </summary>
    Public Function GetMyOverviewPage() As MyOverviewLink
        ' The hide pass runs first, so that by the time this page is shown every other tracked
        ' page has been collapsed or disposed. An exception from it abandons the request and
        ' returns Nothing, leaving the pages in whatever state the pass had reached.
        Try
            HideLoadedControls("MyOverviewLink")
        Catch
            Return Nothing
        End Try

        Dim ctr As MyOverviewLink = Nothing
        Try
            ' The search runs from the last child to the first, so when more than one
            ' MyOverviewLink is present, the one added most recently is returned. The loop
            ' continues past the match, because every other ICenterForm child is reloaded here as
            ' well, including pages that HideLoadedControls has just reloaded. With no children
            ' the loop is skipped and a new page is created.
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                ' Reading each child is guarded on its own: a failed read leaves ctrTemp as
                ' Nothing, and that index is skipped instead of ending the search.
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, MyOverviewLink)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    ' The test ctrTemp IsNot ctr keeps the found page out of this reload, even on
                    ' the pass that found it, because ctr has just been set to ctrTemp. Before any
                    ' match ctr is Nothing, so every ICenterForm child qualifies.
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            ' An exception anywhere in the search, for example from one of the ReloadPage calls,
            ' returns Nothing even though the hide pass has already run.
            Return Nothing
        End Try

        ' Reuse path: no new instance is made, so the page keeps its fields from earlier use, and
        ' this method relies on ReloadPage to refresh it.
        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            ' The brush is built from an ARGB hex string on every call. The create path below uses
            ' the same string, so the top bar looks the same for this page whichever path runs.
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
            Return ctr
        End If

        Try
            ' The Name plays no part in the lookups in this class, which go by type through
            ' TryCast and by class name through TypeName.
            ctr = New MyOverviewLink()
            ctr.Name = "MYOverview"
        Catch
            Return Nothing
        End Try

        Try
            ' The page is added to mcLoadedControls before gCenterPage.Children; only entries in
            ' mcLoadedControls are seen by later hide passes.
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            ' The new page becomes the last child of gCenterPage, which is where the backward
            ' search of the next call meets it first.
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ' On both paths Visibility is set before ReloadPage, so the page is already visible when
        ' it loads.
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        ' The brush is set only after the first ReloadPage. If ReloadPage throws, the exception
        ' reaches the caller, because that call sits outside any Try, and the top bar keeps its
        ' previous brush.
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
        Return ctr
    End Function

    ''' <summary>
    ''' Runs the same sequence as GetMyOverviewPage for KnowYourClientTab, with the same brush
    ''' string. The new tab is given the Name "MYOverview", the same Name the overview page gets.
    ''' This does not affect lookup, which goes by type.
    ''' </summary>
    Public Function GetKYC() As KnowYourClientTab
        Try
            HideLoadedControls("KnowYourClientTab")
        Catch
            Return Nothing
        End Try

        Dim ctr As KnowYourClientTab = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, KnowYourClientTab)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
            Return ctr
        End If

        Try
            ctr = New KnowYourClientTab()
            ctr.Name = "MYOverview"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
        Return ctr
    End Function

    ''' <summary>
    ''' FirmUndertakings version of the shared sequence. The sExcept string "FirmUndertakings" is
    ''' its class name, so an existing instance is spared from collapse or disposal by the hide
    ''' pass. Its brush string matches the overview page's.
    ''' </summary>
    Public Function GetFirmUndertakingPage() As FirmUndertakings
        Try
            HideLoadedControls("FirmUndertakings")
        Catch
            Return Nothing
        End Try

        Dim ctr As FirmUndertakings = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, FirmUndertakings)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
            Return ctr
        End If

        Try
            ctr = New FirmUndertakings()
            ctr.Name = "FirmUndertakings"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
        Return ctr
    End Function

    ''' <summary>
    ''' ACLedgerPage version. It and ACLedgerPageSAM4 have separate sExcept strings, so requesting
    ''' one hides the other, or disposes it if it is IDisposable. New instances of both are named
    ''' "ACLedger".
    ''' </summary>
    Public Function GetACLedgerPage() As ACLedgerPage
        Try
            HideLoadedControls("ACLedgerPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As ACLedgerPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, ACLedgerPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
            Return ctr
        End If

        Try
            ctr = New ACLedgerPage()
            ctr.Name = "ACLedger"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
        Return ctr
    End Function
    ''' <summary>
    ''' ACLedgerPageSAM4 version. TypeName comparison is exact, so "ACLedgerPageSAM4" spares only
    ''' this class and not ACLedgerPage. The brush string is the same as GetACLedgerPage's.
    ''' </summary>
    Public Function GetACLedgerPageSAM4() As ACLedgerPageSAM4
        Try
            HideLoadedControls("ACLedgerPageSAM4")
        Catch
            Return Nothing
        End Try

        Dim ctr As ACLedgerPageSAM4 = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, ACLedgerPageSAM4)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
            Return ctr
        End If

        Try
            ctr = New ACLedgerPageSAM4()
            ctr.Name = "ACLedger"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
        Return ctr
    End Function

    ''' <summary>
    ''' TimeLedgerPage version of the shared sequence, with its own brush string applied on both the
    ''' reuse and create paths.
    ''' </summary>
    Public Function GetTimeLedgerPage() As TimeLedgerPage
        Try
            HideLoadedControls("TimeLedgerPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As TimeLedgerPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, TimeLedgerPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFE0FF"))
            Return ctr
        End If

        Try
            ctr = New TimeLedgerPage()
            ctr.Name = "TimeLedger"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFE0FF"))
        Return ctr
    End Function

    ''' <summary>
    ''' DebtLedgerPage version, differing only in class, Name and the brush string used on both
    ''' paths.
    ''' </summary>
    Public Function GetDebtLedgerPage() As DebtLedgerPage
        Try
            HideLoadedControls("DebtLedgerPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As DebtLedgerPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, DebtLedgerPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFFFE0"))
            Return ctr
        End If

        Try
            ctr = New DebtLedgerPage()
            ctr.Name = "DebtLedger"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFFFE0"))
        Return ctr
    End Function

    ''' <summary>
    ''' IsTeamView is applied only when a new TasksMain is created. A TasksMain found in
    ''' gCenterPage.Children is returned with the IsTeamView it was created with, whatever this call
    ''' passes. No top bar brush is set, so gBG keeps whatever brush was last assigned.
    ''' </summary>
    Public Function GetTasksMain(IsTeamView As Boolean) As TasksMain
        Try
            ' TasksMain is matched before the sExcept case in HideLoadedControls, so an existing
            ' TasksMain is collapsed there, and reloaded if it was showing, before it is made
            ' visible and reloaded again below.
            HideLoadedControls("TasksMain")
        Catch
            Return Nothing
        End Try

        Dim ctr As TasksMain = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, TasksMain)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New TasksMain()
            ctr.Name = "TasksMain"
            ctr.IsTeamView = IsTeamView
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function


    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCaseDiaryPage() As CaseDiaryPage
        ' Each stage is logged through Globals.LogNavigation with the method name from reflection;
        ' the log calls do not change which page is shown.
        Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Enter GetCaseDiaryPage", Nothing)

        Try
            ' CaseDiaryPage is one of the typed Cases in HideLoadedControls, so an existing diary
            ' page is collapsed there first.
            HideLoadedControls("CaseDiaryPage")
        Catch
            Return Nothing
        End Try
        Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "After Hide Loaded Controls", Nothing)

        Dim ctr As CaseDiaryPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseDiaryPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Got Existing Case Diary Page", Nothing)
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE8FFD0"))
            Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Reloaded Existing Case Diary Page", Nothing)
            Return ctr
        End If

        Try
            ctr = New CaseDiaryPage()
            ctr.Name = "CaseDiary"
        Catch
            Return Nothing
        End Try

        Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Created New Case Diary Page", Nothing)

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Added New Case Diary Page to Main Window", Nothing)

        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()

        Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Reloaded New Case Diary Page to Main Window", Nothing)

        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE8FFD0"))

        ' Runs only after a new diary page has been created, shown and reloaded. The reuse path
        ' returns before this point, so reusing a page never calls UpdateSelectControls.
        CurrentMatter.UpdateSelectControls(True)

        Globals.LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Loaded Matter Search Control Data", Nothing)

        Return ctr
    End Function


    ''' <summary>
    ''' Looks up the most recently added CaseDiaryPage in gCenterPage.Children without hiding,
    ''' reloading or changing Visibility, so it can be called while another page is on show. Exit
    ''' While stops at the first hit from the end. With no diary page, or when the walk throws,
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetCaseDiaryPageNoRemove() As CaseDiaryPage
        Dim ctr As CaseDiaryPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseDiaryPage)
                        If ctr IsNot Nothing Then Exit While
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            Return ctr
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Gets all of the open Case Diary Pages.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOpenCaseDiaryPages() As List(Of CaseDiaryPage)
        ' Collects every CaseDiaryPage child, visible or collapsed, ordered from last added to
        ' first. A child whose read fails is skipped. Any other exception returns the pages
        ' gathered up to that point, so the result is never Nothing.
        Dim colOutput As New List(Of CaseDiaryPage)
        Try
            ' The loop counts from Count down to 1 and reads index nCount - 1, so it visits
            ' indices Count-1 down to 0. With no children it does not run and an empty list is
            ' returned.
            For nCount = gCenterPage.Children.Count To 1 Step -1
                Dim ctr As CaseDiaryPage = Nothing
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp IsNot Nothing Then
                    ctr = TryCast(ctrTemp, CaseDiaryPage)
                End If
                If ctr IsNot Nothing Then
                    colOutput.Add(ctr)
                End If
            Next
        Catch
            Return colOutput
        End Try
        Return colOutput
    End Function

    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCaseAssociatesPage() As CaseAssociatesPage
        ' CaseAssociatesPage version of the shared sequence, with its own brush string on both
        ' paths.
        Try
            HideLoadedControls("CaseAssociatesPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As CaseAssociatesPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseAssociatesPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0E0E0"))
            Return ctr
        End If

        Try
            ctr = New CaseAssociatesPage()
            ctr.Name = "CaseAssociates"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0E0E0"))
        Return ctr
    End Function

    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <param name="nWhat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCaseSearchPage(nWhat As Integer) As CaseSearchPage
        ' Here a child is considered only when it implements Pages.ICenterForm, and the
        ' CaseSearchPage cast happens inside that test, so a search page is found only if it is
        ' also an ICenterForm. Every ICenterForm child other than the match is reloaded. No top
        ' bar brush is set on either path.
        Try
            HideLoadedControls("CaseSearchPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As CaseSearchPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    Dim oRefresh = TryCast(ctrTemp, DorreRa.Pages.ICenterForm)
                    If oRefresh IsNot Nothing Then
                        If ctr Is Nothing Then
                            ctr = TryCast(ctrTemp, CaseSearchPage)
                            ' When the cast fails, this child is some other page and is reloaded.
                            ' When it succeeds, the match is left alone, because the chosen page
                            ' is reloaded after the loop. After the match, every further
                            ' ICenterForm child is reloaded without casting.
                            If ctr Is Nothing Then
                                oRefresh.ReloadPage()
                            End If
                        Else
                            oRefresh.ReloadPage()
                        End If
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ' Any nWhat other than 1 clears the fee earner lookup before ReloadPage, including 0
            ' and negative values; 1 (my matters) sets it back to the current handler. mbLoading is
            ' True while the value changes, and it is set back before the reload.
            If nWhat <> 1 Then
                ctr.mbLoading = True
                ctr.lkFeeEarner.EditValue = Nothing
                ctr.mbLoading = False
            Else
                ctr.mbLoading = True
                ctr.lkFeeEarner.EditValue = CurrentUser.msCurrentHandler
                ctr.mbLoading = False
            End If
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New CaseSearchPage()
            ctr.Name = "CaseSearch"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ' On a new page only an nWhat other than 1 touches the fee earner lookup, clearing it
        ' while mbLoading is True. With nWhat = 1 the lookup keeps whatever value the new page
        ' gave it. The reuse path differs: there it is set to CurrentUser.msCurrentHandler.
        If nWhat <> 1 Then
            ctr.mbLoading = True
            ctr.lkFeeEarner.EditValue = Nothing
            ctr.mbLoading = False
        End If
        ctr.ReloadPage()
        Return ctr
    End Function

    ''' <summary>
    ''' Uses the same ICenterForm-first search as GetCaseSearchPage, for CaseSearchMyViewPage. There
    ''' is no per-call setup and no top bar brush.
    ''' </summary>
    Public Function GetMyViewPage() As CaseSearchMyViewPage
        Try
            HideLoadedControls("CaseSearchMyViewPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As CaseSearchMyViewPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try

                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing Then
                        If ctr Is Nothing Then
                            ctr = TryCast(ctrTemp, CaseSearchMyViewPage)
                            If ctr Is Nothing Then
                                oRefresh.ReloadPage()
                            End If
                        Else
                            oRefresh.ReloadPage()
                        End If
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ' The constructor is called without parentheses, which Visual Basic treats the same as
            ' New CaseSearchMyViewPage().
            ctr = New CaseSearchMyViewPage
            ctr.Name = "CaseSearchMyViewPage"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function


    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMyContactPage() As MyContactPage
        ' MyContactPage version with no top bar brush. The new page is named "CaseSearch", the
        ' same Name CaseSearchPage uses; the type-based lookups here are unaffected by that.
        Try
            HideLoadedControls("MyContactPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As MyContactPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, MyContactPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New MyContactPage()
            ctr.Name = "CaseSearch"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function

    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReserveLedgerPage() As ReserveLedgerPage
        ' ReserveLedgerPage version, painting the top bar with its own brush string on both the
        ' reuse and create paths.
        Try
            HideLoadedControls("ReserveLedgerPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As ReserveLedgerPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, ReserveLedgerPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFE8D0"))
            Return ctr
        End If

        Try
            ctr = New ReserveLedgerPage()
            ctr.Name = "ReserveLedger"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFE8D0"))
        Return ctr
    End Function

    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUndertakingsPage() As UndertakingsPage
        ' UndertakingsPage version. It is a different class from FirmUndertakings, and each is
        ' spared in HideLoadedControls only by its own class name.
        Try
            HideLoadedControls("UndertakingsPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As UndertakingsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, UndertakingsPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE8D0FF"))
            Return ctr
        End If

        Try
            ctr = New UndertakingsPage()
            ctr.Name = "Undertakings"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE8D0FF"))
        Return ctr
    End Function

    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPrintLogPage(_LedgerType As String) As PrintLedgerPage
        ' _LedgerType is applied through SetLedgerType on both paths, each time before ReloadPage,
        ' so the reload sees this call's ledger type. On the create path the call comes after the
        ' page has joined gCenterPage.Children and sits outside any Try, so an exception there
        ' reaches the caller.
        Try
            HideLoadedControls("PrintLedgerPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As PrintLedgerPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, PrintLedgerPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    ' Unlike the other searches, reloading stops once the PrintLedgerPage is
                    ' found. Children met after it in the backward walk, those added before it,
                    ' are not reloaded. The match itself is skipped because ctr was set on the
                    ' same pass.
                    If oRefresh IsNot Nothing AndAlso (ctr Is Nothing) Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.SetLedgerType(_LedgerType)
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE6FFE1"))
            Return ctr
        End If

        Try
            ctr = New PrintLedgerPage()
            ctr.Name = "PrintLedger"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.SetLedgerType(_LedgerType)
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE6FFE1"))
        Return ctr
    End Function

    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCaseSearchAdvancedPage() As CaseSearchAdvancedPage
        ' CaseSearchAdvancedPage version with no brush. It is a different class from
        ' CaseSearchPage, so requesting the advanced page still collapses any CaseSearchPage.
        Try
            HideLoadedControls("CaseSearchAdvancedPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As CaseSearchAdvancedPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseSearchAdvancedPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New CaseSearchAdvancedPage()
            ctr.Name = "CaseSearchAdvanced"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function

    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCaseDocumentsPage() As CaseDocumentsPage
        ' CaseDocumentsPage version. Its brush string is also used by GetMyBillsPage,
        ' GetMyBillsPageSAM4 and GetMyChequesPage. An existing documents page is one of the typed
        ' Cases in HideLoadedControls, so it is collapsed there before being shown again.
        Try
            HideLoadedControls("CaseDocumentsPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As CaseDocumentsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseDocumentsPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFD0E8"))
            Return ctr
        End If

        Try
            ctr = New CaseDocumentsPage()
            ctr.Name = "CaseDocuments"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFD0E8"))
        Return ctr
    End Function


    ''' <summary>
    ''' Returns the most recently added CaseDocumentsPage as it stands, with no hiding, reloading or
    ''' Visibility change. It returns Nothing when none is present or when the walk throws.
    ''' </summary>
    Public Function GetCaseDocumentsPageNoRemove() As CaseDocumentsPage
        Dim ctr As CaseDocumentsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseDocumentsPage)
                        If ctr IsNot Nothing Then Exit While
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            Return ctr
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Lists every CaseDocumentsPage in gCenterPage.Children, newest first, including collapsed
    ''' ones. The list is empty, never Nothing, when there are none or when an exception cuts the
    ''' walk short before the first match.
    ''' </summary>
    Public Function GetOpenCaseDocumentsPages() As List(Of CaseDocumentsPage)
        Dim colOutput As New List(Of CaseDocumentsPage)
        Try
            For nCount = gCenterPage.Children.Count To 1 Step -1
                Dim ctr As CaseDocumentsPage = Nothing
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp IsNot Nothing Then
                    ctr = TryCast(ctrTemp, CaseDocumentsPage)
                End If
                If ctr IsNot Nothing Then
                    colOutput.Add(ctr)
                End If
            Next
        Catch
            Return colOutput
        End Try
        Return colOutput
    End Function


    ''' <summary>
    ''' oBrief is assigned only on the create path. A brief page found in gCenterPage.Children keeps
    ''' the BriefInfo it was created with, and this call's oBrief is ignored. No top bar brush is
    ''' set.
    ''' </summary>
    Public Function GetCaseDocumentsBriefPage(oBrief As BriefInfo) As CaseDocumentsBriefPage
        Try
            HideLoadedControls("CaseDocumentsBriefPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As CaseDocumentsBriefPage = Nothing
        'Attempt to find Existing Control
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseDocumentsBriefPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try
        'If found then reload and return the latest one found.
        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        'Create New Control
        Try
            ctr = New CaseDocumentsBriefPage()
            ctr.Name = "CaseDocumentsBrief"
            ctr.oBrief = oBrief
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        'newly created so set and refresh
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function


    ''' <summary>
    ''' Finds the most recently added CaseDocumentsBriefPage without hiding or reloading anything;
    ''' it returns Nothing if there is none.
    ''' </summary>
    Public Function GetCaseDocumentsBriefPageNoRemove() As CaseDocumentsBriefPage
        Dim ctr As CaseDocumentsBriefPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseDocumentsBriefPage)
                        If ctr IsNot Nothing Then Exit While
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            Return ctr
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDocumentSearchPage() As DocumentSearchPage
        ' DocumentSearchPage version of the shared sequence, with no per-call setup and no top bar
        ' brush.
        Try
            HideLoadedControls("DocumentSearchPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As DocumentSearchPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, DocumentSearchPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New DocumentSearchPage()
            ctr.Name = "DocumentSearch"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function

    ''' <summary>
    ''' Task Pane Methods Will Load New Centre Pages if not already present.
    ''' </summary>
    ''' <param name="oResults"></param>
    ''' <param name="sSearchString"></param>
    ''' <param name="bMaxResultsExceeded"></param>
    ''' <param name="nMaxResults"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDocumentSearchResultsPage(oResults As Xml.XmlDocument, sSearchString As String, bMaxResultsExceeded As Boolean, nMaxResults As Integer) As DocumentSearchResultsPage
        ' The XML overload hands the results document to the page as oResults. On a reused page
        ' oResultsFromSearch and DBH are cleared; on a new page they are left as the constructor
        ' set them. bMaxResultsExceeded and nMaxResults are passed through unchanged, so no
        ' trimming happens here, unlike in the list overload.
        Try
            HideLoadedControls("DocumentSearchResultsPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As DocumentSearchResultsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, DocumentSearchResultsPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ' A reused page takes this call's search before ReloadPage reads it; the earlier
            ' handler and list are cleared, as ReloadPage reads them first.
            ctr.SearchString = sSearchString
            ctr.DBH = Nothing
            ctr.oResultsFromSearch = Nothing
            ctr.oResults = oResults
            ctr.MaxResultsExceeded = bMaxResultsExceeded
            ctr.MaxResults = nMaxResults
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ' On a new page these fields are set inside the same Try as the constructor, before
            ' the page is added to either collection or reloaded.
            ctr = New DocumentSearchResultsPage()
            ctr.Name = "DocumentSearchResults"
            ctr.SearchString = sSearchString
            ctr.oResults = oResults
            ctr.MaxResultsExceeded = bMaxResultsExceeded
            ctr.MaxResults = nMaxResults
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function


    ''' <summary>
    ''' The list overload trims the list in place to nMaxResults items before any page is touched,
    ''' and forces bMaxResultsExceeded to True when anything was cut, so the caller's own list is
    ''' shortened as well. For example, with 250 items and nMaxResults 200, RemoveAt(200) runs 50
    ''' times, leaving items 0 to 199, and the flag is True even if the caller passed False.
    ''' </summary>
    Public Function GetDocumentSearchResultsPage(oResults As List(Of KHDocSearchResults.DocumentListItem), sSearchString As String, bMaxResultsExceeded As Boolean, nMaxResults As Integer) As DocumentSearchResultsPage
        Try
            HideLoadedControls("DocumentSearchResultsPage")
        Catch
            Return Nothing
        End Try

        ' Edge cases: an nMaxResults of 0 empties the list. A negative nMaxResults makes RemoveAt
        ' throw, even for an empty list, and an oResults of Nothing throws on Count. Both happen
        ' outside any Try, after the hide pass has run.
        If oResults.Count > nMaxResults Then
            bMaxResultsExceeded = True
            While oResults.Count > nMaxResults
                ' Each RemoveAt at index nMaxResults drops the first surplus item and shifts the
                ' rest down, so the loop ends when exactly nMaxResults items remain.
                oResults.RemoveAt(nMaxResults)
            End While
        End If
        Dim ctr As DocumentSearchResultsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, DocumentSearchResultsPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ' As in the other overloads, a reused page takes this call's search and the trimmed
            ' list before ReloadPage reads them.
            ctr.SearchString = sSearchString
            ctr.DBH = Nothing
            ctr.oResults = Nothing
            ctr.oResultsFromSearch = oResults
            ctr.MaxResultsExceeded = bMaxResultsExceeded
            ctr.MaxResults = nMaxResults
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New DocumentSearchResultsPage()
            ctr.Name = "DocumentSearchResults"
            ctr.SearchString = sSearchString
            ' A new page gets oResults set to Nothing explicitly, so the trimmed list in
            ' oResultsFromSearch is the only results field this call fills.
            ctr.oResults = Nothing
            ctr.oResultsFromSearch = oResults
            ctr.MaxResultsExceeded = bMaxResultsExceeded
            ctr.MaxResults = nMaxResults
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function

    ''' <summary>
    ''' In the DBH overload the search string, the limits and the handler itself all come from oDBH.
    ''' On the reuse path oDBH is read outside any Try, so an oDBH of Nothing there throws to the
    ''' caller. oResults and oResultsFromSearch are left as an earlier call set them, whereas the
    ''' other two overloads clear DBH.
    ''' </summary>
    Public Function GetDocumentSearchResultsPage(oDBH As DocSearchBackHandler) As DocumentSearchResultsPage
        Try
            HideLoadedControls("DocumentSearchResultsPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As DocumentSearchResultsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, DocumentSearchResultsPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ' A reused page takes this call's handler and limits before ReloadPage reads them.
            ctr.SearchString = oDBH.SearchString
            ctr.DBH = oDBH
            ctr.MaxResultsExceeded = oDBH.bMaxResultsExceeded
            ctr.MaxResults = oDBH.nMaxResults
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New DocumentSearchResultsPage()
            ctr.Name = "DocumentSearchResults"
            ' On a new page oDBH is read inside the Try, so an oDBH of Nothing returns Nothing.
            ctr.SearchString = oDBH.SearchString
            ctr.DBH = oDBH
            ctr.MaxResultsExceeded = oDBH.bMaxResultsExceeded
            ctr.MaxResults = oDBH.nMaxResults
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function

    ''' <summary>
    ''' Plain lookup of the most recently added DocumentSearchResultsPage, with no effect on
    ''' Visibility or data. It returns Nothing if none is present.
    ''' </summary>
    Public Function GetDocumentSearchResultsPageNoRemove() As DocumentSearchResultsPage
        Dim ctr As DocumentSearchResultsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, DocumentSearchResultsPage)
                        If ctr IsNot Nothing Then Exit While
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            Return ctr
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' OtherCaseDetailsPage version, with its own brush string on both paths.
    ''' </summary>
    Public Function GetOtherCaseDetailsPage() As OtherCaseDetailsPage
        Try
            HideLoadedControls("OtherCaseDetailsPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As OtherCaseDetailsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, OtherCaseDetailsPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFD0FFE8"))
            Return ctr
        End If

        Try
            ctr = New OtherCaseDetailsPage()
            ctr.Name = "OtherCaseDetails"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFD0FFE8"))
        Return ctr
    End Function


    ''' <summary>
    ''' Returns the newest OtherCaseDetailsPage in gCenterPage.Children unchanged, or Nothing.
    ''' </summary>
    Public Function GetOtherCaseDetailsPageNoRemove() As OtherCaseDetailsPage
        Dim ctr As OtherCaseDetailsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, OtherCaseDetailsPage)
                        If ctr IsNot Nothing Then Exit While
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            Return ctr
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' SystemLogCenterPage version of the shared sequence, with no per-call setup and no top bar
    ''' brush.
    ''' </summary>
    Public Function GetSystemLogCenterPage() As SystemLogCenterPage
        Try
            HideLoadedControls("SystemLogCenterPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As SystemLogCenterPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, SystemLogCenterPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New SystemLogCenterPage()
            ctr.Name = "SystemLogCenter"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function


    ''' <summary>
    ''' MyDayBookPage version with no brush. The sExcept string "MyDayBookPage" spares only this
    ''' class. HideLoadedControls also spares a MyDayBookPage when "TimeCostingMain" is requested,
    ''' but not the other way round.
    ''' </summary>
    Public Function GetMyDayBookPage() As MyDayBookPage
        Try
            HideLoadedControls("MyDayBookPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As MyDayBookPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, MyDayBookPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New MyDayBookPage()
            ctr.Name = "MyDayBook"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function

    ''' <summary>
    ''' A new summary page is passed to CurrentUser.SetControlAccess after its first ReloadPage. A
    ''' reused page is only reloaded and is not passed to SetControlAccess here.
    ''' </summary>
    Public Function GetCaseSummaryPage() As CaseSummaryPage
        Try
            HideLoadedControls("CaseSummaryPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As CaseSummaryPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseSummaryPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFD0E8FF"))
            Return ctr
        End If

        Try
            ctr = New CaseSummaryPage()
            ctr.Name = "CaseSummary"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        CurrentUser.SetControlAccess(ctr)
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFD0E8FF"))
        Return ctr
    End Function

    ''' <summary>
    ''' sAccessFrom is passed to SetStrongRoomAccessFrom on both paths before ReloadPage. On a
    ''' reused page this happens just after it is made visible; on a new page it happens inside the
    ''' construction Try, before the page is added to either collection. A new page also gets
    ''' CurrentUser.SetControlAccess after its first reload; a reused one does not. Its brush string
    ''' matches the overview page's.
    ''' </summary>
    Public Function GetStrongRoomItemEnquiryPage(sAccessFrom As String) As StrongRoomFileManager
        Try
            HideLoadedControls("StrongRoomFileManager")
        Catch
            Return Nothing
        End Try
        Dim ctr As StrongRoomFileManager = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    ' The search is split into two branches that reload the same children as the
                    ' shared search. Before the match, every non-matching ICenterForm child is
                    ' reloaded; after it, every ICenterForm child other than the match is
                    ' reloaded.
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, StrongRoomFileManager)
                        If ctr Is Nothing Then
                            Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                            If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                                oRefresh.ReloadPage()
                            End If
                        End If
                    Else
                        Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                        If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                            oRefresh.ReloadPage()
                        End If
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.SetStrongRoomAccessFrom(sAccessFrom)
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
            Return ctr
        End If

        Try
            ctr = New StrongRoomFileManager()
            ctr.Name = "StrongRoomFileManager"
            ctr.SetStrongRoomAccessFrom(sAccessFrom)
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        CurrentUser.SetControlAccess(ctr)
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
        Return ctr
    End Function


    ''' <summary>
    ''' CaseAssociatesProfessionalPage version with no brush. It is spared in HideLoadedControls
    ''' only by its own class name, apart from CaseAssociatesPage.
    ''' </summary>
    Public Function GetMyProfessionalAssociate() As CaseAssociatesProfessionalPage
        Try
            HideLoadedControls("CaseAssociatesProfessionalPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As CaseAssociatesProfessionalPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CaseAssociatesProfessionalPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New CaseAssociatesProfessionalPage()
            ctr.Name = "CaseAssociatesProfessionalPage"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function

    ''' <summary>
    ''' TemplateLibraryPage version, using the same brush string as the overview, know-your-client,
    ''' firm undertakings, ledger and strong room pages.
    ''' </summary>
    Public Function GetTemplateLibraryPage() As TemplateLibraryPage
        Try
            HideLoadedControls("TemplateLibraryPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As TemplateLibraryPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, TemplateLibraryPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
            Return ctr
        End If

        Try
            ctr = New TemplateLibraryPage()
            ctr.Name = "TemplateLibraryPage"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFE0FFFF"))
        Return ctr
    End Function

    ''' <summary>
    ''' MyBillsPage version. MyBillsPageSAM4 has its own sExcept string but gets the same Name
    ''' "MyBills" and the same brush string.
    ''' </summary>
    Public Function GetMyBillsPage() As MyBillsPage
        Try
            HideLoadedControls("MyBillsPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As MyBillsPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, MyBillsPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFD0E8"))
            Return ctr
        End If

        Try
            ctr = New MyBillsPage()
            ctr.Name = "MyBills"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFD0E8"))
        Return ctr

    End Function


    ''' <summary>
    ''' SAM4 counterpart of GetMyBillsPage; only the page class and the sExcept string differ.
    ''' </summary>
    Public Function GetMyBillsPageSAM4() As MyBillsPageSAM4
        Try
            HideLoadedControls("MyBillsPageSAM4")
        Catch
            Return Nothing
        End Try

        Dim ctr As MyBillsPageSAM4 = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, MyBillsPageSAM4)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFD0E8"))
            Return ctr
        End If

        Try
            ctr = New MyBillsPageSAM4()
            ctr.Name = "MyBills"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFD0E8"))
        Return ctr

    End Function


    ''' <summary>
    ''' MyChequesPage version, sharing its brush string with the bills and case documents pages.
    ''' </summary>
    Public Function GetMyChequesPage() As MyChequesPage
        Try
            HideLoadedControls("MyChequesPage")
        Catch
            Return Nothing
        End Try

        Dim ctr As MyChequesPage = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, MyChequesPage)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFD0E8"))
            Return ctr
        End If

        Try
            ctr = New MyChequesPage()
            ctr.Name = "MyCheques"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFFD0E8"))
        Return ctr

    End Function


    ''' <summary>
    ''' CentrePhoneLog version with no brush; the new page is named "PhoneLog".
    ''' </summary>
    Public Function GetPhoneLog() As CentrePhoneLog
        Try
            HideLoadedControls("CentrePhoneLog")
        Catch
            Return Nothing
        End Try

        Dim ctr As CentrePhoneLog = Nothing
        Try
            Dim nCount = gCenterPage.Children.Count
            While nCount > 0
                Dim ctrTemp As Object = Nothing
                Try
                    ctrTemp = gCenterPage.Children(nCount - 1)
                Catch
                End Try
                If ctrTemp Is Nothing Then
                Else
                    If ctr Is Nothing Then
                        ctr = TryCast(ctrTemp, CentrePhoneLog)
                    End If
                    Dim oRefresh = TryCast(ctrTemp, Pages.ICenterForm)
                    If oRefresh IsNot Nothing AndAlso ctrTemp IsNot ctr Then
                        oRefresh.ReloadPage()
                    End If
                End If
                nCount -= 1
            End While
        Catch
            Return Nothing
        End Try

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New CentrePhoneLog()
            ctr.Name = "PhoneLog"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr

    End Function


    ''' <summary>
    ''' InitializeComponent builds the XAML-defined content. mcLoadedControls is already an empty
    ''' list from its initializer, so no page is loaded until a Get method is called.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' No return type is declared, so the method returns Object and callers must convert the result
    ''' to TasksCalenderView themselves. Unlike the other Get methods, the search has no per-child
    ''' or overall Try, so an exception from a ReloadPage call reaches the caller. The sExcept
    ''' string and the cast both use the class spelling TasksCalenderView.
    ''' </summary>
    Public Function GetTasksCalendarView()
        Try
            ' TasksCalenderView is one of the typed Cases in HideLoadedControls, so an existing
            ' view is collapsed there, and reloaded if it was showing, before it is shown and
            ' reloaded again below.
            HideLoadedControls("TasksCalenderView")
        Catch
            Return Nothing
        End Try

        Dim ctr As TasksCalenderView = Nothing
        ' For Each walks from the first child to the last, so when several calendar views exist
        ' the earliest-added one is returned, the opposite of the backward searches elsewhere in
        ' this class.
        For Each child In gCenterPage.Children
            If ctr Is Nothing Then
                ctr = TryCast(child, TasksCalenderView)
            End If
            Dim oRefresh = TryCast(child, Pages.ICenterForm)
            If oRefresh IsNot Nothing AndAlso child IsNot ctr Then
                oRefresh.ReloadPage()
            End If
        Next

        If ctr IsNot Nothing Then
            ctr.Visibility = Visibility.Visible
            ctr.ReloadPage()
            Return ctr
        End If

        Try
            ctr = New TasksCalenderView()
            ' The new calendar view is named "TasksMain", the same Name GetTasksMain gives its
            ' page. Lookups here go by type, so neither method finds the other's page.
            ctr.Name = "TasksMain"
        Catch
            Return Nothing
        End Try

        Try
            mcLoadedControls.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try

        Try
            gCenterPage.Children.Add(ctr)
        Catch
            ctr = Nothing
            Return Nothing
        End Try
        ctr.Visibility = Visibility.Visible
        ctr.ReloadPage()
        Return ctr
    End Function
End Class


Namespace Pages
End Namespace
