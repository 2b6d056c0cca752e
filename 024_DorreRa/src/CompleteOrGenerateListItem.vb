' Wraps one selectable list entry: a label, an image, a description and a visibility that can be
' bound to a WPF list. Visibility starts as Visible. Setting it raises PropertyChanged, so a bound
' view can hide or show the entry without rebuilding the list.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Public Class CompleteOrGenerateListItem
    Implements INotifyPropertyChanged
    Private mvVisible As Visibility = Visibility.Visible

    Private _CompleteOrGenerate As String
    Public Property CompleteOrGenerate As String
        Get
            Return Me._CompleteOrGenerate
        End Get
        Set(ByVal value As String)
            Me._CompleteOrGenerate = value
        End Set
    End Property

    Private _CompleteOrGenerateImage As ImageSource
    Public Property CompleteOrGenerateImage As ImageSource
        Get
            Return Me._CompleteOrGenerateImage
        End Get
        Set(ByVal value As ImageSource)
            Me._CompleteOrGenerateImage = value
        End Set
    End Property
    Private _Description As String
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me._Description = value
        End Set
    End Property
    ''' <summary>
    ''' Only this setter raises PropertyChanged. Changes to the other three properties after binding
    ''' do not reach the view.
    ''' </summary>
    Public Property Visibility() As Visibility
        Get
            Return mvVisible
        End Get
        Set(ByVal value As Visibility)
            mvVisible = value
            NotifyPropertyChanged("Visibility")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal info As String)
        ' The event argument carries the property name, which bindings use to refresh that one
        ' property.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
