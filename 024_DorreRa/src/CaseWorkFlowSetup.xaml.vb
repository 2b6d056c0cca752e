' Provides the dialog for setting up case plans (case types): their ordered actions, user-defined
' fields and document folders, plus copy/paste, ZIP import/export, printing and reporting of a
' plan. Selecting a plan in dxlookupCaseTypes drives everything. ReloadUDF fills the actions grid,
' the user-defined-field grid and the plan grid from named SQL statements through moKHD, and the
' doc-folder control is rekeyed and loaded either at once or when its tab is opened. Edits go
' through child dialogs or stored statements, after which the affected grid is reloaded and the
' earlier row reselected. Some state lives beyond one instance: the shared code, Description,
' WorkType and NewAddedCaseType properties, and the copied plan code held on
' oMainWindow.moCurrentAction.Caseworkflow between Copy and Paste.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports Ionic.Zip
Imports KHNetworkSecurity
Imports KHSkins

#End Region

''' <summary>
''' Implements IDialog so the host can call HandleCancel, AfterLoad and the other members, and
''' DocAssistHost so Document Assist output can be pasted into this window.
''' </summary>
Public Class CaseWorkflowSetupDialog : Inherits Window : Implements IDialog, DocAssistHost

#Region " Construction "
    Public SelectedActionCode As String
    Private WithEvents tmrClickedRibbonBarItem As System.Windows.Forms.Timer
    ''' <summary>
    ''' Holds the button grid that last started tmrClickedRibbonBarItem in dpAddContact_MouseUp_1.
    ''' </summary>
    Private m_oGrid As Grid
    ''' <summary>
    ''' Path of the file being printed. barPrintAction_Click sets it before each print so that
    ''' GraphicPrint, which receives only the page event, knows which image to draw.
    ''' </summary>
    Private _PrintFilePath As String = ""
    ''' <summary>
    ''' Shared across instances. Add clears it before opening AddCaseTypeDialog and selects the plan
    ''' it names afterwards if it is no longer empty.
    ''' </summary>
    Public Shared NewAddedCaseType As String = String.Empty
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' These shared properties outlive the dialog, so other code can read the focused action's code
    ''' and description after btnCancel_Click closes it. WorkType is rewritten on every plan
    ''' selection and every ReloadUDF.
    ''' </summary>
    Public Shared Property code As String
    Public Shared Property Description As String
    Public Shared Property WorkType As String
    ''' <summary>
    ''' Same check as at the start of btnCancel_Click: the current action's DocumentAction flag is
    ''' turned back on only when it is off and this dialog owns it, so a flag owned by another
    ''' screen is left alone.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        If Not oMainWindow.moCurrentAction.DocumentAction AndAlso oMainWindow.moCurrentAction.DocumentActionOwner = "CaseWorkFlowSetup" Then oMainWindow.moCurrentAction.DocumentAction = True
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    ''' <summary>
    ''' The copied plan code is held on the main window's current action, not on this dialog, so a
    ''' plan copied during an earlier opening of the dialog can still be pasted. Paste is enabled
    ''' only while that code is non-empty.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        If oMainWindow.moCurrentAction.Caseworkflow <> "" Then
            bPasteCaseButton.IsEnabled = True
        Else
            bPasteCaseButton.IsEnabled = False
        End If
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Set tooltips
        bAddCaseButton.ToolTip = "Setup new " & Globals.CaseLabel & " plan/type"

        bChangeCaseButton.ToolTip = "Change " & Globals.CaseLabel & " plan/type"

        bCopyCaseButton.ToolTip = "Copy " & Globals.CaseLabel & " plan/type"

        bPasteCaseButton.ToolTip = "Paste " & Globals.CaseLabel & " plan/type"

        ChkRetired.ToolTip = "Click here to show retired " & Globals.CaseLabel & " plans in the list"

        barReport.ToolTip = "Report the selected " & Globals.CaseLabel & " plan"
        barPrintAction.ToolTip = "Print the selected " & Globals.CaseLabel & " plan"
        barImport.ToolTip = "Import " & Globals.CaseLabel & " plan"
        barExport.ToolTip = "Export " & Globals.CaseLabel & " plan"
        dfControl.DefaultRootName = Globals.DocFolderDefaultRootName
        ' The plan lookup is filled last, after InitializeComponent, so the ChkRetired state from
        ' the markup decides the @Retired value of the first query.
        LoadCaseTypeLookup()
    End Sub
