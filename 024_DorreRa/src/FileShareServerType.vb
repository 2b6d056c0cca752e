''' <summary>
''' Carries one file-share server type: its ID, type name, client folder and permission URLs, and
''' default domain. GetFileShareServerTypes marks the application busy, then reads the first table
''' returned by the FileSharingListServerTypes procedure and copies each row's columns into a new
''' object. A database exception, a missing table or zero rows all produce an empty list rather than
''' an error. Rows whose id is DBNull are skipped, so the result can hold fewer items than the table
''' has rows. The table is disposed once its rows have been copied, and the caller owns the returned
''' list.
''' </summary>
Public Class FileShareServerType
    Private _id As Integer
    Private _TypeName As String
    Private _ClientFolderURL As String
    Private _ClientFolderPermissionsURL As String
    Private _DefaultDomain As String
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property TypeName() As String
        Get
            Return _TypeName
        End Get
        Set(ByVal value As String)
            _TypeName = value
        End Set
    End Property
    Public Property ClientFolderURL() As String
        Get
            Return _ClientFolderURL
        End Get
        Set(ByVal value As String)
            _ClientFolderURL = value
        End Set
    End Property
    Public Property ClientFolderPermissionsURL() As String
        Get
            Return _ClientFolderPermissionsURL
        End Get
        Set(ByVal value As String)
            _ClientFolderPermissionsURL = value
        End Set
    End Property

    Public Property DefaultDomain() As String
        Get
            Return _DefaultDomain
        End Get
        Set(value As String)
            _DefaultDomain = value
        End Set
    End Property


    Public Shared Function GetFileShareServerTypes() As List(Of FileShareServerType)
        Dim oList As New List(Of FileShareServerType)
        Dim oRow As DataRow
        Dim oTable As DataTable

        BusyOrNot.SetBusy()
        oTable = Nothing
        Try
            oTable = DBCode.FillDataSetWithoutTransactionStayConnected("FileSharingListServerTypes").Tables(0)
        Catch
            Return oList
        End Try
        If oTable Is Nothing Then
            GetFileShareServerTypes = oList
        Else
            If oTable.Rows.Count = 0 Then
                oTable.Dispose()
                oTable = Nothing
                Return oList
            End If
            For Each oRow In oTable.Rows
                Dim oServerType As New FileShareServerType
                If Not IsDBNull(oRow("id")) Then
                    oServerType.id = oRow("id")
                    oServerType.TypeName = oRow("TypeName")
                    oServerType.ClientFolderURL = oRow("ClientFolderURL")
                    oServerType.ClientFolderPermissionsURL = oRow("ClientFolderPermissionsURL")
                    oServerType.DefaultDomain = oRow("DefaultDomain")
                    oList.Add(oServerType)
                End If
            Next
            oTable.Dispose()
            oTable = Nothing
            GetFileShareServerTypes = oList
        End If
    End Function

End Class
