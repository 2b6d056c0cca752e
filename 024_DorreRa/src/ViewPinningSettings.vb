' Caches per-user flags for whether the case diary and case documents views may be pinned, and
' whether each one is pinned. Each flag sits in a shared tri-state integer where 0 means not
' loaded. The pinned getters load their value once through the GetUserSettings statement for
' CurrentUser.msCurrentHandler and then reuse the cached number. The setters overwrite the cache
' only and write nothing back. With no current handler, every getter returns False without reading
' or changing the cache.
Imports System.Data.OleDb

''' <summary>
''' User settings for Matter Attributes tabs
''' </summary>
''' <remarks></remarks>
Public Class ViewPinningSettings
	''' <summary>
	''' 1 = Allow, 0 = Not loaded, 2 = Don't allow
	''' </summary>
	''' <remarks></remarks>
	Private Shared mnAllowCaseDiaryViewPin As Integer = 0
	''' <summary>
	''' 0 = Not loaded, 1 = Pinned, 2 = Unpinned
	''' </summary>
	''' <remarks></remarks>
	Private Shared mnCaseDiaryViewPinned As Integer = 0
	''' <summary>
	''' 1 = Allow, 0 = Not loaded, 2 = Don't allow
	''' </summary>
	''' <remarks></remarks>
	Private Shared mnAllowCaseDocumentsViewPin As Integer = 0
	''' <summary>
	''' 0 = Not loaded, 1 = Pinned, 2 = Unpinned
	''' </summary>
	''' <remarks></remarks>
	Private Shared mnCaseDocumentsViewPinned As Integer = 0

	''' <summary>
	''' An unloaded value is set to 1 before the lookup test. So for any non-empty handler this
	''' returns True unless the setter has stored False; for example, the first read with a handler
	''' set caches 1 and returns True.
	''' </summary>
	Public Shared Property AllowCaseDiaryViewPin() As Boolean
		Get
			' The cached fields are shared and not keyed by handler. Once loaded, a value is
			' reused even after msCurrentHandler changes, until a setter overwrites it.
			If String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then Return False
			If mnAllowCaseDiaryViewPin = 0 Then
				mnAllowCaseDiaryViewPin = 1
			End If
			If mnAllowCaseDiaryViewPin = 0 Then
				Dim odt As DataTable
				Dim oParams() As OleDbParameter = _
				{New OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
					New OleDbParameter("@key", "AllowCaseDiaryViewPin")}

				odt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetUserSettings"), oParams)
				If odt.Rows.Count > 0 Then
					If odt.Rows(0)(0) = "True" Then
						mnAllowCaseDiaryViewPin = 1
					Else
						mnAllowCaseDiaryViewPin = 2
					End If
				Else
					mnAllowCaseDiaryViewPin = 2
				End If
			End If
			If mnAllowCaseDiaryViewPin = 1 Then
				Return True
			Else
				Return False
			End If
		End Get
		Set(ByVal value As Boolean)
			If value = True Then
				mnAllowCaseDiaryViewPin = 1
			Else
				mnAllowCaseDiaryViewPin = 2
			End If
		End Set
	End Property

	''' <summary>
	''' A missing settings row counts as pinned. Only a first-column value equal to "False" unpins;
	''' any other value caches 1 and returns True.
	''' </summary>
	Public Shared Property CaseDiaryViewPinned() As Boolean
		Get
			If String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then Return False
			If mnCaseDiaryViewPinned = 0 Then
				Dim odt As DataTable
				Dim oParams() As OleDbParameter = _
				{New OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
					New OleDbParameter("@key", "CaseDiaryViewPinned")}

				odt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetUserSettings"), oParams)
				If odt.Rows.Count > 0 Then
					If odt.Rows(0)(0) = "False" Then
						mnCaseDiaryViewPinned = 2
					Else
						mnCaseDiaryViewPinned = 1
					End If
				Else
					mnCaseDiaryViewPinned = 1
				End If
			End If
			If mnCaseDiaryViewPinned = 2 Then
				Return False
			Else
				Return True
			End If
		End Get
		Set(ByVal value As Boolean)
			If value = False Then
				mnCaseDiaryViewPinned = 2
			Else
				mnCaseDiaryViewPinned = 1
			End If
		End Set
	End Property

	''' <summary>
	''' As with AllowCaseDiaryViewPin, 0 becomes 1 ahead of the lookup test. The getter therefore
	''' returns True for a non-empty handler unless False was set.
	''' </summary>
	Public Shared Property AllowCaseDocumentsViewPin() As Boolean
		Get
			If String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then Return False
			If mnAllowCaseDocumentsViewPin = 0 Then
				mnAllowCaseDocumentsViewPin = 1
			End If
			If mnAllowCaseDocumentsViewPin = 0 Then
				Dim odt As DataTable
				Dim oParams() As OleDbParameter = _
				{New OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
					New OleDbParameter("@key", "AllowCaseDocumentsViewPin")}

				odt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetUserSettings"), oParams)
				If odt.Rows.Count > 0 Then
					If odt.Rows(0)(0) = "True" Then
						mnAllowCaseDocumentsViewPin = 1
					Else
						mnAllowCaseDocumentsViewPin = 2
					End If
				Else
					mnAllowCaseDocumentsViewPin = 2
				End If
			End If
			If mnAllowCaseDocumentsViewPin = 1 Then
				Return True
			Else
				Return False
			End If
		End Get
		Set(ByVal value As Boolean)
			If value = True Then
				mnAllowCaseDocumentsViewPin = 1
			Else
				mnAllowCaseDocumentsViewPin = 2
			End If
		End Set
	End Property

	Public Shared Property CaseDocumentsViewPinned() As Boolean
		Get
			If String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then Return False
			If mnCaseDocumentsViewPinned = 0 Then
				Dim odt As DataTable
				Dim oParams() As OleDbParameter = _
				{New OleDbParameter("@Handler", CurrentUser.msCurrentHandler), _
					New OleDbParameter("@key", "CaseDocumentsViewPinned")}

				odt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetUserSettings"), oParams)
				' Defaults run opposite to the diary view: no row, or any value other than "True",
				' caches 2 and reports unpinned.
				If odt.Rows.Count > 0 Then
					If odt.Rows(0)(0) = "True" Then
						mnCaseDocumentsViewPinned = 1
					Else
						mnCaseDocumentsViewPinned = 2
					End If
				Else
					mnCaseDocumentsViewPinned = 2
				End If
			End If
			If mnCaseDocumentsViewPinned = 1 Then
				Return True
			Else
				Return False
			End If
		End Get
		Set(ByVal value As Boolean)
			' Only the cached field changes. A later read returns this value without querying,
			' since the field is no longer 0.
			If value = False Then
				mnCaseDocumentsViewPinned = 2
			Else
				mnCaseDocumentsViewPinned = 1
			End If
		End Set
	End Property
End Class
