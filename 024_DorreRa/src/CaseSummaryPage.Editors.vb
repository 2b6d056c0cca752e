' Lets the user edit a case's comment, estimated fee and expected billing date in place on the
' case summary page, and saves several check boxes and a date as soon as they change. Each value
' is written to the database through moKHD, using a statement name passed to GetSQLStatement and
' the current matter's code (the client code for the money laundering approval). An edit starts by
' making a panel and its buttons visible, and Save or Cancel collapses them again. Saving the
' comment or the fee clears msLastCaseViewed and then calls ReloadPage. The comment editor keeps
' its starting or last saved text in txtComment.Tag, and txtComment_LostFocus compares against it
' to decide whether to close, save or ask.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Data.OleDb
Imports KHSummaryCode
Imports KHDateSelector
Imports KHUserControls
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Editors
Imports System.Windows.Markup
Imports KHTrackingCode
Imports KHExceptionHandling
Imports System.Windows.Shapes
Imports KHLinkedDocuments
Imports DevExpress.Xpf.Core.Serialization
Imports DevExpress.Xpf.LayoutControl
Imports KHCommonControls.KHCheckBoxGroupEdit
Imports System.Data.SqlClient
Imports PdfFileWriter
Imports MsgReaderKH
Imports KHLitera
Imports NetDocumentsKH
Imports KHPDFProcessing
Imports Newtonsoft.Json

