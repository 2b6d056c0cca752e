' Backs the client-vetting tab: it fills the form-layout combo for the current client, saves a
' dynamic field when one of several editor types loses focus, and finds rows in the
' other-case-details grid by field name. When a diary action is picked, it either opens the
' action's first attachment or opens the action for editing, depending on an app-wide setting and
' two per-handler user settings that it may create or update along the way. Adding an ID creates a
' task action, then either opens the ID-code popup or deletes the new action and its shares. The
' database helper moKHD, the action id _ActionID, the shared document processor and the shared
' task result object are fields used across these methods. AddDiary passes the _ActionID that Add
' stores and then replaces it with the id the database returns.
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Grid
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports KHNetworkSecurity
Imports System.Security
Imports DevExpress.Xpf.Grid.LookUp
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports KHSkins
Imports KHCommonControls

Partial Public Class KnowYourClientTab
    Inherits UserControl
    Implements ICenterForm
#Region "Variables"

#End Region

#Region "Manage UDF Form"

    ''' <summary>
    ''' Fills CmbUDFForm with the client's forms for the "KYC" page and adds one extra entry, then
    ''' selects the handler's saved default for this client. Any exception is logged and swallowed,
    ''' so the combo can be left half loaded. OleDb binds parameters by position, so the order of
    ''' each array must match the statement's parameters.
    ''' </summary>
    Public Sub LoadUDFFormDropDown()
        Try
            Dim aParam() As OleDbParameter
            aParam = New OleDbParameter(1) {}
            aParam(0) = New OleDbParameter("@ClientCode", oMainWindow.moCurrentMatter.ClientCode)
            aParam(1) = New OleDbParameter("@PAGES", "KYC")

            Dim oDret As DataTable
            oDret = New DataTable
            ' The query result replaces the empty table created above, so that table is never
            ' used.
            oDret = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetClientUDFFormDetails"), aParam)
            ' The extra row with FormID 0 gives every client a fallback entry, even one with no
            ' forms. The selection logic below relies on it when no usable default exists.
            Dim dr As DataRow = oDret.NewRow()
            dr("FormID") = 0
            dr("FormName") = "(Default View)"
            oDret.Rows.Add(dr)
            oDret.DefaultView.Sort = "FormName ASC"


            ' Clearing ItemsSource first detaches the previous list before the freshly loaded
            ' table is bound.
            CmbUDFForm.ItemsSource = Nothing
            CmbUDFForm.ItemsSource = oDret.DefaultView.Table

            'Get Default UDFForm for the handler based on Client
            Dim param() As OleDb.OleDbParameter
            param = New System.Data.OleDb.OleDbParameter(1) {}
            param(0) = New OleDb.OleDbParameter("@HANLDER", CurrentUser.msCurrentHandler)
            param(1) = New OleDb.OleDbParameter("@CLIENTCODE", oMainWindow.moCurrentMatter.ClientCode)

            Dim oDefaultFormID As Integer = 0
            ' A result of -1 means the handler has no default for this client, and the default
            ' view is selected. Any other id is tried first. For example, 7 is kept only if the
            ' combo holds an item with FormID 7, otherwise Text stays empty and the selection
            ' drops back to 0.
            oDefaultFormID = moKHD.ExecuteScalar(GetSQLStatement("GetClientUDFFormforHandler"), param, True)
            If oDefaultFormID <> -1 Then
                ' EditValue is cleared before it is set, so the Text check below reflects only the
                ' new value.
                CmbUDFForm.EditValue = Nothing
                CmbUDFForm.EditValue = oDefaultFormID
                ' An empty Text after the assignment means no loaded item matched the returned id.
                ' That case, and an explicit 0, both fall back to the extra entry.
                If oDefaultFormID = 0 Or CmbUDFForm.Text = "" Then
                    CmbUDFForm.EditValue = 0
                End If
            Else
                CmbUDFForm.EditValue = 0
            End If
            ' These assignments only drop local references; the combo still holds the table.
            oDret = Nothing
            aParam = Nothing
            oDret = Nothing
            dr = Nothing

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shared lost-focus handler for the dynamic field editors. It gets the control's Name by
    ''' matching the sender's exact runtime type name, so a subclass or any unlisted type matches no
    ''' branch. In that case SaveDynamicValue still runs, with an empty name.
    ''' </summary>
    Private Sub LostFocus_text(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sName As String = ""
        If sender.GetType.FullName = "DevExpress.Xpf.Editors.TextEdit" Then
            sName = CType(sender, DevExpress.Xpf.Editors.TextEdit).Name
        ElseIf sender.GetType.FullName = "DorreRa.DatePicker" Then
            sName = CType(sender, KHCommonControls.DatePicker).Name
        ElseIf sender.GetType.FullName = "System.Windows.Controls.RadioButton" Then
            sName = CType(sender, RadioButton).Name
        ElseIf sender.GetType.FullName = "System.Windows.Controls.CheckBox" Then
            sName = CType(sender, CheckBox).Name
        ElseIf sender.GetType.FullName = "DevExpress.Xpf.Grid.LookUp.LookUpEdit" Then
            sName = CType(sender, DevExpress.Xpf.Grid.LookUp.LookUpEdit).Name
        ElseIf sender.GetType.FullName = "DevExpress.Xpf.Editors.SpinEdit" Then
            sName = CType(sender, DevExpress.Xpf.Editors.SpinEdit).Name
        End If
        ' Every focus loss triggers a save attempt, whether or not the value changed.
        SaveDynamicValue(sName)
    End Sub

    ''' <summary>
    ''' Runs each time a lookup's dropdown opens and hides any column bound to "FIELDNAME" in its
    ''' grid. The lookup still uses that column; it is just not shown. If the dropdown has no grid
    ''' yet, nothing happens.
    ''' </summary>
    Private Sub combox_PopupOpened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim nmGrid As GridControl = CType(sender, LookUpEdit).GetGridControl
        If nmGrid Is Nothing = False Then
            For i As Integer = 0 To nmGrid.Columns.Count - 1
                If nmGrid.Columns(i).FieldName = "FIELDNAME" Then
                    nmGrid.Columns(i).Visible = False
                End If
            Next
        End If
    End Sub

