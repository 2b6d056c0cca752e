' Holds one case diary entry as a bindable object for a WPF view. Most setters store the value and
' raise PropertyChanged only when it differs, so bound columns refresh only for real changes. Icon
' and tooltip properties are derived from raw codes such as DStatus, WORKPROCESS, ACTIONTYPE,
' DELEGATIONSTATUS and ATTACHMENTS. Each derived icon is cached per item behind a flag; the
' matching setter clears that flag and re-announces the derived property so bindings read it
' again. Bitmaps load lazily through CaseDiaryPage.GetResourceName and GetImage into Shared
' fields, so all items reuse one image per kind. Reload pulls a fresh row by ACTIONID and pushes
' each column through the same setters.
Imports System.Windows

Public Class CaseDiaryItem

    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Shared image cache holding one BitmapFrame per status kind for all instances, filled on
    ''' first use. A field stays Nothing while its resource name comes back empty, so the load is
    ''' tried again on the next recompute.
    ''' </summary>
    Private Shared moGeneratedIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moCompletedIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moDelegatedIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moDelegatedCompleteIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moHasAttachmentIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moNullIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing

    ''' <summary>
    ''' One shared icon per action type code, filled lazily by ActionTypeIcon. The letter in each
    ''' field name is the upper-case code that the Select in ActionTypeIcon matches.
    ''' </summary>
    Private Shared moActionTypeAIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeRIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeQIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeDIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeVIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeFIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypePIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeNIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeEIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeTIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeUIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeSIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeMIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeCIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeOIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeKIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private Shared moActionTypeIIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing

    ''' <summary>
    ''' Per-item cached results of the icon getters. Each ...IconSet flag marks its paired field as
    ''' already computed, so the getter returns the field without re-evaluating until a setter
    ''' clears the flag.
    ''' </summary>
    Private moDiaryStatusIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private mbDiaryStatusIconSet As Boolean = False

    Private moActionTypeIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private mbActionTypeIconSet As Boolean = False

    Private moDelegationStatusIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private mbDelegationStatusIconSet As Boolean = False

    Private moAttachmentIcon As System.Windows.Media.Imaging.BitmapFrame = Nothing
    Private mbAttachmentIconSet As Boolean = False

    Private msCaseCode As String = String.Empty
    ''' <summary>
    ''' Assigning Nothing here gives DateTime.MinValue, and Nothing on the Integer fields below
    ''' gives 0, so an item that has not been loaded reports those defaults.
    ''' </summary>
    Private mdDate As DateTime = Nothing
    Private msTime As String = String.Empty

    Private msActiontype As String = String.Empty
    Private msProcessType As String = String.Empty

    Private msFNCode As String = String.Empty
    Private msFNName As String = String.Empty

    Private msTeamCode As String = String.Empty
    Private msTEXT1 As String = String.Empty

    ''' <summary>
    ''' DYSTARTTIME and DYENDTIME are kept as the Integer values Reload reads; no code in this class
    ''' interprets them.
    ''' </summary>
    Private mnDYSTARTTIME As Integer = Nothing
    Private mnDYENDTIME As Integer = Nothing

    Private msACTIONCODE As String = String.Empty
    Private msATTACHMENTS As String = String.Empty

    Private mnACTIONID As Integer = Nothing
    Private mnORGINALACTIONID As Integer = Nothing

    Private msPRIORITY As String = String.Empty
    ''' <summary>
    ''' List item looked up for msPRIORITY, filled on demand by PriorityToolTip or PriorityItem and
    ''' cleared by the PRIORITY setter.
    ''' </summary>
    Private moPriorityItem As PriorityListItem = Nothing
    Private msHIGHLIGHTED As String = String.Empty

    Private mnWORKPROCESS As Integer = Nothing
    Private mnPROCESSSTATUS As Integer = Nothing

    Private msEMAILADDRESS As String = String.Empty
    Private msADDRESSTO As String = String.Empty

    Private msEMAIL As String = String.Empty
    Private msSUBJECT As String = String.Empty
    Private msDStatus As String = String.Empty

    Private mnDELEGATIONSTATUS As Integer = Nothing

    Private mnDRAFTBILLNO As Integer = Nothing
    Private mnCHEQUEREQNO As Integer = Nothing

    Private msSynopsis As String = String.Empty
    Private mnBILLABLE As Integer = Nothing

    Private msCOMPELETEORGENERATE As String = String.Empty
    ''' <summary>
    ''' List item looked up for msCOMPELETEORGENERATE, filled on demand by CompleteOrGenerateTooltip
    ''' or CompleteOrGenerateItem and cleared whenever COMPELETEORGENERATE is assigned.
    ''' </summary>
    Private moCompleteOrGenerateItem As CompleteOrGenerateListItem = Nothing

    Private mnFlag As Integer = Nothing
    ''' <summary>
    ''' Starts as Nothing rather than empty because the FlagDescription getter treats Nothing as the
    ''' sign that the text has not been looked up yet.
    ''' </summary>
    Private msFlagDescription As String = Nothing

    Private msCOMPELETEORGENERATEDD As String = String.Empty
    Private msActionTitle As String = String.Empty
    Private msWorkFlow As String = String.Empty
    ''' <summary>
    ''' The two defaults agree, "No" here and Collapsed in mvNeedsAttentionIcon. The NeedsAttention
    ''' and NeedsAttentionIcon setters always write both fields together, so they stay paired.
    ''' </summary>
    Private msNeedsAttention As String = "No"
    Private mdCreationDate As DateTime = Nothing
    Private mdDUEDATE As DateTime = Nothing
    Private msDelegatedFE As String = String.Empty

    Private msArrangement As String = String.Empty
    Private msChargeArrangement As String = String.Empty

    Private mvNeedsAttentionIcon As Windows.Visibility = Visibility.Collapsed


    ''' <summary>
    ''' Raised through RaisePropertyChanged using the property's exact name as a string. Bindings
    ''' match on that string, so renaming a property also means renaming every string that announces
    ''' it.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' As in the other plain setters, the comparison skips both the assignment and the event when
    ''' the value is unchanged, so a repeated Reload with the same data raises nothing.
    ''' </summary>
    Public Property CreationDate As DateTime
        Get
            Return mdCreationDate
        End Get
        Set(value As DateTime)
            If mdCreationDate <> value Then
                mdCreationDate = value
                RaisePropertyChanged("CreationDate")
            End If
        End Set
    End Property

    Public Property DUEDATE As DateTime
        Get
            Return mdDUEDATE
        End Get
        Set(value As DateTime)
            If mdDUEDATE <> value Then
                mdDUEDATE = value
                RaisePropertyChanged("DUEDATE")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Under VB string comparison, Nothing equals an empty string. Assigning Nothing over an empty
    ''' value therefore counts as no change, and the field keeps String.Empty.
    ''' </summary>
    Public Property CASECODE As String
        Get
            Return msCaseCode
        End Get
        Set(value As String)
            If msCaseCode <> value Then
                msCaseCode = value
                RaisePropertyChanged("CASECODE")
            End If
        End Set
    End Property

    Public Property Arrangement As String
        Get
            Return msArrangement
        End Get
        Set(value As String)
            If msArrangement <> value Then
                msArrangement = value
                RaisePropertyChanged("Arrangement")
            End If
        End Set
    End Property

    Public Property ChargeArrangement As String
        Get
            Return msChargeArrangement
        End Get
        Set(value As String)
            If msChargeArrangement <> value Then
                msChargeArrangement = value
                RaisePropertyChanged("ChargeArrangement")
            End If
        End Set
    End Property


    Public Property DelegatedFE As String
        Get
            Return msDelegatedFE
        End Get
        Set(value As String)
            If msDelegatedFE <> value Then
                msDelegatedFE = value
                RaisePropertyChanged("DelegatedFE")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clearing the flag makes the next DiaryStatusIcon read recompute. The extra notifications
    ''' tell bindings to re-read both the icon and the tooltip derived from this value.
    ''' </summary>
    Public Property DStatus As String
        Get
            Return msDStatus
        End Get
        Set(value As String)
            If msDStatus <> value Then
                msDStatus = value
                mbDiaryStatusIconSet = False
                RaisePropertyChanged("DStatus")
                RaisePropertyChanged("DiaryStatusIcon")
                RaisePropertyChanged("DiaryStatusToolTip")
            End If
        End Set
    End Property


    Public Property DATE1 As DateTime
        Get
            Return mdDate
        End Get
        Set(value As DateTime)
            If mdDate <> value Then
                mdDate = value
                RaisePropertyChanged("DATE1")
            End If
        End Set
    End Property

    Public Property Time As String
        Get
            Return msTime
        End Get
        Set(value As String)
            If msTime <> value Then
                msTime = value
                RaisePropertyChanged("Time")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resets the action type icon cache so the next read maps the new code. ActionTypeToolTip has
    ''' no cache and is only re-announced.
    ''' </summary>
    Public Property ACTIONTYPE As String
        Get
            Return msActiontype
        End Get
        Set(value As String)
            If msActiontype <> value Then
                msActiontype = value
                mbActionTypeIconSet = False
                RaisePropertyChanged("ACTIONTYPE")
                RaisePropertyChanged("ActionTypeIcon")
                RaisePropertyChanged("ActionTypeToolTip")
            End If
        End Set
    End Property

    Public Property PROCESSTYPE As String
        Get
            Return msProcessType
        End Get
        Set(value As String)
            If msProcessType <> value Then
                msProcessType = value
                RaisePropertyChanged("PROCESSTYPE")
            End If
        End Set
    End Property

    Public Property FNCODE As String
        Get
            Return msFNCode
        End Get
        Set(value As String)
            If msFNCode <> value Then
                msFNCode = value
                RaisePropertyChanged("FNCODE")
            End If
        End Set
    End Property

    Public Property FNNAME As String
        Get
            Return msFNName
        End Get
        Set(value As String)
            If msFNName <> value Then
                msFNName = value
                RaisePropertyChanged("FNNAME")
            End If
        End Set
    End Property

    Public Property TEAMCODE As String
        Get
            Return msTeamCode
        End Get
        Set(value As String)
            If msTeamCode <> value Then
                msTeamCode = value
                RaisePropertyChanged("TEAMCODE")
            End If
        End Set
    End Property

    Public Property TEXT1 As String
        Get
            Return msTEXT1
        End Get
        Set(value As String)
            If msTEXT1 <> value Then
                msTEXT1 = value
                RaisePropertyChanged("TEXT1")
            End If
        End Set
    End Property

    Public Property DYSTARTTIME As Integer
        Get
            Return mnDYSTARTTIME
        End Get
        Set(value As Integer)
            If mnDYSTARTTIME <> value Then
                mnDYSTARTTIME = value
                RaisePropertyChanged("DYSTARTTIME")
            End If
        End Set
    End Property

    Public Property DYENDTIME As Integer
        Get
            Return mnDYENDTIME
        End Get
        Set(value As Integer)
            If mnDYENDTIME <> value Then
                mnDYENDTIME = value
                RaisePropertyChanged("DYENDTIME")
            End If
        End Set
    End Property

    Public Property PROCESSSTATUS As Integer
        Get
            Return mnPROCESSSTATUS
        End Get
        Set(value As Integer)
            If mnPROCESSSTATUS <> value Then
                mnPROCESSSTATUS = value
                RaisePropertyChanged("PROCESSSTATUS")
            End If
        End Set
    End Property

    Public Property ACTIONCODE As String
        Get
            Return msACTIONCODE
        End Get
        Set(value As String)
            If msACTIONCODE <> value Then
                msACTIONCODE = value
                RaisePropertyChanged("ACTIONCODE")
            End If
        End Set
    End Property

    Public Property ATTACHMENTS As String
        Get
            Return msATTACHMENTS
        End Get
        Set(value As String)
            If msATTACHMENTS <> value Then
                msATTACHMENTS = value
                ' The branch below assigns moAttachmentIcon, but the flag is already cleared. The
                ' next AttachmentIcon read therefore recomputes from the trimmed, upper-cased
                ' ATTACHMENTS and replaces what is assigned here.
                mbAttachmentIconSet = False
                If value = "Y" Then
                    moAttachmentIcon = moHasAttachmentIcon
                Else
                    moAttachmentIcon = Nothing
                End If
                RaisePropertyChanged("ATTACHMENTS")
                RaisePropertyChanged("AttachmentIcon")
                RaisePropertyChanged("AttachmentsToolTip")
            End If
        End Set
    End Property

    Public Property ACTIONID As Integer
        Get
            Return mnACTIONID
        End Get
        Set(value As Integer)
            If mnACTIONID <> value Then
                mnACTIONID = value
                RaisePropertyChanged("ACTIONID")
            End If
        End Set
    End Property

    Public Property ORGINALACTIONID As Integer
        Get
            Return mnORGINALACTIONID
        End Get
        Set(value As Integer)
            If mnORGINALACTIONID <> value Then
                mnORGINALACTIONID = value
                RaisePropertyChanged("ORGINALACTIONID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dropping moPriorityItem forces the next PriorityToolTip or PriorityItem read to look the new
    ''' code up again.
    ''' </summary>
    Public Property PRIORITY As String
        Get
            Return msPRIORITY
        End Get
        Set(value As String)
            If msPRIORITY <> value Then
                msPRIORITY = value
                moPriorityItem = Nothing
                RaisePropertyChanged("PRIORITY")
                RaisePropertyChanged("PriorityToolTip")
                RaisePropertyChanged("PriorityItem")
            End If
        End Set
    End Property

    Public Property HIGHLIGHTED As String
        Get
            Return msHIGHLIGHTED
        End Get
        Set(value As String)
            If msHIGHLIGHTED <> value Then
                msHIGHLIGHTED = value
                RaisePropertyChanged("HIGHLIGHTED")
            End If
        End Set
    End Property

    ''' <summary>
    ''' WORKPROCESS feeds DiaryStatusIcon and DiaryStatusToolTip together with DStatus, so it
    ''' invalidates the same cache and announces the same derived properties.
    ''' </summary>
    Public Property WORKPROCESS As Integer
        Get
            Return mnWORKPROCESS
        End Get
        Set(value As Integer)
            If mnWORKPROCESS <> value Then
                mnWORKPROCESS = value
                mbDiaryStatusIconSet = False
                RaisePropertyChanged("WORKPROCESS")
                RaisePropertyChanged("DiaryStatusIcon")
                RaisePropertyChanged("DiaryStatusToolTip")
            End If
        End Set
    End Property

    Public Property BILLABLE As Integer
        Get
            Return mnBILLABLE
        End Get
        Set(value As Integer)
            If mnBILLABLE <> value Then
                mnBILLABLE = value
                RaisePropertyChanged("BILLABLE")
            End If
        End Set
    End Property

    Public Property EMAILADDRESS As String
        Get
            Return msEMAILADDRESS
        End Get
        Set(value As String)
            If msEMAILADDRESS <> value Then
                msEMAILADDRESS = value
                RaisePropertyChanged("EMAILADDRESS")
            End If
        End Set
    End Property

    Public Property ADDRESSTO As String
        Get
            Return msADDRESSTO
        End Get
        Set(value As String)
            If msADDRESSTO <> value Then
                msADDRESSTO = value
                RaisePropertyChanged("ADDRESSTO")
            End If
        End Set
    End Property

    Public Property EMAIL As String
        Get
            Return msEMAIL
        End Get
        Set(value As String)
            If msEMAIL <> value Then
                msEMAIL = value
                RaisePropertyChanged("EMAIL")
            End If
        End Set
    End Property

    Public Property SUBJECT As String
        Get
            Return msSUBJECT
        End Get
        Set(value As String)
            If msSUBJECT <> value Then
                msSUBJECT = value
                RaisePropertyChanged("SUBJECT")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Invalidates the delegation icon cache. The values 1 and 2 select specific icons and
    ''' tooltips; any other value falls to the defaults.
    ''' </summary>
    Public Property DELEGATIONSTATUS As Integer
        Get
            Return mnDELEGATIONSTATUS
        End Get
        Set(value As Integer)
            If mnDELEGATIONSTATUS <> value Then
                mnDELEGATIONSTATUS = value
                mbDelegationStatusIconSet = False
                RaisePropertyChanged("DELEGATIONSTATUS")
                RaisePropertyChanged("DelegationStatusIcon")
                RaisePropertyChanged("DelegationStatusToolTip")
            End If
        End Set
    End Property

    Public Property DRAFTBILLNO As Integer
        Get
            Return mnDRAFTBILLNO
        End Get
        Set(value As Integer)
            If mnDRAFTBILLNO <> value Then
                mnDRAFTBILLNO = value
                RaisePropertyChanged("DRAFTBILLNO")
            End If
        End Set
    End Property

    Public Property CHEQUEREQNO As Integer
        Get
            Return mnCHEQUEREQNO
        End Get
        Set(value As Integer)
            If mnCHEQUEREQNO <> value Then
                mnCHEQUEREQNO = value
                RaisePropertyChanged("CHEQUEREQNO")
            End If
        End Set
    End Property

    Public Property Synopsis As String
        Get
            Return msSynopsis
        End Get
        Set(value As String)
            If msSynopsis <> value Then
                msSynopsis = value
                RaisePropertyChanged("Synopsis")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This setter has no equality check. Every assignment clears the cached list item and raises
    ''' all three notifications, even when the value is the same.
    ''' </summary>
    Public Property COMPELETEORGENERATE As String
        Get
            Return msCOMPELETEORGENERATE
        End Get
        Set(value As String)
            msCOMPELETEORGENERATE = value
            moCompleteOrGenerateItem = Nothing
            RaisePropertyChanged("COMPELETEORGENERATE")
            RaisePropertyChanged("CompleteOrGenerateTooltip")
            RaisePropertyChanged("CompleteOrGenerateItem")
        End Set
    End Property

    Public Property Flag As Integer
        Get
            Return mnFlag
        End Get
        Set(value As Integer)
            If mnFlag <> value Then
                mnFlag = value
                RaisePropertyChanged("Flag")
            End If
        End Set
    End Property

    Public Property FlagDescription As String
        Get
            ' Looked up once from FlagList by mnFlag and then kept. The Flag setter does not clear
            ' it, so the text matches the Flag value at first read unless FlagDescription is
            ' assigned directly.
            If msFlagDescription Is Nothing Then
                msFlagDescription = FlagList.FlagDescription(mnFlag)
            End If
            Return msFlagDescription
        End Get
        Set(value As String)
            If msFlagDescription <> value Then
                msFlagDescription = value
                RaisePropertyChanged("FlagDescription")
            End If
        End Set
    End Property

    Public Property COMPELETEORGENERATEDD As String
        Get
            Return msCOMPELETEORGENERATEDD
        End Get
        Set(value As String)
            If msCOMPELETEORGENERATEDD <> value Then
                msCOMPELETEORGENERATEDD = value
                RaisePropertyChanged("COMPELETEORGENERATEDD")
            End If
        End Set
    End Property

    Public Property ActionTitle As String
        Get
            Return msActionTitle
        End Get
        Set(value As String)
            If msActionTitle <> value Then
                msActionTitle = value
                RaisePropertyChanged("ActionTitle")
            End If
        End Set
    End Property

    Public Property WorkFlow As String
        Get
            Return msWorkFlow
        End Get
        Set(value As String)
            If msWorkFlow <> value Then
                msWorkFlow = value
                RaisePropertyChanged("WorkFlow")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads back exactly "Yes" or "No": Nothing, empty or any other stored text reads as "No".
    ''' </summary>
    Public Property NeedsAttention As String
        Get
            If String.IsNullOrEmpty(msNeedsAttention) Then
                Return "No"
            Else
                If msNeedsAttention = "Yes" Then
                    Return "Yes"
                Else
                    Return "No"
                End If
            End If
        End Get
        Set(value As String)
            ' Always writes both backing fields and raises both notifications, even when nothing
            ' changes, which keeps NeedsAttentionIcon in step. For example, setting "Y" stores
            ' "No" and collapses the icon, because only "Yes" selects Visible.
            If String.IsNullOrEmpty(value) Then
                msNeedsAttention = "No"
                mvNeedsAttentionIcon = Visibility.Collapsed
                RaisePropertyChanged("NeedsAttention")
                RaisePropertyChanged("NeedsAttentionIcon")
            Else
                If value = "Yes" Then
                    msNeedsAttention = "Yes"
                    mvNeedsAttentionIcon = Visibility.Visible
                    RaisePropertyChanged("NeedsAttention")
                    RaisePropertyChanged("NeedsAttentionIcon")
                Else
                    msNeedsAttention = "No"
                    mvNeedsAttentionIcon = Visibility.Collapsed
                    RaisePropertyChanged("NeedsAttention")
                    RaisePropertyChanged("NeedsAttentionIcon")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Completed takes precedence: DStatus "1" gives the COMPLETED image whatever WORKPROCESS
    ''' holds. Otherwise WORKPROCESS 1 gives the GENERATE image, and anything else yields Nothing,
    ''' so no image shows. For example, DStatus "0" with WORKPROCESS 1 returns the GENERATE image.
    ''' </summary>
    Public ReadOnly Property DiaryStatusIcon As System.Windows.Media.Imaging.BitmapFrame
        Get
            If mbDiaryStatusIconSet Then
                Return moDiaryStatusIcon
            End If
            ' The flag is set before the work, so a result of Nothing is also cached until DStatus
            ' or WORKPROCESS changes.
            mbDiaryStatusIconSet = True
            If DStatus = "1" Then
                If moCompletedIcon Is Nothing Then
                    Dim lsIcon As String
                    lsIcon = CaseDiaryPage.GetResourceName("COMPLETED")
                    If lsIcon <> String.Empty Then moCompletedIcon = CaseDiaryPage.GetImage(lsIcon)
                End If
                moDiaryStatusIcon = moCompletedIcon
                Return moDiaryStatusIcon
            Else
                ' WORKPROCESS is an Integer compared with the string "1". VB converts for the
                ' comparison, so this matches the value 1.
                If WORKPROCESS = "1" Then
                    Dim lsIcon As String
                    ' The resource name is fetched before the cache check, so GetResourceName runs
                    ' on every recompute of this branch, even when the shared image is already
                    ' loaded.
                    lsIcon = CaseDiaryPage.GetResourceName("GENERATE")
                    If moGeneratedIcon Is Nothing Then
                        If lsIcon <> String.Empty Then moGeneratedIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moDiaryStatusIcon = moGeneratedIcon
                    Return moDiaryStatusIcon
                Else
                    moDiaryStatusIcon = Nothing
                    Return Nothing
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Maps the action code to a shared icon and loads it on first need. R, Q, D, V and A use fixed
    ''' resource keys. The other letters pass ACTIONTYPE itself as the key, in its original case, so
    ''' the first item to load a shared icon decides which key string was used.
    ''' </summary>
    Public ReadOnly Property ActionTypeIcon As System.Windows.Media.Imaging.BitmapFrame
        Get
            If mbActionTypeIconSet Then
                Return moActionTypeIcon
            End If
            mbActionTypeIconSet = True
            ' Reset before the Select so an unmatched code returns Nothing instead of the previous
            ' item's icon.
            moActionTypeIcon = Nothing

            ' ACTIONTYPE must not be Nothing when this runs, or ToUpper throws. Lower-case codes
            ' match their upper-case Case. A code with no Case leaves moActionTypeIcon as
            ' Nothing.
            Select Case ACTIONTYPE.ToUpper
                Case "R"
                    If moActionTypeRIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName("Reminder")
                        If lsIcon <> String.Empty Then moActionTypeRIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeRIcon

                Case "Q"
                    If moActionTypeQIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName("ChequeRequest")
                        If lsIcon <> String.Empty Then moActionTypeQIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeQIcon

                Case "D"
                    If moActionTypeDIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName("Dictation")
                        If lsIcon <> String.Empty Then moActionTypeDIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeDIcon

                Case "V"
                    If moActionTypeVIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName("CorporateEntity")
                        If lsIcon <> String.Empty Then moActionTypeVIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeVIcon

                Case "A"
                    If moActionTypeAIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName("Action")
                        If lsIcon <> String.Empty Then moActionTypeAIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeAIcon

                ' From this Case on, the resource key is the raw ACTIONTYPE value, not the
                ' upper-cased text the Select matched. A lower-case "f" is passed as "f".
                Case "F"
                    If moActionTypeFIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeFIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeFIcon

                Case "P"
                    If moActionTypePIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypePIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypePIcon

                Case "N"
                    If moActionTypeNIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeNIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeNIcon

                Case "E"
                    If moActionTypeEIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeEIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeEIcon

                Case "T"
                    If moActionTypeTIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeTIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeTIcon

                Case "U"
                    If moActionTypeUIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeUIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeUIcon

                Case "S"
                    If moActionTypeSIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeSIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeSIcon

                Case "M"
                    If moActionTypeMIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeMIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeMIcon

                Case "C"
                    If moActionTypeCIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeCIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeCIcon

                Case "O"
                    If moActionTypeOIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeOIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeOIcon

                Case "K"
                    If moActionTypeKIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeKIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeKIcon

                Case "I"
                    If moActionTypeIIcon Is Nothing Then
                        Dim lsIcon As String
                        lsIcon = CaseDiaryPage.GetResourceName(ACTIONTYPE)
                        If lsIcon <> String.Empty Then moActionTypeIIcon = CaseDiaryPage.GetImage(lsIcon)
                    End If
                    moActionTypeIcon = moActionTypeIIcon
            End Select

            Return moActionTypeIcon
        End Get
    End Property

    ''' <summary>
    ''' DELEGATIONSTATUS 1 and 2 load the resource keys "1" and "2". Every other value, including
    ''' the default 0, gets the placeholder built from the Null20.png pack URI rather than Nothing.
    ''' </summary>
    Public ReadOnly Property DelegationStatusIcon As System.Windows.Media.Imaging.BitmapFrame
        Get
            If mbDelegationStatusIconSet Then
                Return moDelegationStatusIcon
            End If
            mbDelegationStatusIconSet = True

            If DELEGATIONSTATUS = 1 Then
                If moDelegatedIcon Is Nothing Then
                    Dim lsIcon As String
                    lsIcon = CaseDiaryPage.GetResourceName("1")
                    If lsIcon <> String.Empty Then moDelegatedIcon = CaseDiaryPage.GetImage(lsIcon)
                End If
                moDelegationStatusIcon = moDelegatedIcon
            ElseIf DELEGATIONSTATUS = 2 Then
                If moDelegatedCompleteIcon Is Nothing Then
                    Dim lsIcon As String
                    lsIcon = CaseDiaryPage.GetResourceName("2")
                    If lsIcon <> String.Empty Then moDelegatedCompleteIcon = CaseDiaryPage.GetImage(lsIcon)
                End If
                moDelegationStatusIcon = moDelegatedCompleteIcon
            Else
                If moNullIcon Is Nothing Then
                    ' The placeholder is created once and shared with AttachmentIcon, which fills
                    ' the same moNullIcon if it runs first.
                    moNullIcon = System.Windows.Media.Imaging.BitmapFrame.Create(GetURIImage("pack://application:,,,/Images/Null20.png"))
                End If
                moDelegationStatusIcon = moNullIcon
            End If

            Return moDelegationStatusIcon
        End Get
    End Property
    ''' <summary>
    ''' When the trimmed, upper-cased ATTACHMENTS equals "Y", this picks the shared attachment icon
    ''' loaded under key "Y". Anything else, such as "N" or a blank, gets the shared placeholder.
    ''' For example, " y " trims and upper-cases to "Y" and shows the attachment icon.
    ''' </summary>
    Public ReadOnly Property AttachmentIcon As System.Windows.Media.Imaging.BitmapFrame
        Get
            If mbAttachmentIconSet Then
                Return moAttachmentIcon
            End If
            mbAttachmentIconSet = True

            ' ToUpper needs ATTACHMENTS to hold a string; the field starts as String.Empty.
            If ATTACHMENTS.ToUpper.Trim = "Y" Then
                If moHasAttachmentIcon Is Nothing Then
                    Dim lsIcon As String
                    lsIcon = CaseDiaryPage.GetResourceName("Y")
                    If lsIcon <> String.Empty Then moHasAttachmentIcon = CaseDiaryPage.GetImage(lsIcon)
                End If
                moAttachmentIcon = moHasAttachmentIcon
            Else
                If moNullIcon Is Nothing Then
                    moNullIcon = System.Windows.Media.Imaging.BitmapFrame.Create(GetURIImage("pack://application:,,,/Images/Null20.png"))
                End If
                moAttachmentIcon = moNullIcon
            End If

            Return moAttachmentIcon
        End Get
    End Property

    ''' <summary>
    ''' Two-way counterpart to NeedsAttention. The getter reports only Visible or Collapsed, so
    ''' Hidden reads as Collapsed. The setter maps Visible to "Yes" and every other value to "No",
    ''' raising both notifications each time.
    ''' </summary>
    Public Property NeedsAttentionIcon As Windows.Visibility
        Get
            If mvNeedsAttentionIcon = Visibility.Visible Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
        Set(value As Windows.Visibility)
            If value = Visibility.Visible Then
                msNeedsAttention = "Yes"
                mvNeedsAttentionIcon = Visibility.Visible
                RaisePropertyChanged("NeedsAttention")
                RaisePropertyChanged("NeedsAttentionIcon")
            Else
                msNeedsAttention = "No"
                mvNeedsAttentionIcon = Visibility.Collapsed
                RaisePropertyChanged("NeedsAttention")
                RaisePropertyChanged("NeedsAttentionIcon")
            End If
        End Set
    End Property

    Public ReadOnly Property ActionTypeToolTip As String
        Get
            ' Upper-cases the code before the Globals lookup, so "r" and "R" give the same
            ' tooltip. Nothing is cached, and the ACTIONTYPE setter re-announces it.
            Return Globals.ActionTypeToolTip(ACTIONTYPE.ToUpper)
        End Get
    End Property

    ''' <summary>
    ''' Follows the same precedence as DiaryStatusIcon: DStatus "1" reads "Action Completed",
    ''' otherwise WORKPROCESS 1 reads "Document Generated", otherwise the default stays.
    ''' </summary>
    Public ReadOnly Property DiaryStatusToolTip As String
        Get
            'DOMAIN: DSTATUS
            Dim lsToolString As String = "Action Incomplete"

            If DStatus = "1" Then
                lsToolString = "Action Completed"
            Else
                If WORKPROCESS = "1" Then
                    lsToolString = "Document Generated"
                End If
            End If

            Return lsToolString
        End Get
    End Property

    ''' <summary>
    ''' For example, 2 gives "Returned To User", while 0 or any unlisted value keeps "Not
    ''' Delegated".
    ''' </summary>
    Public ReadOnly Property DelegationStatusToolTip As String
        Get

            Dim lsToolString As String = "Not Delegated"

            'DOMAIN: DELEGATIONSTATUS
            Select Case DELEGATIONSTATUS
                Case 1
                    lsToolString = "Delegated To User"
                Case 2
                    lsToolString = "Returned To User"
            End Select

            Return lsToolString
        End Get
    End Property

    Public ReadOnly Property AttachmentsToolTip As String
        Get
            Dim lsToolString As String = "No Attachments"
            ' Uses the same trim and upper-case test as AttachmentIcon, so the tooltip and the
            ' icon agree.
            If ATTACHMENTS.ToUpper.Trim = "Y" Then lsToolString = "Attachments"
            Return lsToolString
        End Get
    End Property

    ''' <summary>
    ''' Shares moPriorityItem with PriorityItem, so whichever is read first does the lookup. An
    ''' unknown code falls back to the list item for "N".
    ''' </summary>
    Public ReadOnly Property PriorityToolTip As String
        Get
            If moPriorityItem Is Nothing Then
                moPriorityItem = PriorityList.PriorityItem(msPRIORITY)
            End If

            If moPriorityItem Is Nothing Then
                moPriorityItem = PriorityList.PriorityItem("N")
            End If

            Return moPriorityItem.Description
        End Get
    End Property

    ''' <summary>
    ''' Returns the same cached item as PriorityToolTip, resolved again after the PRIORITY setter
    ''' clears it.
    ''' </summary>
    Public ReadOnly Property PriorityItem As PriorityListItem
        Get
            If moPriorityItem Is Nothing Then
                moPriorityItem = PriorityList.PriorityItem(msPRIORITY)
            End If

            If moPriorityItem Is Nothing Then
                moPriorityItem = PriorityList.PriorityItem("N")
            End If

            Return moPriorityItem
        End Get
    End Property

    ''' <summary>
    ''' Shares moCompleteOrGenerateItem with CompleteOrGenerateItem. An unknown code falls back to
    ''' the list item for "N".
    ''' </summary>
    Public ReadOnly Property CompleteOrGenerateTooltip As String
        Get
            If moCompleteOrGenerateItem Is Nothing Then
                moCompleteOrGenerateItem = CompleteOrGenerateList.CompleteOrGenerateItem(msCOMPELETEORGENERATE)
            End If

            If moCompleteOrGenerateItem Is Nothing Then
                moCompleteOrGenerateItem = CompleteOrGenerateList.CompleteOrGenerateItem("N")
            End If

            Return moCompleteOrGenerateItem.Description
        End Get
    End Property

    ''' <summary>
    ''' Returns the same cached item as CompleteOrGenerateTooltip, resolved again after every
    ''' COMPELETEORGENERATE assignment.
    ''' </summary>
    Public ReadOnly Property CompleteOrGenerateItem As CompleteOrGenerateListItem
        Get
            If moCompleteOrGenerateItem Is Nothing Then
                moCompleteOrGenerateItem = CompleteOrGenerateList.CompleteOrGenerateItem(msCOMPELETEORGENERATE)
            End If

            If moCompleteOrGenerateItem Is Nothing Then
                moCompleteOrGenerateItem = CompleteOrGenerateList.CompleteOrGenerateItem("N")
            End If

            Return moCompleteOrGenerateItem
        End Get
    End Property

    Private Sub RaisePropertyChanged(fieldName As String)
        ' PropertyChangedEvent is the hidden field VB creates behind the PropertyChanged event.
        ' Testing it skips building the event args when nothing is subscribed.
        If Me.PropertyChangedEvent IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(fieldName))
        End If
    End Sub

    ''' <summary>
    ''' Refreshes this item from the database by its current ACTIONID. Each column goes through the
    ''' public setters, so only changed values raise PropertyChanged, and icon and lookup caches
    ''' reset as they would from the UI. A failed query is swallowed and leaves the item as it was,
    ''' and so does an empty result.
    ''' </summary>
    Public Sub Reload()
        Dim loDTResult As DataTable = Nothing
        Dim blnHasFNName As Boolean = False

        Try
            ' The statement text comes from ResCode and runs through moKHD, with ACTIONID bound as
            ' an OLE DB Integer parameter.
            loDTResult = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchDiaryItemByID"), {New System.Data.OleDb.OleDbParameter("@ActionID", OleDb.OleDbType.Integer) With {.Value = ACTIONID}})
        Catch
        End Try

        If loDTResult IsNot Nothing Then
            If loDTResult.Columns IsNot Nothing Then
                ' FNNAME is optional in the result. When the column is absent, the name is set to
                ' String.Empty instead of being read.
                blnHasFNName = loDTResult.Columns.Contains("FNNAME")
            End If

            If loDTResult.Rows IsNot Nothing Then
                If loDTResult.Rows.Count > 0 Then
                    ' Only the first row is read; any further rows are ignored.
                    Dim loRow As DataRow = loDTResult.Rows(0)
                    Me.CASECODE = Convert.ToString(loRow("CASECODE"))
                    Me.DATE1 = GetLocalTime(loRow("DATE1"))
                    ' Time is derived from the same local DATE1 value. For example, a local time
                    ' of 14:05:30 gives "14:05".
                    Me.Time = Format(GetLocalTime(loRow("DATE1")), "HH:mm")
                    Me.ACTIONTYPE = Convert.ToString(loRow("ACTIONTYPE"))
                    Me.PROCESSTYPE = Convert.ToString(loRow("PROCESSTYPE"))
                    Me.FNCODE = Convert.ToString(loRow("FNCODE"))
                    If blnHasFNName Then Me.FNNAME = Convert.ToString(loRow("FNNAME")) Else Me.FNNAME = String.Empty
                    Me.TEAMCODE = Convert.ToString(loRow("TEAMCODE"))
                    Me.TEXT1 = Convert.ToString(loRow("TEXT1"))
                    Me.HIGHLIGHTED = Convert.ToString(loRow("HIGHLIGHTED"))
                    ' Numeric columns pass through Convert.ToInt64 and are then narrowed into the
                    ' Integer properties.
                    Me.ORGINALACTIONID = Convert.ToInt64(loRow("ORGINALACTIONID"))
                    Me.PRIORITY = Convert.ToString(loRow("PRIORITY"))
                    Me.SUBJECT = Convert.ToString(loRow("SUBJECT"))
                    Me.ACTIONCODE = Convert.ToString(loRow("ACTIONCODE"))
                    Me.ATTACHMENTS = Convert.ToString(loRow("ATTACHMENTS"))
                    Me.BILLABLE = Convert.ToInt64(loRow("BILLABLE"))
                    Me.COMPELETEORGENERATE = Convert.ToString(loRow("COMPELETEORGENERATE"))


                    ' DELEGATIONSTATUS, WORKPROCESS and DStatus each invalidate a cached icon, so
                    ' a changed value shows up on the next binding read.
                    Me.DELEGATIONSTATUS = Convert.ToInt64(loRow("DELEGATIONSTATUS"))
                    Me.CHEQUEREQNO = Convert.ToInt64(loRow("CHEQUEREQNO"))
                    Me.DRAFTBILLNO = Convert.ToInt64(loRow("DRAFTBILLNO"))
                    Me.DYSTARTTIME = Convert.ToInt64(loRow("DYSTARTTIME"))
                    Me.DYENDTIME = Convert.ToInt64(loRow("DYENDTIME"))
                    Me.EMAIL = Convert.ToString(loRow("EMAIL"))
                    Me.EMAILADDRESS = Convert.ToString(loRow("EMAILADDRESS"))
                    Me.ADDRESSTO = Convert.ToString(loRow("ADDRESSTO"))
                    Me.Synopsis = Convert.ToString(loRow("Synopsis"))
                    Me.WORKPROCESS = Convert.ToInt64(loRow("WORKPROCESS"))
                    Me.Flag = Convert.ToInt64(loRow("Flag"))
                    ' DStatus is a String property, so the number is converted to text; for
                    ' example, 1 becomes "1", the form DiaryStatusIcon and DiaryStatusToolTip
                    ' compare against.
                    Me.DStatus = Convert.ToInt64(loRow("DStatus"))
                    Me.PROCESSSTATUS = Convert.ToInt64(loRow("PROCESSSTATUS"))
                    Me.COMPELETEORGENERATEDD = Convert.ToString(loRow("COMPELETEORGENERATEDD"))
                    Me.ActionTitle = Convert.ToString(loRow("ActionTitle"))
                    Me.WorkFlow = Convert.ToString(loRow("WorkFlow"))
                    ' The column name contains a space. NeedsAttention normalizes whatever text
                    ' comes back to "Yes" or "No".
                    Me.NeedsAttention = Convert.ToString(loRow("Needs Attention"))
                    ' These columns are assigned without a Convert call, which leaves the
                    ' conversion to VB's implicit rules for DateTime and String.
                    Me.CreationDate = loRow("CreationDate")
                    Me.DUEDATE = loRow("DUEDATE")
                    Me.DelegatedFE = loRow("DelegatedFE")
                    Me.Arrangement = loRow("Arrangement")
                    Me.ChargeArrangement = loRow("ChargeArrangement")
                End If
            End If
            ' The table is disposed once its values are copied into fields, and an exception from
            ' Dispose is ignored.
            Try
                loDTResult.Dispose()
            Catch
            End Try
            loDTResult = Nothing
        End If
    End Sub

End Class
