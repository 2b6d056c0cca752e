' Builds a single ListTasks XML element holding task-list query parameters and keeps two
' de-duplicated integer lists of diary action IDs and row handles to select. Callers get an
' instance from GetTaskMainLoadTasksSettings, which runs SetParameterXML once, and ParameterXML
' then returns that serialized string. The shared TaskCurrent properties are class-wide and are
' not read or written by any code here.
Imports System
Imports System.Xml
Public Class TasksMainLoadTasksSettings


	'Members for current user
	Public Shared Property TaskCurrentHandler As String = ""
	Public Shared Property TaskCurrentTeam As String = ""
	Public Shared Property TaskCurrentType As String = ""
	Public Shared Property TaskCurrentFromDate As Date
	Public Shared Property TaskCurrentToDate As Date

	'List tasks sql string parameters
	Private msParameterXML As String = String.Empty
	Private moDiaryItemsToSelect As New List(Of Integer)
	Private moDiaryRowsToSelect As New List(Of Integer)


	''' <summary>
	''' SetParameterXML is private, so this factory is the only way to fill ParameterXML; the
	''' defaults ask for list mode, outstanding tasks only and the range 0 to 5000.
	''' </summary>
	Public Shared Function GetTaskMainLoadTasksSettings(Optional ByVal handlerId As String = "", Optional taskMode As Boolean = True, Optional taskType As String = "", Optional fromDate As String = "", Optional toDate As String = "", Optional teamId As String = "", Optional IsOutstandingOnly As Boolean = True, Optional fromLimit As Integer = 0, Optional toLimit As Integer = 5000, Optional Search As String = "") As TasksMainLoadTasksSettings
		Dim result As TasksMainLoadTasksSettings = New TasksMainLoadTasksSettings
		result.SetParameterXML(handlerId, taskMode, taskType, fromDate, toDate, teamId, IsOutstandingOnly, fromLimit, toLimit, Search)
		Return result
	End Function


	''' <summary>
	''' Filter file fro task queries
	''' </summary>
	''' <returns></returns>
	Public Property FilterString As String = String.Empty


	Public ReadOnly Property ParameterXML As String
		Get
			Return msParameterXML
		End Get
	End Property

	''' <summary>
	''' HandlerID, TeamID and TaskType are always written, even when empty, while FromDate, ToDate,
	''' IsOutstandingOnly and Search appear only when their conditions hold.
	''' </summary>
	Private Sub SetParameterXML(Optional ByVal handlerId As String = "", Optional taskMode As Boolean = True, Optional taskType As String = "", Optional fromDate As String = "", Optional toDate As String = "", Optional teamId As String = "", Optional IsOutstandingOnly As Boolean = True, Optional fromLimit As Integer = 0, Optional toLimit As Integer = 5000, Optional Search As String = "")

		Dim xmlDocument As New XmlDocument
		Dim paramTag As XmlElement = xmlDocument.CreateElement("ListTasks")
		xmlDocument.AppendChild(paramTag)

		Dim xmlAttr As XmlAttribute
		xmlAttr = xmlDocument.CreateAttribute("HandlerID")
		xmlAttr.Value = handlerId
		paramTag.Attributes.SetNamedItem(xmlAttr)

		Dim fDate As Date
		fDate = Date.MinValue

		' Date.TryParse uses the current culture, and empty or unparseable text simply leaves the
		' attribute out.
		If Date.TryParse(fromDate, fDate) Then
			xmlAttr = xmlDocument.CreateAttribute("FromDate")
			xmlAttr.Value = fDate.ToString("yyyyMMdd")
			' Fixed-width yyyyMMdd digits compare as strings in date order, so Date.MinValue
			' ("00010101") falls below "18000101" and is dropped, while "20240315" is kept.
			If xmlAttr.Value > "18000101" Then
				paramTag.Attributes.SetNamedItem(xmlAttr)
			End If
		End If

		fDate = Date.MinValue
		If Date.TryParse(toDate, fDate) Then
			xmlAttr = xmlDocument.CreateAttribute("ToDate")
			xmlAttr.Value = fDate.ToString("yyyyMMdd")
			If xmlAttr.Value > "18000101" Then
				paramTag.Attributes.SetNamedItem(xmlAttr)
			End If
		End If

		xmlAttr = xmlDocument.CreateAttribute("TaskListMode")
		If taskMode = True Then
			xmlAttr.Value = "1"
		Else
			xmlAttr.Value = "0"
		End If
		paramTag.Attributes.SetNamedItem(xmlAttr)

		xmlAttr = xmlDocument.CreateAttribute("TeamID")
		xmlAttr.Value = teamId
		paramTag.Attributes.SetNamedItem(xmlAttr)

		' Only the false case is written, as "0"; the outstanding-only default is expressed by the
		' attribute's absence.
		If Not IsOutstandingOnly Then
			xmlAttr = xmlDocument.CreateAttribute("IsOutstandingOnly")
			xmlAttr.Value = "0"
			paramTag.Attributes.SetNamedItem(xmlAttr)
		End If

		xmlAttr = xmlDocument.CreateAttribute("BitWiseID")
		' The privilege value is read when the XML is built, so later changes to it do not reach
		' an existing instance.
		xmlAttr.Value = CurrentUser.mnCurrentHandlerPrivileges.ToString
		paramTag.Attributes.SetNamedItem(xmlAttr)

		xmlAttr = xmlDocument.CreateAttribute("From")
		xmlAttr.Value = fromLimit.ToString
		paramTag.Attributes.SetNamedItem(xmlAttr)

		xmlAttr = xmlDocument.CreateAttribute("To")
		xmlAttr.Value = toLimit.ToString
		paramTag.Attributes.SetNamedItem(xmlAttr)

		xmlAttr = xmlDocument.CreateAttribute("TaskType")
		xmlAttr.Value = taskType
		paramTag.Attributes.SetNamedItem(xmlAttr)

		If Not String.IsNullOrEmpty(Search) Then
			xmlAttr = xmlDocument.CreateAttribute("Search")
			xmlAttr.Value = Search
			paramTag.Attributes.SetNamedItem(xmlAttr)
		End If

		' OuterXml escapes attribute values, so a Search of a&b is stored as a&amp;b.
		msParameterXML = xmlDocument.OuterXml

	End Sub

	''' <summary>
	''' Contains makes the list keep each ID once, in first-added order.
	''' </summary>
	Public Sub SelectDiaryItem(ByVal nActionID As Integer)
		If Not moDiaryItemsToSelect.Contains(nActionID) Then
			moDiaryItemsToSelect.Add(nActionID)
		End If
	End Sub

	Public ReadOnly Property ItemsToSelectCount() As Integer
		Get
			Return moDiaryItemsToSelect.Count
		End Get
	End Property
	''' <summary>
	''' Any index outside 0 to count-1 returns 0 rather than throwing; for example, with two items,
	''' ItemToSelect(2) gives 0.
	''' </summary>
	Public Function ItemToSelect(ByVal nItem As Integer) As Object
		If nItem < 0 Then Return 0
		If nItem < moDiaryItemsToSelect.Count Then
			Return moDiaryItemsToSelect.Item(nItem)
		Else
			Return 0
		End If
	End Function

	Public Sub SelectDiaryRow(ByVal nRowHandle As Integer)
		If Not moDiaryRowsToSelect.Contains(nRowHandle) Then
			moDiaryRowsToSelect.Add(nRowHandle)
		End If
	End Sub

	Public ReadOnly Property RowsToSelectCount() As Integer
		Get
			Return moDiaryRowsToSelect.Count
		End Get
	End Property
	''' <summary>
	''' Unlike ItemToSelect, out-of-range indexes return -1 here.
	''' </summary>
	Public Function RowToSelect(ByVal nItem As Integer) As Object
		If nItem < 0 Then Return -1
		If nItem < moDiaryRowsToSelect.Count Then
			Return moDiaryRowsToSelect.Item(nItem)
		Else
			Return -1
		End If
	End Function

End Class
