Partial Public Class ShowLinkedCases
    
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
    '''dxgLinkedCases control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents dxgLinkedCases As Global.DevExpress.Xpf.Grid.GridControl
    
    '''<summary>
    '''gcTVCrossRef control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents gcTVCrossRef As Global.DevExpress.Xpf.Grid.TableView
End Class
