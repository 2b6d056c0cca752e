Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Xml

''' <summary>The matter search as a modal window, for the parts that open it on their own.</summary>
Public Class MatSearch

    ''' <summary>
    ''' Searches the handler's matters (closed ones too with bIncludeClosedMatters, which offers the
    ''' open/closed options) in a window owned by oOwner, or by the window nOwnerHandle when there is
    ''' no WPF owner, starting from sSearchText. It has one button per choice; the default choice also
    ''' answers Enter in the list and a double click. Returns the chosen button's ButtonOption with its
    ''' matter in oSelected, or Nothing (and oSelected Nothing) when the window is closed otherwise.
    ''' This search offers no potential or landlord matters and no document folders: oDocFolderXML
    ''' comes back Nothing.
    ''' </summary>
    Public Function AdvancedMatterSearchForFramework(ByVal oOwner As Window, ByVal nOwnerHandle As IntPtr, ByVal sHandler As String,
                                                     ByVal sSearchText As String, ByVal sClientCode As String, ByVal bShowPotentialMatters As Boolean,
                                                     ByVal oChoices As List(Of MatterSearchChoice), ByRef oSelected As MatterListEntry,
                                                     ByVal bLandlordSearch As Boolean, ByVal bShowBusySpinner As Boolean,
                                                     ByVal bShowAdditionalDetails As Boolean, ByVal bIncludeClosedMatters As Boolean,
                                                     ByVal sDocFolderDefaultRootName As String, ByRef oDocFolderXML As XmlDocument) As String
        oSelected = Nothing
        oDocFolderXML = Nothing
        AdvancedMatterSearchFmw.msCurrentHandler = sHandler

        Dim oSearch As New AdvancedMatterSearchFmw With {.ShowOpenClosedOptions = bIncludeClosedMatters, .StartExpanded = bIncludeClosedMatters}
        Dim oButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(4)}
        Dim oLayout As New DockPanel
        DockPanel.SetDock(oButtons, Dock.Bottom)
        oLayout.Children.Add(oButtons)
        oLayout.Children.Add(oSearch)
        Dim oWindow As New Window With {.Title = "Matter Search", .Width = 720, .Height = 480, .Content = oLayout,
                                        .WindowStartupLocation = If(oOwner Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)}
        If oOwner IsNot Nothing Then
            oWindow.Owner = oOwner
        ElseIf nOwnerHandle <> IntPtr.Zero Then
            Dim oHelper As New WindowInteropHelper(oWindow) With {.Owner = nOwnerHandle}
        End If

        Dim sChosen As String = Nothing
        Dim oChosen As MatterListEntry = Nothing
        Dim oChoose As Action(Of MatterSearchChoice, MatterListEntry) =
            Sub(oChoice As MatterSearchChoice, oItem As MatterListEntry)
                If oItem Is Nothing Then Exit Sub
                sChosen = oChoice.ButtonOption
                oChosen = oItem
                oWindow.Close()
            End Sub
        For Each oChoice As MatterSearchChoice In If(oChoices, New List(Of MatterSearchChoice))
            Dim oThisChoice As MatterSearchChoice = oChoice
            Dim oButton As New Button With {.Content = oChoice.ButtonOption, .MinWidth = 75, .Margin = New Thickness(4, 0, 0, 0)}
            AddHandler oButton.Click, Sub() oChoose(oThisChoice, TryCast(oSearch.lvMatters.SelectedItem, MatterListEntry))
            oButtons.Children.Add(oButton)
        Next
        Dim oDefault As MatterSearchChoice = If(oChoices, New List(Of MatterSearchChoice)).FirstOrDefault(Function(c) c.DefaultOption)
        AddHandler oSearch.ItemSelected, Sub(oItem As MatterListEntry)
                                             If oDefault IsNot Nothing Then oChoose(oDefault, oItem)
                                         End Sub
        AddHandler oWindow.Loaded, Sub()
                                       oSearch.txtSearch.Text = sSearchText
                                       If Not String.IsNullOrEmpty(sSearchText) Then oSearch.Search()
                                       oSearch.FocusOnSearch(True)
                                   End Sub
        oWindow.ShowDialog()
        oSelected = oChosen
        Return sChosen
    End Function

End Class
