Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

''' <summary>
''' A date field: the date typed into DateDisplay or picked from the calendar that its button opens.
''' EditValue is the date, or Nothing while the field is empty; text that is not a date puts back the
''' last date when the field is left.
''' </summary>
Public Class DatePicker
    Inherits UserControl

    Public Shared ReadOnly EditValueProperty As DependencyProperty = DependencyProperty.Register("EditValue", GetType(Date?), GetType(DatePicker),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf EditValuePropertyChanged))

    Private Const DisplayFormat As String = "dd MMM yyyy"

    Public ReadOnly DateDisplay As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center}
    Private WithEvents btnCalendar As New Button With {.Content = "▾", .Width = 18, .Focusable = False}
    Private WithEvents calDate As New Calendar
    Private ReadOnly pCalendar As New Popup With {.StaysOpen = False, .Child = calDate}

    Public Property EditValue As Date?
        Get
            Return CType(GetValue(EditValueProperty), Date?)
        End Get
        Set(ByVal value As Date?)
            SetValue(EditValueProperty, value)
        End Set
    End Property

    ''' <summary>The date, as EditValue; the name that the program's pages use.</summary>
    Public Property DateTime As Date?
        Get
            Return EditValue
        End Get
        Set(ByVal value As Date?)
            EditValue = value
        End Set
    End Property

    ''' <summary>The latest date that the calendar offers; Nothing for none.</summary>
    Public Property MaximumDate As Date?
        Get
            Return calDate.DisplayDateEnd
        End Get
        Set(ByVal value As Date?)
            calDate.DisplayDateEnd = value
        End Set
    End Property

    ''' <summary>The earliest date that the calendar offers; Nothing for none.</summary>
    Public Property MinimumDate As Date?
        Get
            Return calDate.DisplayDateStart
        End Get
        Set(ByVal value As Date?)
            calDate.DisplayDateStart = value
        End Set
    End Property

    ''' <summary>While True, the date can be read but neither typed nor picked.</summary>
    Public Property IsReadOnly As Boolean
        Get
            Return DateDisplay.IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            DateDisplay.IsReadOnly = value
            btnCalendar.IsEnabled = Not value
        End Set
    End Property

    Public Sub New()
        Dim oPanel As New DockPanel
        DockPanel.SetDock(btnCalendar, Dock.Right)
        oPanel.Children.Add(btnCalendar)
        oPanel.Children.Add(pCalendar)
        oPanel.Children.Add(DateDisplay)
        pCalendar.PlacementTarget = DateDisplay
        Content = oPanel
        AddHandler DateDisplay.LostFocus, AddressOf DateDisplay_LostFocus
        AddHandler DateDisplay.TextChanged, AddressOf DateDisplay_TextChanged
    End Sub

    ''' <summary>Raised when the date changes, typed, picked or set.</summary>
    Public Event EditValueChanged As EventHandler

    Private Shared Sub EditValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim oPicker As DatePicker = CType(d, DatePicker)
        Dim oDate As Date? = CType(e.NewValue, Date?)
        oPicker.DateDisplay.Text = If(oDate.HasValue, oDate.Value.ToString(DisplayFormat), String.Empty)
        oPicker.RaiseEditValueChanged()
    End Sub

    Private Sub RaiseEditValueChanged()
        RaiseEvent EditValueChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>The type's full name alone, as the program's pages test a field's kind (a ContentControl adds its content).</summary>
    Public Overrides Function ToString() As String
        Return Me.GetType.FullName
    End Function

    ''' <summary>Moves the focus to the text of the date.</summary>
    Public Shadows Function Focus() As Boolean
        Return DateDisplay.Focus()
    End Function

    Private Sub DateDisplay_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dValue As Date
        If String.IsNullOrWhiteSpace(DateDisplay.Text) Then
            EditValue = Nothing
        ElseIf Date.TryParse(DateDisplay.Text, dValue) Then
            EditValue = dValue.Date
            DateDisplay.Text = dValue.ToString(DisplayFormat)
        Else
            DateDisplay.Text = If(EditValue.HasValue, EditValue.Value.ToString(DisplayFormat), String.Empty)
        End If
    End Sub

    ''' <summary>Text that a page sets (a stored date, or empty) is the date; typed text is taken when the field is left.</summary>
    Private Sub DateDisplay_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        Dim dValue As Date
        If DateDisplay.IsKeyboardFocused Then Exit Sub
        If String.IsNullOrWhiteSpace(DateDisplay.Text) Then
            EditValue = Nothing
        ElseIf Date.TryParse(DateDisplay.Text, dValue) Then
            EditValue = dValue.Date
        End If
    End Sub

    Private Sub btnCalendar_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCalendar.Click
        calDate.SelectedDate = EditValue
        calDate.DisplayDate = If(EditValue, Date.Today)
        pCalendar.IsOpen = True
    End Sub

    Private Sub calDate_SelectedDatesChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles calDate.SelectedDatesChanged
        If pCalendar.IsOpen AndAlso calDate.SelectedDate.HasValue Then
            EditValue = calDate.SelectedDate
            pCalendar.IsOpen = False
        End If
    End Sub

End Class
