' A WPF dialog that lets the user tick which diary document sources of a matter should be used as
' a filter. The constructor loads the matter's sources and marks each one ticked when the incoming
' filter already holds a DocumentSource element whose Value attribute matches its name. OK
' rebuilds an XML document from the ticked items and closes the window, while Cancel only sets the
' flag and closes. The Filter property then hands back that selection as a fragment. Only the type
' "Diary" produces items or a filter; any other type gives an empty list and an empty string.
Imports System.Windows
Imports System.Windows.Controls

Public Class SourceFilterDialog
	Inherits Window
	Implements IDialog

#Region "Properties"
	Private moSources As List(Of SourceFilterItem)
	Private moSelectedFilter As System.Xml.XmlDocument
	Private msType As String = String.Empty
	Public ReadOnly Property Filter() As String
		Get
			' A cancelled dialog always yields an empty filter, even if an earlier accept had
			' built one.
			If _Cancelled Then Return String.Empty

			If moSelectedFilter Is Nothing Then Return String.Empty

			Select Case msType
				Case "Diary"
					Dim omu As System.Xml.XmlElement = moSelectedFilter.SelectSingleNode("DocumentSources")

					If omu Is Nothing Then Return String.Empty

					If omu.ChildNodes Is Nothing Then Return String.Empty

					' When nothing was ticked, the caller gets an empty string rather than a bare
					' root.
					If omu.SelectNodes("DocumentSource").Count = 0 Then Return String.Empty

					' This returns only the child elements without the DocumentSources root, which
					' is the same fragment shape the constructor takes, so the result can be
					' passed back in. For example, ticking "A" and "B" gives <DocumentSource
					' Value="A" /><DocumentSource Value="B" />.
					Return omu.InnerXml

				Case Else
					Return String.Empty

			End Select

		End Get
	End Property

	Public Sub AfterLoad() Implements IDialog.AfterLoad

	End Sub

	Private _Cancelled As Boolean
	Public Property Cancelled() As Boolean Implements IDialog.Cancelled
		Get
			Return _Cancelled
		End Get
		Set(ByVal value As Boolean)
			_Cancelled = value
		End Set
	End Property

	Public Sub HandleAccepted() Implements IDialog.HandleAccepted
		' The document is rebuilt from scratch, so only items ticked at this moment end up in the
		' filter.
		moSelectedFilter = New Xml.XmlDocument

		Select Case msType

			Case "Diary"
				Dim omu As System.Xml.XmlElement = moSelectedFilter.CreateElement("DocumentSources")
				moSelectedFilter.AppendChild(omu)
				For Each item As SourceFilterItem In moSources

					If item.Selected Then
						Dim mu As System.Xml.XmlElement = moSelectedFilter.CreateElement("DocumentSource")
						omu.AppendChild(mu)
						Dim oa As System.Xml.XmlAttribute = moSelectedFilter.CreateAttribute("Value")
						oa.Value = item.Source
						mu.Attributes.SetNamedItem(oa)
					End If

				Next
			Case Else
				' The Filter property reads Nothing here as no filter.
				moSelectedFilter = Nothing

		End Select

		_Cancelled = False
		Me.Close()

	End Sub

	Public Sub HandleCancel() Implements IDialog.HandleCancel
		_Cancelled = True
		Me.Close()
	End Sub

	Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

	End Sub

	Public Sub SaveWindowState() Implements IDialog.SaveWindowState

	End Sub
#End Region

	Public Sub New(Type As String, Matter As String, SelectedFilter As String)

		Me.InitializeComponent()

		moSelectedFilter = New System.Xml.XmlDocument
		msType = Type
		Dim oItems As List(Of SourceFilterItem)

		Select Case Type

			Case "Diary"
				oItems = SourceFilterItem.GetDiarySources(Matter)

				'Setup the existing Filter object so we can see if the item is selected already
				If Not String.IsNullOrEmpty(SelectedFilter) Then
					' The fragment is wrapped so that LoadXml receives a single root element. Two
					' sibling DocumentSource elements on their own would be rejected as having
					' multiple roots.
					SelectedFilter = "<DocumentSources>" & SelectedFilter & "</DocumentSources>"
				Else
					SelectedFilter = "<DocumentSources/>"
				End If
				moSelectedFilter.LoadXml(SelectedFilter)

			Case Else
				oItems = New List(Of SourceFilterItem)

		End Select

		moSources = New List(Of SourceFilterItem)

		For Each item As SourceFilterItem In oItems

			' Each new item copies only Source, and its Selected state comes from the existing
			' filter.
			Dim oItem As New SourceFilterItem
			Dim omu As System.Xml.XmlElement = Nothing

			Select Case Type

				Case "Diary"
					' The Value comparison is exact and case-sensitive, and the first match wins.
					' Any error during the scan leaves the item unticked.
					Try
						For Each oNode As System.Xml.XmlElement In moSelectedFilter.SelectNodes("DocumentSources/DocumentSource")
							If oNode.GetAttribute("Value") = item.Source Then
								omu = oNode
								Exit For
							End If
						Next
					Catch
					End Try

					If omu Is Nothing Then
						oItem.Selected = False
					Else
						oItem.Selected = True
					End If

				Case Else
					oItem.Selected = False

			End Select

			oItem.Source = item.Source
			moSources.Add(oItem)

		Next

		' The list shows the same objects that HandleAccepted reads, so ticking a row in the view
		' changes the accepted selection.
		lvItems.ItemsSource = moSources

		dcLoad.DoLoaded(Me)
	End Sub


	Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged

		If String.IsNullOrEmpty(txtSearch.Text) Then
			lvItems.ItemsSource = moSources
		End If

		Dim oList As New List(Of SourceFilterItem)
		For Each item As SourceFilterItem In moSources

			' The search is a case-insensitive substring match. The filtered list reuses the same
			' item objects, so ticks made while searching are kept.
			If item.Source.ToLower.IndexOf(txtSearch.Text.ToLower) > -1 Then
				oList.Add(item)
			End If

		Next

		lvItems.ItemsSource = oList

	End Sub

	Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
		HandleCancel()
	End Sub

	Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
		HandleAccepted()
	End Sub

End Class
