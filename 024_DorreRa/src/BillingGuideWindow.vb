Partial Public Class BillingGuideWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' This field has the same type as this window. WithEvents lets Handles clauses elsewhere
    ''' in this partial class attach to each field. Reassigning a field moves those handlers to
    ''' the new object. No field here has an initializer, so each stays Nothing until it is set,
    ''' and code that runs before then must not use it.
    ''' </summary>
    Friend WithEvents BillingGuideSAM4 As BillingGuideWindow
    Friend WithEvents gMain As System.Windows.Controls.Grid
    Friend WithEvents dcLoad As DialogControl
    Friend WithEvents gBody As System.Windows.Controls.Grid
    Friend WithEvents gHeader As System.Windows.Controls.Grid
    Friend WithEvents gMatterHeader As System.Windows.Controls.Grid
    Friend WithEvents rClient As System.Windows.Documents.Run
    Friend WithEvents tbClientName As System.Windows.Controls.TextBlock
    Friend WithEvents rCase As System.Windows.Documents.Run
    Friend WithEvents tbMatterDescription As System.Windows.Controls.TextBlock
    Friend WithEvents gBGHeader As System.Windows.Controls.Grid
    Friend WithEvents btnBackFromOverview As System.Windows.Controls.Button
    Friend WithEvents btnBackFromDrillThrough As System.Windows.Controls.Button
    Friend WithEvents gSelection As System.Windows.Controls.Grid
    ''' <summary>
    ''' Each cut-off summary has both a date and an amount text block, because the time and
    ''' outlay cut-offs can be set either way.
    ''' </summary>
    Friend WithEvents gTimeTo As System.Windows.Controls.Grid
    Friend WithEvents tbTimeToDate As System.Windows.Controls.TextBlock
    Friend WithEvents tbTimeToAmount As System.Windows.Controls.TextBlock
    Friend WithEvents gOutlayTo As System.Windows.Controls.Grid
    Friend WithEvents tbOutlayToDate As System.Windows.Controls.TextBlock
    Friend WithEvents tbOutlayToAmount As System.Windows.Controls.TextBlock
    Friend WithEvents gDrillThrough As System.Windows.Controls.Grid
    Friend WithEvents tbDrilldownName As System.Windows.Controls.TextBlock
    Friend WithEvents gDraftNo As System.Windows.Controls.Grid
    Friend WithEvents tbDraftNo As System.Windows.Controls.TextBlock
    Friend WithEvents btnPrintOverview As System.Windows.Controls.Button
    Friend WithEvents btnPrintCompOverview As System.Windows.Controls.Button
    Friend WithEvents gPageIntro As System.Windows.Controls.Grid
    Friend WithEvents imgInvoice2 As System.Windows.Controls.Image
    ''' <summary>
    ''' The intro page repeats one layout for time, outlay and document reproduction: a calendar
    ''' for the date, an alternative amount editor, grouping radio buttons and a "no" check box.
    ''' </summary>
    Friend WithEvents gTime As System.Windows.Controls.Grid
    Friend WithEvents cdTime As System.Windows.Controls.Calendar
    Friend WithEvents gOrTimeAmount As System.Windows.Controls.Grid
    Friend WithEvents tbOrTimeAmount As DevExpress.Xpf.Editors.TextEdit
    ''' <summary>
    ''' Time has three grouping choices, and outlay below has the same three.
    ''' </summary>
    Friend WithEvents rbTimeSingleLineOfFees As System.Windows.Controls.RadioButton
    Friend WithEvents rbTimeByFeeEarner As System.Windows.Controls.RadioButton
    Friend WithEvents rbTimeNoGrouping As System.Windows.Controls.RadioButton
    Friend WithEvents gNoFees As System.Windows.Controls.Grid
    Friend WithEvents cbNoFees As System.Windows.Controls.CheckBox
    Friend WithEvents gOutlay As System.Windows.Controls.Grid
    Friend WithEvents cdOutlay As System.Windows.Controls.Calendar
    Friend WithEvents gOrOutlayAmount As System.Windows.Controls.Grid
    Friend WithEvents tbOrOutlayAmount As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents rbOutlaySingleLineOfOutlays As System.Windows.Controls.RadioButton
    Friend WithEvents rbOutlayByFeeEarner As System.Windows.Controls.RadioButton
    Friend WithEvents rbOutlayNoGrouping As System.Windows.Controls.RadioButton
    Friend WithEvents gNoOutlay As System.Windows.Controls.Grid
    Friend WithEvents cbNoOutlay As System.Windows.Controls.CheckBox
    Friend WithEvents gDocumentReproduction As System.Windows.Controls.Grid
    Friend WithEvents cdDocumentReproduction As System.Windows.Controls.Calendar
    Friend WithEvents gOrDocumentReproduction As System.Windows.Controls.Grid
    Friend WithEvents tbOrDocumentReproduction As DevExpress.Xpf.Editors.TextEdit
    ''' <summary>
    ''' Document reproduction has only two grouping choices, with no fee-earner option.
    ''' </summary>
    Friend WithEvents rbDocumentReproductionSingleLine As System.Windows.Controls.RadioButton
    Friend WithEvents rbDocumentNoGrouping As System.Windows.Controls.RadioButton
    Friend WithEvents gNoDocument As System.Windows.Controls.Grid
    Friend WithEvents cbNoDocument As System.Windows.Controls.CheckBox
    Friend WithEvents btnRegenerate As System.Windows.Controls.Button
    Friend WithEvents btnNext As System.Windows.Controls.Button
    Friend WithEvents gPageGroups As System.Windows.Controls.Grid
    ''' <summary>
    ''' The overview grid has the same column set as the combined-matters overview further down.
    ''' A column added to one grid does not appear in the other unless it is declared there too.
    ''' </summary>
    Friend WithEvents gBillingGuideOverview As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents colBGOType As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFFeCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFOutlayCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFVatCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFNarrative As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFNetValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFOriginalValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGFRecordID As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents gBillingGuideOverviewView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' Each total is a pair of an editor and a text block.
    ''' </summary>
    Friend WithEvents teTotalFees As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbTotalFees As System.Windows.Controls.TextBlock
    Friend WithEvents teTotalOutlay As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbTotalOutlay As System.Windows.Controls.TextBlock
    Friend WithEvents teTotalDocs As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbTotalDocs As System.Windows.Controls.TextBlock
    Friend WithEvents teTotalGrand As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbTotalGrand As System.Windows.Controls.TextBlock
    Friend WithEvents btnOkOverview As System.Windows.Controls.Button
    Friend WithEvents btnAddToInvoiceOverview As System.Windows.Controls.Button
    Friend WithEvents PageCompMatters As System.Windows.Controls.Grid
    ''' <summary>
    ''' The combined-matters grid has a value column and an original column for the total, fees,
    ''' outlay and documents.
    ''' </summary>
    Friend WithEvents gBillingGuideCompMatters As DevExpress.Xpf.Grid.GridControl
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
    Friend WithEvents gBillingGuideCompOverview As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents colBGCGRecordType As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGFeCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGOutlayCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGVatCode As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGNarrative As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGNetValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGOriginalValue As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colBGCGRecordID As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents gBillingGuideCompOverviewView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' The combined totals cover fees, outlay and the grand total only. Unlike the
    ''' single-matter overview, there is no document total.
    ''' </summary>
    Friend WithEvents teCompTotalFees As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbCompTotalFees As System.Windows.Controls.TextBlock
    Friend WithEvents teCompTotalOutlay As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbCompTotalOutlay As System.Windows.Controls.TextBlock
    Friend WithEvents teCompTotalGrand As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents tbCompTotalGrand As System.Windows.Controls.TextBlock
    Friend WithEvents btnOkCompOverview As System.Windows.Controls.Button
    Friend WithEvents btnAddToInvoiceCompOverview As System.Windows.Controls.Button
    Friend WithEvents gPageDetails As System.Windows.Controls.Grid
    Friend WithEvents gItemGroupGroupAllDocuments As System.Windows.Controls.Grid
    Friend WithEvents gItemGroupGroupAllFeesAndOutlays As System.Windows.Controls.Grid
    Friend WithEvents gItemGroupDrillThrough As System.Windows.Controls.Grid
    ''' <summary>
    ''' The item menu has paired choices: one form acts on the selected items and the other on
    ''' all items.
    ''' </summary>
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
    ''' <summary>
    ''' Each print choice is a Grid with an image and a caption, named with matching _Img and
    ''' _Text suffixes.
    ''' </summary>
    Friend WithEvents poPrintBillingGuide As System.Windows.Controls.Primitives.Popup
    Friend WithEvents gPrintBillingGuide As System.Windows.Controls.Grid
    Friend WithEvents gBillingGuide As System.Windows.Controls.Grid
    Friend WithEvents dpPrintBillingGuide_Img As System.Windows.Controls.Image
    Friend WithEvents dpPrintBillingGuide_Text As System.Windows.Controls.TextBlock
    Friend WithEvents gBillingGuideByFE As System.Windows.Controls.Grid
    Friend WithEvents dpBillingGuideByFE_Img As System.Windows.Controls.Image
    Friend WithEvents dpBillingGuideByFE_Text As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Combined printing offers separate fees and outlay guides, with none for documents.
    ''' </summary>
    Friend WithEvents poPrintCompBillingGuide As System.Windows.Controls.Primitives.Popup
    Friend WithEvents gPrintCompBillingGuide As System.Windows.Controls.Grid
    Friend WithEvents gCompFeesBillingGuide As System.Windows.Controls.Grid
    Friend WithEvents dpCompFeesBillingGuide_Img As System.Windows.Controls.Image
    Friend WithEvents dpCompFeesBillingGuide_Text As System.Windows.Controls.TextBlock
    Friend WithEvents gCompOutlayBillingGuide As System.Windows.Controls.Grid
    Friend WithEvents dpCompOutlayBillingGuide_Img As System.Windows.Controls.Image
    Friend WithEvents dpCompOutlayBillingGuide_Text As System.Windows.Controls.TextBlock

End Class
