' Wraps a per-thread KHData instance so callers can run SQL statements, picked by an ID resolved
' through ResCode.GetSQLStatement, with positional string parameters. Each query method first
' calls OpenDBConnection, which creates the calling thread's KHData on first use and reports
' whether its EvlavelConnection is open. Only then does the method build OleDbParameters and call
' the matching KHData overload. Failures are caught and turned into Nothing or 0, with the HRESULT
' and message kept in shared last-error fields. The validation helpers let callers check a
' returned DataSet before indexing into it.
Imports EvlavelData
Imports System.Data.OleDb

Friend Class DBCode

#Region "Last Error Info"

	''' <summary>
	''' These are shared by all threads and written only in the Catch blocks below. They hold the
	''' most recent failure from any thread, and later successful calls do not reset them.
	''' </summary>
	Friend Shared mnLastErrorCode As Integer
	Friend Shared msLastError As String

#End Region

#Region "KHData initialization"

	''' <summary>
	''' Maps each ManagedThreadId to that thread's KHData; every access happens inside SyncLock on
	''' this dictionary.
	''' </summary>
	Private Shared moKHDs As New Dictionary(Of Integer, KHData)

	''' <summary>
	''' Gives each thread its own KHData, and the getter returns Nothing for a thread that has none
	''' yet. Assigning a different instance first closes the old one's open connection, ignoring any
	''' error, and then drops it. Assigning Nothing therefore just removes the thread's entry.
	''' </summary>
	Friend Shared Property moKHD() As KHData
		Get
			Dim nKey As Integer
			nKey = System.Threading.Thread.CurrentThread.ManagedThreadId
			SyncLock moKHDs
			If moKHDs.ContainsKey(nKey) Then
				Return moKHDs(nKey)
			Else
				Return Nothing
			End If
			End SyncLock
		End Get
		Set(ByVal value As KHData)
			Dim nKey As Integer
			nKey = System.Threading.Thread.CurrentThread.ManagedThreadId
			SyncLock moKHDs
			If moKHDs.ContainsKey(nKey) Then
				' Reassigning the same instance must return early, otherwise the code below would
				' close and remove the object the caller still wants.
				If moKHDs(nKey) Is value Then
					Return
				Else
					' The empty Catch lets the removal below go ahead even if the old object
					' throws while being checked or closed.
					Try
						If moKHDs(nKey) IsNot Nothing AndAlso moKHDs(nKey).ConnectionIsOpen Then
							moKHDs(nKey).CloseConnection
						End If
					Catch
					End Try
					moKHDs.Remove(nKey)
				End If
			End If
			' Only non-Nothing values are stored, so a Nothing from the getter means either "never
			' set" or "cleared".
			If value Is Nothing = False Then
				moKHDs.Add(nKey, value)
			End If
			End SyncLock
		End Set
	End Property

#End Region

#Region "DB connections"

	''' <summary>
	''' Creates a KHData for this thread on first use. Returns True only if its EvlavelConnection
	''' exists and is Open, and False on any exception.
	''' </summary>
	Friend Shared Function OpenDBConnection() As Boolean

		' The assignment below goes through the setter, which stores the new object under this
		' thread's ID, so the next read of moKHD returns that same object.
		If moKHD Is Nothing Then
			moKHD = New KHData
			moKHD.ApplicationName(Globals.GetMyAppName)
		End If

		Try
			' This method only checks state and never opens anything, so True depends on the
			' connection KHData already holds.
			If moKHD.EvlavelConnection Is Nothing Then
				OpenDBConnection = False
			ElseIf moKHD.EvlavelConnection.State <> ConnectionState.Open Then
				OpenDBConnection = False
			Else
				OpenDBConnection = True
			End If
		Catch ex As Exception
			OpenDBConnection = False
		End Try

	End Function

	Friend Shared Function CloseDBConnection() As Boolean

		Try

			' With no KHData for this thread there is nothing to release, which counts as success.
			If moKHD Is Nothing Then
				CloseDBConnection = True
				Exit Function
			End If

			moKHD.CloseConnection
			moKHD.Dispose
			' Clearing through the setter removes this thread's dictionary entry, so the next
			' OpenDBConnection builds a fresh KHData.
			moKHD = Nothing

			CloseDBConnection = True

		Catch ex As Exception
			CloseDBConnection = False
		End Try

	End Function

#End Region

#Region "Data Sets"

	''' <summary>
	''' Runs the statement for sSQLID and returns its DataSet, passing True as KHData's last
	''' argument. Returns Nothing both when no open connection is reported and when anything throws;
	''' only the thrown case updates the last-error fields.
	''' </summary>
	Public Shared Function FillDataSetStayConnected(sSQLID As String _
		, ParamArray sValues As String()) As DataSet

		Try

			If OpenDBConnection() Then

				Dim oPrm As OleDbParameter() = Nothing
				' ParamArray gives an empty array when no values are passed, so nCount is 0. An
				' explicit Nothing would make Length throw and end in the Catch.
				Dim nCount As Integer = sValues.Length

				If nCount > 0 Then
					ReDim oPrm(nCount - 1)
					For i As Integer = 0 To nCount - 1
						oPrm(i) = New OleDbParameter
						' With empty names, position in sValues is all that identifies each
						' parameter. For example, ("ID", "5", "abc") yields two parameters with
						' Values "5" and "abc" in that order, both as Strings.
						oPrm(i).ParameterName = ""
						oPrm(i).Value = sValues(i)
					Next
				End If

				' Zero values selects the overload without a parameter array, because oPrm is
				' still Nothing in that case.
				If nCount = 0 Then
					FillDataSetStayConnected _
						= moKHD.FillDataSet(ResCode.GetSQLStatement(sSQLID) _
						, True)
				Else
					FillDataSetStayConnected _
						= moKHD.FillDataSet(ResCode.GetSQLStatement(sSQLID) _
						, oPrm, True)
				End If

			Else
				FillDataSetStayConnected = Nothing
			End If

		Catch ex As Exception
			' GetHRForException gives the exception's HRESULT, a numeric code stored alongside the
			' message.
			mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
			msLastError = ex.Message
			FillDataSetStayConnected = Nothing
		End Try

	End Function

	''' <summary>
	''' Follows the same flow as FillDataSetStayConnected but calls
	''' KHData.FillDataSetWithoutTransaction, also with True as the last argument.
	''' </summary>
	Public Shared Function FillDataSetWithoutTransactionStayConnected(sSQLID As String _
		, ParamArray sValues As String()) As DataSet

		Try

			If OpenDBConnection() Then

				Dim oPrm As OleDbParameter() = Nothing
				Dim nCount As Integer = sValues.Length

				If nCount > 0 Then
					ReDim oPrm(nCount - 1)
					For i As Integer = 0 To nCount - 1
						oPrm(i) = New OleDbParameter
						oPrm(i).ParameterName = ""
						oPrm(i).Value = sValues(i)
					Next
				End If

				If nCount = 0 Then
					FillDataSetWithoutTransactionStayConnected _
						= moKHD.FillDataSetWithoutTransaction _
						(ResCode.GetSQLStatement(sSQLID) _
						, True)
				Else
					FillDataSetWithoutTransactionStayConnected _
						= moKHD.FillDataSetWithoutTransaction _
						(ResCode.GetSQLStatement(sSQLID) _
						, oPrm, True)
				End If

			Else
				FillDataSetWithoutTransactionStayConnected = Nothing
			End If

		Catch ex As Exception
			mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
			msLastError = ex.Message
			FillDataSetWithoutTransactionStayConnected = Nothing
		End Try

	End Function

