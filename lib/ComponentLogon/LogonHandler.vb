Imports System.Data
Imports System.Data.OleDb
Imports EvlavelData

''' <summary>
''' Logs a tool on as the handler whose logon the main program has linked to the current Windows
''' user. The handler comes from the statement GetHandlerFromWindowsLogon (sent by its id, as ResCode
''' sends its ids), given the Windows logon; its first column is the handler code.
''' </summary>
Public Class LogonHandler

    Private Shared msHandler As String = String.Empty

    ''' <summary>The handler code of the last successful logon; empty before one and after a failure.</summary>
    Public Shared ReadOnly Property sHandler As String
        Get
            Return msHandler
        End Get
    End Property

    ''' <summary>
    ''' True when the database can be reached and a handler is linked to this Windows user; the
    ''' callers close or end when it is False.
    ''' </summary>
    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String) As Boolean
        msHandler = String.Empty
        Try
            Using oData As New KHData
                oData.ApplicationName(sApplicationName)
                If Not oData.EvlavelConnection Is Nothing AndAlso oData.ConnectionIsOpen Then
                    Dim oHandler As Object = oData.ExecuteScalar("GetHandlerFromWindowsLogon", {New OleDbParameter("@WindowsLogon", oData.CurrentLogon)}, False)
                    If oHandler IsNot Nothing AndAlso Not IsDBNull(oHandler) Then msHandler = oHandler.ToString.Trim
                End If
            End Using
        Catch
            msHandler = String.Empty
        End Try
        Return Not String.IsNullOrEmpty(msHandler)
    End Function

    Public Shared Function LogonToKeyhouse(ByVal sApplicationName As String) As Boolean
        Return LogonToEvlavel(sApplicationName)
    End Function

End Class
