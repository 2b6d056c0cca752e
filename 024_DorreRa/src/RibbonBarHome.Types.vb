' Nested types for a WPF user control that implements IRibbonBar: a parameterless delegate and a
' private two-value enum.
Partial Public Class RibbonBarHome
    Inherits System.Windows.Controls.UserControl
    Implements IRibbonBar

    Public Delegate Sub RestartSelectedTimerEventHandler()
    ''' <summary>
    ''' Private, so only code inside this partial class can use these values.
    ''' </summary>
    Private Enum WhichPopup
        Matterlabel
        Clientlabel
    End Enum


End Class
