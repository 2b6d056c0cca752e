' Lets a user pick a case plan and one of its UDF forms, then choose which UDF fields the form
' holds and in what order, using moKHD data calls with SQL text fetched by name from ResCode.
' AfterLoad fills the case plan lookup, the form lookup and the left-hand field list. Choosing a
' form loads its parameters into dxgFormGrid, where fields are added by dragging from
' gvOtherCaseDetails, reordered by drag or by the top/up/down/bottom buttons, and removed by the
' Delete key or the bDelete menu item. Grid edits stay in memory until btnOk writes every visible
' row and then deletes the ParamIDs queued in _value. Form names are added, renamed and deleted
' through the Comb* buttons, which swap a name text box for the form lookup, and CombAddClicked
' tells an add from a rename. The three close paths (HandleCancel, btnCancel and Escape) ask for
' confirmation only when _DragValue shows deletions are queued.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.LookUp
Imports KHSkins.KHSkin


''' <summary>
''' The IDialog members let a host drive loading and cancelling; the constructor only wires the
''' search box, so the lookups and field list hold no data until AfterLoad runs.
''' </summary>
Public Class MaintainOtherCaseDetailsFormsWindow
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Pending parameter deletions, as ParamIDs joined with "**" by bDelete_ItemClick; deleting
    ''' ParamIDs 7 then 12 gives "7**12". btnOk splits the list and deletes each ID from the
    ''' database, while changing either lookup clears it without any database call.
    ''' </summary>
    Private _value As String = ""
    ''' <summary>
    ''' True while the name box is used to add a form, False after CombEditbtn starts a rename.
    ''' FormOkbtn reads it to choose the duplicate check and to send FormID 0 for a new form;
    ''' InvokeCancel does not reset it.
    ''' </summary>
    Dim CombAddClicked As Boolean = False
    ''' <summary>
    ''' Set to 1 only by bDelete_ItemClick when a saved parameter is queued in _value, and every
    ''' close path then asks before closing. btnOk and a change in either lookup reset it to 0.
    ''' </summary>
    Dim _DragValue As Integer = 0
    ''' <summary>
    ''' Form name as it was when the name box opened: empty for an add, the lookup's display text
    ''' for a rename. FormOkbtn runs the server duplicate check only in add mode and only when the
    ''' typed name differs from this value.
    ''' </summary>
    Dim bformEditValue As String


#Region "IDialog interface"

    ''' <summary>
    ''' Fills the case plan lookup, then the form lookup with an empty case plan code, then the
    ''' source field list; the form list is reloaded with a real code once a case plan is chosen.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad

        LoadCasePlanDropDown()
        LoadUDFFormDropDown("")
        LoadUDFGrid()

    End Sub
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' Called by the host on cancel. When deletions are queued, OK (result 1) closes the window and
    ''' Cancel (result 2) sets oDlg.FormClosed to False; otherwise the window closes at once.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Try
            If _DragValue = 1 Then

                Dim buttonnames As New List(Of String)
                buttonnames.Add(GetResourceString("OkButton"))
                buttonnames.Add(GetResourceString("CancelButton"))
                Dim iResult As Integer
                iResult = ShowMessage(Me, ResCode.GetResourceString("CloseMessage"), "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Question, buttonnames, Nothing, 1)


                If iResult = 1 Then
                    Me.Close()
                ElseIf iResult = 2 Then
                    oDlg.FormClosed = False
                End If

            Else
                Me.Close()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

    Public Sub New()

        InitializeComponent()

        ' Every "Details" in the XAML title becomes "Detail Forms"; a title without that word is
        ' left unchanged.
        Me.Title = Me.Title.Replace("Details", "Detail Forms")
        ' Points the search control at the left-hand field grid and at this window, and starts it
        ' with an empty filter.
        gvOtherCaseDetails_Search.oGrid = gvOtherCaseDetails
        gvOtherCaseDetails_Search.oOwner = Me
        gvOtherCaseDetails_Search.txtSearch.Text = ""

    End Sub

    ''' <summary>
    ''' Fills the left-hand source list. dxgFormGrid_Drop reads the FIELDNAME, FILEPREFIX and Prompt
    ''' values of its rows when a field is dragged across.
    ''' </summary>
    Private Sub LoadUDFGrid()
        Try
            gvOtherCaseDetails.ItemsSource = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CaseplanUDF"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the forms for one case plan code. ItemsSource is cleared before the new table is
    ''' bound, and EditValue is then set to Nothing, so the old selection never survives a reload.
    ''' </summary>
    Private Sub LoadUDFFormDropDown(ByVal CasePlanCode As String)
        Try
            Dim vOleDbParameters As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@WKTCODE", CasePlanCode)}
            Dim oTable As DataTable = New DataTable()
            oTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUDFFormsByCasePlan"), vOleDbParameters)

            dxlookupUDFForms.ItemsSource = Nothing
            dxlookupUDFForms.ItemsSource = oTable
            dxlookupUDFForms.EditValue = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub LoadCasePlanDropDown()
        Try

            dxlookupCaseTypes.ItemsSource = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetCaseTypeLookupList"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub LoadFormParameters(ByVal FormID As Long, Optional ByVal FormName As String = "")
        Try

            Dim OleDbIsGlobal As New OleDb.OleDbParameter("@IsGlobal", "")
            Dim vOleDbParameters As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@FORMID", FormID), New OleDb.OleDbParameter("@CASEPLANCODE", ""), OleDbIsGlobal}
            OleDbIsGlobal.Direction = ParameterDirection.Output
            OleDbIsGlobal.Size = 6
            Dim oTable As DataTable = New DataTable()
            oTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUDFFormParameters"), vOleDbParameters)

            'whether global
            chkIsGlobal.IsChecked = CBool(OleDbIsGlobal.Value)

            ' Each column is made writable so that the reorder buttons and the renumbering code
            ' can assign OrderID values on this table.
            For Column As Integer = 0 To oTable.Columns.Count - 1
                oTable.Columns(Column).ReadOnly = False
            Next

            dxgFormGrid.ItemsSource = oTable

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changing the case plan drops any queued deletions and reloads the form list. That reload
    ''' sets the form lookup's EditValue to Nothing, so this branch normally ends up clearing
    ''' dxgFormGrid.
    ''' </summary>
    Private Sub dxlookupCaseTypes_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles dxlookupCaseTypes.SelectedIndexChanged
        Try
            _value = ""
            _DragValue = 0

            Dim sCasePlanCode As String = ""

            ' Convert.ToString turns Nothing into an empty string, so an empty selection falls
            ' into the warning branch below.
            sCasePlanCode = Convert.ToString(dxlookupCaseTypes.EditValue)
            sCasePlanCode = sCasePlanCode.Trim()


            If sCasePlanCode = "" Then
                Dim buttonnames As New List(Of String)
                buttonnames.Add(GetResourceString("OkButton"))
                ShowMessage(Me, "Please Choose " & Globals.CaseLabel & " Plan", "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Warning, buttonnames, Nothing, 1)
            Else
                LoadUDFFormDropDown(sCasePlanCode)

                If dxlookupUDFForms.EditValue Is Nothing Or dxlookupUDFForms.EditValue = "" Then
                    dxgFormGrid.ItemsSource = Nothing
                Else
                    LoadFormParameters(dxlookupUDFForms.EditValue, "")
                End If
            End If

            ' An add or rename in progress is cancelled, which returns the name box and lookup to
            ' normal mode over the new form list.
            If txtFormName.Visibility = Visibility.Visible Then
                InvokeCancel()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting a form drops any queued deletions, loads that form's parameters and shows the
    ''' rename and delete buttons. Convert.ToInt64 gives 0 for Nothing, so a cleared lookup shows
    ''' the warning instead.
    ''' </summary>
    Private Sub dxlookupUDFForms_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles dxlookupUDFForms.SelectedIndexChanged
        Try
            _value = ""
            _DragValue = 0

            Dim iFormID As Integer = 0

            iFormID = Convert.ToInt64(dxlookupUDFForms.EditValue)


            If iFormID = 0 Then
                Dim buttonnames As New List(Of String)
                buttonnames.Add(GetResourceString("OkButton"))
                ShowMessage(Me, "Please Choose UDF Form", "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Warning, buttonnames, Nothing, 1)
            Else

                LoadFormParameters(iFormID, "")
                CombEditbtn.Visibility = Windows.Visibility.Visible
                CombDeletebtn.Visibility = Windows.Visibility.Visible
                CombCancelbtn.Visibility = Windows.Visibility.Hidden
                dxgFormGrid.Focus()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enters add mode: the name box replaces the form lookup, and cancel replaces rename and
    ''' delete. The global check box is offered only when a case plan is chosen. An empty
    ''' bformEditValue means any non-blank name goes on to CheckForDuplicate.
    ''' </summary>
    Private Sub FormAddbtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles FormAddbtn.Click
        FormOkbtn.Visibility = Windows.Visibility.Visible
        FormAddbtn.Visibility = Windows.Visibility.Hidden
        txtFormName.Visibility = Windows.Visibility.Visible
        dxlookupUDFForms.Visibility = Windows.Visibility.Hidden
        CombEditbtn.Visibility = Windows.Visibility.Hidden
        CombDeletebtn.Visibility = Windows.Visibility.Hidden
        CombCancelbtn.Visibility = Windows.Visibility.Visible
        If (Not dxlookupCaseTypes.EditValue = Nothing) Then
            chkIsGlobal.Visibility = Windows.Visibility.Visible
        End If
        bformEditValue = ""
        CombAddClicked = True
    End Sub

    ''' <summary>
    ''' Saves the name box either as a new form (add mode) or as the new name of the selected form
    ''' (rename mode), then reloads the form list and returns to normal mode.
    ''' </summary>
    Private Sub FormOkbtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles FormOkbtn.Click

        Dim iFormID As Integer = 0

        Try
            Dim vOleDbParameters As OleDb.OleDbParameter()


            Dim buttonnames As New List(Of String)

            ' A blank or whitespace-only name stops here, before any database call.
            If String.IsNullOrEmpty(txtFormName.Text.Trim()) Then

                buttonnames.Add(GetResourceString("OkButton"))
                ShowMessage(Me, "Please enter the Form name", "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Warning, buttonnames, Nothing, 1)
                Return
            End If

            ' Add mode asks the database through CheckForDuplicate. Result 1 or 2 means the name
            ' is taken, and the message has already been shown.
            If (CombAddClicked AndAlso bformEditValue <> txtFormName.Text) Then
                Dim result As Integer = CheckForDuplicate()

                If result = 1 Or result = 2 Then
                    Return
                End If

            End If

            ' Rename mode compares the name with each other form in the loaded list, skipping the
            ' form being renamed, by exact untrimmed match. On a clash the flag goes back to False
            ' so the next OK click repeats this check; otherwise it stays True after the save.
            If CombAddClicked = False Then
                CombAddClicked = True
                ' Only rename mode sets iFormID. Add mode keeps 0, which is what the insert/update
                ' statement receives for a new form.
                iFormID = Convert.ToInt64(dxlookupUDFForms.EditValue)

                Dim dt As DataTable
                dt = CType(dxlookupUDFForms.ItemsSource, DataTable)


                Dim formcount As Integer = dt.Rows.Count

                For iRow As Integer = 0 To formcount - 1
                    If (iFormID <> Convert.ToInt64(dt.Rows(iRow)("FormID"))) Then
                        If txtFormName.Text = Convert.ToString(dt.Rows(iRow)("FormName")) Then
                            buttonnames.Add(GetResourceString("OkButton"))
                            ShowMessage(Me, "Form name already exists", "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Warning, buttonnames, Nothing, 1)
                            txtFormName.Focus()
                            CombAddClicked = False
                            Return

                        End If
                    End If
                Next
            End If


            ' The case plan is sent as an empty string when none is chosen. IsGlobal takes the
            ' check box value whether or not the box was shown.
            vOleDbParameters = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@FORMID", iFormID), New OleDb.OleDbParameter("@FORMNAME", txtFormName.Text.Trim()), _
                                                           New OleDb.OleDbParameter("@CASEPLAN", IIf(dxlookupCaseTypes.EditValue = Nothing, "", dxlookupCaseTypes.EditValue)), _
                                                           New OleDb.OleDbParameter("@IsGlobal", chkIsGlobal.IsChecked.Value)}

            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertandUpdateUDFForms"), vOleDbParameters, True)


            ' The form list is rebound directly rather than through LoadUDFFormDropDown, so
            ' EditValue is not cleared here; the lookup's Text is then set to the saved name.
            vOleDbParameters = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@WKTCODE", dxlookupCaseTypes.EditValue)}

            dxlookupUDFForms.ItemsSource = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUDFFormsByCasePlan"), vOleDbParameters)

            FormOkbtn.Visibility = Windows.Visibility.Hidden
            FormAddbtn.Visibility = Windows.Visibility.Visible
            txtFormName.Visibility = Windows.Visibility.Hidden
            CombEditbtn.Visibility = Windows.Visibility.Visible
            CombDeletebtn.Visibility = Windows.Visibility.Visible
            CombCancelbtn.Visibility = Windows.Visibility.Hidden
            dxlookupUDFForms.Visibility = Windows.Visibility.Visible
            dxlookupUDFForms.Text = txtFormName.Text.Trim()
            chkIsGlobal.Visibility = Windows.Visibility.Hidden


            txtFormName.Text = ""

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    Public Function CheckForDuplicate() As Integer
        Dim buttonnames As New List(Of String)

        Dim OleDbResult As New OleDb.OleDbParameter("@Result", "")
        Dim CaseplanId As New OleDb.OleDbParameter("@AvailableCasePlan", "")

        Dim vOleDbParameters As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@FormName", txtFormName.Text), _
                                                                                          New OleDb.OleDbParameter("@CasePlan", IIf(dxlookupCaseTypes.EditValue Is Nothing, "", dxlookupCaseTypes.EditValue)), CaseplanId, OleDbResult}
        OleDbResult.Direction = ParameterDirection.Output
        OleDbResult.Size = 2

        CaseplanId.Direction = ParameterDirection.Output
        CaseplanId.Size = 20


        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CheckUDFFormsIsExists"), vOleDbParameters, True)

        If OleDbResult.Value = 1 Then
            buttonnames.Add(GetResourceString("OkButton"))
            ShowMessage(Me, "Form Name already exist", "Already Exists", MessageDialog.IconType.Warning, buttonnames, Nothing, 1)
        ElseIf OleDbResult.Value = 2 Then
            Dim sMsg As String
            If Convert.ToString(CaseplanId.Value) = "" Then
                sMsg = "Form name already exists"
            Else
                sMsg = "Form name already exists in " & Globals.CaseLabel & " plan " + CaseplanId.Value
            End If

            buttonnames.Add(GetResourceString("OkButton"))
            ShowMessage(Me, sMsg, "Already Exists", MessageDialog.IconType.Warning, buttonnames, Nothing, 1)
        End If

        Return OleDbResult.Value


    End Function


    Public Sub ShowErrormsgToSelectUDFForm()
        Dim buttonnames As New List(Of String)

        buttonnames.Add(GetResourceString("OkButton"))
        ShowMessage(Me, "Please Select Form", "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Warning, buttonnames, Nothing, 1)
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Try
            ' Nothing and the empty string are checked apart because calling ToString on Nothing
            ' would throw.
            If dxlookupUDFForms.EditValue Is Nothing Then
                ShowErrormsgToSelectUDFForm()
                e.Handled = True
                Return

            ElseIf dxlookupUDFForms.EditValue.ToString = "" Then
                ShowErrormsgToSelectUDFForm()
                e.Handled = True
                Return

            Else
                Dim buttonnames As List(Of String)
                Dim vOleDbParameters As OleDb.OleDbParameter()

                For Iter As Integer = 0 To dxgFormGrid.VisibleRowCount - 1
                    vOleDbParameters = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@UDFFORMID", dxgFormGrid.GetCellValue(Iter, "FormID")), _
                                                                 New OleDb.OleDbParameter("@PARAMID", dxgFormGrid.GetCellValue(Iter, "ParamID")), _
                                                                 New OleDb.OleDbParameter("@UDFNAME", dxgFormGrid.GetCellValue(Iter, "Name")), _
                                                                 New OleDb.OleDbParameter("@UDFPREFIX", dxgFormGrid.GetCellValue(Iter, "Prefix")), _
                                                                 New OleDb.OleDbParameter("@SEQNO", dxgFormGrid.GetCellValue(Iter, "OrderID"))}

                    moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UDFInsertorUpdateFormParameter"), vOleDbParameters, True)
                Next

                ' Split on "**" gives one ID per queued deletion. With nothing queued, _value is
                ' empty and Split yields a single empty element, so the delete statement still
                ' runs once with an empty ID.
                Dim sIDs() As String
                sIDs = Split(_value, "**")
                For Each iD As String In sIDs

                    vOleDbParameters = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@PARAMID", iD)}
                    moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteUDFParameter"), vOleDbParameters, True)

                Next

                ' The queue and the close prompt are reset only after all statements have run. An
                ' exception above skips this reset, keeps both, and is only logged.
                _value = ""
                _DragValue = 0

                ' Reloading from the database replaces the edited in-memory table with the saved
                ' rows and their stored ParamIDs.
                LoadFormParameters(dxlookupUDFForms.EditValue, "")

                buttonnames = New List(Of String)
                buttonnames.Add(GetResourceString("OkButton"))
                ShowMessage(Me, "Saved Successfully", "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Information, buttonnames, Nothing, 1)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enters rename mode for the selected form; a Nothing or empty EditValue does nothing.
    ''' </summary>
    Private Sub CombEditbtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CombEditbtn.Click
        Try

            If String.IsNullOrEmpty(dxlookupUDFForms.EditValue) Then
                Return
            End If
            txtFormName.Text = dxlookupUDFForms.DisplayText
            bformEditValue = txtFormName.Text
            txtFormName.Visibility = Windows.Visibility.Visible
            FormOkbtn.Visibility = Windows.Visibility.Visible
            CombCancelbtn.Visibility = Windows.Visibility.Visible

            FormAddbtn.Visibility = Windows.Visibility.Hidden
            dxlookupUDFForms.Visibility = Windows.Visibility.Hidden
            CombEditbtn.Visibility = Windows.Visibility.Hidden
            CombDeletebtn.Visibility = Windows.Visibility.Hidden

            ' Asks CheckUDFFormIsGlobal with @Source "Case". The output (size 10) only decides
            ' whether the check box is shown; its checked state stays as LoadFormParameters set it
            ' for this form.
            Dim OleDbIsGlobal As New OleDb.OleDbParameter("@Result", "")

            Dim vOleDbParameters As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@FormId", dxlookupUDFForms.EditValue), New OleDb.OleDbParameter("@Source", "Case"), OleDbIsGlobal}
            OleDbIsGlobal.Direction = ParameterDirection.Output
            OleDbIsGlobal.Size = 10

            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CheckUDFFormIsGlobal"), vOleDbParameters, True)
            If CBool(OleDbIsGlobal.Value) Then
                chkIsGlobal.Visibility = Windows.Visibility.Visible
            End If
            ' False marks rename mode for FormOkbtn.
            CombAddClicked = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub CombCancelbtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CombCancelbtn.Click
        InvokeCancel()
    End Sub
    ''' <summary>
    ''' Returns the name area to normal mode and clears the typed name. CombAddClicked and
    ''' bformEditValue keep their values until the next add or rename sets them.
    ''' </summary>
    Private Sub InvokeCancel()
        Try
            txtFormName.Visibility = Windows.Visibility.Hidden
            txtFormName.Text = ""
            dxlookupUDFForms.Visibility = Windows.Visibility.Visible
            FormAddbtn.Visibility = Windows.Visibility.Visible
            CombEditbtn.Visibility = Windows.Visibility.Visible
            CombDeletebtn.Visibility = Windows.Visibility.Visible
            CombCancelbtn.Visibility = Windows.Visibility.Hidden
            FormOkbtn.Visibility = Windows.Visibility.Hidden
            chkIsGlobal.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same prompt as HandleCancel, but choosing Cancel here simply leaves the window open.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Try
            If _DragValue = 1 Then

                Dim buttonnames As New List(Of String)
                buttonnames.Add(GetResourceString("OkButton"))
                buttonnames.Add(GetResourceString("CancelButton"))
                Dim iResult As Integer
                iResult = ShowMessage(Me, ResCode.GetResourceString("CloseMessage"), "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Question, buttonnames, Nothing, 1)
                If iResult = 1 Then
                    Me.Close()
                End If
            Else

                Me.Close()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Delete key removes the focused parameter at once. A saved row (ParamID not 0) is deleted
    ''' from the database right away, unlike bDelete_ItemClick, which queues it for btnOk. A row
    ''' added by drag only leaves the grid.
    ''' </summary>
    Private Sub dxgFormGrid_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dxgFormGrid.PreviewKeyDown
        Try
            Dim oTableView As TableView = TryCast(TryCast(sender, GridControl).View, TableView)
            If (e.Key = Key.[Delete]) Then

                If Convert.ToInt64(dxgFormGrid.GetCellValue(oTableView.FocusedRowHandle, "ParamID")) <> 0 Then
                    Dim vOleDbParameters As OleDb.OleDbParameter()
                    vOleDbParameters = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@PARAMID", dxgFormGrid.GetCellValue(oTableView.FocusedRowHandle, "ParamID"))}
                    moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteUDFParameter"), vOleDbParameters, True)
                End If

                oTableView.DeleteRow(oTableView.FocusedRowHandle)
                ' Only rows from the focused handle onward are renumbered to position plus one, so
                ' handle 1 gets OrderID 2 and handle 2 gets 3; rows above keep their OrderIDs.
                For Iter As Integer = 0 To dxgFormGrid.VisibleRowCount - 1
                    If Iter >= oTableView.FocusedRowHandle Then
                        dxgFormGrid.SetCellValue(Iter, "OrderID", Iter + 1)
                    End If
                Next

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Context-menu delete. A saved row's ParamID is queued in _value and _DragValue is set to 1,
    ''' so the database delete waits for btnOk and closing asks first. The grid row goes at once and
    ''' every remaining row is renumbered 1..n; deleting the second of four rows leaves OrderIDs 1,
    ''' 2, 3.
    ''' </summary>
    Private Sub bDelete_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bDelete.ItemClick
        Dim oTableView As TableView = CType(dxgFormGrid.View, TableView)

        If Convert.ToInt64(dxgFormGrid.GetCellValue(oTableView.FocusedRowHandle, "ParamID")) <> 0 Then
            _DragValue = 1
            If _value = "" Then
                ' The first ID is stored alone so the list never starts with "**".
                _value = dxgFormGrid.GetCellValue(oTableView.FocusedRowHandle, "ParamID")
            Else
                _value = _value + "**" + dxgFormGrid.GetCellValue(oTableView.FocusedRowHandle, "ParamID").ToString
            End If


        End If

        oTableView.DeleteRow(oTableView.FocusedRowHandle)
        For Iter As Integer = 0 To dxgFormGrid.VisibleRowCount - 1

            dxgFormGrid.SetCellValue(Iter, "OrderID", Iter + 1)

        Next

    End Sub

    ''' <summary>
    ''' Deletes the selected form through UdfFormDelete without a confirmation prompt. It then
    ''' clears the parameter grid and reloads the form list for the current case plan, which leaves
    ''' no form selected.
    ''' </summary>
    Private Sub CombDeletebtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CombDeletebtn.Click
        Try
            Dim FormID = dxlookupUDFForms.EditValue
            If FormID Is Nothing Then
                Return
            End If

            Dim vOleDbParameters As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@FORMID", FormID)}

            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UdfFormDelete"), vOleDbParameters, True)
            dxgFormGrid.ItemsSource = Nothing
            LoadUDFFormDropDown(dxlookupCaseTypes.EditValue)
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Escape follows the same rule as the cancel paths. When deletions are queued, both dialog
    ''' answers mark the key handled, and only OK closes the window.
    ''' </summary>
    Private Sub MaintainOtherCaseDetailsForms_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            If _DragValue = 1 Then

                Dim buttonnames As New List(Of String)
                buttonnames.Add(GetResourceString("OkButton"))
                buttonnames.Add(GetResourceString("CancelButton"))
                Dim iResult As Integer
                iResult = ShowMessage(Me, ResCode.GetResourceString("CloseMessage"), "Maintain OtherCaseDetail Forms", MessageDialog.IconType.Question, buttonnames, Nothing, 1)

                Select Case iResult
                    Case 1
                        e.Handled = True
                        Me.Close()
                    Case 2
                        e.Handled = True

                End Select
            Else
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the focused parameter up one place. Grid row handles are taken to match OrderID order,
    ''' and column 0 is written as the OrderID, as in the tables this window builds itself.
    ''' </summary>
    Private Sub barUpOne_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles barUpOne.Click
        Try
            Dim iRowIndex As Integer = dxgformview.FocusedRowHandle
            If iRowIndex <> 0 Then
                Dim dt As DataTable
                dt = CType(dxgFormGrid.ItemsSource, DataTable)
                dt.DefaultView.Sort = "OrderID ASC"
                Dim dv As DataView = New DataView(dt)
                ' The view is sorted by OrderID. dt becomes a sorted copy that is only disposed
                ' later, while writes through dv change the table the grid was bound to.
                dv.Sort = "OrderID ASC"
                dt = dv.ToTable
                ' With focused handle 2, view position 2 is written as 2 and position 1 as 3. The
                ' grid is then bound to a fresh sorted copy, so rows appear in their new OrderID
                ' order.
                dv.Item(iRowIndex).Item(0) = iRowIndex
                dv.Item(iRowIndex - 1).Item(0) = iRowIndex + 1
                dv.Sort = "OrderID Asc"
                dxgFormGrid.ItemsSource = dv.ToTable
                dt.Dispose()

                ' Selection and focus follow the moved row to its new handle, one above.
                dxgFormGrid.SelectItem(iRowIndex - 1)
                dxgFormGrid.View.Focus()
                dxgFormGrid.View.FocusedRowHandle = iRowIndex - 1

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the focused parameter down one place, and the last row (handle = row count - 1) is
    ''' left alone. With handle 1, view position 1 is written as 3 and position 2 as 2.
    ''' </summary>
    Private Sub barDownOne_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles barDownOne.Click
        Try
            Dim iRowIndex As Integer = dxgformview.FocusedRowHandle
            Dim dt As DataTable
            dt = CType(dxgFormGrid.ItemsSource, DataTable)

            If iRowIndex <> dt.Rows.Count - 1 Then
                dt.DefaultView.Sort = "OrderID ASC"
                Dim dv As DataView = New DataView(dt)
                dv.Sort = "OrderID ASC"
                dt = dv.ToTable ' pass the datatable to the dataview and select from this dataview
                dv.Item(iRowIndex).Item(0) = iRowIndex + 2
                dv.Item(iRowIndex + 1).Item(0) = iRowIndex + 1
                dv.Sort = "OrderID Asc"
                dxgFormGrid.ItemsSource = dv.ToTable
                dt.Dispose()

                dxgFormGrid.SelectItem(iRowIndex + 1)
                dxgFormGrid.View.Focus()
                dxgFormGrid.View.FocusedRowHandle = iRowIndex + 1

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the focused parameter to the top. Example: OrderIDs A1, B2, C3, D4 with C focused
    ''' (handle 2). C gets 0 and sorts first, giving C, A, B, D. The loop writes position 2 (B) as 3
    ''' and position 1 (A) as 2, then position 0 (C) gets 1, ending with C1, A2, B3, D4.
    ''' </summary>
    Private Sub barTop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles barTop.Click
        Try
            Dim iRowIndex As Integer = dxgformview.FocusedRowHandle
            Dim dt As DataTable
            dt = CType(dxgFormGrid.ItemsSource, DataTable)
            If iRowIndex <> 0 Then
                dt.DefaultView.Sort = "OrderID ASC"
                Dim dv As DataView = New DataView(dt)
                dv.Sort = "OrderID ASC"
                dt = dv.ToTable
                ' Writing 0 first makes the moved row sort ahead of all others, so the loop can
                ' shift positions 1..i by one without touching it.
                dv.Item(iRowIndex).Item(0) = 0
                dv.Sort = "OrderID Asc"
                Do While iRowIndex > 0
                    dv.Item(iRowIndex).Item(0) = iRowIndex + 1
                    iRowIndex = iRowIndex - 1
                Loop
                dv.Item(0).Item(0) = 1
                dxgFormGrid.ItemsSource = dv.ToTable
                dt.Dispose()

                dxgFormGrid.SelectItem(0)
                dxgFormGrid.View.Focus()
                dxgFormGrid.View.FocusedRowHandle = 0

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the focused parameter to the bottom. Example: A1, B2, C3, D4 with B focused (handle
    ''' 1). B gets 0 and sorts first (B, A, C, D). The loop gives position 2 (C) the value 2 and
    ''' position 3 (D) the value 3, then position 0 (B) gets the row count 4, ending with A1, C2,
    ''' D3, B4.
    ''' </summary>
    Private Sub barBottom_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles barBottom.Click
        Try
            Dim iRowIndex As Integer = dxgformview.FocusedRowHandle
            Dim dt As DataTable
            dt = CType(dxgFormGrid.ItemsSource, DataTable)
            If iRowIndex <> dt.Rows.Count - 1 Then
                dt.DefaultView.Sort = "OrderID ASC"
                Dim dv As DataView = New DataView(dt)
                dv.Sort = "OrderID ASC"
                dt = dv.ToTable
                dv.Item(iRowIndex).Item(0) = 0
                dv.Sort = "OrderID Asc"
                ' dt here is the sorted copy taken before any write, so its row count equals the
                ' number of rows and stays fixed during the loop.
                Do While iRowIndex < dt.Rows.Count - 1
                    dv.Item(iRowIndex + 1).Item(0) = iRowIndex + 1
                    iRowIndex = iRowIndex + 1
                Loop
                dv.Item(0).Item(0) = dt.Rows.Count
                dxgFormGrid.ItemsSource = dv.ToTable
                dt.Dispose()

                ' Focus goes to the last handle, where the moved row now sits.
                dxgFormGrid.SelectItem(dt.Rows.Count - 1)
                dxgFormGrid.View.Focus()
                dxgFormGrid.View.FocusedRowHandle = dt.Rows.Count - 1

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Starts a drag while the left button is held over a grid with a selected row. From
    ''' gvOtherCaseDetails it carries the source field row; from dxgFormGrid it carries the
    ''' parameter row being reordered. DoDragDrop wraps the DataRow under the "System.Data.DataRow"
    ''' format that the drop side checks, and it returns only when the drag ends, so tbMessage shows
    ''' its hint just for the drag.
    ''' </summary>
    Private Sub gvOtherCaseDetails_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gvOtherCaseDetails.MouseMove, dxgFormGrid.MouseMove
        If e.LeftButton = MouseButtonState.Pressed Then
            If sender IsNot Nothing Then
                If sender Is gvOtherCaseDetails Then
                    If gvOtherCaseDetails Is Nothing Then
                        tbMessage.Text = String.Empty
                        Return
                    Else
                        If gvOtherCaseDetails.SelectedItem Is Nothing Then
                            tbMessage.Text = String.Empty
                            Return
                        End If
                    End If
                ElseIf sender Is dxgFormGrid Then
                    If dxgFormGrid Is Nothing Then
                        tbMessage.Text = String.Empty
                        Return
                    Else
                        If dxgFormGrid.SelectedItem Is Nothing Then
                            tbMessage.Text = String.Empty
                            Return
                        End If
                    End If
                End If

                'Make sure we are not trying to drag column header or off the grid in some empty space
                If Not e.OriginalSource Is Nothing AndAlso IsTryingToDragOrDropOnDataRow(e) Then
                    If sender Is gvOtherCaseDetails Then
                        tbMessage.Text = "Drag to the grid on the right to insert UDF field"
                        Dim row As DataRow = CType(gvOtherCaseDetails.SelectedItem, DataRowView).Row
                        System.Windows.DragDrop.DoDragDrop(Me.gvOtherCaseDetails, row, DragDropEffects.All)
                        tbMessage.Text = String.Empty
                        Return
                    Else
                        tbMessage.Text = "Drag within this grid to reorder UDF field. Drop will place dragged item before target."
                        Dim row As DataRow = CType(dxgFormGrid.SelectedItem, DataRowView).Row
                        System.Windows.DragDrop.DoDragDrop(Me.dxgFormGrid, row, DragDropEffects.All)
                        tbMessage.Text = String.Empty
                        Return
                    End If
                End If
            End If
        Else
            tbMessage.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Bound to DragOver, DragEnter and DragLeave of dxgFormGrid only. A DataRow payload from
    ''' either grid shows the copy cursor, and anything else is refused.
    ''' </summary>
    Private Sub Dragging(sender As Object, e As DragEventArgs) Handles dxgFormGrid.DragOver, dxgFormGrid.DragEnter, dxgFormGrid.DragLeave
        If e.Data.GetDataPresent("System.Data.DataRow") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Handles both kinds of DataRow drop. A row with a FILEPREFIX column comes from
    ''' gvOtherCaseDetails and is appended as a new parameter; a row with an OrderID column comes
    ''' from dxgFormGrid and is moved. Failures in the guarded steps are swallowed, so a bad drop
    ''' changes nothing.
    ''' </summary>
    Private Sub dxgFormGrid_Drop(sender As Object, e As DragEventArgs) Handles dxgFormGrid.Drop
        'Only do something if we have a valid drop event
        If Not e Is Nothing Then
            If Not e.Data Is Nothing Then
                If e.Data.GetDataPresent("System.Data.DataRow") Then
                    Dim dr As DataRow = Nothing
                    Try
                        dr = TryCast(e.Data.GetData("System.Data.DataRow"), DataRow)
                    Catch
                    End Try
                    If Not dr Is Nothing AndAlso Not dr.Table Is Nothing AndAlso Not dr.Table.Columns Is Nothing Then
                        Dim bCaseplanDropped As Boolean = False
                        Dim bUDFDropped As Boolean = False
                        If dr.Table.Columns.Contains("FILEPREFIX") Then
                            bCaseplanDropped = True
                        ElseIf dr.Table.Columns.Contains("OrderID") Then
                            bUDFDropped = True
                        End If

                        If bCaseplanDropped Then
                            Dim dtFormGrid As DataTable = Nothing
                            Try
                                dtFormGrid = TryCast(dxgFormGrid.ItemsSource, DataTable)
                            Catch ex As Exception
                            End Try
                            ' With no table bound, one with the same six columns is built so a
                            ' field can be dropped onto an empty grid.
                            If dtFormGrid Is Nothing Then
                                'must've cleared the memory collection effectively deleting every row
                                dtFormGrid = New DataTable
                                dtFormGrid.Columns.Add("OrderID", GetType(Integer))
                                dtFormGrid.Columns.Add("Prompt")
                                dtFormGrid.Columns.Add("Name")
                                dtFormGrid.Columns.Add("Prefix")
                                dtFormGrid.Columns.Add("FormID")
                                dtFormGrid.Columns.Add("ParamID")
                            End If
                            Dim drDtNew As DataRow = Nothing
                            Try
                                drDtNew = dtFormGrid.Rows.Add
                            Catch
                            End Try
                            If Not drDtNew Is Nothing Then
                                Try
                                    ' Rows.Add has already placed the row, so the count is its
                                    ' 1-based position at the end; 3 existing rows give OrderID 4.
                                    ' ParamID 0 marks it as not yet saved, and btnOk writes it
                                    ' with the current form's ID, or 0 when no form is chosen.
                                    drDtNew("OrderID") = dtFormGrid.Rows.Count
                                    drDtNew("Prompt") = dr("Prompt").ToString.Trim
                                    drDtNew("Name") = dr("FIELDNAME").ToString.Trim
                                    drDtNew("Prefix") = dr("FILEPREFIX").ToString.Trim
                                    drDtNew("FormID") = Convert.ToInt64(If(Convert.ToString(dxlookupUDFForms.EditValue) = "", 0, dxlookupUDFForms.EditValue))
                                    drDtNew("ParamID") = 0
                                    ' The grid is rebound after each drop so that it also picks up
                                    ' a table created here.
                                    dxgFormGrid.ItemsSource = dtFormGrid
                                Catch
                                End Try
                            End If
                        ElseIf bUDFDropped Then
                            Dim drSource As DataRow = dr
                            ' The target OrderID decides the new place. The row dropped on gives
                            ' its OrderID. Empty space more than 20 units down gives 999999, which
                            ' no row holds, so the row goes last. Empty space nearer the top keeps
                            ' 1, so the row goes before the row numbered 1.
                            Dim drDropped As DataRow = GetDraggedOrDroppedOnDataRow(e)
                            Dim ptDroppedOn As Point = e.GetPosition(Me.dxgFormGrid)
                            Dim iTargetOrderID As Integer = 1
                            Dim iSourceOrderID As Integer = drSource("OrderID")
                            If drDropped Is Nothing Then
                                If ptDroppedOn.Y > 20 Then
                                    iTargetOrderID = 999999
                                End If
                            Else
                                iTargetOrderID = drDropped("OrderID")
                            End If

                            Dim dt As DataTable = Nothing
                            Dim dtNew As DataTable = Nothing
                            Try
                                dt = TryCast(dxgFormGrid.ItemsSource, DataTable)
                            Catch
                            End Try
                            If dt Is Nothing Then
                                dt = New DataTable
                                dt.Columns.Add("OrderID", GetType(Integer))
                                dt.Columns.Add("Prompt")
                                dt.Columns.Add("Name")
                                dt.Columns.Add("Prefix")
                                dt.Columns.Add("FormID")
                                dt.Columns.Add("ParamID")
                            End If
                            ' dtNew is always rebuilt from scratch, so every row comes out with
                            ' fresh OrderIDs. ParamIDs are copied, so saved rows keep them for
                            ' btnOk.
                            dtNew = New DataTable
                            dtNew.Columns.Add("OrderID", GetType(Integer))
                            dtNew.Columns.Add("Prompt")
                            dtNew.Columns.Add("Name")
                            dtNew.Columns.Add("Prefix")
                            dtNew.Columns.Add("FormID")
                            dtNew.Columns.Add("ParamID")
                            Dim iCount As Integer = dt.Rows.Count
                            Dim iRowIter As Integer = 0
                            Dim bChildAdded As Boolean = False
                            Dim iNewOrderId As Integer = 0
                            Dim iSelectItem As Integer = -1
                            ' Rebuilds the rows into dtNew. The dragged row goes just before the
                            ' row whose OrderID equals iTargetOrderID, its old place is skipped,
                            ' and everything is numbered 1..n. Example: OrderIDs 1,2,3,4, drag 4
                            ' onto 2: the old rows come out as 1,4,2,3 with OrderIDs 1,2,3,4.
                            Do While iRowIter < iCount
                                dr = dt.Rows(iRowIter)
                                ' Rows whose RowState is Deleted are skipped so they do not come
                                ' back into the rebuilt table.
                                If dr.RowState = DataRowState.Deleted Then
                                    iRowIter = iRowIter + 1
                                    Continue Do
                                End If
                                ' Dropping a row on itself makes target and source equal, so the
                                ' row is written here and its own copy is skipped below, leaving
                                ' the order unchanged.
                                If CInt(dr("OrderID")) = iTargetOrderID Then
                                    Dim drTarget As DataRow = dtNew.Rows.Add
                                    iSelectItem = iNewOrderId
                                    iNewOrderId = iNewOrderId + 1
                                    drTarget("OrderID") = iNewOrderId
                                    drTarget("Prompt") = drSource("Prompt")
                                    drTarget("Name") = drSource("Name")
                                    drTarget("Prefix") = drSource("Prefix")
                                    drTarget("FormID") = drSource("FormID")
                                    drTarget("ParamID") = drSource("ParamID")
                                    bChildAdded = True
                                End If
                                If dr("OrderID") <> iSourceOrderID Then
                                    Dim drNew As DataRow = dtNew.Rows.Add
                                    iNewOrderId = iNewOrderId + 1
                                    drNew("OrderID") = iNewOrderId
                                    drNew("Prompt") = dr("Prompt")
                                    drNew("Name") = dr("Name")
                                    drNew("Prefix") = dr("Prefix")
                                    drNew("FormID") = dr("FormID")
                                    drNew("ParamID") = dr("ParamID")
                                End If
                                iRowIter = iRowIter + 1
                            Loop
                            ' No row matched the target (999999, or 1 when no row is numbered 1),
                            ' so the dragged row is appended last.
                            If Not bChildAdded Then
                                Dim drTarget As DataRow = dtNew.Rows.Add
                                iSelectItem = iNewOrderId
                                iNewOrderId = iNewOrderId + 1
                                drTarget("OrderID") = iNewOrderId
                                drTarget("Prompt") = drSource("Prompt")
                                drTarget("Name") = drSource("Name")
                                drTarget("Prefix") = drSource("Prefix")
                                drTarget("FormID") = drSource("FormID")
                                drTarget("ParamID") = drSource("ParamID")
                            End If
                            dxgFormGrid.ItemsSource = dtNew
                            ' iSelectItem is the moved row's 0-based handle in dtNew, used to
                            ' select and focus it.
                            If iSelectItem > -1 Then
                                dxgFormGrid.SelectItem(iSelectItem)
                                dxgformview.FocusedRowHandle = iSelectItem
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
End Class