#Region "Open Other Case Document"

    ''' <summary>
    ''' Scans dtOtherCaseDetails for the first row whose trimmed FIELDNAME exactly equals
    ''' nFieldName, compared case-sensitively. Rows with a null FIELDNAME are skipped. A null table,
    ''' an empty table or no match leaves the grid selection unchanged.
    ''' </summary>
    Public Sub SelectOtherCaseDetails(ByVal nFieldName As String)
        Dim dtDetails As DataTable = dtOtherCaseDetails
        If dtDetails Is Nothing = False Then
            If dtDetails.Rows Is Nothing = False Then
                If dtDetails.Rows.Count <> 0 Then
                    Dim nIndex As Integer = 0
                    Dim nSelected As Boolean = False
                    For nIndex = 0 To dtDetails.Rows.Count - 1
                        Dim dr As DataRow = dtDetails.Rows(nIndex)
                        If dr("FIELDNAME") Is DBNull.Value = False Then
                            If dr("FIELDNAME").ToString.Trim = nFieldName Then
                                nSelected = True
                                Exit For
                            End If
                        End If
                    Next
                    ' nSelected guards the selection because a loop that finds no match leaves
                    ' nIndex at Rows.Count, one past the last row. The DataTable index is turned
                    ' into the grid's row handle, which differs once the grid is sorted or grouped.
                    If nSelected = True Then
                        ' The row is selected, then the view gets focus, then the focused row is
                        ' moved. This way the focused row and the selected row end up the same.
                        CType(Me.gvOtherCaseDetails, GridControl).SelectItem(Me.gvOtherCaseDetails.GetRowHandleByListIndex(nIndex))
                        Me.gvOtherCaseDetails.View.Focus()
                        Me.gvOtherCaseDetails.View.FocusedRowHandle = Me.gvOtherCaseDetails.GetRowHandleByListIndex(nIndex)
                    End If
                    ' These lines only reset locals; the source table itself is untouched.
                    dtDetails = Nothing
                    nIndex = Nothing
                    nSelected = Nothing
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Handles a chosen diary action. Only the first attachment row returned for the action is
    ''' considered. With no attachment, or when the app setting "ShowCaseDocument" is anything other
    ''' than "True", the action opens for editing. Otherwise the per-handler setting
    ''' "CaseDocumentOpen" decides between two paths. One asks the user whether to open the document
    ''' or the action. The other reuses the stored "CaseDocumentOpenChoice" without asking.
    ''' </summary>
    Private Sub ActionChange(ByVal _ActionID As Integer)
        Dim aParam() As OleDbParameter
        aParam = New OleDbParameter(0) {}
        aParam(0) = New OleDbParameter("@DIARYID", _ActionID)

        Dim dtActions As DataTable
        dtActions = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CCFetchDiaryAttachments"), aParam)

        ' This flag goes to the dialog and is read after it returns. It stays False unless that
        ' call changes it, and it drives both the saved choice and whether the prompt is shown
        ' next time.
        Dim alwaysOpen As Boolean = False

        If dtActions.Rows.Count > 0 Then
            Dim showCaseDocument As String = String.Empty
            ' A failed read is treated like a missing setting, so the value is written as "True"
            ' and the document path stays enabled.
            Try
                showCaseDocument = SharedProc.GetConfigurationSetting("ShowCaseDocument")
            Catch
            End Try
            If String.IsNullOrEmpty(showCaseDocument) Then
                SharedProc.SetConfigurationSetting("ShowCaseDocument", "True")
                showCaseDocument = "True"
            End If
            If showCaseDocument = "True" Then
                Dim aParamOpen() As OleDbParameter
                aParamOpen = New OleDbParameter(1) {}
                aParamOpen(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                aParamOpen(1) = New OleDbParameter("@key", "CaseDocumentOpen")

                Dim dtOpen As DataTable
                dtOpen = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetUserSettings"), aParamOpen)

                ' The first time a handler reaches this point, both settings are created as "True"
                ' and "CaseDocumentOpen" is read again. This leaves dtOpen with a row to test
                ' below.
                If dtOpen.Rows.Count = 0 Then
                    Dim aParamOpenInsert() As OleDbParameter
                    aParamOpenInsert = New OleDbParameter(2) {}
                    aParamOpenInsert(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                    aParamOpenInsert(1) = New OleDbParameter("@key", "CaseDocumentOpen")
                    aParamOpenInsert(2) = New OleDbParameter("@value", "True")
                    moKHD.ExecuteNonQuery(GetSQLStatement("SetUserSettings"), aParamOpenInsert, True)

                    aParamOpenInsert = New OleDbParameter(2) {}
                    aParamOpenInsert(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                    aParamOpenInsert(1) = New OleDbParameter("@key", "CaseDocumentOpenChoice")
                    aParamOpenInsert(2) = New OleDbParameter("@value", "True")
                    moKHD.ExecuteNonQuery(GetSQLStatement("SetUserSettings"), aParamOpenInsert, True)

                    Dim aParamOpen1() As OleDbParameter
                    aParamOpen1 = New OleDbParameter(1) {}
                    aParamOpen1(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                    aParamOpen1(1) = New OleDbParameter("@key", "CaseDocumentOpen")
                    dtOpen = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetUserSettings"), aParamOpen1)

                End If

                If dtOpen.Rows.Count > 0 Then
                    ' CBool accepts only Boolean text such as "True" or "False". Any other stored
                    ' value throws here, and this method catches nothing.
                    If CBool(dtOpen.Rows(0).Item("Value").ToString.Trim) Then
                        Dim aBtnList As New List(Of String)
                        aBtnList.Add(KHSkin.GetResourceString("OpenDocument"))
                        aBtnList.Add(KHSkin.GetResourceString("OpenActionDetails"))
                        Dim nResult As Integer
                        ' The dialog offers two buttons: 1 opens the document and 2 opens the
                        ' action details. Any other result, such as closing the dialog, runs
                        ' neither case, but the "CaseDocumentOpen" update after the Select still
                        ' runs.
                        nResult = ShowMessageWithOptions(Window.GetWindow(Me), ResCode.GetResourceString("OpenDocument"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, aBtnList, Nothing, 2, False, True, False, alwaysOpen, True)
                        Select Case nResult
                            Case 1
                                ' When the user asks to remember the choice, "open the document"
                                ' is stored as "True" in "CaseDocumentOpenChoice". The else branch
                                ' later reads this value.
                                If alwaysOpen = True Then
                                    Dim aParamOpenChoice() As OleDbParameter
                                    aParamOpenChoice = New OleDbParameter(2) {}
                                    aParamOpenChoice(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                                    aParamOpenChoice(1) = New OleDbParameter("@key", "CaseDocumentOpenChoice")
                                    aParamOpenChoice(2) = New OleDbParameter("@value", "True")
                                    moKHD.ExecuteNonQuery(GetSQLStatement("SetUserSettings"), aParamOpenChoice, True)

                                End If
                                ' "FOL" marks a folder attachment, which is opened in the shell.
                                ' The comparison uses the raw TYPE value, while the document path
                                ' below trims and upper-cases TYPE.
                                If dtActions.Rows(0)("TYPE") = "FOL" Then
                                    Dim sFolderpath As Object
                                    sFolderpath = dtActions.Rows(0)("FILEPATH")
                                    If NetworkSecurity.DirectoryExists(sFolderpath) Then
                                        ' Process.Start hands the folder path to the shell, which
                                        ' opens it in the default file browser.
                                        Process.Start(sFolderpath)
                                    Else
                                        Dim _list As List(Of String) = New List(Of String)
                                        _list.Add(KHSkin.GetResourceString("OkButton"))
                                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FolderNotExists", sFolderpath), ResCode.GetResourceString("HeaderError"), MessageDialog.IconType.Critical, _list, Nothing, 1)
                                    End If
                                Else
                                    Dim aSharedDocuments As New List(Of NSDocItem)
                                    Dim oDocument As New NSDocItem
                                    ' The document item is built from the first attachment row.
                                    ' CInt throws if TRACKREFERENCE is null or not numeric.
                                    oDocument.IMDocID = dtActions.Rows(0)("IMDocID")
                                    oDocument.FilePath = dtActions.Rows(0)("FILEPATH")
                                    oDocument.Type = dtActions.Rows(0)("TYPE").ToString.Trim.ToUpper
                                    oDocument.DocumentName = dtActions.Rows(0)("NAME")
                                    oDocument.TrackReference = CInt(dtActions.Rows(0)("TRACKREFERENCE"))
                                    aSharedDocuments.Add(oDocument)

                                    ' One document processor is created lazily per tab and then
                                    ' reused. Its owner window and temp folder are set only on
                                    ' creation, while the matter code and document list are
                                    ' replaced on every call.
                                    If moDocumentProcessor Is Nothing = True Then
                                        moDocumentProcessor = New DocumentProcessor
                                        moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                                        moDocumentProcessor.msTempFolder = CreateATempFolder(False)
                                    End If

                                    moDocumentProcessor.MatterCode = msCurrentMatterCode
                                    moDocumentProcessor.Documents = aSharedDocuments
                                    moDocumentProcessor.DocumentOpen()
                                End If
                            Case 2
                                ' Remembering "open action details" stores "False", which the else
                                ' branch below treats as the action path.
                                If alwaysOpen = True Then
                                    Dim aParamOpenChoice() As OleDbParameter
                                    aParamOpenChoice = New OleDbParameter(2) {}
                                    aParamOpenChoice(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                                    aParamOpenChoice(1) = New OleDbParameter("@key", "CaseDocumentOpenChoice")
                                    aParamOpenChoice(2) = New OleDbParameter("@value", "False")
                                    moKHD.ExecuteNonQuery(GetSQLStatement("SetUserSettings"), aParamOpenChoice, True)

                                End If
                                ' Each call opens a new modeless edit window for the action. Every
                                ' window shares the tab's single task result object, which is
                                ' created on first use.
                                Dim nFrmOpen As New DiaryActionWindow("Modify", _ActionID, StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False)
                                nFrmOpen.Owner = Window.GetWindow(Me)
                                If Me.oTasksAddActionResult Is Nothing Then
                                    Me.oTasksAddActionResult = New TaskAddActionResult
                                End If
                                Dim oTasksAddActionData As New TaskAddActionData
                                oTasksAddActionData.FromAction = "KYCEditAction"
                                oTasksAddActionData.OriginalActionID = _ActionID
                                oTasksAddActionData.oTaskAddActionResult = Me.oTasksAddActionResult
                                nFrmOpen.oTasksAddActionData = oTasksAddActionData
                                nFrmOpen.Show()

                        End Select

                        ' The stored flag is the inverse of the remember box. A checked box writes
                        ' "False" to "CaseDocumentOpen", so later calls skip the prompt and follow
                        ' the stored choice instead.
                        Dim openChoice As String = "True"
                        If alwaysOpen = True Then
                            openChoice = "False"
                        End If
                        Dim aParamOpenChanged() As OleDbParameter
                        aParamOpenChanged = New OleDbParameter(2) {}
                        aParamOpenChanged(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                        aParamOpenChanged(1) = New OleDbParameter("@key", "CaseDocumentOpen")
                        aParamOpenChanged(2) = New OleDbParameter("@value", openChoice)

                        moKHD.ExecuteNonQuery(GetSQLStatement("SetUserSettings"), aParamOpenChanged, True)
                    Else
                        ' Prompting is off for this handler, so the remembered choice decides. A
                        ' missing result, a missing row or any value other than "True" opens the
                        ' action for editing.
                        Dim aParamOpenChoice() As OleDbParameter
                        aParamOpenChoice = New OleDbParameter(1) {}
                        aParamOpenChoice(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                        aParamOpenChoice(1) = New OleDbParameter("@key", "CaseDocumentOpenChoice")
                        Dim dtOpenChoice As DataTable
                        dtOpenChoice = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetUserSettings"), aParamOpenChoice)
                        If dtOpenChoice Is Nothing = True Then
                            Dim nFrmOpen As New DiaryActionWindow("Modify", _ActionID, StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False)
                            nFrmOpen.Owner = Window.GetWindow(Me)
                            If Me.oTasksAddActionResult Is Nothing Then
                                Me.oTasksAddActionResult = New TaskAddActionResult
                            End If
                            Dim oTasksAddActionData As New TaskAddActionData
                            oTasksAddActionData.FromAction = "KYCEditAction"
                            oTasksAddActionData.OriginalActionID = _ActionID
                            oTasksAddActionData.oTaskAddActionResult = Me.oTasksAddActionResult
                            nFrmOpen.oTasksAddActionData = oTasksAddActionData
                            nFrmOpen.Show()
                        ElseIf dtOpenChoice.Rows.Count = 0 Then
                            Dim nFrmOpen As New DiaryActionWindow("Modify", _ActionID, StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False)
                            nFrmOpen.Owner = Window.GetWindow(Me)
                            If Me.oTasksAddActionResult Is Nothing Then
                                Me.oTasksAddActionResult = New TaskAddActionResult
                            End If
                            Dim oTasksAddActionData As New TaskAddActionData
                            oTasksAddActionData.FromAction = "KYCEditAction"
                            oTasksAddActionData.OriginalActionID = _ActionID
                            oTasksAddActionData.oTaskAddActionResult = Me.oTasksAddActionResult
                            nFrmOpen.oTasksAddActionData = oTasksAddActionData
                            nFrmOpen.Show()
                        ElseIf dtOpenChoice.Rows(0)(0).ToString.Trim = "True" Then
                            ' On this remembered-choice path the attachment always goes through
                            ' the document processor, even when its TYPE is a folder.
                            Dim aSharedDocuments As New List(Of NSDocItem)
                            Dim oDocument As New NSDocItem
                            oDocument.IMDocID = dtActions.Rows(0)("IMDocID")
                            oDocument.FilePath = dtActions.Rows(0)("FILEPATH")
                            oDocument.Type = dtActions.Rows(0)("TYPE").ToString.Trim.ToUpper
                            oDocument.DocumentName = dtActions.Rows(0)("NAME")
                            oDocument.TrackReference = CInt(dtActions.Rows(0)("TRACKREFERENCE"))
                            aSharedDocuments.Add(oDocument)

                            If moDocumentProcessor Is Nothing = True Then
                                moDocumentProcessor = New DocumentProcessor
                                moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                                moDocumentProcessor.msTempFolder = CreateATempFolder(False)
                            End If

                            moDocumentProcessor.MatterCode = msCurrentMatterCode
                            moDocumentProcessor.Documents = aSharedDocuments
                            moDocumentProcessor.DocumentOpen()

                        Else
                            Dim nFrmOpen As New DiaryActionWindow("Modify", _ActionID, StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False)
                            nFrmOpen.Owner = Window.GetWindow(Me)
                            If Me.oTasksAddActionResult Is Nothing Then
                                Me.oTasksAddActionResult = New TaskAddActionResult
                            End If
                            Dim oTasksAddActionData As New TaskAddActionData
                            oTasksAddActionData.FromAction = "KYCEditAction"
                            oTasksAddActionData.OriginalActionID = _ActionID
                            oTasksAddActionData.oTaskAddActionResult = Me.oTasksAddActionResult
                            nFrmOpen.oTasksAddActionData = oTasksAddActionData
                            nFrmOpen.Show()
                        End If
                    End If
                End If
            Else
                Dim nFrmOpen As New DiaryActionWindow("Modify", _ActionID, StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False)
                nFrmOpen.Owner = Window.GetWindow(Me)
                If Me.oTasksAddActionResult Is Nothing Then
                    Me.oTasksAddActionResult = New TaskAddActionResult
                End If
                Dim oTasksAddActionData As New TaskAddActionData
                oTasksAddActionData.FromAction = "KYCEditAction"
                oTasksAddActionData.OriginalActionID = _ActionID
                oTasksAddActionData.oTaskAddActionResult = Me.oTasksAddActionResult
                nFrmOpen.oTasksAddActionData = oTasksAddActionData
                nFrmOpen.Show()
            End If
        Else
            Dim nFrmOpen As New DiaryActionWindow("Modify", _ActionID, StatusUpdateType.Action, 0, "", "", "", "", "", "", "", False)
            nFrmOpen.Owner = Window.GetWindow(Me)
            If Me.oTasksAddActionResult Is Nothing Then
                Me.oTasksAddActionResult = New TaskAddActionResult
            End If
            Dim oTasksAddActionData As New TaskAddActionData
            oTasksAddActionData.FromAction = "KYCEditAction"
            oTasksAddActionData.OriginalActionID = _ActionID
            oTasksAddActionData.oTaskAddActionResult = Me.oTasksAddActionResult
            nFrmOpen.oTasksAddActionData = oTasksAddActionData
            nFrmOpen.Show()
        End If
        ' The attachment table is disposed on every path, since no branch above returns early. An
        ' exception skips this step.
        If dtActions IsNot Nothing Then
            dtActions.Dispose()
        End If
        dtActions = Nothing
    End Sub

#Region "Add Secondary ID"

    ''' <summary>
    ''' Creates a new task action for the current matter and handler and keeps the returned id in
    ''' _ActionID. LoadAttachments then decides the outcome. True opens the ID-code popup, and False
    ''' removes the new action again. Exceptions go to the application's exception handler.
    ''' </summary>
    Public Sub Add()
        Try
            ' The output parameter needs a Size before execution so the provider has room for the
            ' returned value. Setting it after the parameter goes into the array still works,
            ' because the array holds the same object.
            Dim nResult As OleDbParameter = New OleDbParameter("@Result", 0)
            Dim aParam() As OleDbParameter
            aParam = New OleDbParameter(3) {}
            aParam(0) = New OleDbParameter("@CASECODE", oMainWindow.moCurrentMatter.MatterCode)
            aParam(1) = New OleDbParameter("@FNCODE", CurrentUser.msCurrentHandler)
            aParam(2) = New OleDbParameter("@TEAMCODE", CurrentUser.msCurrentHandlerTeam)
            aParam(3) = nResult

            nResult.Size = 100
            nResult.Direction = ParameterDirection.Output
            moKHD.ExecuteNonQuery(GetSQLStatement("InsertTasksAction"), aParam, True)
            ' _ActionID is kept for later use: AddDiary passes it as @ACTIONID.
            _ActionID = nResult.Value

            Dim DoDelete As Boolean = LoadAttachments(_ActionID)
            If DoDelete = True Then
                Dim param() As OleDbParameter
                param = New OleDbParameter(1) {}
                param(0) = New OleDbParameter("@mastername", "ID Code")
                param(1) = New OleDbParameter("@retired", "")

                ' The popup's list is reloaded from the master data for "ID Code" on every add,
                ' and the previous selection is cleared.
                lkIDCode.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), param)
                lkIDCode.EditValue = Nothing

                PopupIDCode.IsOpen = True
                ' StaysOpen keeps the popup open when focus moves elsewhere, so the user must
                ' close it deliberately.
                PopupIDCode.StaysOpen = True
            Else
                'If cancel return no
                Dim bResult As Boolean = FileSharingGlobals.DeleteActionShares(_ActionID)
                If bResult = False Then
                    Dim aBtnListk As New List(Of String)
                    aBtnListk.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, aBtnListk, Nothing, 1)
                    Return
                End If


                ' DeleteAction signals success with the text "True". Any other text is shown to
                ' the user as the error message.
                Dim sResult As String = DiaryItem.DeleteAction(_ActionID)
                If sResult <> "True" Then
                    ShowMessage(Window.GetWindow(Me), sResult, ResCode.GetResourceString("DeleteError"), MessageDialog.IconType.Critical, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
                End If
            End If



        Catch ex As Exception
            Application.ApplicationExceptionHandler(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes diary details for the action in _ActionID through "CCModifyDiaryDetails" and then
    ''' refreshes the grid. The trimmed text of lkIDCode becomes both TEXT1 and SUBJECT. Most other
    ''' fields are null, zero or "N".
    ''' </summary>
    Private Sub AddDiary()

        ' Formatting the current time to minutes and parsing it back drops the seconds before the
        ' UTC conversion. For example, 14:37:52 becomes 14:37:00, and that value is then converted
        ' by GetUTCTime.
        Dim dateLocal As Date = GetUTCTime(Date.ParseExact(DateTime.Now.ToString("yyyyMMdd HH:mm"), "yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture))

        Dim nResult As OleDbParameter = New OleDbParameter("@Result", 0)
        Dim aParam() As OleDbParameter
        ' The array holds 48 parameters, indexes 0 to 47, with the output last. OleDb binds them
        ' by position, so inserting or removing one means renumbering all those after it.
        aParam = New OleDbParameter(47) {}
        aParam(0) = New OleDbParameter("@CASECODE", oMainWindow.moCurrentMatter.MatterCode)
        aParam(1) = New OleDbParameter("@DATE", dateLocal)
        aParam(2) = New OleDbParameter("@STATUS", 1)
        aParam(3) = New OleDbParameter("@ACTIONCODE", "")
        aParam(4) = New OleDbParameter("@ACTIONSTATUS", DBNull.Value)
        aParam(5) = New OleDbParameter("@ACTIONTYPE", _ActionType)
        aParam(6) = New OleDbParameter("@PROCESSTYPE", DBNull.Value)

        aParam(7) = New OleDbParameter("@FNCODE", CurrentUser.msCurrentHandler)
        aParam(8) = New OleDbParameter("@TEAMCODE", CurrentUser.msCurrentHandlerTeam)
        aParam(9) = New OleDbParameter("@TEXT1", lkIDCode.Text.Trim)
        aParam(10) = New OleDbParameter("@TEXT2", DBNull.Value)
        aParam(11) = New OleDbParameter("@DELEGATEDFNR", DBNull.Value)
        aParam(12) = New OleDbParameter("@DELEGATEDDATE", DBNull.Value)
        aParam(13) = New OleDbParameter("@DELEGATEDBACKDATE", DBNull.Value)
        aParam(14) = New OleDbParameter("@DEFERRED", DBNull.Value)
        aParam(15) = New OleDbParameter("@DUEDATE", DBNull.Value)
        aParam(16) = New OleDbParameter("@PUBLISH", "N")

        ' Start and end are both taken from the current time and the duration is 0, so the entry
        ' records a single point in time.
        aParam(17) = New OleDbParameter("@DYSTARTTIME", ConvertToShortTime(Now))
        aParam(18) = New OleDbParameter("@DYENDTIME", ConvertToShortTime(Now))

        aParam(19) = New OleDbParameter("@DURATION", 0)
        aParam(20) = New OleDbParameter("@ACTIONID", _ActionID)
        aParam(21) = New OleDbParameter("@ORGINALACTIONID", 0)
        aParam(22) = New OleDbParameter("@PRIORITY", "N")
        aParam(23) = New OleDbParameter("@HIGHLIGHTED", "N")
        aParam(24) = New OleDbParameter("@MILESTEONETYPE", DBNull.Value)
        aParam(25) = New OleDbParameter("@ATTACHMENTS", "N")
        aParam(26) = New OleDbParameter("@PROCESSSTATUS", 0)
        aParam(27) = New OleDbParameter("@WORKPROCESS", 0)
        aParam(28) = New OleDbParameter("@BILLABLE", 0)
        aParam(29) = New OleDbParameter("@BILLDESCRIPTION", DBNull.Value)
        aParam(30) = New OleDbParameter("@EMAILADDRESS", DBNull.Value)
        aParam(31) = New OleDbParameter("@ADDRESSTO", DBNull.Value)
        aParam(32) = New OleDbParameter("@CCTo", DBNull.Value)
        aParam(33) = New OleDbParameter("@BCCTo", DBNull.Value)
        aParam(34) = New OleDbParameter("@EMAIL", DBNull.Value)
        aParam(35) = New OleDbParameter("@SUBJECT", lkIDCode.Text.Trim)

        aParam(36) = New OleDbParameter("@DELEGATIONSTATUS", 0)
        aParam(37) = New OleDbParameter("@DRAFTBILLNO", DBNull.Value)
        aParam(38) = New OleDbParameter("@CHEQUEREQNO", DBNull.Value)
        aParam(39) = New OleDbParameter("@TxmSent", 0)
        aParam(40) = New OleDbParameter("@Location", DBNull.Value)
        aParam(41) = New OleDbParameter("@HearingType", DBNull.Value)
        aParam(42) = New OleDbParameter("@ForCopy", DBNull.Value)
        aParam(43) = New OleDbParameter("@TxmDate", DBNull.Value)
        aParam(44) = New OleDbParameter("@TxmSeqNo", DBNull.Value)
        aParam(45) = New OleDbParameter("@Flag", 0)
        aParam(46) = New OleDbParameter("@KYC", "N")
        aParam(47) = nResult
        nResult.Size = 100
        nResult.Direction = ParameterDirection.Output
        moKHD.ExecuteNonQuery(GetSQLStatement("CCModifyDiaryDetails"), aParam, True)
        ' The id returned by the statement replaces _ActionID before the grid reload, so later
        ' code sees the saved action's id.
        _ActionID = nResult.Value
        LoadGrid()

    End Sub

    Private Sub loadpopup()

    End Sub

#End Region

End Class
