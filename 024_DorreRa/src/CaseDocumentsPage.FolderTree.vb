' Partial class holding the case documents page's folder-tree, file-sharing and document-list
' refresh code. Events raised by the folder control dfControl and the tree manager oDFM are
' handled here, and most of them are passed on to DBCode stored procedures or FileSharingGlobals.
' Several handlers detach dfControl_SelectedFolderChanged before changing the tree and attach it
' again afterwards, so that reloading or selecting a folder in code does not run the page's
' selection logic. moTDCP_Finished is the end of a background load: it binds the loaded list to
' grdDocuments58 and then releases the shared Threaders.moTDCP loader. The fields
' msLastCaseViewed, mnLastDocFolderViewed and mdLastTimeRefreshed are shared with NeedToRefresh,
' which uses them to skip needless reloads.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports KHDocFolderTree

Partial Public Class CaseDocumentsPage
    Inherits UserControl
    Implements ICenterForm, IDisposable

#Region " Variables and Properties "


#End Region

#Region "dfControl"

    ''' <summary>
    ''' Supplies font, text box height and window background to the folder control through ByRef
    ''' parameters. The font comes from this page, and the other two values come from the
    ''' application's "MyAppSkin" resource when it is present.
    ''' </summary>
    Private Sub dfControl_GetDisplaySettings(ByRef oFontFamily As System.Windows.Media.FontFamily, ByRef dFontSize As Double, ByRef nDefaultTextBoxHeight As Integer, ByRef oWindowBackground As System.Windows.Media.SolidColorBrush) Handles dfControl.GetDisplaySettings

        oFontFamily = Me.FontFamily
        dFontSize = Me.FontSize

        ' A missing resource, an object of the wrong type or an exception all leave oSkin as
        ' Nothing, which sends the code to the fallback values below.
        Dim oSkin As KHSkins.AppSkin = Nothing
        If Application.Current IsNot Nothing Then
            If Application.Current.Resources IsNot Nothing Then
                If Application.Current.Resources.Contains("MyAppSkin") = True Then
                    Try
                        oSkin = TryCast(Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
                    Catch ex As Exception
                        'ignore, just go to default
                    End Try
                End If
            End If
        End If

        If oSkin IsNot Nothing Then
            nDefaultTextBoxHeight = oSkin.DefaultTextBoxHeight
            Dim oBC As New System.Windows.Media.BrushConverter
            ' bgBodyFill is a brush string that BrushConverter parses, and the result is cast to
            ' SolidColorBrush, so the skin must describe a solid colour for the cast to succeed.
            oWindowBackground = CType(oBC.ConvertFromString(oSkin.bgBodyFill), System.Windows.Media.SolidColorBrush)
        Else
            ' Fallback values used when no usable skin was found: text boxes 25 units high and a
            ' light gray background.
            nDefaultTextBoxHeight = 25
            oWindowBackground = Windows.Media.Brushes.LightGray
        End If

    End Sub

    ''' <summary>
    ''' Runs when the folder tree data changes. SetCurrentFolder is called first so that
    ''' mnCurrentDocFolder is current before the tree is rebuilt and the folder is selected again.
    ''' </summary>
    Private Sub oDFM_TreeChanged() Handles oDFM.TreeChanged
        SetCurrentFolder()
        If gDocFolderTree.Visibility = Windows.Visibility.Visible Then
            ' The handler is detached during the reload. Otherwise ReloadTreeview and
            ' SelectFolderId would raise SelectedFolderChanged as if the user had picked a folder.
            RemoveHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Globals.FWDoEvents()

            With dfControl
                .SelectionOnlyMode = False
                .MultiSelectMode = False
                .IncludeAllNode = True
                .DefaultRootName = Globals.DocFolderDefaultRootName
                .MaintenanceMode = DocFolderMaintenanceMode.Options
                .FolderID = SharedFolderType.None
                ' KeyValue ties the tree to the current matter, and dfControl_DoReset later passes
                ' this same value to the reset procedure.
                .KeyValue = Globals.oMainWindow.moCurrentMatter.MatterCode
                .FileSharingEnabled = FileSharingGlobals.FileSharingEnabled

                .ReloadTreeview()
            End With

            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            ' SelectFolderId runs after the handler is attached again, so this selection does go
            ' through dfControl_SelectedFolderChanged.
            dfControl.SelectFolderId(mnCurrentDocFolder)
        End If
    End Sub

    ''' <summary>
    ''' Files the documents on the clipboard under the current matter and then copies them into
    ''' folder nID. Every early exit first attaches SelectedFolderChanged again, because it was
    ''' detached at the start, and leaving it detached would stop the page from reacting to folder
    ''' clicks.
    ''' </summary>
    Private Sub dfControl_DocumentsPasted(nID As Integer) Handles dfControl.DocumentsPasted
        RemoveHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
        Dim bIgnoreAskingAgain As Boolean = False
        Dim bShowPaste As Boolean = False
        ' "GEN" is the document class used when the user has no stored
        ' "CaseDocumentsPTCDocClassPicked" setting.
        Dim sPasteDocClass As String = "GEN"

        Dim oDS As DataSet = Nothing
        Dim theTrackRefs As Integer = 0
        Try

            ' The first user setting read gives the class last chosen for pastes. If the read
            ' fails, returns nothing or returns no tables, the paste is abandoned.
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected(
                "GetUserSettings",
                {CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassPicked"}
            )

        Catch
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End Try

        If oDS Is Nothing Then
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End If

        If oDS.Tables.Count = 0 Then
            oDS.Dispose()
            oDS = Nothing
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End If

        If oDS.Tables(0).Rows.Count > 0 Then
            sPasteDocClass = oDS.Tables(0).Rows(0).Item("Value").ToString
        End If

        oDS.Dispose()
        oDS = Nothing

        Try

            ' The second setting read says whether to ask before pasting. Only the exact text
            ' "False" skips the prompt. A missing row or any other value leaves bShowPaste False,
            ' so the dialog is shown.
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected(
                "GetUserSettings",
                {CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassAsk"}
            )

        Catch
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End Try

        If oDS Is Nothing Then
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End If

        If oDS.Tables.Count = 0 Then
            oDS.Dispose()
            oDS = Nothing
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End If

        If oDS.Tables(0).Rows.Count = 0 Then
        Else
            If oDS.Tables(0).Rows(0).Item("Value").ToString = "False" Then
                bShowPaste = True
            End If
        End If

        oDS.Dispose()
        oDS = Nothing

        If bShowPaste = True Then
            ' The prompt is turned off here, so the clipboard is copied at once with the stored
            ' class. CopyDocuments returns a track reference, and 0 means nothing was filed.
            theTrackRefs = DocumentListItem.CopyDocuments(
                    System.Windows.Clipboard.GetText(),
                    System.Windows.Clipboard.GetDataObject(),
                    Globals.oMainWindow.moCurrentMatter.MatterCode,
                    DocumentListItem.GoToWhere.DocManager,
                    sPasteDocClass
                    )
        Else

            Dim slButtonLabels As New List(Of String)
            slButtonLabels.Add(ResCode.GetResourceString("PasteDocumentsCase", {Globals.CaseLabel}))
            slButtonLabels.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
            ' The dialog offers paste (result 1) and cancel (result 2). bShowPaste and
            ' sPasteDocClass are passed to it and read again afterwards as the "don't ask again"
            ' choice and the selected class.
            Dim nResult As Integer = Globals.ShowMessageWithDocumentClassSelector(
                Window.GetWindow(Me),
                ResCode.GetResourceString("PasteDocumentsCaseQuestion", {Globals.oMainWindow.moCurrentMatter.MatterDescription, Globals.CaseLabel}),
                ResCode.GetResourceString("PasteDocumentsQuestionHeader"),
                MessageDialog.IconType.Question,
                slButtonLabels,
                Nothing, 1, False, True, bIgnoreAskingAgain, bShowPaste, False,
                sPasteDocClass)

            Select Case nResult
                Case 1
                    ' When bShowPaste is True after the dialog, both settings are stored: the
                    ' prompt is turned off and the chosen class is saved, so later pastes go
                    ' straight to CopyDocuments.
                    If bShowPaste = True Then

                        DBCode.ExecuteNonQueryStayConnected(
                            "SetUserSettings",
                            {CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassAsk", "False"}
                        )

                        DBCode.ExecuteNonQueryStayConnected(
                            "SetUserSettings",
                            {CurrentUser.msCurrentHandler, "CaseDocumentsPTCDocClassPicked", sPasteDocClass}
                        )
                    End If

                    theTrackRefs = DocumentListItem.CopyDocuments(
                        System.Windows.Clipboard.GetText(),
                        System.Windows.Clipboard.GetDataObject(),
                        Globals.oMainWindow.moCurrentMatter.MatterCode,
                        DocumentListItem.GoToWhere.DocManager,
                        sPasteDocClass
                    )

                Case 2
                    AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
                    Exit Sub
            End Select
        End If

        ' A zero result means no documents were filed, so there is nothing to copy into the
        ' folder.
        If theTrackRefs = 0 Then
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End If

        Dim theList As List(Of DocumentListItem)
        ' Expands the returned track reference into the list of documents the copy produced. No
        ' list, or an empty list, ends the paste.
        theList = DocumentListItem.GetActionDocumentList(Globals.oMainWindow.moCurrentMatter, theTrackRefs)
        If theList Is Nothing Then
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End If

        If theList.Count = 0 Then
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            Exit Sub
        End If

        ' The XML takes the form <copydocstofolders><copy trackreference=".."
        ' tofolder=".."/>...</copydocstofolders>. For example, documents 101 and 102 pasted onto
        ' folder 7 give two copy elements, both with tofolder="7".
        Dim oDoc As New System.Xml.XmlDocument
        Dim oElem As System.Xml.XmlElement = oDoc.CreateElement("copydocstofolders")

        oDoc.AppendChild(oElem)
        Dim nIndex As Integer
        Dim nListCount As Integer = theList.Count

        For nIndex = 0 To nListCount - 1
            Dim ntrackreference As Integer = 0

            Dim oDLI As DocumentListItem = theList(nIndex)
            If oDLI IsNot Nothing Then
                ntrackreference = oDLI.TrackReference
            End If

            ' Null entries and entries with a zero track reference get no copy element. If every
            ' entry is skipped, the procedure is still called with an empty root element.
            If ntrackreference <> 0 Then

                Dim oElem1 As System.Xml.XmlElement
                oElem1 = oDoc.CreateElement("copy")
                oElem.AppendChild(oElem1)

                Dim oAttr As System.Xml.XmlAttribute
                oAttr = oDoc.CreateAttribute("trackreference")
                oAttr.Value = ntrackreference.ToString
                oElem1.Attributes.SetNamedItem(oAttr)

                oAttr = oDoc.CreateAttribute("tofolder")
                oAttr.Value = nID.ToString
                oElem1.Attributes.SetNamedItem(oAttr)
            End If
        Next

        DBCode.ExecuteNonQueryStayConnected(
            "CopyDocsToDocFolder",
            {oDoc.OuterXml}
        )

        ' The handler is attached before SelectFolderId, so selecting the target folder loads it
        ' as a normal user selection. Its document count is then updated.
        AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
        mnCurrentDocFolder = nID
        dfControl.SelectFolderId(nID)
        UpdateDocFolderCount(nID)
    End Sub

    ''' <summary>
    ''' Resets the matter's folder tree on the server for the matter in dfControl.KeyValue, then
    ''' reloads the tree to show the result.
    ''' </summary>
    Private Sub dfControl_DoReset() Handles dfControl.DoReset
        Dim bResult = DBCode.ExecuteNonQueryStayConnected(
            "ResetMatterDocFolderTree",
            {dfControl.KeyValue}
        )

        dfControl.ReloadTreeview()

    End Sub

    ''' <summary>
    ''' Makes sure moDocumentProcessor exists and is set up for the current matter, host window and
    ''' temp folder. If any step throws, or if there is no main window, matter or matter code, the
    ''' processor is disposed and set to Nothing. Callers should therefore check it for Nothing
    ''' after calling.
    ''' </summary>
    Private Sub CheckDocumentProcessor()
        Try
            ' HostWindow is looked up only once, when it is still Nothing. If that lookup fails,
            ' an existing processor is disposed, but a processor that was never created lets the
            ' method carry on.
            If HostWindow Is Nothing Then
                HostWindow = Window.GetWindow(Me)
            End If
        Catch ex As Exception
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
                Try
                    moDocumentProcessor = Nothing
                Catch
                End Try
                Exit Sub
            End If
        End Try

        Try
            ' The processor is created lazily and reused by later calls. Only the properties set
            ' below are refreshed each time.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor
            End If
        Catch ex As Exception
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
                Try
                    moDocumentProcessor = Nothing
                Catch
                End Try
                Exit Sub
            End If
        End Try


        Try
            If Globals.oMainWindow Is Nothing Then
                If moDocumentProcessor IsNot Nothing Then
                    Try
                        moDocumentProcessor.Dispose()
                    Catch
                    End Try
                End If
                Try
                    moDocumentProcessor = Nothing
                Catch
                End Try
                Exit Sub
            End If
        Catch ex As Exception
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
            End If
            Try
                moDocumentProcessor = Nothing
            Catch
            End Try

            Exit Sub
        End Try

        Try
            If Globals.oMainWindow.moCurrentMatter Is Nothing Then
                If moDocumentProcessor IsNot Nothing Then
                    Try
                        moDocumentProcessor.Dispose()
                    Catch
                    End Try
                End If
                Try
                    moDocumentProcessor = Nothing
                Catch
                End Try
                Exit Sub
            End If
        Catch ex As Exception
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
            End If
            Try
                moDocumentProcessor = Nothing
            Catch
            End Try

            Exit Sub
        End Try

        Try
            If Globals.oMainWindow.moCurrentMatter.MatterCode Is Nothing Then
                If moDocumentProcessor IsNot Nothing Then
                    Try
                        moDocumentProcessor.Dispose()
                    Catch
                    End Try
                End If
                Try
                    moDocumentProcessor = Nothing
                Catch
                End Try
                Exit Sub
            End If
        Catch
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
            End If
            Try
                moDocumentProcessor = Nothing
            Catch
            End Try
            Exit Sub
        End Try

        Try
            ' This catches an empty matter code, which the Nothing check above lets through.
            If String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode) Then
                If moDocumentProcessor IsNot Nothing Then
                    Try
                        moDocumentProcessor.Dispose()
                    Catch
                    End Try
                End If
                Try
                    moDocumentProcessor = Nothing
                Catch
                End Try
                Exit Sub
            End If
        Catch
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
            End If
            Try
                moDocumentProcessor = Nothing
            Catch
            End Try
            Exit Sub
        End Try

        Try
            ' The properties are set in order: matter code, owner window, then temp folder. A
            ' failure at any step throws away the whole processor, so a processor with only some
            ' properties set is never kept.
            moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
        Catch
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
            End If
            Try
                moDocumentProcessor = Nothing
            Catch
            End Try
            Exit Sub
        End Try

        Try
            moDocumentProcessor.OwnerWindow = HostWindow
        Catch
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
            End If
            Try
                moDocumentProcessor = Nothing
            Catch
            End Try
            Exit Sub
        End Try

        Try
            moDocumentProcessor.msTempFolder = msTempFolder
        Catch
            If moDocumentProcessor IsNot Nothing Then
                Try
                    moDocumentProcessor.Dispose()
                Catch
                End Try
            End If
            Try
                moDocumentProcessor = Nothing
            Catch
            End Try
        End Try

    End Sub

#End Region

#Region "File Sharing Events and Methods"

    ''' <summary>
    ''' When the tree is in multi-select mode the share uses the nPublicMulti purpose, otherwise
    ''' nPublic. In both cases the folder and this page's window are passed to ShareFolderToggle.
    ''' </summary>
    Private Sub dfControl_ShareFolderID(oFolder As DocFolderItem) Handles dfControl.ShareFolderID
        If dfControl.MultiSelectMode = True Then
            FileSharingGlobals.ShareFolderToggle(oFolder, Window.GetWindow(Me), FileSharingPurposeWindow.FileSharingPurposes.nPublicMulti)
        Else
            FileSharingGlobals.ShareFolderToggle(oFolder, Window.GetWindow(Me), FileSharingPurposeWindow.FileSharingPurposes.nPublic)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same toggle as sharing, but with the nEvlavel purpose.
    ''' </summary>
    Private Sub dfControl_LinkFolderID(oFolder As DocFolderItem) Handles dfControl.LinkFolderID
        FileSharingGlobals.ShareFolderToggle(oFolder, Window.GetWindow(Me), FileSharingPurposeWindow.FileSharingPurposes.nEvlavel)
    End Sub

    Private Sub dfControl_ViewFolderInBrowser(oFolder As DocFolderItem) Handles dfControl.ViewFolderInBrowser
        FileSharingGlobals.ViewFolderInBrowser(oFolder, Window.GetWindow(Me))
    End Sub

    Private Sub dfControl_MaintainFolderPrivilegesInBrowser(oFolder As DocFolderItem) Handles dfControl.MaintainFolderPrivilegesInBrowser
        FileSharingGlobals.MaintainFolderPermissionsInBrowser(oFolder, Window.GetWindow(Me))
    End Sub

    ''' <summary>
    ''' Starts share synchronisation. Unlike the other handlers here, no folder or window is passed.
    ''' </summary>
    Private Sub dfControl_FolderShareSync() Handles dfControl.FolderShareSync
        FileSharingGlobals.LaunchSynchronizeFolderShares()

    End Sub

    Private Sub dfControl_RequestFiles(oFolder As DocFolderItem) Handles dfControl.RequestFiles
        FileSharingGlobals.RequestFiles(oFolder, Window.GetWindow(Me))
    End Sub

    Private Sub dfControl_NotifyUsers(oFolder As DocFolderItem) Handles dfControl.NotifyUsers
        FileSharingGlobals.NotifyUsers(oFolder, Window.GetWindow(Me))
    End Sub

    Private Sub dfControl_LinkInviteFolderID(oFolder As DocFolderItem) Handles dfControl.LinkInviteFolderID
        FileSharingGlobals.LinkInviteFolder(oFolder, Window.GetWindow(Me))
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Decides whether the document list must be reloaded for sCaseCode and nDocFolder. Whenever it
    ''' returns True it records them as the last case and folder viewed, so the next call compares
    ''' against them.
    ''' </summary>
    Private Function NeedToRefresh(sCaseCode As String, nDocFolder As String) As Boolean

        ' With no list bound yet, or no case recorded, a load is always needed.
        If grdDocuments58.ItemsSource Is Nothing Then
            msLastCaseViewed = sCaseCode
            mnLastDocFolderViewed = nDocFolder
            Return True
        End If

        If String.IsNullOrEmpty(msLastCaseViewed) Then
            msLastCaseViewed = sCaseCode
            mnLastDocFolderViewed = nDocFolder
            Return True
        End If

        If sCaseCode <> msLastCaseViewed Then
            msLastCaseViewed = sCaseCode
            mnLastDocFolderViewed = nDocFolder
            Return True
        End If

        If nDocFolder <> mnLastDocFolderViewed Then
            msLastCaseViewed = sCaseCode
            mnLastDocFolderViewed = nDocFolder
            Return True
        End If

        ' The same case and folder seen again is reloaded only if at least a second has passed
        ' since mdLastTimeRefreshed. For example, a call 5 seconds after the last refresh returns
        ' True, while back-to-back calls are suppressed.
        If DateDiff(DateInterval.Second, mdLastTimeRefreshed, DateTime.Now) < 1 Then
            Return False
        End If

        msLastCaseViewed = sCaseCode
        mnLastDocFolderViewed = nDocFolder
        Return True

    End Function

    ''' <summary>
    ''' Completion handler for the background document loader Threaders.moTDCP. It binds the
    ''' results, brings page state up to date, then unhooks and disposes the loader. Any document
    ''' requested in SelectTrackReferenceAfterLoad is selected last.
    ''' </summary>
    Private Sub moTDCP_Finished()
        ' The pending track reference is copied and cleared at the start, so a second load cannot
        ' select it again.
        Dim nTrackReference As Integer = SelectTrackReferenceAfterLoad
        SelectTrackReferenceAfterLoad = 0

        ' The wait cursor covers the grid binding and the preview below, and it is cleared at the
        ' very end.
        Mouse.OverrideCursor = Cursors.Wait
        grdDocuments58.ItemsSource = Threaders.moTDCP.oList
        gWait.Visibility = Windows.Visibility.Collapsed

        Dim oPageIssues As CaseDocumentsPageIssues = Nothing
        Dim oSearchBinder As CaseDocumentsSearchBinder = Nothing
        ' The loaded issues and the current search text are pushed into page resources that XAML
        ' bindings can read. A resource that is missing or of the wrong type is skipped.
        If Me.Resources IsNot Nothing Then
            If Me.Resources.Contains("cdPageIssues") Then
                Try
                    oPageIssues = TryCast(Me.Resources("cdPageIssues"), CaseDocumentsPageIssues)
                Catch ex As Exception
                    'ignore
                End Try
                If oPageIssues IsNot Nothing Then
                    oPageIssues.Issues = Threaders.moTDCP.oIssues
                End If
            End If

            If Me.Resources.Contains("cdSearchBinder") Then

                Try
                    oSearchBinder = TryCast(Me.Resources("cdSearchBinder"), CaseDocumentsSearchBinder)
                Catch ex As Exception
                    'ignore
                End Try

                If oSearchBinder IsNot Nothing Then
                    oSearchBinder.Search = grdDocuments58_Search.txtSearch.Text
                End If

            End If

        End If

        ' The last case, folder and time are recorded here, so a NeedToRefresh call right after
        ' this load returns False.
        msLastCaseViewed = Globals.oMainWindow.moCurrentMatter.MatterCode
        mnLastDocFolderViewed = mnCurrentDocFolder
        mdLastTimeRefreshed = DateTime.Now

        ' When the folder pane is pinned, SelectedFolderChanged is attached again here and the
        ' current folder is reselected, which brings the tree back into step with the loaded list.
        If mbDocFoldersPinned = True Then
            AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
            dfControl.SelectFolderId(mnCurrentDocFolder)
        End If

        grdDocuments58.CurrentColumn = Nothing

        mbLoading = False

        ' The preview runs only when no search text is entered.
        If grdDocuments58_Search.txtSearch.Text = "" Then
            'run preview if they did NOT search and are just looking on the docs tab
            Globals.FWDoEvents()
            DoPreview()
        End If

        If Threaders.moTDCP.SelectedItem IsNot Nothing Then
            grdDocuments58.SelectedItem = Threaders.moTDCP.SelectedItem
            grdDocuments58.CurrentItem = grdDocuments58.SelectedItem
        End If

        mdLastTimeRefreshed = DateTime.Now
        Globals.FWDoEvents()
        ' The handler is removed before Dispose, and the shared field is cleared, so a finished
        ' loader is never reused. The next load has to create a new Threaders.moTDCP.
        Try
            RemoveHandler Threaders.moTDCP.Finished, AddressOf moTDCP_Finished
        Catch
        End Try

        Try
            Threaders.moTDCP.Dispose()
        Catch
        End Try
        Threaders.moTDCP = Nothing

        ' Selecting a document by track reference happens after the grid has its new items and the
        ' loader is gone, so the item can be found in the bound list.
        If nTrackReference <> 0 Then
            SelectDocumentItem(nTrackReference)
        End If

        Mouse.OverrideCursor = Nothing
    End Sub

#End Region

End Class
