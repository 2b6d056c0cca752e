Imports System.Windows.Input

''' <summary>
''' Holds a view's content; while IsActive it shows the wait cursor and takes no mouse input.
''' </summary>
Public Class IsBusySF
    Inherits ContentControl

    Public Shared ReadOnly IsActiveProperty As DependencyProperty = DependencyProperty.Register("IsActive", GetType(Boolean), GetType(IsBusySF), New PropertyMetadata(False, AddressOf OnIsActiveChanged))

    Public Property IsActive As Boolean
        Get
            Return CBool(GetValue(IsActiveProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsActiveProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsActiveChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim oBusy As IsBusySF = CType(d, IsBusySF)
        Dim bActive As Boolean = CBool(e.NewValue)
        oBusy.Cursor = If(bActive, Cursors.Wait, Nothing)
        oBusy.IsHitTestVisible = Not bActive
    End Sub
End Class
