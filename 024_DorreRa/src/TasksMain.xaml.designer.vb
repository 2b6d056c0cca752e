Option Strict Off
Option Explicit On


#ExternalSource("..\..\..\Pages\CenterPages\TasksMain.xaml",7)
Partial Class TasksMain
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    
    Friend WithEvents bExportExcel As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportTxt As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExportRTF As DevExpress.Xpf.Bars.BarButtonItem
    
    Friend WithEvents bExport As DevExpress.Xpf.Bars.BarSubItem
    
    Friend WithEvents lblTaskMode As System.Windows.Controls.Label
    
    Friend WithEvents dxlookupHandler As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    
    Friend WithEvents dxlookupTeam As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    
    Friend WithEvents lblFromDate As System.Windows.Controls.Label
    
    Friend WithEvents dtFromDate As DevExpress.Xpf.Editors.DateEdit
    
    Friend WithEvents lblToDate As System.Windows.Controls.Label
    
    Friend WithEvents dtToDate As DevExpress.Xpf.Editors.DateEdit
    
    Friend WithEvents chkOutStandingOnly As DevExpress.Xpf.Editors.CheckEdit
    
    Friend WithEvents ComboboxLimit As DevExpress.Xpf.Editors.ComboBoxEdit
    
    Friend WithEvents dxgDiary_Search As DorreRa.GridSearchBar
    
    Friend WithEvents dxgDiary As DevExpress.Xpf.Grid.GridControl
    
    Friend WithEvents dxgTaskView As DevExpress.Xpf.Grid.TableView
    
    Friend WithEvents gWait As System.Windows.Controls.Grid
    
    Friend WithEvents PopupPushDate As System.Windows.Controls.Primitives.Popup
    
    Friend WithEvents PushToDate As DatePicker
    
    Friend WithEvents lblActionCount As System.Windows.Controls.Label
    
    Friend WithEvents btn_ok As System.Windows.Controls.Button
    
    Friend WithEvents btn_cancel As System.Windows.Controls.Button
    
    Friend WithEvents gsPreviewSplitter As System.Windows.Controls.GridSplitter
    
    Friend WithEvents gPreviewWPF As System.Windows.Controls.Grid
    
    Friend WithEvents bdrPreview As System.Windows.Controls.Border
    
    Friend WithEvents gPreview As System.Windows.Controls.Grid
    
    Friend WithEvents gPreviewPin As System.Windows.Controls.Grid
    
    Friend WithEvents iPreviewPinSet As System.Windows.Controls.Image
    
    Friend WithEvents iPreviewUnPin As System.Windows.Controls.Image
    
    Friend WithEvents pvPreview As KHPreviewControl.PreviewControl
    
    Friend WithEvents gPreviewToggle As System.Windows.Controls.Grid
    
    Friend WithEvents tbPreviewToggle As System.Windows.Controls.TextBlock
    #End ExternalSource
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/DorreRa;component/pages/centerpages/tasksmain.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\..\Pages\CenterPages\TasksMain.xaml",1)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
End Class
