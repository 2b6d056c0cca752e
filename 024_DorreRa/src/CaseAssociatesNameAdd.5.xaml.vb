Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars


Partial Public Class CaseAssociatesNameAdd
    Inherits System.Windows.Window
    Implements IDialog

#Region "Property"

#End Region

#Region "Declarations"
#End Region

#Region "CaseAssociatesNameAdd"

    Private Const nDesignWidth As Integer = 820
    Private Const nDesignHeight As Integer = 680

    Private Sub SetSizeFromAppSkin()
        AppSkin.SetSizeFromAppSkin(Me, nDesignWidth, nDesignHeight)
    End Sub

    Private Sub FieldChanged()
        bFieldChanged = True
    End Sub

    Private Sub FieldEditValueChanged(ByVal sender As Object, ByVal e As EditValueChangedEventArgs)
        FieldChanged()
    End Sub

    ''' <summary>
    ''' Marks the record changed when any of these fields changes (once the loaded values are in).
    ''' </summary>
    Private Sub AddFieldHandlers(ByVal oControls As List(Of Object))
        For Each oControl As Object In oControls
            Dim oEdit As BaseEdit = TryCast(oControl, BaseEdit)
            If oEdit IsNot Nothing Then
                RemoveHandler oEdit.EditValueChanged, AddressOf FieldEditValueChanged
                AddHandler oEdit.EditValueChanged, AddressOf FieldEditValueChanged
            End If
        Next
    End Sub

    ''' <summary>The columns of an associate's contacts, as SaveAssociatesInfo writes them back.</summary>
    Friend Shared Function NewContactsTable() As DataTable
        Dim dtContacts As New DataTable
        dtContacts.Columns.Add("KEYID", GetType(Integer))
        For Each sColumn As String In {"NAME", "ADDRESS", "SALUTATION", "JOBTITLE", "EMAIL", "RELATIONSHIP", "PHONE", "FAX", "MOBILE", "NOTES"}
            dtContacts.Columns.Add(sColumn, GetType(String))
        Next
        Return dtContacts
    End Function

    ''' <summary>
    ''' The tables the contacts and other-types grids edit, until the record's own are loaded: the
    ''' columns SaveAssociatesInfo writes back.
    ''' </summary>
    Private Sub ConstructDataTable()
        If CACommon.dtCaseAssociateContacts Is Nothing Then CACommon.dtCaseAssociateContacts = NewContactsTable()
        gvCaseContact.ItemsSource = CACommon.dtCaseAssociateContacts
        If dtOtherCaseType.Columns.Count = 0 Then
            For Each sColumn As String In {"NAMECODE", "TYPECODE", "BakTypeCode", "DESCRIPTION", "UsedInCase", "SEARCHCODE"}
                dtOtherCaseType.Columns.Add(sColumn, GetType(String))
            Next
        End If
        gvOtherTypes.ItemsSource = dtOtherCaseType
    End Sub

