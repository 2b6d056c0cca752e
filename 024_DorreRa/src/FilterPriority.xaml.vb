' Lets the user choose which priorities (high, normal, low) a filter admits, using three
' checkboxes in a popup. The choice is exchanged with the host as an XML fragment of Priority
' elements. GetFilter supplies the current fragment, and SetPriorityHeaderCheckboxes loads the
' boxes from it. Closing the popup with either button writes the boxes back through SetFilter and
' Refresh, but only on a change.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Xml
Imports System.Windows
Imports System.Windows.Threading

Public Class FilterPriority
    Public Event Refresh()
    ''' <summary>
    ''' Handlers fill sFilter; if none is attached it stays empty, which leaves every box unchecked.
    ''' </summary>
    Public Event GetFilter(ByRef sFilter As String)
    Public Event SetFilter(ByRef sFilter As String)

    ''' <summary>
    ''' Used only as the name of the temporary root wrapping the host's fragment; CreateElement
    ''' throws on a name that is not valid XML.
    ''' </summary>
    Private _FilterNode As String
    Public Property FilterNode() As String
        Get
            Return _FilterNode
        End Get
        Set(ByVal value As String)
            _FilterNode = value
        End Set
    End Property

    Public Sub SetPriorityHeaderCheckboxes()

        cbFilterPriorityHigh.IsChecked = False
        cbFilterPriorityNormal.IsChecked = False
        cbFilterPriorityLow.IsChecked = False

        Dim xmlTemp As XmlDocument = New XmlDocument()
        Dim xmlElmFilterPriorities As XmlElement = xmlTemp.CreateElement(FilterNode)
        xmlTemp.AppendChild(xmlElmFilterPriorities)
        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        ' Assigning InnerXml parses the fragment as children of the root, so a malformed fragment
        ' throws here.
        xmlElmFilterPriorities.InnerXml = sFilter

        For Each xmlElmPriority As XmlElement In xmlElmFilterPriorities.SelectNodes("Priority")
            Dim xmlAttr As XmlAttribute = CType(xmlElmPriority.Attributes.GetNamedItem("Value"), XmlAttribute)
            ' Any other Value, including the empty string written for normal, checks Normal.
            If xmlAttr.Value = "H" Then
                cbFilterPriorityHigh.IsChecked = True
            ElseIf xmlAttr.Value = "L" Then
                cbFilterPriorityLow.IsChecked = True
            Else
                cbFilterPriorityNormal.IsChecked = True
            End If
        Next
    End Sub

    Private Sub btnFilterPriorityCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnFilterPriorityCancel.Click
        ' Reloading the boxes first makes the Closed handler rebuild the host's own fragment, so
        ' Cancel normally reports no change.
        Me.SetPriorityHeaderCheckboxes()
        Me.Dispatcher.Invoke(Sub() DummySub(), DispatcherPriority.Render)
        popFilterPriority.IsOpen = False
    End Sub

    Private Sub btnFilterPriorityOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnFilterPriorityOK.Click
        ' Saving happens in popFilterPriority_Closed, which runs for OK and Cancel alike.
        popFilterPriority.IsOpen = False
    End Sub

    ''' <summary>
    ''' Builds the fragment in the fixed order H, normal, L. For example, with High and Low checked
    ''' it holds two Priority elements, H then L.
    ''' </summary>
    Private Sub popFilterPriority_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles popFilterPriority.Closed
        Dim xmlDocTemp As XmlDocument = New XmlDocument()
        Dim xmlElmFilterPriorities As XmlElement = xmlDocTemp.CreateElement("Priorities")
        xmlDocTemp.AppendChild(xmlElmFilterPriorities)
        If cbFilterPriorityHigh.IsChecked Then
            Dim xmlElmFilterPriority As XmlElement = xmlDocTemp.CreateElement("Priority")
            xmlElmFilterPriorities.AppendChild(xmlElmFilterPriority)
            Dim xmlAttr As XmlAttribute = xmlDocTemp.CreateAttribute("Value")
            xmlAttr.Value = "H"
            xmlElmFilterPriority.Attributes.SetNamedItem(xmlAttr)
        End If
        If cbFilterPriorityNormal.IsChecked Then
            Dim xmlElmFilterPriority As XmlElement = xmlDocTemp.CreateElement("Priority")
            xmlElmFilterPriorities.AppendChild(xmlElmFilterPriority)
            Dim xmlAttr As XmlAttribute = xmlDocTemp.CreateAttribute("Value")
            xmlAttr.Value = String.Empty
            xmlElmFilterPriority.Attributes.SetNamedItem(xmlAttr)
        End If
        If cbFilterPriorityLow.IsChecked Then
            Dim xmlElmFilterPriority As XmlElement = xmlDocTemp.CreateElement("Priority")
            xmlElmFilterPriorities.AppendChild(xmlElmFilterPriority)
            Dim xmlAttr As XmlAttribute = xmlDocTemp.CreateAttribute("Value")
            xmlAttr.Value = "L"
            xmlElmFilterPriority.Attributes.SetNamedItem(xmlAttr)
        End If
        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        ' Plain string comparison, so the same priorities in another order or formatting still
        ' count as a change.
        If sFilter <> xmlElmFilterPriorities.InnerXml Then
            RaiseEvent SetFilter(xmlElmFilterPriorities.InnerXml)
            RaiseEvent Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Opening does not reload the boxes; they keep their last state unless
    ''' SetPriorityHeaderCheckboxes runs first.
    ''' </summary>
    Public Sub ShowPopup()
        popFilterPriority.IsOpen = True
    End Sub

End Class
