Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Public Class MyBillsPageSAM4

    Implements IDisposable
    Implements ICenterForm

    ''' <summary>
    ''' Shared, so the search text outlives this page. Dispose saves it and the next instance's
    ''' gBills_Loaded puts it back.
    ''' </summary>
    Private Shared msLastSearch As String = String.Empty
    Private WithEvents m_oME As Window
    Private WithEvents m_oHandlerSelector As MyLookupControl
    Private msLastHandlerViewed As String = ""
    Private mbLoading As Boolean
    ''' <summary>
    ''' A Date set to Nothing is Date.MinValue, so FetchInvoices sees it as Nothing before its
    ''' first call and after a handler change.
    ''' </summary>
    Private mdLastLoad As Date = Nothing
    Private WithEvents mdtShowBillDetailEdit As System.Windows.Forms.Timer

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mbLoading = True

        ' The search bar needs the grid and its owner before gBills_Loaded calls SetDefaultView or
        ' SetCurrentView on it.
        gBills_Search.oGrid = gBills
        gBills_Search.oOwner = Me

        'MainRibbonBar
        Globals.oMainWindow.MainRibbonBar.grbHome.dpEditBill.SetEnabled(False)
        ' Both ribbon buttons start disabled. gBills_SelectionChanged enables them once exactly
        ' one row is selected.
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDeleteBill.SetEnabled(False)

    End Sub
    Private Sub InitialPageLoad()

        BusyOrNot.SetBusy()

        ' mbLoading stays True during the fetch so that handler EditValueChanged events raised
        ' meanwhile don't trigger a second fetch.
        mbLoading = True

        'set the value of the account bar
        'the account bar won't have loaded if we are only viewing this page because from
        'settings, so we need to set the control manually.
        m_oHandlerSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler

        ''get the data
        FetchInvoices()

        ' FetchInvoices catches its own errors, so this line always runs and the page doesn't stay
        ' stuck in loading mode.
        mbLoading = False

    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext

        ''do security
        CurrentUser.SetControlAccess(Me)


    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage

        ' A hidden page is not reloaded and keeps its previous data.
        If Visibility = Windows.Visibility.Visible Then

            BusyOrNot.SetBusy()

            InitialPageLoad()

        End If

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' These steps run before the selector is cleared, so the handler, search text and
                ' grid view are saved from the live page.
                Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.SaveCurrentHandler("SearchOpenBills")
                msLastSearch = gBills.View.SearchString
                ''store the view
                gBills_Search.StoreCurrentView()

                If Me.m_oHandlerSelector IsNot Nothing Then
                   RemoveHandler m_oHandlerSelector.EditValueChanged, AddressOf m_oHandlerSelector_EditValueChanged
                End If

                Me.m_oHandlerSelector = Nothing
                Me.m_oME = Nothing

            End If
        End If
        ' Set even when disposing is False, so a later call does nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Private Sub m_oHandlerSelector_EditValueChanged() Handles m_oHandlerSelector.EditValueChanged

        If Not mbLoading Then

            If Me.m_oHandlerSelector IsNot Nothing Then

                ''if the topar is loaded
                If Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.IsLoaded Then

                    ''if the topbar is loading then wait
                    If Not Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.Loading Then

                        ' Changes made while the page is hidden are ignored. They don't update
                        ' msLastHandlerViewed or fetch.
                        If Visibility = Windows.Visibility.Visible Then

                            BusyOrNot.SetBusy()

                            ''if is it different then update it
                            If Me.m_oHandlerSelector.EditValue <> Me.msLastHandlerViewed OrElse gBills.ItemsSource Is Nothing Then
                                ' The handler is recorded before fetching. gBills_Loaded compares
                                ' against it to choose between the stored view and the default
                                ' view.
                                Me.msLastHandlerViewed = m_oHandlerSelector.EditValue
                                Me.mdLastLoad = Nothing
                                Me.FetchInvoices()
                            End If

                        End If

                    End If

                End If

            End If

        End If

    End Sub

    Private Sub gBills_Loaded(sender As Object, e As RoutedEventArgs) Handles gBills.Loaded

        ''set the current view
        ''if it is the previously chosen handler then load the last view
        ''otherwise its a new one so just show the defaults
        ''load the last view
        If msLastHandlerViewed <> Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler.EditValue Then
            msLastHandlerViewed = Globals.oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler.EditValue
            gBills_Search.SetDefaultView()
        Else
            gBills_Search.SetCurrentView()
        End If

        gBillsTableView.AutoWidth = True

        ' The textbox and the grid filter are both set so that the visible text matches the active
        ' search.
        gBills_Search.txtSearch.Text = msLastSearch
        gBills.View.SearchString = msLastSearch

    End Sub

    Private Sub gBillsTableView_ContextMenuOpening(sender As Object, e As Windows.Controls.ContextMenuEventArgs) Handles gBillsTableView.ContextMenuOpening

        ''default hide both
        cmDelete.Visibility = Visibility.Collapsed
        cmEdit.Visibility = Visibility.Collapsed

        ''if one selected then get the type
        If gBills.SelectedItems IsNot Nothing AndAlso gBills.SelectedItems.Count = 1 Then
            Dim oBill As BillListItemSAM4 = gBills.SelectedItem

            ' Edit and Delete appear only for a single bill that is not released or has no bill
            ' number.
            If oBill.Released <> "Y" OrElse oBill.BillNo = 0 Then
                cmDelete.Visibility = Visibility.Visible
                cmEdit.Visibility = Visibility.Visible
            End If

        End If

    End Sub

    Private Sub gBillsTableView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gBillsTableView.RowDoubleClick

        ''destroy the timer if it exists
        If mdtShowBillDetailEdit IsNot Nothing Then
            ' A double-click during the 100 ms wait drops the pending timer, so only one edit
            ' opens.
            mdtShowBillDetailEdit.Stop()
            mdtShowBillDetailEdit.Enabled = False
            mdtShowBillDetailEdit = Nothing
        End If

        Dim oInfo As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing

        If e.ChangedButton = MouseButton.Left Then

            Try
                oInfo = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch

            End Try

            If oInfo IsNot Nothing Then

                ' Only hits on a bill row pass this test. Other hits open nothing.
                If TypeOf (gBills.GetRow(oInfo.RowHandle)) Is BillListItemSAM4 Then

                    ''show the edit screen in item double-click
                    mdtShowBillDetailEdit = New System.Windows.Forms.Timer
                    ' EditBill runs from the Tick, after this double-click handler has returned,
                    ' not inside the grid's event.
                    mdtShowBillDetailEdit.Interval = 100
                    mdtShowBillDetailEdit.Start()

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

        ''disable both buttons by default
        Globals.oMainWindow.MainRibbonBar.grbHome.dpEditBill.SetEnabled(False)
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDeleteBill.SetEnabled(False)

        If gBills.SelectedItems IsNot Nothing AndAlso gBills.SelectedItems.Count = 1 Then

            ' On the ribbon, Edit is enabled for any single selection. Delete also needs the bill
            ' to be unreleased or have no invoice number.
            Globals.oMainWindow.MainRibbonBar.grbHome.dpEditBill.SetEnabled(True)

            Dim oBill As BillListItemSAM4 = gBills.SelectedItem

            If oBill.Released <> "Y" OrElse oBill.InvoiceNo = 0 Then
                Globals.oMainWindow.MainRibbonBar.grbHome.dpDeleteBill.SetEnabled(True)
            End If

        End If

    End Sub

    Private Sub m_oHandlerSelector_ResetColumns() Handles m_oHandlerSelector.ResetColumns

        ' Restores this page's layout of the handler list: code and name shown, the other listed
        ' columns hidden.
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

        ''autosize the view
        m_oHandlerSelector.gListView.AutoWidth = True

    End Sub

    ''' <summary>
    ''' The timer is stopped and released before editing, so one double-click opens the editor only
    ''' once.
    ''' </summary>
    Private Sub mdtShowBillDetailEdit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtShowBillDetailEdit.Tick

        If Me.mdtShowBillDetailEdit IsNot Nothing Then
            mdtShowBillDetailEdit.Stop()
            mdtShowBillDetailEdit.Enabled = False
            mdtShowBillDetailEdit = Nothing
        End If

        ''edit the bill
        EditBill()

    End Sub

