' Loads this dialog window's XAML markup into the instance the first time InitializeComponent
' runs.
Imports DorreRa.WPFControls
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Utils
Imports System.ComponentModel
Imports DevExpress.Data
Imports EvlavelData
Partial Public Class CaseActionWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Set before loading, so later InitializeComponent calls return early instead of reloading the
    ''' markup.
    ''' </summary>
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/DorreRa;component/dialogs/addaction.xaml", System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

End Class
