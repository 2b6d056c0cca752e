' Bindable holder for three values; each setter stores the value and raises PropertyChanged with
' that property's name so bound controls refresh.
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class HeaderData
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private header_Renamed As String
    Private _txtDescription As Object
    Private txtlabl As String
    Private _Focusvalue As Object

    ''' <summary>
    ''' Backed by the header_Renamed field; the event name must match the property name for bindings
    ''' to update.
    ''' </summary>
    Public Property chkDescription_value As String
        Get
            Return header_Renamed
        End Get
        Set(value As String)
            header_Renamed = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("chkDescription_value"))
        End Set
    End Property


    Public Property txtDescription_value As Object
        Get
            Return _txtDescription
        End Get
        Set(value As Object)
            _txtDescription = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("txtDescription_value"))
        End Set
    End Property

    Public Property lblDescription As Object
        Get
            Return txtlabl
        End Get
        Set(value As Object)
            ' Stores the text form of the assigned value, so the getter returns a String even
            ' though the property is typed Object.
            txtlabl = value.ToString()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("lblDescription"))
        End Set
    End Property

End Class
