#Region "Imports"
Imports System.ServiceModel
Imports EvlavelData
Imports DevExpress.Xpf.Grid
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports KHAzureFunctions.caller
Imports System.Web.UI
#End Region 'Imports

Partial Public Class MatterDetailsWindow
    Inherits System.Windows.Window
    Implements ICenterForm, IDialog

#Region "Variables"


    ''' <summary>
    ''' Backing field for SetFocusTo. AfterLoad reads it through FocusHighlightedField once
    ''' ReloadPage has filled the fields, so it must be set before the window loads.
    ''' </summary>
    Private _SetFocusTo As HighlightField
    ''' <summary>
    ''' Const values are fixed at compile time and cannot differ per instance or change at run time.
    ''' </summary>
    Private Const nDesignWidth As Integer = 850
    Private Const nDesignHeight As Integer = 680
    ''' <summary>
    ''' Backing field for Cancelled. Escape and the Cancel button set it to True. Only a save whose
    ''' UpdateMatterDetails call returns True sets it to False.
    ''' </summary>
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Being WithEvents, any Handles-bound handlers follow this field. Assigning a new selector
    ''' moves them to it, and assigning Nothing detaches them.
    ''' </summary>
    Friend WithEvents m_oMatterSelector As MatterSelector
    ''' <summary>
    ''' Holds the OtherCaseDialog only while EditUserVariable shows it. It is reset to Nothing
    ''' afterwards, so any handlers bound to it detach.
    ''' </summary>
    Friend WithEvents m_oMaintainOtherCaseDetail As OtherCaseDialog
    ''' <summary>
    ''' Nothing until assigned, so reading Rows or Columns before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Private dtUDFData As DataTable
    Private dtOtherCase As DataTable
    Private CurrentGroupId As Integer
    ''' <summary>
    ''' Set once in the constructor and read only by LoadMatterDetails. The grid fetches, the
    ''' deletes and the rate log shown here all use oMainWindow.moCurrentMatter.MatterCode instead.
    ''' </summary>
    Private msCurrentMatterCode As String
    ''' <summary>
    ''' True for the whole of ReloadPage. The Include Retired change handler reads it so that
    ''' setting values during a load does not trigger an extra charge-rate fetch.
    ''' </summary>
    Private mbLoading As Boolean
    ''' <summary>
    ''' The StatuteLimit text exactly as loaded (trimmed, or "" when null), kept alongside the
    ''' parsed date shown in deStatute.
    ''' </summary>
    Private _StatusDate As String
    ''' <summary>
    ''' Shared, so every open instance of this window reads and writes one value. A change made by
    ''' one window is seen by all others and outlives the window that set it.
    ''' </summary>
    Private Shared msCasePlanLabel As String
    ''' <summary>
    ''' Also Shared, with the same one-value-for-all-instances rule as the field above.
    ''' </summary>
    Private Shared msCaseStatus As String
    Private IsLoad As Boolean
    Private _UdfFile As String
    Private _UdfName As String
    Private _SeqNo As String
    ''' <summary>
    ''' The date and number values are kept as String, so parsing and range checks must happen
    ''' wherever they are converted.
    ''' </summary>
    Private _DateValue As String
    Private _NumberValue As String
    Private _ForCopy As String
    Private _Text1 As String
    Private _GotFocus As Boolean

    ''' <summary>
    ''' Dim at class level declares a Private field, the same access as the Private members around
    ''' it.
    ''' </summary>
    Dim IsMatterClosed As Boolean
    Private _oAssociateCode As String
    ''' <summary>
    ''' Decimal keeps money amounts exact in base ten, unlike Double, and starts at zero until
    ''' assigned.
    ''' </summary>
    Dim AmountCollectedUnderChargeArrangement As Decimal
    ''' <summary>
    ''' The charge arrangement code as loaded, kept apart from lkChargeArrangement so the loaded
    ''' value survives whatever the user picks.
    ''' </summary>
    Dim ChargeArrangement As String
    Private _FromPage As String
    ''' <summary>
    ''' OnLoadCasePlan is the case plan as loaded, and OnCloseCasePlan starts equal to it. The Save
    ''' click replaces OnCloseCasePlan with the picker's value, so the two can be compared.
    ''' </summary>
    Private OnLoadCasePlan As String
    Private OnCloseCasePlan As String
    ''' <summary>
    ''' A Date cannot be Nothing. Until assigned it holds Date.MinValue, so an unset start must be
    ''' tested against that value.
    ''' </summary>
    Private startDate As Date
    ''' <summary>
    ''' Integers start at 0, so an unassigned level cannot be told apart from a level of zero.
    ''' </summary>
    Private OldChargeLevel As Integer
    ''' <summary>
    ''' Starts equal to OldChargeLevel. SaveRateChangesLog writes a log only while the two differ,
    ''' then makes them equal again.
    ''' </summary>
    Private ChargeRateLevel As Integer
    ''' <summary>
    ''' Typed as plain Window, so only Window events can be handled through this field, whatever
    ''' subclass is assigned to it.
    ''' </summary>
    Friend WithEvents m_oME As System.Windows.Window

#End Region       'Variables

#Region "Properties"

    ''' <summary>
    ''' The field that the window highlights and focuses once loaded (the top bar's reference fields).
    ''' </summary>
    Public Property SetFocusTo As HighlightField
        Get
            Return _SetFocusTo
        End Get
        Set(ByVal value As HighlightField)
            _SetFocusTo = value
        End Set
    End Property

    ''' <summary>
    ''' Callers read this after the window closes to tell a save from an Escape or Cancel.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

#End Region       'Properties

