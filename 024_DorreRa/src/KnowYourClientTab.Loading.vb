' Fills the Know Your Client tab in one pass of LoadGrid, for the client in _ClientCode and the
' handler in CurrentUser.msCurrentHandler. A details query feeds summary text boxes, combo boxes,
' the approval check box and five grids. Two financial queries then fill the client's figures and
' matter list. When a client group is set, two more fill the group's figures and decide whether
' the group tab is shown. Each section has its own Try, so a failure in one still lets the later
' ones run. mbLoading is raised for the whole pass, while bLoadedBefore, the saved search views
' and gcDiaryRecordSelectedIndex carry state from earlier loads into this one.
Imports System
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports System.Data

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Expects the details query to return at least seven tables in a fixed order: 0 summary counts
    ''' and dates, 1 categories, 2 the single record behind the combo boxes and approval fields, 3
    ''' money-laundering rows, 4 activity, 5 other case details, 6 diary. Only the presence of table
    ''' 0 is checked, so a shorter result throws into the first catch and skips the rest of that
    ''' section.
    ''' </summary>
    Private Sub LoadGrid()
        ' Held True for the entire load and cleared only on the last line of the method.
        mbLoading = True
        Dim sSQL As String

        Try

            ' The bound 1 gives two slots, index 0 and 1, for the client code and the handler.
            Dim oParams(1) As System.Data.OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@CLIENTCODE", _ClientCode)
            oParams(1) = New System.Data.OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)

            Dim loDataSet As System.Data.DataSet

            sSQL = ResCode.GetSQLStatement("GetKYCDetails")
            loDataSet = DBCode.moKHD.FillDataSetWithoutTransaction(sSQL, oParams, True)

            ' When the query returns Nothing or no tables, the whole first section is skipped:
            ' every control keeps its previous content and bLoadedBefore is not set.
            If Not (loDataSet Is Nothing) Then
                If loDataSet.Tables.Count > 0 Then

                    ' Only row 0 is read. A null column becomes an empty string, so a reload
                    ' clears any value from a previous client instead of leaving it behind.
                    If loDataSet.Tables(0).Rows.Count > 0 Then
                        tbOpenMatters.Text = If(IsDBNull(loDataSet.Tables(0).Rows(0)("NO OPEN MATTERS")), "", loDataSet.Tables(0).Rows(0)("NO OPEN MATTERS"))
                        tbLOpenMatterThisYear.Text = If(IsDBNull(loDataSet.Tables(0).Rows(0)("NO OPEN MATTERS FOR THIS YEAR")), "", loDataSet.Tables(0).Rows(0)("NO OPEN MATTERS FOR THIS YEAR"))

                        tbLastActivityDate.Text = If(IsDBNull(loDataSet.Tables(0).Rows(0)("LAST ACTIVITY DATE")), "", loDataSet.Tables(0).Rows(0)("LAST ACTIVITY DATE").ToString)

                        tbLastMatterCreated.Text = If(IsDBNull(loDataSet.Tables(0).Rows(0)("LAST MATTER STARTED DATE")), "", loDataSet.Tables(0).Rows(0)("LAST MATTER STARTED DATE"))
                        ' Joins matter code and description on two lines. For example, code "M001"
                        ' and description "Sale" give "M001", a line break, then "Sale". A null
                        ' part contributes an empty line.
                        tbLLastMatterDescription.Text = If(IsDBNull(loDataSet.Tables(0).Rows(0)("Matter Code")), "", loDataSet.Tables(0).Rows(0)("Matter Code")) + Environment.NewLine + If(IsDBNull(loDataSet.Tables(0).Rows(0)("LAST MATTER DESCPRITION")), "", loDataSet.Tables(0).Rows(0)("LAST MATTER DESCPRITION"))

                    End If

                    ' An empty table unbinds the grid rather than binding zero rows. The
                    ' money-laundering, activity, other-case and diary grids below follow the same
                    ' pattern.
                    If loDataSet.Tables(1).Rows.Count > 0 Then
                        gcCategories.ItemsSource = loDataSet.Tables(1)


                    Else
                        gcCategories.ItemsSource = Nothing
                    End If


                    ' Each column has its own Try, so a column whose name cannot be set is skipped
                    ' and the loop carries on with the rest. The activity and diary grids repeat
                    ' this loop.
                    For Each Col As GridColumn In gcCategories.Columns
                        Try
                            Col.AllowFocus = False
                            Col.Name = DorreRa.Globals.MakeFieldNameValid(Col.FieldName)

                        Catch ex As System.Exception

                        End Try

                    Next

                    ' Together with the next three lines, this leaves the rebound grid with no
                    ' current item, no current column and no selection. The same reset follows for
                    ' the activity and diary grids.
                    gcCategories.CurrentItem = Nothing
                    gcCategories.CurrentColumn = gcCategories.Columns(0)
                    gcCategories.CurrentColumn = Nothing
                    gcCategories.SelectedItem = Nothing


                    '_2014-02-24 - we need to re-apply the search if a user does another Search_INitialized
                    If bLoadedBefore Then
                        ' On reloads the search control restores the view held in
                        ' msgcCategories_SearchView. On the first load it falls back to its
                        ' default view.
                        Me.gcCategories_Search.SetView(msgcCategories_SearchView)
                    Else
                        Me.gcCategories_Search.SetDefaultView()
                    End If

                    ' Cleared again after the search view is applied, so the load ends with no
                    ' current row. The search box is then emptied on every load.
                    gcCategories.CurrentItem = Nothing
                    Me.gcCategories_Search.txtSearch.Text = ""

                    If loDataSet.Tables(2).Rows.Count > 0 Then

                        ' Row 0 of table 2 supplies the type, status, client type, introducer and
                        ' SCDD values. This block is skipped when table 2 is empty, and the
                        ' controls then keep their earlier values.
                        cmbType.EditValue = If(IsDBNull(loDataSet.Tables(2).Rows(0)("TYPE")), "", loDataSet.Tables(2).Rows(0)("TYPE"))
                        ' A null STATUS turns into "" through ToString and falls to the last
                        ' branch. "C" shows "Complete", "I" shows "In Progress", and any other
                        ' code shows an empty status.
                        Dim obj As Object = loDataSet.Tables(2).Rows(0)("STATUS").ToString
                        If obj = "C" Then
                            cmbStatus.EditValue = "Complete"
                        ElseIf obj = "I" Then
                            cmbStatus.EditValue = "In Progress"
                        Else
                            cmbStatus.EditValue = ""
                        End If

                        cmbClientType.EditValue = If(IsDBNull(loDataSet.Tables(2).Rows(0)("ClientType")), "", loDataSet.Tables(2).Rows(0)("ClientType"))
                        Me.cmdIntroductionBy.EditValue = If(IsDBNull(loDataSet.Tables(2).Rows(0)("IntroBy")), "", loDataSet.Tables(2).Rows(0)("IntroBy"))

                        Me.txtSCDD.Text = If(IsDBNull(loDataSet.Tables(2).Rows(0)("SCDD")), "", loDataSet.Tables(2).Rows(0)("SCDD"))

                        ' Any value whose text contains "1900" is shown as no date at all. Every
                        ' other value, null included, is shown through ToString.
                        If loDataSet.Tables(2).Rows(0)("LastInstructionRecieved").ToString.Contains("1900") Then

                            tbLastInstructionRecieved.Text = ""

                        Else

                            tbLastInstructionRecieved.Text = loDataSet.Tables(2).Rows(0)("LastInstructionRecieved").ToString

                        End If


                    End If


                    If loDataSet.Tables(3).Rows.Count > 0 Then
                        gcMoneylanderingGrid.ItemsSource = loDataSet.Tables(3)

                    Else
                        gcMoneylanderingGrid.ItemsSource = Nothing
                    End If


                    If loDataSet.Tables(4).Rows.Count > 0 Then

                        gcActivityGrid.ItemsSource = loDataSet.Tables(4)
                    Else
                        gcActivityGrid.ItemsSource = Nothing
                    End If

                    ' Same column naming and focus reset as the categories grid, applied to the
                    ' activity grid.
                    For Each Col As GridColumn In gcActivityGrid.Columns
                        Try

                            Col.AllowFocus = False
                            Col.Name = DorreRa.Globals.MakeFieldNameValid(Col.FieldName)

                        Catch ex As System.Exception

                        End Try

                    Next

                    gcActivityGrid.CurrentItem = Nothing
                    gcActivityGrid.CurrentColumn = gcActivityGrid.Columns(0)
                    gcActivityGrid.CurrentColumn = Nothing
                    gcActivityGrid.SelectedItem = Nothing

                    '_2014-02-24 - we need to re-apply the search if a user does another Search_INitialized
                    If bLoadedBefore Then
                        Me.gcActivityGrid_Search.SetView(msgcActivityGrid_SearchView)
                    Else
                        Me.gcActivityGrid_Search.SetDefaultView()
                    End If

                    gcActivityGrid.CurrentItem = Nothing
                    Me.gcActivityGrid_Search.txtSearch.Text = ""


                    If loDataSet.Tables(5).Rows.Count > 0 Then
                        gvOtherCaseDetails.ItemsSource = loDataSet.Tables(5)
                    Else
                        gvOtherCaseDetails.ItemsSource = Nothing
                    End If

                    ' Reads table 2 a second time, after the grids are bound, to set the approval
                    ' check box. The date picker and the approver label are visible only when it
                    ' is checked.
                    If loDataSet.Tables(2).Rows.Count > 0 Then

                        Me.chkApprovedMoneyLaundering.IsChecked = IIf(loDataSet.Tables(2).Rows(0)("Approved") = "1", True, False)

                        If Me.chkApprovedMoneyLaundering.IsChecked Then
                            dpApprovedDate.Visibility = Visibility.Visible
                            ' A stored date is parsed by CDate using the current culture. An empty
                            ' value shows today's date at midnight.
                            If Not String.IsNullOrEmpty(loDataSet.Tables(2).Rows(0)("ApprovedDate").ToString) Then
                                dpApprovedDate.EditValue = CDate(loDataSet.Tables(2).Rows(0)("ApprovedDate").ToString)
                            Else
                                dpApprovedDate.EditValue = Now.Date
                            End If
                            lblApprovedDateBY.Text = loDataSet.Tables(2).Rows(0)("ApprovedByUSER").ToString

                        Else
                            ' Hidden keeps the picker's layout space, so the surrounding controls
                            ' do not shift when approval is toggled.
                            dpApprovedDate.Visibility = Visibility.Hidden


                            lblApprovedDateBY.Text = ""

                        End If


                    End If


                    If loDataSet.Tables(6).Rows.Count > 0 Then
                        gcDiaryRecord.ItemsSource = loDataSet.Tables(6)
                    Else
                        gcDiaryRecord.ItemsSource = Nothing
                    End If

                    For Each Col As GridColumn In gcDiaryRecord.Columns
                        Try

                            Col.AllowFocus = False
                            Col.Name = DorreRa.Globals.MakeFieldNameValid(Col.FieldName)

                        Catch ex As System.Exception

                        End Try
                    Next

                    gcDiaryRecord.CurrentItem = Nothing
                    gcDiaryRecord.CurrentColumn = gcDiaryRecord.Columns(0)
                    gcDiaryRecord.CurrentColumn = Nothing
                    gcDiaryRecord.SelectedItem = Nothing

                    '_2014-02-24 - we need to re-apply the search if a user does another Search_INitialized
                    If bLoadedBefore Then
                        Me.gcDiaryRecord_Search.SetView(msgcDiaryRecord_SearchView)
                    Else
                        Me.gcDiaryRecord_Search.SetDefaultView()
                    End If

                    gcDiaryRecord.CurrentItem = Nothing

                    ' Set only after all three grids have chosen their search view. So the default
                    ' views are applied only on the first load that reaches this point. A load
                    ' that fails earlier, or finds no tables, leaves it False.
                    bLoadedBefore = True

                    Me.gcDiaryRecord_Search.txtSearch.Text = ""

                    ' Restores the diary row position held in gcDiaryRecordSelectedIndex, but only
                    ' when the diary has visible rows.
                    If gcDiaryRecord.VisibleRowCount > 0 Then

                        Me.gcDiaryRecord.View.FocusedRowHandle = gcDiaryRecordSelectedIndex

                    End If


                End If
            End If

        Catch ex As System.Exception
            ' The financial sections log only errors raised by their fetches.
            Application.LogHandledError(ex)
        End Try


        Try
            ' The summary call passes "" and the matter-list call passes "MatterList" as the third
            ' argument. Both pass "client" first and the client code second.
            Dim loDataSet As System.Data.DataSet = Nothing
            Dim matterlist As System.Data.DataSet = Nothing
            Try
                ' The two fetches run in sequence inside a logging Try. If the first throws, both
                ' stay Nothing. If only the second throws, the summary is still shown and the
                ' matter grid is left alone.
                loDataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetKYCFinancial", New String() {"client", _ClientCode, "", CurrentUser.msCurrentHandler})
                matterlist = DBCode.FillDataSetWithoutTransactionStayConnected("GetKYCFinancial", New String() {"client", _ClientCode, "MatterList", CurrentUser.msCurrentHandler})
            Catch ex As System.Exception
                Application.LogHandledError(ex)

            End Try
            ' With no summary dataset, the code goes straight to binding the matter list.
            If loDataSet IsNot Nothing Then
                If loDataSet.Tables.Count > 0 Then
                    If loDataSet.Tables(0).Rows.Count > 0 Then

                        ' Each field is written only when its value is not null. Unlike the
                        ' details section, a null keeps whatever text the box already held.
                        If (IsDBNull(loDataSet.Tables(0).Rows(0)("OpenMatters")) = False) Then tbFinancialUnitOpenMattersValue.Text = loDataSet.Tables(0).Rows(0)("OpenMatters").ToString()

                        If (IsDBNull(loDataSet.Tables(0).Rows(0)("OpenMattersThisYear")) = False) Then tbFinancialUnitOpenMattersThisYearValue.Text = loDataSet.Tables(0).Rows(0)("OpenMattersThisYear").ToString()

                        If (IsDBNull(loDataSet.Tables(0).Rows(0)("DormantMatters")) = False) Then tbFinancialUnitDormantMattersValue.Text = loDataSet.Tables(0).Rows(0)("DormantMatters").ToString()

                        If (IsDBNull(loDataSet.Tables(0).Rows(0)("InvoiceDatePassed")) = False) Then tbFinancialUnitInvoiceDatePassedValue.Text = loDataSet.Tables(0).Rows(0)("InvoiceDatePassed").ToString()

                        If (IsDBNull(loDataSet.Tables(0).Rows(0)("NoEstimateFee")) = False) Then tbFinancialUnitNoEstimateFeeValue.Text = loDataSet.Tables(0).Rows(0)("NoEstimateFee").ToString()

                        If (IsDBNull(loDataSet.Tables(0).Rows(0)("ApproachingEstimateFee")) = False) Then tbFinancialUnitApproachingEstimateFeeValue.Text = loDataSet.Tables(0).Rows(0)("ApproachingEstimateFee").ToString()

                        If (IsDBNull(loDataSet.Tables(0).Rows(0)("NoEstimateGiven")) = False) Then tbFinancialUnitNoEstimateGivenValue.Text = loDataSet.Tables(0).Rows(0)("NoEstimateGiven").ToString()

                        If (IsDBNull(loDataSet.Tables(0).Rows(0)("ApproachingLockedUp")) = False) Then tbFinancialUnitApproachingLockedUpValue.Text = loDataSet.Tables(0).Rows(0)("ApproachingLockedUp").ToString()

                        ' Row 0 of tables 1 to 3 is read without a row-count check. A missing
                        ' table or row throws to the outer catch, which logs nothing; the fields
                        ' already written keep their values, and the later fields and
                        ' gcFinancialGrid stay as they were.
                        If (IsDBNull(loDataSet.Tables(2).Rows(0)("OutstandingInvoices")) = False) Then tbFinancialUnitOutstandingInvoicesValue.Text = loDataSet.Tables(2).Rows(0)("OutstandingInvoices").ToString()

                        If (IsDBNull(loDataSet.Tables(2).Rows(0)("AverageDebtorDays")) = False) Then tbFinancialUnitAverageDebtorDaysValue.Text = loDataSet.Tables(2).Rows(0)("AverageDebtorDays").ToString()

                        ' Money values are passed as text through Globals.FormatFinancial. The
                        ' count and day values above are shown as raw ToString text.
                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("FeesCurrent")) = False) Then tbFinancialMoneyFeesCurrentValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("FeesCurrent").ToString())

                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("FeesYTD")) = False) Then tbFinancialMoneyFeesYTDValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("FeesYTD").ToString())

                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("FeesLastQuarter")) = False) Then tbFinancialMoneyFeesLastQuarterValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("FeesLastQuarter").ToString())

                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("DebtBal")) = False) Then tbFinancialMoneyDebtBalValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("DebtBal").ToString())

                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("OutlayBal")) = False) Then tbFinancialMoneyOutlayBalValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("OutlayBal").ToString())

                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("ClientCurBal")) = False) Then tbFinancialMoneyClientCurBalValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("ClientCurBal").ToString())

                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("ClientDepBal")) = False) Then tbFinancialMoneyClientDepBalValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("ClientDepBal").ToString())

                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("ChargeLastMonth")) = False) Then tbFinancialMoneyChargeLastMonthValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("ChargeLastMonth").ToString())

                        If (IsDBNull(loDataSet.Tables(1).Rows(0)("WIP")) = False) Then tbFinancialMoneyWIPValue.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("WIP").ToString())

                        If (IsDBNull(loDataSet.Tables(2).Rows(0)("ValueOS")) = False) Then tbFinancialMoneyValueOSValue.Text = Globals.FormatFinancial(loDataSet.Tables(2).Rows(0)("ValueOS").ToString())

                        ' Only the client section reads table 3. The group section below has no
                        ' draft-invoice field.
                        If (IsDBNull(loDataSet.Tables(3).Rows(0)("DraftInvoices")) = False) Then tbFinancialMoneyDraftInvoicesValue.Text = Globals.FormatFinancial(loDataSet.Tables(3).Rows(0)("DraftInvoices").ToString())

                    Else
                        ' Exit Try jumps past the matter-list binding, so an empty summary also
                        ' leaves gcFinancialGrid unchanged.
                        Exit Try
                    End If
                Else
                    Exit Try
                End If
            End If
            ' Binds the first table whenever one exists, even with zero rows, unlike the details
            ' grids, which are set to Nothing when empty.
            If matterlist IsNot Nothing Then
                If matterlist.Tables.Count <> 0 Then
                    gcFinancialGrid.ItemsSource = matterlist.Tables(0)
                End If
            End If

        Catch ex As Exception
        End Try

        ' True means no client group. It becomes False when _ClientGroup is set, and True again if
        ' the group fetch throws; it decides whether the group tab is shown.
        Dim AtLeastOneClient As Boolean = True

        Try
            ' In Visual Basic a Nothing string compares equal to "", so an unset group also counts
            ' as no group.
            If (Not (_ClientGroup = "")) Then

                AtLeastOneClient = False
                Dim sgroupname As String = _ClientGroup

                If Not (_ClientGroupName = "") Then sgroupname = _ClientGroupName
                ' The group name is preferred over the code. With code "G1" and no name, the
                ' header reads "Client Group - G1".
                tbFinancialClientGroup.Header = "Client Group - " + sgroupname
                Dim loDataSet As System.Data.DataSet = Nothing
                Dim matterlist As System.Data.DataSet = Nothing
                Try
                    ' Fetches, field reads and binding share one Try here. Any failure, including
                    ' a missing table or row, is logged and hides the group tab.
                    loDataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetKYCFinancial", New String() {"clientgroup", _ClientGroup, "", CurrentUser.msCurrentHandler})
                    matterlist = DBCode.FillDataSetWithoutTransactionStayConnected("GetKYCFinancial", New String() {"clientgroup", _ClientGroup, "MatterList", CurrentUser.msCurrentHandler})
                    If loDataSet IsNot Nothing Then
                        If loDataSet.Tables.Count > 0 Then
                            If loDataSet.Tables(0).Rows.Count > 0 Then

                                ' Same fields and null-keeps-text rule as the client section,
                                ' written to the ClientGroup controls.
                                If (IsDBNull(loDataSet.Tables(0).Rows(0)("OpenMatters")) = False) Then tbFinancialUnitOpenMattersValueClientGroup.Text = loDataSet.Tables(0).Rows(0)("OpenMatters").ToString()

                                If (IsDBNull(loDataSet.Tables(0).Rows(0)("OpenMattersThisYear")) = False) Then tbFinancialUnitOpenMattersThisYearValueClientGroup.Text = loDataSet.Tables(0).Rows(0)("OpenMattersThisYear").ToString()

                                If (IsDBNull(loDataSet.Tables(0).Rows(0)("DormantMatters")) = False) Then tbFinancialUnitDormantMattersValueClientGroup.Text = loDataSet.Tables(0).Rows(0)("DormantMatters").ToString()

                                If (IsDBNull(loDataSet.Tables(0).Rows(0)("InvoiceDatePassed")) = False) Then tbFinancialUnitInvoiceDatePassedValueClientGroup.Text = loDataSet.Tables(0).Rows(0)("InvoiceDatePassed").ToString()

                                If (IsDBNull(loDataSet.Tables(0).Rows(0)("NoEstimateFee")) = False) Then tbFinancialUnitNoEstimateFeeValueClientGroup.Text = loDataSet.Tables(0).Rows(0)("NoEstimateFee").ToString()

                                If (IsDBNull(loDataSet.Tables(0).Rows(0)("ApproachingEstimateFee")) = False) Then tbFinancialUnitApproachingEstimateFeeValueClientGroup.Text = loDataSet.Tables(0).Rows(0)("ApproachingEstimateFee").ToString()

                                If (IsDBNull(loDataSet.Tables(0).Rows(0)("NoEstimateGiven")) = False) Then tbFinancialUnitNoEstimateGivenValueClientGroup.Text = loDataSet.Tables(0).Rows(0)("NoEstimateGiven").ToString()

                                If (IsDBNull(loDataSet.Tables(0).Rows(0)("ApproachingLockedUp")) = False) Then tbFinancialUnitApproachingLockedUpValueClientGroup.Text = loDataSet.Tables(0).Rows(0)("ApproachingLockedUp").ToString()

                                If (IsDBNull(loDataSet.Tables(2).Rows(0)("OutstandingInvoices")) = False) Then tbFinancialUnitOutstandingInvoicesValueClientGroup.Text = loDataSet.Tables(2).Rows(0)("OutstandingInvoices").ToString()

                                If (IsDBNull(loDataSet.Tables(2).Rows(0)("AverageDebtorDays")) = False) Then tbFinancialUnitAverageDebtorDaysValueClientGroup.Text = loDataSet.Tables(2).Rows(0)("AverageDebtorDays").ToString()

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("FeesCurrent")) = False) Then tbFinancialMoneyFeesCurrentValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("FeesCurrent").ToString())

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("FeesYTD")) = False) Then tbFinancialMoneyFeesYTDValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("FeesYTD").ToString())

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("FeesLastQuarter")) = False) Then tbFinancialMoneyFeesLastQuarterValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("FeesLastQuarter").ToString())

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("DebtBal")) = False) Then tbFinancialMoneyDebtBalValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("DebtBal").ToString())

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("OutlayBal")) = False) Then tbFinancialMoneyOutlayBalValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("OutlayBal").ToString())

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("ClientCurBal")) = False) Then tbFinancialMoneyClientCurBalValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("ClientCurBal").ToString())

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("ClientDepBal")) = False) Then tbFinancialMoneyClientDepBalValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("ClientDepBal").ToString())

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("ChargeLastMonth")) = False) Then tbFinancialMoneyChargeLastMonthValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("ChargeLastMonth").ToString())

                                If (IsDBNull(loDataSet.Tables(1).Rows(0)("WIP")) = False) Then tbFinancialMoneyWIPValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(1).Rows(0)("WIP").ToString())

                                If (IsDBNull(loDataSet.Tables(2).Rows(0)("ValueOS")) = False) Then tbFinancialMoneyValueOSValueClientGroup.Text = Globals.FormatFinancial(loDataSet.Tables(2).Rows(0)("ValueOS").ToString())

                            Else
                                ' Leaves the inner Try with AtLeastOneClient still False, so the
                                ' tab stays visible while its matter grid is not bound.
                                Exit Try
                            End If
                        Else
                            Exit Try
                        End If
                    End If
                    If matterlist IsNot Nothing Then
                        If matterlist.Tables.Count <> 0 Then
                            gcFinancialGridClientGroup.ItemsSource = matterlist.Tables(0)
                        End If
                    End If
                Catch ex As System.Exception
                    Application.LogHandledError(ex)
                    ' Marks the group as unusable so the tab is hidden by both visibility checks
                    ' below.
                    AtLeastOneClient = True
                End Try

                ' The same visibility is set again after the outer Try, so both places always
                ' agree.
                If (AtLeastOneClient) Then

                    tbFinancialClientGroup.Visibility = Windows.Visibility.Hidden
                Else

                    tbFinancialClientGroup.Visibility = Windows.Visibility.Visible

                End If

            End If

        Catch ex As System.Exception
        End Try

        ' Also covers the case of no group. The tab is shown only when there is a group code and
        ' its fetch did not throw.
        If (AtLeastOneClient) Then

            tbFinancialClientGroup.Visibility = Windows.Visibility.Hidden
        Else

            tbFinancialClientGroup.Visibility = Windows.Visibility.Visible

        End If

        ' Reached after any failure inside a section, because each section catches its own
        ' exceptions.
        mbLoading = False

    End Sub

End Class
