' Saves a strongroom file item and its diary rows, fills client details from a lookup, lists and
' opens diary attachments, and creates a templated diary step. InsertFileItems sends the item
' first and, on success, stores the returned number in StrongRoomFileManager.oFileNumber;
' SaveorUpdateDiaryDetails then reads that number for every diary row, so the two must run in that
' order. Attachments are bound by _ActionID, which DiaryInsert may replace with a newly created
' action id. After an attachment edit, ModifyDocument rebinds the grid by _ActionID and restores
' focus through FocusTrackReference.
#Region "Imports"
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Media.Imaging
Imports KHDocumentsView
Imports EvlavelCommon
Imports KHSummaryCommon.DiaryTemplateUtils
Imports KHSummaryCommon.ImportUtilities
Imports Microsoft.Win32
Imports DevExpress.Printing
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports EvlavelCommon.Utilities.FileSharing

#End Region

Partial Public Class DiaryAttachmentWindow
    Inherits System.Windows.Window

#Region "Strongroom File Entry"
    ''' <summary>
    ''' Validates the form, sends every field of the item in one call, and closes the window with
    ''' DialogResult True only when the output result is 1 or 2.
    ''' </summary>
    Private Sub InsertFileItems()
        Try
            ' Validation failure returns without touching the database or showing anything here.
            If ValidateMandatoryField() = False Then
                Exit Sub
            End If
            Dim OpenClose As String = String.Empty
            Dim result As String = String.Empty

            ' When neither radio button is checked, OpenClose stays an empty string and is sent
            ' that way.
            If rbIsFileOpen.IsChecked = True Then
                OpenClose = "O"
            ElseIf rbIsFileClose.IsChecked = True Then
                OpenClose = "C"

            End If
            Dim ResultParameter As New System.Data.OleDb.OleDbParameter("@Result", result)
            Dim NumberParameter As New System.Data.OleDb.OleDbParameter("@NumberValue", 0)
            ' Upper bound 42 gives 43 slots, filled 0 to 42. OleDb binds parameters by position,
            ' so this index order must match the statement's placeholders even though names are
            ' given.
            Dim oParameters(42) As System.Data.OleDb.OleDbParameter
            oParameters(0) = New OleDbParameter("@Number", _number)
            ' A lookup with no selection has a Nothing EditValue, which is sent as an empty string
            ' rather than NULL. The other lookups follow the same rule.
            oParameters(1) = New OleDbParameter("@ItemType", If(lkItemType.EditValue Is Nothing, "", lkItemType.EditValue.ToString.Trim))
            oParameters(2) = New OleDbParameter("@ItemCode", txtItemCode.Text.Trim)
            oParameters(3) = New OleDbParameter("@ClientCode", txtClientCode.Text.Trim)
            oParameters(4) = New OleDbParameter("@MatterCode", If(txtMatterCode.EditValue Is Nothing, "", txtMatterCode.EditValue.ToString.Trim))
            oParameters(5) = New OleDbParameter("@Description", txtDescription.Text.Trim)
            oParameters(6) = New OleDbParameter("@Location", If(lkLocation.EditValue Is Nothing, "", lkLocation.EditValue.ToString.Trim))
            oParameters(7) = New OleDbParameter("@BoxNo", txtBoxNo.Text.Trim)
            oParameters(8) = New System.Data.OleDb.OleDbParameter("@SearchCode", txtSearchCode.Text.Trim)
            oParameters(9) = New System.Data.OleDb.OleDbParameter("@FeeEarner", If(lkFeeEarner.EditValue Is Nothing, "", lkFeeEarner.EditValue.ToString.Trim))
            ' An empty date editor sends DBNull, so the column gets NULL instead of a default
            ' date. The other dates use the same pattern.
            oParameters(10) = New System.Data.OleDb.OleDbParameter("@EntryDate", If(txtEntryDate.DateTime.HasValue, txtEntryDate.DateTime, DBNull.Value))
            oParameters(11) = New System.Data.OleDb.OleDbParameter("@DestroyDate", If(txtDestroyDate.DateTime.HasValue, txtDestroyDate.DateTime, DBNull.Value))
            ' Status is always "I" for this call, whatever the form shows.
            oParameters(12) = New System.Data.OleDb.OleDbParameter("@Status", "I")
            oParameters(13) = New System.Data.OleDb.OleDbParameter("@CloseDate", If(txtCloseDate.DateTime.HasValue, txtCloseDate.DateTime, DBNull.Value))
            oParameters(14) = New System.Data.OleDb.OleDbParameter("@ClosedFileNo", txtCloseFileNo.Text.Trim)
            oParameters(15) = New System.Data.OleDb.OleDbParameter("@OpenClose", OpenClose)
            oParameters(16) = New System.Data.OleDb.OleDbParameter("@LastActionWho", CurrentUser.msCurrentHandler)
            oParameters(17) = New System.Data.OleDb.OleDbParameter("@DeedsAddress", txtDeedsAddress.Text)
            oParameters(18) = New System.Data.OleDb.OleDbParameter("@DeedsDate", If(txtDeedsDate.DateTime.HasValue, txtDeedsDate.DateTime, DBNull.Value))
            oParameters(19) = New System.Data.OleDb.OleDbParameter("@IsAccountableReceipt", chkAccountable.EditValue)
            oParameters(20) = New System.Data.OleDb.OleDbParameter("@Comment", txtDeedsComment.Text)
            oParameters(21) = New System.Data.OleDb.OleDbParameter("@Testator", txtWillTestator.Text)
            oParameters(22) = New System.Data.OleDb.OleDbParameter("@TestatorAddress", txtWillTestatorAddress.Text)
            oParameters(23) = New System.Data.OleDb.OleDbParameter("@WillDate", If(txtWillDate.DateTime.HasValue, txtWillDate.DateTime, DBNull.Value))
            ' Empty estate text is sent as "0.0". Any other text, numeric or not, is passed
            ' through unchanged.
            oParameters(24) = New System.Data.OleDb.OleDbParameter("@EstEstate", IIf(txtWillEstate.Text = "", "0.0", txtWillEstate.Text))
            oParameters(25) = New System.Data.OleDb.OleDbParameter("@Executor1", txtWillExecutor1.Text)
            oParameters(26) = New System.Data.OleDb.OleDbParameter("@Executor2", txtWillExecutor2.Text)
            oParameters(27) = New System.Data.OleDb.OleDbParameter("@Executor3", txtWillExecutor3.Text)
            oParameters(28) = New System.Data.OleDb.OleDbParameter("@Executor4", txtWillExecutor4.Text)
            oParameters(29) = New System.Data.OleDb.OleDbParameter("@Executor1Address", txtWillExecutorAddress1.Text)
            oParameters(30) = New System.Data.OleDb.OleDbParameter("@Executor2Address", txtWillExecutorAddress2.Text)
            oParameters(31) = New System.Data.OleDb.OleDbParameter("@Executor3Address", txtWillExecutorAddress3.Text)
            oParameters(32) = New System.Data.OleDb.OleDbParameter("@Executor4Address", txtWillExecutorAddress4.Text)
            oParameters(33) = New System.Data.OleDb.OleDbParameter("@PropertyOwner", txtDeedsPropertyOwner.Text)
            ' Only an explicit True check sends 1; unchecked or indeterminate (Nothing) both send
            ' 0.
            oParameters(34) = New System.Data.OleDb.OleDbParameter("@NeedsAttention", If(chkNeedsAttention.IsChecked = True, 1, 0))
            ' With no selection (index -1) an empty code is sent; otherwise the combo's displayed
            ' text is sent, not its underlying value.
            oParameters(35) = New System.Data.OleDb.OleDbParameter("@FromWhoCode", If(cmbFromWhomCode.SelectedIndex < 0, "", cmbFromWhomCode.DisplayText))
            oParameters(36) = New System.Data.OleDb.OleDbParameter("@FromWhoName", txtDeedsFromWhomName.Text.ToString)
            oParameters(37) = New System.Data.OleDb.OleDbParameter("@ToWhoCode", If(cmbToWhomCode.SelectedIndex < 0, "", cmbToWhomCode.DisplayText))
            oParameters(38) = New System.Data.OleDb.OleDbParameter("@ToWhoName", txtDeedsToWhomName.Text.ToString)
            oParameters(39) = New System.Data.OleDb.OleDbParameter("@DueDate", If(txtDueDate.DateTime.HasValue, txtDueDate.DateTime, DBNull.Value))
            oParameters(40) = New System.Data.OleDb.OleDbParameter("@DeceasedDate", If(txtDeceasedDate.DateTime.HasValue, txtDeceasedDate.DateTime, DBNull.Value))
            oParameters(41) = ResultParameter
            oParameters(42) = NumberParameter

            ' Both outputs are declared with size 1, so the statement is expected to return a
            ' single-character result and number.
            With ResultParameter
                .Direction = ParameterDirection.Output
                .Size = 1
            End With
            With NumberParameter
                .Direction = ParameterDirection.Output
                .Size = 1
            End With
            DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("StrongRoomInsertFileInformation"), oParameters, True)
            ' Only 1 or 2 count as success; any other value shows the failure message and leaves
            ' the window open for another try.
            result = ResultParameter.Value
            If (result = 1 Or result = 2) Then
                StrongRoomFileManager.oFileNumber = NumberParameter.Value
                ' Diary rows are saved only when the grid has a source; the item number must
                ' already be in oFileNumber at this point.
                If dxgDiary.ItemsSource IsNot Nothing Then
                    SaveorUpdateDiaryDetails()
                End If
                Me.DialogResult = True
                Me.Close()
            Else
                Dim buttons = New List(Of String)
                buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("UpdateFailed"), ResCode.GetResourceString("StrongRoom"), MessageDialog.IconType.Critical, buttons, Nothing, 1)
            End If
        Catch ex As Exception
            ' Any exception, including one from the diary loop, is only logged, and the window
            ' stays open with no message to the user.
            Application.LogHandledError(ex)
        End Try
    End Sub

