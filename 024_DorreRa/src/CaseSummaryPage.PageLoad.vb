' Fills the case summary page for the current matter from one multi-table database call, then
' turns the figures into text, percentage bars and colour warnings. PageLoad runs only when the
' current matter code differs from msLastCaseViewed. It first sizes the comment box from column
' metadata, then reads thirteen result tables by fixed position. The first table supplies the
' matter row, whose money fields feed the text boxes, five percentage bars, and the locked-up and
' profit/loss totals. Court dates, outstanding diary entries, undertakings, work in progress and
' activities are each rebuilt as bordered rows in a Grid built in code, after which every table
' and the dsPageLoad dataset are disposed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class CaseSummaryPage
    Inherits System.Windows.Controls.UserControl


#Region "Page Load"


    ''' <summary>
    ''' PageLoad takes no arguments and reads the matter from Globals.oMainWindow.moCurrentMatter,
    ''' so the current matter must be set before it is called. It writes straight into the page's
    ''' controls and into the class fields msLastCaseViewed, dsPageLoad, OldEstimateValue,
    ''' OldExpBillD and IsLoadPage. A failure inside the main Try is reported only through
    ''' IsLoadPage and the logged error.
    ''' </summary>
    Private Sub PageLoad()


        ' These three totals are declared outside the Try body so the profit/loss step at the end
        ' can combine figures gathered from different result tables. Each starts at zero, so a
        ' table without rows adds nothing to the result.
        Dim lnk_orignial_Total_value As Decimal = 0
        Dim lnk_orignial_Total_Charge As Decimal = 0
        Dim lnk_profit_val As Decimal = 0

        ' On the first call msLastCaseViewed is empty. After that the page is refilled only when
        ' the current matter code differs from the last one shown. Calling PageLoad again for the
        ' same matter leaves every control as it is, so a forced refresh has to change or clear
        ' msLastCaseViewed first.
        If String.IsNullOrEmpty(msLastCaseViewed) OrElse Not Globals.oMainWindow.moCurrentMatter.MatterCode = msLastCaseViewed Then
            ' The code is recorded before the Try begins. A load that throws therefore still
            ' counts as viewed, and a later call for the same matter skips the reload.
            msLastCaseViewed = Globals.oMainWindow.moCurrentMatter.MatterCode

            ' Resets the profit/loss box to zero at two places before anything else. If the load
            ' stops before the final step, the previous matter's figure is not left on screen.
            txtProfitLoss.Text = ConvertToDec(0, 2)

            ' The skin is optional. It is looked up only when the application resources contain a
            ' key MyAppSkin, TryCast gives Nothing if that resource is another type, and any error
            ' is swallowed. A Nothing skin makes the work-in-progress and activity progress bars
            ' fall back to a width of 80.
            Dim oAppSkin As KHSkins.AppSkin = Nothing
            If Application.Current IsNot Nothing AndAlso Application.Current.Resources IsNot Nothing AndAlso Application.Current.Resources.Contains("MyAppSkin") Then
                Try
                    oAppSkin = TryCast(Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
                Catch
                End Try
            End If

            ' The expected-bill date picker cannot go beyond today plus the number of months read
            ' from the EstimateDateMaxLimit setting. The setting is converted to the integer that
            ' AddMonths needs, so a setting of 6 caps the picker six months from today.
            txtExpBillD.MaxValue = DateTime.Today.AddMonths(KHCommonControls.SharedProc.GetConfigurationSetting("EstimateDateMaxLimit"))
            Try

                ' Empties a dataset left over from an earlier call, if the field still holds one.
                ' A successful load disposes the dataset and sets the field to Nothing at the end,
                ' so this only matters after an earlier load stopped part way.
                If Not IsNothing(dsPageLoad) Then
                    dsPageLoad.Clear()
                End If

                ' Puts the outlay bar into its neutral state before any figures arrive: green on
                ' light grey, determinate and empty. The outlay section further down recolours it
                ' from the budget.
                pbPOL.Foreground = New SolidColorBrush(Colors.Green)
                pbPOL.Background = New SolidColorBrush(Colors.LightGray)
                pbPOL.IsIndeterminate = False
                pbPOL.Value = 0


                Dim dsmaxBillInstr As DataSet = Nothing
                Try
                    ' Fetches column metadata rows carrying ColumnName and maxlength. Any error
                    ' from the call is swallowed here, leaving dsmaxBillInstr as Nothing.
                    dsmaxBillInstr = DBCode.FillDataSetWithoutTransactionStayConnected("SPGetMatterColumns")
                Catch

                End Try


                ' Looks for the row whose ColumnName is comment in any letter case and copies its
                ' maxlength into txtComment.MaxLength, so the comment box is capped at that
                ' length. If no row matches, the box keeps whatever limit it already had.
                For Each row As DataRow In dsmaxBillInstr.Tables(0).Rows
                    If row.Item("ColumnName").ToString.ToLower = "comment" Then
                        txtComment.MaxLength = row.Item("maxlength")
                    End If
                Next
                ' The field is set to Nothing before the new fill. If the call below throws,
                ' dsPageLoad therefore does not keep the previous matter's tables.
                dsPageLoad = Nothing


                ' One stored-procedure call, given the matter code, returns every table used
                ' below. The code reads the tables by position from Item(0) to Item(12), so the
                ' procedure's result order is part of this method's contract.
                dsPageLoad = DBCode.FillDataSetWithoutTransactionStayConnected("CaseSummaryPageLoad", Globals.oMainWindow.moCurrentMatter.MatterCode)

                ' Resets the outlay bar to empty again now that the data call has returned; the
                ' outlay section below sets the final value.
                pbPOL.Value = 0
                ' The table and row variables are declared outside the With block so the clean-up
                ' after it can clear them, whichever branches ran inside.
                Dim dtGlances As DataTable
                Dim dtFeesIssuedCurr As DataTable
                Dim dtOutlay As DataTable
                Dim dtDebt As DataTable
                Dim dtWriteOffValue As DataTable
                Dim dtActivityTotal As DataTable
                Dim dtUndertakings As DataTable
                Dim dtActivity As DataTable
                Dim dtCourtDates As DataTable
                Dim dtOSDates As DataTable
                Dim dtWorkInProgress As DataTable
                Dim dtTotalMatterCost As DataTable
                Dim drGlances As DataRow = Nothing
                Dim drFileGlances As DataRow = Nothing
                Dim drMatterGlances As DataRow = Nothing
                ' Every amount starts at zero and every formatted string starts empty. When the
                ' fees-issued table or the matter row is missing, the sections below show blanks
                ' or zero-based results instead of stale values.
                Dim decFeesIssueAmount As Decimal = 0
                Dim strCurFeesIssued As String = ""
                Dim decTotalCharge As Decimal = 0
                Dim strTotalCharge As String = ""
                Dim decChargeBal As Decimal = 0
                Dim strChargeBal As String = ""
                Dim decEstFee As Decimal = 0
                Dim strEstFee As String = ""
                Dim decOutlayBal As Decimal = 0
                Dim strOutlayBal As String = ""
                Dim decDebtBal As Decimal = 0
                Dim strDebtBal As String = ""

                ' Tables are read only when the call returned at least one. An empty result skips
                ' straight to the profit/loss step, which then works with zeros. Once any table
                ' exists, all thirteen positions are indexed, so a result with fewer tables throws
                ' and ends in the Catch.
                If Not dsPageLoad.Tables.Count = 0 Then
                    With dsPageLoad.Tables
                        ' Table 12 carries the UnbilledDoc, BilledDoc, TotalDoc and WriteOffDoc
                        ' figures that the account summary near the end shows.
                        Dim dtWriteOff As DataTable = .Item(12)
                        ' Only the first row of table 11 is used, and it supplies OSFees.
                        ' drGlances stays Nothing when the table is empty, and the
                        ' outstanding-fees box is then blanked further down.
                        dtGlances = .Item(11)

                        If dtGlances.Rows IsNot Nothing AndAlso dtGlances.Rows.Count > 0 Then
                            drGlances = dtGlances.Rows(0)
                        End If

                        ' The first row of table 10 gives FeesIssued. This drives the fees-issued
                        ' text and bars, and it is also kept in lnk_orignial_Total_Charge for the
                        ' profit/loss calculation at the end.
                        dtFeesIssuedCurr = .Item(10)

                        If dtFeesIssuedCurr.Rows IsNot Nothing AndAlso dtFeesIssuedCurr.Rows.Count > 0 Then
                            ' The row value is converted implicitly to Decimal, so FeesIssued must
                            ' hold a number. A DBNull here throws and sends the whole load into
                            ' the Catch.
                            decFeesIssueAmount = dtFeesIssuedCurr.Rows(0).Item("FeesIssued")
                            lnk_orignial_Total_Charge = decFeesIssueAmount
                            strCurFeesIssued = ConvertToCurrencyWithParentheses(decFeesIssueAmount)
                        End If

                        ' Tables 9 and 8 hold the outlay and debt ageing rows used by the O/s date
                        ' boxes. The first row of table 7 holds WriteOffValue and is kept in
                        ' drFileGlances; it stays Nothing when table 7 is empty.
                        dtOutlay = .Item(9)
                        dtDebt = .Item(8)
                        dtWriteOffValue = .Item(7)
                        If dtWriteOffValue.Rows IsNot Nothing AndAlso dtWriteOffValue.Rows.Count > 0 Then
                            drFileGlances = dtWriteOffValue.Rows(0)
                        End If
                        ' The remaining tables are: 6 the activity grand totals, 5 the
                        ' undertakings, 4 the per-activity rows, 3 the court dates, 2 the
                        ' outstanding diary entries, 1 the work-in-progress rows, and 0 the single
                        ' matter row that most of the page is built from.
                        dtActivityTotal = .Item(6)
                        dtUndertakings = .Item(5)
                        dtActivity = .Item(4)
                        dtCourtDates = .Item(3)
                        dtOSDates = .Item(2)
                        dtWorkInProgress = .Item(1)
                        dtTotalMatterCost = .Item(0)


                        ' The first row of table 0 is the matter record. Its money columns are
                        ' converted implicitly to Decimal, so they must hold numbers rather than
                        ' DBNull. Each one is also formatted once with
                        ' ConvertToCurrencyWithParentheses so the same display string can be
                        ' reused in several boxes.
                        If dtTotalMatterCost.Rows IsNot Nothing AndAlso dtTotalMatterCost.Rows.Count > 0 Then
                            drMatterGlances = dtTotalMatterCost.Rows(0)
                            decTotalCharge = drMatterGlances.Item("TotalCharge")
                            strTotalCharge = ConvertToCurrencyWithParentheses(decTotalCharge)


                            decChargeBal = drMatterGlances.Item("ChargeBal")
                            strChargeBal = ConvertToCurrencyWithParentheses(decChargeBal)

                            decEstFee = drMatterGlances.Item("EstFee")
                            strEstFee = ConvertToCurrencyWithParentheses(decEstFee)

                            decOutlayBal = drMatterGlances.Item("OutlayBal")
                            strOutlayBal = ConvertToCurrencyWithParentheses(decOutlayBal)

                            decDebtBal = drMatterGlances.Item("DebtBal")
                            strDebtBal = ConvertToCurrencyWithParentheses(decDebtBal)

                        End If

                        ' The fees-issued bar compares FeesIssued from table 10 with the matter's
                        ' estimated fee. It is only computed when the matter row exists; otherwise
                        ' the text is blanked and the bar is reset to green and empty.
                        If dtTotalMatterCost.Rows.Count <> 0 Then
                            txtFeesIssuedDate.Text = strCurFeesIssued
                            Dim sup_est = decEstFee
                            Dim sup_act = decFeesIssueAmount
                            ' A zero estimate cannot be divided by, so no percentage text is
                            ' shown. Any positive amount paints both the bar and its background
                            ' with the #FFFF0032 brush and sets the value to 100. A zero or
                            ' negative amount leaves the bar green and empty.
                            If sup_est = 0 Then
                                Dim converter As New System.Windows.Media.BrushConverter
                                System.Windows.Forms.Application.EnableVisualStyles()
                                txtFeeToDatePersent.Text = ""
                                If sup_act > 0 Then
                                    pbFeeDate.Background = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbFeeDate.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbFeeDate.Value = 100
                                Else
                                    pbFeeDate.Foreground = New SolidColorBrush(Colors.Green)
                                    pbFeeDate.Background = New SolidColorBrush(Colors.LightGray)
                                    pbFeeDate.IsIndeterminate = False
                                    pbFeeDate.Value = 0
                                End If
                                converter = Nothing

                            Else
                                Dim converter As New BrushConverter
                                Dim percent As Decimal
                                System.Windows.Forms.Application.EnableVisualStyles()
                                ' Worked example: 4,500 issued against a 5,000 estimate gives
                                ' 4,500 × 100 = 450,000, and 450,000 / 5,000 = 90. Rounding to two
                                ' places, half away from zero, gives 90.00, so the text reads
                                ' 90.00%.
                                percent = sup_act * 100
                                percent = percent / sup_est
                                percent = Math.Round(percent, 2, MidpointRounding.AwayFromZero)
                                ' A negative ratio is shown and plotted as its absolute value. For
                                ' example, −25.5 becomes 25.50% in both the text and the bar
                                ' value, and it is then coloured by the same thresholds as a
                                ' positive figure.
                                If percent >= 0 Then
                                    txtFeeToDatePersent.Text = percent.ToString("N2") & "%"
                                Else
                                    percent = percent * (-1)
                                    txtFeeToDatePersent.Text = percent.ToString("N2") & "%"
                                End If

                                ' The ProgressBar coerces a value above its Maximum down to that
                                ' Maximum. An overrun such as 130 therefore shows a full bar,
                                ' while the text keeps the real figure of 130.00%.
                                pbFeeDate.Value = CType(percent, Double)
                                ' The colour bands are: 90 and above uses the #FFFF0032 brush, 60
                                ' up to below 90 uses dark orange, and anything under 60 uses
                                ' green, all on light grey. The 90.00 from the example above lands
                                ' in the first band, and 89.99 would be dark orange.
                                If percent >= 90 Then
                                    pbFeeDate.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbFeeDate.Background = New SolidColorBrush(Colors.LightGray)
                                    pbFeeDate.IsIndeterminate = False
                                ElseIf percent >= 60 Then
                                    pbFeeDate.Foreground = New SolidColorBrush(Colors.DarkOrange)
                                    pbFeeDate.Background = New SolidColorBrush(Colors.LightGray)
                                    pbFeeDate.IsIndeterminate = False

                                Else
                                    pbFeeDate.Foreground = New SolidColorBrush(Colors.Green)
                                    pbFeeDate.Background = New SolidColorBrush(Colors.LightGray)
                                    pbFeeDate.IsIndeterminate = False
                                End If
                                converter = Nothing
                            End If
                        Else
                            txtFeesIssuedDate.Text = ""
                            txtFeeToDatePersent.Text = ""
                            pbFeeDate.Foreground = New SolidColorBrush(Colors.Green)
                            pbFeeDate.Background = New SolidColorBrush(Colors.LightGray)
                            pbFeeDate.IsIndeterminate = False
                            pbFeeDate.Value = 0
                        End If

                        ' The second fee bar measures fees issued plus ChargeBal against the same
                        ' estimated fee. With 2,000 issued, 1,000 of ChargeBal and a 5,000
                        ' estimate, 3,000 × 100 / 5,000 gives 60.00%, the lowest value in the
                        ' dark-orange band.
                        If dtTotalMatterCost.Rows.Count <> 0 Then
                            txtFeeToDateWPF.Text = ConvertToCurrencyWithParentheses(decFeesIssueAmount + decChargeBal)
                            Dim sup_est = decEstFee
                            Dim sup_act = decFeesIssueAmount + decChargeBal
                            ' This follows the same zero-estimate rule as the fees-issued bar. In
                            ' the zero-amount case this branch also resets brdOutlayActual's
                            ' background to white.
                            If sup_est = 0 Then
                                Dim converter As New System.Windows.Media.BrushConverter
                                System.Windows.Forms.Application.EnableVisualStyles()
                                txtFeeToDateWPFPersent.Text = ""
                                If sup_act > 0 Then
                                    pbFeeDateWPF.Background = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbFeeDateWPF.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbFeeDateWPF.Value = 100
                                Else
                                    brdOutlayActual.Background = Brushes.White
                                    pbFeeDateWPF.Foreground = New SolidColorBrush(Colors.Green)
                                    pbFeeDateWPF.Background = New SolidColorBrush(Colors.LightGray)
                                    pbFeeDateWPF.IsIndeterminate = False
                                    pbFeeDateWPF.Value = 0
                                End If
                                converter = Nothing

                            Else
                                ' The percentage steps here repeat the fees-issued calculation
                                ' with the combined amount, so changes to rounding or thresholds
                                ' have to be made in each copy of this block.
                                Dim converter As New BrushConverter
                                Dim percent As Decimal
                                System.Windows.Forms.Application.EnableVisualStyles()
                                percent = sup_act * 100
                                percent = percent / sup_est
                                percent = Math.Round(percent, 2, MidpointRounding.AwayFromZero)
                                If percent >= 0 Then
                                    txtFeeToDateWPFPersent.Text = percent.ToString("N2") & "%"
                                Else
                                    percent = percent * (-1)
                                    txtFeeToDateWPFPersent.Text = percent.ToString("N2") & "%"
                                End If

                                pbFeeDateWPF.Value = CType(percent, Double)
                                If percent >= 90 Then
                                    pbFeeDateWPF.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbFeeDateWPF.Background = New SolidColorBrush(Colors.LightGray)
                                    pbFeeDateWPF.IsIndeterminate = False
                                ElseIf percent >= 60 Then
                                    pbFeeDateWPF.Foreground = New SolidColorBrush(Colors.DarkOrange)
                                    pbFeeDateWPF.Background = New SolidColorBrush(Colors.LightGray)
                                    pbFeeDateWPF.IsIndeterminate = False

                                Else
                                    pbFeeDateWPF.Foreground = New SolidColorBrush(Colors.Green)
                                    pbFeeDateWPF.Background = New SolidColorBrush(Colors.LightGray)
                                    pbFeeDateWPF.IsIndeterminate = False
                                End If
                                converter = Nothing
                            End If
                        Else
                            txtFeeToDateWPF.Text = ""
                            txtFeeToDateWPFPersent.Text = ""
                            brdOutlayActual.Background = Brushes.White
                            pbFeeDateWPF.Foreground = New SolidColorBrush(Colors.Green)
                            pbFeeDateWPF.Background = New SolidColorBrush(Colors.LightGray)
                            pbFeeDateWPF.IsIndeterminate = False
                            pbFeeDateWPF.Value = 0
                        End If

                        ' OSFees is shown as the raw value's text, not currency-formatted. The box
                        ' is blanked when table 11 had no rows.
                        If drGlances IsNot Nothing Then
                            txtCurrentOutstandingFees.Text = drGlances.Item("OSFees").ToString()
                        Else
                            txtCurrentOutstandingFees.Text = ""
                        End If

                        ' drMatterGlances is not Nothing here, because it was set whenever table 0
                        ' had rows. This block fills the dates, handler, balances, comment, action
                        ' history, approval and the fee and outlay bars from that single row.
                        If dtTotalMatterCost.Rows.Count <> 0 Then
                            txtStarted.Text = ConvertToShortDate(drMatterGlances.Item("Started"))
                            txtHandlerName.Text = drMatterGlances.Item("HandlerName").ToString.Trim
                            txtClientDepBal.Text = ConvertToCurrencyWithParentheses(drMatterGlances.Item("ClientDepBal"))

                            txtFileColour.Text = drMatterGlances.Item("FileColour").ToString

                            Dim strColor As System.Drawing.Color

                            ' GetColour receives the colour name and FileColourRGB parsed with
                            ' CInt, so FileColourRGB must hold an integer in text form.
                            ' GetColourCode turns the result into a brush string for the swatch,
                            ' and GetTextForegroundColour picks the label's text colour from the
                            ' swatch brush's string form.
                            strColor = GetColour(drMatterGlances.Item("FileColour").ToString(), CInt(drMatterGlances.Item("FileColourRGB").ToString()))

                            Dim fileColourConverter As New System.Windows.Media.BrushConverter
                            Dim brush As Brush = CType(fileColourConverter.ConvertFromString(GetColourCode(strColor)), Brush)
                            brdFileColor.Background = brush
                            txtFileColour.Foreground = CType(fileColourConverter.ConvertFromString(GetTextForegroundColour(brush.ToString())), Brush)

                            ' The local colour, converter and brush are released once the swatch
                            ' and label have taken their own references to the brushes.
                            strColor = Nothing
                            fileColourConverter = Nothing
                            brush = Nothing

                            txtComment.Text = drMatterGlances.Item("Comment").ToString.Trim

                            ' The change handler is detached while EditValue is set from
                            ' ShowCommentInAlarm and attached again right after. Loading a matter
                            ' therefore does not run chkShowCommentInAlarm_EditValueChanged as
                            ' though the user had ticked or unticked the box.
                            RemoveHandler chkShowCommentInAlarm.EditValueChanged, AddressOf chkShowCommentInAlarm_EditValueChanged
                            chkShowCommentInAlarm.EditValue = drMatterGlances.Item("ShowCommentInAlarm").ToString
                            AddHandler chkShowCommentInAlarm.EditValueChanged, AddressOf chkShowCommentInAlarm_EditValueChanged
                            ' tbSPComment mirrors the loaded comment text. txtComment.Tag keeps
                            ' the text as it was loaded, separate from the editable copy in
                            ' txtComment.Text.
                            tbSPComment.Text = txtComment.Text
                            txtComment.Tag = txtComment.Text
                            txtOutlayBal.Text = strOutlayBal
                            txtDebtBal.Text = strDebtBal
                            txtClientBal.Text = ConvertToCurrencyWithParentheses(drMatterGlances.Item("ClientBal"))
                            txtClientCurBal.Text = ConvertToCurrencyWithParentheses(drMatterGlances.Item("ClientCurBal"))
                            txtLastActionFE.Text = drMatterGlances.Item("LastActionFE").ToString
                            txtLastActionDate.Text = ConvertToShortDate(drMatterGlances.Item("LastActionDate"))
                            txtLastActionText.ToolTip = drMatterGlances.Item("LastActionText").ToString.Trim
                            ' Each long entry keeps its full trimmed text in the ToolTip, and the
                            ' visible text is the result of CreateShortenedText with a limit of
                            ' 100. Hovering over the box shows the whole entry. The same pattern
                            ' is repeated for the milestone, next action and time entry fields
                            ' below.
                            txtLastActionText.Text = CreateShortenedText(txtLastActionText.ToolTip, 100)
                            txtLastMilestoneFE.Text = drMatterGlances.Item("LastMilestoneFE").ToString
                            txtLastMilestoneDate.Text = ConvertToShortDate(drMatterGlances.Item("LastMilestoneDate"))
                            txtLastMilestoneText.ToolTip = drMatterGlances.Item("LastMilestoneText").ToString.Trim
                            txtLastMilestoneText.Text = CreateShortenedText(txtLastMilestoneText.ToolTip, 100)
                            txtNextActionFE.Text = drMatterGlances.Item("NextActionFE").ToString
                            txtNextActionDate.Text = ConvertToShortDate(drMatterGlances.Item("NextActionDate"))
                            txtNextActionText.ToolTip = drMatterGlances.Item("NextActionText").ToString.Trim
                            txtNextActionText.Text = CreateShortenedText(txtNextActionText.ToolTip, 100)
                            txtLastTimeEntryFE.Text = drMatterGlances.Item("LastTimeEntryFE").ToString
                            txtLastTimeEntryDate.Text = ConvertToShortDate(drMatterGlances.Item("LastTimeEntryDate"))
                            txtLastTimeEntryComment.ToolTip = drMatterGlances.Item("LastTimeEntryComment").ToString.Trim
                            txtLastTimeEntryComment.Text = CreateShortenedText(txtLastTimeEntryComment.ToolTip, 100)

                            ' StatuteLimits goes through the same short-date conversion as the
                            ' other date columns of the matter row.
                            txtStatuteLimits.Text = ConvertToShortDate(drMatterGlances.Item("StatuteLimits"))

                            ' IsApproved is compared as the text "1". Any other value, including
                            ' DBNull whose text is empty, unticks the box and collapses the
                            ' approval date. When the box is ticked, the date comes from
                            ' GetClientApprovedDate(True) through CDate, so that call must return
                            ' something convertible to a date.
                            If drMatterGlances.Item("IsApproved").ToString = "1" Then
                                Me.chkApprovedMoneyLaundering.IsChecked = True
                                dpApprovedDate.Visibility = Windows.Visibility.Visible
                                dpApprovedDate.EditValue = CDate(GetClientApprovedDate(True))
                            Else
                                Me.dpApprovedDate.Visibility = Windows.Visibility.Collapsed
                                Me.chkApprovedMoneyLaundering.IsChecked = False

                            End If

                            ' Section68 equal to Y ticks IsEstimateGiven, and anything else,
                            ' including DBNull, leaves it unticked. IIf evaluates both arms, which
                            ' has no effect here because both arms are constants.
                            IsEstimateGiven.IsChecked = IIf(drMatterGlances.Item("Section68").ToString = "Y", True, False)

                            'Start Court Dates
                            lblCourtDates.Visibility = Windows.Visibility.Collapsed
                            ' The court dates label and grid are hidden first and shown again only
                            ' when table 3 has rows. When it has none, the grid keeps whatever
                            ' children it had but stays collapsed, so nothing from an earlier
                            ' matter is visible.
                            gCourtDates.Visibility = Windows.Visibility.Collapsed

                            If dtCourtDates.Rows.Count <> 0 Then
                                lblCourtDates.Visibility = Windows.Visibility.Visible
                                gCourtDates.Visibility = Windows.Visibility.Visible
                                ' Old children and row definitions are removed before rebuilding.
                                ' Without this, rows from the previously viewed matter would stack
                                ' above the new ones, and new rows would be numbered after them.
                                gCourtDates.Children.Clear()
                                gCourtDates.RowDefinitions.Clear()

                                ' Each row is added with Auto height, and every element is then
                                ' placed at RowDefinitions.Count − 1, which is always the row just
                                ' added. The row definition therefore has to be added before its
                                ' borders and labels.
                                gCourtDates.RowDefinitions.Add(New RowDefinition())
                                gCourtDates.RowDefinitions(gCourtDates.RowDefinitions.Count - 1).Height = GridLength.Auto

                                Dim dbcol1 As New BrushConverter
                                Dim cd As Border
                                cd = New Border()
                                ' In the header, the first cell has all four edges and the others
                                ' drop their left edge (0,1,1,1). Neighbouring cells then share
                                ' one line instead of drawing two, and the #C5D8F2 fill sets the
                                ' header row apart from the transparent data rows.
                                cd.BorderThickness = New Thickness(1, 1, 1, 1)
                                cd.Background = dbcol1.ConvertFrom("#C5D8F2")
                                cd.BorderBrush = Brushes.Black
                                cd.SetValue(Grid.ColumnProperty, 0)
                                cd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                gCourtDates.Children.Add(cd)
                                cd = New Border()
                                cd.BorderThickness = New Thickness(0, 1, 1, 1)
                                cd.Background = dbcol1.ConvertFrom("#C5D8F2")
                                cd.BorderBrush = Brushes.Black
                                cd.SetValue(Grid.ColumnProperty, 1)
                                cd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                gCourtDates.Children.Add(cd)
                                cd = New Border()
                                cd.BorderThickness = New Thickness(0, 1, 1, 1)
                                cd.Background = dbcol1.ConvertFrom("#C5D8F2")
                                cd.BorderBrush = Brushes.Black
                                cd.SetValue(Grid.ColumnProperty, 2)
                                cd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                gCourtDates.Children.Add(cd)

                                ' Header labels sit in the same cells as the borders already
                                ' added, drawn on top because they are added later. The Who column
                                ' is right-aligned with a right margin of 5, matching its data
                                ' labels below.
                                Dim lblcd As Label
                                lblcd = New Label()
                                lblcd.Margin = New Thickness(5, 0, 0, 0)
                                lblcd.SetValue(Grid.ColumnProperty, 0)
                                lblcd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                lblcd.Content = "Date"
                                lblcd.FontWeight = FontWeights.Bold
                                gCourtDates.Children.Add(lblcd)

                                lblcd = New Label()
                                lblcd.Margin = New Thickness(0, 0, 5, 0)
                                lblcd.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                lblcd.SetValue(Grid.ColumnProperty, 1)
                                lblcd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                lblcd.Content = "Who"
                                lblcd.FontWeight = FontWeights.Bold
                                gCourtDates.Children.Add(lblcd)

                                lblcd = New Label()
                                lblcd.Margin = New Thickness(5, 0, 0, 0)
                                lblcd.SetValue(Grid.ColumnProperty, 2)
                                lblcd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                lblcd.Content = "Description"
                                lblcd.FontWeight = FontWeights.Bold
                                gCourtDates.Children.Add(lblcd)

                                ' Each court-date record gets one grid row. Its borders (1,0,1,1)
                                ' and (0,0,1,1) leave out the top edge because the row above
                                ' already drew that line, which keeps the single-line table look.
                                For Each row As DataRow In dtCourtDates.Rows
                                    gCourtDates.RowDefinitions.Add(New RowDefinition())
                                    gCourtDates.RowDefinitions(gCourtDates.RowDefinitions.Count - 1).Height = GridLength.Auto
                                    cd = New Border()
                                    cd.BorderThickness = New Thickness(1, 0, 1, 1)
                                    cd.Background = Brushes.Transparent
                                    cd.BorderBrush = Brushes.Black
                                    cd.SetValue(Grid.ColumnProperty, 0)
                                    cd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                    gCourtDates.Children.Add(cd)
                                    cd = New Border()
                                    cd.BorderThickness = New Thickness(0, 0, 1, 1)
                                    cd.Background = Brushes.Transparent
                                    cd.BorderBrush = Brushes.Black
                                    cd.SetValue(Grid.ColumnProperty, 1)
                                    cd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                    gCourtDates.Children.Add(cd)
                                    cd = New Border()
                                    cd.BorderThickness = New Thickness(0, 0, 1, 1)
                                    cd.Background = Brushes.Transparent
                                    cd.BorderBrush = Brushes.Black
                                    cd.SetValue(Grid.ColumnProperty, 2)
                                    cd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                    gCourtDates.Children.Add(cd)

                                    lblcd = New Label()
                                    lblcd.Margin = New Thickness(5, 0, 0, 0)
                                    lblcd.SetValue(Grid.ColumnProperty, 0)
                                    lblcd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                    ' DATE is put into Content unchanged, so the label shows the
                                    ' value's own text form rather than ConvertToShortDate's.
                                    ' FNCODE and courtdate fill the Who and Description cells as
                                    ' text.
                                    lblcd.Content = row.Item("DATE")
                                    gCourtDates.Children.Add(lblcd)

                                    lblcd = New Label()
                                    lblcd.Margin = New Thickness(0, 0, 5, 0)
                                    lblcd.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                    lblcd.SetValue(Grid.ColumnProperty, 1)
                                    lblcd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                    lblcd.Content = row.Item("FNCODE").ToString
                                    gCourtDates.Children.Add(lblcd)

                                    lblcd = New Label()
                                    lblcd.Margin = New Thickness(5, 0, 0, 0)
                                    lblcd.SetValue(Grid.ColumnProperty, 2)
                                    lblcd.SetValue(Grid.RowProperty, gCourtDates.RowDefinitions.Count - 1)
                                    lblcd.Content = row.Item("courtdate").ToString
                                    gCourtDates.Children.Add(lblcd)

                                Next
                            End If

                            'End Court Dates

                            lblOSDates.Visibility = Windows.Visibility.Collapsed
                            ' The outstanding-dates section is hidden here but only rebuilt
                            ' further down, outside the matter-row check. When table 0 is empty
                            ' this line does not run, and the grid keeps its earlier visibility
                            ' unless table 2 has rows.
                            gOSDates.Visibility = Windows.Visibility.Collapsed

                            'Start Undertaking
                            lblUndertakings.Visibility = Windows.Visibility.Collapsed
                            ' Undertakings use the same build pattern as court dates but with four
                            ' columns: DESCRIPTION, VALUE, WHO and GIVENORRECEIVED. The text
                            ' columns are trimmed, and Value and Who are right-aligned.
                            gUndertakings.Visibility = Windows.Visibility.Collapsed

                            If dtUndertakings.Rows.Count <> 0 Then
                                lblUndertakings.Visibility = Windows.Visibility.Visible
                                gUndertakings.Visibility = Windows.Visibility.Visible
                                gUndertakings.Children.Clear()
                                gUndertakings.RowDefinitions.Clear()

                                gUndertakings.RowDefinitions.Add(New RowDefinition())
                                gUndertakings.RowDefinitions(gUndertakings.RowDefinitions.Count - 1).Height = GridLength.Auto

                                Dim dbcol As New BrushConverter
                                Dim u As Border
                                u = New Border()
                                ' All four header cells share the #C5D8F2 fill. Only column 0 has
                                ' a left edge, so the row reads as one continuous bar of boxes.
                                u.BorderThickness = New Thickness(1, 1, 1, 1)
                                u.Background = dbcol.ConvertFrom("#C5D8F2")
                                u.BorderBrush = Brushes.Black
                                u.SetValue(Grid.ColumnProperty, 0)
                                u.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                gUndertakings.Children.Add(u)
                                u = New Border()
                                u.BorderThickness = New Thickness(0, 1, 1, 1)
                                u.Background = dbcol.ConvertFrom("#C5D8F2")
                                u.BorderBrush = Brushes.Black
                                u.SetValue(Grid.ColumnProperty, 1)
                                u.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                gUndertakings.Children.Add(u)
                                u = New Border()
                                u.BorderThickness = New Thickness(0, 1, 1, 1)
                                u.Background = dbcol.ConvertFrom("#C5D8F2")
                                u.BorderBrush = Brushes.Black
                                u.SetValue(Grid.ColumnProperty, 2)
                                u.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                gUndertakings.Children.Add(u)
                                u = New Border()
                                u.BorderThickness = New Thickness(0, 1, 1, 1)
                                u.Background = dbcol.ConvertFrom("#C5D8F2")
                                u.BorderBrush = Brushes.Black
                                u.SetValue(Grid.ColumnProperty, 3)
                                u.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                gUndertakings.Children.Add(u)

                                Dim lblu As Label
                                lblu = New Label()
                                lblu.Margin = New Thickness(5, 0, 0, 0)
                                lblu.SetValue(Grid.ColumnProperty, 0)
                                lblu.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                lblu.FontWeight = FontWeights.Bold
                                lblu.Content = "Description"
                                gUndertakings.Children.Add(lblu)

                                lblu = New Label()
                                lblu.Margin = New Thickness(0, 0, 5, 0)
                                lblu.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                lblu.SetValue(Grid.ColumnProperty, 1)
                                lblu.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                lblu.FontWeight = FontWeights.Bold
                                lblu.Content = "Value"
                                gUndertakings.Children.Add(lblu)

                                lblu = New Label()
                                lblu.Margin = New Thickness(0, 0, 5, 0)
                                lblu.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                lblu.SetValue(Grid.ColumnProperty, 2)
                                lblu.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                lblu.FontWeight = FontWeights.Bold
                                lblu.Content = "Who"
                                gUndertakings.Children.Add(lblu)

                                lblu = New Label()
                                lblu.Margin = New Thickness(5, 0, 0, 0)
                                lblu.SetValue(Grid.ColumnProperty, 3)
                                lblu.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                lblu.FontWeight = FontWeights.Bold
                                lblu.Content = "Given/Received"
                                gUndertakings.Children.Add(lblu)

                                ' Each undertaking adds one row whose four borders omit the top
                                ' edge, continuing the grid lines from the header.
                                For Each row As DataRow In dtUndertakings.Rows
                                    gUndertakings.RowDefinitions.Add(New RowDefinition())
                                    gUndertakings.RowDefinitions(gUndertakings.RowDefinitions.Count - 1).Height = GridLength.Auto
                                    u = New Border()
                                    u.BorderThickness = New Thickness(1, 0, 1, 1)
                                    u.Background = Brushes.Transparent
                                    u.BorderBrush = Brushes.Black
                                    u.SetValue(Grid.ColumnProperty, 0)
                                    u.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                    gUndertakings.Children.Add(u)
                                    u = New Border()
                                    u.BorderThickness = New Thickness(0, 0, 1, 1)
                                    u.Background = Brushes.Transparent
                                    u.BorderBrush = Brushes.Black
                                    u.SetValue(Grid.ColumnProperty, 1)
                                    u.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                    gUndertakings.Children.Add(u)
                                    u = New Border()
                                    u.BorderThickness = New Thickness(0, 0, 1, 1)
                                    u.Background = Brushes.Transparent
                                    u.BorderBrush = Brushes.Black
                                    u.SetValue(Grid.ColumnProperty, 2)
                                    u.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                    gUndertakings.Children.Add(u)
                                    u = New Border()
                                    u.BorderThickness = New Thickness(0, 0, 1, 1)
                                    u.Background = Brushes.Transparent
                                    u.BorderBrush = Brushes.Black
                                    u.SetValue(Grid.ColumnProperty, 3)
                                    u.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                    gUndertakings.Children.Add(u)

                                    lblu = New Label()
                                    lblu.Margin = New Thickness(5, 0, 0, 0)
                                    lblu.SetValue(Grid.ColumnProperty, 0)
                                    lblu.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                    lblu.Content = row.Item("DESCRIPTION").ToString.Trim
                                    gUndertakings.Children.Add(lblu)

                                    lblu = New Label()
                                    lblu.Margin = New Thickness(0, 0, 5, 0)
                                    lblu.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                    lblu.SetValue(Grid.ColumnProperty, 1)
                                    lblu.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                    ' VALUE goes through ConvertToCurrencyWithParentheses, so
                                    ' undertakings use the same money format as the summary boxes
                                    ' elsewhere on the page.
                                    lblu.Content = ConvertToCurrencyWithParentheses(row.Item("VALUE"))
                                    gUndertakings.Children.Add(lblu)

                                    lblu = New Label()
                                    lblu.Margin = New Thickness(0, 0, 5, 0)
                                    lblu.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                    lblu.SetValue(Grid.ColumnProperty, 2)
                                    lblu.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                    lblu.Content = row.Item("WHO").ToString.Trim
                                    gUndertakings.Children.Add(lblu)

                                    lblu = New Label()
                                    lblu.Margin = New Thickness(5, 0, 0, 0)
                                    lblu.SetValue(Grid.ColumnProperty, 3)
                                    lblu.SetValue(Grid.RowProperty, gUndertakings.RowDefinitions.Count - 1)
                                    lblu.Content = row.Item("GIVENORRECEIVED").ToString.Trim
                                    gUndertakings.Children.Add(lblu)
                                Next
                            End If

                            'End Undertaking

                            Dim sup_est_val = decEstFee
                            ' These two start as the estimated fee and ChargeBal for the pbPEF bar
                            ' below. After that bar they are reused for the outlay budget and
                            ' outlay balance.
                            Dim sup_act_val = decChargeBal
                            txtTotalValueWIP.Text = strChargeBal

                            ' pbTotalWPFPersent measures ChargeBal against the estimated fee,
                            ' using the same zero-estimate, absolute-value and colour rules as the
                            ' fee bars. For example, 1,200 against a 2,000 estimate gives 120,000
                            ' / 2,000 = 60.00%, which is dark orange.
                            If dtTotalMatterCost.Rows.Count <> 0 Then
                                Dim sup_est = decEstFee
                                Dim sup_act = decChargeBal
                                If sup_est = 0 Then
                                    Dim converter As New System.Windows.Media.BrushConverter
                                    System.Windows.Forms.Application.EnableVisualStyles()
                                    txtTotalWPFPersent.Text = ""
                                    If sup_act > 0 Then
                                        pbTotalWPFPersent.Background = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                        pbTotalWPFPersent.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                        pbTotalWPFPersent.Value = 100
                                    Else
                                        pbTotalWPFPersent.Foreground = New SolidColorBrush(Colors.Green)
                                        pbTotalWPFPersent.Background = New SolidColorBrush(Colors.LightGray)
                                        pbTotalWPFPersent.IsIndeterminate = False
                                        pbTotalWPFPersent.Value = 0
                                    End If

                                Else
                                    Dim converter As New BrushConverter
                                    Dim percent As Decimal
                                    System.Windows.Forms.Application.EnableVisualStyles()
                                    percent = sup_act * 100
                                    percent = percent / sup_est
                                    percent = Math.Round(percent, 2, MidpointRounding.AwayFromZero)
                                    If percent >= 0 Then
                                        txtTotalWPFPersent.Text = percent.ToString("N2") & "%"
                                    Else
                                        percent = percent * (-1)
                                        txtTotalWPFPersent.Text = percent.ToString("N2") & "%"
                                    End If

                                    pbTotalWPFPersent.Value = CType(percent, Double)
                                    If percent >= 90 Then
                                        pbTotalWPFPersent.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                        pbTotalWPFPersent.Background = New SolidColorBrush(Colors.LightGray)
                                        pbTotalWPFPersent.IsIndeterminate = False
                                    ElseIf percent >= 60 Then
                                        pbTotalWPFPersent.Foreground = New SolidColorBrush(Colors.DarkOrange)
                                        pbTotalWPFPersent.Background = New SolidColorBrush(Colors.LightGray)
                                        pbTotalWPFPersent.IsIndeterminate = False

                                    Else
                                        pbTotalWPFPersent.Foreground = New SolidColorBrush(Colors.Green)
                                        pbTotalWPFPersent.Background = New SolidColorBrush(Colors.LightGray)
                                        pbTotalWPFPersent.IsIndeterminate = False
                                    End If
                                End If

                            End If

                            System.Windows.Forms.Application.EnableVisualStyles()
                            ' pbPEF repeats the ChargeBal-against-estimate ratio into
                            ' txtEstimatedActual. With a zero estimate and a positive balance it
                            ' shows a full #FFFF0032 bar and no text. Otherwise, for example, 700
                            ' against 2,000 gives 35.00%, which is green.
                            If sup_est_val = 0 Then
                                txtEstimatedActual.Text = ""
                                Dim converter As New BrushConverter
                                If sup_act_val > 0 Then
                                    pbPEF.Background = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbPEF.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbPEF.Value = 100
                                Else
                                    brdEstFeeActual.Background = Brushes.White
                                    pbPEF.Foreground = New SolidColorBrush(Colors.Green)
                                    pbPEF.Background = New SolidColorBrush(Colors.LightGray)
                                    pbPEF.IsIndeterminate = False
                                    pbPEF.Value = 0
                                End If
                            Else
                                Dim converter As New BrushConverter
                                Dim percent As Decimal
                                percent = sup_act_val * 100
                                percent = percent / sup_est_val
                                percent = Math.Round(percent, 2, MidpointRounding.AwayFromZero)
                                If percent >= 0 Then
                                    txtEstimatedActual.Text = percent.ToString("N2") & "%"
                                Else
                                    percent = percent * (-1)
                                    txtEstimatedActual.Text = percent.ToString("N2") & "%"
                                End If
                                pbPEF.Value = CType(percent, Double)


                                If percent >= 90 Then
                                    System.Windows.Forms.Application.EnableVisualStyles()
                                    pbPEF.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbPEF.Background = New SolidColorBrush(Colors.LightGray)
                                    pbPEF.IsIndeterminate = False
                                ElseIf percent >= 60 Then
                                    System.Windows.Forms.Application.EnableVisualStyles()
                                    pbPEF.Foreground = New SolidColorBrush(Colors.DarkOrange)
                                    pbPEF.Background = New SolidColorBrush(Colors.LightGray)
                                    pbPEF.IsIndeterminate = False

                                Else
                                    System.Windows.Forms.Application.EnableVisualStyles()
                                    pbPEF.Foreground = New SolidColorBrush(Colors.Green)
                                    pbPEF.Background = New SolidColorBrush(Colors.LightGray)
                                    pbPEF.IsIndeterminate = False
                                End If
                            End If

                            ' The outlay budget may be DBNull, which is treated as zero so that
                            ' the zero-budget branch below is taken. A real budget is converted
                            ' implicitly from the row value.
                            If IsDBNull(drMatterGlances.Item("OutlayBud")) Then
                                sup_est_val = 0
                            Else
                                sup_est_val = drMatterGlances.Item("OutlayBud")
                            End If
                            sup_act_val = decOutlayBal

                            ' The outlay bar pbPOL compares the outlay balance with the budget. A
                            ' zero budget with any positive outlay fills the bar at 100 and blanks
                            ' the text. Otherwise, for example, 450 of a 500 budget gives 90.00%
                            ' in the first band, while 250 of 500 gives 50.00%, which is green.
                            If sup_est_val = 0 Then
                                Dim converter As New BrushConverter
                                System.Windows.Forms.Application.EnableVisualStyles()
                                txtOutlayActual.Text = ""
                                If sup_act_val > 0 Then
                                    pbPOL.Background = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbPOL.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbPOL.Value = 100
                                Else
                                    brdOutlayActual.Background = Brushes.White
                                    pbPOL.Foreground = New SolidColorBrush(Colors.Green)
                                    pbPOL.Background = New SolidColorBrush(Colors.LightGray)
                                    pbPOL.IsIndeterminate = False
                                    pbPOL.Value = 0
                                End If

                            Else
                                Dim converter As New BrushConverter
                                Dim percent As Decimal
                                System.Windows.Forms.Application.EnableVisualStyles()
                                percent = sup_act_val * 100
                                percent = percent / sup_est_val
                                percent = Math.Round(percent, 2, MidpointRounding.AwayFromZero)
                                If percent >= 0 Then
                                    txtOutlayActual.Text = percent.ToString("N2") & "%"
                                Else
                                    percent = percent * (-1)
                                    txtOutlayActual.Text = percent.ToString("N2") & "%"
                                End If

                                pbPOL.Value = CType(percent, Double)
                                If percent >= 90 Then
                                    pbPOL.Foreground = CType(converter.ConvertFrom("#FFFF0032"), Brush)
                                    pbPOL.Background = New SolidColorBrush(Colors.LightGray)
                                    pbPOL.IsIndeterminate = False
                                ElseIf percent >= 60 Then
                                    pbPOL.Foreground = New SolidColorBrush(Colors.DarkOrange)
                                    pbPOL.Background = New SolidColorBrush(Colors.LightGray)
                                    pbPOL.IsIndeterminate = False

                                Else
                                    pbPOL.Foreground = New SolidColorBrush(Colors.Green)
                                    pbPOL.Background = New SolidColorBrush(Colors.LightGray)
                                    pbPOL.IsIndeterminate = False
                                End If
                            End If
                            ' txtEstFee shows the formatted estimate, and OldEstimateValue records
                            ' that same formatted string rather than the decimal value.
                            txtEstFee.Text = strEstFee

                            OldEstimateValue = txtEstFee.Text


                            ' The tooltip wording comes from resource strings keyed
                            ' ClickToEstimateFee and ClickToUpdateComments, so it is changed in
                            ' the resources rather than here.
                            txtEstFee.ToolTip = ResCode.GetResourceString("ClickToEstimateFee")
                            tbSPComment.ToolTip = ResCode.GetResourceString("ClickToUpdateComments")
                            txtOutlayBud.Text = ConvertToCurrencyWithParentheses(drMatterGlances.Item("OutlayBud"))
                            txtClientValue.Text = ConvertToCurrencyWithParentheses(drMatterGlances.Item("Value"))
                            txtLastBillDate.Text = ConvertToShortDate(drMatterGlances.Item("LastBillDate"))
                            txtExpBillD.Text = ConvertToShortDate(drMatterGlances.Item("ExpBillD"))
                            ' OldExpBillD records the expected-bill date as the same short-date
                            ' text that txtExpBillD displays.
                            OldExpBillD = ConvertToShortDate(drMatterGlances.Item("ExpBillD"))

                            txtDraftBillTotal.Text = ConvertToCurrencyWithParentheses(drMatterGlances.Item("DraftBillTotal"))

                        End If

                        ' Outstanding diary entries from table 2 use four columns: DiaryDate, Who,
                        ' a Status tick box and Description. This block sits outside the
                        ' matter-row check, so it still runs when table 0 was empty.
                        If dtOSDates.Rows.Count <> 0 Then
                            lblOSDates.Visibility = Windows.Visibility.Visible
                            gOSDates.Visibility = Windows.Visibility.Visible

                            gOSDates.Children.Clear()
                            gOSDates.RowDefinitions.Clear()

                            gOSDates.RowDefinitions.Add(New RowDefinition())
                            gOSDates.RowDefinitions(gOSDates.RowDefinitions.Count - 1).Height = GridLength.Auto

                            Dim dbcol As New BrushConverter
                            Dim b As Border
                            b = New Border()
                            b.BorderThickness = New Thickness(1, 1, 1, 1)
                            ' The header is built the same way as in the other grids: tinted
                            ' cells, with only the first cell carrying a left edge.
                            b.Background = dbcol.ConvertFrom("#C5D8F2")
                            b.BorderBrush = Brushes.Black
                            b.SetValue(Grid.ColumnProperty, 0)
                            b.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                            gOSDates.Children.Add(b)

                            b = New Border()
                            b.BorderThickness = New Thickness(0, 1, 1, 1)
                            b.Background = dbcol.ConvertFrom("#C5D8F2")
                            b.BorderBrush = Brushes.Black
                            b.SetValue(Grid.ColumnProperty, 1)
                            b.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                            gOSDates.Children.Add(b)

                            b = New Border()
                            b.BorderThickness = New Thickness(0, 1, 1, 1)
                            b.Background = dbcol.ConvertFrom("#C5D8F2")
                            b.BorderBrush = Brushes.Black
                            b.SetValue(Grid.ColumnProperty, 2)
                            b.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                            gOSDates.Children.Add(b)

                            b = New Border()
                            b.BorderThickness = New Thickness(0, 1, 1, 1)
                            b.Background = dbcol.ConvertFrom("#C5D8F2")
                            b.BorderBrush = Brushes.Black
                            b.SetValue(Grid.ColumnProperty, 3)
                            b.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                            gOSDates.Children.Add(b)

                            Dim lblosd As Label
                            lblosd = New Label()
                            lblosd.Margin = New Thickness(5, 0, 0, 0)
                            lblosd.Content = "Date"
                            lblosd.FontWeight = FontWeights.Bold
                            lblosd.SetValue(Grid.ColumnProperty, 0)
                            lblosd.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                            gOSDates.Children.Add(lblosd)

                            lblosd = New Label()
                            lblosd.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                            lblosd.Margin = New Thickness(0, 0, 5, 0)
                            lblosd.Content = "Who"
                            lblosd.FontWeight = FontWeights.Bold
                            lblosd.SetValue(Grid.ColumnProperty, 1)
                            lblosd.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                            gOSDates.Children.Add(lblosd)


                            lblosd = New Label()
                            lblosd.Margin = New Thickness(5, 0, 0, 0)
                            lblosd.Content = "Status"
                            lblosd.FontWeight = FontWeights.Bold
                            lblosd.SetValue(Grid.ColumnProperty, 2)
                            lblosd.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                            gOSDates.Children.Add(lblosd)

                            lblosd = New Label()
                            lblosd.Margin = New Thickness(5, 0, 0, 0)
                            lblosd.Content = "Description"
                            lblosd.FontWeight = FontWeights.Bold
                            lblosd.SetValue(Grid.ColumnProperty, 3)
                            lblosd.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                            gOSDates.Children.Add(lblosd)

                            For Each row As DataRow In dtOSDates.Rows
                                gOSDates.RowDefinitions.Add(New RowDefinition())
                                gOSDates.RowDefinitions(gOSDates.RowDefinitions.Count - 1).Height = GridLength.Auto
                                b = New Border()
                                b.BorderThickness = New Thickness(1, 0, 1, 1)
                                b.Background = Brushes.Transparent
                                b.BorderBrush = Brushes.Black
                                b.SetValue(Grid.ColumnProperty, 0)
                                b.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                                gOSDates.Children.Add(b)
                                b = New Border()
                                b.BorderThickness = New Thickness(0, 0, 1, 1)
                                b.Background = Brushes.Transparent
                                b.BorderBrush = Brushes.Black
                                b.SetValue(Grid.ColumnProperty, 1)
                                b.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                                gOSDates.Children.Add(b)
                                b = New Border()
                                b.BorderThickness = New Thickness(0, 0, 1, 1)
                                b.Background = Brushes.Transparent
                                b.BorderBrush = Brushes.Black
                                b.SetValue(Grid.ColumnProperty, 2)
                                b.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                                gOSDates.Children.Add(b)
                                b = New Border()
                                b.BorderThickness = New Thickness(0, 0, 1, 1)
                                b.Background = Brushes.Transparent
                                b.BorderBrush = Brushes.Black
                                b.SetValue(Grid.ColumnProperty, 3)
                                b.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                                gOSDates.Children.Add(b)


                                lblosd = New Label()
                                lblosd.Margin = New Thickness(5, 0, 0, 0)
                                lblosd.SetValue(Grid.ColumnProperty, 0)
                                lblosd.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                                ' DiaryDate is placed into Content as the raw value, so it shows
                                ' that value's own text form rather than a short date.
                                lblosd.Content = row.Item("DiaryDate")
                                gOSDates.Children.Add(lblosd)

                                lblosd = New Label()
                                lblosd.Margin = New Thickness(0, 0, 5, 0)
                                lblosd.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                lblosd.SetValue(Grid.ColumnProperty, 1)
                                lblosd.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                                lblosd.Content = row.Item("Who").ToString
                                gOSDates.Children.Add(lblosd)

                                ' Status is drawn as a CheckBox that cannot take focus or clicks,
                                ' so it shows the value but the user cannot change it. DBNull
                                ' counts as unticked. Other values go through CBool on their text,
                                ' so "True" and "1" tick it and "False" and "0" leave it clear,
                                ' while text that CBool cannot read throws and sends the load into
                                ' the Catch.
                                Dim text_status As New CheckBox()
                                text_status.VerticalAlignment = VerticalAlignment.Center
                                text_status.VerticalContentAlignment = VerticalAlignment.Center
                                text_status.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                                text_status.Focusable = False
                                text_status.IsHitTestVisible = False
                                text_status.SetValue(Grid.ColumnProperty, 2)
                                text_status.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                                If IsDBNull(row.Item("Status")) Then
                                    text_status.IsChecked = False
                                Else
                                    text_status.IsChecked = CBool(row.Item("Status").ToString())
                                End If
                                gOSDates.Children.Add(text_status)

                                lblosd = New Label()
                                lblosd.Margin = New Thickness(5, 0, 0, 0)
                                lblosd.SetValue(Grid.ColumnProperty, 3)
                                lblosd.SetValue(Grid.RowProperty, gOSDates.RowDefinitions.Count - 1)
                                lblosd.Content = row.Item("Description").ToString
                                gOSDates.Children.Add(lblosd)
                            Next
                        End If

                        ' The work-in-progress grid from table 1 has five columns: name, WIP
                        ' hours, charge balance, total hours and total charge. A bar sits under
                        ' each money figure, and a totals row taken from the matter record closes
                        ' the grid.
                        gWorkInProgress.Visibility = Windows.Visibility.Collapsed

                        If dtWorkInProgress.Rows.Count <> 0 Then
                            gWorkInProgress.Visibility = Windows.Visibility.Visible
                            gWorkInProgress.Children.Clear()
                            gWorkInProgress.RowDefinitions.Clear()

                            gWorkInProgress.RowDefinitions.Add(New RowDefinition())
                            gWorkInProgress.RowDefinitions(gWorkInProgress.RowDefinitions.Count - 1).Height = GridLength.Auto

                            Dim dbcol As New BrushConverter
                            Dim w As Border
                            w = New Border()
                            w.BorderThickness = New Thickness(1, 1, 1, 1)
                            w.Background = dbcol.ConvertFrom("#C5D8F2")
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 0)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)

                            ' In the header, columns 1 and 3 drop their right edge and columns 2
                            ' and 4 drop their left edge, so each pair draws as one box. The
                            ' headers Work in Progress and Total Time span two columns to fill
                            ' those merged boxes.
                            w = New Border()
                            w.BorderThickness = New Thickness(0, 1, 0, 1)
                            w.Background = dbcol.ConvertFrom("#C5D8F2")
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 1)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)

                            w = New Border()
                            w.BorderThickness = New Thickness(0, 1, 1, 1)
                            w.Background = dbcol.ConvertFrom("#C5D8F2")
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 2)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)

                            w = New Border()
                            w.BorderThickness = New Thickness(0, 1, 0, 1)
                            w.Background = dbcol.ConvertFrom("#C5D8F2")
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 3)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)

                            w = New Border()
                            w.BorderThickness = New Thickness(0, 1, 1, 1)
                            w.Background = dbcol.ConvertFrom("#C5D8F2")
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 4)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)

                            Dim mt As Label
                            mt = New Label()
                            mt.Margin = New Thickness(5, 0, 0, 0)
                            mt.SetValue(Grid.ColumnProperty, 0)
                            mt.SetValue(Grid.ColumnSpanProperty, 1)
                            mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            mt.FontWeight = FontWeights.Bold
                            ' The first header reads "Time By " followed by
                            ' KHCommonControls.SharedProc.FSlashELabel. A ColumnSpan of 1 is the
                            ' same as the default.
                            mt.Content = "Time By " + KHCommonControls.SharedProc.FSlashELabel
                            gWorkInProgress.Children.Add(mt)

                            mt = New Label()
                            mt.Margin = New Thickness(5, 0, 0, 0)
                            mt.SetValue(Grid.ColumnProperty, 1)
                            mt.SetValue(Grid.ColumnSpanProperty, 2)
                            mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            mt.FontWeight = FontWeights.Bold
                            mt.Content = "Work in Progress"
                            gWorkInProgress.Children.Add(mt)

                            mt = New Label()
                            mt.Margin = New Thickness(5, 0, 0, 0)
                            mt.SetValue(Grid.ColumnProperty, 3)
                            mt.SetValue(Grid.ColumnSpanProperty, 2)
                            mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            mt.FontWeight = FontWeights.Bold
                            mt.Content = "Total Time"
                            gWorkInProgress.Children.Add(mt)

                            ' strTimeTotal is reused for each hours figure in turn. Hours are
                            ' shown as the raw text of FEWIPHours, FETOTALHours, TimeBalHours and
                            ' TotalHours, without number formatting.
                            Dim strTimeTotal As String

                            For Each row As DataRow In dtWorkInProgress.Rows
                                gWorkInProgress.RowDefinitions.Add(New RowDefinition())
                                gWorkInProgress.RowDefinitions(gWorkInProgress.RowDefinitions.Count - 1).Height = GridLength.Auto
                                w = New Border()
                                w.BorderThickness = New Thickness(1, 0, 1, 1)
                                w.Background = Brushes.Transparent
                                w.BorderBrush = Brushes.Black
                                w.SetValue(Grid.ColumnProperty, 0)
                                w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                gWorkInProgress.Children.Add(w)
                                w = New Border()
                                w.BorderThickness = New Thickness(0, 0, 1, 1)
                                w.Background = Brushes.Transparent
                                w.BorderBrush = Brushes.Black
                                w.SetValue(Grid.ColumnProperty, 1)
                                w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                gWorkInProgress.Children.Add(w)
                                w = New Border()
                                w.BorderThickness = New Thickness(0, 0, 1, 1)
                                w.Background = Brushes.Transparent
                                w.BorderBrush = Brushes.Black
                                w.SetValue(Grid.ColumnProperty, 2)
                                w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                gWorkInProgress.Children.Add(w)
                                w = New Border()
                                w.BorderThickness = New Thickness(0, 0, 1, 1)
                                w.Background = Brushes.Transparent
                                w.BorderBrush = Brushes.Black
                                w.SetValue(Grid.ColumnProperty, 3)
                                w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                gWorkInProgress.Children.Add(w)
                                w = New Border()
                                w.BorderThickness = New Thickness(0, 0, 1, 1)
                                w.Background = Brushes.Transparent
                                w.BorderBrush = Brushes.Black
                                w.SetValue(Grid.ColumnProperty, 4)
                                w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                gWorkInProgress.Children.Add(w)

                                mt = New Label()
                                mt.Margin = New Thickness(5, 0, 0, 0)
                                mt.SetValue(Grid.ColumnProperty, 0)
                                mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                mt.Content = row.Item("NAME").ToString()
                                gWorkInProgress.Children.Add(mt)

                                strTimeTotal = row.Item("FEWIPHours").ToString()
                                mt = New Label()
                                mt.Margin = New Thickness(0, 0, 5, 0)
                                mt.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                mt.SetValue(Grid.ColumnProperty, 1)
                                mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                mt.Content = strTimeTotal
                                gWorkInProgress.Children.Add(mt)

                                mt = New Label()
                                mt.Margin = New Thickness(0, 0, 5, 0)
                                mt.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                mt.SetValue(Grid.ColumnProperty, 2)
                                mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                ' Money cells go through ConvertToDec with two places, unlike the
                                ' hours cells beside them.
                                mt.Content = ConvertToDec(row.Item("FEChargeBal"), 2)
                                gWorkInProgress.Children.Add(mt)

                                ' The charge-balance bar shares column 2 with the right-aligned
                                ' label, but the bar is left-aligned and 80 wide so both fit in
                                ' one cell. Its Maximum is the matter's ChargeBal, so a row with
                                ' 250 of a 1,000 balance fills a quarter. The bar is collapsed
                                ' when the matter balance is zero.
                                Dim progressBar As ProgressBar
                                progressBar = New ProgressBar()
                                progressBar.Margin = New Thickness(0, 0, 5, 0)
                                progressBar.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                                progressBar.SetValue(Grid.ColumnProperty, 2)
                                progressBar.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                progressBar.Width = 80
                                progressBar.Minimum = 0
                                progressBar.Maximum = decChargeBal
                                progressBar.Value = ConvertToDec(row.Item("FEChargeBal"), 2)
                                ' This second Margin assignment replaces the one set a few lines
                                ' above, so the bar ends up with 5 on every side.
                                progressBar.Margin = New Thickness(5)
                                If decChargeBal = 0 Then
                                    progressBar.Visibility = Windows.Visibility.Collapsed
                                End If
                                gWorkInProgress.Children.Add(progressBar)

                                strTimeTotal = row.Item("FETOTALHours").ToString()
                                mt = New Label()
                                mt.Margin = New Thickness(0, 0, 5, 0)
                                mt.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                mt.SetValue(Grid.ColumnProperty, 3)
                                mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                mt.Content = strTimeTotal
                                gWorkInProgress.Children.Add(mt)

                                mt = New Label()
                                mt.Margin = New Thickness(0, 0, 5, 0)
                                mt.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                mt.SetValue(Grid.ColumnProperty, 4)
                                mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                                mt.Content = ConvertToDec(row.Item("FECharge"), 2)
                                gWorkInProgress.Children.Add(mt)

                                ' The total-charge bar in column 4 works the same way against
                                ' decTotalCharge. For example, 400 of a 1,600 total fills a
                                ' quarter. Its width comes from the skin's DefaultButtonWidth80
                                ' when a skin was found and is 80 otherwise.
                                progressBar = New ProgressBar()
                                progressBar.Margin = New Thickness(0, 0, 5, 0)
                                progressBar.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                                progressBar.SetValue(Grid.ColumnProperty, 4)
                                progressBar.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)

                                If oAppSkin Is Nothing Then
                                    progressBar.Width = 80
                                Else
                                    progressBar.Width = oAppSkin.DefaultButtonWidth80
                                End If

                                progressBar.Minimum = 0
                                progressBar.Maximum = decTotalCharge
                                progressBar.Value = ConvertToDec(row.Item("FECharge"), 2)
                                progressBar.Margin = New Thickness(5)
                                If decTotalCharge = 0 Then
                                    progressBar.Visibility = Windows.Visibility.Collapsed
                                End If
                                gWorkInProgress.Children.Add(progressBar)
                            Next

                            ' In the totals row, the first cell draws only a right edge, so the
                            ' name column has no box. The other cells close the table with bottom
                            ' edges.
                            gWorkInProgress.RowDefinitions.Add(New RowDefinition())
                            gWorkInProgress.RowDefinitions(gWorkInProgress.RowDefinitions.Count - 1).Height = GridLength.Auto
                            w = New Border()
                            w.BorderThickness = New Thickness(0, 0, 1, 0)
                            w.Background = Brushes.Transparent
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 0)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)
                            w = New Border()
                            w.BorderThickness = New Thickness(0, 0, 1, 1)
                            w.Background = Brushes.Transparent
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 1)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)
                            w = New Border()
                            w.BorderThickness = New Thickness(0, 0, 1, 1)
                            w.Background = Brushes.Transparent
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 2)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)
                            w = New Border()
                            w.BorderThickness = New Thickness(0, 0, 1, 1)
                            w.Background = Brushes.Transparent
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 3)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)
                            w = New Border()
                            w.BorderThickness = New Thickness(0, 0, 1, 1)
                            w.Background = Brushes.Transparent
                            w.BorderBrush = Brushes.Black
                            w.SetValue(Grid.ColumnProperty, 4)
                            w.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            gWorkInProgress.Children.Add(w)

                            ' The totals row shows TimeBalHours and TotalHours from the matter
                            ' row, converted implicitly to String. It reuses the ChargeBal and
                            ' TotalCharge strings formatted earlier, so they match the summary
                            ' boxes exactly.
                            strTimeTotal = drMatterGlances.Item("TimeBalHours")
                            mt = New Label()
                            mt.Margin = New Thickness(0, 0, 5, 0)
                            mt.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                            mt.SetValue(Grid.ColumnProperty, 1)
                            mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            mt.Content = strTimeTotal
                            gWorkInProgress.Children.Add(mt)

                            mt = New Label()
                            mt.Margin = New Thickness(0, 0, 5, 0)
                            mt.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                            mt.SetValue(Grid.ColumnProperty, 2)
                            mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            mt.Content = strChargeBal
                            gWorkInProgress.Children.Add(mt)

                            strTimeTotal = drMatterGlances.Item("TotalHours")

                            mt = New Label()
                            mt.Margin = New Thickness(0, 0, 5, 0)
                            mt.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                            mt.SetValue(Grid.ColumnProperty, 3)
                            mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            mt.Content = strTimeTotal
                            gWorkInProgress.Children.Add(mt)

                            mt = New Label()
                            mt.Margin = New Thickness(0, 0, 5, 0)
                            mt.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                            mt.SetValue(Grid.ColumnProperty, 4)
                            mt.SetValue(Grid.RowProperty, gWorkInProgress.RowDefinitions.Count - 1)
                            mt.Content = strTotalCharge
                            gWorkInProgress.Children.Add(mt)


                        End If

                        'Activity Summary
                        gActivity.Visibility = Windows.Visibility.Collapsed
                        ' The activity grid from table 4 has three columns. Its header labels only
                        ' the first, and the header borders (1,1,0,1), (0,1,0,1) and (0,1,1,1)
                        ' join into one box across all three. Each row shows Activity,
                        ' ActivityToDateTime in column 1, and ActivityToDateValue with a bar in
                        ' column 2.
                        If dtActivity.Rows.Count <> 0 Then
                            gActivity.Visibility = Windows.Visibility.Visible
                            gActivity.Children.Clear()
                            gActivity.RowDefinitions.Clear()

                            gActivity.RowDefinitions.Add(New RowDefinition())
                            gActivity.RowDefinitions(gActivity.RowDefinitions.Count - 1).Height = GridLength.Auto

                            Dim dbcol As New BrushConverter
                            Dim z As Border
                            z = New Border()
                            z.BorderThickness = New Thickness(1, 1, 0, 1)
                            z.Background = dbcol.ConvertFrom("#C5D8F2")
                            z.BorderBrush = Brushes.Black
                            z.SetValue(Grid.ColumnProperty, 0)
                            z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            gActivity.Children.Add(z)
                            z = New Border()
                            z.BorderThickness = New Thickness(0, 1, 0, 1)
                            z.Background = dbcol.ConvertFrom("#C5D8F2")
                            z.BorderBrush = Brushes.Black
                            z.SetValue(Grid.ColumnProperty, 1)
                            z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            gActivity.Children.Add(z)
                            z = New Border()
                            z.BorderThickness = New Thickness(0, 1, 1, 1)
                            z.Background = dbcol.ConvertFrom("#C5D8F2")
                            z.BorderBrush = Brushes.Black
                            z.SetValue(Grid.ColumnProperty, 2)
                            z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            gActivity.Children.Add(z)

                            Dim mc As Label
                            mc = New Label()
                            mc.Margin = New Thickness(5, 0, 0, 0)
                            mc.SetValue(Grid.ColumnProperty, 0)
                            mc.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            mc.FontWeight = FontWeights.Bold
                            mc.Content = "Activity"
                            gActivity.Children.Add(mc)

                            Dim strActivityTime As String
                            For Each row As DataRow In dtActivity.Rows
                                gActivity.RowDefinitions.Add(New RowDefinition())
                                gActivity.RowDefinitions(gActivity.RowDefinitions.Count - 1).Height = GridLength.Auto

                                z = New Border()
                                z.BorderThickness = New Thickness(1, 0, 1, 1)
                                z.Background = Brushes.Transparent
                                z.BorderBrush = Brushes.Black
                                z.SetValue(Grid.ColumnProperty, 0)
                                z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                                gActivity.Children.Add(z)

                                z = New Border()
                                z.BorderThickness = New Thickness(0, 0, 1, 1)
                                z.Background = Brushes.Transparent
                                z.BorderBrush = Brushes.Black
                                z.SetValue(Grid.ColumnProperty, 1)
                                z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                                gActivity.Children.Add(z)

                                z = New Border()
                                z.BorderThickness = New Thickness(0, 0, 1, 1)
                                z.Background = Brushes.Transparent
                                z.BorderBrush = Brushes.Black
                                z.SetValue(Grid.ColumnProperty, 2)
                                z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                                gActivity.Children.Add(z)

                                mc = New Label()
                                mc.Margin = New Thickness(5, 0, 0, 0)
                                mc.SetValue(Grid.ColumnProperty, 0)
                                mc.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                                mc.Content = row.Item("Activity").ToString()
                                gActivity.Children.Add(mc)

                                mc = New Label()
                                mc.Margin = New Thickness(0, 0, 5, 0)
                                mc.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                mc.SetValue(Grid.ColumnProperty, 2)
                                mc.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                                mc.Content = ConvertToDec(row.Item("ActivityToDateValue"), 2)
                                gActivity.Children.Add(mc)

                                Dim progressBar As ProgressBar
                                progressBar = New ProgressBar()
                                progressBar.Margin = New Thickness(0, 0, 5, 0)
                                progressBar.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                                progressBar.SetValue(Grid.ColumnProperty, 2)
                                progressBar.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)

                                If oAppSkin Is Nothing Then
                                    progressBar.Width = 80
                                Else
                                    progressBar.Width = oAppSkin.DefaultButtonWidth80
                                End If

                                progressBar.Minimum = 0
                                ' Every bar's Maximum is the grand ActivityTotalValue from the
                                ' first row of table 6, so each bar shows that activity's share of
                                ' the whole: 300 of a 1,200 total fills a quarter. Table 6 must
                                ' have a row whenever table 4 does, because Rows(0) on an empty
                                ' table throws. The zero check is late-bound on the raw row value.
                                progressBar.Maximum = ConvertToDec(dtActivityTotal.Rows(0).Item("ActivityTotalValue"), 2)
                                progressBar.Value = ConvertToDec(row.Item("ActivityToDateValue"), 2)
                                progressBar.Margin = New Thickness(5)
                                If dtActivityTotal.Rows(0).Item("ActivityTotalValue") = 0 Then
                                    progressBar.Visibility = Windows.Visibility.Collapsed
                                End If
                                gActivity.Children.Add(progressBar)

                                strActivityTime = row.Item("ActivityToDateTime").ToString()

                                mc = New Label()
                                mc.Margin = New Thickness(0, 0, 5, 0)
                                mc.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                                mc.SetValue(Grid.ColumnProperty, 1)
                                mc.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                                mc.Content = strActivityTime
                                gActivity.Children.Add(mc)
                            Next

                            ' The closing row prints the grand total value in column 2 and
                            ' ActivityTotalTime in column 1, using the same open first cell as the
                            ' work-in-progress totals.
                            gActivity.RowDefinitions.Add(New RowDefinition())
                            gActivity.RowDefinitions(gActivity.RowDefinitions.Count - 1).Height = GridLength.Auto
                            z = New Border()
                            z.BorderThickness = New Thickness(0, 0, 1, 0)
                            z.Background = Brushes.Transparent
                            z.BorderBrush = Brushes.Black
                            z.SetValue(Grid.ColumnProperty, 0)
                            z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            gActivity.Children.Add(z)

                            z = New Border()
                            z.BorderThickness = New Thickness(0, 0, 1, 1)
                            z.Background = Brushes.Transparent
                            z.BorderBrush = Brushes.Black
                            z.SetValue(Grid.ColumnProperty, 1)
                            z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            gActivity.Children.Add(z)

                            z = New Border()
                            z.BorderThickness = New Thickness(0, 0, 1, 1)
                            z.Background = Brushes.Transparent
                            z.BorderBrush = Brushes.Black
                            z.SetValue(Grid.ColumnProperty, 2)
                            z.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            gActivity.Children.Add(z)

                            mc = New Label()
                            mc.Margin = New Thickness(0, 0, 5, 0)
                            mc.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                            mc.SetValue(Grid.ColumnProperty, 2)
                            mc.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            mc.Content = ConvertToDec(dtActivityTotal.Rows(0).Item("ActivityTotalValue"), 2)
                            gActivity.Children.Add(mc)

                            ' The grand activity value is kept for the profit/loss step. It is set
                            ' only when table 4 has rows; otherwise that step uses zero.
                            lnk_orignial_Total_value = dtActivityTotal.Rows(0).Item("ActivityTotalValue")

                            strActivityTime = dtActivityTotal.Rows(0).Item("ActivityTotalTime")

                            mc = New Label()
                            mc.Margin = New Thickness(0, 0, 5, 0)
                            mc.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                            mc.SetValue(Grid.ColumnProperty, 1)
                            mc.SetValue(Grid.RowProperty, gActivity.RowDefinitions.Count - 1)
                            mc.Content = strActivityTime
                            gActivity.Children.Add(mc)

                        End If

                        ' The locked-up amount is charge balance plus outlay balance plus debt
                        ' balance. For example, 1,500 + 300 + 200 gives 2,000. It is written only
                        ' when the matter row exists; otherwise the box keeps its earlier text.
                        If dtTotalMatterCost.Rows.Count <> 0 Then
                            Dim decActivityFees As Decimal = 0
                            decActivityFees = decChargeBal
                            decActivityFees = decActivityFees + decOutlayBal
                            decActivityFees = decActivityFees + decDebtBal
                            txtCurrentLockedup.Text = ConvertToCurrencyWithParentheses(decActivityFees)
                        End If

                        ' The write-off box shows WriteOffValue from table 7. When that table was
                        ' empty, zero is formatted the same way so the box is never blank.
                        If drFileGlances IsNot Nothing Then

                            txtWriteOffTime.Text = ConvertToCurrencyWithParentheses(drFileGlances.Item("WriteOffValue"))
                        Else
                            txtWriteOffTime.Text = ConvertToCurrencyWithParentheses(0)

                        End If

                        ' The debtor age box is filled only when table 8 has rows and the debt
                        ' balance is non-zero. It shows DebtLedgerOSVerbose followed by " O/s". A
                        ' DebtLedgerOSDays of 90 or more gives a red border with white text, 60 up
                        ' to below 90 gives orange, and less than 60 gives transparent; for
                        ' example, 75 days is orange.
                        If dtDebt.Rows.Count <> 0 Then
                            If decDebtBal <> 0 Then
                                txtDebtorDate.Text = dtDebt.Rows(0).Item("DebtLedgerOSVerbose").ToString() & " O/s"

                                If dtDebt.Rows(0).Item("DebtLedgerOSDays") >= 90 Then
                                    brdDebtorDate.Background = Brushes.Red
                                    txtDebtorDate.Foreground = Brushes.White
                                ElseIf dtDebt.Rows(0).Item("DebtLedgerOSDays") >= 60 Then
                                    brdDebtorDate.Background = Brushes.Orange
                                    txtDebtorDate.Foreground = Brushes.Black
                                Else
                                    brdDebtorDate.Background = Brushes.Transparent
                                    txtDebtorDate.Foreground = Brushes.Black
                                End If
                            Else
                                txtDebtorDate.Text = ""
                                brdDebtorDate.Background = Brushes.White
                                txtDebtorDate.Foreground = Brushes.Black
                            End If
                        Else
                            ' With no debt rows the box reads the fixed text "0 Days O/s" on
                            ' white, whereas a zero balance with rows present blanks it.
                            txtDebtorDate.Text = "0 Days O/s"
                            brdDebtorDate.Background = Brushes.White
                            txtDebtorDate.Foreground = Brushes.Black
                        End If


                        '*****************
                        'OUTLAY
                        '*****************

                        If dtOutlay.Rows.Count <> 0 Then
                            ' The outlay age box mirrors the debtor box. It uses
                            ' MatLedgerOSVerbose and MatLedgerOSDays with the same 90 and 60 day
                            ' thresholds, and it is filled only when the outlay balance is
                            ' non-zero.
                            If decOutlayBal <> 0 Then
                                txtOutlayDate.Text = dtOutlay.Rows(0).Item("MatLedgerOSVerbose").ToString() & " O/s"

                                If dtOutlay.Rows(0).Item("MatLedgerOSDays") >= 90 Then
                                    brdOutlayDate.Background = Brushes.Red
                                    txtOutlayDate.Foreground = Brushes.White
                                ElseIf dtOutlay.Rows(0).Item("MatLedgerOSDays") >= 60 Then
                                    brdOutlayDate.Background = Brushes.Orange
                                    txtOutlayDate.Foreground = Brushes.Black
                                Else
                                    brdOutlayDate.Background = Brushes.Transparent
                                    txtOutlayDate.Foreground = Brushes.Black
                                End If
                            Else
                                txtOutlayDate.Text = ""
                                brdOutlayDate.Background = Brushes.White
                                txtOutlayDate.Foreground = Brushes.Black
                            End If
                        Else
                            txtOutlayDate.Text = "0 Days O/s"
                            brdOutlayDate.Background = Brushes.White
                            txtOutlayDate.Foreground = Brushes.Black
                        End If

                        ' Account Summery
                        If dtWriteOff IsNot Nothing AndAlso dtWriteOff.Rows.Count > 0 AndAlso PrintLedgerVisibility = "True" Then
                            ' The account summary is filled only when table 12 has a row and
                            ' PrintLedgerVisibility is exactly the text "True". The format
                            ' #,##0.00;(#,##0.00) writes 1234.5 as 1,234.50 and −1234.5 as
                            ' (1,234.50). Zero uses the first section and shows 0.00.
                            txtUnbilledDoc.Text = String.Format("{0:#,##0.00;(#,##0.00)}", dtWriteOff.Rows(0).Item("UnbilledDoc"))
                            txtBilledDoc.Text = String.Format("{0:#,##0.00;(#,##0.00)}", dtWriteOff.Rows(0).Item("BilledDoc"))
                            txtTotalDoc.Text = String.Format("{0:#,##0.00;(#,##0.00)}", dtWriteOff.Rows(0).Item("TotalDoc"))
                            txtWriteOffDoc.Text = String.Format("{0:#,##0.00;(#,##0.00)}", dtWriteOff.Rows(0).Item("WriteOffDoc"))
                            ' Children are handled late-bound as Object. Every child placed in
                            ' grid rows 13 to 16 is made visible, and the element at row 17,
                            ' column 2 gets borders (0,1,1,1). This loop only ever shows rows; it
                            ' never collapses them.
                            For Each r As Object In gAccountSummary.Children
                                Dim rowCount As Integer = r.GetValue(Grid.RowProperty)
                                Dim columnCount As Integer = r.GetValue(Grid.ColumnProperty)
                                If rowCount > 12 And rowCount < 17 Then
                                    r.SetValue(UIElement.VisibilityProperty, Windows.Visibility.Visible)
                                End If
                                If rowCount = 17 And columnCount = 2 Then r.SetValue(Border.BorderThicknessProperty, New Thickness(0, 1, 1, 1))
                            Next
                        End If
                        ' Each table is disposed and cleared once its data has been copied into
                        ' controls, since none of them is used after the With block.
                        If dtTotalMatterCost IsNot Nothing Then
                            dtTotalMatterCost.Dispose()
                            dtTotalMatterCost = Nothing
                        End If
                        If dtWorkInProgress IsNot Nothing Then
                            dtWorkInProgress.Dispose()
                            dtWorkInProgress = Nothing
                        End If
                        If dtOSDates IsNot Nothing Then
                            dtOSDates.Dispose()
                            dtOSDates = Nothing
                        End If
                        If dtCourtDates IsNot Nothing Then
                            dtCourtDates.Dispose()
                            dtCourtDates = Nothing
                        End If
                        If dtActivity IsNot Nothing Then
                            dtActivity.Dispose()
                            dtActivity = Nothing
                        End If
                        If dtUndertakings IsNot Nothing Then
                            dtUndertakings.Dispose()
                            dtUndertakings = Nothing
                        End If
                        If dtActivityTotal IsNot Nothing Then
                            dtActivityTotal.Dispose()
                            dtActivityTotal = Nothing
                        End If
                        If dtWriteOffValue IsNot Nothing Then
                            dtWriteOffValue.Dispose()
                            dtWriteOffValue = Nothing
                        End If
                        If dtDebt IsNot Nothing Then
                            dtDebt.Dispose()
                            dtDebt = Nothing
                        End If
                        If dtOutlay IsNot Nothing Then
                            dtOutlay.Dispose()
                            dtOutlay = Nothing
                        End If
                        If dtFeesIssuedCurr IsNot Nothing Then
                            dtFeesIssuedCurr.Dispose()
                            dtFeesIssuedCurr = Nothing
                        End If
                        If dtGlances IsNot Nothing Then
                            dtGlances.Dispose()
                            dtGlances = Nothing
                        End If


                    End With
                End If

                ' Disposing the dataset and setting the field to Nothing means the Clear check
                ' near the top finds Nothing on the next call and skips it.
                If dsPageLoad IsNot Nothing Then
                    dsPageLoad.Dispose()
                    dsPageLoad = Nothing
                End If

                ' Clears every working variable before the last step, leaving only the three lnk_
                ' totals to carry figures into the profit/loss calculation.
                dtGlances = Nothing
                dtFeesIssuedCurr = Nothing
                dtOutlay = Nothing
                dtDebt = Nothing
                dtWriteOffValue = Nothing
                dtActivityTotal = Nothing
                dtUndertakings = Nothing
                dtActivity = Nothing
                dtCourtDates = Nothing
                dtOSDates = Nothing
                dtWorkInProgress = Nothing
                dtTotalMatterCost = Nothing
                drGlances = Nothing
                drFileGlances = Nothing
                drMatterGlances = Nothing
                decFeesIssueAmount = 0
                strCurFeesIssued = Nothing
                decTotalCharge = 0
                strTotalCharge = Nothing
                decChargeBal = 0
                strChargeBal = Nothing
                decEstFee = 0
                strEstFee = Nothing
                decOutlayBal = 0
                strOutlayBal = Nothing
                decDebtBal = 0
                strDebtBal = Nothing

                ' Profit/loss is −(activity total value − fees issued), which equals fees issued
                ' minus activity value. With 1,000 issued and 1,200 of activity value the result
                ' is −200, shown as 200 in parentheses in red. With 1,500 issued against 1,200 the
                ' result is 300 in black. ConvertToDec always receives a non-negative figure,
                ' because the parentheses are added here.
                lnk_profit_val = lnk_orignial_Total_value - lnk_orignial_Total_Charge
                lnk_profit_val = lnk_profit_val * (-1)

                If lnk_profit_val < 0 Then
                    txtProfitLoss.Foreground = Brushes.Red
                    txtProfitLoss.Text = "(" & ConvertToDec(lnk_profit_val * (-1), 2) & ")"
                Else
                    txtProfitLoss.Foreground = Brushes.Black
                    txtProfitLoss.Text = ConvertToDec(lnk_profit_val, 2)
                End If
            Catch ex As Exception
                ' Any exception in the load clears IsLoadPage and passes the exception to
                ' Application.LogHandledError. Controls filled before the failure keep their new
                ' values, and the rest keep what the previous matter left in them.
                IsLoadPage = False
                Application.LogHandledError(ex)
            End Try
        End If

    End Sub

#End Region


End Class
