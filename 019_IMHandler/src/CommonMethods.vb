Imports System.Data.OleDb

''' <summary>
''' The system settings that the filer reads and writes, on its database connection (moConn).
''' </summary>
Friend Class CommonMethods

    ''' <summary>The setting's value, or an empty string when there is none.</summary>
    Public Shared Function GetSystemSettings(ByVal Keyname As String) As String
        Dim oDT As DataTable = moConn.FillDataTable("[dbo].[ky_NETGetSettings]", {New OleDbParameter("@keyname", Keyname)}, True)
        If oDT.Rows.Count > 0 Then
            Return oDT.Rows(0)("KeyValue").ToString
        End If
        Return String.Empty
    End Function

    ''' <summary>Saves the setting; the statement goes by its id, as ResCode sends it.</summary>
    Public Shared Sub SetSystemSettings(ByVal Keyname As String, ByVal Keyvalue As String)
        moConn.ExecuteNonQuery("SetSettings", {New OleDbParameter("@KeyName", Keyname), New OleDbParameter("@KeyValue", Keyvalue)}, True)
    End Sub

End Class