#Region "Save or Update the Diary Information"
    ''' <summary>
    ''' Sends one StrongRoomInsertDiary call per row of the grid's table, whatever the grid's sort or
    ''' filter. StrongRoomFileManager.oFileNumber must already hold the item's number.
    ''' </summary>
    Private Sub SaveorUpdateDiaryDetails()
        ' Each row is sent as its own call with no shared transaction, so a failure partway
        ' through leaves the earlier rows written.
        For Each dr As DataRowView In CType(dxgDiary.ItemsSource, DataTable).DefaultView
            Dim result As String = String.Empty
            Dim ResultParameter As New System.Data.OleDb.OleDbParameter("@Result", result)
            Dim oParameters(5) As System.Data.OleDb.OleDbParameter
            oParameters(0) = New OleDbParameter("@Number", StrongRoomFileManager.oFileNumber)
            ' The date cell is converted to text with ToString before sending, so its format
            ' follows the current culture.
            oParameters(1) = New OleDbParameter("@Date", dr("DATE").ToString())
            oParameters(2) = New OleDbParameter("@Details", dr("DETAILS").ToString())
            ' A blank COMPLETE cell sends NULL; any non-empty text is sent as-is.
            oParameters(3) = New OleDbParameter("@CompleteDate", If(dr("COMPLETE").ToString() <> "", dr("COMPLETE").ToString(), DBNull.Value))
            ' When _number is 0 (an item being added), every row goes with RecordId 0; otherwise
            ' each row's own RECORDID is sent.
            oParameters(4) = New OleDbParameter("@RecordId", If(_number = 0, 0, dr("RECORDID")))
            oParameters(5) = ResultParameter

            With ResultParameter
                .Direction = ParameterDirection.Output
                .Size = 1
            End With
            DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("StrongRoomInsertDiary"), oParameters, True)
        Next
        ' Runs only after every row is sent; an exception inside the loop skips this clear.
        dtDiary.Clear()

    End Sub
