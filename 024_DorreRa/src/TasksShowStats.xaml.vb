' Shows task statistics from the database in a grid. AfterLoad fills the grid first, and each
' change of the retired checkbox refetches it. The checkbox state is passed to the query as a Y/N
' flag and also sets whether the Retired column is visible. Escape closes the window, and closing
' calls KillMyTimers, which is empty here.
Imports DevExpress.Xpf.Docking
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports System.Data.OleDb
Imports DevExpress.Xpf.Editors
Imports KHCommonControls
Public Class TaskStatsWindow
    Inherits Window
    Implements IDialog
    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub


    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        loadgrid()
    End Sub
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Builds the title by joining the shared label from SharedProc with a fixed suffix.
        Me.Title = SharedProc.FSlashELabel & " Handler Stats"
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers


    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Private Sub loadgrid()
        Try
            Dim oParams(0) As OleDbParameter
            ' IsChecked is a nullable Boolean, so an indeterminate state (Nothing) fails "= True"
            ' and sends "N", the same as unchecked.
            oParams(0) = New OleDbParameter("@Retired", If(Chk_Retired.IsChecked = True, "Y", "N"))
            Me.StatsGrid.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchTaskStats"), oParams)
            ' The Retired column is shown only when retired rows were requested, so its visibility
            ' always matches the query just run.
            If Chk_Retired.IsChecked = True Then
                StatsGrid.Columns("Retired").Visible = True
            Else
                StatsGrid.Columns("Retired").Visible = False
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub TasksShowStats_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' The Checked and Unchecked handlers both reload, so the grid and column follow each toggle.
    ''' </summary>
    Private Sub Chk_Retired_Checked(sender As Object, e As RoutedEventArgs) Handles Chk_Retired.Checked
        loadgrid()
    End Sub

    Private Sub Chk_Retired_Unchecked(sender As Object, e As RoutedEventArgs) Handles Chk_Retired.Unchecked
        loadgrid()
    End Sub
End Class
