' Declares the billing guide window's named controls as Friend WithEvents fields of a partial
' Window class, so the class's code can reach each one and attach handlers with Handles clauses.
' The fields cover the layout grids: the header, the selection and totals areas, and the intro,
' groups, details and comp-matters page grids. They also cover DevExpress grid columns, a table
' view and text editors for amounts and totals. There is a popup of item grouping, billing and
' exclusion choices, plus image and text pairs for the print options. The BillingGuideSAM4 field
' is typed as this window class itself.
Partial Public Class BillingGuideWindow
    Inherits System.Windows.Window

    Friend WithEvents BillingGuideSAM4 As BillingGuideWindow
    Friend WithEvents gMain As System.Windows.Controls.Grid
    Friend WithEvents gBody As System.Windows.Controls.Grid
    Friend WithEvents gHeader As System.Windows.Controls.Grid
    Friend WithEvents gMatterHeader As System.Windows.Controls.Grid
    Friend WithEvents gBGHeader As System.Windows.Controls.Grid
    Friend WithEvents gSelection As System.Windows.Controls.Grid
    Friend WithEvents gTimeTo As System.Windows.Controls.Grid
    Friend WithEvents tbTimeToDate As System.Windows.Controls.TextBlock
    Friend WithEvents tbTimeToAmount As System.Windows.Controls.TextBlock
    Friend WithEvents gOutlayTo As System.Windows.Controls.Grid
    Friend WithEvents tbOutlayToDate As System.Windows.Controls.TextBlock
    Friend WithEvents tbOutlayToAmount As System.Windows.Controls.TextBlock
    Friend WithEvents gDrillThrough As System.Windows.Controls.Grid
    Friend WithEvents gDraftNo As System.Windows.Controls.Grid
    Friend WithEvents gPageIntro As System.Windows.Controls.Grid
    Friend WithEvents gTime As System.Windows.Controls.Grid
    Friend WithEvents gOrTimeAmount As System.Windows.Controls.Grid
    Friend WithEvents tbOrTimeAmount As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents gNoFees As System.Windows.Controls.Grid
    Friend WithEvents gOutlay As System.Windows.Controls.Grid
    Friend WithEvents gOrOutlayAmount As System.Windows.Controls.Grid
    Friend WithEvents tbOrOutlayAmount As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents gNoOutlay As System.Windows.Controls.Grid
    Friend WithEvents gDocumentReproduction As System.Windows.Controls.Grid
    Friend WithEvents gOrDocumentReproduction As System.Windows.Controls.Grid
    Friend WithEvents tbOrDocumentReproduction As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents gNoDocument As System.Windows.Controls.Grid
    Friend WithEvents gPageGroups As System.Windows.Controls.Grid
    Friend WithEvents colBGOType As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFFeCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFOutlayCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFVatCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFNarrative As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFNetValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFOriginalValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFRecordID As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents PageCompMatters As System.Windows.Controls.Grid
    Friend WithEvents MatterCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents User1 As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents Description As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents TotalValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents FeesValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents OutlayValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents DocumentValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents TotalOriginal As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents FeesOriginal As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents OutlayOriginal As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents DocumentOriginal As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents RecordID As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents BillingNo As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents gBillingGuideCompMattersView As DevExpress.Xpf.Grid.TableView
    Friend WithEvents colBGCGRecordType As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGFeCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGOutlayCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGVatCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGNarrative As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGNetValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGOriginalValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGRecordID As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents teCompTotalFees As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbCompTotalFees As System.Windows.Controls.TextBlock
    Friend WithEvents teCompTotalOutlay As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbCompTotalOutlay As System.Windows.Controls.TextBlock
    Friend WithEvents teCompTotalGrand As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbCompTotalGrand As System.Windows.Controls.TextBlock
    Friend WithEvents gPageDetails As System.Windows.Controls.Grid
    Friend WithEvents mnuItems As System.Windows.Controls.Primitives.Popup
    Friend WithEvents gItemsUngroupAllItems As System.Windows.Controls.Grid
    Friend WithEvents gItemsUngroupSelectedItems As System.Windows.Controls.Grid
    Friend WithEvents gItemsGroupAllFeesAndOutlays As System.Windows.Controls.Grid
    Friend WithEvents gItemsGroupAllFees As System.Windows.Controls.Grid
    Friend WithEvents gItemsGroupFeesByFeeEarner As System.Windows.Controls.Grid
    Friend WithEvents gItemsGroupAllOutlay As System.Windows.Controls.Grid
    Friend WithEvents gItemsGroupOutlayByOutlayType As System.Windows.Controls.Grid
    Friend WithEvents gItemsGroupSelectedNarratives As System.Windows.Controls.Grid
    Friend WithEvents gItemsGroupSelectedMatters As System.Windows.Controls.Grid
    Friend WithEvents gItemsGroupSelectedItems As System.Windows.Controls.Grid
    Friend WithEvents gItemsBillSelectedItems As System.Windows.Controls.Grid
    Friend WithEvents gItemsBillAllItems As System.Windows.Controls.Grid
    Friend WithEvents gItemsDoNotBillSelectedItems As System.Windows.Controls.Grid
    Friend WithEvents gItemsDoNotBillAnyItems As System.Windows.Controls.Grid
    Friend WithEvents gItemsExcludeSelectedItems As System.Windows.Controls.Grid
    Friend WithEvents gItemsExcludeAllItems As System.Windows.Controls.Grid
    Friend WithEvents gPrintBillingGuide As System.Windows.Controls.Grid
    Friend WithEvents dpPrintBillingGuide_Img As System.Windows.Controls.Image
    Friend WithEvents dpPrintBillingGuide_Text As System.Windows.Controls.TextBlock
    Friend WithEvents dpBillingGuideByFE_Img As System.Windows.Controls.Image
    Friend WithEvents dpBillingGuideByFE_Text As System.Windows.Controls.TextBlock
    Friend WithEvents gPrintCompBillingGuide As System.Windows.Controls.Grid
    Friend WithEvents dpCompFeesBillingGuide_Img As System.Windows.Controls.Image
    Friend WithEvents dpCompFeesBillingGuide_Text As System.Windows.Controls.TextBlock
    Friend WithEvents dpCompOutlayBillingGuide_Img As System.Windows.Controls.Image
    Friend WithEvents dpCompOutlayBillingGuide_Text As System.Windows.Controls.TextBlock

End Class
