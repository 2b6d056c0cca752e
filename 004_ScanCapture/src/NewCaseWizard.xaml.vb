' Walks the user through opening a new matter, either for a client picked from a grid or for a new
' client entered along the way, and writes both to the database through stored procedures called
' via KHData. When the window loads, one multi-table dataset fills every list, label and setting.
' btnNext and btnPrevious then move through seven pages by index, enabling only the target page
' and validating the page being left. Flags set at load time (auto-numbering, required fee, date
' and branch, matter code display) steer later validation and code generation. Finish saves the
' contact if needed, then the matter, then each custom field value collected from the case plan
' grid.
Imports DevExpress.Xpf.Grid
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports EvlavelData
Imports System.Windows.Input
Imports KHCommonControls
Imports ComponentLogon
Imports System.Drawing


Public Class NewCaseWizard

#Region "Global Variables"

    Dim dtdiary As Object
    ''' <summary>
    ''' Dialog that edits one custom case field; its results are read back through shared members of
    ''' its class after it closes.
    ''' </summary>
    Private WithEvents m_oMaintainOtherCaseDetail As NewWizardOtherCaseUpdate
    ''' <summary>
    ''' Becomes "Y" when the load settings turn on client auto-numbering; the code box is then
    ''' locked, and SaveContact offers the next free number when a code clashes.
    ''' </summary>
    Dim IsAutoNumberClient As Char = "N"
    ''' <summary>
    ''' Loaded from table 16; when True, a blank matter code is allowed, and it is still sent for
    ''' checking when the code box loses focus.
    ''' </summary>
    Dim AutoNumberIfBlank As Boolean = False
    Public Property Cancelled As Boolean
    ''' <summary>
    ''' Only used as the starting value of SaveContact's output parameter.
    ''' </summary>
    Dim Result As String = ""
    ''' <summary>
    ''' Client code of a contact this dialog has already inserted, so a repeated Finish does not
    ''' insert it twice.
    ''' </summary>
    Dim SavedContactCode As String = Nothing
    ''' <summary>
    ''' Stays False until the window has loaded, so page changes before then leave the buttons
    ''' alone.
    ''' </summary>
    Dim IsControlGenerated As Boolean = False
    ''' <summary>
    ''' Custom field values edited from the case plan grid; LoadOtherCase adds the columns, and
    ''' SaveMatter writes the rows out after the matter is saved.
    ''' </summary>
    Dim dtOtherCase As New DataTable()
    ''' <summary>
    ''' Rows of the selected case plan's custom fields, bound to gvCasePlan.
    ''' </summary>
    Dim dtFetchUserVariable As New DataTable

    ''' <summary>
    ''' Loaded from table 7; makes a non-zero estimate fee mandatory on page 4.
    ''' </summary>
    Dim EstFeeRequired As Boolean = False
    Private WithEvents m_oME As Window


#End Region  'Global Variables

#Region "Form Events"
    ''' <summary>
    ''' True when the next mouse release in a fee box should select all its text; the estimate fee
    ''' and outlay budget boxes share it.
    ''' </summary>
    Dim _GotFocus As Boolean = True


#End Region

    ''' <summary>
    ''' Matter code length returned by ky_NETCheckMatterCode, kept as text and converted with CInt
    ''' when codes are padded.
    ''' </summary>
    Private _MatterLen As String
    ''' <summary>
    ''' Maximum matter number length from table 10, used as the upper bound of the matter code mask.
    ''' </summary>
    Dim MaxMatterCodeLen As String
    ''' <summary>
    ''' Cleared after a successful save, so further Finish clicks do nothing while the window
    ''' closes.
    ''' </summary>
    Dim IsClicked As Boolean = True