#End Region
#End Region

#Region "Fetch the client info"
    Private Sub FetchClientInfobyMatterCode()
        Dim dt As New System.Data.DataTable
        Dim MatterCodeParameter(0) As System.Data.OleDb.OleDbParameter
        MatterCodeParameter(0) = New OleDbParameter("@MatterCode", txtClientCode.Text)
        dt = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("StrongRoomFetchClientProfilebyClientCode"), MatterCodeParameter)
        ' Only the first returned row is used; with no rows, every field keeps its previous
        ' contents.
        If dt.Rows.Count > 0 Then
            lblClientName.Content = dt.Rows(0)("Name").ToString.Trim
            txtTelephone.Text = dt.Rows(0)("Tel").ToString.Trim
            txtFaxNo.Text = dt.Rows(0)("Fax").ToString.Trim
            txtEmail.Text = dt.Rows(0)("email").ToString.Trim
            txtPrincipal.Text = dt.Rows(0)("Principal").ToString.Trim
            txtFeeEarner.Text = dt.Rows(0)("FE").ToString.Trim
            txtPPSNo.Text = dt.Rows(0)("PPSNO").ToString.Trim
            txtOtherRef.Text = dt.Rows(0)("OtherRef").ToString.Trim
            txtOccupation.Text = dt.Rows(0)("Occupation").ToString.Trim
            txtIntroducer.Text = dt.Rows(0)("Introducer").ToString.Trim
            txtIntroFE.Text = dt.Rows(0)("IntroFE").ToString.Trim
            txtNationality.Text = dt.Rows(0)("Nation").ToString.Trim
            ' Only an exact "Y" after trimming checks the box; "y", "N" or empty all leave it
            ' unchecked.
            chkIsCorporate.IsChecked = IIf(dt.Rows(0)("Corporate").ToString.Trim = "Y", True, False)
            chkInActive.IsChecked = IIf(dt.Rows(0)("Inactive").ToString.Trim = "Y", True, False)
            txtClientAddress.Text = dt.Rows(0)("Address").ToString.Trim
        End If
    End Sub
