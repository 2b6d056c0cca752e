' Reloads and resets the case diary page: the diary grid, the attachments grid, the preview pane
' and the three dockable panels for preview, action and attachments. ReloadPage is the ICenterForm
' entry point. It decides each panel's docked or auto-hide state and size from per-handler layout
' XML stored in the database, reads the preview-priority user setting, asks FetchAndSelectAction
' to load the diary, and then restores or resets the grid's search view depending on pinning.
' RefreshClick reloads the diary while keeping the selected action; it is reached from the search
' control's refresh and post-search events and from the sorting handler's Refresh event.
' CurrentMatterChanged clears the grids, banners, preview and search text when the matter changes,
' and the mbLoading, bLoadedBefore and shared DatabaseWindow.CaseLoadLayout flags steer which
' paths ReloadPage takes.
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports DevExpress.DocumentView
Imports DevExpress.Xpf.Grid.Native
Imports System.Windows.Markup
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Data.Filtering
Imports ObdaNor
Imports EvlavelData
Imports KHLitera
Imports System.Threading

Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm

#Region "Attributes"

#End Region

#Region "Controls"

#End Region

#Region "Template Action Variables"
    Private Property mnPasteActionid As Integer

    ''' <summary>
    ''' Clears everything tied to the previous matter so nothing from it stays on screen: the data
    ''' sources, every notification banner, the preview and both search boxes.
    ''' </summary>
    Private Sub CurrentMatterChanged()
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)

        dxgAttachments.ItemsSource = Nothing

        Try

            ' The diary source may not exist yet, and any error while detaching it is ignored so
            ' the rest of the reset still runs.
            If Not moDiaryItemsSource Is Nothing Then
                moDiaryItemsSource.ItemsSource = Nothing
            End If
        Catch
        End Try

        ' All banners start hidden for the new matter, and nothing in this method shows them
        ' again.
        spWIPNotificationMessage.Visibility = Windows.Visibility.Collapsed
        spDebtorsNotificationMessage.Visibility = Windows.Visibility.Collapsed
        spStatuteNotificationMessage.Visibility = Windows.Visibility.Collapsed
        spExpectedBillDateNotificationMessage.Visibility = Windows.Visibility.Collapsed
        spLastActionNotificationMessage.Visibility = Windows.Visibility.Collapsed
        spLockupValueNotificationMessage.Visibility = Windows.Visibility.Collapsed
        spIsAlarmCommentNotificationMessage.Visibility = Windows.Visibility.Collapsed
        spApprovedForMoneyLaudering.Visibility = Windows.Visibility.Collapsed
        spClientWarningMessage.Visibility = Windows.Visibility.Collapsed
        spRetiredFieldNotification.Visibility = Windows.Visibility.Collapsed
        spClientRetiredFieldNotification.Visibility = Windows.Visibility.Collapsed
        spAMLApprovalDate.Visibility = Windows.Visibility.Collapsed

        Try
            ' Clears whichever preview is in use: the separate preview dialog when one exists,
            ' otherwise the inline preview control.
            If moPreviewDialog Is Nothing Then
                pvPreview.Clear()
            Else
                moPreviewDialog.Clear()
            End If
        Catch
        End Try

        ' Dispatcher.Invoke runs synchronously at Render priority, so queued work of that priority
        ' or higher, such as drawing the collapsed banners, is processed before the method
        ' continues.
        Dispatcher.Invoke(
            Sub()
                DummySub()
            End Sub,
            Windows.Threading.DispatcherPriority.Render)

        ' Both the text box and the grid view's SearchString are emptied, and then
        ' StoreCurrentView runs, so the stored view records a blank search rather than the old
        ' matter's text.
        grdDiary58_Search.txtSearch.Text = ""
        grdDiary58.View.SearchString = ""
        grdDiary58_Search.StoreCurrentView()

        dxgAttachments_Search.txtSearch.Text = ""
        dxgAttachments.View.SearchString = ""
        dxgAttachments_Search.StoreCurrentView()

        ' A second synchronous pass at Render priority lets the cleared search state be drawn
        ' before control returns to the caller.
        Dispatcher.Invoke(
            Sub()
                DummySub()
            End Sub,
            Windows.Threading.DispatcherPriority.Render)
    End Sub

    ''' <summary>
    ''' Persists the pin state into ViewPinningSettings; ReloadPage reads it back when pinning is
    ''' allowed.
    ''' </summary>
    Private Sub grdDiary58_Search_PinChanged() Handles grdDiary58_Search.PinChanged
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        ViewPinningSettings.CaseDiaryViewPinned = grdDiary58_Search.Pinned
    End Sub

    ''' <summary>
    ''' After a search completes, the diary is refreshed through the same guarded path as the
    ''' refresh button.
    ''' </summary>
    Private Sub grdDiary58_Search_PostSearch() Handles grdDiary58_Search.PostSearch
        m_oRefresh_RefreshClick()
    End Sub

    ''' <summary>
    ''' Handles both the sorting and filtering handler's Refresh event and the search control's
    ''' refresh button. It refreshes only when the handler's OwnerGrid names this page's diary grid,
    ''' so refresh events meant for another grid are ignored.
    ''' </summary>
    Private Sub m_oRefresh_RefreshClick() Handles moDBSortingAndFilteringHandler.Refresh, grdDiary58_Search.RefreshButton
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        If moDBSortingAndFilteringHandler.OwnerGrid = "CaseDiaryPage_grdDiary58" Then
            RefreshClick()
        End If
    End Sub

    ''' <summary>
    ''' Shows the wait indicator and reloads the diary, passing the ACTIONID of the first selected
    ''' row to FetchAndSelectAction. With no selection, or when the first selected item is not a
    ''' CaseDiaryItem, TryCast yields Nothing and the ID passed is 0.
    ''' </summary>
    Public Sub RefreshClick()
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)

        gWait.Visibility = Windows.Visibility.Visible

        Dim lresObjCaseDiaryItem As CaseDiaryItem = Nothing

        ' Guards against a missing grid or selection collection before the selection is indexed.
        If Not (grdDiary58 Is Nothing OrElse grdDiary58.SelectedItems Is Nothing) Then
            If grdDiary58.SelectedItems.Count > 0 Then
                Try
                    lresObjCaseDiaryItem = TryCast(grdDiary58.SelectedItems(0), CaseDiaryItem)
                Catch ex As Exception

                End Try
            End If
        End If

        Dim lngSelectedActionID As Integer = 0
        If Not lresObjCaseDiaryItem Is Nothing Then
            lngSelectedActionID = lresObjCaseDiaryItem.ACTIONID
        End If

        FetchAndSelectAction(lngSelectedActionID)

    End Sub

    ''' <summary>
    ''' Reapplies only the current user's control access rules to this page; no data is reloaded
    ''' here.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage

        ' While background threading is active, the please-wait routine runs first. If threading
        ' is still active afterwards, the reload is abandoned before anything is logged or
        ' changed.
        If Threaders.IsThreading Then

            ThreadingPleaseWait.DoThreadingPleaseWait()

            If Threaders.IsThreading Then
                Exit Sub
            End If

        End If

        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)

        LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Enter Case Diary ReloadPage", Nothing)

        ' All layout and data work happens only while the page is visible; a hidden page instead
        ' releases its sources and its matter selector.
        If Visibility = Windows.Visibility.Visible Then
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Visible Branch", Nothing)
            If ViewPinningSettings.AllowCaseDiaryViewPin Then
                grdDiary58_Search.ShowPinButton = True
                grdDiary58_Search.Pinned = ViewPinningSettings.CaseDiaryViewPinned
            Else
                grdDiary58_Search.ShowPinButton = False
                grdDiary58_Search.Pinned = True
            End If

            ' Marks a reload in progress until the mbLoading reset at the end of the method.
            mbLoading = True
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Loading", Nothing)

            Try
                Me.ClearTemplateActionVariables()
            Catch

            End Try
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Cleared Template Action Variables", Nothing)

            Attachmentselectedrow = 0
            ' Takes the matter selector from the main window's top bar.
            m_oMatterSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Matter Selector", Nothing)

            dxgAttachments.ItemsSource = Nothing

            Dim loMainWindow As DatabaseWindow = Nothing
            Try
                loMainWindow = Globals.oMainWindow
            Catch ex As Exception
            End Try

            ' Falls back to the window that hosts this control when the global main window cannot
            ' be read.
            If loMainWindow Is Nothing Then
                Try
                    loMainWindow = CType(Window.GetWindow(Me), DatabaseWindow)
                Catch ex As Exception
                End Try

            End If

            ' Each pin-icon pair normally has exactly one visible icon once a layout has been
            ' applied. If both icons of any panel are collapsed, no layout has been applied yet,
            ' so the layout load is forced.
            If (Me.iActionPinSet.Visibility = Visibility.Collapsed) And (Me.iActionUnPin.Visibility = Visibility.Collapsed) Then
                DatabaseWindow.CaseLoadLayout = True
            End If


            If (Me.iAttachPinSet.Visibility = Visibility.Collapsed) And (Me.iAttachUnPin.Visibility = Visibility.Collapsed) Then
                DatabaseWindow.CaseLoadLayout = True
            End If

            If (Me.iPreviewPinSet.Visibility = Visibility.Collapsed) And (Me.iPreviewUnPin.Visibility = Visibility.Collapsed) Then
                DatabaseWindow.CaseLoadLayout = True
            End If

            If DatabaseWindow.CaseLoadLayout Then

                LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Case Load Layout True", Nothing)
                ' OleDb binds parameters by position, so this order must match the placeholders in
                ' the CaseDiaryGetSettings statement. The layout is looked up per handler, control
                ' name and owner.
                Dim loParam As OleDbParameter() = {
                New System.Data.OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                New System.Data.OleDb.OleDbParameter("@ControlName", "dxdoDockLayout"),
                New System.Data.OleDb.OleDbParameter("@OwnerName", "CaseDiary")
                }

                Dim sLayoutXML As String = ""
                Try
                    ' Any exception, including a failed cast of the result to String, is swallowed
                    ' and leaves the empty string, which selects the defaults below.
                    sLayoutXML = CType(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseDiaryGetSettings", New String() {}), loParam, True), String)
                Catch ex As Exception
                End Try

                Dim psPreviewState As String = ""
                Dim pnPreviewWidth As Integer = 300

                Dim pnActionWidth As Integer = 300
                Dim psActionState As String = ""

                Dim psAttachState As String = ""
                Dim psAttachHeight As String = String.Empty

                ' With no stored layout, the defaults are: preview auto-hidden at 300 wide, action
                ' panel docked at 300 wide, attachments auto-hidden, and no attachment height.
                If String.IsNullOrEmpty(sLayoutXML) Then
                    psPreviewState = "Auto Hide"
                    pnPreviewWidth = 300

                    psActionState = "Docked"
                    pnActionWidth = 300

                    psAttachState = "Auto Hide"

                    sLayoutXML = ""
                Else
                    ' Parse errors are swallowed. The document then stays empty, SelectSingleNode
                    ' finds no root, and the all-defaults branch further down runs.
                    Dim loLayoutXML As New System.Xml.XmlDocument
                    Try
                        If Not String.IsNullOrEmpty(sLayoutXML) Then loLayoutXML.LoadXml(sLayoutXML)
                    Catch

                    End Try

                    Dim loMainNode As Xml.XmlElement = Nothing
                    Try
                        ' Expected shape: an XtraSerializer root with optional PreviewSettings
                        ' (PreviewState, PreviewWidth), ActionSettings (ActionState, ActionWidth)
                        ' and AttachSettings (AttachState, AttachHeight) children, each read
                        ' independently.
                        loMainNode = loLayoutXML.SelectSingleNode("XtraSerializer")
                    Catch
                    End Try

                    If Not loMainNode Is Nothing Then

                        Dim loPreviewSettingsNode As Xml.XmlElement = Nothing
                        Try
                            loPreviewSettingsNode = loLayoutXML.SelectSingleNode("XtraSerializer/PreviewSettings")
                        Catch
                        End Try
                        If Not loPreviewSettingsNode Is Nothing Then

                            Dim loPreviewStateNode As Xml.XmlElement = Nothing
                            Try
                                loPreviewStateNode = loPreviewSettingsNode.SelectSingleNode("PreviewState")
                            Catch
                            End Try
                            ' The default is set before reading, so a missing PreviewState child
                            ' keeps "Auto Hide".
                            psPreviewState = "Auto Hide"
                            If Not loPreviewStateNode Is Nothing Then
                                Try
                                    psPreviewState = loPreviewStateNode.InnerText
                                Catch
                                End Try
                            End If

                            pnPreviewWidth = 300
                            Dim loPreviewWidthNode As Xml.XmlElement = Nothing
                            Try
                                loPreviewWidthNode = loPreviewSettingsNode.SelectSingleNode("PreviewWidth")
                            Catch
                            End Try
                            If Not loPreviewWidthNode Is Nothing Then
                                Try
                                    ' A width that cannot convert to Integer raises an exception,
                                    ' which is caught, so the default of 300 is kept; "420" gives
                                    ' 420.
                                    pnPreviewWidth = CType(loPreviewWidthNode.InnerText, Integer)
                                Catch
                                End Try
                            End If

                            Try
                                ' Strips the page's own settings node so the remaining XML holds
                                ' only the serializer's content.
                                loLayoutXML.SelectSingleNode("XtraSerializer").RemoveChild(loPreviewSettingsNode)
                            Catch
                            End Try

                            sLayoutXML = loLayoutXML.InnerXml
                        Else
                            sLayoutXML = ""
                            pnPreviewWidth = 300
                            psPreviewState = "Auto Hide"
                        End If

                        Dim loActionSettingsNode As Xml.XmlElement = Nothing
                        Try
                            loActionSettingsNode = loLayoutXML.SelectSingleNode("XtraSerializer/ActionSettings")
                        Catch
                        End Try
                        If Not loActionSettingsNode Is Nothing Then

                            Dim loActionStateNode As Xml.XmlElement = Nothing
                            Try
                                loActionStateNode = loActionSettingsNode.SelectSingleNode("ActionState")
                            Catch
                            End Try
                            ' The action panel defaults to "Docked", unlike the preview and
                            ' attachment panels, which default to "Auto Hide".
                            psActionState = "Docked"
                            If Not loActionStateNode Is Nothing Then
                                Try
                                    psActionState = loActionStateNode.InnerText
                                Catch
                                End Try
                            End If

                            pnActionWidth = 300
                            Dim loActionWidthNode As Xml.XmlElement = Nothing
                            Try
                                loActionWidthNode = loActionSettingsNode.SelectSingleNode("ActionWidth")
                            Catch
                            End Try
                            If Not loActionWidthNode Is Nothing Then
                                Try
                                    pnActionWidth = CType(loActionWidthNode.InnerText, Integer)
                                Catch
                                End Try
                            End If

                            Try
                                loLayoutXML.SelectSingleNode("XtraSerializer").RemoveChild(loActionSettingsNode)
                            Catch
                            End Try

                            sLayoutXML = loLayoutXML.InnerXml
                        Else
                            sLayoutXML = ""
                            pnActionWidth = 300
                            psActionState = "Docked"
                        End If

                        Dim loAttachSettingsNode As Xml.XmlElement = Nothing
                        Try
                            loAttachSettingsNode = loLayoutXML.SelectSingleNode("XtraSerializer/AttachSettings")
                        Catch
                        End Try
                        If Not loAttachSettingsNode Is Nothing Then

                            Dim loAttachStateNode As Xml.XmlElement = Nothing
                            Try
                                loAttachStateNode = loAttachSettingsNode.SelectSingleNode("AttachState")
                            Catch
                            End Try
                            Dim loAttachHeightNode As Xml.XmlElement = Nothing
                            Try
                                loAttachHeightNode = loAttachSettingsNode.SelectSingleNode("AttachHeight")
                            Catch
                            End Try
                            ' The attachment height has no default; if the node is absent,
                            ' psAttachHeight stays empty and the row height is left unchanged.
                            psAttachState = "Auto Hide"
                            If Not loAttachStateNode Is Nothing Then
                                Try
                                    psAttachState = loAttachStateNode.InnerText
                                Catch
                                End Try
                            End If

                            If Not loAttachHeightNode Is Nothing Then
                                Try
                                    psAttachHeight = loAttachHeightNode.InnerText
                                Catch
                                End Try
                            End If

                            Try
                                loLayoutXML.SelectSingleNode("XtraSerializer").RemoveChild(loAttachSettingsNode)
                            Catch
                            End Try

                            sLayoutXML = loLayoutXML.InnerXml
                        Else
                            sLayoutXML = ""
                            psAttachState = "Auto Hide"
                        End If
                    Else
                        ' A document without an XtraSerializer root falls back to the same
                        ' defaults as an empty layout.
                        psPreviewState = "Auto Hide"
                        pnPreviewWidth = 300
                        psActionState = "Docked"
                        pnActionWidth = 300
                        psAttachState = "Auto Hide"
                        sLayoutXML = ""
                    End If
                End If

                ' The comparison is exact and case-sensitive, so any state other than "Docked",
                ' for example "docked", takes the auto-hide branch. Only a docked preview gets
                ' ForceReload.
                If psPreviewState = "Docked" Then
                    gPreviewToggle.Visibility = Windows.Visibility.Collapsed
                    gsPreviewSplitter.Visibility = Windows.Visibility.Visible
                    bdrPreview.Visibility = Windows.Visibility.Visible
                    pvPreview.ForceReload()
                    iPreviewUnPin.Visibility = Windows.Visibility.Visible
                    iPreviewPinSet.Visibility = Windows.Visibility.Collapsed
                Else
                    bdrPreview.Visibility = Windows.Visibility.Collapsed
                    iPreviewPinSet.Visibility = Windows.Visibility.Visible
                    iPreviewUnPin.Visibility = Windows.Visibility.Collapsed
                    gPreviewToggle.Visibility = Windows.Visibility.Visible
                    gsPreviewSplitter.Visibility = Windows.Visibility.Hidden
                    gPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
                    tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
                End If

                If psActionState = "Docked" Then
                    gActionToggle.Visibility = Windows.Visibility.Collapsed
                    gsActionSplitter.Visibility = Windows.Visibility.Visible
                    bdrAction.Visibility = Windows.Visibility.Visible
                    iActionUnPin.Visibility = Windows.Visibility.Visible
                    iActionPinSet.Visibility = Windows.Visibility.Collapsed
                Else
                    bdrAction.Visibility = Windows.Visibility.Collapsed
                    iActionPinSet.Visibility = Windows.Visibility.Visible
                    iActionUnPin.Visibility = Windows.Visibility.Collapsed
                    gActionToggle.Visibility = Windows.Visibility.Visible
                    gsActionSplitter.Visibility = Windows.Visibility.Hidden
                    gActionToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
                    tbActionToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
                End If

                If psAttachState = "Docked" Then
                    gAttachToggle.Visibility = Windows.Visibility.Collapsed
                    bdrAttach.Visibility = Windows.Visibility.Visible
                    ' A docked attachment panel gets a larger bottom margin (6) than a collapsed
                    ' one (2).
                    bdrAttach.Margin = New Thickness(3, 2, 3, 6)

                    iAttachUnPin.Visibility = Windows.Visibility.Visible
                    iAttachPinSet.Visibility = Windows.Visibility.Collapsed
                    AttachmentSplitter.Visibility = Windows.Visibility.Visible
                    ' The stored height must parse as a number, because CDbl here has no Try
                    ' around it. It fixes row 1 of the centre grid in pixels; for example, "180"
                    ' gives a 180-pixel row.
                    If Not String.IsNullOrEmpty(psAttachHeight) Then

                        gCenterPanelWPF.RowDefinitions(1).Height = New GridLength(CDbl(psAttachHeight), GridUnitType.Pixel)
                    End If
                Else
                    bdrAttach.Visibility = Windows.Visibility.Collapsed
                    bdrAttach.Margin = New Thickness(3, 2, 3, 2)
                    iAttachPinSet.Visibility = Windows.Visibility.Visible
                    iAttachUnPin.Visibility = Windows.Visibility.Collapsed
                    gAttachToggle.Visibility = Windows.Visibility.Visible
                    gAttachToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
                    tbAttachToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
                End If

                ' Widths are applied whether the panels are docked or hidden, so a hidden panel
                ' reopens at its stored width.
                gPreview.Width = pnPreviewWidth
                gAction.Width = pnActionWidth

                LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Applied Layout", Nothing)

                ' Clearing the shared flag means the next reload skips this layout block unless
                ' the pin-icon checks above set the flag again.
                DatabaseWindow.CaseLoadLayout = False
            End If

            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Fetched Action Type", Nothing)
            moDiaryItemsSource.ItemsSource = Nothing

            ' This parameter array requests the handler's CaseDiaryPreviewPriority user setting.
            Dim loPreviewWidth As OleDbParameter() = {
                    New System.Data.OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                    New System.Data.OleDb.OleDbParameter("@Key", "CaseDiaryPreviewPriority")
            }

            Dim lsRes As String = String.Empty
            Try
                Dim loIP2 As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetUserSettings", New String() {}), loPreviewWidth, True)
                If loIP2 IsNot Nothing Then lsRes = loIP2.ToString()
            Catch ex As Exception
                ' If the lookup fails while the application is closing down, the reload stops
                ' here; otherwise the setting is treated as empty.
                If Globals.ClosingDown Then
                    Exit Sub
                End If
            End Try

            If Not String.IsNullOrEmpty(lsRes) Then
                ' The comparison ignores case, so "document" also checks the preview-document
                ' option. Any other value leaves the option as it was, rather than unchecking it.
                If lsRes.ToUpper = "DOCUMENT" Then
                    pvPreview.PreviewDocumentChecked = True
                End If
            End If

            FetchAndSelectAction(-2)
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "FetchAndSelectAction Timer Set", Nothing)

            ' Each column is made non-focusable and renamed from its FieldName via
            ' MakeFieldNameValid. A failure on one column is skipped so the others are still
            ' processed.
            For Each loCol As GridColumn In grdDiary58.Columns
                Try
                    loCol.AllowFocus = False
                    loCol.Name = MakeFieldNameValid(loCol.FieldName)
                Catch
                End Try
            Next
            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Processed Columns", Nothing)


            ' The grid must have at least one column, since Columns(0) is not guarded. Setting and
            ' then clearing the current column leaves the grid with no current column.
            grdDiary58.CurrentColumn = grdDiary58.Columns(0)
            grdDiary58.CurrentColumn = Nothing

            ' And does not short-circuit, so both operands are evaluated. Only a page that has
            ' loaded before and is pinned keeps its view; otherwise the default view is applied
            ' and header filters and sorts are reset.
            If (bLoadedBefore And grdDiary58_Search.Pinned) Then
                Dim lsExistingSearchText As String = String.Empty
                ' The search text is read before SetCurrentView runs, so the text shown before the
                ' call is the one reapplied after it.
                If (Not grdDiary58_Search.txtSearch Is Nothing) Then

                    If (Not (String.IsNullOrEmpty(grdDiary58_Search.txtSearch.Text))) Then
                        lsExistingSearchText = grdDiary58_Search.txtSearch.Text
                    End If

                End If

                grdDiary58_Search.SetCurrentView()

                Dim lsExistingSearchText2 As String = String.Empty
                ' Text already in the box wins; otherwise the handler's current search is used.
                ' For example, an empty box with a stored search "invoice" shows "invoice".
                If Not String.IsNullOrEmpty(lsExistingSearchText) Then
                    lsExistingSearchText2 = lsExistingSearchText
                Else
                    Try
                        lsExistingSearchText2 = moDBSortingAndFilteringHandler.GetCurrentSearch()
                    Catch

                    End Try
                End If

                If Not String.IsNullOrEmpty(lsExistingSearchText2) Then
                    grdDiary58_Search.txtSearch.Text = lsExistingSearchText2
                End If

            Else

                grdDiary58_Search.SetDefaultView()
                moDBSortingAndFilteringHandler.ResetColumnHeaderFiltersAndSorts()
                Dim lsExistingSearchText2 As String = String.Empty
                Try
                    lsExistingSearchText2 = moDBSortingAndFilteringHandler.GetCurrentSearch()
                Catch

                End Try
                If Not String.IsNullOrEmpty(lsExistingSearchText2) Then
                    grdDiary58_Search.txtSearch.Text = lsExistingSearchText2
                End If
            End If


            ' Clears the focused row so no diary item is current after the reload.
            grdDiary58.CurrentItem = Nothing

            ' After the first visible reload, later reloads of a pinned view take the restore path
            ' above.
            bLoadedBefore = True

            LogNavigation(System.Reflection.MethodBase.GetCurrentMethod().Name, "Set Current View", Nothing)

        Else
            ' A hidden page drops both item sources and its matter selector reference.
            moDiaryItemsSource.ItemsSource = Nothing
            dxgAttachments.ItemsSource = Nothing
            m_oMatterSelector = Nothing
        End If

        ' Reached from both branches of the visibility check, but not after either of the early
        ' exits above.
        mbLoading = False

    End Sub


#End Region


End Class
