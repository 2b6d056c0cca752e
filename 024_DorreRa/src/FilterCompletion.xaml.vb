' A popup of three checkboxes edits the "Completion" part of a filter that the host holds as an
' XML fragment, exchanged through the ByRef GetFilter and SetFilter events.
' SetCompletionHeaderCheckboxes reads the host's fragment into the checkboxes. When the popup
' closes, the checkbox states are rebuilt into a fragment, and the host gets SetFilter and Refresh
' only if that fragment differs. FilterNode names the wrapper element for both parsing and
' building.
Imports System.Windows.Threading
Imports System.Xml
Imports System.Windows

Public Class FilterCompletion

    Public Event Refresh()
    ''' <summary>
    ''' A handler writes the host's current fragment into sFilter, since the ByRef argument is read
    ''' after RaiseEvent.
    ''' </summary>
    Public Event GetFilter(ByRef sFilter As String)
    Public Event SetFilter(ByRef sFilter As String)
    Property FilterNode As String

    Public Sub SetCompletionHeaderCheckboxes()
        cbFilterCompletionComplete.IsChecked = False
        cbFilterCompletionGenerated.IsChecked = False
        cbFilterCompletionIncomplete.IsChecked = False
        Dim xmlDoc As New XmlDocument
        Dim xmlRoot As XmlElement = xmlDoc.CreateElement(FilterNode)
        xmlDoc.AppendChild(xmlRoot)
        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        xmlRoot.InnerXml = sFilter
        ' "C" checks Complete and "G" checks Generated; any other value, including the empty one
        ' written for Incomplete, checks Incomplete.
        For Each oNode As XmlElement In xmlRoot.SelectNodes("Completion")
            Dim xmlAtt As XmlAttribute = oNode.Attributes.GetNamedItem("Value")
            If xmlAtt.Value = "C" Then
                cbFilterCompletionComplete.IsChecked = True
            ElseIf xmlAtt.Value = "G" Then
                cbFilterCompletionGenerated.IsChecked = True
            Else

                cbFilterCompletionIncomplete.IsChecked = True
            End If
        Next

    End Sub

    Private Sub btnFilterCompletedCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterCompletedCancel.Click
        ' Restoring the checkboxes first makes the Closed handler rebuild the host's existing
        ' filter, so no SetFilter or Refresh follows.
        SetCompletionHeaderCheckboxes()
        ' Invoking at Render priority lets queued work at that priority or higher run before the
        ' popup closes.
        Dispatcher.Invoke(Sub() Globals.DummySub(), DispatcherPriority.Render)
        popFilterCompletion.IsOpen = False
    End Sub

    Private Sub btnFilterCompletedOK_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterCompletedOK.Click
        popFilterCompletion.IsOpen = False
    End Sub

    ''' <summary>
    ''' Elements are added in a fixed order, so Incomplete plus Complete gives `&lt;Completion
    ''' Value="" /&gt;&lt;Completion Value="C" /&gt;`.
    ''' </summary>
    Private Sub popFilterCompletion_Closed(sender As Object, e As EventArgs) Handles popFilterCompletion.Closed
        Dim xmlDoc As New XmlDocument
        Dim xmlRootNew As XmlElement = xmlDoc.CreateElement(FilterNode)
        xmlDoc.AppendChild(xmlRootNew)
        If cbFilterCompletionIncomplete.IsChecked Then
            Dim oElementCompR As XmlElement = xmlDoc.CreateElement("Completion")
            xmlRootNew.AppendChild(oElementCompR)

            Dim oCompDefaultRestr_Value As XmlAttribute = xmlDoc.CreateAttribute("Value")
            oCompDefaultRestr_Value.Value = ""
            oElementCompR.Attributes.SetNamedItem(oCompDefaultRestr_Value)
        End If
        If cbFilterCompletionGenerated.IsChecked Then
            Dim oElementCompR As XmlElement = xmlDoc.CreateElement("Completion")
            xmlRootNew.AppendChild(oElementCompR)

            Dim oCompDefaultRestr_Value As XmlAttribute = xmlDoc.CreateAttribute("Value")
            oCompDefaultRestr_Value.Value = "G"
            oElementCompR.Attributes.SetNamedItem(oCompDefaultRestr_Value)
        End If

        If cbFilterCompletionComplete.IsChecked Then
            Dim oElementCompR As XmlElement = xmlDoc.CreateElement("Completion")
            xmlRootNew.AppendChild(oElementCompR)

            Dim oCompDefaultRestr_Value As XmlAttribute = xmlDoc.CreateAttribute("Value")
            oCompDefaultRestr_Value.Value = "C"
            oElementCompR.Attributes.SetNamedItem(oCompDefaultRestr_Value)
        End If

        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        ' This is a plain string comparison, so the same choices stored in another order or format
        ' still count as a change.
        If Not sFilter = xmlRootNew.InnerXml Then
            RaiseEvent SetFilter(xmlRootNew.InnerXml)
            RaiseEvent Refresh()
        End If
    End Sub


    Public Sub ShowPopup()
        popFilterCompletion.IsOpen = True
    End Sub


End Class
