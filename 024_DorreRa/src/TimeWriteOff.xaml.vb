' Lets the user pick a matter and a date, loads that matter's write-off rows from the database
' into the shared table held in TimeWriteoffClass.GetTimeWriteOff, shows them in a grid for
' change, insert or delete, and then posts each row back. The shared table is the state that every
' handler reads or replaces. Calculate WIP must fill it before Save has rows to post.
' LoadWriteOffGrid must run after each table change so the grid, the Change and Delete buttons and
' the save panel match the rows. The two layout rows, LIWriteOff and LIWriteOffSave, are hidden by
' setting their height to zero.
Imports System.ComponentModel
Imports System.IO.Directory
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Runtime.InteropServices
Imports KHCommonControls
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Editors
Imports DevExpress.Data
Imports DevExpress.Xpf.Grid
Imports System.Data.SqlClient

Partial Public Class TimeWriteOffWindow
    Implements IDialog

#Region "Variables"
    'WindowState Member Variables
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Private WithEvents m_oME As Window

#End Region

#Region "Methods"
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
    End Sub
#End Region

#Region "Forms"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LIWriteOffSave.Height = New GridLength(0)
        ' Both layout rows start collapsed, so the grid and the save panel stay hidden until a
        ' valid matter is calculated.
        LIWriteOff.Height = New GridLength(0)
        txtDate.DateTime = DateTime.Today
        ' Builds the shared table here so it exists before any handler reads it.
        TimeWriteoffClass.AddTimeWriteOffTable()
        txtMatterCode.Text = IIf(oMainWindow.moCurrentMatter.MatterCode Is Nothing, String.Empty, oMainWindow.moCurrentMatter.MatterCode)
    End Sub


    ''' <summary>
    ''' Binds the grid to the shared table and sets the buttons and save panel from its row count.
    ''' When the table is Nothing it returns at once, so the buttons and panel keep their last
    ''' state. It never changes the LIWriteOff row.
    ''' </summary>
    Private Sub LoadWriteOffGrid()
        If TimeWriteoffClass.GetTimeWriteOff Is Nothing Then
            Exit Sub
        End If
        dxgTimeWriteOff.ItemsSource = TimeWriteoffClass.GetTimeWriteOff
        If TimeWriteoffClass.GetTimeWriteOff.Rows.Count > 0 Then
            LIWriteOffSave.Height = New GridLength(1, GridUnitType.Auto)
            bChange.IsEnabled = True
            bDelete.IsEnabled = True
        Else
            bChange.IsEnabled = False
            bDelete.IsEnabled = False
            LIWriteOffSave.Height = New GridLength(0)
        End If

    End Sub
    ''' <summary>
    ''' Empty, so the call from Window_Closing has no effect.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Drops the shared table so no rows carry over into a later instance of the window.
        TimeWriteoffClass.GetTimeWriteOff = Nothing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

#End Region

#Region "Code to post the time write off"
    Private Sub btnMatterSearch_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ' Rows already loaded belong to the old matter, so the grid is cleared and hidden
            ' before the search.
            LIWriteOff.Height = New GridLength(0)
            LIWriteOffSave.Height = New GridLength(0)
            dxgTimeWriteOff.ItemsSource = Nothing
            Dim sMatterCode As String = ""
            DoMatterSearch(Window.GetWindow(Me), sMatterCode)
            ' The typed code is kept when the search returns an empty code.
            If Not String.IsNullOrEmpty(sMatterCode) Then
                txtMatterCode.Text = sMatterCode
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnCalculateWIP_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Rows load only when the trimmed code is not empty and MatterCheck returns True.
            ' Otherwise, both panels are hidden.
            If txtMatterCode.Text.Trim.Length > 0 And MatterCheck(txtMatterCode.Text.Trim) Then
                LIWriteOff.Height = New GridLength(1, GridUnitType.Star)
                ' The table is replaced, not added to, so a second calculation does not duplicate
                ' rows and the Ids start again at 1.
                TimeWriteoffClass.GetTimeWriteOff = Nothing
                Dim dt As New DataTable
                Dim oParams(1) As OleDb.OleDbParameter
                oParams(0) = New OleDb.OleDbParameter("@Matter", txtMatterCode.Text.Trim)
                ' If no date is selected, DateTime.Value throws. The date is sent as eight
                ' digit yyyyMMdd text.
                oParams(1) = New OleDb.OleDbParameter("@Date", txtDate.DateTime.Value.ToString("yyyyMMdd"))
                dt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetWriteOff"), oParams)

                TimeWriteoffClass.AddTimeWriteOffTable()
                ' Values are added by position, so their order must match the columns that
                ' AddTimeWriteOffTable defines.
                For Each dr As DataRow In dt.Rows
                    ' The new Id is the highest Id so far, compared as a number, plus one. The
                    ' first row gets 1 and rows 1, 2, 3 give 4.
                    TimeWriteoffClass.GetTimeWriteOff.Rows.Add(NextWriteOffId(), dr("Type").ToString, dr("FeeEarn").ToString, dr("Name").ToString, dr("WipMins").ToString, dr("WipValue").ToString)
                Next
                LoadWriteOffGrid()
            Else
                ' The current table is left as it is, but hidden.
                LIWriteOff.Height = New GridLength(0)
                LIWriteOffSave.Height = New GridLength(0)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Holds the rows that were posted before a failure, so the catch block can take them out
        ' of the table.
        Dim oPosted As New List(Of DataRow)
        Try
            If txtMatterCode.Text.Trim.Length > 0 And MatterCheck(txtMatterCode.Text.Trim) Then
                ' Each row is posted in its own call. If one fails, the loop stops, earlier rows
                ' are already sent and removed from the list, and the window stays open.
                For Each Wip As DataRow In TimeWriteoffClass.GetTimeWriteOff.Rows
                    Dim oParams(5) As OleDb.OleDbParameter
                    oParams(0) = New OleDb.OleDbParameter("@Matter", txtMatterCode.Text.Trim)
                    oParams(1) = New OleDb.OleDbParameter("@FEEEARN", Wip.Item("FeeEarn").ToString)
                    oParams(2) = New OleDb.OleDbParameter("@DATE", txtDate.DateTime.Value.ToString("yyyyMMdd"))
                    oParams(3) = New OleDb.OleDbParameter("@TIME", Wip.Item("WipMins").ToString)
                    oParams(4) = New OleDb.OleDbParameter("@CHARGE", Wip.Item("WipValue").ToString)
                    oParams(5) = New OleDb.OleDbParameter("@IsChargeable", Wip.Item("Type").ToString)
                    ' One PostWriteOff call is made for each row. Every row is posted with the
                    ' same matter code and date from the form.
                    moKHD.FillDataTable(GetSQLStatement("PostWriteOff"), oParams, True)
                    oPosted.Add(Wip)
                Next
                oPosted.Clear()
                ' After all rows post, the table is dropped. LoadWriteOffGrid then exits early,
                ' and the window closes after the message.
                TimeWriteoffClass.GetTimeWriteOff = Nothing
                LIWriteOff.Height = New GridLength(0)
                LIWriteOffSave.Height = New GridLength(0)
                LoadWriteOffGrid()
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("PostTimeWriteOff"), GetResourceString("TimeWriteOff"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                Me.Close()
            Else
                ' When the matter fails the check at save time, the loaded rows are discarded and
                ' nothing is posted.
                TimeWriteoffClass.GetTimeWriteOff = Nothing
                LIWriteOff.Height = New GridLength(0)
                LIWriteOffSave.Height = New GridLength(0)
                LoadWriteOffGrid()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
            ' AcceptChanges after Delete removes the rows outright, so a retry posts only the rows
            ' that remain. For example, with rows 1, 2 and 3 and a failure on 3, rows 1 and 2 are
            ' removed and row 3 stays.
            If oPosted.Count > 0 AndAlso TimeWriteoffClass.GetTimeWriteOff IsNot Nothing Then
                For Each oRow As DataRow In oPosted
                    oRow.Delete()
                Next
                TimeWriteoffClass.GetTimeWriteOff.AcceptChanges()
                LoadWriteOffGrid()
            End If
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ' The exception text is shown, and the window stays open for a retry.
            ShowMessage(Window.GetWindow(Me), ex.Message, GetResourceString("TimeWriteOff"), MessageDialog.IconType.Critical, oButtons, Nothing, 1)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Hide does not raise Closing, so the shared table is replaced with an empty one here
        ' before the next show.
        TimeWriteoffClass.GetTimeWriteOff = Nothing
        TimeWriteoffClass.AddTimeWriteOffTable()
        ' Unbinding the grid keeps the old rows from showing when the window is shown again.
        dxgTimeWriteOff.ItemsSource = Nothing
        LIWriteOff.Height = New GridLength(0)
        LIWriteOffSave.Height = New GridLength(0)
        Me.Hide()
    End Sub
#End Region

    Private Sub bDelete_ItemClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bDelete.Click
        Try
            ' Finds the focused row by its Id, compared as quoted text, and deletes the first
            ' match. If nothing matches, indexing (0) throws, and the handler logs the error.
            TimeWriteoffClass.GetTimeWriteOff.Select("Id = '" + dxgTimeWriteOff.GetCellValue(dxgTimeWriteOff_View.FocusedRowHandle, "Id") + "'")(0).Delete()
            ' AcceptChanges turns the deleted row into a removal, so NextWriteOffId and the grid
            ' no longer see it.
            TimeWriteoffClass.GetTimeWriteOff.AcceptChanges()
            LoadWriteOffGrid()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bChange_ItemClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bChange.Click
        Try
            ' Passes the focused row's Id, converted to Integer, and its FeeEarn text. The grid
            ' reloads from the shared table only after the modal dialog returns.
            Dim dlg As New ManageTimeWriteOffDialog(CType(dxgTimeWriteOff.GetCellValue(dxgTimeWriteOff_View.FocusedRowHandle, "Id"), Integer), CType(dxgTimeWriteOff.GetCellValue(dxgTimeWriteOff_View.FocusedRowHandle, "FeeEarn"), String))
            dlg.Owner = Window.GetWindow(Me)
            dlg.ShowDialog()
            LoadWriteOffGrid()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bInsert_ItemClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bInsert.Click
        Try
            ' Passes Id 0 and a fixed FeeEarn code instead of values from the focused row.
            Dim dlg As New ManageTimeWriteOffDialog(0, "ADM")
            dlg.Owner = Window.GetWindow(Me)
            dlg.ShowDialog()
            LoadWriteOffGrid()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub dxgTimeWriteOff_SelectionChanged(sender As Object, e As GridSelectionChangedEventArgs)
    End Sub

    Private Sub TimeWriteOff_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Close raises Closing, which clears the shared table. Cancel's Hide does not.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns one more than the largest numeric Id in the shared table. It skips deleted rows,
    ''' because reading a field of a deleted row throws, and it skips Ids that do not parse. For
    ''' example, Ids "2", "x" and "5" give 6, and an empty table gives 1. The shared table must not
    ''' be Nothing.
    ''' </summary>
    Friend Shared Function NextWriteOffId() As Integer
        Dim iMax As Integer = 0
        For Each oRow As DataRow In TimeWriteoffClass.GetTimeWriteOff.Rows
            Dim iId As Integer
            If oRow.RowState <> DataRowState.Deleted AndAlso Integer.TryParse(oRow("Id").ToString, iId) AndAlso iId > iMax Then
                iMax = iId
            End If
        Next
        Return iMax + 1
    End Function

    Private Function MatterCheck(Matter) As Object
        ' The output parameter starts at 0, and the statement writes the check result into it.
        Dim Result As New OleDb.OleDbParameter("@Result", 0)
        Dim oParams() As OleDb.OleDbParameter = { _
        New OleDb.OleDbParameter("@CaseCode", Matter), Result}
        Result.Direction = ParameterDirection.Output
        moKHD.ExecuteNonQuery(GetSQLStatement("CopyCaseMatterCheck"), oParams, True)
        ' Only an output of exactly 1 gives True, and any other number gives False. Output that is
        ' not numeric makes Integer.Parse throw, and the caller's Try block handles the exception.
        If Integer.Parse(Result.Value.ToString) = 1 Then
            Return True
        End If
        Return False

    End Function

End Class
