' A WPF popup filters by attachments, Y or N, with two checkboxes that are kept mutually
' exclusive. The host holds the filter as an XML fragment and exchanges it through the GetFilter
' and SetFilter events. SetAttachmentsHeaderCheckboxes loads that fragment into the checkboxes.
' Closing the popup writes the checkboxes back as Attachment elements and raises Refresh only when
' the fragment changed.
Imports System.Xml

Partial Public Class FilterAttachments
    Inherits System.Windows.Controls.UserControl

    Public Event Refresh()
    ''' <summary>
    ''' Handlers fill sFilter ByRef with the current filter fragment; SetFilter hands over the new
    ''' fragment the same way.
    ''' </summary>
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

    Public Sub SetAttachmentsHeaderCheckboxes()

        cbFilterAttachmentsY.IsChecked = False
        cbFilterAttachmentsN.IsChecked = False

        Dim oXmlFilter As New XmlDocument
        ' The fragment is parsed inside a wrapper named by FilterNode, so FilterNode must be a
        ' valid XML name before this runs.
        Dim oFilter As XmlElement = oXmlFilter.CreateElement(FilterNode)
        oXmlFilter.AppendChild(oFilter)
        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        oFilter.InnerXml = sFilter

        ' Only direct Attachment children count; a Value of Y or N checks the matching box.
        For Each oAttachment As XmlElement In oFilter.SelectNodes("Attachment")
            Dim nNode As XmlAttribute = oAttachment.Attributes.GetNamedItem("Value")
            If nNode.Value = "Y" Then
                cbFilterAttachmentsY.IsChecked = True
            End If
            If nNode.Value = "N" Then
                cbFilterAttachmentsN.IsChecked = True
            End If
        Next

        ' A stored filter holding both Y and N is shown as neither box checked.
        If cbFilterAttachmentsN.IsChecked And cbFilterAttachmentsY.IsChecked Then
            cbFilterAttachmentsN.IsChecked = False
            cbFilterAttachmentsY.IsChecked = False
        End If

    End Sub

    ''' <summary>
    ''' One handler serves both boxes and keeps at most one checked; unchecking the other box raises
    ''' no Checked event, so this cannot loop.
    ''' </summary>
    Private Sub cbFilterAttachmentsN_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cbFilterAttachmentsN.Checked, cbFilterAttachmentsY.Checked
        If sender Is cbFilterAttachmentsN Then
            cbFilterAttachmentsY.IsChecked = False
        ElseIf sender Is cbFilterAttachmentsY Then
            cbFilterAttachmentsN.IsChecked = False
        End If
    End Sub

    Private Sub btnFilterAttachmentCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnFilterAttachmentsCancel.Click
        SetAttachmentsHeaderCheckboxes()
        ' This waits for work queued at Render priority or higher, so the restored checkboxes can
        ' redraw before the popup closes.
        Me.Dispatcher.Invoke(Sub() Globals.DummySub(), System.Windows.Threading.DispatcherPriority.Render)
        popFilterAttachments.IsOpen = False
    End Sub

    Private Sub btnFilterAttachmentsOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnFilterAttachmentsOK.Click
        ' OK only closes; the Closed handler saves, so closing by any means saves.
        popFilterAttachments.IsOpen = False
    End Sub

    Private Sub popFilterAttachments_Closed(sender As Object, e As System.EventArgs) Handles popFilterAttachments.Closed
        Dim oXmlFilter As New XmlDocument
        ' Only InnerXml is used, so this root name never reaches the stored filter.
        Dim oFilter As XmlElement = oXmlFilter.CreateElement("Attachments")
        oXmlFilter.AppendChild(oFilter)
        If cbFilterAttachmentsN.IsChecked And cbFilterAttachmentsY.IsChecked Then
            cbFilterAttachmentsN.IsChecked = False
            cbFilterAttachmentsY.IsChecked = False
        End If
        ' With only Y checked, the inner XML becomes <Attachment Value="Y" />; with neither
        ' checked, it is empty.
        If cbFilterAttachmentsY.IsChecked Then
            Dim oY As XmlElement = oXmlFilter.CreateElement("Attachment")
            oFilter.AppendChild(oY)
            Dim Y As XmlAttribute = oXmlFilter.CreateAttribute("Value")
            Y.Value = "Y"
            oY.Attributes.SetNamedItem(Y)
        End If
        If cbFilterAttachmentsN.IsChecked Then
            Dim [oN] As XmlElement = oXmlFilter.CreateElement("Attachment")
            oFilter.AppendChild([oN])
            Dim N As XmlAttribute = oXmlFilter.CreateAttribute("Value")
            N.Value = "N"
            [oN].Attributes.SetNamedItem(N)
        End If
        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        ' This is a plain string comparison, so an empty stored filter with no boxes checked
        ' raises nothing.
        If sFilter <> oFilter.InnerXml Then
            RaiseEvent SetFilter(oFilter.InnerXml)
            RaiseEvent Refresh()
        End If
    End Sub

    Public Sub ShowPopup()
        popFilterAttachments.IsOpen = True
    End Sub

End Class
