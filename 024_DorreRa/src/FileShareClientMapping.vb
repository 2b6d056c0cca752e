' Holds one client's link to a folder on a file-sharing server and moves that link to and from the
' database. Save writes the client code, server ID and server folder ID through DBCode and reports
' success as a Boolean. The shared GetFileShareClientMappings reads every row for one client into
' a dictionary of new objects keyed by server ID. Failures are caught in both directions, so
' callers get False or an empty dictionary rather than an exception.
Imports System
Imports System.Data
Imports System.Windows
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class FileShareClientMapping
	Private _ClientCode As String
	Private _ServerID As Integer
	Private _ServerName As String
	Private _ServerHost As String
	Private _ServerTypeID As Integer
	Private _ServerType As String
	Private _ServerFolderID As String
	Public Property ClientCode() As String
		Get
			Return _ClientCode
		End Get
		Set(value As String)
			_ClientCode = value
		End Set
	End Property
	Public Property ServerID() As Integer
		Get
			Return _ServerID
		End Get
		Set(value As Integer)
			_ServerID = value
		End Set
	End Property
	Public Property ServerName() As String
		Get
			Return _ServerName
		End Get
		Set(value As String)
			_ServerName = value
		End Set
	End Property
	Public Property ServerHost() As String
		Get
			Return _ServerHost
		End Get
		Set(value As String)
			_ServerHost = value
		End Set
	End Property
	Public Property ServerTypeID() As Integer
		Get
			Return _ServerTypeID
		End Get
		Set(value As Integer)
			_ServerTypeID = value
		End Set
	End Property
	Public Property ServerType() As String
		Get
			Return _ServerType
		End Get
		Set(value As String)
			_ServerType = value
		End Set
	End Property
	Public Property ServerFolderID() As String
		Get
			Return _ServerFolderID
		End Get
		Set(value As String)
			_ServerFolderID = value
		End Set
	End Property
	''' <summary>
	''' ServerID is sent as text beside the two string fields; any exception from DBCode is caught
	''' and turned into False, so the caller learns only that the write failed, not why.
	''' </summary>
	Public Function Save() As Boolean
		Try
			DBCode.ExecuteNonQueryStayConnected("FileSharingSaveClientFolder", ClientCode, ServerID.ToString, ServerFolderID)
		Catch
			Return False
		End Try
		Return True
	End Function
	Public Shared Function GetFileShareClientMappings(ByVal sClientCode As String) As Dictionary(Of Integer, FileShareClientMapping)
		BusyOrNot.SetBusy()
		Dim retMappingDic As New Dictionary(Of Integer, FileShareClientMapping)
		Dim dtMappings As DataTable = Nothing
		Try
			' Only the first table of the returned set is read; a failed query lands in the Catch
			' and gives the same empty dictionary as a client with no mappings.
			dtMappings = DBCode.FillDataSetWithoutTransactionStayConnected("FileSharingGetClientFolder", sClientCode).Tables(0)
		Catch
			Return retMappingDic
		End Try
		If dtMappings Is Nothing Then Return retMappingDic
		If dtMappings.Rows.Count = 0 Then
			dtMappings.dispose()
			dtMappings = Nothing
			Return retMappingDic
		End If
		For Each mappingRow As DataRow In dtMappings.Rows
			Dim retMapping As New FileShareClientMapping
			' Rows whose ClientCode is DBNull are skipped; the other six columns are assigned with
			' no DBNull check, so a null in any of them throws on conversion.
			If (Not IsDbNull(mappingRow("ClientCode"))) Then
				retMapping.ClientCode = mappingRow("ClientCode")
				retMapping.ServerFolderID = mappingRow("ServerFolderID")
				retMapping.ServerID = mappingRow("ServerID")
				retMapping.ServerName = mappingRow("ServerName")
				retMapping.ServerHost = mappingRow("ServerHost")
				retMapping.ServerType = mappingRow("ServerType")
				retMapping.ServerTypeID = mappingRow("ServerTypeID")
				' Because the key is ServerID, a second row for the same server makes Add throw;
				' the loop sits outside the Try, so that exception reaches the caller.
				retMappingDic.Add(retMapping.ServerID, retMapping)
			End If
		Next mappingRow
		dtMappings.Dispose()
		dtMappings = Nothing
		Return retMappingDic
	End Function

End Class
