Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports KHBase

''' <summary>
''' The header of a dialog window (icon, title, minimise, maximise and close) above the dialog's
''' content. Once loaded it runs the window's IDialog.AfterLoad; its close button cancels the
''' dialog (IDialog.Cancelled and HandleCancel) and closes the window.
''' </summary>
<TemplatePart(Name:="PART_Minimize", Type:=GetType(ButtonBase))>
<TemplatePart(Name:="PART_Maximize", Type:=GetType(ButtonBase))>
<TemplatePart(Name:="PART_Close", Type:=GetType(ButtonBase))>
Public Class DialogControl
    Inherits ContentControl

    Public Shared ReadOnly IconDisplayProperty As DependencyProperty = DependencyProperty.Register("IconDisplay", GetType(Object), GetType(DialogControl))
    Public Shared ReadOnly TitleTextProperty As DependencyProperty = DependencyProperty.Register("TitleText", GetType(String), GetType(DialogControl), New PropertyMetadata(""))
    Public Shared ReadOnly MinimizableProperty As DependencyProperty = DependencyProperty.Register("Minimizable", GetType(Boolean), GetType(DialogControl), New PropertyMetadata(True))
    Public Shared ReadOnly MaximizableProperty As DependencyProperty = DependencyProperty.Register("Maximizable", GetType(Boolean), GetType(DialogControl), New PropertyMetadata(True))
    Public Shared ReadOnly CloseableProperty As DependencyProperty = DependencyProperty.Register("Closeable", GetType(Boolean), GetType(DialogControl), New PropertyMetadata(True))

    Private moWindow As Window
    Private mbLoaded As Boolean

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DialogControl), New FrameworkPropertyMetadata(GetType(DialogControl)))
    End Sub

    Public Sub New()
        AddHandler Loaded, AddressOf DialogControl_Loaded
    End Sub

    Public Property IconDisplay As Object
        Get
            Return GetValue(IconDisplayProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(IconDisplayProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The title shown in the header; left empty, the window's own title is shown.
    ''' </summary>
    Public Property TitleText As String
        Get
            Return CStr(GetValue(TitleTextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TitleTextProperty, value)
        End Set
    End Property

    Public Property Minimizable As Boolean
        Get
            Return CBool(GetValue(MinimizableProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(MinimizableProperty, value)
        End Set
    End Property

    Public Property Maximizable As Boolean
        Get
            Return CBool(GetValue(MaximizableProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(MaximizableProperty, value)
        End Set
    End Property

    Public Property Closeable As Boolean
        Get
            Return CBool(GetValue(CloseableProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(CloseableProperty, value)
        End Set
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        AddClick("PART_Minimize", AddressOf Minimize_Click)
        AddClick("PART_Maximize", AddressOf Maximize_Click)
        AddClick("PART_Close", AddressOf Close_Click)
    End Sub

    Private Sub AddClick(ByVal sPart As String, ByVal oHandler As RoutedEventHandler)
        Dim oButton As ButtonBase = TryCast(GetTemplateChild(sPart), ButtonBase)
        If oButton IsNot Nothing Then AddHandler oButton.Click, oHandler
    End Sub

    Private Sub DialogControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Loaded comes again when the control is re-attached; the dialog is set up once.
        If mbLoaded Then Return
        mbLoaded = True
        moWindow = Window.GetWindow(Me)
        If moWindow Is Nothing Then Return
        If String.IsNullOrEmpty(TitleText) Then TitleText = moWindow.Title
        Dim oDialog As IDialog = TryCast(moWindow, IDialog)
        If oDialog IsNot Nothing Then oDialog.AfterLoad()
    End Sub

    Private Sub Minimize_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If moWindow IsNot Nothing Then moWindow.WindowState = WindowState.Minimized
    End Sub

    Private Sub Maximize_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If moWindow Is Nothing Then Return
        moWindow.WindowState = If(moWindow.WindowState = WindowState.Maximized, WindowState.Normal, WindowState.Maximized)
    End Sub

    Private Sub Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If moWindow Is Nothing Then Return
        Dim oDialog As IDialog = TryCast(moWindow, IDialog)
        If oDialog IsNot Nothing Then
            oDialog.KillMyTimers(True)
            oDialog.Cancelled = True
            oDialog.HandleCancel()
        End If
        moWindow.Close()
    End Sub

End Class
