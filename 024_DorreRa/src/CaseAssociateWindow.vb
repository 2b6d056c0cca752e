#Region "Imports"

Imports DevExpress.Xpf
Imports DevExpress.Utils
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Xpf.Grid

Imports EvlavelData
Imports Oyez = LanneVan.OyezData

#End Region

#Region "CaseAssociateWindow"

Partial Public Class CaseAssociateWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Design width and height in pixels, passed to SetSizeFromAppSkin, which lets the app skin
    ''' size this window from them.
    ''' </summary>
    Private Const nDesignWidth As Integer = 780
    Private Const nDesignHeight As Integer = 640

#Region "Texts the view shows"
    ''' <summary>
    ''' Each text is read from resources once, when the class is first used, and is then shared by
    ''' every instance of the window for the view to bind to.
    ''' </summary>
    Public Shared ReadOnly Property Other_Details_Text As String = ResCode.GetResourceString("OtherCaseDetails", Globals.AssociateLabel)
    Public Shared ReadOnly Property Add_text As String = KHSkins.KHSkin.GetResourceString("AddButton")
    Public Shared ReadOnly Property Edit_tooltip As String = KHSkins.KHSkin.GetResourceString("EditButton")
    Public Shared ReadOnly Property Delete_text As String = KHSkins.KHSkin.GetResourceString("DeleteButton")
    Public Shared ReadOnly Property Export_text As String = KHSkins.KHSkin.GetResourceString("ExportButton")
