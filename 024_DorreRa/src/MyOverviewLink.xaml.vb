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
    '''RootGroup Name Field
    '''</summary>
    Friend WithEvents RootGroup As DevExpress.Xpf.Docking.LayoutGroup
    
    '''<summary>
    '''chartGroup Name Field
    '''</summary>
    Friend WithEvents chartGroup As DevExpress.Xpf.Docking.LayoutGroup
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    '''<summary>
    '''borderPerformance1 Name Field
    '''</summary>
    Friend WithEvents borderPerformance1 As System.Windows.Controls.Border
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    '''<summary>
    '''borderPerformance2 Name Field
    '''</summary>
    Friend WithEvents borderPerformance2 As System.Windows.Controls.Border
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    
    '''<summary>
    '''borderPerformance3 Name Field
    '''</summary>
    Friend WithEvents borderPerformance3 As System.Windows.Controls.Border
    
    
    
    '''<summary>
    '''tblockup Name Field
    '''</summary>
    Friend WithEvents tblockup As System.Windows.Controls.TextBlock
    
    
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
    '''borderCaseInfo2 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo2 As System.Windows.Controls.Border
    
    
    
    '''<summary>
    '''borderCaseInfo3 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo3 As System.Windows.Controls.Border
    
    
    '''<summary>
    '''borderCaseInfo4 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo4 As System.Windows.Controls.Border
    
    
    '''<summary>
    '''borderCaseInfo5 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo5 As System.Windows.Controls.Border
    
    
    '''<summary>
    '''borderCaseInfo6 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo6 As System.Windows.Controls.Border
    
    
    '''<summary>
    '''borderCaseInfo7 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo7 As System.Windows.Controls.Border
    
    
    '''<summary>
    '''borderCaseInf8 Name Field
    '''</summary>
    Friend WithEvents borderCaseInf8 As System.Windows.Controls.Border
    
    
    '''<summary>
    '''borderCaseInfo9 Name Field
    '''</summary>
    Friend WithEvents borderCaseInfo9 As System.Windows.Controls.Border
    
    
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
