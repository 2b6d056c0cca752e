' Dialog for inserting or editing one "other contact" of a client: personal details, bank details
' and a grid of contact categories. The edit constructor reads the contact row through
' GetClientContact into private fields, and SetEditValuetoControls then copies them to the
' controls and loads the categories. The insert constructor only fills the marital-status list.
' Saving packs every field as attributes of one XML element and sends it to
' UpdateClientContactDetails. The contact number that comes back then keys one category update per
' grid row. Categories are edited in a separate MaintainClientContactCategories dialog and live in
' a Shared DataTable that the save and close paths both clear.
Imports DorreRa.KHSkins.KHSkin
Imports EvlavelData
Imports System.Data.OleDb
Imports System.Xml
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports System.ComponentModel

''' <summary>
''' DialogResult is set to True only after the database returns a positive contact number, so a
''' caller testing ShowDialog learns whether the contact was written.
''' </summary>
Public Class MaintainContactOtherContactWindow
    Implements IDialog


#Region " declarations "
    Public Property Cancelled As Boolean Implements IDialog.Cancelled ' if dialog cancelled "match" button
    ''' <summary>
    ''' Client code written as the clientcode attribute on save; it comes from the insert
    ''' constructor's argument or from CLCODE in the edit constructor.
    ''' </summary>
    Private _ContactCode As String
    ''' <summary>
    ''' These fields hold the values read by the edit constructor until SetEditValuetoControls
    ''' copies them into the controls; the save reads the controls, not these fields.
    ''' </summary>
    Private _otherContactDetailsInitials As String
    Private _otherContactDetailsFullName As String
    ''' <summary>
    ''' Set to True only by the edit constructor; it makes SaveOtherContactDetails add the
    ''' contactnumber attribute.
    ''' </summary>
    Private isEdit As Boolean = False
    Private _p1 As String
    Private _otherContactDetailsHomePhone As String
    Private _otherContactDetailsFWorkPhone As String
    Private _otherContactDetailsMobile As String
    Private _otherContactDetailsFirstName As String
    Private _otherContactDetailsSurname As String
    Private _otherContactDetailsSalutation As String
    Private _otherContactDetailsPPSNumber As String
    Private _otherContactDetailsTitle As String
    Private _otherContactDetailsAddress As String
    Private _otherContactDetailsEamilAddress As String
    Private _otherContactDetailsDOB As String
    Private _otherContactDetailsMarriageDate As String
    Private _otherContactDetailsOccupation As String
    Private _otherContactDetailsDateofDeath As String
    Private _otherContactDetailsMaritalStatus As String
    Private _otherContactDetailsFaxNumber As String
    Private _otherContactDetailsPostalCode As String
    Private _otherContactDetailsCounty As String
    Private _otherContactDetailsClientNumber As String
    ''' <summary>
    ''' Stays 0 for a new contact. It is set from CLNUMCONTACT when editing and replaced by the
    ''' number the save returns, and it is passed to the category dialogs and the category updates.
    ''' </summary>
    Private ContactNumber As Integer = 0
    ''' <summary>
    ''' Shared and Public, so one table outlives each window. BuildDataTable gives it its columns
    ''' once, and both Window_Closing and a successful save clear its rows.
    ''' </summary>
    Public Shared dtContactCategories As New DataTable
    ''' <summary>
    ''' Shared flag: the first AfterLoad in the process applies the default grid view, and later
    ''' windows restore the view that Window_Closing stored.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
#End Region
    ''' <summary>
    ''' Constructor for Insert Other Contact
    ''' </summary>
    ''' <param name="ContactCode"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ContactCode As String)
        MyBase.New()
        InitializeComponent()
        ' Only the bank tab is hidden. The bank fields are still written on save, with
        ' hasbankdetails always "1".
        If Globals.CanDoBankDetails = False Then
            tbBankDetails.Visibility = Visibility.Hidden
        End If
        ' Runs before any marital status is known, so the lookup query gets the empty string as
        ' its parameter.
        Call FetchPageContactPageLoad()
        _ContactCode = ContactCode
        ' Links the search control to the category grid and this window before AfterLoad uses it.
        Me.dxgContactCategories_Search.oGrid = Me.dxgContactCategories
        Me.dxgContactCategories_Search.oOwner = Me
        Me.Title = ResCode.GetResourceString("OtherContactInsert")
        ' A new contact starts with the "other" radio button checked, so the save sends banktype
        ' "O" unless the user picks another bank.
        rbother.IsChecked = True
    End Sub
    ''' <summary>
    ''' Constructor for maintain other contact 
    ''' </summary>
    ''' <param name="sContactCode"></param>
    ''' <param name="iOtherContactDetailsClientNumber"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal sContactCode As String, ByVal iOtherContactDetailsClientNumber As Integer)
        MyBase.New()
        InitializeComponent()
        If Globals.CanDoBankDetails = False Then
            tbBankDetails.Visibility = Visibility.Hidden
        End If
        Me.dxgContactCategories_Search.oGrid = Me.dxgContactCategories
        Me.dxgContactCategories_Search.oOwner = Me

        Dim oDS As DataSet = Nothing
        ' The client code is sent as VarChar of size 8, and the contact number as an integer.
        Dim codeparam As New System.Data.OleDb.OleDbParameter("@CLCODE", OleDbType.VarChar, 8)
        Dim numparam As New System.Data.OleDb.OleDbParameter("@CLNUMCONTACT", OleDbType.Integer)
        codeparam.Value = sContactCode
        numparam.Value = iOtherContactDetailsClientNumber
        Dim oParams() As System.Data.OleDb.OleDbParameter = {codeparam, numparam}
        ' A failed query is ignored: oDS stays Nothing, the fields stay Nothing, and the window
        ' still opens in edit mode.
        Try
            oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetClientContact"), oParams, True)
        Catch ex As Exception
        End Try
        If (Not oDS Is Nothing AndAlso
                oDS.Tables IsNot Nothing AndAlso
                oDS.Tables.Count > 0 AndAlso
                oDS.Tables(0).Rows IsNot Nothing AndAlso
                oDS.Tables(0).Rows.Count > 0) Then
            ' Only the first row is used.
            Dim row As DataRow = oDS.Tables(0).Rows(0)
            _ContactCode = CStr(row("CLCODE"))
            ContactNumber = CInt(row("CLNUMCONTACT"))
            _otherContactDetailsInitials = CStr(row("CLINITS"))
            _otherContactDetailsFullName = CStr(row("CLNAMECON"))
            _otherContactDetailsHomePhone = CStr(row("HomePhone"))
            _otherContactDetailsFWorkPhone = CStr(row("WorkPhone"))
            _otherContactDetailsMobile = CStr(row("Mobile"))
            _otherContactDetailsFirstName = CStr(row("FIRSTNAME"))
            _otherContactDetailsSurname = CStr(row("SURNAME"))
            _otherContactDetailsSalutation = CStr(row("CLSALUTE"))
            _otherContactDetailsPPSNumber = CStr(row("PPSNo"))
            _otherContactDetailsTitle = CStr(row("CLTITLE"))
            _otherContactDetailsAddress = CStr(row("Address"))
            _otherContactDetailsEamilAddress = CStr(row("EmailAddress"))
            ' Only the three date columns are tested for DBNull; a null becomes the empty string,
            ' which SetEditValuetoControls reads as "no date".
            If row.IsNull("Dob") Then
                _otherContactDetailsDOB = String.Empty
            Else
                _otherContactDetailsDOB = CStr(row("Dob"))
            End If
            If row.IsNull("MarrigeDate") Then
                _otherContactDetailsMarriageDate = String.Empty
            Else
                _otherContactDetailsMarriageDate = CStr(row("MarrigeDate"))
            End If
            _otherContactDetailsOccupation = CStr(row("Occupation"))

            If row.IsNull("DateofDeath") Then
                _otherContactDetailsDateofDeath = String.Empty
            Else
                _otherContactDetailsDateofDeath = CStr(row("DateofDeath"))
            End If

            _otherContactDetailsMaritalStatus = CStr(row("MartialStatus"))

            _otherContactDetailsFaxNumber = CStr(row("FaxNumber"))
            _otherContactDetailsCounty = CStr(row("County"))
            _otherContactDetailsPostalCode = CStr(row("PostalCode"))
            ContactNumber = CInt(row("CLNUMCONTACT"))
            ' The DX reference and bank fields go straight into their controls rather than through
            ' private fields.
            txtDXRef.Text = CStr(row("DXREF"))

            txtBankName.Text = CStr(row("BankName"))
            txtBankAccNo.Text = CStr(row("BankAccNo"))
            txtBankAddress.Text = CStr(row("BankAddress"))
            txtBankSortCode.Text = CStr(row("BankSortCode"))
            txtIBan.Text = CStr(row("IBAN"))
            txtBic.Text = CStr(row("BIC"))
            txtEFTEmailAddress.Text = CStr(row("EFTEmailAddress"))

            ' Maps the one-letter bank type to a radio button, using the same letters the save
            ' writes back. For example, "K" checks rbKBC and a later save sends "K" again. Both
            ' the empty string and "O" select the other button, and any other letter leaves the
            ' XAML default.
            Select Case row("BankType")
                Case String.Empty
                    rbother.IsChecked = True
                Case "B"
                    rbBOI.IsChecked = True
                Case "A"
                    rbAIB.IsChecked = True
                Case "E"
                    rbEBS.IsChecked = True
                Case "K"
                    rbKBC.IsChecked = True
                Case "I"
                    rbPTSB.IsChecked = True
                Case "U"
                    rbULS.IsChecked = True
                Case "O"
                    rbother.IsChecked = True
            End Select

            row = Nothing
        End If

        ' Set even when no row was found, so a save then sends contactnumber "0".
        isEdit = True
        ' Runs after the contact's marital status is loaded, so the lookup query now receives that
        ' code as @AssciateCode instead of "".
        FetchPageContactPageLoad()
        ' Runs after the marital-status lookup has its items source. It also loads the categories
        ' for ContactNumber.
        SetEditValuetoControls()
        Me.Title = ResCode.GetResourceString("OtherContactEdit")

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

        'tells grid not to allow focus on any field
        For Each col As GridColumn In Me.dxgContactCategories.Columns
            ' An error on one column is ignored and the loop moves on to the next column.
            Try
                col.AllowFocus = False
                ' The column name is derived from its field name through MakeFieldNameValid.
                col.Name = Globals.MakeFieldNameValid(col.FieldName)
            Catch
            End Try
        Next


        'in an attempt to disable selection
        Me.dxgContactCategories.CurrentItem = Nothing
        ' The current column is set to the first column and then cleared. Together with clearing
        ' the current and selected item, the grid opens with nothing focused or selected.
        Me.dxgContactCategories.CurrentColumn = Me.dxgContactCategories.Columns(0)
        Me.dxgContactCategories.CurrentColumn = Nothing
        Me.dxgContactCategories.SelectedItem = Nothing

        ' Restores the layout that an earlier window stored on closing; the first window in the
        ' process uses the default view instead.
        If MaintainContactOtherContactWindow.bLoadedBefore = True Then
            dxgContactCategories_Search.SetCurrentView()
        Else
            dxgContactCategories_Search.SetDefaultView()
        End If
        MaintainContactOtherContactWindow.bLoadedBefore = True
        ' The search text is cleared after the view is applied, so no filter carries over into the
        ' new window.
        dxgContactCategories_Search.txtSearch.Text = ""
    End Sub

    'required parameterless constructor for Xaml Designer
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        If Globals.CanDoBankDetails = False Then
            tbBankDetails.Visibility = Visibility.Hidden
        End If
        ' This constructor only loads the marital statuses. _ContactCode stays Nothing and the
        ' search control is not linked to the grid.
        Call FetchPageContactPageLoad()
    End Sub
    ''' <summary>
    ''' Kill My Timers
    ''' </summary>
    ''' <param name="bClearPreview"></param>
    ''' <remarks></remarks>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    ''' <summary>
    ''' Clear dtContactCategories rows and DX Search box
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The search box is emptied before the view is stored, so the saved view carries no search
        ' text.
        dxgContactCategories_Search.txtSearch.Text = ""
        dxgContactCategories_Search.StoreCurrentView()
        ' Only the rows of the shared table are cleared. Its columns stay, so BuildDataTable does
        ' not add them again for the next window.
        If dtContactCategories.Rows.Count > 0 Then dtContactCategories.Clear()
        Me.KillMyTimers(True)
    End Sub
    ''' <summary>
    ''' Saves Window state
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnSaveOtherContactDetails_Click_1(sender As Object, e As RoutedEventArgs)
        ' Checks only the email box's validation state. When it fails, the click does nothing and
        ' sets no message here.
        If ValidateInvalidError() = True Then
            ' Repeats the date-of-birth checks from ddDOB_EditValueChanged so that the current
            ' dates decide the message shown before saving.
            If DateOfBirthPicker.EditValue IsNot Nothing Then
                If DateOfBirthPicker.EditValue.ToString().Count <> 22 Then
                    ' Date of birth is tested against the date of death first, then against the
                    ' marriage date; only the first failing check sets its message.
                    If DateOfDeathPicker.EditValue IsNot Nothing AndAlso DateOfBirthPicker.EditValue > DateOfDeathPicker.EditValue Then
                        lblError.Content = ResCode.GetResourceString("DeathDate")
                    ElseIf ddMarriageDate.EditValue IsNot Nothing AndAlso DateOfBirthPicker.EditValue > ddMarriageDate.EditValue Then
                        lblError.Content = ResCode.GetResourceString("MarriageDate")
                    Else
                        lblError.Content = ""
                    End If
                End If
            End If
            ' Any text in lblError blocks the save. With an empty birth date the block above does
            ' not reset the label, so a message left by the death or marriage handler still stops
            ' the save.
            If Not lblError.Content = "" Then Return
            SaveOtherContactDetails()
            ' Runs only when the contact was saved, not when the save was refused or failed.
            If Me.DialogResult = True Then dtContactCategories.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Clicks on close button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCancelOtherContactDetails_Click_1(sender As Object, e As RoutedEventArgs)
        ' Closing without a DialogResult makes ShowDialog return False for the caller, and
        ' Window_Closing still clears the shared category rows.
        Me.Close()
    End Sub

    Private Sub MaintainContactOtherContactDetails_KeyDown(ByVal sender As Object, ByVal e As Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the same way as the cancel button.
        If e.Key = Windows.Input.Key.Escape Then Me.Close()
    End Sub

    ''' <summary>
    ''' Builds one ClientContact element whose attributes hold every field and sends it as XML to
    ''' UpdateClientContactDetails. A returned CLNUMCONTACT of 0 shows the already-exists warning
    ''' and keeps the window open. A value above 0 saves the categories and closes with DialogResult
    ''' True. No row or an exception leaves -1 and the window stays open; an exception shows its message.
    ''' </summary>
    Private Sub SaveOtherContactDetails()
        Dim sBankType As String
        Dim objDoc As XmlDocument = New XmlDocument()

        'Create the root element
        Dim elemRoot As XmlElement = objDoc.CreateElement("ClientContact")
        ' The document holds only this root element; every value is an attribute on it.
        objDoc.AppendChild(elemRoot)

        Dim attr As XmlAttribute
        attr = objDoc.CreateAttribute("clientcode")
        attr.Value = _ContactCode
        elemRoot.Attributes.SetNamedItem(attr)

        'extra att for updating
        If (Me.isEdit Or ContactNumber > 0) Then
            attr = objDoc.CreateAttribute("contactnumber")
            attr.Value = ContactNumber.ToString
            elemRoot.Attributes.SetNamedItem(attr)
        End If
        'end of extra att for update

        attr = objDoc.CreateAttribute("clinits")
        ' Each attribute name is used once and values are trimmed. Text fields are always sent,
        ' even when empty.
        attr.Value = Me.txtInitial.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("cltitle")
        attr.Value = Me.txtTitle.Text.Trim

        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("clnamecon")
        attr.Value = Me.txtFullname.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("firstname")
        attr.Value = Me.txtFirstName.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("surname")
        attr.Value = Me.txtSurname.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("clsalute")
        attr.Value = Me.txtSalutation.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("address")
        attr.Value = Me.txtAddress.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("county")
        attr.Value = Me.txtCounty.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("postalcode")
        attr.Value = Me.txtPostalCode.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("ppsno")
        attr.Value = Me.txtPPSNo.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("homephone")
        attr.Value = Me.txtHomePHoneNumber.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("workphone")
        attr.Value = Me.txtWorkPhone.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("faxnumber")
        attr.Value = Me.txtFaxNumber.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("mobile")
        attr.Value = Me.txtMobile.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("emailaddress")
        attr.Value = Me.txtEmailId.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("occupation")
        attr.Value = Me.txtOccupation.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        ' Dates are written as four-digit year, two-digit month and two-digit day with no
        ' separators. An empty picker leaves the attribute out, and so does a value that CDate
        ' cannot convert, because the error is swallowed before SetNamedItem runs.
        If DateOfBirthPicker.EditValue IsNot Nothing Then
            Try
                attr = objDoc.CreateAttribute("dob")
                attr.Value = CDate(Me.DateOfBirthPicker.EditValue).ToString("yyyyMMdd")
                elemRoot.Attributes.SetNamedItem(attr)
            Catch
            End Try
        End If

        If ddMarriageDate.EditValue IsNot Nothing Then
            Try
                attr = objDoc.CreateAttribute("marriagedate")
                attr.Value = CDate(Me.ddMarriageDate.EditValue).ToString("yyyyMMdd")
                elemRoot.Attributes.SetNamedItem(attr)
            Catch
            End Try
        End If

        If DateOfDeathPicker.EditValue IsNot Nothing Then
            Try
                attr = objDoc.CreateAttribute("dateofdeath")
                attr.Value = CDate(Me.DateOfDeathPicker.EditValue).ToString("yyyyMMdd")
                elemRoot.Attributes.SetNamedItem(attr)
            Catch
            End Try
        End If

        ' The marital status is sent only when the lookup has a value, using its trimmed text.
        If Me.lkMaritialStatus.EditValue IsNot Nothing Then
            Try
                attr = objDoc.CreateAttribute("maritalstatus")
                attr.Value = Me.lkMaritialStatus.EditValue.ToString.Trim
                elemRoot.Attributes.SetNamedItem(attr)
            Catch
            End Try
        End If

        ' Always "1", whether or not the bank tab is visible.
        attr = objDoc.CreateAttribute("hasbankdetails")
        attr.Value = "1"
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("bankname")
        attr.Value = Me.txtBankName.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("bankaddress")
        attr.Value = Me.txtBankAddress.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("banksortcode")
        attr.Value = Me.txtBankSortCode.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)


        attr = objDoc.CreateAttribute("bankaccno")
        attr.Value = Me.txtBankAccNo.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("iban")
        attr.Value = Me.txtIBan.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("bic")
        attr.Value = Me.txtBic.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("eftemailaddress")
        attr.Value = Me.txtEFTEmailAddress.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        attr = objDoc.CreateAttribute("dxref")
        attr.Value = Me.txtDXRef.Text.Trim
        elemRoot.Attributes.SetNamedItem(attr)

        ' The buttons are tested in a fixed order and the first checked one wins. The letters
        ' match the edit constructor's Select Case. If none is checked, banktype is left out.
        sBankType = String.Empty
        If Me.rbBOI.IsChecked Then
            sBankType = "B"
        ElseIf Me.rbAIB.IsChecked Then
            sBankType = "A"
        ElseIf Me.rbEBS.IsChecked Then
            sBankType = "E"
        ElseIf Me.rbKBC.IsChecked Then
            sBankType = "K"
        ElseIf Me.rbPTSB.IsChecked Then
            sBankType = "I"
        ElseIf Me.rbULS.IsChecked Then
            sBankType = "U"
        ElseIf Me.rbother.IsChecked Then
            sBankType = "O"
        End If
        If Not String.IsNullOrEmpty(sBankType) Then

            attr = objDoc.CreateAttribute("banktype")
            attr.Value = sBankType
            elemRoot.Attributes.SetNamedItem(attr)
        End If

        ' A VarWChar of size -1 carries the whole XML as one Unicode string parameter.
        Dim codeparam As New System.Data.OleDb.OleDbParameter("@XML", OleDbType.VarWChar, -1)
        codeparam.Value = objDoc.OuterXml
        Dim oParams() As System.Data.OleDb.OleDbParameter = {codeparam}


        Dim ods As DataSet = Nothing
        Try
            ' On an exception the message is shown and ods stays Nothing, so newCTNumber stays -1.
            ' In that case nothing further happens and the window stays open.
            ods = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("UpdateClientContactDetails"), oParams, True)
        Catch ex As Exception
            ShowSaveError(ex)
        End Try
        Dim newCTNumber As Integer = -1
        If ods IsNot Nothing AndAlso
                ods.Tables IsNot Nothing AndAlso
                ods.Tables.Count > 0 AndAlso
                ods.Tables(0).Rows IsNot Nothing AndAlso
                ods.Tables(0).Rows.Count > 0 Then

            ' The first row's CLNUMCONTACT decides the outcome: 0 is a duplicate, a positive value
            ' is the saved contact's number.
            newCTNumber = CInt(ods.Tables(0).Rows(0).Item("CLNUMCONTACT"))
        End If
        If ods IsNot Nothing Then
            Try
                ' Errors while disposing the data set are ignored.
                ods.Dispose()
            Catch
            End Try
        End If
        ods = Nothing

        ' For example, a returned 0 shows the already-exists warning with one OK button and keeps
        ' the window open with its values intact.
        If newCTNumber = 0 Then
            Dim list As New List(Of String)
            list.Add(GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ClientContactAlreadyExists", Globals.ClientLabel), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, list, Nothing, 1)
        ElseIf newCTNumber > 0 Then
            ' Stored before the categories are saved, so a newly inserted contact's rows are
            ' written under its new number.
            ContactNumber = newCTNumber
            ' Categories are written only when the grid has an items source; otherwise the contact
            ' alone is saved.
            If dxgContactCategories.ItemsSource IsNot Nothing Then
                Call SaveClientContactCategories()
            End If

            ' DialogResult True lets the click handler clear the shared category rows and tells
            ' the caller that the save succeeded.
            Me.DialogResult = True
            Me.Close()
        End If

    End Sub

    Private Sub SetEditValuetoControls()
        Me.txtInitial.Text = _otherContactDetailsInitials
        Me.txtFullname.Text = _otherContactDetailsFullName
        Me.txtHomePHoneNumber.Text = _otherContactDetailsHomePhone
        Me.txtWorkPhone.Text = _otherContactDetailsFWorkPhone
        Me.txtMobile.Text = _otherContactDetailsMobile
        Me.txtFirstName.Text = _otherContactDetailsFirstName
        Me.txtSurname.Text = _otherContactDetailsSurname
        Me.txtSalutation.Text = _otherContactDetailsSalutation
        Me.txtPPSNo.Text = _otherContactDetailsPPSNumber
        Me.txtTitle.Text = _otherContactDetailsTitle
        Me.txtAddress.Text = _otherContactDetailsAddress
        Me.txtEmailId.Text = _otherContactDetailsEamilAddress
        ' An empty string means no date, so the picker stays empty. Otherwise the stored string is
        ' given to EditValue as it is.
        If _otherContactDetailsDOB <> "" Then
            Me.DateOfBirthPicker.EditValue = _otherContactDetailsDOB
        End If
        If _otherContactDetailsMarriageDate <> "" Then
            Me.ddMarriageDate.EditValue = _otherContactDetailsMarriageDate
        End If
        If _otherContactDetailsDateofDeath <> "" Then
            Me.DateOfDeathPicker.EditValue = _otherContactDetailsDateofDeath
        End If
        Me.txtOccupation.Text = _otherContactDetailsOccupation
        ' Set after FetchPageContactPageLoad has given the lookup its items.
        Me.lkMaritialStatus.EditValue = _otherContactDetailsMaritalStatus
        Me.txtFaxNumber.Text = _otherContactDetailsFaxNumber
        Me.txtCounty.Text = _otherContactDetailsCounty
        Me.txtPostalCode.Text = _otherContactDetailsPostalCode
        ' Categories are fetched with the client code of the main window's current matter, not
        ' with _ContactCode, together with the loaded ContactNumber.
        Call FetchClientCotactCategories(Globals.oMainWindow.moCurrentMatter.ClientCode, ContactNumber)
        Me.Title = ResCode.GetResourceString("OtherContactEdit")
    End Sub


    ''' <summary>
    ''' Returns True only when the first-name box is not empty. Otherwise it shows the
    ''' EnterFirstName message and moves focus to that box. Text made only of spaces passes, because
    ''' it is not trimmed.
    ''' </summary>
    Private Function ValidateMandatoryField() As Boolean
        Dim blResult As Boolean = False

        If txtFirstName.Text = "" Then
            Me.lblError.Content = ResCode.GetResourceString("EnterFirstName")
            txtFirstName.Focus()

        Else
            Me.lblError.Content = ""
            blResult = True

        End If

        Return blResult
    End Function
    ''' <summary>
    ''' The parameter is the stored marital status, or "" when none is loaded yet. An empty result
    ''' sets the lookup's items source to Nothing.
    ''' </summary>
    Private Sub FetchPageContactPageLoad()
        Dim dt As DataTable
        Dim param3 As System.Data.OleDb.OleDbParameter
        param3 = New System.Data.OleDb.OleDbParameter("@AssciateCode", If(_otherContactDetailsMaritalStatus Is Nothing, "", _otherContactDetailsMaritalStatus))
        Dim oParams() As System.Data.OleDb.OleDbParameter = {param3}
        dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CONFetchMaritalStatus"), oParams)

        If dt.Rows.Count > 0 Then
            Me.lkMaritialStatus.ItemsSource = dt
        Else
            Me.lkMaritialStatus.ItemsSource = Nothing
        End If
    End Sub

    ''' <summary>
    ''' True unless the email box reports a validation error; no other control is checked.
    ''' </summary>
    Private Function ValidateInvalidError() As Boolean
        Dim blResult As Boolean = True
        If txtEmailId.HasValidationError Then blResult = False
        Return blResult
    End Function

#Region "Category"
    ''' <summary>
    ''' Insert contact category operations through bbiInsert button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub bbiInsert_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs)
        ClientContactCategoryInsert()
    End Sub
    ''' <summary>
    ''' Modify existing contact category operations through bbiChange button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub bbiChange_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs)
        ClientContactCategoriesChange()
    End Sub
    ''' <summary>
    ''' Modify existing contact category operations through bbiDelete button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub bbiDelete_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs)

    End Sub
    ''' <summary>
    ''' Insert contact category operations through btnCategoryInsert button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCategoryInsert_Click(sender As Object, e As RoutedEventArgs)
        ClientContactCategoryInsert()
    End Sub
    ''' <summary>
    ''' Calls MaintainClientContactCategories dialog
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClientContactCategoryInsert()
        ' Runs before the dialog so the shared table has its columns and, when the grid shows
        ' rows, refers to the grid's own table.
        BuildDataTable()
        ' The dialog receives the current contact number, which is 0 for a contact not yet saved,
        ' and the first name as typed.
        Dim oFindDlg As New MaintainClientContactCategories(ContactNumber, Me.txtFirstName.Text)
        ' ShowDialog returns a nullable Boolean; only True rebinds the grid to the shared table.
        If oFindDlg.ShowDialog Then
            Me.dxgContactCategories.ItemsSource = dtContactCategories
        End If
    End Sub
    ''' <summary>
    ''' Modify existing contact category operations through ClientContactCategoriesChange btnCategoryChange
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCategoryChange_Click(sender As Object, e As RoutedEventArgs)
        Try
            ClientContactCategoriesChange()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Calls MaintainClientContactCategories dialog
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClientContactCategoriesChange()
        ' With no visible rows, nothing happens.
        If dxgContactCategories.VisibleRowCount > 0 Then
            ' Takes the first selected row. Every value is copied as text, including Date through
            ' ToString, and all are passed to the change dialog.
            Dim oRow As DataRowView = CType(Me.dxgContactCategories.SelectedItems(0), DataRowView)
            Dim CTCode As String = oRow("CTCode").ToString
            Dim CCode As String = oRow("CCode").ToString
            Dim CCategoryDate As String = oRow("Date").ToString
            Dim Prompt1 As String = oRow("Prompt1").ToString
            Dim Prompt2 As String = oRow("Prompt2").ToString
            Dim Prompt3 As String = oRow("Prompt3").ToString
            Dim Prompt4 As String = oRow("Prompt4").ToString
            Dim Prompt5 As String = oRow("Prompt5").ToString
            Dim Prompt6 As String = oRow("Prompt6").ToString
            Dim Prompt7 As String = oRow("Prompt7").ToString
            Dim Prompt8 As String = oRow("Prompt8").ToString
            Dim Prompt9 As String = oRow("Prompt9").ToString
            Dim Prompt10 As String = oRow("Prompt10").ToString
            Dim RowNumber As String = oRow("RowNumber").ToString

            Dim oChangeDlg As MaintainClientContactCategories
            ' Called after the row values are read, so the dialog works on the same table instance
            ' the grid shows.
            BuildDataTable()
            oChangeDlg = New MaintainClientContactCategories(ContactNumber, Me.txtFirstName.Text, CTCode, CCode, CCategoryDate, Prompt1, Prompt2, Prompt3,
                                                                 Prompt4, Prompt5, Prompt6, Prompt7, Prompt8,
                                                                 Prompt9, Prompt10, RowNumber)

            ' Only an accepted dialog rebinds the grid; a cancelled one leaves it as it was.
            If oChangeDlg.ShowDialog() Then
                Me.dxgContactCategories.ItemsSource = dtContactCategories
            End If
        End If


    End Sub
    ''' <summary>
    ''' Modify existing contact category operations through btnCategoryDelete button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnCategoryDelete_Click(sender As Object, e As RoutedEventArgs)

    End Sub
    ''' <summary>
    ''' Builds data table with contact category columns
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BuildDataTable()
        ' Because the table is Shared, the columns are added once per process. Date is typed
        ' DateTime, and every other column uses the default string type.
        If dtContactCategories.Columns.Count = 0 Then
            dtContactCategories.Columns.Add("CTCode")
            dtContactCategories.Columns.Add("CTDescription")
            dtContactCategories.Columns.Add("CCode")
            dtContactCategories.Columns.Add("CDescription")
            dtContactCategories.Columns.Add("Date", Type.GetType("System.DateTime"))
            dtContactCategories.Columns.Add("Prompt1")
            dtContactCategories.Columns.Add("Prompt2")
            dtContactCategories.Columns.Add("Prompt3")
            dtContactCategories.Columns.Add("Prompt4")
            dtContactCategories.Columns.Add("Prompt5")
            dtContactCategories.Columns.Add("Prompt6")
            dtContactCategories.Columns.Add("Prompt7")
            dtContactCategories.Columns.Add("Prompt8")
            dtContactCategories.Columns.Add("Prompt9")
            dtContactCategories.Columns.Add("Prompt10")
            dtContactCategories.Columns.Add("ContactNum")
            dtContactCategories.Columns.Add("RowNumber")
            dtContactCategories.Columns.Add("CatId")
        End If
        If dxgContactCategories.VisibleRowCount > 0 Then


            ' When the grid shows rows, the shared field is replaced by the grid's source table,
            ' so the dialogs and the grid then share one instance.
            dtContactCategories = dxgContactCategories.ItemsSource
        End If
    End Sub
    ''' <summary>
    ''' Save contact category details into table
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveClientContactCategories()
        Dim oRow As DataRowView
        ' The loop covers every row of the grid's source, including rows hidden by the search filter.
        Dim dvCategories As DataView = CType(dxgContactCategories.ItemsSource, DataTable).DefaultView
        ' An empty view gives -1, so the loop does not run and nothing is sent.
        Dim rowcount As Integer = dvCategories.Count - 1
        Dim currentRow As Integer
        Try
            For currentRow = 0 To rowcount
                oRow = dvCategories(currentRow)
                ' @Date is DBNull when the cell's text is empty; otherwise only the date part is
                ' sent and the time of day is dropped. The other values go through as the row
                ' holds them.
                Dim oParams() As System.Data.OleDb.OleDbParameter = {
                       New OleDbParameter("@CatId", oRow("CatId")),
                       New OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode),
                       New OleDbParameter("@CTCode", oRow("CTCode")),
                       New OleDbParameter("@CCode", oRow("CCode")),
                      New OleDbParameter("@Date", If(oRow("Date").ToString() = "", DBNull.Value, Convert.ToDateTime(oRow("Date")).Date)),
                   New OleDbParameter("@Prompt1", oRow("Prompt1")),
                   New OleDbParameter("@Prompt2", oRow("Prompt2")),
                   New OleDbParameter("@Prompt3", oRow("Prompt3")),
                   New OleDbParameter("@Prompt4", oRow("Prompt4")),
                   New OleDbParameter("@Prompt5", oRow("Prompt5")),
                   New OleDbParameter("@Prompt6", oRow("Prompt6")),
                   New OleDbParameter("@Prompt7", oRow("Prompt7")),
                   New OleDbParameter("@Prompt8", oRow("Prompt8")),
                   New OleDbParameter("@Prompt9", oRow("Prompt9")),
                   New OleDbParameter("@Prompt10", oRow("Prompt10")),
                New OleDbParameter("@ContactNum", If(Me.isEdit = True, Me.ContactNumber, Me.ContactNumber))}
                ' One statement runs per row. An exception on any row ends the loop with a
                ' message, and the rows after it are not sent.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONUpdateContactCategories"), oParams, True)
            Next
        Catch ex As Exception
            ShowSaveError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fetch contact categories from table 
    ''' </summary>
    ''' <param name="ClientCode"></param>
    ''' <param name="ContactNum"></param>
    ''' <remarks></remarks>
    Private Sub FetchClientCotactCategories(ByVal ClientCode As String, ByVal ContactNum As Integer)
        ' An empty result leaves the grid's previous items source in place.
        Dim dt As New DataTable
        Dim param1 As OleDbParameter
        Dim param3 As OleDbParameter
        param1 = New OleDbParameter("@ClientCode", ClientCode)
        param3 = New OleDbParameter("@ContactNum", ContactNum)
        Dim params() As OleDbParameter = {param1, param3}
        dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CONFetchClientContactCategories"), params)
        If dt.Rows.Count > 0 Then
            Me.dxgContactCategories.ItemsSource = dt
        End If

    End Sub
    ''' <summary>
    ''' Double clicking on gridview will open ClientContactCategoriesChange dialog
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub gcTVCategories_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        ' A double click behaves like the change button, opening the selected row in the change
        ' dialog.
        ClientContactCategoriesChange()
    End Sub
#End Region

    ''' <summary>
    ''' Runs on every change of the birth date. A later date of death is checked first, then a later
    ''' marriage date, and the label is cleared when both pass.
    ''' </summary>
    Private Sub ddDOB_EditValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateOfBirthPicker.EditValueChanged
        If DateOfBirthPicker.EditValue IsNot Nothing Then
            If DateOfBirthPicker.EditValue.ToString().Count <> 22 Then
                If DateOfDeathPicker.EditValue IsNot Nothing AndAlso DateOfBirthPicker.EditValue > DateOfDeathPicker.EditValue Then
                    lblError.Content = ResCode.GetResourceString("DeathDate")
                ElseIf ddMarriageDate.EditValue IsNot Nothing AndAlso DateOfBirthPicker.EditValue > ddMarriageDate.EditValue Then
                    lblError.Content = ResCode.GetResourceString("MarriageDate")
                Else
                    lblError.Content = ""
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The date of death is compared with the birth date first, then with the marriage date, and
    ''' the label is cleared when both pass.
    ''' </summary>
    Private Sub ddDOD_EditValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateOfDeathPicker.EditValueChanged
        If DateOfDeathPicker.EditValue IsNot Nothing Then
            If DateOfDeathPicker.EditValue.ToString().Count <> 22 Then
                If DateOfBirthPicker.EditValue > DateOfDeathPicker.EditValue Then
                    lblError.Content = ResCode.GetResourceString("DeathDate")
                ElseIf ddMarriageDate.EditValue > DateOfDeathPicker.EditValue Then
                    lblError.Content = ResCode.GetResourceString("MarriageDeathDate")
                Else
                    lblError.Content = ""
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The marriage date is compared with the birth date first, then with the date of death when
    ''' one is set, and the label is cleared when both pass.
    ''' </summary>
    Private Sub ddMarriageDate_EditValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddMarriageDate.EditValueChanged
        If ddMarriageDate.EditValue IsNot Nothing Then
            If ddMarriageDate.EditValue.ToString().Count <> 22 Then
                If DateOfBirthPicker.EditValue > ddMarriageDate.EditValue Then
                    lblError.Content = ResCode.GetResourceString("MarriageDate")
                ElseIf DateOfDeathPicker.EditValue IsNot Nothing AndAlso ddMarriageDate.EditValue > DateOfDeathPicker.EditValue Then
                    lblError.Content = ResCode.GetResourceString("MarriageDeathDate")
                Else
                    lblError.Content = ""
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs the exception first, then shows its message as a warning with a single OK button.
    ''' </summary>
    Private Sub ShowSaveError(ByVal ex As Exception)
        Application.LogHandledError(ex)
        Dim list As New List(Of String)
        list.Add(GetResourceString("OkButton"))
        Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, list, Nothing, 1)
    End Sub

    Private WithEvents m_oME As Window

End Class
