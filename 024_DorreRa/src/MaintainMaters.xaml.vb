' Declares part of a WPF window class, adding an enumeration whose members name one of several
' record fields.
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Threading


Partial Public Class MatterDetailsWindow
    Inherits System.Windows.Window
    Implements ICenterForm, IDialog

    Public Enum HighlightField
        ''' <summary>
        ''' NoField is listed first, so it has the value zero and is what an unassigned
        ''' HighlightField variable holds.
        ''' </summary>
        NoField
        User1
        User2
        User3
        YourRef
        OldRef
        RecNo
        OriginalDebt
    End Enum

    
End Class
