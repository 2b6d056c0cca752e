' Lists next-action codes in a grid with an added checkbox column, lets the user tick rows, and on
' OK copies the ticked rows into a new table stored in CACommon._NextActionXML before closing. The
' grid and header are filled only when the constructor receives a non-empty table. The IDialog
' members do nothing.
Imports System.Windows
Imports DevExpress.Xpf.Grid

Public Class NextActionSelectionDialog
  Implements IDialog

#Region "IDialog Convention"
  Public Property Cancelled As Boolean Implements IDialog.Cancelled

  Public Sub HandleCancel() Implements IDialog.HandleCancel
    Return
  End Sub

  Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    Return
  End Sub

  Private Sub AfterLoad() Implements IDialog.AfterLoad
    Return
  End Sub
#End Region
  Dim ActionDt As New DataTable
  Public Sub New(Optional ByVal NextActionCodes As DataTable = Nothing, Optional ByVal subject As String = "")

    InitializeComponent()
    If NextActionCodes IsNot Nothing AndAlso NextActionCodes.Rows.Count <> 0 Then
      ActionDt = NextActionCodes
      ' SelectRow is added to the passed-in table itself, since ActionDt refers to the same
      ' object; it holds booleans.
      NextActionCodes.Columns.Add("SelectRow", GetType(Boolean))
      ' Clears ReadOnly on every column so the grid can write to the new SelectRow column.
      For i As Integer = 0 To NextActionCodes.Columns.Count - 1
        NextActionCodes.Columns(i).ReadOnly = False
      Next
      NextActionCodes.AcceptChanges()
      NextActionGrid.ItemsSource = NextActionCodes
      ' Starts each visible row unticked rather than leaving the new column empty.
      For i As Integer = 0 To NextActionGrid.VisibleRowCount - 1
        NextActionGrid.SetCellValue(i, "SelectRow", False)
      Next
      ' Prefixes the header with the trimmed subject, e.g. "  Task A " gives "Task A " followed by
      ' the existing header text.
      lblHeader.Text = subject.Trim() + " " + lblHeader.Text
    End If

  End Sub
  Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    Return
  End Sub
  Private Sub Window_Closing(sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    ' Closing always sets DialogResult to True, whichever way the window is closed.
    DialogResult = True
    KillMyTimers(True)
  End Sub

  Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    Return
  End Sub

  Private Sub btn_ok_Click(sender As Object, e As RoutedEventArgs) Handles btn_ok.Click
    Try

      ' Clone copies only the schema, SelectRow included; ImportRow then brings over each ticked
      ' row with its values.
      Dim NewDt As DataTable = ActionDt.Clone
      Dim RowsFound() As DataRow = ActionDt.Select("SelectRow = True")
      For Each objRow As DataRow In RowsFound
        NewDt.ImportRow(objRow)
      Next
      ActionDt.AcceptChanges()
      CACommon._NextActionXML = NewDt
      DialogResult = True
      Me.Close()
    Catch ex As Exception
      Application.LogHandledError(ex)
    End Try
  End Sub
End Class