#End Region

    ''' <summary>
    ''' Hands this window and the design size to the skin helper, which sets the actual window size.
    ''' </summary>
    Private Sub SetSizeFromAppSkin()
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, nDesignWidth, nDesignHeight)
    End Sub

#Region "Loading"

    Private Sub LoadMaritalStatus(ByVal sCode As String)
        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", sCode)}
        Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CONFetchMaritalStatus"), oParams)
        cmbMaritalStatus.DisplayMember = "MaritialStatus"
        cmbMaritalStatus.ValueMember = "Code"
        cmbMaritalStatus.ItemsSource = dt.DefaultView
    End Sub

    ''' <summary>The associate types (CaseAssociateFetchAddProfessionalLoadData), with the type the caller chose.</summary>
    Private Sub LoadAddProfessional()
        Try
            ' Both combos bind to tables(0).DefaultView, which is one DataView instance, so a
            ' RowFilter or Sort set on it shows in both lists. If the query returns no tables,
            ' both combos stay empty.
            Dim ds As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CaseAssociateFetchAddProfessionalLoadData"), True)
            If ds.Tables.Count > 0 Then
                cmbType.DisplayMember = "DESCRIPTION"
                cmbType.ValueMember = "CODE"
                cmbType.ItemsSource = ds.Tables(0).DefaultView
                cmbOtherType.DisplayMember = "DESCRIPTION"
                cmbOtherType.ValueMember = "CODE"
                cmbOtherType.ItemsSource = ds.Tables(0).DefaultView
            End If
            ' The caller's type is trimmed and upper-cased before it is selected, so a caller
            ' value of " abc " selects the item whose CODE is "ABC".
            If msCmbType <> String.Empty Then cmbType.EditValue = msCmbType.Trim.ToUpper
        Catch ex As Exception
            ' The error is logged and not rethrown, so the window still opens with whatever was
            ' bound before the failure.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>The professional's contacts (the shared CACommon table) and other types.</summary>
    Private Sub ConstructDataTable()
        ' The contacts table lives in CACommon and is created only when it is Nothing. It then
        ' stays shared until btn_Close_Click clears it, so a later window sees the same rows.
        If CACommon.dtCaseAssociateContactsPro Is Nothing Then CACommon.dtCaseAssociateContactsPro = CaseAssociatesNameAdd.NewContactsTable()
        gvCaseContact.ItemsSource = CACommon.dtCaseAssociateContactsPro
        ' Columns are added only on the first call. AddContact calls this method every time, and
        ' adding a column name that already exists would throw.
        If dtOtherCaseType.Columns.Count = 0 Then
            For Each sColumn As String In {"NAMECODE", "TYPECODE", "BakTypeCode", "DESCRIPTION", "UsedInCase", "SEARCHCODE"}
                dtOtherCaseType.Columns.Add(sColumn, GetType(String))
            Next
        End If
        gvOtherTypes.ItemsSource = dtOtherCaseType
    End Sub

    ''' <summary>
    ''' The professional's record (FetchCaseAssociateEditLoadData with no case: 0 details, 1
    ''' contacts, 3 other case involvements, 4 other types).
    ''' </summary>
    Private Sub LoadDataOnEdit()
        Try
            ' An empty @CaseCode and @ConNum 0 fetch the professional's own record rather than one
            ' tied to a case. @Contype carries the type the caller chose.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", AssociateCode), New OleDb.OleDbParameter("@CaseCode", ""),
                                                      New OleDb.OleDbParameter("@Contype", msCmbType), New OleDb.OleDbParameter("@ConNum", 0)}
            Dim ds As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchCaseAssociateEditLoadData"), oParams, True)
            ' With no record found, every field keeps its current value and nothing is bound.
            If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Exit Sub
            Dim oRow As DataRow = ds.Tables(0).Rows(0)
            txtCode.Text = oRow("CODE").ToString.Trim
            ' Each anonymous pair links a text box to a result column. A column the result lacks
            ' is skipped, and its box keeps its text.
            For Each oField In {New With {.Box = txtFullname, .Col = "NAME"}, New With {.Box = txtSalutation, .Col = "SALUTATION"}, New With {.Box = txtJobTitle, .Col = "TITLE"},
                                New With {.Box = txtAddress, .Col = "ADDRESS"}, New With {.Box = txtArea, .Col = "AREA"}, New With {.Box = txtCompany, .Col = "COMPANY"},
                                New With {.Box = txtDXRel, .Col = "DXREF"}, New With {.Box = txtEmail, .Col = "EMAIL"}, New With {.Box = txtFaxNo, .Col = "FAXNO"},
                                New With {.Box = txtHome, .Col = "HOME"}, New With {.Box = txtMobileNo, .Col = "MOBILENO"}, New With {.Box = txtNote, .Col = "NOTES"},
                                New With {.Box = txtOccupation, .Col = "OCCUPATION"}, New With {.Box = txtPhoneNo, .Col = "PHONENO"}, New With {.Box = txtPPSNo, .Col = "SSNUMBER"},
                                New With {.Box = txtTown, .Col = "TOWN"}, New With {.Box = txtWebAddress, .Col = "WEBADDRESS"}, New With {.Box = txtLegalName, .Col = "LEGALNAME"},
                                New With {.Box = txtLegalAddress, .Col = "LEGALADDRESS"}, New With {.Box = txtFirstName, .Col = "FORENAME"}, New With {.Box = txtSurName, .Col = "SURNAME"},
                                New With {.Box = txtCounty, .Col = "County"}, New With {.Box = txtPostalCode, .Col = "PostalCode"}, New With {.Box = txtBankName, .Col = "BankName"},
                                New With {.Box = txtBankAddress, .Col = "BankAddress"}, New With {.Box = txtBankSortCode, .Col = "BankSortCode"}, New With {.Box = txtBankAccNo, .Col = "BankAccNo"},
                                New With {.Box = txtIBan, .Col = "IBAN"}, New With {.Box = txtBic, .Col = "BIC"}, New With {.Box = txtEFTEmailAddress, .Col = "EFTEmailAddress"}}
                If oRow.Table.Columns.Contains(oField.Col) Then oField.Box.Text = oRow(oField.Col).ToString.Trim
            Next
            ' Copies of the two addresses are kept exactly as they were loaded, before the user
            ' edits anything.
            TempTradingAddress = txtAddress.Text
            TempLegalAddress = txtLegalAddress.Text
            ' The status list is loaded with the stored status before EditValue is set, so the
            ' value has a matching item.
            LoadMaritalStatus(oRow("MARTIALSTATUS").ToString)
            cmbMaritalStatus.EditValue = oRow("MARTIALSTATUS").ToString
            cmbGender.Text = oRow("GENDER").ToString
            cmbType.EditValue = oRow("TYPE").ToString.ToUpper
            ' Only "Y" checks a box. Any other value, including DBNull (whose ToString is empty),
            ' leaves it unchecked.
            chkTax.IsChecked = (oRow("TAX").ToString = "Y")
            chkDeceased.IsChecked = (oRow("DECEASED").ToString = "Y")
            ' The fetched contacts replace the shared table, so btn_Insert_Click serialises these
            ' rows. Table 2 of the result is not read here.
            If ds.Tables.Count > 1 Then
                CACommon.dtCaseAssociateContactsPro = ds.Tables(1)
                gvCaseContact.ItemsSource = ds.Tables(1)
            End If
            If ds.Tables.Count > 3 Then gvOtherCaseInvolvements.ItemsSource = ds.Tables(3).DefaultView
            ' dtOtherCaseType is replaced only when table 4 has rows. Otherwise the empty table
            ' that ConstructDataTable gave columns to is kept, and new types are added to it.
            If ds.Tables.Count > 4 AndAlso ds.Tables(4).Rows.Count > 0 Then
                dtOtherCaseType = ds.Tables(4)
                gvOtherTypes.ItemsSource = dtOtherCaseType
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>The professional's other details (AUD: fields, as the case associate window reads them).</summary>
    Private Sub LoadUDF()
        ' Without a code there is nothing to look up, so the grid keeps its current source.
        If String.IsNullOrEmpty(AssociateCode) Then Exit Sub
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@NAMECODE", AssociateCode), New OleDb.OleDbParameter("@CASECODE", "")}
            ' The empty @CASECODE fetches the details held for the professional alone, not for any
            ' case.
            gcOtherDetails.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchAssociateUDFs"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any edit sets bFieldChanged. Nothing in this class sets it back to False.
    ''' </summary>
    Private Sub FieldEditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        bFieldChanged = True
    End Sub

    ''' <summary>Any change to the professional's details marks the record changed.</summary>
    Private Sub AddFieldHandlers()
        ' Only the listed editors mark the record changed. Edits to boxes such as txtTown,
        ' txtArea, txtNote or txtWebAddress do not.
        For Each oEdit As DevExpress.Xpf.Editors.BaseEdit In {txtFullname, txtFirstName, txtSurName, txtSalutation, txtCompany, txtJobTitle, txtAddress, txtPhoneNo, txtFaxNo,
                                                               txtHome, txtMobileNo, txtEmail, txtDXRel, txtCounty, txtPostalCode, txtLegalName, txtLegalAddress, txtBankName,
                                                               txtBankAddress, txtBankSortCode, txtBankAccNo, txtIBan, txtBic, txtEFTEmailAddress}
            AddHandler oEdit.EditValueChanged, AddressOf FieldEditValueChanged
        Next
    End Sub

