' Shows and edits the debt ledger for the matter currently open in the main window: a header of
' debt figures, a grid of ledger rows, and buttons, context-menu items and double-click or Enter
' that open posting and editing dialogs. LoadCostingLedgerDetails is the central refresh: it fills
' the header from one query and then calls LoadGrid to rebind the rows, and every dialog that
' returns True calls it again. ReloadPage and the matter-selector handler apply the same
' closed-matter and feature-flag rules to the controls, and the selector subscription is added
' only while the page is visible and removed when it is hidden or disposed. The shared fields
' bLoadedBefore and msCurrentView carry the chosen grid view from one load, and from one page
' instance, to the next. Grid totals are custom summaries that leave out rows marked as bounced.
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Input
Imports DevExpress.Data
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports MessageBoxButton = System.Windows.MessageBoxButton

''' <summary>
''' Interaction logic for DebtLedgerPage.xaml
''' </summary>
Public Class DebtLedgerPage
    Implements ICenterForm
    Implements IDisposable

    ''' <summary>
    ''' Shared by every instance. It is False until one LoadGrid gets through its column setup, so
    ''' the first load applies the default grid view and every later load restores msCurrentView
    ''' instead.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' Shared view name. It is captured when the matter changes or a page is disposed, and LoadGrid
    ''' reapplies it once bLoadedBefore is True.
    ''' </summary>
    Private Shared msCurrentView As String = String.Empty

    ''' <summary>
    ''' Top-bar matter selector. ReloadPage sets it while the page is visible and clears it when the
    ''' page is hidden or disposed. A non-Nothing value is one of the conditions for reacting to
    ''' matter changes.
    ''' </summary>
    Dim m_oMatterSelector As MatterSelector
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Original debt text as last loaded from the database. The edit, save and cancel handlers
    ''' compare the editor's current text with it to decide whether anything has changed.
    ''' </summary>
    Dim OldDebtValue As String
    ''' <summary>
    ''' True when the next left-button release on the original debt editor should select all of its
    ''' text. LostFocus sets it back to True, so the first click after the editor regains focus
    ''' selects everything.
    ''' </summary>
    Private _GotFocus As Boolean = True
    ''' <summary>
    ''' Matter code loaded by the most recent ReloadPage on a visible page.
    ''' </summary>
    Private _CurrentMatterCode As String = ""

    ''' <summary>
    ''' Opens the cost dialog with 0, where Edit passes the focused row's posting reference. The
    ''' ledger reloads only if the dialog reports success, and any exception is logged without a
    ''' message to the user.
    ''' </summary>
    Public Sub DoPostCost()
        Try
            Dim oLaunch As DebtLedgerPostCostsDialog = New DebtLedgerPostCostsDialog(0)
            oLaunch.Owner = Window.GetWindow(Me)
            Dim result = oLaunch.ShowDialog()
            ' ShowDialog returns a nullable Boolean, so this test passes only when the dialog set
            ' DialogResult to True. Cancelling or closing the dialog leaves the grid as it was.
            If result = True Then
                LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A scalar statement runs with the matter code and current handler before the payment dialog
    ''' opens. Its result goes to the dialog as the regarding ID, together with the mode "ADD". The
    ''' statement runs whether or not the user later cancels the dialog.
    ''' </summary>
    Public Sub DoPostPayment()
        Try
            ' In VB the array bound is the upper index, so this holds two parameters, at indexes 0
            ' and 1.
            Dim oParam(1) As OleDbParameter
            oParam(0) = New OleDbParameter("@Mattercode", Globals.oMainWindow.moCurrentMatter.MatterCode)
            oParam(1) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            Dim sRegardingID = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DebtCreatePostPayment"), oParam, True)
            Dim oLaunch As PaymentDialog = New PaymentDialog(Me, Globals.oMainWindow.moCurrentMatter.MatterCode, sRegardingID, "ADD")
            oLaunch.Owner = Window.GetWindow(Me)
            Dim result = oLaunch.ShowDialog()
            If result = True Then
                LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as DoPostCost, but opens the interest dialog. A True result reloads
    ''' the header and the grid.
    ''' </summary>
    Public Sub DoPostInterest()
        Try
            Dim oLaunch As PostInterestDialog = New PostInterestDialog(0)
            oLaunch.Owner = Window.GetWindow(Me)
            Dim result = oLaunch.ShowDialog()
            If result = True Then
                LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshing here only reapplies the current user's control access to this page. No data is
    ''' reloaded.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' When visible: toggles the revenue-only controls, subscribes to the matter selector, loads
    ''' the ledger and applies the closed-matter and claim-system rules. When not visible:
    ''' unsubscribes and drops the selector. m_oMatterSelector_NewMatterSelected repeats the same
    ''' visibility rules, so the two must be changed together.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Visibility = Visibility.Visible Then

            If Globals.IsRevenueClient = True Then
                btnDebtDetails.Visibility = System.Windows.Visibility.Visible
                tbDebtDetails.Visibility = System.Windows.Visibility.Visible
            Else
                btnDebtDetails.Visibility = System.Windows.Visibility.Hidden
                tbDebtDetails.Visibility = System.Windows.Visibility.Hidden
            End If

            m_oMatterSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
            Try
                If Not m_oMatterSelector Is Nothing Then
                    ' Removing before adding keeps at most one subscription of this handler,
                    ' however often ReloadPage runs. RemoveHandler for a handler that is not
                    ' attached has no effect.
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try

            LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
            _CurrentMatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode

            ' On a closed matter the posting buttons are disabled and collapsed, the header and
            ' change/delete areas stop taking clicks and focus, and the grid menu items are
            ' hidden. Edit also returns early on a closed matter, which covers double-click and
            ' Enter.
            If Globals.oMainWindow.moCurrentMatter.Closed Then
                btn_PostPayment.IsEnabled = False
                btn_PostPayment.Visibility = Windows.Visibility.Collapsed

                btn_PostInterest.IsEnabled = False
                btn_PostInterest.Visibility = Windows.Visibility.Collapsed

                btn_PostCost.IsEnabled = False
                btn_PostCost.Visibility = Windows.Visibility.Collapsed

                gHeaderSection.IsHitTestVisible = False
                gHeaderSection.Focusable = False

                gChangeDeleteButtons.IsHitTestVisible = False
                gChangeDeleteButtons.Focusable = False

                gvPostPaymentMenu.IsVisible = False
                gvChangeMenu.IsVisible = False
                gvDeleteMenu.IsVisible = False
            Else
                btn_PostPayment.IsEnabled = True
                btn_PostPayment.Visibility = Windows.Visibility.Visible

                btn_PostInterest.IsEnabled = True
                btn_PostInterest.Visibility = Windows.Visibility.Visible

                btn_PostCost.IsEnabled = True
                btn_PostCost.Visibility = Windows.Visibility.Visible

                gHeaderSection.IsHitTestVisible = True
                gHeaderSection.Focusable = True

                gChangeDeleteButtons.IsHitTestVisible = True
                gChangeDeleteButtons.Focusable = True

                gvPostPaymentMenu.IsVisible = True
                gvChangeMenu.IsVisible = True
                gvDeleteMenu.IsVisible = True
            End If
            ' The pay-cost button depends only on the claim-system flag. It is not tied to whether
            ' the matter is closed.
            If Globals.ClaimSystemEnabled = True Then
                btn_PayCost.Visibility = Windows.Visibility.Visible
                btn_PayCost.IsEnabled = True
            Else
                btn_PayCost.Visibility = Windows.Visibility.Collapsed
                btn_PayCost.IsEnabled = False
            End If

        Else
            ' Unsubscribing while hidden stops matter selections from reloading a page that cannot
            ' be seen. The handler also checks visibility on its own.
            Try
                If Not m_oMatterSelector Is Nothing Then
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try

            m_oMatterSelector = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The interface requires this member; no timers are stopped here.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

    ''' <summary>
    ''' DorreRa.DebtLedgerPage.New
    ''' </summary>
    Public Sub New()
        ' Without a main window and a current matter, all the setup below is skipped: search
        ' wiring, the CurrentMatterChanged subscription and the total summaries.
        Me.InitializeComponent()
        If Not Globals.oMainWindow Is Nothing AndAlso Not Globals.oMainWindow.moCurrentMatter Is Nothing Then
            CostingLedgerGrid_Search.oGrid = CostingLedgerGrid
            CostingLedgerGrid_Search.oOwner = Me

            AddHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
            AddHandler lbl_OriginalDebtAmount.PreviewMouseLeftButtonUp, AddressOf txtedit_PreviewMouseLeftButtonUp

            ' Four Custom total summaries are added here, and CostingLedgerGrid_CustomSummary
            ' computes their values. The format shows negatives in parentheses: -1234.5 displays
            ' as (1,234.50) and 1234.5 as 1,234.50.
            Me.CostingLedgerGrid.TotalSummary.Add(New GridSummaryItem() With {.FieldName = "Payment", .SummaryType = SummaryItemType.Custom, .DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"})
            Me.CostingLedgerGrid.TotalSummary.Add(New GridSummaryItem() With {.FieldName = "Principal Paid", .SummaryType = SummaryItemType.Custom, .DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"})
            Me.CostingLedgerGrid.TotalSummary.Add(New GridSummaryItem() With {.FieldName = "Interest Paid", .SummaryType = SummaryItemType.Custom, .DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"})
            Me.CostingLedgerGrid.TotalSummary.Add(New GridSummaryItem() With {.FieldName = "Cost Paid", .SummaryType = SummaryItemType.Custom, .DisplayFormat = "###,###,###,##0.00;(###,###,###,##0.00)"})
        End If
    End Sub

    ''' <summary>
    ''' The first release after focus selects all the text and clears _GotFocus. After that, a
    ''' release selects all again only if some text is already selected; with no selection the caret
    ''' stays where it was clicked. New attaches this handler only to lbl_OriginalDebtAmount.
    ''' </summary>
    Private Sub txtedit_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        If _GotFocus Then
            TryCast(sender, TextEdit).SelectAll()
            _GotFocus = False
        Else
            If TryCast(sender, TextEdit).SelectionLength > 0 Then TryCast(sender, TextEdit).SelectAll() Else TryCast(sender, TextEdit).SelectionLength = 0
        End If
    End Sub

    ''' <summary>
    ''' Clears both the search box and the grid's search string, then saves the current view name
    ''' into the shared msCurrentView. It then forwards the new matter code to the selector handler,
    ''' but only when the page is visible and subscribed.
    ''' </summary>
    Private Sub CurrentMatterChanged()
        CostingLedgerGrid_Search.txtSearch.Text = ""
        CostingLedgerGrid.View.SearchString = ""
        ' The view is captured before any reload, so LoadGrid can restore it through SetView,
        ' because bLoadedBefore is already True by then.
        msCurrentView = CostingLedgerGrid_Search.GetViewName()
        CostingLedgerGrid_Search.StoreCurrentView()

        If Me.Visibility = Visibility.Visible Then
            If Not m_oMatterSelector Is Nothing Then
                m_oMatterSelector_NewMatterSelected(Globals.oMainWindow.moCurrentMatter.MatterCode)  ' Doing this prevents everything getting doubly selected.
            End If
        End If
    End Sub

    ''' <summary>
    ''' Acts only while the page is subscribed and visible. It tells Globals about the new matter
    ''' first, then loads the ledger for sMatterCode, then applies the same revenue, closed-matter
    ''' and claim-system rules as ReloadPage.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String)
        If Not m_oMatterSelector Is Nothing AndAlso Me.Visibility = Visibility.Visible Then
            Globals.NewMatterSelected()

            LoadCostingLedgerDetails(sMatterCode)
            If Globals.IsRevenueClient = True Then
                btnDebtDetails.Visibility = System.Windows.Visibility.Visible
                tbDebtDetails.Visibility = System.Windows.Visibility.Visible
            Else
                btnDebtDetails.Visibility = System.Windows.Visibility.Hidden
                tbDebtDetails.Visibility = System.Windows.Visibility.Hidden
            End If

            If Globals.oMainWindow.moCurrentMatter.Closed Then
                btn_PostPayment.IsEnabled = False
                btn_PostPayment.Visibility = Windows.Visibility.Collapsed

                btn_PostInterest.IsEnabled = False
                btn_PostInterest.Visibility = Windows.Visibility.Collapsed

                btn_PostCost.IsEnabled = False
                btn_PostCost.Visibility = Windows.Visibility.Collapsed

                gHeaderSection.IsHitTestVisible = False
                gHeaderSection.Focusable = False

                gChangeDeleteButtons.IsHitTestVisible = False
                gChangeDeleteButtons.Focusable = False

                gvPostPaymentMenu.IsVisible = False
                gvChangeMenu.IsVisible = False
                gvDeleteMenu.IsVisible = False
            Else
                btn_PostPayment.IsEnabled = True
                btn_PostPayment.Visibility = Windows.Visibility.Visible

                btn_PostInterest.IsEnabled = True
                btn_PostInterest.Visibility = Windows.Visibility.Visible

                btn_PostCost.IsEnabled = True
                btn_PostCost.Visibility = Windows.Visibility.Visible

                gHeaderSection.IsHitTestVisible = True
                gHeaderSection.Focusable = True

                gChangeDeleteButtons.IsHitTestVisible = True
                gChangeDeleteButtons.Focusable = True

                gvPostPaymentMenu.IsVisible = True
                gvChangeMenu.IsVisible = True
                gvDeleteMenu.IsVisible = True
            End If
            If Globals.ClaimSystemEnabled = True Then
                btn_PayCost.Visibility = Windows.Visibility.Visible
                btn_PayCost.IsEnabled = True
            Else
                btn_PayCost.Visibility = Windows.Visibility.Collapsed
                btn_PayCost.IsEnabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' A single call returns a dataset. Table 0 is the header row, table 1 holds the revenue
    ''' original-debt amount in its first cell, and table 2 holds the user-prompt label. After the
    ''' header is filled, LoadGrid rebinds the rows. An exception anywhere before that call is
    ''' logged, and then the grid is not reloaded.
    ''' </summary>
    Public Sub LoadCostingLedgerDetails(Optional ByVal mattercode As String = "")
        Try
            Dim oParam(0) As OleDbParameter
            ' Called with no argument, the parameter is an empty string. The code is trimmed here
            ' and again for LoadGrid, so both queries use the same value.
            oParam(0) = New OleDbParameter("@mattercode", mattercode.Trim)
            Dim oDataset As DataSet

            oDataset = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("DebtGetDebtDetails"), oParam, True)

            If Not oDataset Is Nothing Then
                If Not oDataset.Tables(0) Is Nothing Then
                    If oDataset.Tables(0).Rows.Count() <> 0 Then
                        lbl_OriginalDebtAmount.Text = oDataset.Tables(0).Rows(0).Item("OriginalDebt")
                        ' Resetting the baseline on every load means the debt editor counts as
                        ' unchanged straight after a reload.
                        OldDebtValue = lbl_OriginalDebtAmount.Text
                        lbl_InterestToDate.Text = oDataset.Tables(0).Rows(0).Item("DebtInterest")
                        lbl_CostToDate.Text = oDataset.Tables(0).Rows(0).Item("RecoverableCosts")
                        lbl_CollectedToDate.Text = oDataset.Tables(0).Rows(0).Item("DebtCollected")
                        ' Outstanding equals original debt plus interest plus costs minus
                        ' collected, each parsed back from its label text. For example, 1000 + 50
                        ' + 120 - 300 = 870. Text that Convert.ToDecimal cannot parse throws, and
                        ' the error is logged.
                        lbl_Outstanding.Text = Convert.ToString(Convert.ToDecimal(lbl_OriginalDebtAmount.Text) + Convert.ToDecimal(lbl_InterestToDate.Text) + Convert.ToDecimal(lbl_CostToDate.Text) - Convert.ToDecimal(lbl_CollectedToDate.Text))

                        ' A blank or whitespace-only charge arrangement is shown as "NIL".
                        If Convert.ToString(oDataset.Tables(0).Rows(0).Item("ChargeArrangement")).Trim <> "" Then
                            lbl_Chargearrangement.Text = Convert.ToString(oDataset.Tables(0).Rows(0).Item("ChargeArrangement"))
                        Else
                            lbl_Chargearrangement.Text = "NIL"
                        End If

                        ' Started must be exactly eight digits in year-month-day order. It is
                        ' shown in the current culture's short date pattern, and any other shape
                        ' throws.
                        lbl_Startdate.Text = Date.ParseExact(oDataset.Tables(0).Rows(0).Item("Started").ToString(), "yyyyMMdd", Nothing).ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
                        txtYourref.Text = oDataset.Tables(0).Rows(0).Item("YourRef").ToString().Trim()
                        txtUser3.Text = oDataset.Tables(0).Rows(0).Item("User3").ToString().Trim()
                        txtRecordNo.Text = oDataset.Tables(0).Rows(0).Item("RecordNo").ToString().Trim()
                        lbl_MatterStatus.Text = oDataset.Tables(0).Rows(0).Item("Status")
                        txtComments.Text = oDataset.Tables(0).Rows(0).Item("Comment")
                        ' The top-bar balance is updated only when that feature is on. It receives
                        ' the same text as the Outstanding label.
                        If Globals.TopBarDebtBalanceEnabled Then
                            Globals.TopBarDebtBalance = lbl_Outstanding.Text
                        End If
                    End If

                    ' With no rows, or a blank first cell, the text shows 0.00. Otherwise the raw
                    ' value is appended after the label.
                    If Not oDataset.Tables(1) Is Nothing Then
                        If oDataset.Tables(1).Rows.Count <> 0 Then
                            If Convert.ToString(oDataset.Tables(1).Rows(0).Item(0)).Trim <> "" Then
                                tbDebtDetails.Text = "Original Debt Amt Rev : " & Convert.ToString(oDataset.Tables(1).Rows(0).Item(0))
                            Else
                                tbDebtDetails.Text = "Original Debt Amt Rev : 0.00"
                            End If
                        Else
                            tbDebtDetails.Text = "Original Debt Amt Rev : 0.00"
                        End If
                    End If

                    ' The blank check reads the first column, but the text comes from the
                    ' USERPROMPT3 column. When the check fails, tbUser3 keeps whatever it showed
                    ' before.
                    If Not oDataset.Tables(2) Is Nothing AndAlso oDataset.Tables(2).Rows.Count <> 0 Then
                        If Convert.ToString(oDataset.Tables(2).Rows(0).Item(0)).Trim <> "" Then
                            tbUser3.Text = Convert.ToString(oDataset.Tables(2).Rows(0).Item("USERPROMPT3"))
                        End If
                    End If
                End If
            End If

            oDataset = Nothing

            ' Runs whether or not the header query returned any rows, as long as nothing above
            ' threw.
            LoadGrid(mattercode.Trim)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing and DBNull both count as 0. Any other value goes through Convert.ToDecimal, which
    ''' throws on text that is not a number.
    ''' </summary>
    Private Function CellDecimal(ByVal oValue As Object) As Decimal
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0D
        Return Convert.ToDecimal(oValue)
    End Function

    ''' <summary>
    ''' Rebinds the rows, patches the Payment cell on some rows, makes every column unfocusable,
    ''' names each column, clears the current cell and selection, and then applies a saved or
    ''' default view.
    ''' </summary>
    Private Sub LoadGrid(Optional ByVal mattercode As String = "")
        Try
            Dim oParam(0) As OleDbParameter
            oParam(0) = New OleDbParameter("@mattercode", mattercode.Trim)
            ' Setting ItemsSource to Nothing first makes the grid drop the old binding before the
            ' new table is attached.
            CostingLedgerGrid.ItemsSource = Nothing
            CostingLedgerGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DebtSpGetCostingLedger2"), oParam)

            Dim X As Integer
            ' X runs from 0 to VisibleRowCount - 1 and is passed directly as the row handle. A row
            ' with Payment 0 and Principal Paid 250 takes its Bounced value into Payment. A row
            ' with Payment 75 is left unchanged.
            For X = 0 To CostingLedgerGrid.VisibleRowCount - 1
                ' set payment, principle if it is principle that has bounced.
                If CellDecimal(CostingLedgerGrid.GetCellValue(X, "Payment")) = 0D AndAlso CellDecimal(CostingLedgerGrid.GetCellValue(X, "Principal Paid")) <> 0D Then
                    CostingLedgerGrid.SetCellValue(X, "Payment", CostingLedgerGrid.GetCellValue(X, "Bounced"))
                End If
            Next X

            ' A failure on one column is swallowed, so the remaining columns are still set. Column
            ' names come from Globals.MakeFieldNameValid applied to the field name.
            For Each oColumn As GridColumn In CostingLedgerGrid.Columns
                Try
                    oColumn.AllowFocus = False
                    oColumn.Name = Globals.MakeFieldNameValid(oColumn.FieldName)
                Catch
                End Try
            Next
            ' If the grid has no columns, Columns(0) throws. The outer Catch then logs the error,
            ' the view is not applied and bLoadedBefore stays as it was.
            CostingLedgerGrid.CurrentItem = Nothing
            CostingLedgerGrid.CurrentColumn = CostingLedgerGrid.Columns(0)
            CostingLedgerGrid.CurrentColumn = Nothing
            CostingLedgerGrid.SelectedItem = Nothing

            ' The first successful load in the process applies the default view. Every later load
            ' restores the view name saved in msCurrentView.
            If bLoadedBefore Then
                CostingLedgerGrid_Search.SetView(msCurrentView)
            Else
                CostingLedgerGrid_Search.SetDefaultView()
            End If

            bLoadedBefore = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' FileType 0 is PDF, 1 is text, 2 is RTF and 3 is Excel. With any other value no filter is set
    ''' and nothing is exported, although the dialog still opens. With the Excel filter, FilterIndex
    ''' 2 preselects the .xlsx entry.
    ''' </summary>
    Public Sub SaveFile(ByVal FileType As Integer)
        Try

            Dim oSaveFileDialog As New SaveFileDialog()
            oSaveFileDialog.FilterIndex = 2
            oSaveFileDialog.RestoreDirectory = True

            Select Case FileType
                Case 0 'PDF
                    oSaveFileDialog.Filter = "PDF Files|*.pdf"
                Case 1 'text
                    oSaveFileDialog.Filter = "TEXT Files|*.txt"
                Case 2 'RTF
                    oSaveFileDialog.Filter = "RTF Files|*.rtf"
                Case 3 'Xls
                    oSaveFileDialog.Filter = "Excel File|*.xls|Excel File|*.xlsx"
                Case Else
                    ' no file to save
            End Select

            ' Win32Wrapper lets the WPF window act as owner of this Windows Forms dialog. Nothing
            ' happens unless the user confirms with OK.
            If oSaveFileDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = DialogResult.OK Then
                ' Best fit is on only while exporting.
                CostingTableview.AllowBestFit = True
                Dim Filename As String = ""
                Filename = oSaveFileDialog.FileName

                ' check the extension
                Select Case FileType
                    Case 0 'PDF
                        ' Landscape B4, fitted to one page width. CreateDocument has to build the
                        ' document before ExportToPdf can write it. The RTF branch below uses the
                        ' same settings.
                        Dim Pdflinks As New PrintableControlLink(CostingTableview)
                        Pdflinks.Landscape = True
                        Pdflinks.PaperKind = System.Drawing.Printing.PaperKind.B4
                        Pdflinks.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        Pdflinks.CreateDocument()
                        Pdflinks.ExportToPdf(Filename)
                    Case 1 'text
                        CostingTableview.ExportToText(Filename)
                    Case 2 'RTF
                        Dim Printlinks As New PrintableControlLink(CostingTableview)
                        Printlinks.Landscape = True
                        Printlinks.PaperKind = System.Drawing.Printing.PaperKind.B4
                        Printlinks.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        Printlinks.CreateDocument()
                        Printlinks.ExportToRtf(Filename)
                    Case 3 'Xls
                        ' Only the text after the last dot is checked, and the check ignores
                        ' case. "Ledger.xls" or "Ledger.XLS" goes to XLS, while
                        ' "Ledger.xlsx" goes to XLSX.
                        Dim sa() As String = Filename.Split(".")
                        If sa(sa.Length - 1).ToLower = "xls" Then
                            CostingTableview.ExportToXls(Filename)
                        Else
                            CostingTableview.ExportToXlsx(Filename)
                        End If
                    Case Else
                        ' no file to save
                End Select

                Dim sString = Filename.Split("\\")
                ' After exporting, the saved file is opened with its associated program, but only
                ' if the file-exists check passes.
                If KHNetworkSecurity.NetworkSecurity.FileExists(Filename.Trim) Then
                    System.Diagnostics.Process.Start(Filename)
                End If
                CostingTableview.AllowBestFit = False
            End If
            oSaveFileDialog = Nothing
        Catch ex As Exception
            ' Best fit is switched off again, because the success path that resets it was skipped.
            ' Any failure in the dialog, the export or the launch shows a critical message with
            ' one OK button, and the exception itself is not logged.
            CostingTableview.AllowBestFit = False
            Dim sMsg As String = ResCode.GetResourceString("FileCannotCreate")
            Dim sTitle As String = ResCode.GetResourceString("DebtLedger")

            Dim sCaption As New List(Of String)
            sCaption.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Windows.Window.GetWindow(Me), sMsg, sTitle, MessageDialog.IconType.Critical, sCaption, Nothing, 1)
            sCaption = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same dispatch as Edit, but reads Type from SelectedRowHandler while it reads
    ''' Posting Ref and Description from the focused row. It does not check whether the matter is
    ''' closed, and it does not reselect the row afterwards.
    ''' </summary>
    Private Sub OpenCostingLedger(ByVal SelectedRowHandler As Integer)
        Try
            If CostingLedgerGrid.VisibleRowCount = 0 Then
                Return
            End If
            Dim type As String = CostingLedgerGrid.GetCellValue(SelectedRowHandler, "Type").ToString.Trim
            Select Case type
                Case "Interest"
                    ' Posting Ref is compared late-bound. A value of 0 opens nothing and shows
                    ' nothing. A non-zero value with no lookup rows shows the row's Description as
                    ' an information message instead of opening the dialog.
                    Dim anyitems As Object = Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref")
                    Dim boolNoMessage As Boolean = False

                    If Not (anyitems <> 0) Then
                    Else
                        Dim oParam(1) As OleDbParameter
                        oParam(0) = New OleDbParameter("@postref", anyitems)
                        oParam(1) = New OleDbParameter("@type", "Interest")
                        Dim oTable As DataTable = New DataTable()
                        oTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DebtLedgerGetCostandPayment"), oParam)
                        If Not oTable Is Nothing AndAlso oTable.Rows.Count <> 0 Then
                            Dim launch As PostInterestDialog = New PostInterestDialog(Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref"))
                            launch.Owner = Window.GetWindow(Me)
                            Dim result = launch.ShowDialog()
                            If result = True Then
                                LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
                            End If
                        Else
                            boolNoMessage = True
                        End If
                    End If

                    If boolNoMessage Then
                        Dim sCaption As New List(Of String)
                        sCaption.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Windows.Window.GetWindow(Me), Me.CostingLedgerGrid.GetFocusedRowCellValue("Description"), ResCode.GetResourceString("DebtLedger"), MessageDialog.IconType.Information, sCaption, Nothing, 1)
                        sCaption = Nothing
                    End If
                ' Cost rows open the cost dialog on their posting reference. Every type other than
                ' "Interest" and "Costs" falls through to the payment dialog.
                Case "Costs"
                    Dim launch As DebtLedgerPostCostsDialog = New DebtLedgerPostCostsDialog(Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref"))
                    launch.Owner = Window.GetWindow(Me)
                    Dim result = launch.ShowDialog()
                    If result = True Then
                        LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
                    End If
                Case Else
                    Dim launch As PaymentDialog = New PaymentDialog(Me, Globals.oMainWindow.moCurrentMatter.MatterCode, Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref"), "")
                    launch.Owner = Window.GetWindow(Me)
                    Dim result = launch.ShowDialog()
                    If result = True Then
                        LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
                    End If
            End Select
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_PostInterest_Click(sender As Object, e As RoutedEventArgs) Handles btn_PostInterest.Click
        DoPostInterest()
    End Sub

    Private Sub btn_PostCost_Click(sender As Object, e As RoutedEventArgs) Handles btn_PostCost.Click
        DoPostCost()
    End Sub

    Private Sub btn_PostPayment_Click(sender As Object, e As RoutedEventArgs) Handles btn_PostPayment.Click
        DoPostPayment()
    End Sub

    Private Sub btn_change_Click(sender As Object, e As RoutedEventArgs) Handles btn_change.Click
        Edit()
    End Sub

    Private Sub btn_Delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_Delete.Click
        DeletePayment()
    End Sub

    ''' <summary>
    ''' Works on the focused row. A non-zero result from the revenue check stops with a warning.
    ''' Otherwise the user confirms, the delete statement runs, the row is removed from the view and
    ''' the ledger reloads.
    ''' </summary>
    Private Sub DeletePayment()
        Try
            If CostingLedgerGrid.VisibleRowCount = 0 Then
                Return
            End If

            Dim oParam(0) As OleDbParameter
            oParam(0) = New OleDbParameter("@postref", CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref"))
            ' The stored procedure name is passed directly here, not looked up through ResCode as
            ' the other statements are.
            Dim oResult As Object = DBCode.moKHD.ExecuteScalar("KY_NETRevenueCheckPayment", oParam, True)

            If oResult <> 0 Then

                Dim sCaption As New List(Of String)
                sCaption.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Windows.Window.GetWindow(Me), "Cannot delete the payment, because it sent to revenue.", ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Warning, sCaption, Nothing, 1)
                Return
            End If

            Dim sCaptions As New List(Of String)
            sCaptions.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            sCaptions.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            Dim userResult As Integer = Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, sCaptions, Nothing, 2)

            ' Deletion runs only when ShowMessage returns 1, the value this code pairs with the
            ' first caption, Yes.
            If userResult = 1 Then
                ReDim oParam(1)
                oParam(0) = New OleDbParameter("@postref", CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref"))
                ' The revenue-client flag is passed to the delete statement together with the
                ' posting reference.
                oParam(1) = New OleDbParameter("@IsRevenue", Globals.IsRevenueClient)
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DebtLedgerDeleteCostingLedger"), oParam, True)
                ' The row leaves the view at once. LoadCostingLedgerDetails then rebinds the whole
                ' grid from the database.
                CostingTableview.DeleteRow(CostingTableview.FocusedRowHandle)
                CostingLedgerGrid.RefreshData()
                LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
            End If
            sCaptions = Nothing

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts each visible index to a row handle, skips group rows and stops at the first row
    ''' whose Posting Ref equals nRecordID. When no row matches, selection and focus are left
    ''' unchanged. Any exception is swallowed without logging.
    ''' </summary>
    Public Sub SelectDiaryItem(ByVal nRecordID As Integer)
        Try
            If CostingLedgerGrid.ItemsSource Is Nothing Then
                Exit Sub
            End If

            If CostingLedgerGrid.VisibleRowCount = 0 Then
                Exit Sub
            End If

            Dim nRow As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0

            For nRow = 0 To CostingLedgerGrid.VisibleRowCount - 1
                nHandle = CostingLedgerGrid.GetRowHandleByVisibleIndex(nRow)
                If Not CostingLedgerGrid.IsGroupRowHandle(nHandle) AndAlso CostingLedgerGrid.GetCellValue(nHandle, "Posting Ref") = nRecordID Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound Then
                ' Removing the first item until none are left clears the selection, so only the
                ' matched row ends up selected.
                While CostingLedgerGrid.SelectedItems.Count > 0
                    CostingLedgerGrid.SelectedItems.Remove(CostingLedgerGrid.SelectedItems(0))
                End While
                CostingLedgerGrid.SelectItem(nHandle)
                CostingLedgerGrid.View.Focus()
                CostingLedgerGrid.View.FocusedRowHandle = nHandle
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The menu item goes through the button's click handler, so it follows the same DoPostPayment
    ''' path as the button.
    ''' </summary>
    Private Sub gvPostPaymentMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvPostPaymentMenu.ItemClick
        Try
            btn_PostPayment_Click(sender, e)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvChangeMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvChangeMenu.ItemClick
        Try
            Edit()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As ItemClickEventArgs) Handles gvDeleteMenu.ItemClick
        Try
            btn_Delete_Click(sender, e)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bExportPDF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportPDF.ItemClick
        SaveFile(0)
    End Sub

    Private Sub bExportExcel_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportExcel.ItemClick
        SaveFile(3)
    End Sub

    Private Sub bExportTxt_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportTxt.ItemClick
        SaveFile(1)
    End Sub

    Private Sub bExportRTF_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bExportRTF.ItemClick
        SaveFile(2)
    End Sub

    Private Sub CostingTableview_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles CostingTableview.RowDoubleClick
        Edit()
    End Sub

    ''' <summary>
    ''' Writes only when the edited value differs from OldDebtValue, with blank text on either side
    ''' counted as 0.00. For example, an old value of 1500.00 edited to 1750 saves 1750, hides the
    ''' save/cancel panel and calls ReloadPage, which also resets OldDebtValue.
    ''' </summary>
    Private Sub btnSaveEstimateFee_MouseDown_1(sender As Object, e As MouseButtonEventArgs)
        If Decimal.Parse(If(lbl_OriginalDebtAmount.Text = "", "0.00", lbl_OriginalDebtAmount.Text)) <> Decimal.Parse(If(OldDebtValue.Trim() = "", "0.00", OldDebtValue)) Then
            Try

                Dim oParam(1) As OleDbParameter
                oParam(0) = New OleDbParameter("@CaseCode", Globals.oMainWindow.moCurrentMatter.MatterCode)
                oParam(1) = New OleDbParameter("@OriginalDebt", Decimal.Parse(If(lbl_OriginalDebtAmount.Text = "", "0.00", lbl_OriginalDebtAmount.Text)))
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DebtLedgerUpdateOriginalDebtAmount"), oParam, True)
                spEditEstimateFee.Visibility = Windows.Visibility.Hidden
                lbl_OriginalDebtAmount.VerticalAlignment = Windows.VerticalAlignment.Center
                ReloadPage()
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Hides the save/cancel panel and puts the last loaded value back into the editor, discarding
    ''' the edit.
    ''' </summary>
    Private Sub btnCancelEstimateFee_MouseDown_1(sender As Object, e As MouseButtonEventArgs)
        lbl_OriginalDebtAmount.Text = 0.00
        spEditEstimateFee.Visibility = Windows.Visibility.Hidden
        lbl_OriginalDebtAmount.VerticalAlignment = Windows.VerticalAlignment.Center
        lbl_OriginalDebtAmount.Text = OldDebtValue
    End Sub
    ''' <summary>
    ''' Shows the save/cancel panel only while the editor's value differs from OldDebtValue. For
    ''' example, 1500 against a loaded 1500.00 counts as equal after Decimal.Parse, so the panel
    ''' stays hidden.
    ''' </summary>
    Private Sub lbl_OriginalDebtAmount_KeyDown_1(sender As Object, e As Input.KeyEventArgs)
        If Decimal.Parse(If(lbl_OriginalDebtAmount.Text = "", "0.00", lbl_OriginalDebtAmount.Text)) = Decimal.Parse(If(OldDebtValue.Trim() = "", "0.00", OldDebtValue)) Then
            spEditEstimateFee.Visibility = Windows.Visibility.Hidden
            lbl_OriginalDebtAmount.VerticalAlignment = Windows.VerticalAlignment.Center
        Else
            spEditEstimateFee.Visibility = Windows.Visibility.Visible
            lbl_OriginalDebtAmount.VerticalAlignment = Windows.VerticalAlignment.Top
        End If
    End Sub
    ''' <summary>
    ''' Enter on the table view opens the focused row through Edit, the same path as a double-click.
    ''' </summary>
    Private Sub CostingTableview_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            Edit()
        End If
    End Sub

    Private Sub btn_PayCost_Click(sender As Object, e As RoutedEventArgs) Handles btn_PayCost.Click
        PayCosts()
    End Sub

#Region " IDisposable Support "

    ''' <summary>
    ''' Makes repeated Dispose calls skip the cleanup after the first one.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Cleanup runs only once, and only when disposing is True. The current view name is saved
        ' into the shared msCurrentView so the next page instance restores it.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    Me.Visibility = Windows.Visibility.Collapsed
                Catch
                End Try

                msCurrentView = CostingLedgerGrid_Search.GetViewName()
                CostingLedgerGrid_Search.StoreCurrentView()

                Try
                    If Not m_oMatterSelector Is Nothing Then
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try

                Try
                    If Not Globals.oMainWindow Is Nothing AndAlso Not Globals.oMainWindow.moCurrentMatter Is Nothing Then
                        ' Without this removal, the current-matter object would keep a reference
                        ' to this page and keep calling CurrentMatterChanged after disposal.
                        RemoveHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
                    End If
                Catch
                End Try

                m_oMatterSelector = Nothing
                m_oME = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Resetting here means the next click after the editor regains focus selects all of its text
    ''' again.
    ''' </summary>
    Private Sub lbl_OriginalDebtAmount_LostFocus(sender As Object, e As RoutedEventArgs) Handles lbl_OriginalDebtAmount.LostFocus
        _GotFocus = True
    End Sub

    ''' <summary>
    ''' Opens the revenue debt detail window as a modal child of this page's window. ReloadPage
    ''' shows the button only for revenue clients.
    ''' </summary>
    Private Sub btnDebtDetails_Click(sender As Object, e As RoutedEventArgs) Handles btnDebtDetails.Click
        Dim oWin As New RevenueDebtDetailLinesWindow
        oWin.Owner = Window.GetWindow(Me)
        oWin.ShowDialog()
    End Sub

    ''' <summary>
    ''' Running totals for the four custom summaries. Each one is reset when its own summary starts.
    ''' </summary>
    Private _PrincipalTotal As Decimal = 0D
    Private _PaymentTotal As Decimal = 0D
    Private _InterestTotal As Decimal = 0D
    Private _CostTotal As Decimal = 0D

    ''' <summary>
    ''' For each of the four fields, the Start step resets its total. Each Calculate step adds the
    ''' row's value unless BouncedStatus is "Y", then writes the running total to e.TotalValue, so
    ''' the last row leaves the full sum. For example, Principal Paid values of 100, 40 (bounced)
    ''' and 60 give 160. Values that CDec cannot convert are skipped.
    ''' </summary>
    Private Sub CostingLedgerGrid_CustomSummary(sender As Object, e As DevExpress.Data.CustomSummaryEventArgs) Handles CostingLedgerGrid.CustomSummary
        Try
            If CType(e.Item, GridSummaryItem).FieldName = "Principal Paid" AndAlso e.IsTotalSummary Then
                If e.SummaryProcess = CustomSummaryProcess.Start Then
                    _PrincipalTotal = 0
                End If
                If e.SummaryProcess = CustomSummaryProcess.Calculate Then
                    If CostingLedgerGrid.GetCellValue(e.RowHandle, "BouncedStatus") <> "Y" Then
                        Try
                            _PrincipalTotal += CDec(e.FieldValue)
                        Catch
                        End Try
                    End If
                    e.TotalValue = _PrincipalTotal
                End If
            End If
            If CType(e.Item, GridSummaryItem).FieldName = "Payment" AndAlso e.IsTotalSummary Then
                If e.SummaryProcess = CustomSummaryProcess.Start Then
                    _PaymentTotal = 0
                End If
                If e.SummaryProcess = CustomSummaryProcess.Calculate Then
                    If CostingLedgerGrid.GetCellValue(e.RowHandle, "BouncedStatus") <> "Y" Then
                        Try
                            _PaymentTotal += CDec(e.FieldValue)
                        Catch
                        End Try
                    End If
                    e.TotalValue = _PaymentTotal
                End If
            End If
            If CType(e.Item, GridSummaryItem).FieldName = "Interest Paid" AndAlso e.IsTotalSummary Then
                If e.SummaryProcess = CustomSummaryProcess.Start Then
                    _InterestTotal = 0
                End If
                If e.SummaryProcess = CustomSummaryProcess.Calculate Then
                    If CostingLedgerGrid.GetCellValue(e.RowHandle, "BouncedStatus") <> "Y" Then
                        Try
                            _InterestTotal += CDec(e.FieldValue)
                        Catch
                        End Try
                    End If
                    e.TotalValue = _InterestTotal
                End If
            End If
            If CType(e.Item, GridSummaryItem).FieldName = "Cost Paid" AndAlso e.IsTotalSummary Then
                If e.SummaryProcess = CustomSummaryProcess.Start Then
                    _CostTotal = 0
                End If
                If e.SummaryProcess = CustomSummaryProcess.Calculate Then
                    If CostingLedgerGrid.GetCellValue(e.RowHandle, "BouncedStatus") <> "Y" Then
                        Try
                            _CostTotal += CDec(e.FieldValue)
                        Catch
                        End Try
                    End If
                    e.TotalValue = _CostTotal
                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing on a closed matter. It dispatches on the focused row's Type to the interest,
    ''' cost or payment dialog, then calls SelectDiaryItem to focus the same row again.
    ''' </summary>
    Public Sub Edit()
        If Not Globals.oMainWindow.moCurrentMatter.Closed Then
            Try
                If CostingLedgerGrid.VisibleRowCount = 0 Then
                    Return
                End If

                Dim anyitems As Object = Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref")
                Dim type As String = Me.CostingLedgerGrid.GetFocusedRowCellValue("Type").ToString.Trim
                Select Case type
                    Case "Interest"
                        Dim boolNoMessage As Boolean = False

                        ' A Posting Ref of 0 opens nothing. A non-zero reference with no lookup
                        ' rows shows the row's Description instead of opening the interest dialog.
                        If Not (anyitems <> 0) Then
                        Else
                            Dim oParam(1) As OleDbParameter
                            oParam(0) = New OleDbParameter("@postref", anyitems)
                            oParam(1) = New OleDbParameter("@type", "Interest")
                            Dim oTable As DataTable = New DataTable()
                            oTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DebtLedgerGetCostandPayment"), oParam)
                            If Not oTable Is Nothing AndAlso oTable.Rows.Count <> 0 Then
                                Dim launch As PostInterestDialog = New PostInterestDialog(Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref"))
                                launch.Owner = Window.GetWindow(Me)
                                Dim result = launch.ShowDialog()
                                If result = True Then
                                    LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
                                End If
                            Else
                                boolNoMessage = True
                            End If
                        End If

                        If boolNoMessage Then
                            Dim sCaption As New List(Of String)
                            sCaption.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Windows.Window.GetWindow(Me), Me.CostingLedgerGrid.GetFocusedRowCellValue("Description"), ResCode.GetResourceString("DebtLedger"), MessageDialog.IconType.Information, sCaption, Nothing, 1)
                            sCaption = Nothing
                        End If
                    Case "Costs"
                        Dim launch As DebtLedgerPostCostsDialog = New DebtLedgerPostCostsDialog(Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref"))
                        launch.Owner = Window.GetWindow(Me)
                        Dim result = launch.ShowDialog()
                        If result = True Then
                            LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
                        End If
                    Case Else
                        Dim launch As PaymentDialog = New PaymentDialog(Me, Globals.oMainWindow.moCurrentMatter.MatterCode, Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref"), "")
                        launch.Owner = Window.GetWindow(Me)
                        Dim result = launch.ShowDialog()
                        If result = True Then
                            LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
                        End If
                End Select
                ' The reload clears the current item and selection, so this finds the row with the
                ' same Posting Ref and focuses it again. It runs even when the dialog was
                ' cancelled.
                SelectDiaryItem(anyitems)
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Acts only on "Costs" rows; for any other type it just reselects the row. It prefills a cost
    ''' dialog opened with 0 from the lookup, switches the dialog into pay-costs mode and reloads
    ''' the ledger on success. When the lookup returns no rows, no dialog is shown.
    ''' </summary>
    Public Sub PayCosts()
        Try
            If CostingLedgerGrid.VisibleRowCount = 0 Then
                Return
            End If

            Dim anyitems As Object = Me.CostingLedgerGrid.GetFocusedRowCellValue("Posting Ref")
            Dim type As String = Me.CostingLedgerGrid.GetFocusedRowCellValue("Type").ToString.Trim
            Select Case type
                Case "Costs"
                    Dim costsWin As DebtLedgerPostCostsDialog = New DebtLedgerPostCostsDialog(0)
                    costsWin.Owner = Window.GetWindow(Me)
                    Dim oParam(1) As OleDbParameter
                    oParam(0) = New OleDbParameter("@postref", anyitems)
                    oParam(1) = New OleDbParameter("@type", "Costs")
                    Dim oTable As DataTable = New DataTable()
                    oTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DebtLedgerGetCostandPayment2"), oParam)
                    If oTable.Rows.Count <> 0 Then
                        ' The stored cost is negated for the payment. For example, a COST of 85.50
                        ' appears as -85.50 in both the lookup text and the cost field.
                        costsWin.LookupCosts.Text = (Convert.ToDecimal(oTable.Rows(0)("COST")) * -1).ToString
                        costsWin.LookupCosts.EditValue = costsWin.sSelectedCode
                        costsWin.txt_costs.Text = (Convert.ToDecimal(oTable.Rows(0)("COST")) * -1).ToString
                        ' The description copies the original one, trimmed, with "PAID: " in
                        ' front.
                        costsWin.txt_description.Text = "PAID: " + oTable.Rows(0)("DESCRIPTION").Trim()
                        ' The court fee code is copied only when it is neither DBNull nor empty.
                        ' The label then shows the code, with " - " and the description added when
                        ' a description exists; for example, code A1 with description Issue fee
                        ' shows "A1 - Issue fee".
                        If Not oTable.Rows(0).IsNull("CourtFeeCode") AndAlso Not String.IsNullOrEmpty(oTable.Rows(0)("CourtFeeCode")) Then
                            costsWin.sSelectedCode = oTable.Rows(0)("CourtFeeCode").Trim
                        End If
                        If Not String.IsNullOrEmpty(costsWin.sSelectedCode) Then
                            costsWin.lblSelectedCosts.Content = costsWin.sSelectedCode
                            If Not oTable.Rows(0).IsNull("CourtFeeCodeDesc") AndAlso Not String.IsNullOrEmpty(oTable.Rows(0)("CourtFeeCodeDesc")) Then
                                costsWin.lblSelectedCosts.Content = costsWin.lblSelectedCosts.Content + " - " + oTable.Rows(0)("CourtFeeCodeDesc").Trim
                            End If
                        End If
                        ' Pay-costs mode is set after all the fields are filled and before the
                        ' dialog is shown.
                        costsWin.SetPayCosts(True)
                        Dim result = costsWin.ShowDialog()
                        If result = True Then
                            LoadCostingLedgerDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
                        End If
                    End If
                    costsWin = Nothing
            End Select
            ' Reselects the row by its Posting Ref after any reload. It also runs for rows whose
            ' type is not "Costs".
            SelectDiaryItem(anyitems)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