#End Region

#Region "Attachments Bind"
    ''' <summary>
    ''' Each call replaces ItemsSource with a new table, which drops the current focus;
    ''' ModifyDocument restores it afterwards.
    ''' </summary>
    Private Sub DiaryAttachmentgridbind(id As Integer)
        Dim dt As System.Data.DataTable
        Dim ProfileParameters(0) As System.Data.OleDb.OleDbParameter
        ProfileParameters(0) = New OleDbParameter("@DIARYID", id)
        dt = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CCFetchDiaryAttachments"), ProfileParameters)
        gvDiaryAttachment.ItemsSource = dt
    End Sub

    ''' <summary>
    ''' Matches the type text exactly and case-sensitively; anything unlisted, including an empty
    ''' string, gets the unknown icon.
    ''' </summary>
    Private Function GetAttachmentImage(Type As String) As BitmapImage
        Select Case Type
            Case "Image"
                Return DocumentListItem.ImageIcon
            Case "Multimedia"
                Return DocumentListItem.MovieIcon
            Case "Audio"
                Return DocumentListItem.AudioIcon
            Case "Web Page"
                Return DocumentListItem.WebPageIcon
            Case "Spreadsheet"
                Return DocumentListItem.ExcelIcon
            Case "E-Mail"
                Return DocumentListItem.MailIcon
            Case "PDF"
                Return DocumentListItem.PDFIcon
            Case "Presentation"
                Return DocumentListItem.PowerpointIcon
            Case "XPS Document"
                Return DocumentListItem.XPSIcon
            Case "Document"
                Return DocumentListItem.WordIcon
            Case Else
                Return DocumentListItem.UnknownIcon
        End Select
    End Function

#End Region

#Region "View History Document"
    ''' <summary>
    ''' Loads the document by track reference and shows its history modally, owned by this window,
    ''' with a new temp folder; the preview is disposed once the dialog returns.
    ''' </summary>
    Private Sub HistoryDocument(nTrackreference As Integer)
        Dim doc As DocumentListItem = Nothing
        Dim oPreview As DocumentHistoryWindow = Nothing

        Try
            doc = DocumentListItem.GetDocument(nTrackreference)
            oPreview = New DocumentHistoryWindow(doc)
            oPreview.Owner = Windows.Window.GetWindow(Me)

            oPreview.msTempFolder = CreateATempFolder(False)
            oPreview.ShowDialog()

            oPreview.Dispose()
            oPreview = Nothing

            doc = DocumentListItem.GetDocument(nTrackreference)

        Catch oError As Exception
            Application.LogHandledError(oError)
            ' On failure the preview is closed and disposed, and errors from each step are
            ' swallowed so that cleanup cannot throw.
            If oPreview IsNot Nothing Then
                Try : oPreview.Close() : Catch : End Try
                Try : oPreview.Dispose() : Catch : End Try
                oPreview = Nothing
            End If
        End Try
    End Sub
