''' <summary>
''' Where a window opens (WindowStartupLocationHelper.StartupLocation and AssociatedParent, as the
''' licence service window sets them): CenterOnAssociatedParent centres it on the associated parent
''' window, or on its owner while none is associated, once it is loaded.
''' </summary>
Public Class WindowStartupLocationHelper

    Public Enum StartupLocations
        Manual
        CenterOnAssociatedParent
    End Enum

    Public Shared ReadOnly AssociatedParentProperty As DependencyProperty = DependencyProperty.RegisterAttached("AssociatedParent", GetType(Window), GetType(WindowStartupLocationHelper))

    Public Shared ReadOnly StartupLocationProperty As DependencyProperty = DependencyProperty.RegisterAttached("StartupLocation", GetType(StartupLocations), GetType(WindowStartupLocationHelper),
        New PropertyMetadata(StartupLocations.Manual, AddressOf StartupLocationChanged))

    Public Shared Function GetAssociatedParent(ByVal oWindow As DependencyObject) As Window
        Return CType(oWindow.GetValue(AssociatedParentProperty), Window)
    End Function

    Public Shared Sub SetAssociatedParent(ByVal oWindow As DependencyObject, ByVal oParent As Window)
        oWindow.SetValue(AssociatedParentProperty, oParent)
    End Sub

    Public Shared Function GetStartupLocation(ByVal oWindow As DependencyObject) As StartupLocations
        Return CType(oWindow.GetValue(StartupLocationProperty), StartupLocations)
    End Function

    Public Shared Sub SetStartupLocation(ByVal oWindow As DependencyObject, ByVal nLocation As StartupLocations)
        oWindow.SetValue(StartupLocationProperty, nLocation)
    End Sub

    Private Shared Sub StartupLocationChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim oWindow As Window = TryCast(d, Window)
        If oWindow Is Nothing Then Exit Sub
        RemoveHandler oWindow.Loaded, AddressOf WindowLoaded
        If CType(e.NewValue, StartupLocations) = StartupLocations.CenterOnAssociatedParent Then AddHandler oWindow.Loaded, AddressOf WindowLoaded
    End Sub

    Private Shared Sub WindowLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim oWindow As Window = CType(sender, Window)
        Dim oParent As Window = If(GetAssociatedParent(oWindow), oWindow.Owner)
        If oParent Is Nothing OrElse oParent.WindowState = WindowState.Minimized Then Exit Sub
        Dim dParentWidth As Double = If(oParent.WindowState = WindowState.Maximized, SystemParameters.WorkArea.Width, oParent.ActualWidth)
        Dim dParentHeight As Double = If(oParent.WindowState = WindowState.Maximized, SystemParameters.WorkArea.Height, oParent.ActualHeight)
        Dim dParentLeft As Double = If(oParent.WindowState = WindowState.Maximized, SystemParameters.WorkArea.Left, oParent.Left)
        Dim dParentTop As Double = If(oParent.WindowState = WindowState.Maximized, SystemParameters.WorkArea.Top, oParent.Top)
        oWindow.Left = dParentLeft + (dParentWidth - oWindow.ActualWidth) / 2
        oWindow.Top = dParentTop + (dParentHeight - oWindow.ActualHeight) / 2
    End Sub

End Class
