Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Applies per-view defaults to the side menu, bottom menu and left and right bars of one
''' DatabaseWindow, and stores their state in the registry under keys prefixed with the window name
''' and the current view.
''' </summary>
Public Class WindowBarHandler
    Private m_oMe As DatabaseWindow

    Public Sub New(oMe As DatabaseWindow)
        m_oMe = oMe
        ' Assigning a WithEvents field attaches the Handles methods below to that control.
        splMenu = m_oMe.splMenu
        splMenuOptions = m_oMe.splMenuOptions
        splOfcContentLeftBar = m_oMe.splOfcContentLeftBar
        splOfcContentRightBar = m_oMe.splOfcContentRightBar
        splMenu_Defaults = m_oMe.splMenu_Defaults
        splMenuOptions_Defaults = m_oMe.splMenuOptions_Defaults
    End Sub

    ''' <summary>
    ''' Prefixes every registry key, so two windows with the same Name share their bar settings.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return m_oMe.Name
        End Get
    End Property

    ''' <summary>
    ''' Writes all twelve bar values for the current view as strings, then lets the window save its
    ''' own state. Key example: window "Main", view "Admin" gives "Main_Admin_LeftBarWidth"; an
    ''' empty view gives "Main__LeftBarWidth".
    ''' </summary>
    Public Sub SaveWindowState()
        Dim CurrentRegKey As RegistryKey = RegCode.GetAppRegistryKey()

        ' Writes "" back to the shared view so that every later key and comparison uses "" rather
        ' than Nothing.
        If String.IsNullOrEmpty(KHSkins.KHSkin.CurrentView) Then
            KHSkins.KHSkin.CurrentView = ""
        End If

        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_SideMenuWidth", SideMenuWidth.ToString, RegistryValueKind.String)
        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_SideMenuResizable", SideMenuResizable.ToString, RegistryValueKind.String)
        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_SideMenuVisible", SideMenuVisible.ToString, RegistryValueKind.String)

        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_BottomMenuHeight", BottomMenuHeight.ToString, RegistryValueKind.String)
        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_BottomMenuResizable", BottomMenuResizable.ToString, RegistryValueKind.String)
        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_BottomMenuVisible", BottomMenuVisible.ToString, RegistryValueKind.String)

        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_LeftBarWidth", LeftBarWidth.ToString, RegistryValueKind.String)
        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_LeftBarResizable", LeftBarResizable.ToString, RegistryValueKind.String)
        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_LeftBarVisible", LeftBarVisible.ToString, RegistryValueKind.String)

        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_RightBarWidth", RightBarWidth.ToString, RegistryValueKind.String)
        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_RightBarResizable", RightBarResizable.ToString, RegistryValueKind.String)
        CurrentRegKey.SetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_RightBarVisible", RightBarVisible.ToString, RegistryValueKind.String)
        ' Runs after the bar values are written, so the window's own save sees the registry
        ' already updated.
        m_oMe.SaveWindowState()
    End Sub

    'Side menu and Main Page Columns
