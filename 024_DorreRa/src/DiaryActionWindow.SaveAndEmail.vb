' Handles the diary action window's toolbar, grid and timer events. Save checks the case, action
' code, fee earner, team and subject in turn, and only calls SaveDiary once every check passes.
' Take Action reassigns the action to the current handler and refreshes any visible case diary
' page. Attachments can be dropped onto the grid, exported as SDLT XML, emailed, printed or
' converted to PDF. The email, print and convert handlers share one DocumentProcessor in
' moDocumentProcessor, created on first use and reused; each call replaces its matter code and
' document list.
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports System.Data.SqlClient
Imports DevExpress.Xpf.ConditionalFormatting
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.XtraScheduler
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Xpf.Core.Native
Imports DevExpress.Xpf.Layout.Core
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Dialogs
Imports KHCommonControls
Imports System.Windows.Input
Imports System.Xml
Imports System.IO
Imports TelleVia
Imports KHNetworkSecurity
Imports KHSkins
Imports DevExpress.Utils

Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog

    Private Sub bSave_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bSave.ItemClick
        Try
            If ValidateInvalidError() Then
                Dim dblHeight As Double = Me.Height
                Dim dblWidth As Double = Me.Width

                Dim width As String = ""
                ' Despite the variable name, the value holds height first and then width, so a
                ' window 600 high and 800 wide is stored as "600,800".
                width = dblHeight.ToString & "," & dblWidth.ToString

                Dim sParams() As OleDb.OleDbParameter = {
                    New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                    New OleDb.OleDbParameter("@key", "TaskAddActionsize"),
                    New OleDb.OleDbParameter("@value", width)}
                ' The size is saved under TaskAddActionsize for the current handler before any
                ' field checks. It is therefore stored even when the checks below stop the save.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), sParams, True)

                lblErrorMessage.Content = "" ''initialize the error label content
                ' A case is required. An empty code, a Nothing result from ValidateCaseCode or a
                ' "0" result each run the same steps: call ClosedCaseCheck(False), clear the
                ' description and open the case picker instead of saving. Any other non-null
                ' result lets the save go on.
                If Not String.IsNullOrEmpty(txtCase.Text.Trim) Then
                    Dim sCaseValidation As String = ValidateCaseCode()
                    If sCaseValidation IsNot Nothing Then
                        If sCaseValidation = "0" Then ''it means case is closed,but leave it blank
                            ClosedCaseCheck(False)
                            lblCaseDescription.Text = "" '' matter does not exists
                            LoadCasePopup()
                            Exit Sub
                        End If
                    Else
                        ClosedCaseCheck(False)
                        lblCaseDescription.Text = ""
                        LoadCasePopup()
                        Exit Sub
                    End If
                Else
                    ClosedCaseCheck(False)
                    lblCaseDescription.Text = ""
                    LoadCasePopup()
                    Exit Sub
                End If
                ' The action code is optional. Only a non-empty code that ValidateActionCode
                ' reports as "0" opens the action code picker and stops the save.
                If Not String.IsNullOrEmpty(txtActionCode.Text) Then
                    If ValidateActionCode() = "0" Then
                        LoadActionCodePopup()
                        Exit Sub
                    End If
                End If
                ' Fee earner and team are required. The message goes to lblErrorMessage, which was
                ' cleared above so that an earlier message does not stay on screen.
                If lkFeeHandler.SelectedItem Is Nothing Then
                    lblErrorMessage.Content = ResCode.GetResourceString("SelectFeeEarner", {KHCommonControls.SharedProc.FeeEarnerLabel})
                    Exit Sub
                End If
                If lkTeam.SelectedItem Is Nothing Then
                    lblErrorMessage.Content = ResCode.GetResourceString("SelectTeam")
                    Exit Sub
                End If
                ' ProcessSubject returning False stops the save. SaveDiary runs only after every
                ' check above has passed.
                If Not ProcessSubject() Then
                    Exit Sub
                End If
                SaveDiary()
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so the window stays open with its entered
            ' values.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Has two guards. If fnCode already equals the current handler, the action is already theirs.
    ''' If CompleteActionStatus is anything but "0", the action counts as completed and cannot be
    ''' taken.
    ''' </summary>
    Private Sub bTakeAction_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bTakeAction.ItemClick
        Try
            If fnCode = CurrentUser.msCurrentHandler Then
                Dim MessageText As List(Of String) = New List(Of String)
                MessageText.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ActionAlreadyBelongs"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Information, MessageText, Nothing, 1)
                Exit Sub
            End If
            If CompleteActionStatus <> "0" Then
                Dim MessageText As List(Of String) = New List(Of String)
                MessageText.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotTakeCompletedAction"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Information, MessageText, Nothing, 1)
                Exit Sub
            Else
                ' Reassigns the action in the database first, then shows the current handler in
                ' the fee earner lookup, then records the delegation.
                DBCode.ExecuteNonQueryStayConnected("TakeAction", {CurrentUser.msCurrentHandler, CStr(actionid)})
                lkFeeHandler.EditValue = CurrentUser.msCurrentHandler
                Call DiaryDelegations(actionid, 2, 0)

                ' Keeps the first CaseDiaryPage found among the centre page's children. Later
                ' matches are ignored because oPage is only assigned while it is still Nothing.
                Dim oPage As CaseDiaryPage = Nothing
                For Each oTab As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                    If oPage Is Nothing Then
                        oPage = TryCast(oTab, CaseDiaryPage)
                    End If
                Next
                ' Refreshes only when the page is visible. With DoNotReloadGrids set and oCDI
                ' present, just that item is reloaded; otherwise the whole diary list is fetched
                ' again. In both cases the action is selected again so it stays highlighted.
                If oPage IsNot Nothing AndAlso oPage.Visibility = Visibility.Visible Then
                    If DoNotReloadGrids And (Not oCDI Is Nothing) Then
                        oCDI.Reload()
                    Else
                        oPage.FetchDiaryAction(CaseDiaryPage.CaseDiaryRetrievalMode.Interactive)
                    End If
                    oPage.SelectDiaryItem(actionid)
                End If
            End If
            Me.Focus()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

#Region "GridFunctions"

    ''' <summary>
    ''' DragEnter, DragLeave and DragOver share one rule. A closed matter refuses every drop;
    ''' otherwise only file drops show the Copy effect. Setting Handled stops the grid's own drag
    ''' handling from replacing the effect.
    ''' </summary>
    Private Sub gvDiaryAttachment_DragEnter(sender As Object, e As DragEventArgs) Handles gvDiaryAttachment.DragEnter
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Effects = System.Windows.DragDropEffects.None
        Else
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = System.Windows.DragDropEffects.Copy
            Else
                e.Effects = System.Windows.DragDropEffects.None
            End If
        End If
        e.Handled = True

    End Sub

    Private Sub gvDiaryAttachment_DragLeave(sender As Object, e As DragEventArgs) Handles gvDiaryAttachment.DragLeave
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Effects = System.Windows.DragDropEffects.None
        Else
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = System.Windows.DragDropEffects.Copy
            Else
                e.Effects = System.Windows.DragDropEffects.None
            End If
        End If
        e.Handled = True

    End Sub

    Private Sub gvDiaryAttachment_DragOver(sender As Object, e As DragEventArgs) Handles gvDiaryAttachment.DragOver
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Effects = System.Windows.DragDropEffects.None
        Else
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = System.Windows.DragDropEffects.Copy
            Else
                e.Effects = System.Windows.DragDropEffects.None
            End If
        End If
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Dropped files are passed to CACommon.DoPasteDocsToAction with the action id and the trimmed
    ''' subject. The attachment grid is rebound only when that call returns True.
    ''' </summary>
    Private Sub gvDiaryAttachment_Drop(sender As Object, e As DragEventArgs) Handles gvDiaryAttachment.Drop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            If CACommon.DoPasteDocsToAction(e.Data, actionid, txtSubject.Text.Trim, Window.GetWindow(Me)) Then
                DiaryAttachmentgridbind(actionid)
            Else
                Exit Sub
            End If
        End If
    End Sub

    Private Sub btnSDLTCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnSDLTCancel.Click
        Me.PopupSDLT.IsOpen = False
    End Sub

    ''' <summary>
    ''' The SDLT parameter selection is cleared each time the popup opens, so an earlier choice
    ''' never carries over. The OK handler does nothing until a new one is picked.
    ''' </summary>
    Private Sub bGenerateSDLT_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bGenerateSDLT.ItemClick
        Call LoadGrid()
        Me.lkSDLTParameter.EditValue = Nothing
        Me.PopupSDLT.IsOpen = True
    End Sub

    ''' <summary>
    ''' Generates the SDLT documents for the chosen parameter and this action, then copies each one
    ''' into an export folder. The folder comes from the user's SDLTXMLpath setting. If that
    ''' directory does not exist, the global SDLTGlobalPath setting is tried instead.
    ''' </summary>
    Private Sub btnSDLTOk_Click(sender As Object, e As RoutedEventArgs) Handles btnSDLTOk.Click
        Try
            ''null check
            If Me.lkSDLTParameter.EditValue Is Nothing Then
                Exit Sub
            End If
            ''Call the generate document screen over here
            Dim DocumentListToGenerate As List(Of DocumentToGenerate) = KHNetDocumentGenerator.GetSDLTsToGenerate(Window.GetWindow(Me),
                                                                                                                  CInt(Me.lkSDLTParameter.EditValue), actionid)

            ''get path
            Dim sParams() As OleDb.OleDbParameter = {
                New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                New OleDb.OleDbParameter("@Key", "SDLTXMLpath")}
            ' Convert.ToString turns a missing or DBNull setting into a string, so a missing value
            ' falls through to the directory check instead of throwing.
            Dim GetPath As String = Convert.ToString(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetUserSettings"), sParams, True))

            If Not NetworkSecurity.DirectoryExists(GetPath) Then
                sParams = {
                    New OleDb.OleDbParameter("@keyname", "SDLTGlobalPath")
                }
                GetPath = Convert.ToString(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetSettings"), sParams, True))

            End If

            ' If neither folder exists, a warning is shown. The method only leaves when
            ' ShowMessage returns something other than 0; otherwise it carries on into the copy
            ' loop.
            If Not NetworkSecurity.DirectoryExists(GetPath) Then
                Dim MessageText As List(Of String) = New List(Of String)
                MessageText.Add(KHSkin.GetResourceString("OkButton"))
                If ShowMessage(Window.GetWindow(Me), "Please contact administrator to configure a path to save SDLT XML document.", "SDLT form", MessageDialog.IconType.Warning, MessageText, Nothing, 1) <> 0 Then
                    Exit Sub
                End If
            End If

            ' Each successful copy shows its own message, so exporting three documents produces
            ' three dialogs.
            For Each DocItem In DocumentListToGenerate
                ' A failed copy is logged and reported, and the remaining files are still exported.
                ' No success message is shown for that file.
                Try
                    ' The target name is the temp file's base name with an .xml extension: a temp
                    ' file "abc.tmp" becomes "abc.xml" in the export folder.
                    NetworkSecurity.FileCopy(DocItem.TempGenFile, Path.Combine(GetPath, Path.GetFileNameWithoutExtension(DocItem.TempGenFile) & ".xml"))
                    Dim MessageText As List(Of String) = New List(Of String)
                    MessageText.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), "Exported Successfully to the following path: " & Path.Combine(GetPath, Path.GetFileNameWithoutExtension(DocItem.TempGenFile) &
                                                                                                                   ".xml"), "SDLT form", MessageDialog.IconType.Information, MessageText, Nothing, 1)
                Catch ex As Exception
                    Application.LogHandledError(ex)
                    Dim ErrorText As List(Of String) = New List(Of String)
                    ErrorText.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), "Could not export to the following path: " & Path.Combine(GetPath, Path.GetFileNameWithoutExtension(DocItem.TempGenFile) &
                                                                                                                   ".xml"), "SDLT form", MessageDialog.IconType.Warning, ErrorText, Nothing, 1)
                End Try
            Next
            ' The popup closes only when no exception reaches the outer handler. After an outer
            ' error it stays open.
            Me.PopupSDLT.IsOpen = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The timer fires once. It is stopped and released before PostLoad runs, so PostLoad cannot
    ''' run a second time. Assigning Nothing to this WithEvents field also detaches the Handles
    ''' binding.
    ''' </summary>
    Private Sub dtPostLoad_Tick(sender As Object, e As EventArgs) Handles dtPostLoad.Tick
        dtPostLoad.Stop()
        dtPostLoad = Nothing
        PostLoad()
    End Sub

