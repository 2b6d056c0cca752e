' Shows ledger rows of printed pages (page count, page size, colour, cost, invoice state) for the
' current matter or for all matters, in a DevExpress grid. The rows and the summary totals come
' from the server procedure FetchPrintLedger, which is called with small XML search documents.
' ReloadPage is the entry point: it hooks the matter selector, resets the row cap and sort,
' restores the grid view, then runs LoadData followed by LoadSummary. Matter switches, moves,
' deletes, write-offs and edits repeat that same pair afterwards. Selection changes feed
' CalculateSelectedSummary, which totals the pages and cost of the chosen rows by colour and size,
' and they also enable or disable the action buttons. Move, delete and write-off post record IDs
' to PrintLedgerFunctions only after CheckSelectedItems has refused any billed or invoiced rows.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports EvlavelData
Imports KHNetworkSecurity
Imports KHSkins
Imports KHWPFMatSearch

Public Class PrintLedgerPage
    Implements ICenterForm
    Implements IDisposable

#Region "Declarations"
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Taken from the main window's top bar on each visible reload and held so that its
    ''' NewMatterSelected handler can be detached later.
    ''' </summary>
    Private m_oMatterSelector As MatterSelector
    Private msCurrentMatterCode As String
    Private mbLoading As Boolean
    ''' <summary>
    ''' Shared by every instance, so once any page of this type has loaded, a pinned search view is
    ''' restored instead of the default one.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' "MATTER" limits both queries to the current matter's code, while "FULL" sends an empty
    ''' matter attribute. SetLedgerType keeps the value to one of these two.
    ''' </summary>
    Private LedgerType As String = "MATTER"
    ''' <summary>
    ''' The sort column and direction are sent to the server as sortby and sortorder. They are
    ''' refreshed from the grid's first SortInfo entry and toggled by header clicks in
    ''' FindSortOrder.
    ''' </summary>
    Private sSortField As String = "RecordID"
    Private sSortOrder As String = "ASC"
    ''' <summary>
    ''' Stays False until the first LoadData reaches its end without an exception. Until then,
    ''' selection events and header clicks do nothing.
    ''' </summary>
    Private finishedLoading As Boolean = False
    ''' <summary>
    ''' The row cap, sent as maxresult. It is 2000 by default and after each ResetPage;
    ''' btnLoadAll_Click raises it to 10000000.
    ''' </summary>
    Private mnMaxResult As Integer = 2000
    ''' <summary>
    ''' The total row count reported by the summary query. It is compared with the cap to decide
    ''' whether the load-all row and its button are shown.
    ''' </summary>
    Private mnTotalRecords As Integer = 0
#End Region

