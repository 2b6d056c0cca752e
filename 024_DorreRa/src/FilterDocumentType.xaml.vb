' Backs a popup that filters by document type, where eleven checkboxes map to fixed strings and
' the selection is exchanged with the host as an XML fragment of Type elements, each with a Value
' attribute. The host reads and stores that fragment through the GetFilter and SetFilter events,
' which pass the string by reference. SetDocumentTypeHeaderCheckboxes loads the checkboxes from
' the host's fragment. Closing the popup rebuilds the fragment from the checkboxes and raises
' SetFilter, then Refresh, only when the result differs from the host's current string. FilterNode
' must hold a valid XML element name before either path runs, because it is passed to
' CreateElement.
Imports System.Windows.Controls.Primitives
Imports System.Xml

Public Class FilterDocumentType
    Public Event Refresh()
    ''' <summary>
    ''' A handler answers by assigning the current filter fragment to the by-reference string; if no
    ''' handler changes it, the caller keeps its starting value.
    ''' </summary>
    Public Event GetFilter(ByRef sFilter As String)
    Public Event SetFilter(ByRef sFilter As String)
    ''' <summary>
    ''' Names only the temporary wrapper element; because InnerXml is read and written, the
    ''' wrapper's name never appears in the string exchanged with the host.
    ''' </summary>
    Private _FilterNode As String
    Public Property FilterNode As String
        Get
            Return _FilterNode
        End Get
        Set
            _FilterNode = Value
        End Set
    End Property
    ''' <summary>
    ''' Every box is reset first, so a type absent from the host's fragment ends up unchecked rather
    ''' than keeping its earlier state.
    ''' </summary>
    Public Sub SetDocumentTypeHeaderCheckboxes()
        Me.cbFilterDocumentTypeEmail.IsChecked = False
        Me.cbFilterDocumentTypeDocument.IsChecked = False
        Me.cbFilterDocumentTypePDF.IsChecked = False
        Me.cbFilterDocumentTypeSpreadsheet.IsChecked = False
        Me.cbFilterDocumentTypePresentation.IsChecked = False
        Me.cbFilterDocumentTypeImage.IsChecked = False
        Me.cbFilterDocumentTypeAudio.IsChecked = False
        Me.cbFilterDocumentTypeMultimedia.IsChecked = False
        Me.cbFilterDocumentTypeXPS.IsChecked = False
        Me.cbFilterDocumentTypeWebPage.IsChecked = False
        Me.cbFilterDocumentTypeUnknown.IsChecked = False

        Dim xDocument As New XmlDocument
        Dim xFiltering As XmlElement = xDocument.CreateElement(FilterNode)
        xDocument.AppendChild(xFiltering)

        Dim sFiltering As String = String.Empty
        RaiseEvent GetFilter(sFiltering)
        ' Assigning InnerXml parses the host's string as child content of the wrapper, so
        ' malformed XML from the handler raises an XmlException here.
        xFiltering.InnerXml = sFiltering

        ' Only direct child elements named Type are visited, and their Value text must match one
        ' of the strings below exactly, case included; any other value is ignored.
        For Each xDocumentType As XmlElement In xFiltering.SelectNodes("Type")

            Dim xValue As XmlAttribute = xDocumentType.Attributes.GetNamedItem("Value")
            If xValue.Value = "E-Mail" Then
                Me.cbFilterDocumentTypeEmail.IsChecked = True
            ElseIf xValue.Value = "Document" Then
                Me.cbFilterDocumentTypeDocument.IsChecked = True
            ElseIf xValue.Value = "PDF" Then
                Me.cbFilterDocumentTypePDF.IsChecked = True
            ElseIf xValue.Value = "Spreadsheet" Then
                Me.cbFilterDocumentTypeSpreadsheet.IsChecked = True
            ElseIf xValue.Value = "Presentation" Then
                Me.cbFilterDocumentTypePresentation.IsChecked = True
            ElseIf xValue.Value = "Image" Then
                Me.cbFilterDocumentTypeImage.IsChecked = True
            ElseIf xValue.Value = "Audio" Then
                Me.cbFilterDocumentTypeAudio.IsChecked = True
            ElseIf xValue.Value = "Multimedia" Then
                Me.cbFilterDocumentTypeMultimedia.IsChecked = True
            ElseIf xValue.Value = "XPS" Then
                Me.cbFilterDocumentTypeXPS.IsChecked = True
            ElseIf xValue.Value = "Web Page" Then
                Me.cbFilterDocumentTypeWebPage.IsChecked = True
            ElseIf xValue.Value = "Unknown" Then
                Me.cbFilterDocumentTypeUnknown.IsChecked = True
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unchecks everything and then goes through the OK path, so the Closed handler writes an empty
    ''' fragment; for example, a stored filter of PDF becomes an empty string and SetFilter plus
    ''' Refresh are raised.
    ''' </summary>
    Private Sub btnFilterDocumentTypeClear_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterDocumentTypeClear.Click
        Me.cbFilterDocumentTypeEmail.IsChecked = False
        Me.cbFilterDocumentTypeDocument.IsChecked = False
        Me.cbFilterDocumentTypePDF.IsChecked = False
        Me.cbFilterDocumentTypeSpreadsheet.IsChecked = False
        Me.cbFilterDocumentTypePresentation.IsChecked = False
        Me.cbFilterDocumentTypeImage.IsChecked = False
        Me.cbFilterDocumentTypeAudio.IsChecked = False
        Me.cbFilterDocumentTypeMultimedia.IsChecked = False
        Me.cbFilterDocumentTypeXPS.IsChecked = False
        Me.cbFilterDocumentTypeWebPage.IsChecked = False
        Me.cbFilterDocumentTypeUnknown.IsChecked = False

        Me.btnFilterDocumentTypeOK_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Restores the boxes from the host's stored filter before closing, which discards unsaved
    ''' clicks; when the stored fragment was built by this control, the Closed handler rebuilds the
    ''' identical string and raises nothing.
    ''' </summary>
    Private Sub btnFilterDocumentTypeCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterDocumentTypeCancel.Click
        Me.SetDocumentTypeHeaderCheckboxes()

        ' Invoke blocks until the queued delegate runs at Render priority, so pending dispatcher
        ' work of that priority or higher is processed before the popup is closed.
        Me.Dispatcher.Invoke(Sub() DummySub(), System.Windows.Threading.DispatcherPriority.Render)
        popFilterDocumentType.IsOpen = False
    End Sub
    ''' <summary>
    ''' Closing the popup is all this does; saving the selection happens in the Closed handler.
    ''' </summary>
    Private Sub btnFilterDocumentTypeOK_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterDocumentTypeOK.Click
        popFilterDocumentType.IsOpen = False
    End Sub
    ''' <summary>
    ''' Runs on every close, whether through OK, Cancel, Clear or any other way the popup shuts, so
    ''' all of them go through this one comparison.
    ''' </summary>
    Private Sub popFilterDocumentType_Closed(sender As Object, e As EventArgs) Handles popFilterDocumentType.Closed
        Dim xDocument As New XmlDocument
        Dim xFiltering As XmlElement = xDocument.CreateElement(FilterNode)
        xDocument.AppendChild(xFiltering)
        ' IsChecked is a nullable Boolean; an indeterminate box counts as unchecked here. The
        ' boxes are tested in a fixed order, so checking Image and then PDF still yields <Type
        ' Value="PDF" /><Type Value="Image" />.
        If Me.cbFilterDocumentTypeEmail.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "E-Mail"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypeDocument.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "Document"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypePDF.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "PDF"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypeSpreadsheet.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "Spreadsheet"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypePresentation.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "Presentation"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypeImage.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "Image"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypeAudio.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "Audio"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypeMultimedia.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "Multimedia"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypeXPS.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "XPS"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypeWebPage.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "Web Page"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If
        If Me.cbFilterDocumentTypeUnknown.IsChecked Then
            Dim xDocumentType As XmlElement = xDocument.CreateElement("Type")
            xFiltering.AppendChild(xDocumentType)
            Dim xValue As XmlAttribute = xDocument.CreateAttribute("Value")
            xValue.Value = "Unknown"
            xDocumentType.Attributes.SetNamedItem(xValue)
        End If

        ' The fresh fragment is compared as plain text against the host's current string, so any
        ' difference in order or formatting counts as a change.
        Dim sCurFilter As String = String.Empty
        RaiseEvent GetFilter(sCurFilter)
        If sCurFilter <> xFiltering.InnerXml Then
            ' SetFilter is raised before Refresh so that the host already holds the new fragment
            ' when it reloads.
            RaiseEvent SetFilter(xFiltering.InnerXml)

            RaiseEvent Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Opening the popup is all this does; the checkbox state is whatever
    ''' SetDocumentTypeHeaderCheckboxes or earlier clicks left.
    ''' </summary>
    Public Sub ShowPopup()
        Me.popFilterDocumentType.IsOpen = True
    End Sub
End Class
