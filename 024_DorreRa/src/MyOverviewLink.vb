' Fills a KPI scorecard for the current handler. One query returns a dataset whose tables hold
' task counts, recorded time, fees issued, balances and matter counts. A second query returns one
' row of per-handler limits. Every section copies its first row into text boxes. Where the limit
' row exists, it also sets progress bar values and maxima and the chart points comparing actuals
' with targets. The method writes the class field timeBudgetYTD and calls SetProgressBarColor only
' after every bar is filled. Any failure is logged, and the controls are left partly updated.
Imports System.Data.OleDb
Imports System.Windows.Controls
Imports KeyhouseData

Partial Public Class MyOverviewLink
    Inherits UserControl

    'Start: For KPI Score Card
    Private Sub LoadTaskChart()
        Try
            ' When KPIParametersSet returns False, no query runs and every control keeps whatever
            ' it showed before.
            If Not KPIParametersSet() Then Exit Sub

            Dim oKpi As DataSet

            ' OLE DB binds parameters by position, so the order handler, from-date, to-date must
            ' match the statement's placeholders. The dates are yyyyMMdd strings spanning 1800 to
            ' 2199 rather than a real reporting period.
            Dim oParam(2) As OleDbParameter
            oParam(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            oParam(1) = New OleDbParameter("@Fromdate", "18000101")
            oParam(2) = New OleDbParameter("@todate", "21990101")
            oKpi = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("DashBoard"), oParam, True)

            Dim oParamKPI(0) As OleDbParameter
            oParamKPI(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            ' The limit table is keyed only by handler. Its first row supplies the maxima and
            ' targets used by the time, fee and balance sections below.
            Dim oDTKPi As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("DashboardMaxLimit"), oParamKPI)

            ' Each section reads only the first row of its table. An empty table leaves that group
            ' of text boxes unchanged. A DBNull value assigned to Text would throw and jump to the
            ' Catch.
            If oKpi.Tables(0).Rows.Count > 0 Then
                tbOverduevalue.Text = oKpi.Tables(0).Rows(0).Item("Overdue Task")
                tbOutstandingvalue.Text = oKpi.Tables(0).Rows(0).Item("Outstanding Task")
                tbCriticalvalue.Text = oKpi.Tables(0).Rows(0).Item("Critical Tasks")
                tbCourtvalue.Text = oKpi.Tables(0).Rows(0).Item("Court Dates")
                tbHighPriorityvalue.Text = oKpi.Tables(0).Rows(0).Item("High Priority")
                tbPhonemessagevalue.Text = oKpi.Tables(0).Rows(0).Item("Phone Message")
                tbundertakingvalue.Text = oKpi.Tables(0).Rows(0).Item("UnderTaking")
                tbstatutedatevalue.Text = oKpi.Tables(0).Rows(0).Item("Statute Date Approaching")
            End If

            ' Columns ending in "Hr" feed the text boxes. The columns without that suffix are the
            ' raw figures given to the progress bars and charts.
            If oKpi.Tables(2).Rows.Count > 0 Then
                tbtimedaybookvalue.Text = oKpi.Tables(2).Rows(0).Item("My Timeday Book Hr")
                tbtimedaybookweekvalue.Text = oKpi.Tables(2).Rows(0).Item("Time Recorded this Week Hr")
                tbtimedaybookmonthvalue.Text = oKpi.Tables(2).Rows(0).Item("Time Recorded this Month Hr")
                tbtimedaybookyearvalue.Text = oKpi.Tables(2).Rows(0).Item("Time Recorded this Year Hr")
                tbAdminTimeMonthValue.Text = oKpi.Tables(2).Rows(0).Item("Admin Time Recorded this Month Hr")
                tbAdminTimeYearValue.Text = oKpi.Tables(2).Rows(0).Item("Admin Time Recorded this Year Hr")
                ' Bars and charts are set only when the limit table is present and has a row.
                ' Otherwise only the text boxes above are updated.
                If Not oDTKPi Is Nothing Then
                    If oDTKPi.Rows.Count > 0 Then
                        pbTimeDayBook.Value = oKpi.Tables(2).Rows(0).Item("My Timeday Book")
                        pbTimeDayBook.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("TIMEDAYBOOKLIMIT"))
                        tbTimeDayBookTarget.Text = oDTKPi.Rows(0).Item("TIMEDAYBOOKLIMITHR")
                        pbTimethisWeek.Value = oKpi.Tables(2).Rows(0).Item("Time Recorded this Week")
                        pbTimethisWeek.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("TIMEFORWEEK"))
                        tbTimeWeekTarget.Text = oDTKPi.Rows(0).Item("TIMEFORWEEKHR")
                        pbTimethisMonth.Value = oKpi.Tables(2).Rows(0).Item("Time Recorded this Month")
                        pbTimethisMonth.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("TIMEFORMONTH"))
                        tbTimeMonthTarget.Text = oDTKPi.Rows(0).Item("TIMEFORMONTHHR")
                        ' Chart points are the raw figure divided by 60, so a stored 450 plots as
                        ' 7.5. Points 0, 1 and 2 are target, recorded and average.
                        chartTimeMonthDE.Diagram.Series(0).Points(0).Value = (Convert.ToInt64(oDTKPi.Rows(0).Item("TIMEFORMONTH"))) / 60.0F
                        chartTimeMonthDE.Diagram.Series(0).Points(1).Value = (oKpi.Tables(2).Rows(0).Item("Time Recorded this Month") / 60.0F)
                        chartTimeMonthDE.Diagram.Series(0).Points(2).Value = (oKpi.Tables(2).Rows(0).Item("AverageTimeMTD") / 60.0F)
                        pbTimethisYear.Value = oKpi.Tables(2).Rows(0).Item("Time Recorded this Year")
                        pbTimethisYear.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("TIMEFORYEAR"))
                        tbTimeYearTarget.Text = oDTKPi.Rows(0).Item("TIMEFORYEARHR")
                        ' The year chart's target point uses TIMEYTD, while the year progress
                        ' bar's maximum uses TIMEFORYEAR.
                        chartTimeYearDE.Diagram.Series(0).Points(0).Value = (Convert.ToInt64(oDTKPi.Rows(0).Item("TIMEYTD"))) / 60.0F
                        chartTimeYearDE.Diagram.Series(0).Points(1).Value = (oKpi.Tables(2).Rows(0).Item("Time Recorded this Year") / 60.0F)
                        chartTimeYearDE.Diagram.Series(0).Points(2).Value = (oKpi.Tables(2).Rows(0).Item("AverageTimeYTD") / 60.0F)
                    End If
                End If
            End If

            If oKpi.Tables(3).Rows.Count > 0 Then
                ' Text boxes receive FormatFinancial output, while the bars below need whole
                ' numbers parsed from the same columns.
                tbfeesissuedcurmonthvalue.Text = Globals.FormatFinancial(oKpi.Tables(3).Rows(0).Item("Fees Issued Current Month"))
                tbfeesissuedlastmonthvalue.Text = Globals.FormatFinancial(oKpi.Tables(3).Rows(0).Item("Fees Issued Last Month"))
                tbfeesissuedyeartodatevalue.Text = Globals.FormatFinancial(oKpi.Tables(3).Rows(0).Item("Fees Issued Year to Date"))
                tbFeesIssuedLastYTDValue.Text = Globals.FormatFinancial(oKpi.Tables(3).Rows(0).Item("Fees Issued Last Year to Date"))
                tbFeesIssuedLastYearValue.Text = Globals.FormatFinancial(oKpi.Tables(3).Rows(0).Item("Fees Issued Last Year"))

                If Not oDTKPi Is Nothing Then
                    If oDTKPi.Rows.Count > 0 Then
                        ' Replace is late-bound on the column value, and commas are stripped
                        ' before parsing, so "12,345" becomes 12345. A value with a decimal point
                        ' or other text makes Convert.ToInt64 throw, and the later sections are
                        ' then skipped.
                        pbFeeIssuedCurrentMonth.Value = Convert.ToInt64(oKpi.Tables(3).Rows(0).Item("Fees Issued Current Month").Replace(",", ""))
                        pbFeeIssuedCurrentMonth.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("FEESISSUEDCURMONTH").Replace(",", ""))
                        tbFeesMonthTarget.Text = Globals.FormatFinancial(oDTKPi.Rows(0).Item("FEESISSUEDCURMONTH"))
                        chartFeesMonthDE.Diagram.Series(0).Points(0).Value = Convert.ToInt64(oDTKPi.Rows(0).Item("FEESISSUEDCURMONTH").Replace(",", ""))
                        chartFeesMonthDE.Diagram.Series(0).Points(1).Value = Convert.ToInt64(oKpi.Tables(3).Rows(0).Item("Fees Issued Current Month").Replace(",", ""))
                        pbFeesIssuedLastMonth.Value = Convert.ToInt64(oKpi.Tables(3).Rows(0).Item("Fees Issued Last Month").Replace(",", ""))
                        pbFeesIssuedLastMonth.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("FEESISSUEDLASTMONTH").Replace(",", ""))
                        tbFeesLastMonthTarget.Text = Globals.FormatFinancial(oDTKPi.Rows(0).Item("FEESISSUEDLASTMONTH"))
                        pbFeesIssuedYTD.Value = Convert.ToInt64(oKpi.Tables(3).Rows(0).Item("Fees Issued Year to Date").Replace(",", ""))
                        pbFeesIssuedYTD.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("FEESISSUEDYTD").Replace(",", ""))
                        tbFeesYTDTarget.Text = Globals.FormatFinancial(oDTKPi.Rows(0).Item("FEESISSUEDYTD"))
                        chartFeesYearDE.Diagram.Series(0).Points(0).Value = Convert.ToInt64(oDTKPi.Rows(0).Item("FEESISSUEDYTD").Replace(",", ""))
                        chartFeesYearDE.Diagram.Series(0).Points(1).Value = Convert.ToInt64(oKpi.Tables(3).Rows(0).Item("Fees Issued Year to Date").Replace(",", ""))
                        chartFeesYearDE.Diagram.Series(0).Points(2).Value = Convert.ToInt64(oKpi.Tables(3).Rows(0).Item("Fees Issued Last Year to Date").Replace(",", ""))
                        pbFeesIssuedLastYTD.Value = Convert.ToInt64(oKpi.Tables(3).Rows(0).Item("Fees Issued Last Year to Date").Replace(",", ""))
                        pbFeesIssuedLastYTD.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("FEESISSUEDLASTYTD").Replace(",", ""))
                        tbFeesLastYTDTarget.Text = Globals.FormatFinancial(oDTKPi.Rows(0).Item("FEESISSUEDLASTYTD"))
                        pbFeesIssuedLastYear.Value = Convert.ToInt64(oKpi.Tables(3).Rows(0).Item("Fees Issued Last Year").Replace(",", ""))
                        pbFeesIssuedLastYear.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("FEESISSUEDLASTYEAR").Replace(",", ""))
                        tbFeesLastYearTarget.Text = Globals.FormatFinancial(oDTKPi.Rows(0).Item("FEESISSUEDLASTYEAR"))
                    End If
                End If
            End If

            ' Negative balances are turned into accounting-style text before formatting. For
            ' example, "-1500.25" becomes "(1500.25)". Every hyphen in the string is removed, not
            ' just a leading one.
            If oKpi.Tables(4).Rows.Count > 0 Then
                Dim sValueOSInvoice As String = Convert.ToString(oKpi.Tables(4).Rows(0).Item("OS Invoice"))
                If sValueOSInvoice.Contains("-") Then
                    sValueOSInvoice = sValueOSInvoice.Replace("-", "")
                    sValueOSInvoice = "(" & sValueOSInvoice & ")"
                End If
                Dim sValueOSFees As String = Convert.ToString(oKpi.Tables(4).Rows(0).Item("OS Fees"))
                If sValueOSFees.Contains("-") Then
                    sValueOSFees = sValueOSFees.Replace("-", "")
                    sValueOSFees = "(" & sValueOSFees & ")"
                End If
                Dim sValueWIP As String = Convert.ToString(oKpi.Tables(4).Rows(0).Item("Current WIP"))
                If sValueWIP.Contains("-") Then
                    sValueWIP = sValueWIP.Replace("-", "")
                    sValueWIP = "(" & sValueWIP & ")"
                End If
                Dim sValueLookup As String = Convert.ToString(oKpi.Tables(4).Rows(0).Item("Current lookup value"))
                If sValueLookup.Contains("-") Then
                    sValueLookup = sValueLookup.Replace("-", "")
                    sValueLookup = "(" & sValueLookup & ")"
                End If
                Dim sOutlayBalanceVal As String = Convert.ToString(oKpi.Tables(4).Rows(0).Item("Outlay Balance"))
                If sOutlayBalanceVal.Contains("-") Then
                    sOutlayBalanceVal = sOutlayBalanceVal.Replace("-", "")
                    sOutlayBalanceVal = "(" & sOutlayBalanceVal & ")"
                End If
                tbOsinvoicevalue.Text = Globals.FormatFinancial(sValueOSInvoice)
                tbOsfeesvalue.Text = Globals.FormatFinancial(sValueOSFees)
                ' Average debtor days is shown as returned, without FormatFinancial or the bracket
                ' treatment.
                tbdebtordaysvalue.Text = oKpi.Tables(4).Rows(0).Item("Average Debtors Days")
                tbWIPvalue.Text = Globals.FormatFinancial(sValueWIP)
                tbDraftInvoicevalue.Text = Globals.FormatFinancial(oKpi.Tables(4).Rows(0).Item("Draft Invoice"))
                tblockupvalue.Text = Globals.FormatFinancial(sValueLookup)
                tboutlaybalancevalue.Text = Globals.FormatFinancial(sOutlayBalanceVal)

                If Not oDTKPi Is Nothing Then
                    If oDTKPi.Rows.Count > 0 Then

                        ' Each limit is checked for DBNull first, because String.IsNullOrEmpty
                        ' cannot take a DBNull. An empty limit then skips that bar and its target
                        ' text.
                        If Not IsDBNull(oDTKPi.Rows(0).Item("OSINVOICELIMIT")) Then
                            If Not String.IsNullOrEmpty(oDTKPi.Rows(0).Item("OSINVOICELIMIT")) Then
                                ' The bar takes the original column value, not the bracketed
                                ' string, so a negative outstanding invoice reaches the bar as a
                                ' negative number.
                                pbOInvoice.Value = oKpi.Tables(4).Rows(0).Item("OS Invoice")
                                pbOInvoice.Maximum = Convert.ToInt64(oDTKPi.Rows(0).Item("OSINVOICELIMIT").Replace(",", ""))
                                tbOSInvoiceTarget.Text = Globals.FormatFinancial(oDTKPi.Rows(0).Item("OSINVOICELIMIT"))
                            End If
                        End If
                        If Not IsDBNull(oDTKPi.Rows(0).Item("CURRENTWIPLIMIT")) Then
                            If Not String.IsNullOrEmpty(oDTKPi.Rows(0).Item("CURRENTWIPLIMIT")) Then
                                pbCurrentWIP.Value = oKpi.Tables(4).Rows(0).Item("Current WIP")
                                ' This maximum is assigned directly, without comma stripping or
                                ' Convert.ToInt64, unlike the invoice limit above.
                                pbCurrentWIP.Maximum = oDTKPi.Rows(0).Item("CURRENTWIPLIMIT")
                                tbCurrentWIPTarget.Text = Globals.FormatFinancial(oDTKPi.Rows(0).Item("CURRENTWIPLIMIT"))
                            End If
                        End If
                        If Not IsDBNull(oDTKPi.Rows(0).Item("DRAFTINVOICELIMIT")) Then
                            If Not String.IsNullOrEmpty(oDTKPi.Rows(0).Item("DRAFTINVOICELIMIT")) Then
                                pbDraftInvoice.Value = oKpi.Tables(4).Rows(0).Item("Draft Invoice")
                                pbDraftInvoice.Maximum = oDTKPi.Rows(0).Item("DRAFTINVOICELIMIT")
                                tbDraftInvoiceTarget.Text = Globals.FormatFinancial(oDTKPi.Rows(0).Item("DRAFTINVOICELIMIT"))
                            End If
                        End If

                    End If
                End If
                ' Clears the bracketed strings once the text boxes have been filled.
                sValueOSInvoice = Nothing
                sValueOSFees = Nothing
                sValueWIP = Nothing
                sValueLookup = Nothing
            End If

            ' Matter and client counts are copied as returned, with no limit or bar attached.
            If oKpi.Tables(5).Rows.Count > 0 Then
                tbopenmattervalue.Text = oKpi.Tables(5).Rows(0).Item("Open Matters")
                tbdormatmattervalue.Text = oKpi.Tables(5).Rows(0).Item("My Dormant Matters")
                tbexpeddatevalue.Text = oKpi.Tables(5).Rows(0).Item("No Case where expect invoice date has passed")
                tbnoestgivenvalue.Text = oKpi.Tables(5).Rows(0).Item("No Case with no estimate fee")
                tbappestfeevalue.Text = oKpi.Tables(5).Rows(0).Item("No Case Approaching estimated fee")
                tbcaselockupvalue.Text = oKpi.Tables(5).Rows(0).Item("No Case Approaching Locked up value")
                tbMoneyLaunderingchecksvalue.Text = oKpi.Tables(5).Rows(0).Item("No Clients that require Money Laundering checks")
                tbnoestimategivenvalue.Text = oKpi.Tables(5).Rows(0).Item("No Cases with no estimate given")
                tbEffectivelyCompletedvalue.Text = oKpi.Tables(5).Rows(0).Item("No Cases Effectively Complete")
            End If

            ' timeBudgetYTD is set only when a limit row exists. Otherwise it keeps the value from
            ' an earlier load.
            If Not oDTKPi Is Nothing AndAlso oDTKPi.Rows.Count > 0 Then
                timeBudgetYTD = Convert.ToInt64(oDTKPi.Rows(0).Item("TIMEYTD"))
            End If

            ' Reached only when every section succeeded. After an exception the dataset is not
            ' disposed here.
            oKpi.Dispose()
            oKpi = Nothing
            oDTKPi = Nothing

            ' Called last so it sees every bar's final Value and Maximum. It is not called when an
            ' earlier step threw.
            SetProgressBarColor()

        Catch ex As Exception
            ' Any exception is logged and swallowed. Examples include a missing column, a missing
            ' table or a failed number conversion. Controls already set keep their new values, and
            ' the rest keep their old ones.
            Application.LogHandledError(ex)
        End Try
    End Sub
    'End: For KPI Score Card

End Class
