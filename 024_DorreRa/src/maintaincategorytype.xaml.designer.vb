Option Strict Off
Option Explicit On

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class CategoryTypeDialog
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''MaintainCategoryType Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents MaintainCategoryType As Global.DorreRa.CategoryTypeDialog
    
    '''<summary>
    '''gMain Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents gMain As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''DialogHost Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents DialogHost As Global.DorreRa.DialogControl
    
    '''<summary>
    '''gBody Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents gBody As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''btn_insert Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents btn_insert As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btn_change Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents btn_change As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btn_delete Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents btn_delete As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''categoryGrid Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents categoryGrid As Global.DevExpress.Xpf.Grid.GridControl
    
    '''<summary>
    '''Categorytableview Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents Categorytableview As Global.DevExpress.Xpf.Grid.TableView
    
    '''<summary>
    '''gvAddMenu Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents gvAddMenu As Global.DevExpress.Xpf.Bars.BarButtonItem
    
    '''<summary>
    '''gvChangeMenu Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents gvChangeMenu As Global.DevExpress.Xpf.Bars.BarButtonItem
    
    '''<summary>
    '''gvDeleteMenu Name Field
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend WithEvents gvDeleteMenu As Global.DevExpress.Xpf.Bars.BarButtonItem
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/DorreRa;component/dialogs/maintenance/maintaincategorytype.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\..\Dialogs\Maintenance\maintaincategorytype.xaml",13)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.MaintainCategoryType = CType(target,Global.DorreRa.CategoryTypeDialog)
            Return
        End If
        If (connectionId = 2) Then
            Me.gMain = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 3) Then
            Me.DialogHost = CType(target,Global.DorreRa.DialogControl)
            Return
        End If
        If (connectionId = 4) Then
            Me.gBody = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 5) Then
            Me.btn_insert = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 6) Then
            Me.btn_change = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 7) Then
            Me.btn_delete = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 8) Then
            Me.categoryGrid = CType(target,Global.DevExpress.Xpf.Grid.GridControl)
            Return
        End If
        If (connectionId = 9) Then
            Me.Categorytableview = CType(target,Global.DevExpress.Xpf.Grid.TableView)
            Return
        End If
        If (connectionId = 10) Then
            Me.gvAddMenu = CType(target,Global.DevExpress.Xpf.Bars.BarButtonItem)
            Return
        End If
        If (connectionId = 11) Then
            Me.gvChangeMenu = CType(target,Global.DevExpress.Xpf.Bars.BarButtonItem)
            Return
        End If
        If (connectionId = 12) Then
            Me.gvDeleteMenu = CType(target,Global.DevExpress.Xpf.Bars.BarButtonItem)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
