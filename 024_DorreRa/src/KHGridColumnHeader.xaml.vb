' Draws a WPF grid column header with a caption, an optional icon, sort arrows and a filter icon,
' and turns clicks into either a sort request or a filter prompt chosen by PromptType. Each
' dependency property's change callback copies the new value into a private field and updates the
' named header elements. The matching CLR property writes the same field directly and raises
' PropertyChanged, and the getters read only the field. A click away from the filter icon raises
' Sort. A click on it opens one of four things: a date range prompt, an embedded popup wired back
' through Filter_GetFilter, Filter_SetFilter and Filter_Refresh, a modal dialog, or the host's
' GetFilter handler. Setting HeaderName raises the shared RegisterMe event with the current
' OwnerGrid, so OwnerGrid has to be set first for the registration to carry it.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Keeps one header's state in private fields fed from dependency properties or from code; the host
''' works with it through its instance events to sort, clear and reapply the single Filter string.
''' </summary>
Public Class FilterColumnHeaderControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Popup filter editors, one field per PromptType that uses an embedded popup. Each stays
    ''' Nothing until the first prompt of its kind in DoSort, is then created once, wired to this
    ''' control, added to row 1 of gKHGCHBody, and reused on later clicks.
    ''' </summary>
    Private moFilterCompletion As FilterCompletion
    Private moFilterActionType As FilterActionType
    Private moFilterFlag As FilterFlag
    Private moFilterAttachments As FilterAttachments
    Private moFilterHighlighteds As FilterHighlighteds
    Private moFilterPriority As FilterPriority
    Private moFilterDelegationStatus As FilterDelegationStatus
    Private moFilterDocumentType As FilterDocumentType
    Private moFilterFolderSetting As FilterFoldersetting

#Region "Events enums and delegates"
    ''' <summary>
    ''' None hides both sort arrows, while Up and Down each show exactly one arrow, as applied by
    ''' OnSortOrderPropertyChanged and the SortOrder setter.
    ''' </summary>
    Public Enum SortOrderValue
        None
        Up
        Down
    End Enum

    ''' <summary>
    ''' Selects what DoSort opens when the filter icon is clicked: DateRange uses ucDateRange,
    ''' several values open a lazily created popup, several open a modal dialog, and Other leaves
    ''' the prompt to the host through GetFilter. DoSort has a case for every value listed here.
    ''' </summary>
    Public Enum PromptTypeValue
        DateRange

        DiaryStatus
        ActionType
        DelegationStatus
        Priority
        Highlighted
        Flag
        Handler
        Team
        Attachments
        Workflow

        DocumentType
        DocumentClass
        FolderSetting
        Source
        Precedent

        Other
    End Enum

    ''' <summary>
    ''' Shared, so a single subscriber hears every header instance. It is raised from
    ''' OnHeaderNamePropertyChanged with whatever OwnerGrid holds at that moment, which lets a grid
    ''' collect the headers that name it.
    ''' </summary>
    Public Delegate Sub RegisterMeEventHandler(ByVal sOwnerGrid As String, ByVal oMe As FilterColumnHeaderControl)
    Public Shared Event RegisterMe As RegisterMeEventHandler
    ''' <summary>
    ''' Raised from the clear-filter menu item. This control does not clear its own Filter when
    ''' raising it, so the handler has to set Filter to String.Empty if the filter should go.
    ''' </summary>
    Public Delegate Sub ClearFilterEventHandler(ByVal oMe As FilterColumnHeaderControl)
    Public Event ClearFilter As ClearFilterEventHandler
    Public Delegate Sub ClearAllFiltersEventHandler()
    Public Event ClearAllFilters As ClearAllFiltersEventHandler
    ''' <summary>
    ''' Raised only for PromptTypeValue.Other. It passes this control so the handler can read and
    ''' set its properties.
    ''' </summary>
    Public Delegate Sub GetFilterEventHandler(ByVal oMe As FilterColumnHeaderControl)
    Public Event GetFilter As GetFilterEventHandler
    ''' <summary>
    ''' Raised when a click lands outside the filter icon. DoSort never changes SortOrder itself, so
    ''' the handler decides the new order and sets it.
    ''' </summary>
    Public Delegate Sub SortEventHandler(ByVal oMe As FilterColumnHeaderControl)
    Public Event Sort As SortEventHandler
    ''' <summary>
    ''' Raised after a date range change, after an accepted dialog, or when a popup raises its own
    ''' Refresh, once Filter already holds the value to reapply.
    ''' </summary>
    Public Delegate Sub RefreshEventHandler()
    Public Event Refresh As RefreshEventHandler
#End Region

#Region "Dependency properties"
    ''' <summary>
    ''' FilterNode names the root element of a date range filter and is handed to each popup when
    ''' the popup is created. Its callback only copies the value into msFilterNode.
    ''' </summary>
    Public Shared ReadOnly FilterNodeProperty As DependencyProperty =
        DependencyProperty.Register("FilterNode",
                                    GetType(String),
                                    GetType(FilterColumnHeaderControl),
                                    New PropertyMetadata(String.Empty, AddressOf OnFilterNodePropertyChanged))

    Public Shared ReadOnly OwnerGridProperty As DependencyProperty =
        DependencyProperty.Register("OwnerGrid",
                                    GetType(String),
                                    GetType(FilterColumnHeaderControl),
                                    New PropertyMetadata(String.Empty, AddressOf OnOwnerGridPropertyChanged))
    ''' <summary>
    ''' The CLR properties read backing fields such as this one and never call GetValue. The field
    ''' therefore holds whichever write came last: a binding through the callback, or code through
    ''' the setter, which leaves the dependency property value untouched.
    ''' </summary>
    Private msOwnerGrid As String = String.Empty

    Public Shared ReadOnly HeaderProperty As DependencyProperty =
        DependencyProperty.Register("Header",
                                    GetType(String), 'Dependency Property Type
                                    GetType(FilterColumnHeaderControl), 'Owner Type
                                    New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnHeaderPropertyChanged)))
    Private msHeader As String = String.Empty
    ''' <summary>
    ''' Changing HeaderName through this dependency property is what triggers registration through
    ''' RegisterMe.
    ''' </summary>
    Public Shared ReadOnly HeaderNameProperty As DependencyProperty =
        DependencyProperty.Register("HeaderName",
                                    GetType(String), 'Dependency Property Type
                                    GetType(FilterColumnHeaderControl), 'Owner Type
                                    New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnHeaderNamePropertyChanged)))
    Private msHeaderName As String = String.Empty

    ''' <summary>
    ''' Filter is the one string the whole control edits. It holds XML from GetDateRange for
    ''' DateRange, the dialog result for dialog prompts, or whatever popups and the host set. An
    ''' empty value means no filter and hides the filter icon.
    ''' </summary>
    Public Shared ReadOnly FilterProperty As DependencyProperty =
        DependencyProperty.Register("Filter",
                                    GetType(String), 'Dependency Property Type
                                    GetType(FilterColumnHeaderControl), 'Owner Type
                                    New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnFilterPropertyChanged)))
    Private msFilter As String = String.Empty

    Public Shared ReadOnly SortOrderProperty As DependencyProperty =
        DependencyProperty.Register("SortOrder",
                                    GetType(SortOrderValue), 'Dependency Property Type
                                    GetType(FilterColumnHeaderControl), 'Owner Type
                                    New PropertyMetadata(SortOrderValue.None, New PropertyChangedCallback(AddressOf OnSortOrderPropertyChanged)))
    Private mnSortOrder As SortOrderValue = SortOrderValue.None

    ''' <summary>
    ''' Defaults to Other, so a header that never sets PromptType raises GetFilter instead of
    ''' opening any built-in prompt.
    ''' </summary>
    Public Shared ReadOnly PromptTypeProperty As DependencyProperty =
        DependencyProperty.Register("PromptType",
                                    GetType(PromptTypeValue), 'Dependency Property Type
                                    GetType(FilterColumnHeaderControl), 'Owner Type
                                    New PropertyMetadata(PromptTypeValue.Other, New PropertyChangedCallback(AddressOf OnPromptTypePropertyChanged)))
    Private mnPromptType As PromptTypeValue = PromptTypeValue.Other

    ''' <summary>
    ''' Defaults to True, so the dialogs receive "Diary" and the current matter code unless this is
    ''' set to False.
    ''' </summary>
    Public Shared ReadOnly CurrentMatterOnlyProperty As DependencyProperty =
        DependencyProperty.Register("CurrentMatterOnly",
                                    GetType(Boolean), 'Dependency Property Type
                                    GetType(FilterColumnHeaderControl), 'Owner Type
                                    New PropertyMetadata(True, New PropertyChangedCallback(AddressOf OnCurrentMatterOnlyPropertyChanged)))
    Private mbCurrentMatterOnly As Boolean = True

    Public Shared ReadOnly HeaderIconProperty As DependencyProperty =
    DependencyProperty.Register("HeaderIcon",
                                GetType(ImageSource),
                                GetType(FilterColumnHeaderControl),
                                New PropertyMetadata(Nothing, AddressOf OnHeaderIconPropertyChanged))
    Private moHeaderIcon As ImageSource = Nothing

    ''' <summary>
    ''' Each static change callback casts the DependencyObject back to this control and forwards to
    ''' an overridable instance method, so a subclass can extend its reaction to the property.
    ''' </summary>
    Private Shared Sub OnHeaderIconPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnHeaderIconPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' TryCast turns a value that is not an ImageSource into Nothing, which then hides the image
    ''' area just as clearing the icon would. Hidden, unlike Collapsed, keeps the image's space in
    ''' the layout.
    ''' </summary>
    Protected Overridable Sub OnHeaderIconPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        Try
            If e.NewValue Is Nothing Then
                moHeaderIcon = Nothing
            Else
                moHeaderIcon = TryCast(e.NewValue, ImageSource)
            End If
        Catch
        End Try

        ' The named elements are checked for Nothing so the callback can run even if it fires
        ' before the XAML elements have been assigned.
        If imgColumnImage IsNot Nothing Then
            imgColumnImage.Source = moHeaderIcon
        End If

        If gColumnImage IsNot Nothing Then
            If moHeaderIcon Is Nothing Then
                gColumnImage.Visibility = Visibility.Hidden
            Else
                gColumnImage.Visibility = Visibility.Visible
            End If
        End If
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' The code path for the icon: it applies the same image and visibility rules as the callback,
    ''' then raises PropertyChanged, without writing the dependency property.
    ''' </summary>
    Public Property HeaderIcon As ImageSource
        Get
            Return moHeaderIcon
        End Get
        Set(value As ImageSource)
            moHeaderIcon = value

            If imgColumnImage IsNot Nothing Then
                imgColumnImage.Source = moHeaderIcon
            End If

            If gColumnImage IsNot Nothing Then
                If moHeaderIcon Is Nothing Then
                    gColumnImage.Visibility = Visibility.Hidden
                Else
                    gColumnImage.Visibility = Visibility.Visible
                End If
            End If

            NotifyPropertyChanged("HeaderIcon")
        End Set
    End Property

    Public Property FilterNode As String
        Get
            Return msFilterNode
        End Get
        Set(ByVal value As String)
            ' A popup keeps the FilterNode it was given when it was created, so changing
            ' FilterNode afterwards does not reach a popup that already exists.
            msFilterNode = value
            NotifyPropertyChanged("FilterNode")
        End Set
    End Property

    Private msFilterNode As String = String.Empty
    Private Shared Sub OnFilterNodePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnFilterNodePropertyChanged(e)
    End Sub

    Protected Overridable Sub OnFilterNodePropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' ToString is applied to the new value directly, so the property has to hold a string
        ' rather than Nothing when it changes.
        msFilterNode = e.NewValue.ToString
    End Sub

    Private Shared Sub OnOwnerGridPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnOwnerGridPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnOwnerGridPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        msOwnerGrid = e.NewValue.ToString
    End Sub

    Public Property OwnerGrid As String
        Get
            Return msOwnerGrid
        End Get
        Set(ByVal value As String)
            msOwnerGrid = value
            NotifyPropertyChanged("OwnerGrid")
        End Set
    End Property

    Private Shared Sub OnHeaderNamePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnHeaderNamePropertyChanged(e)
    End Sub

    ''' <summary>
    ''' TryCast leaves a Nothing value as Nothing instead of throwing. OwnerGrid has to be set
    ''' before this runs, or RegisterMe carries String.Empty, the initial value of msOwnerGrid.
    ''' </summary>
    Protected Overridable Sub OnHeaderNamePropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        msHeaderName = TryCast(e.NewValue, String)
        RaiseEvent RegisterMe(msOwnerGrid, Me)
    End Sub

    Public Property HeaderName As String
        Get
            Return msHeaderName
        End Get
        Set(ByVal value As String)
            ' Setting HeaderName from code stores the name but does not raise RegisterMe, because
            ' only the dependency property callback does that.
            msHeaderName = value
            NotifyPropertyChanged("HeaderName")
        End Set
    End Property

    Private Shared Sub OnHeaderPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnHeaderPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnHeaderPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' The caption text is pushed into tbHeader only when that element exists, and msHeader
        ' keeps it either way for the getter.
        msHeader = e.NewValue.ToString

        If tbHeader IsNot Nothing Then
            tbHeader.Text = msHeader
        End If
    End Sub

    Public Property Header As String
        Get
            Return msHeader
        End Get
        Set(ByVal value As String)
            msHeader = value

            If tbHeader IsNot Nothing Then
                tbHeader.Text = msHeader
            End If
            NotifyPropertyChanged("Header")
        End Set
    End Property

    Private Shared Sub OnFilterPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnFilterPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnFilterPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' A non-empty filter keeps the icon visible at all times. An empty one hides it, after
        ' which the icon appears only while the pointer is over the header, through GMouseEnter.
        msFilter = e.NewValue.ToString

        If iFilterIcon IsNot Nothing Then
            If String.IsNullOrEmpty(msFilter) Then
                iFilterIcon.Visibility = Visibility.Hidden
            Else
                iFilterIcon.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Public Property Filter As String
        Get
            Return msFilter
        End Get
        Set(ByVal value As String)
            ' Dialogs, the date range handler and Filter_SetFilter all assign through this setter,
            ' so the icon and PropertyChanged stay in step with every filter change made from
            ' inside the control.
            msFilter = value

            If iFilterIcon IsNot Nothing Then
                If String.IsNullOrEmpty(msFilter) Then
                    iFilterIcon.Visibility = Visibility.Hidden
                Else
                    iFilterIcon.Visibility = Visibility.Visible
                End If
            End If

            NotifyPropertyChanged("Filter")
        End Set
    End Property

    Private Shared Sub OnSortOrderPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnSortOrderPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnSortOrderPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' The new value passes through text into Enum.Parse, which accepts either a member name or
        ' its numeric text, so both map back to the same SortOrderValue.
        mnSortOrder = CType([Enum].Parse(GetType(SortOrderValue), CStr(e.NewValue)), SortOrderValue)

        ' Both arrows are hidden first so that at most one is visible afterwards. None leaves both
        ' hidden because neither Case matches.
        If iSortedDown IsNot Nothing Then
            iSortedDown.Visibility = Visibility.Hidden
        End If
        If iSortedUp IsNot Nothing Then
            iSortedUp.Visibility = Visibility.Hidden
        End If

        Select Case mnSortOrder
            Case SortOrderValue.Up
                If iSortedUp IsNot Nothing Then
                    iSortedUp.Visibility = Visibility.Visible
                End If

            Case SortOrderValue.Down
                If iSortedDown IsNot Nothing Then
                    iSortedDown.Visibility = Visibility.Visible
                End If
        End Select
    End Sub

    Public Property SortOrder As SortOrderValue
        Get
            Return mnSortOrder
        End Get
        Set(ByVal value As SortOrderValue)
            mnSortOrder = value

            If iSortedDown IsNot Nothing Then
                iSortedDown.Visibility = Visibility.Hidden
            End If
            If iSortedUp IsNot Nothing Then
                iSortedUp.Visibility = Visibility.Hidden
            End If

            Select Case mnSortOrder
                Case SortOrderValue.Up
                    If iSortedUp IsNot Nothing Then
                        iSortedUp.Visibility = Visibility.Visible
                    End If

                Case SortOrderValue.Down
                    If iSortedDown IsNot Nothing Then
                        iSortedDown.Visibility = Visibility.Visible
                    End If
            End Select

            NotifyPropertyChanged("SortOrder")
        End Set
    End Property

    Private Shared Sub OnPromptTypePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnPromptTypePropertyChanged(e)
    End Sub

    Protected Overridable Sub OnPromptTypePropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' Parsed back from text in the same way as SortOrder. The stored value decides which
        ' branch DoSort takes on the next icon click.
        mnPromptType = CType([Enum].Parse(GetType(PromptTypeValue), CStr(e.NewValue)), PromptTypeValue)
    End Sub

    Public Property PromptType As PromptTypeValue
        Get
            Return mnPromptType
        End Get
        Set(ByVal value As PromptTypeValue)
            mnPromptType = value
            NotifyPropertyChanged("PromptType")
        End Set
    End Property

    Private Shared Sub OnCurrentMatterOnlyPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, FilterColumnHeaderControl).OnCurrentMatterOnlyPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' CStr of a Boolean gives True or False text, which Boolean.TryParse reads back. Any value
    ''' that fails to parse, or throws while being converted, falls back to True, the registered
    ''' default.
    ''' </summary>
    Protected Overridable Sub OnCurrentMatterOnlyPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        Try
            If Not Boolean.TryParse(CStr(e.NewValue), mbCurrentMatterOnly) Then
                mbCurrentMatterOnly = True
            End If
        Catch
            mbCurrentMatterOnly = True
        End Try
    End Sub

    Public Property CurrentMatterOnly As Boolean
        Get
            Return mbCurrentMatterOnly
        End Get
        Set(ByVal value As Boolean)
            mbCurrentMatterOnly = value
            NotifyPropertyChanged("CurrentMatterOnly")
        End Set
    End Property

#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every CLR setter calls this after updating its field and any header elements, raising
    ''' PropertyChanged with the property's name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#Region "Mouse events"
    ''' <summary>
    ''' While no filter is set, the filter icon shows only during hover, offering the click target.
    ''' With a filter set, the Filter property keeps the icon visible and hover leaves it alone.
    ''' </summary>
    Private Sub GMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If String.IsNullOrEmpty(msFilter) Then
            iFilterIcon.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub GMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If String.IsNullOrEmpty(msFilter) Then
            iFilterIcon.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' With an active filter, a press whose X position relative to iFilterIcon lies between 0 and
    ''' the icon's Width is marked handled and opens the icon's context menu, which holds the
    ''' clear-filter items. Only X is tested: for a 16-wide icon, X = 5 opens the menu and X = 20
    ''' does not. With no filter nothing is handled, so the press routes on unchanged.
    ''' </summary>
    Private Sub CheckFilter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not String.IsNullOrEmpty(msFilter) Then
            If Mouse.GetPosition(iFilterIcon).X >= 0 Then
                If Mouse.GetPosition(iFilterIcon).X <= iFilterIcon.Width Then
                    e.Handled = True
                End If
            End If

            If e.Handled = True Then
                iFilterIcon.ContextMenu.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marking the press handled stops it from routing on to further handlers.
    ''' </summary>
    Private Sub SortMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub
#End Region

    ''' <summary>
    ''' Only raises the event; both clear actions are left entirely to the host.
    ''' </summary>
    Private Sub mnuClearFilter_Click(sender As Object, e As RoutedEventArgs) Handles mnuClearFilter.Click
        RaiseEvent ClearFilter(Me)
    End Sub

    Private Sub mnuClearAllFilters_Click(sender As Object, e As RoutedEventArgs) Handles mnuClearAllFilters.Click
        RaiseEvent ClearAllFilters()
    End Sub

    ''' <summary>
    ''' Chooses between sorting and filtering by the pointer position relative to iFilterIcon. Any
    ''' point outside the icon's Width by Height rectangle marks the event handled and raises Sort.
    ''' For a 16 by 16 icon, X = 40 or Y = -3 sorts, while X = 8, Y = 8 opens the prompt for
    ''' PromptType. An event that arrives already handled also takes the Sort branch.
    ''' </summary>
    Private Sub DoSort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Or evaluates all four comparisons, but the result is the same as testing them in turn;
        ' all four are measured against the same icon.
        If Mouse.GetPosition(iFilterIcon).X < 0 Or Mouse.GetPosition(iFilterIcon).Y < 0 Or Mouse.GetPosition(iFilterIcon).X > iFilterIcon.Width Or Mouse.GetPosition(iFilterIcon).Y > iFilterIcon.Height Then
            e.Handled = True
        End If

        If e.Handled = True Then
            RaiseEvent Sort(Me)
        Else
            ' The click is marked handled before prompting so it does not go on to trigger other
            ' handlers along its route.
            e.Handled = True

            Select Case mnPromptType
                Case PromptTypeValue.DateRange
                    ' An empty filter passes Nothing, which resets both dates to DateTime.MinValue
                    ' before the prompt opens.
                    If Not String.IsNullOrEmpty(Me.Filter) Then
                        Dim xmlDates As New System.Xml.XmlDocument
                        ' The stored filter is read back from its root element, which
                        ' GetDateRange names after FilterNode. LoadXml throws on
                        ' text that is not XML.
                        xmlDates.LoadXml(Filter)

                        ' Load up the values from the filter
                        SetDateRange(xmlDates.DocumentElement)
                    Else
                        ' Load up the values from the filter
                        SetDateRange(Nothing)
                    End If

                    ' SetDateRange has just reattached RangeChanged, so any RangeChanged raised
                    ' from here on runs ucDateRange_RangeChanged, which rebuilds Filter and raises
                    ' Refresh.
                    ucDateRange.PromptForDateRange(False)

                Case PromptTypeValue.DiaryStatus
                    ' On first use the popup is created and its GetFilter, SetFilter and Refresh
                    ' events are wired to this control's Filter_ handlers. The popup then reads
                    ' and writes this header's Filter and forwards refreshes to the host.
                    ' FilterNode is copied once here, and the popup is placed in row 1 of
                    ' gKHGCHBody.
                    If moFilterCompletion Is Nothing Then
                        moFilterCompletion = New FilterCompletion
                        AddHandler moFilterCompletion.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterCompletion.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterCompletion.Refresh, AddressOf Filter_Refresh
                        moFilterCompletion.FilterNode = FilterNode
                        moFilterCompletion.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterCompletion)
                    End If
                    ' The checkbox setup runs on every open, before ShowPopup, not only when the
                    ' popup is created. The other popup cases follow the same order.
                    moFilterCompletion.SetCompletionHeaderCheckboxes()
                    moFilterCompletion.ShowPopup()

                ' Same lazy creation, wiring and open sequence as DiaryStatus, using the action
                ' type popup.
                Case PromptTypeValue.ActionType
                    If moFilterActionType Is Nothing Then
                        moFilterActionType = New FilterActionType
                        AddHandler moFilterActionType.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterActionType.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterActionType.Refresh, AddressOf Filter_Refresh
                        moFilterActionType.FilterNode = FilterNode
                        moFilterActionType.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterActionType)
                    End If
                    moFilterActionType.SetActionTypeHeaderCheckboxes()
                    moFilterActionType.ShowPopup()

                Case PromptTypeValue.Flag
                    If moFilterFlag Is Nothing Then
                        moFilterFlag = New FilterFlag
                        AddHandler moFilterFlag.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterFlag.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterFlag.Refresh, AddressOf Filter_Refresh
                        moFilterFlag.FilterNode = FilterNode
                        moFilterFlag.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterFlag)
                    End If
                    moFilterFlag.SetFlagHeaderCheckboxes()
                    moFilterFlag.ShowPopup()

                Case PromptTypeValue.Attachments
                    If moFilterAttachments Is Nothing Then
                        moFilterAttachments = New FilterAttachments
                        AddHandler moFilterAttachments.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterAttachments.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterAttachments.Refresh, AddressOf Filter_Refresh
                        moFilterAttachments.FilterNode = FilterNode
                        moFilterAttachments.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterAttachments)
                    End If
                    moFilterAttachments.SetAttachmentsHeaderCheckboxes()
                    moFilterAttachments.ShowPopup()

                Case PromptTypeValue.DelegationStatus
                    If moFilterDelegationStatus Is Nothing Then
                        moFilterDelegationStatus = New FilterDelegationStatus
                        AddHandler moFilterDelegationStatus.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterDelegationStatus.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterDelegationStatus.Refresh, AddressOf Filter_Refresh
                        moFilterDelegationStatus.FilterNode = FilterNode
                        moFilterDelegationStatus.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterDelegationStatus)
                    End If
                    moFilterDelegationStatus.SetDelegationStatusHeaderCheckboxes()
                    moFilterDelegationStatus.ShowPopup()

                Case PromptTypeValue.Highlighted
                    If moFilterHighlighteds Is Nothing Then
                        moFilterHighlighteds = New FilterHighlighteds
                        AddHandler moFilterHighlighteds.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterHighlighteds.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterHighlighteds.Refresh, AddressOf Filter_Refresh
                        moFilterHighlighteds.FilterNode = FilterNode
                        moFilterHighlighteds.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterHighlighteds)
                    End If
                    moFilterHighlighteds.SetHighlightedsHeaderCheckboxes()
                    moFilterHighlighteds.ShowPopup()

                Case PromptTypeValue.Priority
                    If moFilterPriority Is Nothing Then
                        moFilterPriority = New FilterPriority
                        AddHandler moFilterPriority.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterPriority.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterPriority.Refresh, AddressOf Filter_Refresh
                        moFilterPriority.FilterNode = FilterNode
                        moFilterPriority.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterPriority)
                    End If
                    moFilterPriority.SetPriorityHeaderCheckboxes()
                    moFilterPriority.ShowPopup()

                ' Dialog prompts are modal, because ShowDialog blocks until the dialog closes.
                ' With CurrentMatterOnly the dialog receives "Diary" and the current matter's code
                ' from the main window; otherwise both arguments are String.Empty. The current
                ' Filter is passed in either way.
                Case PromptTypeValue.Handler
                    Dim oSelBox As HandlerFilterDialog
                    If CurrentMatterOnly = True Then
                        oSelBox = New HandlerFilterDialog("Diary", Globals.oMainWindow.moCurrentMatter.MatterCode, Filter)
                    Else
                        oSelBox = New HandlerFilterDialog(String.Empty, String.Empty, Filter)
                    End If

                    ' The owner is the window that holds this header, which ties the modal dialog
                    ' to that window.
                    oSelBox.Owner = Window.GetWindow(Me)
                    oSelBox.ShowDialog()
                    ' A cancelled dialog changes nothing and raises no Refresh. An accepted one
                    ' turns a Nothing or empty result into String.Empty, sets Filter through the
                    ' property so the icon and PropertyChanged follow, and then raises Refresh.
                    If Not oSelBox.Cancelled Then
                        If String.IsNullOrEmpty(oSelBox.Filter) Then
                            Filter = String.Empty
                        Else
                            Filter = oSelBox.Filter
                        End If

                        oSelBox = Nothing

                        RaiseEvent Refresh()
                    End If

                    oSelBox = Nothing

                ' Same dialog flow as Handler, using the team dialog.
                Case PromptTypeValue.Team
                    Dim oSelBox As TeamFilterDialog
                    If CurrentMatterOnly = True Then
                        oSelBox = New TeamFilterDialog("Diary", Globals.oMainWindow.moCurrentMatter.MatterCode, Filter)
                    Else
                        oSelBox = New TeamFilterDialog(String.Empty, String.Empty, Filter)
                    End If

                    oSelBox.Owner = Window.GetWindow(Me)
                    oSelBox.ShowDialog()
                    If Not oSelBox.Cancelled Then
                        If String.IsNullOrEmpty(oSelBox.Filter) Then
                            Filter = String.Empty
                        Else
                            Filter = oSelBox.Filter
                        End If

                        oSelBox = Nothing

                        RaiseEvent Refresh()
                    End If

                    oSelBox = Nothing


                ' Same dialog flow as Handler, using the workflow dialog.
                Case PromptTypeValue.Workflow
                    Dim oSelBox As WorkflowFilterDialog
                    If CurrentMatterOnly = True Then
                        oSelBox = New WorkflowFilterDialog("Diary", Globals.oMainWindow.moCurrentMatter.MatterCode, Filter)
                    Else
                        oSelBox = New WorkflowFilterDialog(String.Empty, String.Empty, Filter)
                    End If

                    oSelBox.Owner = Window.GetWindow(Me)
                    oSelBox.ShowDialog()
                    If Not oSelBox.Cancelled Then
                        If String.IsNullOrEmpty(oSelBox.Filter) Then
                            Filter = String.Empty
                        Else
                            Filter = oSelBox.Filter
                        End If

                        oSelBox = Nothing

                        RaiseEvent Refresh()
                    End If


                    oSelBox = Nothing

                ' Same popup pattern as DiaryStatus, using the document type popup.
                Case PromptTypeValue.DocumentType
                    If moFilterDocumentType Is Nothing Then
                        moFilterDocumentType = New FilterDocumentType
                        AddHandler moFilterDocumentType.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterDocumentType.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterDocumentType.Refresh, AddressOf Filter_Refresh
                        moFilterDocumentType.FilterNode = FilterNode
                        moFilterDocumentType.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterDocumentType)
                    End If
                    moFilterDocumentType.SetDocumentTypeHeaderCheckboxes()
                    moFilterDocumentType.ShowPopup()

                ' Same dialog flow as Handler, using the document class dialog.
                Case PromptTypeValue.DocumentClass
                    Dim oSelBox As DocClassFilterDialog
                    If CurrentMatterOnly = True Then
                        oSelBox = New DocClassFilterDialog("Diary", Globals.oMainWindow.moCurrentMatter.MatterCode, Filter)
                    Else
                        oSelBox = New DocClassFilterDialog(String.Empty, String.Empty, Filter)
                    End If

                    oSelBox.Owner = Window.GetWindow(Me)
                    oSelBox.ShowDialog()
                    If Not oSelBox.Cancelled Then
                        If String.IsNullOrEmpty(oSelBox.Filter) Then
                            Filter = String.Empty
                        Else
                            Filter = oSelBox.Filter
                        End If

                        oSelBox = Nothing

                        RaiseEvent Refresh()
                    End If

                    oSelBox = Nothing

                ' Same popup pattern as DiaryStatus, using the folder setting popup.
                Case PromptTypeValue.FolderSetting
                    If moFilterFolderSetting Is Nothing Then
                        moFilterFolderSetting = New FilterFoldersetting
                        AddHandler moFilterFolderSetting.GetFilter, AddressOf Filter_GetFilter
                        AddHandler moFilterFolderSetting.SetFilter, AddressOf Filter_SetFilter
                        AddHandler moFilterFolderSetting.Refresh, AddressOf Filter_Refresh
                        moFilterFolderSetting.FilterNode = FilterNode
                        moFilterFolderSetting.SetValue(Grid.RowProperty, 1)
                        gKHGCHBody.Children.Add(moFilterFolderSetting)
                    End If
                    moFilterFolderSetting.SetFolderSettingHeaderCheckboxes()
                    moFilterFolderSetting.ShowPopup()

                ' Same dialog flow as Handler, using the source dialog.
                Case PromptTypeValue.Source
                    Dim oSelBox As SourceFilterDialog
                    If CurrentMatterOnly = True Then
                        oSelBox = New SourceFilterDialog("Diary", Globals.oMainWindow.moCurrentMatter.MatterCode, Filter)
                    Else
                        oSelBox = New SourceFilterDialog(String.Empty, String.Empty, Filter)
                    End If

                    oSelBox.Owner = Window.GetWindow(Me)
                    oSelBox.ShowDialog()
                    If Not oSelBox.Cancelled Then
                        If String.IsNullOrEmpty(oSelBox.Filter) Then
                            Filter = String.Empty
                        Else
                            Filter = oSelBox.Filter
                        End If

                        oSelBox = Nothing

                        RaiseEvent Refresh()
                    End If

                    oSelBox = Nothing

                ' Same dialog flow as Handler, using the precedent dialog.
                Case PromptTypeValue.Precedent
                    Dim oSelBox As PrecedentFilterDialog
                    If CurrentMatterOnly = True Then
                        oSelBox = New PrecedentFilterDialog("Diary", Globals.oMainWindow.moCurrentMatter.MatterCode, Filter)
                    Else
                        oSelBox = New PrecedentFilterDialog(String.Empty, String.Empty, Filter)
                    End If

                    oSelBox.Owner = Window.GetWindow(Me)
                    oSelBox.ShowDialog()
                    If Not oSelBox.Cancelled Then
                        If String.IsNullOrEmpty(oSelBox.Filter) Then
                            Filter = String.Empty
                        Else
                            Filter = oSelBox.Filter
                        End If

                        oSelBox = Nothing

                        RaiseEvent Refresh()
                    End If

                    oSelBox = Nothing


                ' Other offers no built-in prompt. Choosing a filter, setting it and refreshing
                ' are all up to the GetFilter handler.
                Case PromptTypeValue.Other
                    RaiseEvent GetFilter(Me)
            End Select
        End If
    End Sub

