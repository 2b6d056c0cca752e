' Shows a dialog that lists the time-entry log rows for the matter currently open in the main
' window. The constructor loads the grid at once through a parameterised query looked up by key.
' Pressing Escape closes the dialog. The IDialog members here are empty stubs, so closing only
' calls the empty KillMyTimers.
Imports EvlavelData.Fees
Imports System.Windows
Imports System.Windows.Xps
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Input
Imports EvlavelData
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.PrintingPreview
Imports System.Windows.Xps.Packaging
Imports System.Printing
Imports DevExpress.Xpf.RichEdit
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports EvlavelData.Documents

Public Class ViewTimeEntryLogsDialog
    Implements IDialog

#Region "Properties"
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Subroutine to handle the user cancelling an action
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    ''' <summary>
    ''' Subroutine to handle the user accepting an action
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub


    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
#End Region

#Region "Startup"
    Public Sub New()
        InitializeComponent()
        ' Runs in the constructor, so the grid is filled before the window is shown.
        LoadTimeLedger()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub


#End Region

#Region "Load TimeLedger"

    Public Sub LoadTimeLedger()

        Try
            Dim dt As New DataTable
            Dim parms(0) As OleDbParameter
            ' The matter code comes from the main window's current matter; if either is Nothing,
            ' the exception is caught and logged, and the grid stays empty.
            parms(0) = New OleDbParameter("@MATTER", Globals.oMainWindow.moCurrentMatter.MatterCode)
            ' Replaces the DataTable created just above with the one the query returns.
            dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchTimeEntry_Log"), parms)
            If dt IsNot Nothing Then
                ' A Nothing or empty result leaves ItemsSource unset instead of binding an empty
                ' table.
                If dt.Rows.Count > 0 Then
                    Me.dxgTimeLedger.ItemsSource = dt
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

#End Region

#Region "ESC Character Check"

    Private Sub ViewTimeEntryLogs_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            ' Closes directly, without calling HandleCancel or setting Cancelled.
            Me.Close()
        End If
    End Sub

#End Region

End Class
