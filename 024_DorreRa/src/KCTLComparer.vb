''' <summary>
''' Orders control items by form file name and then by control name, comparing lowercased text with
''' the language's string operators and returning -1, 1 or 0. ControlList sorts scanned controls
''' with it and repeats the same comparisons in its merge, so the two must stay in step.
''' </summary>
Public Class KCTLComparer
    Implements IComparer(Of EvlavelControlItem)

    Public Function Compare(ByVal x As EvlavelControlItem, ByVal y As EvlavelControlItem) As Integer Implements System.Collections.Generic.IComparer(Of EvlavelControlItem).Compare
        Dim nResult As Integer

        Select Case True
            Case x.FileName.ToLower < y.FileName.ToLower
                nResult = -1
            Case x.FileName.ToLower > y.FileName.ToLower
                nResult = 1
            Case x.ControlName.ToLower < y.ControlName.ToLower
                nResult = -1
            Case x.ControlName.ToLower > y.ControlName.ToLower
                nResult = 1
            Case Else
                nResult = 0
        End Select

        Return nResult
    End Function
End Class
