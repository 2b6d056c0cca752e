#Region "Imports"
Imports System.ServiceModel
Imports EvlavelData
Imports DevExpress.Xpf.Grid
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports KHAzureFunctions.caller
Imports System.Web.UI
#End Region 'Imports

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class MatterDetailsWindow
    Inherits System.Windows.Window
    Implements ICenterForm, IDialog

#Region "Variables"


    Private _SetFocusTo As HighlightField
    ''' <summary>
    ''' Const values are fixed at compile time and cannot differ per instance or change at run time.
    ''' </summary>
    Private Const nDesignWidth As Integer = 850
    Private Const nDesignHeight As Integer = 680
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Being WithEvents, any Handles-bound handlers follow this field. Assigning a new selector
    ''' moves them to it, and assigning Nothing detaches them.
    ''' </summary>
    Friend WithEvents m_oMatterSelector As MatterSelector
    Friend WithEvents m_oMaintainOtherCaseDetail As OtherCaseDialog
    ''' <summary>
    ''' Nothing until assigned, so reading Rows or Columns before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Private dtUDFData As DataTable
    Private dtOtherCase As DataTable
    Private CurrentGroupId As Integer
    Private msCurrentMatterCode As String
    Private mbLoading As Boolean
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
    Dim ChargeArrangement As String
    Private _FromPage As String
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
    Private ChargeRateLevel As Integer
    ''' <summary>
    ''' Typed as plain Window, so only Window events can be handled through this field, whatever
    ''' subclass is assigned to it.
    ''' </summary>
    Friend WithEvents m_oME As System.Windows.Window

#End Region       'Variables

#Region "Properties"


#End Region       'Properties

#Region "Controls"
    Friend WithEvents radioOption1 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption2 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption3 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption4 As System.Windows.Controls.RadioButton
    Friend WithEvents radioOption5 As System.Windows.Controls.RadioButton
#End Region       'Controls

End Class
