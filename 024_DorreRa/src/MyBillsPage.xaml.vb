Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MyBillsPage
    Implements ICenterForm, IDisposable
    ''' <summary>
    ''' Shared across instances, so the last search string outlives a disposed page and is put back
    ''' by gBills_Loaded on the next one.
    ''' </summary>
    Private Shared msLastSearch As String = String.Empty

    Private WithEvents m_oME As Window
    Private WithEvents m_oHandlerSelector As MyLookupControl
    Private msLastHandlerViewed As String = ""
    ''' <summary>
    ''' True while this page sets gBills.ItemsSource itself; the handler selector's EditValueChanged
    ''' returns at once while it is set.
    ''' </summary>
    Private mbLoading As Boolean
    ''' <summary>
    ''' MinValue means no list has been loaded yet; the handler change event treats that as "always
    ''' reload".
    ''' </summary>
    Private mdLastLoad As DateTime = DateTime.MinValue
    Private WithEvents mdtShowBillDetailEdit As System.Windows.Forms.Timer
    Private disposedValue As Boolean

    Public Sub New()

        ' Set to avoid doing the costly reg key read
        RegCode.GetAppRegistryKey()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mbLoading = True

        ' The search bar stores and restores views through this grid, so both references must be
        ' set before Loaded fires.
        gBills_Search.oGrid = gBills
        gBills_Search.oOwner = Me

        ' Ribbon bits
        Globals.oMainWindow.MainRibbonBar.grbHome.dpEditBill.SetEnabled(False)
        ' Both ribbon buttons start off; gBills_SelectionChanged turns them back on for a single
        ' selected row.
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDeleteBill.SetEnabled(False)

    End Sub

    Private Sub InitialPageLoad()
        ' On first view, select the current page and load requisite data

        BusyOrNot.SetBusy()

        mbLoading = True

        ' Assigning the WithEvents field is what attaches EditValueChanged and ResetColumns, so
        ' neither is handled before the first load.
        m_oHandlerSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler

        ' No ItemsSource on the lookup means its EditValue can't name a fee earner yet, so the
        ' signed-in user's handler is listed instead.
        If m_oHandlerSelector.ItemsSource Is Nothing Then
            gBills.ItemsSource = BillListItem.ListAllBillsForHandler(CurrentUser.msCurrentHandler)
        Else
            gBills.ItemsSource = BillListItem.ListAllBillsForHandler(m_oHandlerSelector.EditValue)
        End If

        mdLastLoad = DateTime.Now
        ' There is no Try/Finally, so if the load throws, mbLoading stays True and later handler
        ' changes are ignored.
        mbLoading = False
    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Set accessible controls
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        ' Modified to avoid processing the page if it isnt visible, as this
        ' will cause navigation anomolies with the relay toolbar.

        ' Set to avoid doing the costly reg key read
        RegCode.GetAppRegistryKey()

        ' A page that isn't visible is not loaded at all.
        If Me.Visibility = Windows.Visibility.Visible Then
            ' First view - initial load of data
            InitialPageLoad()
        End If
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

