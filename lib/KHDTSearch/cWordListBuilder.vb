''' <summary>
''' The words of an index that match a pattern, for the search box's word list.
''' </summary>
Public Class cWordListBuilder
    Implements IDisposable

    Private moBuilder As New dtSearch.Engine.WordListBuilder

    Public Function OpenIndex(ByVal sIndexPath As String) As Boolean
        Return moBuilder.OpenIndex(sIndexPath)
    End Function

    Public Sub ListMatchingWords(ByVal sPattern As String, ByVal nMaxWords As Integer)
        moBuilder.ListMatchingWords(sPattern, nMaxWords)
    End Sub

    Public ReadOnly Property WordCount As Integer
        Get
            Return moBuilder.Count
        End Get
    End Property

    ''' <summary>
    ''' Zero-based.
    ''' </summary>
    Public Function GetNthWord(ByVal n As Integer) As String
        Return moBuilder.GetNthWord(n)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        moBuilder.Dispose()
    End Sub

End Class