#Region "New"
    ''' <summary>
    ''' Loaded from table 8; makes the expected bill date mandatory on page 4.
    ''' </summary>
    Dim ExpInvoiceDateRequired As Boolean = False
    ''' <summary>
    ''' Loaded from table 14; makes a branch mandatory in ValidateMatter.
    ''' </summary>
    Dim IsBranchMandatory As Boolean = False
    ''' <summary>
    ''' Set from the ShowMatterCode setting when an existing client moves to page 3; decides whether
    ''' a blank matter code is checked when the box loses focus.
    ''' </summary>
    Dim AllowMatterCodeManual As Boolean = False
    ''' <summary>
    ''' Sets the title, lets the outlay budget box reuse the estimate fee box's select-all handlers,
    ''' and locks the options the current handler may not use.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        Me.Title = "New " + Globals.CaseMatterLabel + " Wizard"
        AddHandler txtOutlayBudget.LostFocus, AddressOf txtEstimateFee_LostFocus
        AddHandler txtOutlayBudget.PreviewMouseLeftButtonUp, AddressOf txtEstimateFee_PreviewMouseLeftButtonUp
        ' Asks whether the logged-in handler may use the New Client control group; if not, the new
        ' client option is unchecked and disabled, leaving only existing clients.
        Dim op1 As New OleDbParameter("@Handler", ComponentLogon.LogonHandler.sHandler)
        Dim op2 As New OleDbParameter("@GroupName", "New Client")
        Dim ops() = {op1, op2}
        Dim o As New KHData
        Dim AllowCLientSetup As Boolean = CBool(o.ExecuteScalar("ky_NETSPHandlerIsAuthorisedToControlGroup", ops, True))
        If Not AllowCLientSetup Then
            rbNewClient.IsChecked = False
            rbNewClient.IsEnabled = False
        End If

        ' Without AML permission the approval checkbox stays unchecked, so SaveContact sends False
        ' for @IsApproved.
        Dim can_Do_AML = Globals.CanDoAML
        If Not can_Do_AML Then
            chkIsMoneyLaundering.IsChecked = False
            chkIsMoneyLaundering.IsEnabled = False
        End If

    End Sub
#End Region

#Region "Load Combo"
    ''' <summary>
    ''' Fetches a client code for whatever prefix is in the code box when it loses focus; see
    ''' LoadClientCode.
    ''' </summary>
    Private Sub txtClientCode_LostFocus_1(sender As Object, e As RoutedEventArgs)
        LoadClientCode()
    End Sub
    Private Sub Window_Loaded_1(sender As Object, e As RoutedEventArgs)
        ' Set before LoadClientInfo so the selection handler starts managing buttons; Previous and
        ' Finish are hidden because the wizard opens on the welcome page.
        IsControlGenerated = True
        LoadClientInfo()
        btnPrevious.Visibility = Windows.Visibility.Collapsed
        btnFinish.Visibility = Windows.Visibility.Collapsed

    End Sub
#End Region

#Region "Save Button"

    Private Sub btnFinish_Click_1(sender As Object, e As RoutedEventArgs)
        ' IsClicked blocks a second save once the first one has succeeded.
        If IsClicked Then
            SaveContactandMatter()
        End If

    End Sub
#End Region

#Region "Page View"

    ''' <summary>
    ''' Sets button visibility for pages 0 to 5 and clears old errors; page 6 is handled only by
    ''' ChangeButttonVisiblity, which the Next and Previous handlers call after changing the page.
    ''' </summary>
    Private Sub pvWizard_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles pvWizard.SelectionChanged
        If IsControlGenerated Then
            If pvWizard.SelectedIndex = 0 Then
                btnPrevious.Visibility = Windows.Visibility.Collapsed
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 1 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 2 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 3 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 4 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            ElseIf pvWizard.SelectedIndex = 5 Then
                btnPrevious.Visibility = Windows.Visibility.Visible
                btnNext.Visibility = Windows.Visibility.Collapsed
                btnFinish.Visibility = Windows.Visibility.Collapsed
            End If
            ClearErrorMessage()
        End If

        ' Arriving at the new client page while Existing is selected only shows a message; nothing
        ' is blocked.
        If pvWizard.SelectedIndex = 2 Then
            If rbExistingClient.IsChecked = True Then
                ErrorDisplay("Select new " & Globals.ClientLabel & " to add " & Globals.ContactLabel)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Steps back one page, enabling the target page and disabling the current one, and mirrors the
    ''' skips that btnNext makes.
    ''' </summary>
    Private Sub btnPrevious_Click_1(sender As Object, e As RoutedEventArgs)
        ClearErrorMessage()
        If pvWizard.SelectedIndex = 1 Then
            pviWizardWelcomeScreen.IsEnabled = True
            pviWizardSelectClient.IsEnabled = False
            pvWizard.SelectedIndex = 0
            pvWizard.Header = "New " & Globals.MatterLabel & " Wizard"
        ElseIf pvWizard.SelectedIndex = 2 Then
            pviWizardSelectClient.IsEnabled = True
            pviWizardNewClient.IsEnabled = False
            pvWizard.SelectedIndex = 1
            pvWizard.Header = "New or Existing " & Globals.ClientLabel
        ElseIf pvWizard.SelectedIndex = 3 Then
            ' Existing clients skip the new client page in both directions, so from page 3 they
            ' return to page 1.
            If rbExistingClient.IsChecked = True Then
                pviWizardSelectClient.IsEnabled = True
                pviWizardNewMatter.IsEnabled = False
                pvWizard.SelectedIndex = 1
                pvWizard.Header = "New or Existing " & Globals.ClientLabel
            Else
                pviWizardNewClient.IsEnabled = True
                pviWizardNewMatter.IsEnabled = False
                pvWizard.SelectedIndex = 2
                pvWizard.Header = "Enter " & Globals.ClientLabel & " Details"
            End If

        ElseIf pvWizard.SelectedIndex = 4 Then
            pviWizardNewMatter.IsEnabled = True
            pvWizard.SelectedIndex = 3
            pviWizardEstimateFee.IsEnabled = False
            pvWizard.Header = Globals.MatterLabel & " Description"
        ElseIf pvWizard.SelectedIndex = 5 Then
            pvWizard.SelectedIndex = 4
            pviWizardUDF.IsEnabled = False
            pviWizardEstimateFee.IsEnabled = True
            pvWizard.Header = "Ref. and Estimate Fee"
        ElseIf pvWizard.SelectedIndex = 6 Then
            ' Page 5 exists only when the case plan has custom fields; without visible rows the
            ' final page returns to page 4, just as btnNext skipped page 5.
            If gvCasePlan.VisibleRowCount > 0 Then
                pviWizardUDF.IsEnabled = True
                pviWizardFinalStep.IsEnabled = False
                pvWizard.SelectedIndex = 5
                pvWizard.Header = "Other " & Globals.CaseLabel & " Details"
            Else
                pviWizardEstimateFee.IsEnabled = True
                pviWizardFinalStep.IsEnabled = False
                pvWizard.SelectedIndex = 4
                pvWizard.Header = "Estimate Fee"
            End If

        End If
        ChangeButttonVisiblity()
    End Sub

    ''' <summary>
    ''' Moves forward one page only when the current page validates; each branch disables the
    ''' current page and enables the next, so only one page can be used at a time.
    ''' </summary>
    Private Sub btnNext_Click_1(sender As Object, e As RoutedEventArgs)
        ClearErrorMessage()

        If pvWizard.SelectedIndex = 0 Then
            pviWizardWelcomeScreen.IsEnabled = False
            pviWizardSelectClient.IsEnabled = True
            pvWizard.SelectedIndex = 1
            pvWizard.Header = "New or Existing " & Globals.ClientLabel
        ElseIf pvWizard.SelectedIndex = 1 Then
            ' Checks that the client grid shows any rows, not that one is selected;
            ' FetchContactCode later reads the first selected row.
            If gvClientList.VisibleRowCount > 0 Then
                If rbExistingClient.IsChecked = True Then
                    ' DisallowNewMatter returns "True" or "False" as text and has already shown
                    ' any message, so the wizard simply stays on page 1.
                    If CBool(DisallowNewMatter()) Then
                        Exit Sub
                    End If
                    pviWizardSelectClient.IsEnabled = False
                    pviWizardNewMatter.IsEnabled = True
                    pvWizard.SelectedIndex = 3
                    pvWizard.Header = "Enter " & Globals.MatterLabel & " Description"
                    Dim oParam() As OleDbParameter
                    ReDim oParam(0)
                    ' The ShowMatterCode setting decides whether the matter code box is shown; its
                    ' first cell must be text that CBool accepts, such as True or False.
                    oParam(0) = New OleDbParameter(" @keyname", "ShowMatterCode")
                    Dim clsEVLAVEL As New KHData
                    Dim dtFillDetails As DataTable = clsEVLAVEL.FillDataTable("Ky_NETReportGetSettings", oParam, True)
                    If dtFillDetails.Rows.Count > 0 Then
                        ' Stored so txtMatterCode_LostFocus knows whether codes are typed by hand.
                        AllowMatterCodeManual = CBool(dtFillDetails.Rows(0)(0).ToString.Trim())
                        If dtFillDetails.Rows(0)(0).ToString.Trim() = "True" Then
                            Dim op1 As New OleDbParameter("@ClientCode", "")
                            Dim op2 As New OleDbParameter("@MatterCode", "")
                            ' With @MatterLen "True" the procedure returns the matter code length
                            ' instead of a code; it is kept in _MatterLen for padding.
                            Dim op3 As New OleDbParameter("@MatterLen", "True")
                            Dim op4 As OleDbParameter() = {op1, op2, op3}
                            clsEVLAVEL = New KHData
                            _MatterLen = CStr(clsEVLAVEL.ExecuteScalar("ky_NETCheckMatterCode", op4, True))
                            txtMatterCode.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                            ' The regex mask allows up to MaxMatterCodeLen digits; for example, a
                            ' value of 5 gives [0-9]{0,5}, so 12345 fits and letters are refused.
                            txtMatterCode.Mask = "[0-9]{0," & MaxMatterCodeLen & "}"
                            txtMatterCode.Text = ""
                            SpCode.Visibility = Windows.Visibility.Visible
                        Else
                            SpCode.Visibility = Windows.Visibility.Collapsed
                        End If
                    End If
                Else
                    pviWizardSelectClient.IsEnabled = False
                    pviWizardNewClient.IsEnabled = True
                    pvWizard.SelectedIndex = 2
                    pvWizard.Header = "Enter " & Globals.ClientLabel & " Details"
                End If
                lblError.Visibility = Windows.Visibility.Collapsed
            Else
                lblError.Visibility = Windows.Visibility.Visible
                lblError.Content = "Please select " & Globals.ClientLabel & " to add case."
            End If
        ElseIf pvWizard.SelectedIndex = 2 Then
            ' Focusing the code box and then the name box makes the code box lose focus, which
            ' raises its LostFocus event before the contact is validated.
            If txtClientCode.Text = String.Empty Then
                txtClientCode.Focus()
                txtClientName.Focus()
            End If
            If ValidateContact() Then
                pviWizardNewClient.IsEnabled = False
                pviWizardNewMatter.IsEnabled = True
                pvWizard.SelectedIndex = 3
                pvWizard.Header = "Enter " & Globals.MatterLabel & " Description"
                Dim oParam() As OleDbParameter
                ReDim oParam(0)
                ' Same matter code setup as the existing-client branch, except that
                ' AllowMatterCodeManual is not updated here.
                oParam(0) = New OleDbParameter(" @keyname", "ShowMatterCode")
                Dim clsEVLAVEL As New KHData
                Dim dtFillDetails As DataTable = clsEVLAVEL.FillDataTable("Ky_NETReportGetSettings", oParam, True)
                If dtFillDetails.Rows.Count > 0 Then
                    If dtFillDetails.Rows(0)(0).ToString.Trim() = "True" Then
                        Dim op1 As New OleDbParameter("@ClientCode", "")
                        Dim op2 As New OleDbParameter("@MatterCode", "")
                        Dim op3 As New OleDbParameter("@MatterLen", "True")
                        Dim op4 As OleDbParameter() = {op1, op2, op3}
                        _MatterLen = CStr(clsEVLAVEL.ExecuteScalar("ky_NETCheckMatterCode", op4, True))
                        txtMatterCode.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                        txtMatterCode.Mask = "[0-9]{0," & MaxMatterCodeLen & "}"
                        txtMatterCode.Text = ""
                        SpCode.Visibility = Windows.Visibility.Visible
                    Else
                        SpCode.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
            End If
            ' Copied even when validation fails, so page 3 shows the typed client name whenever it
            ' is reached.
            txtMatterScreenClientName.Text = txtClientName.Text
        ElseIf pvWizard.SelectedIndex = 3 Then
            If ValidateMatter() Then
                pviWizardNewMatter.IsEnabled = False
                pviWizardEstimateFee.IsEnabled = True
                pvWizard.SelectedIndex = 4
                pvWizard.Header = "Ref. and Estimate Fee"
            End If
        ElseIf pvWizard.SelectedIndex = 4 Then
            If ValidateEstimateFee() Then
                pviWizardEstimateFee.IsEnabled = False
                ' Page 5 is skipped when the selected case plan has no custom fields in
                ' gvCasePlan.
                If gvCasePlan.VisibleRowCount > 0 Then
                    pviWizardUDF.IsEnabled = True
                    pvWizard.SelectedIndex = 5
                    pvWizard.Header = "Other " & Globals.CaseLabel & " Details"
                Else
                    pviWizardEstimateFee.IsEnabled = False
                    pviWizardFinalStep.IsEnabled = True
                    pvWizard.SelectedIndex = 6
                    pvWizard.Header = "Completing Add " & Globals.ClientLabel & " / " & Globals.MatterLabel & " Wizard"
                End If
            End If

        ElseIf pvWizard.SelectedIndex = 5 Then
            ' Page 5 reuses the matter validation; a failure jumps back to page 3.
            If ValidateMatter() Then
                pviWizardUDF.IsEnabled = False
                pviWizardFinalStep.IsEnabled = True
                pvWizard.SelectedIndex = 6
                pvWizard.Header = "Completing Add " & Globals.ClientLabel & " / " & Globals.MatterLabel & " Wizard"
            End If

        End If
        ChangeButttonVisiblity()
    End Sub

#End Region

#Region "Case Plan"

    ''' <summary>
    ''' Choosing another case plan reloads its custom fields, which also decides whether page 5 is
    ''' shown.
    ''' </summary>
    Private Sub cmbCasePlan_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles cmbCasePlan.SelectedIndexChanged
        LoadCasePlan()


    End Sub

    ''' <summary>
    ''' Opens the edit dialog for the focused custom field; on OK, it shows the new value in the
    ''' grid and queues it in dtOtherCase.
    ''' </summary>
    Private Sub gvCasePlan_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gvCasePlan.MouseDoubleClick
        Dim fieldname As String
        Dim filePrefix As String
        If e.ChangedButton = MouseButton.Left Then
            ' Rows without a FILEPREFIX cannot be edited and are ignored.
            If gvCasePlan.GetFocusedRowCellValue("FILEPREFIX") Is Nothing Then
                Exit Sub
            End If
            filePrefix = CStr(gvCasePlan.GetFocusedRowCellValue("FILEPREFIX"))
            fieldname = CStr(gvCasePlan.GetFocusedRowCellValue("FIELDNAME"))

            ' The client name passed to the dialog comes from the grid for an existing client and
            ' from the name box for a new one; a DBNull value is passed as an empty string.
            If rbExistingClient.IsChecked = True Then
                m_oMaintainOtherCaseDetail = New NewWizardOtherCaseUpdate(1, CStr(gvCasePlan.GetFocusedRowCellValue("FILEPREFIX")), CStr(gvCasePlan.GetFocusedRowCellValue("FIELDNAME")), CStr(gvClientList.GetFocusedRowCellValue("Name")), txtDescription.Text, CStr(IIf(IsDBNull(gvCasePlan.GetFocusedRowCellValue("Value")), "", gvCasePlan.GetFocusedRowCellValue("Value"))))
            Else
                m_oMaintainOtherCaseDetail = New NewWizardOtherCaseUpdate(1, CStr(gvCasePlan.GetFocusedRowCellValue("FILEPREFIX")), CStr(gvCasePlan.GetFocusedRowCellValue("FIELDNAME")), txtClientName.Text, txtDescription.Text, CStr(IIf(IsDBNull(gvCasePlan.GetFocusedRowCellValue("Value")), "", gvCasePlan.GetFocusedRowCellValue("Value"))))
            End If
            m_oMaintainOtherCaseDetail.Owner = Window.GetWindow(Me)
            If m_oMaintainOtherCaseDetail.ShowDialog() = True Then
                filePrefix = CStr(gvCasePlan.GetFocusedRowCellValue("FIELDNAME"))
                ' The dialog's results sit in shared members, so they are read straight after
                ' ShowDialog returns, before another dialog can overwrite them.
                gvCasePlan.SetCellValue(gvCasePlan.View.FocusedRowHandle, "Value", NewWizardOtherCaseUpdate._SetValue)
                gvCasePlan.RefreshRow(gvCasePlan.View.FocusedRowHandle)
                ' Values are added in the column order set by LoadOtherCase; editing the same
                ' field twice appends a second row, and SaveMatter sends every row in order.
                dtOtherCase.Rows.Add(NewWizardOtherCaseUpdate._FilePrefixValue, NewWizardOtherCaseUpdate._FiledNameValue, NewWizardOtherCaseUpdate._TextValue, NewWizardOtherCaseUpdate._NumericValue, NewWizardOtherCaseUpdate._DateValue)
            End If
        End If
    End Sub

#End Region

#Region "Estimate Fee"

    Private Sub txtEstimateFee_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtEstimateFee.LostFocus
        ' Re-arms select-all for the next click after the box is left.
        _GotFocus = True
    End Sub

    ''' <summary>
    ''' The first click after focus selects the whole value, so typing replaces it; later clicks
    ''' select all again only if some text is already selected, and otherwise keep a plain caret.
    ''' </summary>
    Private Sub txtEstimateFee_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles txtEstimateFee.PreviewMouseLeftButtonUp
        If _GotFocus Then
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            _GotFocus = False
        Else
            If TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength > 0 Then
                TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            Else
                TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength = 0
            End If
        End If
    End Sub


    Private Sub txtMatterCode_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtMatterCode.LostFocus
        ' Codes of 1 to 4 characters are left-padded with zeros to _MatterLen; with _MatterLen 4,
        ' "7" becomes "0007".
        If txtMatterCode.Text.Length < 5 And txtMatterCode.Text.Length > 0 Then
            txtMatterCode.Text = txtMatterCode.Text.PadLeft(CInt(_MatterLen), "0"c)
        End If
        ' For an existing client the code is sent to ky_NETCheckMatterCode, which may replace it;
        ' a blank code is sent only when manual codes are off or AutoNumberIfBlank is set.
        If rbNewClient.IsChecked = False Then
            Dim ClientCode As String = String.Empty
            ClientCode = FetchContactCode()
            If AllowMatterCodeManual Then
                If AutoNumberIfBlank Then
                    MatterCodeGenerateorChkManualMatterCode(ClientCode)
                Else

                    If txtMatterCode.Text <> String.Empty Then
                        MatterCodeGenerateorChkManualMatterCode(ClientCode)
                    End If

                End If
            Else
                MatterCodeGenerateorChkManualMatterCode(ClientCode)
            End If
        Else
            ' For a new client no lookup is made; an all-zero code such as "0000" with _MatterLen
            ' 4 is turned into "0001".
            Dim sAutoArchive As Short = 0
            Dim sText = sAutoArchive.ToString()
            If txtMatterCode.Text = sText.PadLeft(CInt(_MatterLen), "0"c) Then
                txtMatterCode.Text = CStr(sAutoArchive + 1)
                txtMatterCode.Text = txtMatterCode.Text.PadLeft(CInt(_MatterLen), "0"c)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Validates a typed matter code or gets a generated one: the procedure's scalar result either
    ''' becomes the code or is shown as an error.
    ''' </summary>
    Private Sub MatterCodeGenerateorChkManualMatterCode(ClientCode As String)
        Dim ClientCodePrefix As String
        ClientCodePrefix = ClientCode
        Dim op1 As New OleDbParameter("@ClientCode", ClientCodePrefix)
        Dim op2 As New OleDbParameter("@MatterCode", txtMatterCode.Text)
        Dim op3 As New OleDbParameter("@MatterLen", "False")
        Dim op4 As OleDbParameter() = {op1, op2, op3}
        Dim obj As New KHData
        Dim Result As Object = obj.ExecuteScalar("ky_NETCheckMatterCode", op4, True)

        Try
            ' Dividing by 2 forces a numeric conversion. A numeric non-zero result such as "12"
            ' gives 6, so it is taken as the code; zero changes nothing; text that is not a number
            ' throws, and the catch shows it as the error and clears the code.
            If CBool(Result / 2) Then
                txtMatterCode.Text = CStr(Result)
                ErrorDisplay("")
            End If
        Catch ex As Exception
            ErrorDisplay(Result)
            txtMatterCode.Text = ""
        End Try
    End Sub
#End Region


#Region "X Button"

    Private Sub xButton_Click(sender As Object, e As RoutedEventArgs) Handles xButton.Click
        ' Closes with DialogResult False, so the caller can tell the wizard was abandoned.
        Me.DialogResult = False
        Me.Close()

    End Sub

#End Region

#Region "Case Plan Preview Mouse Down"
    Private Sub dxggvClientList_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Clicking anywhere in the client grid switches the choice to Existing client.
        rbExistingClient.IsChecked = True
    End Sub
#End Region

#Region "Sub Procedures"

    Private Sub btnClearBranch_Click(sender As Object, e As RoutedEventArgs)
        ' Empties the branch lookup; if IsBranchMandatory is set, ValidateMatter then refuses to
        ' continue.
        lkBranch.EditValue = ""
    End Sub

    '  Load Client Code

    Public Sub LoadClientCode()
        ' Asks ky_NETWizFetchContactCode for a client code built from the prefix in the code box;
        ' the procedure returns the code and an error text through sized output parameters.
        Dim strResult As String = ""
        Dim strError As String = ""
        Dim outputParamResult As New OleDbParameter("@Result", strResult)
        Dim outputParamError As New OleDbParameter("@Error", strError)
        Try
            Dim op1 As New OleDbParameter("@ClientCodePrefix", txtClientCode.Text)
            Dim ops() = {op1, outputParamResult, outputParamError}
            ' Output sizes of 8 and 100 cap the returned code and error text.
            outputParamResult.Size = 8
            outputParamResult.Direction = ParameterDirection.Output
            outputParamError.Size = 100
            outputParamError.Direction = ParameterDirection.Output
            Dim obj As New KHData
            obj.ExecuteNonQuery("ky_NETWizFetchContactCode", ops, True)
            strResult = CStr(outputParamResult.Value)
            strError = CStr(outputParamError.Value)
            ' An error text longer than one character clears the code; otherwise the returned code
            ' is shown in upper case. Any error text other than "0" is put in the error label, so
            ' "0" keeps the code and leaves the label alone.
            If strError.Length > 1 Then
                txtClientCode.Text = ""
            Else
                txtClientCode.Text = strResult.ToUpper
            End If
            If strError <> "0" Then
                lblError.Visibility = Windows.Visibility.Visible
                lblError.Content = strError
            End If
        Catch ex As Exception
            ' Failures are reported and logged, and the code box keeps its earlier text.
            MessageBox.Show("Error during loading " & Globals.ClientLabel & " code", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim error_ As New ErrorLog
            error_.LogError(ex)
        End Try

    End Sub

    'Load other case details
    Public Sub LoadOtherCase()

        ' Defines the columns that gvCasePlan_MouseDoubleClick fills by position and SaveMatter
        ' reads by name; it runs once from LoadClientInfo, since adding the same column names
        ' again raises an exception.
        dtOtherCase.Columns.Add("FilePrefixValue", GetType(String))
        dtOtherCase.Columns.Add("FileName", GetType(String))
        dtOtherCase.Columns.Add("TextValue", GetType(String))
        dtOtherCase.Columns.Add("NumericValue", GetType(Integer))
        dtOtherCase.Columns.Add("DateValue", GetType(String))

    End Sub

    ' Load Client Info

    Public Sub LoadClientInfo()

        ' Tables are read by fixed index: 0 clients, 1 fee earners, 2 partners, 3 departments, 4
        ' work types, 5 case plans, 6 reference prompts and the auto-number flag, 7 to 10, 14 and
        ' 16 settings, 11 to 13 branches, default branch and secretaries, 15 file colours.
        Dim dsFillTables As New DataSet
        Try
            Dim obj As New KHData
            Dim op1 As New OleDbParameter("@LoginHandlerCode", ComponentLogon.LogonHandler.sHandler)
            Dim ops() = {op1}

            dsFillTables = obj.FillDataSet("ky_NETWizFetchMatterWizardData", ops, True)

            ' A table with no rows leaves its control's source as it was.
            If dsFillTables.Tables.Count > 0 Then
                If dsFillTables.Tables(0).Rows.Count > 0 Then
                    gvClientList.ItemsSource = dsFillTables.Tables(0)
                End If
                If dsFillTables.Tables(1).Rows.Count > 0 Then
                    cmbFeeEarner.ItemsSource = dsFillTables.Tables(1)
                    cmbClientFeeEarner.ItemsSource = dsFillTables.Tables(1)
                End If
                If dsFillTables.Tables(2).Rows.Count > 0 Then
                    cmbPartner.ItemsSource = dsFillTables.Tables(2)
                End If
                If dsFillTables.Tables(3).Rows.Count > 0 Then
                    cmbDepartment.ItemsSource = dsFillTables.Tables(3)
                End If
                If dsFillTables.Tables(4).Rows.Count > 0 Then
                    cmbWorkType.ItemsSource = dsFillTables.Tables(4)
                End If
                If dsFillTables.Tables(5).Rows.Count > 0 Then
                    cmbCasePlan.ItemsSource = dsFillTables.Tables(5)
                End If
                If dsFillTables.Tables(6).Rows.Count > 0 Then
                    ' A blank prompt falls back to REF 1, REF 2, REF 3 or Your Ref, and each box's
                    ' empty-state hint reuses the label text.
                    lblFileReference.Content = IIf(String.IsNullOrEmpty(dsFillTables.Tables(6).Rows(0)("UserPrompt1").ToString.Trim()), "REF 1", dsFillTables.Tables(6).Rows(0)("UserPrompt1").ToString())
                    txtFileReference.NullText = "Enter " & lblFileReference.Content.ToString()
                    lblUserReference2.Content = IIf(String.IsNullOrEmpty(dsFillTables.Tables(6).Rows(0)("UserPrompt2").ToString.Trim()), "REF 2", dsFillTables.Tables(6).Rows(0)("UserPrompt2").ToString())
                    txtUserReference2.NullText = "Enter " & lblUserReference2.Content.ToString()
                    lblUserReference3.Content = IIf(String.IsNullOrEmpty(dsFillTables.Tables(6).Rows(0)("UserPrompt3").ToString.Trim()), "REF 3", dsFillTables.Tables(6).Rows(0)("UserPrompt3").ToString())
                    txtUserReference3.NullText = "Enter " & lblUserReference3.Content.ToString()
                    lblYourReference.Content = IIf(String.IsNullOrEmpty(dsFillTables.Tables(6).Rows(0)("YourRef").ToString.Trim()), "Your Ref", dsFillTables.Tables(6).Rows(0)("YourRef").ToString())
                    txtYourReference.NullText = "Enter " & lblYourReference.Content.ToString()
                End If

                ' Column index 3 of table 6 set to Y turns on client auto-numbering: the code box
                ' is locked and a code is fetched at once.
                If dsFillTables.Tables(6).Rows.Count > 0 AndAlso dsFillTables.Tables(6).Rows(0).Item(3).ToString() = "Y" Then
                    IsAutoNumberClient = "Y"
                    txtClientCode.IsEnabled = False
                    LoadClientCode()
                End If

                If dsFillTables.Tables(7).Rows.Count > 0 Then
                    ' The setting arrives as text parsed by CBool; it also shows or hides the
                    ' required-field marker label.
                    EstFeeRequired = CBool(dsFillTables.Tables(7).Rows(0)("EstFeeRequiredMatterSetup").ToString())
                    If EstFeeRequired Then
                        lblEstimateFee.Visibility = Visibility.Visible
                    Else
                        lblEstimateFee.Visibility = Visibility.Collapsed
                    End If
                End If
                If dsFillTables.Tables(8).Rows.Count > 0 Then
                    ExpInvoiceDateRequired = CBool(dsFillTables.Tables(8).Rows(0)("ExpInvoiceDateRequiredAtMatterSetup").ToString())
                    If ExpInvoiceDateRequired Then
                        lblExpInvoiceDate.Visibility = Visibility.Visible
                    Else
                        lblExpInvoiceDate.Visibility = Visibility.Collapsed
                    End If
                End If
                Dim contactMaxlength As Integer
                Dim ContactPattern As String

                If dsFillTables.Tables(9).Rows.Count > 0 Then
                    ' Caps the client code length and masks it to letters, digits and spaces;
                    ' MaxCLCode 8 gives [a-zA-Z0-9 ]{0,8}.
                    contactMaxlength = CInt(dsFillTables.Tables(9).Rows(0)("MaxCLCode").ToString())
                    txtClientCode.MaxLength = contactMaxlength
                    ContactPattern = "[a-zA-Z0-9 ]{0," & txtClientCode.MaxLength.ToString() & "}"
                    txtClientCode.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                    txtClientCode.Mask = ContactPattern
                End If
                If dsFillTables.Tables(10).Rows.Count > 0 Then
                    MaxMatterCodeLen = dsFillTables.Tables(10).Rows(0)("MaxMatNum").ToString()

                End If

                If dsFillTables.Tables(11).Rows.Count > 0 Then ' Add Branch For Client Details
                    lkBranch.ItemsSource = dsFillTables.Tables(11)
                    ' The branch-required flag from table 14 is read only when branches exist;
                    ' with no branches it stays False.
                    IsBranchMandatory = CBool(dsFillTables.Tables(14).Rows(0)(0).ToString())
                    If IsBranchMandatory Then
                        lblBranch.Visibility = Visibility.Visible
                    Else
                        lblBranch.Visibility = Visibility.Collapsed
                    End If
                    If dsFillTables.Tables(12).Rows.Count > 0 Then
                        ' Preselects the default branch from table 12.
                        lkBranch.EditValue = IIf(dsFillTables.Tables(12).Rows(0)("Branch") Is Nothing, "", dsFillTables.Tables(12).Rows(0)("Branch").ToString().Trim())
                    End If
                End If
                ' Decides in ValidateMatter and txtMatterCode_LostFocus whether a blank matter
                ' code is accepted.
                AutoNumberIfBlank = CBool(dsFillTables.Tables(16).Rows(0)("AutoNumberIfBlank").ToString())
                If dsFillTables.Tables(13).Rows.Count > 0 Then ' Add Secratary
                    lkSecretary.ItemsSource = dsFillTables.Tables(13)
                End If
                If dsFillTables.Tables(15).Rows.Count > 0 Then
                    ' Adds a text colour code and an ARGB integer to each file colour row so the
                    ' lookup can show them; a null RGBColour is passed to Globals.GetColour as -1.
                    dsFillTables.Tables(15).Columns.Add("BackgroundColour", Type.GetType("System.String"))
                    dsFillTables.Tables(15).Columns.Add("BackgroundColourInt", Type.GetType("System.Int32"))
                    For Each row As Object In dsFillTables.Tables(15).Rows
                        Dim iColorInt As Integer
                        If IsDBNull(row.Item("RGBColour")) Then
                            iColorInt = -1
                        Else
                            iColorInt = CInt(row.Item("RGBColour"))
                        End If
                        Dim clrColour As Color
                        clrColour = Globals.GetColour(CStr(row.item("FileDescription")), iColorInt)
                        row.item("BackgroundColour") = Globals.GetColourCode(clrColour)

                        clrColour = Globals.GetColour(CStr(row.item("FileDescription")), iColorInt)
                        row.Item("BackgroundColourInt") = clrColour.ToArgb
                    Next
                    lkFileColour.ItemsSource = dsFillTables.Tables(15)
                End If
            End If
            ' Runs after the tables load, so dtOtherCase has its columns before any custom field
            ' is edited; an exception earlier in the load skips it.
            LoadOtherCase()
        Catch ex As Exception
            MessageBox.Show("Error during loading " & Globals.ClientLabel & " info", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim error_ As New ErrorLog
            error_.LogError(ex)
        End Try

    End Sub


    '  Click finish button

    Public Sub SaveContactandMatter()
        ' Existing clients need only the matter saved; new clients need the contact too. On
        ' success, the busy state is set, IsClicked blocks repeats and the window closes.
        Try
            ' Lets pending window messages run before the database calls start.
            System.Windows.Forms.Application.DoEvents()
            ' IsChecked is nullable; an unchecked or null state takes the new-client path.
            If rbExistingClient.IsChecked Then
                If ValidateMatter() Then
                    If CBool(SaveMatter()) Then
                        System.Windows.Forms.Application.DoEvents()
                        BusyOrNot.SetBusy()
                        IsClicked = False
                        CloseWizard()

                    End If
                End If
            Else
                ' AndAlso keeps this order: the contact is written only after both validations
                ' pass. SaveMatter runs only when ky_NETWizInsertNewContact reports 1, or when the
                ' contact with this code was already written by an earlier Finish click.
                If ValidateContact() = True AndAlso ValidateMatter() AndAlso (txtClientCode.Text = SavedContactCode OrElse CStr(SaveContact()) = 1) Then
                    ' Once set, a Finish after a failed SaveMatter reuses this contact instead of
                    ' inserting it again; changing the code box makes the next Finish insert a new
                    ' contact.
                    SavedContactCode = txtClientCode.Text
                    If CBool(SaveMatter()) Then
                        System.Windows.Forms.Application.DoEvents()
                        BusyOrNot.SetBusy()
                        IsClicked = False
                        CloseWizard()
                    End If
                End If
            End If


        Catch ex As Exception
            ' Any exception, including from SaveContact or SaveMatter, is shown and logged, and
            ' the window stays open for another try.
            MessageBox.Show("Error during saving " & Globals.ClientLabel & " & " & Globals.MatterLabel & "", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim error_ As New ErrorLog
            error_.LogError(ex)
        End Try
    End Sub

    'Save Contact

    Function SaveContact() As Integer
        ' Inserts the new contact through ky_NETWizInsertNewContact and returns the integer status
        ' from the @Result output; the caller goes on only when it is 1.
        Dim res As New OleDbParameter("@Result", Result)
        Dim ops() As OleDbParameter =
            {
            New OleDbParameter("@Code", txtClientCode.Text),
            New OleDbParameter("@Name", txtClientName.Text),
            New OleDbParameter("@Address", txtAddress.Text),
            New OleDbParameter("@Salut", txtSalutation.Text),
            New OleDbParameter("@Tel", txtTelephone.Text),
            New OleDbParameter("@Mobile", txtMobile.Text),
            New OleDbParameter("@Fax", txtFax.Text),
            New OleDbParameter("@Email", txtEmail.Text),
            New OleDbParameter("@FeeEarner", IIf(cmbClientFeeEarner.EditValue Is Nothing, "", cmbClientFeeEarner.EditValue)),
            New OleDbParameter("@IsApproved", chkIsMoneyLaundering.IsChecked),
            New OleDbParameter("@SecondaryEmail", txtSecondaryEmail.Text),
            New OleDbParameter("@RSINo", txtContactPPSNo.Text),
             New OleDbParameter("@LoginCode", ComponentLogon.LogonHandler.sHandler),
            res}
        res.Size = 8
        res.Direction = ParameterDirection.Output
        Dim oResult As New KHData
        Dim iResult As Integer
        oResult.ExecuteNonQuery("ky_NETWizInsertNewContact", ops, True)
        iResult = CInt(res.Value.ToString())
        ' Status 2 means the code is taken. With auto-numbering the user can take the next code,
        ' which LoadClientCode puts in the box before Finish is re-enabled; otherwise the user is
        ' told to change the code. Either way 2 is returned and no matter is saved.
        If iResult = 2 Then
            If IsAutoNumberClient = "Y" Then
                Select Case MessageBox.Show("Another user has already created a " & Globals.ClientLabel & " with the code " & txtClientCode.Text & ". Would you like to take the next available number ?", "Error", MessageBoxButton.YesNo)
                    Case MessageBoxResult.Yes
                        LoadClientCode()
                        btnFinish.IsEnabled = True
                End Select
            Else
                MessageBox.Show("Another user has already created a " & Globals.ClientLabel & " with the code " & txtClientCode.Text & ". We recommend you step back to the " & Globals.ClientLabel & " information on the wizard and amend the " & Globals.ClientLabel & " code.", "Error")
            End If
        End If
        Return iResult
    End Function

    'Save Matter

    Function SaveMatter() As Object
        ' Inserts the matter and then its custom field values; returns False, typed as Object,
        ' when no code can be generated or no case code comes back.
        Dim result As Boolean = True
        Dim obj As New KHData
        Dim ClientCode As String
        Dim CaseCode As String = String.Empty
        Dim op1 As New OleDbParameter("Result", CaseCode)
        ' Existing clients get the code as converted by FetchContactCode; new clients use the code
        ' just saved from the box.
        If rbExistingClient.IsChecked Then
            ClientCode = FetchContactCode()
        Else
            'get client code from the textbox.
            ClientCode = txtClientCode.Text
        End If
        ' A blank code is replaced by one generated by ky_NETCheckMatterCode with @MatterLen
        ' "False"; a result of 0000 is treated as the limit being reached and stops the save
        ' before any insert.
        If txtMatterCode.Text = "" Then

            Dim oParam1() As OleDbParameter
            ReDim oParam1(2)
            oParam1(0) = New OleDbParameter("@ClientCode", ClientCode)
            oParam1(1) = New OleDbParameter("@MatterCode", txtMatterCode.Text)
            oParam1(2) = New OleDbParameter("@MatterLen", "False")
            obj = New KHData

            ' The generated code overwrites the box, so the user sees the code that was used.
            txtMatterCode.Text = CStr(obj.ExecuteScalar("ky_NETCheckMatterCode", oParam1, True))
            If txtMatterCode.Text = "0000" Then
                MessageBox.Show(Globals.MatterLabel & " Code exceeds the limit!")
                txtMatterCode.Text = ""
                result = False
                Return result
            End If
        End If
        Dim OutputParam As New OleDbParameter("@ResultFECode", "")
        ' A blank estimate fee and outlay budget are sent as 0.0; a blank expected date is sent as
        ' DBNull and a filled one as yyyyMMdd text; the money laundering values come from
        ' GetSAMValue lookups.
        Dim ops() As OleDbParameter =
          {
          New OleDbParameter("@ClientCode", ClientCode),
          New OleDbParameter("@MatterCode1", txtMatterCode.Text.Trim()),
          New OleDbParameter("@Description", txtDescription.Text),
          New OleDbParameter("@FeeEarnerCode", cmbFeeEarner.EditValue.ToString()),
          New OleDbParameter("@PartnerCode", cmbPartner.EditValue.ToString()),
          New OleDbParameter("@DepartmentCode", cmbDepartment.EditValue.ToString()),
          New OleDbParameter("@WorkType", cmbWorkType.EditValue.ToString()),
          New OleDbParameter("@CasePlan", cmbCasePlan.EditValue.ToString()),
          New OleDbParameter("@OldReference", txtOldReference.Text),
          New OleDbParameter("@YourReference", txtYourReference.Text),
          New OleDbParameter("@FileReference", txtFileReference.Text),
          New OleDbParameter("@UserReference2", txtUserReference2.Text),
          New OleDbParameter("@UserReference3", txtUserReference3.Text),
          New OleDbParameter("@LoginCode", ComponentLogon.LogonHandler.sHandler),
          New OleDbParameter("@EstimateFee", IIf(txtEstimateFee.Text = "", 0.0, txtEstimateFee.Text)),
          New OleDbParameter("@ExpectedDate", IIf(deExpectedDate.Text = "", DBNull.Value, deExpectedDate.DateTime.ToString("yyyyMMdd"))),
          New OleDbParameter("@OutlayBudget", IIf(txtOutlayBudget.Text = "", 0.0, txtOutlayBudget.Text)),
          New OleDbParameter("@IsFixedFee", chkFixedFee.IsChecked.GetValueOrDefault()),
            New OleDbParameter("@MoneyLaunderingCheck", obj.GetSAMValue("Money Laundering", "MoneyLaunderingCheck")),
            New OleDbParameter("@MLDept", obj.GetSAMValue("Money Laundering", "Dept")),
            New OleDbParameter("@MLFeeEarner", obj.GetSAMValue("Money Laundering", "FeeEarner")),
            New OleDbParameter("@MLWorkType", obj.GetSAMValue("Money Laundering", "WorkType")),
            New OleDbParameter("@MLCasePlan", obj.GetSAMValue("Money Laundering", "CasePlan")),
            New OleDbParameter("@Branch", If(lkBranch.EditValue Is Nothing, "", lkBranch.EditValue.ToString())),
            New OleDbParameter("@Secretary", If(lkSecretary.EditValue Is Nothing, "", lkSecretary.EditValue.ToString())),
            New OleDbParameter("@FileColour", If(lkFileColour.EditValue Is Nothing, "", lkFileColour.EditValue.ToString())),
          New OleDbParameter("@BillingMatter", "OldMatter"),
          op1,
          OutputParam
          }
        ' Variable-length output parameters need a size before the call; @Result returns the new
        ' case code, up to 20 characters.
        op1.Direction = ParameterDirection.Output
        op1.Size = 20
        OutputParam.Direction = ParameterDirection.Output
        OutputParam.Size = 500

        obj.ExecuteScalar("[dbo].[ky_NETWizInsertNewMatter]", ops, True)
        CaseCode = CStr(op1.Value)
        If CaseCode Is Nothing Then
            result = False
            ErrorDisplay("Error Occurred")
        Else
            ' The case code and description are stored as the handler's last scan capture matter
            ' and details only when a code came back.
            UpdateUserSettings("ScanCaptureCaseMatter", CaseCode)
            UpdateUserSettings("ScanCaptureCaseDetails", txtDescription.Text)
        End If

        Dim Val As Integer
        ' Each queued custom field becomes one ky_NETOtherCaseDetailsUpdate call against the new
        ' case; blank text fields are sent as empty strings and a blank date as today's date.
        For Each row As DataRow In dtOtherCase.Rows
            Dim outPutResult As New OleDbParameter("@Result", Val)
            Dim strValue As OleDbParameter() =
                {
                New OleDbParameter("@CaseCode", CaseCode),
                New OleDbParameter("@FILEPREFIX", If(String.IsNullOrEmpty(CStr(row("FilePrefixValue"))), "", row("FilePrefixValue").ToString.Trim())),
                New OleDbParameter("@FIELDNAME", If(String.IsNullOrEmpty(CStr(row("FileName"))), "", row("FileName").ToString.Trim())),
                New OleDbParameter("@Text", If(String.IsNullOrEmpty(CStr(row("TextValue"))), "", row("TextValue").ToString.Trim())),
                New OleDbParameter("@Number", If(String.IsNullOrEmpty(CStr(row("NumericValue"))), "", row("NumericValue").ToString.Trim())),
                New OleDbParameter("@Date", If(Not String.IsNullOrEmpty(CStr(row("DateValue"))), row("DateValue").ToString(), Now.Date.ToString())),
                outPutResult
                }

            outPutResult.Direction = ParameterDirection.Output
            obj.ExecuteNonQuery("ky_NETOtherCaseDetailsUpdate", strValue, True)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Saves one setting for the current handler; any failure is swallowed, so it never stops the
    ''' matter save.
    ''' </summary>
    Private Sub UpdateUserSettings(ByVal key As String, ByVal value As String)


        Try
            Dim obj As New KHData
            Dim ops() As OleDbParameter =
                {
                    New OleDbParameter(" @Handler", ComponentLogon.LogonHandler.sHandler),
                    New OleDbParameter("@key", key),
                    New OleDbParameter("@value", value)
                }

            obj.ExecuteNonQuery("Ky_NETSetUserSettings", ops, True)

        Catch ex As Exception

        End Try
    End Sub

    'Fetch toolbar contact code

    Function FetchContactCode() As String
        ' Reads the first selected client row, so a selection must exist; it also writes that
        ' client's name onto page 3 and returns the code as converted by
        ' LoadClientCodeForExistingClient.
        Dim oDV As DataRowView = CType(gvClientList.SelectedItems(0), DataRowView)
        Dim strClientCode As String = oDV.Item("Code").ToString()
        txtMatterScreenClientName.Text = oDV.Item("Name").ToString()
        strClientCode = LoadClientCodeForExistingClient(strClientCode)
        FetchContactCode = strClientCode
    End Function

    'Load client code for existing client

    Function LoadClientCodeForExistingClient(ByVal ClientCode As String) As String
        ' Converts a grid client code through KY_NETCheckClientCodeSize; a blank or whitespace
        ' result, or any exception, gives an empty string.
        Dim strContactCode As String = ""
        Dim khComp As New KHData
        Try
            Dim op1 As New OleDbParameter("@CLIENTCODE", ClientCode)
            Dim ops() = {op1}
            strContactCode = Convert.ToString(khComp.ExecuteScalar("KY_NETCheckClientCodeSize", ops, True))
            If strContactCode.Trim().Length = 0 Then
                strContactCode = String.Empty
            End If
        Catch ex As Exception
        End Try

        LoadClientCodeForExistingClient = strContactCode
    End Function
    ' Click Clear Button

    Public Sub ClearFunction()
        ' Resets the client and matter inputs to empty, selects Existing client and returns to
        ' page 0.
        rbExistingClient.IsChecked = True
        txtClientCode.Text = ""
        txtClientName.Text = ""
        txtSalutation.Text = ""
        txtAddress.Text = ""
        txtTelephone.Text = ""
        txtMobile.Text = ""
        txtEmail.Text = ""
        txtFax.Text = ""
        txtDescription.Text = ""
        cmbFeeEarner.SelectedIndex = 0
        cmbFeeEarner.EditValue = ""
        cmbPartner.EditValue = ""
        cmbCasePlan.EditValue = ""
        cmbDepartment.EditValue = ""
        cmbWorkType.EditValue = ""

        txtOldReference.Text = ""
        txtYourReference.Text = ""
        txtUserReference2.Text = ""
        txtUserReference3.Text = ""
        txtFileReference.Text = ""
        chkIsMoneyLaundering.IsChecked = False
        pvWizard.SelectedIndex = 0

    End Sub

    ' Change Button Visibility

    Public Sub ChangeButttonVisiblity()
        ' Runs after every Next and Previous click; unlike pvWizard_SelectionChanged, it keeps
        ' Next visible on page 5, and on page 6 it shows Finish and enables it.
        If pvWizard.SelectedIndex = 0 Then
            btnPrevious.Visibility = Windows.Visibility.Collapsed
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 1 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 2 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 3 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 4 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 5 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Collapsed
        ElseIf pvWizard.SelectedIndex = 6 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Collapsed
            btnFinish.Visibility = Windows.Visibility.Visible
            btnFinish.IsEnabled = True
        End If

    End Sub

    '  Display Error Message

    Public Sub ErrorDisplay(ByVal ErrorMsg As Object)
        ' Takes Object so that raw procedure results, as in
        ' MatterCodeGenerateorChkManualMatterCode, can be shown directly.
        lblError.Visibility = Visibility.Visible
        lblError.Content = ErrorMsg
    End Sub

    '  Clear Error Message

    Public Sub ClearErrorMessage()
        ' Empties and hides the error label; called on every page change.
        lblError.Content = ""
        lblError.Visibility = Visibility.Collapsed
    End Sub

    '  Validate Contact tab

    Public Function ValidateContact() As Boolean
        ' Only a new client is checked: the first missing item among code, name and fee earner is
        ' reported and focused, and the wizard returns to page 2. An existing client always
        ' passes.
        Dim returnResult As Boolean = True
        If rbNewClient.IsChecked Then
            If txtClientCode.Text = "" Then
                ErrorDisplay("Please enter " & Globals.ClientLabel & " code")
                txtClientCode.Focus()
                returnResult = False
            ElseIf txtClientName.Text = "" Then
                ErrorDisplay("Please enter the " & Globals.ClientLabel & " name")
                txtClientName.Focus()
                returnResult = False
            ElseIf cmbClientFeeEarner.EditValue Is Nothing Then
                ErrorDisplay("Please select " & SharedProc.FeeEarnerLabel)
                cmbClientFeeEarner.Focus()
                returnResult = False
            End If
            If returnResult = False Then
                If pvWizard.SelectedIndex <> 2 Then
                    pvWizard.SelectedIndex = 2
                End If
            End If
        End If


        Return returnResult
    End Function

    ' Validate Estimate Fee

    Public Function ValidateEstimateFee() As Boolean
        ' A required fee must be present and non-zero, so "0.00" is refused; the expected bill
        ' date is checked only after the fee passes, so one message shows at a time.
        Dim returnResult As Boolean = True

        If EstFeeRequired Then

            If txtEstimateFee.Text.Trim() = "" Then

                ErrorDisplay("Please enter the estimate fee")
                txtEstimateFee.Focus()
                returnResult = False
            ElseIf CType(txtEstimateFee.Text, Decimal) = 0 Then


                ErrorDisplay("Please enter the estimate fee")
                txtEstimateFee.Focus()
                returnResult = False
            End If
        End If
        If returnResult = True Then
            If ExpInvoiceDateRequired = True Then
                If deExpectedDate.Text = "" Then

                    ErrorDisplay("Please enter the expected bill")
                    deExpectedDate.Focus()
                    returnResult = False

                End If
            End If
        End If

        Return returnResult
    End Function

    ' Validate matter tab

    Public Function ValidateMatter() As Boolean
        ' Checks description, fee earner, partner, department, work type, case plan and, if
        ' mandatory, branch, stopping at the first one missing; the matter code check runs
        ' separately and can replace that message.
        Dim returnResult As Boolean = True
        If txtDescription.Text = "" Then
            ErrorDisplay("Please enter the description")
            txtDescription.Focus()
            returnResult = False
        ElseIf cmbFeeEarner.EditValue Is Nothing Then
            ErrorDisplay("Please select " & SharedProc.FeeEarnerLabel)
            cmbFeeEarner.Focus()
            returnResult = False
        ElseIf cmbPartner.EditValue Is Nothing Then
            ErrorDisplay("Please select the " & Globals.PartnerLabel)
            cmbPartner.Focus()
            returnResult = False
        ElseIf cmbDepartment.EditValue Is Nothing Then
            ErrorDisplay("Please select the department")
            cmbDepartment.Focus()
            returnResult = False
        ElseIf cmbWorkType.EditValue Is Nothing Then
            ErrorDisplay("Please select work type")
            cmbWorkType.Focus()
            returnResult = False
        ElseIf cmbCasePlan.EditValue Is Nothing Then
            ErrorDisplay("Please select case plan")
            cmbCasePlan.Focus()
            returnResult = False
        ElseIf IsBranchMandatory AndAlso String.IsNullOrEmpty(CStr(lkBranch.EditValue)) Then
            ErrorDisplay("Please select the branch.")
            lkBranch.Focus()
            returnResult = False
        End If
        ' A matter code is required only when the code box is shown and blank codes are not
        ' auto-numbered.
        If AutoNumberIfBlank = False AndAlso SpCode.Visibility = Windows.Visibility.Visible Then
            If txtMatterCode.Text = String.Empty Then
                ErrorDisplay("Please enter " & Globals.MatterLabel & " code")
                txtMatterCode.Focus()
                returnResult = False
            End If
        End If

        ' Any failure returns the user to page 3, which is why page 5 and Finish can land there.
        If returnResult = False Then
            If pvWizard.SelectedIndex <> 3 Then
                pvWizard.SelectedIndex = 3
            End If
        End If
        Return returnResult
    End Function
    ''' <summary>
    ''' Unlike xButton_Click, this closes without setting DialogResult.
    ''' </summary>
    Public Sub CloseWizard()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Fills gvCasePlan with the custom fields of the chosen case plan from ky_NETWizUDFActions;
    ''' column index 5 is made writable before binding, and an empty result unbinds the grid so page
    ''' 5 is skipped.
    ''' </summary>
    Private Sub LoadCasePlan()
        Try
            Dim obj As New KHData
            Dim ops() As OleDbParameter =
                {
                    New OleDbParameter("@CasePlan", cmbCasePlan.EditValue)
                }
            dtFetchUserVariable = obj.FillDataTable("ky_NETWizUDFActions", ops, True)
            If dtFetchUserVariable.Rows.Count > 0 Then
                dtFetchUserVariable.Columns(5).ReadOnly = False
                gvCasePlan.ItemsSource = dtFetchUserVariable
            Else
                gvCasePlan.ItemsSource = Nothing
            End If

        Catch ex As Exception
            MessageBox.Show("Error during loading " & Globals.CaseLabel & " plan", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim error_ As New ErrorLog
            error_.LogError(ex)
        End Try

    End Sub

    '   check whether new matter is allowed for blacklisted client

    Public Function DisallowNewMatter() As String
        ' Asks ky_NETFetchClientDisallowNewMatterStatus about the selected client; the @Result
        ' flag and the @WarningMsg text come back as outputs.
        Dim MessageReturnValue As String
        Dim Result As Boolean = True
        Dim WarningMsg As String = String.Empty
        Dim op1 As New OleDbParameter("@Result", Result)
        Dim op2 As New OleDbParameter("@WarningMsg", WarningMsg)
        Dim obj As New KHData
        Dim ClientCode = FetchContactCode()
        Dim ops() As OleDbParameter = {New OleDbParameter("@ClientCode", ClientCode), op1, op2}

        op1.Direction = ParameterDirection.Output
        op2.Direction = ParameterDirection.Output
        op1.Size = 10
        op2.Size = 500

        obj.ExecuteScalar("ky_NETFetchClientDisallowNewMatterStatus", ops, True)
        Result = CBool(op1.Value)
        WarningMsg = CStr(op2.Value)
        Dim Message As String = String.Empty
        If Result Then
            Message = "This " & Globals.ClientLabel & " is in blacklist, hence new " & Globals.MatterLabel & " cannot be created."
        End If
        ' A message box appears when there is a warning or the client is blacklisted; a warning is
        ' followed by a full stop and then the blacklist sentence, if there is one.
        If WarningMsg <> String.Empty Or Result Then
            MessageBox.Show(WarningMsg + IIf(WarningMsg <> String.Empty, ".", "") + Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        ' Returned as "True" or "False" text, which btnNext turns back into a Boolean with CBool.
        MessageReturnValue = CStr(Result)
        Return MessageReturnValue
    End Function

    ''' <summary>
    ''' Reads a setting through ky_NETGetSettings and returns bDefault unless a non-null KeyValue is
    ''' found; 0, False and N give False, and any other value, such as Y or 1, gives True.
    ''' </summary>
    Public Shared Function GetSystemSettingsBool(ByVal Keyname As String, Optional ByVal bDefault As Boolean = False) As Boolean

        Dim dt As DataTable = Nothing
        Dim oParam() As OleDbParameter
        GetSystemSettingsBool = bDefault

        Dim clsEVLAVEL As New KHData

        Try
            ReDim oParam(0)
            oParam(0) = New OleDbParameter("@keyname", Keyname)
            dt = clsEVLAVEL.FillDataTable("ky_NETGetSettings", oParam, True)
            If Not (dt Is Nothing) AndAlso Not (dt.Rows Is Nothing) AndAlso Not (dt.Columns Is Nothing) AndAlso dt.Columns.Contains("KeyValue") AndAlso
                     dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("KeyValue")) Then

                Dim strKeyVal As String
                strKeyVal = dt.Rows(0)("KeyValue").ToString()
                If strKeyVal = "0" OrElse strKeyVal = "False" OrElse strKeyVal = "N" Then
                    GetSystemSettingsBool = False
                Else
                    GetSystemSettingsBool = True
                End If
            End If
        Catch ex As Exception
            ' On failure the default stays as the result after the error is shown and logged.
            MessageBox.Show("Error during loading " & Globals.CaseLabel & " plan", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim error_ As New ErrorLog
            error_.LogError(ex)
        Finally
            ' The table is disposed whether or not the read succeeded.
            If dt IsNot Nothing Then
                dt.Dispose()
            End If
            oParam = Nothing
        End Try
    End Function

#End Region

End Class
