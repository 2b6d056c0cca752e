''' <summary>
''' The checks on the bank details that the client and case-associate windows save for EFT payments:
''' the format of a BIC and an IBAN (with its check digits), and the log lines of the bank details
''' that changed. The windows show the messages and write the log.
''' </summary>
Public Class BankDetailsCheck

    ''' <summary>
    ''' A BIC is 8 or 11 characters: four letters (bank), two letters (country), two letters or digits
    ''' (location), then optionally three letters or digits (branch). Spaces are ignored.
    ''' </summary>
    Public Shared Function IsValidBIC(ByVal sBIC As String) As Boolean
        Dim s As String = If(sBIC, "").Replace(" ", "").ToUpperInvariant
        If s.Length <> 8 AndAlso s.Length <> 11 Then Return False
        For i As Integer = 0 To s.Length - 1
            Dim c As Char = s(i)
            If i < 6 Then
                If c < "A"c OrElse c > "Z"c Then Return False
            ElseIf Not Char.IsLetterOrDigit(c) OrElse c > "z"c Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' An IBAN is a country code (two letters), two check digits and up to 30 letters or digits, and
    ''' it is valid when, with its first four characters moved to the end and each letter read as a
    ''' number (A = 10 ... Z = 35), it leaves 1 when divided by 97. Spaces are ignored.
    ''' </summary>
    Public Shared Function IsValidIBAN(ByVal sIBAN As String) As Boolean
        Dim s As String = If(sIBAN, "").Replace(" ", "").ToUpperInvariant
        If s.Length < 15 OrElse s.Length > 34 Then Return False
        If Not (Char.IsLetter(s(0)) AndAlso Char.IsLetter(s(1)) AndAlso Char.IsDigit(s(2)) AndAlso Char.IsDigit(s(3))) Then Return False
        Dim nRemainder As Integer = 0
        For Each c As Char In s.Substring(4) & s.Substring(0, 4)
            Dim nValue As Integer
            If c >= "0"c AndAlso c <= "9"c Then
                nValue = AscW(c) - AscW("0"c)
                nRemainder = (nRemainder * 10 + nValue) Mod 97
            ElseIf c >= "A"c AndAlso c <= "Z"c Then
                nValue = AscW(c) - AscW("A"c) + 10
                nRemainder = (nRemainder * 100 + nValue) Mod 97
            Else
                Return False
            End If
        Next
        Return nRemainder = 1
    End Function

    ''' <summary>
    ''' One line for each bank detail whose saved value (trimmed) differs from the value held when the
    ''' record was loaded, in the order given: "Updated Bank Name from ( old ) to ( new )".
    ''' </summary>
    Public Shared Function ChangedDetails(ByVal aNames() As String, ByVal aOldValues() As String, ByVal aNewValues() As String) As List(Of String)
        Dim lstChanges As New List(Of String)
        For i As Integer = 0 To aNames.Length - 1
            Dim sOld As String = If(aOldValues(i), "").Trim
            Dim sNew As String = If(aNewValues(i), "").Trim
            If sOld <> sNew Then
                lstChanges.Add("Updated " & aNames(i) & " from ( " & sOld & " ) to ( " & sNew & " )")
            End If
        Next
        Return lstChanges
    End Function

End Class
