''' <summary>
''' Holds one handler's access settings for a profile, along with a variable set of named yes/no
''' flags. The shared loader builds one item per row that the "GetKHHandlerGroupMembership"
''' procedure returns. It fills the fixed properties from fixed column names. Every other column,
''' except "id", becomes a flag through SetBooleanMember. ColumnCount and the default ColumnName
''' property then let callers walk those flags by index.
''' </summary>
Public Class EvlavelControlAccessItem

#Region "Class Decl"
	Private _HandlerName As String
	Public Property HandlerName() As String
		Get
			Return _HandlerName
		End Get
		Set(ByVal value As String)
			_HandlerName = value
		End Set
	End Property
	Private _Handler As String
	Public Property Handler() As String
		Get
			Return _Handler
		End Get
		Set(ByVal value As String)
			_Handler = value
		End Set
	End Property
	Private _AllHandlers As Boolean
	Public Property AllHandlers() As Boolean
		Get
			Return _AllHandlers
		End Get
		Set(ByVal value As Boolean)
			_AllHandlers = value
		End Set
	End Property
	Private _ProfileID As Integer
	Public Property ProfileID() As Integer
		Get
			Return _ProfileID
		End Get
		Set(ByVal value As Integer)
			_ProfileID = value
		End Set
	End Property
	Private _ProfileCode As String
	Public Property ProfileCode() As String
		Get
			Return _ProfileCode
		End Get
		Set(ByVal value As String)
			_ProfileCode = value
		End Set
	End Property
	Private _ProfileName As String
	Public Property ProfileName() As String
		Get
			Return _ProfileName
		End Get
		Set(ByVal value As String)
			_ProfileName = value
		End Set
	End Property
	''' <summary>
	''' Extra flags, keyed by source column name. GetBooleanMember reads it, SetBooleanMember writes
	''' it, and ColumnCount and ColumnName read its size and keys.
	''' </summary>
	Private moIncludes As New Dictionary(Of String, Boolean)

	''' <summary>
	''' A name that was never set reads as False.
	''' </summary>
	Public Function GetBooleanMember(ByVal sName As String) As Boolean
		GetBooleanMember = False
		If moIncludes.ContainsKey(sName) Then
			GetBooleanMember = moIncludes.Item(sName)
			Exit Function
		Else
			Exit Function
		End If
	End Function
	''' <summary>
	''' Overwrites the value if the name exists and adds it if not. Both paths return True.
	''' </summary>
	Public Function SetBooleanMember(ByVal sName As String, ByVal value As Boolean) As Boolean
		SetBooleanMember = False
		If moIncludes.ContainsKey(sName) Then
			Try
				moIncludes.Item(sName) = value
			Catch
				moIncludes.Item(sName) = False
			End Try
			Return True
		Else
			Try
				moIncludes.Add(sName, value)
			Catch
				moIncludes.Add(sName, False)
			End Try
			Return True
		End If
	End Function

	Public ReadOnly Property ColumnCount As Integer
		Get
			Return moIncludes.Count
		End Get
	End Property
	''' <summary>
	''' An index outside the range gives an empty string rather than an exception. For example, with
	''' 3 flags, index 3 or -1 returns "".
	''' </summary>
	Default Public ReadOnly Property ColumnName(ByVal iItem As Integer) As String
		Get
			If iItem < 0 Then
				Return ""
			ElseIf iItem >= moIncludes.Count Then
				Return ""
			Else
				Return moIncludes.Keys.ElementAt(iItem)
			End If
		End Get
	End Property
#End Region
	''' <summary>
	''' Any exception while filling the data set is swallowed, so a failed query returns an empty
	''' list.
	''' </summary>
	Public Shared Function ListHandlerControlAccessList() As List(Of EvlavelControlAccessItem)
		ListHandlerControlAccessList = New List(Of EvlavelControlAccessItem)
		Dim ds As DataSet = Nothing
		Try
			ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetKHHandlerGroupMembership", New String() {})
		Catch
		End Try
		If ds IsNot Nothing Then
			If ds.Tables IsNot Nothing Then
				If ds.Tables.Count > 0 Then
					For Each dr As DataRow In ds.Tables(0).Rows
						Dim hcai = New EvlavelControlAccessItem
						hcai.HandlerName = dr.Item("HandlerName").ToString
						hcai.Handler = dr.Item("Handler").ToString
						' Zero maps to False and any other value maps to True.
						If dr.Item("AllHandlers") = 0 Then
							hcai.AllHandlers = False
						Else
							hcai.AllHandlers = True
						End If
						hcai.ProfileID = dr.Item("ProfileID")
						hcai.ProfileCode = dr.Item("ProfileCode").ToString
						hcai.ProfileName = dr.Item("ProfileName").ToString
						' Each column outside the six fixed fields and "id" becomes a flag named
						' after the column. For example, a column "Reports" holding 1 leads to
						' SetBooleanMember("Reports", True).
						For i = 0 To ds.Tables(0).Columns.Count - 1
							Dim sCol = ds.Tables(0).Columns(i).ColumnName
							If sCol = "HandlerName" Then Continue For
							If sCol = "Handler" Then Continue For
							If sCol = "AllHandlers" Then Continue For
							If sCol = "ProfileID" Then Continue For
							If sCol = "ProfileCode" Then Continue For
							If sCol = "ProfileName" Then Continue For
							If sCol = "id" Then Continue For

							If dr.Item(sCol) = 0 Then
								hcai.SetBooleanMember(sCol, False)
							Else
								hcai.SetBooleanMember(sCol, True)
							End If
						Next
						ListHandlerControlAccessList.Add(hcai)
					Next
				End If
			End If
			' The data set is disposed only after all rows are copied into items.
			Try
				ds.Dispose()
			Catch
			End Try
			ds = Nothing
		End If
	End Function

End Class
