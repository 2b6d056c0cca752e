' Sets up a task diary grid with a PDF preview pane and fills it with tasks for either one handler
' or one team. The constructor relabels grid columns from global labels and restores the preview
' zoom from the registry. PDFZoomSettingChanged writes the zoom back, so the two keys round-trip
' between sessions. LoadLayout applies a saved pane layout from the database, but only while
' DatabaseWindow.TaskLoadLayout is True, and it clears that flag afterwards. ReloadPage refreshes
' the flag lists and lookups, picks a handler or team from saved settings or the current user, and
' calls SetTaskControls before LoadTasks. The refresh button repeats that pair and keeps the
' focused diary item selected.
Imports DevExpress.Xpf.Grid
Imports KHCaseImport
Imports KHDTSearchS
Imports KHCommonControls
Imports DevExpress.Xpf.Editors
Imports KHPreviewControl
Imports KHSkins
Imports System.Data.OleDb

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm

    Private mnIsTeamView As Integer = 0

    ''' <summary>
    ''' Both fields are set before InitializeComponent. The column header and preview setup after it
    ''' needs the controls that InitializeComponent creates.
    ''' </summary>
    Public Sub New()
        mfirstLoad = False
        _PrintFilePath = ""

        InitializeComponent()

        ' The three user-defined columns take their captions from the global prompts, so the
        ' prompts must be loaded before this control is built.
        dxgDiary.Columns("User1").Header = Globals.UserPrompt1
        dxgDiary.Columns("User2").Header = Globals.UserPrompt2
        dxgDiary.Columns("User3").Header = Globals.UserPrompt3

        ' Fit-to-width is the default. A missing key, unparsable text or any exception leaves the
        ' preview fitting the page width.
        Dim bFitToWidth As Boolean = True
        Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        Try
            ' A stored text that does not parse keeps fit-to-width.
            If Not Boolean.TryParse(CStr(oKey.GetValue("TasksMainPageZoomFit", "True")), bFitToWidth) Then bFitToWidth = True
            pvPreview.PDFFitToWidth = bFitToWidth
        Catch
            bFitToWidth = True
            pvPreview.PDFFitToWidth = bFitToWidth
        End Try

        ' A stored zoom factor is read only when fit-to-width is off. For example, stored "False"
        ' and "150" give zoom 150, while a factor of "0" or "abc" switches fit-to-width back on.
        If Not bFitToWidth Then
            Dim nZoomFactor As Double = 100
            Try
                If Double.TryParse(CStr(oKey.GetValue("TasksMainPageZoomFactor", "100")), nZoomFactor) Then
                    If nZoomFactor <> 0 Then
                        pvPreview.PDFZoomFactor = nZoomFactor
                    Else
                        pvPreview.PDFFitToWidth = True
                    End If
                Else
                    pvPreview.PDFFitToWidth = True
                End If
            Catch
                pvPreview.PDFFitToWidth = True
            End Try
        End If

        ' The handler is attached only after the stored values are applied, so any change events
        ' raised above do not reach it and do not write back to the registry.
        AddHandler pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged

        ' Headers for label-dependent columns are rebuilt from the configurable labels. For
        ' ClientCase with case and matter labels both "B" and client label "A", the header is
        ' "A/B". If the case label were "C" instead, it would be "A/C(B)".
        For Each oCol As GridColumn In dxgDiary.Columns
            If oCol.FieldName IsNot Nothing Then
                If oCol.FieldName.ToString = "MatterDescription" Then
                    oCol.Header = ResCode.GetResourceString("MatterDescription", New String() {Globals.MatterLabel})
                End If
                If oCol.FieldName.ToString = "ClientCase" Then
                    If Globals.CaseLabel = Globals.MatterLabel Then
                        oCol.Header = Globals.ClientLabel & "/" & Globals.CaseLabel
                    Else
                        oCol.Header = Globals.ClientLabel & "/" & Globals.CaseLabel & "(" & Globals.MatterLabel & ")"
                    End If
                End If
                If oCol.FieldName.ToString = "CASECODE" Then
                    oCol.Header = ResCode.GetResourceString("CaseCodeLabel", New String() {Globals.CaseLabel})
                End If
                If oCol.FieldName.ToString = "ClientName" Then
                    oCol.Header = ResCode.GetResourceString("ClientName", New String() {Globals.ClientLabel})
                End If
                If oCol.FieldName.ToString = "CaseFe" Then
                    oCol.Header = ResCode.GetResourceString("CaseFe", New String() {Globals.CaseLabel, KHCommonControls.SharedProc.FSlashELabel})
                End If
            End If
        Next

        ' The control's temp subfolder is emptied on each construction, so files left from an
        ' earlier instance do not carry over.
        Globals.ClearTempSubfolder("KHTasksMain")
        ' The search panel is wired to this grid and to this control so its refresh and view
        ' commands act on them.
        dxgDiary_Search.oGrid = dxgDiary
        dxgDiary_Search.oOwner = Me
        pvPreview.AutoShowNavigationButtons = True
    End Sub

    ''' <summary>
    ''' Access rights are reapplied on every call. The document processor is created once, with its
    ''' own temp folder, and later calls reuse it.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = OwnerWindow
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(True)
        End If
    End Sub

    Public Sub LoadLayout()

        ' The layout is applied only while this global flag is True. The flag is reset at the end
        ' of this block, so later calls do nothing until it is set again.
        If DatabaseWindow.TaskLoadLayout = True Then

            ' A VB array declared with bound 2 has three slots, indices 0 to 2, one for each
            ' parameter.
            Dim ArParms(2) As System.Data.OleDb.OleDbParameter
            ArParms(0) = New System.Data.OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            ArParms(1) = New System.Data.OleDb.OleDbParameter("@ControlName", "dxdoTaskDockLayout")
            ArParms(2) = New System.Data.OleDb.OleDbParameter("@OwnerName", "TaskManager")
            Dim sSQL As String = ResCode.GetSQLStatement("CaseDiaryGetSettings")
            Dim XMLString As String = CObj(DBCode.moKHD.ExecuteScalar(sSQL, ArParms, True))
            Dim PreviewState As String = ""
            Dim PreviewWidth As Integer = 300
            Dim mxmlDoc As New System.Xml.XmlDocument
            ' Malformed or empty XML is ignored and leaves the document empty. The root lookup
            ' then returns Nothing, and the defaults of Auto Hide and width 300 apply.
            Try
                If String.IsNullOrEmpty(XMLString) = False Then mxmlDoc.LoadXml(XMLString)
            Catch
            End Try

            If mxmlDoc.SelectSingleNode("XtraSerializer") IsNot Nothing Then
                Dim xmlPreviewSettings As System.Xml.XmlElement
                Dim xmlActionSettings As System.Xml.XmlElement
                Dim xmlAttachSettings As System.Xml.XmlElement

                ' Preview settings are read and then removed from the document. XMLString is
                ' refreshed after each section is removed, and it becomes empty whenever a later
                ' section is missing.
                xmlPreviewSettings = mxmlDoc.SelectSingleNode("XtraSerializer/PreviewSettings")

                If xmlPreviewSettings IsNot Nothing Then
                    Dim xmlPreviewState As System.Xml.XmlElement = xmlPreviewSettings.SelectSingleNode("PreviewState")
                    ' A PreviewSettings node without a PreviewState child counts as Auto Hide.
                    If xmlPreviewState Is Nothing Then
                        PreviewState = "Auto Hide"
                    Else
                        PreviewState = xmlPreviewState.InnerText
                    End If
                    PreviewWidth = 300
                    Dim xmlPreviewWidth As System.Xml.XmlElement = xmlPreviewSettings.SelectSingleNode("PreviewWidth")
                    If xmlPreviewWidth IsNot Nothing Then
                        ' A non-numeric width keeps the default of 300.
                        Try
                            PreviewWidth = CInt(xmlPreviewWidth.InnerText)
                        Catch
                        End Try

                    End If

                    mxmlDoc.SelectSingleNode("XtraSerializer").RemoveChild(xmlPreviewSettings)
                    XMLString = mxmlDoc.InnerXml
                Else
                    XMLString = ""
                    PreviewWidth = 300
                    PreviewState = "Auto Hide"
                End If

                ' Action settings are read in the same way as the preview settings, and their node
                ' is then removed from the document.
                xmlActionSettings = mxmlDoc.SelectSingleNode("XtraSerializer/ActionSettings")

                If xmlActionSettings IsNot Nothing Then
                    Dim xmlActionState As System.Xml.XmlElement = xmlActionSettings.SelectSingleNode("ActionState")
                    Dim ActionState As String = ""
                    If xmlActionState IsNot Nothing Then ActionState = xmlActionState.InnerText

                    Dim xmlActionWidth As System.Xml.XmlElement = xmlActionSettings.SelectSingleNode("ActionWidth")
                    If xmlActionWidth IsNot Nothing Then
                        Try
                            If String.IsNullOrEmpty(xmlActionWidth.InnerText.ToString.Trim) = False Then
                                Dim nActionWidth As Integer = CInt(xmlActionWidth.InnerText)
                            End If

                        Catch
                        End Try

                    End If

                    mxmlDoc.SelectSingleNode("XtraSerializer").RemoveChild(xmlActionSettings)
                    XMLString = mxmlDoc.InnerXml
                Else
                    XMLString = ""
                End If

                ' Attach settings are handled like the action settings: the state text is read and
                ' the node is removed.
                xmlAttachSettings = mxmlDoc.SelectSingleNode("XtraSerializer/AttachSettings")

                If xmlAttachSettings IsNot Nothing Then
                    Dim xmlAttachState As System.Xml.XmlElement = xmlAttachSettings.SelectSingleNode("AttachState")
                    Dim AttachState As String = ""
                    If xmlAttachState IsNot Nothing Then AttachState = xmlAttachState.InnerText

                    mxmlDoc.SelectSingleNode("XtraSerializer").RemoveChild(xmlAttachSettings)
                    XMLString = mxmlDoc.InnerXml
                Else
                    XMLString = ""
                End If
            Else
                PreviewState = "Auto Hide"
                PreviewWidth = 300
                XMLString = ""
            End If

            ' Only the exact text "Docked" pins the pane open with its splitter and reloads the
            ' preview. Any other value, including "Auto Hide", collapses the pane and shows the
            ' grey toggle strip instead.
            If PreviewState = "Docked" Then
                gPreviewToggle.Visibility = Windows.Visibility.Collapsed
                gsPreviewSplitter.Visibility = Windows.Visibility.Visible
                bdrPreview.Visibility = Windows.Visibility.Visible
                pvPreview.ForceReload()
                iPreviewUnPin.Visibility = Windows.Visibility.Visible
                iPreviewPinSet.Visibility = Windows.Visibility.Collapsed
            Else
                bdrPreview.Visibility = Windows.Visibility.Collapsed
                iPreviewPinSet.Visibility = Windows.Visibility.Visible
                iPreviewUnPin.Visibility = Windows.Visibility.Collapsed
                gPreviewToggle.Visibility = Windows.Visibility.Visible
                ' Hidden keeps the splitter's layout space, whereas Collapsed would release it.
                gsPreviewSplitter.Visibility = Windows.Visibility.Hidden
                gPreviewToggle.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FFABABAB"), System.Windows.Media.Brush)
                tbPreviewToggle.Foreground = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#FF444444"), System.Windows.Media.Brush)
            End If

            ' The width is applied in both states, so a collapsed pane reopens at the saved size.
            gPreview.Width = PreviewWidth
            DatabaseWindow.TaskLoadLayout = False

        End If

    End Sub
    ''' <summary>
    ''' Rebuilds the lookups and reloads tasks. The handler or team comes from the saved settings
    ''' when one exists, and otherwise from the current user.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        Try

            ' Nothing is reloaded while the control is not visible.
            If Me.Visibility <> Windows.Visibility.Visible Then Return

            ' The grid's "flags" resource list is cleared and refilled in place from the database,
            ' so anything bound to that list sees the current flag IDs.
            Dim colFlags As System.Collections.ArrayList = CType(dxgDiary.FindResource("flags"), System.Collections.ArrayList)
            colFlags.Clear()
            Dim dt As New System.Data.DataTable
            dt = DBCode.moKHD.FillDataTableWithoutTransaction("Ky_NETGetActionFlagIDs")
            For Count = 0 To dt.Rows.Count - 1
                colFlags.Add(dt.Rows(Count).Item("ActionFlagID"))
            Next
            ' The flag tooltip converter is given a fresh details table each time the page
            ' reloads.
            ValueToUriConvert.ValueToToolTip.TooltipData = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FlagGetDetails"))

            ' mbLoading stays True while the lookups and grid are reset and is set back to False
            ' near the end.
            mbLoading = True
            dxlookupHandler.ItemsSource = LoadHandlersLookup()
            dxlookupTeam.ItemsSource = LoadTeamLookup()
            Dim oMainWindow As DatabaseWindow = System.Windows.Window.GetWindow(Me)
            ' Both lookups start on the current user and their team. The branches below may
            ' replace these values with saved ones.
            dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
            dxlookupTeam.EditValue = CurrentUser.msCurrentHandlerTeam

            mfirstLoad = True

            ' There are three paths: a matter is open and a task type is saved, a matter is open
            ' but no type is saved, or no matter is open.
            If Globals.oMainWindow.moCurrentMatter IsNot Nothing Then

                If String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentType) = False Then 'The user has selected something
                    If String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentType.ToString) = False Then

                        If IsTeamView = False Then

                            Try
                                ' The saved handler is used only when it is non-empty. Any other
                                ' case, including an exception, falls back to the current user.
                                If Globals.oMainWindow Is Nothing Then
                                    dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
                                ElseIf Globals.oMainWindow.moCurrentMatter Is Nothing Then
                                    dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
                                ElseIf TasksMainLoadTasksSettings.TaskCurrentHandler Is Nothing Then
                                    dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
                                ElseIf String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentHandler) Then
                                    dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
                                Else
                                    dxlookupHandler.EditValue = TasksMainLoadTasksSettings.TaskCurrentHandler
                                End If

                            Catch
                                dxlookupHandler.EditValue = CurrentUser.msCurrentHandler
                            End Try

                            Dim sCurrentHandler As String = dxlookupHandler.EditValue.ToString

                            ' The call passes the handler, True for handler mode, the saved type,
                            ' the picker dates as text, no team, 0 and 5000. A False result
                            ' returns at once, which skips LoadTasks, the column and view setup,
                            ' and the reset of mbLoading.
                            If _
                                SetTaskControls(sCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, CStr(dtFromDate.DateTime),
                                                CStr(dtToDate.DateTime), "", 0, 5000) = False Then Return

                            LoadTasks()

                        Else
                            ' The team view mirrors the handler path. It passes an empty handler,
                            ' False and the chosen team.
                            Try
                                If Globals.oMainWindow Is Nothing Then
                                    dxlookupTeam.EditValue = CurrentUser.msCurrentHandlerTeam
                                ElseIf Globals.oMainWindow.moCurrentMatter Is Nothing Then
                                    dxlookupTeam.EditValue = CurrentUser.msCurrentHandlerTeam
                                ElseIf TasksMainLoadTasksSettings.TaskCurrentTeam Is Nothing Then
                                    dxlookupTeam.EditValue = CurrentUser.msCurrentHandlerTeam
                                ElseIf String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentTeam) Then
                                    dxlookupTeam.EditValue = CurrentUser.msCurrentHandlerTeam
                                Else
                                    dxlookupTeam.EditValue = TasksMainLoadTasksSettings.TaskCurrentTeam
                                End If

                            Catch
                                dxlookupTeam.EditValue = CurrentUser.msCurrentHandlerTeam
                            End Try

                            Dim sCurrentHandlerTeam As String = dxlookupTeam.EditValue.ToString

                            If _
                                SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, CStr(dtFromDate.DateTime), CStr(dtToDate.DateTime),
                                                sCurrentHandlerTeam, 0, 5000) = False Then Return

                            LoadTasks()
                        End If

                    End If

                Else 'The user has no task type settings -> default to handler: me, type: overdue

                    ' With no saved type, the handler and team are resolved separately.
                    ' bUseSearchSettingsID becomes True if either saved value is non-empty.
                    Dim sCurrentHandler As String = String.Empty
                    Dim sCurrentHandlerTeam As String = String.Empty
                    Dim bUseSearchSettingsID As Boolean = False

                    Try
                        If Globals.oMainWindow Is Nothing Then
                            sCurrentHandler = CurrentUser.msCurrentHandler
                        ElseIf Globals.oMainWindow.moCurrentMatter Is Nothing Then
                            sCurrentHandler = CurrentUser.msCurrentHandler
                        ElseIf TasksMainLoadTasksSettings.TaskCurrentHandler Is Nothing Then
                            sCurrentHandler = CurrentUser.msCurrentHandler
                        ElseIf String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentHandler) Then
                            sCurrentHandler = CurrentUser.msCurrentHandler
                        Else
                            sCurrentHandler = TasksMainLoadTasksSettings.TaskCurrentHandler
                            bUseSearchSettingsID = True
                        End If

                    Catch
                        sCurrentHandler = CurrentUser.msCurrentHandler
                    End Try

                    Try
                        If Globals.oMainWindow Is Nothing Then
                            sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                        ElseIf Globals.oMainWindow.moCurrentMatter Is Nothing Then
                            sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                        ElseIf TasksMainLoadTasksSettings.TaskCurrentTeam Is Nothing Then
                            sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                        ElseIf String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentTeam) Then
                            sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                        Else
                            sCurrentHandlerTeam = TasksMainLoadTasksSettings.TaskCurrentTeam
                            bUseSearchSettingsID = True
                        End If

                    Catch
                        sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                    End Try

                    ' The type is forced to OVERDUE and written into the shared settings, so later
                    ' reloads take the saved-type path.
                    TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"

                    If IsTeamView = False Then
                        ' This path passes empty date strings, unlike the no-matter path, which
                        ' passes the date pickers' values.
                        If _
                            SetTaskControls(sCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, "", "", "", 0, 5000) = False Then Return

                        LoadTasks()

                    Else
                        If _
                            SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, "", "", sCurrentHandlerTeam, 0, 5000) = False Then Return

                        LoadTasks()

                    End If

                    ' The lookup for the active view is set only after loading. For example, if
                    ' only a team was saved and the handler view is active, the flag is True but
                    ' the handler lookup gets sCurrentHandler, which is the current user.
                    If bUseSearchSettingsID Then
                        If IsTeamView = False Then
                            dxlookupHandler.EditValue = sCurrentHandler
                        Else
                            dxlookupTeam.EditValue = sCurrentHandlerTeam
                        End If
                    End If

                End If

            Else

                ' With no matter open, the same resolution as above runs. The type is forced to
                ' OVERDUE, but the picker dates are passed through.
                Dim sCurrentHandler As String = String.Empty
                Dim sCurrentHandlerTeam As String = String.Empty
                Dim bUseSearchSettingsID As Boolean = False

                Try
                    If Globals.oMainWindow Is Nothing Then
                        sCurrentHandler = CurrentUser.msCurrentHandler
                    ElseIf Globals.oMainWindow.moCurrentMatter Is Nothing Then
                        sCurrentHandler = CurrentUser.msCurrentHandler
                    ElseIf TasksMainLoadTasksSettings.TaskCurrentHandler Is Nothing Then
                        sCurrentHandler = CurrentUser.msCurrentHandler
                    ElseIf String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentHandler) Then
                        sCurrentHandler = CurrentUser.msCurrentHandler
                    Else
                        sCurrentHandler = TasksMainLoadTasksSettings.TaskCurrentHandler
                        bUseSearchSettingsID = True
                    End If

                Catch
                    sCurrentHandler = CurrentUser.msCurrentHandler
                End Try

                Try
                    If Globals.oMainWindow Is Nothing Then
                        sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                    ElseIf Globals.oMainWindow.moCurrentMatter Is Nothing Then
                        sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                    ElseIf TasksMainLoadTasksSettings.TaskCurrentTeam Is Nothing Then
                        sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                    ElseIf String.IsNullOrEmpty(TasksMainLoadTasksSettings.TaskCurrentTeam) Then
                        sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                    Else
                        sCurrentHandlerTeam = TasksMainLoadTasksSettings.TaskCurrentTeam
                        bUseSearchSettingsID = True
                    End If

                Catch
                    sCurrentHandlerTeam = CurrentUser.msCurrentHandlerTeam
                End Try

                TasksMainLoadTasksSettings.TaskCurrentType = "OVERDUE"

                If IsTeamView = False Then
                    If _
                        SetTaskControls(sCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, CStr(dtFromDate.DateTime),
                                        CStr(dtToDate.DateTime), "", 0, 5000) = False Then Return


                    LoadTasks()

                Else
                    If _
                        SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, CStr(dtFromDate.DateTime), CStr(dtToDate.DateTime),
                                        sCurrentHandlerTeam, 0, 5000) = False Then Return


                    LoadTasks()

                End If

                If bUseSearchSettingsID Then
                    If IsTeamView = False Then
                        dxlookupHandler.EditValue = sCurrentHandler
                    Else
                        dxlookupTeam.EditValue = sCurrentHandlerTeam
                    End If
                End If

            End If

            ' Every column is made non-focusable and given a name built from its field name. A
            ' failure on one column is ignored so that the rest are still processed.
            For Each oCol As GridColumn In dxgDiary.Columns
                Try
                    oCol.AllowFocus = False
                    oCol.Name = Globals.MakeFieldNameValid(oCol.FieldName)
                Catch
                End Try
            Next


            ' The current row is cleared, then the current column is set to the first column and
            ' cleared again, leaving no focused cell.
            dxgDiary.CurrentItem = Nothing
            dxgDiary.CurrentColumn = dxgDiary.Columns.Item(0)
            dxgDiary.CurrentColumn = Nothing

            ' The first load in each view mode applies the search panel's default view. Later
            ' loads in that mode apply its current view. Team and handler views are tracked by
            ' separate flags.
            If IsTeamView Then
                If TasksMain.bTeamLoadedBefore = True Then
                    dxgDiary_Search.SetCurrentView()
                Else
                    dxgDiary_Search.SetDefaultView()
                End If
                bTeamLoadedBefore = True
            Else
                If TasksMain.bMeLoadedBefore = True Then
                    dxgDiary_Search.SetCurrentView()
                Else
                    dxgDiary_Search.SetDefaultView()
                End If
                bMeLoadedBefore = True
            End If

            mbLoading = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Fit-to-width is stored as "True" or "False" text, which Boolean.TryParse in the constructor
    ''' reads back. A zero factor is not stored, so the last non-zero factor remains.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()

        Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        oKey.SetValue("TasksMainPageZoomFit", pvPreview.PDFFitToWidth.ToString)
        If pvPreview.PDFZoomFactor <> 0 Then oKey.SetValue("TasksMainPageZoomFactor", pvPreview.PDFZoomFactor.ToString)

    End Sub
    ''' <summary>
    ''' The focused row's ACTIONID is captured before the reload so the same diary item can be
    ''' selected again afterwards.
    ''' </summary>
    Private Sub m_oRefresh_RefreshClick() Handles dxgDiary_Search.RefreshButton
        Dim nActionID As Integer = CInt(dxgDiary.GetFocusedRowCellValue("ACTIONID"))

        If IsTeamView = False Then
            Dim sCurrentHandler As String = dxlookupHandler.EditValue.ToString

            ' The controls are re-applied from the lookup's current value and the date pickers. If
            ' this returns False, the refresh stops without reloading.
            If _
                SetTaskControls(sCurrentHandler, True, TasksMainLoadTasksSettings.TaskCurrentType, CStr(dtFromDate.DateTime),
                                CStr(dtToDate.DateTime), "", 0, 5000) = False Then Exit Sub

            ' A settings object for the current type carries the item to reselect into the
            ' LoadTasks overload that takes those settings.
            Dim oLoad As TasksMainLoadTasksSettings = SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)
            oLoad.SelectDiaryItem(nActionID)
            LoadTasks(oLoad)
        Else
            Dim sCurrentHandlerTeam As String = dxlookupTeam.EditValue.ToString

            If _
                SetTaskControls("", False, TasksMainLoadTasksSettings.TaskCurrentType, CStr(dtFromDate.DateTime), CStr(dtToDate.DateTime),
                                sCurrentHandlerTeam, 0, 5000) = False Then Exit Sub

            ' The team branch reloads in the same way, keyed on the team lookup instead of the
            ' handler lookup.
            Dim oLoad As TasksMainLoadTasksSettings = SetTasksMainLoadTasksSettings(TasksMainLoadTasksSettings.TaskCurrentType)
            oLoad.SelectDiaryItem(nActionID)
            LoadTasks(oLoad)
        End If

    End Sub
End Class
