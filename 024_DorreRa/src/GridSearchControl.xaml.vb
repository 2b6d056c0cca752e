' Implements a WPF search bar for a DevExpress GridControl. It turns typed text into the grid's
' SearchString after a delay, and it manages named grid layouts ("views") kept through database
' procedures and a local ViewDataHandler cache. Typing or pressing Enter starts the one-shot
' mdtGridSearch timer. Its Tick reads the pending text from msCurrentSearch and applies it,
' raising PreSearch and PostSearch around it. Views are listed per owner name and grid name in a
' dictionary shared by all instances, chosen in the gViewOptionsLayout popup, and applied by
' merging a view's filter settings into its layout XML, caching the result and restoring it onto
' the grid. oGrid must be assigned before the view methods run, since they read oGrid.Name for
' cache keys and procedure arguments; without it, typed text never starts the search timer.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml
Imports DevExpress.Xpf.Grid
Imports KHSkins

Public Class GridSearchBar
    ''' <summary>
    ''' Shared by every instance and keyed by owner name; each OwnerView holds a view list per grid
    ''' name. Two search bars whose owners have the same Name and whose grids have the same Name
    ''' therefore see one list. ListViews fills it from the database, while ClearViews and
    ''' ListViews(True) drop entries so that the next listing fetches again.
    ''' </summary>
    Private Shared moOwnerViews As New Dictionary(Of String, OwnerView)
    ''' <summary>
    ''' Assigning through oGrid hooks the grid's FilterChanged event via WithEvents; while this is
    ''' Nothing, the search handlers never start the search timer.
    ''' </summary>
    Private WithEvents mGrid As GridControl
    Private WithEvents mGridView As DataViewBase
    Private WithEvents mSearchControl As DevExpress.Xpf.Grid.GridSearchControl
    ''' <summary>
    ''' Read late-bound for its Name in OwnerName; that name, joined with the grid name, keys the
    ''' view cache and the rows read from and written to the database.
    ''' </summary>
    Public Property oOwner As Object
    ''' <summary>
    ''' When True, grid-side sorting and filtering are kept out of saved and restored layouts. They
    ''' are exchanged with handlers as XML through GetDBSortAndFilter, SetDBSortAndFilter and
    ''' ResetDBSortAndFilter instead.
    ''' </summary>
    Public Property DBSortingAndFiltering As Boolean = False
    ''' <summary>
    ''' Window hosting this control, captured on the first mouse move over the view popup; because
    ''' the field is WithEvents, assigning it starts, and clearing it stops, the window MouseMove
    ''' handling that starts the close timer.
    ''' </summary>
    Private WithEvents moPopupOwner As Window
    ''' <summary>
    ''' Views for the current owner and grid. After ListViews this is the same list object stored in
    ''' moOwnerViews, so rows added to it also fill the shared cache. Nothing means not yet loaded.
    ''' </summary>
    Private mlViews As List(Of GridViewItem)
    Private msOwnerName As String = String.Empty
    ''' <summary>
    ''' Each timer field is used once: its handlers stop it and set it to Nothing, and a fresh Timer
    ''' is created to restart it, which WithEvents wires to the Tick handler again.
    ''' </summary>
    Private WithEvents mdtClosePopups As Forms.Timer
    ''' <summary>
    ''' One-shot timer that applies msCurrentSearch to the grid. The starter picks the delay: 1000
    ''' ms after typing, 50 ms after Enter, 10 ms after the clear icon, and 1 ms after a layout
    ''' restore.
    ''' </summary>
    Private WithEvents mdtGridSearch As Forms.Timer
    ''' <summary>
    ''' Pending search text consumed by mdtGridSearch_Tick. Empty means nothing is pending, while
    ''' the marker ***NULL*** means the user cleared the box, so the two cases stay apart until the
    ''' tick turns the marker back into an empty search.
    ''' </summary>
    Private msCurrentSearch As String = ""
    Private mbShowRefreshButton As Boolean = False
    Private mbDBSearch As Boolean = False
    ''' <summary>
    ''' Set while code fills txtViewName and the checkboxes, so their change handlers skip
    ''' SetViewSelection.
    ''' </summary>
    Private mbLoading As Boolean
    Private mShowOptionsCheckbox As Visibility = Visibility.Collapsed
    Private mOptionCaption As String = ""
    Private mIsOptionChecked As Boolean = False
    Private msOptionTooltip As String = ""
    Private mbShowAdvancedButton As Boolean = False
    Private mbShowPinButton As Boolean = False
    Private mbPinned As Boolean = True
    ''' <summary>
    ''' Time the advanced popup last closed; Date.MinValue means it never has, which lets the first
    ''' click open it.
    ''' </summary>
    Private mdLastTimeAdvancedShown As Date = Date.MinValue
    ''' <summary>
    ''' When False, SetCurrentView still strips the search string from a restored layout but does
    ''' not put it back into the grid.
    ''' </summary>
    Private mbStoreSearchTextWithView As Boolean = True

    Public Event RefreshButton()
    ''' <summary>
    ''' PreSearch and PostSearch bracket each search applied from the timer; PreSearch is skipped
    ''' when DBSearch is set.
    ''' </summary>
    Public Event PreSearch()
    Public Event PostSearch()
    Public Event PostView()
    ''' <summary>
    ''' OptionChecked and OptionUnchecked forward chkOption's own events, after mIsOptionChecked has
    ''' been refreshed from the checkbox.
    ''' </summary>
    Public Event OptionChecked(sender As Object, e As RoutedEventArgs)
    Public Event OptionUnchecked(sender As Object, e As RoutedEventArgs)
    Public Event FilterChanged()
    Public Event ShowAdvancedPopup()
    Public Event HideAdvancedPopup()
    Public Event PinChanged()
    ''' <summary>
    ''' ByRef so a handler can hand back the sort and filter XML; SaveView expects a document whose
    ''' root element is DBSortAndFilter.
    ''' </summary>
    Public Event GetDBSortAndFilter(ByRef sDBSortAndFilter As String)
    Public Event SetDBSortAndFilter(sDBSortAndFilter As String)
    Public Event ResetDBSortAndFilter()

    ''' <summary>
    ''' While True, the grid's FilterChanged is not relayed. Code here that sets it saves the
    ''' previous value and restores it afterwards, so a block set by a caller survives the nested
    ''' changes.
    ''' </summary>
    Public DoNotRaiseFilterChanged As Boolean = False
    ''' <summary>
    ''' When True, the search tick clears the grid search instead of applying the typed text.
    ''' </summary>
    Public EmptySearch As Boolean

    Public Sub New()
        InitializeComponent()
        ' Attached here and again on Loaded after a RemoveHandler, so a reload request from the
        ' view maintenance dialog refreshes this bar's list.
        AddHandler ViewMaintenanceDialog.ReloadLists, AddressOf ReloadLists
    End Sub

    ''' <summary>
    ''' Rebuilds the view list from the database and reapplies the view shown in lViewName by name;
    ''' SetView(String) falls back to the first view if that name is gone. Nothing happens while the
    ''' owner name is the Unknown sentinel.
    ''' </summary>
    Private Sub ReloadLists()
        If Not OwnerName = "Unknown" Then
            Dim sViewName = GetViewName()
            ' Clearing the field and passing True drops the cached lists of this owner, so
            ' ListViews must fetch again.
            mlViews = Nothing
            ListViews(True)
            SetView(sViewName)
        End If
    End Sub

    ''' <summary>
    ''' When True, the search timer raises only PostSearch and leaves the grid's SearchString as it
    ''' is.
    ''' </summary>
    Public Property DBSearch As Boolean
        Get
            Return mbDBSearch
        End Get
        Set(value As Boolean)
            mbDBSearch = value
        End Set
    End Property

    Public Property StoreSearchTextWithView As Boolean
        Get
            Return mbStoreSearchTextWithView
        End Get
        Set(value As Boolean)
            mbStoreSearchTextWithView = value
        End Set
    End Property

    ''' <summary>
    ''' Empties gAdvancedContainer before adding, so it holds only the given control; repeated calls
    ''' replace rather than stack.
    ''' </summary>
    Public Sub SetAdvancedControl(oControl As UIElement)
        Do While gAdvancedContainer.Children.Count > 0
            gAdvancedContainer.Children.RemoveAt(0)
        Loop

        gAdvancedContainer.Children.Add(oControl)
    End Sub

    Public Property ShowAdvancedButton As Boolean
        Get
            Return mbShowAdvancedButton
        End Get
        Set(value As Boolean)
            mbShowAdvancedButton = value

            ' The field is stored before this block, so the getter keeps the requested value even
            ' if updating btnAdvanced throws and the exception is swallowed; the setters that
            ' follow use the same pattern.
            Try
                If value Then
                    btnAdvanced.Visibility = Visibility.Visible
                Else
                    btnAdvanced.Visibility = Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Property ShowPinButton As Boolean
        Get
            Return mbShowPinButton
        End Get
        Set(value As Boolean)
            mbShowPinButton = value
            Try
                If value Then
                    gPinView.Visibility = Visibility.Visible
                Else
                    gPinView.Visibility = Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Property Pinned As Boolean
        Get
            Return mbPinned
        End Get
        Set(value As Boolean)
            mbPinned = value
            Try
                ' Pinned shows the iPinUnSet image and hides iPinSet, and unpinned does the
                ' reverse; a click on gPinView toggles it.
                If value Then
                    iPinSet.Visibility = Visibility.Collapsed
                    iPinUnSet.Visibility = Visibility.Visible
                Else
                    iPinUnSet.Visibility = Visibility.Collapsed
                    iPinSet.Visibility = Visibility.Visible
                End If
            Catch
            End Try
        End Set
    End Property

    Public Property ShowRefreshButton As Boolean
        Get
            Return mbShowRefreshButton
        End Get
        Set(value As Boolean)
            mbShowRefreshButton = value

            Try
                If value Then
                    iRefresh.Visibility = Visibility.Visible
                Else
                    iRefresh.Visibility = Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Property OptionTooltip As String
        Get
            Return msOptionTooltip
        End Get
        Set(value As String)
            msOptionTooltip = value
            Try
                chkOption.ToolTip = value
            Catch
            End Try
        End Set
    End Property

    Public Property IsOptionChecked As Boolean
        Get
            Return mIsOptionChecked
        End Get
        Set(value As Boolean)
            mIsOptionChecked = value
            Try
                ' Setting chkOption.IsChecked to a new state fires its Checked or Unchecked
                ' handler, which re-reads the box and raises OptionChecked or OptionUnchecked, so
                ' a programmatic change raises those events too.
                chkOption.IsChecked = value
            Catch
            End Try
        End Set
    End Property

    Public Property OptionCaption As String
        Get
            Return mOptionCaption
        End Get
        Set(value As String)
            mOptionCaption = value
            Try
                chkOption.Content = value
            Catch
            End Try
        End Set
    End Property

    Public Property ShowOptionsCheckbox As Visibility
        Get
            Return mShowOptionsCheckbox
        End Get
        Set(value As Visibility)
            mShowOptionsCheckbox = value
            Try
                chkOption.Visibility = value
            Catch
            End Try
        End Set
    End Property

    Public Property lblTextTooltip As String
        Get
            Return lblTaskFilter.ToolTip
        End Get
        Set(value As String)
            ' An empty or Nothing value removes the tooltip rather than showing an empty one; the
            ' getter returns whatever the label holds, converted to String.
            If String.IsNullOrEmpty(value) Then
                lblTaskFilter.ToolTip = Nothing
            Else
                lblTaskFilter.ToolTip = value
            End If
        End Set
    End Property

    Public Property lblText As String
        Get
            Return mlblText
        End Get
        Set(value As String)
            mlblText = value
            Try
                lblTaskFilter.Text = value
            Catch
            End Try
        End Set
    End Property

    Private mlblText As String

    Public Property lblFilterVisible As String
        Get
            Return mlblFilterVisible.ToString()
        End Get
        Set(value As String)
            Try
                ' Parses the name ignoring case, so visible and Hidden both work. A string that is
                ' not a Visibility member makes Parse throw, and the Catch leaves both the field
                ' and the label unchanged.
                mlblFilterVisible = CType([Enum].Parse(GetType(Visibility), value, True), Visibility)
                lblTaskFilter.Visibility = mlblFilterVisible
            Catch
            End Try
        End Set
    End Property

    Private mlblFilterVisible As Visibility = Visibility.Collapsed

    Public ReadOnly Property OwnerName As String
        Get
            If oOwner Is Nothing Then
                Return "Unknown"
            Else
                Try
                    ' Read late-bound, so any owner that exposes Name works. An owner without one,
                    ' or a Nothing owner, yields the Unknown sentinel, which ListViews, ClearViews
                    ' and ReloadLists treat as having no views; an owner actually named Unknown is
                    ' treated the same.
                    Return (oOwner.Name)
                Catch
                    Return "Unknown"
                End Try
            End If
        End Get
    End Property

    Public Property oGrid As GridControl
        Get
            Return mGrid
        End Get
        Set(value As GridControl)
            mGrid = value
            ' value must not be Nothing, since its View is read at once; assigning mGrid attaches
            ' mGrid_FilterChanged through WithEvents.
            mGridView = value.View
            mSearchControl = mGridView.SearchControl
        End Set
    End Property

    Private Sub txtSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyDown
        StopGrabbing()

        ' Only Tab, Return and Enter go on to restart the search timer; every other key returns at
        ' once and is left to the text box. Return and Enter are marked handled but Tab is not, so
        ' focus still moves.
        If e.Key = Key.Tab Then
        ElseIf e.Key = Key.Return Then
            e.Handled = True
        ElseIf e.Key = Key.Enter Then
            e.Handled = True
        Else
            Return
        End If

        ' Restarts a 50 ms timer without changing msCurrentSearch, so the tick applies whatever
        ' TextChanged last left pending. If that was already consumed, msCurrentSearch is empty
        ' and the tick does nothing: pressing Enter twice without editing searches once.
        If Not (mGrid Is Nothing) Then
            If Not (mdtGridSearch Is Nothing) Then
                mdtGridSearch.Enabled = False
                mdtGridSearch.Stop()
                mdtGridSearch = Nothing
            End If
            mdtGridSearch = New Forms.Timer
            mdtGridSearch.Interval = 50
            mdtGridSearch.Start()
        End If
    End Sub

    Private Sub txtSearch_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtSearch.PreviewMouseDown
        StopGrabbing()
    End Sub

    Public Sub ForceSearch(sSearch As String)
        ' Setting a different text raises TextChanged, which starts the search timer. When the
        ' text is already equal no event fires, so the handler is called directly to start it
        ' anyway.
        If Not txtSearch.Text = sSearch Then
            txtSearch.Text = sSearch
        Else
            txtSearch_TextChanged(Nothing, Nothing)
        End If
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        StopGrabbing()
        ' Shows the clear icon only when there is text; Hidden rather than Collapsed keeps its
        ' layout space.
        If txtSearch.Text = "" Then
            iClearSearch.Visibility = Visibility.Hidden
        Else
            iClearSearch.Visibility = Visibility.Visible
        End If
        If Not (mGrid Is Nothing) Then
            ' Stopping the previous timer before creating a new one means, with the 1000 ms
            ' interval below, that the search runs one second after the last keystroke rather than
            ' after each one.
            If Not (mdtGridSearch Is Nothing) Then
                mdtGridSearch.Enabled = False
                mdtGridSearch.Stop()
                mdtGridSearch = Nothing
            End If

            ' An emptied box is recorded as ***NULL***, because an empty msCurrentSearch means
            ' nothing pending to the tick. Example: deleting the last character stores ***NULL***,
            ' and the tick maps it to an empty SearchString, which clears the grid search.
            If txtSearch.Text = "" Then
                msCurrentSearch = "***NULL***"
            Else
                msCurrentSearch = txtSearch.Text
            End If

            ' With UseEnterInSearches set, typing only records the text and the search waits for
            ' Enter in txtSearch_KeyDown. DatabaseWindow.IsQuickSearch overrides that once: it is
            ' reset here, so only this change searches on the timer. Nothing is started while
            ' ClosingDown is set.
            If Not ClosingDown AndAlso (Not (UseEnterInSearches) Or DatabaseWindow.IsQuickSearch) Then
                If DatabaseWindow.IsQuickSearch Then DatabaseWindow.IsQuickSearch = False
                mdtGridSearch = New Forms.Timer
                mdtGridSearch.Interval = 1000
                mdtGridSearch.Start()
            End If
        End If

    End Sub

    Private Sub iPopupLayout_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles iPopupLayout.MouseUp
        ' Toggles the view popup. On opening, it resets the edit fields, lists the views for this
        ' owner and grid, and copies the current view's name into txtViewName so SetViewSelection
        ' highlights it. mbLoading keeps the text and checkbox handlers quiet meanwhile.
        mbLoading = True
        If gViewOptionsLayout.IsOpen Then
            gViewOptionsLayout.IsOpen = False
            Return
        Else
            ' KHSkin.IsSupervisor is a Visibility value; only a supervisor sees cbShared and so
            ' can mark a save as shared.
            If KHSkins.KHSkin.IsSupervisor = Visibility.Visible Then
                cbShared.Visibility = Visibility.Visible
            Else
                cbShared.Visibility = Visibility.Hidden
            End If
            cbShared.IsChecked = False
            cbDefault.IsChecked = False
            ListViews()
            txtViewName.Text = lViewName.Text
            SetViewSelection()
            gEdit.Visibility = Visibility.Collapsed
            ' Name-only mode: the Default and Shared columns get width 0 and the name column takes
            ' all 644; cmAdd switches to 544 + 50 + 50, which adds up to the same 644.
            gcDefault.Width = 0
            gcShared.Width = 0
            gcName.Width = 644

            gViewOptionsLayout.IsOpen = True
        End If
        mbLoading = False
    End Sub


    Private Sub gViewOptionsLayout_MouseMove(sender As Object, e As MouseEventArgs) Handles gViewOptionsLayout.MouseMove
        ' The first move over the popup captures the host window, hooking its MouseMove through
        ' WithEvents. Later moves over the popup cancel any pending close, and marking the event
        ' handled stops it from travelling further.
        If moPopupOwner Is Nothing Then
            moPopupOwner = Window.GetWindow(Me)
        End If
        If Not mdtClosePopups Is Nothing Then
            mdtClosePopups.Enabled = False
            mdtClosePopups.Stop()
            mdtClosePopups = Nothing
        End If

        e.Handled = True
    End Sub

    Private Sub moPopupOwner_MouseMove(sender As Object, e As MouseEventArgs) Handles moPopupOwner.MouseMove
        ' A mouse move on the window outside the popup starts a 500 ms close, unless one is
        ' already pending or the edit panel is open, so the popup stays while a view is being
        ' edited. Moving back over the popup within the interval cancels it.
        If mdtClosePopups Is Nothing AndAlso gEdit.Visibility <> Visibility.Visible Then
            mdtClosePopups = New Forms.Timer
            mdtClosePopups.Interval = 500
            mdtClosePopups.Enabled = True
            mdtClosePopups.Start()
        End If
    End Sub

    Private Sub btnSaveView_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveView.Click

        'Dont allow users to overwrite a shared view
        Dim sViewName As String = txtViewName.Text.Trim()
        Dim bIsShared As Boolean

        'Check if this is an existing view
        Dim oGridViewItem As GridViewItem = Nothing
        Try
            oGridViewItem = CType(lvViews.SelectedItem, GridViewItem)
        Catch
        End Try


        ' Supervisors decide sharing with cbShared. For others, a name that differs from the
        ' selected item's (compared ignoring case) is saved as a private view, and the same name
        ' as a selected shared view is refused with a message. Example: with shared Standard View
        ' selected, typing standard view shows the message, while typing My View saves privately.
        If KHSkin.IsSupervisor = Visibility.Visible Then
            bIsShared = cbShared.IsChecked
        Else
            If oGridViewItem Is Nothing OrElse oGridViewItem.View.ToLower <> sViewName.ToLower Then
                bIsShared = False
            Else
                bIsShared = oGridViewItem.IsShared
                If bIsShared Then
                    'Modifying a shared view by a non supervisor
                    Dim buttons As New System.Collections.Generic.List(Of String)
                    buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Dim iChoice1 As Integer = ShowMessage(Window.GetWindow(Me),
                                   ResCode.GetResourceString("NonSupervisorSharedView"),
                                   ResCode.GetResourceString("NonSupervisorSharedViewHeader"),
                                   MessageDialog.IconType.Exclamation, buttons, Nothing, 1)

                    Return
                End If
            End If
        End If

        ' SaveView reloads the list, so the selection is set again from the typed name before the
        ' popup closes.
        SaveView(sViewName, bIsShared, cbDefault.IsChecked)
        txtViewName.Text = sViewName
        SetViewSelection()


        gViewOptionsLayout.IsOpen = False

    End Sub

    ''' <summary>
    ''' Makes sure views are loaded; if this owner and grid have none, the current grid layout is
    ''' saved as a shared default named Standard View. The first view in list order, as returned by
    ''' the database, is then applied.
    ''' </summary>
    Public Sub SetDefaultView()
        If mlViews Is Nothing Then
            ListViews()
        End If
        ' SaveView ends with ListViews(True), which replaces mlViews with the freshly fetched
        ' list, so the Count test below sees the saved view.
        If mlViews.Count = 0 Then
            SaveView("Standard View", True, True)
        End If
        If mlViews.Count > 0 Then
            Dim oView As GridViewItem = mlViews(0)
            SetView(oView)
        End If
    End Sub

    Public Sub SetView(sViewName As String)
        If mlViews Is Nothing Then
            ListViews()
        End If
        If mlViews.Count = 0 Then
            SaveView("Standard View", True, True)
        End If
        If mlViews.Count > 0 Then
            Dim oView As GridViewItem = Nothing
            Dim bFound As Boolean = False
            ' Names are matched exactly, including case. After a search with no match the loop
            ' variable still holds the last item, so bFound decides the fallback to the first
            ' view. Example: with views A and B, the name b matches nothing and A is applied.
            For Each oView In mlViews
                If oView.View = sViewName Then
                    bFound = True
                    Exit For
                End If
            Next
            If oView Is Nothing Then
                oView = mlViews(0)
            ElseIf Not bFound Then
                oView = mlViews(0)
            End If
            SetView(oView)
        End If

    End Sub

    Public Function GetViewName() As String
        Return lViewName.Text
    End Function

    ''' <summary>
    ''' Loads the views for OwnerName and oGrid.Name into mlViews and binds them to lvViews. A
    ''' cached list in moOwnerViews is reused, and an empty or new list is filled from
    ''' GetHandlerControlViews. bReload drops the whole owner entry first, so every grid of that
    ''' owner fetches again on its next listing.
    ''' </summary>
    Public Sub ListViews(bReload As Boolean)

        Dim sOwnerName As String = OwnerName
        msOwnerName = sOwnerName
        ' Unbinding first keeps the list box from showing a list that is about to change.
        lvViews.ItemsSource = Nothing

        If Not sOwnerName = "Unknown" Then
            Dim oOwnerView As OwnerView = Nothing

            If bReload AndAlso moOwnerViews.ContainsKey(msOwnerName) Then moOwnerViews.Remove(msOwnerName)

            If moOwnerViews.ContainsKey(msOwnerName) Then
                Try
                    oOwnerView = moOwnerViews(msOwnerName)
                Catch
                End Try
                ' Reuses the cached list for this grid when there is one, so a second listing
                ' makes no database call.
                If Not oOwnerView Is Nothing AndAlso oOwnerView.OwnerGrids.ContainsKey(oGrid.Name) Then
                    mlViews = oOwnerView.OwnerGrids(oGrid.Name).Views
                End If
            Else
                oOwnerView = New OwnerView
                moOwnerViews.Add(msOwnerName, oOwnerView)

            End If
            ' A grid seen for the first time gets an empty list registered in the owner entry.
            ' mlViews points at that same list, so the rows added below land in the shared cache.
            If Not oOwnerView.OwnerGrids.ContainsKey(oGrid.Name) Then
                oOwnerView.OwnerGrids.Add(oGrid.Name, New OwnerGrid)
                oOwnerView.OwnerGrids(oGrid.Name).Views = New List(Of GridViewItem)
                mlViews = oOwnerView.OwnerGrids(oGrid.Name).Views
            End If

            ' Makes sure a list object exists before the Count test and the binding below.
            If mlViews Is Nothing Then
                mlViews = New List(Of GridViewItem)
            End If

            ' Only an empty list goes to the database, so a cached non-empty list is never
            ' refreshed here; callers force that with bReload. A failing call is swallowed and
            ' leaves the list empty.
            If mlViews.Count = 0 Then

                Dim ds As DataSet = Nothing

                Try
                    ds = FillDataSetWithoutTransactionStayConnected("GetHandlerControlViews",
                                                                            {msCurrentHandler,
                                                                             oGrid.Name,
                                                                             sOwnerName})
                Catch
                End Try

                If Not (ds Is Nothing) Then
                    If ds.Tables.Count > 0 Then
                        Dim oItem As GridViewItem
                        For l As Integer = 0 To ds.Tables(0).Rows.Count - 1
                            oItem = New GridViewItem
                            With ds.Tables(0).Rows(l)
                                oItem.id = CInt(.Item("id"))
                                oItem.View = .Item("View").ToString
                                oItem.ControlSettings = .Item("ControlSettings").ToString
                                oItem.QuerySettings = .Item("QuerySettings").ToString

                                ' A Default value of 1 marks a default view; any other value means
                                ' not default.
                                If .Item("Default") = 1 Then
                                    oItem.IsDefault = True
                                Else
                                    oItem.IsDefault = False
                                End If

                                ' A row with an empty HANDLER is marked shared; a row carrying a
                                ' handler value is private.
                                If .Item("HANDLER").ToString = "" Then
                                    oItem.IsShared = True
                                Else
                                    oItem.IsShared = False
                                End If

                            End With
                            ' The source DataRow is kept on the item even though its DataSet is
                            ' disposed below.
                            oItem.Row = ds.Tables(0).Rows(l)
                            mlViews.Add(oItem)
                        Next
                    End If
                    ds.Dispose()
                    ds = Nothing
                End If


            End If

            lvViews.ItemsSource = mlViews
        End If
    End Sub

    Private Sub ListViews()
        ListViews(False)
    End Sub

    ''' <summary>
    ''' Saves the grid's current layout under sViewName. It caches the layout locally, then stores
    ''' either its filter parts through SaveControlQuery or, in DB sorting mode, the handlers'
    ''' DBSortAndFilter XML inside the layout. It then writes the view with SaveControlView and
    ''' fetches the list again. A blank or whitespace name does nothing.
    ''' </summary>
    Private Sub SaveView(sViewName As String, bShared As Boolean, bDefault As Boolean)

        Dim sOwnerName As String = OwnerName

        If Not Trim(sViewName) = "" Then
            Dim iShared As Integer
            If bShared Then
                iShared = 1
            Else
                iShared = 0
            End If
            Dim iDefault As Integer
            If bDefault Then
                iDefault = 1
            Else
                iDefault = 0
            End If

            Dim oStream As System.IO.MemoryStream
            oStream = New MemoryStream

            ' SaveLayoutToStream writes the layout as XML with an XtraSerializer root; the stream
            ' is rewound before being read back as text.
            oGrid.SaveLayoutToStream(oStream)

            oStream.Position = 0
            Dim sr As StreamReader = New StreamReader(oStream)
            Dim sConfig As String = sr.ReadToEnd()
            sr.Dispose()
            oStream.Dispose()
            oStream = Nothing


            'Store the view on the local machine
            ViewDataHandler.SetView(sOwnerName & "_" & oGrid.Name, sConfig)


            'Save the view to the database
            'Extract out the sorting and filtering information
            Dim sControlQuery As String = ""
            Dim iQueryID As Integer = 0

            ' A config that fails to parse leaves oDoc empty, so oxRoot below is Nothing and
            ' sControlQuery stays empty, which skips SaveControlQuery.
            Dim oDoc As XmlDocument = New XmlDocument()

            If Not String.IsNullOrEmpty(sConfig) Then
                Try
                    oDoc.LoadXml(sConfig)
                Catch
                End Try
            End If

            Dim oChildDoc As XmlDocument = New XmlDocument()

            Dim oxRoot As XmlElement = TryCast(oDoc.SelectSingleNode("XtraSerializer"), XmlElement)
            If Not oxRoot Is Nothing Then

                'Selecting Information to Search
                Dim oxChildRoot As XmlElement = oChildDoc.CreateElement("XtraSerializer")
                oChildDoc.AppendChild(oxChildRoot)

                ' Builds a second document with the same XtraSerializer shape, whose $GridControl
                ' property receives copies of the layout's MRUFilters, FilterString and
                ' IsFilterEnabled. ImportNode with a deep copy is used because a node cannot be
                ' appended to a different document.
                Dim oxChildChild1 As XmlElement = oChildDoc.CreateElement("property")
                oxChildRoot.AppendChild(oxChildChild1)

                Dim oAttribute As XmlAttribute = oChildDoc.CreateAttribute("name")
                oAttribute.Value = "$GridControl"
                oxChildChild1.Attributes.SetNamedItem(oAttribute)

                Dim oxChildChild2 As XmlElement = oChildDoc.CreateElement("property")
                oAttribute = oChildDoc.CreateAttribute("name")
                oAttribute.Value = "View"
                oxChildChild2.Attributes.SetNamedItem(oAttribute)

                Dim oSearchString As XmlElement = oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""View""]/property[@name=""SearchString""]")

                If Not oSearchString Is Nothing Then
                    Dim oxSearchString As XmlElement = oChildDoc.ImportNode(oSearchString, True)
                    oxChildChild2.AppendChild(oxSearchString)
                End If

                Dim oMRUFilters As XmlElement = oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""MRUFilters""]")
                If Not oMRUFilters Is Nothing Then
                    Dim oxMRUFilters As XmlElement = oChildDoc.ImportNode(oMRUFilters, True)
                    oxChildChild1.AppendChild(oxMRUFilters)
                End If

                Dim oFilterString As XmlElement = oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""FilterString""]")
                If Not oFilterString Is Nothing Then
                    Dim oxFilterString As XmlElement = oChildDoc.ImportNode(oFilterString, True)
                    oxChildChild1.AppendChild(oxFilterString)
                End If

                Dim oIsFilterEnabled As XmlElement = oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""IsFilterEnabled""]")
                If Not oIsFilterEnabled Is Nothing Then
                    Dim oxIsFilterEnabled As XmlElement = oChildDoc.ImportNode(oIsFilterEnabled, True)
                    oxChildChild1.AppendChild(oxIsFilterEnabled)
                End If

                ' InnerXml of this new document, which has no XML declaration, is the text passed
                ' to SaveControlQuery.
                sControlQuery = oChildDoc.InnerXml

            End If

            Dim sDBSortAndFilter As String = String.Empty
            ' Normal mode: the filter document is saved first, and its QueryID is passed along
            ' with the view row. A failing call or a result without rows leaves QueryID at 0.
            If Not DBSortingAndFiltering Then
                If Not sControlQuery = "" Then
                    Dim dsRet As DataSet = Nothing
                    Try
                        dsRet = FillDataSetStayConnected("SaveControlQuery",
                                                         {msCurrentHandler,
                                                          sViewName,
                                                          iShared.ToString,
                                                          iDefault.ToString,
                                                          oGrid.Name,
                                                          sOwnerName,
                                                          sControlQuery})
                        If Not (dsRet Is Nothing) Then
                            If (dsRet.Tables.Count > 0) AndAlso (dsRet.Tables(0).Rows.Count > 0) Then
                                iQueryID = CInt(dsRet.Tables(0).Rows(0).Item("QueryID"))
                            End If
                            dsRet.Dispose()
                            dsRet = Nothing
                        End If
                    Catch
                        If Not (dsRet Is Nothing) Then
                            Try
                                dsRet.Dispose()
                            Catch
                            End Try
                            dsRet = Nothing
                        End If
                        iQueryID = 0
                    End Try
                End If
            Else
                ' DB mode: no query row is written; the handlers supply the sort and filter XML
                ' through the ByRef event argument.
                iQueryID = 0
                RaiseEvent GetDBSortAndFilter(sDBSortAndFilter)
            End If

            Dim iViewID As Integer
            Dim dsSave As DataSet = Nothing

            Try
                ' The handler XML must have a DBSortAndFilter root. Its content is copied into a
                ' new DBSortAndFilter element under the layout root, and SetView looks for that
                ' element when applying the view. A parse failure lands in the Catch below, and no
                ' view row is saved.
                If DBSortingAndFiltering Then
                    Dim xDocFilters As XmlDocument = New XmlDocument()
                    xDocFilters.LoadXml(sDBSortAndFilter)
                    Dim oNode1 As XmlElement = oDoc.CreateElement("DBSortAndFilter")
                    oNode1.InnerXml = xDocFilters.SelectSingleNode("DBSortAndFilter").InnerXml
                    oxRoot.AppendChild(oNode1)
                    sConfig = oDoc.OuterXml
                End If

                ' Arguments go by position: handler, view name, shared and default flags as 1 or
                ' 0, grid name, owner name, layout XML and QueryID.
                dsSave = FillDataSetStayConnected("SaveControlView",
                                                  {msCurrentHandler,
                                                   sViewName,
                                                   iShared.ToString,
                                                   iDefault.ToString,
                                                   oGrid.Name,
                                                   sOwnerName,
                                                   sConfig,
                                                   iQueryID.ToString})

                If Not (dsSave Is Nothing) Then

                    If (dsSave.Tables.Count > 0) AndAlso (dsSave.Tables(0).Rows.Count > 0) Then
                        iViewID = CInt(dsSave.Tables(0).Rows(0).Item("ViewID"))

                    End If
                    dsSave.Dispose()
                    dsSave = Nothing
                End If
            Catch
                If Not (dsSave Is Nothing) Then
                    Try
                        dsSave.Dispose()
                    Catch
                    End Try
                    dsSave = Nothing
                End If
            End Try

            'Delete the views in memory, and get the fresh list from the database

            ClearViews()
            ' ClearViews drops only this grid's list; ListViews(True) then removes the whole owner
            ' entry and fetches again, so the saved row appears in the list.
            ListViews(True)

        End If

    End Sub

    ''' <summary>
    ''' Forgets the cached view list of this grid under the current owner and unbinds lvViews. The
    ''' owner entry is left in place, or created empty, and the next ListViews call reloads this
    ''' grid from the database.
    ''' </summary>
    Public Sub ClearViews()
        Dim sOwnerName As String = OwnerName
        msOwnerName = sOwnerName
        lvViews.ItemsSource = Nothing

        If Not sOwnerName = "Unknown" Then
            Dim oOwnerView As OwnerView = Nothing

            If moOwnerViews.ContainsKey(msOwnerName) Then
                Try
                    oOwnerView = moOwnerViews(msOwnerName)
                Catch
                End Try

                If Not oOwnerView Is Nothing AndAlso oOwnerView.OwnerGrids.ContainsKey(oGrid.Name) Then
                    oOwnerView.OwnerGrids.Remove(oGrid.Name)
                End If
            Else
                oOwnerView = New OwnerView
                moOwnerViews.Add(msOwnerName, oOwnerView)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Neutralises grid-side sorting and filtering inside a layout, in place, so that in DB mode
    ''' restoring the layout does not sort or filter the grid itself. SortInfo and MRUFilters get a
    ''' value attribute of 0 and lose their children, FilterString loses its content, and
    ''' IsFilterEnabled becomes false. Missing nodes are skipped.
    ''' </summary>
    Private Sub RemoveSortingAndFilteringNodes(oRoot As XmlElement)

        Dim oxChildChild1 As XmlElement = Nothing
        Try
            oxChildChild1 = CType(oRoot.SelectSingleNode("property[@name=""$GridControl""]"), XmlElement)
        Catch
        End Try
        If Not (oxChildChild1 Is Nothing) Then

            'Delete Sorting Element
            Dim oSortInfo As XmlElement = Nothing
            Try
                oSortInfo = CType(oxChildChild1.SelectSingleNode("property[@name=""SortInfo""]"), XmlElement)
            Catch
            End Try

            If Not (oSortInfo Is Nothing) Then
                Dim oAttribute As XmlAttribute = Nothing
                Try
                    oAttribute = CType(oSortInfo.Attributes.GetNamedItem("value"), XmlAttribute)
                Catch
                End Try

                If Not (oAttribute Is Nothing) Then
                    oAttribute.Value = "0"
                End If

                ' Setting IsEmpty to True on an XmlElement removes all of its children.
                oSortInfo.IsEmpty = True
            End If

            'Delete MRUFilters Element
            Dim oMRUFilters As XmlElement = Nothing
            Try
                oMRUFilters = CType(oxChildChild1.SelectSingleNode("property[@name=""MRUFilters""]"), XmlElement)
            Catch
            End Try
            If Not (oMRUFilters Is Nothing) Then
                Dim oAttribute As XmlAttribute = Nothing
                Try
                    oAttribute = CType(oMRUFilters.Attributes.GetNamedItem("value"), XmlAttribute)
                Catch

                End Try

                If Not (oAttribute Is Nothing) Then
                    oAttribute.Value = "0"
                End If

                oMRUFilters.IsEmpty = True

            End If

            'Delete FilterString Element
            Dim oFilterString As XmlElement = Nothing

            Try
                oFilterString = CType(oxChildChild1.SelectSingleNode("property[@name=""FilterString""]"), XmlElement)
            Catch
            End Try

            If Not (oFilterString Is Nothing) Then
                oFilterString.IsEmpty = True
            End If

            'IsFilterEnabled
            Dim oIsFilterEnabled As XmlElement = Nothing

            Try
                oIsFilterEnabled = CType(oxChildChild1.SelectSingleNode("property[@name=""IsFilterEnabled""]"), XmlElement)
            Catch
            End Try

            If Not (oIsFilterEnabled Is Nothing) Then
                oIsFilterEnabled.InnerText = "false"
            End If

        End If
    End Sub

    ''' <summary>
    ''' Applies a stored view: it merges the view's QuerySettings filters into its ControlSettings
    ''' layout, stores the result in the local cache and through SaveHandlerControlSettings when it
    ''' differs, and then lets SetCurrentView restore it. Handlers first get SetDBSortAndFilter with
    ''' an empty string, so DB sorting from the previous view is reset even when this view carries
    ''' none.
    ''' </summary>
    Private Sub SetView(oView As GridViewItem)

        RaiseEvent SetDBSortAndFilter(String.Empty)

        'Store the current view for later comparison.
        Dim oDoc As XmlDocument = New XmlDocument()
        ' Unparseable or empty settings leave an empty document. With no XtraSerializer root
        ' nothing is merged or stored, but the label still changes and SetCurrentView restores
        ' whatever is cached.
        Try
            If Not String.IsNullOrEmpty(oView.ControlSettings) Then
                oDoc.LoadXml(oView.ControlSettings)
            End If

        Catch
        End Try

        Dim oFilterDoc As XmlDocument = New XmlDocument()
        Try
            If Not String.IsNullOrEmpty(oView.QuerySettings) Then
                oFilterDoc.LoadXml(oView.QuerySettings)
            End If

        Catch
        End Try

        'Get rid of the old filters and replace these in view.
        Dim oxRoot As XmlElement = Nothing
        Try
            oxRoot = CType(oDoc.SelectSingleNode("XtraSerializer"), XmlElement)
        Catch

        End Try
        Dim oxFilterRoot As XmlElement = Nothing
        Try
            oxFilterRoot = CType(oFilterDoc.SelectSingleNode("XtraSerializer"), XmlElement)
        Catch
        End Try

        ' For each of SearchString, MRUFilters, FilterString and IsFilterEnabled, the layout's own
        ' node is removed and the QuerySettings node, if any, is imported in its place. A property
        ' missing from QuerySettings therefore ends up absent; in DB mode SelectView empties
        ' QuerySettings first, so all four are dropped.
        If Not oxRoot Is Nothing Then

            Dim oSearchElement As XmlElement
            oSearchElement = CType(oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""View""]/property[@name=""SearchString""]"), XmlElement)

            If Not oSearchElement Is Nothing Then
                oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""View""]").RemoveChild(oSearchElement)
            End If

            If Not oxFilterRoot Is Nothing Then

                Dim oxFilterSearchString As XmlElement = CType(oxFilterRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""View""]/property[@name=""SearchString""]"), XmlElement)

                If Not oxFilterSearchString Is Nothing Then
                    oSearchElement = CType(oDoc.ImportNode(oxFilterSearchString, True), XmlElement)
                    oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""View""]").AppendChild(oSearchElement)
                End If
            End If

            Dim oMRUFiltersElement As XmlElement = CType(oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""MRUFilters""]"), XmlElement)

            If Not oMRUFiltersElement Is Nothing Then
                oxRoot.SelectSingleNode("property[@name=""$GridControl""]").RemoveChild(oMRUFiltersElement)
            End If

            If Not oxFilterRoot Is Nothing Then

                Dim oxFilterMRUFilters As XmlElement = CType(oxFilterRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""MRUFilters""]"), XmlElement)

                If Not oxFilterMRUFilters Is Nothing Then
                    oMRUFiltersElement = CType(oDoc.ImportNode(oxFilterMRUFilters, True), XmlElement)
                    oxRoot.SelectSingleNode("property[@name=""$GridControl""]").AppendChild(oMRUFiltersElement)
                End If
            End If

            Dim oFilterStringElement As XmlElement = CType(oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""FilterString""]"), XmlElement)
            If Not oFilterStringElement Is Nothing Then
                oxRoot.SelectSingleNode("property[@name=""$GridControl""]").RemoveChild(oFilterStringElement)
            End If

            If Not oxFilterRoot Is Nothing Then

                Dim oxFilterFilterString As XmlElement = CType(oxFilterRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""FilterString""]"), XmlElement)

                If Not oxFilterFilterString Is Nothing Then
                    oFilterStringElement = CType(oDoc.ImportNode(oxFilterFilterString, True), XmlElement)
                    oxRoot.SelectSingleNode("property[@name=""$GridControl""]").AppendChild(oFilterStringElement)
                End If

            End If

            Dim oIsFilterEnabledElement As XmlElement = CType(oxRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""IsFilterEnabled""]"), XmlElement)

            If Not oIsFilterEnabledElement Is Nothing Then
                oxRoot.SelectSingleNode("property[@name=""$GridControl""]").RemoveChild(oIsFilterEnabledElement)
            End If

            If Not oxFilterRoot Is Nothing Then


                Dim oxFilterIsFilterEnabled As XmlElement = CType(oxFilterRoot.SelectSingleNode("property[@name=""$GridControl""]/property[@name=""IsFilterEnabled""]"), XmlElement)

                If Not oxFilterIsFilterEnabled Is Nothing Then
                    oIsFilterEnabledElement = CType(oDoc.ImportNode(oxFilterIsFilterEnabled, True), XmlElement)
                    oxRoot.SelectSingleNode("property[@name=""$GridControl""]").AppendChild(oIsFilterEnabledElement)
                End If

            End If

            Dim sOwnerName As String = OwnerName

            ' The comparison skips rewriting the cache and calling SaveHandlerControlSettings when
            ' this merged layout is already the cached one.
            Dim sCurrentView As String = ViewDataHandler.GetView(sOwnerName & "_" & oGrid.Name)
            If sCurrentView <> oDoc.InnerXml Then
                ' In DB mode the grid-side sort and filter are stripped before caching, and the
                ' stored DBSortAndFilter element is handed to the handlers as its outer XML.
                If DBSortingAndFiltering Then
                    RemoveSortingAndFilteringNodes(oxRoot)

                    Dim oxSortAndFilter As XmlElement = TryCast(oxRoot.SelectSingleNode("DBSortAndFilter"), XmlElement)
                    If Not oxSortAndFilter Is Nothing Then
                        RaiseEvent SetDBSortAndFilter(oxSortAndFilter.OuterXml)
                    End If
                End If
                ViewDataHandler.SetView(sOwnerName & "_" & oGrid.Name, oDoc.InnerXml)
                ExecuteNonQueryStayConnected("SaveHandlerControlSettings",
                                                      {msCurrentHandler,
                                                       oGrid.Name,
                                                       sOwnerName,
                                                       oDoc.InnerXml})


            Else
                ' Even when the cache already matches, DB mode still hands the stored
                ' DBSortAndFilter to the handlers, since it was reset to empty on entry.
                If DBSortingAndFiltering Then
                    Dim oxSortAndFilter As XmlElement = TryCast(oxRoot.SelectSingleNode("DBSortAndFilter"), XmlElement)
                    If Not oxSortAndFilter Is Nothing Then
                        RaiseEvent SetDBSortAndFilter(oxSortAndFilter.OuterXml)
                    End If
                End If

            End If
        End If

        ' SetCurrentView may overwrite this if the layout it restores still carries an
        ' EvlavelViewName element.
        lViewName.Text = oView.View

        SetCurrentView()

    End Sub

    ''' <summary>
    ''' Restores the current layout onto the grid. It reads the layout from the local cache, or from
    ''' GetHandlerControlSettings when nothing is cached, and strips the stored view name, grid-side
    ''' filters (in DB mode) and search string. The cleaned text goes back into the cache before
    ''' being restored. A search string found in the layout is then rerun through the search timer,
    ''' so PreSearch and PostSearch fire as for a typed search.
    ''' </summary>
    Public Sub SetCurrentView()

        Dim sCurrentView As String = String.Empty
        Dim sSearchString As String = ""
        Dim sOwnerName As String = OwnerName

        sCurrentView = ViewDataHandler.GetView(sOwnerName & "_" & oGrid.Name)

        ' Falls back to the copy saved through SaveHandlerControlSettings, by SetView or by
        ' StoreCurrentView.
        If String.IsNullOrEmpty(sCurrentView) Then
            Dim ds As DataSet = Nothing

            Try
                ds = FillDataSetWithoutTransactionStayConnected("GetHandlerControlSettings",
                                                         {msCurrentHandler,
                                                          oGrid.Name,
                                                          sOwnerName})
            Catch
            End Try
            If Not (ds Is Nothing) Then
                If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    sCurrentView = ds.Tables(0).Rows(0).Item("ControlSettings").ToString
                End If


                Try
                    ds.Dispose()
                Catch
                End Try
                ds = Nothing
            End If
        End If


        ' An empty result leaves the grid and label untouched, and no PostView is raised.
        If Not sCurrentView = "" Then
            Dim oDoc As XmlDocument = New XmlDocument()
            If Not String.IsNullOrEmpty(sCurrentView) Then
                Try
                    oDoc.LoadXml(sCurrentView)
                Catch
                End Try
            End If
            'Remove View Node to Ensure Settings are Local
            Dim oxRoot As XmlElement = Nothing
            Try
                oxRoot = TryCast(oDoc.SelectSingleNode("XtraSerializer"), XmlElement)
                ' StoreCurrentView writes the view name as a EvlavelViewName element under the
                ' root. It is read back into lViewName and removed here. That way it never reaches
                ' RestoreLayoutFromStream or the local cache. If the root is missing, the
                ' exception is swallowed and the layout text is used as loaded.
                Dim oNode As XmlNode = oxRoot.SelectSingleNode("EvlavelViewName")
                If Not oNode Is Nothing Then
                    Dim oAttribute As XmlAttribute = CType(oNode.Attributes.GetNamedItem("name"), XmlAttribute)
                    lViewName.Text = oAttribute.Value
                    oxRoot.RemoveChild(oNode)
                End If
                ' In DB mode, grid-side sorting and filters in the layout are neutralised before
                ' it is restored.
                If DBSortingAndFiltering Then
                    RemoveSortingAndFilteringNodes(oxRoot)
                End If
            Catch
            End Try

            'Selecting Information to Search
            Dim oxChildChild2 As XmlNode = Nothing
            Try
                oxChildChild2 = oDoc.SelectSingleNode("XtraSerializer").SelectSingleNode("property[@name=""$GridControl""]").SelectSingleNode("property[@name=""View""]")
            Catch

            End Try

            If Not (oxChildChild2 Is Nothing) Then
                Dim oSearchString As XmlNode = Nothing
                Try
                    oSearchString = oxChildChild2.SelectSingleNode("property[@name=""SearchString""]")
                Catch ex As Exception

                End Try
                If Not oSearchString Is Nothing Then
                    ' The text is kept only when StoreSearchTextWithView is set; the node is
                    ' removed either way.
                    If mbStoreSearchTextWithView Then
                        sSearchString = oSearchString.InnerText
                    End If
                    oxChildChild2.RemoveChild(oSearchString)
                    'Remove the search string from the child node. This seems to need to be done before
                    'the view has been restored. Don't know why. The current search string is added to the
                    'view after it has been restored.
                End If

            End If

            ' The cleaned text replaces the cache entry, so later SetView comparisons see the
            ' layout without a view name or search string.
            sCurrentView = oDoc.InnerXml

            ViewDataHandler.SetView(sOwnerName & "_" & oGrid.Name, sCurrentView)

            ' Saves the caller's blocking state so that each suppression below restores it, rather
            ' than setting it to False.
            Dim bIsFilterChangedBlocked As Boolean = DoNotRaiseFilterChanged
            Dim oStream As System.IO.MemoryStream
            oStream = New MemoryStream

            ' AutoFlush pushes the written UTF-8 bytes into the memory stream before it is rewound
            ' for RestoreLayoutFromStream.
            Dim osw As StreamWriter = New StreamWriter(oStream, System.Text.Encoding.UTF8)
            osw.AutoFlush = True

            osw.Write(sCurrentView)
            oStream.Flush()
            oStream.Seek(0, SeekOrigin.Begin)

            'Block the firing of the FilterChanged event
            DoNotRaiseFilterChanged = True

            'Set the search bar back to null
            oGrid.View.SearchString = ""
            ' FilterChanged events raised while the layout is restored are not relayed, because
            ' the flag is set.
            oGrid.RestoreLayoutFromStream(oStream)
            DoNotRaiseFilterChanged = bIsFilterChangedBlocked

            osw.Dispose()
            oStream.Dispose()
            oStream = Nothing

            If Not String.IsNullOrEmpty(sSearchString) Then
                'Set the search string to the previous user search
                DoNotRaiseFilterChanged = True
                oGrid.View.SearchString = sSearchString
                DoNotRaiseFilterChanged = bIsFilterChangedBlocked
            End If

            'Check if the restored search text is the advanced search marker and if so clear it
            If oGrid.View.SearchString = "***AdvancedSearch***" Then
                DoNotRaiseFilterChanged = True
                oGrid.View.SearchString = ""
                DoNotRaiseFilterChanged = bIsFilterChangedBlocked

                ' Setting txtSearch.Text fires TextChanged, which records the text and may start
                ' the 1000 ms timer; the block below replaces that timer.
                txtSearch.Text = ""

            Else

                txtSearch.Text = oGrid.View.SearchString
            End If

            Try

                Dim bSearchChanged = False


                ' Moves a restored search out of the grid into msCurrentSearch and clears the
                ' grid, and a 1 ms timer then reapplies it through mdtGridSearch_Tick. Example: a
                ' cached layout holding search text ab restores; the grid search is cleared, and
                ' on the next tick SearchString is set back to ab between PreSearch and
                ' PostSearch.
                If Not oGrid.View.SearchString = "" Then
                    'REMOVE ANY PREVIOUS SEARCH TEXT SO THAT IT ISNT STUCK WITH US
                    msCurrentSearch = oGrid.View.SearchString


                    DoNotRaiseFilterChanged = True
                    oGrid.View.SearchString = ""
                    DoNotRaiseFilterChanged = bIsFilterChangedBlocked
                    bSearchChanged = True
                End If

                ' Stopping any running timer first discards the one TextChanged may have started
                ' above, so only this short one fires.
                If bSearchChanged Then

                    'Now do the quick search calculations
                    If Not (mdtGridSearch Is Nothing) Then
                        mdtGridSearch.Enabled = False
                        mdtGridSearch.Stop()
                        mdtGridSearch = Nothing
                    End If
                    mdtGridSearch = New Forms.Timer
                    mdtGridSearch.Interval = 1
                    mdtGridSearch.Start()
                End If


            Catch
            End Try


            'raise an event here to say the view set has completed (used to fill the saved filter icon)
            RaiseEvent PostView()
        End If
    End Sub

    ''' <summary>
    ''' Closes the view popup after the mouse has stayed off it for 500 ms, and clears moPopupOwner,
    ''' which unhooks the window's MouseMove handler until the popup is hovered again.
    ''' </summary>
    Private Sub mdtClosePopups_Tick(sender As Object, e As EventArgs) Handles mdtClosePopups.Tick
        mdtClosePopups.Enabled = False
        mdtClosePopups.Stop()
        mdtClosePopups = Nothing

        If gViewOptionsLayout.IsOpen Then
            gViewOptionsLayout.IsOpen = False
        End If
        moPopupOwner = Nothing
    End Sub

    ''' <summary>
    ''' Applies the pending search once; the timer is stopped and dropped first, so it never
    ''' repeats.
    ''' </summary>
    Private Sub mdtGridSearch_Tick(sender As Object, e As EventArgs) Handles mdtGridSearch.Tick
        mdtGridSearch.Stop()
        mdtGridSearch.Enabled = False
        mdtGridSearch = Nothing

        ' An owner UserControl that is not Visible defers the search: the method returns before
        ' reading msCurrentSearch, so the pending text stays until a later timer fires while the
        ' owner is visible.
        If Not (oOwner Is Nothing) Then
            Try
                If TypeOf oOwner Is UserControl Then
                    If CType(oOwner, UserControl).Visibility <> Visibility.Visible Then
                        Return
                    End If
                End If
            Catch
            End Try
        End If

        Try
            ' Taking and clearing msCurrentSearch means a second tick without new input finds it
            ' empty and returns.
            Dim sSearch = msCurrentSearch

            msCurrentSearch = ""
            If sSearch = "" Then
                Return
            End If

            If sSearch = "***NULL***" Then sSearch = ""

            ' With DBSearch set, the grid's SearchString is not touched and PreSearch is not
            ' raised; only PostSearch fires.
            If Not DBSearch Then
                RaiseEvent PreSearch()
                Dim OldValue As Boolean = DoNotRaiseFilterChanged
                DoNotRaiseFilterChanged = True
                If EmptySearch Then
                    oGrid.View.SearchString = ""
                Else
                    oGrid.View.SearchString = sSearch
                End If
                DoNotRaiseFilterChanged = OldValue

            End If

            RaiseEvent PostSearch()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Saves the grid's current layout to the database through SaveHandlerControlSettings, with the
    ''' shown view name embedded as an EvlavelViewName element; the local cache is not updated.
    ''' SetCurrentView reads that element back when it falls back to the database copy. Any failure,
    ''' including a layout without an XtraSerializer root, is swallowed and nothing is saved.
    ''' </summary>
    Public Sub StoreCurrentView()
        'Store the view to the DB
        Try
            Dim oStream As System.IO.MemoryStream
            oStream = New MemoryStream

            oGrid.SaveLayoutToStream(oStream)

            oStream.Position = 0
            Dim sr As StreamReader = New StreamReader(oStream)
            Dim sContent = sr.ReadToEnd()
            sr.Dispose()
            oStream.Dispose()
            oStream = Nothing

            'Get the current view settings as string
            Dim oDoc As XmlDocument = New XmlDocument()
            If Not String.IsNullOrEmpty(sContent) Then
                Try
                    oDoc.LoadXml(sContent)
                Catch
                End Try
            End If

            Dim oxRoot As XmlElement = Nothing
            Try
                oxRoot = CType(oDoc.SelectSingleNode("XtraSerializer"), XmlElement)

            Catch
            End Try

            Dim oNode As XmlNode = oDoc.CreateElement("EvlavelViewName")
            oxRoot.AppendChild(oNode)

            Dim oAttrib As XmlAttribute = oDoc.CreateAttribute("name")
            oAttrib.Value = lViewName.Text
            oNode.Attributes.SetNamedItem(oAttrib)

            sContent = oDoc.InnerXml

            Dim sOwnerName As String = OwnerName

            ExecuteNonQueryStayConnected("SaveHandlerControlSettings",
                                                  {msCurrentHandler,
                                                   oGrid.Name,
                                                   sOwnerName,
                                                   sContent})
        Catch
        End Try


    End Sub

    Private Sub iClearSearch_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles iClearSearch.MouseUp
        ' Emptying the box raises TextChanged, which stores ***NULL***. In Enter mode that handler
        ' starts no timer, so one is started here at 10 ms to clear the grid search without
        ' waiting for Enter.
        txtSearch.Text = ""
        If Not ClosingDown AndAlso UseEnterInSearches Then
            If Not (mGrid Is Nothing) Then
                If Not (mdtGridSearch Is Nothing) Then
                    mdtGridSearch.Enabled = False
                    mdtGridSearch.Stop()
                    mdtGridSearch = Nothing
                End If
                mdtGridSearch = New Forms.Timer
                mdtGridSearch.Interval = 10
                mdtGridSearch.Start()
            End If
        End If

    End Sub

    Private Sub lvViews_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles lvViews.ContextMenuOpening
        'Get the selected row and if it is null then don't act on it.

        Dim viewitem As GridViewItem = Nothing
        Try
            ' OriginalSource is read late-bound; a source without a DataContext throws and leaves
            ' viewitem Nothing.
            viewitem = TryCast(e.OriginalSource.DataContext, GridViewItem)
        Catch
        End Try

        ' A right-click on empty list space clears the selection, prepares txtViewName for a new
        ' view and hides the item actions.
        If viewitem Is Nothing Then
            lvViews.SelectedItem = Nothing
            txtViewName.Text = "New View"
            cmDelete.Visibility = Visibility.Collapsed
            cmYourDefault.Visibility = Visibility.Collapsed
            cmAllDefault.Visibility = Visibility.Collapsed
            cmExport.Visibility = Visibility.Collapsed

            Return
        Else
            ' Delete is offered for private views. For shared views, and for the all-users
            ' default, visibility is taken straight from KHSkin.IsSupervisor, which is itself a
            ' Visibility value.
            If viewitem.IsShared Then
                cmDelete.Visibility = KHSkin.IsSupervisor
            Else
                cmDelete.Visibility = Visibility.Visible
            End If
            cmYourDefault.Visibility = Visibility.Visible
            cmExport.Visibility = Visibility.Visible
            cmAllDefault.Visibility = KHSkin.IsSupervisor
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking an item only closes the popup; the view itself was already applied when the
    ''' click changed the selection.
    ''' </summary>
    Private Sub lvViews_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvViews.MouseDoubleClick
        Dim viewitem As GridViewItem = Nothing
        Try
            viewitem = TryCast(e.OriginalSource.DataContext, GridViewItem)
        Catch
        End Try

        If viewitem IsNot Nothing Then
            moPopupOwner = Nothing
            gViewOptionsLayout.IsOpen = False
        End If

    End Sub

    Private Sub lvViews_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lvViews.SelectionChanged
        SelectView(False)
    End Sub

    ''' <summary>
    ''' Applies the list selection. bForced, used by cmAdd, skips applying and only fills the edit
    ''' fields. Without it nothing happens when the item's name already equals txtViewName, so a
    ''' selection made by SetViewSelection does not reapply the view just typed or shown.
    ''' </summary>
    Private Sub SelectView(bForced As Boolean)

        If lvViews.SelectedIndex < 0 Then Exit Sub

        Dim oGridViewItem As GridViewItem = Nothing

        Try
            oGridViewItem = CType(lvViews.SelectedItem, GridViewItem)
        Catch
        End Try


        If oGridViewItem IsNot Nothing Then
            ' This equality is case-sensitive, while SetViewSelection matches ignoring case.
            ' Example: typing standard view selects Standard View; the names differ here, so the
            ' view is applied and txtViewName is rewritten to Standard View.
            If bForced OrElse Not oGridViewItem.View = txtViewName.Text Then

                ' Pending searches and popup closes are cancelled, so they cannot fire during the
                ' switch to another view.
                If Not mdtGridSearch Is Nothing Then
                    mdtGridSearch.Enabled = False
                    mdtGridSearch.Stop()
                    mdtGridSearch = Nothing
                End If
                If Not mdtClosePopups Is Nothing Then
                    mdtClosePopups.Enabled = False
                    mdtClosePopups.Stop()
                    mdtClosePopups = Nothing
                End If


                If Not bForced Then

                    ' In DB mode the item's QuerySettings are cleared on the cached item before
                    ' applying, so SetView drops every grid-side filter from the layout;
                    ' ResetDBSortAndFilter then follows.
                    If DBSortingAndFiltering Then oGridViewItem.QuerySettings = String.Empty
                    SetView(oGridViewItem)
                    mbLoading = True
                    txtViewName.Text = oGridViewItem.View

                    mbLoading = False
                    If DBSortingAndFiltering Then
                        RaiseEvent ResetDBSortAndFilter()
                    End If
                End If

                If gEdit.Visibility = Visibility.Visible Then
                    mbLoading = True
                    txtViewName.Text = oGridViewItem.View
                    cbDefault.IsChecked = oGridViewItem.IsDefault
                    cbShared.IsChecked = oGridViewItem.IsShared
                    mbLoading = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the edit panel with all three columns (544 + 50 + 50 = 644) and copies the selected
    ''' item's name and flags into it without applying the view.
    ''' </summary>
    Private Sub cmAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmAdd.Click
        gEdit.Visibility = Visibility.Visible
        gcName.Width = 544
        gcDefault.Width = 50
        gcShared.Width = 50
        SelectView(True)
    End Sub

    ''' <summary>
    ''' Applies the selected view, then saves the grid's resulting layout under the same name as a
    ''' private default (shared 0, default 1); timers are cancelled and the popup closes first.
    ''' </summary>
    Private Sub cmYourDefault_Click(sender As Object, e As RoutedEventArgs) Handles cmYourDefault.Click
        Dim oGridViewItem As GridViewItem = Nothing

        Try
            oGridViewItem = TryCast(lvViews.SelectedItem, GridViewItem)
        Catch
        End Try


        If oGridViewItem IsNot Nothing Then
            If Not mdtGridSearch Is Nothing Then
                mdtGridSearch.Enabled = False
                mdtGridSearch.Stop()
                mdtGridSearch = Nothing
            End If
            If Not mdtClosePopups Is Nothing Then
                mdtClosePopups.Enabled = False
                mdtClosePopups.Stop()
                mdtClosePopups = Nothing
            End If
            moPopupOwner = Nothing
            gViewOptionsLayout.IsOpen = False

            SetView(oGridViewItem)
            SaveView(oGridViewItem.View, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Same as cmYourDefault_Click, except the layout is saved as a shared default (shared 1,
    ''' default 1).
    ''' </summary>
    Private Sub cmAllDefault_Click(sender As Object, e As RoutedEventArgs) Handles cmAllDefault.Click
        Dim oGridViewItem As GridViewItem = Nothing

        Try
            oGridViewItem = TryCast(lvViews.SelectedItem, GridViewItem)
        Catch
        End Try


        If oGridViewItem IsNot Nothing Then
            If Not mdtGridSearch Is Nothing Then
                mdtGridSearch.Enabled = False
                mdtGridSearch.Stop()
                mdtGridSearch = Nothing
            End If
            If Not mdtClosePopups Is Nothing Then
                mdtClosePopups.Enabled = False
                mdtClosePopups.Stop()
                mdtClosePopups = Nothing
            End If
            moPopupOwner = Nothing
            gViewOptionsLayout.IsOpen = False

            SetView(oGridViewItem)
            SaveView(oGridViewItem.View, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row by its id. SetDefaultView then applies a view, and ReloadLists fetches the
    ''' list from the database again and reapplies the view by the name now in lViewName.
    ''' </summary>
    Private Sub cmDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmDelete.Click
        Dim oGridViewItem As GridViewItem = Nothing

        Try
            oGridViewItem = TryCast(lvViews.SelectedItem, GridViewItem)
        Catch
        End Try


        If oGridViewItem IsNot Nothing Then

            ExecuteNonQueryStayConnected("DeleteControlView",
                                         {oGridViewItem.id.ToString})
            mlViews = Nothing
            SetDefaultView()
            gViewOptionsLayout.IsOpen = False

            ReloadLists()
        End If
    End Sub

    Private Sub txtViewName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtViewName.TextChanged
        ' Ignored while code fills the field, so only user typing updates the selection.
        If mbLoading Then Return
        SetViewSelection()
    End Sub

    ''' <summary>
    ''' Keeps the save button in step with txtViewName. It reads Add unless the typed name matches a
    ''' listed view, ignoring case and surrounding spaces; then that view is selected and shown in
    ''' lViewName, and the button reads Change. A shared match disables the button for
    ''' non-supervisors and shows btnSaveView_Disabled. Selecting raises SelectionChanged, so
    ''' SelectView runs too.
    ''' </summary>
    Private Sub SetViewSelection()
        If Not btnSaveView Is Nothing Then
            btnSaveView.Content = ResCode.GetResourceString("AddView")
            btnSaveView.ToolTip = ResCode.GetResourceString("AddViewTooltip")
            btnSaveView.IsEnabled = True
            btnSaveView_Disabled.Visibility = Visibility.Hidden
            If Not lvViews.ItemsSource Is Nothing Then
                For Each oGridViewItem As GridViewItem In lvViews.ItemsSource
                    If oGridViewItem.View.Trim().ToLower = txtViewName.Text.Trim().ToLower Then
                        lvViews.SelectedItem = oGridViewItem
                        lViewName.Text = oGridViewItem.View
                        btnSaveView.Content = ResCode.GetResourceString("ChangeView")
                        btnSaveView.ToolTip = ResCode.GetResourceString("ChangeViewTooltip")
                        If oGridViewItem.IsShared AndAlso KHSkin.IsSupervisor <> Visibility.Visible Then
                            btnSaveView.IsEnabled = False
                            btnSaveView_Disabled.Visibility = Visibility.Visible
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub iCancel_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles iCancel.MouseUp
        ' Returns to name-only mode, with the same widths the popup opens with.
        gEdit.Visibility = Visibility.Collapsed
        gcDefault.Width = 0
        gcShared.Width = 0
        gcName.Width = 644
    End Sub

    ''' <summary>
    ''' Toggling Default or Shared reruns SetViewSelection, which resets the button state from the
    ''' typed name.
    ''' </summary>
    Private Sub ChangeViewSettings(sender As Object, e As RoutedEventArgs) Handles cbDefault.Checked, cbDefault.Unchecked, cbShared.Checked, cbShared.Unchecked
        If mbLoading Then Return
        SetViewSelection()
    End Sub

    ''' <summary>
    ''' Exports the selected view as a one-row ControlViews table. The columns are filled as
    ''' written: ControlSettings receives the item's QuerySettings and ControlViews its
    ''' ControlSettings, while Default and QueryID are 0 and SharedView is True.
    ''' </summary>
    Private Sub cmExport_Click(sender As Object, e As RoutedEventArgs) Handles cmExport.Click

        Dim sOwnerName As String = OwnerName
        Dim oGridViewItem As GridViewItem = Nothing

        Try
            oGridViewItem = TryCast(lvViews.SelectedItem, GridViewItem)
        Catch
        End Try

        If Not oGridViewItem Is Nothing Then
            ' Creating a Datatable.
            Dim dtCItem As DataTable = New DataTable()

            ' Set the table name.
            dtCItem.TableName = "ControlViews"

            dtCItem.Columns.Add("id", GetType(Integer))
            dtCItem.Columns.Add("Handler")
            dtCItem.Columns.Add("View")
            dtCItem.Columns.Add("ControlName")
            dtCItem.Columns.Add("OwnerName")
            dtCItem.Columns.Add("Default", GetType(Integer))
            dtCItem.Columns.Add("ControlSettings")
            dtCItem.Columns.Add("QueryID", GetType(Integer))
            dtCItem.Columns.Add("ControlViews")
            dtCItem.Columns.Add("Selection", GetType(Boolean))
            dtCItem.Columns.Add("Status")
            dtCItem.Columns.Add("SharedView", GetType(Boolean))

            Dim rowCItem As DataRow
            rowCItem = dtCItem.NewRow()

            rowCItem("id") = oGridViewItem.id.ToString
            rowCItem("Handler") = msCurrentHandler
            rowCItem("View") = oGridViewItem.View
            rowCItem("ControlName") = oGrid.Name
            rowCItem("OwnerName") = sOwnerName
            rowCItem("Default") = 0
            rowCItem("ControlSettings") = oGridViewItem.QuerySettings
            rowCItem("QueryID") = 0
            rowCItem("ControlViews") = oGridViewItem.ControlSettings
            rowCItem("Selection") = True
            rowCItem("Status") = "Success"
            rowCItem("SharedView") = True

            ' Inserting the new row in the datatable
            dtCItem.Rows.Add(rowCItem)

            If dtCItem.Rows.Count > 0 Then
                ExportView(dtCItem)
            Else
                Dim buttons As New System.Collections.Generic.List(Of String)
                buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Dim iChoice1 As Integer = ShowMessage(Window.GetWindow(Me),
                              ResCode.GetResourceString("NoRecordSelected"),
                              ResCode.GetResourceString("ExportViews"),
                              MessageDialog.IconType.Exclamation, buttons, Nothing, 1)

            End If
        End If

    End Sub

    ''' <summary>
    ''' ShowDialog returns a nullable Boolean, so only an explicit True writes the file. WriteSchema
    ''' embeds the table schema so the column types are kept in the file, and the table is renamed
    ''' ControlViews whatever the caller called it.
    ''' </summary>
    Public Sub ExportView(DtExportRow As DataTable)
        'Create new SaveFileDialog
        Dim dlg As New Microsoft.Win32.SaveFileDialog
        dlg.FileName = ""
        dlg.DefaultExt = ".xml"
        dlg.Filter = "XML documents (.xml)|*.xml"

        'Display SaveFileDialog
        Dim result? As Boolean = dlg.ShowDialog(Window.GetWindow(Me))
        'Save document
        If result = True Then

            Dim sFileName = dlg.FileName
            'Export the datatable to xml
            If DtExportRow.Rows.Count > 0 Then
                DtExportRow.TableName = "ControlViews"
                DtExportRow.WriteXml(sFileName, XmlWriteMode.WriteSchema)
            End If
        End If
    End Sub

    Private Sub chkOption_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkOption.Checked
        ' The field is refreshed from the checkbox so that IsOptionChecked reports a click as well
        ' as a programmatic set; the original sender and arguments are passed on.
        Me.mIsOptionChecked = Me.chkOption.IsChecked.Value
        RaiseEvent OptionChecked(sender, e)
    End Sub
    Private Sub chkOption_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkOption.Unchecked
        Me.mIsOptionChecked = Me.chkOption.IsChecked.Value
        RaiseEvent OptionUnchecked(sender, e)
    End Sub

    Private Sub btnAdvanced_Click(sender As Object, e As RoutedEventArgs) Handles btnAdvanced.Click
        ' Blocks reopening within 2 seconds of the last close. Example: if the popup closed at
        ' time t and the button is clicked 0.3 s later, DateDiff gives 0 and nothing opens; a
        ' click 3 s after t opens it and raises ShowAdvancedPopup first.
        If mdLastTimeAdvancedShown = Date.MinValue OrElse DateDiff(DateInterval.Second, mdLastTimeAdvancedShown, Date.Now()) >= 2 Then
            RaiseEvent ShowAdvancedPopup()
            gAdvanced.IsOpen = True
        End If
    End Sub

    Private Sub iRefresh_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles iRefresh.MouseUp
        RaiseEvent RefreshButton()
    End Sub

    Private Sub mGrid_FilterChanged(sender As Object, e As RoutedEventArgs) Handles mGrid.FilterChanged
        ' Relays the grid's FilterChanged unless the bar itself is changing the search or
        ' restoring a layout.
        If Not DoNotRaiseFilterChanged Then
            RaiseEvent FilterChanged()
        End If
    End Sub

    Private Sub gSearchGrid_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gSearchGrid.MouseEnter
        StopGrabbing()
    End Sub

    Private Sub gPinView_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gPinView.MouseLeftButtonUp
        ' The Pinned setter swaps the pin images; PinChanged then lets the host react.
        Pinned = Not Pinned
        RaiseEvent PinChanged()
    End Sub

    Private Sub gAdvanced_Closed(sender As System.Object, e As System.EventArgs) Handles gAdvanced.Closed
        'Need to store the time last popup was closed to prevent it being showing straight away if the user clicked the 
        'button again when it closed
        mdLastTimeAdvancedShown = DateTime.Now()
    End Sub

    Private Sub GridSearchControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Removing first keeps a single attachment when the constructor has already added it.
        RemoveHandler ViewMaintenanceDialog.ReloadLists, AddressOf ReloadLists
        AddHandler ViewMaintenanceDialog.ReloadLists, AddressOf ReloadLists
    End Sub

    Private Sub GridSearchControl_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        ' Detached while unloaded, so reload requests from the view maintenance dialog stop
        ' reaching this control until Loaded attaches the handler again.
        RemoveHandler ViewMaintenanceDialog.ReloadLists, AddressOf ReloadLists
    End Sub
End Class
