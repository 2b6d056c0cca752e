' Adds case-plan template actions to the open matter's diary and compares two selected
' attachments. Three timers drive the deferred work: whichever tick fires first stops and releases
' all three, then runs one of three paths. The double-click path reads the selected case-plan row
' and the action-type lookup, the drag-drop path uses the stored oTemplateRow, and the third path
' adds from the template preview. Both insertion paths share the Template* properties: they open
' link-category items instead of inserting, offer to change the matter's work type, insert through
' InsertActionFromCasePlan and refresh the diary grid, and ClearTemplateActionVariables empties
' that shared state afterwards. The attachment grid's selection decides which compare buttons
' show, and each compare button pastes its result file back into the action as an attachment.
Imports System.IO
Imports System.Windows
Imports DevExpress.XtraScheduler
Imports KHCommonControls
Imports KHSkins
Imports EvlavelData

Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Filled from the action-type lookup's display text on double-click and shown in the work-type
    ''' change prompt; ClearTemplateActionVariables empties it.
    ''' </summary>
    Public Property TemplateWorkCodeDescription As String
    ''' <summary>
    ''' Category letter copied from the template row's ACTIONCATEGORY; "E" selects the email
    ''' handling in the double-click path, compared after ToUpper so "e" also matches.
    ''' </summary>
    Public Property TemplateActionCategory As String

    ''' <summary>
    ''' Template row consumed by the drag-drop timer tick; while it is Nothing, that tick only stops
    ''' the timers.
    ''' </summary>
    Private Property oTemplateRow As DataRow


    ''' <summary>
    ''' Runs the deferred double-click on a case-plan item. Every early exit calls
    ''' ClearTemplateActionVariables, so template state from this attempt never carries into the
    ''' next drag or double-click.
    ''' </summary>
    Private Sub mdtDoCasePlanDoubleClick_Tick(sender As Object, e As EventArgs) Handles mdtDoCasePlanDoubleClick.Tick
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)

        ' Stopping and nulling all three timers means whichever fires first cancels the others;
        ' assigning Nothing to a WithEvents field also detaches its Handles subscription, so this
        ' tick cannot repeat.
        If mdtAddToCaseFromTemplatePreview IsNot Nothing Then
            mdtAddToCaseFromTemplatePreview.Stop()
            mdtAddToCaseFromTemplatePreview.Enabled = False
            mdtAddToCaseFromTemplatePreview = Nothing
        End If

        If mdtDoCasePlanDoubleClick IsNot Nothing Then
            mdtDoCasePlanDoubleClick.Stop()
            mdtDoCasePlanDoubleClick.Enabled = False
            mdtDoCasePlanDoubleClick = Nothing
        End If

        If mdtDoCasePlanDragDrop IsNot Nothing Then
            mdtDoCasePlanDragDrop.Stop()
            mdtDoCasePlanDragDrop.Enabled = False
            mdtDoCasePlanDragDrop = Nothing
        End If

        ' Always reset the TemWorkCode and its Description at the beginning.
        TemplateWorkCode = ""
        TemplateWorkCodeDescription = ""

        ' The work code comes from the action-type lookup, not from the template row; if the
        ' lookup has no value it stays empty and the check further down stops with a warning.
        If lkActionTypes.EditValue IsNot Nothing Then _
            TemplateWorkCode = lkActionTypes.EditValue.ToString.Trim()


        If lkActionTypes.DisplayText IsNot Nothing Then _
            TemplateWorkCodeDescription = lkActionTypes.DisplayText.ToString.Trim()


        Try
            ' Checks which are written to handle the case where they double click and 
            ' then open another case via another tab


            ' ignore if current matter is closed.
            If Globals.oMainWindow.moCurrentMatter.Closed Then
                ClearTemplateActionVariables()
                Exit Sub
            End If

            ' ignore if there is no item selected
            If lstCasePlanActionList.SelectedIndex = -1 Then
                ClearTemplateActionVariables()
                Exit Sub
            End If

            ' ignore if no text in the selected item
            If lstCasePlanActionList.EditValue = "" Then
                ClearTemplateActionVariables()
                Exit Sub
            End If

            ' get data row for item selected in the case plan
            Dim oRowView As DataRowView = lstCasePlanActionList.SelectedItems.Item(0)

            ' if nothing exists return
            If oRowView Is Nothing Then
                ClearTemplateActionVariables()
                Exit Sub
            End If

            ' get the data row 
            Dim oRow As DataRow = oRowView.Row

            ' if nothing return
            If oRow Is Nothing Then
                ClearTemplateActionVariables()
                Exit Sub
            End If

            ' ok so far so good, let's get the the template details
            ' set up variables
            TemplateActionCode = oRow.Item("ACTIONCODE").ToString()
            ' ToString turns a DBNull category into an empty string, which takes neither the "E"
            ' email branch here nor the "L" link branch in ProcessLinkCategory.
            TemplateActionCategory = oRow.Item("ACTIONCATEGORY").ToString()


            ' oh, you are kidding, what no work code?
            If TemplateWorkCode = "" Then

                Dim buttonlist As New List(Of String)
                buttonlist.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectActionType"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Exclamation, buttonlist, Nothing, 1)
                ClearTemplateActionVariables()
                Exit Sub

            End If

            ' does the item add an attachment?
            ' if it does, we don't add the action so just fire windows associated with 
            ' the path
            If ProcessLinkCategory(oRow) = True Then
                ClearTemplateActionVariables()
                Exit Sub
            End If

            ' check the matter's work type
            If CheckWorkType(TemplateWorkCode) = "FALSE" Then

                ' need to change work type
                UpdateWorkType(TemplateWorkCode, TemplateWorkCodeDescription)

            End If

            ' bActionisanEmail becomes True only for an "E" action whose template has no documents
            ' (HasTemplateDocuments not 1) but does have emails (HasTemplateEmails = 1); in that
            ' case no diary action is inserted here and iNewActionID stays 0.
            Dim bActionisanEmail As Boolean = False
            Dim iNewActionID As Integer = 0

            ' Template Workflow actions 
            ' It could be an E type which is basically an internal email ( STYP=6)
            ' let's check if there are templates ( Email Template ) associated with the 
            ' template and open them up.
            If TemplateActionCategory.ToUpper = "E" AndAlso DBCode.ExecuteScalarStayConnected("HasTemplateDocuments", {TemplateActionCode}) <> 1 AndAlso DBCode.ExecuteScalarStayConnected("HasTemplateEmails", {TemplateActionCode}) = 1 Then
                bActionisanEmail = True
            End If


            If Not bActionisanEmail Then

                ' The insert runs before document generation so GenerateDoc and Updatedelegation
                ' receive the new ID; it also sets _AssignFE from the statement's output
                ' parameter.
                iNewActionID = InsertActionFromCasePlan(oRow)

                ' _AssignFE holds the @RESULT output text; "NullDel" and "NullSec" each show an
                ' information message and any other value shows nothing. The inserted action is
                ' kept either way.
                If _AssignFE = "NullDel" Then

                    Dim btnString As New List(Of String)
                    btnString.Add(KHSkin.GetResourceString("OkButton"))

                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DelegateEmptyMsg", Globals.CaseLabel), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Information, btnString, Nothing, 1)
                End If
                If _AssignFE = "NullSec" Then
                    Dim btnString As New List(Of String)
                    btnString.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SecretaryEmptyMsg", Globals.CaseLabel), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Information, btnString, Nothing, 1)
                End If

                Dim bLeaveDocumentsOpen As Boolean = False

                ' Only when GenerateDoc returns True is delegation updated and bLeaveDocumentsOpen
                ' considered.
                If Not String.IsNullOrEmpty(Convert.ToString(iNewActionID)) AndAlso Globals.GenerateDoc(iNewActionID, CurrentUser.msCurrentHandler, Window.GetWindow(Me)) Then
                    Updatedelegation(iNewActionID)
                    ' bLeaveDocumentsOpen becomes True only when the .NET generator is inactive
                    ' and the LeaveDocumentsOpenOnGenerate setting reads False, which is also its
                    ' default here.
                    If Not Globals.DotNetDocumentGeneratorActive AndAlso Not CommonMethods.GetSystemSettingsBool("LeaveDocumentsOpenOnGenerate", False) Then bLeaveDocumentsOpen = True
                End If

                ' Reload the Case Diary grid to reflect the new diary item
                If Not Globals.DoNotReloadGrids Then
                    ' With reloading allowed the whole diary is refetched; otherwise only the new
                    ' action is fetched and pushed to the top of the existing items source.
                    FetchDiaryAction(CaseDiaryRetrievalMode.Interactive)
                Else
                    moDiaryItemsSource.AddToTop(GetSingleAction(iNewActionID))
                End If

                ' Runs after the grid update so the new row is present to select.
                SelectDiaryItem(iNewActionID)

                ' make sure the selected attachments window is for this 
                ' newly created action
                If bLeaveDocumentsOpen Then DiaryAttachmentgridbind(iNewActionID, -1)

            End If

            ' Runs for every "E" action, inserted or not; on the email-only branch it receives 0
            ' because no action was inserted above.
            If TemplateActionCategory.ToUpper = "E" Then
                ProcessTemplateEmails(iNewActionID)
            End If

        Catch ex As Exception
            ' Any failure is logged without a message, and execution still falls through to the
            ' final ClearTemplateActionVariables.
            Application.LogHandledError(ex)

        End Try


        ' clear the variables
        ClearTemplateActionVariables()

    End Sub


    ''' <summary>
    ''' copy from common methods, changed to return true or false
    ''' </summary>
    ''' <param name="oRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ProcessLinkCategory(ByVal oRow As DataRow) As Boolean
        ' Returns True for every "L" row, even when opening fails, so callers skip inserting an
        ' action; any other category returns False with no side effect.
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)

        If UCase(Convert.ToString(oRow.Item("ACTIONCATEGORY")).Trim) = "L" Then

            Try
                ' The target is the text between the first "[" and the first "]" in DESCRIPTION.
                ' Example: "See [abc]" has "]" at index 8 and "[" at 4, so the length is 4, and
                ' Mid from 1-based position 6 for 3 characters yields "abc".
                Const strStartTagDeliminator As String = "["
                Const strEndTagDeliminator As String = "]"
                Dim strValue As String = Convert.ToString(oRow.Item("DESCRIPTION"))
                ' Despite its name, iStartTag holds the index of the closing "]".
                Dim iStartTag As Long = CType(strValue.IndexOf(strEndTagDeliminator), Long)
                Dim iSubStringLen As Long = iStartTag - (CType(strValue.IndexOf(strStartTagDeliminator), Long))

                strValue = Mid(strValue, strValue.IndexOf(strStartTagDeliminator) + 2, CType(iSubStringLen - 1, Integer))
                ' Process.Start with a bare path opens it with the file's associated application.
                Process.Start(strValue)

            Catch ex As Exception
                ' When DESCRIPTION has no "]", the length passed to Mid is negative and it throws;
                ' that error, or one from Process.Start, is logged and its message shown to the
                ' user.
                Application.LogHandledError(ex)
                Dim btnString As New List(Of String)
                btnString.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Exclamation, btnString, Nothing, 1)

            End Try

            Return True

        Else
            Return False

        End If


    End Function

    ''' <summary>
    ''' Checks whether the work type on the matter is the same as the work type on the action.
    ''' </summary>
    ''' <param name="sWorkCode">Work type from action to check if the same as the matter.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckWorkType(ByVal sWorkCode As String) As String
        ' A null or empty code becomes "" and is trimmed before being bound as @code together with
        ' the current matter code.
        If String.IsNullOrEmpty(sWorkCode) Then sWorkCode = ""
        sWorkCode = sWorkCode.Trim

        Dim oParams(1) As OleDb.OleDbParameter
        oParams(0) = New OleDb.OleDbParameter("@code", sWorkCode)
        oParams(1) = New OleDb.OleDbParameter("@mattercode", Globals.oMainWindow.moCurrentMatter.MatterCode)
        Dim sCheckValue As String = ""

        Try
            ' The result is uppercased so callers can compare it exactly with "FALSE". A Nothing
            ' scalar makes ToString throw, and the Catch maps that, like any database error, to
            ' "FALSE", so callers then offer the work-type change.
            sCheckValue = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DiaryCheckWorkType"), oParams, True).ToString.ToUpper
        Catch
            sCheckValue = "FALSE"
        End Try

        Return sCheckValue
    End Function

    ''' <summary>
    ''' Asks whether to switch the matter's work type to sEditValue, naming sDisplayValue in the
    ''' prompt, and writes the change only when ShowMessage returns 1; any other result leaves the
    ''' matter unchanged, and the caller still inserts the action.
    ''' </summary>
    Private Sub UpdateWorkType(ByVal sEditValue As String, ByVal sDisplayValue As String)
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)

        ' need to change work type
        Dim btnString As New List(Of String)
        btnString.Add(KHSkin.GetResourceString("YesButton"))
        btnString.Add(KHSkin.GetResourceString("NoButton"))

        Dim oResult As Integer
        oResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ChangeDefaultCasePlan", sDisplayValue, Globals.CaseLabel), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Exclamation, btnString, Nothing, 1)

        If oResult = 1 Then

            Dim oParams(1) As OleDb.OleDbParameter
            oParams(0) = New OleDb.OleDbParameter("@code", sEditValue)
            oParams(1) = New OleDb.OleDbParameter("@mattercode", Globals.oMainWindow.moCurrentMatter.MatterCode)

            ' update work / matter type table
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DiaryUpdateMatterWorkType"), oParams, True)

        End If
    End Sub

    ''' <summary>
    ''' Inserts one diary action for the current matter from the template row and returns the new
    ''' action ID taken from the statement's scalar result.
    ''' </summary>
    Private Function InsertActionFromCasePlan(ByVal oRow As DataRow) As Integer
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)

        ' Output parameter sized to 20 characters; after execution its text is copied to _AssignFE
        ' for the callers' "NullDel" and "NullSec" checks.
        Dim oNEWDIARYIDParam As New OleDb.OleDbParameter("@RESULT", "")
        oNEWDIARYIDParam.Size = 20
        oNEWDIARYIDParam.Direction = ParameterDirection.Output

        ' OleDb binds parameters by position, so these fifteen entries must stay in the order of
        ' the placeholders in CaseDiaryInsertAction.
        Dim oParams(14) As OleDb.OleDbParameter
        oParams(0) = New OleDb.OleDbParameter("@CASECODE", Globals.oMainWindow.moCurrentMatter.MatterCode)
        oParams(1) = New OleDb.OleDbParameter("@ActionCode", TemplateActionCode)
        oParams(2) = New OleDb.OleDbParameter("@ACTIONSTATUS", Convert.ToString(oRow("STATUS")))
        oParams(3) = New OleDb.OleDbParameter("@ACTIONTYPE", Convert.ToString(oRow("ACTIONCATEGORY")))
        oParams(4) = New OleDb.OleDbParameter("@PROCESSTYPE", Convert.ToString(oRow("PROCESSTYPE")))
        oParams(5) = New OleDb.OleDbParameter("@TEXT1", Convert.ToString(oRow("DESCRIPTION")))
        ' TEXT2 is always sent as a database null.
        oParams(6) = New OleDb.OleDbParameter("@TEXT2", DBNull.Value)
        oParams(7) = New OleDb.OleDbParameter("@PRIORITY", Convert.ToString(oRow("PRIORITY")))
        oParams(8) = New OleDb.OleDbParameter("@HIGHLIGHTED", Convert.ToString(oRow("HIGHLIGHTED")))
        oParams(9) = New OleDb.OleDbParameter("@MILESTEONETYPE", Convert.ToString(oRow("MILESTONETYPE")))
        ' The handler and team come from the current user, not the template row.
        oParams(10) = New OleDb.OleDbParameter("@FNCODE", CurrentUser.msCurrentHandler)
        oParams(11) = New OleDb.OleDbParameter("@TEAMCODE", CurrentUser.msCurrentHandlerTeam)
        oParams(12) = New OleDb.OleDbParameter("@FLAG", oRow("Flag"))
        ' Local client time sent as text in yyyyMMdd HH:mm:ss form.
        oParams(13) = New OleDb.OleDbParameter("@LOCALNOW", DateTime.Now.ToString("yyyyMMdd HH:mm:ss"))
        oParams(14) = oNEWDIARYIDParam


        ' If the scalar cannot convert to Integer, CInt throws into the caller's Catch.
        Dim iNewActionID As Integer = CInt(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseDiaryInsertAction"), oParams, True))
        _AssignFE = CStr(oNEWDIARYIDParam.Value)

        Return iNewActionID


    End Function

    ' Added to ensure that all variables'
    ' associated with the drag and drop are cleared out'
    Private Sub ClearTemplateActionVariables()
        ' Called on every exit path of the double-click tick and after the drag-drop insert;
        ' clearing oTemplateRow too means a later drag-drop tick finds nothing to insert.
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)

        TemplateActionCode = String.Empty
        TemplateWorkCode = String.Empty
        TemplateWorkCodeDescription = String.Empty
        TemplateActionCategory = String.Empty

        oTemplateRow = Nothing

    End Sub

    ''' <summary>
    ''' Performs the same three-timer shutdown as the other ticks, then hands off to
    ''' AddtoCasefromTemplatePreview with no template checks of its own.
    ''' </summary>
    Private Sub mdtAddToCaseFromTemplatePreview_Tick(sender As Object, e As EventArgs) Handles mdtAddToCaseFromTemplatePreview.Tick
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)


        If mdtAddToCaseFromTemplatePreview IsNot Nothing Then
            mdtAddToCaseFromTemplatePreview.Stop()
            mdtAddToCaseFromTemplatePreview.Enabled = False
            mdtAddToCaseFromTemplatePreview = Nothing
        End If

        If mdtDoCasePlanDoubleClick IsNot Nothing Then
            mdtDoCasePlanDoubleClick.Stop()
            mdtDoCasePlanDoubleClick.Enabled = False
            mdtDoCasePlanDoubleClick = Nothing
        End If

        If mdtDoCasePlanDragDrop IsNot Nothing Then
            mdtDoCasePlanDragDrop.Stop()
            mdtDoCasePlanDragDrop.Enabled = False
            mdtDoCasePlanDragDrop = Nothing
        End If

        AddtoCasefromTemplatePreview()

    End Sub

    ''' <summary>
    ''' Unlike the double-click tick, this path does not re-read the lookup, require a work code,
    ''' take the email branch or generate documents; it relies on oTemplateRow and the template
    ''' properties being set before the tick.
    ''' </summary>
    Private Sub mdtDoCasePlanDragDrop_Tick(sender As Object, e As EventArgs) Handles mdtDoCasePlanDragDrop.Tick
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)
        Dim iNewActionId As Integer

        If mdtAddToCaseFromTemplatePreview IsNot Nothing Then
            mdtAddToCaseFromTemplatePreview.Stop()
            mdtAddToCaseFromTemplatePreview.Enabled = False
            mdtAddToCaseFromTemplatePreview = Nothing
        End If

        If mdtDoCasePlanDoubleClick IsNot Nothing Then
            mdtDoCasePlanDoubleClick.Stop()
            mdtDoCasePlanDoubleClick.Enabled = False
            mdtDoCasePlanDoubleClick = Nothing
        End If

        If mdtDoCasePlanDragDrop IsNot Nothing Then
            mdtDoCasePlanDragDrop.Stop()
            mdtDoCasePlanDragDrop.Enabled = False
            mdtDoCasePlanDragDrop = Nothing
        End If

        ' With no stored row nothing runs, and ClearTemplateActionVariables is not called.
        If oTemplateRow IsNot Nothing Then
            Try


                If ProcessLinkCategory(oTemplateRow) = True Then
                    ClearTemplateActionVariables()
                    Exit Sub
                End If


                ' An empty TemplateWorkCode is still passed; CheckWorkType turns it into "" before
                ' querying.
                If CheckWorkType(TemplateWorkCode) = "FALSE" Then

                    ' need to change work type
                    UpdateWorkType(TemplateWorkCode, TemplateWorkCodeDescription)

                End If



                iNewActionId = InsertActionFromCasePlan(oTemplateRow)

                If _AssignFE = "NullDel" Then

                    Dim btnString As New List(Of String)
                    btnString.Add(KHSkin.GetResourceString("OkButton"))

                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DelegateEmptyMsg", Globals.CaseLabel), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Information, btnString, Nothing, 1)
                End If
                If _AssignFE = "NullSec" Then
                    Dim btnString As New List(Of String)
                    btnString.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SecretaryEmptyMsg", Globals.CaseLabel), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Information, btnString, Nothing, 1)
                End If

                ' Reload the Case Diary grid to reflect the new diary item
                If Not Globals.DoNotReloadGrids Then
                    FetchDiaryAction(CaseDiaryRetrievalMode.Interactive)
                Else
                    moDiaryItemsSource.AddToTop(GetSingleAction(iNewActionId))
                End If
                ' Runs after the grid update so the new row can be found and selected.
                SelectDiaryItem(iNewActionId)

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

            ' clear variables
            ClearTemplateActionVariables()
        End If
    End Sub

    ''' <summary>
    ''' Records the tick counts of the last two selection changes; ticks are 100-nanosecond units,
    ''' so the two fields give the interval between consecutive changes.
    ''' </summary>
    Private Sub lstCasePlanActionList_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lstCasePlanActionList.SelectedIndexChanged
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)

        mdatSecondLastCasePlanItemChange = mdatLastCasePlanItemChange
        mdatLastCasePlanItemChange = Date.Now.Ticks

    End Sub

    Private Sub btnClientWarningMessageOk_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub btnClientWarningMessageIgnore_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub dxgAttachments_SelectionChanged(sender As System.Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles dxgAttachments.SelectionChanged
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)


        ' All three compare buttons start hidden, so any selection other than two supported files
        ' leaves them hidden.
        bAttachmentCWL.Visibility = Visibility.Collapsed
        bAttachmentCWS.Visibility = Visibility.Collapsed
        bAttachmentCWW.Visibility = Visibility.Collapsed

        ' Exactly two selected rows are required; a selection of one or three rows keeps every
        ' button hidden.
        If dxgAttachments.SelectedItems IsNot Nothing AndAlso dxgAttachments.SelectedItems.Count = 2 Then

            Dim sLeftExt As String = ""     ' first selected item
            Dim sRightExt As String = ""    ' second selected item

            Dim oDRSelected As DataRow = Nothing

            Try
                ' A selected item that is not a DataRowView makes the cast throw; the error is
                ' swallowed and the extension stays "", which fails validation below.
                oDRSelected = DirectCast(dxgAttachments.SelectedItems(0), DataRowView).Row
            Catch
            End Try

            If oDRSelected IsNot Nothing Then
                ' The extension is the text after the last ".", uppercased: "Letter.v2.docx" gives
                ' "DOCX", and a path with no dot gives "".
                sLeftExt = oDRSelected("FILEPATH").ToString.Trim

                If sLeftExt.LastIndexOf(".") < 0 Then
                    sLeftExt = ""
                Else
                    sLeftExt = sLeftExt.Substring(sLeftExt.LastIndexOf(".") + 1).ToUpper
                End If
            End If

            Dim oDRSelectedRight As DataRow = Nothing

            Try
                oDRSelectedRight = DirectCast(dxgAttachments.SelectedItems(1), DataRowView).Row
            Catch
            End Try

            If oDRSelectedRight IsNot Nothing Then
                sRightExt = oDRSelectedRight("FILEPATH").ToString.Trim

                If sRightExt.LastIndexOf(".") < 0 Then
                    sRightExt = ""
                Else
                    sRightExt = sRightExt.Substring(sRightExt.LastIndexOf(".") + 1).ToUpper
                End If

            End If

            Dim bIsValid As Boolean = True

            ' Both extensions must be DOC, DOCX, RTF, TXT or ODT; one unsupported file hides all
            ' buttons.
            Select Case sLeftExt
                Case "DOC", "DOCX", "RTF", "TXT", "ODT"
                    ' go on
                Case Else
                    bIsValid = False
            End Select

            Select Case sRightExt
                Case "DOC", "DOCX", "RTF", "TXT", "ODT"
                    ' go on
                Case Else
                    bIsValid = False
            End Select

            If bIsValid Then

                ' bAttachmentCWW shows in both branches and bAttachmentCWL under the same flag
                ' test in each, while bAttachmentCWS shows only when this string is non-empty.
                If DocumentProcessor.WorkShareExe = "" Then

                    bAttachmentCWW.Visibility = Visibility.Visible
                    If DocumentProcessor.HasLitera Then
                        bAttachmentCWL.Visibility = Visibility.Visible
                    End If

                Else
                    If DocumentProcessor.HasLitera Then bAttachmentCWL.Visibility = Visibility.Visible

                    bAttachmentCWS.Visibility = Visibility.Visible
                    bAttachmentCWW.Visibility = Visibility.Visible
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Compares the two selected attachments, treating the first selected row as the new document
    ''' and the second as the original, and attaches the comparison's output file to the action.
    ''' </summary>
    Private Sub bAttachmentCWS_Click(sender As System.Object, e As RoutedEventArgs) Handles bAttachmentCWS.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)

        BusyOrNot.SetBusy()

        ' The comparison writes its output under this new temporary folder.
        Dim sTempFolder As String = Globals.CreateATempFolder(True)

        Dim oRowRecord As DataRow = Nothing
        Dim oRowNeworOriginal As DataRow = Nothing

        If dxgAttachments.SelectedItems IsNot Nothing AndAlso dxgAttachments.SelectedItems.Count = 2 Then
            oRowRecord = DirectCast(dxgAttachments.SelectedItems(0), DataRowView).Row
            oRowNeworOriginal = DirectCast(dxgAttachments.SelectedItems(1), DataRowView).Row

            Dim sLeftExt As String = oRowRecord("FILEPATH").ToString.Trim

            If sLeftExt.LastIndexOf(".") < 0 Then
                sLeftExt = ""
            Else
                sLeftExt = sLeftExt.Substring(sLeftExt.LastIndexOf(".") + 1).ToUpper
            End If


            Dim sRightExt As String = oRowNeworOriginal("FILEPATH").ToString.Trim

            If sRightExt.LastIndexOf(".") < 0 Then
                sRightExt = ""
            Else
                sRightExt = sRightExt.Substring(sRightExt.LastIndexOf(".") + 1).ToUpper
            End If

            ' Uses the same supported-extension list as the selection handler; if either file
            ' fails the check, nothing is compared or attached.
            If (sLeftExt = "DOC" OrElse sLeftExt = "DOCX" OrElse sLeftExt = "RTF" OrElse sLeftExt = "TXT" OrElse sLeftExt = "ODT") Then


                If (sRightExt = "DOC" OrElse sRightExt = "DOCX" OrElse sRightExt = "RTF" OrElse sRightExt = "TXT" OrElse sRightExt = "ODT") Then
                    Dim oNewItem As New NSDocItem
                    Dim oOriginalItem As New NSDocItem
                    Dim sCompareResult As String

                    ' CStr and CInt throw on DBNull values, and no Catch in this handler covers
                    ' these reads.
                    oNewItem.IMDocID = CStr(oRowRecord("IMDocID"))
                    oNewItem.FilePath = CStr(oRowRecord("FILEPATH"))
                    oNewItem.Type = oRowRecord("TYPE").ToString.Trim.ToUpper
                    oNewItem.DocumentName = CStr(oRowRecord("DOCUMENT"))
                    oNewItem.TrackReference = CInt(oRowRecord("TRACKREFERENCE"))

                    oOriginalItem.IMDocID = CStr(oRowNeworOriginal("IMDocID"))
                    oOriginalItem.FilePath = CStr(oRowNeworOriginal("FILEPATH"))
                    oOriginalItem.Type = oRowNeworOriginal("TYPE").ToString.Trim.ToUpper
                    oOriginalItem.DocumentName = CStr(oRowNeworOriginal("DOCUMENT"))
                    oOriginalItem.TrackReference = CInt(oRowNeworOriginal("TRACKREFERENCE"))


                    sCompareResult = DocumentProcessor.CompareWorksharewithReturn(oNewItem, oOriginalItem, sTempFolder, Window.GetWindow(Me))

                    ' A result is attached only when a non-empty path comes back and that file
                    ' exists.
                    If sCompareResult <> "" AndAlso KHNetworkSecurity.NetworkSecurity.FileExists(sCompareResult) Then

                        ' so if the dataobject's (1st element after the constructor) format DataFormats.FileDrop 
                        ' and the data itself is a file drop list, then it drops it as an attachment
                        Dim saCompare(0) As String
                        saCompare(0) = sCompareResult
                        Dim doCompare As New System.Windows.DataObject(DataFormats.FileDrop, saCompare)

                        DoPasteDocsToAction(doCompare)


                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches bAttachmentCWS_Click step for step except for the DocumentProcessor compare method
    ''' it calls, so a change to the checks in one handler needs the same change in the other.
    ''' </summary>
    Private Sub bAttachmentCWW_Click(sender As System.Object, e As RoutedEventArgs) Handles bAttachmentCWW.Click
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod.Name, Nothing)

        BusyOrNot.SetBusy()

        Dim sTempFolder As String = Globals.CreateATempFolder(True)

        Dim oRowRecord As DataRow = Nothing
        Dim oRowNeworOriginal As DataRow = Nothing

        If dxgAttachments.SelectedItems IsNot Nothing AndAlso dxgAttachments.SelectedItems.Count = 2 Then
            oRowRecord = DirectCast(dxgAttachments.SelectedItems(0), DataRowView).Row
            oRowNeworOriginal = DirectCast(dxgAttachments.SelectedItems(1), DataRowView).Row

            Dim sLeftExt As String = oRowRecord("FILEPATH").ToString.Trim

            If sLeftExt.LastIndexOf(".") < 0 Then
                sLeftExt = ""
            Else
                sLeftExt = sLeftExt.Substring(sLeftExt.LastIndexOf(".") + 1).ToUpper
            End If


            Dim sRightExt As String = oRowNeworOriginal("FILEPATH").ToString.Trim

            If sRightExt.LastIndexOf(".") < 0 Then
                sRightExt = ""
            Else
                sRightExt = sRightExt.Substring(sRightExt.LastIndexOf(".") + 1).ToUpper
            End If

            If (sLeftExt = "DOC" OrElse sLeftExt = "DOCX" OrElse sLeftExt = "RTF" OrElse sLeftExt = "TXT" OrElse sLeftExt = "ODT") Then


                If (sRightExt = "DOC" OrElse sRightExt = "DOCX" OrElse sRightExt = "RTF" OrElse sRightExt = "TXT" OrElse sRightExt = "ODT") Then
                    Dim oNewItem As New NSDocItem
                    Dim oOriginalItem As New NSDocItem
                    Dim sCompareResult As String

                    oNewItem.IMDocID = CStr(oRowRecord("IMDocID"))
                    oNewItem.FilePath = CStr(oRowRecord("FILEPATH"))
                    oNewItem.Type = oRowRecord("TYPE").ToString.Trim.ToUpper
                    oNewItem.DocumentName = CStr(oRowRecord("DOCUMENT"))
                    oNewItem.TrackReference = CInt(oRowRecord("TRACKREFERENCE"))

                    oOriginalItem.IMDocID = CStr(oRowNeworOriginal("IMDocID"))
                    oOriginalItem.FilePath = CStr(oRowNeworOriginal("FILEPATH"))
                    oOriginalItem.Type = oRowNeworOriginal("TYPE").ToString.Trim.ToUpper
                    oOriginalItem.DocumentName = CStr(oRowNeworOriginal("DOCUMENT"))
                    oOriginalItem.TrackReference = CInt(oRowNeworOriginal("TRACKREFERENCE"))


                    sCompareResult = DocumentProcessor.CompareWordwithReturn(oNewItem, oOriginalItem, sTempFolder, Window.GetWindow(Me))

                    If sCompareResult <> "" AndAlso KHNetworkSecurity.NetworkSecurity.FileExists(sCompareResult) Then

                        ' so if the dataobject's (1st element after the constructor) format DataFormats.FileDrop 
                        ' and the data itself is a file drop list, then it drops it as an attachment
                        Dim saCompare(0) As String
                        saCompare(0) = sCompareResult
                        Dim doCompare As New System.Windows.DataObject(DataFormats.FileDrop, saCompare)

                        DoPasteDocsToAction(doCompare)

                    End If

                End If
            End If
        End If
    End Sub
End Class
