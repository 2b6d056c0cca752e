Imports EvlavelReport
Imports EvlavelData
Imports System.Data.SqlClient
Imports DevExpress.Xpf.TreeListControl

Class MainWindow

    ''' <summary>
    ''' InitializeComponent must run before any code touches multiSelectionCombo, because it creates
    ''' it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


End Class
