Partial Public Class CaseActionWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' A Boolean field starts as False, so the dialog counts as not cancelled until something
    ''' sets Cancelled.
    ''' </summary>
    Dim _Cancelled As Boolean
    Private dsAction As DataSet
    Dim Category As String
    ''' <summary>
    ''' This holds the status argument passed to the constructor, unchanged.
    ''' </summary>
    Dim AccessStatus As String
    ''' <summary>
    ''' This holds the id argument as a string. It is not parsed or checked here.
    ''' </summary>
    Dim ActionID As String
    Dim CasePlan As String

    ''' <summary>
    ''' This is the flag IDialog exposes to the caller. It only stores and returns _Cancelled
    ''' and has no side effects.
    ''' </summary>
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

#Region "Timers"

    ''' <summary>
    ''' This is declared WithEvents so a Handles clause can bind its Tick. A DispatcherTimer
    ''' raises Tick on the UI thread, so its handlers can touch the controls directly.
    ''' </summary>
    Private WithEvents tModifyAssociate As System.Windows.Threading.DispatcherTimer

#End Region

#Region "Controls"

    Friend WithEvents AddAction As CaseActionWindow
    Friend WithEvents gMain As System.Windows.Controls.Grid
    Friend WithEvents gBody As System.Windows.Controls.Grid
    Friend WithEvents bAddAssociated As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bModifyAssociated As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDeleteAssociated As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAddFollowUp As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bModifyFollowUp As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDeleteFollowUp As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAddTask As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bModifyTask As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDeleteTask As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAdd As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bModify As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDelete As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAddEmail As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bModifyEmail As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDeleteEmail As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bAddTaskAssociate As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bModifyTaskAssociate As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDeleteTaskAssociate As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents bDocumentProperty As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents dxlookupCaseTypes As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtActionCode As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtAction As System.Windows.Controls.TextBox
    Friend WithEvents TaskSubTab As DevExpress.Xpf.Core.DXTabControl
    Friend WithEvents tabProperties As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents cmbPriority As DevExpress.Xpf.Editors.ComboBoxEdit
    Friend WithEvents PMileStone As System.Windows.Controls.CheckBox
    Friend WithEvents PBillable As System.Windows.Controls.CheckBox
    Friend WithEvents lkStatus As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents PKYC As System.Windows.Controls.CheckBox
    Friend WithEvents lkFlag As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents RaAction As System.Windows.Controls.RadioButton
    Friend WithEvents RaFixedDate As System.Windows.Controls.RadioButton
    Friend WithEvents RaNote As System.Windows.Controls.RadioButton
    Friend WithEvents RaAppoinment As System.Windows.Controls.RadioButton
    Friend WithEvents RaRemainder As System.Windows.Controls.RadioButton
    Friend WithEvents RaEmail As System.Windows.Controls.RadioButton
    Friend WithEvents RaPhone As System.Windows.Controls.RadioButton
    Friend WithEvents RaDictation As System.Windows.Controls.RadioButton
    Friend WithEvents Raundertaking As System.Windows.Controls.RadioButton
    Friend WithEvents RaStatute As System.Windows.Controls.RadioButton
    Friend WithEvents RaCritical As System.Windows.Controls.RadioButton
    Friend WithEvents RaCourt As System.Windows.Controls.RadioButton
    Friend WithEvents RaScanned As System.Windows.Controls.RadioButton
    Friend WithEvents RaCheque As System.Windows.Controls.RadioButton
    Friend WithEvents RaLink As System.Windows.Controls.RadioButton
    Friend WithEvents CPhotoID As System.Windows.Controls.RadioButton
    Friend WithEvents CNonPhotoID As System.Windows.Controls.RadioButton
    Friend WithEvents CCorporateID As System.Windows.Controls.RadioButton
    Friend WithEvents RaNone As System.Windows.Controls.RadioButton
    Friend WithEvents RaWEB As System.Windows.Controls.RadioButton
    Friend WithEvents RaExport As System.Windows.Controls.RadioButton
    Friend WithEvents RaAll As System.Windows.Controls.RadioButton
    Friend WithEvents RaIn As System.Windows.Controls.RadioButton
    Friend WithEvents RaOut As System.Windows.Controls.RadioButton
    Friend WithEvents RaProcess As System.Windows.Controls.RadioButton
    Friend WithEvents chkAutoPopulate As System.Windows.Controls.CheckBox
    Friend WithEvents chkRequired As System.Windows.Controls.CheckBox
    Friend WithEvents chkAutoAlarm As System.Windows.Controls.CheckBox
    Friend WithEvents chkHoldCurrentCase As System.Windows.Controls.CheckBox
    Friend WithEvents tabFollowupAction As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents barAddFollowUp As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barModifyFollowUp As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barDeleteFollowUp As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents gvFollowUp As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents RecordView As DevExpress.Xpf.Grid.TableView
    Friend WithEvents RaProcessAssociation As System.Windows.Controls.RadioButton
    Friend WithEvents RaAssociateAction As System.Windows.Controls.RadioButton
    Friend WithEvents tabAssociated As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents bPrecedentAccess As System.Windows.Controls.Grid
    Friend WithEvents barSelectAction As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barAddAction As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barChangeAction As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barDeleteAction As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barPrint As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barWord As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barOpenDocument As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barEditAction As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents gvAssociatedDocuments As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents AssociatedView As DevExpress.Xpf.Grid.TableView
    Friend WithEvents tabAutoChanging As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents txtChargeArrangement As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnChargeArrangement As System.Windows.Controls.Button
    Friend WithEvents btnClearArrangement As System.Windows.Controls.Button
    Friend WithEvents txtRecoverable As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents RaPost As System.Windows.Controls.CheckBox
    Friend WithEvents tabCommands As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents barAddCommands As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barModifyCommands As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barDeleteCommands As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents gvRecord As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents FollowUpView As DevExpress.Xpf.Grid.TableView
    Friend WithEvents tabEmail As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents barAddEmail As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barModifyEmail As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barDeleteEmail As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents gvEmail As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents Emailview As DevExpress.Xpf.Grid.TableView
    Friend WithEvents tabTask As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents RaLogged As System.Windows.Controls.RadioButton
    Friend WithEvents RaCaseFee As System.Windows.Controls.RadioButton
    Friend WithEvents RaCasePartner As System.Windows.Controls.RadioButton
    Friend WithEvents RaClientFee As System.Windows.Controls.RadioButton
    Friend WithEvents RaCaseSecretary As System.Windows.Controls.RadioButton
    Friend WithEvents RaClientDelegate As System.Windows.Controls.RadioButton
    Friend WithEvents RaOther As System.Windows.Controls.RadioButton
    Friend WithEvents lkFeehandler As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents RaLoggedTeam As System.Windows.Controls.RadioButton
    Friend WithEvents RaCaseTeam As System.Windows.Controls.RadioButton
    Friend WithEvents RaTeamOther As System.Windows.Controls.RadioButton
    Friend WithEvents lkTeam As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents RaLoggedcompletion As System.Windows.Controls.RadioButton
    Friend WithEvents RaCaseFeecompletion As System.Windows.Controls.RadioButton
    Friend WithEvents RaCasePartnercompletion As System.Windows.Controls.RadioButton
    Friend WithEvents RaClientFeecompletion As System.Windows.Controls.RadioButton
    Friend WithEvents RaAnyPartner As System.Windows.Controls.RadioButton
    Friend WithEvents RaOthercompletion As System.Windows.Controls.RadioButton
    Friend WithEvents lkhandler As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents chkPasswordRequired As System.Windows.Controls.CheckBox
    Friend WithEvents barAddTask As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barModifyTask As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents barDeleteTask As DevExpress.Xpf.Bars.BarButtonItemLinkControl
    Friend WithEvents gvTask As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents Taskview As DevExpress.Xpf.Grid.TableView
    Friend WithEvents lblErrorMessage As System.Windows.Controls.Label
    Friend WithEvents btnSave As System.Windows.Controls.Button
    Friend WithEvents btnExit As System.Windows.Controls.Button

