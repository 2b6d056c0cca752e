Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports Microsoft.Win32
Imports KHBase

<Assembly: XmlnsDefinition("http://keyhouse.co.uk/KeyhouseWPF", "KHCommonControls")>

''' <summary>
''' The title bar of the product's dialogs, with the dialog's body as its content or beside it: the
''' window's title, buttons to minimise, maximise or restore and close, dragging, and a double click
''' to maximise. Once the window has loaded (or DoLoaded is called), its place, size and maximised
''' state come back from the registry (HKCU\Software\Evlavel\&lt;program&gt;, values named after the
''' window) and the window's IDialog.AfterLoad runs; SaveWindowState keeps them. The close button
''' cancels through the window's IDialog. Maximising fills the screen's working area rather than
''' using WPF's WindowState, as the product's own dialog header does.
''' </summary>
Public Class DialogControl
    Inherits HeaderedContentControl

    Public Shared ReadOnly CancelledProperty As DependencyProperty = DependencyProperty.Register("Cancelled", GetType(Boolean), GetType(DialogControl),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Private Shared ReadOnly moTemplate As ControlTemplate = CType(XamlReader.Parse(
        "<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' TargetType='HeaderedContentControl'>" &
        "<DockPanel><ContentPresenter DockPanel.Dock='Top' ContentSource='Header'/>" &
        "<ContentPresenter Margin='{TemplateBinding Padding}'/></DockPanel></ControlTemplate>"), ControlTemplate)

    ''' <summary>Declared for the dialogs whose preview can be docked out; this header never raises it.</summary>
    Public Event SetPreviewHandler()

    ''' <summary>
    ''' Raised for each dialog once it has loaded and run its AfterLoad: the program applies its handlers'
    ''' control access there, as its own dialog header does.
    ''' </summary>
    Public Shared Event DialogLoaded(ByVal oDialog As Window)

    Public ReadOnly FormHeaderCaption As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(6, 2, 6, 2), .FontWeight = FontWeights.Bold}
    Private WithEvents gHeader As New DockPanel With {.Background = Brushes.Transparent}
    Private WithEvents MinButton As Button = HeaderButton("_", "Minimise")
    Private WithEvents MaxButton As Button = HeaderButton("□", "Maximise")
    Private WithEvents RestoreButton As Button = HeaderButton("❐", "Restore")
    Private WithEvents XButton As Button = HeaderButton("X", "Close")

    Private m_oME As Window
    Private m_oMEObj As IDialog
    Private mbLoaded As Boolean
    Private mbMaximized As Boolean
    Private moNormal As Rect
    Private mbCanMinimize As Boolean = True
    Private mbCanMaximize As Boolean = True

    ''' <summary>Set by the dialogs that keep Enter for their own fields.</summary>
    Public Property AcceptWithEnter As Boolean = True

    Public Property Cancelled As Boolean
        Get
            Return CBool(GetValue(CancelledProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(CancelledProperty, value)
        End Set
    End Property

    Public Property CanMinimize As Boolean
        Get
            Return mbCanMinimize
        End Get
        Set(ByVal value As Boolean)
            mbCanMinimize = value
            UpdateButtons()
        End Set
    End Property

    ''' <summary>Set before DoLoaded: a dialog that cannot maximise cannot be resized either.</summary>
    Public Property CanMaximize As Boolean
        Get
            Return mbCanMaximize
        End Get
        Set(ByVal value As Boolean)
            mbCanMaximize = value
            UpdateButtons()
        End Set
    End Property

    Public Sub New()
        Template = moTemplate
        Dim oButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .VerticalAlignment = VerticalAlignment.Top}
        For Each oButton As Button In {MinButton, MaxButton, RestoreButton, XButton}
            oButtons.Children.Add(oButton)
        Next
        DockPanel.SetDock(oButtons, Dock.Right)
        gHeader.Children.Add(oButtons)
        gHeader.Children.Add(FormHeaderCaption)
        Header = gHeader
        UpdateButtons()
    End Sub

    Private Shared Function HeaderButton(ByVal sGlyph As String, ByVal sToolTip As String) As Button
        Return New Button With {.Content = sGlyph, .ToolTip = sToolTip, .Width = 24, .Focusable = False, .Background = Brushes.Transparent, .BorderThickness = New Thickness(0)}
    End Function

    Private Sub UpdateButtons()
        MinButton.Visibility = If(mbCanMinimize, Visibility.Visible, Visibility.Collapsed)
        MaxButton.Visibility = If(mbCanMaximize AndAlso Not mbMaximized, Visibility.Visible, Visibility.Collapsed)
        RestoreButton.Visibility = If(mbCanMaximize AndAlso mbMaximized, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub DialogControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        DoLoaded()
    End Sub

    ''' <summary>
    ''' Sets the window up once (again after Reset): its title in the header, its resizing, its saved
    ''' place and size when it can maximise, then its IDialog.AfterLoad.
    ''' </summary>
    Public Sub DoLoaded(Optional ByVal oME As Window = Nothing)
        If mbLoaded Then Exit Sub
        If oME Is Nothing Then oME = Window.GetWindow(Me)
        If oME Is Nothing Then Exit Sub
        mbLoaded = True
        m_oME = oME
        m_oMEObj = TryCast(oME, IDialog)
        FormHeaderCaption.Text = oME.Title
        If mbCanMaximize Then
            oME.ResizeMode = ResizeMode.CanResizeWithGrip
            RestoreWindowState()
        Else
            oME.ResizeMode = ResizeMode.NoResize
        End If
        UpdateButtons()
        If m_oMEObj IsNot Nothing Then m_oMEObj.AfterLoad()
        RaiseEvent DialogLoaded(oME)
    End Sub

    ''' <summary>Lets the next DoLoaded set the window up again, as after a change of CanMaximize.</summary>
    Public Sub Reset()
        mbLoaded = False
    End Sub

    Private Shared Function SavedValue(ByVal oKey As RegistryKey, ByVal sName As String) As Double
        Dim dValue As Double
        If Double.TryParse(CStr(oKey.GetValue(sName, "")), NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return dValue
        Return Double.NaN
    End Function

    Private Function CurrentBounds() As Rect
        Return New Rect(m_oME.Left, m_oME.Top, If(Double.IsNaN(m_oME.Width), m_oME.ActualWidth, m_oME.Width), If(Double.IsNaN(m_oME.Height), m_oME.ActualHeight, m_oME.Height))
    End Function

    Private Sub SetBounds(ByVal oBounds As Rect)
        m_oME.Left = oBounds.Left
        m_oME.Top = oBounds.Top
        m_oME.Width = oBounds.Width
        m_oME.Height = oBounds.Height
    End Sub

    ''' <summary>
    ''' A saved place is used only when it lies on the screens (within 5 pixels of their area); a
    ''' saved maximised state maximises the window.
    ''' </summary>
    Private Sub RestoreWindowState()
        Using oKey As RegistryKey = RegCode.GetAppRegistryKey()
            Dim sName As String = m_oME.Name
            Dim dLeft As Double = SavedValue(oKey, sName & "Left")
            Dim dTop As Double = SavedValue(oKey, sName & "Top")
            If dLeft >= SystemParameters.VirtualScreenLeft - 5 AndAlso dLeft < SystemParameters.VirtualScreenLeft + SystemParameters.VirtualScreenWidth - 5 AndAlso
               dTop >= SystemParameters.VirtualScreenTop - 5 AndAlso dTop < SystemParameters.VirtualScreenTop + SystemParameters.VirtualScreenHeight - 5 Then
                m_oME.Left = dLeft
                m_oME.Top = dTop
            End If
            Dim dWidth As Double = SavedValue(oKey, sName & "Width")
            Dim dHeight As Double = SavedValue(oKey, sName & "Height")
            If dWidth > 0 Then m_oME.Width = dWidth
            If dHeight > 0 Then m_oME.Height = dHeight
            mbMaximized = False
            If CStr(oKey.GetValue(sName & "Maximized", "no")) = "yes" Then ToggleMax()
        End Using
    End Sub

    ''' <summary>Keeps the window's normal place and size and whether it is maximised.</summary>
    Public Sub SaveWindowState()
        If m_oME Is Nothing Then Exit Sub
        Dim oBounds As Rect = If(mbMaximized, moNormal, CurrentBounds())
        Using oKey As RegistryKey = RegCode.GetAppRegistryKey()
            oKey.SetValue(m_oME.Name & "Maximized", If(mbMaximized, "yes", "no"))
            oKey.SetValue(m_oME.Name & "Left", oBounds.Left.ToString(CultureInfo.InvariantCulture))
            oKey.SetValue(m_oME.Name & "Top", oBounds.Top.ToString(CultureInfo.InvariantCulture))
            oKey.SetValue(m_oME.Name & "Width", oBounds.Width.ToString(CultureInfo.InvariantCulture))
            oKey.SetValue(m_oME.Name & "Height", oBounds.Height.ToString(CultureInfo.InvariantCulture))
        End Using
    End Sub

    Public Sub ToggleMax()
        If m_oME Is Nothing Then Exit Sub
        If mbMaximized Then
            mbMaximized = False
            m_oME.ResizeMode = ResizeMode.CanResizeWithGrip
            SetBounds(moNormal)
        Else
            moNormal = CurrentBounds()
            mbMaximized = True
            m_oME.ResizeMode = ResizeMode.NoResize
            SetBounds(SystemParameters.WorkArea)
        End If
        UpdateButtons()
    End Sub

    Private Sub gHeader_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles gHeader.MouseLeftButtonDown
        If m_oME Is Nothing Then Exit Sub
        If e.ClickCount = 2 Then
            If mbCanMaximize Then ToggleMax()
        ElseIf Not mbMaximized Then
            m_oME.DragMove()
        End If
    End Sub

    Private Sub MinButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MinButton.Click
        If m_oME IsNot Nothing Then m_oME.WindowState = WindowState.Minimized
    End Sub

    Private Sub MaxButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MaxButton.Click, RestoreButton.Click
        ToggleMax()
    End Sub

    ''' <summary>Cancels: the window's timers stop, it is marked cancelled and handles the cancel, then closes.</summary>
    Private Sub XButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles XButton.Click
        Cancelled = True
        If m_oMEObj IsNot Nothing Then
            Try
                m_oMEObj.KillMyTimers(True)
                m_oMEObj.Cancelled = True
                m_oMEObj.HandleCancel()
            Catch
            End Try
        End If
        If m_oME Is Nothing Then Exit Sub
        SaveWindowState()
        Try
            m_oME.Close()
        Catch
        End Try
    End Sub

End Class