#Region "Add/Edit Bill"

    Public Sub AddBill()

        Globals.DraftBill(Window.GetWindow(Me), False)

        mbLoading = True
        FetchInvoices()
        mbLoading = False

    End Sub
    Public Sub EditBill() 


        ''if no grid/bill item exit
        If gBills.SelectedItems Is Nothing OrElse gBills.SelectedItems.Count <> 1 Then Exit Sub

        ''get the bill item
        Dim oBill As BillListItemSAM4 = TryCast(gBills.SelectedItem, BillListItemSAM4)

        ''if no bill item exit
        If oBill Is Nothing Then Exit Sub

        ''this is required below to recreate the selection...
        Dim originalFocusedRowHandle As Integer = gBills.View.FocusedRowHandle

        ''edit the bill
        Globals.EditBill(Window.GetWindow(Me), oBill)

        mbLoading = True

        ''get the data
        FetchInvoices()

        ''this is required below to recreate the selection...
        gBills.SelectedItems.Clear()
        ' The row is restored by its handle (position), not by bill. If the reload reorders rows,
        ' a different bill ends up selected.
        gBills.SelectItem(originalFocusedRowHandle)
        Me.gBills.View.Focus()
        gBills.View.FocusedRowHandle = originalFocusedRowHandle

        mbLoading = False


    End Sub

    Public Sub DeleteBill()

        ''if no grid/bill item exit
        If gBills.SelectedItems Is Nothing OrElse gBills.SelectedItems.Count <> 1 Then Exit Sub

        Dim oBill As BillListItemSAM4 = Nothing
        oBill = TryCast(gBills.SelectedItem, BillListItemSAM4)

        If oBill Is Nothing Then Exit Sub

        ''set up the buttons
        Dim dButtons As New List(Of String)
        dButtons.Add(KHSkin.GetResourceString("OkButton"))
        dButtons.Add(KHSkin.GetResourceString("CancelButton"))

        ''set up closing sure
        Dim iReturn As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"),
            ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, dButtons, Nothing, 1)

        ' Only a result of 1 goes on to delete. Any other result leaves the bill alone.
        If iReturn <> 1 Then Exit Sub

        ''remove and amend the database
        DBCode.ExecuteNonQueryStayConnected("DeleteDraftBillSAM4", {oBill.DraftNo.ToString, CurrentUser.msCurrentHandler})

        mbLoading = True

        ''get the data
        FetchInvoices()

        mbLoading = False

    End Sub
#End Region

    ''' <summary>
    ''' Reloads are throttled. DateDiff counts whole-second boundaries, so a last load at 10:00:00.9
    ''' reloads at 10:00:02.1 (diff 2) but not at 10:00:01.95 (diff 1).
    ''' </summary>
    Public Sub FetchInvoices()

        Try

            BusyOrNot.SetBusy()

            ''set the buttons to all
            gBills_Search.SetDefaultView()

            ''only reload if it hasn't been loaded in the last 1 seconds
            If mdLastLoad = Nothing Or DateDiff(DateInterval.Second, mdLastLoad, Date.Now) > 1 Then

                ''if it is not set then this is the first time into the page
                If m_oHandlerSelector.ItemsSource Is Nothing Then

                    ''load the current user handler
                    gBills.ItemsSource = BillListItemSAM4.ListAllBillsForHandler(CurrentUser.msCurrentHandler)

                Else

                    ''Fire off the load on the BL 
                    gBills.ItemsSource = BillListItemSAM4.ListAllBillsForHandler(m_oHandlerSelector.EditValue)

                End If

            End If

            ' Stamped on every call that doesn't throw, including calls where the reload was
            ' skipped.
            mdLastLoad = Date.Now

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

End Class
