''' <summary>
''' Coordinates the sort and filter state of one grid's column header controls with saved XML state.
''' That XML has a DBSortAndFilter root holding filter elements keyed by a field attribute, plus an
''' optional sorting element and an optional search element. Header controls announce themselves
''' through the shared RegisterMe event. Headers for the matching OwnerGrid are stored by header
''' name, take over any saved filter (which is then removed from the XML) and have their events
''' routed back here. Column nodes from AddColumnNode map control names to the field names used in
''' the XML and in returned sorts. Sort changes drop the saved sorting element, so GetCurrentSort
''' then reads the headers; Refresh asks the host to requery, for which AppendControlFilter builds
''' filter elements.
''' </summary>
Public Class DBSortingAndFilteringHandler

	Event StartSetColumnChooserHeaders()
	Event Refresh()
	Event PromptFilter(ByVal oMe As FilterColumnHeaderControl)

	''' <summary>
	''' Must hold a non-empty value before headers register, otherwise RegisterGridColumnHeader
	''' ignores every header.
	''' </summary>
	Public Property OwnerGrid As String

	''' <summary>
	''' Registered or created header controls keyed by header name; created lazily by whichever
	''' method first needs it, and a later header with the same name replaces the earlier one.
	''' </summary>
	Private moColumns As Dictionary(Of String, FilterColumnHeaderControl)
	''' <summary>
	''' Control name to the field name used in saved filter elements; filled only by AddColumnNode,
	''' where the first mapping for a name wins.
	''' </summary>
	Private moFilterNodes As Dictionary(Of String, String)
	''' <summary>
	''' Control name to the field name used for sorting, always added together with moFilterNodes,
	''' so both hold the same keys.
	''' </summary>
	Private moSortNodes As Dictionary(Of String, String)

	'Purpose:	Add ColumnNode
	'Inputs:	sControlname and sFilterNode
	'Outputs:	none
	Public Sub AddColumnNode(ByVal sControlName As String, ByVal sFilterNode As String, ByVal sSortNode As String)

		If moFilterNodes Is Nothing Then
			moFilterNodes = New Dictionary(Of String, String)
		End If

		If moSortNodes Is Nothing Then
			moSortNodes = New Dictionary(Of String, String)
		End If

		' An empty or already known control name is ignored. A missing filter node falls back to
		' the control name and a missing sort node is stored as an empty string, e.g.
		' AddColumnNode("Qty", "", Nothing) maps Qty to filter field Qty and sort field "".
		If Not String.IsNullOrEmpty(sControlName) AndAlso Not moFilterNodes.ContainsKey(sControlName) Then
			If String.IsNullOrEmpty(sFilterNode) Then
				sFilterNode = sControlName
			End If
			If String.IsNullOrEmpty(sSortNode) Then
				sSortNode = String.Empty
			End If
			moFilterNodes.Add(sControlName, sFilterNode)
			moSortNodes.Add(sControlName, sSortNode)
		End If

	End Sub

	''' <summary>
	''' A registered header's own FilterNode wins; the AddColumnNode mapping is used only when the
	''' header is absent or its FilterNode is empty, and any miss returns an empty string rather
	''' than Nothing.
	''' </summary>
	Public Function GetFilterNode(ByVal sControlName As String) As String
		If String.IsNullOrEmpty(sControlName) Then
			Return String.Empty
		Else
			'Give preference to the KHColumn
			If Not moColumns Is Nothing Then
				If moColumns.ContainsKey(sControlName) Then
					With moColumns(sControlName)
						If Not String.IsNullOrEmpty(.FilterNode) Then
							Return .FilterNode
						End If
					End With
				End If
			End If
			'then check the default for a name change
			If moFilterNodes Is Nothing Then
				Return String.Empty
			Else
				If moFilterNodes.ContainsKey(sControlName) Then
					Return moFilterNodes(sControlName)
				Else
					Return String.Empty
				End If
			End If
		End If

	End Function

	''' <summary>
	''' Column name and direction used when neither a header nor the saved XML selects a sort; see
	''' Sort and GetCurrentSort.
	''' </summary>
	Dim msDefaultSortColumnName As String = String.Empty
	Dim mnDefaultSortOrder As FilterColumnHeaderControl.SortOrderValue = FilterColumnHeaderControl.SortOrderValue.Down
	Public Property DefaultSortColumnName() As String
		Get
			Return msDefaultSortColumnName
		End Get
		Set(ByVal value As String)
			msDefaultSortColumnName = value
		End Set
	End Property
	Public Property DefaultSortOrder() As FilterColumnHeaderControl.SortOrderValue
		Get
			Return mnDefaultSortOrder
		End Get
		Set(ByVal value As FilterColumnHeaderControl.SortOrderValue)
			' Only Down is kept as given; any other value, including None, is stored as Up, so the
			' default column always has a direction.
			If value = FilterColumnHeaderControl.SortOrderValue.Down Then
				mnDefaultSortOrder = FilterColumnHeaderControl.SortOrderValue.Down
			Else
				mnDefaultSortOrder = FilterColumnHeaderControl.SortOrderValue.Up
			End If
		End Set
	End Property

	Public Sub New()
		moXMLDBSortingAndFiltering = Nothing
		' RegisterMe is shared, so every handler instance hears every header;
		' RegisterGridColumnHeader filters them by OwnerGrid.
		AddHandler FilterColumnHeaderControl.RegisterMe, AddressOf RegisterGridColumnHeader
	End Sub

	Public Sub DoRefresh()
		RaiseEvent Refresh()
	End Sub

	Private Sub DoPromptFilter(ByVal oMe As FilterColumnHeaderControl)
		RaiseEvent PromptFilter(oMe)
	End Sub

	Public Sub RegisterGridColumnHeader(ByVal sOwnerGrid As String, ByVal oMe As FilterColumnHeaderControl)
		If Not String.IsNullOrEmpty(OwnerGrid) AndAlso Not String.IsNullOrEmpty(sOwnerGrid) AndAlso sOwnerGrid = OwnerGrid Then
			Dim sFilter As String = Nothing
			Dim oOriginal As FilterColumnHeaderControl = Nothing
			Dim ePreviousSortValue As FilterColumnHeaderControl.SortOrderValue

			If moColumns Is Nothing Then
				moColumns = New Dictionary(Of String, FilterColumnHeaderControl)
			End If

			' The previous header under this name is read before it is replaced, so its filter and
			' sort order can be carried over to the new instance.
			If moColumns.ContainsKey(oMe.HeaderName) Then
				oOriginal = moColumns(oMe.HeaderName)
			End If
			If Not oOriginal Is Nothing Then
				sFilter = oOriginal.Filter
				ePreviousSortValue = oOriginal.SortOrder
			End If
			' Remove then Add keeps one entry per header name. SetAndRemoveFilter then applies the
			' saved XML filter and deletes it from the document, so a later re-registration of the
			' same header does not apply it again.
			moColumns.Remove(oMe.HeaderName)
			moColumns.Add(oMe.HeaderName, oMe)

			'avoiding innfinate loops.
			SetAndRemoveFilter(oMe)

			' Routes the header's requests into this handler; a header's Refresh becomes this
			' handler's Refresh event.
			AddHandler oMe.GetFilter, AddressOf DoPromptFilter
			AddHandler oMe.Sort, AddressOf Sort
			AddHandler oMe.ClearAllFilters, AddressOf ClearAllFilters
			AddHandler oMe.ClearFilter, AddressOf ClearFilter
			AddHandler oMe.Refresh, AddressOf DoRefresh

			' A filter carried over from the replaced header overrides whatever SetAndRemoveFilter
			' just loaded. The old sort order is restored only in this case too, because it shares
			' the test on the old filter not being Nothing.
			If Not sFilter Is Nothing Then
				oMe.Filter = sFilter
				oMe.SortOrder = ePreviousSortValue
			End If

			'Now Set ColumnChooser for StartSelectHeaderChoosers
			RaiseEvent StartSetColumnChooserHeaders()

		End If
	End Sub

	Private Sub ClearFilter(ByVal oMe As FilterColumnHeaderControl)
		If Not oMe Is Nothing Then
			oMe.Filter = String.Empty
		End If
		' Refresh is raised even when no header was passed, so the host requeries anyway.
		RaiseEvent Refresh()
	End Sub

	Private Sub ClearAllFilters()
		If Not moColumns Is Nothing Then
			' Only header properties change inside the loop, not the dictionary, so enumerating
			' Keys stays valid; Refresh is raised once afterwards, and not at all when no header
			' exists.
			For Each sKey As String In moColumns.Keys
				moColumns(sKey).Filter = String.Empty
			Next
			RaiseEvent Refresh()
		End If
	End Sub

	'Purpose:	sort column
	'Inputs:	none
	'Outputs:	none
	Private Sub Sort(ByVal oMe As FilterColumnHeaderControl)
		Dim oKeepCol As FilterColumnHeaderControl = Nothing
		Dim oDefaultCol As FilterColumnHeaderControl = Nothing
		' Nothing happens until at least one header has been registered or created.
		If Not moColumns Is Nothing Then
			If Not String.IsNullOrEmpty(msDefaultSortColumnName) Then
				oDefaultCol = KHColumnHeader(msDefaultSortColumnName)
			End If

			'Figure it out
			If oMe Is Nothing Then
				oKeepCol = oDefaultCol
			Else
				oKeepCol = oMe
			End If
			'Clear all sort settings
			If Not oKeepCol Is Nothing Then
				' Every header other than the kept one is reset to None, so at most one column
				' shows a sort after this step.
				For Each sKey As String In moColumns.Keys
					If moColumns(sKey) IsNot oKeepCol Then
						moColumns(sKey).SortOrder = FilterColumnHeaderControl.SortOrderValue.None
					End If
				Next sKey

				' The default column toggles between Down and Up and never reaches None, so a
				' fallback sort always remains.
				If oMe Is oDefaultCol Then
					If oMe.SortOrder = FilterColumnHeaderControl.SortOrderValue.Down Then
						oMe.SortOrder = FilterColumnHeaderControl.SortOrderValue.Up
					Else
						oMe.SortOrder = FilterColumnHeaderControl.SortOrderValue.Down
					End If
				Else
					' Other columns cycle None, Up, Down, then back to None, and on that last step
					' the default column is put back to DefaultSortOrder. For example, three
					' clicks on a non-default column give Up, then Down, then None with the
					' default column restored.
					Select Case oMe.SortOrder
						Case FilterColumnHeaderControl.SortOrderValue.None
							oMe.SortOrder = FilterColumnHeaderControl.SortOrderValue.Up
						Case FilterColumnHeaderControl.SortOrderValue.Up
							oMe.SortOrder = FilterColumnHeaderControl.SortOrderValue.Down
						Case Else
							oMe.SortOrder = FilterColumnHeaderControl.SortOrderValue.None
							If Not oDefaultCol Is Nothing Then
								oDefaultCol.SortOrder = Me.mnDefaultSortOrder
							End If
					End Select
				End If
				'Reset Sorting. This should Clear all others
				If Not moXMLDBSortingAndFiltering Is Nothing Then
					' Removing the saved sorting element makes the header state decide the sort,
					' because GetCurrentSort prefers that element whenever it exists.
					Dim oNode As System.Xml.XmlElement = moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter/sorting")
					If Not oNode Is Nothing Then
						moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter").RemoveChild(oNode)
					End If
				End If
				RaiseEvent Refresh()
			End If
		End If

	End Sub


	''' <summary>
	''' Parsed saved state, kept Nothing unless it loaded with a DBSortAndFilter root, so methods
	''' that find it set can select that root without checking for it.
	''' </summary>
	Private WithEvents moXMLDBSortingAndFiltering As System.Xml.XmlDocument
	Public Sub SetDBSortAndFilter(sDBSortAndFilter As String)
		' An empty string, unparsable XML or a different root element all leave no saved state
		' instead of raising.
		If String.IsNullOrEmpty(sDBSortAndFilter) Then
			moXMLDBSortingAndFiltering = Nothing
		Else
			'Create New Doc
			moXMLDBSortingAndFiltering = New System.Xml.XmlDocument()
			Try
				moXMLDBSortingAndFiltering.LoadXml(sDBSortAndFilter)
				If moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter") Is Nothing Then
					moXMLDBSortingAndFiltering = Nothing
				End If
			Catch
				moXMLDBSortingAndFiltering = Nothing
			End Try
		End If
	End Sub

	Public Sub AppendControlFilter(ByVal oRoot As System.Xml.XmlElement, ByVal sControlName As String)
		Dim oFilterNode As System.Xml.XmlElement
		Dim sFilterValue As String = String.Empty
		If Not oRoot Is Nothing Then
			If moColumns Is Nothing Then
				moColumns = New Dictionary(Of String, FilterColumnHeaderControl)
			End If
			' The live header filter is tried first; only when it is empty is the saved XML filter
			' used, looked up by the column's filter field name.
			If moColumns.ContainsKey(sControlName) Then
				'Try and get the control's value
				Try
					sFilterValue = GetControlFilter(sControlName)
				Catch ex As Exception
				End Try
			End If
			If String.IsNullOrEmpty(sFilterValue) Then
				Dim sFilterName As String = GetFilterNode(sControlName)
				If Not String.IsNullOrEmpty(sFilterName) Then
					Try
						sFilterValue = GetFilter(sFilterName)
					Catch ex As Exception
					End Try
				End If
				'Otherwise, get the value from the saved filters
				If Not String.IsNullOrEmpty(sFilterValue) Then
					Dim oFilterAttrib As System.Xml.XmlAttribute = Nothing
					Dim oXML As System.Xml.XmlDocument = oRoot.OwnerDocument
					' The value is written as InnerXml, so it is parsed as markup and must be a
					' well-formed fragment; e.g. a value of <v>5</v> for column Qty appends
					' <filter field="Qty"><v>5</v></filter> under oRoot.
					oFilterNode = oXML.CreateElement("filter")
					oRoot.AppendChild(oFilterNode)
					oFilterAttrib = oXML.CreateAttribute("field")
					oFilterAttrib.Value = sFilterName
					oFilterNode.Attributes.SetNamedItem(oFilterAttrib)
					'Set to Value
					oFilterNode.InnerXml = sFilterValue
				End If
			Else
				If Not String.IsNullOrEmpty(sFilterValue) Then
					Dim oFilterAttrib As System.Xml.XmlAttribute = Nothing
					Dim oXML As System.Xml.XmlDocument = oRoot.OwnerDocument
					oFilterNode = oXML.CreateElement("filter")
					oRoot.AppendChild(oFilterNode)
					oFilterAttrib = oXML.CreateAttribute("field")
					oFilterAttrib.Value = GetFilterNode(sControlName)
					oFilterNode.Attributes.SetNamedItem(oFilterAttrib)
					'Set to Value
					oFilterNode.InnerXml = sFilterValue
				End If
			End If
		End If
	End Sub

	Public Function GetControlFilter(ByVal sControlName As String) As String
		Dim sFilterValue As String = String.Empty
		If moColumns Is Nothing Then
			Return String.Empty
		Else
			If Not moColumns.ContainsKey(sControlName) Then
				Return String.Empty
			Else
				Try

					sFilterValue = moColumns(sControlName).Filter
				Catch
				Finally
					' A Nothing filter, or one whose read threw, becomes an empty string, so
					' callers never receive Nothing from this function.
					If String.IsNullOrEmpty(sFilterValue) Then
						sFilterValue = String.Empty
					End If
				End Try
				Return sFilterValue
			End If
		End If


	End Function

	''' <summary>
	''' Returns the inner XML of the first filter element whose field attribute matches, without
	''' removing it, or an empty string when there is no saved state or no match.
	''' </summary>
	Public Function GetFilter(ByVal sFilterName As String) As String
		Dim sFilterValue As String = String.Empty
		If Not moXMLDBSortingAndFiltering Is Nothing Then
			Dim oRoot As System.Xml.XmlNode = moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter")
			If Not oRoot.SelectSingleNode("filter[@field=""" & sFilterName.Replace("""", """""") & """]") Is Nothing Then
				sFilterValue = oRoot.SelectSingleNode("filter[@field=""" & sFilterName.Replace("""", """""") & """]").InnerXml
			End If
			oRoot = Nothing
		End If
		Return sFilterValue
	End Function


	''' <summary>
	''' Copies the saved filter for the header's FilterNode into its Filter and deletes that
	''' element, so each saved filter reaches at most one registration; with no match the header
	''' keeps its current filter.
	''' </summary>
	Public Sub SetAndRemoveFilter(ByVal oKH As FilterColumnHeaderControl)
		With oKH
			If Not moXMLDBSortingAndFiltering Is Nothing Then
				Dim oRoot As System.Xml.XmlNode = moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter")
				If Not oRoot.SelectSingleNode("filter[@field=""" & .FilterNode.Replace("""", """""") & """]") Is Nothing Then
					oKH.Filter = oRoot.SelectSingleNode("filter[@field=""" & .FilterNode.Replace("""", """""") & """]").InnerXml
					oRoot.RemoveChild(oRoot.SelectSingleNode("filter[@field=""" & .FilterNode.Replace("""", """""") & """]"))
				End If
				oRoot = Nothing
			End If
		End With
	End Sub

	''' <summary>
	''' Consuming form of GetFilter; any error is swallowed and yields an empty string.
	''' </summary>
	Public Function GetAndRemoveFilter(ByVal sFilterName As String) As String
		Dim sFilterValue As String = String.Empty
		Try
			If Not moXMLDBSortingAndFiltering Is Nothing Then
				Dim oRoot As System.Xml.XmlNode = moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter")
				If Not oRoot.SelectSingleNode("filter[@field=""" & sFilterName.Replace("""", """""") & """]") Is Nothing Then
					sFilterValue = oRoot.SelectSingleNode("filter[@field=""" & sFilterName.Replace("""", """""") & """]").InnerXml
					oRoot.RemoveChild(oRoot.SelectSingleNode("filter[@field=""" & sFilterName.Replace("""", """""") & """]"))
				End If
				oRoot = Nothing
			End If
		Catch
		End Try
		Return sFilterValue
	End Function

	'Purpose:	add a KHColumnHeader object to manage controls.
	'Inputs:	sName
	'Outputs:	The Column Header
	Public Function AddKHColumnHeader(ByVal sName As String, ByVal sFilterNode As String) As FilterColumnHeaderControl
		' The new header is stored, replacing any header of the same name, but is not wired to
		' this handler's events; it is returned so the caller can set further properties.
		Dim oKHPair As New FilterColumnHeaderControl
		oKHPair.HeaderName = sName
		oKHPair.FilterNode = sFilterNode

		If moColumns Is Nothing Then
			moColumns = New Dictionary(Of String, FilterColumnHeaderControl)
		End If
		If moColumns.ContainsKey(sName) Then
			moColumns.Remove(sName)
		End If
		moColumns.Add(sName, oKHPair)
		Return oKHPair
	End Function

	'Purpose:	Existing KHColumnHeader so you can SortNode or Sort order.
	'Inputs:	sName
	'Outputs:	The Column Header
	Public Function KHColumnHeader(ByVal sName As String) As FilterColumnHeaderControl
		' Returns Nothing for an unknown name, which Sort relies on when the default column name
		' matches no header.
		If moColumns Is Nothing Then
			moColumns = New Dictionary(Of String, FilterColumnHeaderControl)
		End If
		If moColumns.ContainsKey(sName) Then
			Return moColumns(sName)
		Else
			Return Nothing
		End If
	End Function


	Public Sub ResetColumnHeaderFiltersAndSorts()
		If moColumns Is Nothing Then
			moColumns = New Dictionary(Of String, FilterColumnHeaderControl)
		End If
		If moFilterNodes Is Nothing Then
			moFilterNodes = New Dictionary(Of String, String)
		End If

		' Each header's filter becomes its saved filter, found through the AddColumnNode mapping
		' and removed from the XML, or an empty string when none is found; every sort goes to
		' None.
		For Each sKey As String In moColumns.Keys
			Dim sFilter As String = String.Empty
			If moFilterNodes.ContainsKey(sKey) Then
				Try
					sFilter = GetAndRemoveFilter(moFilterNodes(sKey))
				Catch
				End Try
			End If
			moColumns(sKey).Filter = sFilter
			moColumns(sKey).SortOrder = FilterColumnHeaderControl.SortOrderValue.None
		Next
	End Sub

	'Purpose:	Get the current search apprended to XML by the current object.
	'Inputs:	none
	'Outputs:	the search (string only)
	Public Function GetCurrentSearch() As String
		Dim rValue As String = String.Empty
		If Not moXMLDBSortingAndFiltering Is Nothing Then
			If Not moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter/search") Is Nothing Then
				Try
					' InnerText is used, so any markup inside the search element comes back as its
					' text only.
					rValue = moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter/search").InnerText
				Catch
				End Try
			End If
		End If
		Return rValue
	End Function


	'Purpose:	Get Current sort from XML or Columns collecion.
	'Inputs:	none
	'Outputs:	Sort field and SortDesc.

	Public Function GetCurrentSort() As DBSortingAndFilteringSort
		Dim sSortField As String = String.Empty
		Dim bSortDesc As Boolean = False

		If moColumns Is Nothing Then
			moColumns = New Dictionary(Of String, FilterColumnHeaderControl)
		End If
		If moFilterNodes Is Nothing Then
			moFilterNodes = New Dictionary(Of String, String)
		End If
		If moSortNodes Is Nothing Then
			moSortNodes = New Dictionary(Of String, String)
		End If

		Dim oSort As DBSortingAndFilteringSort
		Dim bSortXML As Boolean = False
		' A saved sorting element with a field attribute takes priority over header state. A
		' missing or unparsable desc attribute falls back to CBool(DefaultSortOrder), which is
		' False only when that enum value is zero; Boolean.TryParse accepts True or False in any
		' letter case.
		If Not moXMLDBSortingAndFiltering Is Nothing Then
			If Not moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter") Is Nothing Then
				If Not moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter/sorting") Is Nothing Then
					Dim oSortNode As System.Xml.XmlElement = moXMLDBSortingAndFiltering.SelectSingleNode("DBSortAndFilter/sorting")
					Dim oFilterAttrib As System.Xml.XmlAttribute = oSortNode.Attributes.GetNamedItem("field")
					If Not oFilterAttrib Is Nothing Then
						bSortXML = True
						sSortField = oFilterAttrib.Value
					End If
					'sortDesc is an attribute. 
					If bSortXML Then
						oFilterAttrib = Nothing
						Try
							oFilterAttrib = oSortNode.Attributes.GetNamedItem("desc")
						Catch ex As Exception

						End Try
						'If no Desc, then go per settings
						If oFilterAttrib Is Nothing Then
							bSortDesc = CBool(Me.DefaultSortOrder)
						Else
							If Not Boolean.TryParse(oFilterAttrib.Value, bSortDesc) Then
								bSortDesc = CBool(Me.DefaultSortOrder)
							End If
						End If
					End If
				End If
			End If
		End If

		'make XML the be all
		If bSortXML Then
			' Header arrows are brought in line with the saved sort: each column whose sort node
			' equals the saved field shows Down or Up, and every other column shows None.
			For Each sKey As String In moColumns.Keys
				If moSortNodes.ContainsKey(sKey) Then
					If moSortNodes(sKey) = sSortField Then
						'Match make appropriate
						If bSortDesc Then
							moColumns(sKey).SortOrder = FilterColumnHeaderControl.SortOrderValue.Down
						Else
							moColumns(sKey).SortOrder = FilterColumnHeaderControl.SortOrderValue.Up
						End If
					Else
						moColumns(sKey).SortOrder = FilterColumnHeaderControl.SortOrderValue.None
					End If
				Else
					moColumns(sKey).SortOrder = FilterColumnHeaderControl.SortOrderValue.None
				End If
			Next
			oSort = New DBSortingAndFilteringSort
			oSort.SortBy = sSortField
			oSort.SortDesc = bSortDesc
			Return oSort
		Else
			'Check each column for a set sort order
			For Each sKey As String In moColumns.Keys
				If moColumns(sKey).SortOrder <> FilterColumnHeaderControl.SortOrderValue.None Then
					oSort = New DBSortingAndFilteringSort
					'determine sortNode this should take preference if present.
					If moSortNodes.ContainsKey(sKey) Then
						oSort.SortBy = moSortNodes(sKey)
					Else
						oSort.SortBy = sKey
					End If
					If moColumns(sKey).SortOrder = FilterColumnHeaderControl.SortOrderValue.Down Then
						oSort.SortDesc = True
					Else
						oSort.SortDesc = False
					End If
					Return oSort
				End If
			Next
			' Last fallback is the default column, used only when its header exists; the header is
			' also set to the default direction so it matches the returned sort. When no case
			' applies the function returns Nothing.
			If moColumns.ContainsKey(msDefaultSortColumnName) Then
				oSort = New DBSortingAndFilteringSort
				If moSortNodes.ContainsKey(msDefaultSortColumnName) Then
					oSort.SortBy = moSortNodes(msDefaultSortColumnName)
				Else
					oSort.SortBy = msDefaultSortColumnName
				End If
				If mnDefaultSortOrder = FilterColumnHeaderControl.SortOrderValue.Down Then
					oSort.SortDesc = True
				Else
					oSort.SortDesc = False
				End If
				If moColumns.ContainsKey(msDefaultSortColumnName) Then
					moColumns(msDefaultSortColumnName).SortOrder = mnDefaultSortOrder
				End If
				Return oSort
			End If
		End If
		Return Nothing
	End Function


	'Purpose:	Get the current filter
	'Inputs:	name of filter.  else returns empty string
	'Outputs:	string containing filter.


	Public Function KHColumnHeaderFilter(ByVal sName As String) As String
		If moColumns Is Nothing Then
			moColumns = New Dictionary(Of String, FilterColumnHeaderControl)
		End If
		Dim sFilter As String = String.Empty
		If moFilterNodes Is Nothing Then
			moFilterNodes = New Dictionary(Of String, String)
		End If
		' Unlike AppendControlFilter, the saved XML filter wins over the header's live filter
		' here, and it is read without being removed.
		If moFilterNodes.ContainsKey(sName) Then
			Try
				sFilter = GetFilter(moFilterNodes(sName))
			Catch

			End Try
		End If
		If Not String.IsNullOrEmpty(sFilter) Then
			Return sFilter
		ElseIf moColumns.ContainsKey(sName) Then
			If Not String.IsNullOrEmpty(moColumns(sName).Filter) Then
				Return moColumns(sName).Filter
			End If
		End If
		Return String.Empty
	End Function

End Class

''' <summary>
''' Result of GetCurrentSort: SortBy holds a sort node or column name, and SortDesc is True for the
''' Down order.
''' </summary>
Public Class DBSortingAndFilteringSort
	Public Property SortBy As String
	Public Property SortDesc As Boolean
End Class
