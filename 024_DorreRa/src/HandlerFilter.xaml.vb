''' <summary>
''' A dialog for picking handlers to filter a matter's diary by; any type other than "Diary" shows
''' an empty list and yields no filter. The constructor loads the matter's handlers and turns the
''' incoming filter fragment into an XML document, marking each handler selected when an FNCode
''' element with a matching Value exists. Accepting rebuilds that document from the current
''' selections, and Filter then hands back the FNCode elements in the same fragment form the
''' constructor takes. Cancelling makes Filter return an empty string, and the search box narrows
''' the visible rows by name.
''' </summary>
Public Class HandlerFilterDialog
    Implements IDialog

    Private moHandlers As List(Of HandlerFilterItem)
    Private moSelectedFilter As Xml.XmlDocument
    Private msType As String = String.Empty

#Region "IDialog Implementation"
    Public ReadOnly Property Filter As String
        Get

            ' Cancelled starts False, so reading Filter before either button is used returns the
            ' filter loaded by the constructor.
            If Cancelled Then
                Return String.Empty
            End If

            If moSelectedFilter Is Nothing Then
                Return String.Empty
            End If

            If msType = "Diary" Then
                Dim oElement As Xml.XmlElement = moSelectedFilter.SelectSingleNode("FNCodes")

                If oElement Is Nothing Then
                    Return String.Empty
                End If

                If oElement.ChildNodes Is Nothing Then
                    Return String.Empty
                End If

                ' An FNCodes root with no FNCode children means no handler was chosen, which is
                ' reported the same as no filter.
                If oElement.SelectNodes("FNCode").Count = 0 Then
                    Return String.Empty
                Else
                   ' InnerXml drops the FNCodes wrapper, so the result is a bare list such as
                   ' <FNCode Value="AB" /> that can be passed back to the constructor as
                   ' SelectedFilter.
                   Return oElement.InnerXml
                End If
            Else
                Return String.Empty
            End If


        End Get
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' The document is rebuilt from the Selected flags and the loaded filter is discarded; for
        ' other types it is set to Nothing so Filter returns empty.
        moSelectedFilter = New Xml.XmlDocument

        If msType = "Diary" Then
            Dim oRoot As Xml.XmlElement = moSelectedFilter.CreateElement("FNCodes")
            moSelectedFilter.AppendChild(oRoot)

            For Each oitem As HandlerFilterItem In moHandlers
                If oitem.Selected Then
                    Dim oElement As Xml.XmlElement = moSelectedFilter.CreateElement("FNCode")
                    oRoot.AppendChild(oElement)
                    Dim oAttribute As Xml.XmlAttribute = moSelectedFilter.CreateAttribute("Value")
                    ' The handler code goes in the Value attribute, which is the key the
                    ' constructor's XPath lookup matches on.
                    oAttribute.Value = oitem.Code
                    oElement.Attributes.SetNamedItem(oAttribute)
                End If
            Next
        Else
            moSelectedFilter = Nothing
        End If

        Cancelled = False
        Me.Close()

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
#End Region

    Public Sub New(ByVal Type As String, ByVal Matter As String, ByVal SelectedFilter As String)
        MyBase.New()
        Me.InitializeComponent()

        moSelectedFilter = New Xml.XmlDocument
        Me.msType = Type

        Dim oHandlers As List(Of HandlerListItem)

        If Type = "Diary" Then
            oHandlers = HandlerListItem.GetDiaryHandlers(Matter)
            If Not String.IsNullOrEmpty(SelectedFilter) Then
                ' The incoming filter is a fragment of FNCode elements, so it is wrapped in one
                ' root for LoadXml to accept it; an empty filter becomes an empty root that
                ' matches no handler.
                SelectedFilter = "<FNCodes>" & SelectedFilter & "</FNCodes>"
            Else
                SelectedFilter = "<FNCodes/>"
            End If
            moSelectedFilter.LoadXml(SelectedFilter)
        Else
            oHandlers = New List(Of HandlerListItem)
        End If

        moHandlers = New List(Of HandlerFilterItem)

        For Each oitem As HandlerListItem In oHandlers
            Dim oCtl As New HandlerFilterItem

            Dim oSelectedFNC As Xml.XmlElement = Nothing
            If Type = "Diary" Then
                Try
                    ' The code is quoted inside the XPath expression; if the expression cannot be
                    ' evaluated, the exception is swallowed and the handler stays unselected.
                    oSelectedFNC = moSelectedFilter.SelectSingleNode("FNCodes/FNCode[@Value=""" & oitem.Code & """]")
                Catch
                End Try

                If oSelectedFNC Is Nothing Then
                    oCtl.Selected = False
                Else
                    oCtl.Selected = True
                End If
            Else
                oCtl.Selected = False
            End If

            oCtl.Code = oitem.Code
            oCtl.Name = oitem.Name
            moHandlers.Add(oCtl)
        Next

        ' The list view shows the same HandlerFilterItem objects, so ticking a row changes the
        ' Selected flag that HandleAccepted reads.
        lvItems.ItemsSource = moHandlers

        dcLoad.DoLoaded(Me)
    End Sub


    Private Sub txtSearch_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtSearch.TextChanged

        If String.IsNullOrEmpty(txtSearch.Text) Then
            lvItems.ItemsSource = moHandlers
        End If

        ' Matching ignores case, so "sm" finds "Smith"; with empty text IndexOf returns 0 for
        ' every name, so the full list is shown.
        Dim oNewList As New List(Of HandlerFilterItem)

        For Each oitem As HandlerFilterItem In moHandlers
            If oitem.Name.ToLower.IndexOf(txtSearch.Text.ToLower) > -1 Then
                oNewList.Add(oitem)
            End If
        Next

        lvItems.ItemsSource = oNewList

    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub
End Class


''' <summary>
''' One row of the dialog: its ticked state plus the code written into the filter and the name the
''' search matches on.
''' </summary>
Public Class HandlerFilterItem

    Public Property Selected As Boolean
    Public Property Code As String
    Public Property Name As String

End Class
