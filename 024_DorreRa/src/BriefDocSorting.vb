''' <summary>
''' Sorts the shared document list in place in one of three orders: by cleaned-up name, by date, or
''' back to SortOrder alone. Each sort is a recursive quicksort over an inclusive index range. It
''' takes the middle element as pivot and swaps out-of-place pairs from both ends before recursing
''' on the two parts. The name and date sorts break ties by SortOrder. Callers fill colDocuments
''' first and pass the range, e.g. 0 and Count - 1.
''' </summary>
Public Class BriefDocSorting

    ''' <summary>
    ''' Shared by all three sorts and by every caller, so a sort changes the order everyone sees.
    ''' </summary>
    Public Shared colDocuments As New List(Of BriefDocInfo)

    Public Shared Sub QuickSortDocUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        'Sorts the documents collection based on the document name then by sort order

        Dim nLo As Integer = nLoStart
        Dim nHi As Integer = nHiStart
        Dim nMid As Integer
        Dim sPivot As String
        Dim nPivotSort As Integer

        ' Ranges of zero or one item end the recursion at once, including 0 to -1 for an empty
        ' list.
        If nHi <= nLo Then Exit Sub

        nMid = (nLo + nHi) \ 2

        ' The pivot key is copied before partitioning because swaps may move the middle element.
        ' Names are compared after upper-casing, removing double and single quotes, and trimming,
        ' so 'Exhibit A' and exhibit a give the same key and are then ordered by SortOrder. Every
        ' DocumentName in the range must be non-Nothing.
        sPivot = colDocuments(nMid).DocumentName.ToUpper.Replace(ControlChars.Quote, "").Replace("'", "").Trim
        nPivotSort = colDocuments(nMid).SortOrder

        Do While nLo <= nHi
            Do While ((colDocuments(nLo).DocumentName.ToUpper.Replace(ControlChars.Quote, "").Replace("'", "").Trim < sPivot) Or
                      ((colDocuments(nLo).DocumentName.ToUpper.Replace(ControlChars.Quote, "").Replace("'", "").Trim = sPivot And colDocuments(nLo).SortOrder < nPivotSort)))
                nLo = nLo + 1
            Loop
            Do While ((colDocuments(nHi).DocumentName.ToUpper.Replace(ControlChars.Quote, "").Replace("'", "").Trim > sPivot) Or
                      (colDocuments(nHi).DocumentName.ToUpper.Replace(ControlChars.Quote, "").Replace("'", "").Trim = sPivot And colDocuments(nHi).SortOrder > nPivotSort))
                nHi = nHi - 1
            Loop

            ' Items equal to the pivot stop both scans and are swapped, so both indexes keep
            ' moving even when many keys are equal.
            If nLo <= nHi Then
                Dim oTemp As BriefDocInfo
                oTemp = colDocuments(nLo)
                colDocuments(nLo) = colDocuments(nHi)
                colDocuments(nHi) = oTemp
                nLo = nLo + 1
                nHi = nHi - 1
            End If
        Loop
        ' Once the indexes have crossed, nLo..nHiStart and nLoStart..nHi are sorted separately.
        If nLo < nHiStart Then
            QuickSortDocUp(nLo, nHiStart)
        End If
        If nHi > nLoStart Then
            QuickSortDocUp(nLoStart, nHi)
        End If
    End Sub

    Public Shared Sub QuickSortOriginal(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        'Sort docs in document list back to the original order based on order by selected
        'The order may be modified when adding docs or changing docs around during brief prep
        Dim nLo As Integer = nLoStart
        Dim nHi As Integer = nHiStart
        Dim nMid As Integer
        Dim nPivotSort As Integer

        If nHi <= nLo Then Exit Sub

        nMid = (nLo + nHi) \ 2

        nPivotSort = colDocuments(nMid).SortOrder

        Do While nLo <= nHi

            ' Example with SortOrders 3,1,2 over 0..2: the pivot is 1 and nLo stops at 0. nHi
            ' steps down to 1, and the swap gives 1,3,2 with nLo 1 and nHi 0. Only 1..2 recurses,
            ' where swapping 3 and 2 gives 1,2,3.
            Do While colDocuments(nLo).SortOrder < nPivotSort
                nLo = nLo + 1
            Loop
            Do While colDocuments(nHi).SortOrder > nPivotSort
                nHi = nHi - 1
            Loop

            If nLo <= nHi Then
                Dim oTemp As BriefDocInfo
                oTemp = colDocuments(nLo)
                colDocuments(nLo) = colDocuments(nHi)
                colDocuments(nHi) = oTemp
                nLo = nLo + 1
                nHi = nHi - 1
            End If
        Loop

        If nLo < nHiStart Then
            QuickSortOriginal(nLo, nHiStart)
        End If
        If nHi > nLoStart Then
            QuickSortOriginal(nLoStart, nHi)
        End If
    End Sub

    Public Shared Sub QuickSortDateUp(ByVal nLoStart As Integer, ByVal nHiStart As Integer)
        'Sorts the documents collection based on the date ascending then by sort order

        Dim nLo As Integer = nLoStart
        Dim nHi As Integer = nHiStart
        Dim nMid As Integer
        Dim dPivot As Date
        Dim nPivotSort As Integer

        If nHi <= nLo Then Exit Sub

        nMid = (nLo + nHi) \ 2

        ' Documents whose DocumentDateTime was never set hold Date's default minimum value and
        ' sort first.
        dPivot = colDocuments(nMid).DocumentDateTime
        nPivotSort = colDocuments(nMid).SortOrder

        Do While nLo <= nHi
            Do While ((colDocuments(nLo).DocumentDateTime < dPivot) Or
                      ((colDocuments(nLo).DocumentDateTime = dPivot And colDocuments(nLo).SortOrder < nPivotSort)))
                nLo = nLo + 1
            Loop
            Do While ((colDocuments(nHi).DocumentDateTime > dPivot) Or
                      (colDocuments(nHi).DocumentDateTime = dPivot And colDocuments(nHi).SortOrder > nPivotSort))
                nHi = nHi - 1
            Loop

            If nLo <= nHi Then
                Dim oTemp As BriefDocInfo
                oTemp = colDocuments(nLo)
                colDocuments(nLo) = colDocuments(nHi)
                colDocuments(nHi) = oTemp
                nLo = nLo + 1
                nHi = nHi - 1
            End If
        Loop
        If nLo < nHiStart Then
            QuickSortDateUp(nLo, nHiStart)
        End If
        If nHi > nLoStart Then
            QuickSortDateUp(nLoStart, nHi)
        End If
    End Sub

End Class