#Region "Constructors"

    ''' <summary>
    ''' The details of the matter given, or of the current matter when the code is empty (every
    ''' caller passes ""). The fetches and the save work on the main window's current matter.
    ''' </summary>
    Public Sub New(ByVal sMatterCode As String)
        InitializeComponent()
        ' An empty code falls back to the main window's current matter. Both Nothing checks let
        ' the window be built without one, and then the code stays empty for LoadMatterDetails.
        If String.IsNullOrEmpty(sMatterCode) AndAlso oMainWindow IsNot Nothing AndAlso oMainWindow.moCurrentMatter IsNot Nothing Then
            sMatterCode = oMainWindow.moCurrentMatter.MatterCode
        End If
        msCurrentMatterCode = sMatterCode
    End Sub

#End Region       'Constructors

#Region "IDialog and ICenterForm"

    ''' <summary>
    ''' Focusing after the reload means the highlighted field already holds its stored value. It
    ''' also means any tab switch for the original debt happens after the grids are filled.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ReloadPage()
        FocusHighlightedField()
    End Sub

    ''' <summary>
    ''' The window's own Save, Cancel and Escape handlers set Cancelled and close, so these
    ''' interface members have no work of their own.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers, ICenterForm.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Reapplies the current user's control access only. No data is fetched again; ReloadPage
        ' does that.
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Loads the lists, then the matter's stored values, then the grids of its tabs.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        ' The Finally below clears the flag even when a step throws, so change handlers are never
        ' left suppressed after a failed load.
        mbLoading = True
        Try
            ' The wizard lists are bound before LoadMatterDetails assigns the stored codes to the
            ' same pickers, so those codes have items to match.
            LoadLookups()
            LoadMatterDetails()
            FetchCaseAssociates()
            FetchMatterChargeOutRates()
            FetchUserVariables()
            ' These two fetches key on the main window's current matter, not on
            ' msCurrentMatterCode.
            FetchLinkedCases()
            FetchPrintLedgerCosts()
        Finally
            mbLoading = False
        End Try
    End Sub

#End Region       'IDialog and ICenterForm

#Region "Loading"

    ''' <summary>
    ''' Fills a list from a table: the first column is the stored code and the second the text
    ''' shown, unless the view names them.
    ''' </summary>
    Private Shared Sub BindLookup(ByVal oLookup As DevExpress.Xpf.Editors.LookUpEditBase, ByVal oTable As DataTable)
        ' With no table, the lookup keeps whatever items and members it already had.
        If oTable Is Nothing Then Exit Sub
        ' Only members left empty by the view are filled. For example, columns Code and
        ' Description give ValueMember "Code" and DisplayMember "Description", while a one-column
        ' table sets ValueMember only.
        If String.IsNullOrEmpty(oLookup.ValueMember) AndAlso oTable.Columns.Count > 0 Then
            oLookup.ValueMember = oTable.Columns(0).ColumnName
        End If
        If String.IsNullOrEmpty(oLookup.DisplayMember) AndAlso oTable.Columns.Count > 1 Then
            oLookup.DisplayMember = oTable.Columns(1).ColumnName
        End If
        ' ItemsSource is assigned last so that the members are already in place when the items
        ' bind.
        oLookup.ItemsSource = oTable
    End Sub

    ''' <summary>
    ''' The lists the new-matter wizard also reads (WizFetchMatterWizardData: 1 fee earners, 2
    ''' partners, 3 departments, 4 work types, 5 case plans, 6 reference prompts, 13 secretaries,
    ''' 15 file colours), the branches, fee types and item locations.
    ''' </summary>
    Private Sub LoadLookups()
        Try
            ' The current handler's code is the only parameter, so the lists can differ from one
            ' handler to another.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@LoginHandlerCode", CurrentUser.msCurrentHandler)}
            Dim ds As DataSet = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("WizFetchMatterWizardData"), oParams, True)
            ' Index 15 is the highest table read, so anything shorter skips every wizard list and
            ' the prompt labels. The branch, fee type and location lists below still load.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 15 Then
                ' One fee-earner table feeds three pickers: fee earner, billing fee earner and
                ' destroyed by.
                BindLookup(lkFeeEarner, ds.Tables(1))
                BindLookup(lkBillingFeeEarner, ds.Tables(1))
                BindLookup(lkDestroyedBy, ds.Tables(1))
                BindLookup(lkPartner, ds.Tables(2))
                BindLookup(lkDepartment, ds.Tables(3))
                BindLookup(lkWorkType, ds.Tables(4))
                BindLookup(lkCasePlan, ds.Tables(5))
                BindLookup(lkSecretary, ds.Tables(13))
                BindLookup(lkFileColour, ds.Tables(15))
                ' Only the first row of the prompts table is read.
                If ds.Tables(6).Rows.Count > 0 Then
                    ' Blank prompts keep the view's labels.
                    With ds.Tables(6).Rows(0)
                        If .Item("UserPrompt1").ToString.Trim <> "" Then lblFileRef1.Text = .Item("UserPrompt1").ToString.Trim
                        If .Item("UserPrompt2").ToString.Trim <> "" Then lblFileRef2.Text = .Item("UserPrompt2").ToString.Trim
                        If .Item("UserPrompt3").ToString.Trim <> "" Then lblFileRef3.Text = .Item("UserPrompt3").ToString.Trim
                        If .Item("YourRef").ToString.Trim <> "" Then lblYourRef.Text = .Item("YourRef").ToString.Trim
                    End With
                End If
            End If
            ' These three sources sit outside the table-count check, so they bind even when the
            ' wizard data set is short or empty.
            lkBranch.DisplayMember = "Description"
            lkBranch.ValueMember = "Code"
            lkBranch.ItemsSource = Globals.ActiveBranches("")
            lueFeeType.DisplayMember = "Description"
            lueFeeType.ValueMember = "ID"
            lueFeeType.ItemsSource = FeeTypeItem.GetAllTypes()
            ' Only the display path is set. LoadMatterDetails selects the stored location by
            ' matching each item's Code.
            cmLocation.DisplayMemberPath = "Description"
            cmLocation.ItemsSource = ItemLocation.ListItemLocations()
        Catch ex As Exception
            ' A failure part way through leaves every later list unbound. It is logged, not shown.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MATFetchMatterDetails returns the matter's stored values in table 0, its columns named as
    ''' MATUpdateMatterDetails' parameters (with Closed, ClosedDate, OrgClosedDate and
    ''' RevenueClient), then the lists of case statuses (1), deposit types (2), interest codes (3),
    ''' charge arrangements (4) and charge groups (5), and the matter's privilege groups (6).
    ''' </summary>
    Private Sub LoadMatterDetails()
        Try
            ' This is the one fetch keyed on the code chosen in the constructor.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@MatterCode", msCurrentMatterCode)}
            Dim ds As DataSet = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("MATFetchMatterDetails"), oParams, True)
            ' Any result other than 0 from DataSetSafeToUse leaves every field and list as it was.
            If DataSetSafeToUse(ds, 0) <> 0 Then Exit Sub
            ' Index 6 is the highest table read. With fewer tables the lists and permission grid
            ' are skipped, but the stored values below are still filled.
            If ds.Tables.Count > 6 Then
                BindLookup(lkCaseStatus, ds.Tables(1))
                BindLookup(lkDepositType, ds.Tables(2))
                BindLookup(lkInterestCode, ds.Tables(3))
                BindLookup(lkChargeArrangement, ds.Tables(4))
                BindLookup(lkChargeGroup, ds.Tables(5))
                gvPermission.ItemsSource = ds.Tables(6)
            End If
            ' A matter with no row keeps the lists bound but leaves all fields at their view
            ' defaults.
            If ds.Tables(0).Rows.Count = 0 Then Exit Sub
            Dim oRow As DataRow = ds.Tables(0).Rows(0)

            ' Value gives "" for a missing or null column, so text boxes and pickers receive ""
            ' rather than Nothing.
            txtClientCode.Text = Value(oRow, "ClientCode")
            txtMatter.Text = Value(oRow, "Matter")
            txtDescription.Text = Value(oRow, "Description")
            lkFeeEarner.EditValue = Value(oRow, "FeeEarner")
            lkSecretary.EditValue = Value(oRow, "Secretary")
            lkPartner.EditValue = Value(oRow, "Partner")
            lkDepartment.EditValue = Value(oRow, "Department")
            lkWorkType.EditValue = Value(oRow, "WorkType")
            txtOldReference.Text = Value(oRow, "OldRef")
            txtFileReference.Text = Value(oRow, "UserPrompt1")
            txtReference2.Text = Value(oRow, "UserPrompt2")
            txtReference3.Text = Value(oRow, "UserPrompt3")
            txtYourReference.Text = Value(oRow, "YourRef")
            chkIsStatement.IsChecked = Flag(oRow, "Statement")
            chkIsImportant.IsChecked = Flag(oRow, "MarkAsImportance")
            lkCasePlan.EditValue = Value(oRow, "CasePlan")
            ' Both case plan fields start from the stored plan, so they stay equal unless Save
            ' reads a different picker value.
            OnLoadCasePlan = Value(oRow, "CasePlan")
            OnCloseCasePlan = OnLoadCasePlan
            lkCaseStatus.EditValue = Value(oRow, "CaseStatus")
            lkFileColour.EditValue = Value(oRow, "FileColour")
            txtValidToClient.Text = Value(oRow, "ValueToClient")
            ' Only a column that already holds a Date is used. A null or text value leaves
            ' startDate at Date.MinValue.
            startDate = If(oRow.Table.Columns.Contains("Started") AndAlso TypeOf oRow("Started") Is Date, CDate(oRow("Started")), Date.MinValue)
            ' Date.MinValue shows as an empty picker. Otherwise the time of day is dropped.
            deStarted.DateTime = If(startDate = Date.MinValue, CType(Nothing, Date?), startDate.Date)
            _StatusDate = Value(oRow, "StatuteLimit")
            ' Text that does not parse as a date gives Nothing, and the picker shows empty.
            deStatute.DateTime = DateValue(oRow, "StatuteLimit")
            txtDepositName.Text = Value(oRow, "DepositName")
            txtEstimatedFees.Text = Value(oRow, "EstimatedFees")
            chkFixedFees.IsChecked = Flag(oRow, "FixedFee")
            deExpBillDate.DateTime = DateValue(oRow, "ExpBillDate")
            chkIsEstimateGiven.IsChecked = Flag(oRow, "IsEstimateGiven")
            chkIsSection13.IsChecked = Flag(oRow, "IsSection13")
            txtOutLayBudget.Text = Value(oRow, "OutlayBudget")
            lkDepositType.EditValue = Value(oRow, "Type")
            txtComments.Text = Value(oRow, "Comments")
            ShowCommentinAlert.IsChecked = Flag(oRow, "ShowInAlert")
            ' A failed parse sets the level to 0. For example, "" gives 0 and no button, while "3"
            ' checks rb3 alone.
            Integer.TryParse(Value(oRow, "ChargeRateLevel"), OldChargeLevel)
            ChargeRateLevel = OldChargeLevel
            ' For levels 1 to 5 exactly one button is checked, and any other level checks none.
            rb1.IsChecked = (OldChargeLevel = 1)
            rb2.IsChecked = (OldChargeLevel = 2)
            rb3.IsChecked = (OldChargeLevel = 3)
            rb4.IsChecked = (OldChargeLevel = 4)
            rb5.IsChecked = (OldChargeLevel = 5)
            chkEffectivelyComplete.IsChecked = Flag(oRow, "EffectivelyComplete")
            txtPremises.Text = Value(oRow, "Premises")
            txtOverrideClientName.Text = Value(oRow, "Overridename")
            txtOverrideSalutation.Text = Value(oRow, "OverrideSalutation")
            txtOverrideClientAddress.Text = Value(oRow, "OverrideAddress")
            ChargeArrangement = Value(oRow, "ChargeArrangement")
            lkChargeArrangement.EditValue = ChargeArrangement
            txtCurrentArrangement.Text = Value(oRow, "DebtCollectedUnderCurrentArrangement")
            txtAmountCollected.Text = Value(oRow, "TotalDebtAmountCollected")
            ' Text that does not parse as a decimal sets the amount to 0.
            Decimal.TryParse(txtAmountCollected.Text, AmountCollectedUnderChargeArrangement)
            chkMatterChargeOutRateIndicator.IsChecked = Flag(oRow, "ChargeOutRateIndicator")
            ' On load the charge-rate panel follows the stored flag. After that the checkbox's
            ' Checked and Unchecked handlers keep it in step.
            ShowChargeOutRateIndicator(chkMatterChargeOutRateIndicator.IsChecked = True)
            ' Only "M" and "N" (and "C" and "T" below) check a button, so any other stored code
            ' leaves both buttons of a pair unchecked.
            rbBillingTypeMonthly.IsChecked = (Value(oRow, "BillingType") = "M")
            rbBillingTypeNormal.IsChecked = (Value(oRow, "BillingType") = "N")
            rbBillingMethodCharge.IsChecked = (Value(oRow, "BillingMethod") = "C")
            rbBillingMethodTime.IsChecked = (Value(oRow, "BillingMethod") = "T")
            chkPublish.IsChecked = Flag(oRow, "Publish")
            chkIsBeneficary.IsChecked = Flag(oRow, "ClBenYn")
            chkIsExecutor.IsChecked = Flag(oRow, "ClExeYn")
            ddDateofDeath.DateTime = DateValue(oRow, "ClDateAccept")
            txtBalanceOfDebt.Text = Value(oRow, "CSBalDept")
            txtOrginalDebt.Text = Value(oRow, "CsOrgDebt")
            txtRecordNo.Text = Value(oRow, "CsRecordNo")
            lkInterestCode.EditValue = Value(oRow, "CsInterestCode")
            lkCompositeBillingMatter.EditValue = Value(oRow, "CompositeBillingMatter")
            lkBranch.EditValue = Value(oRow, "Branch")
            txtDateFileClosed.Text = Value(oRow, "DateFileClosed")
            ' The stored text is shown first. It stays in the box if no listed item has a matching
            ' Code.
            cmLocation.Text = Value(oRow, "location")
            ' The last item whose Code equals the stored location becomes the selection.
            For Each oLocation As ItemLocation In cmLocation.Items
                If oLocation.Code = Value(oRow, "location") Then cmLocation.SelectedItem = oLocation
            Next
            txtArchiveLocation.Text = Value(oRow, "Archivelocation")
            txtFileBarCodeNo.Text = Value(oRow, "FileBarCodeNo")
            txtBoxBarCodeNo.Text = Value(oRow, "BoxBarCodeNo")
            txtBoxNo.Text = Value(oRow, "BoxNumber")
            deExpectedDestroyedDate.DateTime = DateValue(oRow, "ExpectedDestroyDate")
            deActualDestroyedDate.DateTime = DateValue(oRow, "ActualDestroyDate")
            lkDestroyedBy.EditValue = Value(oRow, "DestroyedBy")
            txtRevenueCheckCharacter.Text = Value(oRow, "CheckCharacter")
            txtRevenueAdditionalCheckCharacter.Text = Value(oRow, "AdditionalCheckCharacter")
            lkBillingFeeEarner.EditValue = Value(oRow, "BillingFEe")
            chkNowinnofee.IsChecked = Flag(oRow, "NoWinNoFee")
            ' The fee type is set only when the column exists and is not null. A value CInt cannot
            ' convert throws, and the Catch below then skips every field after this one.
            If oRow.Table.Columns.Contains("FeeType") AndAlso Not IsDBNull(oRow("FeeType")) Then lueFeeType.EditValue = CInt(oRow("FeeType"))
            ' The closed state is kept in a field as well as in the checkbox, so the value as
            ' loaded remains after the user edits the box.
            IsMatterClosed = Flag(oRow, "Closed")
            chkClosed.IsChecked = IsMatterClosed
            tbCloseDate.Text = Value(oRow, "ClosedDate")
            tbOrgClosedDate.Text = Value(oRow, "OrgClosedDate")
            isRevenueClient = Flag(oRow, "RevenueClient")
        Catch ex As Exception
            ' Fields already filled before a failure keep their values, and the rest stay at their
            ' previous contents.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>The column's text, trimmed, or "" when the column is missing or null.</summary>
    Private Shared Function Value(ByVal oRow As DataRow, ByVal sColumn As String) As String
        ' The Contains check comes first, so a missing column gives "" instead of throwing. DBNull
        ' also gives "".
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return String.Empty
        Return oRow(sColumn).ToString.Trim
    End Function

    ''' <summary>True for a true bit, 1, "Y", "Yes" or "True".</summary>
    Private Shared Function Flag(ByVal oRow As DataRow, ByVal sColumn As String) As Boolean
        ' Upper-casing lets "y", "yes" and "true" match. "-1" is accepted as well, and any other
        ' text, including "", "N" and "0", gives False.
        Select Case Value(oRow, sColumn).ToUpper
            Case "Y", "YES", "TRUE", "1", "-1"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' The text parses with Date.TryParse under the current culture and the time is dropped. For
    ''' example, "01/02/2020 10:30" gives that date at midnight, while "" or unparseable text gives
    ''' Nothing.
    ''' </summary>
    Private Shared Function DateValue(ByVal oRow As DataRow, ByVal sColumn As String) As Date?
        Dim dValue As Date
        If Date.TryParse(Value(oRow, sColumn), dValue) Then Return dValue.Date
        Return Nothing
    End Function

    Private Sub FetchLinkedCases()
        Try
            ' Besides the matter code, the same statement takes a function name, here
            ' "LinkedCases".
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@MATTERCODE", oMainWindow.moCurrentMatter.MatterCode),
                                                      New OleDb.OleDbParameter("@FUNCTION", "LinkedCases")}
            dxgLinkedCases.ItemsSource = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetLinkedCases"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>The print ledger costs kept for this matter (FetchPrintLedgerCost at the matter's location).</summary>
    Private Sub FetchPrintLedgerCosts()
        Try
            ' The location "matter" is the same one the insert, change and delete handlers pass,
            ' so all of them work on one set of rows.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@RecordID", ""),
                                                      New OleDb.OleDbParameter("@Location", "matter"),
                                                      New OleDb.OleDbParameter("@Code", oMainWindow.moCurrentMatter.MatterCode)}
            dxgPrintLedgerCosts.ItemsSource = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchPrintLedgerCost"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows and focuses the field the caller asked for (SetFocusTo); NoField leaves the first tab.
    ''' </summary>
    Private Sub FocusHighlightedField()
        ' Only the listed cases assign a field. Any other value, such as NoField, leaves nothing
        ' highlighted and the tab unchanged.
        Dim oField As DevExpress.Xpf.Editors.TextEdit = Nothing
        Select Case _SetFocusTo
            Case HighlightField.User1 : oField = txtFileReference
            Case HighlightField.User2 : oField = txtReference2
            Case HighlightField.User3 : oField = txtReference3
            Case HighlightField.YourRef : oField = txtYourReference
            Case HighlightField.OldRef : oField = txtOldReference
            Case HighlightField.RecNo : oField = txtRecordNo
            ' The original debt box sits on the other details tab, so that tab is selected before
            ' the focus call.
            Case HighlightField.OriginalDebt
                oField = txtOrginalDebt
                tcMatter.SelectedItem = tbOtherDetails
        End Select
        If oField IsNot Nothing Then
            ' The yellow background is never reset, so it stays for the life of the window.
            oField.Background = Brushes.LightYellow
            oField.Focus()
        End If
    End Sub

    Private Sub ShowChargeOutRateIndicator(ByVal bShow As Boolean)
        ' Collapsed, unlike Hidden, frees the layout space of the grid and its buttons.
        Dim nVisibility As Visibility = If(bShow, Visibility.Visible, Visibility.Collapsed)
        gcMatterChargeOutRateIndicator.Visibility = nVisibility
        btnAddControls.Visibility = nVisibility
        chkIncludeRetired.Visibility = nVisibility
        lkChargeGroup.Visibility = nVisibility
        btnAddExistingChargeRates.Visibility = nVisibility
    End Sub

#End Region       'Loading

#Region "Saving"

    ''' <summary>
    ''' Logs a change of the matter's charge rate level (from the level loaded to the one saved).
    ''' </summary>
    Private Sub SaveRateChangesLog()
        ' An unchanged level makes no database call.
        If OldChargeLevel = ChargeRateLevel Then Exit Sub
        ' For example, moving from level 2 to level 4 logs "Updated Matter Charge Rate Level from
        ' ( 2 ) to ( 4 )".
        Dim sEvent As String = "Updated Matter Charge Rate Level from ( " & OldChargeLevel.ToString & " ) to ( " & ChargeRateLevel.ToString & " )"
        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@User", CurrentUser.msCurrentHandler),
                                                  New OleDb.OleDbParameter("@Event", sEvent),
                                                  New OleDb.OleDbParameter("@FromWhere", "Matter Details"),
                                                  New OleDb.OleDbParameter("@AffectedTo", oMainWindow.moCurrentMatter.MatterCode)}
        ' This call has no Try, so a database failure propagates to whoever called this method.
        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveRateChangesLog"), oParams, True)
        ' After logging, both levels are equal, so a second call logs nothing until the level
        ' changes again.
        OldChargeLevel = ChargeRateLevel
    End Sub

    ''' <summary>
    ''' The update returned 0: shows what the database logged against this matter for the handler.
    ''' </summary>
    Private Sub GetExceptionLog()
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode),
                                                      New OleDb.OleDbParameter("@UserCode", CurrentUser.msCurrentHandler)}
            Dim dt As DataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetExceptionLog"), oParams)
            ' When nothing was logged, no message is shown.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub
            ' Only the first column of each row is used, and each row becomes one line. For
            ' example, two rows give a two-line message.
            Dim sMessage As String = String.Join(Environment.NewLine, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString.Trim))
            Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            Globals.ShowMessage(Window.GetWindow(Me), sMessage, ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region       'Saving

#Region "Handlers"

    ''' <summary>
    ''' Escape closes the window without running the save.
    ''' </summary>
    Private Sub MaintainMaters_KeyDown_1(ByVal sender As Object, ByVal e As Input.KeyEventArgs)
        ' Escape closes without saving.
        If e.Key = Input.Key.Escape Then
            Cancelled = True
            Close()
        End If
    End Sub

    Private Sub btnSaveMatter_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The case plan is captured before saving, and a cleared picker is recorded as "".
        OnCloseCasePlan = If(lkCasePlan.EditValue Is Nothing, "", lkCasePlan.EditValue.ToString)
        ' When the update does not return True, the window stays open with the user's edits.
        If UpdateMatterDetails() Then
            Cancelled = False
            Close()
        End If
    End Sub

    Private Sub btnCancel_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Cancelled = True
        Close()
    End Sub

    Private Sub btnFileColorUnset_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Clearing sets the value to Nothing, whereas a load without a colour sets "".
        lkFileColour.EditValue = Nothing
    End Sub

    Private Sub btnView_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oFees As New MatterEstimatedFeesDialog With {.Owner = Me}
        oFees.ShowDialog()
    End Sub

    Private Sub btnSearchBillingMatter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' A cleared picker passes "" to the search, and the text held in sMatter is written back
        ' after the search returns.
        Dim sMatter As String = If(lkCompositeBillingMatter.EditValue Is Nothing, "", lkCompositeBillingMatter.EditValue.ToString)
        Globals.DoMatterSearch(Me, sMatter, True)
        lkCompositeBillingMatter.EditValue = sMatter
    End Sub

#Region "Case associates"

    Private Sub btnAddCaseAssocaites_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The associates grid is fetched again however the dialog closes.
        Dim oAdd As New CaseAssociatesDialog(oMainWindow.moCurrentMatter.MatterCode, CaseAssociatesDialog.MatterStatus.MatterExists) With {.Owner = Me}
        oAdd.ShowDialog()
        FetchCaseAssociates()
    End Sub

    ''' <summary>
    ''' A client picked from the contacts becomes an associate of this matter.
    ''' </summary>
    Private Sub btnAddExistingCaseAssociates_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oPick As New ContactSelectionDialog(False) With {.Owner = Me}
        oPick.ShowDialog()
        ' A cancelled pick or no contact inserts nothing and skips the grid refresh.
        If oPick.Cancelled OrElse oPick.SelectedContact Is Nothing Then Exit Sub
        Try
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode),
                                                      New OleDb.OleDbParameter("@ClientCode", oPick.SelectedContact.Code)}
            ' A failed insert is logged, and the grid is fetched again either way.
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertClientAsCaseAssociate"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        FetchCaseAssociates()
    End Sub

    Private Sub btnChangeCaseAssociates_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' With no visible rows there is no focused associate to edit.
        If gcCaseAsociates.VisibleRowCount = 0 Then Exit Sub
        Dim oEdit As New CaseAssociatesNameAdd(gcCaseAsociates.GetFocusedRowCellValue("NAMECODE").ToString.Trim,
                                               gcCaseAsociates.GetFocusedRowCellValue("CONTYPE").ToString.Trim,
                                               CInt(gcCaseAsociates.GetFocusedRowCellValue("CONNUM"))) With {.Owner = Me}
        oEdit.ShowDialog()
        FetchCaseAssociates()
    End Sub

    Private Sub btnDeleteCaseAssocaites_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If gcCaseAsociates.VisibleRowCount = 0 Then Exit Sub
        Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
        ' Only a result of 1 from the Yes/No message deletes; any other result leaves the
        ' associate.
        If Globals.ShowMessage(Me, ResCode.GetResourceString("ConfirmDelete"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, lstButtons, Nothing, 2) = 1 Then
            DeleteCaseAssociates()
        End If
    End Sub

    ''' <summary>
    ''' The focused associate's name, salutation and address replace the client's on this matter.
    ''' </summary>
    Private Sub btnSetOverride_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If gcCaseAsociates.VisibleRowCount = 0 Then Exit Sub
        ' A focused row not backed by a DataRowView, or no focused row at all, is ignored.
        Dim oRow As DataRowView = TryCast(gcCaseAsociates.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        ' Value gives "" for any missing column, so a row lacking a part clears that override box.
        txtOverrideClientName.Text = Value(oRow.Row, "NAME1")
        txtOverrideSalutation.Text = Value(oRow.Row, "SALUTATION")
        txtOverrideClientAddress.Text = Value(oRow.Row, "ADDRESS")
    End Sub

#End Region

#Region "Charge-out rates"

    Private Sub chkMatterChargeOutRateIndicator_Checked_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowChargeOutRateIndicator(True)
    End Sub

    Private Sub chkMatterChargeOutRateIndicator_Unchecked_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowChargeOutRateIndicator(False)
    End Sub

    Private Sub chkIncludeRetired_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        ' During ReloadPage the fetch is skipped, because ReloadPage fetches the rates itself.
        If Not mbLoading Then FetchMatterChargeOutRates()
    End Sub

    Private Sub btnAddChargeOutRateIndicator_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oAdd As New MaintainMatterChargeOutRateIndicatorWindow(oMainWindow.moCurrentMatter.MatterCode) With {.Owner = Me}
        ' The rates grid is fetched again only when the dialog returns True.
        If oAdd.ShowDialog() = True Then FetchMatterChargeOutRates()
    End Sub

    Private Sub btnChangeChargeOutRateIndicator_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If gcMatterChargeOutRateIndicator.VisibleRowCount = 0 Then Exit Sub
        ' This runs before the dialog is built, and the dialog takes the three _ChargeoutRateInd
        ' values as arguments.
        FetchChargeOutRateIndicator()
        Dim oChange As New MaintainMatterChargeOutRateIndicatorWindow(oMainWindow.moCurrentMatter.MatterCode, _ChargeoutRateIndFeCode, _ChargeoutRateIndRate, _ChargeoutRateIndModifyDate) With {.Owner = Me}
        If oChange.ShowDialog() = True Then FetchMatterChargeOutRates()
    End Sub

    Private Sub btnDeleteChargeOutRateIndicator_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' With no visible rows nothing is deleted.
        If gcMatterChargeOutRateIndicator.VisibleRowCount > 0 Then DeleteChargeOutRateIndicator()
    End Sub

    Private Sub btnDeleteAllChargeOutRateIndicator_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' No row check is made here before the delete call.
        DeleteAllChargeOutRateIndicator()
    End Sub

    Private Sub lkChargeGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Index 0 is the all-handlers entry, and any other index is a specific charge group.
        If lkChargeGroup.SelectedIndex <= 0 OrElse lkChargeGroup.EditValue Is Nothing Then
            btnAddExistingChargeRates.Content = "All Handlers"
            btnAddExistingChargeRates.ToolTip = "Add all existing Handlers"
        Else
            btnAddExistingChargeRates.Content = String.Format("Add all {0} CG Handlers", lkChargeGroup.EditValue.ToString.Trim)
            btnAddExistingChargeRates.ToolTip = String.Format("Add all {0} charge group handlers", lkChargeGroup.EditValue.ToString.Trim)
        End If
    End Sub

    ''' <summary>
    ''' Adds the rates of every handler (or of the chosen charge group's handlers) to the matter.
    ''' </summary>
    Private Sub btnAddExistingChargeRates_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
            ' The picker's display text, lowered, fills the confirmation message.
            If Globals.ShowMessage(Me, ResCode.GetResourceString("AddAllTypeConfirmation", lkChargeGroup.DisplayText.ToLower), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Question, lstButtons, Nothing, 1) = 1 Then
                Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode),
                                                          New OleDb.OleDbParameter("@HandlerType", If(lkChargeGroup.SelectedIndex <= 0 OrElse lkChargeGroup.EditValue Is Nothing, "FeeEarners", lkChargeGroup.EditValue.ToString.Trim))}
                ' The statement runs as a non-query, so no rows come back from it; the grid fetch
                ' that follows shows its effect.
                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATFetchAllMatterChargeOutRates"), oParams, True)
                FetchMatterChargeOutRates()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "User variables"

    Private Sub tvOtherCaseDetails_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        EditUserVariable()
    End Sub

    Private Sub bChange_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        EditUserVariable()
    End Sub

    ''' <summary>
    ''' The focused variable in the field editor, which steps through the others of the grid's table.
    ''' </summary>
    Private Sub EditUserVariable()
        ' Both the double-click and the Change button route here, so both share the empty-grid and
        ' non-DataRowView guards.
        If gcUserVariables.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(gcUserVariables.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        ' The grid's whole table goes to the dialog along with the focused row's field name and
        ' value.
        dtUDFData = TryCast(gcUserVariables.ItemsSource, DataTable)
        ' "UDF:" is the same file prefix the delete uses, so both work on one set of variables.
        m_oMaintainOtherCaseDetail = New OtherCaseDialog(1, "UDF:", Value(oRow.Row, "FIELDNAME"), txtClientCode.Text, txtDescription.Text, Value(oRow.Row, "Value"), dtUDFData) With {.Owner = Me}
        m_oMaintainOtherCaseDetail.ShowDialog()
        ' Dropping the reference detaches any WithEvents handlers from the closed dialog.
        m_oMaintainOtherCaseDetail = Nothing
        FetchUserVariables()
    End Sub

    Private Sub bDelete_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        If gcUserVariables.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(gcUserVariables.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        Try
            ' The matter code, the "UDF:" prefix and the field name together identify the variable
            ' to remove.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode),
                                                      New OleDb.OleDbParameter("@FILEPREFIX", "UDF:"),
                                                      New OleDb.OleDbParameter("@FIELDNAME", Value(oRow.Row, "FIELDNAME"))}
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("OtherCaseDetailsDelete"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' The grid is fetched again even when the delete failed and was logged.
        FetchUserVariables()
    End Sub

#End Region

#Region "Permissions"

    ''' <summary>
    ''' Each change flips the group's membership of this matter, as the client details do for a client.
    ''' </summary>
    Private Sub TableView_CellValueChanging_1(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        ' The edited row must be a DataRowView, because group and membership are read from its
        ' row.
        Dim drView As DataRowView = TryCast(e.Row, DataRowView)
        If drView Is Nothing Then Exit Sub
        Dim nGroupId As Integer = 0
        ' A missing or non-numeric GroupID leaves the group as 0.
        Integer.TryParse(Value(drView.Row, "GroupID"), nGroupId)
        ' The new state is the opposite of the stored one: "True" or "1" give False, and any other
        ' text, such as "False" or "", gives True.
        Dim bInGroup As Boolean = Not (Value(drView.Row, "IsInGroup") = "True" OrElse Value(drView.Row, "IsInGroup") = "1")
        Try
            ' The flipped state is written back as text. The empty Catch ignores a failed write,
            ' and the database change below still runs.
            drView.Row("IsInGroup") = If(bInGroup, "True", "False")
        Catch ex As Exception
        End Try
        ChangePermissionGroup(oMainWindow.moCurrentMatter.MatterCode, nGroupId, bInGroup)
    End Sub

#End Region

#Region "Transactions"

    Private Sub btnPost_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The dialog opens for the account of the tab shown, and transactions are fetched again
        ' after it closes.
        Dim oPost As New MatterPostTransactionWindow(oMainWindow.moCurrentMatter.MatterCode, TransactionType()) With {.Owner = Me}
        oPost.ShowDialog()
        FetchTransaction()
    End Sub

    Private Sub TransactionChange_Click_1(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The client tab edits the client grid, and any other tab edits the defendants grid.
        ChangeTransaction(If(tbPostTransaction.SelectedItem Is tbClient, gcClient, gcDefendants))
    End Sub

    Private Sub TableView_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        ' Each grid's double-click opens its own grid, whatever tab TransactionType would report.
        ChangeTransaction(gcDefendants)
    End Sub

    Private Sub TableView_RowDoubleClick_1(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        ChangeTransaction(gcClient)
    End Sub

    ''' <summary>The account of the tab shown: "C" for the client's, "D" for the defendants'.</summary>
    Private Function TransactionType() As String
        ' Any tab other than the client tab counts as "D".
        Return If(tbPostTransaction.SelectedItem Is tbClient, "C", "D")
    End Function

    Private Sub ChangeTransaction(ByVal oGrid As DevExpress.Xpf.Grid.GridControl)
        If oGrid.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(oGrid.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        Dim nRecordID As Integer = 0
        ' A missing or non-numeric RecordID is passed as 0.
        Integer.TryParse(Value(oRow.Row, "RecordID"), nRecordID)
        ' The account type comes from which grid was passed, not from the selected tab.
        Dim oChange As New MatterPostTransactionWindow(oMainWindow.moCurrentMatter.MatterCode, If(oGrid Is gcClient, "C", "D"),
                                                       Value(oRow.Row, "ACTRNDATE"), Value(oRow.Row, "ACTRNDESC"), Value(oRow.Row, "ACTRNCODE"),
                                                       Value(oRow.Row, "ACTRNAMT"), Value(oRow.Row, "ACTRNVAT"), Value(oRow.Row, "ACTRNREF"),
                                                       Value(oRow.Row, "ACSEQ"), nRecordID) With {.Owner = Me}
        oChange.ShowDialog()
        FetchTransaction()
    End Sub

#End Region

#Region "Linked cases"

    Private Sub btnLinkedCaseInsert_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oLink As New MaintainMattersLinkedCasesDialog With {.Owner = Me}
        oLink.ShowDialog()
        FetchLinkedCases()
    End Sub

    Private Sub btnLinkedCaseChange_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dxgLinkedCases.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(dxgLinkedCases.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        ' The focused row's record id, case code and relationship go to the dialog, and the list
        ' is fetched again after it closes.
        Dim oLink As New MaintainMattersLinkedCasesDialog(Value(oRow.Row, "RecordID"), Value(oRow.Row, "CaseCode"), Value(oRow.Row, "Relationship")) With {.Owner = Me}
        oLink.ShowDialog()
        FetchLinkedCases()
    End Sub

    Private Sub btnLinkedCaseDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dxgLinkedCases.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(dxgLinkedCases.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
        ' Any answer other than 1 leaves the link in place.
        If Globals.ShowMessage(Me, ResCode.GetResourceString("ConfirmDelete"), "Linked " & Globals.CaseLabel & "s", MessageDialog.IconType.Question, lstButtons, Nothing, 2) <> 1 Then Exit Sub
        Try
            ' The prime matter is the main window's current matter, and the record id comes from
            ' the focused row.
            Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@RecordId", Value(oRow.Row, "RecordID")),
                                                      New OleDb.OleDbParameter("@PrimeMatter", oMainWindow.moCurrentMatter.MatterCode)}
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("LinkMatterDelete"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        FetchLinkedCases()
    End Sub

    Private Sub bbInsert_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' Nothing is passed as the routed arguments, since the click handlers do not read them.
        btnLinkedCaseInsert_Click(sender, Nothing)
    End Sub

    Private Sub bbChange_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        btnLinkedCaseChange_Click(sender, Nothing)
    End Sub

    Private Sub bbDelete_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        btnLinkedCaseDelete_Click(sender, Nothing)
    End Sub

#End Region

#Region "Print ledger costs"

    Private Sub btnPrintLedgerCostsInsert_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' An empty record id and the "matter" location open the entry window to add a cost for
        ' this matter.
        Dim oEntry As New MaintenanceEntryWindow("", "PrintLedgerCosts", "", "matter", "", "", -1, 0, 0D, 0D) With {.Owner = Me}
        If oEntry.ShowDialog() = True Then FetchPrintLedgerCosts()
    End Sub

    Private Sub btnPrintLedgerCostsChange_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dxgPrintLedgerCosts.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(dxgPrintLedgerCosts.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        ' The focused row's record id opens the same entry window on an existing cost.
        Dim oEntry As New MaintenanceEntryWindow(Value(oRow.Row, "RecordID"), "PrintLedgerCosts", "", "matter", "", "", -1, 0, 0D, 0D) With {.Owner = Me}
        If oEntry.ShowDialog() = True Then FetchPrintLedgerCosts()
    End Sub

    Private Sub btnPrintLedgerCostsDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If dxgPrintLedgerCosts.VisibleRowCount = 0 Then Exit Sub
        Dim oRow As DataRowView = TryCast(dxgPrintLedgerCosts.GetFocusedRow, DataRowView)
        If oRow Is Nothing Then Exit Sub
        Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
        ' Here the delete text is the message and ConfirmDelete is the title, the reverse of the
        ' other delete prompts.
        If Globals.ShowMessage(Me, ResCode.GetResourceString("DeletePrintLedgerCost"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, lstButtons, Nothing, 1) = 1 Then
            ' The stored procedure is called by name with the record id and the "matter" location,
            ' and the grid is refreshed afterwards.
            DBCode.FillDataSetWithoutTransactionStayConnected("DeletePrintLedgerCost", {Value(oRow.Row, "RecordID"), "matter"})
            FetchPrintLedgerCosts()
        End If
    End Sub

#End Region

#End Region       'Handlers

#Region "Controls"
    Friend WithEvents radioOption1 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption2 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption3 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption4 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption5 As System.Windows.Controls.RadioButton
#End Region       'Controls

End Class
