' Loads this window's XAML layout into the instance and binds XAML-named event handlers to its
' methods by name.
Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog, System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Set on first load so later InitializeComponent calls return without reloading.
    ''' </summary>
    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/DorreRa;component/dialogs/tasks/tasksaddaction.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        ' The handler string must name a method of this window.
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
End Class
