''' <summary>
''' Reads and writes one value of a Windows-style .ini file ([section] and key=value lines), with
''' the rules of the system's profile calls: section and key names ignore case, values are trimmed,
''' a missing file, section or key reads as an empty string, and a write creates what is missing and
''' keeps every other line as it was.
''' </summary>
Friend Class IniFile

    Friend Shared Function GetValue(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String) As String
        If String.IsNullOrEmpty(sFile) OrElse Not File.Exists(sFile) Then Return String.Empty
        Dim bInSection As Boolean = False
        For Each sLine As String In File.ReadAllLines(sFile)
            Dim sTrim As String = sLine.Trim
            If sTrim.StartsWith("[") AndAlso sTrim.EndsWith("]") Then
                bInSection = String.Equals(sTrim.Substring(1, sTrim.Length - 2).Trim, sSection, StringComparison.OrdinalIgnoreCase)
            ElseIf bInSection AndAlso sTrim.Contains("=") Then
                If String.Equals(sTrim.Substring(0, sTrim.IndexOf("=")).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then
                    Return sTrim.Substring(sTrim.IndexOf("=") + 1).Trim
                End If
            End If
        Next
        Return String.Empty
    End Function

    Friend Shared Sub SetValue(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        Dim oLines As New List(Of String)
        If File.Exists(sFile) Then oLines.AddRange(File.ReadAllLines(sFile))
        Dim nSection As Integer = -1
        Dim nEnd As Integer = oLines.Count
        For i As Integer = 0 To oLines.Count - 1
            Dim sTrim As String = oLines(i).Trim
            If sTrim.StartsWith("[") AndAlso sTrim.EndsWith("]") Then
                If nSection >= 0 Then
                    nEnd = i
                    Exit For
                End If
                If String.Equals(sTrim.Substring(1, sTrim.Length - 2).Trim, sSection, StringComparison.OrdinalIgnoreCase) Then nSection = i
            ElseIf nSection >= 0 AndAlso sTrim.Contains("=") Then
                If String.Equals(sTrim.Substring(0, sTrim.IndexOf("=")).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then
                    oLines(i) = sKey & "=" & sValue
                    File.WriteAllLines(sFile, oLines)
                    Exit Sub
                End If
            End If
        Next
        If nSection < 0 Then
            oLines.Add("[" & sSection & "]")
            nEnd = oLines.Count
        Else
            ' The new key goes after the section's last non-blank line.
            Do While nEnd - 1 > nSection AndAlso oLines(nEnd - 1).Trim = String.Empty
                nEnd -= 1
            Loop
        End If
        oLines.Insert(nEnd, sKey & "=" & sValue)
        Dim sFolder As String = Path.GetDirectoryName(sFile)
        If Not String.IsNullOrEmpty(sFolder) Then Directory.CreateDirectory(sFolder)
        File.WriteAllLines(sFile, oLines)
    End Sub

End Class
