' Backs the client contact window: it fills its lookups and grids, edits and deletes rows through
' child dialogs, and saves the form as one XML record. Lookups are bound once while mbLoading is
' set, so change handlers that check the flag do not write during binding. Most grids reload
' through ContactTable, which refetches the whole contact data set on each call and keeps one
' table. Edit and delete paths copy the focused row into window fields, run a statement or dialog,
' then reload the grid. SaveEFTBankLogChanges compares against NewBanktype, which
' SaveClientContactInfo sets, so the log belongs after a save.
Imports System.Security.Permissions
Imports DevExpress.Xpf.Grid

Partial Public Class ClientContactWindow
    Inherits System.Windows.Window
    Implements IDialog

#Region "Loading"

    ''' <summary>
    ''' One table of the contact's data set (CONFetchContactForEdit, which LoadClientInfo reads): 1
    ''' cross references, 2 charge-out rates, 3 matters, 4 other contacts, 5 categories, 6 officers.
    ''' </summary>
    Private Function ContactTable(ByVal nTable As Integer) As DataTable
        ' The data set is keyed by the main window's current matter code and the current handler,
        ' not by the client code text box. The whole set is fetched each time, so every grid
        ' refresh costs one full query.
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode),
                                                      New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)}
            Dim ds As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CONFetchContactForEdit"), oParams, True)
            ' Returns Nothing for a failed fetch, a missing table or an empty table alike. Callers
            ' that bind the result therefore clear their grid when there are no rows. Table 0 is
            ' also read, by GetCompositeBillingStatus. For example, a set of 7 tables passes for
            ' nTable 6, because 7 > 6.
            If ds IsNot Nothing AndAlso ds.Tables.Count > nTable AndAlso ds.Tables(nTable).Rows.Count > 0 Then Return ds.Tables(nTable)
        Catch ex As Exception
            ' Errors are logged, not raised, and fall through to Nothing, so the caller sees an
            ' empty grid.
            Application.LogHandledError(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Binds a lookup to a table and fills in any member the markup left blank.
    ''' </summary>
    Private Shared Sub BindLookup(ByVal oLookup As DevExpress.Xpf.Editors.LookUpEditBase, ByVal oTable As DataTable)
        If oTable Is Nothing Then Exit Sub
        ' A blank value member defaults to the first column. For columns (A, B), the value member
        ' becomes A and the display member becomes B.
        If String.IsNullOrEmpty(oLookup.ValueMember) AndAlso oTable.Columns.Count > 0 Then oLookup.ValueMember = oTable.Columns(0).ColumnName
        If String.IsNullOrEmpty(oLookup.DisplayMember) AndAlso oTable.Columns.Count > 1 Then oLookup.DisplayMember = oTable.Columns(1).ColumnName
        ' The binding is set last, so the editor already knows its members when the items arrive.
        oLookup.ItemsSource = oTable
    End Sub

    ''' <summary>
    ''' The window's lists (CONFetchContactLookups: 0 fee earners, 1 nationalities, 2 tax types, 3
    ''' occupation types, 4 contact types, 5 client groups, 6 charge arrangements, 7 charge groups)
    ''' and the marital statuses (CONFetchMaritalStatus).
    ''' </summary>
    Private Sub LoadPageLoadData()
        ' The flag stays raised while lookups are bound, so handlers such as
        ' UpdateApplyToNewMattersStatus skip their database writes for values set by the load.
        mbLoading = True
        Try
            Dim ds As DataSet = DBCode.moKHD.FillDataSetFromStatementWithoutTransaction(ResCode.GetSQLStatement("CONFetchContactLookups"), True)
            ' All eight tables, 0 to 7, must be present, or none of these lookups is bound. The
            ' marital statuses below still load either way.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 7 Then
                ' The one fee earner table feeds all three fee earner lookups.
                BindLookup(lkFeeEarner, ds.Tables(0))
                BindLookup(lkIntroFeeEarner, ds.Tables(0))
                BindLookup(lkOfficerIntroFeeEarner, ds.Tables(0))
                BindLookup(lkNationality, ds.Tables(1))
                BindLookup(lkTaxType, ds.Tables(2))
                BindLookup(lkOccupationType, ds.Tables(3))
                BindLookup(lkContactType, ds.Tables(4))
                BindLookup(lkClientGroup, ds.Tables(5))
                BindLookup(lkChargeArrangement, ds.Tables(6))
                BindLookup(lkChargeGroup, ds.Tables(7))
            End If
            Dim oMarital() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", "")}
            ' The members are set by name here, because this list comes from its own query rather
            ' than through BindLookup.
            lkMaritialStatus.DisplayMember = "MaritialStatus"
            lkMaritialStatus.ValueMember = "Code"
            lkMaritialStatus.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CONFetchMaritalStatus"), oMarital)
            ' This fixed list supplies the HowSeparated text that SaveClientContactInfo saves.
            cmbHowSeparated.ItemsSource = {"Legally", "Informally"}
        Catch ex As Exception
            Application.LogHandledError(ex)
        Finally
            ' Runs in Finally, so an error during loading cannot leave the handlers disabled.
            mbLoading = False
        End Try
    End Sub

    ''' <summary>Composite billing shows only where the system uses it.</summary>
    Private Sub ShowOrHideCompositeBilling()
        ' A missing setting counts as False, so the controls collapse.
        Dim nVisibility As Visibility = If(CommonMethods.GetSystemSettingsBool("CompositeBilling", False), Visibility.Visible, Visibility.Collapsed)
        ' The text box and its button share one visibility, so they show or hide together.
        txtCompositeBilling.Visibility = nVisibility
        btnSetCompositeBilling.Visibility = nVisibility
    End Sub

    Private Sub ChangeVisibilityofLiquidation()
        ' A null check state counts as unchecked and collapses the panel.
        spLiquidation.Visibility = If(chkLiquidation.IsChecked = True, Visibility.Visible, Visibility.Collapsed)
    End Sub

#End Region

#Region "Other contacts, cross references, officers"

    Private Sub FetchLatestOtherContactDetails()
        ' Table 4 of the contact data set holds the other contacts.
        gcOtherDetails.ItemsSource = ContactTable(4)
    End Sub

    ''' <summary>The focused other contact's number, which its edit window loads.</summary>
    Private Sub FetchOtherContactDetails()
        ' A missing row or a DBNull cell gives 0, so the field never holds a value from a stale
        ' row.
        Dim oNumber As Object = gcOtherDetails.GetFocusedRowCellValue("CLNUMCONTACT")
        _OtherContactDetailsClientNumber = If(oNumber Is Nothing OrElse IsDBNull(oNumber), 0, CInt(oNumber))
    End Sub

    Private Sub DeleteOtherContactDetails()
        ' An empty grid has no focused row to delete.
        If gcOtherDetails.VisibleRowCount = 0 Then Exit Sub
        ' Reads the focused contact number into the field the delete uses as a parameter.
        FetchOtherContactDetails()
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@CLCODE", txtClientCode.Text),
                                                      New OleDb.OleDbParameter("@CLNUMCONTACT", _OtherContactDetailsClientNumber)}
            ' The row is identified by the client code text and the contact number together.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteClientContactDetails"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' The grid reloads even when the delete failed, so it shows what the database holds.
        FetchLatestOtherContactDetails()
    End Sub

    Private Sub FetchCrossReferenceContacts()
        ' Table 1 of the contact data set holds the cross references.
        gcCrossRef.ItemsSource = ContactTable(1)
    End Sub

    ''' <summary>The focused cross reference, which its edit window changes.</summary>
    Private Sub FetchContactCode()
        ' If() turns a missing cell into "", and the value is trimmed, so the fields are never
        ' Nothing.
        _LinkToCode = If(gcCrossRef.GetFocusedRowCellValue("LinkToCode"), "").ToString.Trim
        _LinkToName = If(gcCrossRef.GetFocusedRowCellValue("LinkToName"), "").ToString.Trim
        _Relation = If(gcCrossRef.GetFocusedRowCellValue("Relationship"), "").ToString.Trim
    End Sub

    Private Sub DeleteCrossReference()
        ' An empty grid has nothing to delete.
        If gcCrossRef.VisibleRowCount = 0 Then Exit Sub
        FetchContactCode()
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", txtClientCode.Text),
                                                      New OleDb.OleDbParameter("@LinkToCode", _LinkToCode)}
            ' Only the client code and LinkToCode identify the link. The name and relationship
            ' read above are not used by the delete.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONDeleteCrossRef"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' Reloads whatever the outcome of the delete.
        FetchCrossReferenceContacts()
    End Sub

    Private Sub FetchOfficersList()
        ' Table 6 of the contact data set holds the officers.
        dxgOfficers.ItemsSource = ContactTable(6)
    End Sub

    Private Sub ChangeOfficersEntry()
        If dxgOfficers.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(dxgOfficers.GetFocusedRow, DataRowView)
        ' Stops when the focus is on no data row, such as a group row.
        If oRow Is Nothing Then Exit Sub
        ' Every column goes to the dialog as text, so a DBNull cell arrives as "".
        Dim oEntry As New MaintainOfficersEntry(oRow("OfficersName").ToString, oRow("CoSecretary").ToString, oRow("DateAppointed").ToString,
                                                oRow("DateResigned").ToString, oRow("ContactOfficer").ToString, oRow("RecordId").ToString) With {.Owner = Me}
        ' Reloads only when the dialog reports a change.
        If oEntry.ShowDialog() = True Then FetchOfficersList()
    End Sub

#End Region

#Region "Categories"

    Private Sub ReloadCategory()
        ' The categories come from their own query keyed by the client code text, not from
        ' ContactTable. This call has no handler, so its errors reach the caller.
        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", txtClientCode.Text)}
        gcCategories.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CONFetchCategoryDetails"), oParams)
    End Sub

    Private Sub ChangeCategory()
        If gcCategories.VisibleRowCount = 0 Then Exit Sub
        Dim oRecordId As Object = gcCategories.GetFocusedRowCellValue("RECORDID")
        ' A blank record id means there is no real row to edit.
        If oRecordId Is Nothing OrElse oRecordId.ToString = "" Then Exit Sub
        ' The handle is saved now, because rebinding the grid resets the focus. It is a position,
        ' so after the reload it points at whatever row sits there.
        Dim nFocusRow As Integer = gcCategories.View.FocusedRowHandle
        Dim oChange As New CategoryDialog(txtClientCode.Text, txtClientName.Text, 1, CStr(gcCategories.GetFocusedRowCellValue("Code")),
                                          CStr(gcCategories.GetFocusedRowCellValue("CategoryType")), CInt(oRecordId)) With {.Owner = Me}
        ' Only an accepted dialog triggers the reload and the focus restore.
        If oChange.ShowDialog() = True Then
            ReloadCategory()
            gcCategories.View.FocusedRowHandle = nFocusRow
        End If
    End Sub

    Private Sub DeleteCategory()
        Dim oRecordId As Object = gcCategories.GetFocusedRowCellValue("RECORDID")
        ' Skips the delete when no row with a record id is focused.
        If oRecordId Is Nothing OrElse oRecordId.ToString = "" Then Exit Sub
        ' The focused row's record id is the statement's only parameter. This method has no
        ' handler, so errors reach the caller and the grid is not reloaded.
        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@CATEGORYTYPE", oRecordId)}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONDeleteCategory"), oParams, True)
        ReloadCategory()
    End Sub

#End Region

#Region "Charge-out rates"

    ''' <summary>
    ''' The grid and its group button always change visibility as a pair.
    ''' </summary>
    Private Sub ChargeOutRateIndicatorVisibleTrue()
        gcClientChargeOutRateIndicator.Visibility = Visibility.Visible
        btnGroup.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Hides both the grid and the button together.
    ''' </summary>
    Private Sub ChargeOutRateIndicatorVisibleFalse()
        gcClientChargeOutRateIndicator.Visibility = Visibility.Collapsed
        btnGroup.Visibility = Visibility.Collapsed
    End Sub

    Private Sub FetchClientChargeOutRates()
        ' Table 2 of the contact data set holds the charge-out rates.
        gcClientChargeOutRateIndicator.ItemsSource = ContactTable(2)
    End Sub

    ''' <summary>The focused rate's fee earner, rate and effective date.</summary>
    Private Sub FetchChargeOutRateIndicator()
        Dim oRow As DataRowView = TryCast(gcClientChargeOutRateIndicator.GetFocusedRow, DataRowView)
        ' With no focused row, the three fields keep their earlier values.
        If oRow Is Nothing Then Exit Sub
        _ChargeoutRateIndFeCode = oRow("FECODE").ToString
        _ChargeoutRateIndRate = oRow("RATE").ToString
        _ChargeoutRateIndModifyDate = oRow("EffectiveDate").ToString
    End Sub

    ''' <summary>
    ''' The dialog gets only the client code, so it adds a new rate. The grid reloads only when the
    ''' dialog returns True.
    ''' </summary>
    Private Sub InsertChargeOutRateIndicator()
        Dim oAdd As New ChargeOutRateDialog(txtClientCode.Text) With {.Owner = Me}
        If oAdd.ShowDialog() = True Then FetchClientChargeOutRates()
    End Sub

    Private Sub ChangeClientChargeOutRateIndicator()
        ' Needs a row, whose three values are copied into the dialog's arguments below.
        If gcClientChargeOutRateIndicator.VisibleRowCount = 0 Then Exit Sub
        FetchChargeOutRateIndicator()
        Dim oChange As New ChargeOutRateDialog(txtClientCode.Text, _ChargeoutRateIndFeCode, _ChargeoutRateIndRate, _ChargeoutRateIndModifyDate) With {.Owner = Me}
        If oChange.ShowDialog() = True Then FetchClientChargeOutRates()
    End Sub

    Private Sub DeleteClientChargeOutRates()
        ' Copies the focused rate's fee earner code, which with the client code identifies the row
        ' to delete.
        FetchChargeOutRateIndicator()
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", txtClientCode.Text),
                                                      New OleDb.OleDbParameter("@FeCode", _ChargeoutRateIndFeCode)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONDeleteClientChargeOutRate"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' The grid reloads whether or not the delete succeeded.
        FetchClientChargeOutRates()
    End Sub

    Private Sub DeleteAllClientChargeoutRates()
        Try
            ' Keyed by client code only, so every rate for this client is removed.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", txtClientCode.Text)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONDeleteAllClientChargeOutRates"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        FetchClientChargeOutRates()
    End Sub

