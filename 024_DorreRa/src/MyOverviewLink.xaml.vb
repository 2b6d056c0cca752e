Option Explicit On
'''<summary>
'''MyOverviewLink
'''</summary>
Partial Public Class MyOverviewLink
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Dim at class level makes this field Private to the class. As an Integer it starts at 0 until
    ''' something assigns it. It holds whole numbers only, within the Int32 range.
    ''' </summary>
    Dim timeBudgetYTD As Integer
    ''' <summary>
    ''' Boolean fields start as False, so a newly built control counts as not yet disposed. Once
    ''' set, it should stay True for the life of the instance. The IDisposable contract lets callers
    ''' invoke Dispose more than once, and later calls must neither throw nor release anything a
    ''' second time.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    '''<summary>
    '''grdMainGrid Name Field
    '''</summary>
    Friend WithEvents grdMainGrid As System.Windows.Controls.Grid
    
    '''<summary>
    '''RootGroup Name Field
    '''</summary>
    Friend WithEvents RootGroup As DevExpress.Xpf.Docking.LayoutGroup
    
    '''<summary>
    '''chartGroup Name Field
    '''</summary>
    Friend WithEvents chartGroup As DevExpress.Xpf.Docking.LayoutGroup
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    '''<summary>
    '''tbtimedaybook Name Field
    '''</summary>
    Friend WithEvents tbtimedaybook As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbtimedaybookvalue Name Field
    '''</summary>
    Friend WithEvents tbtimedaybookvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbTimeDayBook Name Field
    '''</summary>
    Friend WithEvents pbTimeDayBook As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbTimeDayBookTarget Name Field
    '''</summary>
    Friend WithEvents tbTimeDayBookTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbtimedaybookweek Name Field
    '''</summary>
    Friend WithEvents tbtimedaybookweek As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbtimedaybookweekvalue Name Field
    '''</summary>
    Friend WithEvents tbtimedaybookweekvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbTimethisWeek Name Field
    '''</summary>
    Friend WithEvents pbTimethisWeek As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbTimeWeekTarget Name Field
    '''</summary>
    Friend WithEvents tbTimeWeekTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbtimedaybookmonth Name Field
    '''</summary>
    Friend WithEvents tbtimedaybookmonth As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbtimedaybookmonthvalue Name Field
    '''</summary>
    Friend WithEvents tbtimedaybookmonthvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbTimethisMonth Name Field
    '''</summary>
    Friend WithEvents pbTimethisMonth As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbTimeMonthTarget Name Field
    '''</summary>
    Friend WithEvents tbTimeMonthTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbtimedaybookyear Name Field
    '''</summary>
    Friend WithEvents tbtimedaybookyear As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbtimedaybookyearvalue Name Field
    '''</summary>
    Friend WithEvents tbtimedaybookyearvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbTimethisYear Name Field
    '''</summary>
    Friend WithEvents pbTimethisYear As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbTimeYearTarget Name Field
    '''</summary>
    Friend WithEvents tbTimeYearTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbAdminTimeMonth Name Field
    '''</summary>
    Friend WithEvents tbAdminTimeMonth As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbAdminTimeMonthValue Name Field
    '''</summary>
    Friend WithEvents tbAdminTimeMonthValue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbAdminTimeYear Name Field
    '''</summary>
    Friend WithEvents tbAdminTimeYear As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbAdminTimeYearValue Name Field
    '''</summary>
    Friend WithEvents tbAdminTimeYearValue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderPerformance1 Name Field
    '''</summary>
    Friend WithEvents borderPerformance1 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbfeesissuedcurmonth Name Field
    '''</summary>
    Friend WithEvents tbfeesissuedcurmonth As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbfeesissuedcurmonthvalue Name Field
    '''</summary>
    Friend WithEvents tbfeesissuedcurmonthvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbFeeIssuedCurrentMonth Name Field
    '''</summary>
    Friend WithEvents pbFeeIssuedCurrentMonth As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbFeesMonthTarget Name Field
    '''</summary>
    Friend WithEvents tbFeesMonthTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbfeesissuedlastmonth Name Field
    '''</summary>
    Friend WithEvents tbfeesissuedlastmonth As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbfeesissuedlastmonthvalue Name Field
    '''</summary>
    Friend WithEvents tbfeesissuedlastmonthvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbFeesIssuedLastMonth Name Field
    '''</summary>
    Friend WithEvents pbFeesIssuedLastMonth As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbFeesLastMonthTarget Name Field
    '''</summary>
    Friend WithEvents tbFeesLastMonthTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbfeesissuedyeartodate Name Field
    '''</summary>
    Friend WithEvents tbfeesissuedyeartodate As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbfeesissuedyeartodatevalue Name Field
    '''</summary>
    Friend WithEvents tbfeesissuedyeartodatevalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbFeesIssuedYTD Name Field
    '''</summary>
    Friend WithEvents pbFeesIssuedYTD As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbFeesYTDTarget Name Field
    '''</summary>
    Friend WithEvents tbFeesYTDTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbFeesIssuedLastYTD Name Field
    '''</summary>
    Friend WithEvents tbFeesIssuedLastYTD As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbFeesIssuedLastYTDValue Name Field
    '''</summary>
    Friend WithEvents tbFeesIssuedLastYTDValue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbFeesIssuedLastYTD Name Field
    '''</summary>
    Friend WithEvents pbFeesIssuedLastYTD As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbFeesLastYTDTarget Name Field
    '''</summary>
    Friend WithEvents tbFeesLastYTDTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbFeesIssuedLastYear Name Field
    '''</summary>
    Friend WithEvents tbFeesIssuedLastYear As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbFeesIssuedLastYearValue Name Field
    '''</summary>
    Friend WithEvents tbFeesIssuedLastYearValue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbFeesIssuedLastYear Name Field
    '''</summary>
    Friend WithEvents pbFeesIssuedLastYear As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbFeesLastYearTarget Name Field
    '''</summary>
    Friend WithEvents tbFeesLastYearTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderPerformance2 Name Field
    '''</summary>
    Friend WithEvents borderPerformance2 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbOsinvoice Name Field
    '''</summary>
    Friend WithEvents tbOsinvoice As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbOsinvoicevalue Name Field
    '''</summary>
    Friend WithEvents tbOsinvoicevalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbOInvoice Name Field
    '''</summary>
    Friend WithEvents pbOInvoice As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbOSInvoiceTarget Name Field
    '''</summary>
    Friend WithEvents tbOSInvoiceTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbWIP Name Field
    '''</summary>
    Friend WithEvents tbWIP As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbWIPvalue Name Field
    '''</summary>
    Friend WithEvents tbWIPvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbCurrentWIP Name Field
    '''</summary>
    Friend WithEvents pbCurrentWIP As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbCurrentWIPTarget Name Field
    '''</summary>
    Friend WithEvents tbCurrentWIPTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbDraftInvoice Name Field
    '''</summary>
    Friend WithEvents tbDraftInvoice As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbDraftInvoicevalue Name Field
    '''</summary>
    Friend WithEvents tbDraftInvoicevalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''pbDraftInvoice Name Field
    '''</summary>
    Friend WithEvents pbDraftInvoice As DevExpress.Xpf.Editors.ProgressBarEdit
    
    '''<summary>
    '''tbDraftInvoiceTarget Name Field
    '''</summary>
    Friend WithEvents tbDraftInvoiceTarget As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbOsfees Name Field
    '''</summary>
    Friend WithEvents tbOsfees As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbOsfeesvalue Name Field
    '''</summary>
    Friend WithEvents tbOsfeesvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbdebtordays Name Field
    '''</summary>
    Friend WithEvents tbdebtordays As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbdebtordaysvalue Name Field
    '''</summary>
    Friend WithEvents tbdebtordaysvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderPerformance3 Name Field
    '''</summary>
    Friend WithEvents borderPerformance3 As System.Windows.Controls.Border
    
    '''<summary>
    '''tboutlaybalance Name Field
    '''</summary>
    Friend WithEvents tboutlaybalance As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tboutlaybalancevalue Name Field
    '''</summary>
    Friend WithEvents tboutlaybalancevalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tblockup Name Field
    '''</summary>
    Friend WithEvents tblockup As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tblockupvalue Name Field
    '''</summary>
    Friend WithEvents tblockupvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''paneCaseAlert Name Field
    '''</summary>
    Friend WithEvents paneCaseAlert As DevExpress.Xpf.Docking.LayoutPanel
    
    '''<summary>
    '''scrollCaseInfo Name Field
    '''</summary>
    Friend WithEvents scrollCaseInfo As System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''gridCaseInfo Name Field
    '''</summary>
    Friend WithEvents gridCaseInfo As System.Windows.Controls.Grid
    
    '''<summary>
    '''rowOpenMatters Name Field
    '''</summary>
    Friend WithEvents rowOpenMatters As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowDormantMatters Name Field
    '''</summary>
    Friend WithEvents rowDormantMatters As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowEffectivelyComplete Name Field
    '''</summary>
    Friend WithEvents rowEffectivelyComplete As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowCasesExpInvPassed Name Field
    '''</summary>
    Friend WithEvents rowCasesExpInvPassed As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowNoEstFee Name Field
    '''</summary>
    Friend WithEvents rowNoEstFee As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowApproachEstFee Name Field
    '''</summary>
    Friend WithEvents rowApproachEstFee As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowApproachLockup Name Field
    '''</summary>
    Friend WithEvents rowApproachLockup As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowRequireAML Name Field
    '''</summary>
    Friend WithEvents rowRequireAML As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowNoEstGiven Name Field
    '''</summary>
    Friend WithEvents rowNoEstGiven As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''gridCaseInfoCol1 Name Field
    '''</summary>
    Friend WithEvents gridCaseInfoCol1 As System.Windows.Controls.ColumnDefinition
    
    '''<summary>
    '''gridCaseInfoCol2 Name Field
    '''</summary>
    Friend WithEvents gridCaseInfoCol2 As System.Windows.Controls.ColumnDefinition
    
    '''<summary>
    '''borderCaseInfo1 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo1 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbopenmatter Name Field
    '''</summary>
    Friend WithEvents tbopenmatter As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbopenmattervalue Name Field
    '''</summary>
    Friend WithEvents tbopenmattervalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderCaseInfo2 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo2 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbdormatmatter Name Field
    '''</summary>
    Friend WithEvents tbdormatmatter As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tbdormatmattervalue Name Field
    '''</summary>
    Friend WithEvents tbdormatmattervalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderCaseInfo3 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo3 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbEffectivelyCompletedvalue Name Field
    '''</summary>
    Friend WithEvents tbEffectivelyCompletedvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderCaseInfo4 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo4 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbexpeddatevalue Name Field
    '''</summary>
    Friend WithEvents tbexpeddatevalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderCaseInfo5 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo5 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbnoestgivenvalue Name Field
    '''</summary>
    Friend WithEvents tbnoestgivenvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderCaseInfo6 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo6 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbappestfeevalue Name Field
    '''</summary>
    Friend WithEvents tbappestfeevalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderCaseInfo7 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo7 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbcaselockupvalue Name Field
    '''</summary>
    Friend WithEvents tbcaselockupvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderCaseInf8 Name Field
    '''</summary>
    Friend WithEvents borderCaseInf8 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbMoneyLaunderingchecksvalue Name Field
    '''</summary>
    Friend WithEvents tbMoneyLaunderingchecksvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''borderCaseInfo9 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo9 As System.Windows.Controls.Border
    
    '''<summary>
    '''tbnoestimategivenvalue Name Field
    '''</summary>
    Friend WithEvents tbnoestimategivenvalue As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''paneTaskAlert Name Field
    '''</summary>
    Friend WithEvents paneTaskAlert As DevExpress.Xpf.Docking.LayoutPanel
    
    '''<summary>
    '''scrollTaskAlert Name Field
    '''</summary>
    Friend WithEvents scrollTaskAlert As System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''gridTaskAlert Name Field
    '''</summary>
    Friend WithEvents gridTaskAlert As System.Windows.Controls.Grid
    
    '''<summary>
    '''rowOverdueTasks Name Field
    '''</summary>
    Friend WithEvents rowOverdueTasks As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowOutstandTasks Name Field
    '''</summary>
    Friend WithEvents rowOutstandTasks As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowCriticalTasks Name Field
    '''</summary>
    Friend WithEvents rowCriticalTasks As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowCourtDates Name Field
    '''</summary>
    Friend WithEvents rowCourtDates As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowHighPriorityTasks Name Field
    '''</summary>
    Friend WithEvents rowHighPriorityTasks As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowPhoneMessage Name Field
    '''</summary>
    Friend WithEvents rowPhoneMessage As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowLineBreak1 Name Field
    '''</summary>
    Friend WithEvents rowLineBreak1 As System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''rowUndertakings Name Field
    '''</summary>
    Friend WithEvents rowUndertakings As System.Windows.Controls.RowDefinition
    
End Class
