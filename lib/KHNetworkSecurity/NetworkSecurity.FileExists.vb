Partial Public Class NetworkSecurity

    ''' <summary>
    ''' Whether the file is there; when it is not, sStatus says why (024's document processor shows it).
    ''' </summary>
    Public Shared Function FileExists(ByVal sPath As String, ByRef sStatus As String) As Boolean
        sStatus = String.Empty
        Try
            If File.Exists(sPath) Then Return True
            If String.IsNullOrEmpty(sPath) Then
                sStatus = "No file was named."
            ElseIf Not Directory.Exists(Path.GetDirectoryName(sPath)) Then
                sStatus = "The folder '" & Path.GetDirectoryName(sPath) & "' cannot be reached."
            Else
                sStatus = "The file '" & sPath & "' was not found."
            End If
        Catch ex As Exception
            sStatus = ex.Message
        End Try
        Return False
    End Function

End Class
