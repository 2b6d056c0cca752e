''' <summary>
''' Lets the user pick one SQL database from a list passed to the constructor and reports the
''' outcome through SelectedDatabase and Cancelled. The constructor binds the list to the gDatabases
''' grid and presets Cancelled to True, so closing the window by any route other than an accepted
''' pick reads as a cancel; it then passes the dialog to dcLoad.DoLoaded. A left-button double-click
''' on a data row stores the grid's selected item as SelectedDatabase and, only if that item is a
''' SQLDatabase, clears Cancelled and closes. HandleAccepted clears Cancelled without setting
''' SelectedDatabase, so callers should check both before using the choice.
''' </summary>
Public Class SelectDatabaseDialog

    Implements IDialog

    'DIALOG PARAMETERS
    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    'VARIABLES
    Private _SelectedDatabase As KHCaseImport.SQLDatabase
    Public Property SelectedDatabase As KHCaseImport.SQLDatabase
        Get
            Return _SelectedDatabase
        End Get
        Set(ByVal value As KHCaseImport.SQLDatabase)
            _SelectedDatabase = value
        End Set
    End Property

    'DIALOG HANDLING
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    'CONSTRUCTOR
    Public Sub New(ByVal oDatabases As List(Of KHCaseImport.SQLDatabase))

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.gDatabases.ItemsSource = oDatabases
        Me.Cancelled = True


        dcLoad.DoLoaded(Me)

    End Sub

    Private Sub gDatabasesView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gDatabasesView.RowDoubleClick
        If e.HitInfo.InRow Then
            If e.ChangedButton = Windows.Input.MouseButton.Left Then
                If Me.gDatabases.SelectedItem Is Nothing = False Then

                    Me.SelectedDatabase = TryCast(Me.gDatabases.SelectedItem, KHCaseImport.SQLDatabase)
                    If Me.SelectedDatabase Is Nothing = False Then

                        Me.Cancelled = False
                        Me.Close()

                    End If

                End If
            End If
        End If
    End Sub
End Class