#End Region

#Region "Execute Non Query"

	''' <summary>
	''' Passes False as the last argument to KHData. Returns 0 when not connected or on error, which
	''' cannot be told apart from zero rows affected; an error also sets mnLastErrorCode and msLastError.
	''' </summary>
	Public Shared Function ExecuteNonQuery(sSQLID As String _
		, ParamArray sValues As String()) As Integer

		Try
			If OpenDBConnection() Then

				Dim oPrm As OleDbParameter() = Nothing
				Dim nCount As Integer = sValues.Length

				If nCount > 0 Then
					ReDim oPrm(nCount - 1)
					For i As Integer = 0 To nCount - 1
						oPrm(i) = New OleDbParameter
						oPrm(i).ParameterName = ""
						oPrm(i).Value = sValues(i)
					Next
				End If

				If nCount = 0 Then
					ExecuteNonQuery _
						= moKHD.ExecuteNonQuery(ResCode.GetSQLStatement(sSQLID) _
						, False)
				Else
					ExecuteNonQuery _
						= moKHD.ExecuteNonQuery(ResCode.GetSQLStatement(sSQLID) _
						, oPrm, False)
				End If

			Else
				ExecuteNonQuery = 0
			End If

		Catch ex As Exception
			mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
			msLastError = ex.Message
			ExecuteNonQuery = 0
		End Try

	End Function

	''' <summary>
	''' Differs from ExecuteNonQuery only in passing True instead of False to
	''' KHData.ExecuteNonQuery; 0 is equally ambiguous here.
	''' </summary>
	Public Shared Function ExecuteNonQueryStayConnected(sSQLID As String _
		, ParamArray sValues As String()) As Integer

		Try
			If OpenDBConnection() Then

				Dim oPrm As OleDbParameter() = Nothing
				Dim nCount As Integer = sValues.Length

				If nCount > 0 Then
					ReDim oPrm(nCount - 1)
					For i As Integer = 0 To nCount - 1
						oPrm(i) = New OleDbParameter
						oPrm(i).ParameterName = ""
						oPrm(i).Value = sValues(i)
					Next
				End If

				If nCount = 0 Then
					ExecuteNonQueryStayConnected _
						= moKHD.ExecuteNonQuery _
						(ResCode.GetSQLStatement(sSQLID) _
						, True)
				Else
					ExecuteNonQueryStayConnected _
						= moKHD.ExecuteNonQuery _
						(ResCode.GetSQLStatement(sSQLID) _
						, oPrm, True)
				End If

			Else
				ExecuteNonQueryStayConnected = 0
			End If

		Catch ex As Exception
			mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
			msLastError = ex.Message
			ExecuteNonQueryStayConnected = 0
		End Try

	End Function

