' Builds a popup checklist of every flag in FlagList.AllFlags and turns the checked flags into an
' XML fragment of Flag elements, each with a Value attribute. The host supplies and stores that
' fragment through the GetFilter and SetFilter events, which pass the string by reference.
' FilterNode names the wrapper element used only while the fragment is parsed or built.
' SetFlagHeaderCheckboxes loads the checkboxes from the host's fragment, and closing the popup by
' any button writes them back, raising SetFilter and Refresh only when the fragment changed.
' moPopupFlags, keyed by flag value, links both directions.
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class FilterFlag

    Public Event Refresh()
    ''' <summary>
    ''' Handlers fill sFilter with the current fragment, and an empty string leaves every flag
    ''' unchecked.
    ''' </summary>
    Public Event GetFilter(ByRef sFilter As String)
    Public Event SetFilter(ByRef sFilter As String)
    ''' <summary>
    ''' Must be a valid XML element name, because SetFlagHeaderCheckboxes and popFilterFlag_Closed
    ''' both create an element with it.
    ''' </summary>
    Private _FilterNode As String

    ''' <summary>
    ''' Filled once in the constructor, so the flag values in FlagList.AllFlags must be distinct or
    ''' Add throws.
    ''' </summary>
    Dim moPopupFlags As Dictionary(Of Integer, CheckBox)

    Public Property FilterNode() As String
        Get
            Return _FilterNode
        End Get
        Set(value As String)
            _FilterNode = value
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        FillFlagFilterGrid()
    End Sub
    Private Sub FillFlagFilterGrid()

        moPopupFlags = New Dictionary(Of Integer, CheckBox)

        Dim aFlags As List(Of FlagListItem) = FlagList.AllFlags

        ' Half the flags, rounded up, fills one column group: 5 flags gives 2.5, which rounds to 3
        ' rows.
        Dim nRowCount As Integer = Math.Round(aFlags.Count / 2D, 0, MidpointRounding.AwayFromZero)

        For i As Integer = 0 To nRowCount - 1
            Dim oNewRow As New RowDefinition
            oNewRow.Height = GridLength.Auto
            popFilterFlagGrid.RowDefinitions.Add(oNewRow)
        Next

        Dim nCol As Integer = 0
        Dim nRow As Integer = 0
        Dim nFlagIndex As Integer = 0

        ' nCol counts flags, nFlagIndex is the grid row, and nRow is the first grid column of the
        ' current group; each flag takes three columns for its checkbox, image and description.
        While nCol < aFlags.Count

            'Flag
            Dim oCheckbox As New CheckBox
            With oCheckbox
                .Name = "cbFilterFlag" & aFlags(nCol).Flag.ToString
                .Tag = aFlags(nCol).Flag.ToString
                .SetValue(Grid.RowProperty, nFlagIndex)
                .SetValue(Grid.ColumnProperty, nRow)
                .VerticalAlignment = VerticalAlignment.Center
                .Margin = New Thickness(3)
            End With
            popFilterFlagGrid.Children.Add(oCheckbox)
            moPopupFlags.Add(aFlags(nCol).Flag, oCheckbox)

            'Image
            Dim oImage As New Image
            oImage.Source = aFlags(nCol).FlagImage
            oImage.SetValue(Grid.RowProperty, nFlagIndex)
            oImage.SetValue(Grid.ColumnProperty, nRow + 1)
            oImage.Height = 16
            oImage.Width = 16
            oImage.Margin = New Thickness(3)
            oImage.SetValue(RenderOptions.BitmapScalingModeProperty, BitmapScalingMode.HighQuality)
            oImage.VerticalAlignment = VerticalAlignment.Center
            oImage.ToolTip = aFlags(nCol).Description
            popFilterFlagGrid.Children.Add(oImage)

            'description
            Dim oDesc As New TextBlock
            oDesc.Text = aFlags(nCol).Description
            oDesc.SetValue(Grid.RowProperty, nFlagIndex)
            oDesc.SetValue(Grid.ColumnProperty, nRow + 2)
            oDesc.VerticalAlignment = VerticalAlignment.Center
            oDesc.Margin = New Thickness(3)
            popFilterFlagGrid.Children.Add(oDesc)

            nCol += 1

            'increment the filter flag index
            nFlagIndex += 1
            'if it is the row defined for the grid we need to increment the row or column location
            If nFlagIndex >= popFilterFlagGrid.RowDefinitions.Count Then
                ' Moving on by four leaves a column empty between groups, so with 5 flags the
                ' first three use columns 0 to 2 and the last two use columns 4 to 6 in rows 0 and
                ' 1.
                nRow += 4
                nFlagIndex = 0
            End If

        End While

    End Sub
    Public Sub SetFlagHeaderCheckboxes()
        For Each [cObj] As CheckBox In moPopupFlags.Values
            ' Unchecking first means any flag absent from the host's fragment ends up unchecked.
            [cObj].IsChecked = New Boolean?(False)
        Next
        Dim oDoc As XmlDocument = New XmlDocument
        Dim oRoot As XmlElement = oDoc.CreateElement(Me.FilterNode)
        oDoc.AppendChild(oRoot)
        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)

        ' Wrapping the fragment in a root element lets several sibling Flag elements parse, and
        ' malformed XML throws here.
        oRoot.InnerXml = sFilter

        ' The path is evaluated from the root element, so it finds Flag elements whatever
        ' FilterNode is.
        Dim oFlags As XmlNodeList = oRoot.SelectNodes("Flag")
        For Each oNode As XmlElement In oFlags
            Dim oAtt As XmlAttribute = oNode.Attributes.GetNamedItem("Value")
            Dim nFlag As Integer = -1
            ' A missing Value attribute or a non-numeric value throws inside the Try and leaves
            ' nFlag at -1, so that element is skipped.
            Try
                nFlag = oAtt.Value
            Catch

            End Try
            If nFlag > -1 Then
                ' Each value must be a key added by FillFlagFilterGrid.
                moPopupFlags.Item(nFlag).IsChecked = New Boolean?(True)
            End If
        Next
    End Sub

    Private Sub btnFilterFlagClear_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterFlagClear.Click
        For Each [cObj] As CheckBox In moPopupFlags.Values
            [cObj].IsChecked = New Boolean?(False)
        Next
        ' Closing through the OK handler fires popFilterFlag_Closed, which writes the now empty
        ' filter.
        btnFilterFlagOK_Click(sender, e)
    End Sub

    Private Sub btnFilterFlagCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterFlagCancel.Click
        ' Resetting the checkboxes to the stored filter makes popFilterFlag_Closed rebuild the
        ' same fragment, so nothing is raised.
        SetFlagHeaderCheckboxes()
        ' Invoking at Render priority from the UI thread lets queued work at that priority or
        ' higher, such as drawing the restored checkbox states, run before the popup closes.
        Me.Dispatcher.Invoke(Sub()
                                 DummySub()
                             End Sub, DispatcherPriority.Render)
        popFilterFlag.IsOpen = False
    End Sub

    Private Sub btnFilterFlagOK_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterFlagOK.Click
        popFilterFlag.IsOpen = False
    End Sub

    Private Sub popFilterFlag_Closed(sender As Object, e As EventArgs) Handles popFilterFlag.Closed
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlElement = oDoc.CreateElement(Me.FilterNode)
        oDoc.AppendChild(oRoot)

        For Each nKey As Integer In moPopupFlags.Keys
            ' IsChecked is a nullable Boolean, and an unset value counts as unchecked here.
            If moPopupFlags.Item(nKey).IsChecked Then
                Dim oFilter As XmlElement = oDoc.CreateElement("Flag")
                oRoot.AppendChild(oFilter)
                Dim oAtt As XmlAttribute = oDoc.CreateAttribute("Value")
                oAtt.Value = nKey.ToString
                oFilter.Attributes.SetNamedItem(oAtt)
            End If
        Next

        Dim sFilter As String = String.Empty
        RaiseEvent GetFilter(sFilter)

        ' With flags 2 and 5 checked the new fragment is <Flag Value="2" /><Flag Value="5" />, and
        ' only a textual difference from the stored string triggers SetFilter and Refresh.
        If sFilter <> oRoot.InnerXml Then
            RaiseEvent SetFilter(oRoot.InnerXml)
            RaiseEvent Refresh()
        End If
    End Sub

    Public Sub ShowPopup()
        ' Opening does not reload the checkboxes, which keep their last state until
        ' SetFlagHeaderCheckboxes runs.
        popFilterFlag.IsOpen = True
    End Sub
End Class
