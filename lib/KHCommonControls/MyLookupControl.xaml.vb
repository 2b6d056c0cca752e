' A lookup box: the user types in oText, and a popup (poPopup) lists matching rows from a
' DevExpress grid. Each ItemsSource assignment discards the previous MyLookupSelectGrid and builds
' a new one, and typing rebuilds it again before filtering by search string. When one row remains
' and AutoSelect is on, that row is selected, its DisplayMember text replaces the typed text, and
' EditValueChanged is raised. mbLoading suppresses the text and selection handlers while the
' control changes text or selection itself. A Windows Forms timer, started by selection or by
' mouse activity on the owner window, closes the popup and clears the search.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid

Public Class MyLookupControl
    Public Property DisplayMember As String
    Public Property ValueMember As String
    ''' <summary>
    ''' True while the control changes text or selection itself; oText_TextChanged and
    ''' ProcessSelectedItem exit at once while it is set. It starts True, so nothing reacts before
    ''' the first ItemsSource assignment.
    ''' </summary>
    Private mbLoading As Boolean = True
    ''' <summary>
    ''' Set when a selection starts the close timer, so gPopup_MouseMove cannot cancel that close;
    ''' the timer's Tick clears it.
    ''' </summary>
    Private mbForceClosePopup As Boolean = False
    ''' <summary>
    ''' Lets oText_TextChanged see whether selecting a row already raised EditValueChanged through
    ''' ProcessSelectedItem, so the event is raised only once.
    ''' </summary>
    Private mbEditValueRaised As Boolean = False
    ''' <summary>
    ''' Replaced by the grid inside each new MyLookupSelectGrid; being WithEvents, the
    ''' SelectionChanged handler follows each new grid.
    ''' </summary>
    Public WithEvents gList As GridControl
    Public gListView As TableView
    Private moSelectGrid As MyLookupSelectGrid
    ''' <summary>
    ''' Kept so oText_TextChanged can rebuild the grid from the same source.
    ''' </summary>
    Private moItemsSource As Object

    ''' <summary>
    ''' Assigning Nothing detaches its MouseMove handler, which is how ProcessSelectedItem and the
    ''' Tick stop watching the owner window.
    ''' </summary>
    Private WithEvents moPopupOwner As Window
    Private WithEvents moOwner As Window

    ''' <summary>
    ''' One timer at most; each starter creates it only when the field is Nothing, and the Tick
    ''' clears the field, so it fires once per start.
    ''' </summary>
    Private WithEvents mdtClosePopups As System.Windows.Forms.Timer

    Public Event ResetColumns()
    Public Event EditValueChanged()

    Public Property AutoSelect As Boolean = True

    Public Sub EnableSpellChecker()
        oText.SpellCheck.IsEnabled = True
    End Sub

    Public Property PopupMinWidth As Integer
        Get
            Return CType(poPopup.MinWidth, Integer)
        End Get
        Set(value As Integer)
            poPopup.MinWidth = CType(value, Double)
        End Set
    End Property

    Public Property Loading As Boolean
        Get
            Return mbLoading
        End Get
        Set(value As Boolean)
            mbLoading = value
        End Set
    End Property

    Public ReadOnly Property SelectedItem As Object
        Get
            Return gList.SelectedItem
        End Get
    End Property

    Public Property MaxLength As Integer
        Get
            Return oText.MaxLength
        End Get
        Set(value As Integer)
            oText.MaxLength = value
        End Set
    End Property

    ''' <summary>
    ''' Reports only the button's alignment. True gives a stretched button and a text box that
    ''' rejects Enter; False gives a top-aligned button at least 20 high and a multi-line text box.
    ''' </summary>
    Public Property StretchButton As Boolean
        Get
            If btnPopup.VerticalAlignment = Windows.VerticalAlignment.Stretch Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                btnPopup.VerticalAlignment = Windows.VerticalAlignment.Stretch
                btnPopup.MinHeight = 0
                oText.AcceptsReturn = False
            Else
                btnPopup.VerticalAlignment = Windows.VerticalAlignment.Top
                btnPopup.MinHeight = 20
                oText.AcceptsReturn = True
            End If
        End Set
    End Property

    Public Property AcceptsReturn As Boolean
        Get
            Return oText.AcceptsReturn
        End Get
        Set(value As Boolean)
            oText.AcceptsReturn = value
        End Set
    End Property

    Public Property AcceptsTab As Boolean
        Get
            Return oText.AcceptsTab
        End Get
        Set(value As Boolean)
            oText.AcceptsTab = value
        End Set
    End Property

    Public Property IsReadOnly As Boolean
        Get
            Return oText.IsReadOnly
        End Get
        Set(value As Boolean)
            oText.IsReadOnly = value
            ' Hidden rather than collapsed, so the button's space stays in the layout.
            If value Then
                btnPopup.Visibility = Windows.Visibility.Hidden
            Else
                btnPopup.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property

    Public Sub SetColumnVisibility(sColumnName As String, bVisible As Boolean)
        gList.Columns(sColumnName).Visible = bVisible
    End Sub

    Public Property DisplayValue As String
        Get
            Return oText.Text
        End Get
        Set(value As String)
            oText.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the ValueMember cell of the single selected row. Returns "" when there is no grid,
    ''' when zero or several rows are selected, when ValueMember is empty, or when the column lookup
    ''' or the read fails.
    ''' </summary>
    Public Property EditValue As String
        Get
            If gList Is Nothing Then Return ""
            If gList.SelectedItems.Count <> 1 Then Return ""
            If ValueMember <> "" Then
                Dim oCol As GridColumn = Nothing
                Try
                    oCol = gList.Columns(Globals.MakeFieldNameValid(ValueMember))
                Catch
                End Try
                If oCol Is Nothing Then
                    Return ""
                End If
                Try
                    Return gList.GetCellDisplayText(gList.GetSelectedRowHandles(0), oCol)
                Catch
                    Return ""
                End Try
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' Only acts when ValueMember is set. It clears the search, text and selection under
            ' mbLoading, then selects the row whose ValueMember cell matches the value. The
            ' SelectionChanged this causes is ignored while mbLoading is set. ProcessSelectedItem
            ' is then called explicitly after mbLoading is cleared, which fills the text and
            ' raises EditValueChanged. If no row matches, the text stays empty and no event is
            ' raised.
            If ValueMember <> "" Then
                gList.View.SearchString = ""
                mbLoading = True
                If True Then
                    oText.Text = ""
                    Do While gList.SelectedItems.Count > 0
                        gList.SelectedItems.RemoveAt(0)
                    Loop
                    Dim oCol As DevExpress.Xpf.Grid.GridColumn = Nothing
                    Try
                        oCol = gList.Columns(Globals.MakeFieldNameValid(ValueMember))
                    Catch
                    End Try
                    ' A missing column still raises EditValueChanged, with the text already
                    ' cleared.
                    If oCol Is Nothing Then
                        mbLoading = False
                        RaiseEvent EditValueChanged()
                        Exit Property
                    End If
                    ' Stays -1 if the lookup throws, and only handles above -1 are selected.
                    Dim nRow = -1
                    Try
                        nRow = gList.FindRowByValue(oCol, value)
                    Catch
                    End Try

                    If nRow > -1 Then
                        gList.SelectItem(nRow)
                    End If
                    mbLoading = False
                    Me.ProcessSelectedItem()
                End If
            End If
            mbLoading = False
        End Set
    End Property

    Public Property ItemsSource As Object
        Get
            If gList Is Nothing Then Return Nothing
            Return gList.ItemsSource
        End Get
        Set(value As Object)
            ' Builds a fresh selection grid on every call, including each keystroke through
            ' oText_TextChanged.
            mbLoading = True
            moItemsSource = value
            If moSelectGrid IsNot Nothing Then
                gList = Nothing
                moSelectGrid = Nothing
                ' The index advances only when nothing is removed, so adjacent grid children are
                ' not skipped. With children [A, G1, G2], index 1 removes G1, G2 moves to index 1
                ' and is removed too.
                Dim nCount = 0
                Do Until nCount >= gPopup.Children.Count
                    If TypeOf (gPopup.Children(nCount)) Is MyLookupSelectGrid Then
                        gPopup.Children.RemoveAt(nCount)
                    Else
                        nCount = nCount + 1
                    End If
                Loop
            End If
            moSelectGrid = New MyLookupSelectGrid()
            gPopup.Children.Add(moSelectGrid)
            ' Puts the new grid in the last row of gPopup.
            If gPopup.RowDefinitions.Count > 0 Then
                moSelectGrid.SetValue(Grid.RowProperty, gPopup.RowDefinitions.Count - 1)
            End If
            gList = moSelectGrid.gList
            gListView = moSelectGrid.gListView
            gList.ItemsSource = value
            ' With autogeneration off, columns come from ResetColumns handlers. The loop then
            ' makes each column best-fit, non-focusable, and named from its field, which is the
            ' name EditValue and ProcessSelectedItem look up.
            gList.AutoGenerateColumns = DevExpress.Xpf.Grid.AutoGenerateColumnsMode.None
            RaiseEvent ResetColumns()
            For Each oCol As GridColumn In gList.Columns
                oCol.AllowBestFit = DevExpress.Utils.DefaultBoolean.True
                oCol.AllowFocus = False
                oCol.Name = Globals.MakeFieldNameValid(oCol.FieldName)
            Next
            ' Cleared while mbLoading is still True, so the rebuild raises no EditValueChanged.
            Do While gList.SelectedItems.Count > 0
                gList.SelectedItems.RemoveAt(0)
            Loop
            mbLoading = False
        End Set
    End Property

    Private Sub btnPopup_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles btnPopup.MouseUp

    End Sub

    Private Sub gList_SelectionChanged(sender As Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles gList.SelectionChanged
        ProcessSelectedItem()
    End Sub

    ''' <summary>
    ''' Acts only on exactly one selected row when the DisplayMember column exists.
    ''' </summary>
    Private Sub ProcessSelectedItem()
        If mbLoading Then Exit Sub
        If gList.SelectedItems Is Nothing Then Exit Sub
        If gList.SelectedItems.Count = 1 Then
            moPopupOwner = Nothing
            If DisplayMember <> "" Then
                Dim oColD As GridColumn = Nothing
                Try
                    oColD = gList.Columns(Globals.MakeFieldNameValid(DisplayMember))
                Catch
                End Try
                If oColD IsNot Nothing Then
                    ' The text is written under mbLoading so oText_TextChanged does not refilter
                    ' and rebuild the grid.
                    mbLoading = True
                    oText.Text = gList.GetCellDisplayText(gList.GetSelectedRowHandles(0), oColD)
                    mbLoading = False
                    ' A 150 ms close with the force flag set, so moving the mouse over the popup
                    ' cannot cancel it.
                    If mdtClosePopups Is Nothing Then
                        mbForceClosePopup = True
                        mdtClosePopups = New System.Windows.Forms.Timer()
                        mdtClosePopups.Interval = 150
                        mdtClosePopups.Enabled = True
                        mdtClosePopups.Start()
                    End If
                    mbEditValueRaised = True
                    RaiseEvent EditValueChanged()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' In multi-line mode, Ctrl or Shift with Enter replaces the selection with CRLF and puts the
    ''' caret after it. For example, "ab" with the caret at 1 becomes "a", CRLF, "b" with the caret
    ''' at 3.
    ''' </summary>
    Private Sub oText_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles oText.KeyUp
        If StretchButton = False Then
            If e.Key = Key.Enter Or e.Key = Key.Return Then
                If My.Computer.Keyboard.CtrlKeyDown Or My.Computer.Keyboard.ShiftKeyDown Then
                    Dim nPos As Integer = oText.SelectionStart
                    oText.Text = oText.Text.Substring(0, nPos) & vbCrLf & oText.Text.Substring(nPos + oText.SelectionLength)
                    oText.SelectionStart = nPos + 2
                    oText.SelectionLength = 0
                    Exit Sub
                End If
            End If
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' When autoselect has highlighted a suggested tail running to the end of the text, Backspace
    ''' widens the selection one character left. The key then removes the tail and the last typed
    ''' character: with typed "ab" shown as "abcd" (start 2, length 2), the selection becomes start
    ''' 1, length 3, leaving "a".
    ''' </summary>
    Private Sub oText_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs) Handles oText.PreviewKeyDown
        If Me.AutoSelect Then
            If e.Key = Key.Back Then
                If oText.SelectionLength > 0 Then
                    If oText.SelectionStart + oText.SelectionLength = oText.Text.Length Then
                        If oText.SelectionStart > 0 Then
                            oText.SelectionStart = oText.SelectionStart - 1
                            oText.SelectionLength = oText.Text.Length - oText.SelectionStart
                        End If
                    End If
                End If
            End If
        End If
        Exit Sub
    End Sub

    Private Sub oText_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles oText.TextChanged
        If mbLoading Then Exit Sub

        ' Cleared under mbLoading so no EditValueChanged fires for the deselection.
        mbLoading = True
        Do While gList.SelectedItems.Count > 0
            gList.SelectedItems.RemoveAt(0)
        Loop
        mbLoading = False

        ' Rebuilds the grid from the stored source before filtering.
        ItemsSource = moItemsSource

        ' The typed text, captured before autoselect replaces it with the display text.
        Dim sLast As String = oText.Text
        ' The typed text is wrapped in double quotes before being applied as the grid's search
        ' string.
        gList.View.SearchString = """" & oText.Text & """"
        RaiseEvent ResetColumns()

        ' No matching rows closes the popup.
        If gList.VisibleRowCount < 1 Then
            poPopup.IsOpen = False
        End If

        ' One remaining row is selected, which makes ProcessSelectedItem replace the text. If that
        ' text starts with what was typed (ignoring case), the tail is selected so further typing
        ' overwrites it. For example, typing "ab" matched to "Abcd" gives selection start 2,
        ' length 2; otherwise the caret goes to the end.
        If Me.AutoSelect Then
            If gList.VisibleRowCount = 1 Then
                poPopup.IsOpen = False
                Dim nRow As Integer = gList.GetRowHandleByVisibleIndex(0)

                mbLoading = True
                Do While gList.SelectedItems.Count > 0
                    gList.SelectedItems.RemoveAt(0)
                Loop
                mbLoading = False

                mbEditValueRaised = False
                gList.SelectItem(nRow)
                If oText.Text.StartsWith(sLast, StringComparison.CurrentCultureIgnoreCase) Then
                    oText.SelectionStart = sLast.Length
                    oText.SelectionLength = oText.Text.Length - sLast.Length
                Else
                    oText.SelectionStart = oText.Text.Length
                    oText.SelectionLength = 0
                End If
                ' Raised here only when ProcessSelectedItem did not, such as when the
                ' DisplayMember column is missing.
                If Not mbEditValueRaised Then RaiseEvent EditValueChanged()
                Exit Sub
            End If
        End If

        ' With several matches, the popup takes the text box's width and opens.
        poPopup.Width = oText.ActualWidth
        If gList.VisibleRowCount > 0 Then
            poPopup.IsOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Records the owner window so its MouseMove can start a close timer. Movement over the popup
    ''' cancels a pending close unless a selection forced it.
    ''' </summary>
    Private Sub gPopup_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles gPopup.MouseMove
        If moPopupOwner Is Nothing Then
            moPopupOwner = Window.GetWindow(Me)
        End If

        If mdtClosePopups IsNot Nothing Then
            If mbForceClosePopup = False Then
                mdtClosePopups.Enabled = False
                mdtClosePopups.Stop()
                mdtClosePopups = Nothing
            End If
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Starts a 500 ms close unless a timer is already running. The popup closes unless the pointer
    ''' returns over the popup before the timer fires.
    ''' </summary>
    Private Sub moPopupOwner_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles moPopupOwner.MouseMove
        If mdtClosePopups Is Nothing Then
            mdtClosePopups = New System.Windows.Forms.Timer()
            mdtClosePopups.Interval = 500
            mdtClosePopups.Enabled = True
            mdtClosePopups.Start()
        End If
    End Sub

    ''' <summary>
    ''' Clears the force flag, drops the timer and closes the popup. It also stops watching the
    ''' owner window and clears the search so the next drop-down shows every row.
    ''' </summary>
    Private Sub mdtClosePopups_Tick(sender As Object, e As EventArgs) Handles mdtClosePopups.Tick
        mbForceClosePopup = False
        mdtClosePopups.Enabled = False
        mdtClosePopups.Stop()
        mdtClosePopups = Nothing
        If poPopup.IsOpen Then poPopup.IsOpen = False

        moPopupOwner = Nothing
        If gList Is Nothing Then
        Else
            If gList.View Is Nothing Then
            Else
                gList.View.SearchString = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the font size from the application's "MyAppSkin" resource each time the control
    ''' becomes visible, leaving it unchanged if that resource is absent or not an AppSkin.
    ''' </summary>
    Private Sub MyLookupControl_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.IsVisible Then
            Dim oSkin As KHSkins.AppSkin = Nothing
            If Application.Current IsNot Nothing Then
                If Application.Current.Resources IsNot Nothing Then
                    If Application.Current.Resources.Contains("MyAppSkin") Then
                        Try
                            oSkin = TryCast(Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
                        Catch
                        End Try
                    End If
                End If
            End If
            If Not (oSkin Is Nothing) Then
                Me.FontSize = oSkin.DefaultFontSize
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hooks the containing window for its LocationChanged and MouseDown events.
    ''' </summary>
    Private Sub MyLookupControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        moOwner = Window.GetWindow(Me)
    End Sub

    ''' <summary>
    ''' Closes the popup whenever the window moves.
    ''' </summary>
    Private Sub moOwner_LocationChanged(sender As Object, e As EventArgs) Handles moOwner.LocationChanged
        If poPopup.IsOpen Then poPopup.IsOpen = False
    End Sub

    ''' <summary>
    ''' A mouse press anywhere on the window closes the popup after 150 ms unless a timer is already
    ''' running.
    ''' </summary>
    Private Sub moOwner_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles moOwner.MouseDown
        If mdtClosePopups Is Nothing Then
            mdtClosePopups = New System.Windows.Forms.Timer()
            mdtClosePopups.Interval = 150
            mdtClosePopups.Enabled = True
            mdtClosePopups.Start()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the popup. Marking each path handled keeps the press from reaching the button.
    ''' </summary>
    Private Sub btnPopup_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles btnPopup.PreviewMouseDown
        If gList Is Nothing Then
            poPopup.IsOpen = False
            e.Handled = True
            Exit Sub
        End If

        If poPopup.IsOpen Then
            poPopup.IsOpen = False
            e.Handled = True
            Exit Sub
        End If

        poPopup.Width = oText.ActualWidth
        ' An empty filtered list is reset to all rows, so the popup does not open empty.
        If gList.VisibleRowCount = 0 Then
            If gList.View.SearchString <> "" Then
                gList.View.SearchString = ""
                RaiseEvent ResetColumns()
            End If
        End If
        poPopup.IsOpen = True
        e.Handled = True
        Exit Sub

    End Sub

    ''' <summary>
    ''' Opens the popup as the button does but never toggles it closed, and closes it when there is
    ''' no grid yet.
    ''' </summary>
    Public Sub DropDown()
        If gList Is Nothing Then
            poPopup.IsOpen = False
            Exit Sub
        End If
        poPopup.Width = oText.ActualWidth
        If gList.VisibleRowCount = 0 Then
            If gList.View.SearchString <> "" Then
                gList.View.SearchString = ""
                RaiseEvent ResetColumns()
            End If
        End If
        poPopup.IsOpen = True
    End Sub
End Class