#Region "Contacts"

    Private Function FocusedContact() As DataRow
        If gvCaseContact.VisibleRowCount = 0 Then Return Nothing
        Dim oRow As DataRowView = TryCast(gvCaseContact.GetFocusedRow, DataRowView)
        Return If(oRow Is Nothing, Nothing, oRow.Row)
    End Function

    ''' <summary>A new, empty contact row (KEYID 0 until saved), focused for typing in.</summary>
    Private Sub AddContact()
        ConstructDataTable()
        Dim oRow As DataRow = CACommon.dtCaseAssociateContacts.NewRow
        oRow("KEYID") = 0
        CACommon.dtCaseAssociateContacts.Rows.Add(oRow)
        gvCaseContact.View.FocusedRowHandle = gvCaseContact.VisibleRowCount - 1
        Edit()
    End Sub

    ''' <summary>The contacts grid takes the typing for the focused contact.</summary>
    Private Sub Edit()
        If FocusedContact() Is Nothing Then Exit Sub
        gvCaseContactView.AllowEditing = True
        gvCaseContact.View.Focus()
    End Sub

    ''' <summary>Removes the focused contact; a saved one is deleted from the associate too.</summary>
    Private Sub DeleteContact()
        Dim oRow As DataRow = FocusedContact()
        If oRow Is Nothing Then Exit Sub
        Try
            If Not IsDBNull(oRow("KEYID")) AndAlso CInt(oRow("KEYID")) > 0 Then
                Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@NameCode", txtCode.Text),
                                                          New OleDb.OleDbParameter("@Id", oRow("KEYID"))}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteCaseContact"), oParams, True)
            End If
            If msAssContact = oRow("KEYID").ToString Then UnAssign()
            oRow.Delete()
            CACommon.dtCaseAssociateContacts.AcceptChanges()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>The focused contact becomes the one this case deals with.</summary>
    Private Sub Assign()
        Dim oRow As DataRow = FocusedContact()
        If oRow Is Nothing Then Exit Sub
        msAssContact = oRow("KEYID").ToString
        txtAssName.Text = oRow("NAME").ToString
        txtAssJobTitle.Text = oRow("JOBTITLE").ToString
        txtAssPhone.Text = oRow("PHONE").ToString
        txtAssFax.Text = oRow("FAX").ToString
        txtAssMobile.Text = oRow("MOBILE").ToString
        txtAssEmail.Text = oRow("EMAIL").ToString
    End Sub

    Private Sub UnAssign()
        msAssContact = String.Empty
        txtAssName.Text = String.Empty
        txtAssJobTitle.Text = String.Empty
        txtAssPhone.Text = String.Empty
        txtAssFax.Text = String.Empty
        txtAssMobile.Text = String.Empty
        txtAssEmail.Text = String.Empty
    End Sub

#End Region

#Region "Other types"

    Private Sub ShowTypeEntry(ByVal sHeader As String)
        lbOtherTypeHeaderLabel.Text = sHeader
        gdBackground.Visibility = Visibility.Visible
        lbOtherTypeHeader.Visibility = Visibility.Visible
        cmbOtherType.Focus()
    End Sub

    Private Sub AddCaseType()
        EditCaseType = 0
        msOtherType = String.Empty
        cmbOtherType.EditValue = Nothing
        ShowTypeEntry(ResCode.GetResourceString("AddOtherTypes"))
    End Sub

    ''' <summary>Changes the focused other type, unless it is used in a case.</summary>
    Private Sub EditType()
        Dim oRow As DataRowView = TryCast(gvOtherTypes.SelectedItem, DataRowView)
        If oRow Is Nothing OrElse oRow("UsedInCase").ToString <> "N" Then Exit Sub
        EditCaseType = 1
        msOtherType = oRow("TYPECODE").ToString
        cmbOtherType.EditValue = msOtherType
        ShowTypeEntry(ResCode.GetResourceString("ChangeOtherTypes"))
    End Sub

    Private Sub UpdateTypes()
        btn_InsertType_Click(Nothing, Nothing)
    End Sub

    Private Sub CancelTypes()
        btn_CloseType_Click(Nothing, Nothing)
    End Sub

    ''' <summary>Removes the focused other type, unless it is used in a case.</summary>
    Private Sub DeleteType()
        Dim oRow As DataRowView = TryCast(gvOtherTypes.SelectedItem, DataRowView)
        If oRow Is Nothing OrElse oRow("UsedInCase").ToString <> "N" Then Exit Sub
        Try
            If OnEdit = 1 Then
                Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@NameCode", txtCode.Text),
                                                          New OleDb.OleDbParameter("@TypeCode", oRow("TYPECODE").ToString)}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteAssociateOtherType"), oParams, True)
            End If
            For Each oType As DataRow In dtOtherCaseType.Select("TYPECODE = '" & oRow("TYPECODE").ToString.Replace("'", "''") & "'")
                dtOtherCaseType.Rows.Remove(oType)
            Next
            gvOtherTypes.ItemsSource = dtOtherCaseType.DefaultView
            SetOtherTypeButtons()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Function ValidateType() As Boolean
        If cmbOtherType.EditValue Is Nothing OrElse cmbOtherType.EditValue.ToString.Trim = String.Empty Then
            Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("DocumentAssociateType"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
            Return False
        End If
        Return True
    End Function

#End Region

#Region "Saving"

    ''' <summary>The address type the record is sent with: 2 "of", 1 "have", 3 trading, or none.</summary>
    Private Sub AddressType()
        gnAddressType = If(rdoOf.IsChecked, "2", If(rdoHave.IsChecked, "1", If(rdoTrading.IsChecked, "3", String.Empty)))
    End Sub

    ''' <summary>The service type: R registered post, C company, P person, O prepaid, H delivered by hand.</summary>
    Private Sub ServiceType()
        gnServiceType = If(rdoRefPost.IsChecked, "R", If(rdoCompany.IsChecked, "C", If(rdoPerson.IsChecked, "P", If(rdoPrepaid.IsChecked, "O", If(rdoDelivered.IsChecked, "H", String.Empty)))))
    End Sub

    ''' <summary>
    ''' A code typed in is kept in capitals; a blank code is made from the name's first letters and
    ''' digits and a number, the first one the database does not hold (CheckAssociateCodeExists).
    ''' </summary>
    Private Sub AutoGenerateCode()
        Try
            Dim sCode As String = txtCode.Text.Trim.ToUpperInvariant
            If sCode = String.Empty Then
                Dim sStem As String = New String((If(txtSurName.Text.Trim <> "", txtSurName.Text, txtFullname.Text)).ToUpperInvariant.Where(Function(c) Char.IsLetterOrDigit(c)).Take(6).ToArray)
                If sStem = String.Empty Then Exit Sub
                Dim nSuffix As Integer = 1
                Do
                    sCode = sStem & nSuffix.ToString
                    Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", sCode)}
                    If CInt(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckAssociateCodeExists"), oParams, True)) = 0 Then Exit Do
                    nSuffix += 1
                Loop
            End If
            txtCode.Text = sCode
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>A code is needed, and the sequence, when given, is a number.</summary>
    Private Function Validate() As Boolean
        If txtCode.Text.Trim = String.Empty Then
            lblErrMessage.Text = ResCode.GetResourceString("EnterCode")
            Return False
        End If
        If txtSeq.Text.Trim <> String.Empty AndAlso Not IsNumeric(txtSeq.Text.Trim) Then
            lblErrMessage.Text = ResCode.GetResourceString("SeqAlreadyExist")
            Return False
        End If
        lblErrMessage.Text = String.Empty
        Return True
    End Function

    Private Function ValidateBICDetails() As Boolean
        If txtBic.Text.Trim = String.Empty OrElse BankDetailsCheck.IsValidBIC(txtBic.Text) Then Return True
        lblErrMessage.Text = ResCode.GetResourceString("InvalidBIC")
        tbBankDetails.IsSelected = True
        Return False
    End Function

    Private Function ValidateIBANDetails() As Boolean
        If txtIBan.Text.Trim = String.Empty OrElse BankDetailsCheck.IsValidIBAN(txtIBan.Text) Then Return True
        lblErrMessage.Text = ResCode.GetResourceString("InvalidIBAN")
        tbBankDetails.IsSelected = True
        Return False
    End Function

    ''' <summary>Logs each bank detail changed since the record was loaded (SaveEFTBankLogChanges).</summary>
    Private Sub SaveEFTBankLogChanges()
        Dim lstChanges As List(Of String) = BankDetailsCheck.ChangedDetails(
            {"Bank Name", "Bank Address", "Sort Code", "Account No", "BIC", "Bank Type", "IBAN", "EFT Email Address"},
            {Oldbankname, Oldbankaddress, oldsortcode, oldaccount, oldbic, oldbanktype, oldiban, oldEFTEmailAddress},
            {txtBankName.Text, txtBankAddress.Text, txtBankSortCode.Text, txtBankAccNo.Text, txtBic.Text, NewBanktype, txtIBan.Text, txtEFTEmailAddress.Text})
        For Each sEvent As String In lstChanges
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@User", CurrentUser.msCurrentHandler),
                                                      New OleDb.OleDbParameter("@Event", sEvent),
                                                      New OleDb.OleDbParameter("@FromWhere", Globals.AssociateLabel & " Bank Details"),
                                                      New OleDb.OleDbParameter("@AffectedTo", txtCode.Text)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveEFTBankLogChanges"), oParams, True)
        Next
    End Sub

