' Holds a list of case diary items and reports changes through PropertyChanged. The add and remove
' methods change the existing list in place. They then set the field to Nothing and back, raising
' ItemsSource twice, so listeners see a changed value even though the same list instance returns.
Imports System.ComponentModel

Public Class CaseDiaryItemSource
    Implements INotifyPropertyChanged

    Private mItemsSource As List(Of CaseDiaryItem) = Nothing

    Public Property ItemsSource() As List(Of CaseDiaryItem)
        Get
            Return mItemsSource
        End Get
        Set(ByVal value As List(Of CaseDiaryItem))
            mItemsSource = value
            RaisePropertyChanged("ItemsSource")
        End Set
    End Property
    Public Sub AddToTop(ByVal oCDIs As List(Of CaseDiaryItem))
        Dim tmpSrc As List(Of CaseDiaryItem) = mItemsSource
        If tmpSrc IsNot Nothing AndAlso oCDIs IsNot Nothing AndAlso oCDIs.Count > 0 Then
            Dim tmpCnt As Integer = oCDIs.Count
            ' Inserting from the last item to the first at index 0 keeps the batch order: adding
            ' [A,B] to [X] inserts B, then A, giving [A,B,X].
            While tmpCnt > 0
                tmpCnt -= 1
                tmpSrc.Insert(0, oCDIs(tmpCnt))
            End While
        End If
        ' When the list is Nothing, listeners still get one notification and the field stays
        ' Nothing.
        mItemsSource = Nothing
        RaisePropertyChanged("ItemsSource")
        If tmpSrc IsNot Nothing Then
            mItemsSource = tmpSrc
            RaisePropertyChanged("ItemsSource")
        End If
    End Sub

    Public Sub AddToTop(ByVal oCDI As CaseDiaryItem)
        Dim tmpSrc As List(Of CaseDiaryItem) = mItemsSource
        If tmpSrc IsNot Nothing Then
            tmpSrc.Insert(0, oCDI)
        End If
        mItemsSource = Nothing
        RaisePropertyChanged("ItemsSource")
        If tmpSrc IsNot Nothing Then
            mItemsSource = tmpSrc
            RaisePropertyChanged("ItemsSource")
        End If
    End Sub

    Public Sub RemoveItem(ByVal oCDI As CaseDiaryItem)
        Dim tmpSrc As List(Of CaseDiaryItem) = mItemsSource
        ' Without a match, the list is untouched and nothing is raised.
        If tmpSrc IsNot Nothing AndAlso tmpSrc.Contains(oCDI) Then
            tmpSrc.Remove(oCDI)
            mItemsSource = Nothing
            RaisePropertyChanged("ItemsSource")
            mItemsSource = tmpSrc
            RaisePropertyChanged("ItemsSource")
        End If
    End Sub

    Private Sub RaisePropertyChanged(ByVal fieldName As String)
        If PropertyChangedEvent IsNot Nothing Then
            ' Any exception from a handler is discarded, so the calling mutation still completes.
            Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(fieldName))
            Catch
            End Try
        End If
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
