' Adds a new case associate or edits an existing one. The parameterless constructor puts the
' window in add mode; the three-argument constructor stores the associate's code, contact type and
' number and puts it in edit mode. AfterLoad fills the lookup lists and the working table, reads
' the case code from the current matter, loads the existing record when editing, and then attaches
' change handlers. Ribbon clicks are routed by grid name to the contact and type actions. The
' insert button checks linked cases, validates the fields, fills in a code if the box is blank,
' and saves.
Imports EvlaVel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Automation

Partial Public Class CaseAssociatesNameAdd
    Inherits System.Windows.Window
    Implements IDialog

    Private mbSOLISCAN As Boolean = False
    Private mbINSISCAN As Boolean = False
    Private gnAddressType As String = String.Empty
    Private gnServiceType As String = String.Empty
    Private dtOtherCaseType As New DataTable
    Private EditCaseType As Integer = 0
    Private msOtherType As String = String.Empty
    Private mshdnSeq As String = String.Empty
    Private msAssContact As String = String.Empty
    ''' <summary>
    ''' Set from the code box just before validation, after any code has been generated, so it holds
    ''' the code the save would use even if validation then fails.
    ''' </summary>
    Public Property oAssociateCode As String = String.Empty

    Private Oldbankname As String = String.Empty
    Private Oldbankaddress As String = String.Empty
    Private oldsortcode As String = String.Empty
    Private oldaccount As String = String.Empty
    Private oldbic As String = String.Empty
    Private oldbanktype As String = String.Empty
    Private oldiban As String = String.Empty
    Private oldEFTEmailAddress As String = String.Empty
    Private NewBanktype As String = String.Empty
    ''' <summary>
    ''' Read by the insert handler, which runs the linked-case check only when this is True and a
    ''' code is present.
    ''' </summary>
    Private bFieldChanged As Boolean = False

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        ' nothing required: here just to satisfy the IDialog interface
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' nothing required: here just to satisfy the IDialog interface
    End Sub

    ''' <summary>
    ''' CaseCode is assigned before LoadDataOnEdit runs, so edit-mode loading can use the current
    ''' matter's code.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad

        LoadAddProfessional()
        LoadMaritalStatus("")
        ConstructDataTable()
        CaseCode = oMainWindow.moCurrentMatter.MatterCode
        'Load data if user is editing the existing record.
        If OnEdit = 1 Then
            LoadDataOnEdit()
        End If
        LoadUDF()

        'Add the handles here.. prevent duplicate..
        Dim oControls As New List(Of Object)
        oControls.Add(txtOurCode)
        oControls.Add(txtOtherReference)
        oControls.Add(txtOurCodeIns)
        oControls.Add(txtInsuranceReference)
        oControls.Add(chkAssociateForOtherSide)
        oControls.Add(chkPublish)
        ' These handlers are attached after the loads, so they cannot fire for values set while
        ' the record and the user-defined fields were being filled in.
        AddFieldHandlers(oControls)

    End Sub

    Public Sub New()

        InitializeComponent()
        OnEdit = 0  'add new
        SetSizeFromAppSkin()

    End Sub

    ''' <summary>
    ''' Edit mode: the title is built from the global case and associate labels instead of the one
    ''' set in the markup.
    ''' </summary>
    Public Sub New(ByVal _Code As String, ByVal Contype As String, ByVal connum As Integer)
        InitializeComponent()
        Code = _Code
        _Contype = Contype
        _connum = connum
        OnEdit = 1  'edit existing
        SetSizeFromAppSkin()
        Me.Title = "Edit " + Globals.CaseLabel + " " + Globals.AssociateLabel
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' KillMyTimers has an empty body in this class, so closing currently does nothing extra.
        KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'no window state to save
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>
    ''' Only clicks from a Grid are handled, and names not listed fall through without any action.
    ''' Each action except dpCancelTypes is followed by FieldChanged.
    ''' </summary>
    Private Sub ClickRibbonBarItem(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim oGrid As System.Windows.Controls.Grid
        oGrid = TryCast(sender, System.Windows.Controls.Grid)
        If Not oGrid Is Nothing Then
            If Not oGrid Is Nothing Then
                Select Case oGrid.Name
                    Case "dpAdd"
                        AddContact()
                        FieldChanged()
                    Case "dpAssign"
                        Assign()
                        FieldChanged()
                    Case "dpUnAssign"
                        UnAssign()
                        FieldChanged()
                    Case "dpEdit"
                        Edit()
                        FieldChanged()
                    Case "dpAddTypes"
                        AddCaseType()
                        FieldChanged()
                    Case "dpEditType"
                        EditType()
                        FieldChanged()
                    Case "dpUpdateTypes"
                        UpdateTypes()
                        FieldChanged()
                    Case "dpCancelTypes"
                        CancelTypes()
                    Case "dpDeleteType"
                        DeleteType()
                        FieldChanged()
                    Case "dpDeleteContact"
                        DeleteContact()
                        FieldChanged()
                End Select
            End If
        End If

    End Sub

    Private Sub btn_Insert_Click(sender As Object, e As RoutedEventArgs)

        Dim BicIbanValidation As Boolean = False

        ' And, not AndAlso, so both tests are evaluated. ReturnToDialog keeps the window open,
        ' Cancel closes it through the close handler, and any other result continues to
        ' validation.
        If Not String.IsNullOrEmpty(txtCode.Text) And bFieldChanged = True Then

            Select Case CaseAssociateCases.CheckCaseAssociatesCases(Window.GetWindow(Me), txtCode.Text)

                Case CaseAssociateCases.CaseAssociateCasesResult.ReturnToDialog
                    Return
                Case CaseAssociateCases.CaseAssociateCasesResult.Cancel
                    Me.btn_Close_Click(Nothing, Nothing)
                    Return
            End Select

        End If
        Dim Result As Boolean
        ' Checks run in order, and the first failure shows its resource message and stops the
        ' save.
        If cmbType.EditValue Is Nothing Then

            lblErrMessage.Text = ResCode.GetResourceString("DocumentAssociateType")
            Exit Sub

        End If

        If String.IsNullOrEmpty(txtFullname.Text) Then

            lblErrMessage.Text = ResCode.GetResourceString("FullName")
            Exit Sub

        End If

        If dteDateOFBirth.EditValue > dteMarriageDate.EditValue Then

            lblErrMessage.Text = ResCode.GetResourceString("MarriageDate")
            Exit Sub

        End If

        ' This ElseIf chain acts only on the first comparison that holds. If that check's date box
        ' is disabled, the chain ends there: later pairs are not tested and the message label is
        ' not cleared.
        If dteDateOFBirth.EditValue > dteDateSeparated.EditValue Then

            If dteDateSeparated.IsEnabled = True Then

                lblErrMessage.Text = ResCode.GetResourceString("SeparateDate")
                Exit Sub

            End If

        ElseIf dteDateOFBirth.EditValue > dteDeceased.EditValue Then

            If dteDeceased.IsEnabled = True Then

                lblErrMessage.Text = ResCode.GetResourceString("DeceasedDate")
                Exit Sub

            End If

        ElseIf dteDateSeparated.EditValue > dteDeceased.EditValue Then

            If dteDateSeparated.IsEnabled = True Then

                lblErrMessage.Text = ResCode.GetResourceString("SeparateDeceasedDate")
                Exit Sub

            End If

        ElseIf dteMarriageDate.EditValue > dteDateSeparated.EditValue Then

            If dteDateSeparated.IsEnabled = True Then

                lblErrMessage.Text = ResCode.GetResourceString("MarriageSeparateDate")
                Exit Sub

            End If

        ElseIf dteMarriageDate.EditValue > dteDeceased.EditValue Then

            If dteDeceased.IsEnabled = True Then

                lblErrMessage.Text = ResCode.GetResourceString("MarriageDeceasedDate")
                Exit Sub

            End If

        Else
            ' The label is cleared only when none of the date comparisons hold.
            lblErrMessage.Text = String.Empty
        End If
        AddressType()
        ServiceType()
        ' A code made only of spaces counts as blank, so AutoGenerateCode fills it before the code
        ' is copied to oAssociateCode.
        If txtCode.Text.ToString.Trim = String.Empty Then
            AutoGenerateCode()
        End If
        oAssociateCode = txtCode.Text
        ' The save happens only when Validate returns True.
        Result = Me.Validate

        If Result = True Then

            Dim rdata As New DataTable
            ' The first column of the first row decides the bank checks. "Y" turns them on, while
            ' any other value or an empty result skips them.
            rdata = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchEFTDetails"))
            If (rdata.Rows.Count > 0) Then
                BicIbanValidation = (rdata.Rows(0).Item(0) = "Y")
            End If
            If BicIbanValidation = True Then
                If ValidateBICDetails() = True Then
                    ' IBAN is checked only after BIC passes, and the save needs both checks to
                    ' pass.
                    If ValidateIBANDetails() = True Then
                        SaveAssociatesInfo()
                    End If
                End If
            Else
                SaveAssociatesInfo()
            End If
        End If

    End Sub

End Class