#Region "Standard Form Methods"
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Access rules are applied only while the page is visible; a page in any other state is
        ' left as it is.
        If Me.Visibility = Visibility.Visible Then
            CurrentUser.SetControlAccess(Me)
        End If
    End Sub
    ''' <summary>
    ''' Serves as both the load path and the unload path, chosen by Visibility. A visible page is
    ''' rebuilt from the server; any other state clears the grid and detaches the matter handler.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Me.Visibility = Visibility.Visible Then
            msCurrentMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
            m_oMatterSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
            ' Any failure while wiring the handler is swallowed, so the page still loads its data
            ' without a working selector.
            Try
                If m_oMatterSelector IsNot Nothing Then
                    ' Any handler from an earlier reload is removed first, so only one is attached.
                    ' It is also removed whenever the page is hidden or disposed.
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try

            ' ResetPage clears the rows and restores the 2000-row cap before the new query, so an
            ' earlier load-all does not carry over.
            ResetPage()

            ' Each column is made unfocusable and given a control name derived from its field
            ' name. A column that throws is skipped.
            For Each oField As GridColumn In dxgPrintLedger.Columns
                Try
                    oField.AllowFocus = False
                    oField.Name = Globals.MakeFieldNameValid(oField.FieldName)
                Catch : End Try
            Next

            ' The search text is cleared before the view is chosen, so only a pinned view brings a
            ' search back.
            dxgPrintLedger_Search.txtSearch.Text = ""
            dxgPrintLedger.View.SearchString = ""
            ' A stored view is restored only when a page has loaded before and the search panel is
            ' pinned. A first load or an unpinned panel always starts from the default view.
            If bLoadedBefore And dxgPrintLedger_Search.Pinned Then
                dxgPrintLedger_Search.SetCurrentView()
            Else
                dxgPrintLedger_Search.SetDefaultView()
            End If

            ' The sort is read again after the view is applied, because applying a view may change
            ' the grid's sort, and this later reading is the one sent to the server. For example,
            ' a view sorted descending on Cost gives sSortField "Cost" and sSortOrder "DESC". With
            ' no sort info, the previous values stay.
            If dxgPrintLedger.SortInfo IsNot Nothing AndAlso dxgPrintLedger.SortInfo.Count > 0 Then
                If Not String.IsNullOrEmpty(dxgPrintLedger.SortInfo(0).FieldName) Then
                    sSortField = dxgPrintLedger.SortInfo(0).FieldName
                End If
                If dxgPrintLedger.SortInfo(0).SortOrder = ListSortDirection.Ascending Then
                    sSortOrder = "ASC"
                Else
                    sSortOrder = "DESC"
                End If
            End If

            ' Rows are fetched before the summary because LoadSummary starts by totalling the grid
            ' selection, which LoadData has just cleared.
            LoadData(mnMaxResult)
            LoadSummary()

            ' Making the first column current and then clearing it, together with the current
            ' item, leaves no current cell or row after the load.
            dxgPrintLedger.CurrentColumn = dxgPrintLedger.Columns(0)
            dxgPrintLedger.CurrentColumn = Nothing
            dxgPrintLedger.CurrentItem = Nothing

            bLoadedBefore = True
            ' The view as applied is recorded here, and again when the page is collapsed.
            dxgPrintLedger_Search.StoreCurrentView()

        Else
            ' On the hidden path the rows are released and the matter handler is detached, so a
            ' hidden page holds no data and does not reload on matter changes.
            dxgPrintLedger.ItemsSource = Nothing
            Try
                If m_oMatterSelector IsNot Nothing Then
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try
            m_oMatterSelector = Nothing
        End If
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The value is trimmed and upper-cased, and anything other than MATTER or FULL falls back to
    ''' MATTER. For example, " full " becomes "FULL" and "client" becomes "MATTER". The new type
    ''' takes effect on the next LoadData and LoadSummary.
    ''' </summary>
    Public Sub SetLedgerType(ByVal _Type As String)
        _Type = _Type.Trim.ToUpper
        If _Type <> "MATTER" And _Type <> "FULL" Then
            LedgerType = "MATTER"
        Else
            LedgerType = _Type
        End If
    End Sub

    Public Sub New()
        ' Components are created and wired only when the page starts visible. The search control
        ' receives the grid and this page as its owner, and Edit is enabled only for users who may
        ' maintain document reproduction.
        If Me.Visibility = Visibility.Visible Then
            ' This call is required by the designer.
            InitializeComponent()

            dxgPrintLedger_Search.oGrid = dxgPrintLedger
            dxgPrintLedger_Search.oOwner = Me
            bEdit.IsEnabled = Globals.CanMaintainDocumentReproduction
        End If
    End Sub

    ''' <summary>
    ''' Builds one search element whose attributes carry the query and passes its OuterXml to
    ''' FetchPrintLedger. For a matter ledger with the default sort, matter is the current matter
    ''' code, search is the search box text, maxresult is "2000", sortby is "RecordID" and sortorder
    ''' is "ASC".
    ''' </summary>
    Public Sub LoadData(ByVal nMaxResult As Integer)
        If Me.Visibility = Visibility.Visible Then
            Try
                BusyOrNot.SetBusy()

                Dim doc As New Xml.XmlDocument
                Dim root As Xml.XmlNode = doc.CreateElement("search")
                doc.AppendChild(root)

                Dim nAttr As Xml.XmlAttribute

                nAttr = doc.CreateAttribute("matter")
                ' For a FULL ledger the matter attribute is still sent, but with no value.
                If LedgerType = "MATTER" Then
                    nAttr.Value = Globals.oMainWindow.moCurrentMatter.MatterCode
                End If
                root.Attributes.SetNamedItem(nAttr)

                nAttr = doc.CreateAttribute("search")
                nAttr.Value = dxgPrintLedger_Search.txtSearch.Text
                root.Attributes.SetNamedItem(nAttr)

                nAttr = doc.CreateAttribute("maxresult")
                ' Callers pass mnMaxResult, so this is either 2000 or, after load-all, 10000000.
                nAttr.Value = nMaxResult.ToString()
                root.Attributes.SetNamedItem(nAttr)

                ' sortorder is added only together with sortby. An empty sort field, which a
                ' header click on a column without a field name produces, sends neither attribute.
                If Not String.IsNullOrEmpty(sSortField) Then
                    nAttr = doc.CreateAttribute("sortby")
                    nAttr.Value = sSortField
                    root.Attributes.SetNamedItem(nAttr)

                    If Not String.IsNullOrEmpty(sSortOrder) Then
                        nAttr = doc.CreateAttribute("sortorder")
                        nAttr.Value = sSortOrder
                        root.Attributes.SetNamedItem(nAttr)
                    End If
                End If

                Dim ds As New DataSet

                ' Only the first table of the result is used. A Nothing result, or one with no
                ' tables, leaves the previous ItemsSource in place.
                ds = DBCode.FillDataSetWithoutTransactionStayConnected("FetchPrintLedger", {doc.OuterXml})
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        ' When the fetch returns no rows, ItemsSource is cleared so no stale rows
                        ' remain.
                        If ds.Tables(0).Rows.Count > 0 Then
                            dxgPrintLedger.ItemsSource = ds.Tables(0)
                        Else
                            dxgPrintLedger.ItemsSource = Nothing
                        End If
                    End If
                End If

                ' Set even when the result was empty, but skipped when an exception is thrown
                ' above, since the Catch only logs.
                finishedLoading = True
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
            ' The selection is cleared after every load, whether it succeeded or failed, so the
            ' selected totals and button states start from an empty selection.
            dxgPrintLedger.UnselectAll()
        End If
    End Sub

    ''' <summary>
    ''' A two-part refresh. First come the selected-row totals from the grid. Then come the
    ''' whole-ledger totals from FetchPrintLedger, called with function SUMMARY and the same matter
    ''' rule as LoadData, but without search text, cap or sort. Only the first row of the first
    ''' table is read.
    ''' </summary>
    Public Sub LoadSummary()
        If Me.Visibility = Visibility.Visible Then
            Try
                BusyOrNot.SetBusy()

                ' The selected totals come first, so they are recalculated even when the server
                ' call then fails.
                CalculateSelectedSummary()

                Dim doc As New Xml.XmlDocument
                Dim root As Xml.XmlNode = doc.CreateElement("search")
                doc.AppendChild(root)

                Dim nAttr As Xml.XmlAttribute

                nAttr = doc.CreateAttribute("function")
                nAttr.Value = "SUMMARY"
                root.Attributes.SetNamedItem(nAttr)

                nAttr = doc.CreateAttribute("matter")
                If LedgerType = "MATTER" Then
                    nAttr.Value = Globals.oMainWindow.moCurrentMatter.MatterCode
                End If
                root.Attributes.SetNamedItem(nAttr)

                Dim ds As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("FetchPrintLedger", {doc.OuterXml})
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then

                            ' Money uses a two-section format: a positive value shows as 1,234.50,
                            ' and a negative value shows in brackets without a sign, so -12.3
                            ' becomes (12.30).
                            tbUnbilledValue.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("UnbilledValue"))
                            tbBilledValue.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("BilledValue"))
                            tbWriteOffValue.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("WriteOffValue"))
                            tbTotalValue.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("TotalValue"))

                            ' Page counts are assigned to Text unformatted, relying on VB's
                            ' implicit conversion of the column value to String.
                            tbTotalBWA4.Text = ds.Tables(0).Rows(0)("BWA4")
                            tbTotalBWA3.Text = ds.Tables(0).Rows(0)("BWA3")
                            tbTotalBWLetter.Text = ds.Tables(0).Rows(0)("BWLetter")
                            tbTotalBWOther.Text = ds.Tables(0).Rows(0)("BWOther")
                            tbTotalBWTotal.Text = ds.Tables(0).Rows(0)("BWTotal")

                            tbTotalColourA4.Text = ds.Tables(0).Rows(0)("ColourA4")
                            tbTotalColourA3.Text = ds.Tables(0).Rows(0)("ColourA3")
                            tbTotalColourLetter.Text = ds.Tables(0).Rows(0)("ColourLetter")
                            tbTotalColourOther.Text = ds.Tables(0).Rows(0)("ColourOther")
                            tbTotalColourTotal.Text = ds.Tables(0).Rows(0)("ColourTotal")

                            tbTotalBWA4Cost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("BWA4Cost"))
                            tbTotalBWA3Cost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("BWA3Cost"))
                            tbTotalBWLetterCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("BWLetterCost"))
                            tbTotalBWOtherCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("BWOtherCost"))
                            tbTotalBWTotalCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("BWTotalCost"))

                            tbTotalColourA4Cost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("ColourA4Cost"))
                            tbTotalColourA3Cost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("ColourA3Cost"))
                            tbTotalColourLetterCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("ColourLetterCost"))
                            tbTotalColourOtherCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("ColourOtherCost"))
                            tbTotalColourTotalCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("ColourTotalCost"))

                            tbProfitLossValue.Text = String.Format("{0:#,##0.00;(#,##0.00)}", ds.Tables(0).Rows(0)("ProfitLoss"))
                            ' A negative ProfitLoss turns the text red. Otherwise ClearValue drops
                            ' the local brush so the styled or inherited colour returns, rather
                            ' than the red left by an earlier load.
                            If ds.Tables(0).Rows(0)("ProfitLoss") < 0 Then
                                tbProfitLossValue.Foreground = Brushes.Red
                            Else
                                tbProfitLossValue.ClearValue(System.Windows.Controls.TextBlock.ForegroundProperty)
                            End If

                            ' A total below the cap means every row already fits, so the load-all
                            ' row is hidden and its button disabled. For example, a Total of 1500
                            ' with a cap of 2000 hides it, while 2000 or more shows it. After
                            ' load-all the cap is 10000000, so later summaries keep it hidden
                            ' until ResetPage restores 2000.
                            mnTotalRecords = Convert.ToInt32(ds.Tables(0).Rows(0)("Total"))
                            If mnTotalRecords < mnMaxResult Then
                                gRowInfo.Visibility = Windows.Visibility.Collapsed
                                btnLoadAll.IsEnabled = False
                            Else
                                gRowInfo.Visibility = Windows.Visibility.Visible
                                btnLoadAll.IsEnabled = True
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' FileType selects the format: 0 is PDF, 1 is text, 2 is RTF and 3 is Excel. Any other value
    ''' shows the dialog without a filter and exports nothing. Cancelling the dialog skips
    ''' everything that follows.
    ''' </summary>
    Public Sub SaveFile(ByVal FileType As Integer)
        Try
            Dim oSaveFileDialog As New System.Windows.Forms.SaveFileDialog
            ' FilterIndex 2 picks a real entry only for Excel, where it preselects the second
            ' filter, xlsx. The other formats offer a single filter.
            oSaveFileDialog.FilterIndex = 2
            oSaveFileDialog.RestoreDirectory = True

            Select Case FileType
                Case 0
                    oSaveFileDialog.Filter = "PDF Files|*.pdf"
                Case 1
                    oSaveFileDialog.Filter = "TEXT Files|*.txt"
                Case 2
                    oSaveFileDialog.Filter = "RTF Files|*.rtf"
                Case 3
                    oSaveFileDialog.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select

            ' The dialog is shown owned by this page's window through a Win32 wrapper.
            If oSaveFileDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = System.Windows.Forms.DialogResult.OK Then
                ' AllowBestFit is on only for the length of the export; both the success path and
                ' the Catch turn it off again.
                PrintLedgerView.AllowBestFit = True

                Dim FileName As String = ""
                FileName = oSaveFileDialog.FileName

                Select Case FileType
                    Case 0
                        ' PDF and RTF go through a printable link set to landscape B4 and scaled
                        ' to one page wide. CreateDocument must run before the export call.
                        Dim PDFlink = New PrintableControlLink(PrintLedgerView)
                        PDFlink.Landscape = True
                        PDFlink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        PDFlink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        PDFlink.CreateDocument()
                        PDFlink.ExportToPdf(FileName)
                    Case 1
                        PrintLedgerView.ExportToText(FileName)
                    Case 2
                        Dim RTFlink = New PrintableControlLink(PrintLedgerView)
                        RTFlink.Landscape = True
                        RTFlink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        RTFlink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        RTFlink.CreateDocument()
                        RTFlink.ExportToRtf(FileName)
                    Case 3
                        ' The extension is the text after the last dot and is compared
                        ' without regard to case. For example, "ledger.v2.XLS" gives "xls", while any
                        ' other ending goes to xlsx.
                        Dim sTemp() As String = FileName.Split(CChar("."))
                        If sTemp(sTemp.Length - 1).ToLower = "xls" Then
                            PrintLedgerView.ExportToXls(FileName)
                        Else
                            PrintLedgerView.ExportToXlsx(FileName)
                        End If
                End Select

                ' After the export, the file is opened with its associated program if it exists.
                If NetworkSecurity.FileExists(FileName.Trim) Then
                    Process.Start(FileName)
                End If

                PrintLedgerView.AllowBestFit = False

            End If

            oSaveFileDialog = Nothing

        Catch ex As Exception
            ' Any failure in the dialog or the export resets best fit and shows the cannot-create
            ' message with a single OK button.
            PrintLedgerView.AllowBestFit = False
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(
                System.Windows.Window.GetWindow(Me),
                ResCode.GetResourceString("FileCannotCreate"),
                ResCode.GetResourceString("TimeLedger"),
                MessageDialog.IconType.Question,
                oButtons, Nothing, 1)
            oButtons = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the 20 selected-row totals from zero. For each selected row it reads IsColour,
    ''' PageSize, NumPages and Cost, then adds the pages and cost to one size box and to the total
    ''' box of the colour set or the black-and-white set. The running sums live in the text boxes
    ''' themselves and are parsed back on each addition.
    ''' </summary>
    Public Sub CalculateSelectedSummary()
        ResetSelectedSummary()
        Dim selectedItems() As Integer = dxgPrintLedger.GetSelectedRowHandles()
        For Each nSelectedRow As Integer In selectedItems
            Dim bIsColour As Boolean = False
            Dim sSize As String = "other"
            Dim nPageCount As Integer = 0
            Dim nCost As Decimal = 0

            ' Each cell is used only when it is neither DBNull nor String.Empty. Otherwise the
            ' defaults stand: black-and-white, size "other", 0 pages and cost 0.
            If Not IsDBNull(dxgPrintLedger.GetCellValue(nSelectedRow, "IsColour")) Then
                If (dxgPrintLedger.GetCellValue(nSelectedRow, "IsColour") IsNot String.Empty) Then
                    ' "yes" in any letter case marks colour; every other text counts as
                    ' black-and-white.
                    If dxgPrintLedger.GetCellValue(nSelectedRow, "IsColour").ToString.ToLower = "yes" Then
                        bIsColour = True
                    End If
                End If
            End If

            If Not IsDBNull(dxgPrintLedger.GetCellValue(nSelectedRow, "PageSize")) Then
                If (dxgPrintLedger.GetCellValue(nSelectedRow, "PageSize") IsNot String.Empty) Then
                    ' The size is lower-cased, so "A4" matches "a4". Anything other than a4, a3 or
                    ' letter is counted under other.
                    sSize = dxgPrintLedger.GetCellValue(nSelectedRow, "PageSize").ToString.ToLower
                End If
            End If

            If Not IsDBNull(dxgPrintLedger.GetCellValue(nSelectedRow, "NumPages")) Then
                If (dxgPrintLedger.GetCellValue(nSelectedRow, "NumPages") IsNot String.Empty) Then
                    nPageCount = Convert.ToInt32(dxgPrintLedger.GetCellValue(nSelectedRow, "NumPages"))
                End If
            End If

            If Not IsDBNull(dxgPrintLedger.GetCellValue(nSelectedRow, "Cost")) Then
                If (dxgPrintLedger.GetCellValue(nSelectedRow, "Cost") IsNot String.Empty) Then
                    nCost = Convert.ToDecimal(dxgPrintLedger.GetCellValue(nSelectedRow, "Cost"))
                End If
            End If

            ' Example: two selected colour rows, an A4 row with 3 pages costing 1.50 and an A3 row
            ' with 2 pages costing 0.75. They give ColourA4 3 and 1.50, ColourA3 2 and 0.75, and
            ' ColourTotal 5 and 2.25.
            If bIsColour Then
                Select Case sSize
                    Case "a4"
                        tbSelectedColourA4.Text = (Convert.ToInt32(tbSelectedColourA4.Text) + nPageCount).ToString
                        tbSelectedColourA4Cost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedColourA4Cost.Text) + nCost)
                    Case "a3"
                        tbSelectedColourA3.Text = (Convert.ToInt32(tbSelectedColourA3.Text) + nPageCount).ToString
                        tbSelectedColourA3Cost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedColourA3Cost.Text) + nCost)
                    Case "letter"
                        tbSelectedColourLetter.Text = (Convert.ToInt32(tbSelectedColourLetter.Text) + nPageCount).ToString
                        tbSelectedColourLetterCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedColourLetterCost.Text) + nCost)
                    Case Else
                        tbSelectedColourOther.Text = (Convert.ToInt32(tbSelectedColourOther.Text) + nPageCount).ToString
                        tbSelectedColourOtherCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedColourOtherCost.Text) + nCost)
                End Select
                tbSelectedColourTotal.Text = (Convert.ToInt32(tbSelectedColourTotal.Text) + nPageCount).ToString
                tbSelectedColourTotalCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedColourTotalCost.Text) + nCost)
            Else
                Select Case sSize
                    Case "a4"
                        tbSelectedBWA4.Text = (Convert.ToInt32(tbSelectedBWA4.Text) + nPageCount).ToString
                        tbSelectedBWA4Cost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedBWA4Cost.Text) + nCost)
                    Case "a3"
                        tbSelectedBWA3.Text = (Convert.ToInt32(tbSelectedBWA3.Text) + nPageCount).ToString
                        tbSelectedBWA3Cost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedBWA3Cost.Text) + nCost)
                    Case "letter"
                        tbSelectedBWLetter.Text = (Convert.ToInt32(tbSelectedBWLetter.Text) + nPageCount).ToString
                        tbSelectedBWLetterCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedBWLetterCost.Text) + nCost)
                    Case Else
                        tbSelectedBWOther.Text = (Convert.ToInt32(tbSelectedBWOther.Text) + nPageCount).ToString
                        tbSelectedBWOtherCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedBWOtherCost.Text) + nCost)
                End Select
                tbSelectedBWTotal.Text = (Convert.ToInt32(tbSelectedBWTotal.Text) + nPageCount).ToString
                tbSelectedBWTotalCost.Text = String.Format("{0:#,##0.00;(#,##0.00)}", Convert.ToDecimal(tbSelectedBWTotalCost.Text) + nCost)
            End If
        Next
    End Sub

    ''' <summary>
    ''' These zeros are the starting values that CalculateSelectedSummary parses and adds to, so
    ''' they must be set before it sums.
    ''' </summary>
    Public Sub ResetSelectedSummary() 'setting totals on the selected items to 0
        tbSelectedBWA4.Text = "0"
        tbSelectedBWA3.Text = "0"
        tbSelectedBWLetter.Text = "0"
        tbSelectedBWOther.Text = "0"
        tbSelectedBWTotal.Text = "0"
        tbSelectedColourA4.Text = "0"
        tbSelectedColourA3.Text = "0"
        tbSelectedColourLetter.Text = "0"
        tbSelectedColourOther.Text = "0"
        tbSelectedColourTotal.Text = "0"

        tbSelectedBWA4Cost.Text = "0.00"
        tbSelectedBWA3Cost.Text = "0.00"
        tbSelectedBWLetterCost.Text = "0.00"
        tbSelectedBWOtherCost.Text = "0.00"
        tbSelectedBWTotalCost.Text = "0.00"
        tbSelectedColourA4Cost.Text = "0.00"
        tbSelectedColourA3Cost.Text = "0.00"
        tbSelectedColourLetterCost.Text = "0.00"
        tbSelectedColourOtherCost.Text = "0.00"
        tbSelectedColourTotalCost.Text = "0.00"
    End Sub

    ''' <summary>
    ''' Finds the first visible data row whose trimmed RecordID text equals RecordID, skipping group
    ''' rows, then makes it the only selected and focused row. With no source, no rows or no match,
    ''' the selection is left alone. Only visible rows are searched.
    ''' </summary>
    Public Sub SelectItem(ByVal RecordID As String)
        If dxgPrintLedger.ItemsSource IsNot Nothing Then
            If dxgPrintLedger.VisibleRowCount <> 0 Then
                Dim idx As Integer = 0
                Dim bFound As Boolean = False
                Dim nHandle As Integer = 0
                For idx = 0 To dxgPrintLedger.VisibleRowCount - 1
                    nHandle = dxgPrintLedger.GetRowHandleByVisibleIndex(idx)
                    If Not dxgPrintLedger.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(dxgPrintLedger.GetCellValue(nHandle, "RecordID")).Trim = RecordID Then
                        bFound = True
                        Exit For
                    End If
                Next

                If bFound Then
                    ' Selected items are removed from the front one by one until none remain, so
                    ' the match ends up as the single selection.
                    While dxgPrintLedger.SelectedItems.Count > 0
                        dxgPrintLedger.SelectedItems.Remove(dxgPrintLedger.SelectedItems(0))
                    End While
                    dxgPrintLedger.SelectItem(nHandle)
                    dxgPrintLedger.View.Focus()
                    dxgPrintLedger.View.FocusedRowHandle = nHandle
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' action is trimmed and lower-cased; only delete and writeoff act, and anything else returns
    ''' silently. After the checks and a Yes answer, the method sends one data element to
    ''' PrintLedgerFunctions, then reloads rows and summary. That element holds function DELETE or
    ''' WRITEOFF, the current handler, and one record child per RecordID.
    ''' </summary>
    Public Sub DeleteWriteOffItems(ByVal action As String)
        action = action.Trim.ToLower

        Try
            If action = "delete" Or action = "writeoff" Then
                ' CheckSelectedItems gives Nothing when a row is billed or invoiced, and an empty
                ' list when nothing is selected; both cases end here.
                Dim oRecords As List(Of Integer) = CheckSelectedItems(action)
                If oRecords Is Nothing Then Exit Sub
                If oRecords.Count < 1 Then Exit Sub

                Dim sMessageText As String = "Error finding message text. Please contant Evlavel support."
                If action = "delete" Then
                    sMessageText = ResCode.GetResourceString("PrintLedgerDelete")
                ElseIf action = "writeoff" Then
                    sMessageText = ResCode.GetResourceString("PrintLedgerWriteOff")
                End If

                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                oButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                Dim result As Integer = Globals.ShowMessage(
                    System.Windows.Window.GetWindow(Me),
                    sMessageText,
                    ResCode.GetResourceString("PrintLedger"),
                    MessageDialog.IconType.Question,
                    oButtons, Nothing, 1)

                ' A result of 2, with the buttons listed Yes then No, ends the action without
                ' changes.
                If result = 2 Then
                    Exit Sub
                End If

                BusyOrNot.SetBusy()
                Dim docMove As New Xml.XmlDocument
                Dim rootMove As Xml.XmlElement = docMove.CreateElement("data")
                Dim nAttr As Xml.XmlAttribute

                nAttr = docMove.CreateAttribute("function")
                nAttr.Value = action.ToUpper
                rootMove.Attributes.SetNamedItem(nAttr)

                nAttr = docMove.CreateAttribute("who")
                nAttr.Value = CurrentUser.msCurrentHandler
                rootMove.Attributes.SetNamedItem(nAttr)

                For Each selectedRow As Integer In dxgPrintLedger.GetSelectedRowHandles()
                    ' Only rows whose InvoiceNo is 0 are written as records. CheckSelectedItems
                    ' has already stopped the action if any InvoiceNo is above 0.
                    If Not (dxgPrintLedger.GetCellValue(selectedRow, "InvoiceNo") <> 0) Then
                        Dim nodeMove As Xml.XmlNode = docMove.CreateElement("record")
                        nodeMove.InnerText = dxgPrintLedger.GetCellValue(selectedRow, "RecordID").ToString
                        rootMove.AppendChild(nodeMove)
                    End If
                Next
                docMove.AppendChild(rootMove)
                ' The returned data set is not read; the reload that follows shows the outcome.
                DBCode.FillDataSetWithoutTransactionStayConnected("PrintLedgerFunctions", {docMove.OuterXml})

                Me.LoadData(mnMaxResult)
                Me.LoadSummary()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Edits exactly one selected row: any other count, or a row refused by the check, does
    ''' nothing. Rows and summary are reloaded and the row reselected only when the dialog returns
    ''' True.
    ''' </summary>
    Public Sub EditItem()
        Dim FileMan As ManagePrintLedgerWindow = Nothing
        Try
            Dim oRecords As List(Of Integer) = CheckSelectedItems("edit")
            If oRecords Is Nothing Then Exit Sub
            If oRecords.Count <> 1 Then Exit Sub

            ' oRecords holds grid row handles, so the handle is used to read the RecordID cell.
            ' That value goes to the window and later to SelectItem.
            Dim RecordID As Integer = dxgPrintLedger.GetCellValue(oRecords.Item(0), "RecordID")
            FileMan = New ManagePrintLedgerWindow(RecordID)
            FileMan.Owner = Window.GetWindow(Me)

            ' ShowDialog returns a nullable Boolean, and both False and Nothing skip the reload.
            If FileMan.ShowDialog Then
                Me.LoadData(mnMaxResult)
                Me.LoadSummary()
                Me.SelectItem(RecordID)
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        Finally
            If FileMan IsNot Nothing Then
                FileMan = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the selected row handles, or Nothing after an error message when any selected row
    ''' has InvoiceNo above 0 or IncludedInInvoice "yes". Within each row, billed is checked before
    ''' invoiced, and the first failing row decides the reason. An empty selection gives an empty
    ''' list. On an exception, the error is logged and the list as built so far is returned, which
    ''' is Nothing if reading the selection failed.
    ''' </summary>
    Public Function CheckSelectedItems(ByVal sAction As String) As List(Of Integer)
        Dim oRowsSelected As List(Of Integer) = Nothing
        Try
            oRowsSelected = dxgPrintLedger.GetSelectedRowHandles.ToList
            Dim sFail As String = ""
            For Each nRow As Integer In oRowsSelected
                If dxgPrintLedger.GetCellValue(nRow, "InvoiceNo") > 0 Then
                    sFail = "billed"
                    Exit For
                End If

                If dxgPrintLedger.GetCellValue(nRow, "IncludedInInvoice").ToString.Trim.ToLower = "yes" Then
                    sFail = "included in an invoice"
                    Exit For
                End If
            Next
            If sFail <> "" Then
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(
                    System.Windows.Window.GetWindow(Me),
                    ResCode.GetResourceString("PrintLedgerOperationError", sAction, sFail),
                    ResCode.GetResourceString("PrintLedger"),
                    MessageDialog.IconType.Critical,
                    oButtons, Nothing, 1)
                Return Nothing
            End If

            Return oRowsSelected

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return oRowsSelected
    End Function

    ''' <summary>
    ''' Moves the selected rows to another matter chosen through the matter search. Nothing happens
    ''' when the check refuses, nothing is selected, no matter or an empty code comes back, or the
    ''' answer is 2.
    ''' </summary>
    Public Sub MoveItems()
        Try
            Dim oRecords As List(Of Integer) = CheckSelectedItems("move")
            If oRecords Is Nothing Then Exit Sub
            If oRecords.Count < 1 Then Exit Sub

            Dim oMatterSearchResult As MatterListEntry = Nothing
            ' The chosen matter comes back in oMatterSearchResult; if it stays Nothing, there is
            ' no target and the move stops.
            Globals.DoMatterSearch(System.Windows.Window.GetWindow(Me), oMatterSearchResult)

            If oMatterSearchResult IsNot Nothing AndAlso oMatterSearchResult.Matter.Length > 0 Then

                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                oButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                Dim result As Integer = Globals.ShowMessage(
                    System.Windows.Window.GetWindow(Me),
                    ResCode.GetResourceString("PrintLedgerMove",
                                              oMatterSearchResult.Matter),
                    ResCode.GetResourceString("PrintLedger"),
                    MessageDialog.IconType.Question,
                    oButtons, Nothing, 1)

                If result = 2 Then
                    Exit Sub
                End If

                BusyOrNot.SetBusy()
                Dim docMove As New Xml.XmlDocument
                Dim rootMove As Xml.XmlElement = docMove.CreateElement("data")

                Dim nAttr As Xml.XmlAttribute

                nAttr = docMove.CreateAttribute("function")
                nAttr.Value = "MOVE"
                rootMove.Attributes.SetNamedItem(nAttr)

                ' tomatter carries the chosen matter code, and who carries the current handler, as
                ' in delete and write-off.
                nAttr = docMove.CreateAttribute("tomatter")
                nAttr.Value = oMatterSearchResult.Matter
                rootMove.Attributes.SetNamedItem(nAttr)

                nAttr = docMove.CreateAttribute("who")
                nAttr.Value = CurrentUser.msCurrentHandler
                rootMove.Attributes.SetNamedItem(nAttr)

                ' Unlike delete and write-off, every selected row is sent without an InvoiceNo
                ' filter, because the check has already refused any billed or invoiced row.
                For Each selectedRow As Integer In oRecords
                    Dim nodeMove As Xml.XmlNode = docMove.CreateElement("record")
                    nodeMove.InnerText = dxgPrintLedger.GetCellValue(selectedRow, "RecordID").ToString
                    rootMove.AppendChild(nodeMove)
                Next

                docMove.AppendChild(rootMove)

                DBCode.FillDataSetWithoutTransactionStayConnected("PrintLedgerFunctions", {docMove.OuterXml})
                Me.LoadData(mnMaxResult)
                Me.LoadSummary()
            End If
            oMatterSearchResult = Nothing

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the 2000-row cap, drops the rows, and copies the grid's first sort column and
    ''' direction into the sort fields. With no sort info, the last values stay.
    ''' </summary>
    Public Sub ResetPage()
        mnMaxResult = 2000
        dxgPrintLedger.ItemsSource = Nothing

        If dxgPrintLedger.SortInfo IsNot Nothing AndAlso dxgPrintLedger.SortInfo.Count > 0 Then
            If Not String.IsNullOrEmpty(dxgPrintLedger.SortInfo(0).FieldName) Then
                sSortField = dxgPrintLedger.SortInfo(0).FieldName
            End If
            If dxgPrintLedger.SortInfo(0).SortOrder = ListSortDirection.Ascending Then
                sSortOrder = "ASC"
            Else
                sSortOrder = "DESC"
            End If
        End If
    End Sub
#End Region

#Region "Event Methods"
    ''' <summary>
    ''' Reacts to a matter change only while the selector is held and the page is visible. It runs
    ''' the global matter-change step, resets the page, then reloads rows and summary. The second
    ''' visibility check skips the reload if the page stopped being visible during that step.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String)
        If m_oMatterSelector IsNot Nothing Then
            If Me.Visibility = Visibility.Visible Then
                Globals.NewMatterSelected()
                Me.ResetPage()
                If Me.Visibility = Visibility.Visible Then
                    LoadData(mnMaxResult)
                    LoadSummary()
                End If
            End If
        End If
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

    Private Sub bMove_Click(sender As Object, e As RoutedEventArgs) Handles bMove.ItemClick
        MoveItems()
    End Sub

    Private Sub bDelete_ItemClick(sender As Object, e As RoutedEventArgs) Handles bDelete.ItemClick
        DeleteWriteOffItems("delete")
    End Sub

    Private Sub bWriteOff_ItemClick(sender As Object, e As RoutedEventArgs) Handles bWriteOff.ItemClick
        DeleteWriteOffItems("writeoff")
    End Sub

    ''' <summary>
    ''' The selected totals are recalculated only after the first load has finished.
    ''' </summary>
    Private Sub dxgPrintLedger_SelectChanged() Handles dxgPrintLedger.CurrentItemChanged, dxgPrintLedger.SelectedItemChanged, dxgPrintLedger.SelectionChanged
        'This event has to trap all events for the last selected row to be removed, the current selected event and the unselect all event
        If finishedLoading Then
            CalculateSelectedSummary()
        End If
    End Sub

    Private Sub PrintLedgerView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles PrintLedgerView.RowDoubleClick
        EditItem()
    End Sub

    Private Sub bEdit_ItemClick(sender As Object, e As RoutedEventArgs) Handles bEdit.ItemClick
        EditItem()
    End Sub

    Private Sub bExportPDF_ItemClick(sender As Object, e As Bars.ItemClickEventArgs) Handles bExportPDF.ItemClick
        SaveFile(0)
    End Sub

    Private Sub bExportExcel_ItemClick(sender As Object, e As Bars.ItemClickEventArgs) Handles bExportExcel.ItemClick
        SaveFile(3)
    End Sub

    Private Sub bExportTxt_ItemClick(sender As Object, e As Bars.ItemClickEventArgs) Handles bExportTxt.ItemClick
        SaveFile(1)
    End Sub

    Private Sub bExportRTF_ItemClick(sender As Object, e As Bars.ItemClickEventArgs) Handles bExportRTF.ItemClick
        SaveFile(2)
    End Sub

    ''' <summary>
    ''' Only Collapsed triggers cleanup: the grid is emptied, the matter handler detached, the view
    ''' stored and a full garbage collection forced. A page set to Hidden keeps its rows.
    ''' </summary>
    Private Sub PrintLedgerPage_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.Visibility = Windows.Visibility.Collapsed Then
            If dxgPrintLedger IsNot Nothing Then
                dxgPrintLedger.ItemsSource = Nothing
            End If
            Try
                If m_oMatterSelector IsNot Nothing Then
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try
            m_oMatterSelector = Nothing
            dxgPrintLedger_Search.StoreCurrentView()
            GC.Collect()
        End If

    End Sub

    ''' <summary>
    ''' Raises the cap so the next query fetches every row, then hides the row-count panel here
    ''' because LoadSummary is not rerun. The cap stays raised for later sorts and searches until
    ''' ResetPage.
    ''' </summary>
    Private Sub btnLoadAll_Click()
        mnMaxResult = 10000000
        LoadData(mnMaxResult)
        gRowInfo.Visibility = Windows.Visibility.Collapsed
        btnLoadAll.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Move, Edit, Delete and Write-off are enabled only when no selected row has a nonzero
    ''' InvoiceNo or IncludedInInvoice "yes"; an empty selection also enables them. Edit
    ''' additionally needs the maintenance permission. Any read error disables all four.
    ''' </summary>
    Private Sub dxgPrintLedger_SelectedItemChanged(sender As Object, e As RoutedEventArgs) Handles dxgPrintLedger.SelectedItemChanged
        Dim shouldEnable As Boolean = True

        Try
            For Each nRow As Integer In dxgPrintLedger.GetSelectedRowHandles()
                If dxgPrintLedger.GetCellValue(nRow, "InvoiceNo") <> 0 Then
                    shouldEnable = False
                    Exit For
                End If
                If dxgPrintLedger.GetCellValue(nRow, "IncludedInInvoice").ToString.Trim.ToLower = "yes" Then
                    shouldEnable = False
                    Exit For
                End If
            Next

        Catch ex As Exception
            shouldEnable = False
            Application.LogHandledError(ex)
        End Try

        If Not shouldEnable Then
            bMove.IsEnabled = False
            bEdit.IsEnabled = False
            bDelete.IsEnabled = False
            bWriteOff.IsEnabled = False
        Else
            bMove.IsEnabled = True
            bEdit.IsEnabled = Globals.CanMaintainDocumentReproduction
            bDelete.IsEnabled = True
            bWriteOff.IsEnabled = True
        End If

    End Sub

    ' Calculating Running Balances columns of grid.
    Private Sub dxgPrintLedger_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs) Handles dxgPrintLedger.CustomUnboundColumnData
        CommonMethods.CalculatingGridRunningBalances(sender, e, dxgPrintLedger)
    End Sub
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by the first Dispose call, so later calls skip the cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The page is collapsed before the handler is detached and the references dropped. Each
        ' step has its own Try, so one failure does not stop the rest.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Me.Visibility = Windows.Visibility.Collapsed
                Catch
                End Try
                Try
                    If m_oMatterSelector IsNot Nothing Then
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try
                m_oMatterSelector = Nothing
                m_oME = Nothing
            End If
        End If
        ' Set outside the check, so it is also set when disposing is False.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Grid Sorting"
    ''' <summary>
    ''' Clicking the same column flips the direction, while a different column starts ascending.
    ''' Example: from RecordID ASC, a click on RecordID gives DESC, then a click on Cost gives Cost
    ''' ASC. Does nothing before the first load.
    ''' </summary>
    Private Sub FindSortOrder(Optional ByVal sColumn As String = "")

        If finishedLoading AndAlso dxgPrintLedger IsNot Nothing Then
            If sColumn = sSortField Then
                If sSortOrder = "ASC" Then
                    sSortOrder = "DESC"
                Else
                    sSortOrder = "ASC"
                End If
            Else
                sSortField = sColumn
                sSortOrder = "ASC"
            End If
        End If

    End Sub

    ''' <summary>
    ''' The header-click path updates the sort fields from the clicked column, then refetches the
    ''' rows only, without the summary. With no event data or column, the query reruns with the
    ''' current sort. Before the first load nothing happens at all.
    ''' </summary>
    Private Sub TrySort(sender As Object, e As ColumnHeaderClickEventArgs)
        If finishedLoading AndAlso dxgPrintLedger IsNot Nothing Then
            If e IsNot Nothing AndAlso e.Column IsNot Nothing Then
                Dim sField As String = ""
                If Not String.IsNullOrEmpty(e.Column.FieldName) Then
                    sField = e.Column.FieldName
                End If
                FindSortOrder(sField)

            End If
            LoadData(mnMaxResult)
        End If
    End Sub

    ''' <summary>
    ''' Rows are refetched before the search control acts, so the current search box text reaches
    ''' the server query as the search attribute, within the current cap.
    ''' </summary>
    Private Sub dxgPrintLedger_Search_PreSearch() Handles dxgPrintLedger_Search.PreSearch
        LoadData(mnMaxResult)
    End Sub

#End Region

End Class
