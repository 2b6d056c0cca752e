' Fills the case associate dialog from the database. LoadAddProfessional binds the type pickers
' and LoadMaritalStatus binds the marital status picker. LoadDataOnEdit copies one associate's
' stored row onto the controls, along with its contacts, its other case involvements and its other
' types, and then locks the key fields. LoadDataOnEdit sets cmbType.EditValue and expects cmbType
' to be bound already, so LoadAddProfessional should run first. Each loader catches its own
' exceptions and sends them to Application.LogHandledError.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Data
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Grid


Partial Public Class CaseAssociatesNameAdd
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Binds cmbMaritalStatus to the rows the CONFetchMaritalStatus statement returns for the given
    ''' code, which defaults to an empty string. The combo shows the MaritialStatus column and
    ''' stores Code as its value. If the query returns no rows, the combo keeps whatever list it had
    ''' before.
    ''' </summary>
    Private Sub LoadMaritalStatus(Optional _Code1 As String = "")
        Dim oData As New DataTable
        Dim lsParameters(0) As OleDb.OleDbParameter
        lsParameters(0) = New OleDb.OleDbParameter("@Code", _Code1)
        ' The parameter array is passed as it is. The rows that come back depend only on the
        ' stored statement and the @Code value.
        oData = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CONFetchMaritalStatus"), lsParameters)
        If oData.Rows.Count > 0 Then
            With cmbMaritalStatus
                .ItemsSource = oData.DefaultView
                .DisplayMember = "MaritialStatus"
                .ValueMember = "Code"
            End With
        End If
    End Sub
    ''' <summary>
    ''' Loads the professional type list once and binds it to both cmbType and cmbOtherType, then
    ''' refreshes the other-type buttons. Both combos only get a list when the first table has at
    ''' least one row.
    ''' </summary>
    Public Function LoadAddProfessional()
        Dim moDataSet As New DataSet
        Try
            moDataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CaseAssociateFetchAddProfessionalLoadData"), True)
            If (moDataSet.Tables.Count > 0) AndAlso (moDataSet.Tables(0).Rows.Count > 0) Then
                Dim oDataAddProfessional As DataTable = moDataSet.Tables(0)
                With cmbType
                    ' Both combos get the same DataTable.DefaultView instance, so sorting or
                    ' filtering that view changes the list in both.
                    .ItemsSource = oDataAddProfessional.DefaultView
                    .DisplayMember = "DESCRIPTION"
                    .ValueMember = "CODE"
                End With
                With cmbOtherType
                    .ItemsSource = oDataAddProfessional.DefaultView
                    .DisplayMember = "DESCRIPTION"
                    .ValueMember = "CODE"
                End With
            End If

            ' SetOtherTypeButtons has its own handler, so a failure there is logged separately
            ' from a failure in the data load above.
            Try
                SetOtherTypeButtons()
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fills the dialog for editing the associate identified by Code, _Contype and _connum on the
    ''' current matter. It returns True when the load completes and False after a logged failure.
    ''' </summary>
    Public Function LoadDataOnEdit()
        ' Kept outside the row-handling code so the bank type letter can be read once and then
        ' tested against each known code.
        Dim moDataSet As New DataSet
        Dim rbBankType As String = String.Empty
        Try
            ' OleDb binds parameters by position, so this order must match the placeholders in
            ' FetchCaseAssociateEditLoadData.
            Dim lsParameters(3) As OleDb.OleDbParameter
            lsParameters(0) = New OleDb.OleDbParameter("@Code", Code)
            lsParameters(1) = New OleDb.OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode)
            lsParameters(2) = New OleDb.OleDbParameter("@Contype", _Contype)
            lsParameters(3) = New OleDb.OleDbParameter("@ConNum", _connum)
            ' Table 0 holds the associate row and table 1 its contacts. Table 2 holds the row
            ' shown in the txtAss fields, table 3 other case involvements and table 4 other types.
            moDataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchCaseAssociateEditLoadData"), lsParameters, True)
            If moDataSet.Tables.Count > 0 Then
                ' With no associate row, the controls keep their current values, but the contact,
                ' involvement and type tables below are still handled.
                If (moDataSet.Tables(0).Rows.Count > 0) Then
                    Me.txtCode.Text = moDataSet.Tables(0).Rows(0)("CODE").ToString
                    Me.txtFullname.Text = moDataSet.Tables(0).Rows(0)("NAME").ToString
                    Me.txtSalutation.Text = moDataSet.Tables(0).Rows(0)("SALUTATION").ToString
                    Me.txtJobTitle.Text = moDataSet.Tables(0).Rows(0)("TITLE").ToString
                    Me.txtAddress.Text = moDataSet.Tables(0).Rows(0)("ADDRESS").ToString
                    ' The loaded trading address is also kept in TempTradingAddress, apart from
                    ' the text box, so the value as loaded survives edits to the box.
                    Me.TempTradingAddress = moDataSet.Tables(0).Rows(0)("ADDRESS").ToString
                    Me.txtArea.Text = moDataSet.Tables(0).Rows(0)("AREA").ToString
                    Me.txtCompany.Text = moDataSet.Tables(0).Rows(0)("COMPANY").ToString
                    Me.txtDXRel.Text = moDataSet.Tables(0).Rows(0)("DXREF").ToString
                    Me.txtEmail.Text = moDataSet.Tables(0).Rows(0)("EMAIL").ToString
                    Me.txtFaxNo.Text = moDataSet.Tables(0).Rows(0)("FAXNO").ToString
                    Me.txtHome.Text = moDataSet.Tables(0).Rows(0)("HOME").ToString
                    Me.txtMobileNo.Text = moDataSet.Tables(0).Rows(0)("MOBILENO").ToString
                    Me.txtNote.Text = moDataSet.Tables(0).Rows(0)("NOTES").ToString
                    Me.txtOccupation.Text = moDataSet.Tables(0).Rows(0)("OCCUPATION").ToString
                    Me.txtPhoneNo.Text = moDataSet.Tables(0).Rows(0)("PHONENO").ToString
                    Me.txtPPSNo.Text = moDataSet.Tables(0).Rows(0)("SSNUMBER").ToString
                    Me.txtTown.Text = moDataSet.Tables(0).Rows(0)("TOWN").ToString
                    Me.txtWebAddress.Text = moDataSet.Tables(0).Rows(0)("WEBADDRESS").ToString
                    Me.txtLegalName.Text = moDataSet.Tables(0).Rows(0)("LEGALNAME").ToString
                    Me.txtLegalAddress.Text = moDataSet.Tables(0).Rows(0)("LEGALADDRESS").ToString
                    ' The legal address is kept in TempLegalAddress in the same way as the trading
                    ' address.
                    Me.TempLegalAddress = moDataSet.Tables(0).Rows(0)("LEGALADDRESS").ToString
                    Me.txtFirstName.Text = moDataSet.Tables(0).Rows(0)("FORENAME").ToString
                    Me.txtSurName.Text = moDataSet.Tables(0).Rows(0)("SURNAME").ToString

                    Me.txtCounty.Text = moDataSet.Tables(0).Rows(0)("County").ToString
                    Me.txtPostalCode.Text = moDataSet.Tables(0).Rows(0)("PostalCode").ToString
                    Me.txtBankName.Text = moDataSet.Tables(0).Rows(0)("BankName").ToString
                    ' Each bank field is also stored trimmed in an old* field, so the values as
                    ' loaded stay available after the user edits the text boxes.
                    Oldbankname = moDataSet.Tables(0).Rows(0)("BankName").ToString.Trim
                    Me.txtBankAddress.Text = moDataSet.Tables(0).Rows(0)("BankAddress").ToString
                    Oldbankaddress = moDataSet.Tables(0).Rows(0)("BankAddress").ToString.Trim
                    Me.txtBankSortCode.Text = moDataSet.Tables(0).Rows(0)("BankSortCode").ToString
                    oldsortcode = moDataSet.Tables(0).Rows(0)("BankSortCode").ToString.Trim
                    Me.txtBankAccNo.Text = moDataSet.Tables(0).Rows(0)("BankAccNo").ToString
                    oldaccount = moDataSet.Tables(0).Rows(0)("BankAccNo").ToString.Trim
                    Me.txtIBan.Text = moDataSet.Tables(0).Rows(0)("IBAN").ToString
                    oldiban = moDataSet.Tables(0).Rows(0)("IBAN").ToString.Trim
                    Me.txtBic.Text = moDataSet.Tables(0).Rows(0)("BIC").ToString
                    oldbic = moDataSet.Tables(0).Rows(0)("BIC").ToString.Trim
                    Me.txtEFTEmailAddress.Text = moDataSet.Tables(0).Rows(0)("EFTEmailAddress").ToString.Trim
                    oldEFTEmailAddress = moDataSet.Tables(0).Rows(0)("EFTEmailAddress").ToString.Trim
                    ' Reads the single-letter bank type code. Each known letter checks one radio
                    ' button and records a readable label in oldbanktype; for example, "O" checks
                    ' rbother and stores "Other". An unknown or empty letter changes neither.
                    rbBankType = moDataSet.Tables(0).Rows(0)("BankType").ToString
                    If rbBankType = "A" Then
                        Me.rbAIB.IsChecked = True
                        oldbanktype = "AIB"
                    ElseIf rbBankType = "B" Then
                        Me.rbBOI.IsChecked = True
                        oldbanktype = "BOI"
                    ElseIf rbBankType = "E" Then
                        Me.rbEBS.IsChecked = True
                        oldbanktype = "EBS"
                    ElseIf rbBankType = "K" Then
                        Me.rbKBC.IsChecked = True
                        oldbanktype = "KBC"
                    ElseIf rbBankType = "I" Then
                        Me.rbPTSB.IsChecked = True
                        oldbanktype = "PTSB"
                    ElseIf rbBankType = "U" Then
                        Me.rbULS.IsChecked = True
                        oldbanktype = "ULS"
                    ElseIf rbBankType = "O" Then
                        Me.rbother.IsChecked = True
                        oldbanktype = "Other"
                    End If
                    ' CBool accepts "True"/"False" or numeric text such as "1" or "0". Any other
                    ' non-empty text throws, which the outer handler logs before returning False.
                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("IsAssociateOtherSide").ToString) Then
                        Me.chkAssociateForOtherSide.IsChecked = CBool(moDataSet.Tables(0).Rows(0)("IsAssociateOtherSide").ToString())
                    End If
                    ' "Y" checks Publish and any other non-empty value clears it. An empty value
                    ' leaves the box as it was.
                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("Publish").ToString) Then
                        Me.chkPublish.IsChecked = If(moDataSet.Tables(0).Rows(0)("Publish").ToString = "Y", True, False)
                    End If
                    ' Stored dates are eight-digit yyyyMMdd text. Each one is parsed exactly,
                    ' written out in the current culture's short date pattern and read back with
                    ' CDate, so the editor gets a Date. Text that doesn't match the format throws
                    ' into the outer handler. Empty or blank text leaves the editor untouched.
                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("DOB").ToString.Trim) Then
                        Me.dteDateOFBirth.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("DOB").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If
                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("DATESEPARATED").ToString.Trim) Then
                        Me.dteDateSeparated.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("DATESEPARATED").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If
                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("DECEASEDDATE").ToString.Trim) Then
                        Me.dteDeceased.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("DECEASEDDATE").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If
                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("MARRIAGEDATE").ToString.Trim) Then
                        Me.dteMarriageDate.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("MARRIAGEDATE").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If

                    ' The marital status list is bound before its EditValue is set, so the stored
                    ' code can match an item and the combo's Text shows the description tested
                    ' next.
                    LoadMaritalStatus(moDataSet.Tables(0).Rows(0)("MARTIALSTATUS").ToString)
                    Me.cmbMaritalStatus.EditValue = moDataSet.Tables(0).Rows(0)("MARTIALSTATUS").ToString

                    ' The date-separated editor is enabled only when the displayed status text is
                    ' exactly "Separated" or "Divorced". Any other text, including an unmatched
                    ' code, disables it.
                    If Me.cmbMaritalStatus.Text = "Separated" Or Me.cmbMaritalStatus.Text = "Divorced" Then
                        dteDateSeparated.IsEnabled = True
                    Else
                        dteDateSeparated.IsEnabled = False
                    End If

                    ' An empty gender becomes an empty string; otherwise the raw column value is
                    ' assigned to the combo's Text.
                    Me.cmbGender.Text = If(moDataSet.Tables(0).Rows(0)("GENDER").ToString = String.Empty, "", moDataSet.Tables(0).Rows(0)("GENDER"))
                    ' The type code is upper-cased before it is matched against the CODE values
                    ' bound by LoadAddProfessional.
                    Me.cmbType.EditValue = If(moDataSet.Tables(0).Rows(0)("TYPE").ToString = String.Empty, "", moDataSet.Tables(0).Rows(0)("TYPE").ToUpper)

                    Me.txtOurCode.Text = moDataSet.Tables(0).Rows(0)("SOLCODE").ToString

                    ' SOLISCAN chooses between two modes. Zero leaves txtOurCode editable with a
                    ' white background and hides tbOurCode. Any other value makes the box
                    ' read-only in practice (it can't be focused or clicked), gives it the info
                    ' background and shows SOLNAME in tbOurCode. mbSOLISCAN records which mode
                    ' applies.
                    If moDataSet.Tables(0).Rows(0)("SOLISCAN") = 0 Then
                        Me.mbSOLISCAN = False
                        Me.txtOurCode.Focusable = True
                        Me.txtOurCode.IsHitTestVisible = True
                        Me.txtOurCode.Background = Brushes.White
                        Me.tbOurCode.Visibility = Visibility.Hidden
                    Else
                        Me.mbSOLISCAN = True

                        Me.txtOurCode.Focusable = False
                        Me.txtOurCode.IsHitTestVisible = False
                        Me.txtOurCode.Background = SystemColors.InfoBrush

                        Me.tbOurCode.Visibility = Visibility.Visible
                        Me.tbOurCode.Text = moDataSet.Tables(0).Rows(0)("SOLNAME")
                    End If

                    Me.txtOtherReference.Text = moDataSet.Tables(0).Rows(0)("SOLREF").ToString

                    Me.txtOurCodeIns.Text = moDataSet.Tables(0).Rows(0)("INSCODE").ToString

                    ' INSISCAN drives the insurer code box in the same two modes, recorded in
                    ' mbINSISCAN, with INSNAME shown in tbOurCodeIns when the box is locked.
                    If moDataSet.Tables(0).Rows(0)("INSISCAN") = 0 Then

                        Me.mbINSISCAN = False

                        Me.txtOurCodeIns.Focusable = True
                        Me.txtOurCodeIns.IsHitTestVisible = True

                        Me.txtOurCodeIns.Background = Brushes.White

                        Me.tbOurCodeIns.Visibility = Visibility.Hidden
                    Else
                        Me.mbINSISCAN = True

                        Me.txtOurCodeIns.Focusable = False
                        Me.txtOurCodeIns.IsHitTestVisible = False

                        Me.txtOurCodeIns.Background = SystemColors.InfoBrush

                        Me.tbOurCodeIns.Visibility = Visibility.Visible
                        Me.tbOurCodeIns.Text = moDataSet.Tables(0).Rows(0)("INSNAME")
                    End If

                    Me.txtInsuranceReference.Text = moDataSet.Tables(0).Rows(0)("INSREF").ToString

                    Me.txtRelationship.Text = moDataSet.Tables(0).Rows(0)("Relationship").ToString
                    Me.txtCompanyRegNo.Text = moDataSet.Tables(0).Rows(0)("CompanyRegNo").ToString

                    Me.txtVatNo.Text = moDataSet.Tables(0).Rows(0)("VATNUMBER").ToString

                    Me.txtRecordNo.Text = moDataSet.Tables(0).Rows(0)("COURTRECORDNO").ToString

                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("HEARINGDATE").ToString.Trim) Then
                        dteHearingDate.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("HEARINGDATE").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If

                    Me.txtTime.Text = moDataSet.Tables(0).Rows(0)("TIME").ToString

                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("ComOrdSDate").ToString.Trim) Then
                        dteCommitalOrderService.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("ComOrdSDate").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If

                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("WarrantIssDate").ToString.Trim) Then
                        dteWarrentIssue.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("WarrantIssDate").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If

                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("CivilSumSDate").ToString.Trim) Then
                        dteCivilSummonsServiceDate.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("CivilSumSDate").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If

                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("CivilBillSDate").ToString.Trim) Then
                        dteCivilBillServiceDate.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("CivilBillSDate").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If

                    ' The sequence shown and kept in mshdnSeq comes from the _connum field used as
                    ' a query parameter, not from the loaded row.
                    Me.txtSeq.Text = _connum
                    mshdnSeq = _connum

                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("SSumSDate").ToString.Trim) Then
                        dteSummarySummonsServiceDate.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("SSumSDate").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If

                    If Not String.IsNullOrEmpty(moDataSet.Tables(0).Rows(0)("InstOrdSDate").ToString.Trim) Then
                        dteInstallmentOrderDate.EditValue = CDate(Date.ParseExact(moDataSet.Tables(0).Rows(0)("InstOrdSDate").ToString, "yyyyMMdd", Nothing).ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                    End If

                    ' The tax and deceased flags are checked only for "Y", and Nominated only for
                    ' "1". Any other value, including empty, clears them.
                    Me.chkTax.IsChecked = If(moDataSet.Tables(0).Rows(0)("TAX").ToString = "Y", True, False)
                    Me.chkDeceased.IsChecked = If(moDataSet.Tables(0).Rows(0)("DECEASED").ToString = "Y", True, False)

                    Me.chkNominated.IsChecked = If(moDataSet.Tables(0).Rows(0)("Nominated").ToString = "1", True, False)

                    ' AddressType "1" checks rdoHave, "2" rdoOf and "3" rdoTrading. A blank value
                    ' clears all three. Any other non-blank value leaves them as they were.
                    If moDataSet.Tables(0).Rows(0)("AddressType").ToString.Trim <> "" Then
                        If moDataSet.Tables(0).Rows(0)("AddressType").ToString.Trim = "2" Then
                            Me.rdoOf.IsChecked = True
                        ElseIf moDataSet.Tables(0).Rows(0)("AddressType").ToString.Trim = "1" Then
                            Me.rdoHave.IsChecked = True
                        ElseIf moDataSet.Tables(0).Rows(0)("AddressType").ToString.Trim = "3" Then
                            Me.rdoTrading.IsChecked = True
                        End If
                    Else
                        Me.rdoTrading.IsChecked = False
                        Me.rdoHave.IsChecked = False
                        Me.rdoOf.IsChecked = False
                    End If

                    ' ServiceType maps R, C, P, O and H to the five service radio buttons in that
                    ' order. A blank value clears all five. Any other non-blank value leaves them
                    ' as they were.
                    If moDataSet.Tables(0).Rows(0)("ServiceType").ToString.Trim <> "" Then
                        If moDataSet.Tables(0).Rows(0)("ServiceType").ToString.Trim = "R" Then
                            Me.rdoRefPost.IsChecked = True
                        ElseIf moDataSet.Tables(0).Rows(0)("ServiceType").ToString.Trim = "C" Then
                            Me.rdoCompany.IsChecked = True
                        ElseIf moDataSet.Tables(0).Rows(0)("ServiceType").ToString.Trim = "P" Then
                            Me.rdoPerson.IsChecked = True
                        ElseIf moDataSet.Tables(0).Rows(0)("ServiceType").ToString.Trim = "O" Then
                            Me.rdoPrepaid.IsChecked = True
                        ElseIf moDataSet.Tables(0).Rows(0)("ServiceType").ToString.Trim = "H" Then
                            Me.rdoDelivered.IsChecked = True
                        End If
                    Else
                        Me.rdoDelivered.IsChecked = False
                        Me.rdoPrepaid.IsChecked = False
                        Me.rdoPerson.IsChecked = False
                        Me.rdoCompany.IsChecked = False
                        Me.rdoRefPost.IsChecked = False
                    End If

                    Me.gvCaseContact.ItemsSource = moDataSet.Tables(1)

                    ' After a successful row load, the title of CaseAssociatesAdd is switched to
                    ' the update caption from the resource strings.
                    CaseAssociatesAdd.Title = ResCode.GetResourceString("UpdateCaseAssociate")

                    ' CCRetired "Y" checks the retired box; any other value clears it.
                    If moDataSet.Tables(0).Rows(0)("CCRetired") = "Y" Then
                        Me.Chk_Retired.IsChecked = True
                    Else
                        Me.Chk_Retired.IsChecked = False
                    End If

                End If
                ' The shared contacts table and the grid are cleared first, so contacts from an
                ' earlier associate can't remain. Both are set again only when table 1 has rows.
                CACommon.dtCaseAssociateContacts = Nothing
                Me.gvCaseContact.ItemsSource = String.Empty
                If moDataSet.Tables(1).Rows.Count > 0 Then
                    CACommon.dtCaseAssociateContacts = moDataSet.Tables(1)
                    Me.gvCaseContact.ItemsSource = moDataSet.Tables(1)
                End If


                ' Only the first row of table 2 is used. Its KEYID is kept in msAssContact
                ' alongside the displayed fields.
                If Not IsNothing(moDataSet.Tables(2)) AndAlso moDataSet.Tables(2).Rows.Count > 0 Then
                    Me.txtAssName.Text = moDataSet.Tables(2).Rows(0)("NAME").ToString
                    Me.txtAssJobTitle.Text = moDataSet.Tables(2).Rows(0)("JOBTITLE").ToString
                    Me.txtAssPhone.Text = moDataSet.Tables(2).Rows(0)("PHONE").ToString
                    Me.txtAssFax.Text = moDataSet.Tables(2).Rows(0)("FAX").ToString
                    Me.txtAssMobile.Text = moDataSet.Tables(2).Rows(0)("MOBILE").ToString
                    Me.txtAssEmail.Text = moDataSet.Tables(2).Rows(0)("EMAIL").ToString
                    msAssContact = moDataSet.Tables(2).Rows(0)("KEYID").ToString
                End If
                ' New added on 12-Apr-2021
                If Not IsNothing(moDataSet.Tables(3)) And moDataSet.Tables(3).Rows.Count > 0 Then
                    ' The grid is bound to the table's DefaultView, not to the table itself.
                    Me.gvOtherCaseInvolvements.ItemsSource = moDataSet.Tables(3).DefaultView
                End If
                ' The other-types table is stored in dtOtherCaseType as well as bound to
                ' gvOtherTypes, but only when it has rows. Otherwise both keep their previous
                ' contents.
                If moDataSet.Tables(4).Rows.Count > 0 Then
                    dtOtherCaseType = moDataSet.Tables(4)
                    Me.gvOtherTypes.ItemsSource = moDataSet.Tables(4)
                End If
                ' Type and code are disabled after any load that returned tables, so the fields
                ' used to look up this associate stay as loaded while it is edited.
                Me.cmbType.IsEnabled = False
                Me.txtCode.IsEnabled = False

            End If
        Catch ex As Exception
            ' The error is logged and False is returned.
            Application.LogHandledError(ex)
            ' Any exception in the load, including a date or flag that can't be converted, stops
            ' filling the remaining controls at that point.
            Return False
        End Try
        ' True is returned whenever the load finishes without an exception, even when the
        ' associate row was absent.
        Return True
    End Function

End Class
