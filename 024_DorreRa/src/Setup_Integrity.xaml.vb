Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid.LookUp
Imports System.Windows
Imports System.Windows.Markup

Partial Public Class SystemConfigurationDialog
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' WithEvents means any Handles clause in this partial class follows whatever CheckBox is
    ''' assigned to this field.
    ''' </summary>
    Friend WithEvents chkAddUndertakingCommentLedger As System.Windows.Controls.CheckBox
    Friend WithEvents btnApply As System.Windows.Controls.Button
    ''' <summary>
    ''' Like the fields above, these Friend buttons can be reached from anywhere in the assembly.
    ''' </summary>
    Friend WithEvents btnCreateZeroMatters As System.Windows.Controls.Button
    Friend WithEvents btnFixZeroMatters As System.Windows.Controls.Button

End Class