#Region "IDisposable Support"
    ' To detect redundant calls
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Dispose managed state (managed objects).

                ' Set to avoid doing the costly reg key read
                RegCode.GetAppRegistryKey()

                ' Runs while gBills still exists; the search string and view must be read before
                ' the page goes away.
                Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.SaveCurrentHandler("SearchOpenBills")

                'Store the search criteria
                msLastSearch = gBills.View.SearchString

                gBills_Search.StoreCurrentView()

                ' Setting WithEvents fields to Nothing detaches their handlers, so a disposed page
                ' stops reacting to the top bar lookup.
                m_oHandlerSelector = Nothing
                m_oME = Nothing
            End If
        End If
        ' Set even when disposing is False, so managed cleanup runs at most once.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Private Sub m_oHandlerSelector_EditValueChanged() Handles m_oHandlerSelector.EditValueChanged
        ' If we're changing the main handler code, redraw the grid

        'Note that this event seems to fire twice on some accounts.  Hence we check the time difference between this and the last load,
        'and only process this code if the last load occured over one second ago.

        'Same goes for weird lookup where it sometimes fire even when the combo is first setup and contains no match
        'The datetime.minvalue code elliminates that

        If mbLoading Then Exit Sub

        BusyOrNot.SetBusy()

        ' The default view is applied on every handler change, even when the reload below is
        ' skipped.
        gBills_Search.SetDefaultView()

        ' The first change always loads; after that, a change counted as one second or less since
        ' the last load is dropped and the grid keeps its list.
        If mdLastLoad = DateTime.MinValue Then
            'Still nothing selected in the control
            gBills.ItemsSource = BillListItem.ListAllBillsForHandler(m_oHandlerSelector.EditValue)
            mdLastLoad = DateTime.Now
        ElseIf DateDiff(DateInterval.Second, mdLastLoad, DateTime.Now) > 1 Then
            gBills.ItemsSource = BillListItem.ListAllBillsForHandler(m_oHandlerSelector.EditValue)
            mdLastLoad = DateTime.Now
        End If

        ' Needed to refresh display
        gBillsTableView.AutoWidth = True

    End Sub

    Private Sub gBills_Loaded(sender As Object, e As RoutedEventArgs) Handles gBills.Loaded
        'Try to reapply the last selected search/filter
        If msLastHandlerViewed = Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler.EditValue Then

            gBills_Search.SetCurrentView()
        Else
            ' Same handler as last time keeps the stored view; a different one resets to default.
            ' A new page starts with an empty value here, so it normally takes the default view.
            msLastHandlerViewed = Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler.EditValue

            gBills_Search.SetDefaultView()
        End If

        ' Needed to refresh display
        gBillsTableView.AutoWidth = True

        'We now need to put back the last search which will have been lost in the refresh
        gBills_Search.txtSearch.Text = msLastSearch
        ' Set on both the text box and the grid so they agree; this must follow the view change
        ' above.
        gBills.View.SearchString = msLastSearch

    End Sub

    Private Sub gBillsTableView_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles gBillsTableView.ContextMenuOpening
        ' Edit and Delete stay hidden unless exactly one bill is selected and it is a draft; Add
        ' is always shown.
        cmDelete.Visibility = Windows.Visibility.Collapsed
        cmEdit.Visibility = Windows.Visibility.Collapsed

        If gBills.SelectedItems IsNot Nothing Then
            If gBills.SelectedItems.Count = 1 Then
                Dim oBill As BillListItem = gBills.SelectedItem
                ' Released "Y" with BillNo 0 still counts as a draft; Released "Y" with BillNo 42
                ' does not.
                If oBill.Released <> "Y" OrElse oBill.BillNo = 0 Then
                    'Can only add/delete draft bill
                    cmDelete.Visibility = Windows.Visibility.Visible
                    cmEdit.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If

    End Sub
    Private Sub gBillsTableView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gBillsTableView.RowDoubleClick
        'Used to edit a draft/ view a matter

        If mdtShowBillDetailEdit IsNot Nothing Then
            ' Only one pending edit timer is kept; an earlier one is dropped.
            mdtShowBillDetailEdit.Stop()
            mdtShowBillDetailEdit.Enabled = False
            mdtShowBillDetailEdit = Nothing
        End If

        Dim oRowInfo As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing

        If e.ChangedButton = MouseButton.Left Then
            'Ignore middle button
            Try
                oRowInfo = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch
            End Try

            If oRowInfo IsNot Nothing Then
                ' Group or other non-bill rows do nothing. The edit works on the selection, not on
                ' this clicked row.
                If TypeOf gBills.GetRow(oRowInfo.RowHandle) Is BillListItem Then

                    ' Opening the edit dialog from a 100 ms timer lets the double-click handling
                    ' finish first.
                    mdtShowBillDetailEdit = New Windows.Forms.Timer()
                    mdtShowBillDetailEdit.Interval = 100
                    mdtShowBillDetailEdit.Start()

                End If
            End If
        End If
    End Sub
    Public Sub AddBill()


        ' The list is reloaded below whatever the draft dialog returns.
        Globals.DraftBill(Window.GetWindow(Me), False)

        'We lose the grid when running a recall so stop that happening here
        mbLoading = True

        'Now a little magic to restore the selection and current view
        If m_oHandlerSelector.ItemsSource Is Nothing Then
            gBills.ItemsSource = BillListItem.ListAllBillsForHandler(CurrentUser.msCurrentHandler)
        Else
            gBills.ItemsSource = BillListItem.ListAllBillsForHandler(m_oHandlerSelector.EditValue)
        End If

        mdLastLoad = DateTime.Now

        mbLoading = False

    End Sub
    Public Sub EditBill()
        If gBills.SelectedItems IsNot Nothing Then
            If gBills.SelectedItems.Count = 1 Then
                Dim oBill As BillListItem = Nothing
                oBill = TryCast(gBills.SelectedItem, BillListItem)
                If oBill IsNot Nothing Then
                    ' Row handle, not the bill, is kept; after reload the same position is
                    ' reselected, which may be a different bill if the list changed.
                    Dim lBill As Integer = gBills.View.FocusedRowHandle
                    ' When IsSAM4 is set, editing does nothing here.
                    If Not Globals.IsSAM4 Then
                        Dim oWin As New BillEditWindow(False, oBill)
                        oWin.Owner = Window.GetWindow(Me)
                        If oWin.ShowDialog Then
                            ' A plain cancel skips the reload and only restores the matter; any
                            ' other result restores the matter and reloads.
                            If oWin.Cancelled And Not oWin.MustRefresh Then
                                'We may have switched matter so...
                                oWin = Nothing
                                If Globals.oMainWindow.moCurrentMatter.MatterCode <> Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                                    'Need to switch back to previous matter!
                                    Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                                End If
                            Else
                                'Release or move to document precedent or chronology
                                oWin = Nothing

                                If Globals.oMainWindow.moCurrentMatter.MatterCode <> Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                                    'Need to switch back to previous matter!
                                    Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = Globals.oMainWindow.moCurrentMatter.MatterCode
                                End If

                                'We may have changed data in the grid for list items
                                'Reload that data
                                'We lose the grid when running a recall so stop that happening here
                                mbLoading = True

                                'Now a little magic to restore the selection and current view
                                If m_oHandlerSelector.ItemsSource Is Nothing Then
                                    gBills.ItemsSource = BillListItem.ListAllBillsForHandler(CurrentUser.msCurrentHandler)
                                Else
                                    gBills.ItemsSource = BillListItem.ListAllBillsForHandler(m_oHandlerSelector.EditValue)
                                End If

                                mdLastLoad = DateTime.Now

                                mbLoading = False

                                ' Selection and focus are reapplied after mbLoading is cleared so
                                ' the reloaded grid shows the edited row.
                                gBills.SelectedItems.Clear()
                                gBills.SelectItem(lBill)
                                Me.gBills.View.Focus()
                                Me.gBills.View.FocusedRowHandle = lBill
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    Public Sub DeleteBill()
        If gBills.SelectedItems IsNot Nothing Then
            If gBills.SelectedItems.Count = 1 Then
                Dim oBill As BillListItem = Nothing
                oBill = TryCast(gBills.SelectedItem, BillListItem)
                If oBill IsNot Nothing Then
                    Dim asButtons As New List(Of String)

                    asButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    asButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                    Dim result As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, asButtons, Nothing, 1)
                    ' Deletion runs only when ShowMessage returns 1.
                    If result = 1 Then
                        ' The draft rule is not checked here; the context menu and ribbon state
                        ' are what hide or disable it. The handler passed is the signed-in user's,
                        ' not the one picked in the selector.
                        DBCode.ExecuteNonQueryStayConnected("DeleteDraftBill", oBill.DraftNo.ToString, CurrentUser.msCurrentHandler)

                        'We lose the grid when running a recall so stop that happening here
                        mbLoading = True

                        'Now a little magic to restore the selection and current view
                        If m_oHandlerSelector.ItemsSource Is Nothing Then
                            gBills.ItemsSource = BillListItem.ListAllBillsForHandler(CurrentUser.msCurrentHandler)
                        Else
                            gBills.ItemsSource = BillListItem.ListAllBillsForHandler(m_oHandlerSelector.EditValue)
                        End If

                        mdLastLoad = DateTime.Now

                        mbLoading = False

                    End If
                End If
            End If
        End If
    End Sub
    Private Sub cmAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmAdd.Click
        AddBill()
    End Sub
    Private Sub cmDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmDelete.Click
        DeleteBill()
    End Sub
    Private Sub cmEdit_Click(sender As Object, e As RoutedEventArgs) Handles cmEdit.Click
        EditBill()
    End Sub
    Private Sub gBills_SelectionChanged(sender As Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles gBills.SelectionChanged
        'Enable/disable the ribbon bar acordingly
        Globals.oMainWindow.MainRibbonBar.grbHome.dpEditBill.SetEnabled(False)
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDeleteBill.SetEnabled(False)

        If gBills.SelectedItems IsNot Nothing Then
            If gBills.SelectedItems.Count = 1 Then
                'Can only add/delete draft bill
                Globals.oMainWindow.MainRibbonBar.grbHome.dpEditBill.SetEnabled(True)
                Dim oBill As BillListItem = gBills.SelectedItem
                If oBill.Released <> "Y" OrElse oBill.BillNo = 0 Then
                    'Delete is always available for non-relesased bill, but is actually deleting the draft or the bill?
                    Globals.oMainWindow.MainRibbonBar.grbHome.dpDeleteBill.SetEnabled(True)
                End If

            End If
        End If
    End Sub

    Private Sub m_oHandlerSelector_ResetColumns() Handles m_oHandlerSelector.ResetColumns
        ' Each time the lookup raises ResetColumns, Code and Name get fixed widths and the listed
        ' columns are hidden again.
        m_oHandlerSelector.gList.Columns("Code").Width = 50
        m_oHandlerSelector.gList.Columns("Name").Width = 200
        m_oHandlerSelector.gList.Columns("Team").Visible = False
        m_oHandlerSelector.gList.Columns("ExchangeAlias").Visible = False
        m_oHandlerSelector.gList.Columns("Retired").Visible = False
        m_oHandlerSelector.gList.Columns("IsTeamCode").Visible = False
        m_oHandlerSelector.gList.Columns("Branch").Visible = False
        m_oHandlerSelector.gList.Columns("Nominal").Visible = False
        m_oHandlerSelector.gList.Columns("Email").Visible = False
        m_oHandlerSelector.gList.Columns("TeamName").Visible = False

        m_oHandlerSelector.gListView.AutoWidth = True
    End Sub

    Private Sub mdtShowBillDetailEdit_Tick(sender As Object, e As EventArgs) Handles mdtShowBillDetailEdit.Tick
        If mdtShowBillDetailEdit IsNot Nothing Then
            ' Stopped first so the timer fires once while EditBill blocks in its modal dialog.
            mdtShowBillDetailEdit.Stop()
            mdtShowBillDetailEdit.Enabled = False
            mdtShowBillDetailEdit = Nothing
        End If

        EditBill()
    End Sub
End Class
