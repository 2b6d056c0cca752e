' A checkbox popup that edits the host's action-type filter, which travels as XML text through
' events. SetActionTypeHeaderCheckboxes asks for the current filter via GetFilter and ticks one
' box for each ActionType child's single-letter Value. When the popup closes by any route, the
' Closed handler rebuilds the XML from the boxes and compares it with what GetFilter returns now.
' Only if the text differs does it raise SetFilter and then Refresh. FilterNode must name a valid
' XML element before either path runs. Cancel reloads the boxes before closing so no change is
' reported, while Clear empties them and closes.
Imports System.Xml
Partial Public Class FilterActionType
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Raised only after SetFilter, and only when the rebuilt filter text differs from the host's.
    ''' </summary>
    Public Event Refresh()
    ''' <summary>
    ''' Handlers fill the ByRef string with the filter as a fragment of sibling ActionType elements;
    ''' an empty string means no filter.
    ''' </summary>
    Public Event GetFilter(ByRef sFilter As String)
    ''' <summary>
    ''' Receives the new fragment built from the checked boxes; it is empty when nothing is checked.
    ''' </summary>
    Public Event SetFilter(ByRef sFilter As String)

    ''' <summary>
    ''' Used only as the name of a temporary root element that wraps the fragment; because InnerXml
    ''' excludes the root itself, this name never appears in the text passed to SetFilter.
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

    ''' <summary>
    ''' Syncs the boxes with the host's filter; it is also used by Cancel to throw away unsaved
    ''' clicks.
    ''' </summary>
    Public Sub SetActionTypeHeaderCheckboxes()
        ' All 18 boxes are cleared first so that any letter missing from the filter leaves its box
        ' unchecked.
        cbFilterActionTypeAction.IsChecked = False
        cbFilterActionTypeAppointment.IsChecked = False
        cbFilterActionTypeChequeRequest.IsChecked = False
        cbFilterActionTypeCorporateEntities.IsChecked = False
        cbFilterActionTypeCourtDate.IsChecked = False
        cbFilterActionTypeCriticalDate.IsChecked = False
        cbFilterActionTypeDictation.IsChecked = False
        cbFilterActionTypeEmail.IsChecked = False
        cbFilterActionTypeFixedDatedAction.IsChecked = False
        cbFilterActionTypeNonPhotoID.IsChecked = False
        cbFilterActionTypeNote.IsChecked = False
        cbFilterActionTypePhoneMessage.IsChecked = False
        cbFilterActionTypePhotoID.IsChecked = False
        cbFilterActionTypeReminder.IsChecked = False
        cbFilterActionTypeScannedPostMail.IsChecked = False
        cbFilterActionTypeStatuteDate.IsChecked = False
        cbFilterActionTypeUndertaking.IsChecked = False
        cbFilterActionTypeSMS.IsChecked = False

        ' An XML document allows a single root, so the fragment, which may hold many sibling
        ' ActionType elements, is parsed inside a wrapper named by FilterNode; CreateElement needs
        ' that name to be a valid XML name.
        Dim xmlFilterDoc As New XmlDocument
        Dim mainFilterNode As XmlElement = xmlFilterDoc.CreateElement(FilterNode)
        xmlFilterDoc.AppendChild(mainFilterNode)

        Dim sFilterXML As String = String.Empty
        RaiseEvent GetFilter(sFilterXML)
        ' Assigning InnerXml parses the text, so malformed filter text throws XmlException here;
        ' an empty string gives no children and all boxes stay cleared.
        mainFilterNode.InnerXml = sFilterXML

        ' Matches only direct children named ActionType; other elements are skipped.
        For Each cRowMain As Xml.XmlElement In mainFilterNode.SelectNodes("ActionType")
            ' Each ActionType element is expected to carry a Value attribute, since cAttr.Value is
            ' read without a check.
            Dim cAttr As XmlAttribute = CType(cRowMain.Attributes.GetNamedItem("Value"), XmlAttribute)
            ' Letters are compared case-sensitively and unknown letters are ignored; for example,
            ' children with Value "E" and "X" tick only the Email and SMS boxes.
            If cAttr.Value = "A" Then
                cbFilterActionTypeAction.IsChecked = True
            ElseIf cAttr.Value = "C" Then
                cbFilterActionTypeCriticalDate.IsChecked = True
            ElseIf cAttr.Value = "D" Then
                cbFilterActionTypeDictation.IsChecked = True
            ElseIf cAttr.Value = "E" Then
                cbFilterActionTypeEmail.IsChecked = True
            ElseIf cAttr.Value = "F" Then
                cbFilterActionTypeFixedDatedAction.IsChecked = True
            ElseIf cAttr.Value = "I" Then
                cbFilterActionTypeNonPhotoID.IsChecked = True
            ElseIf cAttr.Value = "K" Then
                cbFilterActionTypePhotoID.IsChecked = True
            ElseIf cAttr.Value = "M" Then
                cbFilterActionTypeScannedPostMail.IsChecked = True
            ElseIf cAttr.Value = "N" Then
                cbFilterActionTypeNote.IsChecked = True
            ElseIf cAttr.Value = "O" Then
                cbFilterActionTypeCourtDate.IsChecked = True
            ElseIf cAttr.Value = "P" Then
                cbFilterActionTypeAppointment.IsChecked = True
            ElseIf cAttr.Value = "Q" Then
                cbFilterActionTypeChequeRequest.IsChecked = True
            ElseIf cAttr.Value = "R" Then
                cbFilterActionTypeReminder.IsChecked = True
            ElseIf cAttr.Value = "S" Then
                cbFilterActionTypeStatuteDate.IsChecked = True
            ElseIf cAttr.Value = "T" Then
                cbFilterActionTypePhoneMessage.IsChecked = True
            ElseIf cAttr.Value = "U" Then
                cbFilterActionTypeUndertaking.IsChecked = True
            ElseIf cAttr.Value = "V" Then
                cbFilterActionTypeCorporateEntities.IsChecked = True
            ElseIf cAttr.Value = "X" Then
                cbFilterActionTypeSMS.IsChecked = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every box, then closes through the OK handler; the Closed handler then sends an empty
    ''' filter and Refresh if the host's filter was not already empty.
    ''' </summary>
    Private Sub btnFilterActionTypeClear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFilterActionTypeClear.Click
        cbFilterActionTypeAction.IsChecked = False
        cbFilterActionTypeCriticalDate.IsChecked = False
        cbFilterActionTypeDictation.IsChecked = False
        cbFilterActionTypeEmail.IsChecked = False
        cbFilterActionTypeFixedDatedAction.IsChecked = False
        cbFilterActionTypeNonPhotoID.IsChecked = False
        cbFilterActionTypePhotoID.IsChecked = False
        cbFilterActionTypeScannedPostMail.IsChecked = False
        cbFilterActionTypeNote.IsChecked = False
        cbFilterActionTypeCourtDate.IsChecked = False
        cbFilterActionTypeAppointment.IsChecked = False
        cbFilterActionTypeChequeRequest.IsChecked = False
        cbFilterActionTypeReminder.IsChecked = False
        cbFilterActionTypeStatuteDate.IsChecked = False
        cbFilterActionTypePhoneMessage.IsChecked = False
        cbFilterActionTypeUndertaking.IsChecked = False
        cbFilterActionTypeCorporateEntities.IsChecked = False
        cbFilterActionTypeSMS.IsChecked = False
        btnFilterActionTypeOK_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Reloading the boxes from the host before closing makes the Closed comparison find the same
    ''' text, so Cancel raises neither SetFilter nor Refresh.
    ''' </summary>
    Private Sub btnFilterActionTypeCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFilterActionTypeCancel.Click
        SetActionTypeHeaderCheckboxes()
        ' Calling Invoke from the UI thread at Render priority and waiting for it lets the
        ' dispatcher first run earlier pending work at that priority or higher, so the reset boxes
        ' are redrawn before the popup hides.
        Me.Dispatcher.Invoke(Sub() Globals.DummySub(),
        Windows.Threading.DispatcherPriority.Render)
        popFilterActionType.IsOpen = False
    End Sub

    ''' <summary>
    ''' OK only closes the popup; saving happens in the Closed handler, which any other way of
    ''' closing the popup also reaches.
    ''' </summary>
    Private Sub btnFilterActionTypeOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFilterActionTypeOK.Click
        popFilterActionType.IsOpen = False
    End Sub

    ''' <summary>
    ''' Rebuilds the filter from the boxes in a fresh document wrapped the same way as in
    ''' SetActionTypeHeaderCheckboxes.
    ''' </summary>
    Private Sub popFilterActionType_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles popFilterActionType.Closed
        Dim xmlFilterDoc As New XmlDocument
        Dim mainFilterNode As XmlElement = xmlFilterDoc.CreateElement(FilterNode)
        xmlFilterDoc.AppendChild(mainFilterNode)

        ' The order of these blocks fixes the element order in the output: A, C, D, E, F, P, Q, V,
        ' O, I, N, T, K, R, M, S, U, X, which is not alphabetical and not the order of the
        ' checkbox resets.
        If cbFilterActionTypeAction.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "A"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeCriticalDate.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "C"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeDictation.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "D"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeEmail.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "E"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeFixedDatedAction.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "F"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeAppointment.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "P"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeChequeRequest.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "Q"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeCorporateEntities.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "V"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeCourtDate.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "O"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeNonPhotoID.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "I"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeNote.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "N"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypePhoneMessage.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "T"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypePhotoID.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "K"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeReminder.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "R"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeScannedPostMail.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "M"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeStatuteDate.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "S"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeUndertaking.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "U"
            cRowMain.Attributes.SetNamedItem(attr)
        End If
        If cbFilterActionTypeSMS.IsChecked Then
            Dim cRowMain As XmlElement = xmlFilterDoc.CreateElement("ActionType")
            mainFilterNode.AppendChild(cRowMain)
            Dim attr As XmlAttribute = xmlFilterDoc.CreateAttribute("Value")
            attr.Value = "X"
            cRowMain.Attributes.SetNamedItem(attr)
        End If

        ' The host's filter is read again at close time rather than remembered from when the popup
        ' opened, so the comparison uses the host's current value.
        Dim sFilterOriginalXML As String = String.Empty
        RaiseEvent GetFilter(sFilterOriginalXML)
        ' The comparison is plain string equality, not set equality; for example, a host filter
        ' listing E before A with both boxes checked is rebuilt as A then E, so the texts differ
        ' and SetFilter and Refresh fire even though the selection is unchanged.
        If sFilterOriginalXML <> mainFilterNode.InnerXml Then
            ' Only the inner fragment is passed, so the host never receives the FilterNode wrapper
            ' element.
            RaiseEvent SetFilter(mainFilterNode.InnerXml)
            RaiseEvent Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Only opens the popup; the boxes keep whatever state they were last left in, and
    ''' SetActionTypeHeaderCheckboxes is the method that reloads them from the host's filter.
    ''' </summary>
    Public Sub ShowPopup()
        popFilterActionType.IsOpen = True
    End Sub
End Class