#End Region

#Region "Dialog Handling"
    ''' <summary>
    ''' IDialog requires this member. Cancelling the dialog runs no extra work here.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    ''' <summary>
    ''' IDialog requires this member. Accepting the dialog runs no extra work here.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' This is Private but still satisfies IDialog, so callers can only reach it through an
    ''' IDialog reference, not through a CaseActionWindow variable.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub


#End Region

#Region "Basic Sub/Functions"

    ''' <summary>
    ''' The arguments are stored before InitializeComponent, so anything that runs during
    ''' component setup can already read AccessStatus, ActionID and CasePlan. When Action is
    ''' omitted, CasePlan is an empty string, never Nothing.
    ''' </summary>
    Public Sub New(status As String, id As String, Optional Action As String = "")
        AccessStatus = status
        ActionID = id
        CasePlan = Action

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Not Globals.CanDoPrecedents Then
            bAddEmail.IsEnabled = False
            barAddEmail.IsEnabled = False
            bModifyEmail.IsEnabled = False
            barModifyEmail.IsEnabled = False
            barWord.IsEnabled = False
            bDocumentProperty.IsEnabled = False
            barOpenDocument.IsEnabled = False
            barSelectAction.IsEnabled = False
            barEditAction.IsEnabled = False

        End If

        ' LoadGrid runs after the permission block, so it sees the buttons already enabled or
        ' disabled.
        LoadGrid()


    End Sub

    ''' <summary>
    ''' IDialog requires this member, and Window_Closing calls it with True, so any timer
    ''' cleanup added here also runs when the window closes.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    'Close the timer on close of the window.
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Closing is raised before the window goes away and can still be cancelled through e,
        ' so cleanup here also runs on closes that are later cancelled.
        KillMyTimers(True)
    End Sub

#End Region


End Class
