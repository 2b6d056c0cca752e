Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Partial Public Class CaseAlertDialog
    Inherits System.Windows.Window

    ''' <summary>
    ''' Sets up the alert dialog. It picks a title, reuses the columns declared in the markup by
    ''' their position, gives them new field names and headers, adds sum totals, and then loads the
    ''' rows. Each case indexes columns directly, so the markup grid must already hold at least as
    ''' many columns as the highest index the case uses. DraftInvoices on the dashboard goes up to
    ''' index 7, and fewer columns would throw there. A function name no case matches leaves the
    ''' title and the markup columns unchanged, and the rows are still loaded.
    ''' </summary>
    Public Sub New(Optional ByVal _function As String = "", Optional ByVal _location As String = "Dashboard", Optional ByVal _target As String = "")
        InitializeComponent()
        ' The Optional default only applies when the argument is left out. A caller passing an
        ' explicit empty string would otherwise match neither location below, and no column setup
        ' would run.
        If _location = "" Then _location = "Dashboard"
        ' Locations are compared as whole strings. Anything other than Dashboard, KnowYourClient
        ' or KnowYourClientGroup skips all configuration and goes straight to loading.
        If _location = "Dashboard" Then
            ' The function name is compared with each Case label in order, and only the first
            ' exact match runs. There is no Case Else, so an unknown name falls through with the
            ' markup grid untouched. Every case follows the same order: set the title, rebind
            ' columns from index 0 upward, optionally attach display formats and footer sums, and
            ' finally trim the surplus columns. A new case should keep that order, because once
            ' the trim has run, indexes above the cut no longer exist and cannot be assigned.
            Select Case _function
                ' OpenMatter is one of six Dashboard layouts that keep exactly three columns. The
                ' others are NoEstimateFee, ApproachingLockedup, NoEstimateGiven,
                ' EffectivelyComplete and OSFees. None of these adds a display format or a footer
                ' sum, so nothing is added to TotalSummary for them.
                Case "OpenMatter"
                    ' The plural is formed by appending "s" to MatterLabel. For example, a label
                    ' of "File" gives the title "Open Files".
                    Me.Title = "Open " & Globals.MatterLabel & "s"
                    ' Only FieldName is assigned on columns 0 to 2 here, so their captions stay as
                    ' the markup declares them for those positions. The same holds in every case
                    ' that sets FieldName without Header, which makes the visible wording depend
                    ' on the markup as well as on this code.
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    ' This is the trim step used throughout. Removing at the same index shifts the
                    ' next column down into that slot, so the loop stops once only indexes 0 to 2
                    ' remain. If the markup already has three or fewer columns, the body never
                    ' runs.
                    Do While CaseGrid.Columns.Count > 3
                        ' For example, a markup grid of eight columns makes this loop run five
                        ' times. Each pass removes whatever column currently sits at index 3, and
                        ' the loop stops when Count reaches 3.
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                Case "DormantMatter"
                    ' The title places MatterLabel in the middle and appends "s". For example, a
                    ' MatterLabel of "Case" gives "My dormant Cases".
                    Me.Title = "My dormant " & Globals.MatterLabel & "s"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    ' Column 3 is reused for the last action date, and the trim starts one index
                    ' later than in OpenMatter.
                    CaseGrid.Columns(3).FieldName = "LastActionDate"
                    CaseGrid.Columns(3).Header = "Last action date"
                    ' Setting UnboundType to DateTime declares this column's value type as a date.
                    ' Not every date column gets this. The dates in OSInvoice, Undertakings,
                    ' StatuteDate, the Fees Issued cases and the TimeDayBook cases are left
                    ' without an UnboundType.
                    CaseGrid.Columns(3).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    Do While CaseGrid.Columns.Count > 4
                        CaseGrid.Columns.RemoveAt(4)
                    Loop
                ' Six columns remain in this case: the three identity columns, the expected bill
                ' date, the fee and the WIP. Only WIP at index 5 receives a numeric display
                ' format. The fee column at index 4 gets a header but no EditSettings, so it
                ' displays however the markup column formats it.
                Case "InvoiceDatePassed"
                    Me.Title = Globals.MatterLabel & "s where expected invoice date has passed"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    ' ExpectedBillDate sits at index 3, the same slot DormantMatter uses for its
                    ' last action date, and it gets the same DateTime unbound type.
                    CaseGrid.Columns(3).FieldName = "ExpectedBillDate"
                    CaseGrid.Columns(3).Header = "Expected bill date"
                    CaseGrid.Columns(3).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    CaseGrid.Columns(4).FieldName = "EstimatedFee"
                    ' UseFeeTypes only changes the wording of the header. The bound field is
                    ' EstimatedFee either way.
                    If Globals.UseFeeTypes = True Then
                        CaseGrid.Columns(4).Header = "Fee Amount"
                    Else
                        CaseGrid.Columns(4).Header = "Estimated fee"
                    End If
                    ' WIP sits at index 5 in this case, while ApproachingEstimateFee puts it at
                    ' index 4 and the Dashboard WIP case also uses index 4. Code that needs to
                    ' find the WIP column therefore has to look it up by field name, not by
                    ' position.
                    CaseGrid.Columns(5).FieldName = "WIP"
                    CaseGrid.Columns(5).Header = "WIP"
                    ' A new TextEditSettings is created for each column that is formatted. Each
                    ' formatted column therefore holds its own settings object, and
                    ' NumericDisplayFormat() is called again for every column and every total.
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' The summary sums the WIP field and is shown under the column whose FieldName
                    ' is WIP. If the column is renamed without changing the summary, the footer
                    ' total no longer appears under it.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "WIP", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    ' The trim from index 6 keeps exactly indexes 0 to 5, all of which were
                    ' assigned above. If the markup grid has exactly six columns, the loop body
                    ' never runs.
                    Do While CaseGrid.Columns.Count > 6
                        CaseGrid.Columns.RemoveAt(6)
                    Loop
                ' In this case only the title depends on UseFeeTypes. The three columns are the
                ' same either way and include no fee column.
                Case "NoEstimateFee"
                    If Globals.UseFeeTypes = True Then
                        Me.Title = Globals.MatterLabel & "s with no fee amount"
                    Else
                        Me.Title = Globals.MatterLabel & "s with no estimated fee"
                    End If
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    Do While CaseGrid.Columns.Count > 3
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                ' UseFeeTypes controls the title and both the fee and percentage headers. When it
                ' is True, each of them uses the "fee amount" wording. When it is False, they use
                ' the "estimate" or "estimated fee" wording. The resulting layout has six columns,
                ' with WIP at index 4 and the percentage at index 5.
                Case "ApproachingEstimateFee"
                    If Globals.UseFeeTypes = True Then
                        Me.Title = Globals.MatterLabel & "s approaching fee amount"
                    Else
                        Me.Title = Globals.MatterLabel & "s approaching estimate fee"
                    End If
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    ' As in InvoiceDatePassed, EstimatedFee gets a header but no display format
                    ' here. Only WIP at index 4 gets NumericDisplayFormat() and a footer sum.
                    CaseGrid.Columns(3).FieldName = "EstimatedFee"
                    If Globals.UseFeeTypes = True Then
                        CaseGrid.Columns(3).Header = "Fee Amount"
                    Else
                        CaseGrid.Columns(3).Header = "Estimated fee"
                    End If
                    CaseGrid.Columns(4).FieldName = "WIP"
                    CaseGrid.Columns(4).Header = "WIP"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' No display format is set for the percentage, so it shows as loaded, unlike
                    ' the fee and WIP columns.
                    CaseGrid.Columns(5).FieldName = "PercentageOfEstimatedFee"
                    If Globals.UseFeeTypes = True Then
                        CaseGrid.Columns(5).Header = "Percentage of fee amount"
                    Else
                        CaseGrid.Columns(5).Header = "Percentage of estimated fee"
                    End If
                    ' The single footer sum covers WIP. For example, rows with WIP of 150 and 350
                    ' give a footer total of 500, shown in the shared numeric format. EstimatedFee
                    ' and the percentage are not totalled.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "WIP", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 6
                        CaseGrid.Columns.RemoveAt(6)
                    Loop
                Case "ApproachingLockedup"
                    ' The title mentions a locked up value, but no value column is bound. Only
                    ' code, name and description remain. This Case label is spelled
                    ' ApproachingLockedup with a lower-case u, while the KnowYourClient branch
                    ' spells its label ApproachingLockedUp.
                    Me.Title = Globals.MatterLabel & "s approaching locked up value"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    Do While CaseGrid.Columns.Count > 3
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                ' The key is matched exactly as written here, so callers must pass this spelling.
                ' Only this case also sets Name on the columns.
                Case "MoneyLanderingChecks"
                    ' The title text ends with a trailing space.
                    Me.Title = Globals.ClientLabel & "s that require money laundering checks "
                    ' Headers are written explicitly in this case rather than inherited from the
                    ' markup. The three visible captions therefore read Code, Name and Description
                    ' whatever the markup declares for those positions.
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(0).Name = "Code"
                    CaseGrid.Columns(0).Header = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(1).Name = "Name"
                    CaseGrid.Columns(1).Header = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    CaseGrid.Columns(2).Name = "Description"
                    CaseGrid.Columns(2).Header = "Description"
                    CaseGrid.Columns(3).FieldName = "ClientCode"
                    CaseGrid.Columns(3).Name = "ClientCode"
                    ' The client code header is built from ClientLabel. For example, a ClientLabel
                    ' of "Customer" gives "Customer Code". The column is then hidden further down,
                    ' once the trim has run.
                    CaseGrid.Columns(3).Header = Globals.ClientLabel & " Code"
                    CaseGrid.Columns(4).FieldName = "Address"
                    CaseGrid.Columns(4).Name = "Address"
                    CaseGrid.Columns(4).Header = "Address"
                    Do While CaseGrid.Columns.Count > 5
                        CaseGrid.Columns.RemoveAt(5)
                    Loop
                    ' The columns are hidden after the trim. The trim removes only index 5 onward,
                    ' so indexes 3 and 4 still exist here and keep their field names while not
                    ' shown.
                    CaseGrid.Columns(3).Visible = False
                    CaseGrid.Columns(4).Visible = False
                ' This case has the same three-column layout as NoEstimateFee. Its title is fixed,
                ' however, and does not read UseFeeTypes.
                Case "NoEstimateGiven"
                    Me.Title = Globals.MatterLabel & "s with no estimate given"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    Do While CaseGrid.Columns.Count > 3
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                ' The Dashboard WIP case shows client name and code in place of Name. Only WIP is
                ' totalled.
                Case "WIP"
                    ' The title is a fixed string. Columns 1 and 2 are bound to client fields, and
                    ' their headers take ClientLabel, so a ClientLabel of "Client" gives "Client
                    ' Name" and "Client Code".
                    Me.Title = "Current work in progress"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "ClientName"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel & " Name"
                    CaseGrid.Columns(2).FieldName = "ClientCode"
                    CaseGrid.Columns(2).Header = Globals.ClientLabel & " Code"
                    CaseGrid.Columns(3).FieldName = "Description"
                    CaseGrid.Columns(3).Header = "Description"
                    CaseGrid.Columns(4).FieldName = "WIP"
                    CaseGrid.Columns(4).Header = "WIP"
                    ' WIP uses the shared numeric format for its cells and its total, so both
                    ' display alike.
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' LastTimeEntryDate is the only date in this layout. Like the dormant and
                    ' expected bill dates, it is declared with the DateTime unbound type.
                    CaseGrid.Columns(5).FieldName = "LastTimeEntryDate"
                    CaseGrid.Columns(5).Header = "Last Time Entry Date"
                    CaseGrid.Columns(5).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    ' The WIP sum is the only total in this case. For example, three rows with WIP
                    ' of 100, 200 and 50 give a footer total of 350 under the WIP column.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "WIP", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 6
                        CaseGrid.Columns.RemoveAt(6)
                    Loop
                ' This case has no trim, so any markup column after index 6 stays with its markup
                ' field name and header. The same holds for FeesCurrent, FeesYTD, FeesLastQuarter,
                ' TimeRecLastMonth, OSInvoices and the KnowYourClient DraftInvoices case.
                Case "OSInvoice"
                    ' Indexes 0 to 6 are all assigned here. Only Outstanding gets a display format
                    ' and a footer sum. InvoiceDate and DaysOld get neither a format nor an
                    ' UnboundType, so they display as the data supplies them.
                    Me.Title = "Outstanding invoice"
                    CaseGrid.Columns(0).FieldName = "InvoiceRef"
                    CaseGrid.Columns(0).Header = "Invoice Ref"
                    CaseGrid.Columns(1).FieldName = "Code"
                    ' The matter reference header is built from MatterLabel, so a MatterLabel of
                    ' "Case" gives "Case Ref". The bound field stays Code.
                    CaseGrid.Columns(1).Header = Globals.MatterLabel & " Ref"
                    CaseGrid.Columns(2).FieldName = "ClientName"
                    CaseGrid.Columns(2).Header = Globals.ClientLabel & " Name"
                    CaseGrid.Columns(3).FieldName = "Description"
                    CaseGrid.Columns(3).Header = "Description"
                    CaseGrid.Columns(4).FieldName = "InvoiceDate"
                    CaseGrid.Columns(4).Header = "Invoice Date"
                    CaseGrid.Columns(5).FieldName = "Outstanding"
                    CaseGrid.Columns(5).Header = "Outstanding"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(6).FieldName = "DaysOld"
                    CaseGrid.Columns(6).Header = "Days Old"
                    ' The footer sum and the cell format both use Outstanding. As a result, the
                    ' total and the individual outstanding amounts are rendered with the same
                    ' NumericDisplayFormat().
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Outstanding", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                ' Undertakings and StatuteDate share one layout and differ only in the date
                ' header. Column 1 shows the client name under the header "Name".
                Case "Undertakings"
                    ' The title is fixed. Only columns 1 and 3 get new headers, and after the trim
                    ' four columns remain.
                    Me.Title = "Undertakings"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "ClientName"
                    CaseGrid.Columns(1).Header = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    ' Both Undertakings and StatuteDate bind the generic field Date. The rows
                    ' loaded for each must therefore expose a column called Date, and only the
                    ' header tells the user which kind of date it is.
                    CaseGrid.Columns(3).FieldName = "Date"
                    CaseGrid.Columns(3).Header = "Undertaking Date"
                    Do While CaseGrid.Columns.Count > 4
                        CaseGrid.Columns.RemoveAt(4)
                    Loop
                Case "StatuteDate"
                    ' After the trim, four columns remain in the same positions as in
                    ' Undertakings. None of them is formatted or totalled.
                    Me.Title = "StatuteDate Approaching"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "ClientName"
                    CaseGrid.Columns(1).Header = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    CaseGrid.Columns(3).FieldName = "Date"
                    CaseGrid.Columns(3).Header = "Statute Date"
                    Do While CaseGrid.Columns.Count > 4
                        CaseGrid.Columns.RemoveAt(4)
                    Loop
                ' Two independent sums are added, one for outlay and one for the client account
                ' balance. Each appears under the column with the matching FieldName.
                Case "OutlayBalance"
                    ' Description is bound to MatterDescription here rather than to Description.
                    ' The row data for this function must supply that name for the column to fill.
                    Me.Title = "Outlay Balance"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "ClientName"
                    CaseGrid.Columns(1).Header = "Name"
                    CaseGrid.Columns(2).FieldName = "MatterDescription"
                    CaseGrid.Columns(2).Header = "Description"
                    CaseGrid.Columns(3).FieldName = "OutlayBalance"
                    CaseGrid.Columns(3).Header = "Outlay Balance"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' The header joins ClientLabel with " A/c Balance", so it follows the
                    ' configured client wording.
                    CaseGrid.Columns(4).FieldName = "ClientACBalance"
                    CaseGrid.Columns(4).Header = Globals.ClientLabel & " A/c Balance"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' Each sum totals its own field over the rows shown. For example, rows with
                    ' outlay balances of 100 and 250 give an Outlay Balance total of 350, whatever
                    ' their client account values are.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "OutlayBalance", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "ClientACBalance", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 5
                        CaseGrid.Columns.RemoveAt(5)
                    Loop
                ' The four Fees Issued cases share one seven-column layout with a Fee total. Their
                ' keys contain spaces and must be passed exactly as written.
                Case "Fees Issued Current Month"
                    ' The title matches the case key exactly. Seven columns remain: code, client,
                    ' matter description, fee, ref, narrative and date. The trim then removes
                    ' anything from index 7 onward.
                    Me.Title = "Fees Issued Current Month"
                    CaseGrid.Columns(0).FieldName = "Code"
                    ' Client and Matter are bound to fields literally named Client and Matter,
                    ' unlike the ClientName and Description fields used by other cases. The
                    ' headers come from the configured labels, so a MatterLabel of "Case" gives
                    ' "Case Description".
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    CaseGrid.Columns(2).FieldName = "Matter"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    ' Fee is the only numeric column in the Fees Issued layouts, and it is also
                    ' the field summed in the footer.
                    CaseGrid.Columns(3).FieldName = "Fee"
                    CaseGrid.Columns(3).Header = "Fee"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Ref"
                    CaseGrid.Columns(4).Header = "Ref"
                    CaseGrid.Columns(5).FieldName = "Narrative"
                    CaseGrid.Columns(5).Header = "Narrative"
                    CaseGrid.Columns(6).FieldName = "Date"
                    CaseGrid.Columns(6).Header = "Date"
                    ' For example, rows with fees of 120, 80 and 50 give a Fee footer total of
                    ' 250, rendered through NumericDisplayFormat().
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fee", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                Case "Fees Issued Last Month"
                    ' This layout is identical to Fees Issued Current Month. Only the title and
                    ' the key differ, so a change to the shared layout has to be repeated in each
                    ' of the Fees Issued cases.
                    Me.Title = "Fees Issued Last Month"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    CaseGrid.Columns(2).FieldName = "Matter"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    CaseGrid.Columns(3).FieldName = "Fee"
                    CaseGrid.Columns(3).Header = "Fee"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Ref"
                    CaseGrid.Columns(4).Header = "Ref"
                    CaseGrid.Columns(5).FieldName = "Narrative"
                    CaseGrid.Columns(5).Header = "Narrative"
                    CaseGrid.Columns(6).FieldName = "Date"
                    CaseGrid.Columns(6).Header = "Date"
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fee", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                Case "Fees Issued Year to Date"
                    ' This case repeats the Fees Issued column setup line for line and differs
                    ' only in its title.
                    Me.Title = "Fees Issued Year to Date"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    CaseGrid.Columns(2).FieldName = "Matter"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    CaseGrid.Columns(3).FieldName = "Fee"
                    CaseGrid.Columns(3).Header = "Fee"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Ref"
                    CaseGrid.Columns(4).Header = "Ref"
                    CaseGrid.Columns(5).FieldName = "Narrative"
                    CaseGrid.Columns(5).Header = "Narrative"
                    CaseGrid.Columns(6).FieldName = "Date"
                    CaseGrid.Columns(6).Header = "Date"
                    ' This total uses NumericDisplayFormat(), the same format as the Fee cells.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fee", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                Case "Fees Issued Last Year to Date"
                    ' This case is again the shared Fees Issued layout, with seven columns and a
                    ' single Fee total.
                    Me.Title = "Fees Issued Last Year to Date"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    CaseGrid.Columns(2).FieldName = "Matter"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    CaseGrid.Columns(3).FieldName = "Fee"
                    CaseGrid.Columns(3).Header = "Fee"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Ref"
                    CaseGrid.Columns(4).Header = "Ref"
                    CaseGrid.Columns(5).FieldName = "Narrative"
                    CaseGrid.Columns(5).Header = "Narrative"
                    CaseGrid.Columns(6).FieldName = "Date"
                    CaseGrid.Columns(6).Header = "Date"
                    ' This uses the same total format as the year to date case.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fee", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                Case "Fees Issued Last Year"
                    ' This is the last of the Fees Issued cases. Its columns, formats and total
                    ' match the other Fees Issued cases exactly.
                    Me.Title = "Fees Issued Last Year"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    CaseGrid.Columns(2).FieldName = "Matter"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    CaseGrid.Columns(3).FieldName = "Fee"
                    CaseGrid.Columns(3).Header = "Fee"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Ref"
                    CaseGrid.Columns(4).Header = "Ref"
                    CaseGrid.Columns(5).FieldName = "Narrative"
                    CaseGrid.Columns(5).Header = "Narrative"
                    CaseGrid.Columns(6).FieldName = "Date"
                    CaseGrid.Columns(6).Header = "Date"
                    ' Both the total and the Fee cells go through NumericDisplayFormat().
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fee", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                ' The four TimeDayBook cases share one seven-column layout with a Charge total.
                ' They differ only in their title and in the function name passed on to LoadCase.
                Case "TimeDayBook"
                    ' Time and Charge are separate columns. Only Charge gets a display format and
                    ' a footer sum, so Time shows as the data supplies it and is not summed.
                    Me.Title = "My Time Day Book"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    ' This field name contains a space and has to match the loaded column name
                    ' exactly. The other three TimeDayBook cases use the same name.
                    CaseGrid.Columns(2).FieldName = "Matter Description"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    CaseGrid.Columns(3).FieldName = "Date"
                    CaseGrid.Columns(3).Header = "Date"
                    CaseGrid.Columns(4).FieldName = "Comment"
                    CaseGrid.Columns(4).Header = "Comment"
                    CaseGrid.Columns(5).FieldName = "Time"
                    CaseGrid.Columns(5).Header = "Time"
                    CaseGrid.Columns(6).FieldName = "Charge"
                    CaseGrid.Columns(6).Header = "Charge"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' The Charge total adds up every row shown. For example, charges of 40, 60 and
                    ' 25 give a footer of 125.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Charge", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                Case "TimeDayBookforWeek"
                    ' This case has the same seven-column layout as TimeDayBook. The title is the
                    ' only visible difference.
                    Me.Title = "Time Recorded This Week"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    CaseGrid.Columns(2).FieldName = "Matter Description"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    CaseGrid.Columns(3).FieldName = "Date"
                    CaseGrid.Columns(3).Header = "Date"
                    CaseGrid.Columns(4).FieldName = "Comment"
                    CaseGrid.Columns(4).Header = "Comment"
                    CaseGrid.Columns(5).FieldName = "Time"
                    CaseGrid.Columns(5).Header = "Time"
                    CaseGrid.Columns(6).FieldName = "Charge"
                    CaseGrid.Columns(6).Header = "Charge"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Charge", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                Case "TimeDayBookforMonth"
                    ' This case is again the TimeDayBook layout, with Charge at index 6 as the
                    ' only formatted and totalled column.
                    Me.Title = "Time Recorded This Month"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    CaseGrid.Columns(2).FieldName = "Matter Description"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    CaseGrid.Columns(3).FieldName = "Date"
                    CaseGrid.Columns(3).Header = "Date"
                    CaseGrid.Columns(4).FieldName = "Comment"
                    CaseGrid.Columns(4).Header = "Comment"
                    CaseGrid.Columns(5).FieldName = "Time"
                    CaseGrid.Columns(5).Header = "Time"
                    CaseGrid.Columns(6).FieldName = "Charge"
                    CaseGrid.Columns(6).Header = "Charge"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Charge", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                ' This case uses the same seven-column TimeDayBook layout and ends with a second
                ' title assignment after the trim.
                Case "TimeDayBookforYear"
                    Me.Title = "TimeDayBook for Year"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Client"
                    CaseGrid.Columns(1).Header = Globals.ClientLabel
                    CaseGrid.Columns(2).FieldName = "Matter Description"
                    CaseGrid.Columns(2).Header = Globals.MatterLabel & " Description"
                    CaseGrid.Columns(3).FieldName = "Date"
                    CaseGrid.Columns(3).Header = "Date"
                    CaseGrid.Columns(4).FieldName = "Comment"
                    CaseGrid.Columns(4).Header = "Comment"
                    CaseGrid.Columns(5).FieldName = "Time"
                    CaseGrid.Columns(5).Header = "Time"
                    CaseGrid.Columns(6).FieldName = "Charge"
                    CaseGrid.Columns(6).Header = "Charge"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Charge", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 7
                        CaseGrid.Columns.RemoveAt(7)
                    Loop
                    ' This title is assigned after the one set at the top of the case, so this one
                    ' is what the dialog shows.
                    Me.Title = "Time Recorded This Year"
                ' The admin time cases have no client or matter columns. Code, Date, Comment, Time
                ' and Charge fill indexes 0 to 4, and the trim removes from index 5.
                Case "AdminTimeDayBookforYear"
                    ' Compared with the TimeDayBook cases, every field after Code sits two indexes
                    ' earlier. For example, Charge moves from index 6 to index 4, so code
                    ' referring to columns by position differs between the two groups of time
                    ' cases.
                    Me.Title = "Admin Time Recorded This Year"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Date"
                    CaseGrid.Columns(1).Header = "Date"
                    CaseGrid.Columns(2).FieldName = "Comment"
                    CaseGrid.Columns(2).Header = "Comment"
                    CaseGrid.Columns(3).FieldName = "Time"
                    CaseGrid.Columns(3).Header = "Time"
                    CaseGrid.Columns(4).FieldName = "Charge"
                    CaseGrid.Columns(4).Header = "Charge"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Charge", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 5
                        CaseGrid.Columns.RemoveAt(5)
                    Loop
                Case "AdminTimeDayBookforMonth"
                    ' This case has the same five-column layout as the yearly admin case, with
                    ' Charge as the only total.
                    Me.Title = "Admin Time Recorded This Month"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Date"
                    CaseGrid.Columns(1).Header = "Date"
                    CaseGrid.Columns(2).FieldName = "Comment"
                    CaseGrid.Columns(2).Header = "Comment"
                    CaseGrid.Columns(3).FieldName = "Time"
                    CaseGrid.Columns(3).Header = "Time"
                    CaseGrid.Columns(4).FieldName = "Charge"
                    CaseGrid.Columns(4).Header = "Charge"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Charge", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 5
                        CaseGrid.Columns.RemoveAt(5)
                    Loop
                Case "AdminTimeDayBookforWeek"
                    ' This case is the same admin layout. Its title reads "Admin Time DayBook for
                    ' Week", while the month and year cases use the "Admin Time Recorded This"
                    ' wording.
                    Me.Title = "Admin Time DayBook for Week"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Date"
                    CaseGrid.Columns(1).Header = "Date"
                    CaseGrid.Columns(2).FieldName = "Comment"
                    CaseGrid.Columns(2).Header = "Comment"
                    CaseGrid.Columns(3).FieldName = "Time"
                    CaseGrid.Columns(3).Header = "Time"
                    CaseGrid.Columns(4).FieldName = "Charge"
                    CaseGrid.Columns(4).Header = "Charge"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Charge", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 5
                        CaseGrid.Columns.RemoveAt(5)
                    Loop
                ' This case keeps only the first three columns, like OpenMatter.
                Case "EffectivelyComplete"
                    ' The title places MatterLabel in the middle, so a MatterLabel of "Case" gives
                    ' "Effectively complete Cases".
                    Me.Title = "Effectively complete " & Globals.MatterLabel & "s"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Name"
                    CaseGrid.Columns(2).FieldName = "Description"
                    Do While CaseGrid.Columns.Count > 3
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                ' OSFees gets no display format or total, so its values show as loaded.
                Case "OSFees"
                    ' Column 1 is bound to Description, not Name as in OpenMatter. Column 2
                    ' carries the OSFees figure, and that field shares its name with the case key.
                    Me.Title = "Outstanding Fees"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(2).FieldName = "OSFees"
                    CaseGrid.Columns(2).Header = "OS Fees"
                    Do While CaseGrid.Columns.Count > 3
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                ' The debtor columns get no numeric format or totals.
                Case "DebtorDays"
                    ' Five columns remain. The transaction date column has neither an UnboundType
                    ' nor a display format, and neither DebtorDays nor DebtorEntries is summed.
                    Me.Title = "Debtors days"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(2).FieldName = "TransDate"
                    CaseGrid.Columns(2).Header = "Transaction Date"
                    CaseGrid.Columns(3).FieldName = "DebtorDays"
                    CaseGrid.Columns(3).Header = "Debtor Days"
                    CaseGrid.Columns(4).FieldName = "DebtorEntries"
                    CaseGrid.Columns(4).Header = "Debtor Entries"
                    Do While CaseGrid.Columns.Count > 5
                        CaseGrid.Columns.RemoveAt(5)
                    Loop
                ' This is the widest layout. It uses indexes 0 to 7 and trims from index 8, so the
                ' markup grid must hold at least eight columns.
                Case "DraftInvoices"
                    ' Each of the five money columns, Total, Fees, Outlay, MiscOutlay and VAT,
                    ' gets NumericDisplayFormat() and its own sum. The footer therefore carries
                    ' five separate totals, none of them combined.
                    Me.Title = "Draft Invoices"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(2).FieldName = "Date"
                    CaseGrid.Columns(2).Header = "Date"
                    CaseGrid.Columns(3).FieldName = "Total"
                    CaseGrid.Columns(3).Header = "Total"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' Each total is added next to its column here. Totals refer to fields by name,
                    ' not by column index, so the order in which they are added does not have to
                    ' follow the column order.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Total", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.Columns(4).FieldName = "Fees"
                    CaseGrid.Columns(4).Header = "Fees"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fees", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.Columns(5).FieldName = "Outlay"
                    CaseGrid.Columns(5).Header = "Outlay"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Outlay", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    ' MiscOutlay appears only in this Dashboard layout. The KnowYourClient
                    ' DraftInvoices case has no MiscOutlay column.
                    CaseGrid.Columns(6).FieldName = "MiscOutlay"
                    CaseGrid.Columns(6).Header = "Misc Outlay"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "MiscOutlay", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.Columns(7).FieldName = "VAT"
                    CaseGrid.Columns(7).Header = "VAT"
                    CaseGrid.Columns(7).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "VAT", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    ' The trim from index 8 keeps indexes 0 to 7, which matches the eight columns
                    ' assigned above.
                    Do While CaseGrid.Columns.Count > 8
                        CaseGrid.Columns.RemoveAt(8)
                    Loop
            End Select
        ElseIf _location = "KnowYourClient" Or _location = "KnowYourClientGroup" Then
            ' KnowYourClient and KnowYourClientGroup get identical layouts here. Only the location
            ' value passed to LoadCase differs between them.
            Select Case _function
                ' On this view column 1 shows the Started date instead of a name. Description is
                ' given a width of 600 to fill the space.
                Case "OpenMatter"
                    Me.Title = "Open " & Globals.MatterLabel & "s"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Started"
                    CaseGrid.Columns(1).Header = "Started"
                    ' Started is given the DateTime unbound type, the same way the date columns on
                    ' the Dashboard are.
                    CaseGrid.Columns(1).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    CaseGrid.Columns(2).FieldName = "Description"
                    CaseGrid.Columns(2).Header = "Description"
                    CaseGrid.Columns(2).Width = "600"
                    Do While CaseGrid.Columns.Count > 3
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                ' This key exists only in this branch. The Dashboard branch has no
                ' OpenMatterThisYear case, so passing it with the Dashboard location leaves the
                ' markup grid unchanged before the rows load.
                Case "OpenMatterThisYear"
                    Me.Title = "Open " & Globals.MatterLabel & "s this year"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Started"
                    CaseGrid.Columns(1).Header = "Started"
                    CaseGrid.Columns(1).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    CaseGrid.Columns(2).FieldName = "Description"
                    CaseGrid.Columns(2).Header = "Description"
                    CaseGrid.Columns(2).Width = "600"
                    Do While CaseGrid.Columns.Count > 3
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                ' On this view column 1 is Description and column 2 is the date, so the trim
                ' starts at 3.
                Case "DormantMatter"
                    Me.Title = "My dormant " & Globals.MatterLabel & "s"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    ' The header here is capitalised as "Last Action Date", whereas the Dashboard
                    ' version reads "Last action date".
                    CaseGrid.Columns(2).FieldName = "LastActionDate"
                    CaseGrid.Columns(2).Header = "Last Action Date"
                    CaseGrid.Columns(2).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    Do While CaseGrid.Columns.Count > 3
                        CaseGrid.Columns.RemoveAt(3)
                    Loop
                ' Both the fee and the WIP are totalled here, whereas the Dashboard version of
                ' this case totals only WIP.
                Case "InvoiceDatePassed"
                    ' The Name column is dropped compared with the Dashboard case, so every later
                    ' field sits one index lower. Five columns remain after the trim.
                    Me.Title = Globals.MatterLabel & "s where expected invoice date has passed"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(2).FieldName = "ExpectedBillDate"
                    CaseGrid.Columns(2).Header = "Expected bill date"
                    CaseGrid.Columns(2).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    ' On the KnowYourClient view this figure is bound to EstFee, while the
                    ' Dashboard binds it to EstimatedFee. The rows loaded for each location must
                    ' supply the names used here.
                    CaseGrid.Columns(3).FieldName = "EstFee"
                    If Globals.UseFeeTypes = True Then
                        CaseGrid.Columns(3).Header = "Fee amount"
                    Else
                        CaseGrid.Columns(3).Header = "Estimated fee"
                    End If
                    ' Unlike the Dashboard case, the fee column here gets NumericDisplayFormat(),
                    ' which matches the EstFee total added below.
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "WIP"
                    CaseGrid.Columns(4).Header = "WIP"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' For example, rows with WIP of 300 and 200 and fees of 1000 and 500 give
                    ' footer totals of 500 under WIP and 1500 under EstFee.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "WIP", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "EstFee", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 5
                        CaseGrid.Columns.RemoveAt(5)
                    Loop
                Case "NoEstimateFee"
                    ' The title wording follows UseFeeTypes in the same way as the Dashboard
                    ' NoEstimateFee case.
                    If Globals.UseFeeTypes = True Then
                        Me.Title = Globals.MatterLabel & "s with no fee amount"
                    Else
                        Me.Title = Globals.MatterLabel & "s with no estimated fee"
                    End If
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(1).Width = "600"
                    ' Only two columns remain here, Code and the widened Description. The trim
                    ' starts at index 2.
                    Do While CaseGrid.Columns.Count > 2
                        CaseGrid.Columns.RemoveAt(2)
                    Loop

                ' The EstFee total is added as well as the WIP total. The percentage column has no
                ' total.
                Case "ApproachingEstimateFee"
                    ' The title here is fixed to the "approaching estimate fee" wording and does
                    ' not read UseFeeTypes, while the fee and percentage headers below still
                    ' switch on it.
                    Me.Title = Globals.MatterLabel & "s approaching estimate fee"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    ' EstFee sits at index 2 here, one lower than the Dashboard EstimatedFee at
                    ' index 3, because this view has no Name column.
                    CaseGrid.Columns(2).FieldName = "EstFee"
                    If Globals.UseFeeTypes = True Then
                        CaseGrid.Columns(2).Header = "Fee amount"
                    Else
                        CaseGrid.Columns(2).Header = "Estimated fee"
                    End If
                    CaseGrid.Columns(2).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(3).FieldName = "WIP"
                    CaseGrid.Columns(3).Header = "WIP"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' The Dashboard binds this to PercentageOfEstimatedFee, but here the field is
                    ' Percentage. No display format is set, so values show as they are loaded.
                    CaseGrid.Columns(4).FieldName = "Percentage"
                    If Globals.UseFeeTypes = True Then
                        CaseGrid.Columns(4).Header = "Percentage of fee amount"
                    Else
                        CaseGrid.Columns(4).Header = "Percentage of estimated fee"
                    End If
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "WIP", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "EstFee", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 5
                        CaseGrid.Columns.RemoveAt(5)
                    Loop

                ' Like NoEstimateFee and NoEstimateGiven on this view, this case keeps just Code
                ' and Description.
                Case "ApproachingLockedUp"
                    ' This Case label is spelled ApproachingLockedUp with a capital U, while the
                    ' Dashboard label is ApproachingLockedup. Each location matches only its own
                    ' spelling.
                    Me.Title = Globals.MatterLabel & "s approaching locked up value"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(1).Width = "600"
                    Do While CaseGrid.Columns.Count > 2
                        CaseGrid.Columns.RemoveAt(2)
                    Loop

                ' This has the same two-column layout as NoEstimateFee on this view.
                Case "NoEstimateGiven"
                    ' The title is fixed and does not read UseFeeTypes. Code and the widened
                    ' Description are the only columns kept.
                    Me.Title = Globals.MatterLabel & "s with no estimate given"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(1).Width = "600"
                    Do While CaseGrid.Columns.Count > 2
                        CaseGrid.Columns.RemoveAt(2)
                    Loop

                ' FeesCurrent, FeesYTD and FeesLastQuarter share one layout with four sum totals.
                ' They differ only in title and in the function name passed to LoadCase.
                Case "FeesCurrent"
                    ' The title is fixed. Date is declared DateTime, BillNo is left unformatted,
                    ' and Total, Fees, VAT and Outlay each get the shared numeric format.
                    Me.Title = "Fees current month"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Date"
                    CaseGrid.Columns(1).Header = "Date"
                    CaseGrid.Columns(1).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    ' BillNo is neither formatted nor totalled, so bill numbers show as loaded.
                    CaseGrid.Columns(2).FieldName = "BillNo"
                    CaseGrid.Columns(2).Header = "Bill no"
                    CaseGrid.Columns(3).FieldName = "Total"
                    CaseGrid.Columns(3).Header = "Total"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Fees"
                    CaseGrid.Columns(4).Header = "Fees"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(5).FieldName = "VAT"
                    CaseGrid.Columns(5).Header = "VAT"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(6).FieldName = "Outlay"
                    CaseGrid.Columns(6).Header = "Outlay"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' All four totals sum the bill columns above using the shared numeric format.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Total", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fees", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "VAT", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Outlay", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})

                ' This has the same layout as FeesCurrent. Only the title and the function name
                ' given to LoadCase differ.
                Case "FeesYTD"
                    ' FeesYTD repeats the FeesCurrent column setup line for line. A layout change
                    ' therefore has to be made in all three fees cases on this view.
                    Me.Title = "Fees year to date"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Date"
                    CaseGrid.Columns(1).Header = "Date"
                    CaseGrid.Columns(1).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    CaseGrid.Columns(2).FieldName = "BillNo"
                    CaseGrid.Columns(2).Header = "Bill no"
                    CaseGrid.Columns(3).FieldName = "Total"
                    CaseGrid.Columns(3).Header = "Total"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Fees"
                    CaseGrid.Columns(4).Header = "Fees"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(5).FieldName = "VAT"
                    CaseGrid.Columns(5).Header = "VAT"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(6).FieldName = "Outlay"
                    CaseGrid.Columns(6).Header = "Outlay"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Total", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fees", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "VAT", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Outlay", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})

                ' This has the same layout as FeesCurrent. Only the title and the function name
                ' given to LoadCase differ.
                Case "FeesLastQuarter"
                    ' This case is the third copy of the fees layout, with the same four sums on
                    ' Total, Fees, VAT and Outlay.
                    Me.Title = "Fees last quarter"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Date"
                    CaseGrid.Columns(1).Header = "Date"
                    CaseGrid.Columns(1).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    CaseGrid.Columns(2).FieldName = "BillNo"
                    CaseGrid.Columns(2).Header = "Bill no"
                    CaseGrid.Columns(3).FieldName = "Total"
                    CaseGrid.Columns(3).Header = "Total"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Fees"
                    CaseGrid.Columns(4).Header = "Fees"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(5).FieldName = "VAT"
                    CaseGrid.Columns(5).Header = "VAT"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(6).FieldName = "Outlay"
                    CaseGrid.Columns(6).Header = "Outlay"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Total", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fees", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "VAT", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Outlay", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})

                ' The fee earner header comes from KHCommonControls.SharedProc.FELabel, so it
                ' follows the same configurable wording as other fee earner labels.
                Case "TimeRecLastMonth"
                    ' The layout has seven columns: code, date, fee earner, time, rate, charge and
                    ' comment. Only Charge is formatted and summed, so Rate and Time show as
                    ' loaded.
                    Me.Title = "Time Recorded in the last 30 days"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Date"
                    CaseGrid.Columns(1).Header = "Date"
                    CaseGrid.Columns(1).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    CaseGrid.Columns(2).FieldName = "FeeEarn"
                    CaseGrid.Columns(2).Header = KHCommonControls.SharedProc.FELabel
                    CaseGrid.Columns(3).FieldName = "Time"
                    CaseGrid.Columns(3).Header = "Time"
                    CaseGrid.Columns(4).FieldName = "Rate"
                    CaseGrid.Columns(4).Header = "Rate"
                    ' Charge sits at index 5 here, whereas the Dashboard TimeDayBook layouts put
                    ' it at index 6. The footer sum finds it by field name, so the position change
                    ' does not affect the total.
                    CaseGrid.Columns(5).FieldName = "Charge"
                    CaseGrid.Columns(5).Header = "Charge"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(6).FieldName = "Comment"
                    CaseGrid.Columns(6).Header = "Comment"
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Charge", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})

                ' On this view WIP drops the client columns that the Dashboard WIP case shows,
                ' leaving four columns.
                Case "WIP"
                    Me.Title = "Current work in progress"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    ' WIP moves to index 2 here, from index 4 on the Dashboard. For example, WIP
                    ' values of 1200 and 800 give a footer sum of 2000.
                    CaseGrid.Columns(2).FieldName = "WIP"
                    CaseGrid.Columns(2).Header = "WIP"
                    CaseGrid.Columns(2).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(3).FieldName = "LastTimeEntryDate"
                    CaseGrid.Columns(3).Header = "Last Time Entry Date"
                    CaseGrid.Columns(3).UnboundType = DevExpress.Data.UnboundColumnType.DateTime
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "WIP", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 4
                        CaseGrid.Columns.RemoveAt(4)
                    Loop

                ' Each balance column gets a fixed width and its own sum total. The trim removes
                ' from index 6, so exactly six columns remain.
                Case "CurrentBalance"
                    ' The title wraps MatterLabel, so a MatterLabel of "Case" gives "Current Case
                    ' Balances". Four balance fields follow: DebtBal, OutlayBal, ClientCurBal and
                    ' ClientDepBal.
                    Me.Title = "Current " & Globals.MatterLabel & " Balances"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(1).Width = "250"
                    CaseGrid.Columns(2).FieldName = "DebtBal"
                    CaseGrid.Columns(2).Header = "Billing A/c"
                    CaseGrid.Columns(2).Width = "200"
                    CaseGrid.Columns(2).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(3).FieldName = "OutlayBal"
                    CaseGrid.Columns(3).Header = "Outlay A/c"
                    CaseGrid.Columns(3).Width = "200"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "ClientCurBal"
                    ' Both client account headers are built from ClientLabel. With a ClientLabel
                    ' of "Client", they read "Client Current A/c" and "Client Deposit A/c".
                    CaseGrid.Columns(4).Header = Globals.ClientLabel & " Current A/c"
                    CaseGrid.Columns(4).Width = "200"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(5).FieldName = "ClientDepBal"
                    CaseGrid.Columns(5).Header = Globals.ClientLabel & " Deposit A/c"
                    CaseGrid.Columns(5).Width = "200"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' The four sums are separate, one for each balance column. No total adds
                    ' across the columns, so the footer shows no combined balance.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "DebtBal", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "OutlayBal", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "ClientCurBal", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "ClientDepBal", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    Do While CaseGrid.Columns.Count > 6
                        CaseGrid.Columns.RemoveAt(6)
                    Loop

                ' OSInvoices here binds InvoiceNo, ValueOS and DaysOutstanding. The Dashboard
                ' OSInvoice case binds InvoiceRef, Outstanding and DaysOld instead. Only the
                ' outstanding amount is totalled.
                Case "OSInvoices"
                    ' Total at index 4 gets the same numeric format as ValueOS but no footer sum.
                    ' DaysOutstanding gets no format.
                    Me.Title = "Outstanding invoices"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    CaseGrid.Columns(2).FieldName = "InvoiceNo"
                    CaseGrid.Columns(2).Header = "Bill no"
                    CaseGrid.Columns(3).FieldName = "Date"
                    CaseGrid.Columns(3).Header = "Date"
                    CaseGrid.Columns(4).FieldName = "Total"
                    CaseGrid.Columns(4).Header = "Total"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(5).FieldName = "ValueOS"
                    CaseGrid.Columns(5).Header = "OS Amount"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(6).FieldName = "DaysOutstanding"
                    CaseGrid.Columns(6).Header = "Days outstanding"
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "ValueOS", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})

                ' Unlike the Dashboard DraftInvoices case there is no Date column and no trim
                ' here. Count is shown as a whole number.
                Case "DraftInvoices"
                    Me.Title = "Draft invoices"
                    CaseGrid.Columns(0).FieldName = "Code"
                    CaseGrid.Columns(1).FieldName = "Description"
                    CaseGrid.Columns(1).Header = "Description"
                    ' Count is bound at index 2, the position the Dashboard DraftInvoices case
                    ' uses for Date.
                    CaseGrid.Columns(2).FieldName = "Count"
                    CaseGrid.Columns(2).Header = "Count"
                    ' Count is a whole number, so it gets its own format with a 0 placeholder. For
                    ' example, 12345 shows as "12,345", 0 shows as "0" and -7 shows as "-7".
                    CaseGrid.Columns(2).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = "###,###,###,##0;-###,###,###,##0"}
                    ' Total, Fees, Outlay and VAT each get the shared numeric format and a sum,
                    ' four totals in all. Count is formatted but not summed.
                    CaseGrid.Columns(3).FieldName = "Total"
                    CaseGrid.Columns(3).Header = "Total"
                    CaseGrid.Columns(3).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(4).FieldName = "Fees"
                    CaseGrid.Columns(4).Header = "Fees"
                    CaseGrid.Columns(4).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(5).FieldName = "Outlay"
                    CaseGrid.Columns(5).Header = "Outlay"
                    CaseGrid.Columns(5).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    CaseGrid.Columns(6).FieldName = "VAT"
                    CaseGrid.Columns(6).Header = "VAT"
                    CaseGrid.Columns(6).EditSettings = New DevExpress.Xpf.Editors.Settings.TextEditSettings() With {.DisplayFormat = NumericDisplayFormat()}
                    ' For example, two rows with fees of 400 and 600 give a Fees footer of 1000.
                    ' The other three totals work the same way, each on its own field.
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Total", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Fees", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "Outlay", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
                    CaseGrid.TotalSummary.Add(New GridSummaryItem With {.FieldName = "VAT", .SummaryType = DevExpress.Data.SummaryItemType.Sum, .DisplayFormat = NumericDisplayFormat()})
            End Select
        End If
        ' This runs after all the column setup, so the rows are loaded into the final field names
        ' and totals. It runs for every location and function pair, including ones no case above
        ' handles.
        Me.LoadCase(_function, _location, _target)
    End Sub

End Class