#End Region

#Region "Contacts, other types and other details (the work CaseAssociatesNameAdd joins its items to)"

    Private Sub AddContact() Handles dpAddContact.MouseLeftButtonUp, bInsert.ItemClick
        ' ConstructDataTable runs first so that the shared table exists, and is bound to the grid,
        ' before the helper adds a row to it.
        ConstructDataTable()
        CaseAssociatesShared.AddContact(gvCaseContact, CACommon.dtCaseAssociateContactsPro)
    End Sub

    Private Sub EditContact() Handles dpEditContact.MouseLeftButtonUp, bChange.ItemClick
        CaseAssociatesShared.EditContact(gvCaseContact)
    End Sub

    Private Sub DeleteContact() Handles dpDeleteContact.MouseLeftButtonUp, bDelete.ItemClick
        ' The helper gets the grid and the current code, and works on the selected contact row.
        CaseAssociatesShared.DeleteContact(gvCaseContact, txtCode.Text)
    End Sub

    Private Sub AddCaseType() Handles dpAddTypes.MouseLeftButtonUp, bbInsert.ItemClick
        ' The helper shows the type entry panel (gdBackground with its header labels). The other
        ' type is then saved through btn_InsertType_Click or dismissed through
        ' btn_CloseType_Click.
        CaseAssociatesShared.AddCaseType(EditCaseType, msOtherType, cmbOtherType, lbOtherTypeHeaderLabel, gdBackground, lbOtherTypeHeader)
    End Sub

    Private Sub EditType() Handles dpEditType.MouseLeftButtonUp, bbChange.ItemClick
        CaseAssociatesShared.EditType(gvOtherTypes, EditCaseType, msOtherType, cmbOtherType, lbOtherTypeHeaderLabel, gdBackground, lbOtherTypeHeader)
    End Sub

    Private Sub DeleteType() Handles dpDeleteType.MouseLeftButtonUp, bbDelete.ItemClick
        ' OnEdit = 1 passes True when an existing professional is being edited. The Edit and
        ' Delete buttons are refreshed only when the helper reports that it deleted something.
        If CaseAssociatesShared.DeleteType(gvOtherTypes, dtOtherCaseType, OnEdit = 1, txtCode.Text) Then CaseAssociatesShared.SetOtherTypeButtons(gvOtherTypes, cmbType, dpEditType, dpDeleteType, bbChange, bbDelete)
    End Sub

    Private Sub btn_InsertType_Click() Handles btn_InsertType.Click
        ' The chosen other type is added to dtOtherCaseType through the helper. It reaches the
        ' database only when btn_Insert_Click saves its rows.
        CaseAssociatesShared.InsertType(Me, cmbOtherType, dtOtherCaseType, EditCaseType, msOtherType, txtCode.Text, gvOtherTypes, dpAddTypes, dpEditType, dpDeleteType, lbOtherTypeHeaderLabel, gdBackground, lbOtherTypeHeader)
    End Sub

    Private Sub btn_CloseType_Click() Handles btn_CloseType.Click
        CaseAssociatesShared.CloseTypeEntry(gdBackground, lbOtherTypeHeader)
    End Sub

    ''' <summary>The professional's other details, as LoadUDF reads them (no case).</summary>
    Private Sub AddUDF() Handles dpAddUDF.MouseLeftButtonUp, bInsertUDF.Click
        ' The details grid is reloaded from the database only when the helper reports a change.
        ' The empty case code matches the one LoadUDF reads with.
        If CaseAssociatesShared.AddUDF(Me, AssociateCode, "") Then LoadUDF()
    End Sub

    Private Sub EditUDF() Handles dpEditUDF.MouseLeftButtonUp, bChangeUDF.Click
        If CaseAssociatesShared.EditUDF(Me, gcOtherDetails, AssociateCode, "") Then LoadUDF()
    End Sub

    Private Sub DeleteUDF() Handles dpDeleteUDF.MouseLeftButtonUp, bDeleteUDF.Click
        If CaseAssociatesShared.DeleteUDF(Me, gcOtherDetails, AssociateCode) Then LoadUDF()
    End Sub

    ''' <summary>The export menu's items in SaveFile's order: 0 PDF, 1 text, 2 RTF, 3 Excel.</summary>
    Private Sub ExportOtherDetails(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bExportPDFMenu.Click, bExportTxtMenu.Click, bExportRTFMenu.Click, bExportExcelMenu.Click
        ' Array.IndexOf maps the clicked item to the format index. For example, bExportRTFMenu
        ' gives 2, so the details grid is saved as RTF.
        CaseAssociatesShared.SaveFile(tvOtherDetails, Array.IndexOf({bExportPDFMenu, bExportTxtMenu, bExportRTFMenu, bExportExcelMenu}, sender))
    End Sub

#End Region

#Region "Saving"

    ''' <summary>
    ''' Saves the professional (not linked to any case) as one XML record (XMLInsertProfessional) with
    ''' its contacts; once the database reports it saved, its other types added or changed here
    ''' (InsertCaseType, as the case associate window saves them) and closes with DialogResult True.
    ''' </summary>
    Private Sub btn_Insert_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_Insert.Click
        ' Checks run in a fixed order: type, then full name, then bank codes. The first one that
        ' fails shows its message and stops the save.
        If cmbType.EditValue Is Nothing Then
            lblErrMessage.Text = ResCode.GetResourceString("DocumentAssociateType")
            lblErrMessage.Visibility = Visibility.Visible
            Exit Sub
        End If
        If txtFullname.Text.Trim = String.Empty Then
            lblErrMessage.Text = ResCode.GetResourceString("FullName")
            lblErrMessage.Visibility = Visibility.Visible
            Exit Sub
        End If
        ' The BIC and IBAN are validated only when they are not blank, so empty bank codes pass.
        If (txtBic.Text.Trim <> "" AndAlso Not BankDetailsCheck.IsValidBIC(txtBic.Text)) OrElse (txtIBan.Text.Trim <> "" AndAlso Not BankDetailsCheck.IsValidIBAN(txtIBan.Text)) Then
            ' If the BIC is valid or blank, the failure must be the IBAN; otherwise the BIC is
            ' reported. For example, when both are invalid the message is "InvalidBIC", and the
            ' IBAN error appears only after the BIC is corrected.
            lblErrMessage.Text = ResCode.GetResourceString(If(BankDetailsCheck.IsValidBIC(txtBic.Text) OrElse txtBic.Text.Trim = "", "InvalidIBAN", "InvalidBIC"))
            lblErrMessage.Visibility = Visibility.Visible
            Exit Sub
        End If
        Try
            ' The nested If picks the letter of the first checked radio button in the listed
            ' order. An IsChecked of Nothing counts as unchecked, and with none checked BankType
            ' is "".
            Dim sBankType As String = If(rbAIB.IsChecked, "A", If(rbBOI.IsChecked, "B", If(rbEBS.IsChecked, "E", If(rbKBC.IsChecked, "K", If(rbPTSB.IsChecked, "I", If(rbULS.IsChecked, "U", If(rbother.IsChecked, "O", "")))))))
            ' Every field becomes an attribute of one Professional element. NOTES alone is not
            ' trimmed, so its leading and trailing whitespace and line breaks are kept. Edit
            ' passes OnEdit to the statement, and UserCode passes the current handler.
            Dim oRecord As New Xml.Linq.XElement("Professional",
                New Xml.Linq.XAttribute("CODE", txtCode.Text.Trim), New Xml.Linq.XAttribute("TYPE", cmbType.EditValue.ToString),
                New Xml.Linq.XAttribute("NAME", txtFullname.Text.Trim), New Xml.Linq.XAttribute("FORENAME", txtFirstName.Text.Trim), New Xml.Linq.XAttribute("SURNAME", txtSurName.Text.Trim),
                New Xml.Linq.XAttribute("SALUTATION", txtSalutation.Text.Trim), New Xml.Linq.XAttribute("COMPANY", txtCompany.Text.Trim), New Xml.Linq.XAttribute("TITLE", txtJobTitle.Text.Trim),
                New Xml.Linq.XAttribute("ADDRESS", txtAddress.Text.Trim), New Xml.Linq.XAttribute("TOWN", txtTown.Text.Trim), New Xml.Linq.XAttribute("County", txtCounty.Text.Trim),
                New Xml.Linq.XAttribute("PostalCode", txtPostalCode.Text.Trim), New Xml.Linq.XAttribute("AREA", txtArea.Text.Trim), New Xml.Linq.XAttribute("PHONENO", txtPhoneNo.Text.Trim),
                New Xml.Linq.XAttribute("FAXNO", txtFaxNo.Text.Trim), New Xml.Linq.XAttribute("HOME", txtHome.Text.Trim), New Xml.Linq.XAttribute("MOBILENO", txtMobileNo.Text.Trim),
                New Xml.Linq.XAttribute("EMAIL", txtEmail.Text.Trim), New Xml.Linq.XAttribute("WEBADDRESS", txtWebAddress.Text.Trim), New Xml.Linq.XAttribute("DXREF", txtDXRel.Text.Trim),
                New Xml.Linq.XAttribute("LEGALNAME", txtLegalName.Text.Trim), New Xml.Linq.XAttribute("LEGALADDRESS", txtLegalAddress.Text.Trim), New Xml.Linq.XAttribute("NOTES", txtNote.Text),
                New Xml.Linq.XAttribute("OCCUPATION", txtOccupation.Text.Trim), New Xml.Linq.XAttribute("SSNUMBER", txtPPSNo.Text.Trim), New Xml.Linq.XAttribute("TAX", If(chkTax.IsChecked = True, "Y", "N")),
                New Xml.Linq.XAttribute("DECEASED", If(chkDeceased.IsChecked = True, "Y", "N")), New Xml.Linq.XAttribute("GENDER", cmbGender.Text),
                New Xml.Linq.XAttribute("MARTIALSTATUS", If(cmbMaritalStatus.EditValue, "").ToString), New Xml.Linq.XAttribute("RETIRED", If(Chk_Retired.IsChecked = True, "Y", "N")),
                New Xml.Linq.XAttribute("BankName", txtBankName.Text.Trim), New Xml.Linq.XAttribute("BankAddress", txtBankAddress.Text.Trim), New Xml.Linq.XAttribute("BankSortCode", txtBankSortCode.Text.Trim),
                New Xml.Linq.XAttribute("BankAccNo", txtBankAccNo.Text.Trim), New Xml.Linq.XAttribute("IBAN", txtIBan.Text.Trim), New Xml.Linq.XAttribute("BIC", txtBic.Text.Trim),
                New Xml.Linq.XAttribute("EFTEmailAddress", txtEFTEmailAddress.Text.Trim), New Xml.Linq.XAttribute("BankType", sBankType),
                New Xml.Linq.XAttribute("Edit", OnEdit), New Xml.Linq.XAttribute("UserCode", CurrentUser.msCurrentHandler))
            ' Each contact becomes a child Contact element with one attribute per table column.
            ' Deleted rows are skipped because reading a deleted row's current values throws.
            If CACommon.dtCaseAssociateContactsPro IsNot Nothing Then
                For Each oContact As DataRow In CACommon.dtCaseAssociateContactsPro.Rows
                    If oContact.RowState = DataRowState.Deleted Then Continue For
                    oRecord.Add(New Xml.Linq.XElement("Contact", CACommon.dtCaseAssociateContactsPro.Columns.Cast(Of DataColumn).Select(Function(c) New Xml.Linq.XAttribute(c.ColumnName, oContact(c).ToString))))
                Next
            End If
            ' @Result is read back after the statement runs. Only 1 counts as saved; DBNull or any
            ' other value is shown as "already exists".
            Dim oResult As New OleDb.OleDbParameter("@Result", 0) With {.Direction = ParameterDirection.Output}
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@XML", oRecord.ToString), oResult}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("XMLInsertProfessional"), oParams, True)
            If Not IsDBNull(oResult.Value) AndAlso CInt(oResult.Value) = 1 Then
                oAssociateCode = txtCode.Text
                ' Rows still Unchanged since loading are skipped, and every other row is sent to
                ' InsertCaseType one at a time. This happens only after the professional is
                ' reported saved, with @SearchCode always empty.
                For Each oType As DataRow In dtOtherCaseType.Rows
                    If oType.RowState = DataRowState.Unchanged Then Continue For
                    Dim oTypeParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@NameCode", txtCode.Text.Trim), New OleDb.OleDbParameter("@TypeCode", oType("TYPECODE")),
                                                                  New OleDb.OleDbParameter("@BakTypeCode", oType("BakTypeCode")), New OleDb.OleDbParameter("@SearchCode", String.Empty)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertCaseType"), oTypeParams, True)
                Next
                ' Setting DialogResult on a window shown as a dialog closes it and returns True to
                ' the caller, which can then read oAssociateCode.
                DialogResult = True
            Else
                ' A failed save leaves the window open with the message, so the user can change
                ' the code and try again.
                lblErrMessage.Text = ResCode.GetResourceString("CaseAssociateAlreadyExist", txtCode.Text, Globals.CaseLabel, Globals.AssociateLabel)
                lblErrMessage.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            ' The error is logged and the window stays open. Any type rows already inserted before
            ' the failure stay in the database.
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btn_Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_Close.Click
        ' The shared contacts table is cleared only here, so the next window starts with a fresh
        ' one from ConstructDataTable. A successful save does not clear it.
        CACommon.dtCaseAssociateContactsPro = Nothing
        Close()
    End Sub

#End Region

End Class

#End Region
