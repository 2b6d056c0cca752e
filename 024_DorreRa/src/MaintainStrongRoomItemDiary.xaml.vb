' Lets the user add or change one diary entry for a strong room item in a dialog window. One
' constructor opens a blank entry and the other loads an existing entry's values into the
' controls. On insert, the mandatory fields are checked first. When the number is zero, the entry
' goes into the shared in-memory diary table of DiaryAttachmentWindow; otherwise it is saved to
' the database through a stored SQL statement. The window closes with a true dialog result once
' the entry is kept.
Imports System.ComponentModel

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid

Partial Public Class StrongRoomItemDiaryWindow
    Implements IDialog

    ''' <summary>
    ''' This property represent whether the action cancelled from this window.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Dim _number As Integer
    Dim _ItemCode As String
    Dim _date As String
    Dim _details As String
    Dim _complete As String
    ''' <summary>
    ''' Stays "0" for a new entry, so it matches no row added by this window, whose RECORDID values
    ''' start at 1, and insert adds a row instead.
    ''' </summary>
    Dim _recordId As String = "0"
    ''' <summary>
    ''' Sets only the number and the item code text box; the other fields keep their defaults, so
    ''' the entry is treated as new.
    ''' </summary>
    Public Sub New(ByVal nNumber As Integer, ByVal ItemCode As String)
        InitializeComponent()
        _number = nNumber
        txtItemCode.Text = ItemCode
        Me.Title = ResCode.GetResourceString("StrongRoomNewDiary")
    End Sub

    Public Sub New(ByVal nNumber As Integer, ByVal ItemCode As String, _
                                ByVal Date1 As String, ByVal Details As String, _
                                        ByVal Complete As String, ByVal RecordId As String)
        InitializeComponent()
        _number = nNumber
        _ItemCode = ItemCode
        _date = Date1
        _details = Details
        _complete = Complete
        _recordId = RecordId
        ' Must run after InitializeComponent because it writes into the controls, and after the
        ' fields are set because it reads them.
        AssignValueforUpdate()
        Me.Title = ResCode.GetResourceString("StrongRoomChangeDiary")
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Runs KillMyTimers with true on every close, including Escape and the Cancel button.
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnDiaryInsert_Click_1(sender As Object, e As RoutedEventArgs)
        If ValidateMandatoryFields() = True Then
            Dim bUpdateexists As Boolean = False
            If _number = 0 Then
                ' Finds the row being edited by RECORDID; the first match is overwritten and the
                ' loop stops.
                For i As Integer = 0 To DiaryAttachmentWindow.dtDiary.Rows.Count - 1
                    If DiaryAttachmentWindow.dtDiary.Rows(i)("RECORDID") = _recordId Then
                        DiaryAttachmentWindow.dtDiary.Rows(i)("DATE") = If(deDiaryDate.EditValue.HasValue = False, "", deDiaryDate.EditValue.ToString)
                        DiaryAttachmentWindow.dtDiary.Rows(i)("DETAILS") = txtDetails.Text.Trim
                        DiaryAttachmentWindow.dtDiary.Rows(i)("COMPLETE") = If(deCompletedDate.EditValue.HasValue = False, System.DBNull.Value, deCompletedDate.EditValue.ToString)
                        bUpdateexists = True
                        Exit For
                    End If
                Next
                If bUpdateexists = False Then
                    ' Values follow the table's column order: date, details, completed date,
                    ' record id. The new id is the row count plus one, so with three rows the
                    ' entry gets 4.
                    DiaryAttachmentWindow.dtDiary.Rows.Add(If(deDiaryDate.EditValue.HasValue = False, "", deDiaryDate.EditValue.ToString), _
                                        txtDetails.Text.Trim, _
                                        If(deCompletedDate.EditValue.HasValue = False, System.DBNull.Value, deCompletedDate.EditValue.ToString), _
                                        DiaryAttachmentWindow.dtDiary.Rows.Count + 1)
                End If
                Me.DialogResult = True
                Me.Close()
            Else
                SaveorUpdateDiaryDetails()
            End If
        End If
    End Sub

    Private Sub btnDiaryCancel_Click_1(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub SaveorUpdateDiaryDetails()
        Dim strResult As String = String.Empty
        Dim oResult As New OleDbParameter("@Result", "")
        Dim parameters As OleDbParameter() = {New OleDbParameter("@Number", _number),
                                              New OleDbParameter("@Date", If(deDiaryDate.EditValue.HasValue = False, "", deDiaryDate.EditValue)),
                                              New OleDbParameter("@Details", txtDetails.Text.Trim),
                                              New OleDbParameter("@CompleteDate", If(deCompletedDate.EditValue.HasValue = False, DBNull.Value, deCompletedDate.EditValue)),
                                              New OleDbParameter("@RecordId", _recordId),
                                              oResult}
        ' The output parameter holds a single character, read back as the result code after the
        ' statement runs.
        oResult.Direction = ParameterDirection.Output
        oResult.Size = 1
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomInsertDiary"), parameters, True)
        strResult = CStr(oResult.Value)
        ' Only result codes 1 and 2 close the window; any other code leaves it open with the
        ' entered values.
        If strResult = 1 Or strResult = 2 Then
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub MaintainStrongRoomItemDiary_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub AssignValueforUpdate()
        txtItemCode.Text = _ItemCode.Trim
        ' Empty strings are skipped, so the date editors stay without a value instead of receiving
        ' a blank.
        If _date <> "" Then
            deDiaryDate.EditValue = _date.Trim
        End If
        txtDetails.Text = _details.Trim
        If _complete <> "" Then
            deCompletedDate.EditValue = _complete.Trim
        End If
    End Sub

    ''' <summary>
    ''' Checks item code, diary date and details in that order; only the first missing field gets
    ''' its message and the focus. The completed date is optional.
    ''' </summary>
    Private Function ValidateMandatoryFields() As Boolean
        Dim bValid As Boolean = True
        If txtItemCode.Text = "" Then
            lblError.Content = ResCode.GetResourceString("EnterItemCode")
            Me.txtItemCode.Focus()
            bValid = False
        ElseIf deDiaryDate.EditValue.HasValue = False Then
            lblError.Content = ResCode.GetResourceString("EnterDiaryDate")
            Me.deDiaryDate.Focus()
            bValid = False
        ElseIf txtDetails.Text = "" Then
            lblError.Content = ResCode.GetResourceString("EnterDetails")
            Me.txtDetails.Focus()
            bValid = False
        End If
        Return bValid
    End Function

End Class
