' Lets the user pick folder-setting filter flags with three checkboxes in a popup, and keeps them
' in step with a filter string that the host owns. The host supplies the current string through
' GetFilter. A changed string goes back through SetFilter, followed by Refresh.
' SetFolderSettingHeaderCheckboxes loads the boxes from that string, and every close of the popup
' writes them back through the Closed handler.
Imports System.Windows
Imports System.Xml

Public Class FilterFoldersetting

    Public Event Refresh()
    Public Event GetFilter(ByRef sFilter As String)
    Public Event SetFilter(ByRef sFilter As String)

    ''' <summary>
    ''' Element name used only to wrap the host's filter while it is parsed; the stored string is
    ''' the inner XML without this wrapper.
    ''' </summary>
    Public Property FilterNode As String


    ''' <summary>
    ''' Clears all three boxes first, so an empty filter or an absent flag leaves its box unchecked.
    ''' A non-empty filter is expected to hold a FolderSetting child, and only an attribute whose
    ''' value is exactly "1" checks its box.
    ''' </summary>
    Public Sub SetFolderSettingHeaderCheckboxes()

        cbFilterDocNone.IsChecked = False
        cbFilterDocFolder.IsChecked = False
        cbFilterDocShared.IsChecked = False

        Dim xml As New System.Xml.XmlDocument 'Does not stay in memory after function destroys it
        Dim eleHiglight As XmlElement = xml.CreateElement(FilterNode)
        xml.AppendChild(eleHiglight)

        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        If Not String.IsNullOrEmpty(sFilter) Then
            eleHiglight.InnerXml = sFilter
            Dim eleFolderSetting As XmlElement = eleHiglight.SelectSingleNode("FolderSetting")

            Dim odeFolderSettingAttFilterID As XmlAttribute = Nothing
            odeFolderSettingAttFilterID = eleFolderSetting.Attributes.GetNamedItem("FolderSettingNone")
            If Not odeFolderSettingAttFilterID Is Nothing AndAlso odeFolderSettingAttFilterID.Value = "1" Then
                cbFilterDocNone.IsChecked = True
            End If

            odeFolderSettingAttFilterID = Nothing
            odeFolderSettingAttFilterID = eleFolderSetting.Attributes.GetNamedItem("FolderSettingFolder")
            If Not odeFolderSettingAttFilterID Is Nothing AndAlso odeFolderSettingAttFilterID.Value = "1" Then
                cbFilterDocFolder.IsChecked = True
            End If

            odeFolderSettingAttFilterID = Nothing
            odeFolderSettingAttFilterID = eleFolderSetting.Attributes.GetNamedItem("FolderSettingShared")
            If Not odeFolderSettingAttFilterID Is Nothing AndAlso odeFolderSettingAttFilterID.Value = "1" Then
                cbFilterDocShared.IsChecked = True
            End If
        End If
    End Sub

    Private Sub btnFilterHighlightedCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterFoldersettingCancel.Click
        ' Restores the boxes from the stored filter, so the Closed handler that follows rebuilds
        ' the saved values. The Render-priority Invoke lets the reset boxes draw before the popup
        ' closes.
        SetFolderSettingHeaderCheckboxes()
        Dispatcher.Invoke(Sub() DummySub(), System.Windows.Threading.DispatcherPriority.Render)
        popFilterFolderSetting.IsOpen = False
    End Sub

    Private Sub btnFilterHighlightedsOK_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterFoldersettingOK.Click
        ' OK only closes the popup, because the Closed handler does the saving.
        popFilterFolderSetting.IsOpen = False
    End Sub

    Private Sub popFilterFolderSetting_Closed(sender As Object, e As EventArgs) Handles popFilterFolderSetting.Closed
        Dim xml As New System.Xml.XmlDocument 'Does not stay in memory after function destroys it
        Dim eleHiglight As XmlElement = xml.CreateElement("FolderSetting")
        xml.AppendChild(eleHiglight)

        ' With no box checked, no child is added and the inner XML is empty. With None and Shared
        ' checked, it becomes <FolderSetting FolderSettingNone="1" FolderSettingShared="1" />.
        If cbFilterDocNone.IsChecked Or cbFilterDocFolder.IsChecked Or cbFilterDocShared.IsChecked Then
            Dim eleChild As XmlElement = xml.CreateElement("FolderSetting")
            eleHiglight.AppendChild(eleChild)
            If cbFilterDocNone.IsChecked Then
                Dim odeAttFilterID As XmlAttribute = xml.CreateAttribute("FolderSettingNone")
                odeAttFilterID.Value = "1"
                eleChild.Attributes.SetNamedItem(odeAttFilterID)
            End If
            If cbFilterDocFolder.IsChecked Then
                Dim odeAttFilterID As XmlAttribute = xml.CreateAttribute("FolderSettingFolder")
                odeAttFilterID.Value = "1"
                eleChild.Attributes.SetNamedItem(odeAttFilterID)
            End If
            If cbFilterDocShared.IsChecked Then
                Dim odeAttFilterID As XmlAttribute = xml.CreateAttribute("FolderSettingShared")
                odeAttFilterID.Value = "1"
                eleChild.Attributes.SetNamedItem(odeAttFilterID)
            End If
        End If

        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        ' The host is told only when the rebuilt string differs from its current one, so closing
        ' without a change causes no refresh.
        If sFilter <> eleHiglight.InnerXml Then
            RaiseEvent SetFilter(eleHiglight.InnerXml)
            RaiseEvent Refresh()
        End If
    End Sub

    Public Sub ShowPopup()
        popFilterFolderSetting.IsOpen = True
    End Sub

End Class
