' A WPF dialog for editing the descriptions of fourteen colored flags, with an active checkbox for
' the last seven, read and written through DBCode.moKHD using SQL looked up by name in ResCode.
' AfterLoad fills the boxes from the FlagGetDetails result by row position. OK checks that no
' TextEdit in GridColor is empty, writes every flag with TaskUpdateFlagDescription, refreshes the
' shared tooltip table and closes. Cancel and Escape close without saving. Row order, array order
' and flag ids 0 to 13 must stay aligned.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MaintainFlagDialog : Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' The dialog host calls this, and it is the only caller of LoadDescription.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadDescription()
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' KillMyTimers is empty here, so closing does nothing beyond the base behavior.
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub BtnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnOk.Click
        Try
            Dim ControlName As String = ""
            Dim txtControl As New DevExpress.Xpf.Editors.TextEdit
            ' Children whose ToString matches the full type name are validated, and the first
            ' empty one ends the save before anything is written.
            For i As Integer = 0 To GridColor.Children.Count - 1
                If GridColor.Children(i).ToString = "DevExpress.Xpf.Editors.TextEdit" Then
                    txtControl = TryCast(GridColor.Children(i), DevExpress.Xpf.Editors.TextEdit)
                    ControlName = txtControl.Name
                    'Get only controlName
                    ControlName = ControlName.Substring(3)
                    ControlName = Microsoft.VisualBasic.Left(ControlName, ControlName.Length - 4)

                    If txtControl.Text = String.Empty Then
                        Dim alButtons As New List(Of String)
                        alButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FlagDescription", LCase(ControlName)), ResCode.GetResourceString("MaintainFlag"), MessageDialog.IconType.Warning, alButtons, Nothing, 1)
                        txtControl.Focus()
                        Exit Sub
                    End If
                End If
            Next
            ' The array index is sent as @Actionflagid, so this order must match the database ids
            ' and the load order.
            Dim TxtControls() As DevExpress.Xpf.Editors.TextEdit = {TxtWhiteFlag, TxtBlueFlag, TxtOrangeFlag, TxtRedFlag, TxtGreenFlag, TxtBlackFlag, TxtYellowFlag, TxtbrownFlag, TxtPinkFlag, TxtGreyFlag, TxtVoiletFlag, TxtPaleGreenFlag, TxtNavyBlueFlag, TxtCyanFlag}
            ' These checkboxes belong to ids 7 through 13, in the same order as the second half of
            ' TxtControls.
            Dim CheckBoxReference() As CheckBox = {BrownFlagActive, PinkFlagActive, GreyFlagActive, VioletFlagActive, PaleGreenFlagActive, NavyBlueFlagActive, CyanFlagActive}

            Dim CheckBoxCounter As Integer = 0
            Dim IsActiveFlag As Integer = 0

            ' Ids 0 to 6 are always saved as active (1), while ids 7 to 13 take their value from a
            ' checkbox. CheckBoxCounter equals iCount minus 7, so iCount 9 gives counter 2, which
            ' is GreyFlagActive.
            For iCount As Integer = 0 To 13
                If iCount < 7 Then
                    Dim [ParamArray] = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@Actionflagid", iCount),
                                                                 New OleDb.OleDbParameter("@Description", TxtControls(iCount).Text),
                                                                 New OleDb.OleDbParameter("@IsActive", 1)}

                    ' Each flag gets its own update call. An exception partway through goes to the
                    ' Catch with the earlier rows already sent, because this code does not undo
                    ' them.
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskUpdateFlagDescription"), [ParamArray], True)

                Else
                    ' GetValueOrDefault turns an indeterminate (Nothing) state into False, which
                    ' saves as 0.
                    If CheckBoxReference(CheckBoxCounter).IsChecked.GetValueOrDefault = True Then
                        IsActiveFlag = 1
                    Else
                        IsActiveFlag = 0
                    End If

                    Dim [ParamArray] = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@Actionflagid", iCount),
                                                             New OleDb.OleDbParameter("@Description", TxtControls(iCount).Text),
                                                             New OleDb.OleDbParameter("@IsActive", IsActiveFlag)}


                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("TaskUpdateFlagDescription"), [ParamArray], True)
                    CheckBoxCounter += 1
                End If
            Next

            'Update ToolTip values
            ValueToUriConvert.ValueToToolTip.TooltipData = (DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FlagGetDetails")))

            ' Close runs only after all fourteen updates and the tooltip refresh succeed.
            Me.Close()
        Catch ex As System.Exception
            ' Any failure keeps the dialog open and shows the exception message.
            Dim alButtons As New List(Of String)
            alButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("MaintainFlag"), MessageDialog.IconType.Warning, alButtons, Nothing, 1)
        End Try
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BtnCancel.Click
        Me.Close()
    End Sub

    Private Sub MantainFlagDescription_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes without saving, like Cancel.
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

#Region "Load Descriptions"
    Private Sub LoadDescription()
        Try
            Dim dt As New DataTable
            Dim [ParamArray] = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@CalledFrom", 1)}

            dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FlagGetDetails"), [ParamArray])
            ' Rows are read by position, so row i is treated as flag id i. With one to six rows,
            ' an index error reaches the empty Catch, which leaves later boxes unfilled.
            If dt.Rows.Count <> 0 Then
                TxtWhiteFlag.Text = dt.Rows(0).Item("Description")
                TxtBlueFlag.Text = dt.Rows(1).Item("Description")
                TxtOrangeFlag.Text = dt.Rows(2).Item("Description")
                TxtRedFlag.Text = dt.Rows(3).Item("Description")
                TxtGreenFlag.Text = dt.Rows(4).Item("Description")
                TxtBlackFlag.Text = dt.Rows(5).Item("Description")
                TxtYellowFlag.Text = dt.Rows(6).Item("Description")
                ' The seven checkbox flags are filled only when there are at least 14 rows.
                ' Otherwise they keep their designer defaults.
                If dt.Rows.Count > 13 Then
                    TxtbrownFlag.Text = dt.Rows(7).Item("Description")
                    ' An IsActive of 0 unchecks the box, and any other value checks it.
                    BrownFlagActive.IsChecked = IIf(dt.Rows(7).Item("IsActive") = 0, False, True)
                    TxtPinkFlag.Text = dt.Rows(8).Item("Description")
                    PinkFlagActive.IsChecked = IIf(dt.Rows(8).Item("IsActive") = 0, False, True)
                    TxtGreyFlag.Text = dt.Rows(9).Item("Description")
                    GreyFlagActive.IsChecked = IIf(dt.Rows(9).Item("IsActive") = 0, False, True)
                    TxtVoiletFlag.Text = dt.Rows(10).Item("Description")
                    VioletFlagActive.IsChecked = IIf(dt.Rows(10).Item("IsActive") = 0, False, True)
                    TxtPaleGreenFlag.Text = dt.Rows(11).Item("Description")
                    PaleGreenFlagActive.IsChecked = IIf(dt.Rows(11).Item("IsActive") = 0, False, True)
                    TxtNavyBlueFlag.Text = dt.Rows(12).Item("Description")
                    NavyBlueFlagActive.IsChecked = IIf(dt.Rows(12).Item("IsActive") = 0, False, True)
                    TxtCyanFlag.Text = dt.Rows(13).Item("Description")
                    CyanFlagActive.IsChecked = IIf(dt.Rows(13).Item("IsActive") = 0, False, True)
                End If
            End If
        Catch ex As System.Exception

        End Try
    End Sub
#End Region

End Class
