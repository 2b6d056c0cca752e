Imports System.ComponentModel
Imports Xunit

''' <summary>
''' A diary item as the diary list holds it. The program's own item carries its icons and brushes (WPF), so the list's
''' rules are tried here with this plain one.
''' </summary>
Public Class CaseDiaryItem
    Public Property ACTIONID As Integer
End Class

''' <summary>
''' The case diary's rules that load without WPF: the diary list that new actions join at the top and deleted ones
''' leave, telling the grid each time.
''' </summary>
Public Class CaseDiaryTests

    Private Shared Function Item(nID As Integer) As CaseDiaryItem
        Return New CaseDiaryItem With {.ACTIONID = nID}
    End Function

    Private Shared Function IDs(oSource As CaseDiaryItemSource) As Integer()
        Return oSource.ItemsSource.Select(Function(o) o.ACTIONID).ToArray()
    End Function

    <Fact>
    Public Sub NewActions_GoOnTopInTheirOwnOrder_AndTheGridIsToldTwice()
        Dim oSource As New CaseDiaryItemSource With {.ItemsSource = New List(Of CaseDiaryItem) From {Item(1), Item(2)}}
        Dim oSeen As New List(Of Boolean)
        AddHandler oSource.PropertyChanged, Sub(s As Object, e As PropertyChangedEventArgs) oSeen.Add(oSource.ItemsSource Is Nothing)

        oSource.AddToTop(New List(Of CaseDiaryItem) From {Item(7), Item(8)})

        Assert.Equal({7, 8, 1, 2}, IDs(oSource))
        ' First cleared, then the same list again, so that the grid reads it anew.
        Assert.Equal({True, False}, oSeen.ToArray())
    End Sub

    <Fact>
    Public Sub OneNewAction_GoesOnTop()
        Dim oSource As New CaseDiaryItemSource With {.ItemsSource = New List(Of CaseDiaryItem) From {Item(1)}}
        oSource.AddToTop(Item(5))
        Assert.Equal({5, 1}, IDs(oSource))
    End Sub

    <Fact>
    Public Sub ADeletedAction_LeavesTheList_AndOneNotThereChangesNothing()
        Dim oKept As CaseDiaryItem = Item(1)
        Dim oDeleted As CaseDiaryItem = Item(2)
        Dim oSource As New CaseDiaryItemSource With {.ItemsSource = New List(Of CaseDiaryItem) From {oKept, oDeleted}}
        Dim nChanges As Integer = 0
        AddHandler oSource.PropertyChanged, Sub(s As Object, e As PropertyChangedEventArgs) nChanges += 1

        oSource.RemoveItem(Item(9))
        Assert.Equal(0, nChanges)

        oSource.RemoveItem(oDeleted)
        Assert.Equal({1}, IDs(oSource))
        Assert.Equal(2, nChanges)
    End Sub

End Class
