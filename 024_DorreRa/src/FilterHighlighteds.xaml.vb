' Lets the user restrict a list to highlighted (Y) or non-highlighted (N) entries from a popup
' with two checkboxes. The host owns the filter text and hands it over through the ByRef GetFilter
' event, and takes changes back through SetFilter. SetHighlightedsHeaderCheckboxes parses that
' text under a root named by FilterNode, so FilterNode must be set first. When the popup closes,
' the checkbox state is rebuilt as XML and compared with the host's current text. Refresh fires
' only when the two differ.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Windows
Imports System.Windows.Controls

Public Class FilterHighlighteds
    Public Event Refresh()
    Public Event GetFilter(ByRef sFilter As String)
    Public Event SetFilter(ByRef sFilter As String)

    Private _FilterNode As String
    Public Property FilterNode As String
        Get
            Return _FilterNode
        End Get
        Set(value As String)
            _FilterNode = value
        End Set
    End Property

    Public Sub SetHighlightedsHeaderCheckboxes()
        cbFilterHighlightedsY.IsChecked = False
        cbFilterHighlightedsN.IsChecked = False

        Dim objXML As New Xml.XmlDocument

        ' CreateElement throws if FilterNode is not a valid XML name, so it must be assigned
        ' before this is called.
        Dim objRoot As Xml.XmlElement = objXML.CreateElement(FilterNode)
        objXML.AppendChild(objRoot)

        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        ' If the host leaves sFilter empty, no Highlighted nodes are found and both boxes stay
        ' cleared.
        objRoot.InnerXml = sFilter

        For Each objNode As Xml.XmlElement In objRoot.SelectNodes("Highlighted")
            Dim objType As Xml.XmlAttribute = objNode.Attributes.GetNamedItem("Value")
            If objType.Value = "Y" Then
                cbFilterHighlightedsY.IsChecked = True
            End If
            If objType.Value = "N" Then
                cbFilterHighlightedsN.IsChecked = True
            End If
        Next

        ' Y and N together are treated as no restriction, so both boxes are cleared.
        If cbFilterHighlightedsN.IsChecked AndAlso cbFilterHighlightedsY.IsChecked Then
            cbFilterHighlightedsN.IsChecked = False
            cbFilterHighlightedsY.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both boxes and keeps them mutually exclusive. Checking Y clears N, and
    ''' checking N clears Y.
    ''' </summary>
    Private Sub cbFilterHighlightedsN_Checked(sender As Object, e As RoutedEventArgs) Handles cbFilterHighlightedsN.Checked, cbFilterHighlightedsY.Checked
        If sender Is cbFilterHighlightedsN Then
            cbFilterHighlightedsY.IsChecked = False
        ElseIf sender Is cbFilterHighlightedsY Then
            cbFilterHighlightedsN.IsChecked = False
        End If
    End Sub

    Private Sub btnFilterHighlightedCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterHighlightedsCancel.Click
        ' Cancel reloads the boxes from the host's filter. The Closed handler then rebuilds
        ' identical XML, so no SetFilter or Refresh follows.
        SetHighlightedsHeaderCheckboxes()
        ' A synchronous call at Render priority lets pending higher-priority work run before the
        ' popup is hidden.
        Dispatcher.Invoke(Sub() DummySub(), Threading.DispatcherPriority.Render)
        popFilterHighlighteds.IsOpen = False
    End Sub

    Private Sub btnFilterHighlightedsOK_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterHighlightedsOK.Click
        popFilterHighlighteds.IsOpen = False
    End Sub

    Private Sub popFilterHighlighteds_Closed(sender As Object, e As EventArgs) Handles popFilterHighlighteds.Closed
        Dim objXML As New Xml.XmlDocument
        ' Only InnerXml is compared and sent, so this root's name never reaches the host.
        Dim objRoot As Xml.XmlElement = objXML.CreateElement("Highlighteds")
        objXML.AppendChild(objRoot)

        If cbFilterHighlightedsN.IsChecked AndAlso cbFilterHighlightedsY.IsChecked Then
            cbFilterHighlightedsN.IsChecked = False
            cbFilterHighlightedsY.IsChecked = False
        End If

        If cbFilterHighlightedsY.IsChecked Then
            Dim objChild As Xml.XmlElement = objXML.CreateElement("Highlighted")
            objRoot.AppendChild(objChild)

            Dim objType As Xml.XmlAttribute = objXML.CreateAttribute("Value")
            objType.Value = "Y"
            objChild.Attributes.SetNamedItem(objType)
        End If

        If cbFilterHighlightedsN.IsChecked Then
            Dim objChild As Xml.XmlElement = objXML.CreateElement("Highlighted")
            objRoot.AppendChild(objChild)

            Dim objType As Xml.XmlAttribute = objXML.CreateAttribute("Value")
            objType.Value = "N"
            objChild.Attributes.SetNamedItem(objType)
        End If

        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)

        ' For example, checking Y when the host holds an empty filter yields `<Highlighted
        ' Value="Y" />`. That differs from the empty text, so SetFilter and then Refresh are
        ' raised.
        If sFilter <> objRoot.InnerXml Then
            RaiseEvent SetFilter(objRoot.InnerXml)
            RaiseEvent Refresh()
        End If

    End Sub

    Public Sub ShowPopup()
        popFilterHighlighteds.IsOpen = True
    End Sub

End Class