#End Region

#Region "Category Modify Document"

    ''' <summary>
    ''' Passes the focused row's TYPE and FILEPATH, so the focused row must be the one for
    ''' nTrackReference. On a False result the grid is left as it was.
    ''' </summary>
    Private Sub ModifyDocument(nTrackReference As Integer)

        Dim msTempFolder = ""
        If CACommon.ModifyDocument(nTrackReference, gvDiaryAttachment.GetFocusedRowCellValue("TYPE"), gvDiaryAttachment.GetFocusedRowCellValue("FILEPATH"), _ActionID,
            msTempFolder, "", Windows.Window.GetWindow(Me), "") Then
            Me.DiaryAttachmentgridbind(_ActionID)
            FocusTrackReference(nTrackReference)
        End If
    End Sub

    ''' <summary>
    ''' Returns silently if the source is not a DataTable, lacks a TRACKREFERENCE column or has no
    ''' rows.
    ''' </summary>
    Private Sub FocusTrackReference(nTrackReference As Integer)
        Dim dt = TryCast(gvDiaryAttachment.ItemsSource, System.Data.DataTable)
        If dt Is Nothing Then Return
        If dt.Rows Is Nothing Then Return
        If dt.Columns Is Nothing Then Return
        If dt.Columns.Contains("TRACKREFERENCE") = False Then Return
        If dt.Rows.Count = 0 Then Return
        Dim i As Integer
        Dim iFocus As Integer = -1
        ' Linear scan; the first matching row wins and NULL references are skipped.
        For i = 0 To dt.Rows.Count - 1
            If IsDBNull(dt.Rows(i)("TRACKREFERENCE")) = False Then
                ' The cell value is converted implicitly for the comparison, so a non-numeric
                ' reference would throw here.
                If nTrackReference = dt.Rows(i)("TRACKREFERENCE") Then
                    'We've found it - focus on it!
                    iFocus = i
                    Exit For
                End If
            End If
        Next
        If iFocus > -1 Then
            ' The table index is mapped to a grid row handle because sorting can change the order.
            ' For example, table row 3 may sit at a different position in the grid.
            Dim nRowHandle As Integer = gvDiaryAttachment.GetRowHandleByListIndex(iFocus)
            gvDiaryAttachment.CurrentItem = gvDiaryAttachment.GetRow(nRowHandle)
            ' Clearing first leaves exactly one row selected, the one just focused.
            gvDiaryAttachment.UnselectAll()
            gvDiaryAttachment.SelectItem(nRowHandle)
        End If

    End Sub
#End Region

