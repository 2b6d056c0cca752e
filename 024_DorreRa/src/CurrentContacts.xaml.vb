' Shows and edits one client's contact record, with grids for cross references, other contacts,
' categories and charge-out rates. The dialog host calls IDialog_AfterLoad once the window is up,
' and that loads the page data and the client for the main window's current matter. Each insert or
' change action opens a modal dialog owned by this window. The grid is refetched only when that
' dialog returns True, and edits then restore the focused row handle. The private fields for
' links, other contacts and charge-out rates are read when a change dialog is built, right after
' the matching Fetch call, so that call must come first. Saving runs validation, then writes the
' money-laundering approval, then checks BIC/IBAN when EFT is required, then saves, logs bank
' changes, refreshes the main form and closes.
Imports KHTreeView.CommonControls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports System.Data.OleDb
Imports System.Data
Imports KHSkins
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports DevExpress.Xpf.DXPrinting

Partial Public Class ClientContactWindow
    Inherits Window
    Implements IDialog
    ''' <summary>
    ''' Shared by every instance. btnCategoryInsert_Click assigns the categories grid's items source
    ''' to it just before opening CategoryDialog, so it holds whichever window's rows were assigned
    ''' last.
    ''' </summary>
    Public Shared dtContactCategories As New DataTable
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so handlers with a Handles clause can attach to the selector's events.
    ''' </summary>
    Private WithEvents m_oMatterSelector As MatterSelector
    ''' <summary>
    ''' These three values are passed to MaintainContactCrossRefWindow right after FetchContactCode
    ''' is called, in the change button and the row double-click.
    ''' </summary>
    Private _LinkToCode As String
    Private _Relation As String
    Private _LinkToName As String
    ''' <summary>
    ''' Windows Forms timer that IDialog_AfterLoad creates and starts only for the "ClientWarning"
    ''' purpose when warning text is present.
    ''' </summary>
    Private WithEvents dtFocusWarning As System.Windows.Forms.Timer
    ''' <summary>
    ''' These three values are passed to ChargeOutRateDialog in the row double-click, after
    ''' FetchChargeOutRateIndicator has run.
    ''' </summary>
    Private _ChargeoutRateIndFeCode As String
    Private _ChargeoutRateIndRate As String
    Private _ChargeoutRateIndModifyDate As String
    ''' <summary>
    ''' Passed to the MaintainContactOtherContactWindow edit constructor after
    ''' FetchOtherContactDetails runs, in each change path.
    ''' </summary>
    Private _OtherContactDetailsClientNumber As Integer
    Private bLoadedBefore As Boolean = False
    Private SelectedMatter As String = String.Empty
    ''' <summary>
    ''' Set once by the constructor before InitializeComponent. It is compared with "ClientWarning"
    ''' in IDialog_AfterLoad.
    ''' </summary>
    Dim _ForPurpose As String
    Private _GoToTab As String = String.Empty
    Property GoToTab() As String
        Get
            Return _GoToTab
        End Get
        Set(value As String)
            _GoToTab = value
        End Set
    End Property
    Private Oldbankname As String = ""
    Private Oldbankaddress As String = ""
    Private oldsortcode As String = ""
    Private oldaccount As String = ""
    Private oldbic As String = ""
    Private oldbanktype As String = ""
    Private oldiban As String = ""
    Private oldeftemailaddress As String = ""
    Private NewBanktype As String = ""
    ''' <summary>
    ''' AMLCount is set to 1 at the end of IDialog_AfterLoad.
    ''' </summary>
    Private OldChargeLevel As Integer = 0
    Private ChargeRateLevel As Integer = 0
    Private AMLCount As Integer = 0

    ''' <summary>
    ''' IDialog requires these members, and this window gives them empty bodies.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    ''' <summary>
    ''' Runs the loaders in this order, all keyed by the main window's current matter code.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        LoadPageLoadData()
        LoadClientInfo(oMainWindow.moCurrentMatter.MatterCode)
        ShowOrHideCompositeBilling()

        ' AndAlso skips the text check for other purposes. When both hold, the timer fires every
        ' 100 ms once started.
        If _ForPurpose = "ClientWarning" AndAlso Not String.IsNullOrEmpty(txtWarningMessage.Text) Then
            dtFocusWarning = New System.Windows.Forms.Timer
            dtFocusWarning.Interval = 100
            dtFocusWarning.Start()
        End If

        AMLCount = 1
    End Sub
    ''' <summary>
    ''' Window_Closing calls this with True, but the body does nothing here.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    ''' <summary>
    ''' Clears the search text before StoreCurrentView, so the stored grid view is saved with an
    ''' empty search box.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        dxgClientContact_Search.txtSearch.Text = ""
        dxgClientContact_Search.StoreCurrentView()
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' The purpose string is stored before InitializeComponent, so it is available to anything
    ''' raised during initialisation.
    ''' </summary>
    Public Sub New(sForPurpose As String)
        _ForPurpose = sForPurpose
        InitializeComponent()
        ' In WPF, the leading underscore makes "S" the access key of this item's text.
        atSetCompositeBilling.Text = "_Set Billing " & MatterLabel
        Me.Title = "Current " & ClientLabel & " Details"
        Dim oSkin As AppSkin = Nothing
        ' The skin is looked up only when the application, its resources and the "MyAppSkin" key
        ' all exist. TryCast returns Nothing for any other type, and the window then keeps its
        ' XAML size.
        If Not Application.Current Is Nothing AndAlso
                Not Application.Current.Resources Is Nothing AndAlso
                Application.Current.Resources.Contains("MyAppSkin") Then
            Try
                oSkin = TryCast(Application.Current.Resources("MyAppSkin"), AppSkin)
            Catch

            End Try
        End If
        If Not oSkin Is Nothing Then
            ' SizeFactor acts as a percentage. For example, 125 gives a height of 660*125/100 =
            ' 825 and a width of 800*125/100 = 1000, rounded to whole pixels.
            Me.Height = CInt(Math.Round(660 * oSkin.SizeFactor / 100, 0))
            Me.Width = CInt(Math.Round(800 * oSkin.SizeFactor / 100, 0))
        End If
        ' Points the search control at the other-details grid and at this window as its owner.
        dxgClientContact_Search.oGrid = gcOtherDetails
        dxgClientContact_Search.oOwner = Me
        ' When non-modifiable data may not be changed, the name box is blocked from clicks and
        ' focus instead of being disabled.
        If Not CanChangeNonModifiableData Then
            txtClientName.IsHitTestVisible = False
            txtClientName.Focusable = False
        End If
    End Sub
    ''' <summary>
    ''' GetValueOrDefault turns a Nothing dialog result into False, so the cross-reference grid is
    ''' refetched only on an explicit True.
    ''' </summary>
    Private Sub btnCrossRefInsert_OnClick(sender As Object, e As RoutedEventArgs)
        Dim oCrossRefTo As New MaintainContactCrossRefWindow(txtClientCode.Text)
        oCrossRefTo.Owner = GetWindow(Me)
        If oCrossRefTo.ShowDialog().GetValueOrDefault Then
            FetchCrossReferenceContacts()
        End If
    End Sub
    Protected Sub chkChargeOutRateIndicator_Checked(sender As Object, e As EventArgs)
        ChargeOutRateIndicatorVisibleTrue()
    End Sub
    Private Sub chkChargeOutRateIndicator_Unchecked(sender As Object, e As RoutedEventArgs)
        ChargeOutRateIndicatorVisibleFalse()
    End Sub
    Private Sub btnAddClientChargeOutRateIndicator_Click_1(sender As Object, e As RoutedEventArgs)
        InsertChargeOutRateIndicator()
    End Sub
    Private Sub btnCrossRefChange_Click_1(sender As Object, e As RoutedEventArgs)
        ' Does nothing when the cross-reference grid shows no rows.
        If gcCrossRef.VisibleRowCount > 0 Then
            FetchContactCode()
            ' The row handle is captured before the refetch and reapplied afterwards. That
            ' restores a position, not a record, so a reordered list can focus a different row.
            Dim iSelectedItemIndex = gcCrossRef.View.FocusedRowHandle
            Dim oChangeCrossRefDetails As New MaintainContactCrossRefWindow(txtClientCode.Text, _LinkToCode, _LinkToName, _Relation)
            oChangeCrossRefDetails.Owner = GetWindow(Me)
            If oChangeCrossRefDetails.ShowDialog().GetValueOrDefault Then
                FetchCrossReferenceContacts()
                gcCrossRef.SelectItem(iSelectedItemIndex)
                gcCrossRef.View.Focus()
                gcCrossRef.View.FocusedRowHandle = iSelectedItemIndex
            End If
        End If
    End Sub
    ''' <summary>
    ''' Asks for confirmation, then runs CONFetchAllClientChargeOutRates for this client and
    ''' refetches the rates grid. A duplicate-key failure shows a warning, and any other exception
    ''' is only logged.
    ''' </summary>
    Protected Sub btnAddExistingRate_OnClick(sender As Object, e As RoutedEventArgs)
        Dim dtClientCharge As New DataTable
        Try
            Dim dtButtons1 As New List(Of String)
            dtButtons1.Add(KHSkin.GetResourceString("YesButton"))
            dtButtons1.Add(KHSkin.GetResourceString("NoButton"))
            Dim iMessageBoxResult = ShowMessage(GetWindow(Me), GetResourceString("AddAllTypeConfirmation", lkChargeGroup.DisplayText.ToLower), GetResourceString("Warning"), MessageDialog.IconType.Question, dtButtons1, Nothing, 1)
            ' ShowMessage returns the 1-based index of the pressed button, so 1 is the first
            ' button added (Yes).
            If iMessageBoxResult = 1 Then
                Dim oParameter(1) As OleDbParameter
                oParameter(0) = New OleDbParameter("@ClientCode", txtClientCode.Text)
                ' Index 0 of the charge-group list is sent as "FeeEarners". Any other index sends
                ' the trimmed edit value. IIf evaluates both branches before choosing.
                oParameter(1) = New OleDbParameter("@HandlerType", IIf(lkChargeGroup.SelectedIndex = 0, "FeeEarners", lkChargeGroup.EditValue.ToString.Trim))
                DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("CONFetchAllClientChargeOutRates"), oParameter, True)
                FetchClientChargeOutRates()
            End If
        Catch ex As Exception
            ' The duplicate case is recognised by searching the full exception text for the
            ' database's duplicate-key message.
            If ex.ToString.Contains("Cannot insert duplicate key row in object") Then
                Dim dtButtons1 As New List(Of String)
                dtButtons1.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(GetWindow(Me), GetResourceString("DuplicateChargeOutRates"), GetResourceString("Warning"), MessageDialog.IconType.Warning, dtButtons1, Nothing, 1)
            Else
                Application.LogHandledError(ex)
            End If
        End Try
    End Sub
    Private Sub btnChangeClientChargeOutRateIndicator_Click_1(sender As Object, e As RoutedEventArgs)
        ChangeClientChargeOutRateIndicator()
    End Sub
    Private Sub txtClientName_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Copies the client name into the legal name only while the legal address box is empty.
        If txtLegalAddress.Text = "" Then
            txtLegalName.Text = txtClientName.Text
        End If
    End Sub
    Private Sub txtAddress_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Fills the legal address from the address only while the legal address is still empty, so
        ' it never overwrites text the user entered.
        If txtLegalAddress.Text = "" Then
            txtLegalAddress.Text = txtAddress.Text
        End If
    End Sub
    Private Sub btnInsertOtherContact_Click_1(sender As Object, e As RoutedEventArgs)
        ' Clears any earlier message before the dialog opens.
        lblError.Content = ""
        Dim oOtherContacts As New MaintainContactOtherContactWindow(txtClientCode.Text)
        oOtherContacts.Owner = GetWindow(Me)
        If oOtherContacts.ShowDialog().GetValueOrDefault Then
            FetchLatestOtherContactDetails()
        End If
    End Sub
    Private Sub btnChangeOtherContact_Click_1(sender As Object, e As RoutedEventArgs)
        lblError.Content = ""
        If gcOtherDetails.SelectedItems.Count > 0 Then
            ' The handle is read again after FetchOtherContactDetails, and only that second value
            ' is reselected after the dialog.
            Dim iSelectedItemIndex = gcOtherDetails.View.FocusedRowHandle
            FetchOtherContactDetails()
            iSelectedItemIndex = gcOtherDetails.View.FocusedRowHandle
            Dim oChangeOtherContacts As MaintainContactOtherContactWindow = Nothing
            ' If the constructor throws, oChangeOtherContacts stays Nothing and the dialog is
            ' skipped.
            Try
                ' If the edit window cannot be built, the exception is logged and nothing opens.
                oChangeOtherContacts = New MaintainContactOtherContactWindow(txtClientCode.Text, _OtherContactDetailsClientNumber)
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
            If Not oChangeOtherContacts Is Nothing Then
                oChangeOtherContacts.Owner = GetWindow(Me)
                If oChangeOtherContacts.ShowDialog().GetValueOrDefault Then
                    FetchLatestOtherContactDetails()
                    gcOtherDetails.SelectItem(iSelectedItemIndex)
                    gcOtherDetails.View.Focus()
                    gcOtherDetails.View.FocusedRowHandle = iSelectedItemIndex
                End If
            End If
        Else
            ' Shown when no row is selected, with "changed" filled into the resource text.
            lblError.Content = GetResourceString("SelectRecordDelete", "changed")
        End If
    End Sub
    Private Sub btnCancel_Click_1(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    ''' <summary>
    ''' The save path. Example: when the first column of the first FetchEFTDetails row is "Y", BIC
    ''' and IBAN must both validate before SaveClientContactInfo runs. An empty result leaves reqEFT
    ''' False. A False at any step keeps the window open.
    ''' </summary>
    Private Sub btnSave_Click_1(sender As Object, e As RoutedEventArgs)
        Dim reqEFT As Boolean = False
        If ValidationMandatoryFields() AndAlso ValidateInvalidError() Then
            Dim oValidateEFTEmail As New DataTable
            oValidateEFTEmail = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchEFTDetails"))
            If oValidateEFTEmail.Rows.Count > 0 Then
                ' The cell value is compared with "Y". Any other value, including an empty cell,
                ' gives False.
                reqEFT = oValidateEFTEmail.Rows(0)(0) = "Y"
            End If
            ' Runs after field validation but before the BIC/IBAN checks and the main save, so the
            ' approval is written even when a later step fails.
            SaveMoneyLaundering()
            ' Both branches then do the same follow-up: log bank changes, fetch the revenue client
            ' code, refresh the current matter's form fields and close.
            If reqEFT Then
                If ValidateBICDetails() AndAlso ValidateIBANDetails() AndAlso SaveClientContactInfo() Then
                    SaveEFTBankLogChanges()
                    GetRevenueClientCode()
                    SetCurrentMatterAndFormFields(oMainWindow.moCurrentMatter.MatterCode, False, True)
                    Me.Close()
                End If
            Else
                If SaveClientContactInfo() Then
                    SaveEFTBankLogChanges()
                    GetRevenueClientCode()
                    SetCurrentMatterAndFormFields(oMainWindow.moCurrentMatter.MatterCode, False, True)
                    Me.Close()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the approval flag, current handler and date for the current matter's client code, not
    ''' the code in txtClientCode. Exceptions are logged and swallowed, so btnSave_Click carries on
    ''' regardless.
    ''' </summary>
    Private Sub SaveMoneyLaundering()
        Try
            Dim oParam(3) As OleDbParameter
            oParam(0) = New OleDbParameter("@Code", oMainWindow.moCurrentMatter.ClientCode)
            oParam(1) = New OleDbParameter("@IsApproved", chkIsApproved.IsChecked)
            oParam(2) = New OleDbParameter("@User", CurrentUser.msCurrentHandler)
            ' When the date picker is empty, the current date and time are sent as a string.
            oParam(3) = New OleDbParameter("@Date", IIf(dpApprovedDate.EditValue Is Nothing, Date.Now.ToString, dpApprovedDate.EditValue))
            DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("UpdateApproveMoneyLaundering"), oParam, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Validates and saves only. It skips the money-laundering update, the EFT checks, the bank log
    ''' and the main-form refresh.
    ''' </summary>
    Private Sub btnSave2_Click(sender As Object, e As RoutedEventArgs)
        If ValidationMandatoryFields() AndAlso ValidateInvalidError() Then
            If SaveClientContactInfo() Then
                Me.Close()
            End If
        End If
    End Sub
    Private Sub btnCrossRefDelete_Click_1(sender As Object, e As RoutedEventArgs)
        ' Deletion always needs a visible row and a Yes answer (result 1).
        If Me.gcCrossRef.VisibleRowCount > 0 Then
            Dim dtButtons As New List(Of String)
            dtButtons.Add(KHSkin.GetResourceString("YesButton"))
            dtButtons.Add(KHSkin.GetResourceString("NoButton"))
            Dim iMessageBoxResult = ShowMessage(GetWindow(Me), GetResourceString("ConfirmDeleteMsg"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, dtButtons, Nothing, 1)
            If iMessageBoxResult = 1 Then
                DeleteCrossReference()
            End If
        End If
    End Sub
    Private Sub btnDeleteOtherContact_Click_1(sender As Object, e As RoutedEventArgs)
        lblError.Content = ""
        ' With no visible rows, the "deleted" form of the select-record message is shown instead
        ' of the prompt.
        If gcOtherDetails.VisibleRowCount > 0 Then
            Dim dtButtons As New List(Of String)
            dtButtons.Add(KHSkin.GetResourceString("YesButton"))
            dtButtons.Add(KHSkin.GetResourceString("NoButton"))
            Dim iMessageBoxResult = ShowMessage(GetWindow(Me), GetResourceString("ConfirmDeleteMsg"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, dtButtons, Nothing, 1)
            If iMessageBoxResult = 1 Then
                DeleteOtherContactDetails()
            End If
        Else
            lblError.Content = GetResourceString("SelectRecordDelete", "deleted")
        End If
    End Sub
    Private Sub btnDeleteClientOutRateIndicator_Click_1(sender As Object, e As RoutedEventArgs)
        If gcClientChargeOutRateIndicator.VisibleRowCount > 0 Then
            Dim dtButtons As New List(Of String)
            dtButtons.Add(KHSkin.GetResourceString("YesButton"))
            dtButtons.Add(KHSkin.GetResourceString("NoButton"))
            Dim iMessageBoxResult = ShowMessage(GetWindow(Me), GetResourceString("ConfirmDeleteMsg"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, dtButtons, Nothing, 1)
            If iMessageBoxResult = 1 Then
                DeleteClientChargeOutRates()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Toolbar counterpart of the insert button. It refetches only on a True dialog result and
    ''' leaves lblError as it is.
    ''' </summary>
    Private Sub BIInsert_ItemClick_1(sender As Object, e As ItemClickEventArgs)
        Dim oOtherContacts As New MaintainContactOtherContactWindow(txtClientCode.Text)
        oOtherContacts.Owner = GetWindow(Me)
        If oOtherContacts.ShowDialog().GetValueOrDefault Then
            FetchLatestOtherContactDetails()
        End If
    End Sub
    Private Sub BIChange_ItemClick_1(sender As Object, e As ItemClickEventArgs)
        ' Unlike btnChangeOtherContact_Click_1, the row handle is read once, after
        ' FetchOtherContactDetails.
        If gcOtherDetails.SelectedItems.Count > 0 Then
            FetchOtherContactDetails()
            Dim iSelectedItemIndex = gcOtherDetails.View.FocusedRowHandle
            Dim oChangeOtherContacts As MaintainContactOtherContactWindow = Nothing
            Try
                oChangeOtherContacts = New MaintainContactOtherContactWindow(txtClientCode.Text, _OtherContactDetailsClientNumber)
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
            If Not oChangeOtherContacts Is Nothing Then
                oChangeOtherContacts.Owner = GetWindow(Me)
                If oChangeOtherContacts.ShowDialog().GetValueOrDefault Then
                    FetchLatestOtherContactDetails()
                    gcOtherDetails.SelectItem(iSelectedItemIndex)
                    gcOtherDetails.View.Focus()
                    gcOtherDetails.View.FocusedRowHandle = iSelectedItemIndex
                End If
            End If
        Else
            lblError.Content = GetResourceString("SelectRecord")
        End If
    End Sub
    ''' <summary>
    ''' Toolbar delete for other contacts. Result 1 (Yes) deletes and any other button does nothing.
    ''' </summary>
    Private Sub BIDelete_ItemClick_1(sender As Object, e As ItemClickEventArgs)
        Dim dtButtons As New List(Of String)
        dtButtons.Add(KHSkin.GetResourceString("YesButton"))
        dtButtons.Add(KHSkin.GetResourceString("NoButton"))
        Dim iMessageBoxResult = ShowMessage(GetWindow(Me), GetResourceString("ConfirmDeleteMsg"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, dtButtons, Nothing, 1)
        If iMessageBoxResult = 1 Then
            DeleteOtherContactDetails()
        End If
    End Sub
    ''' <summary>
    ''' The charge-out rate toolbar items share InsertChargeOutRateIndicator and
    ''' ChangeClientChargeOutRateIndicator with the buttons.
    ''' </summary>
    Private Sub BIChargeOutRatesInsert_ItemClick_1(sender As Object, e As ItemClickEventArgs)
        InsertChargeOutRateIndicator()
    End Sub
    Private Sub BIChargeOutRatesChange_ItemClick_1(sender As Object, e As ItemClickEventArgs)
        ChangeClientChargeOutRateIndicator()
    End Sub
    Private Sub BIChargeOutRatesDelete_ItemClick_1(sender As Object, e As ItemClickEventArgs)
        ' Same visible-row check and Yes/No confirmation as the charge-out rate delete button.
        If gcClientChargeOutRateIndicator.VisibleRowCount > 0 Then
            Dim dtButtons As New List(Of String)
            dtButtons.Add(KHSkin.GetResourceString("YesButton"))
            dtButtons.Add(KHSkin.GetResourceString("NoButton"))
            Dim iMessageBoxResult = ShowMessage(GetWindow(Me), GetResourceString("ConfirmDeleteMsg"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, dtButtons, Nothing, 1)
            If iMessageBoxResult = 1 Then
                DeleteClientChargeOutRates()
            End If
        End If
    End Sub
    ''' <summary>
    ''' A new category is opened with record index 0, empty strings and 0. In an If, a Nothing
    ''' dialog result counts as False, so the reload happens only on True.
    ''' </summary>
    Private Sub btnCategoryInsert_Click(sender As Object, e As RoutedEventArgs)
        Dim iRecordIndex As Integer = 0
        ' Stores the grid's current rows in the shared table before CategoryDialog opens.
        dtContactCategories = gcCategories.ItemsSource
        If (New CategoryDialog(txtClientCode.Text, txtClientName.Text, iRecordIndex, "", "", 0) With {.Owner = GetWindow(Me)}).ShowDialog Then
            ReloadCategory()
        End If
    End Sub

    Private Sub btnCategoryChange_Click(sender As Object, e As RoutedEventArgs)
        ChangeCategory()
    End Sub
    Private Sub btnCategoryDelete_Click(sender As Object, e As RoutedEventArgs)
        ' Needs at least one visible category row before it asks to delete.
        If gcCategories.VisibleRowCount > 0 Then
            Dim dtButtons As New List(Of String)
            dtButtons.Add(KHSkin.GetResourceString("YesButton"))
            dtButtons.Add(KHSkin.GetResourceString("NoButton"))
            Dim iMessageBoxResult = ShowMessage(GetWindow(Me), GetResourceString("ConfirmDeleteMsg"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, dtButtons, Nothing, 1)
            If iMessageBoxResult = 1 Then
                DeleteCategory()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape offers three buttons. Button 1 saves through SaveClientContactInfo without running
    ''' the validation that the save buttons run, and closes only if that returns True. Button 2
    ''' closes without saving. Button 3 leaves the window open.
    ''' </summary>
    Private Sub Window_KeyDown_1(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Dim dtButtons As New List(Of String)
            dtButtons.Add(KHSkin.GetResourceString("SaveExitButton"))
            dtButtons.Add(KHSkin.GetResourceString("ExitButton"))
            dtButtons.Add(KHSkin.GetResourceString("CancelButton"))
            Dim iMessageBoxResult = ShowMessage(GetWindow(Me), GetResourceString("ConfirmCloseMessage"), GetResourceString("ConfirmClose"), MessageDialog.IconType.Question, dtButtons, Nothing, 1)
            Select Case iMessageBoxResult
                Case 1
                    If SaveClientContactInfo() Then
                        Me.Close()
                    End If
                Case 2
                    Me.Close()
                Case 3
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Same flow as btnCrossRefChange_Click_1, but without its check for visible rows.
    ''' </summary>
    Private Sub gcTVCrossRef_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        FetchContactCode()
        Dim iSelectedItemIndex = gcCrossRef.View.FocusedRowHandle
        Dim oChangeCrossRefDetails As New MaintainContactCrossRefWindow(txtClientCode.Text, _LinkToCode, _LinkToName, _Relation)
        oChangeCrossRefDetails.Owner = GetWindow(Me)
        If oChangeCrossRefDetails.ShowDialog().GetValueOrDefault Then
            FetchCrossReferenceContacts()
            gcCrossRef.SelectItem(iSelectedItemIndex)
            gcCrossRef.View.Focus()
            gcCrossRef.View.FocusedRowHandle = iSelectedItemIndex
        End If
    End Sub
    Private Sub gTVOtherDetails_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        ' Opens the edit window only when a row is selected. Otherwise it shows the select-record
        ' message in lblError.
        If gcOtherDetails.SelectedItems.Count > 0 Then
            Dim iSelectedItemIndex = gcOtherDetails.View.FocusedRowHandle
            FetchOtherContactDetails()
            Dim oChangeOtherContacts As MaintainContactOtherContactWindow = Nothing
            Try
                oChangeOtherContacts = New MaintainContactOtherContactWindow(txtClientCode.Text, _OtherContactDetailsClientNumber)
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
            If Not oChangeOtherContacts Is Nothing Then
                oChangeOtherContacts.Owner = GetWindow(Me)
                If oChangeOtherContacts.ShowDialog().GetValueOrDefault Then
                    FetchLatestOtherContactDetails()
                    gcOtherDetails.SelectItem(iSelectedItemIndex)
                    gcOtherDetails.View.Focus()
                    gcOtherDetails.View.FocusedRowHandle = iSelectedItemIndex
                End If
            End If
        Else
            lblError.Content = GetResourceString("SelectRecord")
        End If
    End Sub
    Private Sub gcTVCategories_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        ChangeCategory()
    End Sub
    ''' <summary>
    ''' Loads the focused rate's fee earner, rate and modify date into fields before they are passed
    ''' to ChargeOutRateDialog. After a True result, the rates grid is refetched and the row handle
    ''' is reapplied.
    ''' </summary>
    Private Sub gcTCClientChargeOutRateIndicator_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs)
        FetchChargeOutRateIndicator()
        Dim iSelectedItemIndex = gcClientChargeOutRateIndicator.View.FocusedRowHandle
        Dim oChangeCrossRefDetails As New ChargeOutRateDialog(txtClientCode.Text, _ChargeoutRateIndFeCode, _ChargeoutRateIndRate, _ChargeoutRateIndModifyDate)
        oChangeCrossRefDetails.Owner = GetWindow(Me)
        If oChangeCrossRefDetails.ShowDialog().GetValueOrDefault Then
            FetchClientChargeOutRates()
            gcClientChargeOutRateIndicator.SelectItem(iSelectedItemIndex)
            gcClientChargeOutRateIndicator.View.Focus()
            gcClientChargeOutRateIndicator.View.FocusedRowHandle = iSelectedItemIndex
        End If
    End Sub
    ''' <summary>
    ''' On KeyDown the pressed key is not yet in the text, so this reflects the previous text. KeyUp
    ''' below repeats the check with the updated text.
    ''' </summary>
    Private Sub txtEmail_KeyDown(sender As Object, e As KeyEventArgs)
        ' The email button is shown only for non-empty text that passes ValidateInvalidError.
        ' Otherwise it collapses.
        If Not String.IsNullOrEmpty(txtEmail.Text) Then
            If ValidateInvalidError() Then
                btnEmail.Visibility = Visibility.Visible
            Else
                btnEmail.Visibility = Visibility.Collapsed
            End If
        Else
            btnEmail.Visibility = Visibility.Collapsed
        End If
    End Sub
    Private Sub txtEmail_KeyUp(sender As Object, e As KeyEventArgs)
        ' Runs after the key has changed the text, so the button's visibility matches what is now
        ' typed.
        If Not String.IsNullOrEmpty(txtEmail.Text) Then
            If ValidateInvalidError() Then
                btnEmail.Visibility = Visibility.Visible
            Else
                btnEmail.Visibility = Visibility.Collapsed
            End If
        Else
            btnEmail.Visibility = Visibility.Collapsed
        End If
    End Sub
    Private Sub chkIsDeceased_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        ' Checking deceased enables the date and also checks liquidation. Unchecking clears
        ' liquidation and disables the date. A Nothing IsChecked falls into the Else branch.
        If chkIsDeceased.IsChecked Then
            ddDeceasedDate.IsEnabled = True
            chkLiquidation.IsChecked = True
        Else
            chkLiquidation.IsChecked = False
            ddDeceasedDate.IsEnabled = False
        End If
    End Sub

End Class
