' Drives a WPF dialog that shows the billing guide for one draft bill and lets the user review,
' regroup, include or exclude items before adding them to the invoice. A page resource switches
' between the intro page, the overview page ("compmatters" for composite bills, "groups"
' otherwise) and the "details" drill-down; on composite bills, choosing a matter in one grid fills
' the group grid with that matter's Children. The constructor stores the bill, registers four
' grids for layout saving, loads the guide and picks the starting page. AfterLoad then restores
' dates and grouping options and only afterwards wires GroupChanged. Context menus open on
' right-click and close on a left-click elsewhere; actions go through UpdateGroup, UpdateItems and
' UpdateMatter, and printing goes through RunReport.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports DevExpress.Xpf.Grid
Imports KHCommonControls

Partial Public Class BillingGuideWindow
    Inherits Window
    Implements IDialog
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The caller reads this after the window closes. It is False only after HandleAccepted or an
    ''' Add to Invoice button, and True after HandleCancel or either OK button.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Private WithEvents timerSave As System.Windows.Forms.Timer
    ''' <summary>
    ''' Backing field for PrintLedgerEnabled. Its default of False keeps the print-ledger element
    ''' collapsed unless AfterLoad finds the configuration setting switched on.
    ''' </summary>
    Private Property bPrintLedgerEnabled As Boolean = False

    ''' <summary>
    ''' Backing list for the read-only BillingGuideMatters. Its Count decides whether the intro page
    ''' can move on to the overview page.
    ''' </summary>
    Public Property oBillingGuideMatters As List(Of BillingGuideCompositeMatterSAM4)

    Public ReadOnly Property BillingGuideMatters As List(Of BillingGuideCompositeMatterSAM4)
        Get
            Return oBillingGuideMatters
        End Get
    End Property

    ''' <summary>
    ''' Returns the focused row of the composite matters grid. Each guard returns Nothing when the
    ''' grid is missing, has no data bound or has no focused row, and TryCast also gives Nothing
    ''' when the focused row is of another type.
    ''' </summary>
    Public ReadOnly Property SelectedMatter As BillingGuideCompositeMatterSAM4
        Get
            If gBillingGuideCompMatters Is Nothing Then Return Nothing
            If gBillingGuideCompMatters.ItemsSource Is Nothing Then Return Nothing
            If gBillingGuideCompMatters.GetFocusedRow Is Nothing Then Return Nothing
            Return TryCast(gBillingGuideCompMatters.GetFocusedRow, BillingGuideCompositeMatterSAM4)
        End Get
    End Property

    ''' <summary>
    ''' Reads the composite group grid or the plain group grid, depending on m_oBill.CompositeBill,
    ''' because only one of them holds the bill's groups. The guards mirror SelectedMatter.
    ''' </summary>
    Public ReadOnly Property SelectedGroup As BillingGuideGroupSAM4
        Get
            If m_oBill.CompositeBill Then
                If gBillingGuideCompOverview Is Nothing Then Return Nothing
                If gBillingGuideCompOverview.ItemsSource Is Nothing Then Return Nothing
                If gBillingGuideCompOverview.GetFocusedRow Is Nothing Then Return Nothing
                Return TryCast(gBillingGuideCompOverview.GetFocusedRow, BillingGuideGroupSAM4)
            Else
                If gBillingGuideOverview Is Nothing Then Return Nothing
                If gBillingGuideOverview.ItemsSource Is Nothing Then Return Nothing
                If gBillingGuideOverview.GetFocusedRow Is Nothing Then Return Nothing
                Return TryCast(gBillingGuideOverview.GetFocusedRow, BillingGuideGroupSAM4)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter raises change notifications for both names because PrintLedgerVisibility is
    ''' derived from the same field and has no setter of its own. Without the second notification,
    ''' bindings on the visibility would keep their old value.
    ''' </summary>
    Public Property PrintLedgerEnabled As Boolean
        Get
            Return bPrintLedgerEnabled
        End Get
        Set(value As Boolean)
            bPrintLedgerEnabled = value
            NotifyFieldChanged("PrintLedgerEnabled")
            NotifyFieldChanged("PrintLedgerVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Collapsed is used rather than Hidden, so the element takes no layout space when the ledger
    ''' is switched off.
    ''' </summary>
    Public ReadOnly Property PrintLedgerVisibility As Visibility
        Get
            If bPrintLedgerEnabled = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs after construction. It works in four steps: set edit rights and cut-off dates from the
    ''' bill, apply the print-ledger configuration, restore the grouping choices from Globals, then
    ''' attach the change handlers.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Dim sPrintLedgerVisibility As String
        Dim dtTodaysDate As Date
        Dim ClipGeometry As RectangleGeometry
        If m_oBill IsNot Nothing Then
            ' Without edit rights, both Add to Invoice buttons and Regenerate are disabled, so the
            ' guide can only be viewed and printed.
            If Me.CanEditBillingGuide = False Then
                btnAddToInvoiceCompOverview.IsEnabled = False
                btnAddToInvoiceOverview.IsEnabled = False
                btnRegenerate.IsEnabled = False
            End If
            Try
                ' The calendars default to today. Comparing a Date with Nothing compares it with
                ' the default Date value, so the bill's WriteDown replaces today only when it has
                ' been set.
                dtTodaysDate = Date.Today
                If m_oBill.WriteDown <> Nothing Then
                    dtTodaysDate = m_oBill.WriteDown
                End If
                ' All three calendars get the same selected and displayed date, so each one opens
                ' on the month of the cut-off date. Any failure here is logged and the dialog
                ' carries on.
                cdTime.SelectedDate = dtTodaysDate
                cdTime.DisplayDate = dtTodaysDate
                cdOutlay.SelectedDate = dtTodaysDate
                cdOutlay.DisplayDate = dtTodaysDate
                cdDocumentReproduction.SelectedDate = dtTodaysDate
                cdDocumentReproduction.DisplayDate = dtTodaysDate
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If

        ' The value is trimmed and lower-cased before comparison, so " 1", "True" and "TRUE" all
        ' switch the ledger on, while an empty value or any other text leaves it off.
        sPrintLedgerVisibility = SharedProc.GetConfigurationSetting("PrintLedgerVisibility").Trim.ToLower
        If sPrintLedgerVisibility = "1" Or sPrintLedgerVisibility = "true" Then
            PrintLedgerEnabled = True
            ' The image is moved 100 units left and clipped to a rectangle that starts at x=100 in
            ' its own coordinates. Its leftmost 100-unit strip is therefore cut away, and the rest
            ' is drawn from where the image's left edge would normally be, limited to 1000 by
            ' 1000.
            Me.imgInvoice2.Margin = New Thickness(-100, 0, 0, 0)
            ClipGeometry = New RectangleGeometry(New Rect(100, 0, 1000, 1000))
            Me.imgInvoice2.Clip = ClipGeometry
        Else
            ' When the ledger is off, the margin and clip are reset so the whole image is shown.
            Me.imgInvoice2.Margin = New Thickness(0)
            Me.imgInvoice2.Clip = Nothing
        End If

        ' The fee and outlay options are cleared first, so each Select Case below leaves exactly
        ' one option checked per group.
        Me.rbTimeSingleLineOfFees.IsChecked = False
        Me.rbTimeByFeeEarner.IsChecked = False
        Me.rbTimeNoGrouping.IsChecked = False
        Me.rbOutlaySingleLineOfOutlays.IsChecked = False
        Me.rbOutlayByFeeEarner.IsChecked = False
        Me.rbOutlayNoGrouping.IsChecked = False
        Me.cbNoFees.IsChecked = False
        Me.cbNoOutlay.IsChecked = False
        ' Globals hold the name of the radio button to check, for example "rbTimeByFeeEarner". An
        ' empty or unknown name falls back to the single-line option.
        Select Case Globals.BillingGuide_TimeGrouping
            Case "rbTimeSingleLineOfFees"
                Me.rbTimeSingleLineOfFees.IsChecked = True
            Case "rbTimeByFeeEarner"
                Me.rbTimeByFeeEarner.IsChecked = True
            Case "rbTimeNoGrouping"
                Me.rbTimeNoGrouping.IsChecked = True
            Case Else
                Me.rbTimeSingleLineOfFees.IsChecked = True
        End Select
        Select Case Globals.BillingGuide_OutlayGrouping
            Case "rbOutlaySingleLineOfOutlays"
                Me.rbOutlaySingleLineOfOutlays.IsChecked = True
            Case "rbOutlayByFeeEarner"
                Me.rbOutlayByFeeEarner.IsChecked = True
            Case "rbOutlayNoGrouping"
                Me.rbOutlayNoGrouping.IsChecked = True
            Case Else
                Me.rbOutlaySingleLineOfOutlays.IsChecked = True
        End Select
        ' Document grouping has only two choices, and the single-line option is the fallback.
        Select Case Globals.BillingGuide_DocumentsGrouping
            Case "rbDocumentReproductionSingleLine"
                Me.rbDocumentReproductionSingleLine.IsChecked = True
            Case "rbDocumentNoGrouping"
                Me.rbDocumentNoGrouping.IsChecked = True
            Case Else
                Me.rbDocumentReproductionSingleLine.IsChecked = True
        End Select

        ' The "no fees/outlay/documents" boxes are restored from Globals here, overriding the
        ' False set above for the first two.
        Me.cbNoFees.IsChecked = Globals.BillingGuide_NoTime
        Me.cbNoOutlay.IsChecked = Globals.BillingGuide_NoOutlay
        Me.cbNoDocument.IsChecked = Globals.BillingGuide_NoDocuments

        ' The handlers are attached only after the saved state has been applied, so restoring the
        ' settings does not run GroupChanged. Radio buttons need only Checked, because within a
        ' group a change shows up as the newly chosen button being checked. Checkboxes need both
        ' Checked and Unchecked, because clearing one also changes what is billed.
        AddHandler Me.rbTimeSingleLineOfFees.Checked, AddressOf Me.GroupChanged
        AddHandler Me.rbTimeByFeeEarner.Checked, AddressOf Me.GroupChanged
        AddHandler Me.rbTimeNoGrouping.Checked, AddressOf Me.GroupChanged
        AddHandler Me.rbOutlaySingleLineOfOutlays.Checked, AddressOf Me.GroupChanged
        AddHandler Me.rbOutlayByFeeEarner.Checked, AddressOf Me.GroupChanged
        AddHandler Me.rbOutlayNoGrouping.Checked, AddressOf Me.GroupChanged
        AddHandler Me.cbNoFees.Checked, AddressOf Me.GroupChanged
        AddHandler Me.cbNoFees.Unchecked, AddressOf Me.GroupChanged
        AddHandler Me.cbNoOutlay.Checked, AddressOf Me.GroupChanged
        AddHandler Me.cbNoOutlay.Unchecked, AddressOf Me.GroupChanged
        AddHandler Me.rbDocumentReproductionSingleLine.Checked, AddressOf Me.GroupChanged
        AddHandler Me.rbDocumentNoGrouping.Checked, AddressOf Me.GroupChanged
        AddHandler Me.cbNoDocument.Checked, AddressOf Me.GroupChanged
        AddHandler Me.cbNoDocument.Unchecked, AddressOf Me.GroupChanged
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Me.Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'Do nothing
    End Sub

    ''' <summary>
    ''' When oBill is Nothing, only InitializeComponent runs: no page is chosen, no guide is fetched
    ''' and DataContext stays unset.
    ''' </summary>
    Public Sub New(oBill As BillListItemSAM4)
        ' This call is required by the designer.
        InitializeComponent()

        If oBill IsNot Nothing Then
            m_oBill = oBill
            Try
                ' FindResource throws when the key is missing. The exception is swallowed, which
                ' leaves oPage as Nothing, and the guarded page switches elsewhere then do
                ' nothing.
                oPage = TryCast(Me.FindResource("oBGPage"), BillingGuidePageSAM4)
            Catch
            End Try
            If oPage IsNot Nothing Then
                oPage.Page = "intro"
            End If
            Me.rClient.Text = Globals.ClientLabel
            Me.rCase.Text = Globals.MatterLabel
            Me.tbDraftNo.Text = oBill.DraftNo.ToString

            ' The four grids are collected in lControls, and each one calls TrySaveLayout whenever
            ' its layout updates, so column changes made by the user are captured as they happen.
            lControls = New List(Of Object)
            lControls.Add(Me.gBillingGuideCompMatters)
            AddHandler gBillingGuideCompMatters.LayoutUpdated, Sub() TrySaveLayout()
            lControls.Add(Me.gBillingGuideCompOverview)
            AddHandler gBillingGuideCompOverview.LayoutUpdated, Sub() TrySaveLayout()
            lControls.Add(Me.gBillingGuideOverview)
            AddHandler gBillingGuideOverview.LayoutUpdated, Sub() TrySaveLayout()
            lControls.Add(Me.gBillingGuideDrillDown)
            AddHandler gBillingGuideDrillDown.LayoutUpdated, Sub() TrySaveLayout()

            Me.tbClientName.Text = m_oBill.Addressee
            Me.tbMatterDescription.Text = m_oBill.Description

            ' Initialise from settings.
            FetchLayouts()

            ' The dialog moves past the intro page only when FetchBillingGuide reports success.
            ' Otherwise it stays on "intro".
            If FetchBillingGuide(True, Nothing) Then
                If m_oBill.CompositeBill Then
                    oPage.Page = "compmatters"
                Else
                    oPage.Page = "groups"
                End If
            End If

            ' DataContext is set to the window itself, so XAML bindings such as
            ' PrintLedgerVisibility resolve against the properties of this class.
            Me.dcLoad.DoLoaded(Me)
            Me.DataContext = Me

        End If
    End Sub

    Private Sub btnRegenerate_Click(sender As Object, e As RoutedEventArgs) Handles btnRegenerate.Click
        GenerateBillingGuide()
    End Sub

    ''' <summary>
    ''' The dialog leaves the intro page only when at least one matter was loaded. The target page
    ''' depends on whether the bill is composite.
    ''' </summary>
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        If m_oBill.CompositeBill Then
            If BillingGuideMatters.Count > 0 And oPage IsNot Nothing Then
                oPage.Page = "compmatters"
            End If
        Else
            If BillingGuideMatters.Count > 0 And oPage IsNot Nothing Then
                oPage.Page = "groups"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drilling down needs exactly one selected row. A double-click while several rows are selected
    ''' is ignored.
    ''' </summary>
    Private Sub gBillingGuideOverviewView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gBillingGuideOverviewView.RowDoubleClick
        If gBillingGuideOverview.SelectedItems.Count = 1 Then
            Me.DrillDown(CType(gBillingGuideOverview.SelectedItems(0), BillingGuideGroupSAM4))
        End If
    End Sub

    Private Sub gBillingGuideCompOverviewView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gBillingGuideCompOverviewView.RowDoubleClick
        If gBillingGuideCompOverview.SelectedItems.Count = 1 Then
            Me.DrillDown(CType(gBillingGuideCompOverview.SelectedItems(0), BillingGuideGroupSAM4))
        End If
    End Sub

    ''' <summary>
    ''' Returning to the overview also unbinds the drill-down grid, so its rows are released and the
    ''' next DrillDown starts empty.
    ''' </summary>
    Private Sub btnOkDrilldown_Click(sender As Object, e As RoutedEventArgs) Handles btnOkDrilldown.Click
        If oPage IsNot Nothing Then
            If m_oBill.CompositeBill Then
                oPage.Page = "compmatters"
            Else
                oPage.Page = "groups"
            End If
        End If
        gBillingGuideDrillDown.ItemsSource = Nothing
    End Sub

    ''' <summary>
    ''' Going back to the intro page shows Next again, but only when there are matters to move on
    ''' to.
    ''' </summary>
    Private Sub btnBackFromOverview_Click(sender As Object, e As RoutedEventArgs) Handles btnBackFromOverview.Click
        If oPage IsNot Nothing Then
            oPage.Page = "intro"
        End If

        If Not BillingGuideMatters Is Nothing AndAlso BillingGuideMatters.Count > 0 Then
            btnNext.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub btnBackFromDrillThrough_Click(sender As Object, e As RoutedEventArgs) Handles btnBackFromDrillThrough.Click
        If oPage IsNot Nothing Then
            If m_oBill.CompositeBill Then
                oPage.Page = "compmatters"
            Else
                oPage.Page = "groups"
            End If
        End If
        gBillingGuideDrillDown.ItemsSource = Nothing
    End Sub

    ''' <summary>
    ''' OK closes without adding anything, so it reports Cancelled = True just like HandleCancel.
    ''' </summary>
    Private Sub btnOkOverview_Click(sender As Object, e As RoutedEventArgs) Handles btnOkOverview.Click
        Me.Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' AddToInvoice runs before Close, and Cancelled = False tells the caller that the invoice was
    ''' changed.
    ''' </summary>
    Private Sub btnAddToInvoiceOverview_Click(sender As Object, e As RoutedEventArgs) Handles btnAddToInvoiceOverview.Click
        Me.AddToInvoice()
        Me.Cancelled = False
        Me.Close()
    End Sub

    Private Sub btnOkCompOverview_Click(sender As Object, e As RoutedEventArgs) Handles btnOkCompOverview.Click
        Me.Cancelled = True
        Me.Close()
    End Sub

    Private Sub btnAddToInvoiceCompOverview_Click(sender As Object, e As RoutedEventArgs) Handles btnAddToInvoiceCompOverview.Click
        Me.AddToInvoice()
        Me.Cancelled = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Shared by both group grids. The menu toggles only with edit rights, on an overview page,
    ''' with the mouse over either grid and when CheckRightClick accepts a group row. Leaving
    ''' e.Handled False lets the event keep routing.
    ''' </summary>
    Private Sub gBillingGuideOverview_MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gBillingGuideOverview.MouseRightButtonUp, gBillingGuideCompOverview.MouseRightButtonUp
        If CanEditBillingGuide() Then
            If oPage IsNot Nothing Then
                If oPage.Page = "groups" Or oPage.Page = "compmatters" Then
                    If gBillingGuideOverview.IsMouseOver Or gBillingGuideCompOverview.IsMouseOver Then
                        If CheckRightClick(Of BillingGuideGroupSAM4)(e) Then
                            mnuItemGroup.IsOpen = Not mnuItemGroup.IsOpen
                            e.Handled = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A left-click closes the group menu and the print popup unless the pointer is over them. This
    ''' stops a click inside a menu from closing it before the item's own handler runs.
    ''' </summary>
    Private Sub gBillingGuideOverview_MouseLeftButtonUp(sender As Object, e As System.Windows.RoutedEventArgs) Handles gBillingGuideOverview.MouseLeftButtonUp, gBillingGuideCompOverview.MouseLeftButtonUp
        If mnuItemGroup.IsMouseOver = False Then
            mnuItemGroup.IsOpen = False
        End If
        If poPrintBillingGuide.IsMouseOver = False Then
            poPrintBillingGuide.IsOpen = False
        End If
        e.Handled = False
    End Sub

    ''' <summary>
    ''' This is the drill-down counterpart of the group menu. It applies only on the "details" page
    ''' and only to item rows.
    ''' </summary>
    Private Sub gBillingGuideDrillDown_MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gBillingGuideDrillDown.MouseRightButtonUp
        If CanEditBillingGuide() Then
            If oPage IsNot Nothing Then
                If oPage.Page = "details" Then
                    If gBillingGuideDrillDown.IsMouseOver Then
                        If CheckRightClick(Of BillingGuideItemSAM4)(e) Then
                            mnuActions.IsOpen = Not mnuActions.IsOpen
                            e.Handled = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub gBillingGuideDrillDown_MouseLeftButtonUp(sender As Object, e As System.Windows.RoutedEventArgs) Handles gBillingGuideDrillDown.MouseLeftButtonUp
        If mnuActions.IsMouseOver = False Then
            mnuActions.IsOpen = False
        End If
        e.Handled = False
    End Sub

    ''' <summary>
    ''' Opens the matter menu on the composite matters grid, under the same edit-right, page and row
    ''' checks. Unlike the other right-click handlers, it does not set e.Handled.
    ''' </summary>
    Private Sub gBillingGuideCompMatters_MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gBillingGuideCompMatters.MouseRightButtonUp
        If CanEditBillingGuide() Then
            If oPage IsNot Nothing Then
                If oPage.Page = "compmatters" Then
                    If gBillingGuideCompMatters.IsMouseOver Then
                        If CheckRightClick(Of BillingGuideCompositeMatterSAM4)(e) Then
                            mnuCompMatterActions.IsOpen = Not mnuCompMatterActions.IsOpen
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub gBillingGuideCompMatters_MouseLeftButtonUp(sender As Object, e As System.Windows.RoutedEventArgs) Handles gBillingGuideCompMatters.MouseLeftButtonUp
        If mnuCompMatterActions.IsMouseOver = False Then
            mnuCompMatterActions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Each group menu item passes a fixed action name to UpdateGroup with an empty second
    ''' argument. These strings must match what UpdateGroup expects; some of them, such as
    ''' "GroupOutlayByType" and "GroupAllItems", differ from their handler names.
    ''' </summary>
    Private Sub gItemGroupUngroupItem_Click() Handles gItemGroupUngroupItem.MouseLeftButtonUp
        UpdateGroup("UngroupItem", "")
    End Sub

    Private Sub gItemGroupUngroupAllItems_MouseLeftButtonUp() Handles gItemGroupUngroupAllItems.MouseLeftButtonUp
        UpdateGroup("UngroupAllItems", "")
    End Sub

    Private Sub gItemGroupGroupFeesByFeeEarner_MouseLeftButtonUp() Handles gItemGroupGroupFeesByFeeEarner.MouseLeftButtonUp
        UpdateGroup("GroupFeesByFeeEarner", "")
    End Sub

    Private Sub gItemGroupGroupAllFees_MouseLeftButtonUp() Handles gItemGroupGroupAllFees.MouseLeftButtonUp
        UpdateGroup("GroupAllFees", "")
    End Sub

    Private Sub gItemGroupGroupOutlayByOutlayType_MouseLeftButtonUp() Handles gItemGroupGroupOutlayByOutlayType.MouseLeftButtonUp
        UpdateGroup("GroupOutlayByType", "")
    End Sub

    Private Sub gItemGroupGroupAllOutlay_MouseLeftButtonUp() Handles gItemGroupGroupAllOutlay.MouseLeftButtonUp
        UpdateGroup("GroupAllOutlay", "")
    End Sub

    Private Sub gItemGroupGroupAllDocuments_MouseLeftButtonUp() Handles gItemGroupGroupAllDocuments.MouseLeftButtonUp
        UpdateGroup("GroupAllDocuments", "")
    End Sub

    Private Sub gItemGroupGroupAllFeesAndOutlays_MouseLeftButtonUp() Handles gItemGroupGroupAllFeesAndOutlays.MouseLeftButtonUp
        UpdateGroup("GroupAllItems", "")
    End Sub

    ''' <summary>
    ''' Drill-through reads its selection from the non-composite group grid only. It acts only while
    ''' the menu is open, and closes the menu before drilling down.
    ''' </summary>
    Private Sub gItemGroupDrillThrough_MouseLeftButtonUp() Handles gItemGroupDrillThrough.MouseLeftButtonUp
        If gBillingGuideOverview.SelectedItems.Count = 1 Then
            If mnuItemGroup.IsOpen = True Then
                mnuItemGroup.IsOpen = False
                Me.DrillDown(CType(gBillingGuideOverview.SelectedItems(0), BillingGuideGroupSAM4))
            End If
        End If
    End Sub

    Private Sub gItemGroupGroupAllFeesFor_MouseLeftButtonUp() Handles gItemGroupGroupAllFeesFor.MouseLeftButtonUp
        PromptForFeeEarner()
    End Sub

    Private Sub gItemGroupGroupAllOutlayOfType_MouseLeftButtonUp() Handles gItemGroupGroupAllOutlayOfType.MouseLeftButtonUp
        PromptForOutlay()
    End Sub

    Private Sub gItemGroupBillInFull_MouseLeftButtonUp() Handles gItemGroupBillInFull.MouseLeftButtonUp
        UpdateGroup("BillInFull", "")
    End Sub

    Private Sub gItemGroupDoNotBill_MouseLeftButtonUp() Handles gItemGroupDoNotBill.MouseLeftButtonUp
        UpdateGroup("DoNotBill", "")
    End Sub

    Private Sub gItemGroupExcludeFromAllBills_MouseLeftButtonUp() Handles gItemGroupExcludeFromAllBills.MouseLeftButtonUp
        UpdateGroup("ExcludeFromAllBills", "")
    End Sub

    ''' <summary>
    ''' The codes "Y", "N" and "X" mean include in this bill, exclude from this bill and exclude
    ''' from all bills, and they apply to the selected drill-down rows. The open-menu check ignores
    ''' stray clicks once the menu has closed.
    ''' </summary>
    Private Sub gActionsIncludeInBill_MouseLeftButtonUp() Handles gActionsIncludeInBill.MouseLeftButtonUp
        If mnuActions.IsOpen = True Then
            UpdateItems("selected", "Y")
            mnuActions.IsOpen = False
        End If
    End Sub

    Private Sub gActionsExcludeFromBill_MouseLeftButtonUp() Handles gActionsExcludeFromBill.MouseLeftButtonUp
        If mnuActions.IsOpen = True Then
            UpdateItems("selected", "N")
            mnuActions.IsOpen = False
        End If
    End Sub

    Private Sub gActionsExclude_MouseLeftButtonUp() Handles gActionsExcludeFromAllBills.MouseLeftButtonUp
        If mnuActions.IsOpen = True Then
            UpdateItems("selected", "X")
            mnuActions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Toggles the print popup. When the popup is already open, a second click closes it, unless
    ''' the pointer is directly over the popup.
    ''' </summary>
    Private Sub btnPrintOverview_Click() Handles btnPrintOverview.Click
        If poPrintBillingGuide.IsOpen = False Then
            poPrintBillingGuide.IsOpen = True
        Else
            If poPrintBillingGuide.IsMouseDirectlyOver = False Then
                poPrintBillingGuide.IsOpen = False
            End If
        End If
    End Sub

    Private Sub btnPrintCompOverview_Click() Handles btnPrintCompOverview.Click
        If poPrintCompBillingGuide.IsOpen = False Then
            poPrintCompBillingGuide.IsOpen = True
        Else
            If poPrintCompBillingGuide.IsMouseDirectlyOver = False Then
                poPrintCompBillingGuide.IsOpen = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Report parameters are passed as alternating name;value pairs. For draft 42 this gives
    ''' "BillingNo;42;ToDate;" followed by WriteDown converted to text. The busy indicator is set
    ''' before the report is run with this window as owner.
    ''' </summary>
    Private Sub gBillingGuide_MouseLeftButtonUp() Handles gBillingGuide.MouseLeftButtonUp
        poPrintBillingGuide.IsOpen = False
        BusyOrNot.SetBusy()
        Dim mWindow As Window = Window.GetWindow(Me)
        RunReport(mWindow, "Actual Billing Guide Report", "BillingNo;" & m_oBill.DraftNo.ToString & ";" & "ToDate;" & m_oBill.WriteDown, True, True)
    End Sub

    Private Sub gBillingGuideByFE_MouseLeftButtonUp() Handles gBillingGuideByFE.MouseLeftButtonUp
        poPrintBillingGuide.IsOpen = False
        BusyOrNot.SetBusy()
        Dim mWindow As Window = Window.GetWindow(Me)
        RunReport(mWindow, "Actual Billing Guide By Fee Earner", "BillingNo;" & m_oBill.DraftNo.ToString & ";" & "ToDate;" & m_oBill.WriteDown, True, True)
    End Sub

    ''' <summary>
    ''' This report expects differently named parameters ("BillingGuideNo" and "Todate"), so its
    ''' string is built separately.
    ''' </summary>
    Private Sub gCompFeesBillingGuide_MouseLeftButtonUp() Handles gCompFeesBillingGuide.MouseLeftButtonUp
        poPrintCompBillingGuide.IsOpen = False
        BusyOrNot.SetBusy()
        Dim mWindow As Window = Window.GetWindow(Me)
        RunReport(mWindow, "Fees Billing Guide Report", "BillingGuideNo;" & m_oBill.DraftNo.ToString & ";" & "Todate;" & m_oBill.WriteDown, True, True)
    End Sub

    Private Sub gCompOutlayBillingGuide_MouseLeftButtonUp() Handles gCompOutlayBillingGuide.MouseLeftButtonUp
        poPrintCompBillingGuide.IsOpen = False
        BusyOrNot.SetBusy()
        Dim mWindow As Window = Window.GetWindow(Me)
        ' The outlay report takes its date under the name "mToDate".
        RunReport(mWindow, "Outlay Billing Guide", "BillingNo;" & m_oBill.DraftNo.ToString & ";" & "mToDate;" & m_oBill.WriteDown, True, True)
    End Sub

    ''' <summary>
    ''' Selecting a single matter binds that matter's Children to the group grid that matches the
    ''' bill type. With zero or several matters selected, the group grid keeps its previous rows.
    ''' </summary>
    Private Sub gBillingGuideCompMatters_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles gBillingGuideCompMatters.SelectionChanged
        Dim lMatters As New List(Of BillingGuideGroupSAM4)

        If gBillingGuideCompMatters.ItemsSource Is Nothing Then Return

        If gBillingGuideCompMatters.SelectedItems IsNot Nothing Then
            If gBillingGuideCompMatters.SelectedItems.Count = 1 Then
                If SelectedMatter IsNot Nothing Then
                    If m_oBill.CompositeBill Then
                        gBillingGuideCompOverview.ItemsSource = SelectedMatter.Children
                    Else
                        gBillingGuideOverview.ItemsSource = SelectedMatter.Children
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking opens EditItem only when exactly one row is selected and that row is a
    ''' billing guide item.
    ''' </summary>
    Private Sub gBillingGuideDrillDown_MouseDoubleClick(sender As Object, e As RoutedEventArgs) Handles gBillingGuideDrillDown.MouseDoubleClick
        If gBillingGuideDrillDown IsNot Nothing Then
            If gBillingGuideDrillDown.SelectedItems IsNot Nothing Then
                If gBillingGuideDrillDown.SelectedItems.Count = 1 Then
                    Dim item As BillingGuideItemSAM4 = TryCast(gBillingGuideDrillDown.SelectedItems(0), BillingGuideItemSAM4)
                    If item IsNot Nothing Then EditItem(item)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matter actions reuse the group action names "BillInFull" and "DoNotBill", passed to
    ''' UpdateMatter.
    ''' </summary>
    Private Sub gCompMatterActionsIncludeInBill_MouseLeftButtonUp() Handles gCompMatterActionsIncludeInBill.MouseLeftButtonUp
        UpdateMatter("BillInFull")
    End Sub

    Private Sub gCompMatterActionsExcludeFromBill_MouseLeftButtonUp() Handles gCompMatterActionsExcludeFromBill.MouseLeftButtonUp
        UpdateMatter("DoNotBill")
    End Sub

    ''' <summary>
    ''' The drill-down buttons apply the same Y/N/X codes as the context menu, but without any
    ''' open-menu check.
    ''' </summary>
    Private Sub btnIncludeInBillDrilldown_Click() Handles btnIncludeInBillDrilldown.Click
        UpdateItems("selected", "Y")
    End Sub

    Private Sub btnExcludeFromBillDrilldown_Click() Handles btnExcludeFromBillDrilldown.Click
        UpdateItems("selected", "N")
    End Sub

    Private Sub btnExcludeFromAllBillsDrilldown_Click() Handles btnExcludeFromAllBillsDrilldown.Click
        UpdateItems("selected", "X")
    End Sub

    ''' <summary>
    ''' Totals OriginalValue across the selected rows into teSelected. For example, 120.50 and 79.50
    ''' show as 200.00, because Decimal addition keeps two decimal places. When nothing is selected,
    ''' the last total stays displayed.
    ''' </summary>
    Private Sub gBillingGuideDrillDown_SelectionChanged() Handles gBillingGuideDrillDown.SelectionChanged
        Dim decSelectedTotalAmount As Decimal

        If gBillingGuideDrillDown IsNot Nothing Then
            If gBillingGuideDrillDown.SelectedItems IsNot Nothing Then
                If gBillingGuideDrillDown.SelectedItems.Count > 0 Then
                    decSelectedTotalAmount = 0
                    For Each item As BillingGuideItemSAM4 In gBillingGuideDrillDown.SelectedItems
                        decSelectedTotalAmount = decSelectedTotalAmount + item.OriginalValue
                    Next
                    teSelected.Text = decSelectedTotalAmount.ToString
                End If
            End If
        End If

    End Sub
End Class
