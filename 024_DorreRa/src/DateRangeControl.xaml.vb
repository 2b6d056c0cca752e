' Lets the user pick a date range in a popup, either as a single date, a from–to pair of editors,
' a month of a year, a whole year, or a quick pick of a recent period. Every editor, radio and key
' handler ends in CalculateDateRange. That method reads whichever mode is active, stores the
' result in mdtFromDate and mdtToDate, and writes a compact label into txtDateRange. A shared
' mbLoading flag keeps handlers quiet while code changes the editors itself. The dates are saved
' when the popup opens so that Cancel or Escape can put them back. RangeChanged is raised on OK,
' on a quick pick and on Clear, and GetDTSearchDateRange turns the stored range into wildcard
' search text.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Runtime.CompilerServices
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid

''' <summary>
''' INotifyPropertyChanged is raised only by the InputHidden and HeaderName setters; changes to the
''' date range are reported through the RangeChanged event instead.
''' </summary>
Public Class DateRangeControl
    Implements IDisposable, INotifyPropertyChanged

    Dim _oOwner As Object
    Public Property oOwner As Object
        Get
            Return _oOwner
        End Get
        Set(value As Object)
            _oOwner = value
        End Set
    End Property

    ''' <summary>
    ''' While True, the change handlers for the editors, radios, year text and month list skip mode
    ''' switching and recalculation. This lets a method set several controls in a row without each
    ''' change starting its own cascade, but every path that sets it must clear it again before
    ''' calling CalculateDateRange.
    ''' </summary>
    Dim mbLoading As Boolean
    ''' <summary>
    ''' Set to the hosting window when the control loads, so that moving or resizing that window can
    ''' close the popup, which would otherwise stay where it was.
    ''' </summary>
    Dim WithEvents moPopupOwner As Window

    ''' <summary>
    ''' One-shot requests from the quick-pick areas: a handler sets one flag and calls
    ''' CalculateDateRange, which uses the first set flag in its If chain, clears it and skips the
    ''' editor-based modes for that one call.
    ''' </summary>
    Dim mbLastWeek As Boolean
    Dim mbLastMonth As Boolean
    Dim mbLastThreeMonths As Boolean
    Dim mbLastSixMonths As Boolean
    Dim mbLastNineMonths As Boolean
    Dim mbLastYear As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Dim mbInputHidden As Boolean = False
    ''' <summary>
    ''' When the dependency property changes, for example through XAML or a binding, its callback
    ''' collapses or shows both the prompt area and the range text.
    ''' </summary>
    Public Shared ReadOnly InputHiddenProperty As DependencyProperty = DependencyProperty.Register("InputHidden", GetType(Boolean), GetType(DateRangeControl), New PropertyMetadata(False, AddressOf OnInputHiddenPropertyChanged))
    Private Shared Sub OnInputHiddenPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim oControl As DateRangeControl = CType(d, DateRangeControl)
        oControl.OnInputHiddenPropertyChanged(e)
    End Sub
    Protected Overridable Sub OnInputHiddenPropertyChanged(e As DependencyPropertyChangedEventArgs)
        ' If the new value cannot be cast to Boolean, the previous field value is kept and the
        ' visibility is applied again from it.
        Try
            mbInputHidden = CType(e.NewValue, Boolean)
        Catch
        End Try
        ' The named parts may not exist yet, so each one is checked for Nothing before its
        ' Visibility is touched.
        If Not gPrompt Is Nothing Then
            If mbInputHidden Then
                gPrompt.Visibility = Windows.Visibility.Collapsed
            Else
                gPrompt.Visibility = Windows.Visibility.Visible
            End If
        End If
        If Not txtDateRange Is Nothing Then
            If mbInputHidden Then
                txtDateRange.Visibility = Windows.Visibility.Collapsed
            Else
                txtDateRange.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub
    ''' <summary>
    ''' The wrapper writes the field directly rather than going through SetValue. Code that sets
    ''' InputHidden therefore runs this setter, while XAML and bindings reach the callback above;
    ''' both paths apply the same visibility rule.
    ''' </summary>
    Public Property InputHidden As Boolean
        Get
            Return mbInputHidden
        End Get
        Set(value As Boolean)
            mbInputHidden = value
            If Not gPrompt Is Nothing Then
                If mbInputHidden Then
                    gPrompt.Visibility = Windows.Visibility.Collapsed
                Else
                    gPrompt.Visibility = Windows.Visibility.Visible
                End If
            End If
            If Not txtDateRange Is Nothing Then
                If mbInputHidden Then
                    txtDateRange.Visibility = Windows.Visibility.Collapsed
                Else
                    txtDateRange.Visibility = Windows.Visibility.Visible
                End If
            End If
            NotifyPropertyChanged("InputHidden")
        End Set
    End Property

    Dim msHeaderName As String = String.Empty
    Public Shared ReadOnly HeaderNameProperty As DependencyProperty = DependencyProperty.Register("HeaderName", GetType(String), GetType(DateRangeControl), New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnHeaderNamePropertyChanged)))
    Private Shared Sub OnHeaderNamePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim oControl As DateRangeControl = CType(d, DateRangeControl)
        oControl.OnHeaderNamePropertyChanged(e)
    End Sub
    Protected Overridable Sub OnHeaderNamePropertyChanged(e As DependencyPropertyChangedEventArgs)
        ' TryCast yields Nothing when the new value is not a String.
        msHeaderName = TryCast(e.NewValue, String)
    End Sub
    Public Property HeaderName As String
        Get
            Return msHeaderName
        End Get
        Set(value As String)
            msHeaderName = value
            NotifyPropertyChanged("HeaderName")
        End Set
    End Property

    Dim mdtFromDate As Date
    Dim mdtToDate As Date
    ''' <summary>
    ''' The getter returns the stored field, but the setter only moves the editors and radios. The
    ''' field changes when CalculateDateRange reads the editors back at the end.
    ''' </summary>
    Public Property FromDate As Date
        Get
            Return mdtFromDate
        End Get
        Set(value As Date)
            ' Setting radios and editors with mbLoading on keeps their Checked and
            ' EditValueChanged handlers from clearing editors or switching modes halfway through.
            mbLoading = True
            ' In from–to mode the range is kept ordered by pushing To forward when the new From is
            ' later than it; in any other mode the control switches to single-date mode.
            If radToDate.IsChecked Then
                If value > dxToDate.DateTime Then
                    dxToDate.DateTime = value
                End If
                dxFromDate.DateTime = value
            Else
                radMonthYear.IsChecked = False
                radYear.IsChecked = False
                radFromDate.IsChecked = True
                dxFromDate.DateTime = value
            End If
            mbLoading = False
            ' mbLoading must be False again here so that later user edits are handled.
            ' CalculateDateRange then copies the editor values into mdtFromDate and mdtToDate.
            CalculateDateRange()
        End Set
    End Property
    ''' <summary>
    ''' Assigning ToDate always leaves the control in from–to mode, whatever mode it was in before.
    ''' </summary>
    Public Property ToDate As Date
        Get
            Return mdtToDate
        End Get
        Set(value As Date)
            mbLoading = True
            If radFromDate.IsChecked Then
                radFromDate.IsChecked = False
                radToDate.IsChecked = True
                ' If the new To is on or before From, From is pulled back to the same day, giving
                ' a one-day range instead of an inverted one.
                If value <= dxFromDate.DateTime Then
                    dxFromDate.DateTime = value
                End If
                dxToDate.DateTime = value
                ' EditValue is set as well as DateTime because CalculateDateRange ignores the To
                ' editor while its EditValue is Nothing.
                dxToDate.EditValue = value
            Else
                radMonthYear.IsChecked = False
                radYear.IsChecked = False
                radFromDate.IsChecked = False
                radToDate.IsChecked = True
                If value <= dxFromDate.DateTime Then
                    dxFromDate.DateTime = value
                End If
                dxToDate.DateTime = value
                dxToDate.EditValue = value
            End If
            mbLoading = False
            CalculateDateRange()
        End Set
    End Property

    ''' <summary>
    ''' Uses the first matching source in a fixed priority (a pending quick pick, then the checked
    ''' radio) to set both stored dates. It then builds the shortest label that describes them
    ''' exactly. If the active mode has no usable input, the stored dates stay as they were.
    ''' </summary>
    Private Sub CalculateDateRange()
        Dim dt1 As Date
        If mbLastWeek Then
            mbLastWeek = False
            mdtToDate = Date.Now.Date
            ' Both ends are midnight-truncated, and the range is eight calendar days inclusive: To
            ' is today and From is the same weekday one week earlier.
            mdtFromDate = DateAdd(DateInterval.Day, -7, Date.Now.Date)
        ElseIf mbLastMonth Then
            mbLastMonth = False
            mdtToDate = Date.Now.Date
            ' DateAdd by months clamps to the last valid day. If To is the 31st and the previous
            ' month has 30 days, From becomes the 30th.
            mdtFromDate = DateAdd(DateInterval.Month, -1, mdtToDate)
        ElseIf mbLastThreeMonths Then
            mbLastThreeMonths = False
            mdtToDate = Date.Now.Date
            mdtFromDate = DateAdd(DateInterval.Month, -3, mdtToDate)
        ElseIf mbLastSixMonths Then
            mbLastSixMonths = False
            mdtToDate = Date.Now.Date
            mdtFromDate = DateAdd(DateInterval.Month, -6, mdtToDate)
        ElseIf mbLastNineMonths Then
            mbLastNineMonths = False
            mdtToDate = Date.Now.Date
            mdtFromDate = DateAdd(DateInterval.Month, -9, mdtToDate)
        ElseIf mbLastYear Then
            mbLastYear = False
            mdtToDate = Date.Now.Date
            mdtFromDate = DateAdd(DateInterval.Month, -12, mdtToDate)
        ElseIf radFromDate.IsChecked Then
            If Not dxFromDate.EditValue Is Nothing Then
                mdtFromDate = dxFromDate.DateTime.Date
                mdtToDate = dxFromDate.DateTime.Date
            End If
        ElseIf radToDate.IsChecked Then
            ' Each end is taken only when its editor holds a value, so an empty editor keeps that
            ' end's previous stored date.
            If Not dxFromDate.EditValue Is Nothing Then
                mdtFromDate = dxFromDate.DateTime.Date
            End If
            If Not dxToDate.EditValue Is Nothing Then
                mdtToDate = dxToDate.DateTime.Date
            End If
        ElseIf radMonthYear.IsChecked Then
            Dim sDate As String
            ' Builds a "yyyy-MM-" prefix. Adding 100 and dropping the first digit zero-pads the
            ' month: month 3 gives 103, then "03". With no month selected, the current month is
            ' used.
            If lMonth.SelectedIndex < 0 Then
                sDate = txtYear.Text.ToString & "-" & (100 + Date.Today.Month).ToString.Substring(1) & "-"
            Else
                sDate = txtYear.Text.ToString & "-" & (101 + lMonth.SelectedIndex).ToString.Substring(1) & "-"
            End If
            ' If the year text is empty or does not form a valid date, the stored range is left
            ' unchanged.
            If IsDate(sDate & "01") Then
                mdtFromDate = CType(sDate & "01", Date)
                ' The last day of the month is found as the first of the next month minus one day,
                ' so February and 30-day months come out right without a table.
                mdtToDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CType(sDate & "01", Date)))
            End If
        ElseIf radYear.IsChecked Then
            ' Whole-year mode spans the 1st of January to the 31st of December of the typed year,
            ' under the same validity check.
            If IsDate(txtYear.Text & "-01-01") Then
                mdtFromDate = CType(txtYear.Text & "-01-01", Date)
                mdtToDate = CType(txtYear.Text & "-12-31", Date)
            End If
        End If
        ' Equal ends, or a To still at Date's default value, give a single-date label. If From is
        ' also at the default, the label is blank.
        If mdtFromDate = mdtToDate Or mdtToDate = #12:00:00 AM# Then
            If mdtFromDate = #12:00:00 AM# Then
                txtDateRange.Text = ""
            Else
                txtDateRange.Text = Format(mdtFromDate, "dd MMM yyyy")
            End If
        Else
            'Single month, single year, two consecutive months in the same year or a range going across multiple years
            If mdtFromDate.Year = mdtToDate.Year Then
                ' A whole single month means From is the 1st and the day after To is a 1st in the
                ' same month; that range shows as "MMM yyyy".
                If mdtFromDate.Month = mdtToDate.Month Then
                    dt1 = DateAdd(DateInterval.Day, 1, mdtToDate)
                    If dt1.Day = 1 Then
                        'the day following the mdtToDate is the first day of the mont.
                        If mdtFromDate.Day = 1 Then
                            txtDateRange.Text = Format(mdtFromDate, "MMM yyyy")
                            Exit Sub
                        End If
                    End If
                End If
                ' A range from the 1st of January to the 31st of December of the same year shows
                ' as the year alone.
                If mdtFromDate.Day = 1 Then
                    If mdtFromDate.Month = 1 AndAlso mdtToDate.Month = 12 AndAlso mdtToDate.Day = 31 Then
                        'If we get here, the range is simply the year.
                        txtDateRange.Text = Format(mdtFromDate, "yyyy")
                        Exit Sub
                    Else
                        ' From on the 1st and To on a month's last day in the same year shows "MMM
                        ' - MMM yyyy", whether the months are adjacent or several apart.
                        dt1 = DateAdd(DateInterval.Day, 1, mdtToDate)
                        If dt1.Day = 1 Then
                            'two consecutive moinths - Use format Mon - Mon yyyy
                            txtDateRange.Text = Format(mdtFromDate, "MMM") & " - " & Format(mdtToDate, "MMM yyyy")
                            Exit Sub
                        End If
                    End If
                End If
            Else
                'This is a range spanning different years
                If mdtFromDate.Day = 1 Then
                    ' Across years, whole months at both ends show as "MMM yyyy - MMM yyyy";
                    ' anything else falls through to full dates.
                    dt1 = DateAdd(DateInterval.Day, 1, mdtToDate)
                    If dt1.Day = 1 Then
                        txtDateRange.Text = Format(mdtFromDate, "MMM yyyy") & " - " & Format(mdtToDate, "MMM yyyy")
                        Exit Sub
                    End If
                End If
            End If
            ' Fallback for any range that does not start and end on month boundaries, for example
            ' the 1st to the 15th of a month.
            txtDateRange.Text = Format(mdtFromDate, "dd MMM yyyy") & " - " & Format(mdtToDate, "dd MMM yyyy")
        End If
    End Sub

    ''' <summary>
    ''' Toggles the popup. Closing it this way restores the saved dates, like Cancel. Opening it
    ''' saves the current dates, resets every mode, and preselects single-date or from–to mode from
    ''' the stored range. StayOpen is passed to the popup's StaysOpen before either path.
    ''' </summary>
    Public Sub PromptForDateRange(StayOpen As Boolean)
        popRange.StaysOpen = StayOpen
        ' Reassigning through FromDate and ToDate sends the saved values through the editors, so
        ' the control ends in from–to mode.
        If popRange.IsOpen Then
            popRange.IsOpen = False
            Me.FromDate = mdtOldFromDate
            Me.ToDate = mdtOldToDate
            Me.CalculateDateRange()
        Else
            ' This snapshot is what CancelClicked and a second call to this method restore.
            mdtOldFromDate = mdtFromDate
            mdtOldToDate = mdtToDate
            ' Clearing the month, year and radios happens under mbLoading so their handlers do not
            ' clear the editors or recalculate.
            mbLoading = True
            lMonth.SelectedIndex = -1
            txtYear.Text = ""
            radFromDate.IsChecked = False
            radToDate.IsChecked = False
            radMonthYear.IsChecked = False
            radYear.IsChecked = False
            popRange.IsOpen = True
            ' A real range opens in from–to mode. A missing From is filled with today, and the To
            ' editor receives the stored To unchanged.
            If mdtFromDate < mdtToDate Then
                If mdtFromDate = #12:00:00 AM# Then
                    mdtFromDate = Date.Now.Date
                End If
                dxFromDate.DateTime = mdtFromDate
                dxFromDate.DateTime = mdtFromDate
                dxToDate.DateTime = mdtToDate
                radToDate.IsChecked = True
            Else
                ' With both dates at the default, both are set to today and written through
                ' EditValue, so the editors are no longer empty when CalculateDateRange checks
                ' them.
                If mdtFromDate = #12:00:00 AM# Then
                    mdtFromDate = Date.Now.Date
                    mdtToDate = mdtFromDate
                    mbLoading = True
                    dxFromDate.EditValue = mdtFromDate
                    dxToDate.EditValue = mdtToDate
                    mbLoading = False
                End If
                dxFromDate.DateTime = mdtFromDate
                radFromDate.IsChecked = True
            End If
            mbLoading = False
            Me.CalculateDateRange()
        End If
    End Sub

    ''' <summary>
    ''' Dates saved when the popup opens, used to undo edits on Cancel, Escape or a second prompt.
    ''' </summary>
    Dim mdtOldFromDate As Date
    Dim mdtOldToDate As Date
    ''' <summary>
    ''' Releasing the mouse on the prompt area opens the popup with StaysOpen set, or closes it and
    ''' restores the saved dates if it is already open.
    ''' </summary>
    Private Sub gPrompt_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gPrompt.MouseUp
        PromptForDateRange(True)
    End Sub

    Sub New()
        ' This call is required by the (Visual Studio generated) designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Fills the month list and starts in single-date mode before any dates are set. With both
    ''' stored dates at the default, the closing CalculateDateRange leaves the label blank.
    ''' </summary>
    Private Sub DateRangeControl_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        mbLoading = True
        'We now set up the combobox for month selection

        Dim oMonthList As New List(Of MonthItem)
        Dim oMonth As MonthItem
        ' Counting from 101 to 112 and dropping the first digit gives zero-padded month numbers
        ' "01" to "12".
        For I As Integer = 101 To 112
            oMonth = New MonthItem
            oMonth.MonthNumber = I - 100
            ' Formatting the 1st of each month in a fixed year with "MMMM" gives the full month
            ' name in the current culture.
            oMonth.Month = Format(CType("2000-" & I.ToString.Substring(1) & "-01", Date), "MMMM")
            oMonthList.Add(oMonth)
        Next
        lMonth.ItemsSource = oMonthList
        radFromDate.IsChecked = False
        radToDate.IsChecked = False
        radMonthYear.IsChecked = False
        radYear.IsChecked = False
        popRange.IsOpen = False
        ' Checked under mbLoading, so the single-date handler does not fill the From editor with
        ' today here.
        radFromDate.IsChecked = True
        mbLoading = False
        CalculateDateRange()
    End Sub

    ' IDisposable
    Private disposedValue As Boolean

    ''' <summary>
    ''' Closes an open popup and drops the window reference. Assigning Nothing to a WithEvents field
    ''' also detaches its LocationChanged and SizeChanged handlers.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If popRange.IsOpen Then popRange.IsOpen = False
                If Not moPopupOwner Is Nothing Then moPopupOwner = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' The popup is positioned once when opened, so it is closed when the hosting window moves or
    ''' is resized.
    ''' </summary>
    Private Sub moPopupOwner_LocationChanged(sender As Object, e As System.EventArgs) Handles moPopupOwner.LocationChanged
        If popRange.IsOpen Then
            popRange.IsOpen = False
        End If
    End Sub

    Private Sub moPopupOwner_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles moPopupOwner.SizeChanged
        If popRange.IsOpen Then
            popRange.IsOpen = False
        End If
    End Sub

    Private Sub DateRangeControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The window is only available once the control is in the visual tree, so it is fetched on
        ' Loaded rather than in the constructor.
        moPopupOwner = Window.GetWindow(Me)
    End Sub

    Private Sub txtYear_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtYear.GotFocus
        ' The year box serves both month-year and whole-year modes, so focusing it selects
        ' whole-year mode unless month-year is already chosen.
        If radMonthYear.IsChecked <> True Then
            radYear.IsChecked = True
        End If
    End Sub

    Private Sub txtYear_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles txtYear.KeyUp
        If e.Key = Key.Return Or e.Key = Input.Key.Enter Then
            OkClicked()
        ElseIf e.Key = Key.Escape Then
            CancelClicked()
        End If
    End Sub

    ''' <summary>
    ''' Rejects each typed fragment unless it is a non-negative integer of at most four digits. Only
    ''' the fragment is checked, not the resulting text.
    ''' </summary>
    Private Sub txtYear_PreviewTextInput(sender As Object, e As Input.TextCompositionEventArgs) Handles txtYear.PreviewTextInput
        Dim nInput As Integer
        Dim bNaN As Boolean = False
        Try
            nInput = CType(e.Text, Integer)
        Catch
            bNaN = True
        End Try
        If bNaN Then
            e.Handled = True
        Else
            ' Comparing with the round-tripped number rejects fragments that convert but are not
            ' plain digits, such as a sign or surrounding spaces.
            If nInput.ToString <> e.Text Then
                e.Handled = True
            Else
                If nInput < 0 Then
                    e.Handled = True
                Else
                    If nInput > 9999 Then
                        e.Handled = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Typing a year recalculates at once, so the label follows each keystroke in month-year or
    ''' year mode.
    ''' </summary>
    Private Sub txtYear_TextChanged(sender As Object, e As Controls.TextChangedEventArgs) Handles txtYear.TextChanged
        If Not mbLoading Then
            CalculateDateRange()
        End If
    End Sub

    Private Sub lMonth_GotFocus(sender As Object, e As RoutedEventArgs) Handles lMonth.GotFocus
        ' Focusing the month list selects month-year mode, whose handler fills in a default month
        ' and year if they are missing.
        radMonthYear.IsChecked = True
    End Sub

    ''' <summary>
    ''' Editing To switches to from–to mode before recalculating.
    ''' </summary>
    Private Sub dxToDate_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles dxToDate.EditValueChanged
        If Not mbLoading Then
            radToDate.IsChecked = True
            CalculateDateRange()
        End If
    End Sub

    Private Sub dxFromDate_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles dxFromDate.EditValueChanged
        If Not mbLoading Then
            ' Editing From picks from–to mode when To already has a value, and single-date mode
            ' otherwise.
            If Not dxToDate.EditValue Is Nothing Then
                radToDate.IsChecked = True
            Else
                radFromDate.IsChecked = True
            End If
            CalculateDateRange()
        End If
    End Sub

    ''' <summary>
    ''' Whole-year mode clears the month and both date editors and defaults the year to the current
    ''' one, all under mbLoading so those changes do not recalculate on their own.
    ''' </summary>
    Private Sub radYear_Checked(sender As Object, e As RoutedEventArgs) Handles radYear.Checked
        If Not mbLoading Then
            mbLoading = True
            lMonth.SelectedIndex = -1
            dxFromDate.Clear()
            dxToDate.Clear()
            If txtYear.Text = "" Then
                txtYear.Text = Date.Now.Date.Year.ToString
            End If
            mbLoading = False
            CalculateDateRange()
        End If
    End Sub

    ''' <summary>
    ''' Month-year mode defaults to the current month and year where missing, then clears the date
    ''' editors.
    ''' </summary>
    Private Sub radMonthYear_Checked(sender As Object, e As RoutedEventArgs) Handles radMonthYear.Checked
        If Not mbLoading Then
            mbLoading = True
            If lMonth.SelectedIndex < 0 Then
                lMonth.SelectedIndex = Date.Now.Month - 1
            End If
            If txtYear.Text = "" Then
                txtYear.Text = Date.Now.Year
            End If
            dxFromDate.Clear()
            dxToDate.Clear()
            mbLoading = False
            CalculateDateRange()
        End If
    End Sub

    ''' <summary>
    ''' Single-date mode makes sure From holds a value, defaulting to today, and clears To, the
    ''' month and the year.
    ''' </summary>
    Private Sub radFromDate_Checked(sender As Object, e As RoutedEventArgs) Handles radFromDate.Checked
        If Not mbLoading Then
            mbLoading = True
            If dxFromDate.EditValue Is Nothing Then
                dxFromDate.DateTime = Date.Now.Date
                dxFromDate.EditValue = dxFromDate.DateTime
            End If
            If dxFromDate.EditValue.ToString = "" Then
                dxFromDate.DateTime = Date.Now.Date
            End If
            dxToDate.Clear()
            lMonth.SelectedIndex = -1
            txtYear.Text = ""
            mbLoading = False
            CalculateDateRange()
        End If
    End Sub

    ''' <summary>
    ''' From–to mode fills each empty editor with today and raises To to From if To is earlier, so
    ''' the range is never inverted when this mode is entered.
    ''' </summary>
    Private Sub radToDate_Checked(sender As Object, e As RoutedEventArgs) Handles radToDate.Checked
        If Not mbLoading Then
            mbLoading = True
            If dxFromDate.EditValue Is Nothing Then
                dxFromDate.DateTime = Date.Now.Date
                dxFromDate.EditValue = dxFromDate.DateTime
            End If
            If dxFromDate.EditValue.ToString = "" Then
                dxFromDate.DateTime = Date.Now.Date
            End If
            If dxToDate.EditValue Is Nothing Then
                dxToDate.DateTime = Date.Now.Date
                dxToDate.EditValue = dxToDate.DateTime
            End If
            If dxToDate.EditValue.ToString = "" Then
                dxToDate.DateTime = Date.Now.Date
            End If
            If dxToDate.DateTime < dxFromDate.DateTime Then dxToDate.DateTime = dxFromDate.DateTime
            lMonth.SelectedIndex = -1
            txtYear.Text = ""
            mbLoading = False
            CalculateDateRange()
        End If
    End Sub

    ''' <summary>
    ''' Quick picks close the popup, set their one-shot flag, recalculate and notify at once, with
    ''' no OK step. The date editors are not updated.
    ''' </summary>
    Private Sub gQPLastWeek_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gQPLastWeek.MouseUp
        popRange.IsOpen = False
        mbLastWeek = True
        CalculateDateRange()
        RaiseEvent RangeChanged()
    End Sub

    Private Sub gQPLastMonth_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gQPLastMonth.MouseUp
        popRange.IsOpen = False
        mbLastMonth = True
        CalculateDateRange()
        RaiseEvent RangeChanged()
    End Sub

    Private Sub QPPreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles gQPLast6Months.PreviewMouseDown,
                                                                                              gQPLast3Months.PreviewMouseDown,
                                                                                              gQPLastWeek.PreviewMouseDown,
                                                                                              gQPLastYear.PreviewMouseDown,
                                                                                              gQPLast9Months.PreviewMouseDown,
                                                                                              gQPLastMonth.PreviewMouseDown
        ' Marking the press as handled stops it from going further, so only the release handlers
        ' act on these areas.
        e.Handled = True
    End Sub

    Private Sub gQPLast3Months_PreviewMouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gQPLast3Months.PreviewMouseUp
        popRange.IsOpen = False
        mbLastThreeMonths = True
        CalculateDateRange()
        RaiseEvent RangeChanged()
    End Sub

    Private Sub gQPLast6Months_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gQPLast6Months.MouseUp
        popRange.IsOpen = False
        mbLastSixMonths = True
        CalculateDateRange()
        RaiseEvent RangeChanged()
    End Sub

    Private Sub gQPLast9Months_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gQPLast9Months.MouseUp
        popRange.IsOpen = False
        mbLastNineMonths = True
        CalculateDateRange()
        RaiseEvent RangeChanged()
    End Sub

    Private Sub gQPLastYear_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gQPLastYear.MouseUp
        popRange.IsOpen = False
        mbLastYear = True
        CalculateDateRange()
        RaiseEvent RangeChanged()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        OkClicked()
    End Sub

    ''' <summary>
    ''' Shared by the OK button and the Enter key in the editors, month list and year box.
    ''' </summary>
    Private Sub OkClicked()
        popRange.IsOpen = False
        CalculateDateRange()
        RaiseEvent RangeChanged()
    End Sub

    ''' <summary>
    ''' Unlike ClearRange, this leaves the editors and radios as they are and raises RangeChanged
    ''' with both dates at Date's default value.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        popRange.IsOpen = False
        mdtFromDate = #12:00:00 AM#
        mdtToDate = #12:00:00 AM#
        txtDateRange.Text = String.Empty
        RaiseEvent RangeChanged()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        CancelClicked()
    End Sub

    ''' <summary>
    ''' Restores the snapshot through the FromDate and ToDate setters, so the editors show the
    ''' restored dates and the control ends in from–to mode. RangeChanged is not raised.
    ''' </summary>
    Private Sub CancelClicked()
        popRange.IsOpen = False
        Me.FromDate = mdtOldFromDate
        Me.ToDate = mdtOldToDate
        Me.CalculateDateRange()
    End Sub

    ''' <summary>
    ''' Raised after OK, a quick pick or the Clear button, once mdtFromDate and mdtToDate hold the
    ''' new range.
    ''' </summary>
    Public Event RangeChanged()

    Private Sub lMonth_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles lMonth.KeyUp
        If e.Key = Key.Return Or e.Key = Input.Key.Enter Then
            OkClicked()
        ElseIf e.Key = Key.Escape Then
            CancelClicked()
        End If
    End Sub

    Private Sub dxFromDate_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles dxFromDate.KeyUp
        If e.Key = Key.Return Or e.Key = Input.Key.Enter Then
            OkClicked()
        ElseIf e.Key = Key.Escape Then
            CancelClicked()
        End If
    End Sub

    Private Sub dxToDate_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles dxToDate.KeyUp
        If e.Key = Key.Return Or e.Key = Input.Key.Enter Then
            OkClicked()
        ElseIf e.Key = Key.Escape Then
            CancelClicked()
        End If
    End Sub

    ''' <summary>
    ''' Turns the stored range into wildcard terms joined by " or ". It walks dt1 forward from From,
    ''' each time using the largest block that still fits before To: a whole year, a whole month, a
    ''' ten-day block, or a single day. Every block except a year adds one term for compact digits
    ''' and one with hyphens. Either date left at the default gives an empty string.
    ''' </summary>
    Public Function GetDTSearchDateRange() As String
        Dim oList As New List(Of String)
        Dim dt1 As Date = mdtFromDate
        Dim dt2 As Date = mdtToDate
        Dim nPYear As Integer
        Dim nPM1 As Integer
        Dim nPM2 As Integer
        Dim nPD1 As Integer
        Dim nPD2 As Integer
        Dim nDYear As Integer
        Dim nDM1 As Integer
        Dim nDM2 As Integer
        Dim nDD1 As Integer
        Dim nDD2 As Integer

        If dt1 = #12:00:00 AM# Then Return ""
        If dt2 = #12:00:00 AM# Then Return ""

        ' Both ends are split into digits on every pass. Only dt1 changes, so dt2's digits stay
        ' the same each time.
        Do While dt1 <= dt2
            'Get the digit (text) values from the dates
            GetDateNumbers(dt1, nPYear, nPM1, nPM2, nPD1, nPD2)
            GetDateNumbers(dt2, nDYear, nDM1, nDM2, nDD1, nDD2)
            ' A year block needs dt1 on the 1st of January and To in a later year or on the 31st
            ' of December. From the 1st of January of one year to the 15th of March of the next
            ' gives that year's term first, then two whole months, then a "0*" block and single
            ' days 10 to 15.
            If Format(dt1, "MMdd") = "0101" AndAlso (nDYear > nPYear Or (nDYear = nPYear And Format(dt2, "MMdd") = "1231")) Then
                'We have found an entire calendar year that can be found using year followed by an asterisk
                oList.Add(nPYear.ToString & "*")
                dt1 = DateAdd(DateInterval.Year, 1, dt1)
            ElseIf Format(dt1, "dd") = "01" AndAlso (Format(dt2, "yyyyMM") > Format(dt1, "yyyyMM") Or (Format(dt2, "yyyyMM") = Format(dt1, "yyyyMM") And Format(DateAdd(DateInterval.Day, 1, dt2), "dd") = "01")) Then
                'We have found an entire calendar month that can be found using year, month followed by an asterisk
                'Searching for 2001-02* May inadevertently find documents that start with 2001-020* to 2001-029*, so we need to add two searches
                oList.Add(nPYear.ToString & Format(dt1, "MM") & "*")
                oList.Add(nPYear.ToString & "-" & Format(dt1, "MM") & "*")
                ' Advancing one month keeps dt1 on a 1st, so a run of whole months is emitted one
                ' month at a time.
                dt1 = DateAdd(DateInterval.Month, 1, dt1)
            ElseIf Format(dt1, "yyyyMM") < Format(dt2, "yyyyMM") Then
                If Format(dt1, "dd") = "01" Then
                    oList.Add(Format(dt1, "yyyyMM") & "0*")
                    oList.Add(Format(dt1, "yyyy-MM") & "-0*")
                    dt1 = DateAdd(DateInterval.Day, 9, dt1)
                ElseIf Format(dt1, "dd") = "10" Then
                    oList.Add(Format(dt1, "yyyyMM") & "1*")
                    oList.Add(Format(dt1, "yyyy-MM") & "-1*")
                    dt1 = DateAdd(DateInterval.Day, 10, dt1)
                ElseIf Format(dt1, "dd") = "20" Then
                    oList.Add(Format(dt1, "yyyyMM") & "2*")
                    oList.Add(Format(dt1, "yyyy-MM") & "-2*")
                    ' In February, the "2*" block runs to the end of the month, so dt1 jumps
                    ' straight to the 1st of March of that year.
                    If nPM1 = 0 AndAlso nPM2 = 2 Then
                        dt1 = CType(nPYear.ToString & "-03-01", Date)
                    Else
                        dt1 = DateAdd(DateInterval.Day, 10, dt1)
                    End If
                Else
                    ' Days that are not the start of a ten-day block are added one at a time until
                    ' dt1 reaches the next block boundary or the next month.
                    oList.Add(Format(dt1, "yyyyMMdd") & "*")
                    oList.Add(Format(dt1, "yyyy-MM-dd") & "*")
                    dt1 = DateAdd(DateInterval.Day, 1, dt1)
                End If
            Else
                ' In To's own month, a block is used only when To's tens digit shows the whole
                ' block fits. From the 5th to the 25th, days 5 to 9 come singly, then "1*" since 2
                ' > 1, then days 20 to 25 singly since 2 is not > 2.
                If Format(dt1, "dd") = "01" AndAlso nDD1 > 0 Then
                    oList.Add(Format(dt1, "yyyyMM") & "0*")
                    oList.Add(Format(dt1, "yyyy-MM") & "-0*")
                    dt1 = DateAdd(DateInterval.Day, 9, dt1)
                ElseIf Format(dt1, "dd") = "10" AndAlso nDD1 > 1 Then
                    oList.Add(Format(dt1, "yyyyMM") & "1*")
                    oList.Add(Format(dt1, "yyyy-MM") & "-1*")
                    dt1 = DateAdd(DateInterval.Day, 10, dt1)
                ElseIf Format(dt1, "dd") = "20" AndAlso nDD1 > 2 Then
                    oList.Add(Format(dt1, "yyyyMM") & "2*")
                    oList.Add(Format(dt1, "yyyy-MM") & "-2*")
                    dt1 = DateAdd(DateInterval.Day, 10, dt1)
                Else
                    oList.Add(Format(dt1, "yyyyMMdd") & "*")
                    oList.Add(Format(dt1, "yyyy-MM-dd") & "*")
                    dt1 = DateAdd(DateInterval.Day, 1, dt1)
                End If
            End If
        Loop
        ' The terms are joined in the order they were generated.
        Dim sRange As String = ""
        For Each sVal As String In oList
            If sRange = "" Then
                sRange = sVal
            Else
                sRange = sRange & " or " & sVal
            End If
        Next
        Return sRange
    End Function
    ''' <summary>
    ''' Splits a date's "yyyyMMdd" text into the year and the single month and day digits; nD1 is
    ''' the tens digit of the day, which the ten-day checks compare.
    ''' </summary>
    Private Sub GetDateNumbers(dtDate As Date, ByRef nYear As Integer, ByRef nM1 As Integer, ByRef nM2 As Integer, ByRef nD1 As Integer, ByRef nD2 As Integer)
        Dim sDate As String = Format(dtDate, "yyyyMMdd")
        nYear = CType(sDate.Substring(0, 4), Integer)
        nM1 = CType(sDate.Substring(4, 1), Integer)
        nM2 = CType(sDate.Substring(5, 1), Integer)
        nD1 = CType(sDate.Substring(6, 1), Integer)
        nD2 = CType(sDate.Substring(7, 1), Integer)

    End Sub

    Private Sub txtDateRange_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles txtDateRange.KeyUp
        ' The Delete key on the range text clears the whole range.
        If e.Key = Key.Delete Then
            ClearRange()
        End If
    End Sub

    ''' <summary>
    ''' Resets both dates to Date's default, empties both editors and returns to single-date mode
    ''' under mbLoading, so the closing CalculateDateRange blanks the label. RangeChanged is not
    ''' raised.
    ''' </summary>
    Public Sub ClearRange()
        If popRange.IsOpen Then popRange.IsOpen = False
        mbLoading = True
        mdtFromDate = #12:00:00 AM#
        mdtToDate = #12:00:00 AM#
        dxFromDate.EditValue = Nothing
        dxToDate.EditValue = Nothing
        radYear.IsChecked = False
        radMonthYear.IsChecked = False
        radToDate.IsChecked = False
        radFromDate.IsChecked = True
        mbLoading = False
        CalculateDateRange()
    End Sub

    ''' <summary>
    ''' Choosing a month recalculates immediately; while mbLoading is set, programmatic selection
    ''' changes are ignored.
    ''' </summary>
    Private Sub lMonth_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lMonth.SelectionChanged
        If Not mbLoading Then CalculateDateRange()

    End Sub
End Class
