Partial Public Class MyOverviewLink
    Inherits System.Windows.Controls.UserControl
    
    Friend WithEvents rowStatuteDateApproach As System.Windows.Controls.RowDefinition
    
    Friend WithEvents gridTaskAlertCol1 As System.Windows.Controls.ColumnDefinition
    
    Friend WithEvents gridTaskAlertCol2 As System.Windows.Controls.ColumnDefinition
    
    Friend WithEvents borderTaskAlert1 As System.Windows.Controls.Border
    
    Friend WithEvents tbOverdue As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbOverduevalue As System.Windows.Controls.TextBlock
    
    Friend WithEvents borderTaskAlert2 As System.Windows.Controls.Border
    
    Friend WithEvents tbOutstanding As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbOutstandingvalue As System.Windows.Controls.TextBlock
    
    Friend WithEvents borderTaskAlert3 As System.Windows.Controls.Border
    
    Friend WithEvents tbCritical As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbCriticalvalue As System.Windows.Controls.TextBlock
    
    Friend WithEvents borderTaskAlert4 As System.Windows.Controls.Border
    
    Friend WithEvents tbCourt As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbCourtvalue As System.Windows.Controls.TextBlock
    
    Friend WithEvents borderTaskAlert5 As System.Windows.Controls.Border
    
    Friend WithEvents tbHighPriority As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbHighPriorityvalue As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbPhonemessage As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbPhonemessagevalue As System.Windows.Controls.TextBlock
    
    Friend WithEvents borderTaskAlert6 As System.Windows.Controls.Border
    
    Friend WithEvents borderTaskAlert7 As System.Windows.Controls.Border
    
    Friend WithEvents tbundertaking As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbundertakingvalue As System.Windows.Controls.TextBlock
    
    Friend WithEvents borderTaskAlert8 As System.Windows.Controls.Border
    
    Friend WithEvents tbstatutedate As System.Windows.Controls.TextBlock
    
    Friend WithEvents tbstatutedatevalue As System.Windows.Controls.TextBlock
    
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
        Dim resourceLocater As System.Uri = New System.Uri("/DorreRa;component/pages/centerpages/myoverviewlink.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
End Class
