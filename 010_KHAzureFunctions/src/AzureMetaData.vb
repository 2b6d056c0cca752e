''' <summary>
''' The caller's metadata for a blob, by key. An empty value removes the key from the blob.
''' </summary>
Public Class AzureMetaData
    Inherits Dictionary(Of String, String)

    Public Function GetMetaData(ByVal sKey As String, ByVal sDefault As String) As String
        Dim sValue As String = Nothing
        If TryGetValue(sKey, sValue) AndAlso sValue IsNot Nothing Then Return sValue
        Return sDefault
    End Function

End Class
