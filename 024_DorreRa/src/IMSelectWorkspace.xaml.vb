' A selection dialog for workspaces: the user can search, sort by column and page through a list,
' and a double-click records the chosen workspace and closes the window that hosts it. Search
' edits, header clicks, context-menu sorts and the page buttons all change shared state
' (mnStartWorkspace, mnWorkspaceSort), then start a new short timer. That timer's Tick calls
' Loadworkspaces, which stops the timer first, fetches one page, sorts that page locally and
' updates the paging labels. The sort-arrow images are built in the constructor before the first
' load, and every later sort step depends on them. Callers read Cancelled and SelectedWorkSpace
' once the window has closed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class IMSelectWorkspace
    Implements ResourcesForLVPagesAndDialogsInterface

    ''' <summary>
    ''' Stays True unless a double-click selection passes every check, so a window closed any other
    ''' way reports that it was cancelled.
    ''' </summary>
    Public Cancelled As Boolean = True
    ''' <summary>
    ''' Set only in ListViewItemDoubleClick, in the same step that sets Cancelled to False.
    ''' </summary>
    Public SelectedWorkSpace As KHIManageIntegration.cIM2WorkSpace = Nothing

    ''' <summary>
    ''' Holds either the GridViewColumnHeader or the row DataContext found by
    ''' SetRightButtonClickTag. DoMenuSort reads it and then clears it.
    ''' </summary>
    Private moLastRightButtonClickedListviewObject As Object
    ''' <summary>
    ''' Declared WithEvents so that the Tick handler moves to each new Timer instance assigned here.
    ''' Every restart assigns a fresh instance after StopAllTimers has disposed the old one.
    ''' </summary>
    Private WithEvents tmrWorkspacesSearch As System.Windows.Forms.Timer

    ''' <summary>
    ''' Zero-based offset of the first workspace on the current page. Every search or sort change
    ''' resets it to 0. With a page size of 1000, pressing Next twice gives 2000.
    ''' </summary>
    Private mnStartWorkspace As Integer = 0
    ''' <summary>
    ''' The total_count from the last fetch. Any value below 1 hides all paging labels.
    ''' </summary>
    Private mnTotalWorkspaces As Integer = 0
    ''' <summary>
    ''' The page size passed to GetWorkspaces, and the step used by the Next and Previous handlers.
    ''' </summary>
    Private mnWorkspacePage As Integer = 1000
    ''' <summary>
    ''' Each of the three columns gets a filter image and two sort arrows. SetLVColumnTextHeader
    ''' creates them and returns them through ByRef parameters, and the sort methods switch the
    ''' arrows' Visibility.
    ''' </summary>
    Private gcIM2WorkspacesidFilter As Image
    Private gcIM2WorkspacesidSortedUp As Image
    Private gcIM2WorkspacesidSortedDown As Image
    Private gcIM2WorkspacesnameFilter As Image
    Private gcIM2WorkspacesnameSortedUp As Image
    Private gcIM2WorkspacesnameSortedDown As Image
    Private gcIM2WorkspaceseditFilter As Image
    Private gcIM2WorkspaceseditSortedUp As Image
    Private gcIM2WorkspaceseditSortedDown As Image
    ''' <summary>
    ''' The current sort mode; none keeps the order in which the fetch returned the items.
    ''' </summary>
    Private mnWorkspaceSort As KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
    ''' <summary>
    ''' Loadworkspaces sets this back to True on every load and clears it when the fetched list
    ''' cannot be sorted or reports an error. While it is False, header clicks are ignored.
    ''' </summary>
    Private mbCanSortWorkspaces As Boolean = True
    ''' <summary>
    ''' The client filter passed to GetWorkspaces. It stays empty when the constructor receives
    ''' Nothing or an empty string.
    ''' </summary>
    Private msClient As String = String.Empty

    ''' <summary>
    ''' When it is not empty, a double-click runs the matter-code check before the selection is
    ''' accepted.
    ''' </summary>
    Public Property EvlavelMatter As String = Nothing

    ''' <summary>
    ''' Works out what a right-click landed on, so that DoMenuSort knows which column to sort. It
    ''' first walks up the TemplatedParent chain, then the Parent chain, looking for a
    ''' GridViewColumnHeader. If neither finds one, it falls back to the DataContext of the clicked
    ''' element. Member access is late-bound inside Try blocks, so an element without the member
    ''' ends that walk.
    ''' </summary>
    Private Sub SetRightButtonClickTag(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Cleared first, so a click that finds nothing does not leave the previous header in
        ' place.
        moLastRightButtonClickedListviewObject = Nothing
        If e IsNot Nothing AndAlso e.OriginalSource IsNot Nothing Then
            Dim temp As Object = e.OriginalSource
            While temp IsNot Nothing
                Dim somethingelse As Object = Nothing
                Try
                    ' A late-bound call; if it throws, somethingelse stays Nothing and the next
                    ' line ends the walk.
                    somethingelse = temp.TemplatedParent
                Catch
                End Try
                If somethingelse Is Nothing Then temp = Nothing : Exit While
                Dim columnheader As GridViewColumnHeader = TryCast(somethingelse, GridViewColumnHeader)
                If columnheader IsNot Nothing Then
                    moLastRightButtonClickedListviewObject = columnheader
                    Return
                End If
                temp = somethingelse
            End While
            ' The second walk starts again from the clicked element and uses the logical Parent
            ' instead.
            temp = e.OriginalSource
            While temp IsNot Nothing
                Dim somethingelse As Object = Nothing
                Try
                    somethingelse = temp.Parent
                Catch
                End Try
                If somethingelse Is Nothing Then temp = Nothing : Exit While
                Dim columnheader As GridViewColumnHeader = TryCast(somethingelse, GridViewColumnHeader)
                If columnheader IsNot Nothing Then
                    moLastRightButtonClickedListviewObject = columnheader
                    Return
                End If
                temp = somethingelse
            End While
            Try
                ' A late-bound call; if the source has no DataContext member, the field stays
                ' Nothing.
                moLastRightButtonClickedListviewObject = e.OriginalSource.datacontext
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles a left-click on a header. The column is matched by reference against the three known
    ''' GridViewColumns, so clicks on any other element do nothing.
    ''' </summary>
    Private Sub lvWorkspacesSort(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If mbCanSortWorkspaces Then
            Dim oGVCH = TryCast(e.OriginalSource, Controls.GridViewColumnHeader)
            If oGVCH IsNot Nothing Then
                If oGVCH.Column Is gcIM2Workspacesid Then
                    lvWorkspacesSortid()
                ElseIf oGVCH.Column Is gcIM2Workspacesname Then
                    lvWorkspacesSortname()
                ElseIf oGVCH.Column Is gcIM2Workspacesedit Then
                    lvWorkspacesSortedit()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cycles the column through ascending, descending and none, showing the arrow that matches.
    ''' Starting from id, a click gives iddesc with the down arrow; another click gives none with no
    ''' arrow. The list is then reloaded from the first page after 300 ms.
    ''' </summary>
    Private Sub lvWorkspacesSortid()
        lvWorkspacesHideSortingIcons()
        If mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.id Then
            gcIM2WorkspacesidSortedDown.Visibility = Visibility.Visible
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.iddesc
        ElseIf mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.iddesc Then
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
        Else
            gcIM2WorkspacesidSortedUp.Visibility = Visibility.Visible
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.id
        End If
        ' The old timer is disposed before a new one starts, so only one reload is ever pending.
        StopAllTimers()
        mnStartWorkspace = 0
        tmrWorkspacesSearch = New Windows.Forms.Timer
        tmrWorkspacesSearch.Interval = 300
        tmrWorkspacesSearch.Start()
    End Sub

    ''' <summary>
    ''' The same three-state cycle as lvWorkspacesSortid, for the name column.
    ''' </summary>
    Private Sub lvWorkspacesSortname()
        lvWorkspacesHideSortingIcons()
        If mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.name Then
            gcIM2WorkspacesnameSortedDown.Visibility = Visibility.Visible
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.namedesc
        ElseIf mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.namedesc Then
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
        Else
            gcIM2WorkspacesnameSortedUp.Visibility = Visibility.Visible
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.name
        End If
        StopAllTimers()
        mnStartWorkspace = 0
        tmrWorkspacesSearch = New Windows.Forms.Timer
        tmrWorkspacesSearch.Interval = 300
        tmrWorkspacesSearch.Start()
    End Sub

    ''' <summary>
    ''' The same three-state cycle as lvWorkspacesSortid, for the last-edited column.
    ''' </summary>
    Private Sub lvWorkspacesSortedit()
        lvWorkspacesHideSortingIcons()
        If mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.edit Then
            gcIM2WorkspaceseditSortedDown.Visibility = Visibility.Visible
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.editdesc
        ElseIf mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.editdesc Then
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
        Else
            gcIM2WorkspaceseditSortedUp.Visibility = Visibility.Visible
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.edit
        End If
        StopAllTimers()
        mnStartWorkspace = 0
        tmrWorkspacesSearch = New Windows.Forms.Timer
        tmrWorkspacesSearch.Interval = 300
        tmrWorkspacesSearch.Start()
    End Sub

    ''' <summary>
    ''' Collapses both arrows on all three columns, so after any sort step at most one arrow is
    ''' visible.
    ''' </summary>
    Private Sub lvWorkspacesHideSortingIcons()
        gcIM2WorkspacesidSortedDown.Visibility = Visibility.Collapsed
        gcIM2WorkspacesidSortedUp.Visibility = Visibility.Collapsed
        gcIM2WorkspacesnameSortedDown.Visibility = Visibility.Collapsed
        gcIM2WorkspacesnameSortedUp.Visibility = Visibility.Collapsed
        gcIM2WorkspaceseditSortedDown.Visibility = Visibility.Collapsed
        gcIM2WorkspaceseditSortedUp.Visibility = Visibility.Collapsed
    End Sub

    Public Sub New(ByVal sClient As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' A null or empty client leaves msClient as String.Empty.
        If Not String.IsNullOrEmpty(sClient) Then
            msClient = sClient
        End If
        mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
        tbWorkspacesSearch.Text = String.Empty
        ' The header images must exist before Loadworkspaces runs, because it may call
        ' lvWorkspacesHideSortingIcons.
        SetlvWorkspacesSortingIcons()
        mnStartWorkspace = 0
        ' The first load runs directly, not through the timer.
        Loadworkspaces()
    End Sub

    ''' <summary>
    ''' Stops and disposes the pending reload timer, then sets the field to Nothing. Callers that
    ''' need a new reload create a fresh instance afterwards.
    ''' </summary>
    Private Sub StopAllTimers()
        If tmrWorkspacesSearch IsNot Nothing Then
            tmrWorkspacesSearch.Interval = 1000000000
            tmrWorkspacesSearch.Enabled = False
            tmrWorkspacesSearch.Stop()
            tmrWorkspacesSearch.Dispose()
            tmrWorkspacesSearch = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Finds the column header whose resize thumb was pressed. The thumb sits either in a Canvas or
    ''' directly in a Grid, and that Grid's visual parent is the GridViewColumnHeader.
    ''' </summary>
    Private Sub GridColumnSizeChanged(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Implements ResourcesForLVPagesAndDialogsInterface.GridColumnSizeChanged
        Dim oThumb As System.Windows.Controls.Primitives.Thumb
        oThumb = TryCast(e.OriginalSource, Controls.Primitives.Thumb)
        If oThumb IsNot Nothing Then
            Dim oCanvas As Canvas
            Dim oGrid As Controls.Grid
            oCanvas = TryCast(oThumb.Parent, Canvas)
            If oCanvas Is Nothing Then
                oGrid = TryCast(oThumb.Parent, Grid)
            Else
                oGrid = TryCast(oCanvas.Parent, Grid)
            End If
            If oGrid IsNot Nothing Then
                Dim oGVCH As GridViewColumnHeader = Nothing
                Dim oGVC As GridViewColumn
                Try
                    ' A failure in the visual-tree lookup is swallowed, which leaves oGVCH as
                    ' Nothing.
                    oGVCH = TryCast(VisualTreeHelper.GetParent(oGrid), GridViewColumnHeader)
                Catch
                End Try
                If oGVCH IsNot Nothing Then
                    oGVC = oGVCH.Column
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The menu item's Tag holds "SortUp", "SortDown" or some other value, which means no sort. The
    ''' stored right-click target is cleared on both paths, so each menu use needs a fresh
    ''' right-click on a header.
    ''' </summary>
    Private Sub DoMenuSort(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oGVCH As GridViewColumnHeader = TryCast(moLastRightButtonClickedListviewObject, GridViewColumnHeader)
        Dim oMnu As System.Windows.Controls.MenuItem = TryCast(sender, MenuItem)
        If oMnu IsNot Nothing AndAlso oMnu.Tag IsNot Nothing Then
            Dim sType As String = oMnu.Tag.ToString.Trim
            ' A right-click on a row stores a DataContext, not a header, so the TryCast gives
            ' Nothing and the menu does nothing.
            If oGVCH Is Nothing Then
                moLastRightButtonClickedListviewObject = Nothing
                Return
            End If
            moLastRightButtonClickedListviewObject = Nothing
            Dim oGVC = oGVCH.Column
            If oGVC IsNot Nothing Then
                MenuSortWorkSpaces(oGVC, sType)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the sort directly instead of cycling through states. For example, "SortDown" on the
    ''' name column gives namedesc, shows the down arrow and resets the offset to 0. Any other tag
    ''' clears the sort. The reload waits 100 ms, not the 300 ms used by header clicks.
    ''' </summary>
    Private Sub MenuSortWorkSpaces(ByVal oCC As GridViewColumn, ByVal sSort As String)
        If oCC Is gcIM2Workspacesid Then
            lvWorkspacesHideSortingIcons()
            Select Case sSort
                Case "SortUp"
                    gcIM2WorkspacesidSortedUp.Visibility = Visibility.Visible
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.id
                Case "SortDown"
                    gcIM2WorkspacesidSortedDown.Visibility = Visibility.Visible
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.iddesc
                Case Else
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
            End Select
            StopAllTimers()
            mnStartWorkspace = 0
            tmrWorkspacesSearch = New Windows.Forms.Timer
            tmrWorkspacesSearch.Interval = 100
            tmrWorkspacesSearch.Start()
        ElseIf oCC Is gcIM2Workspacesname Then
            lvWorkspacesHideSortingIcons()
            Select Case sSort
                Case "SortUp"
                    gcIM2WorkspacesnameSortedUp.Visibility = Visibility.Visible
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.name
                Case "SortDown"
                    gcIM2WorkspacesnameSortedDown.Visibility = Visibility.Visible
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.namedesc
                Case Else
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
            End Select
            StopAllTimers()
            mnStartWorkspace = 0
            tmrWorkspacesSearch = New Windows.Forms.Timer
            tmrWorkspacesSearch.Interval = 100
            tmrWorkspacesSearch.Start()
        ElseIf oCC Is gcIM2Workspacesedit Then
            lvWorkspacesHideSortingIcons()
            Select Case sSort
                Case "SortUp"
                    gcIM2WorkspaceseditSortedUp.Visibility = Visibility.Visible
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.edit
                Case "SortDown"
                    gcIM2WorkspaceseditSortedDown.Visibility = Visibility.Visible
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.editdesc
                Case Else
                    mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
            End Select
            StopAllTimers()
            mnStartWorkspace = 0
            tmrWorkspacesSearch = New Windows.Forms.Timer
            tmrWorkspacesSearch.Interval = 100
            tmrWorkspacesSearch.Start()
        End If
    End Sub

    ''' <summary>
    ''' If EvlavelMatter is set, the stored procedure is asked whether the workspace's matter code
    ''' is tied elsewhere. A positive result picks the message resource by number; for example, 2
    ''' gives "CheckIManageMatter2". The dialog then stays open with nothing selected. Zero or a
    ''' negative result lets the selection go ahead.
    ''' </summary>
    Private Sub ListViewItemDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Implements ResourcesForLVPagesAndDialogsInterface.ListViewItemDoubleClick
        Dim oWorkspace As KHIManageIntegration.cIM2WorkSpace = Nothing
        Try
            ' DataContext is read late-bound from the original source. A source that is not a
            ' workspace row leaves oWorkspace as Nothing, and the double-click is ignored.
            oWorkspace = TryCast(e.OriginalSource.DataContext, KHIManageIntegration.cIM2WorkSpace)
        Catch ex As Exception
        End Try
        If oWorkspace IsNot Nothing Then
            If Not String.IsNullOrEmpty(EvlavelMatter) Then
                ' The arguments are sent in this order: the EvlavelMatter value first, then the
                ' workspace's matter code.
                Dim nResult As Integer = DBCode.ExecuteScalarStayConnected("CheckIManageMatterCode", New String() {EvlavelMatter, oWorkspace.IManageMatterCode()})
                If nResult > 0 Then
                    Dim asMessage As New List(Of String)
                    Dim resourceCode As String = "CheckIManageMatter" & nResult.ToString
                    Dim IconKind As MessageDialog.IconType = MessageDialog.IconType.Exclamation
                    asMessage.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ' The resource text gets the client and matter labels as its two arguments,
                    ' and the dialog shows a single OK button.
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString(resourceCode, New String() {Globals.ClientLabel, Globals.MatterLabel}), ResCode.GetResourceString("CheckIManageMatterError"),
                                        IconKind, asMessage, Nothing, 1)
                    Return
                End If
            End If
            SelectedWorkSpace = oWorkspace
            Cancelled = False
            Dim oWindow As Window = Window.GetWindow(Me)
            ' Closing the host window ends the dialog; SelectedWorkSpace and Cancelled are already
            ' set for the caller.
            oWindow.Close()
        End If
    End Sub

    ''' <summary>
    ''' Loadworkspaces stops the timer at once, so each timer start leads to exactly one load.
    ''' </summary>
    Private Sub tmrWorkspacesSearch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrWorkspacesSearch.Tick
        Loadworkspaces()
    End Sub

    Private Sub Loadworkspaces()
        ' Stopping the timer here stops a Windows Forms timer from ticking again and reloading in
        ' a loop.
        StopAllTimers()
        BusyOrNot.SetBusy()
        Dim oSearchValue As SearchValue = TryCast(Me.Resources("SVWorkspace"), SearchValue)
        If oSearchValue IsNot Nothing Then
            ' The search box text is copied into the SVWorkspace resource, and the fetch reads it
            ' from there.
            oSearchValue.Search = tbWorkspacesSearch.Text
        End If
        Dim oCIM2WorkSpaces As KHIManageIntegration.cIM2WorkSpaces
        Dim sError As String = String.Empty
        ' Reset on each load, so sorting comes back as soon as a later fetch allows it.
        mbCanSortWorkspaces = True
        ' Fetches at most mnWorkspacePage items starting at mnStartWorkspace, filtered by the
        ' search text and the client.
        oCIM2WorkSpaces = KHIManageIntegration.cIM2WorkSpaces.GetWorkspaces(oSearchValue.Search, msClient, String.Empty, mnWorkspacePage, mnStartWorkspace)
        sError = oCIM2WorkSpaces.GetErrorText
        ' When the list reports CanSort False or an error, the sort mode and arrows are cleared,
        ' so the items are shown in fetched order.
        If oCIM2WorkSpaces.CanSort = False Or Not String.IsNullOrEmpty(sError) Then
            lvWorkspacesHideSortingIcons()
            mnWorkspaceSort = KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none
            mbCanSortWorkspaces = False
        End If
        If oCIM2WorkSpaces IsNot Nothing Then
            If oSearchValue IsNot Nothing AndAlso Not String.IsNullOrEmpty(oSearchValue.Search) Then
                ' Stored on a Shared member of cIM2WorkSpace. It is written only when the search
                ' is not empty, so clearing the search leaves the earlier value there.
                KHIManageIntegration.cIM2WorkSpace.SearchValue = oSearchValue.Search
            End If
            Dim oCompare As IComparer(Of KHIManageIntegration.cIM2WorkSpace)
            ' Only the fetched page is reordered. With 2500 matches and a page size of 1000,
            ' sorting puts the current 1000 items in order, not the whole result set.
            Select Case mnWorkspaceSort
                Case KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.id
                    oCompare = New KHIManageIntegration.cIM2WorkspaceCompareidasc
                    oCIM2WorkSpaces.data.Sort(0, oCIM2WorkSpaces.data.Count, oCompare)
                    lvWorkspaces.ItemsSource = oCIM2WorkSpaces.data
                Case KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.iddesc
                    oCompare = New KHIManageIntegration.cIM2WorkspaceCompareiddesc
                    oCIM2WorkSpaces.data.Sort(0, oCIM2WorkSpaces.data.Count, oCompare)
                    lvWorkspaces.ItemsSource = oCIM2WorkSpaces.data
                Case KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.name
                    oCompare = New KHIManageIntegration.cIM2WorkspaceComparenameasc
                    oCIM2WorkSpaces.data.Sort(0, oCIM2WorkSpaces.data.Count, oCompare)
                    lvWorkspaces.ItemsSource = oCIM2WorkSpaces.data
                Case KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.namedesc
                    oCompare = New KHIManageIntegration.cIM2WorkspaceComparenamedesc
                    oCIM2WorkSpaces.data.Sort(0, oCIM2WorkSpaces.data.Count, oCompare)
                    lvWorkspaces.ItemsSource = oCIM2WorkSpaces.data
                Case KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.edit
                    oCompare = New KHIManageIntegration.cIM2WorkspaceCompareeditasc
                    oCIM2WorkSpaces.data.Sort(0, oCIM2WorkSpaces.data.Count, oCompare)
                    lvWorkspaces.ItemsSource = oCIM2WorkSpaces.data
                Case KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.editdesc
                    oCompare = New KHIManageIntegration.cIM2WorkspaceCompareeditdesc
                    oCIM2WorkSpaces.data.Sort(0, oCIM2WorkSpaces.data.Count, oCompare)
                    lvWorkspaces.ItemsSource = oCIM2WorkSpaces.data
                Case Else
                    lvWorkspaces.ItemsSource = oCIM2WorkSpaces.data
            End Select
            lvWorkspaces.ItemsSource = oCIM2WorkSpaces.data
            mnTotalWorkspaces = oCIM2WorkSpaces.total_count
        Else
            lvWorkspaces.ItemsSource = Nothing
            mnTotalWorkspaces = 0
        End If
        ' No results hides the counts and both page arrows.
        If mnTotalWorkspaces < 1 Then
            tbWorkspacesTotal.Visibility = Visibility.Collapsed
            tbWorkspacesOf.Visibility = Visibility.Collapsed
            tbWorkspacesTo.Visibility = Visibility.Collapsed
            tbWorkspacesFirst.Visibility = Visibility.Collapsed
            tbWorkspacesLast.Visibility = Visibility.Collapsed
            tbWorkspacesTotal.Text = "0"
            gWorkspacesPrevious.Visibility = Visibility.Collapsed
            gWorkspacesNext.Visibility = Visibility.Collapsed
            tbWorkspacesFound.Visibility = Visibility.Collapsed
            tbWorkspacesNumber.Visibility = Visibility.Collapsed
        Else

            ' When a search or a sort is active, the list shows a "found" count instead of the
            ' "first to last of total" form, and both page arrows are hidden. For example, offset
            ' 0 with 37 items shows 37 with the plural "s"; a single item gets no suffix.
            If Not String.IsNullOrEmpty(oSearchValue.Search) Or mnWorkspaceSort <> KHIManageIntegration.cIM2WorkSpaces.lvWorkspaceSort.none Then
                tbWorkspacesTotal.Visibility = Visibility.Visible
                tbWorkspacesOf.Visibility = Visibility.Collapsed
                tbWorkspacesTo.Visibility = Visibility.Collapsed
                tbWorkspacesFirst.Visibility = Visibility.Collapsed
                tbWorkspacesLast.Visibility = Visibility.Visible
                gWorkspacesPrevious.Visibility = Visibility.Collapsed
                gWorkspacesNext.Visibility = Visibility.Collapsed
                tbWorkspacesTotal.Visibility = Visibility.Collapsed
                tbWorkspacesFound.Visibility = Visibility.Visible
                tbWorkspacesNumber.Visibility = Visibility.Visible
                If oCIM2WorkSpaces.data.Count > 1 Then
                    rWorkspacesNumberPlural.Text = "s"
                Else
                    rWorkspacesNumberPlural.Text = ""
                End If
                ' The number shown is the offset plus this page's item count.
                tbWorkspacesLast.Text = (mnStartWorkspace + oCIM2WorkSpaces.data.Count).ToString
            Else
                ' An unfiltered, unsorted list shows "first to last of total".
                tbWorkspacesNumber.Visibility = Visibility.Collapsed
                tbWorkspacesTotal.Visibility = Visibility.Visible
                tbWorkspacesOf.Visibility = Visibility.Visible
                tbWorkspacesTotal.Text = mnTotalWorkspaces.ToString
                tbWorkspacesFirst.Visibility = Visibility.Visible
                ' For example, a total of 2500 at offset 1000 with 1000 items shows 1001 to 2000
                ' of 2500.
                tbWorkspacesFirst.Text = (mnStartWorkspace + 1).ToString
                tbWorkspacesTo.Visibility = Visibility.Visible
                tbWorkspacesFound.Visibility = Visibility.Collapsed
                tbWorkspacesLast.Visibility = Visibility.Visible
                tbWorkspacesLast.Text = (mnStartWorkspace + oCIM2WorkSpaces.data.Count).ToString
                ' Previous appears only when the offset is past the first item.
                If mnStartWorkspace < 1 Then
                    gWorkspacesPrevious.Visibility = Visibility.Collapsed
                Else
                    gWorkspacesPrevious.Visibility = Visibility.Visible
                End If
                ' Next appears while items remain. At offset 2000 with 500 items, 2500 is not
                ' below 2500, so Next is hidden.
                If mnStartWorkspace + oCIM2WorkSpaces.data.Count < oCIM2WorkSpaces.total_count Then
                    gWorkspacesNext.Visibility = Visibility.Visible
                Else
                    gWorkspacesNext.Visibility = Visibility.Collapsed
                End If
            End If
        End If
        ' The list area is shown after every load, including the first one.
        gWorkspaces.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' A debounce: each keystroke returns to the first page and restarts a 300 ms timer. Typing
    ''' quickly therefore triggers a single load once the user pauses.
    ''' </summary>
    Private Sub tbWorkspacesSearch_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles tbWorkspacesSearch.TextChanged
        mnStartWorkspace = 0
        StopAllTimers()
        tmrWorkspacesSearch = New Windows.Forms.Timer
        tmrWorkspacesSearch.Interval = 300
        tmrWorkspacesSearch.Start()
    End Sub

    Private Sub ShowNextWorkspaces(ByVal sender As System.Object, ByVal e As MouseButtonEventArgs)
        ' There is no upper bound here; the Next button is only visible while more items remain.
        mnStartWorkspace += mnWorkspacePage
        StopAllTimers()
        tmrWorkspacesSearch = New Windows.Forms.Timer
        tmrWorkspacesSearch.Interval = 300
        tmrWorkspacesSearch.Start()
    End Sub

    Private Sub ShowPreviousWorkspaces(ByVal sender As System.Object, ByVal e As MouseButtonEventArgs)
        mnStartWorkspace -= mnWorkspacePage
        ' Clamped at zero; an offset of 500 minus a page of 1000 becomes 0.
        If mnStartWorkspace < 0 Then mnStartWorkspace = 0
        StopAllTimers()
        tmrWorkspacesSearch = New Windows.Forms.Timer
        tmrWorkspacesSearch.Interval = 300
        tmrWorkspacesSearch.Start()
    End Sub

    ''' <summary>
    ''' Replaces a column header with a three-column Grid: a filter image in an auto-width column,
    ''' wrapping header text in a star-width column, and both sort arrows sharing the last
    ''' auto-width column. Everything starts collapsed except the text. The images are returned
    ''' through ByRef parameters so that the sort methods can switch them. Hit testing is turned off
    ''' on every part so that clicks reach the GridViewColumnHeader underneath.
    ''' </summary>
    Private Sub SetLVColumnTextHeader(ByVal oLV As GridView, ByRef oFilterImage As Image, ByRef oSortedUpImage As Image, ByRef oSortedDownImage As Image, ByVal nColumnIndex As Integer, ByVal sHeaderText As String)
        Dim oGrid As New Grid
        oGrid.IsHitTestVisible = False
        oLV.Columns(nColumnIndex).Header = oGrid
        Dim oColumnDefinition As ColumnDefinition
        oColumnDefinition = New ColumnDefinition
        oColumnDefinition.Width = GridLength.Auto
        oGrid.ColumnDefinitions.Add(oColumnDefinition)
        oFilterImage = New Controls.Image
        oFilterImage.IsHitTestVisible = False
        With oFilterImage
            .Width = 14
            .Height = 14
            ' Only the Source is taken from the shared resource image. DirectCast throws if that
            ' entry is not an Image.
            .Source = DirectCast(Globals.ResourceImages("Filter17x16"), Controls.Image).Source
            .HorizontalAlignment = Windows.HorizontalAlignment.Center
            .VerticalAlignment = Windows.VerticalAlignment.Center
            RenderOptions.SetBitmapScalingMode(oFilterImage, BitmapScalingMode.HighQuality)
            .Visibility = Visibility.Collapsed
            .SetValue(Grid.ColumnProperty, 0)
        End With
        oGrid.Children.Add(oFilterImage)
        oColumnDefinition = New ColumnDefinition
        oColumnDefinition.Width = New GridLength(1, GridUnitType.Star)
        oGrid.ColumnDefinitions.Add(oColumnDefinition)
        Dim oTextBlock As New TextBlock
        oTextBlock.IsHitTestVisible = False
        oTextBlock.TextWrapping = TextWrapping.Wrap
        oTextBlock.Foreground = Brushes.Black
        oTextBlock.Margin = New System.Windows.Thickness(5, 0, 5, 0)
        oTextBlock.VerticalAlignment = VerticalAlignment.Center
        oTextBlock.Text = sHeaderText
        oTextBlock.SetValue(Grid.ColumnProperty, 1)
        oGrid.Children.Add(oTextBlock)
        oColumnDefinition = New ColumnDefinition
        oColumnDefinition.Width = GridLength.Auto
        oGrid.ColumnDefinitions.Add(oColumnDefinition)
        oSortedDownImage = New Controls.Image
        oSortedDownImage.IsHitTestVisible = False
        With oSortedDownImage
            .Width = 14
            .Height = 14
            .Source = DirectCast(Globals.ResourceImages("ImageSortDown17x16"), Controls.Image).Source
            .HorizontalAlignment = Windows.HorizontalAlignment.Center
            .VerticalAlignment = Windows.VerticalAlignment.Center
            RenderOptions.SetBitmapScalingMode(oSortedDownImage, BitmapScalingMode.HighQuality)
            .Visibility = Visibility.Collapsed
            ' Both arrows sit in grid column 2; the sort methods keep at most one of them visible
            ' at a time.
            .SetValue(Grid.ColumnProperty, 2)
        End With
        oGrid.Children.Add(oSortedDownImage)
        oSortedUpImage = New Controls.Image
        oSortedUpImage.IsHitTestVisible = False
        With oSortedUpImage
            .Width = 14
            .Height = 14
            .Source = DirectCast(Globals.ResourceImages("ImageSortUp17x16"), Controls.Image).Source
            .HorizontalAlignment = Windows.HorizontalAlignment.Center
            .VerticalAlignment = Windows.VerticalAlignment.Center
            RenderOptions.SetBitmapScalingMode(oSortedUpImage, BitmapScalingMode.HighQuality)
            .Visibility = Visibility.Collapsed
            .SetValue(Grid.ColumnProperty, 2)
        End With
        oGrid.Children.Add(oSortedUpImage)
    End Sub

    ''' <summary>
    ''' The header index picks which column's header is replaced. The image fields passed with it
    ''' must belong to the same column, so that each sort method's arrows appear on the column it
    ''' sorts.
    ''' </summary>
    Private Sub SetlvWorkspacesSortingIcons()
        SetLVColumnTextHeader(lvWorkspacesView, gcIM2WorkspacesidFilter, gcIM2WorkspacesidSortedUp, gcIM2WorkspacesidSortedDown, 0, "Workspace ID")
        SetLVColumnTextHeader(lvWorkspacesView, gcIM2WorkspacesnameFilter, gcIM2WorkspacesnameSortedUp, gcIM2WorkspacesnameSortedDown, 1, "Name")
        SetLVColumnTextHeader(lvWorkspacesView, gcIM2WorkspaceseditFilter, gcIM2WorkspaceseditSortedUp, gcIM2WorkspaceseditSortedDown, 2, "Last edited")
    End Sub
End Class
