Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Xml

'**************************************************************************************************
'* THIS FILTER IS A NOTIFICATION WITHIN THE INSTANCE HEADER FILTER STRING SO THE AND COMMA DOES NOT
'* APPLY TO CHECKBOXES WITHIN EACH GROUP.
'**************************************************************************************************
Public Class FilterDelegationStatus

#Region " Variable Declarations "
    '*************************************************************************
    'Description: Declare all the events
    '*************************************************************************
    Public Event Refresh()
    ''' <summary>
    ''' ByRef lets the handler hand back the saved filter string.
    ''' </summary>
    Public Event GetFilter(ByRef sFilter As String)
    Public Event SetFilter(ByRef sFilter As String)
    '
    '*************************************************************************
    'Description: The xml node this filter refers to
    '*************************************************************************
    Private _FilterNode As String
#End Region 'Variable Declarations

#Region " Properties "
    Public Property FilterNode() As String
        Get
            Return Me._FilterNode
        End Get
        Set(ByVal incoming As String)
            Me._FilterNode = incoming
        End Set
    End Property
#End Region 'Properties

#Region " Methods "
    '*************************************************************************
    'Description:  Setting the check boxes in the header control menu
    '*************************************************************************
    Public Sub SetDelegationStatusHeaderCheckboxes()
        ' Clear first so statuses missing from the saved filter end up unticked.
        Me.cbFilterDelegationStatus0.IsChecked = False
        Me.cbFilterDelegationStatus1.IsChecked = False
        Me.cbFilterDelegationStatus2.IsChecked = False

        Dim myDoc As New XmlDocument
        ' FilterNode must hold a valid XML name before this runs, or CreateElement throws.
        Dim myEle As XmlElement = myDoc.CreateElement(FilterNode)
        Dim myAttr As XmlAttribute
        myDoc.AppendChild(myEle)
        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        ' An empty saved filter leaves every box unticked. Malformed XML throws here.
        myEle.InnerXml = sFilter

        ' Only direct children named DelegationStatus are read. Other nodes in the saved
        ' string are ignored.
        For Each tmpEle As XmlElement In myEle.SelectNodes("DelegationStatus")
            myAttr = tmpEle.Attributes.GetNamedItem("Value")
            ' Any value other than "1" or "2" ticks status 0.
            If myAttr.Value = "1" Then
                Me.cbFilterDelegationStatus1.IsChecked = True
            ElseIf myAttr.Value = "2" Then
                Me.cbFilterDelegationStatus2.IsChecked = True
            Else
                Me.cbFilterDelegationStatus0.IsChecked = True
            End If
        Next
    End Sub
#End Region 'Methods

#Region " Event Processing "
    '
    '*************************************************************************
    'Description:  Resets the Filter to the original state set before any filters
    'were applied and then closes the popup.
    '*************************************************************************
    Private Sub btnFilterDelegationStatusCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterDelegationStatusCancel.Click
        ' Restoring the ticks before closing means the Closed handler rebuilds the saved
        ' string, finds no change and raises neither SetFilter nor Refresh.
        Me.SetDelegationStatusHeaderCheckboxes()
        Me.Dispatcher.Invoke(Sub()
                                 'Adding statement allows the processor to continue adding the filter and complete it so you can cancel
                                 'the filter after it begins applying the filter, allowing greater user experience.
                                 Globals.DummySub()
                             End Sub, System.Windows.Threading.DispatcherPriority.Render)
        Me.popFilterDelegationStatus.IsOpen = False
    End Sub
    '
    '*************************************************************************
    'Description:  Closes the Popup
    '*************************************************************************
    Private Sub btnFilterDelegationStatusOK_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterDelegationStatusOK.Click
        ' The filter is saved in the Closed handler, so any way of closing the popup commits
        ' the current ticks, not only OK.
        Me.popFilterDelegationStatus.IsOpen = False
    End Sub
    '
    '*************************************************************************
    'Description:  When the popup filter is closed we need to refresh the listviewer
    '*************************************************************************
    Private Sub popFilterDelegationStatus_Closed(sender As Object, e As EventArgs) Handles popFilterDelegationStatus.Closed
        Dim myDoc As New XmlDocument
        Dim myEle As XmlElement
        ' Only the InnerXml of this wrapper is saved, so its name never appears in the filter
        ' string.
        Dim myNewEle As XmlElement = myDoc.CreateElement("DelegationStatuses")
        Dim myAttr As XmlAttribute
        myDoc.AppendChild(myNewEle)


        ' An indeterminate (Nothing) check state counts as unticked.
        If Me.cbFilterDelegationStatus0.IsChecked Then
            myEle = myDoc.CreateElement("DelegationStatus")
            myNewEle.AppendChild(myEle)
            myAttr = myDoc.CreateAttribute("Value")
            myAttr.Value = "0"
            myEle.Attributes.SetNamedItem(myAttr)
        End If

        If Me.cbFilterDelegationStatus1.IsChecked Then
            myEle = myDoc.CreateElement("DelegationStatus")
            myNewEle.AppendChild(myEle)
            myAttr = myDoc.CreateAttribute("Value")
            myAttr.Value = "1"
            myEle.Attributes.SetNamedItem(myAttr)
        End If

        If Me.cbFilterDelegationStatus2.IsChecked Then
            myEle = myDoc.CreateElement("DelegationStatus")
            myNewEle.AppendChild(myEle)
            myAttr = myDoc.CreateAttribute("Value")
            myAttr.Value = "2"
            myEle.Attributes.SetNamedItem(myAttr)
        End If

        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)
        ' The ticks are always written in the order 0, 1, 2, so the same ticks give the same
        ' string. Ticks 0 and 2 give <DelegationStatus Value="0" /><DelegationStatus Value="2"
        ' />. With no ticks and no saved filter both sides are empty and nothing is raised.
        If Not sFilter = myNewEle.InnerXml Then
            RaiseEvent SetFilter(myNewEle.InnerXml)
            RaiseEvent Refresh()

        End If

    End Sub
    '*************************************************************************
    'Description: Showing the popup FilterDelegationStatus
    '*************************************************************************
    Public Sub ShowPopup()
        Me.popFilterDelegationStatus.IsOpen = True
    End Sub

#End Region 'Event Processing


End Class
