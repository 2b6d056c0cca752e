' Holds a document folder's link to a folder on a file-sharing server, together with the
' collaboration matter and folder values read back with it, and moves that link to and from the
' database. Save writes the document folder ID, server ID and server folder ID through DBCode and
' reports success as a Boolean. The shared GetFileShareFolderMappings reads every mapping for one
' document folder into a dictionary of new objects. ServerCollabMatter and ServerCollabFolder are
' filled only on read; Save does not send them.
Imports System
Imports System.Data
Imports System.Windows
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class FileShareFolderMapping
	Private _DocFolderID As Integer
	Private _ServerID As Integer
	Private _ServerName As String
	Private _ServerHost As String
	Private _ServerTypeID As Integer
	Private _ServerType As String
	Private _ServerFolderID As String
	Private _ServerCollabMatter As String
	Private _ServerCollabFolder As String
	Public Property DocFolderID() As Integer
		Get
			Return _DocFolderID
		End Get
		Set(value As Integer)
			_DocFolderID = value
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
	Public Property ServerCollabMatter() As String
		Get
			Return _ServerCollabMatter
		End Get
		Set(value As String)
			_ServerCollabMatter = value
		End Set
	End Property
	Public Property ServerCollabFolder() As String
		Get
			Return _ServerCollabFolder
		End Get
		Set(value As String)
			_ServerCollabFolder = value
		End Set
	End Property
	''' <summary>
	''' Both integer IDs are sent as text; an exception from DBCode is caught and becomes False, so
	''' a failed write gives the caller no cause.
	''' </summary>
	Public Function Save() As Boolean
		Try
			DBCode.ExecuteNonQueryStayConnected("FileSharingSaveDocFolder", DocFolderID.ToString, ServerID.ToString, ServerFolderID)
		Catch
			Return False
		End Try
		Return True
	End Function
	''' <summary>
	''' Returns this folder's mappings keyed by ServerID, so each server appears at most once. A
	''' failed query throws its exception to the caller, so it is not mistaken for a folder with
	''' no mappings.
	''' </summary>
	Public Shared Function GetFileShareFolderMappings(ByVal nFolderID As Integer) As Dictionary(Of Integer, FileShareFolderMapping)
		BusyOrNot.SetBusy()
		Dim retMappingDic As New Dictionary(Of Integer, FileShareFolderMapping)
		Dim dtMappings As DataTable = Nothing
		Try
			' The folder ID is passed as text, and only the first table of the returned set is
			' read.
			dtMappings = DBCode.FillDataSetWithoutTransactionStayConnected("FileSharingGetFolderMappings", nFolderID.ToString).Tables(0)
		Catch
			Throw
		End Try
		If dtMappings Is Nothing Then Return retMappingDic
		' An empty table is disposed and an empty dictionary returned, the same result a caller
		' gets when no table comes back at all.
		If dtMappings.Rows.Count = 0 Then
			dtMappings.dispose()
			dtMappings = Nothing
			Return retMappingDic
		End If
		For Each mappingRow As DataRow In dtMappings.Rows
			Dim retMapping As New FileShareFolderMapping
			' Rows whose DocFolderID is DBNull are skipped; the other eight columns are assigned
			' with no DBNull check, so a null in any of them throws on conversion.
			If (Not IsDbNull(mappingRow("DocFolderID"))) Then
				retMapping.DocFolderID = mappingRow("DocFolderID")
				retMapping.ServerFolderID = mappingRow("ServerFolderID")
				retMapping.ServerID = mappingRow("ServerID")
				retMapping.ServerName = mappingRow("ServerName")
				retMapping.ServerHost = mappingRow("ServerHost")
				retMapping.ServerType = mappingRow("ServerType")
				retMapping.ServerTypeID = mappingRow("ServerTypeID")
				retMapping.ServerCollabMatter = mappingRow("ServerCollabMatter")
				retMapping.ServerCollabFolder = mappingRow("ServerCollabFolder")
				' A second row with the same ServerID makes Add throw, and since the loop is
				' outside the Try, that exception also reaches the caller.
				retMappingDic.Add(retMapping.ServerID, retMapping)
			End If
		Next mappingRow
		dtMappings.Dispose()
		dtMappings = Nothing
		Return retMappingDic
	End Function

End Class
