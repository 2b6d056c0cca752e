''' <summary>
''' Substitutes each value into the statement text at its numbered %NN placeholder, doubling single
''' quotes first, and returns empty for empty input.
''' </summary>
Class ResCode
    Friend Shared Function GetSQLStatement(sIdentifier As String, ParamArray sValues As String()) As String
        Dim sSQL As String
        Dim sValue As String
        Dim nCount As Integer
        Dim sPlaceholder As String

        If String.IsNullOrEmpty(sIdentifier) = True Then
            Return ""
        End If

        Try
            sSQL = sIdentifier
        Catch ex As Exception
            Return ""
        End Try

        'Replace Placeholder Values
        For nCount = sValues.Length To 1 Step -1
            ' The value at index 0 fills %01, so callers must pass values in placeholder order.
            sValue = sValues(nCount - 1)
            If String.IsNullOrEmpty(sValue) = True Then
                sValue = ""
            End If
            'Escape the single quote comparators
            sValue = sValue.Replace("'", "''")

            ' Count 3 gives "003", trimmed to "03" to match %03; count 100 gives "00", so it would
            ' target %00.
            sPlaceholder = Right("00" & nCount.ToString, 2)
            sSQL = sSQL.Replace("%" & sPlaceholder, sValue)
        Next

        Return sSQL
    End Function
End Class
