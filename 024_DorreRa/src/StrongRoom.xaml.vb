' Loads, creates and displays one strongroom file item, which may be a deed, a will or a general
' file, in a tabbed window. FetchFileItemByNumber reads the item selected by _number through a
' named SQL statement that returns the item row, its history and its diary. It fills the form, the
' from/to contact lists and the attachment grid. AddNewStrongRoomFile gets a generated item code
' when none was typed and then calls InsertFileItems, or asks first, depending on a saved user
' option. SetVisibilityTabs shows the tabs for the chosen mode, and its client-info check reads
' txtClientCode, so the fetch must run before it in edit mode.
Imports BLL
Imports System.Data.SqlClient
Imports System.Windows.Media.Animation
Imports DevExpress.Xpf.Grid
Imports KHSkins

Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits Window
    Implements IDialog


#Region "Enum and Constants"

#End Region

#Region "Variables"

    ''' <summary>
    ''' The action type of the loaded item's diary action (the item row's ActionType).
    ''' </summary>
    Private _ActiontypeofStrongroom As Long

#End Region

#Region "Procedures"
#Region "Client Search"
#End Region

#Region "Diary Record Procedures"

    ''' <summary>
    ''' Fills the whole form from the item whose number is in _number. The statement must return at
    ''' least three tables, because Tables(1) and Tables(2) are read whenever any table exists. Any
    ''' exception, such as a null in a column passed to CLng or CBool, is logged and stops the fill
    ''' partway, so the controls set before it keep their values.
    ''' </summary>
    Private Sub FetchFileItemByNumber()
        Try
            Dim ds As New DataSet
            Dim oParam() As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter(0) {
            New System.Data.OleDb.OleDbParameter("@Number", _number)}

            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("StrongRoomFetchFileForEdit"), oParam, True)


            If ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then
                    _ActiontypeofStrongroom = CLng(ds.Tables(0).Rows(0).Item("ActionType"))
                    lkItemType.EditValue = ds.Tables(0).Rows(0).Item("ITEMTYPE").ToString.Trim()
                    ' Deeds win when both flags are set. When neither is set, both the deeds and
                    ' wills tabs are collapsed.
                    If CBool(ds.Tables(0).Rows(0).Item("IsDeed")) Then
                        tbManageFiledeeds.Visibility = Windows.Visibility.Visible
                        tbManageFilewills.Visibility = Windows.Visibility.Collapsed
                    ElseIf CBool(ds.Tables(0).Rows(0).Item("IsWill")) Then
                        tbManageFilewills.Visibility = Windows.Visibility.Visible
                        tbManageFiledeeds.Visibility = Windows.Visibility.Collapsed
                    Else
                        tbManageFiledeeds.Visibility = Windows.Visibility.Collapsed
                        tbManageFilewills.Visibility = Windows.Visibility.Collapsed
                    End If
                    txtItemCode.Text = ds.Tables(0).Rows(0).Item("ITEMCODE").ToString.Trim()

                    ' An item that already has a code gets its code box locked, so the key of a
                    ' stored item cannot be retyped.
                    If Not String.IsNullOrEmpty(txtItemCode.Text.Trim()) Then
                        txtItemCode.IsEnabled = False
                    End If
                    txtClientCode.Text = ds.Tables(0).Rows(0).Item("CLIENTCODE").ToString.Trim()
                    ' The client and matter codes are kept in fields as well as in the text boxes,
                    ' and _matterCode feeds the contact lookups further down.
                    _clientCode = txtClientCode.Text
                    txtMatterCode.Text = ds.Tables(0).Rows(0).Item("MATTERCODE").ToString.Trim()
                    _matterCode = txtMatterCode.Text
                    txtDescription.Text = ds.Tables(0).Rows(0).Item("DESCRIPTION").ToString.Trim()
                    lkLocation.EditValue = ds.Tables(0).Rows(0).Item("LOCATION").ToString.Trim()

                    txtBoxNo.Text = ds.Tables(0).Rows(0).Item("BOXNO").ToString.Trim()
                    txtSearchCode.Text = ds.Tables(0).Rows(0).Item("SEARCHCODE").ToString.Trim()
                    lkFeeEarner.EditValue = ds.Tables(0).Rows(0).Item("FEEARNER").ToString.Trim()
                    ' The date is stored as yyyyMMdd text and parsed exactly. It is then turned
                    ' into the current culture's short-date text and read back with CDate, which
                    ' drops any time part. A blank value leaves the editor untouched.
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0).Item("ENTRYDATE").ToString.Trim()) Then
                        Dim dateTimeEntry As DateTime = DateTime.ParseExact(ds.Tables(0).Rows(0).Item("ENTRYDATE").ToString(), "yyyyMMdd", Nothing)
                        ' The placeholder check compares text, so the placeholder day is hidden
                        ' only when the current short-date pattern renders it as exactly that
                        ' literal.
                        If (dateTimeEntry.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900") Then
                            txtEntryDate.EditValue = CDate(DateTime.ParseExact(ds.Tables(0).Rows(0).Item("ENTRYDATE").ToString(), "yyyyMMdd", Nothing).ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                        End If
                    End If
                    If Not (String.IsNullOrEmpty(ds.Tables(0).Rows(0).Item("DESTROYDATE").ToString.Trim())) Then
                        Dim d = DateTime.ParseExact(ds.Tables(0).Rows(0).Item("DESTROYDATE").ToString(), "yyyyMMdd", Nothing)
                        If (d.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900") Then
                            Dim dedit = DateTime.ParseExact(ds.Tables(0).Rows(0).Item("DESTROYDATE").ToString(), "yyyyMMdd", Nothing)
                            txtDestroyDate.EditValue = CDate(dedit.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                        End If
                    End If
                    ' Only the exact value "I" checks the toggle. Any other text or a null leaves
                    ' it unchecked.
                    tgFileStatus.IsChecked = If(ds.Tables(0).Rows(0).Item("STATUS").ToString() = "I", True, False)
                    txtDeedsAddress.Text = ds.Tables(0).Rows(0).Item("DEEDADDRESS").ToString.Trim()
                    ' Unlike the yyyyMMdd columns, this date text goes straight to CDate, so it
                    ' must already be readable in the current culture.
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0).Item("ARDATE").ToString.Trim()) Then
                        txtDeedsDate.EditValue = CDate(ds.Tables(0).Rows(0).Item("ARDATE").ToString())
                    End If
                    ' Only a trimmed "Y" ticks the box. IIf returns an Object, which is then
                    ' converted to the checkbox's nullable Boolean.
                    chkAccountable.IsChecked = IIf(ds.Tables(0).Rows(0).Item("ACCOUNTABLERECEIPT").ToString.Trim() = "Y", True, False)
                    txtDeedsComment.Text = ds.Tables(0).Rows(0).Item("ARNARRATIVE").ToString.Trim()
                    txtWillTestator.Text = ds.Tables(0).Rows(0).Item("TESTATOR").ToString.Trim()
                    txtWillTestatorAddress.Text = ds.Tables(0).Rows(0).Item("TESTATORADDRESS").ToString.Trim()
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0).Item("WILLDATE").ToString.Trim()) Then
                        txtWillDate.EditValue = CDate(ds.Tables(0).Rows(0).Item("WILLDATE").ToString())
                    End If
                    txtWillEstate.EditValue = ds.Tables(0).Rows(0).Item("ESTIMATEESTATE").ToString.Trim()
                    txtWillExecutor1.Text = ds.Tables(0).Rows(0).Item("EXECUTORNAME1").ToString.Trim()
                    txtWillExecutorAddress1.Text = ds.Tables(0).Rows(0).Item("EXECUTORADDRESS1").ToString.Trim()
                    txtWillExecutor2.Text = ds.Tables(0).Rows(0).Item("EXECUTORNAME2").ToString.Trim()
                    txtWillExecutorAddress2.Text = ds.Tables(0).Rows(0).Item("EXECUTORADDRESS2").ToString.Trim()
                    txtWillExecutor3.Text = ds.Tables(0).Rows(0).Item("EXECUTORNAME3").ToString.Trim()
                    txtWillExecutorAddress3.Text = ds.Tables(0).Rows(0).Item("EXECUTORADDRESS3").ToString.Trim()
                    txtWillExecutor4.Text = ds.Tables(0).Rows(0).Item("EXECUTORNAME4").ToString.Trim()
                    txtWillExecutorAddress4.Text = ds.Tables(0).Rows(0).Item("EXECUTORADDRESS4").ToString.Trim()
                    txtDeedsPropertyOwner.Text = ds.Tables(0).Rows(0).Item("Property Owner").ToString.Trim()
                    ' A value other than "O" or "C" selects neither radio button here, so both
                    ' keep their current state.
                    If ds.Tables(0).Rows(0).Item("OPENCLOSED").ToString.Trim() = "O" Then
                        rbIsFileOpen.IsChecked = True
                    ElseIf ds.Tables(0).Rows(0).Item("OPENCLOSED").ToString.Trim() = "C" Then
                        rbIsFileClose.IsChecked = True
                    End If
                    txtCloseFileNo.Text = ds.Tables(0).Rows(0).Item("CLOSEDFILENO").ToString.Trim()
                    If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0).Item("CLOSEDDATE").ToString.Trim()) Then
                        Dim datetimecloss As DateTime = DateTime.ParseExact(ds.Tables(0).Rows(0).Item("CLOSEDDATE").ToString(), "yyyyMMdd", Nothing)
                        If (datetimecloss.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern) <> "01 Jan 1900") Then
                            Dim dateClosed = DateTime.ParseExact(ds.Tables(0).Rows(0).Item("CLOSEDDATE").ToString(), "yyyyMMdd", Nothing)
                            txtCloseDate.EditValue = CDate(dateClosed.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                        End If
                    End If
                    ' A null flag is shown as unchecked rather than as the indeterminate state.
                    If Not IsDBNull(ds.Tables(0).Rows(0).Item("NeedsAttention")) Then
                        chkNeedsAttention.IsChecked = ds.Tables(0).Rows(0).Item("NeedsAttention")
                    Else
                        chkNeedsAttention.IsChecked = False
                    End If

                    ' The two contact lookups differ only in their last argument, "F" for the from
                    ' list and "T" for the to list. Both pass the matter code, "0" and the item
                    ' number as text.
                    Dim complainant As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected(
                                                    "ListCaseContacts", _matterCode, "0", CStr(_number), "F")
                    If Not complainant.Tables Is Nothing AndAlso complainant.Tables.Count > 0 Then
                        cmbFromWhomCode.ItemsSource = complainant.Tables(0)
                    End If
                    complainant = Nothing

                    Dim defendent As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected(
                                                    "ListCaseContacts", _matterCode, "0", CStr(_number), "T")
                    If Not defendent.Tables Is Nothing AndAlso defendent.Tables.Count > 0 Then
                        cmbToWhomCode.ItemsSource = defendent.Tables(0)
                    End If

                    ' Null, an empty code and an unmatched code all leave the combo without a
                    ' selection (-1).
                    If IsDBNull(ds.Tables(0).Rows(0).Item("FROMWHOCODE")) Then
                        cmbFromWhomCode.SelectedIndex = -1
                    Else
                        If CStr(ds.Tables(0).Rows(0).Item("FROMWHOCODE")) = "" Then
                            cmbFromWhomCode.SelectedIndex = -1
                        Else
                            cmbFromWhomCode.SelectedIndex = -1

                            ' The scan has no exit, so the last matching row wins. For example,
                            ' with CODE values A, B, B and a stored B, the index ends at 2. If the
                            ' lookup gave no table, TryCast yields Nothing and the Rows access
                            ' throws, which the outer handler logs.
                            Dim FromWhoCodeListCollection As System.Data.DataRowCollection = (TryCast(cmbFromWhomCode.ItemsSource, DataTable)).Rows
                            For index As Integer = 0 To FromWhoCodeListCollection.Count - 1
                                If FromWhoCodeListCollection(index)("CODE") = ds.Tables(0).Rows(0).Item("FROMWHOCODE") Then
                                    cmbFromWhomCode.SelectedIndex = index
                                End If
                            Next
                            FromWhoCodeListCollection = Nothing
                        End If
                    End If
                    ' The names are taken untrimmed and null becomes an empty string, whether or
                    ' not a code matched.
                    txtDeedsFromWhomName.Text = ds.Tables(0).Rows(0).Item("FROMWHONAME").ToString
                    If IsDBNull(ds.Tables(0).Rows(0).Item("TOWHOCODE")) Then
                        cmbToWhomCode.SelectedIndex = -1
                    Else
                        If CStr(ds.Tables(0).Rows(0).Item("TOWHOCODE")) = "" Then
                            cmbToWhomCode.SelectedIndex = -1
                        Else
                            cmbToWhomCode.SelectedIndex = -1
                            Dim ToWhoCodeListCollection As System.Data.DataRowCollection
                            ToWhoCodeListCollection = (TryCast(cmbToWhomCode.ItemsSource, DataTable)).Rows
                            For index As Integer = 0 To ToWhoCodeListCollection.Count - 1
                                If ToWhoCodeListCollection(index)("CODE") = ds.Tables(0).Rows(0).Item("TOWHOCODE") Then
                                    cmbToWhomCode.SelectedIndex = index
                                End If
                            Next
                            ToWhoCodeListCollection = Nothing
                        End If

                    End If
                    txtDeedsToWhomName.Text = ds.Tables(0).Rows(0).Item("TOWHONAME").ToString


                    ' The due and deceased dates are bound as raw column values. Only nulls are
                    ' skipped.
                    If Not IsDBNull(ds.Tables(0).Rows(0).Item("DueDate")) Then
                        txtDueDate.EditValue = ds.Tables(0).Rows(0).Item("DueDate")
                    End If
                    If Not IsDBNull(ds.Tables(0).Rows(0).Item("DeceasedDate")) Then
                        txtDeceasedDate.EditValue = ds.Tables(0).Rows(0).Item("DeceasedDate")
                    End If

                    ' _ActionID is set only when an item row exists. Otherwise it keeps its
                    ' earlier value, and that value still decides the attachment binding below.
                    _ActionID = CInt(ds.Tables(0).Rows(0).Item("ActionID"))
                End If

                ' Empty history or diary tables unbind their grids instead of showing an empty
                ' source.
                If ds.Tables(1).Rows.Count > 0 Then
                    dxgItemHistory.ItemsSource = ds.Tables(1)
                Else
                    dxgItemHistory.ItemsSource = Nothing
                End If

                If ds.Tables(2).Rows.Count > 0 Then
                    dxgDiary.ItemsSource = ds.Tables(2)
                Else
                    dxgDiary.ItemsSource = Nothing
                End If
                ' A zero action ID means no diary action, so the attachment grid is not bound.
                If _ActionID <> 0 Then
                    DiaryAttachmentgridbind(_ActionID)
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the DATE, COMPLETE, DETAILS and RECORDID columns of the first selected diary row into
    ''' fields as strings. A grid with rows but no selection makes SelectedItems(0) throw, and the
    ''' error is only logged.
    ''' </summary>
    Private Sub FetchDiaryDetails()
        Try
            If dxgDiary.VisibleRowCount > 0 Then
                Dim ar = dxgDiary.SelectedItems
                Dim rw As DataRowView
                rw = dxgDiary.SelectedItems(0)
                _Date = rw.Item("DATE").ToString
                _Complete = rw.Item("COMPLETE").ToString
                _Details = rw.Item("DETAILS").ToString
                _RecordId = rw.Item("RECORDID").ToString
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Saves a new item. A blank code box triggers server-side code generation. What happens next
    ''' depends on GetUserOptionItemCodeAutoGen: 0 asks the user, 1 uses the generated code
    ''' silently, and 2 makes the user type one. Any other option value generates a code but inserts
    ''' nothing.
    ''' </summary>
    Private Sub AddNewStrongRoomFile()
        Try
            Dim oParam As System.Data.OleDb.OleDbParameter() = Nothing
            Dim ItemCode As String = String.Empty
            Dim oParItemCode As New System.Data.OleDb.OleDbParameter("@ItemCode", ItemCode)
            Dim UserOption As Integer = 0
            ' Only a truly empty box counts as missing, so whitespace goes straight to
            ' InsertFileItems as a typed code.
            If txtItemCode.Text = "" Then

                oParam = New System.Data.OleDb.OleDbParameter() {oParItemCode}
                ' The code comes back through an output parameter, and string output parameters
                ' need a size. This one allows 15 characters.
                oParItemCode.Direction = System.Data.ParameterDirection.Output
                oParItemCode.Size = 15

                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomGenerateItemCode"), oParam, True)
                ItemCode = CStr(oParItemCode.Value)
                UserOption = GetUserOptionItemCodeAutoGen()
                If UserOption = 0 Then
                    Dim btnList As New List(Of String)
                    Dim btnIdList As New List(Of String)
                    Dim CheckValue As Boolean = False
                    Dim SetPassResult As Boolean = False
                    btnList.Add(KHSkin.GetResourceString("YesButton"))
                    btnList.Add(KHSkin.GetResourceString("NoButton"))
                    ' The first button (Yes) returns 1 and the second (No) returns 2. When
                    ' SetPassResult comes back True, the answer is saved as option 1 or 2 so that
                    ' later saves skip this prompt.
                    Select Case ShowMessageWithOptions(Window.GetWindow(Me), String.Format(ResCode.GetResourceString("ConfirmGenerateItemCodeMsg"), ItemCode), ResCode.GetResourceString("ConfirmGenerateItemCodeHeader"), MessageIcons.IconType.Question, btnList, btnIdList, 1, False, True, CheckValue, SetPassResult, False)
                        Case 1
                            txtItemCode.Text = ItemCode
                            InsertFileItems()
                            If SetPassResult = True Then
                                SetUserOptionItemCodeAutoGen(1)
                            End If
                        Case 2
                            txtItemCode.Focus()
                            If SetPassResult = True Then
                                SetUserOptionItemCodeAutoGen(2)
                            End If
                        Case Else
                            ' Closing the dialog any other way inserts nothing and saves no
                            ' preference.
                            Exit Sub
                    End Select
                ElseIf UserOption = 1 Then
                    txtItemCode.Text = ItemCode
                    InsertFileItems()
                ElseIf UserOption = 2 Then
                    txtItemCode.Focus()
                    ' Under option 2 the generated code is discarded and the user is told to enter
                    ' one. The item is not inserted.
                    lblError.Text = ResCode.GetResourceString("EnterItemCode")
                End If
            Else
                InsertFileItems()
            End If
        Catch ex As System.Data.OleDb.OleDbException
            ' An arithmetic overflow from code generation is reported with its own message. Any other
            ' OleDbException is logged and its message shown to the user.
            Dim btnList As New List(Of String)
            btnList.Add(KHSkin.GetResourceString("OkButton"))
            ' A numeric overflow during code generation is recognised only by its message text.
            If ex.Message.ToString.Contains("Arithmetic overflow error") Then
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ItemCodeError"), ResCode.GetResourceString("ErrorHeader"), MessageIcons.IconType.Critical, btnList, Nothing, 1)
            Else
                Application.LogHandledError(ex)
                ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("ErrorHeader"), MessageIcons.IconType.Critical, btnList, Nothing, 1)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rebinds just the diary grid for _number, clearing it when there are no rows. It has no
    ''' handler, so database errors reach the caller.
    ''' </summary>
    Private Sub LoadDiaryDetails()
        Dim dtTable As New DataTable
        Dim oParam As System.Data.OleDb.OleDbParameter() = {New System.Data.OleDb.OleDbParameter("@Number", _number)}
        dtTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("StrongRoomFetchDiaryDetails"), oParam, True)
        If dtTable.Rows.Count > 0 Then
            dxgDiary.ItemsSource = dtTable
        Else
            dxgDiary.ItemsSource = Nothing
        End If
    End Sub

