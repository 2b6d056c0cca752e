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

    ''' <summary>A new, empty contact row (KEYID 0 until saved), focused for typing in.</summary>
    Private Sub AddContact()
        ConstructDataTable()
        CaseAssociatesShared.AddContact(gvCaseContact, CACommon.dtCaseAssociateContacts)
    End Sub

    ''' <summary>The contacts grid takes the typing for the focused contact.</summary>
    Private Sub Edit()
        CaseAssociatesShared.EditContact(gvCaseContact)
    End Sub

    ''' <summary>Removes the focused contact (a saved one from the associate too), unassigning it when it was the case's.</summary>
    Private Sub DeleteContact()
        Dim oRow As DataRow = CaseAssociatesShared.FocusedContact(gvCaseContact)
        Dim sKeyId As String = If(oRow Is Nothing, String.Empty, oRow("KEYID").ToString)
        If CaseAssociatesShared.DeleteContact(gvCaseContact, txtCode.Text) AndAlso msAssContact = sKeyId Then UnAssign()
    End Sub

    ''' <summary>The focused contact becomes the one this case deals with.</summary>
    Private Sub Assign()
        Dim oRow As DataRow = CaseAssociatesShared.FocusedContact(gvCaseContact)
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

    Private Sub AddCaseType()
        CaseAssociatesShared.AddCaseType(EditCaseType, msOtherType, cmbOtherType, lbOtherTypeHeaderLabel, gdBackground, lbOtherTypeHeader)
    End Sub

    ''' <summary>Changes the focused other type, unless it is used in a case.</summary>
    Private Sub EditType()
        CaseAssociatesShared.EditType(gvOtherTypes, EditCaseType, msOtherType, cmbOtherType, lbOtherTypeHeaderLabel, gdBackground, lbOtherTypeHeader)
    End Sub

    Private Sub UpdateTypes()
        btn_InsertType_Click(Nothing, Nothing)
    End Sub

    Private Sub CancelTypes()
        btn_CloseType_Click(Nothing, Nothing)
    End Sub

    ''' <summary>Removes the focused other type, unless it is used in a case.</summary>
    Private Sub DeleteType()
        If CaseAssociatesShared.DeleteType(gvOtherTypes, dtOtherCaseType, OnEdit = 1, txtCode.Text) Then SetOtherTypeButtons()
    End Sub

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
        If CaseAssociatesShared.AddUDF(Me, txtCode.Text, CaseCode) Then LoadUDF()
    End Sub

    Private Sub EditUDF()
        If CaseAssociatesShared.EditUDF(Me, gcOtherDetails, txtCode.Text, CaseCode) Then LoadUDF()
    End Sub

    Private Sub DeleteUDF()
        If CaseAssociatesShared.DeleteUDF(GetWindow(Me), gcOtherDetails, txtCode.Text) Then LoadUDF()
    End Sub

    ''' <summary>Exports the other details: 0 PDF, 1 text, 2 RTF, 3 Excel.</summary>
    Private Sub SaveFile(ByVal nFileType As Integer)
        CaseAssociatesShared.SaveFile(tvOtherDetails, nFileType)
    End Sub

#End Region

#End Region

End Class