#End Region

#Region "Composite billing, permissions"

    ''' <summary>The matter focused in the client's matters, or "".</summary>
    Private Sub SelectCompositeBillingMatter()
        ' The value is cleared first, so a failed lookup leaves "" rather than an earlier matter.
        SelectedMatter = String.Empty
        If gcMatters.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(gcMatters.GetFocusedRow, DataRowView)
        ' The column check lets the code work with a matters table that has no MatterCode column,
        ' leaving "".
        If oRow IsNot Nothing AndAlso oRow.Row.Table.Columns.Contains("MatterCode") Then SelectedMatter = oRow("MatterCode").ToString.Trim
    End Sub

    ''' <summary>The client's composite billing matter as stored.</summary>
    Private Sub GetCompositeBillingStatus()
        ' When ContactTable returns a table it has at least one row, so Rows(0) is safe to read
        ' here.
        Dim oContact As DataTable = ContactTable(0)
        If oContact IsNot Nothing Then txtCompositeBilling.Text = oContact.Rows(0)("CompMatter").ToString.Trim
    End Sub

    Private Sub SetCompositeBillingForContact()
        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", txtClientCode.Text),
                                                  New OleDb.OleDbParameter("@MatterCode", SelectedMatter)}
        ' Writes the matter straight to the database, separately from the main save.
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONSetCompositeBillingMatter"), oParams, True)
        ' The text box is updated as well, because SaveClientContactInfo sends CompMatter from it.
        ' A later save then keeps this matter instead of overwriting it.
        txtCompositeBilling.Text = SelectedMatter
    End Sub

    Private Sub SetCompositeBillingForAllMatters()
        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", txtClientCode.Text),
                                                  New OleDb.OleDbParameter("@MatterCode", SelectedMatter)}
        ' Sends the same two parameters as the single-contact version. It does not update the text
        ' box.
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONSetCompositeBillingAllMatters"), oParams, True)
    End Sub

    ''' <summary>Sets or clears the client's membership of a privilege group (1 or 0).</summary>
    Private Sub ChangePermissionGroup(ByVal sClientCode As String, ByVal nGroupId As Integer, ByVal nPermission As Integer)
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", sClientCode),
                                                      New OleDb.OleDbParameter("@GroupId", nGroupId),
                                                      New OleDb.OleDbParameter("@Permission", nPermission)}
            ' The permission value is passed through unchanged. Errors are logged and not reported
            ' to the caller.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SPChangeClientPrivilegeGroup"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub UpdateApplyToNewMattersStatus()
        ' Ignores check changes caused by loading, so that loading never writes back.
        If mbLoading Then Exit Sub
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", txtClientCode.Text),
                                                      New OleDb.OleDbParameter("@ApplyToNewMatters", If(chkApplyToNewMatters.IsChecked = True, 1, 0))}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONUpdateApplyToNewMatters"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Print ledger costs"

    Private Sub FetchPrintLedgerCosts()
        Try
            ' The client code comes from the main window's current matter, not from the text box.
            ' RecordID "" and Location "client" select this client's entries.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@RecordID", ""),
                                                      New OleDb.OleDbParameter("@Location", "client"),
                                                      New OleDb.OleDbParameter("@Code", oMainWindow.moCurrentMatter.ClientCode)}
            dxgPrintLedgerCosts.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchPrintLedgerCost"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub SelectPrintLedgerCostsItem(ByVal sRecordID As String)
        ' Walks the visible indices, because handles in a grouped grid do not run in order.
        For i As Integer = 0 To dxgPrintLedgerCosts.VisibleRowCount - 1
            Dim nHandle As Integer = dxgPrintLedgerCosts.GetRowHandleByVisibleIndex(i)
            ' Group rows are skipped, and values are compared as text, so a number id matches its
            ' string form.
            If Not dxgPrintLedgerCosts.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(dxgPrintLedgerCosts.GetCellValue(nHandle, "RecordID")) = sRecordID Then
                ' Clears any earlier selection, then focuses and selects only the first match. If
                ' no row matches, the selection is left as it was.
                dxgPrintLedgerCosts.UnselectAll()
                dxgPrintLedgerCosts.View.FocusedRowHandle = nHandle
                dxgPrintLedgerCosts.SelectItem(nHandle)
                Exit For
            End If
        Next
    End Sub

    Private Sub EditPrintLedgerCosts(ByVal nRecordID As Integer)
        Dim oEntry As New MaintenanceEntryWindow(Convert.ToString(nRecordID), "PrintLedgerCosts", "", "client", "", "", -1, 0, 0D, 0D) With {.Owner = Me}
        If oEntry.ShowDialog() = True Then
            ' The reload loses the selection, so the edited record is found again by its id.
            FetchPrintLedgerCosts()
            SelectPrintLedgerCostsItem(Convert.ToString(nRecordID))
        End If
    End Sub

#End Region

#Region "Saving"

    ''' <summary>A name and a fee earner are needed.</summary>
    Private Function ValidationMandatoryFields() As Boolean
        ' The error is cleared first, so only the first failed check is shown. A missing name wins
        ' over a missing fee earner.
        lblError.Content = String.Empty
        If txtClientName.Text.Trim = String.Empty Then
            lblError.Content = ResCode.GetResourceString("FullName")
        ElseIf lkFeeEarner.EditValue Is Nothing OrElse lkFeeEarner.EditValue.ToString.Trim = String.Empty Then
            lblError.Content = ResCode.GetResourceString("SelectFeeEarner", KHCommonControls.SharedProc.FeeEarnerLabel)
        End If
        ' The label shows only when a message was set, and the return value depends on the same
        ' test.
        lblError.Visibility = If(lblError.Content.ToString = String.Empty, Visibility.Collapsed, Visibility.Visible)
        Return lblError.Content.ToString = String.Empty
    End Function

    ''' <summary>The e-mail addresses pass their editors' checks.</summary>
    Private Function ValidateInvalidError() As Boolean
        ' Uses the editors' own validation results. No message is set here.
        Return Not (txtEmail.HasValidationError OrElse txtSecondaryEmail.HasValidationError)
    End Function

    Private Function ValidateBICDetails() As Boolean
        ' A blank BIC passes. Only a non-empty value is checked.
        If txtBic.Text.Trim = String.Empty OrElse BankDetailsCheck.IsValidBIC(txtBic.Text) Then Return True
        lblError.Content = ResCode.GetResourceString("InvalidBIC")
        lblError.Visibility = Visibility.Visible
        ' Switches to the bank details tab so the rejected field is in view.
        dbContact.SelectedItem = tbBankDetails
        Return False
    End Function

    Private Function ValidateIBANDetails() As Boolean
        ' A blank IBAN passes, the same way as the BIC.
        If txtIBan.Text.Trim = String.Empty OrElse BankDetailsCheck.IsValidIBAN(txtIBan.Text) Then Return True
        lblError.Content = ResCode.GetResourceString("InvalidIBAN")
        lblError.Visibility = Visibility.Visible
        dbContact.SelectedItem = tbBankDetails
        Return False
    End Function

    Private Shared Function DateText(ByVal oDate As Date?) As String
        ' Dates are stored as eight digits, year then month then day. No date gives "".
        Return If(oDate.HasValue, oDate.Value.ToString("yyyyMMdd"), String.Empty)
    End Function

    Private Shared Function LookupText(ByVal oLookup As DevExpress.Xpf.Editors.LookUpEditBase) As String
        ' An empty lookup gives "". Otherwise its value is returned as trimmed text.
        Return If(oLookup.EditValue Is Nothing, String.Empty, oLookup.EditValue.ToString.Trim)
    End Function

    ''' <summary>
    ''' Saves the client's details as one XML record (CONUpdateContact), its attributes named as the
    ''' columns LoadClientInfo reads; True when the database reports the record saved.
    ''' </summary>
    Private Function SaveClientContactInfo() As Boolean
        Try
            ' The first checked button in this order wins. None checked gives "". NewBanktype is
            ' kept in a field for SaveEFTBankLogChanges.
            NewBanktype = If(rbAIB.IsChecked, "AIB", If(rbBOI.IsChecked, "BOI", If(rbEBS.IsChecked, "EBS", If(rbKBC.IsChecked, "KBC", If(rbPTSB.IsChecked, "PTSB", If(rbULS.IsChecked, "ULS", If(rbother.IsChecked, "Other", "")))))))
            ' The stored code is the first letter of the bank type, except PTSB, which is stored
            ' as "I". For example, "BOI" gives "B", "Other" gives "O" and "" stays "".
            Dim sBankType As String = If(NewBanktype = "PTSB", "I", If(NewBanktype = "", "", NewBanktype.Substring(0, 1)))
            ' With no level button checked, the last saved level is kept rather than resetting to
            ' a default.
            ChargeRateLevel = If(rb1.IsChecked, 1, If(rb2.IsChecked, 2, If(rb3.IsChecked, 3, If(rb4.IsChecked, 4, If(rb5.IsChecked, 5, OldChargeLevel)))))
            ' The flags use three forms: Boolean attributes serialise as "true"/"false", while
            ' others are written as "1"/"0" or "Y"/"N". Password and Comments are sent untrimmed.
            ' Email is guarded against a null text.
            Dim oContact As New Xml.Linq.XElement("Contact",
                New Xml.Linq.XAttribute("Code", txtClientCode.Text.Trim), New Xml.Linq.XAttribute("Name", txtClientName.Text.Trim),
                New Xml.Linq.XAttribute("Address", txtAddress.Text.Trim), New Xml.Linq.XAttribute("EnvelopeName", txtEnvelopeName.Text.Trim),
                New Xml.Linq.XAttribute("Salut", txtSalutation.Text.Trim), New Xml.Linq.XAttribute("Principal", txtMainContact.Text.Trim),
                New Xml.Linq.XAttribute("CLTEL", txtTelephone.Text.Trim), New Xml.Linq.XAttribute("Fax", txtFaxNo.Text.Trim),
                New Xml.Linq.XAttribute("CLMobNo", txtMobileNo.Text.Trim), New Xml.Linq.XAttribute("Email", If(txtEmail.Text, "").Trim),
                New Xml.Linq.XAttribute("SecondaryEmail", txtSecondaryEmail.Text.Trim), New Xml.Linq.XAttribute("OtherRef", txtOtherRef.Text.Trim),
                New Xml.Linq.XAttribute("PPSNo", txtPPSNo.Text.Trim), New Xml.Linq.XAttribute("FE", LookupText(lkFeeEarner)),
                New Xml.Linq.XAttribute("SpousePPS", txtSpousePPS.Text.Trim), New Xml.Linq.XAttribute("ClientVATNo", txtVATno.Text.Trim),
                New Xml.Linq.XAttribute("TaxType", LookupText(lkTaxType)), New Xml.Linq.XAttribute("PostalCode", txtPostalCode.Text.Trim),
                New Xml.Linq.XAttribute("County", txtCounty.Text.Trim), New Xml.Linq.XAttribute("DXAddress", txtDXAddress.Text.Trim),
                New Xml.Linq.XAttribute("Nation", LookupText(lkNationality)), New Xml.Linq.XAttribute("Password", txtWebPassword.Text),
                New Xml.Linq.XAttribute("RemoteAccess", If(chkRemoteAccess.IsChecked = True, "1", "0")),
                New Xml.Linq.XAttribute("DisallowNewMatter", chkDisallowNewMatters.IsChecked = True),
                New Xml.Linq.XAttribute("Corporate", chkIsCorporate.IsChecked = True), New Xml.Linq.XAttribute("IsStatement", chkIsStatement.IsChecked = True),
                New Xml.Linq.XAttribute("Comments", txtNotes.Text), New Xml.Linq.XAttribute("CompMatter", txtCompositeBilling.Text.Trim),
                New Xml.Linq.XAttribute("ClientGroup", LookupText(lkClientGroup)), New Xml.Linq.XAttribute("OtherAddress", txtRegisteredOffice.Text.Trim),
                New Xml.Linq.XAttribute("CRONumber", txtCompanyRegistrationNo.Text.Trim), New Xml.Linq.XAttribute("CompanyWebSite", txtCompanyWebsite.Text.Trim),
                New Xml.Linq.XAttribute("InActive", chkLiquidation.IsChecked = True), New Xml.Linq.XAttribute("LastAr", DateText(deLastAnnualReturn.EditValue)),
                New Xml.Linq.XAttribute("DOB", DateText(ddDateofBirth.EditValue)), New Xml.Linq.XAttribute("CLMartialCde", LookupText(lkMaritialStatus)),
                New Xml.Linq.XAttribute("Spouse", txtSpouse.Text.Trim), New Xml.Linq.XAttribute("DateofMarriage", DateText(ddDateofMarriage.EditValue)),
                New Xml.Linq.XAttribute("SpouseDOB", DateText(ddSpouseDOB.EditValue)), New Xml.Linq.XAttribute("IsSeparated", If(chkIsSeparated.IsChecked = True, "Y", "N")),
                New Xml.Linq.XAttribute("HowSeparated", If(cmbHowSeparated.SelectedItem, "").ToString), New Xml.Linq.XAttribute("Partner", txtpartner.Text.Trim),
                New Xml.Linq.XAttribute("PartnerSince", DateText(ddPartnerSince.EditValue)), New Xml.Linq.XAttribute("Occupation", txtOccupation.Text.Trim),
                New Xml.Linq.XAttribute("CLOccupCDE", LookupText(lkOccupationType)), New Xml.Linq.XAttribute("IntroFE", LookupText(lkIntroFeeEarner)),
                New Xml.Linq.XAttribute("CLContactCde", LookupText(lkContactType)), New Xml.Linq.XAttribute("Introducer", txtIntroducer.Text.Trim),
                New Xml.Linq.XAttribute("IsDeceased", If(chkIsDeceased.IsChecked = True, "1", "0")), New Xml.Linq.XAttribute("DOD", DateText(ddDeceasedDate.EditValue)),
                New Xml.Linq.XAttribute("ClLegalName", txtLegalName.Text.Trim), New Xml.Linq.XAttribute("CllegalAddr", txtLegalAddress.Text.Trim),
                New Xml.Linq.XAttribute("CLEmployer", txtEmployer.Text.Trim), New Xml.Linq.XAttribute("DcoumentFolder", txtClientFolder.Text.Trim),
                New Xml.Linq.XAttribute("ChargeArrangement", LookupText(lkChargeArrangement)),
                New Xml.Linq.XAttribute("CompFrequency", If(rbBillingTypeMonthly.IsChecked, "M", If(rbBillingTypeNormal.IsChecked, "N", ""))),
                New Xml.Linq.XAttribute("BillingMethod", If(rbBillingMethodTime.IsChecked, "T", If(rbBillingMethodCharge.IsChecked, "C", ""))),
                New Xml.Linq.XAttribute("ChargeLevel", ChargeRateLevel), New Xml.Linq.XAttribute("ChargeOutRateInd", If(chkChargeOutRateIndicator.IsChecked = True, "1", "0")),
                New Xml.Linq.XAttribute("WarningMessage", txtWarningMessage.Text.Trim),
                New Xml.Linq.XAttribute("BankName", txtBankName.Text.Trim), New Xml.Linq.XAttribute("BankAddress", txtBankAddress.Text.Trim),
                New Xml.Linq.XAttribute("BankSortCode", txtBankSortCode.Text.Trim), New Xml.Linq.XAttribute("BankAccNo", txtBankAccNo.Text.Trim),
                New Xml.Linq.XAttribute("IBan", txtIBan.Text.Trim), New Xml.Linq.XAttribute("Bic", txtBic.Text.Trim),
                New Xml.Linq.XAttribute("EFTEmailAddress", txtEFTEmailAddress.Text.Trim), New Xml.Linq.XAttribute("BankType", sBankType),
                New Xml.Linq.XAttribute("UserCode", CurrentUser.msCurrentHandler))
            ' The statement reports its outcome through this output parameter, which starts at 0.
            Dim oResult As New OleDb.OleDbParameter("@Result", 0) With {.Direction = ParameterDirection.Output}
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@XML", oContact.ToString), oResult}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONUpdateContact"), oParams, True)
            ' Only a result of exactly 1 counts as saved. DBNull or any other value shows the "not
            ' saved" message.
            If IsDBNull(oResult.Value) OrElse CInt(oResult.Value) <> 1 Then
                lblError.Content = ResCode.GetResourceString("ClientNotSaved", Globals.ClientLabel)
                lblError.Visibility = Visibility.Visible
                Return False
            End If
            ' Remembers the saved level, so a later save with no level button checked sends this
            ' value.
            OldChargeLevel = ChargeRateLevel
            Return True
        Catch ex As Exception
            ' An exception is only logged. The caller gets False with no message on the label.
            Application.LogHandledError(ex)
            Return False
        End Try
    End Function

    ''' <summary>Logs each bank detail changed since the client was loaded (SaveEFTBankLogChanges).</summary>
    Private Sub SaveEFTBankLogChanges()
        ' The three arrays run in the same order: label, value at load, current value. NewBanktype
        ' is the value set by the last SaveClientContactInfo call.
        Dim lstChanges As List(Of String) = BankDetailsCheck.ChangedDetails(
            {"Bank Name", "Bank Address", "Sort Code", "Account No", "BIC", "Bank Type", "IBAN", "EFT Email Address"},
            {Oldbankname, Oldbankaddress, oldsortcode, oldaccount, oldbic, oldbanktype, oldiban, oldeftemailaddress},
            {txtBankName.Text, txtBankAddress.Text, txtBankSortCode.Text, txtBankAccNo.Text, txtBic.Text, NewBanktype, txtIBan.Text, txtEFTEmailAddress.Text})
        ' Each string from the comparison becomes one log row, attributed to the current handler
        ' and this client's code.
        For Each sEvent As String In lstChanges
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@User", CurrentUser.msCurrentHandler),
                                                      New OleDb.OleDbParameter("@Event", sEvent),
                                                      New OleDb.OleDbParameter("@FromWhere", Globals.ClientLabel & " Bank Details"),
                                                      New OleDb.OleDbParameter("@AffectedTo", txtClientCode.Text)}
            ' This loop has no handler, so a failed insert stops the remaining entries and the
            ' error reaches the caller.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveEFTBankLogChanges"), oParams, True)
        Next
    End Sub

#End Region

End Class
