' Records a strong-room file item from the window's fields and manages its diary rows, client
' details and diary attachments through SQL statements named in ResCode and run on moKHD. An
' item-code check reads a one-character output flag, and the item-code auto-generation option is
' written and read through one InputOutput parameter. The insert returns a file number in an
' output parameter and stores it in StrongRoomFileManager.oFileNumber. SaveorUpdateDiaryDetails
' then reads that shared value, so it must run after a successful insert. Attachment deletion
' clears file locks first, then removes shares, database rows and finally the file itself.
Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits System.Windows.Window
    Implements IDialog
#Region "Function to check Item Code Availability while User do Keyin"
    Private Function CheckItemCodeAvailbility() As Boolean
        Dim blnAvailibility As Boolean = True
        Dim dtResult As New DataTable()
        Dim strResult As String = String.Empty
        Dim paramResult As New OleDb.OleDbParameter("@Result", strResult)
        Try
            Dim aParams(1) As OleDb.OleDbParameter
            aParams(0) = New OleDb.OleDbParameter("@ItemCode", txtItemCode.Text)
            aParams(1) = paramResult
            paramResult.Direction = ParameterDirection.Output
            ' A size of 1 gives the output room for the single-character flag tested below.
            paramResult.Size = 1
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomFileItemCodeAvailability"), aParams, True)
            strResult = paramResult.Value
            ' The string result is converted to a number for this test. Any numeric value other
            ' than 1 counts as available.
            If strResult = 1 Then
                lblError.Text = ResCode.GetResourceString("CodeAlreadyExists", {"Item"})
                blnAvailibility = False
                ' Leaving the Try here skips the label clear below, so the "already exists"
                ' message stays visible.
                Exit Try
            End If
            lblError.Text = ("")

        Catch Ex As Exception
            Application.LogHandledError(Ex)
            blnAvailibility = False
        End Try
        ' If the lookup throws, blnAvailibility is set to False, so the code is not reported as
        ' available.
        Return blnAvailibility
    End Function
    ''' <summary>
    ''' Sends the chosen option through the same statement the getter uses, as an InputOutput
    ''' parameter; any value the statement writes back is not read here.
    ''' </summary>
    Private Sub SetUserOptionItemCodeAutoGen(ByVal UserOption As Integer)
        Dim aParams(0) As OleDb.OleDbParameter
        aParams(0) = New OleDb.OleDbParameter("@ConfirmGenerate", UserOption)
        aParams(0).Direction = ParameterDirection.InputOutput
        aParams(0).Size = 10
        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomFileItemCodeGenOption"), aParams, True)
    End Sub
    Public Function GetUserOptionItemCodeAutoGen() As Integer
        Dim UserOptionToGenerate As Integer
        Dim aParams(0) As OleDb.OleDbParameter
        aParams(0) = New OleDb.OleDbParameter("@ConfirmGenerate", UserOptionToGenerate)
        aParams(0).Direction = ParameterDirection.InputOutput
        aParams(0).Size = 10
        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomFileItemCodeGenOption"), aParams, True)
        UserOptionToGenerate = aParams(0).Value
        Return UserOptionToGenerate
    End Function
