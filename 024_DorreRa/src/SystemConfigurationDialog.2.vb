Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' These fields are Friend WithEvents, so other parts of this partial class can handle
    ''' their events with Handles clauses. Renaming a field means updating every Handles clause
    ''' that names it.
    ''' </summary>
    Friend WithEvents gAlwaysSaveNewVersion As System.Windows.Controls.Grid
    Friend WithEvents chkAlwaysSaveNewVersion As System.Windows.Controls.CheckBox
    ''' <summary>
    ''' Despite the tb prefix used by the text boxes above, this is a DXTabItem, a tab page.
    ''' </summary>
    Friend WithEvents tbEvlavelOptions As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents chkEnableCD As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkEnableDW As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkEnableFM As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkEnableBR As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkNB As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkWP As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkCaseML As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkTimeCosting As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkForceFE As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkCompoisteBilling As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkUseRegPost As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkExportToLegacyFormats As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkEnableDictation As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkPrintLedgerVisibility As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkEnableP4W As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkEnablePFChequeProcess As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkUK As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkUseOutlayType As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkPendingOutlay As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkInterestCalculator As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkLabelPrinter As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents rdNone As System.Windows.Controls.RadioButton
    Friend WithEvents rdMatrix As System.Windows.Controls.RadioButton
    Friend WithEvents rdLaser As System.Windows.Controls.RadioButton
    Friend WithEvents rdDrafting As System.Windows.Controls.RadioButton
    Friend WithEvents chkAllowUsersChangeOthersActionDueDate As System.Windows.Controls.CheckBox
    Friend WithEvents chkAutoGenerateStrongroomItemCode As System.Windows.Controls.CheckBox
    Friend WithEvents chkYearEndCompleted As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkUseBranches As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIndicator23 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIndicator24 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIndicator25 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIndicator26 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIndicator27 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIndicator28 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIndicator29 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkIndicator30 As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkReportShowPrintOverrideButton As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents teReportDelayClosePDF As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents chkSAM4LogLodgementsInDiary As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents txtDemoExpire As DevExpress.Xpf.Editors.TextEdit
    ''' <summary>
    ''' A LookUpEdit's EditValue is null until a row is selected, so code that reads it has to
    ''' allow for no selection.
    ''' </summary>
    Friend WithEvents lkFeeReportingSequence As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtFileNo As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtP4WProgramPath As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnP4WProgramPath As System.Windows.Controls.Button
    Friend WithEvents txtP4WPattern As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtPrintLedgerOutlayCode As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents lkChequeReqActionAssignee As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents dxtiRiskManagement As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents chkShowAlarm As System.Windows.Controls.CheckBox
    ''' <summary>
    ''' These limits are held in TextEdits, which carry text. Each one has to be parsed as a
    ''' number wherever it is read, and empty or non-numeric input has to be handled there.
    ''' </summary>
    Friend WithEvents txtWIPWarningLImit As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtDebtorWaningDaysLimit As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtLastActionInMonth As DevExpress.Xpf.Editors.TextEdit
End Class