#Region "Diary Insert"
    ''' <summary>
    ''' Creates a blank diary step with action code "ADMSR" for the current matter and handler, and
    ''' adopts its returned id as _ActionID.
    ''' </summary>
    Private Sub DiaryInsert()
        Dim paramAlert As OleDbParameter
        paramAlert = New OleDbParameter("STATUS", OleDbType.Integer)
        paramAlert.Value = 0

        Dim paramDate As OleDbParameter
        paramDate = New OleDbParameter("Date", OleDbType.Date)
        ' Date, due date and sent date each call GetUTCTime(Date.Now) separately, so the three can
        ' differ by a few ticks. AlreadyUTC True marks them as already converted.
        paramDate.Value = GetUTCTime(Date.Now)

        Dim paramDueDate As OleDbParameter
        paramDueDate = New OleDbParameter("DueDate", OleDbType.Date)
        paramDueDate.Value = GetUTCTime(Date.Now)

        Dim paramSentDate As OleDbParameter
        paramSentDate = New OleDbParameter("SentDate", OleDbType.Date)
        paramSentDate.Value = GetUTCTime(Date.Now)

        Dim paramMatter As OleDbParameter
        paramMatter = New OleDbParameter("CaseCode", OleDbType.VarChar, 20)
        ' The matter editor's value is sent as it is; a Nothing value is not turned into an empty
        ' string here.
        paramMatter.Value = txtMatterCode.EditValue

        Dim paramAction As OleDbParameter
        paramAction = New OleDbParameter("ActionCode", OleDbType.VarChar, 15)
        paramAction.Value = "ADMSR"

        Dim paramHandler As OleDbParameter
        paramHandler = New OleDbParameter("FNCode", OleDbType.VarChar, 10)
        paramHandler.Value = CurrentUser.msCurrentHandler

        Dim paramTeam As OleDbParameter
        paramTeam = New OleDbParameter("TeamCode", OleDbType.VarChar, 10)
        paramTeam.Value = CurrentUser.msCurrentHandlerTeam

        Dim paramText As OleDbParameter
        paramText = New OleDbParameter("Text", OleDbType.VarChar, -1)
        paramText.Value = String.Empty

        Dim paramAttachments As OleDbParameter
        paramAttachments = New OleDbParameter("Attachments", OleDbType.Char, 1)
        paramAttachments.Value = "N"

        Dim paramEmailAddress As OleDbParameter
        paramEmailAddress = New OleDbParameter("EmailAddress", OleDbType.VarChar, -1)
        paramEmailAddress.Value = CurrentUser.msCurrentHandlerEmail

        Dim paramAddressTo As OleDbParameter
        paramAddressTo = New OleDbParameter("AddressTo", OleDbType.VarChar, -1)
        paramAddressTo.Value = String.Empty

        Dim paramCCTo As OleDbParameter
        paramCCTo = New OleDbParameter("CCTo", OleDbType.VarChar, -1)
        paramCCTo.Value = String.Empty

        Dim paramBCCTo As OleDbParameter
        paramBCCTo = New OleDbParameter("BCCTo", OleDbType.VarChar, -1)
        paramBCCTo.Value = String.Empty

        Dim paramIsEmail As OleDbParameter
        paramIsEmail = New OleDbParameter("IsEmail", OleDbType.Char, 1)
        paramIsEmail.Value = "N"

        Dim paramSubject As OleDbParameter
        paramSubject = New OleDbParameter("Subject", OleDbType.VarChar, -1)
        paramSubject.Value = String.Empty

        Dim paramLocation As OleDbParameter
        paramLocation = New OleDbParameter("Location", OleDbType.VarChar, 50)
        paramLocation.Value = String.Empty

        Dim paramDuration As OleDbParameter
        paramDuration = New OleDbParameter("Duration", OleDbType.Integer)
        paramDuration.Value = 0

        Dim paramAlreadyUTC As New OleDbParameter("AlreadyUTC", OleDbType.Boolean)
        paramAlreadyUTC.Value = True

        Dim ds As DataSet = Nothing
        ' The statement binds parameters by position, so this array order must match it.
        Dim colParams() As OleDbParameter = {paramAlert, paramDate, paramDueDate, paramSentDate, paramMatter, paramAction, paramHandler, paramTeam, paramText, _
            paramAttachments, paramEmailAddress, paramAddressTo, paramCCTo, paramBCCTo, paramIsEmail, paramSubject, paramLocation, paramDuration, paramAlreadyUTC}
        Try
            ' Any failure here is logged: ds stays Nothing, nNewID stays 0 and _ActionID is left
            ' unchanged.
            ds = DBCode.moKHD.FillDataSet(GetSQLStatement("CreateTemplatedDiaryStep"), colParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        Dim nNewID As Integer = 0
        If ds IsNot Nothing Then
            Try
                ' Reads NewActionID from the first row of the first table. A missing table, row or
                ' column, or a non-numeric value, is swallowed and leaves nNewID at 0.
                nNewID = CInt(ds.Tables(0).Rows(0)("NewActionID"))
            Catch ex As Exception
            End Try
            Try
                ds.Dispose()
            Catch oInnerError As Exception

            End Try
            ds = Nothing
        End If
        ' An id of 0 counts as "nothing created", so _ActionID keeps its old value.
        If nNewID <> 0 Then
            _ActionID = nNewID
        End If
    End Sub
#End Region

End Class
