' Runs a three-page wizard that moves the current matter either to a client picked from a list or
' to a new client entered on the last page. On load, LoadWizardData fills the client grid, the
' matter-code and client-code settings and the fee-earner list from one dataset, and stores the
' settings in fields that later steps read. Next and Previous switch the page, then
' ChangeButttonVisiblity sets the buttons and, on the last page, may generate the matter code at
' once. Finish uses the existing client's code, or saves a new contact first, and then calls
' MoveMatters. MoveMatters runs the move and, on success, makes the moved matter current and
' closes the window.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports DevExpress.Xpf.Grid

Imports KHCommonControls.SharedProc
Imports KHSkins.KHSkin
Imports ResCode

Partial Public Class MoveCaseWizard
    Implements IDialog


    ''' <summary>
    ''' Set from the MaxMatNum setting and kept as a string. It is converted to a number both as the
    ''' repeat limit in the matter-code mask and as the padding width, so "5" gives a mask of
    ''' "[0-9]{0,5}" and pads "42" to "00042".
    ''' </summary>
    Private MaxMatterCodeLen As String
    ''' <summary>
    ''' When True the user types the matter code on the last page. When False the box is hidden and
    ''' the code is generated. It is set from the MatManualCode setting.
    ''' </summary>
    Private ManualMatCode As Boolean = False
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Holds "Y" when client codes come from the database. In that case the client-code box is
    ''' disabled and filled by LoadClientCode, and SaveContact offers the next code when the insert
    ''' reports result 2.
    ''' </summary>
    Private IsAutoNumberClient As Char = "N"
    ''' <summary>
    ''' When True, a blank manually typed matter code is still sent to CheckMatterCode, and Finish
    ''' shows no error for the blank box.
    ''' </summary>
    Private AutoNumberIfBlank As Boolean = False

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Buttons are set for page 0 before the data loads. The loaded settings are not read until the
    ''' last page is reached.
    ''' </summary>
    Private Sub MoveCase_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded, Me.Loaded, MyClass.Loaded
        ChangeButttonVisiblity()
        LoadWizardData()
    End Sub

    ''' <summary>
    ''' These IDialog members do no work in this dialog.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Copies code, name and address from the focused grid row into the existing-client fields.
    ''' Description and fee earner come from the current matter, not from the row. txtClientCode,
    ''' filled here, is later sent by MatterCodeGenerateAndCheck and
    ''' LoadClientCodeForExistingClient.
    ''' </summary>
    Private Sub TableView_FocusedRowHandleChanged(ByVal sender As Object, ByVal e As FocusedRowHandleChangedEventArgs)
        ' If point at which the focused row is changed, then display client deatils for that client only
        If (gvClientList.VisibleRowCount > 0) Then

            txtClientCode.Text = gvClientList.GetCellValue(gvClientList.View.FocusedRowHandle, "Code")
            txtClientName.Text = gvClientList.GetCellValue(gvClientList.View.FocusedRowHandle, "Name")
            txtClientAddress.Text = gvClientList.GetCellValue(gvClientList.View.FocusedRowHandle, "Address")
            txtMatterDescription.Text = Globals.oMainWindow.moCurrentMatter.MatterDescription
            txtFeeEarner.Text = Globals.oMainWindow.moCurrentMatter.FeeEarnerName

        End If


    End Sub


    ''' <summary>
    ''' Each time the user leaves the box, the matter code is padded and checked again.
    ''' </summary>
    Private Sub txtMatterCode_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'AutoConverting the matter code to five digit code while losing focus of the control
        MatterCodeGeneration()
    End Sub

    ''' <summary>
    ''' Steps back one page from page 1 or 2; page 0 has nothing to go back to. Only the target page
    ''' item is left enabled.
    ''' </summary>
    Private Sub btnPrevious_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'Check for the previous page and make the buttuns enabled according to page view.
        If pvWizard.SelectedIndex = 1 Then
            pviWizardWelcomeScreen.IsEnabled = True
            pviWizardSelectClient.IsEnabled = False
            pviWizardFinalStep.IsEnabled = False
            pvWizard.SelectedIndex = 0
            pvWizard.Header = "Move Matter Wizard"
        ElseIf pvWizard.SelectedIndex = 2 Then
            pviWizardSelectClient.IsEnabled = True
            pviWizardFinalStep.IsEnabled = False
            pvWizard.SelectedIndex = 1
            pvWizard.Header = "Select Client"
        End If
        ' Returning to page 1 through this call also clears the matter code box.
        ChangeButttonVisiblity()

    End Sub

    ''' <summary>
    ''' Page 0 always advances. Page 1 advances only when the grid shows at least one row; otherwise
    ''' it shows the SelectClientToMove message and stays.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        'Check for the next page and make the buttuns enabled according to page view.
        If pvWizard.SelectedIndex = 0 Then
            pviWizardWelcomeScreen.IsEnabled = False
            pviWizardSelectClient.IsEnabled = True
            pviWizardFinalStep.IsEnabled = False
            pvWizard.SelectedIndex = 1
            pvWizard.Header = "Select Client"
        ElseIf pvWizard.SelectedIndex = 1 Then
            'On selection page
            'If any of the records are selected then they shall go to the next page.
            'Fetch code for the radio button.
            'Show matter code text box textboxfor existing client radio button 
            'And show label for incrementing the matter code for a client
            'Else Display it to select a client

            If gvClientList.VisibleRowCount > 0 Then

                pviWizardSelectClient.IsEnabled = False
                pviWizardWelcomeScreen.IsEnabled = False
                pviWizardFinalStep.IsEnabled = True
                pvWizard.SelectedIndex = 2
                pvWizard.Header = "Move Matter"
                txtMatterCode.Focus()

                ' The radio choice on page 1 decides whether the existing-client panel or the
                ' new-client panel is shown on the last page.
                If rbExistingClient.IsChecked = True Then
                    grdForExistingClient.Visibility = Windows.Visibility.Visible
                    grdNewClient.Visibility = Windows.Visibility.Hidden
                ElseIf rbNewClient.IsChecked = True Then
                    grdNewClient.Visibility = Windows.Visibility.Visible
                    grdForExistingClient.Visibility = Windows.Visibility.Hidden
                End If

            Else
                lblError.Content = ResCode.GetResourceString("SelectClientToMove", Globals.ClientLabel, Globals.CaseLabel)
                lblError.Visibility = Windows.Visibility.Visible
            End If
        End If
        ' When this reaches page 2 with manual coding off, the call also generates the matter
        ' code.
        ChangeButttonVisiblity()
    End Sub

    Public Sub LoadClientCode()
        Dim aParams() As OleDbParameter
        Dim p1 As OleDbParameter
        Dim p2 As OleDbParameter
        Dim oResult As String = String.Empty
        Dim oError As String = String.Empty
        p1 = New OleDbParameter("@Result", oResult)
        p2 = New OleDbParameter("@Error", oError)
        Try
            ReDim aParams(2)
            aParams(0) = New OleDbParameter("@ClientCodePrefix", txtMoveCaseClientCode.Text)
            aParams(1) = p1
            aParams(2) = p2
            p1.Size = 8
            p1.Direction = System.Data.ParameterDirection.Output
            p2.Size = 100
            p2.Direction = System.Data.ParameterDirection.Output

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizFetchContactCode"), aParams, True)
            oResult = p1.Value()
            oError = p2.Value()
            ' An error longer than one character clears the code. Otherwise the result is
            ' upper-cased, or cleared if blank; for example error "0" with result "ab12" gives
            ' "AB12" and no message.
            If oError.Length > 1 Then
                txtMoveCaseClientCode.Text = String.Empty
            Else
                If oResult.Trim.Length = 0 Then
                    txtMoveCaseClientCode.Text = String.Empty
                Else
                    txtMoveCaseClientCode.Text = oResult.ToUpper
                End If
            End If
            ' Any error value other than "0" is shown, including a one-character value that left
            ' the code in place.
            If oError <> "0" Then
                lblError.Visibility = Windows.Visibility.Visible
                lblError.Content = oError
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the existing client's code with the upper-cased value returned by
    ''' CheckClientCodeSize. Convert.ToString turns a null reply into an empty string, so a missing
    ''' reply clears the box. Finish calls it just before MoveMatters so the returned code is the
    ''' one used.
    ''' </summary>
    Public Sub LoadClientCodeForExistingClient()
        Dim aParams() As OleDbParameter
        Dim oResult As String = ""
        Try
            ReDim aParams(0)
            aParams(0) = New OleDbParameter("@CLIENTCODE", txtClientCode.Text)
            oResult = Convert.ToString(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckClientCodeSize"), aParams, True))

            If oResult.Trim.Length = 0 Then
                txtClientCode.Text = String.Empty
            Else
                txtClientCode.Text = oResult.ToUpper
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moving focus into the matter box and then onto Finish raises the box's LostFocus event
    ''' before the blank test below, which can fill in a code.
    ''' </summary>
    Private Sub btnFinish_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'To call the main method which shall process the matter in the call
        If rbExistingClient.IsChecked = True Then
            ' This condition is for existing client radio button
            If txtMatterCode.IsEnabled Then
                If (String.IsNullOrEmpty(txtMatterCode.Text)) Then
                    txtMatterCode.Focus()
                    btnFinish.Focus()
                End If
            End If

            If Not (String.IsNullOrEmpty(txtMatterCode.Text)) Then
                ErrorDisplay("")
                LoadClientCodeForExistingClient()
                MoveMatters(txtClientCode.Text, txtMatterCode.Text)
            ElseIf txtMatterCode.Text = String.Empty Then
                If txtMatterCode.IsEnabled = True Then
                    If AutoNumberIfBlank = False Then
                        ErrorDisplay(ResCode.GetResourceString("CorrectMatterCode", Globals.MatterLabel))
                        txtMatterCode.Focus()
                    End If
                Else
                    ErrorDisplay("")
                    LoadClientCodeForExistingClient()
                    MoveMatters(txtClientCode.Text, txtMatterCode.Text)
                End If
            End If

        ElseIf rbNewClient.IsChecked = True Then
            ' This condition is for new client radio button
            If ValidateMandatoryFiels() = True Then
                ' The matter code is generated only after the contact insert returns 1. The move
                ' goes ahead only if generation left a code in the box, since a failed generation
                ' clears it.
                If SaveContact() = 1 Then

                    Dim strMatterCode As String
                    strMatterCode = MatterCodeGenerationForNewClient()

                    If Not String.IsNullOrEmpty(txtMatterCode.Text) Then
                        MoveMatters(txtMoveCaseClientCode.Text, strMatterCode)
                    End If

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks CheckMatterCode for a code for the new client by passing an empty matter code, and
    ''' returns the raw reply in every case. A numeric reply other than zero, for example "00001"
    ''' (0.5 after halving), is put in the box and the error cleared. A reply of "0" leaves the box
    ''' as it was. A non-numeric reply makes CType throw and is shown as a message, with the box
    ''' cleared.
    ''' </summary>
    Function MatterCodeGenerationForNewClient() As String
        Dim sTempMatterCode As String = String.Empty
        Dim aParams(2) As OleDbParameter

        aParams(0) = New OleDbParameter("@ClientCode", txtMoveCaseClientCode.Text)
        aParams(1) = New OleDbParameter("@MatterCode", "")
        aParams(2) = New OleDbParameter("@MatterLen", "False")

        sTempMatterCode = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckMatterCode"), aParams, True)

        Try
            If (CType(sTempMatterCode, Double) / 2) <> 0 Then
                'Catching the alert message and populating in the text box
                txtMatterCode.Text = sTempMatterCode
                ErrorDisplay("")
            End If
        Catch ex As System.Exception
            ErrorDisplay(sTempMatterCode)
            txtMatterCode.Text = ""
        End Try

        Return sTempMatterCode

    End Function

    ''' <summary>
    ''' Checks client code, then name, then fee earner. It stops at the first missing one, showing
    ''' its message and focusing that control, and returns False.
    ''' </summary>
    Public Function ValidateMandatoryFiels() As Boolean
        Dim Flag As Boolean = True

        If txtMoveCaseClientCode.Text = String.Empty Then
            ErrorDisplay(ResCode.GetResourceString("EnterClientCode", Globals.ClientLabel))
            txtMoveCaseClientCode.Focus()
            Flag = False

        ElseIf txtMoveCaseClientName.Text = String.Empty Then
            ErrorDisplay(ResCode.GetResourceString("EnterName"))
            txtMoveCaseClientName.Focus()
            Flag = False

        ElseIf cmbClientFeeEarner.EditValue Is Nothing Then
            ErrorDisplay(ResCode.GetResourceString("SelectFeeEarner", FeeEarnerLabel))
            cmbClientFeeEarner.Focus()
            Flag = False

        End If

        Return Flag

    End Function

    ''' <summary>
    ''' Pads a non-empty code shorter than MaxMatterCodeLen with leading zeros, so with "5" the code
    ''' "7" becomes "00007". An empty code stays empty.
    ''' </summary>
    Private Sub MatterCodeGeneration()
        'Generating the five digit matter code if and only if matter code is blank or empty
        If txtMatterCode.Text.Length < MaxMatterCodeLen And txtMatterCode.Text.Length > 0 Then
            txtMatterCode.Text = txtMatterCode.Text.PadLeft(MaxMatterCodeLen, "0")
        End If
        'To check whether the ManualMatCode settings from system settings is true 
        'Generate code in proper format and check the code exist or not
        'If exist  display an alert message mentioning it exist
        If ManualMatCode = True Then
            'If manual code generation is true then generate the code only if the fee earner code exist
            If AutoNumberIfBlank = True Then
                MatterCodeGenerateAndCheck()
            ElseIf txtMatterCode.Text <> String.Empty Then
                MatterCodeGenerateAndCheck()
            End If
        Else
            'Fetch the matter code without the client code and with 5 character for file creation.
            MatterCodeGenerateAndCheck()
        End If

    End Sub

    ''' <summary>
    ''' Sends the existing client code and the current box text to CheckMatterCode. A numeric
    ''' non-zero reply becomes the box text. A non-numeric reply makes the division throw; it is
    ''' then shown as a message and the box is cleared.
    ''' </summary>
    Private Sub MatterCodeGenerateAndCheck()
        Dim sTempMatterCode As Object
        Dim aParams(2) As OleDbParameter

        aParams(0) = New OleDbParameter("@ClientCode", txtClientCode.Text)
        aParams(1) = New OleDbParameter("@MatterCode", txtMatterCode.Text)
        aParams(2) = New OleDbParameter("@MatterLen", "False")

        sTempMatterCode = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CheckMatterCode"), aParams, True)

        Try
            If (sTempMatterCode / 2) Then
                txtMatterCode.Text = sTempMatterCode
                ErrorDisplay("")
            End If
        Catch ex As System.Exception
            ErrorDisplay(sTempMatterCode)
            txtMatterCode.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Passing "" clears the message text but leaves the label visible.
    ''' </summary>
    Public Sub ErrorDisplay(ByVal ErrorMsg As Object)
        lblError.Visibility = Windows.Visibility.Visible
        lblError.Content = ErrorMsg
    End Sub

    Private Sub MoveMatters(ByVal ClientCode As String, ByVal MatterCode As String)
        Dim oTempMatterCodesParam As OleDbParameter
        Dim aParams(2) As OleDbParameter

        Try
            oTempMatterCodesParam = New OleDbParameter("@Result", 0)
            ReDim aParams(2)
            aParams(0) = New OleDbParameter("@FromCase", Globals.oMainWindow.moCurrentMatter.MatterCode)
            aParams(1) = New OleDbParameter("@ToCase", ClientCode & "/" & txtMatterCode.Text)
            aParams(2) = oTempMatterCodesParam
            oTempMatterCodesParam.Direction = System.Data.ParameterDirection.Output
            oTempMatterCodesParam.Size = 255

            Call DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("MoveToNewCase"), aParams, True)

            If CType(oTempMatterCodesParam.Value(), Integer) = 1 Then
                Call Globals.SetCurrentMatterAndFormFields(ClientCode & "/" & MatterCode)
                Globals.oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
                Me.Close()
            Else
                ErrorDisplay(ResCode.GetResourceString("ErrorOccurred", Globals.MatterLabel))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub LoadWizardData()
        Dim oDataSet As New DataSet
        Dim sOriginalWelcomeMessage As String = String.Empty
        Dim sOriginalSelectClientMessage As String = String.Empty
        Try
            Dim oXmlDoc As New Xml.XmlDocument
            Dim oElement As Xml.XmlElement
            oElement = oXmlDoc.CreateElement("search")
            CommonMethods.SimpleXMLAttribute(oXmlDoc, oElement, "clientcode", Globals.oMainWindow.moCurrentMatter.ClientCode)
            CommonMethods.SimpleXMLAttribute(oXmlDoc, oElement, "handler", CurrentUser.msCurrentHandler)
            oXmlDoc.AppendChild(oElement)
            Dim aParams(0) As OleDbParameter
            aParams(0) = New OleDbParameter("@ClientCode", oXmlDoc.OuterXml)
            oDataSet = DBCode.moKHD.FillDataSet(ResCode.GetSQLStatement("MoveCaseLoadData"), aParams, True)

            If oDataSet.Tables.Count > 0 Then
                If oDataSet.Tables(0).Rows.Count > 0 Then
                    gvClientList.ItemsSource = oDataSet.Tables(0)
                Else
                    gvClientList.ItemsSource = Nothing
                End If
            End If

            ' The mask limits the matter code to digits up to the configured length, for example
            ' "[0-9]{0,5}" when MaxMatNum is 5.
            If oDataSet.Tables(1).Rows.Count > 0 Then
                MaxMatterCodeLen = oDataSet.Tables(1).Rows(0).Item("MaxMatNum").ToString()
                txtMatterCode.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                txtMatterCode.Mask = "[0-9]{0," & MaxMatterCodeLen & "}"
                txtMatterCode.Text = ""
            End If
            If oDataSet.Tables(1).Rows.Count > 0 Then ManualMatCode = oDataSet.Tables(1).Rows(0).Item("MatManualCode").ToString()

            If oDataSet.Tables(1).Rows.Count > 0 Then
                IsAutoNumberClient = oDataSet.Tables(1).Rows(0).Item("IsAutoNumbering").ToString()
                ' With auto-numbering the new-client code cannot be typed; it is fetched at once.
                If (IsAutoNumberClient = "Y") Then
                    txtMoveCaseClientCode.IsEnabled = False
                    LoadClientCode()
                End If
                ' The client-code mask allows letters, digits and spaces up to MaxClientCode, for
                ' example "[a-zA-Z0-9 ]{0,8}" when that is 8.
                txtMoveCaseClientCode.MaxLength = oDataSet.Tables(1).Rows(0).Item("MaxClientCode").ToString()
                Dim temp As String = "[a-zA-Z0-9 ]{0," & txtMoveCaseClientCode.MaxLength.ToString() & "}"

                txtMoveCaseClientCode.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                txtMoveCaseClientCode.Mask = temp


            End If

            ' AutoNumberIfBlank defaults to True when the system setting is absent.
            AutoNumberIfBlank = CommonMethods.GetSystemSettingsBool("AutoNumberIfBlank", True)

            If oDataSet.Tables(2).Rows.Count > 0 Then
                cmbClientFeeEarner.ItemsSource = oDataSet.Tables(2)
            End If

            ' The "**" marker in the welcome and select-client texts is replaced by the current
            ' matter code.
            sOriginalWelcomeMessage = lblWelcomeText.Content.ToString()
            sOriginalSelectClientMessage = lblSelectClient.Text.ToString()

            lblWelcomeText.Content = sOriginalWelcomeMessage.Replace("**", Globals.oMainWindow.moCurrentMatter.MatterCode)
            lblSelectClient.Text = sOriginalSelectClientMessage.Replace("**", Globals.oMainWindow.moCurrentMatter.MatterCode)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sets the buttons for the selected page. Page 1 clears the matter code each time it is shown.
    ''' On page 2, with manual coding off, the matter box is hidden and disabled and a code is
    ''' generated at once. With manual coding on, the box is shown and focused.
    ''' </summary>
    Public Sub ChangeButttonVisiblity()

        If pvWizard.SelectedIndex = 0 Then
            btnPrevious.Visibility = Windows.Visibility.Hidden
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Hidden
        ElseIf pvWizard.SelectedIndex = 1 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Visible
            btnFinish.Visibility = Windows.Visibility.Hidden
            txtMatterCode.Text = ""
        ElseIf pvWizard.SelectedIndex = 2 Then
            btnPrevious.Visibility = Windows.Visibility.Visible
            btnNext.Visibility = Windows.Visibility.Hidden
            btnFinish.Visibility = Windows.Visibility.Visible
            If Boolean.Parse(ManualMatCode) = False Then
                txtMatterCode.IsEnabled = False
                lblMatterCode.Visibility = Windows.Visibility.Hidden
                txtMatterCode.Visibility = Windows.Visibility.Hidden
                MatterCodeGeneration()

            Else
                lblMatterCode.Visibility = Windows.Visibility.Visible
                txtMatterCode.Visibility = Windows.Visibility.Visible
                txtMatterCode.Focus()

            End If

        End If

    End Sub

    Public Function SaveContact() As Integer

        Dim tmpResult As String = String.Empty
        Dim oResultParam As OleDbParameter
        Dim aParams() As OleDbParameter
        Dim iResult As Integer
        oResultParam = New OleDbParameter("@Result", "")
        oResultParam.Size = 8
        oResultParam.Direction = System.Data.ParameterDirection.Output

        ReDim aParams(13)
        aParams(0) = New OleDbParameter("@Code", txtMoveCaseClientCode.Text)
        aParams(1) = New OleDbParameter("@Name", txtMoveCaseClientName.Text)
        aParams(2) = New OleDbParameter("@Address", txtAddress.Text)
        aParams(3) = New OleDbParameter("@Salut", txtSalutation.Text)
        aParams(4) = New OleDbParameter("@Tel", txtTelephone.Text)
        aParams(5) = New OleDbParameter("@Mobile", txtMobile.Text)
        aParams(6) = New OleDbParameter("@Fax", txtFax.Text)
        aParams(7) = New OleDbParameter("@Email", txtEmail.Text)
        aParams(8) = New OleDbParameter("@FeeEarner", IIf(cmbClientFeeEarner.EditValue Is Nothing, "", cmbClientFeeEarner.EditValue))
        aParams(9) = New OleDbParameter("@IsApproved", chkIsMoneyLaundering.IsChecked)
        aParams(10) = New OleDbParameter("@SecondaryEmail", "")
        aParams(11) = New OleDbParameter("@RSINo", txtContactPPSNo.Text)
        aParams(12) = New OleDbParameter("@LoginCode", CurrentUser.msCurrentHandler)
        aParams(13) = oResultParam

        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizInsertNewContact"), aParams, True)
        iResult = oResultParam.Value.ToString()
        ' A result of 2 prompts about the client code. When auto-numbering, answering Yes
        ' (response 1) fetches another code through LoadClientCode. Otherwise an OK-only message
        ' asks the user to change the code.
        If iResult = 2 Then
            If (IsAutoNumberClient = "Y") Then
                Dim aButtons As New List(Of String)
                aButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                aButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                Dim iResp As Integer

                iResp = Globals.ShowMessage(Nothing, ResCode.GetResourceString("ConfirmNextClientCode", txtMoveCaseClientCode.Text, Globals.ClientLabel), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, aButtons, Nothing, 1)
                If iResp = 1 Then
                    Call LoadClientCode()
                End If
            Else
                Dim aButtons As New List(Of String)
                aButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Dim iResp As Integer
                iResp = Globals.ShowMessage(Nothing, ResCode.GetResourceString("ChangeClientCode", txtMoveCaseClientCode.Text, Globals.ClientLabel), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, aButtons, Nothing, 1)
            End If

        End If

        Return iResult
    End Function

    ''' <summary>
    ''' Leaving the client-code box re-fetches the code from the typed prefix.
    ''' </summary>
    Private Sub txtMoveCaseClientCode_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        LoadClientCode()
    End Sub

    ''' <summary>
    ''' Clicking the client grid selects the existing-client choice, so picking a row means moving
    ''' the matter to that client.
    ''' </summary>
    Private Sub TableView_PreviewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        rbExistingClient.IsChecked = True
    End Sub

End Class