#End Region

#Region "Execute SQL to get one value"

	''' <summary>
	''' Converts KHData.ExecuteScalar's result to Integer with CType. A Nothing result converts to
	''' 0, while DBNull or a non-numeric string makes the cast throw, which the Catch turns into 0
	''' with the error fields set.
	''' </summary>
	Public Shared Function ExecuteScalar(sSQLID As String _
		, ParamArray sValues As String()) As Integer

		Try

			If OpenDBConnection() Then

				Dim oPrm As OleDbParameter() = Nothing
				Dim nCount As Integer = sValues.Length

				If nCount > 0 Then
					ReDim oPrm(nCount - 1)
					For i As Integer = 0 To nCount - 1
						oPrm(i) = New OleDbParameter
						oPrm(i).ParameterName = ""
						oPrm(i).Value = sValues(i)
					Next
				End If

				If nCount = 0 Then
					ExecuteScalar = CType(moKHD.ExecuteScalar(ResCode.GetSQLStatement(sSQLID), False), Integer)
				Else
					ExecuteScalar = CType(moKHD.ExecuteScalar(ResCode.GetSQLStatement(sSQLID), oPrm, False), Integer)
				End If

			Else
				ExecuteScalar = 0
			End If

		Catch ex As Exception
			mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
			msLastError = ex.Message
			ExecuteScalar = 0
		End Try

	End Function

	''' <summary>
	''' Works the same as ExecuteScalar except that True is passed as KHData's last argument.
	''' </summary>
	Public Shared Function ExecuteScalarStayConnected(sSQLID As String _
		, ParamArray sValues As String()) As Integer

		Try

			If OpenDBConnection() Then

				Dim oPrm As OleDbParameter() = Nothing
				Dim nCount As Integer = sValues.Length

				If nCount > 0 Then
					ReDim oPrm(nCount - 1)
					For i As Integer = 0 To nCount - 1
						oPrm(i) = New OleDbParameter
						oPrm(i).ParameterName = ""
						oPrm(i).Value = sValues(i)
					Next
				End If

				If nCount = 0 Then
					ExecuteScalarStayConnected = CType( _
						moKHD.ExecuteScalar(ResCode.GetSQLStatement(sSQLID), True), Integer)
				Else
					ExecuteScalarStayConnected = CType( _
						moKHD.ExecuteScalar(ResCode.GetSQLStatement(sSQLID), oPrm, True), Integer)
				End If

			Else
				ExecuteScalarStayConnected = 0
			End If

		Catch ex As Exception
			mnLastErrorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
			msLastError = ex.Message
			ExecuteScalarStayConnected = 0
		End Try

	End Function

#End Region

#Region "DataSet validation"

	''' <summary>
	''' Returns True as soon as there is at least one table, even if every table is empty; use
	''' HasTableRows on a specific table to check for data.
	''' </summary>
	Public Shared Function HasDataSetTables(oDS As DataSet) As Boolean

		If oDS Is Nothing Then
			HasDataSetTables = False
		ElseIf oDS.Tables Is Nothing Then
			HasDataSetTables = False
		ElseIf oDS.Tables.Count = 0 Then
			HasDataSetTables = False
		Else
			HasDataSetTables = True
		End If

	End Function

	''' <summary>
	''' Checks that oDT has at least one row, so callers can read Rows(0) after a True result.
	''' </summary>
	Public Shared Function HasTableRows(oDT As DataTable) As Boolean

		If oDT Is Nothing Then
			HasTableRows = False
		ElseIf oDT.Rows Is Nothing Then
			HasTableRows = False
		ElseIf oDT.Rows.Count = 0 Then
			HasTableRows = False
		Else
			HasTableRows = True
		End If

	End Function

	''' <summary>
	''' Returns False rather than throwing when oDT is Nothing; otherwise the answer comes from
	''' DataColumnCollection.Contains.
	''' </summary>
	Public Shared Function HasTableColumn(oDT As DataTable, sColumn As String) As Boolean

		If oDT Is Nothing Then
			HasTableColumn = False
		ElseIf oDT.Columns Is Nothing Then
			HasTableColumn = False
		Else
			HasTableColumn = oDT.Columns.Contains(sColumn)
		End If

	End Function

#End Region


End Class
