' Keeps a list of case items that data-bound views show, and tells them when it changes. The list
' raises no change events of its own, so AddToTop and RemoveItem edit it in place, briefly publish
' Nothing, then set the same list back, so a binding sees a new value and refreshes. Handlers are
' called one by one, so one failing subscriber can't stop the others.
Imports System.ComponentModel

Public Class CaseItemSource
    Implements INotifyPropertyChanged
    Private mItemsSource As List(Of CaseItem) = Nothing

    Public Property ItemsSource() As List(Of CaseItem)
        Get
            Return Me.mItemsSource
        End Get
        Set(ByVal value As List(Of CaseItem))
            Me.mItemsSource = value
            Me.RaisePropertyChanged("ItemsSource")
        End Set
    End Property

    Public Sub AddToTop(ByVal oCaseItem As CaseItem)
        Dim oTmpItemSource As List(Of CaseItem) = Me.mItemsSource
        If oTmpItemSource IsNot Nothing Then
            oTmpItemSource.Insert(0, oCaseItem)
        End If
        ' When the list is Nothing, the item is dropped and listeners get a single Nothing
        ' notification.
        Me.mItemsSource = Nothing
        Me.RaisePropertyChanged("ItemsSource")
        If oTmpItemSource IsNot Nothing Then
            Me.mItemsSource = oTmpItemSource
            Me.RaisePropertyChanged("ItemsSource")
        End If
    End Sub

    Public Sub RemoveItem(ByVal oCaseItem As CaseItem)
        Dim oTmpItemSource As List(Of CaseItem) = Me.mItemsSource
        ' Removing an item that isn't in the list raises no notification.
        If oTmpItemSource IsNot Nothing AndAlso oTmpItemSource.Contains(oCaseItem) Then
            oTmpItemSource.Remove(oCaseItem)
            Me.mItemsSource = Nothing
            Me.RaisePropertyChanged("ItemsSource")
            Me.mItemsSource = oTmpItemSource
            Me.RaisePropertyChanged("ItemsSource")
        End If
    End Sub

    Private Sub RaisePropertyChanged(ByVal fieldName As String)
        If Me.PropertyChangedEvent IsNot Nothing Then
            Dim oArgs As New System.ComponentModel.PropertyChangedEventArgs(fieldName)
            ' DynamicInvoke wraps a handler's exception, so the inner exception is logged when
            ' there is one.
            For Each oHandler As System.Delegate In Me.PropertyChangedEvent.GetInvocationList()
                Try
                    oHandler.DynamicInvoke(Me, oArgs)
                Catch ex As Exception
                    Application.LogHandledError(If(ex.InnerException, ex))
                End Try
            Next
        End If
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