#End Region

#Region "Other details"

    ''' <summary>The associate's other details (AUD: fields) for this case.</summary>
    Private Sub LoadUDF()
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@NAMECODE", txtCode.Text),
                                                      New OleDb.OleDbParameter("@CASECODE", CaseCode)}
            gcOtherDetails.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchAssociateUDFs"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>A field picked for the associate, then its value.</summary>
    Private Sub AddUDF()
        If txtCode.Text.Trim = String.Empty Then Exit Sub
        Dim oAdd As New AssociateOtherDetailAddWindow(txtCode.Text) With {.Owner = Me}
        If oAdd.ShowDialog() = True AndAlso oAdd.FieldName <> String.Empty Then
            Dim oValue As New AssociateOtherDetailDialog(txtCode.Text, "AUD:", oAdd.FieldName, CaseCode) With {.Owner = Me}
            oValue.ShowDialog()
        End If
        LoadUDF()
    End Sub

    Private Sub EditUDF()
        If gcOtherDetails.VisibleRowCount = 0 Then Exit Sub
        Dim oField As Object = gcOtherDetails.GetFocusedRowCellValue("FIELDNAME")
        If oField Is Nothing Then Exit Sub
        Dim oValue As New AssociateOtherDetailDialog(txtCode.Text, "AUD:", oField.ToString.Trim, CaseCode) With {.Owner = Me}
        oValue.ShowDialog()
        LoadUDF()
    End Sub

    Private Sub DeleteUDF()
        If gcOtherDetails.VisibleRowCount = 0 Then Exit Sub
        Dim oField As Object = gcOtherDetails.GetFocusedRowCellValue("FIELDNAME")
        If oField Is Nothing Then Exit Sub
        Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
        If Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("ConfirmDelete"), ResCode.GetResourceString("OtherCaseDetails", Globals.AssociateLabel), MessageDialog.IconType.Question, lstButtons, Nothing, 2) <> 1 Then Exit Sub
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@NAMECODE", txtCode.Text),
                                                      New OleDb.OleDbParameter("@FILEPREFIX", "AUD:"),
                                                      New OleDb.OleDbParameter("@FIELDNAME", oField.ToString.Trim)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteAssociateUDF"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        LoadUDF()
    End Sub

    ''' <summary>Exports the other details: 0 PDF, 1 text, 2 RTF, 3 Excel.</summary>
    Private Sub SaveFile(ByVal nFileType As Integer)
        Try
            Dim oSave As New System.Windows.Forms.SaveFileDialog With {.RestoreDirectory = True}
            oSave.Filter = {"PDF Files|*.pdf", "TEXT Files|*.txt", "RTF Files|*.rtf", "Excel File|*.xls|Excel File|*.xlsx"}(nFileType)
            If oSave.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            Select Case nFileType
                Case 0 : tvOtherDetails.ExportToPdf(oSave.FileName)
                Case 1 : tvOtherDetails.ExportToText(oSave.FileName)
                Case 2 : Call New DevExpress.Xpf.Printing.PrintableControlLink(tvOtherDetails).ExportToRtf(oSave.FileName)
                Case 3
                    If oSave.FileName.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) Then
                        tvOtherDetails.ExportToXls(oSave.FileName)
                    Else
                        tvOtherDetails.ExportToXlsx(oSave.FileName)
                    End If
            End Select
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#End Region

End Class