#Region "Date range"
    ''' <summary>
    ''' Builds the date range filter as one XML element named after FilterNode, with FromDate and
    ''' ToDate attributes in yyyyMMdd form, and leaves out any date that equals DateTime.MinValue.
    ''' With FilterNode = DateRange and only a to date set, the result is &lt;DateRange
    ''' ToDate="yyyyMMdd"/&gt; with the digits filled in. With both dates unset it returns
    ''' String.Empty, which Filter treats as no filter.
    ''' </summary>
    Public Function GetDateRange() As String

        ' Check if we have no values to return
        If ucDateRange.FromDate = DateTime.MinValue And ucDateRange.ToDate = DateTime.MinValue Then Return String.Empty

        'Create the xml
        Dim xmlDates As New System.Xml.XmlDocument
        Dim xmlRoot As System.Xml.XmlElement

        ' CreateElement needs FilterNode to be a valid XML name and rejects an empty one, so
        ' DateRange headers need FilterNode set.
        xmlRoot = xmlDates.CreateElement(FilterNode)
        xmlDates.AppendChild(xmlRoot)

        Dim xmlAtt As System.Xml.XmlAttribute
        If ucDateRange.FromDate <> DateTime.MinValue Then
            xmlAtt = xmlDates.CreateAttribute("FromDate")
            ' yyyyMMdd is the exact format SetDateRange parses back, so a filter round-trips
            ' between the two methods.
            xmlAtt.Value = ucDateRange.FromDate.ToString("yyyyMMdd")
            xmlRoot.Attributes.SetNamedItem(xmlAtt)
        End If

        If ucDateRange.ToDate <> DateTime.MinValue Then
            xmlAtt = xmlDates.CreateAttribute("ToDate")
            xmlAtt.Value = ucDateRange.ToDate.ToString("yyyyMMdd")
            xmlRoot.Attributes.SetNamedItem(xmlAtt)
        End If

        ' OuterXml is the compact element text, the same text DoSort later passes to LoadXml.
        Return xmlDates.OuterXml
    End Function

    ''' <summary>
    ''' Loads FromDate and ToDate from a filter element into ucDateRange. A missing root, a missing
    ''' attribute, or text that is not exactly yyyyMMdd in the invariant culture sets that date to
    ''' DateTime.MinValue, the value GetDateRange treats as unset. For example, a root with only
    ''' FromDate leaves ToDate at MinValue.
    ''' </summary>
    Private Sub SetDateRange(ByVal oRoot As System.Xml.XmlElement)

        ' get the FromDate attribute if it exists
        Dim oAtt As System.Xml.XmlAttribute = Nothing
        Try
            If Not oRoot Is Nothing Then oAtt = CType(oRoot.Attributes.GetNamedItem("FromDate"), System.Xml.XmlAttribute)
        Catch
        End Try

        If Not oAtt Is Nothing Then
            Dim bTest As Boolean = False
            Dim dtFrom As Date
            Try
                bTest = DateTime.TryParseExact(oAtt.Value, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dtFrom)
            Catch
                bTest = False
            End Try

            If bTest Then
                If ucDateRange IsNot Nothing Then
                    ' RangeChanged is detached before each assignment so that loading the stored
                    ' values does not run ucDateRange_RangeChanged, which would rewrite Filter and
                    ' raise Refresh partway through the load.
                    RemoveHandler ucDateRange.RangeChanged, AddressOf ucDateRange_RangeChanged
                    ucDateRange.FromDate = dtFrom
                End If
            Else
                If ucDateRange IsNot Nothing Then
                    RemoveHandler ucDateRange.RangeChanged, AddressOf ucDateRange_RangeChanged
                    ucDateRange.FromDate = DateTime.MinValue
                End If
            End If
        Else
            If ucDateRange IsNot Nothing Then
                RemoveHandler ucDateRange.RangeChanged, AddressOf ucDateRange_RangeChanged
                ucDateRange.FromDate = DateTime.MinValue
            End If
        End If

        ' get the ToDate attribute if it exists
        oAtt = Nothing
        Try
            If Not oRoot Is Nothing Then oAtt = CType(oRoot.Attributes.GetNamedItem("ToDate"), System.Xml.XmlAttribute)
        Catch
        End Try

        If Not oAtt Is Nothing Then
            Dim bTest As Boolean = False
            Dim dtTo As Date
            Try
                bTest = DateTime.TryParseExact(oAtt.Value, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dtTo)
            Catch
                bTest = False
            End Try

            If bTest Then
                If ucDateRange IsNot Nothing Then
                    RemoveHandler ucDateRange.RangeChanged, AddressOf ucDateRange_RangeChanged
                    ucDateRange.ToDate = dtTo
                End If
            Else
                If ucDateRange IsNot Nothing Then
                    RemoveHandler ucDateRange.RangeChanged, AddressOf ucDateRange_RangeChanged
                    ucDateRange.ToDate = DateTime.MinValue
                End If
            End If
        Else
            If ucDateRange IsNot Nothing Then
                RemoveHandler ucDateRange.RangeChanged, AddressOf ucDateRange_RangeChanged
                ucDateRange.ToDate = DateTime.MinValue
            End If
        End If

        ' Reattached once at the end. Every path above removes the handler before assigning, so
        ' repeated calls do not pile up subscriptions.
        If ucDateRange IsNot Nothing Then
            AddHandler ucDateRange.RangeChanged, AddressOf ucDateRange_RangeChanged
        End If
    End Sub

    ''' <summary>
    ''' Runs when the range changes. It rebuilds Filter from the control's dates, which also updates
    ''' the filter icon and raises PropertyChanged, and then asks the host to refresh.
    ''' </summary>
    Private Sub ucDateRange_RangeChanged()
        Filter = GetDateRange()
        RaiseEvent Refresh()
    End Sub
#End Region

#Region "Filter"
    ''' <summary>
    ''' Handler for the popups' GetFilter event. It returns this header's Filter through the ByRef
    ''' argument and never returns Nothing, because the argument is cleared first and stays empty if
    ''' reading Filter fails.
    ''' </summary>
    Private Sub Filter_GetFilter(ByRef sFilter As String)
        sFilter = String.Empty

        Try
            sFilter = Me.Filter
        Catch
        End Try


        If String.IsNullOrEmpty(sFilter) Then sFilter = String.Empty
    End Sub

    ''' <summary>
    ''' Handler for the popups' SetFilter event. A Nothing value becomes String.Empty, in the
    ''' caller's variable too because the argument is ByRef, and is stored through the Filter
    ''' property so the icon and PropertyChanged follow. It raises no Refresh; that arrives through
    ''' the popup's own Refresh event.
    ''' </summary>
    Private Sub Filter_SetFilter(ByRef sFilter As String)
        If String.IsNullOrEmpty(sFilter) Then sFilter = String.Empty
        Filter = sFilter
    End Sub

    ''' <summary>
    ''' Forwards a popup's Refresh to this control's host unchanged, so the host subscribes to one
    ''' header event rather than to each popup.
    ''' </summary>
    Private Sub Filter_Refresh()
        RaiseEvent Refresh()
    End Sub
#End Region

End Class