#End Region
    ''' <summary>
    ''' IDialog member with no work here; Window_Closing still calls it.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers


    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Only the first CaseDiaryPage among the centre page's children is kept, because the
        ' TryCast runs only while oPage is still Nothing. A hidden diary page is not reloaded.
        Dim oPage As CaseDiaryPage = Nothing
        Dim oPageControl As Object
        For Each oPageControl In oMainWindow.MainCenterForm.gCenterPage.Children
            If oPage Is Nothing Then oPage = TryCast(oPageControl, CaseDiaryPage)
        Next
        If oPage IsNot Nothing Then
            If oPage.Visibility = System.Windows.Visibility.Visible Then oPage.ReloadPage()
        End If
        KillMyTimers(True)
        'Clear Hook
        If System.Diagnostics.Debugger.IsAttached = False Then
            Dim hWnd As IntPtr = New System.Windows.Interop.WindowInteropHelper(Me).Handle
            If hWnd <> IntPtr.Zero Then
                System.Windows.Interop.HwndSource.FromHwnd(hWnd).RemoveHook(New System.Windows.Interop.HwndSourceHook(AddressOf Globals.WndProc))
            End If
        End If
    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub

    Private Sub dxlookupCaseTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles dxlookupCaseTypes.SelectedIndexChanged
        ' The doc-folders tab is hidden first and shown again below only when a plan code is
        ' present and Globals.UseDocFolders is on.
        tiDocFolders.Visibility = System.Windows.Visibility.Collapsed
        ReloadUDF()
        If Not dxlookupCaseTypes.SelectedItem Is Nothing Then
            WorkType = dxlookupCaseTypes.EditValue

            If Not WorkType Is Nothing Then
                dfControl.DefaultRootName = Globals.DocFolderDefaultRootName
                ' Rekeys the folder control to the newly selected plan. CASEPLAN mode with
                ' FolderID 0 makes dfControl_GetTreeView fetch the tree by the plan code in
                ' KeyValue instead of by folder ID.
                dfControl.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.CASEPLAN
                dfControl.FolderID = 0
                dfControl.KeyValue = WorkType
                ' The tree is loaded at once only if its tab is already showing. Otherwise
                ' mbDocFoldersLoaded is set to False and tcMain_SelectionChanged loads it when the
                ' tab is next opened.
                If tcMain.SelectedItem Is tiDocFolders Then
                    mbDocFoldersLoaded = True
                    dfControl.ReloadTreeview()
                Else
                    mbDocFoldersLoaded = False
                End If
                If Globals.UseDocFolders Then tiDocFolders.Visibility = System.Windows.Visibility.Visible
            End If

        End If

    End Sub

    ''' <summary>
    ''' Refreshes the three plan-dependent grids for the selected plan: the ordered actions
    ''' (LoadCaseActions), the user-defined fields from "WizUDFActions", and the plan grid used by
    ''' the Word export (LoadCaseActions1). With no plan selected nothing is reloaded, so the grids
    ''' keep the earlier plan's rows.
    ''' </summary>
    Private Sub ReloadUDF()
        If Not dxlookupCaseTypes.SelectedItem Is Nothing Then
            WorkType = dxlookupCaseTypes.EditValue

            If WorkType IsNot Nothing Then
                dxgCaseActions.ItemsSource = LoadCaseActions(WorkType)
                Dim oParamCasePlan As New System.Data.OleDb.OleDbParameter("@CasePlan", WorkType)
                gvUserDefineFields.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("WizUDFActions"), oParamCasePlan)
                LoadCaseActions1(WorkType)
            End If
        End If
    End Sub

    Private Sub dxgCaseActions_SelectedItemChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles dxgCaseActions.SelectedItemChanged
    End Sub

    ''' <summary>
    ''' Despite its name this is the normal way out. It records the focused action's code and
    ''' description in the shared properties, restores the DocumentAction flag as HandleCancel does,
    ''' and refreshes the visible diary page before closing.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        code = dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE")
        Description = dxgCaseActions.GetFocusedRowCellValue("DESC")

        If Not oMainWindow.moCurrentAction.DocumentAction AndAlso oMainWindow.moCurrentAction.DocumentActionOwner = "CaseWorkFlowSetup" Then oMainWindow.moCurrentAction.DocumentAction = True

        Dim oPage As CaseDiaryPage = Nothing
        Dim oPageControl As Object
        For Each oPageControl In oMainWindow.MainCenterForm.gCenterPage.Children
            If oPage Is Nothing Then oPage = TryCast(oPageControl, CaseDiaryPage)
        Next
        If oPage IsNot Nothing Then
            If oPage.Visibility = System.Windows.Visibility.Visible Then
                ' Setting the diary page's action-type lookup to Nothing and back to the same
                ' value raises a change on that control, so it reacts as if re-selected while the
                ' user's choice stays the same.
                Dim sTemp As Object = oPage.lkActionTypes.EditValue
                oPage.lkActionTypes.EditValue = Nothing
                oPage.lkActionTypes.EditValue = sTemp
            End If
        End If
        Close()
    End Sub

    Private Sub bAddCaseButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bAddCaseButton.Click
        Add()
    End Sub

    Private Sub tmrClickedRibbonBarItem_Tick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

    End Sub

    Private Sub barAddAction_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barAddAction.Click
        AddAction()
    End Sub

    Private Sub barChangeAction_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barChangeAction.Click
        ModifyAction()
    End Sub

    Private Sub barDeleteAction_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barDeleteAction.Click
        ' Deleting needs a focused action row. A ShowMessage result of 1, the first (Yes) button,
        ' confirms the delete.
        If dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE") IsNot Nothing Then
            Dim aCustomButtons As New List(Of String)
            aCustomButtons.Add(KHSkin.GetResourceString("YesButton"))
            aCustomButtons.Add(KHSkin.GetResourceString("NoButton"))
            Dim iShowResult As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("AboutToDelete"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, aCustomButtons, Nothing, 1)
            If iShowResult = 1 Then
                'Deleted clicked
                DeleteAction()
            End If
        End If
    End Sub

    Private Sub barWordAction_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barWordAction.Click
        Dim strPath As String
        Try
            BusyOrNot.SetBusy()
            ' The plan grid is refilled first so the exported document reflects what is stored for
            ' the trimmed plan code.
            LoadCaseActions1(dxlookupCaseTypes.EditValue.ToString().Trim())

            ' The document is laid out landscape on B4 paper and scaled to one page wide, then
            ' written as RTF under a ".doc" name in the temp folder. For example, a plan displayed
            ' as "Probate" becomes "<temp>Probate Action Flow.doc". The file is opened only if it
            ' exists afterwards.
            Dim printableLink As New PrintableControlLink(gcTVCaseActions1)
            printableLink.Landscape = True
            printableLink.PaperKind = System.Drawing.Printing.PaperKind.B4
            printableLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
            printableLink.CreateDocument()
            strPath = System.IO.Path.GetTempPath + dxlookupCaseTypes.DisplayText.Trim() + " Action Flow.doc"
            printableLink.ExportToRtf(strPath)
            BusyOrNot.SetBusy()
            If (NetworkSecurity.FileExists(strPath)) Then
                LaunchDocument(strPath, Window.GetWindow(Me))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Import flow: the user picks a ZIP, it is extracted into a cleared temp folder, and
    ''' files/ExportCaseWorkFlow.xml (the layout barExport_Click writes) is read. The data set and
    ''' the folder are then passed to ImportCasePlanDialog, and the plan lookup is reloaded.
    ''' </summary>
    Private Sub barImport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barImport.Click
        Try
            Dim OpenFile As New System.Windows.Forms.OpenFileDialog
            OpenFile.Filter = "ZIP Files|*.zip"
            If OpenFile.ShowDialog Then
                If OpenFile.FileName = "" Then
                    Dim customButtons As New List(Of String)
                    customButtons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Me, "Please select the file", GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
                    Exit Sub
                End If
                Dim oInfo As New System.IO.FileInfo(OpenFile.FileName)
                ' The extension check ignores case, so "Plan.ZIP" passes. The existence check
                ' follows because a typed name need not exist.
                If oInfo.Extension.ToLower <> ".zip" Then
                    Dim customButtons As New List(Of String)
                    customButtons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Me, "Please Choose appropriate file", GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
                    Exit Sub
                End If
                If Not oInfo.Exists Then
                    Dim customButtons As New List(Of String)
                    customButtons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Me, "File not found", GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
                    Exit Sub
                End If
            End If

            ' Export uses the same "CaseWorkFlowExport" temp folder, so it is emptied before
            ' extraction to keep earlier files out of the import. If preparing it throws, the path
            ' becomes empty and IsEntryInsideFolder falls back to the current directory as its
            ' base.
            Dim sExtractPath As String = Globals.EvlavelTempFolderPath
            sExtractPath = IO.Path.Combine(sExtractPath, "CaseWorkFlowExport")
            Try
                If Not NetworkSecurity.DirectoryExists(sExtractPath) Then NetworkSecurity.DirectoryCreate(sExtractPath)
                If NetworkSecurity.DirectoryExists(sExtractPath) Then ClearFolder(sExtractPath, False)
            Catch

                sExtractPath = String.Empty
            End Try

            Dim zipToUnpack As String = OpenFile.FileName
            Dim targetDir As String = sExtractPath
            Using zip1 As ZipFile = ZipFile.Read(zipToUnpack)
                Dim e1 As ZipEntry
                ' here, we extract every entry
                For Each e1 In zip1
                    ' Each entry is extracted only when its resolved path stays inside targetDir.
                    ' Other entries are skipped without a message while the rest are still
                    ' extracted, and existing files are overwritten without prompting.
                    If Not IsEntryInsideFolder(targetDir, e1.FileName) Then Continue For
                    e1.Extract(targetDir, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using

            Dim oDataSet As DataSet = New DataSet()
            ' Only archives holding files/ExportCaseWorkFlow.xml are accepted. Any other ZIP gets
            ' the same warning as a wrong extension.
            If Not NetworkSecurity.FileExists(targetDir & "/files" & "/ExportCaseWorkFlow.xml") Then
                Dim customButtons As New List(Of String)
                customButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Me, "Please Choose appropriate file", GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
                Exit Sub
            End If
            ' The XML carries its own schema, because export writes it with WriteSchema, so column
            ' types are restored. An empty first table ends the import without a message.
            oDataSet.ReadXml(targetDir & "/files" & "/ExportCaseWorkFlow.xml")
            If oDataSet.Tables(0).Rows.Count = 0 Then
                Exit Sub
            End If
            Dim objectDataview1 As New ImportCasePlanDialog(oDataSet, targetDir)
            objectDataview1.Owner = Window.GetWindow(Me)
            objectDataview1.ShowDialog()

            ' After the import dialog the lookup is refilled with the current retired filter. If a
            ' plan was selected, its code is put back so the same plan stays shown. ReloadUDF
            ' refreshes the grids in both branches.
            If dxlookupCaseTypes.EditValue IsNot Nothing Then
                Dim strCaseType As String = CStr(dxlookupCaseTypes.EditValue)
                Dim oParams(0) As OleDbParameter
                oParams(0) = New OleDbParameter("@Retired", If(ChkRetired.IsChecked, "Y", "N"))
                dxlookupCaseTypes.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetCaseTypeLookupList"), oParams)
                dxlookupCaseTypes.EditValue = strCaseType
                ReloadUDF()
            Else
                Dim oParams(0) As OleDbParameter
                oParams(0) = New OleDbParameter("@Retired", If(ChkRetired.IsChecked, "Y", "N"))
                dxlookupCaseTypes.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetCaseTypeLookupList"), oParams)
                ReloadUDF()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether a ZIP entry name, combined with the base folder and normalised by
    ''' GetFullPath, still lies inside that folder. The base gets a trailing separator so that a
    ''' sibling such as "C:\Temp\ExportOld" does not count as inside "C:\Temp\Export". For base
    ''' "C:\Temp\Export", entry "files\a.xml" gives "C:\Temp\Export\files\a.xml" and True, while
    ''' "..\a.xml" gives "C:\Temp\a.xml" and False. Case is ignored, and a Nothing entry name counts
    ''' as empty.
    ''' </summary>
    Private Shared Function IsEntryInsideFolder(ByVal sBaseFolder As String, ByVal sEntryName As String) As Boolean
        Dim sBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(sBaseFolder), ".", sBaseFolder))
        Dim sSeparator As String = IO.Path.DirectorySeparatorChar.ToString()
        If Not sBase.EndsWith(sSeparator) Then sBase &= sSeparator
        Dim sTarget As String = IO.Path.GetFullPath(IO.Path.Combine(sBase, If(sEntryName, String.Empty)))
        ' Covers an entry that resolves to the base folder itself, which comes back without the
        ' trailing separator and would otherwise fail the StartsWith test below.
        If Not sTarget.EndsWith(sSeparator) AndAlso String.Equals(sTarget & sSeparator, sBase, StringComparison.OrdinalIgnoreCase) Then Return True
        Return sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Export flow: the plan's data set is loaded from "CaseExportAction" and written as
    ''' ExportCaseWorkFlow.xml, each referenced precedent document is added to the archive, and the
    ''' ZIP is saved where the user chooses. Nothing happens when no plan is selected, the query
    ''' fails, or its first table has no rows.
    ''' </summary>
    Private Sub barExport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barExport.Click
        Dim oDataSet As DataSet = Nothing
        Try
            If dxlookupCaseTypes.EditValue = Nothing Then
                Exit Sub
            Else
                Dim oParams(0) As OleDbParameter
                oParams(0) = New OleDbParameter("@WKTCODE", dxlookupCaseTypes.EditValue.ToString())
                Try
                    ' A failing query is swallowed and leaves oDataSet as Nothing, which the next
                    ' check turns into a silent exit.
                    oDataSet = moKHD.FillDataSetWithoutTransaction(GetSQLStatement("CaseExportAction"), oParams, True)
                Catch
                End Try
                If oDataSet Is Nothing Then
                    Exit Sub
                Else
                    Dim bEmpty As Boolean = True
                    If oDataSet.Tables IsNot Nothing AndAlso
                        oDataSet.Tables.Count > 0 AndAlso
                        oDataSet.Tables(0).Rows IsNot Nothing AndAlso
                        oDataSet.Tables(0).Rows.Count > 0 Then
                        bEmpty = False
                    End If
                    If bEmpty = True Then
                        Try
                            oDataSet.Dispose()
                        Catch
                        End Try
                        oDataSet = Nothing
                        Exit Sub
                    End If
                End If

            End If
            ' The XML and its schema are written to a relative path, so the file lands in the
            ' process's current directory. It is later added to the archive under the "files"
            ' folder, which is where barImport_Click looks for it.
            oDataSet.WriteXml("ExportCaseWorkFlow.xml", System.Data.XmlWriteMode.WriteSchema)
            Dim rows As DataRow() = oDataSet.Tables(0).Select("WKCODE='" & dxlookupCaseTypes.EditValue.ToString().Replace("'", "''") & "'")
            Using zip As ZipFile = New ZipFile
                Dim sExportFilePath As String = Globals.EvlavelTempFolderPath
                sExportFilePath = IO.Path.Combine(sExportFilePath, "CaseWorkFlowExport")
                ' The temp export folder is emptied first because documents downloaded from blob
                ' storage are staged there. If it cannot be prepared, the path is emptied and the
                ' whole precedent step is skipped, leaving only the XML in the archive.
                Try
                    If Not NetworkSecurity.DirectoryExists(sExportFilePath) Then NetworkSecurity.DirectoryCreate(sExportFilePath)
                    If NetworkSecurity.DirectoryExists(sExportFilePath) Then ClearFolder(sExportFilePath, False)
                Catch
                    sExportFilePath = String.Empty
                End Try

                If Not String.IsNullOrEmpty(sExportFilePath) Then
                    Dim oTbl As DataTable = Nothing
                    Dim x As Integer = 0
                    ' Documents come only from the first table that has a FILEPATH column; later
                    ' tables with that column are not read.
                    If oDataSet IsNot Nothing AndAlso
                        oDataSet.Tables IsNot Nothing Then
                        For x = 0 To oDataSet.Tables.Count - 1
                            If oDataSet.Tables(x).Columns IsNot Nothing AndAlso
                                oDataSet.Tables(x).Columns.Contains("FILEPATH") = True Then
                                oTbl = oDataSet.Tables(x)
                                Exit For
                            End If
                        Next
                    End If
                    If oTbl IsNot Nothing Then
                        If oTbl.Rows IsNot Nothing AndAlso
                            oTbl.Rows.Count > 0 Then
                            Dim oRow As DataRow
                            For Each oRow In oTbl.Rows
                                Dim strPrecedentFilePath As String = String.Empty
                                ' A DBNull FILEPATH makes CStr throw. The empty Catch leaves the
                                ' path empty, so that row adds no file.
                                Try
                                    strPrecedentFilePath = CStr(oRow("FILEPATH"))
                                Catch
                                End Try
                                Dim strPrecedentPathBase As String = String.Empty
                                Dim strPrecedentFileName As String = String.Empty
                                If Not String.IsNullOrEmpty(strPrecedentFilePath) Then
                                    ' Each path is made relative to the precedent folder it starts
                                    ' with, testing the UNC form first and ignoring case, and a
                                    ' leading backslash is then dropped. For example, with
                                    ' PrecedentFolder "P:\Prec", "P:\Prec\Letters\Welcome.docx"
                                    ' becomes "Letters\Welcome.docx". Paths under neither folder
                                    ' are skipped.
                                    If strPrecedentFilePath.ToLower.IndexOf(Globals.PrecedentFolderUNC.ToLower) = 0 Then
                                        strPrecedentPathBase = Globals.PrecedentFolderUNC
                                    ElseIf strPrecedentFilePath.ToLower.IndexOf(Globals.PrecedentFolder.ToLower) = 0 Then
                                        strPrecedentPathBase = Globals.PrecedentFolder
                                    End If
                                    If Not String.IsNullOrEmpty(strPrecedentPathBase) Then
                                        strPrecedentFileName = strPrecedentFilePath.Substring(strPrecedentPathBase.Length)
                                        If Not String.IsNullOrEmpty(strPrecedentFileName) AndAlso
                                            strPrecedentFileName.Substring(0, 1) = "\" Then
                                            strPrecedentFileName = strPrecedentFileName.Substring(1)
                                        End If
                                    End If
                                    If Not String.IsNullOrEmpty(strPrecedentFileName) Then
                                        ' With blob storage the document must first be found in
                                        ' the templates folder and then be downloaded into the
                                        ' export folder. Any exception or non-success result at
                                        ' either step leaves the file out without a message.
                                        If Globals.UseAzureBlobStorage = True Then
                                            Dim oDocCheckResult As KHAzureFunctions.AzureResult = Nothing
                                            Try
                                                oDocCheckResult = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(strPrecedentFileName, Globals.AzureBlobStorageTemplatesFolder)
                                            Catch
                                            End Try
                                            If oDocCheckResult IsNot Nothing Then
                                                If oDocCheckResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                                    oDocCheckResult = Nothing
                                                    Try
                                                        oDocCheckResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzure(strPrecedentFileName, Globals.AzureBlobStorageTemplatesFolder, sExportFilePath, strPrecedentFileName)
                                                    Catch
                                                    End Try
                                                Else
                                                    oDocCheckResult = Nothing
                                                End If
                                                If oDocCheckResult IsNot Nothing Then
                                                    If oDocCheckResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                                        Dim strRelativeFolderPath As String = String.Empty
                                                        ' The part of the relative name before the last
                                                        ' backslash becomes the folder inside the archive;
                                                        ' for example, "Letters\Welcome.docx" is stored
                                                        ' under "Letters". A bare file name goes to the
                                                        ' archive root.
                                                        If strPrecedentFileName.LastIndexOf("\") > -1 Then
                                                            strRelativeFolderPath = strPrecedentFileName.Substring(0, strPrecedentFileName.LastIndexOf("\"))
                                                        End If
                                                        zip.AddFile(IO.Path.Combine(sExportFilePath, strPrecedentFileName), strRelativeFolderPath)
                                                    End If
                                                End If
                                            End If
                                        Else
                                            Dim strRelativeFolderPath As String = String.Empty
                                            If strPrecedentFileName.LastIndexOf("\") > -1 Then
                                                strRelativeFolderPath = strPrecedentFileName.Substring(0, strPrecedentFileName.LastIndexOf("\"))
                                            End If

                                            ' Without blob storage the file is read from
                                            ' Globals.PrecedentFolderUNC plus the relative name,
                                            ' whichever base the path was matched against above.
                                            zip.AddFile(IO.Path.Combine(Globals.PrecedentFolderUNC, strPrecedentFileName), strRelativeFolderPath)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        Try
                            oTbl.Dispose()
                        Catch
                        End Try
                        oTbl = Nothing
                    End If
                End If
                ' The XML is placed under "files" in the archive, next to any document folders
                ' added above.
                zip.AddFile("ExportCaseWorkFlow.xml", "files")
                Dim OpenFile As New System.Windows.Forms.SaveFileDialog
                OpenFile.Filter = "ZIP Files|*.zip"
                If OpenFile.ShowDialog Then
                    If OpenFile.FileName = "" Then
                        Exit Sub
                    End If
                    Dim oInfo As New System.IO.FileInfo(OpenFile.FileName)
                    ' A chosen name without a ".zip" extension gets one appended: "Plan1" is saved
                    ' as "Plan1.zip", while "Plan1.ZIP" is kept. Cancelling the dialog leaves the
                    ' archive unsaved.
                    If oInfo.Extension.ToLower <> ".zip" Then
                        zip.Save(OpenFile.FileName + ".zip")
                    Else
                        zip.Save(OpenFile.FileName)
                    End If
                End If
            End Using

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' The data set is disposed once the Try ends, including after a logged error.
        If oDataSet IsNot Nothing Then
            Try
                oDataSet.Dispose()
            Catch
            End Try
            oDataSet = Nothing
        End If
    End Sub

    Private Sub barTop_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barTop.Click
        ' The four move buttons pass 0, -1, 1 and 9999 unchanged as @Change to ReOrder. They do
        ' nothing unless an action row is selected.
        If dxgCaseActions.GetSelectedRowHandles.Count > 0 Then
            ReOrder(0)
        End If
    End Sub

    Private Sub barUpOne_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barUpOne.Click
        If dxgCaseActions.GetSelectedRowHandles.Count > 0 Then
            ReOrder(-1)
        End If
    End Sub

    Private Sub barDownOne_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barDownOne.Click
        If dxgCaseActions.GetSelectedRowHandles.Count > 0 Then
            ReOrder(1)
        End If
    End Sub

    Private Sub barBottom_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barBottom.Click
        If dxgCaseActions.GetSelectedRowHandles.Count > 0 Then
            ReOrder(9999)
        End If
    End Sub

    Private Sub barSelectAction_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barSelectAction.Click
        ' SelectActionDialog opens only for a non-blank plan code, and the actions grid is
        ' reloaded afterwards whatever the dialog returns.
        If dxlookupCaseTypes.EditValue IsNot Nothing Then
            If dxlookupCaseTypes.EditValue.ToString.Trim.Length > 0 Then
                Dim objectdataview1 As New SelectActionDialog(dxlookupCaseTypes.EditValue.ToString())
                objectdataview1.Owner = Window.GetWindow(Me)
                objectdataview1.ShowDialog()

                dxgCaseActions.ItemsSource = LoadCaseActions(dxlookupCaseTypes.EditValue.ToString.Trim)
            End If
        End If
    End Sub

    Private Sub barReport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barReport.Click
        Try
            ' Convert.ToString turns a Nothing selection into "", so an empty plan ends the
            ' handler before any query.
            If Convert.ToString(dxlookupCaseTypes.EditValue).Trim.Length = 0 Then Exit Sub

            BusyOrNot.SetBusy()
            Dim params(0) As OleDbParameter
            params(0) = New OleDbParameter("@reportname", "Workflow Report")
            ' The report is found by its name. If the scalar query returns nothing, 0 is passed as
            ' the report ID. The plan reaches obdanor.DynamicParameter as "Workflow;" followed by
            ' the trimmed code, for example "Workflow;PROB".
            Dim reportDetailId As Object = moKHD.ExecuteScalar(GetSQLStatement("ReportGetReportFilePath"), params, True)

            Dim dynamicContribution As Window = New obdanor.DynamicParameter(IIf(reportDetailId = Nothing, 0, Convert.ToInt64(reportDetailId)), Nothing, Nothing, Nothing, "Workflow;" & Convert.ToString(dxlookupCaseTypes.EditValue).Trim(), "Yes", "", True)
            dynamicContribution.Owner = Window.GetWindow(Me)
            dynamicContribution.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub gcTVCaseActions_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gcTVCaseActions.RowDoubleClick
        ' Double-clicking opens CaseActionWindow in "Modify" mode with an empty plan argument.
        ' Unlike ModifyAction, it does not reload the grid afterwards.
        If dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE") IsNot Nothing Then
            'Modify
            Dim objectdataview As New CaseActionWindow("Modify", dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString.Trim, "")
            objectdataview.Owner = Window.GetWindow(Me)
            objectdataview.ShowDialog()
        End If
    End Sub

    Private Sub gvAddMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Add()
        LoadCaseTypeLookup()
    End Sub

    Private Sub gvChangeMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        ' The menu item's templated parent holds the grid as its first visual child. The grid's
        ' table view exposes the context-menu info for the clicked row, and that row's first
        ' non-fixed cell holds the plan code, which is selected in the lookup and passed to
        ' Modify.
        Dim CellMenuInfo As DevExpress.Xpf.Grid.GridCellMenuInfo = CType(CType(CType(System.Windows.Media.VisualTreeHelper.GetChild(CType(sender, DevExpress.Xpf.Bars.BarButtonItem).TemplatedParent, 0), DevExpress.Xpf.Grid.GridControl).View, DevExpress.Xpf.Grid.TableView).GridMenu.MenuInfo, DevExpress.Xpf.Grid.GridCellMenuInfo)
        dxlookupCaseTypes.SelectedItem = CType(CType(CellMenuInfo.Row, DevExpress.Xpf.Grid.ColumnsRowDataBase).FixedNoneCellData(0), DevExpress.Xpf.Grid.EditGridCellData).Value
        Modify(CStr(CType(CType(CellMenuInfo.Row, DevExpress.Xpf.Grid.ColumnsRowDataBase).FixedNoneCellData(0), DevExpress.Xpf.Grid.EditGridCellData).Value))
    End Sub

    Private Sub gvDeleteMenu_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Try
            Dim CellMenuInfo As DevExpress.Xpf.Grid.GridCellMenuInfo = CType(CType(CType(System.Windows.Media.VisualTreeHelper.GetChild(CType(sender, DevExpress.Xpf.Bars.BarButtonItem).TemplatedParent, 0), DevExpress.Xpf.Grid.GridControl).View, DevExpress.Xpf.Grid.TableView).GridMenu.MenuInfo, DevExpress.Xpf.Grid.GridCellMenuInfo)
            Dim Params(0) As System.Data.OleDb.OleDbParameter
            Params(0) = New System.Data.OleDb.OleDbParameter("@WKCODE", CType(CType(CellMenuInfo.Row, DevExpress.Xpf.Grid.ColumnsRowDataBase).FixedNoneCellData(0), DevExpress.Xpf.Grid.EditGridCellData).Value)
            ' DeleteCaseType reports the affected-row count. A count of zero or less means nothing
            ' was deleted, and the CaseTypeExists message is shown. The lookup is refilled and its
            ' popup closed in either case.
            Dim rowsaffected As Integer = moKHD.ExecuteNonQuery(GetSQLStatement("DeleteCaseType"), Params, True)
            If rowsaffected <= 0 Then
                Dim custombuttons As New List(Of String)
                custombuttons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("CaseTypeExists", "", Globals.CaseLabel), GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, custombuttons, Nothing, 1)
            End If

            LoadCaseTypeLookup()
            dxlookupCaseTypes.ClosePopup()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub bAdd_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bAdd.ItemClick
        AddAction()
    End Sub

    Private Sub bDelete_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bDelete.ItemClick
        If dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE") IsNot Nothing Then
            Dim aCustomButtons As New List(Of String)
            aCustomButtons.Add(KHSkin.GetResourceString("YesButton"))
            aCustomButtons.Add(KHSkin.GetResourceString("NoButton"))
            Dim iShowResult As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("AboutToDelete"), GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, aCustomButtons, Nothing, 1)
            If iShowResult = 1 Then
                'Deleted clicked
                DeleteAction()
            End If
        End If
    End Sub

    Private Sub bModify_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bModify.ItemClick
        ModifyAction()
    End Sub

    Private Sub bChangeCaseButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bChangeCaseButton.Click
        ' EditValue is converted to String here, so Nothing or "" skips the change. The lookup is
        ' refilled afterwards so an edited description appears.
        If Not String.IsNullOrEmpty(dxlookupCaseTypes.EditValue) Then
            Modify(dxlookupCaseTypes.EditValue)
            LoadCaseTypeLookup()
        End If
    End Sub

    ''' <summary>
    ''' Dispatches clicks from the button grids by Name. Grids whose name starts with
    ''' "dpTimeLedger_" are kept in m_oGrid and start tmrClickedRibbonBarItem at a 1 ms interval.
    ''' The other names map to user-defined-field actions: edit and the four moves require a
    ''' selected row, while DeleteUDF checks the selection itself.
    ''' </summary>
    Private Sub dpAddContact_MouseUp_1(sender As Object, e As Input.MouseButtonEventArgs)
        Dim oMenuGrid As Grid = TryCast(sender, Grid)
        If oMenuGrid IsNot Nothing Then
            If oMenuGrid.Name.IndexOf("dpTimeLedger_") = 0 Then
                m_oGrid = oMenuGrid
                tmrClickedRibbonBarItem = New System.Windows.Forms.Timer()
                tmrClickedRibbonBarItem.Interval = 1
                tmrClickedRibbonBarItem.Enabled = True
            Else
                Select Case TryCast(sender, Grid).Name
                    'case "dpAddSystemFields" is functionality for Add button onClick
                    Case "dpAddSystemFields"
                        AddSystemFields()
                    Case "dpEditSystemFields"
                        If gvUserDefineFields.GetSelectedRowHandles.Count > 0 Then
                            EditSystemFields()
                        End If
                    Case "dpDeleteSystemFields"
                        DeleteUDF()
                    Case "dpBringFirst"
                        If gvUserDefineFields.GetSelectedRowHandles.Count > 0 Then
                            ' As with actions, 0, -1, 1 and 9999 are passed unchanged as @CHANGE
                            ' to ReorderTemplate.
                            ReorderTemplate(0)
                        End If
                    Case "dpPriviousRecord"
                        If gvUserDefineFields.GetSelectedRowHandles.Count > 0 Then
                            ReorderTemplate(-1)
                        End If
                    Case "dpNextRecord"
                        If gvUserDefineFields.GetSelectedRowHandles.Count > 0 Then
                            ReorderTemplate(1)
                        End If
                    Case "dpBringLast"
                        If gvUserDefineFields.GetSelectedRowHandles.Count > 0 Then
                            ReorderTemplate(9999)
                        End If
                End Select
            End If
        End If
    End Sub

    Private Sub bInsert_ItemClick_1(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        AddSystemFields()
    End Sub

    Private Sub bChange_ItemClick_1(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        EditSystemFields()
    End Sub

    Private Sub bDeleteUDF_ItemClick_1(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        DeleteUDF()
    End Sub

    Private Sub viewUserDefineFields_RowDoubleClick_1(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        AddSystemFields()
    End Sub

    Private Sub dpDocumentAssists_MouseUp_1(sender As Object, e As Input.MouseButtonEventArgs)
        StartDocAssist()
    End Sub

    ''' <summary>Document Assist's code (message 4099) is pasted into the field that has the focus here.</summary>
    Public Sub PasteDocAssistCode() Implements DocAssistHost.PasteDocAssistCode
        DatabaseWindow.PasteDocAssistCode(Me)
    End Sub

    Private Sub barPrintAction_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles barPrintAction.Click
        Try
            BusyOrNot.SetBusy()
            Dim params(0) As OleDbParameter
            ' The plan's documents come from "GetDocumentsFilePath". Each row whose FILEPATH
            ' exists is printed in turn, and missing files are skipped without notice.
            params(0) = New OleDbParameter("@CasePlan", dxlookupCaseTypes.EditValue.ToString.Trim())
            Dim oTemplateTable As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetDocumentsFilePath"), params)

            If oTemplateTable IsNot Nothing AndAlso oTemplateTable.Rows.Count > 0 Then
                For Each x As DataRow In oTemplateTable.Rows
                    If NetworkSecurity.FileExists(x("FILEPATH").ToString.Trim) Then
                        _PrintFilePath = x("FILEPATH").ToString.Trim()
                        Dim pd As New System.Drawing.Printing.PrintDocument()
                        ' The extension is taken after the last dot of the part after the last
                        ' backslash, then upper-cased; for example, "P:\Docs\logo.png" gives
                        ' "PNG". A name with no dot gives "" and goes to the shell.
                        Dim idx As Integer = _PrintFilePath.LastIndexOf("\")
                        Dim file As String
                        If idx > -1 Then
                            file = _PrintFilePath.Substring(idx + 1)
                        Else
                            file = _PrintFilePath
                        End If
                        idx = file.LastIndexOf(".")
                        Dim ext As Object
                        If idx > -1 Then
                            ext = file.Substring(idx + 1).ToUpper
                        Else
                            ext = ""
                        End If

                        Select Case ext
                            Case "JPG", "JPEG", "GIF", "PNG", "BMP", "ICO"
                                ' Image files print in-process. _PrintFilePath was set above, and
                                ' Print raises PrintPage on this thread, so GraphicPrint draws
                                ' that same file.
                                AddHandler pd.PrintPage, AddressOf GraphicPrint
                                pd.Print()
                            Case Else
                                _PrintFilePath = x("FILEPATH").ToString.Trim()
                                Dim printProcess As New Process()
                                ' Other files go to the shell's "print" verb in a hidden window,
                                ' which needs an application registered for that verb. The
                                ' five-second sleep pauses before the next row is handled and
                                ' blocks the UI thread meanwhile.
                                printProcess.StartInfo = New ProcessStartInfo() With {.UseShellExecute = True, .Verb = "print", .WindowStyle = ProcessWindowStyle.Hidden, .FileName = _PrintFilePath}
                                printProcess.Start()

                                BusyOrNot.SetBusy()
                                System.Threading.Thread.Sleep(5000)
                        End Select

                    End If
                Next
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the whole image scaled to the page's visible clip bounds on a single page. The image
    ''' is loaded from _PrintFilePath and disposed after drawing.
    ''' </summary>
    Private Sub GraphicPrint(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
        Using oImage As System.Drawing.Image = System.Drawing.Image.FromFile(_PrintFilePath)
            e.Graphics.DrawImage(oImage, e.Graphics.VisibleClipBounds)
        End Using
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Escape closes the window directly, so Window_Closing still runs but the steps of
    ''' btnCancel_Click do not.
    ''' </summary>
    Private Sub CaseWorkFlowSetup_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then
            Close()
        End If
    End Sub

    Private Sub ChkRetired_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChkRetired.Checked
        LoadCaseTypeLookup()
        If dxlookupCaseTypes.EditValue Is Nothing Then
            dxgCaseActions.ItemsSource = LoadCaseActions("")
        Else
            dxgCaseActions.ItemsSource = LoadCaseActions(dxlookupCaseTypes.EditValue.ToString.Trim())
        End If
    End Sub

    Private Sub ChkRetired_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChkRetired.Unchecked
        LoadCaseTypeLookup()
        If dxlookupCaseTypes.EditValue Is Nothing Then
            dxgCaseActions.ItemsSource = LoadCaseActions("")
        Else
            dxgCaseActions.ItemsSource = LoadCaseActions(dxlookupCaseTypes.EditValue.ToString.Trim())
        End If
    End Sub

    Private Sub tcMain_SelectionChanged(sender As Object, e As DevExpress.Xpf.Core.TabControlSelectionChangedEventArgs) Handles tcMain.SelectionChanged
        ' The tree is loaded only the first time the tab is shown after a plan change. Any pending
        ' timer is discarded and a fresh 100 ms one started, so the load runs after the tab switch
        ' and only once per start.
        If tcMain.SelectedItem Is tiDocFolders AndAlso mbDocFoldersLoaded = False Then
            If tmrShowDocFolders IsNot Nothing Then
                tmrShowDocFolders.Stop()
                tmrShowDocFolders.Enabled = False
                tmrShowDocFolders = Nothing
            End If
            tmrShowDocFolders = New System.Windows.Forms.Timer
            tmrShowDocFolders.Interval = 100
            tmrShowDocFolders.Start()
        End If
    End Sub

    ''' <summary>
    ''' True once the doc-folder tree has been loaded for the current plan; each plan change resets
    ''' it.
    ''' </summary>
    Private mbDocFoldersLoaded As Boolean
    Private WithEvents tmrShowDocFolders As System.Windows.Forms.Timer
    ''' <summary>
    ''' The timer is one-shot: it is stopped and dropped before loading. After the load, the header
    ''' and the other tabs are re-enabled and the save/undo buttons hidden, the same state as after
    ''' a save or undo.
    ''' </summary>
    Private Sub tmrShowDocFolders_Tick(sender As Object, e As System.EventArgs) Handles tmrShowDocFolders.Tick
        If tmrShowDocFolders IsNot Nothing Then
            tmrShowDocFolders.Stop()
            tmrShowDocFolders.Enabled = False
            tmrShowDocFolders = Nothing
        End If
        dfControl.ReloadTreeview()
        mbDocFoldersLoaded = True
        gHeader.IsEnabled = True
        tiActions.IsEnabled = True
        tiInfo.IsEnabled = True
        gDocFolderButtons.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' While folder edits are unsaved, the plan header and the actions and info tabs are disabled,
    ''' so the plan cannot be switched under pending changes. The save/undo buttons are shown only
    ''' in that state.
    ''' </summary>
    Private Sub dfControl_DirtyStatusChanged(bDirty As Boolean) Handles dfControl.DirtyStatusChanged
        gHeader.IsEnabled = Not bDirty
        tiActions.IsEnabled = Not bDirty
        tiInfo.IsEnabled = Not bDirty
        If bDirty Then
            gDocFolderButtons.Visibility = System.Windows.Visibility.Visible
        Else
            gDocFolderButtons.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub btnSaveDocFolders_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSaveDocFolders.Click
        ' Save writes the changes and reloads the tree from the database. Undo below only reloads,
        ' which drops the unsaved edits.
        dfControl.SaveChanges()
        dfControl.ReloadTreeview()
        gHeader.IsEnabled = True
        tiActions.IsEnabled = True
        tiInfo.IsEnabled = True
        gDocFolderButtons.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    Private Sub btnUndoDocFolders_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUndoDocFolders.Click
        dfControl.ReloadTreeview()
        gHeader.IsEnabled = True
        tiActions.IsEnabled = True
        tiInfo.IsEnabled = True
        gDocFolderButtons.Visibility = System.Windows.Visibility.Collapsed
    End Sub

    Private Sub bCopyCaseButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles bCopyCaseButton.Click
        ' Copy stores only the plan code on the main window's current action. Nothing is written
        ' to the database until btnCasePlanOk_Click.
        If dxlookupCaseTypes.EditValue Is Nothing Then

            Dim customButtons As New List(Of String)
            customButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("CasePlan", Globals.CaseLabel), GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
            Exit Sub
        Else
            oMainWindow.moCurrentAction.Caseworkflow = dxlookupCaseTypes.EditValue
            bPasteCaseButton.IsEnabled = True
        End If
    End Sub

    Private Sub bPasteCaseButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles bPasteCaseButton.Click
        If oMainWindow.moCurrentAction.Caseworkflow = "" Then
            Dim customButtons As New List(Of String)
            customButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("CasePlan", Globals.CaseLabel), GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
            Exit Sub
        Else
            PopupCasePlan.IsOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Pastes the copied plan under a new code and description through "CopyPasteCasePlan", then
    ''' duplicates its documents on disk. Both text boxes must be non-blank.
    ''' </summary>
    Private Sub btnCasePlanOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCasePlanOk.Click
        Try
            BusyOrNot.SetBusy()
            If String.IsNullOrEmpty(txtCasePlan.Text.Trim) Then
                Dim customButtons As New List(Of String)
                customButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("EnterCode"), GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
                Exit Sub
            End If
            If String.IsNullOrEmpty(txtDescription.Text.Trim) Then
                Dim customButtons As New List(Of String)
                customButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("EnterDescription"), GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
                Exit Sub
            End If
            ' The stored statement reports through the output @Result. A value of 0 shows
            ' CaseTypeExists for the new code, 2 shows ActionCountExceed, and any other value
            ' continues. On 0 or 2 the popup stays open with its text, so the user can enter
            ' another code.
            Dim oOutParam As New System.Data.OleDb.OleDbParameter("@Result", 0)
            Dim oParams(3) As System.Data.OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@CasePlan", oMainWindow.moCurrentAction.Caseworkflow)
            oParams(1) = New System.Data.OleDb.OleDbParameter("@NewCasePlan", txtCasePlan.Text.Trim)
            oParams(2) = New System.Data.OleDb.OleDbParameter("@Description", txtDescription.Text.Trim)
            oParams(3) = oOutParam
            oOutParam.Direction = ParameterDirection.Output
            Dim oTbl As DataTable = Nothing
            Dim oDS As DataSet = moKHD.FillDataSet(GetSQLStatement("CopyPasteCasePlan"), oParams, True)
            ' The result table with an OldDocumentPath column lists the documents to duplicate for
            ' the new plan. If several tables have that column, the last one is used.
            For Each oT As DataTable In oDS.Tables
                If oT.Columns.Contains("OldDocumentPath") Then
                    oTbl = oT
                End If
            Next
            BusyOrNot.SetBusy()
            If oOutParam.Value = 0 Then
                Dim customButtons As New List(Of String)
                customButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("CaseTypeExists", txtCasePlan.Text.Trim, Globals.CaseLabel), GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
                Exit Sub
            ElseIf oOutParam.Value = 2 Then
                Dim customButtons As New List(Of String)
                customButtons.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), GetResourceString("ActionCountExceed"), GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Critical, customButtons, Nothing, 1)
                Exit Sub
            End If
            If oTbl IsNot Nothing Then
                For Each oRow As DataRow In oTbl.Rows
                    ' A missing source file is reported and skipped while the other files are
                    ' still copied. A folder that cannot be created ends the paste at once. An
                    ' existing target file is never overwritten.
                    If Not NetworkSecurity.FileExists(oRow("OldDocumentPath")) Then
                        Dim customButtons As New List(Of String)
                        customButtons.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), GetResourceString("FileNotFoundWithPath", CStr(oRow("OldDocumentPath"))), GetResourceString("CaseActionFlow", Globals.CaseLabel), MessageDialog.IconType.Warning, customButtons, Nothing, 1)
                    Else
                        Dim strNewFolder As String = oRow("NewDocumentFolder").ToString.Trim
                        Dim strNewDoc As String = oRow("NewDocumentPath").ToString.Trim
                        If Not NetworkSecurity.DirectoryExists(strNewFolder) Then
                            Try
                                NetworkSecurity.DirectoryCreate(strNewFolder)
                            Catch ex As Exception
                                Dim customButtons As New List(Of String)
                                customButtons.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(Window.GetWindow(Me), GetResourceString("ErrorCreateStorageFolder", strNewFolder), GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, customButtons, Nothing, 1)
                                Exit Sub
                            End Try
                        End If
                        If Not NetworkSecurity.FileExists(strNewDoc) Then
                            NetworkSecurity.FileCopy(oRow("OldDocumentPath").ToString.Trim, strNewDoc)
                        End If
                    End If
                Next
            End If
            ' On success the new plan is selected, the popup is cleared and closed, and the copied
            ' code is dropped, so Paste stays disabled until the next Copy.
            LoadCaseTypeLookup()
            dxlookupCaseTypes.EditValue = txtCasePlan.Text.Trim()
            BusyOrNot.SetBusy()

            PopupCasePlan.IsOpen = False
            txtCasePlan.Text = ""
            txtDescription.Text = ""
            oMainWindow.moCurrentAction.Caseworkflow = ""
            bPasteCaseButton.IsEnabled = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Cancelling only clears and closes the popup. The copied plan code is kept, so Paste stays
    ''' available.
    ''' </summary>
    Private Sub btnCasePlanCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCasePlanCancel.Click
        PopupCasePlan.IsOpen = False
        txtCasePlan.Text = ""
        txtDescription.Text = ""
    End Sub

    ''' <summary>
    ''' Opens AddCaseTypeDialog with an empty code. On OK the lookup is refilled, and the new plan
    ''' is selected if NewAddedCaseType has been filled meanwhile.
    ''' </summary>
    Public Sub Add()
        NewAddedCaseType = String.Empty
        Dim objectdataview As New AddCaseTypeDialog(String.Empty)
        objectdataview.Owner = Window.GetWindow(Me)
        objectdataview.Topmost = False
        dxlookupCaseTypes.ClosePopup()
        If objectdataview.ShowDialog Then
            LoadCaseTypeLookup()

            If NewAddedCaseType <> String.Empty Then
                dxlookupCaseTypes.EditValue = NewAddedCaseType
            End If

        End If
    End Sub

    Public Sub Modify(ByVal strCaseTypeCode As String)
        Try
            Dim objectdataview As New AddCaseTypeDialog(strCaseTypeCode)
            objectdataview.Owner = Window.GetWindow(Me)
            objectdataview.Topmost = False
            objectdataview.Focus()
            ' The code is put into the lookup before the dialog opens, so the plan being edited is
            ' the one shown. On OK the lookup is refilled and the actions reloaded. Errors are
            ' logged, not shown.
            dxlookupCaseTypes.EditValue = strCaseTypeCode
            dxlookupCaseTypes.ClosePopup()
            If objectdataview.ShowDialog Then
                LoadCaseTypeLookup()

                If dxlookupCaseTypes.EditValue Is Nothing Then
                    dxgCaseActions.ItemsSource = LoadCaseActions("")
                Else
                    dxgCaseActions.ItemsSource = LoadCaseActions(dxlookupCaseTypes.EditValue.ToString.Trim())
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens CaseActionWindow in "ADD" mode for the selected plan. The actions grid is reloaded
    ''' only when the window returns True and a plan is selected.
    ''' </summary>
    Private Sub AddAction()
        'Add
        Dim objectdataview As New CaseActionWindow("ADD", "", dxlookupCaseTypes.EditValue)

        objectdataview.Owner = Window.GetWindow(Me)
        If objectdataview.ShowDialog Then
            If dxlookupCaseTypes.EditValue IsNot Nothing Then
                dxgCaseActions.ItemsSource = LoadCaseActions(dxlookupCaseTypes.EditValue.ToString.Trim)
            End If

        End If
    End Sub

    Private Sub ModifyAction()
        If dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE") IsNot Nothing Then
            Dim objectdataview As New CaseActionWindow("Modify", dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString.Trim, dxlookupCaseTypes.EditValue.ToString)


            objectdataview.Owner = Window.GetWindow(Me)
            If objectdataview.ShowDialog Then

                If dxlookupCaseTypes.EditValue IsNot Nothing Then
                    ' The action code is read again after the window closes and before the reload,
                    ' so SelectDiaryItem can focus the same action in the refreshed grid.
                    Dim strActionCode As String = dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString.Trim
                    dxgCaseActions.ItemsSource = LoadCaseActions(dxlookupCaseTypes.EditValue.ToString.Trim)
                    SelectDiaryItem(strActionCode)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The row is identified by plan code, action code and SEQ together, and the grid is reloaded
    ''' afterwards. Only exceptions are reported (to the log); the statement's return value is not
    ''' checked.
    ''' </summary>
    Private Sub DeleteAction()
        Try
            If dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE") IsNot Nothing Then
                Dim Params(2) As System.Data.OleDb.OleDbParameter
                Params(0) = New System.Data.OleDb.OleDbParameter("@WKCODE", dxlookupCaseTypes.EditValue.ToString.Trim())
                Params(1) = New System.Data.OleDb.OleDbParameter("@ACTIONCODE", dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString.Trim())
                Params(2) = New System.Data.OleDb.OleDbParameter("@Seq", dxgCaseActions.GetFocusedRowCellValue("SEQ").ToString.Trim())
                moKHD.ExecuteScalar(GetSQLStatement("DeleteTemplateAction"), Params, True)


                dxgCaseActions.ItemsSource = LoadCaseActions(dxlookupCaseTypes.EditValue.ToString.Trim)

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the focused action and the step to "ChangeWorkActionTypeOrder". The Finally block
    ''' reloads the grid and reselects the action even when the statement fails, so the grid shows
    ''' what is stored.
    ''' </summary>
    Public sub ReOrder(ByVal iChange as Integer) 
        Dim strActionCode As String = string.Empty
        Try
            If dxgCaseActions.GetSelectedRowHandles.Count > 0 Then
                strActionCode = CType(dxgCaseActions.GetRow(gcTVCaseActions.FocusedRowHandle), System.Data.DataRowView)("ACTIONCODE").ToString().Trim()
            End If
            Dim Params(2) As System.Data.OleDb.OleDbParameter
            Params(0) = New System.Data.OleDb.OleDbParameter("@WorkType", dxlookupCaseTypes.EditValue.ToString())
            Params(1) = New System.Data.OleDb.OleDbParameter("@ActionCode", strActionCode)
            Params(2) = New System.Data.OleDb.OleDbParameter("@Change", iChange)
            moKHD.ExecuteNonQuery(GetSQLStatement("ChangeWorkActionTypeOrder"), Params, True)
        Catch ex as Exception
            Application.LogHandledError(ex)
        Finally
            ' ItemsSource is cleared before the new table is assigned, so the grid rebinds to the
            ' fresh table.
            dxgCaseActions.ItemsSource = Nothing
            dxgCaseActions.ItemsSource = LoadCaseActions(dxlookupCaseTypes.EditValue.ToString.Trim)
            SelectDiaryItem(strActionCode)
        End Try
    end sub

    ''' <summary>
    ''' Same pattern for user-defined fields, which are keyed by UDUVCODE, UDFILE and UDWKCODE.
    ''' ReloadUDF in Finally refreshes all three grids, and SelectedText refocuses the moved field
    ''' by its code.
    ''' </summary>
    Public Sub ReorderTemplate(ByVal _iChange As Integer)
        Dim _Actioncode As String = string.Empty
        Try
            _Actioncode = CStr(gvUserDefineFields.GetFocusedRowCellValue("UDUVCODE"))
            Dim Params(3) As System.Data.OleDb.OleDbParameter
            Params(0) = New System.Data.OleDb.OleDbParameter("@UDUVCODE", gvUserDefineFields.GetFocusedRowCellValue("UDUVCODE").ToString().Trim())
            Params(1) = New System.Data.OleDb.OleDbParameter("@UDFILE", gvUserDefineFields.GetFocusedRowCellValue("UDFILE").ToString().Trim())
            Params(2) = New System.Data.OleDb.OleDbParameter("@UDWKCODE", gvUserDefineFields.GetFocusedRowCellValue("UDWKCODE").ToString().Trim())
            Params(3) = New System.Data.OleDb.OleDbParameter("@CHANGE", _iChange)
            moKHD.ExecuteNonQuery(GetSQLStatement("ChangeUDFTemplateOrder"), Params, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        Finally
            gvUserDefineFields.ItemsSource = Nothing
            ReloadUDF()
            SelectedText(_Actioncode)

        End Try
    End Sub


    ''' <summary>
    ''' Finds the action's row by its position in the bound DataTable, clears the current selection,
    ''' then selects and focuses the grid row with that number. The code is compared with column
    ''' ordinal 3, so the query's fourth column must hold the action code. An empty or missing table
    ''' selects nothing.
    ''' </summary>
    Public Sub SelectDiaryItem(ByVal strActionCode As String)
        Dim objDataTable As System.Data.DataTable = TryCast(dxgCaseActions.ItemsSource, System.Data.DataTable)
        If objDataTable IsNot Nothing AndAlso objDataTable.Rows IsNot Nothing AndAlso objDataTable.Rows.Count <> 0 Then
            Dim nRow As Integer = 0
            Dim bFound As Boolean = False
            For nRow = 0 To objDataTable.Rows.Count - 1
                Dim objRow As DataRow = objDataTable.Rows(nRow)
                If objRow.IsNull("ACTIONCODE") = False Then
                    If objRow(3).ToString.Trim = strActionCode Then
                        bFound = True
                        Exit For
                    End If
                End If
            Next
            If bFound Then
                ' Selected items are removed from the front one at a time until none remain.
                While dxgCaseActions.SelectedItems.Count > 0
                    dxgCaseActions.SelectedItems.Remove(dxgCaseActions.SelectedItems.Item(0))
                End While
                dxgCaseActions.SelectItem(nRow)
                dxgCaseActions.View.Focus()
                dxgCaseActions.View.FocusedRowHandle = nRow
            End If
        End If
    End Sub

    Private Sub LoadCaseTypeLookup()
        Dim oParams(0) As OleDbParameter
        Dim strRetired As String = If(ChkRetired.IsChecked, "Y", "N")
        oParams(0) = New OleDbParameter("@Retired", strRetired)
        dxlookupCaseTypes.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetCaseTypeLookupList"), oParams)
    End Sub

    ''' <summary>
    ''' Returns the plan's actions from "GetCaseActionsForCaseType", or Nothing when the code is
    ''' Nothing. Callers bind the result directly to dxgCaseActions.
    ''' </summary>
    Public Function LoadCaseActions(ByVal casetype As String) As DataTable
        LoadCaseActions = Nothing
        If casetype IsNot Nothing Then
            Dim oCaseTypeParam As New System.Data.OleDb.OleDbParameter("@CaseType", casetype)
            LoadCaseActions = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetCaseActionsForCaseType"), oCaseTypeParam)
        End If
    End Function

    ''' <summary>
    ''' Fills the second plan grid, the one the Word export prints, with "GetCasePlan" for the plan.
    ''' </summary>
    Private Sub LoadCaseActions1(ByVal WorkType As String)
        Dim oCasePlanParam As New System.Data.OleDb.OleDbParameter("@CasePlan", WorkType)
        dxgCaseActions1.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetCasePlan"), oCasePlanParam)
    End Sub

    ''' <summary>
    ''' User-defined-field counterpart of SelectDiaryItem. Here too the fourth column (ordinal 3)
    ''' must hold the code being matched, and both sides are trimmed.
    ''' </summary>
    Sub SelectedText(ByVal _strCode As String)
        Dim objDataTable As System.Data.DataTable = TryCast(gvUserDefineFields.ItemsSource, System.Data.DataTable)
        If objDataTable IsNot Nothing AndAlso objDataTable.Rows IsNot Nothing AndAlso objDataTable.Rows.Count <> 0 Then
            Dim nRow As Integer = 0
            Dim bFound As Boolean = False
            For nRow = 0 To objDataTable.Rows.Count - 1
                Dim objRow As DataRow = objDataTable.Rows(nRow)
                If objRow.IsNull("UDUVCODE") = False Then
                    If objRow(3).ToString.Trim = _strCode.Trim Then
                        bFound = True
                        Exit For
                    End If
                End If
            Next
            If bFound Then
                While gvUserDefineFields.SelectedItems.Count > 0
                    gvUserDefineFields.SelectedItems.Remove(gvUserDefineFields.SelectedItems.Item(0))
                End While
                gvUserDefineFields.SelectItem(nRow)
                gvUserDefineFields.View.Focus()
                gvUserDefineFields.View.FocusedRowHandle = nRow
            End If
        End If
    End Sub


    Private Sub AddSystemFields()
        Try
            If Not IsNothing(dxlookupCaseTypes.EditValue) Then
                If Not dxlookupCaseTypes.EditValue.ToString().Trim() = "" Then
                    ' Unlike EditSystemFields, which passes "False" with the focused field's
                    ' UDUVCODE, UDFILE and UDWKCODE, this passes "True" and empty keys. The grid
                    ' is reloaded only when the dialog result is True.
                    Dim objectdataview As New UserDefinedFieldDialog(dxlookupCaseTypes.EditValue.ToString().Trim(), "True", "", "", "", "")
                    objectdataview.Owner = Window.GetWindow(Me)
                    objectdataview.ShowDialog()
                    If objectdataview.DialogResult = True Then
                        ReloadUDF()
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub EditSystemFields()
        Try
            If Not IsNothing(dxlookupCaseTypes.EditValue) Then
                If Not dxlookupCaseTypes.EditValue.ToString().Trim() = "" Then
                    Dim objectdataview As New UserDefinedFieldDialog(dxlookupCaseTypes.EditValue.ToString().Trim(), "False", gvUserDefineFields.GetFocusedRowCellValue("UDUVCODE"), gvUserDefineFields.GetFocusedRowCellValue("UDFILE"), gvUserDefineFields.GetFocusedRowCellValue("UDWKCODE"), "")
                    objectdataview.Owner = Window.GetWindow(Me)
                    objectdataview.ShowDialog()
                    If objectdataview.DialogResult = True Then
                        ' SEQ is read before ReloadUDF replaces the rows and is then used to
                        ' refocus the same field. Convert.ToInt64 turns a Nothing SEQ into 0.
                        Dim oSeq = gvUserDefineFields.GetFocusedRowCellValue("SEQ")
                        ReloadUDF()
                        SelectInformationRequired(CInt(Convert.ToInt64(oSeq)))
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the grid's visible rows, skipping group rows, to the first row whose SEQ equals the
    ''' given value, then selects and focuses it. Any exception is swallowed, so a failed
    ''' reselection does not disturb the edit before it.
    ''' </summary>
    Sub SelectInformationRequired(ByVal _ID As Integer)
        Try
            If gvUserDefineFields.ItemsSource Is Nothing Then Exit Sub
            If gvUserDefineFields.VisibleRowCount = 0 Then Exit Sub

            Dim nRow As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0
            For nRow = 0 To gvUserDefineFields.VisibleRowCount - 1
                nHandle = gvUserDefineFields.GetRowHandleByVisibleIndex(nRow)
                If Not gvUserDefineFields.IsGroupRowHandle(nHandle) AndAlso gvUserDefineFields.GetCellValue(nHandle, "SEQ") = _ID Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                While gvUserDefineFields.SelectedItems.Count > 0
                    gvUserDefineFields.SelectedItems.Remove(gvUserDefineFields.SelectedItems.Item(0))
                End While
                gvUserDefineFields.SelectItem(nHandle)
                gvUserDefineFields.View.Focus()
                gvUserDefineFields.View.FocusedRowHandle = nHandle
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DeleteUDF()
        If gvUserDefineFields.SelectedItems.Count = 0 Then Exit Sub
        ' Only the first selected field is deleted, identified by UDFILE, UDUVCODE, UDWKCODE and
        ' SEQ.
        Dim oRow As DataRowView = TryCast(gvUserDefineFields.SelectedItems(0), DataRowView)
        Dim oInfoType As String = oRow("FILEPREFIX").ToString.Trim
        Dim strDescription As String = "UDF"
        Dim strFile As String = oRow("UDFILE").ToString.Trim
        Dim strCode As String = oRow("UDUVCODE").ToString.Trim
        Dim strCasePlan As String = oRow("UDWKCODE").ToString.Trim
        Dim strSeq As String = oRow("SEQ").ToString.Trim
        Dim customButtons As New List(Of String)
        customButtons.Add(KHSkin.GetResourceString("OkButton"))
        customButtons.Add(KHSkin.GetResourceString("CancelButton"))
        Dim iMsgboxResult = ShowMessage(Window.GetWindow(Me), GetResourceString("DeleteConfirm", strDescription), GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, customButtons, Nothing, 1)
        ' A result of 1 is the OK button, the first in customButtons. The grids are reloaded only
        ' when the delete statement did not throw.
        If iMsgboxResult = 1 Then
            'Delete clicked
            Try
                Dim oParams(3) As System.Data.OleDb.OleDbParameter
                oParams(0) = New System.Data.OleDb.OleDbParameter("@UDFILE", strFile)
                oParams(1) = New System.Data.OleDb.OleDbParameter("@UDUVCODE", strCode)
                oParams(2) = New System.Data.OleDb.OleDbParameter("@UDWKCODE", strCasePlan)
                oParams(3) = New System.Data.OleDb.OleDbParameter("@UDSEQ", strSeq)
                moKHD.ExecuteNonQuery(GetSQLStatement("CaseWorkflowSetupUDFDelete"), oParams, True)
                ReloadUDF()
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The folder-tree control asks its host for icons, tree data, document types and display
    ''' settings through these events; icon reads and writes go to Globals.
    ''' </summary>
    Private Sub dfControl_GetFolderIcon(nID As Integer, ByRef oImg() As Byte) Handles dfControl.GetFolderIcon
        Globals.GetFolderIcon(nID, oImg)
    End Sub

    Private Sub dfControl_StoreFolderIcon(oImg() As Byte, ByRef NewId As Integer) Handles dfControl.StoreFolderIcon
        Globals.StoreFolderIcon(oImg, NewId)
    End Sub

    Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView
        ' CASEPLAN and MATTER trees are fetched by the key value set on dfControl, which here is
        ' the plan code. Any other mode is fetched by the folder ID as a string.
        If MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.CASEPLAN Then
            oDS = FillDataSetWithoutTransactionStayConnected("GetCaseplanDocFolderTree", sKey)
        ElseIf MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.MATTER Then
            oDS = FillDataSetWithoutTransactionStayConnected("GetMatterDocFolderTree", sKey)
        Else
            oDS = FillDataSetWithoutTransactionStayConnected("GetDocFolderTree", CStr(iFolderID))
        End If
    End Sub

    Private Sub dfControl_SaveDocFolderTree(sXML As String, ByRef oDS As DataSet) Handles dfControl.SaveDocFolderTree
        oDS = FillDataSetStayConnected("SaveDocFolderTree", sXML)
    End Sub

    Private Sub dfControl_CopyDocsToFolder(sXML As String) Handles dfControl.CopyDocsToFolder
        ExecuteNonQueryStayConnected("CopyDocsToDocFolder", sXML)
    End Sub

    Private Sub dfControl_GetDocsType(ByRef oType As Type) Handles dfControl.GetDocsType
        ' The control learns the type of the dragged-document list from this name. Type.GetType
        ' returns Nothing if the name cannot be resolved.
        oType = Type.GetType("System.Collections.Generic.List`1[[DorreRa.DocumentListItem]]")
    End Sub

    ''' <summary>
    ''' nTrackReference is left unchanged when oDocs is not a List(Of DocumentListItem) or when
    ''' nItem is past the end of it.
    ''' </summary>
    Private Sub dfControl_GetTrackReference(oDocs As Object, nItem As Integer, ByRef nTrackReference As Integer) Handles dfControl.GetTrackReference
        Dim oDocList As List(Of DocumentListItem) = TryCast(oDocs, List(Of DocumentListItem))
        If oDocList IsNot Nothing Then
            If oDocList.Count > nItem Then
                Dim oItem As DocumentListItem = oDocList.item(nItem)
                nTrackReference = oItem.TrackReference
            End If
        End If
    End Sub

    ''' <summary>
    ''' nItems is left unchanged for Nothing or any other list type.
    ''' </summary>
    Private Sub dfControl_GetDraggedDocumentListCount(oDraggedDocs As Object, ByRef nItems As Integer) Handles dfControl.GetDraggedDocumentListCount
        If oDraggedDocs IsNot Nothing Then
            Dim oDocList As List(Of DocumentListItem) = TryCast(oDraggedDocs, List(Of DocumentListItem))
            If oDocList IsNot Nothing Then
                nItems = oDocList.Count
            End If

        End If
    End Sub

    Private Sub dfControl_GetDisplaySettings(ByRef oFontFamily As System.Windows.Media.FontFamily, ByRef dFontSize As Double, ByRef nDefaultTextBoxHeight As Integer, ByRef oWindowBackground As System.Windows.Media.SolidColorBrush) Handles dfControl.GetDisplaySettings
        'set font requirements
        oFontFamily = Me.FontFamily
        dFontSize = Me.FontSize

        'see if this window has an application wide custom skin
        Dim oSkin As KHSkins.AppSkin = Nothing
        ' The skin is looked up as the application resource "MyAppSkin". A missing key, or a value
        ' of another type, leaves oSkin as Nothing, and the fixed defaults of 25 and light grey
        ' are used.
        If Application.Current IsNot Nothing AndAlso Application.Current.Resources IsNot Nothing AndAlso Application.Current.Resources.Contains("MyAppSkin") Then
            Try
                oSkin = TryCast(Application.Current.Resources.Item("MyAppSkin"), KHSkins.AppSkin)
            Catch
            End Try
        End If
        'set text box height requirements and background brush for window required by document listing controls
        If oSkin IsNot Nothing Then
            'use this window's custom skin values
            nDefaultTextBoxHeight = oSkin.DefaultTextBoxHeight
            Dim oBrushConverter As New System.Windows.Media.BrushConverter
            ' bgBodyFill is parsed by BrushConverter, so it must be a string that converter
            ' accepts.
            oWindowBackground = oBrushConverter.ConvertFromString(oSkin.bgBodyFill)
        Else
            'use hard coded values
            nDefaultTextBoxHeight = 25
            oWindowBackground = System.Windows.Media.Brushes.LightGray
        End If
    End Sub

    ''' <summary>
    ''' Adds Globals.WndProc as a message hook once the window has a handle. The hook is not added
    ''' under a debugger, which matches the removal in Window_Closing.
    ''' </summary>
    Private Sub CaseWorkFlowSetup_SourceInitialized(sender As Object, e As System.EventArgs) Handles Me.SourceInitialized
        ' Hook the wndproc for our form
        If System.Diagnostics.Debugger.IsAttached = False Then
            Dim windowSource As System.Windows.Interop.HwndSource = System.Windows.Interop.HwndSource.FromHwnd(New System.Windows.Interop.WindowInteropHelper(Me).Handle)
            windowSource.AddHook(New System.Windows.Interop.HwndSourceHook(AddressOf Globals.WndProc))
            windowSource = Nothing
        End If
    End Sub
End Class
