' Saves one associate for the current case from the dialog's fields, and works out which save path
' applies first. When OnEdit is 0 it checks for another associate with the same email and may hand
' off to a merge dialog. It then runs a professional-contact insert and, if the returned status is
' 1, asks the user whether to keep that insert alone or stop. Otherwise it serializes the whole
' form into an XML document and sends it in one statement, whose integer result decides the
' closing message. Contact rows from CACommon.dtCaseAssociateContacts and rows from
' dtOtherCaseType are written after either path, before any message is shown.
Option Explicit On
Option Infer Off

Imports KHSkins.KHSkin
Imports DevExpress.Xpf.Grid

Partial Public Class CaseAssociatesNameAdd
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' On success the window sets DialogResult to True and closes. Every Exit Sub and the warning
    ''' branches leave it open so the user can correct input. Database calls are issued in sequence
    ''' and do not share a transaction, so a later failure leaves earlier writes in place.
    ''' </summary>
    Private Sub SaveAssociatesInfo()
        Try
            ' Stays empty when no bank radio button is checked, and is then sent as an empty
            ' BankType element.
            Dim bankType As String = String.Empty
            ' 2 selects the full XML save and 1 selects the repeated professional insert only.
            ' Because this starts at 2, a non-zero OnEdit skips all the add-time checks and goes
            ' straight to the XML save.
            Dim lnAction As Integer = 2

            ' Only OnEdit = 0 runs the duplicate-email check and the professional-contact insert.
            If (OnEdit = 0) Then
                ' The untrimmed text is compared with empty, so whitespace-only input still runs
                ' the query, with an empty trimmed code.
                If txtEmail.Text <> String.Empty Then
                    Dim params As New List(Of System.Data.OleDb.OleDbParameter)({
                                                    New System.Data.OleDb.OleDbParameter("@Code", txtEmail.Text.Trim())
                                                })

                    ' Any returned row counts as a duplicate email, and the rows themselves are
                    ' passed to the merge dialog.
                    Dim dtWarning As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchSameEmailAssociates"), params.ToArray)
                    If dtWarning.Rows.Count > 0 Then
                        Dim msg As New List(Of String)
                        msg.Add(GetResourceString("ListExisting"))
                        msg.Add(GetResourceString("AddButton"))
                        Dim result As Integer
                        ' The button list sets the order, and the code treats a result of 1 as the
                        ' first button, ListExisting. Any other result falls through and the save
                        ' goes on as if no duplicate was found.
                        result = Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("AssociatesSameEmail", {txtEmail.Text.Trim(), Globals.AssociateLabel}), ResCode.GetResourceString("CaseAssociate", {Globals.CaseLabel, Globals.AssociateLabel}),
                                            MessageDialog.IconType.Information, msg, Nothing, 1)
                        If result = 1 Then
                            ' Once the merge dialog opens, this method exits whether the merge was
                            ' confirmed or not. DialogResult is set only when ShowDialog returns
                            ' True, and a Nothing result counts as not confirmed.
                            Dim MergeCaseAssociate As New MergeCaseAssociate("", "", "", dtWarning, "")
                            If MergeCaseAssociate.ShowDialog Then
                                Me.DialogResult = True
                            End If
                            Exit Sub
                        End If
                    End If
                End If

                ' Marked as output, so the value compared below is the one the statement writes
                ' back, not the initial 1.
                Dim status As New System.Data.OleDb.OleDbParameter("@Status", 1)
                status.Direction = ParameterDirection.Output
                ' OleDb binds parameters by position, so this list order must match the
                ' placeholders in the stored statement text; the names are labels only.
                Dim params1 As New List(Of System.Data.OleDb.OleDbParameter)({
                                           New System.Data.OleDb.OleDbParameter("@CASECODE", CaseCode),
                                           New System.Data.OleDb.OleDbParameter("@CONTYPE", cmbType.EditValue),
                                           New System.Data.OleDb.OleDbParameter("@NAMECODE", txtCode.Text),
                                           New System.Data.OleDb.OleDbParameter("@FORCECONNUM", 0),
                                           status
                                       })

                ' The insert runs before the user is asked anything. The status it returns decides
                ' whether the message reporting an existing associate of this type appears.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertCaseContactForProfessional"), params1.ToArray, True)

                ' Status is compared late-bound as an Object, and any value other than 1 leads to
                ' the full XML save.
                If status.Value = 1 Then
                    Dim msg As New List(Of String)
                    msg.Add(GetResourceString("OkButton"))
                    msg.Add(GetResourceString("CancelButton"))
                    Dim result As Integer
                    result = Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("AssociateAlreadyExist", {CStr(cmbType.EditValue), Globals.CaseLabel, Globals.AssociateLabel}), ResCode.GetResourceString("CaseAssociate", {Globals.CaseLabel, Globals.AssociateLabel}),
                                            MessageDialog.IconType.Question, msg, Nothing, 1)

                    ' Result 1 (OkButton) switches to lnAction 1, and result 2 (CancelButton)
                    ' exits with the window open. Any other result leaves lnAction at 2, so the
                    ' XML save still runs.
                    If result = 1 Then
                        lnAction = 1
                    ElseIf result = 2 Then
                        Exit Sub
                    End If
                Else
                    lnAction = 2
                End If
            End If

            ' The same statement is repeated with the same case, type, code and a zero force flag,
            ' but without the status parameter, so nothing it returns is read.
            If lnAction = 1 Then
                Dim params2 As New List(Of System.Data.OleDb.OleDbParameter)({
                                      New System.Data.OleDb.OleDbParameter("@CASECODE", CaseCode),
                                      New System.Data.OleDb.OleDbParameter("@CONTYPE", cmbType.EditValue),
                                      New System.Data.OleDb.OleDbParameter("@NAMECODE", txtCode.Text),
                                      New System.Data.OleDb.OleDbParameter("@FORCECONNUM", 0)
                                  })

                ' On this path no XML is built, so none of the detail fields, bank type or dates
                ' are saved here.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertCaseContactForProfessional"), params2.ToArray, True)
            End If

            ' Stays 0 on the lnAction 1 path, where the closing branch does not read it.
            Dim lnResult As Integer = 0
            If lnAction = 2 Then
                ' The sequence check runs only when txtSeq differs from _connum as a string. For
                ' example, _connum "3" with txtSeq "3" skips the check, while "4", or "03",
                ' triggers it.
                Dim lnCheck As Integer = 0
                'check if seq already exist
                If _connum <> txtSeq.Text Then
                    lnCheck = 1
                End If

                If lnCheck = 1 Then
                    ' Created with an initial value of 0 and made an output before execution, so
                    ' the value tested afterwards comes from the CheckCaseAssociate statement.
                    Dim lnResultF As New System.Data.OleDb.OleDbParameter("@Result", 0)
                    Dim paramsCheck As New List(Of System.Data.OleDb.OleDbParameter)({
                                           New System.Data.OleDb.OleDbParameter("@CaseCode", CaseCode),
                                           New System.Data.OleDb.OleDbParameter("@Contype", cmbType.EditValue),
                                           New System.Data.OleDb.OleDbParameter("@Connum", If(txtSeq.Text.ToString.Trim = String.Empty, "-1", txtSeq.Text)),
                                           lnResultF
                                       })

                    lnResultF.Direction = ParameterDirection.Output
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CheckCaseAssociate"), paramsCheck.ToArray, True)
                    ' A returned 0 shows the CaseAssociateExists warning and stops before any XML
                    ' save. Any non-zero value lets the save continue.
                    If lnResultF.Value = 0 Then
                        Dim msg As New List(Of String)
                        msg.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("CaseAssociateExists", {Globals.CaseLabel}), ResCode.GetResourceString("CaseAssociate", {Globals.CaseLabel, Globals.AssociateLabel}), MessageDialog.IconType.Warning, msg, Nothing, 1)
                        Exit Sub
                    End If
                End If

                'Get Bank Types
                If rbBOI.IsChecked Then
                    bankType = "B" : NewBanktype = "BOI"
                ElseIf rbAIB.IsChecked Then
                    bankType = "A" : NewBanktype = "AIB"
                ElseIf rbEBS.IsChecked Then
                    bankType = "E" : NewBanktype = "EBS"
                ElseIf rbKBC.IsChecked Then
                    bankType = "K" : NewBanktype = "KBC"
                ElseIf rbPTSB.IsChecked Then
                    bankType = "I" : NewBanktype = "PTSB"
                ElseIf rbULS.IsChecked Then
                    bankType = "U" : NewBanktype = "ULS"
                ElseIf rbother.IsChecked Then
                    bankType = "O" : NewBanktype = "Other"
                End If

                ' Built from a name and an OleDb type with no initial value, so its value after
                ' execution is whatever the statement writes back. Integer.Parse below throws into
                ' the outer handler if that value's text is not a number.
                Dim status As New System.Data.OleDb.OleDbParameter("@Result", OleDb.OleDbType.Integer)
                Dim paramXML As New System.Data.OleDb.OleDbParameter("XML", OleDb.OleDbType.VarWChar, -1)

                ' The root element CAN gets one child per field, and these element names are what
                ' XMLInsertCaseAssociate reads. Renaming or removing one changes what the
                ' statement receives.
                Dim dom As New System.Xml.XmlDocument

                Dim eleStart As System.Xml.XmlElement
                Dim ele As System.Xml.XmlElement

                eleStart = dom.CreateElement("CAN")
                dom.AppendChild(eleStart)

                ele = dom.CreateElement("Code")
                ' Text fields are trimmed and always emitted, even when empty. Dates, gender,
                ' marital status and the EFT email are emitted only when set, so the statement
                ' must tolerate missing elements.
                ele.InnerText = txtCode.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Fullname")
                ele.InnerText = txtFullname.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Salutation")
                ele.InnerText = txtSalutation.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("JobTitle")
                ele.InnerText = txtJobTitle.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Address")
                ele.InnerText = txtAddress.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Area")
                ele.InnerText = txtArea.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Company")
                ele.InnerText = txtCompany.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("DXRel")
                ele.InnerText = txtDXRel.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Email")
                ele.InnerText = txtEmail.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("FaxNo")
                ele.InnerText = txtFaxNo.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Home")
                ele.InnerText = txtHome.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("MobileNo")
                ele.InnerText = txtMobileNo.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Note")
                ele.InnerText = txtNote.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Occupation")
                ele.InnerText = txtOccupation.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("PhoneNo")
                ele.InnerText = txtPhoneNo.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("PPSNo")
                ele.InnerText = txtPPSNo.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Town")
                ele.InnerText = txtTown.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("WebAddress")
                ele.InnerText = txtWebAddress.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("LegalName")
                ele.InnerText = txtLegalName.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("LegalAddress")
                ele.InnerText = txtLegalAddress.Text.Trim
                eleStart.AppendChild(ele)

                ' Dates use the format yyyyMMdd HH:mm:ss. For example, 5 March 2020 at 14:30
                ' becomes "20200305 14:30:00", and the other date elements below use the same
                ' format.
                If dteDateOFBirth.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("DateOFBirth")
                    ele.InnerText = dteDateOFBirth.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                If dteDateSeparated.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("DateSeparated")
                    ele.InnerText = dteDateSeparated.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                If dteDeceased.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("DeceasedDate")
                    ele.InnerText = dteDeceased.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                If dteMarriageDate.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("MarriageDate")
                    ele.InnerText = dteMarriageDate.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                ' With no type selected, ToString throws into the outer Catch, and the XML is
                ' never sent.
                ele = dom.CreateElement("Type")
                ele.InnerText = cmbType.EditValue.ToString.Trim
                eleStart.AppendChild(ele)

                ' The combo text is compared exactly with its placeholder text, so only a real
                ' selection adds a Gender element.
                If cmbGender.Text <> "Please Select Gender" Then
                    ele = dom.CreateElement("Gender")
                    ele.InnerText = cmbGender.Text.Trim
                    eleStart.AppendChild(ele)
                End If

                If cmbMaritalStatus.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("MaritalStatus")
                    ' EditValue is converted with ToString only when it is not Nothing, which is
                    ' why this element is conditional.
                    ele.InnerText = cmbMaritalStatus.EditValue.ToString
                    eleStart.AppendChild(ele)
                End If

                ele = dom.CreateElement("Tax")
                ' Check boxes map to "Y"/"N" here and for Deceased, Publish and Retired, but to
                ' "1"/"0" for Nominated and AssociateForOtherSide, so each element keeps its own
                ' convention.
                ele.InnerText = If(chkTax.IsChecked, "Y", "N")
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Deceased")
                ele.InnerText = If(chkDeceased.IsChecked, "Y", "N")
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Edit")
                ' Carries OnEdit's numeric value so the statement can distinguish the add case (0)
                ' from the others.
                ele.InnerText = OnEdit.ToString
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("AddressType")
                ele.InnerText = gnAddressType
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("ServiceType")
                ele.InnerText = gnServiceType
                ele.InnerText = ""
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("CompanyRegNo")
                ele.InnerText = txtCompanyRegNo.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("VATno")
                ele.InnerText = txtVatNo.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("CaseCode")
                ele.InnerText = CaseCode
                eleStart.AppendChild(ele)

                'Our Code
                ele = dom.CreateElement("OurCode")
                ele.InnerText = txtOurCode.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("SOLISCAN")
                ' The Boolean field is sent as "1" or "0"; INSISCAN below follows the same rule.
                If mbSOLISCAN = True Then
                    ele.InnerText = "1"
                Else
                    ele.InnerText = "0"
                End If
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("OtherReference")
                ele.InnerText = txtOtherReference.Text.Trim
                eleStart.AppendChild(ele)

                'Insurance Company Ref
                ele = dom.CreateElement("OurCodeIn")
                ele.InnerText = txtOurCodeIns.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("INSISCAN")
                If mbINSISCAN = True Then
                    ele.InnerText = "1"
                Else
                    ele.InnerText = "0"
                End If
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("InsRef")
                ele.InnerText = txtInsuranceReference.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("RecNo")
                ele.InnerText = txtRecordNo.Text.Trim
                eleStart.AppendChild(ele)

                If dteHearingDate.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("HearingDate")
                    ele.InnerText = dteHearingDate.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                ele = dom.CreateElement("Time")
                ' The time box's placeholder text is sent as an empty string, and any other
                ' display text is trimmed.
                ele.InnerText = If(txtTime.DisplayText = "Please Enter Time", String.Empty, txtTime.DisplayText.Trim)
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Relationship")
                ele.InnerText = txtRelationship.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Nominated")
                ele.InnerText = If(chkNominated.IsChecked, "1", "0")
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("AssignedContact")
                ' An empty or missing msAssContact becomes 0, so "" sends "0" and "12" sends "12".
                ' Non-numeric text makes Integer.Parse throw into the outer handler before
                ' anything is saved.
                Dim AssignedContact As Integer = Integer.Parse(If(String.IsNullOrEmpty(msAssContact), "0", msAssContact))
                ele.InnerText = AssignedContact.ToString
                eleStart.AppendChild(ele)

                If dteCivilSummonsServiceDate.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("CivilSumSerDate")
                    ele.InnerText = dteCivilSummonsServiceDate.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                If dteCivilBillServiceDate.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("CivilBillSerDate")
                    ele.InnerText = dteCivilBillServiceDate.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                If dteSummarySummonsServiceDate.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("SummarySumSerDate")
                    ele.InnerText = dteSummarySummonsServiceDate.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                If dteInstallmentOrderDate.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("InstOrdSerDate")
                    ele.InnerText = dteInstallmentOrderDate.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                If dteCommitalOrderService.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("ComOrdSerDate")
                    ele.InnerText = dteCommitalOrderService.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                If dteWarrentIssue.EditValue IsNot Nothing Then
                    ele = dom.CreateElement("WarrantIssDate")
                    ele.InnerText = dteWarrentIssue.EditValue.Value.ToString("yyyyMMdd HH:mm:ss")
                    eleStart.AppendChild(ele)
                End If

                ele = dom.CreateElement("Seq")
                ' Uses the same empty-to-"-1" rule as the sequence check above, but sends txtSeq
                ' untrimmed when it has content.
                ele.InnerText = If(txtSeq.Text.ToString.Trim = String.Empty, "-1", txtSeq.Text)
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("hdnSeq")
                ' mshdnSeq is sent as held, alongside Seq, so the statement receives both values.
                ele.InnerText = mshdnSeq
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("FirstName")
                ele.InnerText = txtFirstName.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("SurName")
                ele.InnerText = txtSurName.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("County")
                ele.InnerText = txtCounty.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("PostalCode")
                ele.InnerText = txtPostalCode.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("BankName")
                ele.InnerText = txtBankName.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("BankAddress")
                ele.InnerText = txtBankAddress.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("BankSortCode")
                ele.InnerText = txtBankSortCode.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("BankAccNo")
                ele.InnerText = txtBankAccNo.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("IBan")
                ele.InnerText = txtIBan.Text.Trim
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Bic")
                ele.InnerText = txtBic.Text.Trim
                eleStart.AppendChild(ele)

                ' Left out entirely when blank, unlike the other bank text fields, which are
                ' always sent.
                If Not txtEFTEmailAddress.Text.Trim = String.Empty Then
                    ele = dom.CreateElement("EFTEmailAddress")
                    ele.InnerText = txtEFTEmailAddress.Text.Trim
                    eleStart.AppendChild(ele)
                End If


                'Associate for other side
                ele = dom.CreateElement("AssociateForOtherSide")
                ele.InnerText = If(chkAssociateForOtherSide.IsChecked, "1", "0")
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Publish")
                ele.InnerText = If(chkPublish.IsChecked, "Y", "N")
                eleStart.AppendChild(ele)

                ele = dom.CreateElement("Retired")
                ele.InnerText = If(Chk_Retired.IsChecked, "Y", "N")
                eleStart.AppendChild(ele)

                'Bank Types
                ele = dom.CreateElement("BankType")
                ele.InnerText = bankType
                eleStart.AppendChild(ele)

                ' OuterXml serializes the root and all children into the single string value of
                ' the XML parameter.
                paramXML.Value = dom.OuterXml

                Dim params4 As New List(Of System.Data.OleDb.OleDbParameter)({
                                       paramXML,
                                       status
                                   })

                ' The direction is set just before execution, and that is the point at which it
                ' takes effect.
                status.Direction = ParameterDirection.Output
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("XMLInsertCaseAssociate"), params4.ToArray, True)
                ' The integer result picks the closing message: 1 means added, 2 means close
                ' quietly, 5 means the sequence already exists, and any other value means the
                ' associate already exists.
                lnResult = Integer.Parse(status.Value.ToString)

                ' The EFT bank log is written only when OnEdit is 1. It runs right after the XML
                ' save, whatever lnResult holds.
                If OnEdit = 1 Then
                    SaveEFTBankLogChanges()
                End If
            End If

            ' The shared contacts table is read from CACommon and may be Nothing. Each row is
            ' inserted under txtCode, on both save paths, even when lnResult later reports a
            ' failure.
            If Not IsNothing(CACommon.dtCaseAssociateContacts) Then
                Dim dt As DataTable = CACommon.dtCaseAssociateContacts
                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1
                        Dim sProjectResult As New System.Data.OleDb.OleDbParameter("@Result", 0)
                        ' Per-row values come from the table, while the txtAss fields,
                        ' msAssContact, county and postal code are the same for every row. Edit is
                        ' always sent as 0.
                        Dim params3 As New List(Of System.Data.OleDb.OleDbParameter)({
                                               New System.Data.OleDb.OleDbParameter("@NameCode", txtCode.Text),
                                               New System.Data.OleDb.OleDbParameter("@Id", dt.Rows(i).Item("KEYID")),
                                               New System.Data.OleDb.OleDbParameter("@Name", dt.Rows(i).Item("NAME")),
                                               New System.Data.OleDb.OleDbParameter("@Address", dt.Rows(i).Item("ADDRESS")),
                                               New System.Data.OleDb.OleDbParameter("@Salutation", dt.Rows(i).Item("SALUTATION")),
                                               New System.Data.OleDb.OleDbParameter("@JobTitle", dt.Rows(i).Item("JOBTITLE")),
                                               New System.Data.OleDb.OleDbParameter("@Email", dt.Rows(i).Item("EMAIL")),
                                               New System.Data.OleDb.OleDbParameter("@Relationship", dt.Rows(i).Item("RELATIONSHIP")),
                                               New System.Data.OleDb.OleDbParameter("@Phone", dt.Rows(i).Item("PHONE")),
                                               New System.Data.OleDb.OleDbParameter("@Fax", dt.Rows(i).Item("FAX")),
                                               New System.Data.OleDb.OleDbParameter("@Mobile", dt.Rows(i).Item("MOBILE")),
                                               New System.Data.OleDb.OleDbParameter("@Notes", dt.Rows(i).Item("NOTES")),
                                               New System.Data.OleDb.OleDbParameter("@txtAssContact", msAssContact),
                                               New System.Data.OleDb.OleDbParameter("@txtAssName", txtAssName.Text),
                                               New System.Data.OleDb.OleDbParameter("@txtAssJobTitle", txtAssJobTitle.Text),
                                               New System.Data.OleDb.OleDbParameter("@txtAssFax", txtAssFax.Text),
                                               New System.Data.OleDb.OleDbParameter("@txtAssEmail", txtAssEmail.Text),
                                               New System.Data.OleDb.OleDbParameter("@txtAssPhone", txtAssPhone.Text),
                                               New System.Data.OleDb.OleDbParameter("@txtAssMobile", txtAssMobile.Text),
                                               New System.Data.OleDb.OleDbParameter("@Edit", 0),
                                               New System.Data.OleDb.OleDbParameter("@County", txtCounty.Text),
                                               New System.Data.OleDb.OleDbParameter("@PostalCode", txtPostalCode.Text),
                                               sProjectResult
                                           })

                        sProjectResult.Direction = ParameterDirection.Output
                        ' The output result is set up but never read, so a failed contact insert
                        ' is not reported here.
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertCaseContact"), params3.ToArray, True)
                    Next
                End If
            End If

            ' dtOtherCaseType is read without a Nothing check, so it must already exist. Each row
            ' is inserted as a case type for txtCode with an empty search code.
            If dtOtherCaseType.Rows.Count > 0 Then
                For i As Integer = 0 To dtOtherCaseType.Rows.Count - 1
                    Dim params4 As New List(Of System.Data.OleDb.OleDbParameter)({
                                           New System.Data.OleDb.OleDbParameter("@NameCode", txtCode.Text),
                                           New System.Data.OleDb.OleDbParameter("@TypeCode", dtOtherCaseType.Rows(i).Item("TYPECODE")),
                                           New System.Data.OleDb.OleDbParameter("@BakTypeCode", dtOtherCaseType.Rows(i).Item("BakTypeCode")),
                                           New System.Data.OleDb.OleDbParameter("@SearchCode", String.Empty)
                                   })
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertCaseType"), params4.ToArray, True)
                Next
            End If

            ' Messages come after all inserts, so a warning shown here does not undo the contact
            ' or case-type rows already written.
            If lnAction = 2 Then
                If lnResult = 1 Then

                    Dim msg As New List(Of String)
                    msg.Add(GetResourceString("Close"))
                    Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("CaseAssociateAddMsg", {txtCode.Text, Globals.CaseLabel, Globals.AssociateLabel}), ResCode.GetResourceString("CaseAssociate", {Globals.CaseLabel, Globals.AssociateLabel}), MessageDialog.IconType.Information, msg, Nothing, 1)
                    Me.DialogResult = True
                    Me.Close()
                ElseIf lnResult = 2 Then
                    Me.DialogResult = True
                    Me.Close()
                ElseIf lnResult = 5 Then
                    Dim msg As New List(Of String)
                    msg.Add(GetResourceString("Close"))
                    Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("SeqAlreadyExist"), ResCode.GetResourceString("CaseAssociate", {Globals.CaseLabel, Globals.AssociateLabel}), MessageDialog.IconType.Warning, msg, Nothing, 1)
                Else
                    ' Any other result, including 0, is reported as an existing associate and the
                    ' window stays open.
                    Dim msg As New List(Of String)
                    msg.Add(GetResourceString("Close"))
                    Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("CaseAssociateAlreadyExist", {txtCode.Text, Globals.CaseLabel, Globals.AssociateLabel}), ResCode.GetResourceString("CaseAssociate", {Globals.CaseLabel, Globals.AssociateLabel}), MessageDialog.IconType.Warning, msg, Nothing, 1)
                End If
            Else
                ' On the lnAction 1 path the added message is always shown and the window closes,
                ' because no result code exists to check.
                Dim msg As New List(Of String)
                msg.Add(GetResourceString("Close"))
                Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("CaseAssociateAddMsg", {txtCode.Text, Globals.CaseLabel, Globals.AssociateLabel}), ResCode.GetResourceString("CaseAssociate", {Globals.CaseLabel, Globals.AssociateLabel}), MessageDialog.IconType.Information, msg, Nothing, 1)
                Me.DialogResult = True
                Me.Close()
            End If
        Catch ex As System.Exception
            ' Errors are logged and shown, and the window stays open. Calls that already ran are
            ' not undone here.
            Application.ApplicationExceptionHandler(Me, ex)
        End Try
    End Sub

End Class
