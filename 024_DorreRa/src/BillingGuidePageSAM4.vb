' Tracks which page of a billing guide is current and turns that page name into WPF Visibility
' values, so bound elements show only on their matching page. Setting Page lowercases and stores
' the name. It then raises PropertyChanged for Page and for each derived visibility property, so
' all bindings re-read together. Before any set, the page is "intro".
Imports System.ComponentModel
Imports System.Windows

Public Class BillingGuidePageSAM4
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Starting at "intro" makes PageIntroVisible Visible, and every other visibility Collapsed,
    ''' until Page is first assigned.
    ''' </summary>
    Private msPage As String = "intro"
    Public Property Page As String
        Get
            Return msPage.ToLower
        End Get
        Set(value As String)
            ' Lowercasing here makes every page comparison below case-insensitive, e.g. "Groups"
            ' becomes "groups" and PageGroupsVisible turns Visible; assigning Nothing throws on
            ' ToLower before anything is stored.
            msPage = value.ToLower
            'Notify
            NotifyPropertyChanged("Page")
            ' The derived properties have no setters, so they never raise change events
            ' themselves; each must be named here or its bindings keep the old value, and any new
            ' page-dependent property needs its own line.
            NotifyPropertyChanged("PageIntroVisible")
            NotifyPropertyChanged("PageGroupsVisible")
            NotifyPropertyChanged("PageDetailsVisible")
            NotifyPropertyChanged("PageCompMattersVisible")
            NotifyPropertyChanged("PageAnyGroupsVisible")
            NotifyPropertyChanged("DetailsHider")
        End Set
    End Property
    Public ReadOnly Property PageIntroVisible As Visibility
        Get
            Select Case msPage
                Case "intro" : Return Visibility.Visible
                ' Any page name not matched, including an unknown one, collapses this element.
                Case Else : Return Visibility.Collapsed
            End Select
        End Get
    End Property
    Public ReadOnly Property PageGroupsVisible As Visibility
        Get
            Select Case msPage
                Case "groups" : Return Visibility.Visible
                Case Else : Return Visibility.Collapsed
            End Select
        End Get
    End Property
    Public ReadOnly Property PageDetailsVisible As Visibility
        Get
            Select Case msPage
                Case "details" : Return Visibility.Visible
                Case Else : Return Visibility.Collapsed
            End Select
        End Get
    End Property
    Public ReadOnly Property PageCompMattersVisible As Visibility
        Get
            Select Case msPage
                Case "compmatters" : Return Visibility.Visible
                Case Else : Return Visibility.Collapsed
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Gives the same result as PageDetailsVisible for every page value: Visible only for
    ''' "details".
    ''' </summary>
    Public ReadOnly Property DetailsHider As Visibility
        Get
            Select Case msPage
                Case "details" : Return Visibility.Visible
                Case Else : Return Visibility.Collapsed
            End Select
        End Get
    End Property
    Public ReadOnly Property PageAnyGroupsVisible As Visibility
        Get
            Select Case msPage
                ' Shared by elements that belong to both grouping pages, e.g. "compmatters" or
                ' "groups" gives Visible, while "details" gives Collapsed.
                Case "compmatters", "groups" : Return Visibility.Visible
                Case Else : Return Visibility.Collapsed
            End Select
        End Get
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Sends Me as the sender, and the name passed must match the property name exactly for a
    ''' binding to refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
