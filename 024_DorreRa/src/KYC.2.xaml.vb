#Region "Imports"

Imports DevExpress.Data
Imports DevExpress.Export
Imports DevExpress.Printing.Core
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.XtraPrinting
Imports EvlavelCOM
Imports DorreRa.ClientOverrides
Imports KHKYC
Imports KHTables
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

#End Region

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm


#Region "Designer"

    ''' <summary>
    ''' These fields are declared WithEvents so that methods can bind to their events with Handles
    ''' clauses. Assigning a new control to a field moves those handlers to the new instance.
    ''' Removing WithEvents makes any Handles clause that names the field fail to compile.
    ''' </summary>
    Friend WithEvents tbFinancial As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gcMoneylanderingGrid As DevExpress.Xpf.Grid.GridControl
    ''' <summary>
    ''' The menu items declared below are separate WithEvents fields. Each action can therefore have
    ''' its own handler instead of one handler branching on the sender.
    ''' </summary>
    Friend WithEvents cmMenu As System.Windows.Controls.ContextMenu
    Friend WithEvents binsertAction As System.Windows.Controls.MenuItem
    Friend WithEvents bPhotoIDAction As System.Windows.Controls.MenuItem
    Friend WithEvents bNonPhotoIDAction As System.Windows.Controls.MenuItem
    Friend WithEvents bModifyAction As System.Windows.Controls.MenuItem
    Friend WithEvents bDeleteAction As System.Windows.Controls.MenuItem
    Friend WithEvents bGoTo As System.Windows.Controls.MenuItem
    Friend WithEvents KYCFinancialTab As DevExpress.Xpf.Core.DXTabControl
    Friend WithEvents tbFinancialClient As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents gFinancial As System.Windows.Controls.Grid
    Friend WithEvents gFinancialValues As System.Windows.Controls.Grid
    Friend WithEvents gFinancialUnitValues As System.Windows.Controls.Grid
    ''' <summary>
    ''' The label blocks below pair one-to-one, in the same order, with the Value blocks that
    ''' follow. Adding a figure means adding both halves.
    ''' </summary>
    Friend WithEvents tbFinancialUnitOpenMatters As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOpenMattersThisYear As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitDormantMatters As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitInvoiceDatePassed As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitNoEstimateFee As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitApproachingEstimateFee As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitNoEstimateGiven As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitApproachingLockedUp As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOutstandingInvoices As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitAverageDebtorDays As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' These Value blocks follow the same order as the labels above. Keep both lists aligned when
    ''' reordering.
    ''' </summary>
    Friend WithEvents tbFinancialUnitOpenMattersValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOpenMattersThisYearValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitDormantMattersValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitInvoiceDatePassedValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitNoEstimateFeeValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitApproachingEstimateFeeValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitNoEstimateGivenValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitApproachingLockedUpValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitOutstandingInvoicesValue As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialUnitAverageDebtorDaysValue As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Unlike the unit grid, each money figure here is a single block with no separate Value
    ''' counterpart.
    ''' </summary>
    Friend WithEvents gFinancialMoneyValues As System.Windows.Controls.Grid
    Friend WithEvents tbFinancialMoneyFeesCurrent As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesYTD As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyFeesLastQuarter As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyDebtBal As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyOutlayBal As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyClientCurBal As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyClientDepBal As System.Windows.Controls.TextBlock
    Friend WithEvents tbFinancialMoneyWIP As System.Windows.Controls.TextBlock

#End Region

End Class
