Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Media.Imaging

''' <summary>
''' The strong-room item behind the window: loading it by number, which tabs each mode shows, the item code check, the
''' OK and Cancel buttons, the file-closed details, and the attachment menu's add, cut and copy commands.
''' </summary>
Partial Public Class DiaryAttachmentWindow

    ''' <summary>
    ''' Loads the item _number with StrongRoomFetchFileForEdit: table 0 is the item, table 1 its history and table 2
    ''' its diary. The item's diary action (_ActionID), client and matter codes are kept for the other commands; the
    ''' contact lists of the matter fill the from-whom and to-whom pickers. Errors are logged.
    ''' </summary>
    Private Sub FetchFileItemByNumber()
        Try
            Dim oParams As OleDbParameter() = {New OleDbParameter("@Number", _number)}
            Dim ds As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("StrongRoomFetchFileForEdit"), oParams, True)
            If ds Is Nothing OrElse ds.Tables.Count = 0 Then Exit Sub

            If ds.Tables(0).Rows.Count > 0 Then
                Dim oRow As DataRow = ds.Tables(0).Rows(0)
                lkItemType.EditValue = TextOf(oRow, "ITEMTYPE")
                ' A deed shows the deeds tab, a will the wills tab; other items neither.
                tbManageFiledeeds.Visibility = If(FlagOf(oRow, "IsDeed"), Visibility.Visible, Visibility.Collapsed)
                tbManageFilewills.Visibility = If(Not FlagOf(oRow, "IsDeed") AndAlso FlagOf(oRow, "IsWill"), Visibility.Visible, Visibility.Collapsed)

                txtItemCode.Text = TextOf(oRow, "ITEMCODE")
                If txtItemCode.Text <> String.Empty Then txtItemCode.IsEnabled = False
                txtClientCode.Text = TextOf(oRow, "CLIENTCODE")
                _clientCode = txtClientCode.Text
                txtMatterCode.EditValue = TextOf(oRow, "MATTERCODE")
                _matterCode = TextOf(oRow, "MATTERCODE")
                txtDescription.Text = TextOf(oRow, "DESCRIPTION")
                lkLocation.EditValue = TextOf(oRow, "LOCATION")
                txtBoxNo.Text = TextOf(oRow, "BOXNO")
                txtSearchCode.Text = TextOf(oRow, "SEARCHCODE")
                lkFeeEarner.EditValue = TextOf(oRow, "FEEARNER")
                txtEntryDate.EditValue = StoredDate(oRow, "ENTRYDATE")
                txtDestroyDate.EditValue = StoredDate(oRow, "DESTROYDATE")
                tgFileStatus.IsChecked = (TextOf(oRow, "STATUS") = "I")

                txtDeedsAddress.Text = TextOf(oRow, "DEEDADDRESS")
                txtDeedsDate.EditValue = AnyDate(oRow, "ARDATE")
                chkAccountable.IsChecked = (TextOf(oRow, "ACCOUNTABLERECEIPT") = "Y")
                txtDeedsComment.Text = TextOf(oRow, "ARNARRATIVE")
                txtDeedsPropertyOwner.Text = TextOf(oRow, "Property Owner")
                txtDueDate.EditValue = AnyDate(oRow, "DueDate")

                txtWillTestator.Text = TextOf(oRow, "TESTATOR")
                txtWillTestatorAddress.Text = TextOf(oRow, "TESTATORADDRESS")
                txtWillDate.EditValue = AnyDate(oRow, "WILLDATE")
                txtWillEstate.EditValue = TextOf(oRow, "ESTIMATEESTATE")
                txtDeceasedDate.EditValue = AnyDate(oRow, "DeceasedDate")
                txtWillExecutor1.Text = TextOf(oRow, "EXECUTORNAME1")
                txtWillExecutorAddress1.Text = TextOf(oRow, "EXECUTORADDRESS1")
                txtWillExecutor2.Text = TextOf(oRow, "EXECUTORNAME2")
                txtWillExecutorAddress2.Text = TextOf(oRow, "EXECUTORADDRESS2")
                txtWillExecutor3.Text = TextOf(oRow, "EXECUTORNAME3")
                txtWillExecutorAddress3.Text = TextOf(oRow, "EXECUTORADDRESS3")
                txtWillExecutor4.Text = TextOf(oRow, "EXECUTORNAME4")
                txtWillExecutorAddress4.Text = TextOf(oRow, "EXECUTORADDRESS4")

                Select Case TextOf(oRow, "OPENCLOSED")
                    Case "O" : rbIsFileOpen.IsChecked = True
                    Case "C" : rbIsFileClose.IsChecked = True
                End Select
                txtCloseFileNo.Text = TextOf(oRow, "CLOSEDFILENO")
                txtCloseDate.EditValue = StoredDate(oRow, "CLOSEDDATE")
                chkNeedsAttention.IsChecked = FlagOf(oRow, "NeedsAttention")

                LoadContacts()
                SelectContact(cmbFromWhomCode, TextOf(oRow, "FROMWHOCODE"))
                txtDeedsFromWhomName.Text = TextOf(oRow, "FROMWHONAME")
                SelectContact(cmbToWhomCode, TextOf(oRow, "TOWHOCODE"))
                txtDeedsToWhomName.Text = TextOf(oRow, "TOWHONAME")

                If oRow.Table.Columns.Contains("ActionID") AndAlso Not IsDBNull(oRow("ActionID")) Then
                    _ActionID = CInt(oRow("ActionID"))
                End If
            End If

            If ds.Tables.Count > 1 Then
                dxgItemHistory.ItemsSource = If(ds.Tables(1).Rows.Count > 0, ds.Tables(1), Nothing)
            End If
            If ds.Tables.Count > 2 Then
                dxgDiary.ItemsSource = If(ds.Tables(2).Rows.Count > 0, ds.Tables(2), Nothing)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>The matter's contacts: "F" for the from-whom list, "T" for the to-whom list.</summary>
    Private Sub LoadContacts()
        If String.IsNullOrEmpty(_matterCode) Then Exit Sub
        Dim dsFrom As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", {_matterCode, "0", CStr(_number), "F"})
        If dsFrom IsNot Nothing AndAlso dsFrom.Tables.Count > 0 Then cmbFromWhomCode.ItemsSource = dsFrom.Tables(0)
        Dim dsTo As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", {_matterCode, "0", CStr(_number), "T"})
        If dsTo IsNot Nothing AndAlso dsTo.Tables.Count > 0 Then cmbToWhomCode.ItemsSource = dsTo.Tables(0)
    End Sub

    ''' <summary>Selects the contact whose CODE is sCode; nothing is selected when the code is empty or not listed.</summary>
    Private Sub SelectContact(oPicker As DevExpress.Xpf.Grid.LookUp.LookUpEdit, sCode As String)
        oPicker.SelectedIndex = -1
        Dim dt As DataTable = TryCast(oPicker.ItemsSource, DataTable)
        If dt Is Nothing OrElse sCode = String.Empty OrElse Not dt.Columns.Contains("CODE") Then Exit Sub
        For nIndex As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(nIndex)("CODE").ToString.Trim = sCode Then oPicker.SelectedIndex = nIndex
        Next
    End Sub

    Private Shared Function TextOf(oRow As DataRow, sColumn As String) As String
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return String.Empty
        Return oRow(sColumn).ToString.Trim
    End Function

    Private Shared Function FlagOf(oRow As DataRow, sColumn As String) As Boolean
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return False
        Return CBool(oRow(sColumn))
    End Function

    ''' <summary>A date stored as yyyyMMdd text; 1 Jan 1900 (the empty date) and unreadable text give no date.</summary>
    Private Shared Function StoredDate(oRow As DataRow, sColumn As String) As Date?
        Dim sText As String = TextOf(oRow, sColumn)
        Dim dValue As Date
        If Date.TryParseExact(sText, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dValue) AndAlso dValue <> New Date(1900, 1, 1) Then
            Return dValue.Date
        End If
        Return Nothing
    End Function

    ''' <summary>A date stored as a date or as text in the current culture; empty or unreadable gives no date.</summary>
    Private Shared Function AnyDate(oRow As DataRow, sColumn As String) As Date?
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return Nothing
        If TypeOf oRow(sColumn) Is Date Then Return CDate(oRow(sColumn))
        Dim dValue As Date
        If Date.TryParse(oRow(sColumn).ToString, dValue) Then Return dValue
        Return Nothing
    End Function

    ''' <summary>
    ''' The tabs and title of each mode: "History" (the item's movements only), "ManageFiles" (a new item), "EditMode",
    ''' "ViewMode" (read only) and "Diary" (the item's diary only). Any mode then loads the client's details.
    ''' </summary>
    Private Sub SetVisibilityTabs(ByVal ViewType As String)
        Select Case ViewType
            Case "History"
                ShowOnlyTab(tbManageFilesItemHistroy)
                Me.Title = ResCode.GetResourceString("StrongroomHistory")
            Case "ManageFiles"
                tbManageFilesGeneral.Visibility = Visibility.Visible
                tbManageFilesItemHistroy.Visibility = Visibility.Collapsed
                tbManageFilesItemDiary.Visibility = Visibility.Visible
                rbIsFileOpen.IsChecked = True
                If txtClientCode.Text <> String.Empty Then tbManageFilesClientInfo.Visibility = Visibility.Visible
                Me.Title = ResCode.GetResourceString("StrongRoomNewFile")
            Case "EditMode"
                tbManageFilesGeneral.Visibility = Visibility.Visible
                tbManageFilesItemHistroy.Visibility = Visibility.Visible
                tbManageFilesItemDiary.Visibility = Visibility.Visible
                If txtClientCode.Text <> String.Empty Then tbManageFilesClientInfo.Visibility = Visibility.Visible
                tgFileStatus.Visibility = Visibility.Visible
                Me.Title = ResCode.GetResourceString("StrongRoomChangeFile")
            Case "ViewMode"
                tbManageFilesGeneral.Visibility = Visibility.Visible
                ' The whole general panel is read only rather than each field.
                spManageFilesGeneral.IsEnabled = False
                tbManageFilesItemHistroy.Visibility = Visibility.Visible
                tbManageFilesItemDiary.Visibility = Visibility.Visible
                tbManageFilesClientInfo.Visibility = Visibility.Visible
                tgFileStatus.Visibility = Visibility.Visible
                tgFileStatus.IsEnabled = False
                btnInsertFileItem.Visibility = Visibility.Collapsed
                btnInsertFileItem.IsEnabled = False
                Me.Title = ResCode.GetResourceString("StrongRoomViewFile")
            Case "Diary"
                ShowOnlyTab(tbManageFilesItemDiary)
                Me.Title = ResCode.GetResourceString("StrongRoomDiary")
        End Select
        FetchClientInfobyMatterCode()
    End Sub

    ''' <summary>
    ''' Shows one of the item's tabs alone, selected, with no OK button (the history and diary views).
    ''' </summary>
    Private Sub ShowOnlyTab(oTab As DevExpress.Xpf.Core.DXTabItem)
        For Each oOther As DevExpress.Xpf.Core.DXTabItem In {tbManageFilesGeneral, tbManageFilesItemHistroy, tbManageFilesItemDiary, tbManageFilesClientInfo, tbManageFilewills, tbManageFiledeeds}
            oOther.Visibility = If(oOther Is oTab, Visibility.Visible, Visibility.Collapsed)
        Next
        tbManageFiles.SelectedItem = oTab
        btnInsertFileItem.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Asks StrongRoomFileItemCodeAvailability whether the typed item code is free (a result of 1 means it is taken,
    ''' which is shown in lblError). A failed check is logged and counts as taken.
    ''' </summary>
    Private Function CheckItemCodeAvailbility() As Boolean
        Dim paramResult As New OleDbParameter("@Result", String.Empty) With {.Direction = ParameterDirection.Output, .Size = 1}
        Try
            Dim aParams As OleDbParameter() = {New OleDbParameter("@ItemCode", txtItemCode.Text), paramResult}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomFileItemCodeAvailability"), aParams, True)
            If paramResult.Value IsNot Nothing AndAlso paramResult.Value.ToString.Trim = "1" Then
                lblError.Text = ResCode.GetResourceString("CodeAlreadyExists", {"Item"})
                Return False
            End If
            lblError.Text = String.Empty
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return False
        End Try
        Return True
    End Function

#Region "Buttons and the file-closed details"

    Private Sub btnInsertFileItem_Click(sender As Object, e As RoutedEventArgs) Handles btnInsertFileItem.Click
        InsertFileItems()
    End Sub

    Private Sub btnManageFileItemCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnManageFileItemCancel.Click
        Cancelled = True
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub rbIsFileClose_Checked(sender As Object, e As RoutedEventArgs) Handles rbIsFileClose.Checked
        spCloseFileDetails.Visibility = Visibility.Visible
    End Sub

    Private Sub rbIsFileClose_Unchecked(sender As Object, e As RoutedEventArgs) Handles rbIsFileClose.Unchecked
        spCloseFileDetails.Visibility = Visibility.Hidden
    End Sub

#End Region

#Region "Attachment menu: add, cut and copy"

    ''' <summary>
    ''' Attachments hang on the item's diary action. An item without one gets an "ADMSR" step on its matter first,
    ''' which is then recorded against the item. Returns False when no action could be made.
    ''' </summary>
    Private Function EnsureActionID() As Boolean
        If _ActionID = 0 Then
            DiaryInsert()
            If _ActionID <> 0 AndAlso _number <> 0 Then UpdateActionID()
        End If
        Return _ActionID <> 0
    End Function

    Private Sub bAddFolder_Click(sender As Object, e As RoutedEventArgs) Handles bAddFolder.Click
        Try
            If Not EnsureActionID() Then Exit Sub
            AddLinkItem(_ActionID)
            DiaryAttachmentgridbind(_ActionID)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bAddDocument_Click(sender As Object, e As RoutedEventArgs) Handles bAddDocument.Click
        Try
            If Not EnsureActionID() Then Exit Sub
            LoadAttachments(_ActionID)
            DiaryAttachmentgridbind(_ActionID)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bCut_Click(sender As Object, e As RoutedEventArgs) Handles bCut.Click
        HoldSelectedAttachment("Cut")
    End Sub

    Private Sub bcopy_Click(sender As Object, e As RoutedEventArgs) Handles bcopy.Click
        HoldSelectedAttachment("Copy")
    End Sub

    ''' <summary>
    ''' Keeps the selected attachment for Paste (CACommon.dtAttachment, with "Cut" or "Copy"), and marks the command
    ''' that holds it with the pending icon; Paste restores both icons.
    ''' </summary>
    Private Sub HoldSelectedAttachment(sMode As String)
        Try
            Dim oView As DataRowView = TryCast(gvDiaryAttachment.SelectedItem, DataRowView)
            If oView Is Nothing Then Exit Sub
            CACommon.dtAttachment = oView.Row
            CACommon._CopyOrCut = sMode
            Try
                Dim oPending As New BitmapImage(New Uri("pack://application:,,,/Images/Paste.png", UriKind.Absolute))
                If sMode = "Cut" Then bCutImage.Source = oPending Else bCopyImage.Source = oPending
            Catch
                ' A missing icon leaves the menu as it is; the attachment is held all the same.
            End Try
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

End Class
