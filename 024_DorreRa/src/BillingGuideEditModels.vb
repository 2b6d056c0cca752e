' Holds view-model state for a billing guide editor in WPF. BillingGuidePage keeps the current
' page number and derives visibility values from it, so bound elements switch between three pages.
' Setting PageNumber raises change notifications for the number and for every derived value in one
' step. BillingGuideItem carries the values of one billing row as plain properties for binding.
Imports System.ComponentModel

Public Class BillingGuidePage
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Starts at 1, so page one is the one shown until PageNumber is set.
    ''' </summary>
    Private mnPageNumber As Integer = 1

    Public Property PageNumber As Integer
        Get
            Return Me.mnPageNumber
        End Get
        Set(value As Integer)
            ' The visibility properties have no setters and are computed from this field, so each
            ' one must be notified by name here; a name left out would leave its bound element
            ' showing the old page. The value is not range-checked: outside 1 to 3, all three page
            ' flags return Collapsed and Page3Hider returns Visible.
            Me.mnPageNumber = value
            Me.NotifyPropertyChanged("PageNumber")
            Me.NotifyPropertyChanged("Page1Visible")
            Me.NotifyPropertyChanged("Page2Visible")
            Me.NotifyPropertyChanged("Page3Visible")
            Me.NotifyPropertyChanged("Page3Hider")
        End Set
    End Property

    Public ReadOnly Property Page1Visible As System.Windows.Visibility
        Get
            If Me.mnPageNumber = 1 Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property Page2Visible As System.Windows.Visibility
        Get
            If Me.mnPageNumber = 2 Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property Page3Visible As System.Windows.Visibility
        Get
            If Me.mnPageNumber = 3 Then
                Return Windows.Visibility.Visible
            Else
                Return Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Inverse of Page3Visible: PageNumber 3 gives Collapsed, while 1 or 2 gives Visible. This lets
    ''' elements shared by the first two pages disappear on page three.
    ''' </summary>
    Public ReadOnly Property Page3Hider As System.Windows.Visibility
        Get
            If Me.mnPageNumber = 3 Then
                Return Windows.Visibility.Collapsed
            Else
                Return Windows.Visibility.Visible
            End If
        End Get
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name passed in must match a property name exactly, or bindings listening for that
    ''' property will not refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class

Public Class BillingGuideItem
    Implements INotifyPropertyChanged


    Private msIncludeInBill As String
    Private msType As String
    Private msMATTER As String
    Private msFEEEARN As String
    Private msOUTLAYCODE As String
    Private msOUTLAYDESCRIPTION As String
    Private msHANDLERNAME As String
    Private msTEAMNAME As String
    Private msItemDATE As String
    Private msCOMMENT As String
    Private mnInvoiceNo As Integer
    Private mdCHARGE As Decimal
    Private mdORIGINALCHARGE As Decimal
    Private mdBilledAmount As Decimal
    Private mdLeftToBill As Decimal
    Private mdBillNow As Decimal
    Private mnGroupNumber As Integer
    Private mnNumberOfDetailItems As Integer
    Private mnGrouped As Integer
    Private msGroupID As String

    ''' <summary>
    ''' IncludeInBill and ItemDATE are strings, so any format or parsing is up to the code that
    ''' fills and reads them.
    ''' </summary>
    Public Property IncludeInBill As String
    Public Property Type As String
    Public Property MATTER As String
    Public Property FEEEARN As String
    Public Property OUTLAYCODE As String
    Public Property OUTLAYDESCRIPTION As String
    Public Property HANDLERNAME As String
    Public Property TEAMNAME As String
    Public Property ItemDATE As String
    Public Property COMMENT As String
    Public Property InvoiceNo As Integer
    Public Property CHARGE As Decimal
    Public Property ORIGINALCHARGE As Decimal
    Public Property BilledAmount As Decimal
    Public Property LeftToBill As Decimal
    Public Property BillNow As Decimal
    Public Property GroupNumber As Integer
    Public Property NumberOfDetailItems As Integer
    Public Property Grouped As Integer
    Public Property GroupID As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Same notification helper as in BillingGuidePage, raised with this item as the sender.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