#End Region
#Region "To Insert Files to MANAGER table"
    ''' <summary>
    ''' Does nothing unless ValidateMandatoryField returns True. On a success code it saves diary
    ''' rows and closes the window with DialogResult True; any other code shows an "update failed"
    ''' message and the window stays open.
    ''' </summary>
    Private Sub InsertFileItems()
        Try
            If ValidateMandatoryField() Then
                Dim strStatus As String = String.Empty
                Dim ResultValue As String = String.Empty
                Dim aParams() As OleDb.OleDbParameter

                ' If neither radio button is checked, @OpenClose is sent as an empty string.
                If rbIsFileOpen.IsChecked = True Then
                    strStatus = "O"
                ElseIf rbIsFileClose.IsChecked = True Then
                    strStatus = "C"
                End If


                Dim paramResult As New OleDb.OleDbParameter("@Result", ResultValue)
                Dim paramOutput As New OleDb.OleDbParameter("@NumberValue", 0)
                ' OleDb binds parameters by position, so this order must match the statement's
                ' placeholders. Empty lookups become "", missing dates become DBNull, and an empty
                ' estate becomes "0.0". The two output parameters come last.
                aParams = New OleDb.OleDbParameter() {
                 New OleDb.OleDbParameter("@Number", _number),
                 New OleDb.OleDbParameter("@ItemType", If(lkItemType.EditValue IsNot Nothing, lkItemType.EditValue.ToString().Trim(), "")),
                 New OleDb.OleDbParameter("@ItemCode", txtItemCode.Text.Trim()),
                 New OleDb.OleDbParameter("@ClientCode", txtClientCode.Text.Trim()),
                 New OleDb.OleDbParameter("@MatterCode", If(txtMatterCode.EditValue IsNot Nothing, txtMatterCode.EditValue.ToString().Trim(), "")),
                 New OleDb.OleDbParameter("@Description", txtDescription.Text.Trim()),
                 New OleDb.OleDbParameter("@Location", If(lkLocation.EditValue IsNot Nothing, lkLocation.EditValue.ToString().Trim(), "")),
                 New OleDb.OleDbParameter("@BoxNo", txtBoxNo.Text.Trim()),
                 New OleDb.OleDbParameter("@SearchCode", txtSearchCode.Text.Trim()),
                 New OleDb.OleDbParameter("@FeeEarner", If(lkFeeEarner.EditValue IsNot Nothing, lkFeeEarner.EditValue.ToString().Trim(), "")),
                 New OleDb.OleDbParameter("@EntryDate", If(txtEntryDate.DateTime IsNot Nothing, txtEntryDate.DateTime, DBNull.Value)),
                 New OleDb.OleDbParameter("@DestroyDate", If(txtDestroyDate.DateTime IsNot Nothing, txtDestroyDate.DateTime, DBNull.Value)),
                 New OleDb.OleDbParameter("@Status", "I"), 'It is ALWAYS insert, not for update
                 New OleDb.OleDbParameter("@CloseDate", If(txtCloseDate.DateTime IsNot Nothing, txtCloseDate.DateTime, DBNull.Value)),
                 New OleDb.OleDbParameter("@ClosedFileNo", txtCloseFileNo.Text.Trim()),
                 New OleDb.OleDbParameter("@OpenClose", strStatus),
                 New OleDb.OleDbParameter("@LastActionWho", CurrentUser.msCurrentHandler),
                 New OleDb.OleDbParameter("@DeedsAddress", txtDeedsAddress.Text),
                 New OleDb.OleDbParameter("@DeedsDate", If(txtDeedsDate.DateTime IsNot Nothing, txtDeedsDate.DateTime, DBNull.Value)),
                 New OleDb.OleDbParameter("@IsAccountableReceipt", chkAccountable.EditValue),
                 New OleDb.OleDbParameter("@Comment", txtDeedsComment.Text),
                 New OleDb.OleDbParameter("@Testator", txtWillTestator.Text),
                 New OleDb.OleDbParameter("@TestatorAddress", txtWillTestatorAddress.Text),
                 New OleDb.OleDbParameter("@WillDate", If(txtWillDate.DateTime IsNot Nothing, txtWillDate.DateTime, DBNull.Value)),
                 New OleDb.OleDbParameter("@EstEstate", IIf(txtWillEstate.Text = "", "0.0", txtWillEstate.Text)),
                 New OleDb.OleDbParameter("@Executor1", txtWillExecutor1.Text),
                 New OleDb.OleDbParameter("@Executor2", txtWillExecutor2.Text),
                 New OleDb.OleDbParameter("@Executor3", txtWillExecutor3.Text),
                 New OleDb.OleDbParameter("@Executor4", txtWillExecutor4.Text),
                 New OleDb.OleDbParameter("@Executor1Address", txtWillExecutorAddress1.Text),
                 New OleDb.OleDbParameter("@Executor2Address", txtWillExecutorAddress2.Text),
                 New OleDb.OleDbParameter("@Executor3Address", txtWillExecutorAddress3.Text),
                 New OleDb.OleDbParameter("@Executor4Address", txtWillExecutorAddress4.Text),
                 New OleDb.OleDbParameter("@PropertyOwner", txtDeedsPropertyOwner.Text),
                 New OleDb.OleDbParameter("@NeedsAttention", If(chkNeedsAttention.IsChecked = True, 1, 0)),
                 New OleDb.OleDbParameter("@FromWhoCode", If(cmbFromWhomCode.SelectedIndex >= 0, cmbFromWhomCode.DisplayText, "")),
                 New OleDb.OleDbParameter("@FromWhoName", txtDeedsFromWhomName.Text.ToString()),
                 New OleDb.OleDbParameter("@ToWhoCode", If(cmbToWhomCode.SelectedIndex >= 0, cmbToWhomCode.DisplayText, "")),
                 New OleDb.OleDbParameter("@ToWhoName", txtDeedsToWhomName.Text.ToString()),
                 New OleDb.OleDbParameter("@DueDate", If(txtDueDate.DateTime IsNot Nothing, txtDueDate.DateTime, DBNull.Value)),
                 New OleDb.OleDbParameter("@DeceasedDate", If(txtDeceasedDate.DateTime IsNot Nothing, txtDeceasedDate.DateTime, DBNull.Value)),
                paramResult, paramOutput
                }
                ' Both outputs are only given a direction and size after the array is built; this
                ' must happen before execution for their values to be read back.
                paramResult.Direction = ParameterDirection.Output
                paramResult.Size = 1
                paramOutput.Direction = ParameterDirection.Output
                paramOutput.Size = 1
                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomInsertFileInformation"), aParams, True)
                ResultValue = paramResult.Value
                ' Both 1 and 2 count as success. Any other result, including an empty one, takes
                ' the failure branch.
                If ResultValue = 1 Or ResultValue = 2 Then
                    'need to save/update diary rows
                    StrongRoomFileManager.oFileNumber = paramOutput.Value
                    ' If a diary save throws, control jumps to the Catch below before DialogResult
                    ' is set. The item is already inserted, but the window stays open.
                    If dxgDiary.VisibleRowCount > 0 Then
                        SaveorUpdateDiaryDetails()
                    End If
                    DialogResult = True
                    Me.Close()
                Else
                    ' Builds a single OK button for the failure message.
                    Dim Btns As New List(Of String)
                    Btns.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Call ShowMessage(GetWindow(Me), ResCode.GetResourceString("UpdateFailed"), ResCode.GetResourceString("StrongRoom"), MessageIcons.IconType.Critical, Btns, Nothing, 1)
                End If
            End If

        Catch ex As Exception
            ' Errors are only logged: the user sees no message and the window remains open.
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region

#Region "Diary Row Insert/Update for existing Item"
    Private Sub SaveorUpdateDiaryDetails()
        For VisibleRow As Integer = 0 To dxgDiary.VisibleRowCount - 1
            Dim Rw As DataRowView = CType(dxgDiary.GetRow(VisibleRow), DataRowView)
            Dim ResultValue As String = String.Empty
            Dim paramResult As New OleDb.OleDbParameter("@Result", ResultValue)
            Dim aParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {
               New OleDb.OleDbParameter("@Number", StrongRoomFileManager.oFileNumber),
               New OleDb.OleDbParameter("@Date", Rw("DATE").ToString()),
               New OleDb.OleDbParameter("@Details", Rw("DETAILS").ToString()),
               New OleDb.OleDbParameter("@CompleteDate", If(Rw("COMPLETE").ToString() <> "", Rw("COMPLETE").ToString(), DBNull.Value)),
               New OleDb.OleDbParameter("@RecordId", If(_number = 0, 0, Rw("RECORDID"))), paramResult}
            paramResult.Direction = ParameterDirection.Output
            paramResult.Size = 1
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomInsertDiary"), aParams, True)
        Next
        ' Reached only if every row executed without throwing. An exception leaves dtDiary as it
        ' was and passes up to the caller.
        dtDiary.Clear()
    End Sub
#End Region

#Region "Fill Client Info based on Client Code/Matter Code on TextChanged Event of Textbox"
    Private Sub FetchClientInfobyMatterCode()
        Dim mDt As New DataTable
        Dim aParams(0) As OleDb.OleDbParameter
        aParams(0) = New OleDb.OleDbParameter("@MatterCode", txtClientCode.Text)
        mDt = moKHD.FillDataTable(ResCode.GetSQLStatement("StrongRoomFetchClientProfilebyClientCode"), aParams, True)
        If mDt.Rows.Count > 0 Then
            lblClientName.Content = mDt.Rows(0)("Name").ToString().Trim()
            txtTelephone.Text = mDt.Rows(0)("Tel").ToString().Trim()
            txtFaxNo.Text = mDt.Rows(0)("Fax").ToString().Trim()
            txtEmail.Text = mDt.Rows(0)("email").ToString().Trim()
            txtPrincipal.Text = mDt.Rows(0)("Principal").ToString().Trim()
            txtFeeEarner.Text = mDt.Rows(0)("FE").ToString().Trim()
            txtPPSNo.Text = mDt.Rows(0)("PPSNO").ToString().Trim()
            txtOtherRef.Text = mDt.Rows(0)("OtherRef").ToString().Trim()
            txtOccupation.Text = mDt.Rows(0)("Occupation").ToString().Trim()
            txtIntroducer.Text = mDt.Rows(0)("Introducer").ToString().Trim()
            txtIntroFE.Text = mDt.Rows(0)("IntroFE").ToString().Trim()
            txtNationality.Text = mDt.Rows(0)("Nation").ToString().Trim()
            ' Only a trimmed "Y" checks the box. Any other value, including an empty one, unchecks
            ' it, and the same holds for Inactive below.
            chkIsCorporate.IsChecked = IIf(mDt.Rows(0)("Corporate").ToString().Trim() = "Y", True, False)
            chkInActive.IsChecked = IIf(mDt.Rows(0)("Inactive").ToString().Trim() = "Y", True, False)
            txtClientAddress.Text = mDt.Rows(0)("Address").ToString().Trim()
        End If
    End Sub
#End Region

#Region "Bind Diary Attachment Grid"
    ''' <summary>
    ''' Fetches attachments for the given diary id and binds the returned table directly as the
    ''' grid's source.
    ''' </summary>
    Private Sub DiaryAttachmentgridbind(ByVal id As Integer)
        Dim mDt As New DataTable
        Dim aParams(0) As OleDb.OleDbParameter

        ' Replaces the one-slot array declared above with a new one-parameter array.
        aParams = New OleDb.OleDbParameter() {
         New OleDb.OleDbParameter("@DIARYID", id)}

        mDt = moKHD.FillDataTable(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), aParams, True)
        gvDiaryAttachment.ItemsSource = mDt
    End Sub
#End Region

#Region "Update User Settings"
    ''' <summary>
    ''' Shared, so it can be called without a window instance. Any exception is swallowed without
    ''' logging, and the caller gets no sign of failure.
    ''' </summary>
    Public Shared Sub UpdateUserSettings(ByVal Keyname As String, ByVal Keyvalue As String)
        Try
            Dim aParams(1) As OleDb.OleDbParameter
            aParams(0) = New OleDb.OleDbParameter("@KeyName", Keyname)
            aParams(1) = New OleDb.OleDbParameter("@KeyValue", Keyvalue)
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetSettings"), aParams, True)
        Catch ex As Exception
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Maps a document-type name to its icon by exact match. Any unmatched value, including
    ''' Nothing, gets UnknownIcon.
    ''' </summary>
    Private Shadows Function GetAttachmentImage(ByVal Type As String) As System.Windows.Media.Imaging.BitmapImage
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

    ''' <summary>
    ''' Works in a fixed order: clear the read-only flag on a locked file, stop if it is still in
    ''' use, set the reindexing flag, remove file shares, delete the database rows, then delete the
    ''' file. Each early exit leaves the later steps undone.
    ''' </summary>
    Sub DeleteAttachments(ByVal nTrackReference As Integer, ByVal file_path As String)
        ' code to delete attachments
        Dim aParams(0) As System.Data.OleDb.OleDbParameter

        If KHNetworkSecurity.NetworkSecurity.FileExists(file_path) Then
            If KHNetworkSecurity.NetworkSecurity.FileIsInUse(file_path) Then
                ' Masks the attributes so the test holds whenever ReadOnly is set, whatever other
                ' attribute bits are present.
                If (KHNetworkSecurity.NetworkSecurity.FileGetAttributes(file_path) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                    Try
                        ' Failure to reset attributes is ignored; the in-use check below decides
                        ' whether to go on.
                        KHNetworkSecurity.NetworkSecurity.FileSetAttributes(file_path, IO.FileAttributes.Normal)
                    Catch
                    End Try
                End If
            End If

            ' Checked again after the attribute reset. A file still in use stops the deletion
            ' before any database change.
            If KHNetworkSecurity.NetworkSecurity.FileIsInUse(file_path) Then
                Dim Btns As New List(Of String)
                Btns.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Call ShowMessage(GetWindow(Me), ResCode.GetResourceString("FileDelete", {file_path}), ResCode.GetResourceString("Tasks"), MessageIcons.IconType.Exclamation, Btns, Nothing, 1)
                Exit Sub
            End If
        End If

        ' Called with the statement name and the file path plus "1" as arguments.
        FillDataSetStayConnected("SetReindexingFlag", {file_path, "1"})

        aParams = New System.Data.OleDb.OleDbParameter() {
                New System.Data.OleDb.OleDbParameter("@TRACKREFERENCE", nTrackReference)
        }

        ' Shares are removed before the attachment rows. If that fails, the method shows a message
        ' and returns with the rows and the file untouched.
        If Not FileSharingGlobals.DeleteDiaryAttachmentShares(nTrackReference) Then
            Dim Btns As New List(Of String)
            Btns.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Call ShowMessage(GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageIcons.IconType.Exclamation, Btns, Nothing, 1)
            Exit Sub
        End If

        ' Deletes the attachment rows by track reference.
        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("AADeleteAttachments"), aParams, True)

        ' Existence is checked again, so a file already gone leaves only the database deletion
        ' done.
        If KHNetworkSecurity.NetworkSecurity.FileExists(file_path) Then
            Try
                ' Clears attributes such as ReadOnly before the hard delete; a failure here is
                ' ignored and the delete is still attempted.
                KHNetworkSecurity.NetworkSecurity.FileSetAttributes(file_path, IO.FileAttributes.Normal)
            Catch
            End Try
            KHNetworkSecurity.NetworkSecurity.DeleteFileHard(file_path)
        End If

    End Sub

End Class
