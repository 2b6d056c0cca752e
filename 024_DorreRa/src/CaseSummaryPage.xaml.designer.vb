Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core.ConditionalFormatting
Imports DevExpress.Xpf.Grid

Partial Public Class CaseSummaryPage
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''tbSPComment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents tbSPComment As DevExpress.Xpf.Editors.TextEdit
    
    '''<summary>
    '''lyiComment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lyiComment As DevExpress.Xpf.LayoutControl.LayoutItem
    
    '''<summary>
    '''txtComment control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtComment As DevExpress.Xpf.Editors.TextEdit
    
    '''<summary>
    '''btn_Insert control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btn_Insert As DevExpress.Xpf.Editors.ImageEdit
    
    '''<summary>
    '''btn_Close control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btn_Close As DevExpress.Xpf.Editors.ImageEdit
    
    '''<summary>
    '''chkShowCommentInAlarm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkShowCommentInAlarm As DevExpress.Xpf.Editors.CheckEdit
    
    '''<summary>
    '''gPageLeft control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents gPageLeft As System.Windows.Controls.Grid
    
    '''<summary>
    '''gAccountSummary control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents gAccountSummary As System.Windows.Controls.Grid
    
    '''<summary>
    '''txtDebtBal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtDebtBal As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''brdDebtorDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents brdDebtorDate As System.Windows.Controls.Border
    
    '''<summary>
    '''txtDebtorDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtDebtorDate As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtOutlayBal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtOutlayBal As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''brdOutlayDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents brdOutlayDate As System.Windows.Controls.Border
    
    '''<summary>
    '''txtOutlayDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtOutlayDate As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtOutlayBud control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtOutlayBud As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''brdOutlayActual control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents brdOutlayActual As System.Windows.Controls.Border
    
    '''<summary>
    '''txtOutlayActual control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtOutlayActual As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbPOL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents pbPOL As System.Windows.Controls.ProgressBar
    
    '''<summary>
    '''txtCurrentOutstandingFees control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtCurrentOutstandingFees As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtClientBal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtClientBal As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtClientCurBal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtClientCurBal As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtClientDepBal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtClientDepBal As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtCurrentLockedup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtCurrentLockedup As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbPctEstFeeLbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents tbPctEstFeeLbl As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtTotalValueWIP control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtTotalValueWIP As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''brdTotalWPFPersent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents brdTotalWPFPersent As System.Windows.Controls.Border
    
    '''<summary>
    '''txtTotalWPFPersent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtTotalWPFPersent As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbTotalWPFPersent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents pbTotalWPFPersent As System.Windows.Controls.ProgressBar
    
    '''<summary>
    '''txtWriteOffTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtWriteOffTime As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtFeesIssuedDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtFeesIssuedDate As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''brdEFeeToDatePersent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents brdEFeeToDatePersent As System.Windows.Controls.Border
    
    '''<summary>
    '''txtFeeToDatePersent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtFeeToDatePersent As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbFeeDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents pbFeeDate As System.Windows.Controls.ProgressBar
    
    '''<summary>
    '''txtFeeToDateWPF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtFeeToDateWPF As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''brdEFeeToDateWPFPersent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents brdEFeeToDateWPFPersent As System.Windows.Controls.Border
    
    '''<summary>
    '''txtFeeToDateWPFPersent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtFeeToDateWPFPersent As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbFeeDateWPF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents pbFeeDateWPF As System.Windows.Controls.ProgressBar
    
    '''<summary>
    '''txtUnbilledDoc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtUnbilledDoc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtBilledDoc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtBilledDoc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtWriteOffDoc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtWriteOffDoc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtTotalDoc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtTotalDoc As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblEstimateFeesLbl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lblEstimateFeesLbl As System.Windows.Controls.Label
    
    '''<summary>
    '''txtEstFee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtEstFee As DevExpress.Xpf.Editors.TextEdit
    
    '''<summary>
    '''spEditStimateFee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents spEditStimateFee As System.Windows.Controls.StackPanel
    
    '''<summary>
    '''btnSaveEstimateFee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnSaveEstimateFee As DevExpress.Xpf.Editors.ImageEdit
    
    '''<summary>
    '''btnCancelEstimateFee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnCancelEstimateFee As DevExpress.Xpf.Editors.ImageEdit
    
    '''<summary>
    '''brdEstFeeActual control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents brdEstFeeActual As System.Windows.Controls.Border
    
    '''<summary>
    '''txtEstimatedActual control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtEstimatedActual As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''IsEstimateGiven control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents IsEstimateGiven As DevExpress.Xpf.Editors.CheckEdit
    
    '''<summary>
    '''pbPEF control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents pbPEF As System.Windows.Controls.ProgressBar
    
    '''<summary>
    '''txtDraftBillTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtDraftBillTotal As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtLastBillDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtLastBillDate As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtExpBillD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtExpBillD As DevExpress.Xpf.Editors.DateEdit
    
    '''<summary>
    '''spExptBillD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents spExptBillD As System.Windows.Controls.Grid
    
    '''<summary>
    '''btnSaveExptBillD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnSaveExptBillD As DevExpress.Xpf.Editors.ImageEdit
    
    '''<summary>
    '''btnCancelExptBillD control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnCancelExptBillD As DevExpress.Xpf.Editors.ImageEdit
    
    '''<summary>
    '''txtProfitLoss control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtProfitLoss As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtClientValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtClientValue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''chkApprovedMoneyLaundering control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkApprovedMoneyLaundering As DevExpress.Xpf.Editors.CheckEdit
    
    '''<summary>
    '''dpApprovedDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents dpApprovedDate As DatePicker
    
    '''<summary>
    '''gInvoicing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents gInvoicing As System.Windows.Controls.Grid
    
    '''<summary>
    '''gPageRight control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents gPageRight As System.Windows.Controls.Grid
    
    '''<summary>
    '''gActionSummary control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents gActionSummary As System.Windows.Controls.Grid
    
    '''<summary>
    '''lblCurrentMatterDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lblCurrentMatterDetails As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtStarted control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtStarted As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''brdFileColor control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents brdFileColor As System.Windows.Controls.Border
    
    '''<summary>
    '''txtFileColour control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtFileColour As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtHandlerName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtHandlerName As System.Windows.Controls.TextBlock
    
End Class
