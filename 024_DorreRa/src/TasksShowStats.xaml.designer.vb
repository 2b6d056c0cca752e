Partial Public Class TaskStatsWindow
    
    '''<summary>
    '''TasksShowStats control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents TasksShowStats As Global.DorreRa.TaskStatsWindow
    
    '''<summary>
    '''gMain control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents gMain As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''oDlg control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents oDlg As Global.DorreRa.DialogControl
    
    '''<summary>
    '''gBody control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents gBody As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''Chk_Retired control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents Chk_Retired As Global.DevExpress.Xpf.Editors.CheckEdit
    
    '''<summary>
    '''StatsGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents StatsGrid As Global.DevExpress.Xpf.Grid.GridControl
    
    '''<summary>
    '''Statstableview control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents Statstableview As Global.DevExpress.Xpf.Grid.TableView
End Class