#End Region

#Region "Enum and Methods"
    ''' <summary>
    ''' Sets tabs, buttons and the title for the named mode ("History", "ManageFiles", "EditMode",
    ''' "ViewMode" or "Diary"). Each branch sets only the controls it names, so settings from
    ''' earlier calls or from the fetch carry over. An unknown mode changes nothing except the
    ''' client-info load at the end.
    ''' </summary>
    Private Sub SetVisibilityTabs(ByVal ViewType As String)
        If ViewType = "History" Then
            tbManageFilesGeneral.Visibility = Windows.Visibility.Collapsed
            tbManageFilesItemHistroy.Visibility = Windows.Visibility.Visible
            tbManageFilesItemDiary.Visibility = Windows.Visibility.Collapsed
            tbManageFilesClientInfo.Visibility = Windows.Visibility.Collapsed
            tbManageFilewills.Visibility = Windows.Visibility.Collapsed
            tbManageFiledeeds.Visibility = Windows.Visibility.Collapsed
            ' Index 3 is the item-history tab, which is the only tab left visible in this mode.
            tbManageFiles.SelectedIndex = 3
            btnInsertFileItem.Visibility = Windows.Visibility.Collapsed
            btnInsertFileItem.Visibility = Windows.Visibility.Collapsed
            Me.Title = ResCode.GetResourceString("StrongroomHistory")


        ElseIf ViewType = "ManageFiles" Then
            tbManageFilesGeneral.Visibility = Windows.Visibility.Visible
            tbManageFilesItemHistroy.Visibility = Windows.Visibility.Collapsed
            tbManageFilesItemDiary.Visibility = Windows.Visibility.Visible
            Me.Title = ResCode.GetResourceString("StrongRoomNewFile")
            rbIsFileOpen.IsChecked = True
            ' The client-info tab appears only when a client code is already in the box. Otherwise
            ' it keeps whatever visibility it had.
            If txtClientCode.Text <> String.Empty Then
                tbManageFilesClientInfo.Visibility = Windows.Visibility.Visible
            End If
        ElseIf ViewType = "EditMode" Then
            tbManageFilesGeneral.Visibility = Windows.Visibility.Visible
            tbManageFilesItemHistroy.Visibility = Windows.Visibility.Visible
            tbManageFilesItemDiary.Visibility = Windows.Visibility.Visible
            If txtClientCode.Text <> String.Empty Then
                tbManageFilesClientInfo.Visibility = Windows.Visibility.Visible
            End If
            tgFileStatus.Visibility = Windows.Visibility.Visible
            Me.Title = ResCode.GetResourceString("StrongRoomChangeFile")
        ElseIf ViewType = "ViewMode" Then
            tbManageFilesGeneral.Visibility = Windows.Visibility.Visible
            ' View mode disables the whole general panel rather than each control, and it also
            ' hides the insert button and the context menu.
            spManageFilesGeneral.IsEnabled = False
            tbManageFilesItemHistroy.Visibility = Windows.Visibility.Visible
            tbManageFilesItemDiary.Visibility = Windows.Visibility.Visible
            tbManageFilesClientInfo.Visibility = Windows.Visibility.Visible
            tgFileStatus.Visibility = Windows.Visibility.Visible
            tgFileStatus.IsEnabled = False
            btnInsertFileItem.Visibility = Windows.Visibility.Collapsed
            btnInsertFileItem.IsEnabled = False
            cmMenu.Visibility = Windows.Visibility.Collapsed
            Me.Title = ResCode.GetResourceString("StrongRoomViewFile")

        ElseIf ViewType = "Diary" Then
            tbManageFilesGeneral.Visibility = Windows.Visibility.Collapsed
            tbManageFilesItemHistroy.Visibility = Windows.Visibility.Collapsed
            tbManageFilesItemDiary.Visibility = Windows.Visibility.Visible
            tbManageFilesClientInfo.Visibility = Windows.Visibility.Collapsed
            tbManageFilewills.Visibility = Windows.Visibility.Collapsed
            tbManageFiledeeds.Visibility = Windows.Visibility.Collapsed
            ' Index 4 selects the diary tab, the only tab left visible in diary mode.
            tbManageFiles.SelectedIndex = 4
            btnInsertFileItem.Visibility = Windows.Visibility.Collapsed
            Me.Title = ResCode.GetResourceString("StrongRoomDiary")
        End If
        ' Runs in every mode, including unknown ones, after the tabs are set.
        FetchClientInfobyMatterCode()
    End Sub

#End Region

End Class
