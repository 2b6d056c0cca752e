''' <summary>
''' Supplies interface text built from configurable terminology. Each read-only property either
''' returns a base label held by Globals or KHCommonControls.SharedProc, or joins that label with
''' fixed words such as Select, Code or A/c. The class keeps no fields of its own, so every getter
''' rereads its source on each access and follows whatever that source holds at the moment; no call
''' order is required. A date pattern from the current culture and a skin key string are exposed the
''' same way. Because VB's &amp; treats Nothing as an empty string, a composed property never
''' returns Nothing, while a passthrough property returns its source exactly as it is.
''' </summary>
Public Class OptionalComponentSettings

#Region "Custom Format Options"
    ''' <summary>
    ''' Read from the current culture on every access, so the result follows the culture in force at
    ''' that moment; for example en-GB gives dd/MM/yyyy and en-US gives M/d/yyyy.
    ''' </summary>
    Public ReadOnly Property ShortDatePattern As String
        Get
            'Date formats dd/MM/yyyy is regional setting so can be changed
            Return System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        End Get
    End Property
#End Region

#Region "Custom Terminology"
    Public ReadOnly Property PartnerLabel As String
        Get
            ' Returned unchanged, so whatever Globals holds, including Nothing, reaches the
            ' caller; the other plain label properties below behave the same way.
            Return Globals.PartnerLabel
        End Get
    End Property

    Public ReadOnly Property MatterLabel As String
        Get
            Return Globals.MatterLabel
        End Get
    End Property

    Public ReadOnly Property MatterRef As String
        Get
            ' Joins the matter label with a fixed suffix, so a label of Matter yields Matter Ref;
            ' every composed property below follows this pattern of fixed words around a single
            ' label.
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

    Public ReadOnly Property ClientCode As String
        Get
            ' If Globals.ClientLabel were Nothing, VB concatenation would treat it as empty and
            ' this would return " Code" with a leading space rather than Nothing.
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

    Public ReadOnly Property ClientLedgerControl As String
        Get
            Return Globals.ClientLabel & " Ledger Control"
        End Get
    End Property

    Public ReadOnly Property SelectClientLedgerControl As String
        Get
            ' Differs from ClientLedgerControl by the Select prefix and the A/c suffix; with
            ' Client as the label the text reads Select Client Ledger Control A/c.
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
            ' With Client as the label this gives Default Client A/c, while SelectClientCurrent
            ' gives Select Current Client Bank A/c, so the two texts do not share a common stem
            ' and each must be edited on its own.
            Return "Default " & Globals.ClientLabel & " A/c"
        End Get
    End Property

    Public ReadOnly Property SelectClientCurrent As String
        Get
            Return "Select Current " & Globals.ClientLabel & " Bank A/c"
        End Get
    End Property

    Public ReadOnly Property FELabel As String
        Get
            ' Fee earner wording comes from KHCommonControls.SharedProc rather than Globals; this
            ' value and the next two are returned unchanged.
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

    Public ReadOnly Property FeeEarnerName As String
        Get
            Return KHCommonControls.SharedProc.FeeEarnerLabel & " Name"
        End Get
    End Property

    Public ReadOnly Property FeeEarnersLabel As String
        Get
            ' The plural is formed by appending a literal s to the shared label, so Fee Earner
            ' becomes Fee Earners; the label itself is not inspected first.
            Return KHCommonControls.SharedProc.FeeEarnerLabel & "s"
        End Get
    End Property

    Public ReadOnly Property EditFeeEarnerBreakdown As String
        Get
            Return "Edit " & KHCommonControls.SharedProc.FeeEarnerLabel & " Breakdown"
        End Get
    End Property

    Public ReadOnly Property MaintainFeeEarners As String
        Get
            Return "Maintain " & KHCommonControls.SharedProc.FeeEarnerLabel & "s"
        End Get
    End Property

    Public ReadOnly Property SelectFeeEarner As String
        Get
            Return "Select " & KHCommonControls.SharedProc.FeeEarnerLabel
        End Get
    End Property

    Public ReadOnly Property SelectCaseAssociate As String
        Get
            ' Case associate texts are built from Globals.CaseLabel, so with Case as the label
            ' this reads Select Case Associate.
            Return "Select " & Globals.CaseLabel & " Associate"
        End Get
    End Property

    Public ReadOnly Property AddCaseAssociate As String
        Get
            Return "Add " & Globals.CaseLabel & " Associate"
        End Get
    End Property

    Public ReadOnly Property AddCaseAssociateProfessional As String
        Get
            Return "Add " & Globals.CaseLabel & " Associate Professional"
        End Get
    End Property

    Public ReadOnly Property SelectMergeCaseAssociate As String
        Get
            Return "Select Merge " & Globals.CaseLabel & " Associate"
        End Get
    End Property

    Public ReadOnly Property MatterCodeLabel As String
        Get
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
            ' The trailing word is lowercase here, so with Case as the label the text reads Select
            ' Case plan, unlike the title-cased Case Plan texts around it.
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
            ' Pluralised by appending s, as with FeeEarnersLabel, so Case becomes Linked Cases.
            Return "Linked " & Globals.CaseLabel & "s"
        End Get
    End Property

    Public ReadOnly Property AddMatterEstimatedFees As String
        Get
            Return "Add " & Globals.MatterLabel & " Estimated Fees"
        End Get
    End Property

    Public ReadOnly Property MaintainOtherCaseDetails As String
        Get
            Return "Maintain Other " & Globals.CaseLabel & " Details"
        End Get
    End Property

    Public ReadOnly Property ContactLabel As String
        Get
            ' Contact texts all derive from Globals.ContactLabel; this one returns it unchanged,
            ' and the following ones add a plural s or fixed words around it.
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
            ' The leading underscore is kept in the returned text; where a WPF label or button
            ' shows it, the underscore marks the following letter as the access key rather than
            ' appearing on screen.
            Return "_Apply To All " & Globals.MatterLabel & "s"
        End Get
    End Property

#End Region

    Public ReadOnly Property bgHighlightBrushKey As String
        Get
            ' Returns the string held by KHSkins.KHSkin.bgHighlightBrushKey unchanged, read again
            ' on each access like every other property here.
            Return KHSkins.KHSkin.bgHighlightBrushKey
        End Get
    End Property

End Class
