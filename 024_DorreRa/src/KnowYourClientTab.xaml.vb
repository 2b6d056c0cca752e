Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Starts False, like every Boolean field here, until code sets it.
    ''' </summary>
    Private oMoneyLanderingTab As Boolean
    ''' <summary>
    ''' Shared, so one value serves every instance of this tab in the process. A value written by
    ''' one open tab is seen by all the others and outlives any single tab. The same holds for the
    ''' three search-view strings below.
    ''' </summary>
    Private Shared msgcCategories_SearchView As String
    Private Shared msgcActivityGrid_SearchView As String
    Private Shared msgcDiaryRecord_SearchView As String
    Private Shared msdxgClientContact_SearchView As String

    Private dtOtherCaseDetails As DataTable

    Private moDocumentProcessor As DocumentProcessor

    ''' <summary>
    ''' Starts at 0 until assigned.
    ''' </summary>
    Private _ActionID As Integer

#Region "Preview"

    ''' <summary>
    ''' A compile-time constant, identical for every instance. Changing it changes every place that
    ''' uses it at once.
    ''' </summary>
    Private Const mnPreviewColumn As Integer = 1
#End Region

    ''' <summary>
    ''' Starts False. By the usual IDisposable pattern, it is the flag that lets cleanup run only
    ''' once when Dispose is called repeatedly.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Friend makes each of these controls reachable from any code in the same assembly, not only
    ''' from this class. WithEvents lets handlers bind to them with Handles. Reassigning one of
    ''' these fields detaches those handlers from the control it held before.
    ''' </summary>
    Friend WithEvents KYCTab As Global.DevExpress.Xpf.Core.DXTabControl
    Friend WithEvents tbGeneral As Global.DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents tbOpenMatters As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbLastActivityDate As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbLOpenMatterThisYear As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbLastMatterCreated As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbLLastMatterDescription As Global.System.Windows.Controls.TextBlock
    Friend WithEvents dxdoDockLayoutcategory As Global.DevExpress.Xpf.Docking.DockLayoutManager
    Friend WithEvents gcTVCategories As Global.DevExpress.Xpf.Grid.TableView
    Friend WithEvents cmMenuCategory As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents btnCategoryInsert As Global.System.Windows.Controls.Button
    Friend WithEvents btnCategoryChange As Global.System.Windows.Controls.Button
    Friend WithEvents btnCategoryDelete As Global.System.Windows.Controls.Button
    ''' <summary>
    ''' Tab item for the money-laundering checks. The combo boxes, approval check box, approval date
    ''' and grid declared after it belong to the same page.
    ''' </summary>
    Friend WithEvents tbMoneyLandering As Global.DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents tbLastInstructionRecieved As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtSCDD As Global.DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents dxdoDockLayout As Global.DevExpress.Xpf.Docking.DockLayoutManager
    Friend WithEvents tbFinancialMoneyChargeLastMonth As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyValueOS As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyDraftInvoices As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesCurrentValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesYTDValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesLastQuarterValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyDebtBalValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyOutlayBalValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyClientCurBalValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyClientDepBalValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyWIPValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyChargeLastMonthValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyValueOSValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyDraftInvoicesValue As Global.System.Windows.Controls.TextBlock
    Friend WithEvents gFinancialMatters As Global.System.Windows.Controls.Grid
    Friend WithEvents gcFinancialGrid As Global.DevExpress.Xpf.Grid.GridControl
    Friend WithEvents tbFinancialClientGroup As Global.DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gFinancialClientGroup As Global.System.Windows.Controls.Grid
    Friend WithEvents gFinancialValuesClientGroup As Global.System.Windows.Controls.Grid
    Friend WithEvents gFinancialUnitValuesClientGroup As Global.System.Windows.Controls.Grid
    Friend WithEvents tbFinancialUnitOpenMattersClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOpenMattersThisYearClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitDormantMattersClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitInvoiceDatePassedClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitNoEstimateFeeClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitApproachingEstimateFeeClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitNoEstimateGivenClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitApproachingLockedUpClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOutstandingInvoicesClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitAverageDebtorDaysClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOpenMattersValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOpenMattersThisYearValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitDormantMattersValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitInvoiceDatePassedValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitNoEstimateFeeValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitApproachingEstimateFeeValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitNoEstimateGivenValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitApproachingLockedUpValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOutstandingInvoicesValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitAverageDebtorDaysValueClientGroup As Global.System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Client-group money block. It has ten pairs and no draft-invoices pair, so code that walks
    ''' the client block and the group block side by side cannot assume the same set of fields.
    ''' </summary>
    Friend WithEvents gFinancialMoneyValuesClientGroup As Global.System.Windows.Controls.Grid
    Friend WithEvents tbFinancialMoneyFeesCurrentClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesYTDClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesLastQuarterClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyDebtBalClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyOutlayBalClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyClientCurBalClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyClientDepBalClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyWIPClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyChargeLastMonthClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyValueOSClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesCurrentValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesYTDValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesLastQuarterValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyDebtBalValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyOutlayBalValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyClientCurBalValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyClientDepBalValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyWIPValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyChargeLastMonthValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyValueOSValueClientGroup As Global.System.Windows.Controls.TextBlock
    Friend WithEvents gFinancialMattersClientGroup As Global.System.Windows.Controls.Grid
    Friend WithEvents gcFinancialGridClientGroup As Global.DevExpress.Xpf.Grid.GridControl
    Friend WithEvents gMainContainer As Global.System.Windows.Controls.Grid
    ''' <summary>
    ''' The client record page's activity grid, splitter and preview controls. The activity tab
    ''' repeats this set with an extra "a" in each name, so a change to one preview usually needs
    ''' the matching change to the other.
    ''' </summary>
    Friend WithEvents gCenterPanelWPF As Global.System.Windows.Controls.Grid
    Friend WithEvents cmActivityMenu As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents gsPreviewSplitter As Global.System.Windows.Controls.GridSplitter
    Friend WithEvents gPreviewWPF As Global.System.Windows.Controls.Grid
    Friend WithEvents bdrPreview As Global.System.Windows.Controls.Border
    Friend WithEvents gPreview As Global.System.Windows.Controls.Grid
    Friend WithEvents gPreviewPin As Global.System.Windows.Controls.Grid
    Friend WithEvents iPreviewPinSet As Global.System.Windows.Controls.Image
    Friend WithEvents iPreviewUnPin As Global.System.Windows.Controls.Image
    Friend WithEvents gPreviewToggle As Global.System.Windows.Controls.Grid
    Friend WithEvents tbPreviewToggle As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbOtherDetails As Global.DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gPage As Global.System.Windows.Controls.Grid
    Friend WithEvents btnOk As Global.System.Windows.Controls.Button
    Friend WithEvents btnCancel As Global.System.Windows.Controls.Button
    Friend WithEvents cmOtherMenu As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents gaMainContainer As Global.System.Windows.Controls.Grid
    ''' <summary>
    ''' Activity tab counterpart of gCenterPanelWPF. It is kept apart from the client record
    ''' preview, and its own selected row is tracked in gcDiaryRecordSelectedIndex.
    ''' </summary>
    Friend WithEvents gaCenterPanelWPF As Global.System.Windows.Controls.Grid
    Friend WithEvents gcDiaryRecordView As Global.DevExpress.Xpf.Grid.TableView
    Friend WithEvents cmDiaryActivityMenu As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents bDiaryActivityGoTo As Global.System.Windows.Controls.MenuItem
    Friend WithEvents gsaPreviewSplitter As Global.System.Windows.Controls.GridSplitter
    Friend WithEvents gaPreviewWPF As Global.System.Windows.Controls.Grid
    Friend WithEvents badrPreview As Global.System.Windows.Controls.Border
    Friend WithEvents gaPreview As Global.System.Windows.Controls.Grid
    Friend WithEvents gaPreviewPin As Global.System.Windows.Controls.Grid
    Friend WithEvents iaPreviewPinSet As Global.System.Windows.Controls.Image
    Friend WithEvents iaPreviewUnPin As Global.System.Windows.Controls.Image
    Friend WithEvents gaPreviewToggle As Global.System.Windows.Controls.Grid
    Friend WithEvents tbaPreviewToggle As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tbClientContacts As Global.DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gTVOtherDetails As Global.DevExpress.Xpf.Grid.TableView
    Friend WithEvents cmclientcontacts As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents bInsertClientContact As Global.System.Windows.Controls.MenuItem
    Friend WithEvents bChangeClientContact As Global.System.Windows.Controls.MenuItem
    Friend WithEvents bDeleteClientContact As Global.System.Windows.Controls.MenuItem
    Friend WithEvents bMailClientContact As Global.System.Windows.Controls.MenuItem
    Friend WithEvents btnInsertClientContact As Global.System.Windows.Controls.Button
    Friend WithEvents btnChangeClientContact As Global.System.Windows.Controls.Button
    Friend WithEvents btnDeleteClientContact As Global.System.Windows.Controls.Button
    Friend WithEvents btnIDCode As Global.System.Windows.Controls.Button
    Friend WithEvents btnIDCodeCancel As Global.System.Windows.Controls.Button

End Class
