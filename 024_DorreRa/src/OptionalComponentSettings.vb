' Supplies display text and visibility values for WPF binding. Each read-only property reads a
' configured term from Globals or KHCommonControls.SharedProc, or the current user or culture, and
' often wraps it in fixed English words. Every getter recomputes its value on each read. The class
' raises no change notifications, so a binding shows whatever the shared settings held when it
' last read the property. The ResCode properties near the end pass the term into a named resource
' string instead of concatenating it.
Imports System.Windows
Public Class OptionalComponentSettings

    ''' <summary>
    ''' Collapsed rather than Hidden, so the element takes no layout space when file sharing is off.
    ''' </summary>
    Public ReadOnly Property FileSharingComponentVisibility As Visibility
        Get
            If FileSharingGlobals.FileSharingEnabled Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property FileSharingSetupVisibility As Visibility
        Get
            ' Upper-casing makes the check case-insensitive, so "adm", "Adm" and "ADM" all show
            ' the setup element. If msCurrentHandler is Nothing, ToUpper throws instead of
            ' returning Collapsed.
            If CurrentUser.msCurrentHandler.ToUpper() = "ADM" Then Return Visibility.Visible
            Return Visibility.Collapsed
        End Get
    End Property
    ''' <summary>
    ''' Read from the current culture on every access, for example "dd/MM/yyyy" under en-GB and
    ''' "M/d/yyyy" under en-US.
    ''' </summary>
    Public ReadOnly Property ShortDatePattern As String
        Get
            Return System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        End Get
    End Property
    ''' <summary>
    ''' Pass-through properties like this return the Globals value unchanged, including Nothing if
    ''' that value is Nothing.
    ''' </summary>
    Public ReadOnly Property PartnerLabel As String
        Get
            Return Globals.PartnerLabel
        End Get
    End Property
    Public ReadOnly Property AssociateLabel As String
        Get
            Return Globals.AssociateLabel
        End Get
    End Property
    Public ReadOnly Property MatterLabel As String
        Get
            Return Globals.MatterLabel
        End Get
    End Property
    ''' <summary>
    ''' Built on the configurable matter term, so with MatterLabel "File" this reads "File Ref".
    ''' </summary>
    Public ReadOnly Property MatterRef As String
        Get
            Return Globals.MatterLabel & " Ref"
        End Get
    End Property
    Public ReadOnly Property MatterDescriptionLabel As String
        Get
            Return Globals.MatterLabel & " Description"
        End Get
    End Property
    Public ReadOnly Property CaseMatterLabel As String
        Get
            Return Globals.CaseMatterLabel
        End Get
    End Property
    Public ReadOnly Property CaseLabel As String
        Get
            Return Globals.CaseLabel
        End Get
    End Property
    ''' <summary>
    ''' With ClientLabel "Customer" the result is "Customer Code". The client strings that follow
    ''' use the same pattern with different fixed words.
    ''' </summary>
    Public ReadOnly Property ClientCode As String
        Get
            Return Globals.ClientLabel & " Code"
        End Get
    End Property
    Public ReadOnly Property EnterClientCode As String
        Get
            Return "Enter " & Globals.ClientLabel & " Code"
        End Get
    End Property
    Public ReadOnly Property ClientLabel As String
        Get
            Return Globals.ClientLabel
        End Get
    End Property
    Public ReadOnly Property ClientName As String
        Get
            Return Globals.ClientLabel & " Name"
        End Get
    End Property
    Public ReadOnly Property BranchLabel As String
        Get
            Return Globals.BranchLabel
        End Get
    End Property
    Public ReadOnly Property SelectBranchLabel As String
        Get
            Return "Select " & Globals.BranchLabel
        End Get
    End Property
    Public ReadOnly Property MaintainBranchCodeLabel As String
        Get
            Return "Maintain " & Globals.BranchLabel & " Code"
        End Get
    End Property
    Public ReadOnly Property ClientLedgerControl As String
        Get
            Return Globals.ClientLabel & " Ledger Control"
        End Get
    End Property
    ''' <summary>
    ''' "A/c" is literal text and only the client term varies, for example "Select Customer Ledger
    ''' Control A/c".
    ''' </summary>
    Public ReadOnly Property SelectClientLedgerControl As String
        Get
            Return "Select " & Globals.ClientLabel & " Ledger Control A/c"
        End Get
    End Property
    Public ReadOnly Property ClientDefaultDeposit As String
        Get
            Return "Default " & Globals.ClientLabel & " Deposit A/c"
        End Get
    End Property
    Public ReadOnly Property SelectClientDefaultDeposit As String
        Get
            Return "Select " & Globals.ClientLabel & " Deposit A/c"
        End Get
    End Property
    Public ReadOnly Property ClientCurrent As String
        Get
            Return "Default " & Globals.ClientLabel & " A/c"
        End Get
    End Property
    Public ReadOnly Property SelectClientCurrent As String
        Get
            Return "Select Current " & Globals.ClientLabel & " Bank A/c"
        End Get
    End Property
    ''' <summary>
    ''' The fee-earner terms come from KHCommonControls.SharedProc rather than Globals, so they
    ''' follow that class's values.
    ''' </summary>
    Public ReadOnly Property FELabel As String
        Get
            Return KHCommonControls.SharedProc.FELabel
        End Get
    End Property
    Public ReadOnly Property FSlashELabel As String
        Get
            Return KHCommonControls.SharedProc.FSlashELabel
        End Get
    End Property
    Public ReadOnly Property FeeEarnerLabel As String
        Get
            Return KHCommonControls.SharedProc.FeeEarnerLabel
        End Get
    End Property
    ''' <summary>
    ''' Builds on this class's own FeeEarnerLabel property, so it follows the same SharedProc
    ''' source. A label "Solicitor" gives "Solicitor Name".
    ''' </summary>
    Public ReadOnly Property FeeEarnerName As String
        Get
            Return FeeEarnerLabel & " Name"
        End Get
    End Property
    Public ReadOnly Property FeeEarnersLabel As String
        Get
            ' The plural is formed only by appending "s", so "Fee Earner" becomes "Fee Earners".
            ' No other plural rule is applied, here or in LinkedCases and ContactsLabel.
            Return FeeEarnerLabel & "s"
        End Get
    End Property
    Public ReadOnly Property UserPrompt1 As String
        Get
            ' The user prompts and YourRefPrompt come straight from Globals with no fixed text
            ' added.
            Return Globals.UserPrompt1
        End Get
    End Property
    Public ReadOnly Property UserPrompt2 As String
        Get
            Return Globals.UserPrompt2
        End Get
    End Property
    Public ReadOnly Property UserPrompt3 As String
        Get
            Return Globals.UserPrompt3
        End Get
    End Property
    Public ReadOnly Property YourRefPrompt As String
        Get
            Return Globals.YourRefPrompt
        End Get
    End Property
    Public ReadOnly Property EditFeeEarnerBreakdown As String
        Get
            Return "Edit " & FeeEarnerLabel & " Breakdown"
        End Get
    End Property
    Public ReadOnly Property MaintainFeeEarners As String
        Get
            Return "Maintain " & FeeEarnerLabel & "s"
        End Get
    End Property
    Public ReadOnly Property SelectFeeEarner As String
        Get
            Return "Select " & FeeEarnerLabel
        End Get
    End Property
    Public ReadOnly Property SelectPartner As String
        Get
            Return "Select " & Globals.PartnerLabel
        End Get
    End Property
    Public ReadOnly Property SelectCaseAssociate As String
        Get
            ' Combines two configurable terms with a space between them. With CaseLabel "Case" and
            ' AssociateLabel "Associate" this gives "Select Case Associate".
            Return "Select " & Globals.CaseLabel & " " & Globals.AssociateLabel
        End Get
    End Property
    Public ReadOnly Property AddCaseAssociate As String
        Get
            Return "Add " & Globals.CaseLabel & " " & Globals.AssociateLabel
        End Get
    End Property
    Public ReadOnly Property AddCaseAssociateProfessional As String
        Get
            Return "Add " & Globals.CaseLabel & " " & Globals.AssociateLabel & " Professional"
        End Get
    End Property
    Public ReadOnly Property SelectMergeCaseAssociate As String
        Get
            Return "Select Merge " & Globals.CaseLabel & " " & Globals.AssociateLabel
        End Get
    End Property
    Public ReadOnly Property MatterCodeLabel As String
        Get
            ' MatterCodeLabel and MatterRef both exist and differ only in the suffix, "Code"
            ' versus "Ref".
            Return Globals.MatterLabel & " Code"
        End Get
    End Property
    Public ReadOnly Property MatterDetailsLabel As String
        Get
            Return Globals.MatterLabel & " Details"
        End Get
    End Property
    Public ReadOnly Property SelectMatter As String
        Get
            Return "Select " & Globals.MatterLabel
        End Get
    End Property
    Public ReadOnly Property CasePlanLabel As String
        Get
            Return Globals.CaseLabel & " Plan"
        End Get
    End Property
    Public ReadOnly Property CaseUDFLabel As String
        Get
            Return Globals.CaseLabel & " UDF"
        End Get
    End Property
    Public ReadOnly Property CasePlanCodeLabel As String
        Get
            Return Globals.CaseLabel & " Plan Code"
        End Get
    End Property
    Public ReadOnly Property SelectCasePlan As String
        Get
            ' Unlike CasePlanLabel, "plan" is lower case here, giving for example "Select Case
            ' plan".
            Return "Select " & Globals.CaseLabel & " plan"
        End Get
    End Property
    Public ReadOnly Property ImportCasePlan As String
        Get
            Return "Import " & Globals.CaseLabel & " Plan"
        End Get
    End Property
    Public ReadOnly Property ExportCasePlan As String
        Get
            Return "Export " & Globals.CaseLabel & " Plan"
        End Get
    End Property
    Public ReadOnly Property CaseWorkFlowSetup As String
        Get
            Return Globals.CaseLabel & " Work Flow Setup"
        End Get
    End Property
    Public ReadOnly Property AddCaseType As String
        Get
            Return "Add " & Globals.CaseLabel & " Type"
        End Get
    End Property
    Public ReadOnly Property SelectCaseType As String
        Get
            Return "Select " & Globals.CaseLabel & " Type"
        End Get
    End Property
    Public ReadOnly Property CaseType As String
        Get
            Return Globals.CaseLabel & " Type"
        End Get
    End Property
    Public ReadOnly Property TaskSelectCaseAction As String
        Get
            Return "Task Select " & Globals.CaseLabel & " Action"
        End Get
    End Property
    Public ReadOnly Property NewCase As String
        Get
            Return "New " & Globals.CaseLabel
        End Get
    End Property
    Public ReadOnly Property CopyCase As String
        Get
            Return "Copy " & Globals.CaseLabel
        End Get
    End Property
    Public ReadOnly Property LinkedCases As String
        Get
            Return "Linked " & Globals.CaseLabel & "s"
        End Get
    End Property
    ''' <summary>
    ''' No As clause is declared, so the property is typed Object. A binding still receives the
    ''' label text.
    ''' </summary>
    Public ReadOnly Property EstimatedFee
        Get
            Return Globals.EstimatedFeeLabel
        End Get
    End Property
    Public ReadOnly Property AddMatterEstimatedFees As String
        Get
            ' This matter string is taken whole from Globals rather than assembled here, so its
            ' wording is set entirely by Globals.
            Return Globals.AddMatterEstimatedFeesLabel
        End Get
    End Property
    Public ReadOnly Property MaintainOtherCaseDetails As String
        Get
            Return "Maintain Other " & Globals.CaseLabel & " Details"
        End Get
    End Property
    Public ReadOnly Property ContactLabel() As String
        Get
            Return Globals.ContactLabel
        End Get
    End Property
    Public ReadOnly Property ContactsLabel As String
        Get
            Return Globals.ContactLabel & "s"
        End Get
    End Property
    Public ReadOnly Property ContactTypeLabel As String
        Get
            Return Globals.ContactLabel & " Type"
        End Get
    End Property
    Public ReadOnly Property SelectContactLabel As String
        Get
            Return "Select " & Globals.ContactLabel
        End Get
    End Property
    Public ReadOnly Property SelectContactType As String
        Get
            Return "Select " & Globals.ContactLabel & " Type"
        End Get
    End Property
    Public ReadOnly Property MaintainContact As String
        Get
            Return "Maintain " & Globals.ContactLabel
        End Get
    End Property
    Public ReadOnly Property ContactCrossReference As String
        Get
            Return Globals.ContactLabel & " Cross Reference"
        End Get
    End Property
    Public ReadOnly Property ALApplyToAllMatters As String
        Get
            ' The leading underscore is WPF access-key syntax. In label or button content, the
            ' following "A" becomes the Alt shortcut and the underscore itself is not drawn.
            Return "_Apply To All " & Globals.MatterLabel & "s"
        End Get
    End Property
    '-----------Changes shift the highlight background color as per skin changes-----
    Public ReadOnly Property bgHighlightBrushKey() As String
        Get
            ' Reads the current skin's value on each access, so a skin switch shows up the next
            ' time a binding reads this property.
            Return KHSkins.KHSkin.bgHighlightBrushKey
        End Get
    End Property
    Public ReadOnly Property CaseCodeLabel As String
        Get
            ' From here on, text comes from resource strings looked up by key, with the case or
            ' client label as the only argument. Each resource can place the term where its
            ' wording needs it.
            Return ResCode.GetResourceString("CaseCodeLabel", {Globals.CaseLabel})
        End Get
    End Property
    Public ReadOnly Property ClientRecords As String
        Get
            Return ResCode.GetResourceString("ClientRecords", {Globals.ClientLabel})
        End Get
    End Property
    Public ReadOnly Property ClientContacts As String
        Get
            Return ResCode.GetResourceString("ClientContacts", {Globals.ClientLabel})
        End Get
    End Property
    Public ReadOnly Property ClientCategoryProfile As String
        Get
            Return ResCode.GetResourceString("ClientCategoryProfile", {Globals.ClientLabel})
        End Get
    End Property

    Public ReadOnly Property ClientGroup As String
        Get
            Return ResCode.GetResourceString("ClientGroup", {Globals.ClientLabel})
        End Get
    End Property
    Public ReadOnly Property ClientCurrentAccount As String
        Get
            Return ResCode.GetResourceString("ClientCurrentAccount", {Globals.ClientLabel})
        End Get
    End Property
    Public ReadOnly Property ClientDepositAccount As String
        Get
            Return ResCode.GetResourceString("ClientDepositAccount", {Globals.ClientLabel})
        End Get
    End Property
    Public ReadOnly Property ClientCurrentBalance As String
        Get
            Return ResCode.GetResourceString("ClientCurrentBalance", {Globals.ClientLabel})
        End Get
    End Property
    Public ReadOnly Property ClientDepositBalance As String
        Get
            Return ResCode.GetResourceString("ClientDepositBalance", {Globals.ClientLabel})
        End Get
    End Property
    Public ReadOnly Property GoToCaseDiaryLabel As String
        Get
            ' The resource key "GoToCaseDiary" differs from the property name, so a rename must
            ' keep the key as it stands.
            Return ResCode.GetResourceString("GoToCaseDiary", {Globals.CaseLabel})
        End Get
    End Property
End Class
