' Holds one row of task data as a bindable object, with the TasksMain declaration here only as an
' empty partial user control implementing ICenterForm and IDisposable. TaskItem keeps each column
' in a private field behind a property, and every setter writes only when the new value differs,
' so reassigning the same value does nothing. A few setters also raise PropertyChanged through
' RaisePropertyChanged. The read-only tooltip properties turn stored codes into display text, and
' the setters feeding DiaryStatusToolTip and PriorityToolTip also announce those tooltip names so
' listeners re-read the derived text together with its inputs.
Imports System.ComponentModel
Imports EvlavelData
Imports DevExpress.Xpf.Grid
Imports KHNetworkSecurity
Imports DevExpress.Xpf.Editors

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm
    Implements IDisposable

End Class


''' <summary>
''' Listeners are notified only for ActionStatus, PRIORITY, WORKPROCESS, DStatus,
''' COMPELETEORGENERATE, Flag and COMPELETEORGENERATEDD. Changing any other property after the item
''' is bound updates the stored value without telling listeners, so a bound view shows it only when
''' it re-reads the item.
''' </summary>
Public Class TaskItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' String fields start as String.Empty, so a freshly created item can be compared or
    ''' upper-cased without null checks. VB's &lt;&gt; treats Nothing and "" as equal, so a setter
    ''' given Nothing while its field is "" leaves the field as "". For example, ActionCode =
    ''' Nothing on a new item keeps "".
    ''' </summary>
    Private _casecode As String = String.Empty
    ''' <summary>
    ''' DateTime fields without an initializer start at DateTime.MinValue, and their setters compare
    ''' by value.
    ''' </summary>
    Private _DelDate As DateTime
    Private _time As String = String.Empty
    Private _Actiontype As String = String.Empty
    Private _Processtype As String = String.Empty
    Private _Fncode As String = String.Empty
    Private _ACTIONID As Int32 = 0
    Private _PRIORITY As String = String.Empty
    Private _HIGHLIGHTED As String = String.Empty
    Private _WORKPROCESS As Int32 = 0
    Private _PROCESSSTATUS As Int32 = 0
    Private _DStatus As Int32 = 0
    Private _DELEGATIONSTATUS As Int32 = 0
    Private _COMPELETEORGENERATE As String = String.Empty
    Private _Flag As Int32 = 0
    Private _HANDLER As String = String.Empty
    Private _TEAM As String = String.Empty
    Private _From As String = String.Empty
    Private _ClientCase As String = String.Empty
    Private _ClientName As String = String.Empty

    Private _Action As String = String.Empty
    Private _DATE1 As DateTime
    Private _DDStatus As Int32 = 0
    Private _DelType As String = String.Empty
    Private _ASSIGNNO As Int32 = 0
    Private _OWNER As String = String.Empty
    Private _DELEGATESTATUS As Int32 = 0
    ''' <summary>
    ''' _Duration has no initializer, so unlike its neighbours it starts as Nothing. Setting
    ''' Duration to "" keeps it Nothing, because the two compare equal in the setter.
    ''' </summary>
    Private _Duration As String
    Private _Synopsis As String = String.Empty
    Private _user1 As String = String.Empty
    Private _user2 As String = String.Empty
    Private _user3 As String = String.Empty
    Private _yourref As String = String.Empty
    ''' <summary>
    ''' Stored as a Date even though DueDate exposes it as String, so every read and write goes
    ''' through VB's implicit Date/String conversion.
    ''' </summary>
    Private _duedate As Date
    Private _duetime As String = String.Empty
    Private _OldRef As String = String.Empty
    Private _ActionCode As String = String.Empty
    Private _ActionStatus As String = String.Empty
    Private _FileColour As String = String.Empty
    Private _BackgroundColour As String = String.Empty
    Private _COMPELETEORGENERATEDD As String = String.Empty
    Private _DRAFTBILLNO As Int32 = 0

    Private _CaseFeeEarner As String = String.Empty
    Private _ActionTitle As String = String.Empty
    Private _WorkFlow As String = String.Empty
    Private _DYSTARTTIME As Int32 = 0
    Private _DYENDTIME As Int32 = 0
    Private _FeeEarner As String = String.Empty
    Private _Secretary As String = String.Empty
    Private _Partner As String = String.Empty
    Private _MatterDescription As String = String.Empty
    ''' <summary>
    ''' Assigning Nothing to a Date gives DateTime.MinValue, the same value an uninitialised Date
    ''' field would have.
    ''' </summary>
    Private _CreationDate As Date = Nothing
    Private _Description As String = String.Empty
    ''' <summary>
    ''' This field is Public, so callers can write it directly as well as through DelegatedFE.
    ''' Neither path raises a change notification.
    ''' </summary>
    Public _DelegatedFE As String = String.Empty
    Private _Arrangement As String = String.Empty
    Private _ChargeArrangement As String = String.Empty

    ''' <summary>
    ''' An auto-property with no change notification, and none of the members shown here read it.
    ''' </summary>
    Property SearchString As String = String.Empty

    ''' <summary>
    ''' Raised only from RaisePropertyChanged. The name passed in tells the listener which property
    ''' to re-read.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Its setter also announces DiaryStatusToolTip, although that tooltip's text is computed from
    ''' DStatus and WORKPROCESS only.
    ''' </summary>
    Public Property ActionStatus() As String
        Get

            Return _ActionStatus
        End Get
        Set(ByVal value As String)
            If _ActionStatus <> value Then
                _ActionStatus = value
                ' The names passed here must match the property names exactly. A misspelt or stale
                ' name after a rename raises an event that no binding matches, so nothing
                ' refreshes and nothing throws.
                RaisePropertyChanged("ActionStatus")
                RaisePropertyChanged("DiaryStatusToolTip")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like most properties below, this setter only stores the value. Binding targets that read
    ''' ActionCode see a change only when they re-read the item.
    ''' </summary>
    Public Property ActionCode() As String
        Get
            Return _ActionCode
        End Get
        Set(ByVal value As String)
            If _ActionCode <> value Then
                _ActionCode = value
            End If

        End Set
    End Property

    Public Property OldRef() As String
        Get
            Return _OldRef
        End Get
        Set(ByVal value As String)
            If _OldRef <> value Then
                _OldRef = value
            End If

        End Set
    End Property
    Public Property User1() As String
        Get
            Return _user1
        End Get
        Set(ByVal value As String)
            If _user1 <> value Then
                _user1 = value
            End If

        End Set
    End Property
    Public Property User2() As String
        Get
            Return _user2
        End Get
        Set(ByVal value As String)
            If _user2 <> value Then
                _user2 = value
            End If

        End Set
    End Property
    Public Property User3() As String
        Get
            Return _user3
        End Get
        Set(ByVal value As String)
            If _user3 <> value Then
                _user3 = value
            End If

        End Set
    End Property
    Public Property YourRef() As String
        Get
            Return _yourref
        End Get
        Set(ByVal value As String)
            If _yourref <> value Then
                _yourref = value
            End If

        End Set
    End Property
    ''' <summary>
    ''' The public type is String but the backing field is a Date. The getter turns the Date into
    ''' text using the current culture's conversion, and the setter converts the incoming string to
    ''' a Date.
    ''' </summary>
    Public Property DueDate() As String
        Get
            Return _duedate
        End Get
        Set(ByVal value As String)
            ' The comparison converts value to a Date first, so a string that cannot be read as a
            ' date throws InvalidCastException here, before the field is touched.
            If _duedate <> value Then
                _duedate = value
            End If

        End Set
    End Property
    Public Property DueTime() As String
        Get
            Return _duetime
        End Get
        Set(ByVal value As String)
            If _duetime <> value Then
                _duetime = value
            End If

        End Set
    End Property
    Public Property Synopsis() As String
        Get
            Return _Synopsis
        End Get
        Set(ByVal value As String)
            If _Synopsis <> value Then
                _Synopsis = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' The uppercase property names are the names binding paths and notification strings must use,
    ''' and this setter raises nothing.
    ''' </summary>
    Public Property CASECODE() As String
        Get
            Return _casecode
        End Get
        Set(ByVal value As String)
            If _casecode <> value Then
                _casecode = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Compared by value, so setting the same date and time again is a no-op.
    ''' </summary>
    Public Property DelDate() As DateTime
        Get
            Return _DelDate
        End Get
        Set(ByVal value As DateTime)
            If _DelDate <> value Then
                _DelDate = value
            End If

        End Set
    End Property

    Public Property Time() As String
        Get
            Return _time
        End Get
        Set(ByVal value As String)
            If _time <> value Then
                _time = value
            End If

        End Set
    End Property

    Public Property ACTIONTYPE() As String
        Get
            Return _Actiontype
        End Get
        Set(ByVal value As String)
            If _Actiontype <> value Then
                _Actiontype = value
            End If

        End Set
    End Property

    Public Property PROCESSTYPE() As String
        Get
            Return _Processtype
        End Get
        Set(ByVal value As String)
            If _Processtype <> value Then
                _Processtype = value
            End If

        End Set
    End Property

    Public Property FNCODE() As String
        Get
            Return _Fncode
        End Get
        Set(ByVal value As String)
            If _Fncode <> value Then
                _Fncode = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Int32 properties like this one compare numerically and start at 0 until assigned.
    ''' </summary>
    Public Property ACTIONID() As Int32
        Get
            Return _ACTIONID
        End Get
        Set(ByVal value As Int32)
            If (_ACTIONID <> value) Then
                _ACTIONID = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' PRIORITY drives PriorityToolTip, so its setter announces both names.
    ''' </summary>
    Public Property PRIORITY() As String
        Get
            Return _PRIORITY
        End Get
        Set(ByVal value As String)
            If _PRIORITY <> value Then
                _PRIORITY = value
                RaisePropertyChanged("PRIORITY")
                ' Without this line, a listener showing PriorityToolTip would keep the old text
                ' after PRIORITY changes, because the tooltip has no setter of its own to raise
                ' the event.
                RaisePropertyChanged("PriorityToolTip")
            End If

        End Set
    End Property

    Public Property HIGHLIGHTED() As String
        Get
            Return _HIGHLIGHTED
        End Get
        Set(ByVal value As String)
            If _HIGHLIGHTED <> value Then
                _HIGHLIGHTED = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' WORKPROCESS is one of the two values DiaryStatusToolTip reads, so the tooltip name is raised
    ''' alongside it.
    ''' </summary>
    Public Property WORKPROCESS() As Int32
        Get
            Return _WORKPROCESS
        End Get
        Set(ByVal value As Int32)
            If _WORKPROCESS <> value Then
                _WORKPROCESS = value
                RaisePropertyChanged("WORKPROCESS")
                RaisePropertyChanged("DiaryStatusToolTip")
            End If

        End Set
    End Property

    Public Property PROCESSSTATUS() As Int32
        Get
            Return _PROCESSSTATUS
        End Get
        Set(ByVal value As Int32)
            If (_PROCESSSTATUS <> value) Then
                _PROCESSSTATUS = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' DStatus takes precedence over WORKPROCESS in DiaryStatusToolTip, and changing it announces
    ''' the tooltip as well.
    ''' </summary>
    Public Property DStatus() As Int32
        Get
            Return _DStatus
        End Get
        Set(ByVal value As Int32)
            If (_DStatus <> value) Then
                _DStatus = value
                RaisePropertyChanged("DStatus")
                RaisePropertyChanged("DiaryStatusToolTip")
            End If
        End Set

    End Property

    ''' <summary>
    ''' DelegationStatusToolTip reads this value, but this setter raises no notification for either
    ''' name.
    ''' </summary>
    Public Property DELEGATIONSTATUS() As Int32
        Get
            Return _DELEGATIONSTATUS
        End Get
        Set(ByVal value As Int32)
            If (_DELEGATIONSTATUS <> value) Then
                _DELEGATIONSTATUS = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Announces DiaryStatusToolTip when changed, although the tooltip text does not read this
    ''' value.
    ''' </summary>
    Public Property COMPELETEORGENERATE() As String
        Get
            Return _COMPELETEORGENERATE
        End Get
        Set(ByVal value As String)
            If _COMPELETEORGENERATE <> value Then
                _COMPELETEORGENERATE = value
                RaisePropertyChanged("COMPELETEORGENERATE")
                RaisePropertyChanged("DiaryStatusToolTip")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Raises only its own name; none of the derived properties here depend on it.
    ''' </summary>
    Public Property Flag() As Int32
        Get
            Return _Flag
        End Get
        Set(ByVal value As Int32)
            If (_Flag <> value) Then
                _Flag = value
                RaisePropertyChanged("Flag")
            End If
        End Set
    End Property

    Public Property HANDLER() As String
        Get
            Return _HANDLER
        End Get
        Set(ByVal value As String)
            If _HANDLER <> value Then
                _HANDLER = value
            End If

        End Set
    End Property

    Public Property TEAM() As String
        Get
            Return _TEAM
        End Get
        Set(ByVal value As String)
            If _TEAM <> value Then
                _TEAM = value
            End If

        End Set
    End Property

    Public Property From() As String
        Get
            Return _From
        End Get
        Set(ByVal value As String)
            If _From <> value Then
                _From = value
            End If

        End Set
    End Property

    Public Property ClientCase() As String
        Get
            Return _ClientCase
        End Get
        Set(ByVal value As String)
            If _ClientCase <> value Then
                _ClientCase = value
            End If

        End Set
    End Property

    Public Property ClientName() As String
        Get
            Return _ClientName
        End Get
        Set(ByVal value As String)
            If _ClientName <> value Then
                _ClientName = value
            End If

        End Set
    End Property

    Public Property Action() As String
        Get
            Return _Action
        End Get
        Set(ByVal value As String)
            If _Action <> value Then
                _Action = value
            End If

        End Set
    End Property

    Public Property DATE1() As DateTime
        Get
            Return _DATE1
        End Get
        Set(ByVal value As DateTime)
            If _DATE1 <> value Then
                _DATE1 = value
            End If

        End Set
    End Property

    Public Property DDStatus() As Int32
        Get
            Return _DDStatus
        End Get
        Set(ByVal value As Int32)
            If (_DDStatus <> value) Then
                _DDStatus = value
            End If
        End Set
    End Property

    Public Property DelType() As String
        Get
            Return _DelType
        End Get
        Set(ByVal value As String)
            If _DelType <> value Then
                _DelType = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Plain Int32 value with no notification; defaults to 0.
    ''' </summary>
    Public Property ASSIGNNO() As Int32
        Get
            Return _ASSIGNNO
        End Get
        Set(ByVal value As Int32)
            If (_ASSIGNNO <> value) Then
                _ASSIGNNO = value
            End If
        End Set
    End Property

    Public Property OWNER() As String
        Get
            Return _OWNER
        End Get
        Set(ByVal value As String)
            If _OWNER <> value Then
                _OWNER = value
            End If

        End Set
    End Property

    Public Property DELEGATESTATUS() As Int32
        Get
            Return _DELEGATESTATUS
        End Get
        Set(ByVal value As Int32)
            If (_DELEGATESTATUS <> value) Then
                _DELEGATESTATUS = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because _Duration may be Nothing, callers reading Duration should allow for Nothing as well
    ''' as "".
    ''' </summary>
    Public Property Duration() As String
        Get
            Return _Duration
        End Get
        Set(ByVal value As String)
            If _Duration <> value Then
                _Duration = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Colour values are kept as text exactly as assigned; no parsing or validation happens here.
    ''' </summary>
    Public Property FileColour() As String
        Get
            Return _FileColour
        End Get
        Set(ByVal value As String)
            If _FileColour <> value Then
                _FileColour = value
            End If

        End Set
    End Property

    Public Property BackgroundColour() As String
        Get
            Return _BackgroundColour
        End Get
        Set(ByVal value As String)
            If _BackgroundColour <> value Then
                _BackgroundColour = value
            End If

        End Set
    End Property
    ''' <summary>
    ''' Like COMPELETEORGENERATE, a change here also announces DiaryStatusToolTip.
    ''' </summary>
    Public Property COMPELETEORGENERATEDD() As String
        Get
            Return _COMPELETEORGENERATEDD
        End Get
        Set(ByVal value As String)
            If _COMPELETEORGENERATEDD <> value Then
                _COMPELETEORGENERATEDD = value

                RaisePropertyChanged("COMPELETEORGENERATEDD")
                RaisePropertyChanged("DiaryStatusToolTip")
            End If

        End Set
    End Property
    Public Property DRAFTBILLNO() As Int32
        Get
            Return _DRAFTBILLNO
        End Get
        Set(ByVal value As Int32)
            If (_DRAFTBILLNO <> value) Then
                _DRAFTBILLNO = value
            End If
        End Set

    End Property


    ''' <summary>
    ''' DYSTARTTIME and DYENDTIME are plain Int32 values with no notification; nothing in this class
    ''' relates the two.
    ''' </summary>
    Public Property DYSTARTTIME() As Int32
        Get
            Return _DYSTARTTIME
        End Get
        Set(ByVal value As Int32)
            If (_DYSTARTTIME <> value) Then
                _DYSTARTTIME = value
            End If
        End Set

    End Property

    Public Property DYENDTIME() As Int32
        Get
            Return _DYENDTIME
        End Get
        Set(ByVal value As Int32)
            If (_DYENDTIME <> value) Then
                _DYENDTIME = value
            End If
        End Set

    End Property
    ''' <summary>
    ''' Every notifying setter funnels through here with the property name to announce.
    ''' </summary>
    Private Sub RaisePropertyChanged(ByVal fieldName As String)
        ' PropertyChangedEvent is the implicit delegate field VB declares for the PropertyChanged
        ' event. Checking it skips building event arguments when nothing is subscribed.
        If Not PropertyChangedEvent Is Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(fieldName))
        End If
    End Sub

    ''' <summary>
    ''' The public name CaseFe differs from its field _CaseFeeEarner, so binding paths must use
    ''' CaseFe.
    ''' </summary>
    Public Property CaseFe() As String
        Get
            Return _CaseFeeEarner
        End Get
        Set(ByVal Value As String)
            If _CaseFeeEarner <> Value Then
                _CaseFeeEarner = Value
            End If
        End Set
    End Property

    Public Property ActionTitle() As String
        Get
            Return _ActionTitle
        End Get
        Set(ByVal Value As String)
            If _ActionTitle <> Value Then
                _ActionTitle = Value

            End If
        End Set
    End Property

    Public Property WorkFlow() As String
        Get
            Return _WorkFlow
        End Get
        Set(ByVal Value As String)
            If _WorkFlow <> Value Then
                _WorkFlow = Value
            End If
        End Set
    End Property


    Public Property FeeEarner() As String
        Get
            Return _FeeEarner
        End Get
        Set(ByVal Value As String)
            If _FeeEarner <> Value Then
                _FeeEarner = Value
            End If
        End Set
    End Property


    Public Property Secretary() As String
        Get
            Return _Secretary
        End Get
        Set(ByVal Value As String)
            If _Secretary <> Value Then
                _Secretary = Value
            End If
        End Set
    End Property

    Public Property Partner() As String
        Get
            Return _Partner
        End Get
        Set(ByVal Value As String)
            If _Partner <> Value Then
                _Partner = Value
            End If
        End Set
    End Property

    Public Property MatterDescription() As String
        Get
            Return _MatterDescription
        End Get
        Set(ByVal Value As String)
            If _MatterDescription <> Value Then
                _MatterDescription = Value
            End If
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            If _Description <> Value Then
                _Description = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The backing field starts at DateTime.MinValue, so a CreationDate that was never assigned
    ''' reads as that minimum value.
    ''' </summary>
    Public Property CreationDate() As DateTime
        Get
            Return _CreationDate
        End Get
        Set(ByVal Value As DateTime)
            If _CreationDate <> Value Then
                _CreationDate = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes through this property and writes to the public _DelegatedFE field reach the same
    ''' storage.
    ''' </summary>
    Public Property DelegatedFE() As String
        Get
            Return _DelegatedFE
        End Get
        Set(ByVal Value As String)
            If _DelegatedFE <> Value Then
                _DelegatedFE = Value
            End If
        End Set
    End Property


    Public Property Arrangement() As String
        Get
            Return _Arrangement
        End Get
        Set(ByVal Value As String)
            If _Arrangement <> Value Then
                _Arrangement = Value
            End If
        End Set
    End Property

    Public Property ChargeArrangement() As String
        Get
            Return _ChargeArrangement
        End Get
        Set(ByVal Value As String)
            If _ChargeArrangement <> Value Then
                _ChargeArrangement = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Computed on each read and never announced, so a change to ACTIONTYPE does not refresh a
    ''' bound ActionTypeToolTip.
    ''' </summary>
    ReadOnly Property ActionTypeToolTip As String
        Get
            ' The lookup uses the upper-cased action type, so "ab" and "AB" give the same result.
            ' If ACTIONTYPE was set to Nothing, ToUpper throws NullReferenceException.
            Return Globals.ActionTypeToolTip(ACTIONTYPE.ToUpper)

        End Get
    End Property

    ''' <summary>
    ''' Picks one of three texts from DStatus and WORKPROCESS. For example, DStatus 1 with
    ''' WORKPROCESS 1 gives "Action Completed", DStatus 0 with WORKPROCESS 1 gives "Document
    ''' Generated", and DStatus 2 with WORKPROCESS 0 keeps "Action Incomplete".
    ''' </summary>
    ReadOnly Property DiaryStatusToolTip As String
        Get
            Dim diarystatus As String = "Action Incomplete"
            ' Comparing an Int32 with the string "1" relies on VB converting the string to a
            ' number, which compiles only with Option Strict Off. It behaves like DStatus = 1.
            If DStatus = "1" Then
                diarystatus = "Action Completed"
            ElseIf WORKPROCESS = "1" Then
                diarystatus = "Document Generated"
            End If
            Return diarystatus
        End Get
    End Property

    ''' <summary>
    ''' Maps DELEGATIONSTATUS 1 to "Delegated To User" and 2 to "Returned To User". Any other value,
    ''' including the default 0 or a negative number, keeps "Not Delegated".
    ''' </summary>
    ReadOnly Property DelegationStatusToolTip As String
        Get
            Dim strDelegationStatus As String = "Not Delegated"
            Select Case DELEGATIONSTATUS
                Case 1
                    strDelegationStatus = "Delegated To User"
                Case 2
                    strDelegationStatus = "Returned To User"
            End Select

            Return strDelegationStatus
        End Get
    End Property

    ''' <summary>
    ''' Only the exact codes "H" and "L" change the text. An empty PRIORITY or any other code, such
    ''' as "M", reads "Normal Priority".
    ''' </summary>
    ReadOnly Property PriorityToolTip As String
        Get
            Dim priorityvalue As String = "Normal Priority"

            Select Case PRIORITY
                Case "H"
                    priorityvalue = "High Priority"
                Case "L"
                    priorityvalue = "Low Priority"
            End Select

            Return priorityvalue
        End Get
    End Property
End Class
