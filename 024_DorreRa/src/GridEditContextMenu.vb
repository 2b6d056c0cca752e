Imports System.Windows.Controls.Primitives

''' <summary>
''' The menu of a grid's edit buttons (GridEditContextMenu.EditContextMenu on the panel that holds
''' them, as the case associate window's other details have it): the panel's context menu, opened
''' below the panel by a left click as well.
''' </summary>
Public Class GridEditContextMenu

    Public Shared ReadOnly EditContextMenuProperty As DependencyProperty = DependencyProperty.RegisterAttached("EditContextMenu", GetType(ContextMenu), GetType(GridEditContextMenu),
        New PropertyMetadata(Nothing, AddressOf EditContextMenuChanged))

    Public Shared Function GetEditContextMenu(ByVal oElement As DependencyObject) As ContextMenu
        Return CType(oElement.GetValue(EditContextMenuProperty), ContextMenu)
    End Function

    Public Shared Sub SetEditContextMenu(ByVal oElement As DependencyObject, ByVal oMenu As ContextMenu)
        oElement.SetValue(EditContextMenuProperty, oMenu)
    End Sub

    Private Shared Sub EditContextMenuChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim oElement As FrameworkElement = TryCast(d, FrameworkElement)
        If oElement Is Nothing Then Exit Sub
        oElement.ContextMenu = TryCast(e.NewValue, ContextMenu)
        RemoveHandler oElement.MouseLeftButtonUp, AddressOf OpenMenu
        If oElement.ContextMenu IsNot Nothing Then AddHandler oElement.MouseLeftButtonUp, AddressOf OpenMenu
    End Sub

    Private Shared Sub OpenMenu(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        Dim oElement As FrameworkElement = CType(sender, FrameworkElement)
        If oElement.ContextMenu Is Nothing Then Exit Sub
        oElement.ContextMenu.PlacementTarget = oElement
        oElement.ContextMenu.Placement = PlacementMode.Relative
        oElement.ContextMenu.IsOpen = True
    End Sub

End Class