#End Region

#Region "Email and Correspondence"

    ''' <summary>
    ''' Builds the list of selected attachments and sends it by the route named in sVerb. Each
    ''' selected row is looked up by its TRACKREFERENCE cell. Rows whose lookup throws or returns
    ''' Nothing are skipped silently, and if none remain nothing is sent. A verb outside the four
    ''' cases sets up the processor but sends nothing.
    ''' </summary>
    Private Sub EmailAtt(ByVal sVerb As String)
        Dim odocument As DocumentListItem = Nothing
        If gvDiaryAttachment.SelectedItems Is Nothing OrElse gvDiaryAttachment.SelectedItems.Count = 0 Then
            Exit Sub
        End If
        Dim odocumentlist As New List(Of DocumentListItem)

        For Each iRowHandle In gvDiaryAttachment.GetSelectedRowHandles
            odocument = Nothing
            Try
                odocument = DocumentListItem.GetDocument(gvDiaryAttachment.GetCellValue(iRowHandle, "TRACKREFERENCE").ToString())
            Catch
            End Try

            If odocument IsNot Nothing Then
                odocumentlist.Add(odocument)
            End If

        Next
        If odocumentlist.Count = 0 Then
            Exit Sub
        Else
            ' Copies the fields the processor needs from each DocumentListItem into an NSDocItem.
            ' The order of the selected rows is kept.
            Dim oNsDocItemlist As New List(Of NSDocItem)
            Dim oNsDocItem As NSDocItem
            For Each odocumentItem As DocumentListItem In odocumentlist
                oNsDocItem = New NSDocItem
                oNsDocItem.IMDocID = odocumentItem.RowIMDocID
                oNsDocItem.FilePath = odocumentItem.FilePath
                oNsDocItem.Type = odocumentItem.RowFileType
                oNsDocItem.DocumentName = odocumentItem.DocumentName
                oNsDocItem.TrackReference = odocumentItem.TrackReference
                oNsDocItemlist.Add(oNsDocItem)
            Next
            ' msTempFolder is assigned only when this method creates the processor. A processor
            ' first created by the print or convert handlers is reused here without it.
            If moDocumentProcessor Is Nothing Then
                moDocumentProcessor = New DocumentProcessor()
                moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                moDocumentProcessor.msTempFolder = CreateATempFolder(False)
            End If
            ' The matter code and documents are replaced on every call because the processor is
            ' shared and still holds the values from its last use.
            moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
            moDocumentProcessor.Documents = oNsDocItemlist
            ' The send-to and subject overrides are reset to empty on every call. The body is
            ' filled from the action text, so each email starts from this action's own content.
            moDocumentProcessor.OverrideSendTo = ""
            moDocumentProcessor.OverrideSubject = ""
            moDocumentProcessor.OverrideBody = FetchActionTextForEmail()
            Select Case sVerb
                Case "Email"
                    moDocumentProcessor.DocumentEmail()
                Case "EmailPDF"
                    moDocumentProcessor.DocumentEmailPDF()
                Case "EmailBoth"
                    moDocumentProcessor.DocumentEmailBoth()
                Case "EmailEncryptedPDF"
                    ' The owner window is set again just before the encrypted PDF route runs.
                    moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                    moDocumentProcessor.DocumentEmailEncryptedPDF()
            End Select
        End If
    End Sub


    ''' <summary>
    ''' The four email buttons differ only in the verb they pass. Each string must match a Case in
    ''' EmailAtt exactly, or nothing is sent.
    ''' </summary>
    Private Sub bEmailAtt_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bEmailAtt.ItemClick
        EmailAtt("Email")
    End Sub

    Private Sub bEmailAttPDF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bEmailAttPDF.ItemClick
        EmailAtt("EmailPDF")
    End Sub

    Private Sub bEmailAttBoth_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bEmailAttBoth.ItemClick
        EmailAtt("EmailBoth")
    End Sub

    Private Sub bEmailAttEncryptedPDF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bEmailAttEncryptedPDF.ItemClick
        EmailAtt("EmailEncryptedPDF")
    End Sub


    ''' <summary>
    ''' Collects and maps the selected attachments the same way EmailAtt does, but sets no email
    ''' overrides before printing. It also catches and logs its own errors.
    ''' </summary>
    Private Sub bPrintAsPDF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bPrintAsPDF.ItemClick
        Try
            Dim odocument As DocumentListItem = Nothing
            If gvDiaryAttachment.SelectedItems Is Nothing OrElse gvDiaryAttachment.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            Dim odocumentlist As New List(Of DocumentListItem)
            For Each iRowHandle In gvDiaryAttachment.GetSelectedRowHandles
                odocument = Nothing
                Try
                    odocument = DocumentListItem.GetDocument(gvDiaryAttachment.GetCellValue(iRowHandle, "TRACKREFERENCE").ToString())
                Catch
                End Try
                If odocument IsNot Nothing Then
                    odocumentlist.Add(odocument)
                End If
            Next
            If odocumentlist.Count = 0 Then
                Exit Sub
            Else
                Dim oNsDocItemlist As New List(Of NSDocItem)

                For Each odocumentItem As DocumentListItem In odocumentlist
                    Dim oNsDocItem As New NSDocItem
                    oNsDocItem.IMDocID = odocumentItem.RowIMDocID
                    oNsDocItem.FilePath = odocumentItem.FilePath
                    oNsDocItem.Type = odocumentItem.RowFileType
                    oNsDocItem.DocumentName = odocumentItem.DocumentName
                    oNsDocItem.TrackReference = odocumentItem.TrackReference
                    oNsDocItemlist.Add(oNsDocItem)
                Next
                ' A processor created here gets an owner window but no temp folder. One created
                ' earlier by EmailAtt is reused with the temp folder it already has.
                If moDocumentProcessor Is Nothing Then
                    moDocumentProcessor = New DocumentProcessor
                    moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                End If
                moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                moDocumentProcessor.Documents = oNsDocItemlist
                moDocumentProcessor.DocumentPrintAsPDF()
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same selection, mapping and shared-processor steps as the print handler, but
    ''' calls DocumentConvertToPDF at the end.
    ''' </summary>
    Private Sub bConvertToPDF_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bConvertToPDF.ItemClick
        Try
            Dim odocument As DocumentListItem = Nothing
            If gvDiaryAttachment.SelectedItems Is Nothing OrElse gvDiaryAttachment.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            Dim odocumentlist As New List(Of DocumentListItem)
            For Each iRowHandle In gvDiaryAttachment.GetSelectedRowHandles
                odocument = Nothing
                Try
                    odocument = DocumentListItem.GetDocument(gvDiaryAttachment.GetCellValue(iRowHandle, "TRACKREFERENCE").ToString())
                Catch
                End Try
                If odocument IsNot Nothing Then
                    odocumentlist.Add(odocument)
                End If
            Next
            If odocumentlist.Count = 0 Then
                Exit Sub
            Else
                Dim oNsDocItemlist As New List(Of NSDocItem)

                For Each odocumentItem As DocumentListItem In odocumentlist
                    Dim oNsDocItem As New NSDocItem
                    oNsDocItem.IMDocID = odocumentItem.RowIMDocID
                    oNsDocItem.FilePath = odocumentItem.FilePath
                    oNsDocItem.Type = odocumentItem.RowFileType
                    oNsDocItem.DocumentName = odocumentItem.DocumentName
                    oNsDocItem.TrackReference = odocumentItem.TrackReference
                    oNsDocItemlist.Add(oNsDocItem)
                Next
                If moDocumentProcessor Is Nothing Then
                    moDocumentProcessor = New DocumentProcessor
                    moDocumentProcessor.OwnerWindow = Window.GetWindow(Me)
                End If
                ' The matter code and document list are overwritten on every call so the
                ' conversion only sees the rows selected now.
                moDocumentProcessor.MatterCode = Globals.oMainWindow.moCurrentMatter.MatterCode
                moDocumentProcessor.Documents = oNsDocItemlist
                moDocumentProcessor.DocumentConvertToPDF()
            End If
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try

    End Sub


#End Region

#Region "Internal Variables"
#End Region

End Class