Partial Public Class CaseSummaryPage
    Inherits UserControl
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' For each of the five grids, removes every child placed in a row above 0 and every row
    ''' definition after the first, so only row 0 and its children remain. The index only advances
    ''' when a child is kept, because RemoveAt shifts the next child down into the current index.
    ''' For children in rows 0, 2, 2, 0: index 0 is kept, index 1 is removed twice in a row, and the
    ''' last child (row 0) moves to index 1 and is kept.
    ''' </summary>
    Private Sub ClearDynamicGrids()
        Dim RowToSearch As Integer = 0
        'Remove all rows form grids except first one
        While (RowToSearch < gWorkInProgress.Children.Count)
            ' GetValue returns an Object, so the comparison with 0 is done on the boxed row number
            ' at run time.
            If gWorkInProgress.Children(RowToSearch).GetValue(Grid.RowProperty) > 0 Then
                gWorkInProgress.Children.RemoveAt(RowToSearch)
            Else
                RowToSearch += 1
            End If
        End While

        ' Stops at one row definition; a grid with no row definitions is left unchanged.
        While gWorkInProgress.RowDefinitions.Count > 1
            gWorkInProgress.RowDefinitions.RemoveAt(1)
        End While

        RowToSearch = 0
        While (RowToSearch < gActivity.Children.Count)
            If gActivity.Children(RowToSearch).GetValue(Grid.RowProperty) > 0 Then
                gActivity.Children.RemoveAt(RowToSearch)
            Else
                RowToSearch += 1
            End If
        End While

        While gActivity.RowDefinitions.Count > 1
            gActivity.RowDefinitions.RemoveAt(1)
        End While

        RowToSearch = 0
        While (RowToSearch < gCourtDates.Children.Count)
            If gCourtDates.Children(RowToSearch).GetValue(Grid.RowProperty) > 0 Then
                gCourtDates.Children.RemoveAt(RowToSearch)
            Else
                RowToSearch += 1
            End If
        End While

        While gCourtDates.RowDefinitions.Count > 1
            gCourtDates.RowDefinitions.RemoveAt(1)
        End While

        RowToSearch = 0
        While (RowToSearch < gOSDates.Children.Count)
            If gOSDates.Children(RowToSearch).GetValue(Grid.RowProperty) > 0 Then
                gOSDates.Children.RemoveAt(RowToSearch)
            Else
                RowToSearch += 1
            End If
        End While

        While gOSDates.RowDefinitions.Count > 1
            gOSDates.RowDefinitions.RemoveAt(1)
        End While

        RowToSearch = 0
        While (RowToSearch < gUndertakings.Children.Count)
            If gUndertakings.Children(RowToSearch).GetValue(Grid.RowProperty) > 0 Then
                gUndertakings.Children.RemoveAt(RowToSearch)
            Else
                RowToSearch += 1
            End If
        End While

        While gUndertakings.RowDefinitions.Count > 1
            gUndertakings.RowDefinitions.RemoveAt(1)
        End While


    End Sub

    ''' <summary>
    ''' Every time the page gains focus it is reloaded, except when InIDE is set.
    ''' </summary>
    Private Sub gPage_GotFocus(sender As Object, e As RoutedEventArgs)
        If Not InIDE Then
            ReloadPage()
        End If
    End Sub

    ''' <summary>
    ''' ApplyTemplate is called first so that the template's named parts exist before FindName looks
    ''' for "Animation". The template must contain a Panel with that name for the background to be
    ''' set.
    ''' </summary>
    Private Sub ProgressBar_Loaded(sender As Object, e As RoutedEventArgs)
        Dim oProgress As ProgressBar

        oProgress = sender
        oProgress.ApplyTemplate()

        Dim pnAnimationImage As Panel = oProgress.Template.FindName("Animation", oProgress)

        pnAnimationImage.Background = Brushes.Red
    End Sub

    ''' <summary>
    ''' Same as ProgressBar_Loaded; TryCast yields Nothing when the "Animation" part is not a Panel,
    ''' so the template must supply a Panel with that name.
    ''' </summary>
    Private Sub pbPEF_Loaded(sender As Object, e As RoutedEventArgs)

        Dim oProgress As ProgressBar


        oProgress = sender

        oProgress.ApplyTemplate()
        Dim rectangle As Panel = TryCast(oProgress.Template.FindName("Animation", oProgress), Panel)
        rectangle.Background = Brushes.Red

    End Sub

    Private Sub btn_Insert_Click(sender As Object, e As RoutedEventArgs)
        InsertComment(oMainWindow.moCurrentMatter.MatterCode.ToString)
    End Sub

    ''' <summary>
    ''' Writes the text of txtComment for the given code with the CaseSummaryPageInsertComment
    ''' statement. A failed write is only logged, and the editor is still closed, with tbSPComment
    ''' showing the typed text and the page reloaded.
    ''' </summary>
    Private Sub InsertComment(Code As String)
        Try
            Dim oParams() As OleDbParameter = {
            New OleDbParameter("@Code", Code),
            New OleDbParameter("@Comment", txtComment.Text)
            }

            moKHD.ExecuteNonQuery(GetSQLStatement("CaseSummaryPageInsertComment"), oParams, True)
            ' The Tag now matches the text, so a later txtComment_LostFocus sees no unsaved
            ' change.
            txtComment.Tag = txtComment.Text
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        lyiComment.Visibility = Visibility.Collapsed
        btn_Insert.Visibility = Visibility.Collapsed
        btn_Close.Visibility = Visibility.Collapsed
        brdtick.Visibility = Visibility.Collapsed

        tbSPComment.Text = txtComment.Text
        ' Set again outside the Try so the Tag matches the displayed text even when the write
        ' failed.
        txtComment.Tag = txtComment.Text

        msLastCaseViewed = String.Empty
        ReloadPage()
    End Sub

    Private Sub UserControl_Unloaded(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub UserControl_ContextMenuClosing(sender As System.Object, e As System.Windows.Controls.ContextMenuEventArgs)

    End Sub

    Private Sub gPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles gPage.Unloaded

    End Sub
    ''' <summary>
    ''' Opens the comment editor with the displayed comment. The placeholder sentence becomes empty
    ''' text so it is never saved back as a comment. The Tag records the starting text for
    ''' txtComment_LostFocus to compare against.
    ''' </summary>
    Private Sub MouseTarget_MouseDown(sender As Object, e As MouseButtonEventArgs)


        ' Only an exact match of this sentence, spelling included, is treated as the placeholder;
        ' any other text is copied as it stands.
        txtComment.Text = If(tbSPComment.Text = "No comment is avilable for this matter.", "", tbSPComment.Text)
        txtComment.Tag = txtComment.Text

        lyiComment.Visibility = Visibility.Visible
        btn_Insert.Visibility = Visibility.Visible
        btn_Close.Visibility = Visibility.Visible
        brdtick.Visibility = Visibility.Visible

        FocusComment()

    End Sub

    ''' <summary>
    ''' Focus is not set here but 100 ms later in dtFocusComment_Tick. Any timer still pending is
    ''' stopped and disposed first, so at most one focus request is waiting.
    ''' </summary>
    Private Sub FocusComment()

        If dtFocusComment IsNot Nothing Then
            dtFocusComment.Stop()
            dtFocusComment.Enabled = False
            dtFocusComment.Dispose()
            dtFocusComment = Nothing
        End If

        ' dtFocusComment is named in a Handles clause, so assigning the new timer to it connects
        ' its Tick to dtFocusComment_Tick.
        dtFocusComment = New Forms.Timer()
        dtFocusComment.Interval = 100
        dtFocusComment.Enabled = True
        dtFocusComment.Start()
    End Sub


    ''' <summary>
    ''' One-shot handler: the timer is disposed on its first tick, then the whole comment is
    ''' selected so typing replaces it.
    ''' </summary>
    Private Sub dtFocusComment_Tick(sender As Object, e As EventArgs) Handles dtFocusComment.Tick
        If dtFocusComment IsNot Nothing Then
            dtFocusComment.Stop()
            dtFocusComment.Enabled = False
            dtFocusComment.Dispose()
            dtFocusComment = Nothing
        End If

        txtComment.Focus()
        txtComment.SelectionStart = 0
        txtComment.SelectionLength = txtComment.Text.Length
    End Sub

    ''' <summary>
    ''' Discards the edit by hiding the editor and copying the displayed comment back; nothing is
    ''' written.
    ''' </summary>
    Private Sub btn_Close_MouseDown(sender As Object, e As MouseButtonEventArgs)

        lyiComment.Visibility = Visibility.Collapsed
        btn_Insert.Visibility = Visibility.Collapsed
        btn_Close.Visibility = Visibility.Collapsed
        brdtick.Visibility = Visibility.Collapsed

        txtComment.Text = tbSPComment.Text
    End Sub

    ''' <summary>
    ''' Saves the check box on each change for the current matter; a failure is only logged and the
    ''' box keeps its new state.
    ''' </summary>
    Private Sub chkShowCommentInAlarm_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        Try
            Dim oParams() As OleDbParameter = {
            New OleDbParameter("@Code", oMainWindow.moCurrentMatter.MatterCode),
            New OleDbParameter("@ShowAlarmValue", chkShowCommentInAlarm.IsChecked)
            }
            moKHD.ExecuteNonQuery(GetSQLStatement("ShowCommentInAlarm"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub pbTotalWPFPersent_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))

    End Sub


    ''' <summary>
    ''' Hover highlight; txtEstFee_KeyDown sets the background back to white when editing starts.
    ''' </summary>
    Private Sub txtEstFee_MouseEnter(sender As Object, e As MouseEventArgs) Handles txtEstFee.MouseEnter
        txtEstFee.Background = New SolidColorBrush(Colors.LightGray)
    End Sub

    Private Sub txtEstFee_MouseLeave(sender As Object, e As MouseEventArgs) Handles txtEstFee.MouseLeave
        txtEstFee.Background = New SolidColorBrush(Colors.White)
    End Sub


    Private Sub txtEstFee_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtEstFee.MouseDown

    End Sub

    ''' <summary>
    ''' Turns the fee text into its decimal form and opens the Save/Cancel panel. Empty text and "0"
    ''' become 0, and "250.500" becomes 250.5 and is written back as "250.5". If the text cannot be
    ''' converted, the handler returns before changing the text or the panel.
    ''' </summary>
    Private Sub txtEstFee_KeyDown(sender As Object, e As KeyEventArgs)
        Dim mdblEstFee As Decimal = Nothing
        If txtEstFee.Text = "" Then
            mdblEstFee = 0
        ElseIf txtEstFee.Text = "0" Then
            mdblEstFee = 0
        ElseIf txtEstFee.Text.Length > 0 Then
            ' Text containing a space is read from the first space to the end, which drops any
            ' prefix: "Fee 250.50" becomes " 250.50" and then 250.50. Text that is not a number is
            ' left as typed.
            Try
                If txtEstFee.Text.IndexOf(" ") <> -1 Then
                    mdblEstFee = CDec(txtEstFee.Text.Substring(txtEstFee.Text.IndexOf(" "), txtEstFee.Text.Length - txtEstFee.Text.IndexOf(" ")))
                Else
                    mdblEstFee = CDec(txtEstFee.Text.Trim)
                End If
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        ' CStr of a Decimal drops trailing zeros, so the box shows the value that SaveEstimateFee
        ' would read back.
        txtEstFee.Text = CStr(mdblEstFee)

        txtEstFee.Background = New SolidColorBrush(Colors.White)

        spEditStimateFee.Visibility = Visibility.Visible
        btnSaveEstimateFee.Visibility = Visibility.Visible
        btnCancelEstimateFee.Visibility = Visibility.Visible
    End Sub

    Private Sub btnSaveEstimateFee_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' SaveEstimateFee shows its own errors; after a failure the panel stays open so the fee
        ' can be corrected or cancelled.
        If Not SaveEstimateFee() Then Exit Sub
        spEditStimateFee.Visibility = Visibility.Collapsed
        btnSaveEstimateFee.Visibility = Visibility.Collapsed
        btnCancelEstimateFee.Visibility = Visibility.Collapsed
        msLastCaseViewed = String.Empty
        ReloadPage()
    End Sub

    ''' <summary>
    ''' Puts back OldEstimateValue without touching the database.
    ''' </summary>
    Private Sub btnCancelEstimateFee_MouseDown(sender As Object, e As MouseButtonEventArgs)
        spEditStimateFee.Visibility = Visibility.Collapsed
        btnSaveEstimateFee.Visibility = Visibility.Collapsed
        btnCancelEstimateFee.Visibility = Visibility.Collapsed
        txtEstFee.Text = OldEstimateValue
    End Sub

    ''' <summary>
    ''' The expected billing date text that txtExpBillD is compared with to detect an unsaved
    ''' change; Cancel restores it.
    ''' </summary>
    Private OldExpBillD As String = ""
    ''' <summary>
    ''' Returns True after the fee is written and False after ApplicationExceptionHandler has
    ''' handled the error. Empty text or "0" saves 0. The fee is stored with the matter code and
    ''' CurrentUser.msCurrentHandler through the CaseSummaryUpdateEstimateFee statement.
    ''' </summary>
    Private Function SaveEstimateFee() As Boolean
        Dim mdblEstFee As Decimal = Nothing
        Try
            If txtEstFee.Text = "" Then
                mdblEstFee = 0
            ElseIf txtEstFee.Text = "0" Then
                mdblEstFee = 0
            ElseIf txtEstFee.Text.Length > 0 Then
                ' Must parse the same way as txtEstFee_KeyDown. Text that is not a number fails
                ' here and is reported by the Catch below.
                If txtEstFee.Text.IndexOf(" ") <> -1 Then
                    mdblEstFee = CDec(txtEstFee.Text.Substring(txtEstFee.Text.IndexOf(" "), txtEstFee.Text.Length - txtEstFee.Text.IndexOf(" ")))
                Else
                    mdblEstFee = CDec(txtEstFee.Text.Trim)
                End If
            End If

            Dim params() As OleDbParameter = {
                    New OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode),
                    New OleDbParameter("@EstimateFee", mdblEstFee),
                    New OleDbParameter("@CurrentUser", CurrentUser.msCurrentHandler)
            }

            moKHD.ExecuteNonQuery(GetSQLStatement("CaseSummaryUpdateEstimateFee"), params, True)
            Return True
        Catch ex As Exception
            Application.ApplicationExceptionHandler(Me, ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Empty text leaves the Save panel as it was; otherwise the panel is shown only while the text
    ''' differs from OldExpBillD.
    ''' </summary>
    Private Sub txtExpBillD_LostFocus_1(sender As Object, e As RoutedEventArgs)
        If txtExpBillD.Text = "" Then
        Else
            If txtExpBillD.Text <> OldExpBillD Then
                spExptBillD.Visibility = Visibility.Visible
            Else
                spExptBillD.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' The text is written as typed, with no date parsing. The panel stays open when the text is
    ''' unchanged or the write fails. OldExpBillD is not updated here, so later comparisons still
    ''' use the earlier value.
    ''' </summary>
    Private Sub btnSaveExptBillD_MouseDown_1(sender As Object, e As MouseButtonEventArgs)
        If txtExpBillD.Text <> OldExpBillD Then
            Try
                Dim params() As OleDbParameter = {
                    New OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode),
                    New OleDbParameter("@ExpBillD", txtExpBillD.Text)
                }

                moKHD.ExecuteNonQuery(GetSQLStatement("CaseSummaryUpdateExpBillD"), params, True)
                spExptBillD.Visibility = Visibility.Collapsed
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Restores OldExpBillD without writing anything.
    ''' </summary>
    Private Sub btnCancelExptBillD_MouseDown_1(sender As Object, e As MouseButtonEventArgs)
        spExptBillD.Visibility = Visibility.Collapsed
        txtExpBillD.Text = OldExpBillD
    End Sub

    ''' <summary>
    ''' Saves the check box on every change; a failure is only logged.
    ''' </summary>
    Private Sub IsEstimateGiven_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        Try
            Dim oParams() As OleDbParameter = {
            New OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode),
            New OleDbParameter("@IsEstimateGiven", IsEstimateGiven.IsChecked)
            }
            moKHD.ExecuteNonQuery(GetSQLStatement("UpdateEstimateGiven"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 0 until the first EditValueChanged of chkApprovedMoneyLaundering has run, then 1 for the
    ''' life of the page.
    ''' </summary>
    Private AMLCount As Integer = 0
    Private Sub chkApprovedMoneyLaundering_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        Try
            Dim dt As DataTable
            ' The first change event is not written; every later change is written under the
            ' client code.
            If AMLCount <> 0 Then
                Dim oParams() As OleDbParameter = {
                New OleDbParameter("@Code", oMainWindow.moCurrentMatter.ClientCode),
                New OleDbParameter("@IsApproved", chkApprovedMoneyLaundering.IsChecked),
                New OleDbParameter("@User", CurrentUser.msCurrentHandler),
                New OleDbParameter("@Date", "")
                }
                ' The date is sent empty, and the statement's first row supplies ApprovedDate. A
                ' non-empty date shows the picker with that value; an empty date hides it; no rows
                ' leaves the picker as it was.
                dt = moKHD.FillDataTable(GetSQLStatement("UpdateApproveMoneyLaundering"), oParams, True)
                If dt.Rows.Count > 0 Then
                    If dt.Rows(0).Item("ApprovedDate").ToString <> "" Then
                        dpApprovedDate.Visibility = Visibility.Visible
                        ' Setting EditValue raises dpApprovedDate_EditValueChanged when the value
                        ' changes, which writes the approval again with this date.
                        dpApprovedDate.EditValue = CDate(dt.Rows(0).Item("ApprovedDate").ToString)
                    Else
                        dpApprovedDate.Visibility = Visibility.Collapsed
                    End If
                End If
            End If
            AMLCount = 1
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the approval with the picked date for the client; when the picker is cleared, the
    ''' current date and time are sent as text.
    ''' </summary>
    Private Sub dpApprovedDate_EditValueChanged(sender As Object, e As EventArgs) Handles dpApprovedDate.EditValueChanged
        Try
            Dim oParams() As OleDbParameter = {
                New OleDbParameter("@Code", oMainWindow.moCurrentMatter.ClientCode),
                New OleDbParameter("@IsApproved", chkApprovedMoneyLaundering.IsChecked),
                New OleDbParameter("@User", CurrentUser.msCurrentHandler),
                New OleDbParameter("@Date", IIf(dpApprovedDate.EditValue Is Nothing, Date.Now.ToString, dpApprovedDate.EditValue))
            }
            moKHD.ExecuteNonQuery(GetSQLStatement("UpdateApproveMoneyLaundering"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When UseFeeTypes is set, the fee captions are renamed. The comment placeholder text is built
    ''' from the NoCommentNullText resource and the matter label.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        If UseFeeTypes Then
            tbPctEstFeeLbl.Text = "Percentage Of Fee Amount"
            lblEstimateFeesLbl.Content = "Fee Amount"
        End If

        tbSPComment.NullText = GetResourceString("NoCommentNullText", Globals.MatterLabel)
    End Sub

    Public ReadOnly Property MatterLabel As String
        Get
            Return Globals.MatterLabel
        End Get
    End Property

    Public ReadOnly Property CaseLabel As String
        Get
            Return Globals.CaseLabel
        End Get
    End Property

    Public ReadOnly Property CaseCodeLabel As String
        Get
            ' Passes Globals.CaseLabel to GetResourceString with the CaseCodeLabel key.
            Return GetResourceString("CaseCodeLabel", Globals.CaseLabel)
        End Get
    End Property

    Public ReadOnly Property ClientLabel As String
        Get
            Return Globals.ClientLabel
        End Get
    End Property

    ''' <summary>
    ''' Decides the fate of the open comment editor from whatever has keyboard focus next. Focus on
    ''' btn_Insert saves. Focus on any other ImageEdit discards. Focus inside txtComment keeps the
    ''' editor open. Otherwise the editor closes when it is hidden, has no Tag or is unchanged; a
    ''' changed comment brings up a save prompt.
    ''' </summary>
    Private Sub txtComment_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtComment.LostFocus
        Dim oFocused As Object
        Dim bNotImageEdit As Boolean = False
        Dim bInsertClicked As Boolean = False
        Dim bOtherImageEdit As Boolean = False

        oFocused = Keyboard.FocusedElement
        If oFocused Is Nothing Then
            bNotImageEdit = True
        End If

        If Not bNotImageEdit Then
            Dim oImageEdit As ImageEdit = TryCast(oFocused, ImageEdit)
            If oImageEdit Is Nothing Then
                bNotImageEdit = True
            End If

            If Not bNotImageEdit Then
                If oImageEdit Is btn_Insert Then
                    bInsertClicked = True
                Else
                    bOtherImageEdit = True
                End If
            ElseIf Window.GetWindow(txtComment) IsNot Nothing Then
                'Focus stayed inside the comment editor, so keep it open
                While oFocused IsNot Nothing
                    Dim oTextEdit As TextEdit = Nothing
                    Try
                        oTextEdit = TryCast(oFocused, TextEdit)
                    Catch ex As Exception
                    End Try

                    If oTextEdit IsNot Nothing AndAlso oTextEdit Is txtComment Then
                        Exit Sub
                    End If

                    Try
                        oFocused = If(TypeOf oFocused Is Visual, VisualTreeHelper.GetParent(oFocused), LogicalTreeHelper.GetParent(oFocused))
                    Catch ex As Exception
                    End Try
                End While
            End If
        End If

        ' The order of these branches matters: the button checks come before the change check, so
        ' clicking Insert saves even if the text is unchanged.
        If bInsertClicked Then
            InsertComment(oMainWindow.moCurrentMatter.MatterCode.ToString)
        ElseIf bOtherImageEdit Then
            lyiComment.Visibility = Visibility.Collapsed
            btn_Insert.Visibility = Visibility.Collapsed
            btn_Close.Visibility = Visibility.Collapsed
            brdtick.Visibility = Visibility.Collapsed

            txtComment.Text = tbSPComment.Text
        ElseIf lyiComment.Visibility <> Visibility.Visible Then
            lyiComment.Visibility = Visibility.Collapsed
            btn_Insert.Visibility = Visibility.Collapsed
            btn_Close.Visibility = Visibility.Collapsed
            brdtick.Visibility = Visibility.Collapsed

            txtComment.Text = tbSPComment.Text
        ElseIf txtComment.Tag Is Nothing Then
            lyiComment.Visibility = Visibility.Collapsed
            btn_Insert.Visibility = Visibility.Collapsed
            btn_Close.Visibility = Visibility.Collapsed
            brdtick.Visibility = Visibility.Collapsed

            txtComment.Text = tbSPComment.Text
        ElseIf txtComment.Tag.ToString = txtComment.Text Then
            lyiComment.Visibility = Visibility.Collapsed
            btn_Insert.Visibility = Visibility.Collapsed
            btn_Close.Visibility = Visibility.Collapsed
            brdtick.Visibility = Visibility.Collapsed

            txtComment.Text = tbSPComment.Text
        Else
            Dim lstButtons As New List(Of String)
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))

            ' A result of 1 saves the comment; any other result discards it and restores the
            ' displayed text.
            Dim iResult As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("CommentSaveConfirm", Globals.MatterLabel), GetResourceString("CommentSave"), MessageDialog.IconType.Question, lstButtons, Nothing, 1)

            If iResult = 1 Then
                InsertComment(oMainWindow.moCurrentMatter.MatterCode.ToString)
            Else
                lstButtons = Nothing

                lyiComment.Visibility = Visibility.Collapsed
                btn_Insert.Visibility = Visibility.Collapsed
                btn_Close.Visibility = Visibility.Collapsed
                brdtick.Visibility = Visibility.Collapsed

                txtComment.Text = tbSPComment.Text
            End If
        End If
    End Sub

End Class
