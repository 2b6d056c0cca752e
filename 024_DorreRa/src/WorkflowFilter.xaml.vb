' Lets the user pick which of a matter's workflows to filter by, for the "Diary" type only. The
' constructor turns the matter's workflows into WorkflowFilterItem rows and ticks those whose code
' appears in the incoming filter fragment of Workflow elements. The search box narrows the rows
' shown by name. OK rebuilds an XML document from the ticked rows, and Filter returns its inner
' XML in the same fragment form the constructor accepts, so a filter can be passed back in.
' Cancel, or any type other than "Diary", makes Filter return an empty string.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports KHSkins

Partial Public Class WorkflowFilterDialog
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Full list of rows. Search results hold the same item objects, so ticks made in a filtered
    ''' view still count in HandleAccepted.
    ''' </summary>
    Dim moWorkflows As List(Of WorkflowFilterItem)
    ''' <summary>
    ''' Holds the incoming selection during construction and the outgoing selection after OK.
    ''' </summary>
    Dim moSelectedFilter As System.Xml.XmlDocument
    Dim msType As String = String.Empty

#Region " IDialog Implementation "

    Public ReadOnly Property Filter() As String
        Get
            Filter = String.Empty

            If Me.Cancelled Then
                Return String.Empty
            End If

            If moSelectedFilter Is Nothing Then
                Return String.Empty
            End If

            Select Case msType
                Case "Diary"
                    Dim oWorkflowsElement As System.Xml.XmlElement = moSelectedFilter.SelectSingleNode("Workflows")
                    If oWorkflowsElement Is Nothing Then Return String.Empty
                    If oWorkflowsElement.ChildNodes Is Nothing Then Return String.Empty
                    ' For example, OK with nothing ticked builds <Workflows/>, which has no
                    ' Workflow children, so Filter returns an empty string rather than empty tags.
                    If oWorkflowsElement.SelectNodes("Workflow").Count = 0 Then Return String.Empty

                    ' Returns only the Workflow elements without the Workflows wrapper; the
                    ' constructor adds the wrapper back.
                    Return oWorkflowsElement.InnerXml

                Case Else
                    Return String.Empty
            End Select
        End Get
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

        ' Starts a fresh document, so only the current ticks are kept and not the loaded
        ' selection.
        moSelectedFilter = New System.Xml.XmlDocument

        Select Case msType

            Case "Diary"
                Dim oWorkflowsElement = moSelectedFilter.CreateElement("Workflows")
                moSelectedFilter.AppendChild(oWorkflowsElement)

                For Each workflow In moWorkflows
                    If workflow.Selected = True Then

                        Dim oWorkflowElement = moSelectedFilter.CreateElement("Workflow")
                        oWorkflowsElement.AppendChild(oWorkflowElement)

                        Dim oAt = moSelectedFilter.CreateAttribute("Value")
                        oAt.Value = workflow.Code
                        oWorkflowElement.Attributes.SetNamedItem(oAt)

                    End If
                Next

            Case Else
                ' For other types there is no selection, and Filter returns an empty string.
                moSelectedFilter = Nothing
        End Select

        ' Set before Close so a caller reading Filter after the window closes sees the accepted
        ' result.
        Me.Cancelled = False

        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

        Me.Cancelled = True

        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

    Public Sub New(Type As String, Matter As String, SelectedFilter As String)

        InitializeComponent()
        moSelectedFilter = New System.Xml.XmlDocument

        msType = Type

        Dim theaWorkflows As List(Of WorkflowListItem)

        If Type = "Diary" Then

            theaWorkflows = WorkflowListItem.MatterWorkflows(Matter)

            If Not String.IsNullOrEmpty(SelectedFilter) Then
                ' Wraps the fragment in a single root so LoadXml can parse it. A malformed
                ' fragment makes LoadXml throw out of the constructor.
                SelectedFilter = "<Workflows>" + SelectedFilter + "</Workflows>"
            Else
                SelectedFilter = "<Workflows/>"
            End If
            moSelectedFilter.LoadXml(SelectedFilter)

        Else
            theaWorkflows = New List(Of WorkflowListItem)
        End If

        moWorkflows = New List(Of WorkflowFilterItem)

        For Each workflow In theaWorkflows

            Dim workflowItem As New WorkflowFilterItem
            Dim oFilterElement As System.Xml.XmlElement = Nothing

            If Type = "Diary" Then

                Try
                    ' The XPath is built by joining strings. A code containing a double quote
                    ' gives an invalid expression; the exception is swallowed and that workflow
                    ' starts unticked.
                    oFilterElement = moSelectedFilter.SelectSingleNode("Workflows/Workflow[@Value=""" + workflow.WorkflowCode + """]")
                Catch

                End Try
                If oFilterElement Is Nothing Then
                    workflowItem.Selected = False
                Else
                    workflowItem.Selected = True
                End If

            Else
                workflowItem.Selected = False
            End If

            workflowItem.Code = workflow.WorkflowCode
            workflowItem.Name = workflow.Description
            moWorkflows.Add(workflowItem)

        Next

        lvItems.ItemsSource = moWorkflows

        dcLoad.DoLoaded(Me)

    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        ' When the text is empty, the loop below still runs. IndexOf of an empty string is 0, so
        ' every item matches and all rows are shown.
        If String.IsNullOrEmpty(txtSearch.Text) Then lvItems.ItemsSource = moWorkflows

        Dim moSearch As New List(Of WorkflowFilterItem)

        For Each item In moWorkflows
            ' Matching is case-insensitive and finds the text anywhere in the name. For example,
            ' "bill" matches "Billing".
            If item.Name.ToLower.IndexOf(txtSearch.Text.ToLower) > -1 Then moSearch.Add(item)
        Next

        lvItems.ItemsSource = moSearch

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.HandleAccepted()
    End Sub
End Class

''' <summary>
''' One row of the list. HandleAccepted reads Selected, and Code becomes the Value attribute of the
''' row's Workflow element.
''' </summary>
Public Class WorkflowFilterItem

    Public Property Selected As Boolean
    Public Property Code As String
    Public Property Name As String

End Class