#Region "Side Menu"
    Private WithEvents splMenu As Controls.GridSplitter
    Private WithEvents splMenuOptions As Controls.GridSplitter
    Private WithEvents splOfcContentBottomBar As Controls.GridSplitter
    Private WithEvents splOfcContentLeftBar As Controls.GridSplitter
    Private WithEvents splOfcContentRightBar As Controls.GridSplitter
    Private WithEvents splMenu_Defaults As Controls.MenuItem
    Private WithEvents splMenuOptions_Defaults As Controls.MenuItem
    Private WithEvents splOfcContentBottomBar_Defaults As Controls.MenuItem
    Private WithEvents splOfcContentLeftBar_Defaults As Controls.MenuItem
    Private WithEvents splOfcContentRightBar_Defaults As Controls.MenuItem

    ''' <summary>
    ''' Each Read call first applies that bar's defaults for the current view. Saved values are then
    ''' read only when the defaults function returns True.
    ''' </summary>
    Public Sub ReadAllBarStates(oReg As RegistryKey)
        ReadSideBarState(oReg)
        ReadBottomMenuState(oReg)
        ReadLeftBarState(oReg)
        ReadRightBarState(oReg)
    End Sub

    ''' <summary>
    ''' Minimum sizes for the current view, set by the Defaults functions. The visibility setters
    ''' clamp restored sizes to these, and 0 marks a view where the bar is hidden.
    ''' </summary>
    Private gnLeftBarMinWidth As Integer
    Private gnRightBarMinWidth As Integer
    Private gnTopBarMinHeight As Integer
    Private gnBottomBarMinHeight As Integer
    Private gnBottomMenuMinHeight As Integer
    Private gnSideMenuMinWidth As Integer

    Private Property SideMenuWidth As Double
        Get
            ' Width.Value is in pixels only while the column uses pixel sizing. The setters here
            ' always store pixel lengths.
            Return m_oMe.gOfcBody.ColumnDefinitions(0).Width.Value
        End Get
        Set(value As Double)
            VerticalSplitterWidth(splMenu, 0, m_oMe.gOfcBody, m_oMe.gOfcContentBody, value)
        End Set
    End Property

    Friend Property SideMenuResizable As Boolean
        Get
            Return splMenu.IsEnabled
        End Get
        Set(value As Boolean)
            VerticalSplitterResizable(splMenu, m_oMe.gOfcContentBody, value)
        End Set
    End Property

    Friend Property SideMenuVisible As Boolean
        Get
            Return IsSplitterVisible(splMenu)
        End Get
        Set(value As Boolean)
            VerticalSplitterVisibility(splMenu, value, 0, m_oMe.gOfcBody, m_oMe.gOfcContentBody, "SideMenuWidth", gnSideMenuMinWidth)
        End Set
    End Property


    Private Sub ReadSideBarState(oReg As RegistryKey)
        ' SideBarDefaults returns False on every path, so this block does not run and the side
        ' menu keeps its defaults.
        If SideBarDefaults() Then
            SideMenuVisible = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_SideMenuVisible", SideMenuVisible.ToString)
            SideMenuResizable = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_SideMenuResizable", SideMenuResizable.ToString)
            SideMenuWidth = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_SideMenuWidth", SideMenuWidth.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Sets the side menu to its default for the current view: visible at 200 wide, or hidden at 0
    ''' for "Logon". Always returns False.
    ''' </summary>
    Private Function SideBarDefaults() As Boolean
        If String.IsNullOrEmpty(KHSkins.KHSkin.CurrentView) Then
            KHSkins.KHSkin.CurrentView = ""
        End If

        SideMenuVisible = True
        gnSideMenuMinWidth = 200

        If KHSkins.KHSkin.CurrentView = "Logon" Then
            SideMenuVisible = False
            gnSideMenuMinWidth = 0
        End If

        SideMenuResizable = False
        ' A width of 0 also hides the splitter and removes the content margin.
        SideMenuWidth = gnSideMenuMinWidth
        Return False
    End Function

    Private Sub splMenu_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles splMenu.DragCompleted
        SaveWindowState()
    End Sub

    ''' <summary>
    ''' Resets the side menu, then saves, so the defaults replace the stored values for this view.
    ''' </summary>
    Private Sub splMenu_Defaults_Click(sender As Object, e As RoutedEventArgs) Handles splMenu_Defaults.Click
        SideBarDefaults()
        SaveWindowState()
    End Sub


    Private Property BottomMenuHeight As Double
        Get
            Return m_oMe.gOfcLeftMenu.RowDefinitions(1).Height.Value
        End Get
        Set(value As Double)
            HorizontalSplitterHeight(splMenuOptions, 1, m_oMe.gOfcLeftMenu, m_oMe.gOfcMenuOptions, value)
        End Set
    End Property

    Friend Property BottomMenuResizable As Boolean
        Get
            Return splMenuOptions.IsEnabled
        End Get
        Set(value As Boolean)
            HorizontalSplitterResizable(splMenuOptions, m_oMe.gOfcMenuOptions, value)
        End Set
    End Property

    Friend Property BottomMenuVisible As Boolean
        Get
            Return IsSplitterVisible(splMenuOptions)
        End Get
        Set(value As Boolean)
            HorizontalSplitterVisibility(splMenuOptions, value, 1, m_oMe.gOfcLeftMenu, m_oMe.gOfcMenuOptions, "BottomMenuHeight", gnBottomMenuMinHeight)
        End Set
    End Property

    Private Sub ReadBottomMenuState(oReg As RegistryKey)
        ' The order visible, resizable, width matters. The visibility setter restores a clamped
        ' width and sets MinHeight, and the last line applies the exact saved height.
        ' BottomMenuDefaults always returns False, so this block does not run.
        If BottomMenuDefaults() Then
            BottomMenuVisible = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_BottomMenuVisible", BottomMenuVisible.ToString)
            BottomMenuResizable = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_BottomMenuResizable", BottomMenuResizable.ToString)
            BottomMenuHeight = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_BottomMenuHeight", BottomMenuHeight.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Every view gets a visible, fixed 118-high bottom menu, except "Logon", which hides it at 0.
    ''' Always returns False.
    ''' </summary>
    Private Function BottomMenuDefaults() As Boolean
        Dim nHeight As Integer = 118
        If String.IsNullOrEmpty(KHSkins.KHSkin.CurrentView) Then
            KHSkins.KHSkin.CurrentView = ""
        End If
        Select Case KHSkins.KHSkin.CurrentView
            Case ""
                BottomMenuVisible = True
                BottomMenuResizable = False
                gnBottomMenuMinHeight = nHeight
                BottomMenuHeight = gnBottomMenuMinHeight
                Return False
            Case "Logon"
                BottomMenuVisible = False
                BottomMenuResizable = False
                gnBottomMenuMinHeight = 0
                BottomMenuHeight = gnBottomMenuMinHeight
                Return False
            Case "Admin"
                BottomMenuVisible = True
                BottomMenuResizable = False
                gnBottomMenuMinHeight = nHeight
                BottomMenuHeight = gnBottomMenuMinHeight
                Return False
            Case Else
                BottomMenuVisible = True
                BottomMenuResizable = False
                gnBottomMenuMinHeight = nHeight
                BottomMenuHeight = gnBottomMenuMinHeight
                Return False
        End Select
    End Function

    Private Sub splMenuOptions_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles splMenuOptions.DragCompleted
        SaveWindowState()
    End Sub

    Private Sub splMenuOptions_Defaults_Click(sender As Object, e As RoutedEventArgs) Handles splMenuOptions_Defaults.Click
        BottomMenuDefaults()
        SaveWindowState()
    End Sub

#End Region

#Region "LeftBar"

    Private Property LeftBarWidth As Double
        Get
            Return m_oMe.gOfcContentMain.ColumnDefinitions(0).Width.Value
        End Get
        Set(value As Double)
            VerticalSplitterWidth(splOfcContentLeftBar, 0, m_oMe.gOfcContentMain, m_oMe.gOfcContentLeftBar, value)
        End Set
    End Property

    Friend Property LeftBarResizable As Boolean
        Get
            Return splOfcContentLeftBar.IsEnabled
        End Get
        Set(value As Boolean)
            VerticalSplitterResizable(splOfcContentLeftBar, m_oMe.gOfcContentMainBody, value)
        End Set
    End Property

    Friend Property LeftBarVisible As Boolean
        Get
            Return IsSplitterVisible(splOfcContentLeftBar)
        End Get
        Set(value As Boolean)
            VerticalSplitterVisibility(splOfcContentLeftBar, value, 0, m_oMe.gOfcContentMain, m_oMe.gOfcContentMainBody, "LeftBarWidth", gnLeftBarMinWidth)
        End Set
    End Property

    Private Sub ReadLeftBarState(oReg As RegistryKey)
        ' Saved values replace the defaults only when the view's default leaves the left bar
        ' resizable. A saved width below the MinWidth set by the visibility setter is shown at
        ' that minimum, for example saved 100 with a minimum of 150 shows 150.
        If LeftBarDefaults() Then
            LeftBarVisible = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_LeftBarVisible", LeftBarVisible.ToString)
            LeftBarResizable = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_LeftBarResizable", LeftBarResizable.ToString)
            LeftBarWidth = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_LeftBarWidth", LeftBarWidth.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Sets the left bar's default for the current view and returns whether it is resizable. That
    ''' return value decides whether saved values are read.
    ''' </summary>
    Private Function LeftBarDefaults() As Boolean
        ' IndexOf below would throw on Nothing, so the view is normalised to "" first.
        If String.IsNullOrEmpty(KHSkins.KHSkin.CurrentView) Then
            KHSkins.KHSkin.CurrentView = ""
        End If
        Select Case KHSkins.KHSkin.CurrentView
            Case ""
                gnLeftBarMinWidth = 150
                LeftBarVisible = True
                LeftBarResizable = True
            Case "Logon"
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case "Admin"
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case "ACLedger"
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case "TimeLedger"
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case "DebtLedger"
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case "Setup"
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case Else
                gnLeftBarMinWidth = 150
                LeftBarVisible = True
                LeftBarResizable = True
        End Select

        ' Prefix match on the view name, applied after the exact-name Select. For example,
        ' "TasksToday" is first made visible by Case Else and then hidden here. All branches do
        ' the same thing, so their order does not change the result.
        Select Case True
            Case KHSkins.KHSkin.CurrentView.IndexOf("SearchOpenMyContactPage") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("Tasks") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("ClientCase") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("Accounts") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("TimeCosting") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("SearchOpen") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("StrongRoom") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("SearchOpenPhoneLog") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("FirmUndertakings") = 0
                gnLeftBarMinWidth = 0
                LeftBarVisible = False
                LeftBarResizable = False
        End Select

        ' The default width equals the minimum. For hidden views that is 0, which also hides the
        ' splitter.
        LeftBarWidth = gnLeftBarMinWidth
        ' Returns False for every view in which the bar is hidden, so "Admin" or "Tasks…" views
        ' ignore any saved left-bar values.
        Return LeftBarResizable
    End Function

    Private Sub splOfcContentLeftBar_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles splOfcContentLeftBar.DragCompleted
        SaveWindowState()
    End Sub

    Private Sub splOfcContentLeftBar_Defaults_Click(sender As Object, e As RoutedEventArgs) Handles splOfcContentLeftBar_Defaults.Click
        LeftBarDefaults()
        SaveWindowState()
    End Sub

#End Region

#Region "Right Side Menu"


    Private Property RightBarWidth As Double
        Get
            Return m_oMe.gOfcContentMain.ColumnDefinitions(2).Width.Value
        End Get
        Set(value As Double)
            VerticalSplitterWidth(splOfcContentRightBar, 2, m_oMe.gOfcContentMain, m_oMe.gOfcContentRightBar, value, True)
        End Set
    End Property

    Friend Property RightBarResizable As Boolean
        Get
            Return splOfcContentRightBar.IsEnabled
        End Get
        Set(value As Boolean)
            VerticalSplitterResizable(splOfcContentRightBar, m_oMe.gOfcContentMainBody, value, True)
        End Set
    End Property

    Friend Property RightBarVisible As Boolean
        Get
            Return IsSplitterVisible(splOfcContentRightBar)
        End Get
        Set(value As Boolean)
            VerticalSplitterVisibility(splOfcContentRightBar, value, 2, m_oMe.gOfcContentMain, m_oMe.gOfcContentMainBody, "RightBarWidth", gnRightBarMinWidth, True)
        End Set
    End Property

    Private Sub ReadRightBarState(oReg As RegistryKey)
        If RightBarDefaults() Then
            RightBarVisible = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_RightBarVisible", RightBarVisible.ToString)
            RightBarResizable = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_RightBarResizable", RightBarResizable.ToString)
            RightBarWidth = oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_RightBarWidth", RightBarWidth.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Same rules as LeftBarDefaults for column 2. "ACLedger", "TimeLedger" and "DebtLedger" are
    ''' not listed here, so they fall to Case Else and keep a visible, resizable right bar.
    ''' </summary>
    Private Function RightBarDefaults() As Boolean
        If String.IsNullOrEmpty(KHSkins.KHSkin.CurrentView) Then
            KHSkins.KHSkin.CurrentView = ""
        End If
        Select Case KHSkins.KHSkin.CurrentView
            Case ""
                gnRightBarMinWidth = 150
                RightBarVisible = True
                RightBarResizable = True
            Case "Logon"
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case "Admin"
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case "Setup"
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case Else
                gnRightBarMinWidth = 150
                RightBarVisible = True
                RightBarResizable = True
        End Select

        ' The prefix checks override the exact-name result above. An empty view matches none of
        ' them.
        Select Case True
            Case KHSkins.KHSkin.CurrentView.IndexOf("Tasks") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("ClientCase") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("Accounts") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("TimeCosting") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("SearchOpen") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("StrongRoom") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("SearchOpenPhoneLog") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("SearchOpenMyContactPage") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
            Case KHSkins.KHSkin.CurrentView.IndexOf("FirmUndertakings") = 0
                gnRightBarMinWidth = 0
                RightBarVisible = False
                RightBarResizable = False
        End Select

        RightBarWidth = gnRightBarMinWidth
        ' Saved right-bar values are read only when this returns True.
        Return RightBarResizable
    End Function

    Private Sub splOfcContentRightBar_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles splOfcContentRightBar.DragCompleted
        SaveWindowState()
    End Sub

    Private Sub splOfcContentRightBar_Defaults_Click(sender As Object, e As RoutedEventArgs) Handles splOfcContentRightBar_Defaults.Click
        RightBarDefaults()
        SaveWindowState()
    End Sub
#End Region

    ''' <summary>
    ''' Both Hidden and Collapsed count as not visible.
    ''' </summary>
    Private Function IsSplitterVisible(sSplitter As GridSplitter) As Boolean
        If sSplitter.Visibility = Visibility.Visible Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shows or hides one grid row and everything placed in it, and moves the child grid's top or
    ''' bottom margin to clear the splitter.
    ''' </summary>
    Private Sub HorizontalSplitterVisibility(sSplitter As GridSplitter, bValue As Boolean, nResizeRow As Integer,
                                      gMainGrid As Grid, gChildGrid As Grid, sHeightRegValue As String, nMinHeight As Integer,
                                      Optional bBottom As Boolean = False)
        If sSplitter Is Nothing Then
            Return
        End If
        If Not bValue Then
            'its being hidden
            sSplitter.Visibility = Visibility.Hidden

            ' MinHeight must be cleared before the height is set to 0, otherwise the row would
            ' stay at its minimum.
            gMainGrid.RowDefinitions(nResizeRow).MinHeight = 0
            gMainGrid.RowDefinitions(nResizeRow).Height = New GridLength(0)

            ' Exceptions while walking the children are ignored, so the margin update below still
            ' runs.
            Try
                For Each eChild As UIElement In gMainGrid.Children
                    If Grid.GetRow(eChild) = nResizeRow Then
                        eChild.Visibility = Visibility.Hidden
                    End If
                Next
            Catch ex As Exception
            End Try

            If bBottom Then
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, gChildGrid.Margin.Right, 0)
            Else
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, 0, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
            End If
        Else
            Dim oReg As RegistryKey = RegCode.GetAppRegistryKey

            sSplitter.Visibility = Visibility.Visible

            ' The saved height is raised to at least the minimum, for example saved 90 with a
            ' minimum of 118 gives 118. A stored value that is not numeric makes CDbl throw.
            If CDbl(oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_" & sHeightRegValue, nMinHeight.ToString)) < nMinHeight Then
                gMainGrid.RowDefinitions(nResizeRow).Height = New GridLength(CDbl(nMinHeight))
            Else
                gMainGrid.RowDefinitions(nResizeRow).Height = New GridLength(CDbl(oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_" & sHeightRegValue, nMinHeight.ToString)))
            End If
            ' MinHeight is set after the height, so the splitter cannot be dragged below the
            ' view's minimum.
            gMainGrid.RowDefinitions(nResizeRow).MinHeight = CDbl(nMinHeight)

            Try
                For Each eChild As UIElement In gMainGrid.Children
                    If Grid.GetRow(eChild) = nResizeRow Then
                        eChild.Visibility = Visibility.Visible
                    End If
                Next
            Catch ex As Exception
            End Try

            If bBottom Then
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, gChildGrid.Margin.Right, sSplitter.Height)
            Else
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, sSplitter.Height, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Column version of HorizontalSplitterVisibility. bRight moves the right margin instead of the
    ''' left.
    ''' </summary>
    Private Sub VerticalSplitterVisibility(sSplitter As GridSplitter, bValue As Boolean, nResizeColumn As Integer,
                                           gMainGrid As Grid, gChildGrid As Grid, sWidthRegValue As String, nMinWidth As Integer,
                                           Optional bRight As Boolean = False)
        If Not bValue Then
            'its being hidden
            sSplitter.Visibility = Visibility.Hidden

            ' Clears MinWidth first so that the zero width can take effect.
            gMainGrid.ColumnDefinitions(nResizeColumn).MinWidth = 0
            gMainGrid.ColumnDefinitions(nResizeColumn).Width = New GridLength(0)

            Try
                For Each eChild As UIElement In gMainGrid.Children
                    If Grid.GetColumn(eChild) = nResizeColumn Then
                        eChild.Visibility = Visibility.Hidden
                    End If
                Next
            Catch ex As Exception
            End Try

            If bRight Then
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, 0, gChildGrid.Margin.Bottom)
            Else
                gChildGrid.Margin = New Thickness(0, gChildGrid.Margin.Top, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
            End If
        Else
            Dim oReg As RegistryKey = RegCode.GetAppRegistryKey

            sSplitter.Visibility = Visibility.Visible

            ' The restored width is at least nMinWidth, for example saved 120 with a minimum of
            ' 150 gives 150. The registry default is the minimum itself.
            If CDbl(oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_" & sWidthRegValue, nMinWidth.ToString)) < nMinWidth Then
                gMainGrid.ColumnDefinitions(nResizeColumn).Width = New GridLength(CDbl(nMinWidth))
            Else
                gMainGrid.ColumnDefinitions(nResizeColumn).Width = New GridLength(CDbl(oReg.GetValue(Name & "_" & KHSkins.KHSkin.CurrentView & "_" & sWidthRegValue, nMinWidth.ToString)))
            End If
            ' Keeps later drags from going below the view's minimum. A later direct Width
            ' assignment below it is still limited by this MinWidth during layout.
            gMainGrid.ColumnDefinitions(nResizeColumn).MinWidth = CDbl(nMinWidth)

            Try
                For Each eChild As UIElement In gMainGrid.Children
                    If Grid.GetColumn(eChild) = nResizeColumn Then
                        eChild.Visibility = Visibility.Visible
                    End If
                Next
            Catch ex As Exception
            End Try

            If bRight Then
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, sSplitter.Width, gChildGrid.Margin.Bottom)
            Else
                gChildGrid.Margin = New Thickness(sSplitter.Width, gChildGrid.Margin.Top, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A height above 0 shows the splitter and offsets the child grid by the splitter height. A
    ''' height of 0 or less hides it and clears that margin. A negative dValue is rejected by
    ''' GridLength. MinHeight is left unchanged.
    ''' </summary>
    Private Sub HorizontalSplitterHeight(sSplitter As GridSplitter, nResizeRow As Integer, gMainGrid As Grid, gChildGrid As Grid, dValue As Double, Optional bBottom As Boolean = False)
        If dValue > 0 Then
            sSplitter.Visibility = Visibility.Visible

            If bBottom Then
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, gChildGrid.Margin.Right, sSplitter.Height)
            Else
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, sSplitter.Height, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
            End If
        Else
            'Set to minimum
            sSplitter.Visibility = Visibility.Hidden

            If bBottom Then
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, gChildGrid.Margin.Right, 0)
            Else
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, 0, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
            End If
        End If
        gMainGrid.RowDefinitions(nResizeRow).Height = New GridLength(dValue)
    End Sub

    ''' <summary>
    ''' A width above 0 shows the splitter and offsets the child grid by the splitter width. A width
    ''' of 0 or less hides it and clears that margin. A negative dValue is rejected by GridLength.
    ''' MinWidth is left unchanged.
    ''' </summary>
    Private Sub VerticalSplitterWidth(sSplitter As GridSplitter, nResizeColumn As Integer, gMainGrid As Grid, gChildGrid As Grid, dValue As Double, Optional bRight As Boolean = False)
        If dValue > 0 Then
            sSplitter.Visibility = Visibility.Visible

            If bRight Then
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, sSplitter.Width, gChildGrid.Margin.Bottom)
            Else
                gChildGrid.Margin = New Thickness(sSplitter.Width, gChildGrid.Margin.Top, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
            End If
        Else
            'Set to minimum
            sSplitter.Visibility = Visibility.Hidden

            If bRight Then
                gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, 0, gChildGrid.Margin.Bottom)
            Else
                gChildGrid.Margin = New Thickness(0, gChildGrid.Margin.Top, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
            End If
        End If
        ' Always stored as a pixel length, which keeps the Width.Value getters in pixels.
        gMainGrid.ColumnDefinitions(nResizeColumn).Width = New GridLength(dValue)
    End Sub

    ''' <summary>
    ''' Locks or unlocks a row splitter. The skin sizes change the splitter height, so the child
    ''' grid's margin is recomputed from the new height.
    ''' </summary>
    Private Sub HorizontalSplitterResizable(sSplitter As GridSplitter, gChildGrid As Grid, bValue As Boolean, Optional bBottom As Boolean = False)
        If sSplitter Is Nothing Then
            Return
        End If

        If Not bValue Then
            sSplitter.Background.Opacity = KHSkins.KHSkin.DisabledOpacity
            sSplitter.IsEnabled = False

            ' A disabled splitter stays visible but dimmed and thinner, and IsEnabled False stops
            ' dragging.
            sSplitter.Height = KHSkins.KHSkin.GridSplitterDisabledSize
        Else
            sSplitter.Background.Opacity = 1
            sSplitter.IsEnabled = True

            sSplitter.Height = KHSkins.KHSkin.GridSplitterEnabledSize
        End If

        If bBottom Then
            gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, gChildGrid.Margin.Right, sSplitter.Height)
        Else
            gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, sSplitter.Height, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
        End If
    End Sub

    ''' <summary>
    ''' Column version of HorizontalSplitterResizable. The resulting splitter width becomes the
    ''' child grid's left margin, or its right margin when bRight is set.
    ''' </summary>
    Private Sub VerticalSplitterResizable(sSplitter As GridSplitter, gChildGrid As Grid, bValue As Boolean, Optional bRight As Boolean = False)
        If Not bValue Then
            sSplitter.Background.Opacity = KHSkins.KHSkin.DisabledOpacity
            sSplitter.IsEnabled = False

            sSplitter.Width = KHSkins.KHSkin.GridSplitterDisabledSize
        Else
            sSplitter.Background.Opacity = 1
            sSplitter.IsEnabled = True

            ' The margin below reads this width, so the size must be set before the margin.
            sSplitter.Width = KHSkins.KHSkin.GridSplitterEnabledSize
        End If

        If bRight Then
            gChildGrid.Margin = New Thickness(gChildGrid.Margin.Left, gChildGrid.Margin.Top, sSplitter.Width, gChildGrid.Margin.Bottom)
        Else
            gChildGrid.Margin = New Thickness(sSplitter.Width, gChildGrid.Margin.Top, gChildGrid.Margin.Right, gChildGrid.Margin.Bottom)
        End If
    End Sub

End Class
