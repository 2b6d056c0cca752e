' Code-behind for a dialog that creates a new client record. The constructor loads setup data,
' which decides whether the client code is typed by the user or fetched automatically, and which
' sets the code's length mask and the fee-earner list. Leaving the code box, or auto-numbering,
' replaces the code with one returned by a stored SQL statement. Create runs validation and then
' the insert, and it closes the dialog only when the insert reports 1. The IsAutoNumberClient
' flag, set at load, later decides how an insert result of 2 is handled.
Imports Evlavel.Data
Imports DevExpress.Xpf.Grid.LookUp
Imports System.Windows
Imports System.Windows.Controls
Imports KHSkins

Partial Public Class MaintainNewClientDialog
    Implements IDialog

#Region "Variables"

    ''' <summary>
    ''' Stays "N" (manual code entry) unless the load data reports "Y". When the column value is
    ''' assigned, only its first character is kept.
    ''' </summary>
    Private IsAutoNumberClient As Char = "N"

#End Region

    ''' <summary>
    ''' The IDialog hooks here are empty; the dialog's work happens in the button, focus and load
    ''' handlers.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' Do Nothing

    End Sub

    ' Used to determine whether the user clicked cancel
    Dim _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        'Accept Functionality
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        'Cancel Functionality
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        'Do Nothing
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        ' Do Nothing
    End Sub


    ''' <summary>
    ''' Each time the box loses focus, the typed text is sent as a prefix, and the box is
    ''' overwritten with the code the database returns, or cleared.
    ''' </summary>
    Private Sub txtClientCode_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles txtClientCode.LostFocus
        LoadClientCode()
    End Sub

    Private Sub btnCreate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCreate.Click

        If ValidateContact() Then
            ' Only a result of 1 closes the dialog; any other result leaves it open so the user
            ' can correct the entry.
            If SaveContact() = 1 Then

                ' New Client Code will used in the code behind of NewMatter/DocSet/NewLinkedFile
                ContactSelectionDialog.NewClientCode = txtClientCode.Text
                DialogResult = True

                Close()
            End If
        End If

    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Public Sub LoadClientCode()
        Dim sError As String = ""
        Dim sClientCode As String = ""
        ' Both output parameters are read back after the call; their sizes below cap the returned
        ' code at 8 characters and the error text at 100.
        Dim oParameterClientCode As New OleDb.OleDbParameter("@Result", sClientCode)
        Dim oParameterError As New OleDb.OleDbParameter("@Error", sError)

        Try

            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCodePrefix", txtClientCode.Text),
                                                    oParameterClientCode,
                                                    oParameterError}

            oParameterClientCode.Size = 8
            oParameterClientCode.Direction = ParameterDirection.Output

            oParameterError.Size = 100
            oParameterError.Direction = ParameterDirection.Output

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizFetchContactCode"), oParams, True)

            'get the values from the output parameters
            sClientCode = oParameterClientCode.Value
            sError = oParameterError.Value

            ' An error text longer than one character clears the code. For example, "0" has length
            ' 1, so the returned code is kept, upper-cased, unless it is blank.
            If sError.Length > 1 Then
                txtClientCode.Text = String.Empty
            Else
                If sClientCode.Trim.Length = 0 Then
                    txtClientCode.Text = String.Empty
                Else
                    txtClientCode.Text = sClientCode.ToUpper
                End If
            End If

            ' Any error value other than "0" is shown in the error label, including
            ' single-character values that did not clear the code above.
            If sError <> "0" Then
                lblError.Visibility = Windows.Visibility.Visible
                lblError.Content = sError
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first empty field, which gets focus and a message, so
    ''' only one problem is reported per click.
    ''' </summary>
    Public Function ValidateContact() As Boolean
        Dim bRetVal As Boolean = True
        'ensure each required field has a value
        If String.IsNullOrEmpty(txtClientCode.Text) Then
            ErrorDisplay(ResCode.GetResourceString("EnterClientCode", Globals.ClientLabel))
            txtClientCode.Focus()
            bRetVal = False
        ElseIf txtClientName.Text = "" Then
            ErrorDisplay(ResCode.GetResourceString("EnterName"))
            txtClientName.Focus()
            bRetVal = False
        ElseIf cmbClientFeeEarner.EditValue Is Nothing Then
            ErrorDisplay(ResCode.GetResourceString("SelectFeeEarner", KHCommonControls.SharedProc.FeeEarnerLabel))
            cmbClientFeeEarner.Focus()
            bRetVal = False
        End If

        Return bRetVal

    End Function



    ''' <summary>
    ''' The parameter is untyped, so whatever is passed is placed into the label's Content.
    ''' </summary>
    Public Sub ErrorDisplay(ErrorMsg)
        lblError.Visibility = Windows.Visibility.Visible
        lblError.Content = ErrorMsg
    End Sub

    Private Sub LoadWizardData()
        Dim oDS As DataSet = New DataSet
        Dim sCountryBox As String = String.Empty
        Dim sStateBox As String = String.Empty

        Try

            ' The query is keyed on the client code of the main window's current matter. Only
            ' tables 1 and 2 of the result are read here.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode)}
            oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("MoveCaseLoadData"), oParams, True)

            If oDS.Tables(1).Rows.Count > 0 Then

                IsAutoNumberClient = oDS.Tables(1).Rows(0).Item("IsAutoNumbering").ToString

                ' In auto-number mode the user cannot edit the code, so a code is fetched at once
                ' using the box's current text as the prefix.
                If IsAutoNumberClient = "Y" Then
                    txtClientCode.IsEnabled = False
                    LoadClientCode()
                End If

                txtClientCode.MaxLength = oDS.Tables(1).Rows(0).Item("MaxClientCode").ToString
                ' Builds a mask for letters, digits and spaces up to the stored length; for
                ' example, MaxClientCode 10 gives "[a-zA-Z0-9 ]{0,10}".
                Dim sexpr = "[a-zA-Z0-9 ]{0," & txtClientCode.MaxLength.ToString() & "}" 'regex
                txtClientCode.MaskType = DevExpress.Xpf.Editors.MaskType.RegEx
                txtClientCode.Mask = sexpr
            End If

            ' If table 2 has no rows, the fee-earner list is left unbound, and validation will
            ' then block saving.
            If oDS.Tables(2).Rows.Count > 0 Then
                cmbClientFeeEarner.ItemsSource = oDS.Tables(2)
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try

    End Sub

    Function SaveContact() As Integer

        Dim sReslt As String = String.Empty

        Dim oParameterSuccess As New OleDb.OleDbParameter("@Result", sReslt)

        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Code", txtClientCode.Text),
                                                New OleDb.OleDbParameter("@Name", txtClientName.Text),
                                                New OleDb.OleDbParameter("@Address", txtAddress.Text),
                                                New OleDb.OleDbParameter("@Salut", txtSalutation.Text),
                                                New OleDb.OleDbParameter("@Tel", txtTelephone.Text),
                                                New OleDb.OleDbParameter("@Mobile", txtMobile.Text),
                                                New OleDb.OleDbParameter("@Fax", txtFax.Text),
                                                New OleDb.OleDbParameter("@Email", txtEmail.Text),
                                                New OleDb.OleDbParameter("@FeeEarner", IIf(cmbClientFeeEarner.EditValue Is Nothing, "", cmbClientFeeEarner.EditValue)),
                                                New OleDb.OleDbParameter("@IsApproved", chkIsMoneyLaundering.IsChecked),
                                                New OleDb.OleDbParameter("@SecondaryEmail", txtSecondaryEmail.Text),
                                                New OleDb.OleDbParameter("@RSINo", txtContactPPSNo.Text),
                                                New OleDb.OleDbParameter("@LoginCode", CurrentUser.msCurrentHandler),
                                                oParameterSuccess}

        oParameterSuccess.Size = 8
        oParameterSuccess.Direction = ParameterDirection.Output

        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizInsertNewContact"), oParams, True)

        ' The output text is converted to the Integer return value, which the Create handler
        ' compares with 1.
        SaveContact = oParameterSuccess.Value.ToString

        ' A result of 2 shows a message built from the entered code. In auto-number mode, a return
        ' of 1 from the message box fetches a fresh code and re-enables Create. In manual mode,
        ' only an OK message is shown and the user must edit the code.
        If SaveContact = 2 Then
            If IsAutoNumberClient = "Y" Then

                Dim optionsButtons As New List(Of String)
                optionsButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                optionsButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                Dim nResult As Integer = Globals.ShowMessage(Nothing, ResCode.GetResourceString("ConfirmNextClientCode", txtClientCode.Text, Globals.ClientLabel), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, optionsButtons, Nothing, 1)

                If nResult = 1 Then
                    LoadClientCode()
                    btnCreate.IsEnabled = True
                End If
            Else
                Dim optionsButtons As New List(Of String)

                optionsButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Nothing, ResCode.GetResourceString("ChangeClientCode", txtClientCode.Text, Globals.ClientLabel), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, optionsButtons, Nothing, 1)
            End If
        End If

    End Function

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Title = "Maintain New " & Globals.ClientLabel

        ' Must run after InitializeComponent, because it sets properties on the code box and the
        ' fee-earner list, which must already exist.
        LoadWizardData()

    End Sub


End Class
