Option Strict Off

Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports EvlavelCOM
Imports KHDocumentObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar

    ''' <summary>
    ''' Like every String field here, this starts as Nothing until it is assigned.
    ''' </summary>
    Private msName As String

    Private mbHaveBeenOverPopupUndertakings As Boolean
    Private mbHaveBeenOverPopupPrintTimeLedger As Boolean
    Private mbHaveBeenOverPopupSearchSelect As Boolean

    Private mbHaveBeenOverPopupNewItem As Boolean
    Private mbHaveBeenOverPopupNewAML As Boolean

    ''' <summary>
    ''' This field is not WithEvents, so no Handles clause can be bound to it.
    ''' </summary>
    Private moDocumentProcessor As DocumentProcessor

    Private moWhichPopup As WhichPopup

    Private msWhatLabel As String

    ''' <summary>
    ''' The fields from here down are the named parts of the ribbon layout. They are declared
    ''' WithEvents so methods can attach to them with Handles clauses. Renaming a field breaks,
    ''' at compile time, every Handles clause that names it. Each field is Nothing until it is
    ''' assigned. Assigning a different control moves its Handles-bound handlers to that
    ''' control.
    ''' </summary>
    Friend WithEvents dpRBHome As DockPanel
    Friend WithEvents bdrBack As Border
    Friend WithEvents dpBack As DockPanel
    Friend WithEvents bdrActions As Border
    Friend WithEvents dpActions As DockPanel
    Friend WithEvents img_NewActionExpandable As Image
    ''' <summary>
    ''' This field is an ImageButton, while the entries below it in the new-item group are
    ''' RibbonImageButton. Handlers written for one type need the matching event signature of
    ''' that type.
    ''' </summary>
    Friend WithEvents dpActions_NewItem As ImageButton
    Friend WithEvents poNewItem As Popup
    Friend WithEvents gNewItem As Grid
    Friend WithEvents dpActions_NewAction As RibbonImageButton
    Friend WithEvents dpActions_NewNote As RibbonImageButton
    Friend WithEvents dpActions_NewEmail As RibbonImageButton
    Friend WithEvents dpActions_Appointment As RibbonImageButton
    Friend WithEvents dpActions_PhoneMessage As RibbonImageButton
    Friend WithEvents dpActions_Dictation As RibbonImageButton
    Friend WithEvents dpActions_AccountsSeparator As Border
    Friend WithEvents dpActions_DraftInvoice As RibbonImageButton
    Friend WithEvents dpActions_RequestCheque As RibbonImageButton
    Friend WithEvents dpConflictSearch_Search As RibbonImageButton
    Friend WithEvents dpActions_NewOther As Grid
    Friend WithEvents bdrAssociates As Border
    Friend WithEvents dpAssociates As DockPanel
    Friend WithEvents dpAssociates_Add As ImageButton
    Friend WithEvents dpAssociates_AddProfessional As ImageButton
    Friend WithEvents dpAssociates_AddAssociates As ImageButton
    Friend WithEvents bdrPrint As Border
    Friend WithEvents dpPrint As DockPanel
    Friend WithEvents img_PrintExpandable As Image
    Friend WithEvents dp_Print As ImageButton
    Friend WithEvents poPrintUndertakings As Popup
    Friend WithEvents gPrintUndertakings_By As Grid
    Friend WithEvents dpPrintUndertakings_ByMatter As Grid
    Friend WithEvents dpPrintUndertakings_ByMatter_Img As Image
    Friend WithEvents dpPrintUndertakings_ByMatter_Text As TextBlock
    Friend WithEvents gPrintUndertakings_ByClient As Grid
    Friend WithEvents dpPrintUndertakings_ByClient_Img As Image
    Friend WithEvents dpPrintUndertakings_ByClient_Text As TextBlock
    Friend WithEvents poPrintTimeLedgers As Popup
    Friend WithEvents gPrintTimeLedgers As Grid
    Friend WithEvents dpPrintTimeLedgers_Full As Grid
    Friend WithEvents dpPrintTimeLedgers_FullNoMoney As Grid
    Friend WithEvents dpPrintTimeLedgers_WIP As Grid
    Friend WithEvents dpPrintTimeLedgers_WIPNoMoney As Grid
    Friend WithEvents gPrintTimeLedgers_WIPActivity As Grid
    Friend WithEvents poPrintCase As Popup
    Friend WithEvents gPrintCase As Grid
    Friend WithEvents dpPrintCase_ActivityReport As Grid
    Friend WithEvents dpPrintCase_SummaryReport As Grid
    Friend WithEvents dpPrintCase_MatterLabel As Grid
    ''' <summary>
    ''' This field and the one two lines down are declared as Grid, not Popup. Code using them
    ''' has only Grid members available.
    ''' </summary>
    Friend WithEvents poPrintCaseMatter As Grid
    Friend WithEvents dpPrintCase_ClientLabel As Grid
    Friend WithEvents poPrintCaseClient As Grid
    Friend WithEvents poPrintFirmUndertakings As Popup
    Friend WithEvents gPrintFirmUndertakings_By As Grid
    Friend WithEvents dpPrintFirmUndertakings_ListReport As Grid
    Friend WithEvents gPrintFirmUndertakings_AuthorisedBy As Grid
    Friend WithEvents gPrintFirmUndertakings_ByClient As Grid
    Friend WithEvents gPrintFirmUndertakings_ByDept As Grid
    Friend WithEvents gPrintFirmUndertakings_ByDeptByWorkType As Grid
    Friend WithEvents gPrintFirmUndertakings_ByFE As Grid
    Friend WithEvents gPrintFirmUndertakings_ByMatter As Grid
    Friend WithEvents gPrintFirmUndertakings_ByStatus As Grid
    Friend WithEvents gPrintFirmUndertakings_ByUDate As Grid
    Friend WithEvents gPrintFirmUndertakings_ByUTo As Grid
    Friend WithEvents gPrintFirmUndertakings_ByWorkType As Grid
    Friend WithEvents dp_PrintLabel As ImageButton
    Friend WithEvents dp_ExportPDF As ImageButton
    Friend WithEvents bdrDocuments As Border
    Friend WithEvents dpDocuments As DockPanel
    Friend WithEvents dpDocuments_Capture As ImageButton
    Friend WithEvents dpDocuments_Generate As ImageButton
    Friend WithEvents dpDocuments_CompleteAction As ImageButton
    Friend WithEvents dpDocuments_DocumentAssistTester As ImageButton
    Friend WithEvents dp_FolderSync As ImageButton
    Friend WithEvents bdrSetup As Border
    Friend WithEvents dpSetup As DockPanel
    Friend WithEvents gCase_CaseWorkFlowSetup As ImageButton
    Friend WithEvents gCase_DocumentAssists As ImageButton
    Friend WithEvents bdrTimeRecording As Border
    Friend WithEvents dpTimeRecording As DockPanel
    Friend WithEvents dpTimeRecording_StartTimer As ImageButton
    Friend WithEvents dpTimeRecording_PostTime As ImageButton
    Friend WithEvents dpTimeRecording_StartBlankTimer As ImageButton
    Friend WithEvents dpTimeRecording_OtherOptions As Grid
    Friend WithEvents dpTimeRecording_DraftInvoice As RibbonImageButton
    Friend WithEvents dpTimeRecording_RequestCheque As RibbonImageButton
    Friend WithEvents dpTimeRecording_PaymentReceipt As RibbonImageButton
    Friend WithEvents bdrACLedger As Border
    Friend WithEvents dpACLedger As DockPanel
    Friend WithEvents dpACLedger_AddComment As ImageButton
    Friend WithEvents dpACLedger_SetClientReserve As ImageButton
    Friend WithEvents dpACLedger_ClientBalances As ImageButton
    Friend WithEvents dpACLedger_DebtorsLedger As ImageButton
    Friend WithEvents dpACLedger_BillingGuide As ImageButton
    Friend WithEvents bdrTimeLedger As Border
    Friend WithEvents dpTimeLedger As DockPanel
    Friend WithEvents lblBilling As Label
    Friend WithEvents dpTimeLedger_Ledgers As Grid
    Friend WithEvents dpTimeLedger_BillingGuide As ImageButton
    Friend WithEvents dpTimeLedger_WriteOff As ImageButton
    Friend WithEvents bdrUndertakings As Border
    Friend WithEvents dpUndertakings As DockPanel
    Friend WithEvents dpUndertakings_Add As ImageButton
    Friend WithEvents dpUndertakings_Edit As ImageButton
    Friend WithEvents dpUndertakings_Delete As ImageButton
    Friend WithEvents dpUndertakings_Discharge As ImageButton
    Friend WithEvents bdrDocumentManagerDocument As Border
    Friend WithEvents dpDocumentManagerDocument As DockPanel
    Friend WithEvents dpDocumentManager_Properties As ImageButton
    Friend WithEvents dpDocumentManager_Classify As ImageButton
    Friend WithEvents dpDocumentManager_Email As ImageButton
    Friend WithEvents dpDocuments_Capture2 As ImageButton
    Friend WithEvents dp_FolderSync2 As ImageButton
    Friend WithEvents bdrDocumentManagerBrief As Border
    Friend WithEvents dpDocumentManagerBrief As DockPanel
    Friend WithEvents dpDocumentManager_EditBriefs As ImageButton
    Friend WithEvents poSearchSelect As Popup
    ''' <summary>
    ''' The index list and its two columns are WithEvents fields like the rest. Any column
    ''' handler binds to the GridViewColumn object held here.
    ''' </summary>
    Friend WithEvents lvIndices As ListView
    Friend WithEvents gcMIIndexName As GridViewColumn
    Friend WithEvents gcMIIndexType As GridViewColumn
    Friend WithEvents dpDTSearchMaintainIndices As ImageButton
    Friend WithEvents dpDTSearchRebuild As ImageButton
    ''' <summary>
    ''' The reindexing status grid and its two text blocks are separate fields. Updating the
    ''' counts means writing to the text blocks directly.
    ''' </summary>
    Friend WithEvents dpReindexingStatus As Grid
    Friend WithEvents tbIndexedDocs As TextBlock
    Friend WithEvents tbPendingDocs As TextBlock
    Friend WithEvents bdrMaintainItems As Border
    Friend WithEvents dpMaintainItems As DockPanel
    Friend WithEvents dpStrongroomFileAddNew As ImageButton
    Friend WithEvents dpStrongroomFileChange As ImageButton
    Friend WithEvents dpStrongroomFileView As ImageButton
    Friend WithEvents dpStrongroomFileDelete As ImageButton
    Friend WithEvents bdrItemEnquiry As Border
    Friend WithEvents dpItemEnquiry As DockPanel
    Friend WithEvents dpStrongroomWithdraw As ImageButton
    Friend WithEvents dpStrongroomReplace As ImageButton
    Friend WithEvents dpStrongroomFileRequest As ImageButton
    Friend WithEvents bdrItemHistory As Border
    Friend WithEvents dpItemHistory As DockPanel
    Friend WithEvents dpStrongroomHistory As ImageButton
    Friend WithEvents dpStrongroomDiary As ImageButton
    Friend WithEvents bdrCheques As Border
    Friend WithEvents dpCheques As DockPanel
    Friend WithEvents dpAddCheque As ImageButton
    Friend WithEvents dpEditCheque As ImageButton
    Friend WithEvents dpDeleteCheque As ImageButton
    Friend WithEvents dpShowAccountLedgerFromCheques As ImageButton
    Friend WithEvents bdrBills As Border
    Friend WithEvents dpBills As DockPanel
    Friend WithEvents dpAddBill As ImageButton
    Friend WithEvents dpEditBill As ImageButton
    Friend WithEvents dpDeleteBill As ImageButton
    Friend WithEvents dpShowAccountLedgerFromBills As ImageButton
    Friend WithEvents bdrContact As Border
    Friend WithEvents dpContact As DockPanel
    Friend WithEvents dpImportAssociate As ImageButton
    Friend WithEvents dpExportAssociate As ImageButton
    Friend WithEvents bdrAssociate As Border
    Friend WithEvents dpAssociate As DockPanel
    Friend WithEvents dpAddAssociate As ImageButton
    Friend WithEvents dpEditAssociate As ImageButton
    Friend WithEvents dpDeleteAssociate As ImageButton
    Friend WithEvents bdrFNL As Border
    Friend WithEvents dpFNL As DockPanel
    Friend WithEvents dpCreateFNL As ImageButton
    Friend WithEvents lblFees As Label
    Friend WithEvents lblOutlay As Label
    Friend WithEvents lblVat As Label
    Friend WithEvents lblTotal As Label
    Friend WithEvents dpDelsociate As ImageButton
    Friend WithEvents bdrClientCategory As Border
    Friend WithEvents dpClientCategory As DockPanel
    Friend WithEvents dpAddClientCategory As ImageButton
    Friend WithEvents dpEditClientCategory As ImageButton
    Friend WithEvents dpDeleteClientCategory As ImageButton
    Friend WithEvents bdrMoneyLaundering As Border
    Friend WithEvents dpMoneyLaundering As DockPanel
    Friend WithEvents img_NewAMLExpandable As Image
    Friend WithEvents dpAML_NewItem As ImageButton
    Friend WithEvents poNewAML As Popup
    Friend WithEvents gNewAML As Grid
    Friend WithEvents dpPhotoID As RibbonImageButton
    Friend WithEvents dpNonPhotoID As RibbonImageButton
    Friend WithEvents dpEditAML As ImageButton
    Friend WithEvents dpDeleteAML As ImageButton
    Friend WithEvents bdrClientContacts As Border
    Friend WithEvents dpClientContacts As DockPanel
    Friend WithEvents dpAddClientContact As ImageButton
    Friend WithEvents dpEditClientContact As ImageButton
    Friend WithEvents dpDeleteClientContact As ImageButton
    Friend WithEvents bdrDictation As Border
    Friend WithEvents dpDictationpnl As DockPanel
    Friend WithEvents dpDictation As ImageButton
    Friend WithEvents bdrTaskCalendarView As Border
    Friend WithEvents dpTaskCalendarView As DockPanel
    Friend WithEvents dpCalanderView As ImageButton
    Friend WithEvents dpCalanderViewTasks As ImageButton
    Friend WithEvents dpDayView As ImageButton
    Friend WithEvents dpWeekView As ImageButton
    Friend WithEvents dpWorkWeekView As ImageButton
    Friend WithEvents dpMonthView As ImageButton
    Friend WithEvents dpTimelineView As ImageButton
    Friend WithEvents bdrResetPanels As Border
    Friend WithEvents dpResetPanelspnl As DockPanel
    Friend WithEvents dpResetPanels As ImageButton

End Class
