' Loads one client's contact record and its related lists into the controls of ClientContactWindow
' when the window is prepared for editing. A single stored statement returns a multi-table
' DataSet: table 0 holds one row of client fields, tables 1 to 6 feed the cross-reference,
' charge-out rate, matters, other details, categories and officers grids, and table 7 feeds the
' permission grid. While filling the controls, the method also copies the loaded bank details,
' bank type and charge level into window fields that the rest of the partial class shares. It sets
' bLoadedBefore so that later calls restore the search grid's current view instead of its default
' view. Any exception is logged and ends the load where it occurred, so controls filled before
' that point keep their new values.
Imports DevExpress.Xpf.Core
Imports System.ComponentModel
Imports System.Data.OleDb
Imports KHDTSearchS
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports KeyhouseData
Imports KHFLookUpEdit
Imports System.Globalization
Imports DevExpress.Mvvm.UI.Interactivity
Imports DevExpress.Xpf.Bars

Partial Public Class ClientContactWindow
    Inherits System.Windows.Window
    Implements IDialog


    ''' <summary>
    ''' The query is keyed on the main window's current matter and the current handler. Table 7 is
    ''' handled before table 0, so the permission grid is filled even if the client row turns out to
    ''' be empty.
    ''' </summary>
    Private Sub LoadClientInfo(ByVal MatterCode As Object)
        Dim bankType As String = ""
        Dim ds As New DataSet
        Try
            Dim oParams(1) As OleDbParameter
            oParams(0) = New OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode)
            oParams(1) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            ' Tables are read by position, so their order in the CONFetchContactForEdit result
            ' must match the indexes 0 to 7 used below.
            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CONFetchContactForEdit"), oParams, True)
            ' More than seven tables is needed for index 7 to exist. With fewer tables, the
            ' permission grid and chkApplyToNewMatters keep whatever they showed before.
            If ds.Tables.Count > 7 Then
                If ds.Tables(7).Rows.Count > 0 Then
                    ' The column is unlocked so the loop below can rewrite its values in place
                    ' before the table is bound.
                    ds.Tables(7).Columns("IsInGroup").ReadOnly = False
                    ' ApplyToNewMatters is read only from the first permission row and is taken as
                    ' ticked only when its text is exactly "True".
                    If ds.Tables(7).Rows(0)("ApplyToNewMatters").ToString = "True" Then
                        chkApplyToNewMatters.IsChecked = True
                    Else
                        chkApplyToNewMatters.IsChecked = False
                    End If
                    ' Maps the stored YES/NO text to "True"/"False" for the grid. Any other value,
                    ' including a different case such as "yes", becomes DBNull.
                    For i As Integer = 0 To ds.Tables(7).Rows.Count - 1
                        If ds.Tables(7).Rows(i)("IsInGroup").ToString = "YES" Then
                            ds.Tables(7).Rows(i)("IsInGroup") = "True"
                        ElseIf ds.Tables(7).Rows(i)("IsInGroup").ToString = "NO" Then
                            ds.Tables(7).Rows(i)("IsInGroup") = "False"
                        Else
                            ds.Tables(7).Rows(i)("IsInGroup") = DBNull.Value
                        End If
                    Next

                    ' The grid is bound to the live DataTable, so edits made in the grid change
                    ' these rows directly.
                    gvPermission.ItemsSource = ds.Tables(7)
                End If

            End If

            If ds.Tables.Count > 0 Then

                If ds.Tables(0).Rows.Count > 0 Then
                    ' Every value below is read from row 0 only; any further rows in table 0 are
                    ' ignored.
                    txtClientCode.Text = ds.Tables(0).Rows(0)("Code").ToString.Trim
                    txtClientName.Text = ds.Tables(0).Rows(0)("Name").ToString.Trim
                    txtAddress.Text = ds.Tables(0).Rows(0)("Address").ToString.Trim
                    txtSalutation.Text = ds.Tables(0).Rows(0)("Salut").ToString.Trim
                    txtTelephone.Text = ds.Tables(0).Rows(0)("Tel").ToString.Trim
                    txtFaxNo.Text = ds.Tables(0).Rows(0)("Fax").ToString.Trim
                    txtEmail.Text = ds.Tables(0).Rows(0)("Email").ToString.Trim
                    lkFeeEarner.EditValue = ds.Tables(0).Rows(0)("FE").ToString.Trim
                    lkNationality.EditValue = ds.Tables(0).Rows(0)("Nation").ToString.Trim
                    txtSpouse.Text = ds.Tables(0).Rows(0)("Spouse").ToString.Trim
                    txtBankName.Text = ds.Tables(0).Rows(0)("BankName").ToString.Trim
                    ' The Old* fields keep the bank details exactly as loaded, separate from the
                    ' text boxes the user can edit.
                    Oldbankname = ds.Tables(0).Rows(0)("BankName").ToString.Trim
                    txtBankAddress.Text = ds.Tables(0).Rows(0)("BankAddress").ToString.Trim
                    Oldbankaddress = ds.Tables(0).Rows(0)("BankAddress").ToString.Trim
                    txtBankSortCode.Text = ds.Tables(0).Rows(0)("BankSortCode").ToString.Trim
                    oldsortcode = ds.Tables(0).Rows(0)("BankSortCode").ToString.Trim
                    txtBankAccNo.Text = ds.Tables(0).Rows(0)("BankAccNo").ToString.Trim
                    oldaccount = ds.Tables(0).Rows(0)("BankAccNo").ToString.Trim
                    txtIBan.Text = ds.Tables(0).Rows(0)("IBan").ToString.Trim
                    oldiban = ds.Tables(0).Rows(0)("IBan").ToString.Trim
                    txtBic.Text = ds.Tables(0).Rows(0)("Bic").ToString.Trim
                    oldbic = ds.Tables(0).Rows(0)("Bic").ToString.Trim
                    txtEFTEmailAddress.Text = ds.Tables(0).Rows(0)("EFTEmailAddress").ToString.Trim
                    oldeftemailaddress = ds.Tables(0).Rows(0)("EFTEmailAddress").ToString.Trim
                    ' The emptiness test uses the untrimmed text. A value that is not exactly
                    ' eight digits in yyyyMMdd form, including whitespace only, makes ParseExact
                    ' throw, and the outer Catch then skips everything after this point.
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("DOB").ToString) Then
                        Dim dtDOB As Date = Date.ParseExact(ds.Tables(0).Rows(0)("DOB").ToString, "yyyyMMdd", Nothing)
                        ' The sentinel check compares against text produced by the current
                        ' culture's short date pattern. For example, 19000101 with pattern "dd MMM
                        ' yyyy" gives "01 Jan 1900" and is skipped, while with "dd/MM/yyyy" it
                        ' gives "01/01/1900" and the date is shown.
                        If dtDOB.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900" Then
                            ' The date is formatted with the short pattern and converted back with
                            ' CDate. For example, "20150307" becomes "07/03/2015" and then a Date
                            ' of 7 March 2015, with no time part.
                            ddDateofBirth.EditValue = (CDate(Date.ParseExact(ds.Tables(0).Rows(0)("DOB").ToString, "yyyyMMdd", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)))
                        End If
                    End If
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("SpouseDOB").ToString) Then
                        Dim dtSpouseDOB As Date = Date.ParseExact(ds.Tables(0).Rows(0)("SpouseDOB").ToString, "yyyyMMdd", Nothing)
                        If dtSpouseDOB.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900" Then
                            ddSpouseDOB.EditValue = (CDate(Date.ParseExact(ds.Tables(0).Rows(0)("SpouseDOB").ToString, "yyyyMMdd", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)))
                        End If
                    End If

                    txtIntroducer.Text = ds.Tables(0).Rows(0)("Introducer").ToString.Trim
                    lkIntroFeeEarner.EditValue = ds.Tables(0).Rows(0)("IntroFE").ToString.Trim
                    txtNotes.Text = ds.Tables(0).Rows(0)("Comments").ToString.Trim
                    ' This relies on conversion of the text to Boolean. "True", "False" or
                    ' numeric text converts; empty text leaves the box unticked; other text throws,
                    ' and the outer Catch stops the load here.
                    chkIsCorporate.IsChecked = If(String.IsNullOrEmpty(ds.Tables(0).Rows(0)("Corporate").ToString.Trim), False, CBool(ds.Tables(0).Rows(0)("Corporate").ToString))
                    ' The password is assigned without Trim, unlike most fields here.
                    txtWebPassword.Text = ds.Tables(0).Rows(0)("Password").ToString
                    ' Only the exact text "1" ticks the box; anything else, including "True",
                    ' leaves it unticked.
                    chkRemoteAccess.IsChecked = If(ds.Tables(0).Rows(0)("RemoteAccess").ToString = "1", True, False)

                    bankType = ds.Tables(0).Rows(0)("BankType").ToString

                    ' Single-letter codes pick one radio button and set oldbanktype to a longer
                    ' name. An empty or unlisted code changes neither the radio buttons nor
                    ' oldbanktype.
                    Select Case bankType
                        Case "A"
                            rbAIB.IsChecked = True
                            oldbanktype = "AIB"
                        Case "B"
                            rbBOI.IsChecked = True
                            oldbanktype = "BOI"
                        Case "E"
                            rbEBS.IsChecked = True
                            oldbanktype = "EBS"
                        Case "K"
                            rbKBC.IsChecked = True
                            oldbanktype = "KBC"
                        Case "I"
                            rbPTSB.IsChecked = True
                            oldbanktype = "PTSB"
                        Case "U"
                            rbULS.IsChecked = True
                            oldbanktype = "ULS"
                        Case "O"
                            rbother.IsChecked = True
                            oldbanktype = "Other"
                    End Select
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("DateofMarriage").ToString) Then
                        Dim dtDateofMarriage As Date = Date.ParseExact(ds.Tables(0).Rows(0)("DateofMarriage").ToString, "yyyyMMdd", Nothing)
                        If dtDateofMarriage.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900" Then
                            ddDateofMarriage.EditValue = (CDate(Date.ParseExact(ds.Tables(0).Rows(0)("DateofMarriage").ToString, "yyyyMMdd", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)))
                        End If
                    End If

                    txtMainContact.Text = ds.Tables(0).Rows(0)("Principal").ToString.Trim
                    ' The separation flag is ticked only by "Y", while RemoteAccess above uses
                    ' "1", so each flag must be read with its own convention.
                    chkIsSeparated.IsChecked = If(ds.Tables(0).Rows(0)("IsSeparated").ToString = "Y", True, False)
                    cmbHowSeparated.SelectedItem = ds.Tables(0).Rows(0)("HowSeparated").ToString.Trim
                    txtpartner.Text = ds.Tables(0).Rows(0)("Partner").ToString.Trim.Trim
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("PartnerSince").ToString) Then
                        Dim dtPartnerSince As Date = Date.ParseExact(ds.Tables(0).Rows(0)("PartnerSince").ToString, "yyyyMMdd", Nothing)
                        If dtPartnerSince.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900" Then
                            ddPartnerSince.EditValue = (CDate(Date.ParseExact(ds.Tables(0).Rows(0)("PartnerSince").ToString, "yyyyMMdd", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)))
                        End If
                    End If
                    txtOccupation.Text = ds.Tables(0).Rows(0)("Occupation").ToString.Trim
                    txtOtherRef.Text = ds.Tables(0).Rows(0)("OtherRef").ToString.Trim
                    lkChargeArrangement.EditValue = ds.Tables(0).Rows(0)("ChargeArrangement").ToString.Trim

                    ' "T" selects time billing and "C" selects charge billing. Any other value
                    ' clears both radio buttons rather than leaving an earlier choice.
                    If ds.Tables(0).Rows(0)("BillingMethod").ToString = "T" Then
                        rbBillingMethodTime.IsChecked = True
                    ElseIf ds.Tables(0).Rows(0)("BillingMethod").ToString = "C" Then
                        rbBillingMethodCharge.IsChecked = True
                    Else
                        rbBillingMethodTime.IsChecked = False
                        rbBillingMethodCharge.IsChecked = False
                    End If

                    'For Office Approved Details
                    If ds.Tables(0).Rows(0)("Approved").ToString = "1" Then
                        chkIsApproved.IsChecked = True
                        dpApprovedDate.Visibility = Windows.Visibility.Visible
                        ' The approved date shown comes from Globals.GetClientApprovedDate, not
                        ' from a column of this row.
                        dpApprovedDate.EditValue = (CDate((Globals.GetClientApprovedDate(True))))
                    Else
                        chkIsApproved.IsChecked = False
                        dpApprovedDate.Visibility = Windows.Visibility.Collapsed
                    End If
                    txtSpousePPS.Text = ds.Tables(0).Rows(0)("SpousePPS").ToString.Trim
                    lkClientGroup.EditValue = ds.Tables(0).Rows(0)("ClientGroup").ToString.Trim

                    txtVATno.Text = ds.Tables(0).Rows(0)("ClientVATNo").ToString.Trim
                    chkChargeOutRateIndicator.IsChecked = If(ds.Tables(0).Rows(0)("ChargeOutRateInd").ToString = "Y", True, False)
                    lkTaxType.EditValue = ds.Tables(0).Rows(0)("TaxType").ToString.Trim

                    txtLegalName.Text = ds.Tables(0).Rows(0)("ClLegalName").ToString.Trim
                    txtLegalAddress.Text = ds.Tables(0).Rows(0)("CllegalAddr").ToString.Trim
                    ' This runs after the earlier assignment from "Tel", so txtTelephone ends up
                    ' holding the CLTEL value.
                    txtTelephone.Text = ds.Tables(0).Rows(0)("CLTEL").ToString.Trim
                    txtMobileNo.Text = ds.Tables(0).Rows(0)("CLMobNo").ToString.Trim
                    lkMaritialStatus.EditValue = ds.Tables(0).Rows(0)("CLMartialCde").ToString.Trim

                    lkOccupationType.EditValue = ds.Tables(0).Rows(0)("CLOccupCDE").ToString.Trim
                    txtEmployer.Text = ds.Tables(0).Rows(0)("CLEmployer").ToString.Trim
                    lkContactType.EditValue = ds.Tables(0).Rows(0)("CLContactCde").ToString.Trim
                    txtClientFolder.Text = ds.Tables(0).Rows(0)("DcoumentFolder").ToString.Trim
                    txtEnvelopeName.Text = ds.Tables(0).Rows(0)("EnvelopeName").ToString.Trim

                    ' Monthly or normal composite billing follows the same pattern as
                    ' BillingMethod: an unknown code clears both options.
                    If ds.Tables(0).Rows(0)("CompFrequency").ToString = "M" Then
                        rbBillingTypeMonthly.IsChecked = True
                    ElseIf ds.Tables(0).Rows(0)("CompFrequency").ToString = "N" Then
                        rbBillingTypeNormal.IsChecked = True
                    Else
                        rbBillingTypeMonthly.IsChecked = False
                        rbBillingTypeNormal.IsChecked = False
                    End If

                    ' The deceased date editor is enabled only when IsDeceased is "1". Its value
                    ' is still filled from DOD below even while it is disabled.
                    chkIsDeceased.IsChecked = If(ds.Tables(0).Rows(0)("IsDeceased").ToString = "1", True, False)
                    If chkIsDeceased.IsChecked Then
                        ddDeceasedDate.IsEnabled = True
                    Else
                        ddDeceasedDate.IsEnabled = False
                    End If
                    ' DOD fills both the deceased date and the liquidation date. The Dateinactive
                    ' block that follows runs later and overwrites deLiqDate whenever it has a
                    ' non-sentinel date.
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("DOD").ToString) Then
                        Dim dtDOD As Date = Date.ParseExact(ds.Tables(0).Rows(0)("DOD").ToString, "yyyyMMdd", Nothing)
                        If dtDOD.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900" Then
                            ddDeceasedDate.EditValue = (CDate(Date.ParseExact(ds.Tables(0).Rows(0)("DOD").ToString, "yyyyMMdd", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)))
                            deLiqDate.EditValue = (CDate(Date.ParseExact(ds.Tables(0).Rows(0)("DOD").ToString, "yyyyMMdd", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)))
                        End If
                    End If
                    txtPPSNo.Text = ds.Tables(0).Rows(0)("PPSNo").ToString.Trim
                    ' These flags use the same text-to-Boolean conversion as Corporate: empty text
                    ' gives False and text that cannot be converted throws into the outer Catch.
                    chkIsStatement.IsChecked = If(String.IsNullOrEmpty(ds.Tables(0).Rows(0)("IsStatement").ToString.Trim), False, CBool(ds.Tables(0).Rows(0)("IsStatement").ToString.Trim))
                    chkLiquidation.IsChecked = If(String.IsNullOrEmpty(ds.Tables(0).Rows(0)("InActive").ToString.Trim), False, CBool(ds.Tables(0).Rows(0)("InActive").ToString.Trim))
                    ' Called only after chkIsStatement and chkLiquidation have been set from the
                    ' row.
                    ChangeVisibilityofLiquidation()
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("Dateinactive").ToString) Then
                        Dim dtDateinactive As Date = Date.ParseExact(ds.Tables(0).Rows(0)("Dateinactive").ToString, "yyyyMMdd", Nothing)
                        If dtDateinactive.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900" Then
                            ' Dateinactive fills the liquidation date editor.
                            deLiqDate.EditValue = (CDate(Date.ParseExact(ds.Tables(0).Rows(0)("Dateinactive").ToString, "yyyyMMdd", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)))
                        End If
                    End If

                    ' The last annual return date uses the same yyyyMMdd parsing and 1900 sentinel
                    ' check as the other dates.
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("LastAr").ToString) Then
                        Dim dtLastAr As Date = Date.ParseExact(ds.Tables(0).Rows(0)("LastAr").ToString, "yyyyMMdd", Nothing)
                        If dtLastAr.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900" Then
                            deLastAnnualReturn.EditValue = (CDate(Date.ParseExact(ds.Tables(0).Rows(0)("LastAr").ToString, "yyyyMMdd", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)))
                        End If
                    End If

                    ' ChargeLevel "1" to "5" selects rb1 to rb5 and records the number in
                    ' OldChargeLevel. Any other value leaves both the radio buttons and
                    ' OldChargeLevel as they were.
                    If ds.Tables(0).Rows(0)("ChargeLevel").ToString = "1" Then
                        rb1.IsChecked = True
                        OldChargeLevel = 1
                    ElseIf ds.Tables(0).Rows(0)("ChargeLevel").ToString = "2" Then
                        OldChargeLevel = 2
                        rb2.IsChecked = True
                    ElseIf ds.Tables(0).Rows(0)("ChargeLevel").ToString = "3" Then
                        rb3.IsChecked = True
                        OldChargeLevel = 3
                    ElseIf ds.Tables(0).Rows(0)("ChargeLevel").ToString = "4" Then
                        rb4.IsChecked = True
                        OldChargeLevel = 4
                    ElseIf ds.Tables(0).Rows(0)("ChargeLevel").ToString = "5" Then
                        rb5.IsChecked = True
                        OldChargeLevel = 5
                    End If

                    txtCompanyRegistrationNo.Text = ds.Tables(0).Rows(0)("CRONumber").ToString.Trim
                    txtCompanyWebsite.Text = ds.Tables(0).Rows(0)("CompanyWebSite").ToString.Trim
                    txtRegisteredOffice.Text = ds.Tables(0).Rows(0)("OtherAddress").ToString.Trim
                    ' Introducer and IntroFE also fill the officer tab controls, so the two sets
                    ' of controls start with the same values.
                    txtOfficerIntroducer.Text = ds.Tables(0).Rows(0)("Introducer").ToString.Trim
                    lkOfficerIntroFeeEarner.EditValue = ds.Tables(0).Rows(0)("IntroFE").ToString.Trim
                    txtPostalCode.Text = ds.Tables(0).Rows(0)("PostalCode").ToString.Trim
                    txtCounty.Text = ds.Tables(0).Rows(0)("County").ToString.Trim
                    txtCompositeBilling.Text = ds.Tables(0).Rows(0)("CompMatter").ToString.Trim
                    txtWarningMessage.Text = ds.Tables(0).Rows(0)("WarningMessage").ToString.Trim
                    chkDisallowNewMatters.IsChecked = If(String.IsNullOrEmpty(ds.Tables(0).Rows(0)("DisallowNewMatter").ToString.Trim), False, CBool(ds.Tables(0).Rows(0)("DisallowNewMatter").ToString))
                    txtDXAddress.Text = ds.Tables(0).Rows(0)("DXAddress").ToString

                    ' Tables 1 to 6 are indexed without a count check. If one is missing, the
                    ' exception reaches the outer Catch and the remaining grids and the email
                    ' button are not updated.
                    If ds.Tables(1).Rows.Count > 0 Then
                        gcCrossRef.ItemsSource = ds.Tables(1)
                    Else
                        gcCrossRef.ItemsSource = Nothing
                    End If

                    ' This replaces the value set from ChargeOutRateInd earlier, so the final
                    ' state depends on the text "1", not "Y".
                    chkChargeOutRateIndicator.IsChecked = If(ds.Tables(0).Rows(0)("ChargeOutRateInd").ToString = "1", True, False)

                    ' The charge-out rate grid and btnGroup are shown only while the indicator is
                    ' ticked.
                    If chkChargeOutRateIndicator.IsChecked Then
                        gcClientChargeOutRateIndicator.Visibility = Windows.Visibility.Visible
                        btnGroup.Visibility = Windows.Visibility.Visible
                    Else
                        gcClientChargeOutRateIndicator.Visibility = Windows.Visibility.Collapsed
                        btnGroup.Visibility = Windows.Visibility.Collapsed
                    End If

                    ' An empty table unbinds the grid instead of binding zero rows. The same
                    ' pattern is used for each of the grids below.
                    If ds.Tables(2).Rows.Count > 0 Then
                        gcClientChargeOutRateIndicator.ItemsSource = ds.Tables(2)
                    Else
                        gcClientChargeOutRateIndicator.ItemsSource = Nothing
                    End If

                    If ds.Tables(3).Rows.Count > 0 Then
                        gcMatters.ItemsSource = ds.Tables(3)
                    Else
                        gcMatters.ItemsSource = Nothing
                    End If

                    If ds.Tables(4).Rows.Count > 0 Then
                        gcOtherDetails.ItemsSource = ds.Tables(4)
                    Else
                        gcOtherDetails.ItemsSource = Nothing
                    End If

                    ' Each column gets its own Try, so a column whose name cannot be set does not
                    ' stop the rest from being processed.
                    For Each oCol As DevExpress.Xpf.Grid.GridColumn In gcOtherDetails.Columns
                        Try
                            oCol.AllowFocus = False
                            ' The column's Name is derived from its FieldName through
                            ' Globals.MakeFieldNameValid.
                            oCol.Name = Globals.MakeFieldNameValid(oCol.FieldName)
                        Catch
                        End Try
                    Next

                    ' Columns(0) needs at least one column in gcOtherDetails; with none, the
                    ' exception goes to the outer Catch. Afterwards the grid is left with no
                    ' current item, column or selection.
                    gcOtherDetails.CurrentItem = Nothing
                    gcOtherDetails.CurrentColumn = gcOtherDetails.Columns(0)
                    gcOtherDetails.CurrentColumn = Nothing
                    gcOtherDetails.SelectedItem = Nothing
                    ' The first call uses the search grid's default view and later calls restore
                    ' its current view. The flag is set after the call, so the first load always
                    ' takes the default path.
                    If bLoadedBefore = True Then
                        dxgClientContact_Search.SetCurrentView()
                    Else
                        dxgClientContact_Search.SetDefaultView()
                    End If
                    bLoadedBefore = True
                    ' The search text is cleared on every load that reaches this point.
                    dxgClientContact_Search.txtSearch.Text = ""

                    If ds.Tables(5).Rows.Count > 0 Then
                        Me.gcCategories.ItemsSource = ds.Tables(5)
                    Else
                        Me.gcCategories.ItemsSource = Nothing
                    End If

                    If ds.Tables(6).Rows.Count > 0 Then
                        dxgOfficers.ItemsSource = ds.Tables(6)
                    Else
                        dxgOfficers.ItemsSource = Nothing
                    End If

                Else
                    ' When table 0 has no rows, only gcCrossRef is cleared; all other controls
                    ' keep the values from any previous load.
                    gcCrossRef.ItemsSource = Nothing
                End If
            Else
                gcCrossRef.ItemsSource = Nothing
            End If
            ' The email button appears only when txtEmail has text and ValidateInvalidError
            ' returns True. This also runs when no client row was found, in which case txtEmail
            ' may still hold an earlier value.
            If Not String.IsNullOrEmpty(txtEmail.Text) Then
                If ValidateInvalidError() Then
                    btnEmail.Visibility = Windows.Visibility.Visible
                Else
                    btnEmail.Visibility = Windows.Visibility.Collapsed
                End If
            Else
                btnEmail.Visibility = Windows.Visibility.Collapsed
            End If

            ' This has its own Try, so a missing SecondaryEmail column or an empty table 0 leaves
            ' the text box unchanged instead of logging an error.
            Try
                txtSecondaryEmail.Text = ds.Tables(0).Rows(0)("SecondaryEmail").ToString
            Catch
            End Try
        Catch ex As Exception
            ' Logging ends the load without rethrowing, so the caller cannot tell that only part
            ' of the window was filled.
            Application.LogHandledError(ex)
        End Try
    End Sub
End Class
