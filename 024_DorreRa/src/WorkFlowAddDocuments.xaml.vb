' A WPF dialog that adds or edits one workflow document record: code, name, file type, document
' class, start and end tokens, stored file path and a convert-to-PDF flag. AfterLoad runs
' LoadGrid, which fills the type and class lists, applies defaults and, in "Modify" status, loads
' the existing row. OK runs DoSaveDoc, which validates the form and then saves through
' SaveDocuments. Creating or importing a file works through a temporary folder and DocManager
' conversion, then stores the file under the case-plan folder and writes its paths into
' txtFilePath.Text and txtFilePath.Tag, saving the record when needed. For type OLF an Oyez tab
' loads template fields into a grid, lets the user edit them, and writes them back as XML. The
' fields Code, Status and bForceDialogResult carry state between these paths: a first save
' switches the dialog to modify mode.
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows.Input
Imports KHDocManager
Imports System.Windows
Imports System.Web
Imports BelnoRen
Imports DevExpress.Xpf.Grid
Imports DevExpress.Data.Filtering
Imports KHSkins
Imports KHNetworkSecurity

''' <summary>
''' Implements IDialog for the host's dialog lifecycle calls and DocAssistHost so Document Assist
''' can push a pasted code back into this window.
''' </summary>
Public Class WorkFlowAddDocumentsDialog
    Implements IDialog, DocAssistHost
    Private _Cancelled As Boolean
    Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' This hook is the only place the form is populated; the constructor only stores its arguments
    ''' and reads nothing from the database.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadGrid()
    End Sub

    ''' <summary>
    ''' "Modify" means an existing record is being edited. SaveDocuments sets it to "Modify" after a
    ''' successful insert, so a second save in the same session goes to the same record.
    ''' </summary>
    Dim Status As String
    Dim InorOut As String
    Dim ActionCode As String
    ''' <summary>
    ''' Key of the record being edited. While it is empty the record has never been saved, so
    ''' browsing for a file or importing one saves the record first.
    ''' </summary>
    Dim Code As String
    Dim _count As Boolean = True
    Private _CasePlan As String
    Private moBriefApp As Microsoft.Office.Interop.Word.Application
    Private moBriefTempDoc As Microsoft.Office.Interop.Word.Document

    ''' <summary>
    ''' Status1 selects new or modify mode and code1 becomes the ActionCode sent with the save.
    ''' Codes is the existing document's key, and caseplan names the subfolder used under the
    ''' storage roots. When documentname is given, LoadGrid uses it to look up and prefill the code.
    ''' </summary>
    Public Sub New(ByVal Status1 As String, ByVal InorOut1 As String, ByVal code1 As String, ByVal Codes As String, Optional ByVal caseplan As String = "", Optional ByVal documentname As String = "")
        Status = Status1
        InorOut = InorOut1
        ActionCode = code1
        Code = Codes
        _CasePlan = caseplan
        _DocumentName = documentname
        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers


    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub
    ''' <summary>
    ''' Starts False so a plain Cancel or Escape reports no change. It is set True whenever a save
    ''' may already have happened during file browsing or import, so the caller still gets True if
    ''' the user then cancels.
    ''' </summary>
    Dim bForceDialogResult As Boolean = False
    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        DialogResult = bForceDialogResult
        Me.Close()
    End Sub

    ''' <summary>
    ''' The dialog closes only when validation and the save both succeed; otherwise it stays open
    ''' behind the warning that DoSaveDoc showed.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        If DoSaveDoc() Then
            DialogResult = True
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: code, then name, then type in the FileType master, then class
    ''' selected, then class in the FileClass master. The first failure shows one warning and
    ''' returns False. An unknown class opens the class picker instead of warning, and also returns
    ''' False. Any exception is logged and gives False.
    ''' </summary>
    Private Function DoSaveDoc() As Boolean
        Try
            ' The type lookup runs before any field is checked, so it is executed even when the
            ' code box is empty; a missing type is sent as "".
            Dim oParams(1) As OleDbParameter
            oParams(0) = New OleDbParameter("@mastername", "FileType")
            oParams(1) = New OleDbParameter("@code", If(txtType.EditValue Is Nothing, "", txtType.EditValue))

            ' The scalar is compared loosely in the branch below. Because the comparison is
            ' late-bound, a returned string "False" converts to the Boolean False and counts as an
            ' unknown type.
            Dim cc As Object = moKHD.ExecuteScalar(ResCode.GetSQLStatement("MaintainCheckMaster"), oParams, True)
            If String.IsNullOrEmpty(txtCode.Text) Then
                Dim options1 As New List(Of String)
                options1.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)

            ElseIf String.IsNullOrEmpty(txtName.Text.Trim) Then
                Dim options1 As New List(Of String)
                options1.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterName"), ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)

            ElseIf cc = False Then
                Dim options1 As New List(Of String)
                options1.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectType"), ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)

            ElseIf txtClass.EditValue Is Nothing Or txtClass.EditValue = "" Then
                Dim options1 As New List(Of String)
                options1.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoDocClassSelected"), ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)

            Else

                ' This second master lookup runs only after every simple check has passed, so the
                ' class value sent here is known to be non-empty.
                Dim oParams1(1) As OleDbParameter
                oParams1(0) = New OleDbParameter("@mastername", "FileClass")
                oParams1(1) = New OleDbParameter("@code", txtClass.EditValue)
                Dim cc1 As Object = moKHD.ExecuteScalar(ResCode.GetSQLStatement("MaintainCheckMaster"), oParams1, True)
                ' An unknown class opens the FileClass picker and leaves without saving; the user
                ' must press OK again after choosing. Exit Function returns the default False.
                If cc1 = "False" Then
                    FileClass()
                    Exit Function
                End If
                ' Only this branch can return True, and only when SaveDocuments reports success.
                Return SaveDocuments()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return False
    End Function

    Private Sub btnClass_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnClass.Click

        FileClass()
    End Sub

    ''' <summary>
    ''' For a record that was never saved, the record is saved first with no path, and the browse is
    ''' abandoned if that save fails. LoadGrid then reloads it in Modify mode. In both the new case
    ''' and the existing-but-pathless case, bHadToSave makes SetFileType save again once a file is
    ''' chosen, so the chosen path is stored.
    ''' </summary>
    Private Sub btnFilePath_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnFilePath.Click
        Dim bHadToSave As Boolean = False
        If String.IsNullOrEmpty(Code) Then
            bForceDialogResult = True
            If DoSaveDoc() = False Then Exit Sub
            bHadToSave = True
            LoadGrid()
        Else
            If txtFilePath.Text.Trim = "" Then
                bForceDialogResult = True
                bHadToSave = True
            End If
        End If
        Dim objFile As New System.Windows.Forms.OpenFileDialog
        objFile.Title = ResCode.GetResourceString("OpenFile")
        ' The filter limits browsing to Word, Excel and PDF files.
        objFile.InitialDirectory = "c:\"
        objFile.Filter = "Word Documents|*.doc;*.docx|Excel Workbooks|*.xls;*.xlsx|PDFs|*.pdf"
        If objFile.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = System.Windows.Forms.DialogResult.OK Then
            Try
                txtFilePath.Text = objFile.FileName
                ' Tag is cleared so OpenDocument falls back to the browsed Text path, mapped to
                ' UNC, instead of a stored path from an earlier file.
                txtFilePath.Tag = String.Empty
            Catch ex As Exception

            End Try
            ' SetFileType derives txtType from the extension of the chosen file and saves when
            ' bHadToSave is set.
            SetFileType(bHadToSave, txtFilePath.Text)
        End If
    End Sub

    Private Sub btnType_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnType.Click
        FileType()
    End Sub

    Private Sub txtType_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles txtType.EditValueChanged
        ' The comparison is case-sensitive. Types derived from file extensions are uppercased, so
        ' an .olf file yields "OLF" and shows the tab.
        If txtType.EditValue = "OLF" Then
            tabSubOyez.Visibility = Visibility.Visible
        Else
            tabSubOyez.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Acts on the Name of the Grid that raised the event; a sender that is not a Grid, or an
    ''' unmatched name, does nothing. Create and Import require a code and a name because both build
    ''' the stored file name as "code name.ext"; Open does not.
    ''' </summary>
    Private Sub tmrClickedRibbonBarItem_Tick(ByVal sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim oGrid As System.Windows.Controls.Grid
        oGrid = TryCast(sender, System.Windows.Controls.Grid)
        If oGrid IsNot Nothing Then
            Select Case oGrid.Name

                Case "dpTypes_CreateDocument"
                    If String.IsNullOrEmpty(txtCode.Text) Then
                        Dim options1 As New List(Of String)
                        options1.Add(KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)
                        Exit Sub
                    ElseIf String.IsNullOrEmpty(txtName.Text) Then
                        Dim options1 As New List(Of String)
                        options1.Add(KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterName"), ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)
                        Exit Sub
                    End If
                    CreateDocument()
                Case "dpTypes_OpenDocument"
                    OpenDocument()
                Case "dpTypes_ImportDocument"
                    If String.IsNullOrEmpty(txtCode.Text) Then
                        Dim options1 As New List(Of String)
                        options1.Add(KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)
                        Exit Sub
                    ElseIf String.IsNullOrEmpty(txtName.Text) Then
                        Dim options1 As New List(Of String)
                        options1.Add(KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterName"), ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)
                        Exit Sub
                    End If
                    ImportDocument()
            End Select
        End If
        oGrid = Nothing
    End Sub
    ''' <summary>
    ''' Escape behaves exactly like Cancel, returning bForceDialogResult so an earlier save is still
    ''' reported.
    ''' </summary>
    Private Sub WorkFlowAddDocuments_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            DialogResult = bForceDialogResult
            Me.Close()
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Lists are refilled first, then the defaults DOCX and GEN are applied, so that in Modify mode
    ''' the values loaded from the database overwrite them. It is also called again right after a
    ''' first save to reload the form in modify mode.
    ''' </summary>
    Public Sub LoadGrid()
        LoadClass()

        loadType()
        txtType.EditValue = "DOCX"
        txtClass.EditValue = "GEN"
        If Not String.IsNullOrEmpty(_DocumentName) Then
            ' The code is returned through the @Result output parameter (size 20), not as the
            ' scalar result, so it is read from oResultParam after the call.
            Dim oResultParam As New OleDbParameter("@Result", "")
            Dim pParameters() As OleDbParameter = {New OleDbParameter("@Code", _DocumentName), oResultParam}
            oResultParam.Direction = ParameterDirection.Output
            oResultParam.Size = 20
            moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetDocumentCode"), pParameters, True)
            txtCode.Text = oResultParam.Value
        End If
        If Status = "Modify" Then
            ' The code is locked because it is the key sent as @Code for both the fetch and the
            ' save.
            txtCode.IsReadOnly = True
            oDlg.FormHeaderCaption.Text = ResCode.GetResourceString("UpdateDocument")
            Dim dataTable As System.Data.DataTable
            Dim Params(0) As System.Data.OleDb.OleDbParameter
            Params(0) = New OleDbParameter("@Code", Code)
            dataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchUpdateDocument"), Params)

            ' When no row matches, the form keeps the defaults set above.
            If dataTable.Rows.Count > 0 Then
                txtCode.Text = Code
                txtFilePath.Text = dataTable.Rows(0).Item("FILEPATH").ToString.Trim
                txtFilePath.Tag = String.Empty
                ' A result without an UNCFILEPATH column makes Item throw; the empty catch leaves
                ' Tag as "", so OpenDocument uses the Text path instead.
                Try
                    txtFilePath.Tag = dataTable.Rows(0).Item("UNCFILEPATH").ToString.Trim
                Catch ex As Exception

                End Try
                txtType.EditValue = dataTable.Rows(0).Item("TYPE").ToString.Trim
                txtClass.EditValue = dataTable.Rows(0).Item("DOCCLASS").ToString.Trim
                txtStartToken.Text = dataTable.Rows(0).Item("StartToken").ToString.Trim
                txtEndToken.Text = dataTable.Rows(0).Item("EndToken").ToString.Trim
                txtName.Text = dataTable.Rows(0).Item("NAME").ToString.Trim
                ' A DBNull or missing ConvertToPDF value throws and is ignored. The checkbox is
                ' only ever set to True here, never cleared.
                Try
                    If dataTable.Rows(0).Item("ConvertToPDF") = True Then
                        cbConvertToPDF.IsChecked = True
                    End If
                Catch ex As Exception

                End Try

            End If
        End If
    End Sub
    ''' <summary>
    ''' A False or Nothing dialog result leaves the type unchanged. The picked code is read from the
    ''' shared member FileTypeWindow.Code, not from the instance.
    ''' </summary>
    Private Sub FileType()
        Dim objFile As New FileTypeWindow()
        objFile.Owner = Window.GetWindow(Me)
        Dim bResult As Boolean? = objFile.ShowDialog()
        If bResult Then
            txtType.EditValue = FileTypeWindow.Code
        End If
    End Sub
    ''' <summary>
    ''' Also called from DoSaveDoc when the typed class is unknown; a False or Nothing result leaves
    ''' txtClass as it was.
    ''' </summary>
    Private Sub FileClass()
        Dim dlg As New WorkFlowDocumentClass("")
        dlg.Owner = Window.GetWindow(Me)
        Dim bResult As Boolean? = dlg.ShowDialog()
        If bResult Then
            txtClass.EditValue = WorkFlowDocumentClass.ClassCode
        End If

    End Sub

    ''' <summary>
    ''' With blob storage, the display and storage folders are the same path under
    ''' EvlavelDocGenFolderPath; otherwise they are PrecedentFolder and PrecedentFolderUNC, each
    ''' with _CasePlan appended. The folder is then created if it is missing, and a creation failure
    ''' stops everything with an error message.
    ''' </summary>
    Private Sub CreateDocument()
        Try
            Dim sDocumentFolder As String = String.Empty
            Dim sDocumentFolderUNC As String = String.Empty
            If Globals.UseAzureBlobStorage = True Then
                sDocumentFolder = IO.Path.Combine(EvlavelDocGenFolderPath, _CasePlan)
                sDocumentFolderUNC = sDocumentFolder

                ' A failure here is swallowed, but because both paths are equal in this branch,
                ' the check below tries again and reports the error.
                If NetworkSecurity.DirectoryExists(sDocumentFolder) = False Then
                    Try
                        NetworkSecurity.DirectoryCreate(sDocumentFolder)

                    Catch ex As Exception

                    End Try
                End If
            Else
                sDocumentFolder = IO.Path.Combine(PrecedentFolder, _CasePlan)
                sDocumentFolderUNC = IO.Path.Combine(PrecedentFolderUNC, _CasePlan)
            End If
            If NetworkSecurity.DirectoryExists(sDocumentFolderUNC) = False Then
                Try
                    NetworkSecurity.DirectoryCreate(sDocumentFolderUNC)

                Catch ex As Exception
                    Dim options1 As New List(Of String)
                    options1.Add(KHSkin.GetResourceString("OkButton"))
                    Dim res = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCreateStorageFolder", sDocumentFolder), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, options1, Nothing, 1)
                    Exit Sub
                End Try
                ' SaveDocumentFile is a Sub, so Document Assist is started after it returns
                ' whether or not a file was actually produced.
                SaveDocumentFile(Me)
                OpenDocumentAssist()

            Else
                SaveDocumentFile(Me)
                OpenDocumentAssist()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' The 11 parameters are added in a fixed order; OleDb binds parameters by position, so this
    ''' order must match the placeholders in InsertDocuments2. The statement returns the text "True"
    ''' on success; any other text is shown to the user as the warning message.
    ''' </summary>
    Public Function SaveDocuments() As Boolean


        ' A separate Boolean-typed parameter is used so the flag is sent as a Boolean rather than
        ' inferred from an object value.
        Dim oConvertToPDFParam As New OleDbParameter("@ConvertToPDF", OleDbType.Boolean)
        If cbConvertToPDF.IsChecked = True Then
            oConvertToPDFParam.Value = True
        Else
            oConvertToPDFParam.Value = False
        End If

        Dim oParams(10) As OleDbParameter
        ' The key is stored uppercased, while Code at the success branch keeps the casing as
        ' typed.
        oParams(0) = New OleDbParameter("@Code", txtCode.Text.ToUpper)
        oParams(1) = New OleDbParameter("@FilePath", If(txtFilePath.Text Is Nothing, "", txtFilePath.Text.Trim))
        oParams(2) = New OleDbParameter("@Name", If(txtName.Text Is Nothing, "", txtName.Text.Trim))
        oParams(3) = New OleDbParameter("@Type", If(txtType.EditValue Is Nothing, "", txtType.EditValue.ToString.Trim))
        oParams(4) = New OleDbParameter("@Docclass", If(txtClass.EditValue Is Nothing, "", txtClass.EditValue.ToString.Trim))
        oParams(5) = New OleDbParameter("@StartToken", If(txtStartToken.Text Is Nothing, "", txtStartToken.Text.Trim))
        oParams(6) = New OleDbParameter("@EndToken", If(txtEndToken.Text Is Nothing, "", txtEndToken.Text.Trim))
        oParams(7) = New OleDbParameter("@ActionCode", If(ActionCode Is Nothing, "", ActionCode))
        oParams(8) = New OleDbParameter("@Status", If(Status Is "Modify", "False", "True"))
        oParams(9) = New OleDbParameter("@INorOUT", InorOut)
        oParams(10) = oConvertToPDFParam

        Dim ReturnedValue As String
        ReturnedValue = moKHD.ExecuteScalar(ResCode.GetSQLStatement("InsertDocuments2"), oParams, True)
        If ReturnedValue <> "True" Then
            Dim options1 As New List(Of String)
            options1.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ReturnedValue, ResCode.GetResourceString("CaseWorkFlowSetup", CaseLabel), MessageDialog.IconType.Warning, options1, Nothing, 1)

        Else
            ' After success the dialog is in modify mode for this code, so later saves from
            ' SetFileType or OK target the same row.
            Code = txtCode.Text
            Status = "Modify"
            Return True
        End If
        Return False

    End Function
    Private Sub OpenDocumentAssist()
        StartDocAssist()

    End Sub

    ''' <summary>Document Assist's code (message 4099) is pasted into the field that has the focus here.</summary>
    Public Sub PasteDocAssistCode() Implements DocAssistHost.PasteDocAssistCode
        DatabaseWindow.PasteDocAssistCode(Me)
    End Sub
    ''' <summary>
    ''' Creates a blank seed file in a text format, lets DocManager convert it, and stores the
    ''' result as "code name.EXT" in the case-plan folder. DOCX is seeded as TXT and XLSX as CSV.
    ''' HTM, HTML, DOC, RTF, TXT, WPS and ODT also get a TXT seed, and XLS, CSV and ODS a CSV seed,
    ''' after the user confirms. Any other type is refused with a message. The temp folder is
    ''' cleared on every exit after it is created.
    ''' </summary>
    Private Sub SaveDocumentFile(oOwner As Window)

        Dim sNativeButton As String = txtType.EditValue.ToUpper.Trim
        Dim sWorkFlowNativeType As String = String.Empty
        Dim sWorkFlowSaveAsFileExtension As String = String.Empty
        Select Case sNativeButton

            Case "DOCX" ' -- Create a text based document.

                sWorkFlowNativeType = "TXT"

            Case "XLSX" ' -- Create a comma delimited text based worksheet.

                sWorkFlowNativeType = "CSV"
            Case Else

                ' Used only in the two messages. In the refusal branch it is still empty when the
                ' message is built.
                Dim sConvertToNativeName As String = String.Empty

                Select Case sNativeButton
                    Case "HTM", "HTML", "DOC", "RTF", "TXT", "WPS", "ODT" ' -- Create a text based document.

                        sWorkFlowNativeType = "TXT"
                        sConvertToNativeName = "DOCX"
                    Case "XLS", "CSV", "ODS" ' -- Create a comma delimited text based worksheet.

                        sWorkFlowNativeType = "CSV"
                        sConvertToNativeName = "XLSX"
                    Case Else
                        Dim options1 As New List(Of String)

                        options1.Add(KHSkin.GetResourceString("OkButton"))
                        Dim res = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotCreateNativeFormat", sNativeButton, sConvertToNativeName), ResCode.GetResourceString("DocumentFormatHeader"), MessageDialog.IconType.Information, options1, Nothing, 1)
                        Exit Sub
                End Select


                ' -- We must create a document in a native format, then convert it to docx.
                Dim options2 As New List(Of String)

                options2.Add(KHSkin.GetResourceString("YesButton"))
                options2.Add(KHSkin.GetResourceString("NoButton"))
                Dim res1 = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("WillBeCreatedInNativeFormat", sNativeButton, sConvertToNativeName), ResCode.GetResourceString("DocumentFormatHeader"), MessageDialog.IconType.Question, options2, Nothing, 1)
                ' The result maps to the position of the chosen option, so 2 is the second option
                ' added, No; any other result carries on.
                If res1 = 2 Then
                    Exit Sub
                End If
        End Select

        sWorkFlowSaveAsFileExtension = sWorkFlowNativeType
        ' -- Get the new Word / Excel document name.

        Dim sNewWorkFlowFileName As String = String.Empty

        ' Example: code "ABC", name "Letter: Client?", seed TXT gives "ABC LetterClient.TXT",
        ' since RemoveInvalidCharacter drops the colon and question mark.
        Dim sPostGet As String = txtCode.Text.Trim & " " & RemoveInvalidCharacter(txtName.Text.Trim) & "." & sWorkFlowSaveAsFileExtension

        sNewWorkFlowFileName = sPostGet

        ' -- Get a filename in a temporary folder.
        BusyOrNot.SetBusy()
        Dim sTempFolder As String = CreateATempFolder(False)
        Dim sTempFilePath As String = IO.Path.Combine(sTempFolder, sNewWorkFlowFileName)

        ' -- v5.7 - Create a blank file.
        BusyOrNot.SetBusy()
        ' A single space is written so a file exists for ConvertDocument to open. A file of the
        ' same name that is already in the temp folder is kept.
        If NetworkSecurity.FileExists(sTempFilePath) = False Then NetworkSecurity.FileWriteAllText(sTempFilePath, " ")

        ' -- Convert the native file to either docx or xlsx.
        BusyOrNot.SetBusy()
        Dim objResult As KHDocManager.DocManagerResult = DocManager.ConvertDocument(sTempFilePath, String.Empty)
        ' On a converter exception the temp folder is cleared and the method ends without any
        ' message.
        If objResult.DocManagerException IsNot Nothing Then

            objResult = Nothing
            BusyOrNot.SetBusy()
            Globals.ClearFolder(sTempFolder, True)
            Exit Sub
        Else
            sTempFilePath = objResult.Output
        End If
        If NetworkSecurity.FileExists(sTempFilePath) = False Then
            objResult = Nothing
            BusyOrNot.SetBusy()
            Globals.ClearFolder(sTempFolder, True)
        Else
            objResult = Nothing
        End If

        ' The converter's output extension becomes the record type; for example ".docx" becomes
        ' "DOCX". An output with no extension aborts the method.
        Dim sNewExt As String = IO.Path.GetExtension(sTempFilePath)
        If String.IsNullOrEmpty(sNewExt) = False Then
            If sNewExt.Substring(0, 1) = "." Then sNewExt = sNewExt.Substring(1)
            txtType.EditValue = sNewExt.ToUpper
        Else
            BusyOrNot.SetBusy()
            Globals.ClearFolder(sTempFolder, True)
            Exit Sub
        End If

        Dim sUNCDocGenFolderFilePath As String = String.Empty
        Dim sNewStoredFilePath As String = String.Empty
        ' With blob storage both paths point into EvlavelDocGenFolderPath; otherwise the display
        ' path is under PrecedentFolder and the copy target is under PrecedentFolderUNC.
        If Globals.UseAzureBlobStorage = True Then
            sUNCDocGenFolderFilePath = IO.Path.Combine(EvlavelDocGenFolderPath, _CasePlan, IO.Path.GetFileName(sTempFilePath))
            sNewStoredFilePath = IO.Path.Combine(EvlavelDocGenFolderPath, _CasePlan, IO.Path.GetFileName(sTempFilePath))
        Else
            sUNCDocGenFolderFilePath = IO.Path.Combine(PrecedentFolder, _CasePlan, IO.Path.GetFileName(sTempFilePath))
            sNewStoredFilePath = IO.Path.Combine(PrecedentFolderUNC, _CasePlan, IO.Path.GetFileName(sTempFilePath))
        End If
        ' Copy the native file down to the file server.

        BusyOrNot.SetBusy()
        Try
            ' A copy failure is logged and shown with the exception text, the temp folder is
            ' cleared, and the fields are left unchanged.
            NetworkSecurity.FileCopy(sTempFilePath, sNewStoredFilePath)
        Catch ex As Exception
            Application.LogHandledError(ex)
            Dim options1 As New List(Of String)
            options1.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, options1, Nothing, 1)
            Globals.ClearFolder(sTempFolder, True)
            Exit Sub
        End Try

        ' The copy is verified before the fields are updated, so txtFilePath never points at a
        ' file that was not stored.
        If NetworkSecurity.FileExists(sNewStoredFilePath) = False Then

            Globals.ClearFolder(sTempFolder, True)
            Exit Sub
        End If

        ' -- Clean up the temp directory.
        BusyOrNot.SetBusy()
        Globals.ClearFolder(sTempFolder, True)

        ' This is recomputed under PrecedentFolder in both storage modes, so in blob mode Text
        ' shows the PrecedentFolder form while Tag keeps the blob path.
        sUNCDocGenFolderFilePath = IO.Path.Combine(PrecedentFolder, _CasePlan, IO.Path.GetFileName(sTempFilePath))

        ' Text is what SaveDocuments stores as @FilePath; Tag is the stored copy's path, which
        ' OpenDocument prefers.
        txtFilePath.Text = sUNCDocGenFolderFilePath
        txtFilePath.Tag = sNewStoredFilePath

        ' Open the new document in Word.
        Try
            ' Errors while opening are ignored, because the file is already stored and the fields
            ' already point at it.
            Precedent.OpenPrecedent(txtCode.Text, sNewStoredFilePath)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Each entry is removed wherever it occurs, in array order. For example, 'A/B: "C"' becomes
    ''' 'AB C'. The result is used as the name part of stored file names.
    ''' </summary>
    Public Function RemoveInvalidCharacter(FileName As String) As String
        Dim Parts() As String = {"/", "\", ":", "*", "?", "\""", "<", ">", "|", """"}
        Dim t As Integer
        For t = 0 To Parts.Length - 1 Step 1
            FileName = FileName.Replace(Parts(t), "")
        Next
        Return FileName
    End Function
    ''' <summary>
    ''' Tag is preferred. The text path, mapped to UNC, is used when Tag is empty or cannot be read.
    ''' DocAssist starts only when the precedent opened.
    ''' </summary>
    Private Sub OpenDocument()
        ' An empty Text path means there is nothing to open, even if Tag holds a value.
        If Not String.IsNullOrEmpty(txtFilePath.Text) Then
            Dim sPreviousDocumentNewStoredFilePath As String = String.Empty
            Try
                sPreviousDocumentNewStoredFilePath = txtFilePath.Tag
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sPreviousDocumentNewStoredFilePath) Then
                sPreviousDocumentNewStoredFilePath = txtFilePath.Text
                Try
                    sPreviousDocumentNewStoredFilePath = Globals.GetUNCPath(sPreviousDocumentNewStoredFilePath)
                Catch
                End Try

            End If
            ' Document Assist is started only on PrecedentResult.Ok; any other result ends the
            ' method silently.
            Dim foundtemplate = Precedent.OpenPrecedent(txtCode.Text, sPreviousDocumentNewStoredFilePath)
            If foundtemplate = Precedent.PrecedentResult.Ok Then
                StartDocAssist()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Imports any file: the file is copied to a temp folder, converted when DocManager reports a
    ''' change, and stored as "code name.EXT" in the case-plan folder. Text receives the path under
    ''' PrecedentFolder and Tag the storage path, and the record is saved when needed. Cancelling
    ''' the file dialog does nothing.
    ''' </summary>
    Private Sub ImportDocument()

        Dim sDocumentFolder As String = String.Empty
        Dim sDocumentFolderUNC As String = String.Empty
        Dim sDocumentFolderForSearchUNC As String = String.Empty
        If Globals.UseAzureBlobStorage = True Then
            sDocumentFolder = IO.Path.Combine(EvlavelDocGenFolderPath, _CasePlan)
            sDocumentFolderUNC = IO.Path.Combine(EvlavelDocGenFolderPath, _CasePlan)

            ' The path recorded in Text is always built under PrecedentFolder, so the value saved
            ' to the database has the same form in both storage modes.
            sDocumentFolderForSearchUNC = IO.Path.Combine(PrecedentFolder, _CasePlan)
        Else
            sDocumentFolder = IO.Path.Combine(PrecedentFolder, _CasePlan)
            sDocumentFolderUNC = IO.Path.Combine(PrecedentFolderUNC, _CasePlan)
            sDocumentFolderForSearchUNC = IO.Path.Combine(PrecedentFolder, _CasePlan)
        End If

        Dim sPreviousDocumentNewStoredFilePath As String = String.Empty
        Dim objFile As New System.Windows.Forms.OpenFileDialog
        objFile.Title = ResCode.GetResourceString("OpenFile")
        objFile.InitialDirectory = "c:\"
        objFile.Filter = "All files (*.*)|*.*"
        If objFile.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = System.Windows.Forms.DialogResult.OK Then


            sPreviousDocumentNewStoredFilePath = objFile.FileName

            If NetworkSecurity.DirectoryExists(sDocumentFolderUNC) = False Then
                Try
                    NetworkSecurity.DirectoryCreate(sDocumentFolderUNC)


                Catch ex As Exception

                    Dim options1 As New List(Of String)
                    options1.Add(KHSkin.GetResourceString("OkButton"))
                    Dim res = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCreateStorageFolder", sDocumentFolder), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, options1, Nothing, 1)
                    Exit Sub
                End Try
            End If
            ' Unlike SaveDocumentFile, the name is not trimmed first, so leading or trailing
            ' spaces remain in the stored file name.
            Dim name1 = RemoveInvalidCharacter(txtName.Text)

            Dim sTempFilePath As String = String.Empty
            BusyOrNot.SetBusy()
            Dim sTempFolder As String = CreateATempFolder(False)

            ' The conversion works on a temp copy, so the user's chosen file is never modified; a
            ' failed copy clears the temp folder and stops without a message.
            Try
                sTempFilePath = IO.Path.Combine(sTempFolder, IO.Path.GetFileName(sPreviousDocumentNewStoredFilePath))
                NetworkSecurity.FileCopy(sPreviousDocumentNewStoredFilePath, sTempFilePath)
            Catch
                BusyOrNot.SetBusy()
                Globals.ClearFolder(sTempFolder, True)
                Exit Sub
            End Try


            If NetworkSecurity.FileExists(sTempFilePath) = False Then


                BusyOrNot.SetBusy()
                Globals.ClearFolder(sTempFolder, True)
                Exit Sub
            End If

            BusyOrNot.SetBusy()
            Dim objResult As KHDocManager.DocManagerResult = DocManager.ConvertDocument(sTempFilePath, String.Empty)
            ' The output replaces the temp copy only when conversion succeeded and a change was
            ' needed; otherwise the copied original is stored as it is.
            If objResult.DocManagerException Is Nothing AndAlso objResult.DocManagerAdditionalOutputCode <> KHDocManager.DocManagerResult.AdditionalOutputCode.NoChangeRequired Then
                sTempFilePath = objResult.Output
            End If

            If NetworkSecurity.FileExists(sTempFilePath) = False Then
                BusyOrNot.SetBusy()
                Globals.ClearFolder(sTempFolder, True)
                Exit Sub

            End If

            ' Example: "report.docx" gives ".docx" here and "DOCX" after the branch below; a file
            ' with no extension aborts the import.
            Dim sImportType As String = System.IO.Path.GetExtension(sTempFilePath)


            If String.IsNullOrEmpty(sImportType) Then
                BusyOrNot.SetBusy()
                Globals.ClearFolder(sTempFolder, True)
                Exit Sub
            Else
                If sImportType.Substring(0, 1) = "." Then
                    sImportType = sImportType.Substring(1).ToUpper
                Else
                    sImportType = sImportType.ToUpper
                End If
                txtType.EditValue = sImportType
            End If


            ' Example: code "ABC", name "Letter", type "PDF" gives
            ' "<PrecedentFolder>\<caseplan>\ABC Letter.PDF" for Text, with the same file name
            ' under the storage folder for Tag.
            Dim sDBStoredFilePath As String = System.IO.Path.Combine(sDocumentFolderForSearchUNC, txtCode.Text.Trim & " " & name1 & "." & sImportType)
            Dim sUNCDocGenFolderFilePath As String = System.IO.Path.Combine(sDocumentFolderUNC, txtCode.Text.Trim & " " & name1 & "." & sImportType)
            BusyOrNot.SetBusy()


            ' An existing stored file of the same name is not overwritten. The existence check
            ' below then passes on that older file, so the import silently keeps it.
            If NetworkSecurity.FileExists(sUNCDocGenFolderFilePath) = False Then
                NetworkSecurity.FileCopy(sTempFilePath, sUNCDocGenFolderFilePath)
            End If
            If NetworkSecurity.FileExists(sUNCDocGenFolderFilePath) = False Then
                BusyOrNot.SetBusy()
                Globals.ClearFolder(sTempFolder, True)
                Exit Sub

            End If

            BusyOrNot.SetBusy()
            Globals.ClearFolder(sTempFolder, True)

            ' This is captured before Text is overwritten, so it tells whether the record had no
            ' path before this import.
            Dim bPathWasEmpty As Boolean = (txtFilePath.Text.Trim = "")
            txtFilePath.Text = sDBStoredFilePath
            txtFilePath.Tag = sUNCDocGenFolderFilePath

            Dim bHadToSave As Boolean = False
            ' A new record is saved now, with the imported path already in the fields. In blob
            ' mode the precedent is then opened from the PrecedentFolderUNC path with any error
            ' ignored, and LoadGrid reloads the form in modify mode.
            If String.IsNullOrEmpty(Code) Then
                bForceDialogResult = True
                If DoSaveDoc() = False Then Exit Sub
                If Globals.UseAzureBlobStorage = True Then

                    Try
                        Precedent.OpenPrecedent(String.Empty, IO.Path.Combine(PrecedentFolderUNC, _CasePlan, IO.Path.GetFileName(sUNCDocGenFolderFilePath)), False)

                    Catch

                    End Try

                End If

                bHadToSave = True
                LoadGrid()
            Else
                ' For an existing record that had no path, SetFileType saves again so the new path
                ' is stored.
                If bPathWasEmpty Then
                    bForceDialogResult = True

                    bHadToSave = True
                End If
            End If

            ' SetFileType receives the Text form of the path; only its extension is used to
            ' confirm or adjust txtType.
            SetFileType(bHadToSave, sDBStoredFilePath)

        End If

        Exit Sub

    End Sub
    ''' <summary>
    ''' Finds the type in the FetchFileTypes list in two passes. First it looks for an exact match
    ''' on the extension. If none is found, it looks for a type that the extension starts with: for
    ''' ".docx" with only "DOC" listed, the second pass picks "DOC". In both passes a later matching
    ''' row overrides an earlier one. If the list cannot be fetched, nothing is changed and no save
    ''' happens.
    ''' </summary>
    Private Sub SetFileType(bHadToSave As Boolean, sFilePath As String)
        Dim dsFileTypes As DataSet = Nothing
        ' A path without an extension gives "", which matches no non-empty type exactly.
        Dim sFileExtension As String = IO.Path.GetExtension(sFilePath).ToUpper.Replace(".", "")
        Dim bFound As Boolean = False
        Try
            dsFileTypes = DBCode.FillDataSetWithoutTransactionStayConnected("FetchFileTypes")
        Catch

        End Try

        If dsFileTypes IsNot Nothing Then
            If dsFileTypes.Tables IsNot Nothing AndAlso dsFileTypes.Tables.Count > 0 AndAlso
                dsFileTypes.Tables(0).Rows IsNot Nothing AndAlso dsFileTypes.Tables(0).Rows.Count > 0 AndAlso
                dsFileTypes.Tables(0).Columns IsNot Nothing AndAlso dsFileTypes.Tables(0).Columns.Contains("Type") Then

                For Each dr As DataRow In dsFileTypes.Tables(0).Rows
                    If IsDBNull(dr("Type")) = False AndAlso dr("Type").ToString.ToUpper = sFileExtension Then
                        bFound = True
                        txtType.EditValue = sFileExtension
                    End If
                Next dr

            End If

            If bFound = False AndAlso dsFileTypes.Tables IsNot Nothing AndAlso dsFileTypes.Tables.Count > 0 AndAlso
                    dsFileTypes.Tables(0).Rows IsNot Nothing AndAlso dsFileTypes.Tables(0).Rows.Count > 0 AndAlso
                    dsFileTypes.Tables(0).Columns IsNot Nothing AndAlso dsFileTypes.Tables(0).Columns.Contains("Type") Then

                For Each dr As DataRow In dsFileTypes.Tables(0).Rows
                    If IsDBNull(dr("Type")) = False AndAlso sFileExtension.IndexOf(dr("Type").ToString.ToUpper) = 0 Then
                        bFound = True
                        txtType.EditValue = dr("Type").ToString.ToUpper
                    End If
                Next dr

            End If

            Try
                ' Disposal errors are ignored, so the pending save below still runs.
                dsFileTypes.Dispose()
            Catch ex As Exception

            End Try
            dsFileTypes = Nothing
            ' This is the save that stores a newly chosen path. Selecting tab index 2 raises
            ' tabMain_SelectionChanged, which loads Oyez data only when the selected item is
            ' tabSubOyez.
            If bHadToSave = True Then
                DoSaveDoc()
                If txtType.EditValue = "OLF" Then
                    tabMain.SelectedIndex = 2
                End If
            End If
        End If
    End Sub

    Public Sub LoadClass()
        Dim dataTable As System.Data.DataTable
        Dim Params(0) As System.Data.OleDb.OleDbParameter
        Params(0) = New OleDbParameter("@Retired", "N")
        dataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchDocumentClass"), Params)
        txtClass.ItemsSource = dataTable
    End Sub
    ''' <summary>
    ''' Every file type is loaded, with no filter.
    ''' </summary>
    Private Sub loadType()
        Dim dataTable1 As System.Data.DataTable
        dataTable1 = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchFileTypes"))
        txtType.ItemsSource = dataTable1

    End Sub
    ''' <summary>
    ''' Set by the constructor; when non-empty, LoadGrid uses it to look up a document code.
    ''' </summary>
    Private _DocumentName As String
    ''' <summary>
    ''' Guards the cycle between OyezLoad and OyezRefreshTemplate. OyezLoad refreshes when a
    ''' template has no fields, and the refresh ends by calling OyezUpdate and OyezLoad. While this
    ''' flag is set, those inner loads do not start another refresh.
    ''' </summary>
    Private _bOyezRefreshing As Boolean = False
    Private Sub tabMain_SelectionChanged(sender As Object, e As TabControlSelectionChangedEventArgs) Handles tabMain.SelectionChanged
        ' The grid is reloaded every time the Oyez tab is selected, which discards unsaved edits.
        If tabMain.SelectedItem Is tabSubOyez Then OyezLoad()
    End Sub

    Private Sub tabMain_TabShown(sender As Object, e As TabControlTabShownEventArgs) Handles tabMain.TabShown

    End Sub

    Private Sub cbOyezShowIgnored_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles cbOyezShowIgnored.Checked, cbOyezShowIgnored.Unchecked
        ProcessOyezIgnoreChange()
    End Sub

    ''' <summary>
    ''' The Ignore filter is removed first so the two states do not stack. When the box is
    ''' unchecked, only rows whose Ignore is "No" are shown. An indeterminate box compares as
    ''' Nothing, so all rows are shown.
    ''' </summary>
    Private Sub ProcessOyezIgnoreChange()
        gOyezFields.ClearColumnFilter(colIgnore)
        If cbOyezShowIgnored.IsChecked = False Then
            Dim criteria As New BinaryOperator("Ignore", "No")
            gOyezFields.MergeColumnFilters(criteria)
        End If
    End Sub

    ''' <summary>
    ''' Looks up the Oyez template by the Text path. Table 0 supplies the stored file path,
    ''' TemplateID and Name; table 1 supplies the field rows bound to the grid. A failed query is
    ''' swallowed and leaves the tab as it was. A known template with no field rows is refreshed
    ''' from its file once, guarded by _bOyezRefreshing.
    ''' </summary>
    Private Sub OyezLoad()
        Dim sFilePath As String = txtFilePath.Text
        Dim iTemplateID As Integer = 0
        Dim sTemplateName As String = ""
        Dim bHasFields As Boolean = False
        StartDocAssist()
        Dim dsTemp As DataSet = Nothing
        Try
            dsTemp = DBCode.FillDataSetWithoutTransactionStayConnected("OyezGetTemplate", txtFilePath.Text)
        Catch

        End Try

        If dsTemp IsNot Nothing Then
            If dsTemp.Tables IsNot Nothing Then
                If dsTemp.Tables.Count > 0 AndAlso dsTemp.Tables(0).Rows IsNot Nothing AndAlso dsTemp.Tables(0).Rows.Count > 0 AndAlso dsTemp.Tables(0).Columns IsNot Nothing Then
                    If dsTemp.Tables(0).Columns.Contains("FilePath") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("FilePath")) = False Then
                        sFilePath = dsTemp.Tables(0).Rows(0).Item("FilePath").ToString
                    End If
                    If dsTemp.Tables(0).Columns.Contains("TemplateID") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("TemplateID")) = False Then
                        iTemplateID = CInt(dsTemp.Tables(0).Rows(0).Item("TemplateID"))
                    End If

                    If dsTemp.Tables(0).Columns.Contains("Name") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("Name")) = False Then
                        sTemplateName = dsTemp.Tables(0).Rows(0).Item("Name").ToString
                        txtOyezTemplateName.Text = sTemplateName
                    End If
                End If
                If dsTemp.Tables.Count > 1 AndAlso dsTemp.Tables(1).Rows IsNot Nothing AndAlso dsTemp.Tables(1).Rows.Count > 0 Then
                    bHasFields = True
                    For Each oCol As DataColumn In dsTemp.Tables(1).Columns
                        ' These four columns are made writable so grid edits and the context-menu
                        ' actions can change the bound rows, which OyezUpdate later reads back.
                        If oCol.ColumnName = "Ignore" Then oCol.ReadOnly = False
                        If oCol.ColumnName = "FilePrefix" Then oCol.ReadOnly = False
                        If oCol.ColumnName = "FieldName" Then oCol.ReadOnly = False
                        If oCol.ColumnName = "SUFFIX" Then oCol.ReadOnly = False

                    Next
                    ' When table 1 has no rows, the grid keeps whatever it was bound to before.
                    gOyezFields.ItemsSource = dsTemp.Tables(1)

                End If


            End If
            Try
                dsTemp.Dispose()
            Catch ex As Exception

            End Try
            dsTemp = Nothing
        End If
        ' A TemplateID of 0 means no template row was found, so both the refresh and the Ignore
        ' filter are skipped.
        If iTemplateID <> 0 Then
            If bHasFields = False AndAlso _bOyezRefreshing = False Then
                _bOyezRefreshing = True
                Try
                    OyezRefreshTemplate()
                Finally
                    _bOyezRefreshing = False
                End Try
            End If
            ProcessOyezIgnoreChange()
        End If
    End Sub
    ''' <summary>
    ''' Extracts the fields from the template file through OyezHandler and sends them as XML, for
    ''' example &lt;oyez templateid="12"&gt;&lt;field name="date" page="2"/&gt;&lt;/oyez&gt;, to
    ''' OyezReadForUpdate. The returned table is bound to the grid, then OyezUpdate stores it and
    ''' OyezLoad reloads it. When no template row exists, templateid is sent as 0.
    ''' </summary>
    Private Sub OyezRefreshTemplate()
        Dim sFilePath As String = txtFilePath.Text
        Dim dsTemp As DataSet = Nothing

        Dim iTemplateID As Integer = 0
        Try
            dsTemp = DBCode.FillDataSetWithoutTransactionStayConnected("OyezGetTemplate", txtFilePath.Text)
        Catch

        End Try

        If dsTemp IsNot Nothing Then
            If dsTemp.Tables IsNot Nothing Then
                If dsTemp.Tables.Count > 0 AndAlso dsTemp.Tables(0).Rows IsNot Nothing AndAlso dsTemp.Tables(0).Rows.Count > 0 AndAlso dsTemp.Tables(0).Columns IsNot Nothing Then
                    If dsTemp.Tables(0).Columns.Contains("FilePath") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("FilePath")) = False Then
                        sFilePath = dsTemp.Tables(0).Rows(0).Item("FilePath").ToString
                    End If
                    If dsTemp.Tables(0).Columns.Contains("TemplateID") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("TemplateID")) = False Then
                        iTemplateID = CInt(dsTemp.Tables(0).Rows(0).Item("TemplateID"))
                    End If
                End If
            End If
            Try
                dsTemp.Dispose()
            Catch ex As Exception
            End Try
            dsTemp = Nothing
        End If
        ' The stored FilePath from the template row is used when present; otherwise the dialog's
        ' Text path is used.
        Dim colFields As List(Of OyezHandler.OyezField) = OyezHandler.OyezField.GetOyezFieldsFromTemplate(sFilePath)

        Dim oXML As New Xml.XmlDocument
        Dim oTemplateElement As Xml.XmlElement
        Dim oFieldElement As Xml.XmlElement
        Dim oAttr As Xml.XmlAttribute
        oTemplateElement = oXML.CreateElement("oyez")
        oXML.AppendChild(oTemplateElement)
        oAttr = oXML.CreateAttribute("templateid")
        oAttr.Value = iTemplateID.ToString
        oTemplateElement.Attributes.SetNamedItem(oAttr)


        For Each oField As OyezHandler.OyezField In colFields


            oFieldElement = oXML.CreateElement("field")
            oTemplateElement.AppendChild(oFieldElement)
            oAttr = oXML.CreateAttribute("name")
            oAttr.Value = oField.OyezFieldName
            oFieldElement.Attributes.SetNamedItem(oAttr)
            oAttr = oXML.CreateAttribute("page")
            oAttr.Value = oField.OyezPageNumber.ToString
            oFieldElement.Attributes.SetNamedItem(oAttr)
        Next


        Dim dsTemp1 As DataSet = Nothing
        Try
            dsTemp1 = DBCode.FillDataSetWithoutTransactionStayConnected("OyezReadForUpdate", oXML.OuterXml)
        Catch

        End Try

        If dsTemp1 IsNot Nothing Then
            If dsTemp1.Tables IsNot Nothing Then
                If dsTemp1.Tables.Count > 0 AndAlso dsTemp1.Tables(0).Rows IsNot Nothing AndAlso dsTemp1.Tables(0).Rows.Count > 0 Then
                    For Each oCol As DataColumn In dsTemp1.Tables(0).Columns
                        If oCol.ColumnName = "Ignore" Then oCol.ReadOnly = False
                        If oCol.ColumnName = "FilePrefix" Then oCol.ReadOnly = False
                        If oCol.ColumnName = "FieldName" Then oCol.ReadOnly = False
                        If oCol.ColumnName = "SUFFIX" Then oCol.ReadOnly = False
                    Next
                    ' The grid must be bound to this table before OyezUpdate runs, because
                    ' OyezUpdate reads its rows from gOyezFields.ItemsSource.
                    gOyezFields.ItemsSource = dsTemp1.Tables(0)

                End If
            End If
            Try
                dsTemp1.Dispose()
            Catch

            End Try
            dsTemp1 = Nothing
        End If

        OyezUpdate()
        OyezLoad()


    End Sub

    Private Sub btnReloadOyezTemplate_Click(sender As Object, e As RoutedEventArgs) Handles btnReloadOyezTemplate.Click
        OyezRefreshTemplate()
    End Sub

    Private Sub btnDiscardOyezChanges_Click(sender As Object, e As RoutedEventArgs) Handles btnDiscardOyezChanges.Click
        ' Reloading from the database drops edits that exist only in the bound DataTable.
        OyezLoad()
    End Sub

    ''' <summary>
    ''' Marks every selected row "Yes" in memory only; nothing reaches the database until OyezUpdate
    ''' runs. The rows stay visible until the Ignore filter is reapplied.
    ''' </summary>
    Private Sub cmOyezFieldIgnore_Click(sender As Object, e As RoutedEventArgs) Handles cmOyezFieldIgnore.Click
        Dim oRowView As System.Data.DataRowView
        Dim oRow As System.Data.DataRow = Nothing
        If gOyezFields.SelectedItems IsNot Nothing Then
            For i As Integer = 0 To gOyezFields.SelectedItems.Count - 1
                oRowView = Nothing
                oRow = Nothing
                oRowView = TryCast(gOyezFields.SelectedItems(i), System.Data.DataRowView)
                If oRowView IsNot Nothing Then oRow = oRowView.Row

                If oRow.Table.Columns.Contains("Ignore") Then oRow("Ignore") = "Yes"

            Next
        End If

    End Sub

    ''' <summary>
    ''' Sets Ignore to "No" on each selected row in memory; Apply stores the change.
    ''' </summary>
    Private Sub cmOyezFieldUnIgnore_Click(sender As Object, e As RoutedEventArgs) Handles cmOyezFieldUnIgnore.Click
        Dim oRowView As System.Data.DataRowView
        Dim oRow As System.Data.DataRow = Nothing
        If gOyezFields.SelectedItems IsNot Nothing Then
            For i As Integer = 0 To gOyezFields.SelectedItems.Count - 1
                oRowView = Nothing
                oRow = Nothing
                oRowView = TryCast(gOyezFields.SelectedItems(i), System.Data.DataRowView)
                If oRowView IsNot Nothing Then oRow = oRowView.Row

                If oRow.Table.Columns.Contains("Ignore") Then oRow("Ignore") = "No"

            Next
        End If
    End Sub
    ''' <summary>
    ''' Writes the grid back. It needs a DataTable-bound grid, a non-zero TemplateID for the Text
    ''' path, and all six field columns present; otherwise nothing is saved and no message is shown.
    ''' After saving it reloads through OyezLoad.
    ''' </summary>
    Private Sub OyezUpdate()
        Dim dt As DataTable = Nothing
        dt = TryCast(gOyezFields.ItemsSource, DataTable)
        If dt Is Nothing Then Exit Sub


        Dim dsTemp As DataSet = Nothing
        Dim iTemplateID As Integer = 0
        Try
            dsTemp = DBCode.FillDataSetWithoutTransactionStayConnected("OyezGetTemplate", txtFilePath.Text)
        Catch

        End Try

        If dsTemp IsNot Nothing Then
            If dsTemp.Tables IsNot Nothing AndAlso dsTemp.Tables.Count > 0 AndAlso dsTemp.Tables(0).Rows IsNot Nothing AndAlso dsTemp.Tables(0).Rows.Count > 0 AndAlso dsTemp.Tables(0).Columns IsNot Nothing Then

                If dsTemp.Tables(0).Columns.Contains("TemplateID") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("TemplateID")) = False Then
                    iTemplateID = CInt(dsTemp.Tables(0).Rows(0).Item("TemplateID"))
                End If
            End If
            Try
                dsTemp.Dispose()
            Catch
            End Try
            dsTemp = Nothing
        End If


        If iTemplateID <> 0 Then

            Dim oXML As New Xml.XmlDocument
            Dim oTemplateElement As Xml.XmlElement
            Dim oFieldElement As Xml.XmlElement
            Dim oAttr As Xml.XmlAttribute
            oTemplateElement = oXML.CreateElement("oyez")
            oXML.AppendChild(oTemplateElement)
            oAttr = oXML.CreateAttribute("templateid")
            oAttr.Value = iTemplateID.ToString
            oTemplateElement.Attributes.SetNamedItem(oAttr)
            oAttr = oXML.CreateAttribute("name")
            oAttr.Value = txtOyezTemplateName.Text.ToString
            oTemplateElement.Attributes.SetNamedItem(oAttr)
            ' OyezFieldName and OyezPageNumber are required here even though they are never made
            ' writable; they identify each field in the XML.
            If dt.Rows IsNot Nothing AndAlso dt.Columns.Contains("OyezFieldName") And dt.Columns.Contains("OyezPageNumber") And dt.Columns.Contains("Ignore") And dt.Columns.Contains("FilePrefix") And dt.Columns.Contains("FieldName") And dt.Columns.Contains("SUFFIX") Then


                'field name="cliref" page="1" ignore="0"
                For Each dr As DataRow In dt.Rows
                    oFieldElement = oXML.CreateElement("field")
                    oTemplateElement.AppendChild(oFieldElement)
                    oAttr = oXML.CreateAttribute("name")
                    oAttr.Value = dr("OyezFieldName").ToString
                    oFieldElement.Attributes.SetNamedItem(oAttr)
                    oAttr = oXML.CreateAttribute("page")
                    oAttr.Value = dr("OyezPageNumber").ToString
                    oFieldElement.Attributes.SetNamedItem(oAttr)
                    oAttr = oXML.CreateAttribute("ignore")
                    ' Only the exact value "Yes" counts as ignored; any other value, including
                    ' empty, gives ignore="0" and a sufcode.
                    Dim bIgnore As Boolean = True
                    If dr("Ignore").ToString = "Yes" Then
                        oAttr.Value = "1"
                    Else
                        oAttr.Value = "0"
                        bIgnore = False
                    End If
                    oFieldElement.Attributes.SetNamedItem(oAttr)

                    If bIgnore = False Then
                        oAttr = oXML.CreateAttribute("sufcode")
                        ' Example: FilePrefix "CL", FieldName "REF", SUFFIX "" gives sufcode
                        ' "[CLREF]". Ignored fields carry no sufcode.
                        oAttr.Value = "[" & dr("FilePrefix").ToString & dr("FieldName").ToString & dr("SUFFIX").ToString & "]"
                        oFieldElement.Attributes.SetNamedItem(oAttr)
                    End If

                Next
                ' The grid is reloaded after the save so it shows the state the database now
                ' holds.
                DBCode.ExecuteNonQueryStayConnected("OyezUpdate", oXML.OuterXml)
                OyezLoad()
            End If
        End If
    End Sub

    Private Sub btnApplyOyezChanges_Click(sender As Object, e As RoutedEventArgs) Handles btnApplyOyezChanges.Click
        OyezUpdate()
    End Sub

    ''' <summary>
    ''' Clears the prefix and field name of each selected row in memory but keeps SUFFIX; Apply
    ''' stores the change.
    ''' </summary>
    Private Sub cmOyezFieldClear_Click(sender As Object, e As RoutedEventArgs) Handles cmOyezFieldClear.Click
        Dim oRowView As System.Data.DataRowView
        Dim oRow As System.Data.DataRow = Nothing
        If gOyezFields.SelectedItems IsNot Nothing Then
            For i As Integer = 0 To gOyezFields.SelectedItems.Count - 1
                oRowView = Nothing
                oRow = Nothing
                oRowView = TryCast(gOyezFields.SelectedItems(i), System.Data.DataRowView)
                If oRowView IsNot Nothing Then oRow = oRowView.Row

                If oRow.Table.Columns.Contains("FilePrefix") Then oRow("FilePrefix") = ""
                If oRow.Table.Columns.Contains("FieldName") Then oRow("FieldName") = ""

            Next
        End If
    End Sub

    ''' <summary>
    ''' The clipboard text is used as the key for GetSuf. The first returned row's FilePrefix,
    ''' FieldName and SUFFIX are written into every selected row, but only when both prefix and
    ''' field name are non-empty; an empty suffix is allowed. Nothing is stored until Apply.
    ''' </summary>
    Private Sub cmOyezFieldPaste_Click(sender As Object, e As RoutedEventArgs) Handles cmOyezFieldPaste.Click
        Dim sCode As String = System.Windows.Forms.Clipboard.GetText
        Dim sFilePrefix As String = ""
        Dim sFieldName As String = ""
        Dim sSuffix As String = ""
        Dim oRowView As System.Data.DataRowView
        Dim oRow As System.Data.DataRow = Nothing
        ' An empty clipboard, or one holding no text, does nothing.
        If String.IsNullOrEmpty(sCode) = False Then
            If gOyezFields.SelectedItems IsNot Nothing Then
                Dim i As Integer
                Dim dsTemp As DataSet = Nothing
                Try
                    dsTemp = DBCode.FillDataSetWithoutTransactionStayConnected("GetSuf", sCode)
                Catch

                End Try

                If dsTemp IsNot Nothing Then
                    If dsTemp.Tables IsNot Nothing Then
                        If dsTemp.Tables.Count > 0 AndAlso dsTemp.Tables(0).Rows IsNot Nothing AndAlso dsTemp.Tables(0).Rows.Count > 0 AndAlso dsTemp.Tables(0).Columns IsNot Nothing Then
                            If dsTemp.Tables(0).Columns.Contains("FilePrefix") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("FilePrefix")) = False Then
                                sFilePrefix = dsTemp.Tables(0).Rows(0).Item("FilePrefix")
                            End If
                            If dsTemp.Tables(0).Columns.Contains("FieldName") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("FieldName")) = False Then
                                sFieldName = dsTemp.Tables(0).Rows(0).Item("FieldName")
                            End If
                            If dsTemp.Tables(0).Columns.Contains("SUFFIX") AndAlso IsDBNull(dsTemp.Tables(0).Rows(0).Item("SUFFIX")) = False Then
                                sSuffix = dsTemp.Tables(0).Rows(0).Item("SUFFIX")
                            End If
                        End If
                    End If
                    Try
                        dsTemp.Dispose()
                    Catch
                    End Try
                    dsTemp = Nothing
                End If

                ' A lookup that fails, or that returns no prefix or no field name, leaves every
                ' selected row unchanged.
                If String.IsNullOrEmpty(sFilePrefix) = False AndAlso String.IsNullOrEmpty(sFieldName) = False Then
                    For i = 0 To gOyezFields.SelectedItems.Count - 1
                        oRowView = Nothing
                        oRow = Nothing
                        oRowView = TryCast(gOyezFields.SelectedItems(i), System.Data.DataRowView)
                        If oRowView IsNot Nothing Then oRow = oRowView.Row

                        If oRow.Table.Columns.Contains("FilePrefix") Then oRow("FilePrefix") = sFilePrefix
                        If oRow.Table.Columns.Contains("FieldName") Then oRow("FieldName") = sFieldName
                        If oRow.Table.Columns.Contains("SUFFIX") Then oRow("SUFFIX") = sSuffix

                    Next
                End If
            End If
        End If

    End Sub


End Class
