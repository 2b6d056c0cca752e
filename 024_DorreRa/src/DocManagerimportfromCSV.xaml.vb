Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Docking
Imports System.ComponentModel
Imports DorreRa.CommonMethods
Imports KHNetworkSecurity
Imports KHSkins
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
''' <summary>
''' Dialog that attaches a list of imported documents to the current matter under one case action
''' code. It reads CSV rows or Nuix export rows, depending on the constructor flag.
''' </summary>
Public Class DocManagerImportFromCSV
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Dim docNamingMethod As String
    Dim clientCode As String
    Dim caseCode As String
    Dim _from As Boolean = False

    Public Property SelectedActionCode As String

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        gDialog.FormHeaderCaption.Text = "Assign imported document(s) to case/matter"
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Dim dtSelectedFiles As DataTable
    Dim strSelectedFolder As String

    ''' <summary>
    ''' The CSV rows need DocId, Subject, DocType, Docdate and Author. The Nuix rows need PDFPA,
    ''' Name, Kind, DOCID, MD5 Digest and Document Date, plus From, To and Cc when Kind is Email.
    ''' selectedFolder is the root that every file path must resolve inside.
    ''' </summary>
    Public Sub New(ByVal dtSelectedFilesList As DataTable, ByVal selectedFolder As String, Optional frompage As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        dtSelectedFiles = dtSelectedFilesList
        strSelectedFolder = selectedFolder

        ' Case types are loaded once, here. The action grid is filled only after a case type is
        ' picked.
        dxlookupCaseTypes.ItemsSource = LoadCaseTypeLookup()
        _from = frompage
    End Sub


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Public Function LoadDocClassLookup() As DataTable
        Dim dtStatuses As New DataTable
        Dim sSQL As String = ResCode.GetSQLStatement("DocumentClassesLookup")
        dtStatuses = DBCode.moKHD.FillDataTableWithoutTransaction(sSQL)
        Return dtStatuses
    End Function

    Public Function ValidateActionCode() As String
        Dim strActionDesc As String = ""
        Dim strSQL As String = ResCode.GetSQLStatement("ValidateEnteredActionCode")
        Dim ocol(0) As OleDbParameter
        ocol(0) = New OleDbParameter("@ActionCode", txtActionCode.Text)
        strActionDesc = (DBCode.moKHD.ExecuteScalar(strSQL, ocol, True)).ToString()
        Return strActionDesc
    End Function

    Private Sub txtActionCode_MouseEnter_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)

    End Sub


    Private Sub txtActionCode_GotFocus_1(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
        LoadActionCodePopup()

    End Sub

    Private Sub LoadActionCodePopup()

        popupAction.IsOpen = True

    End Sub

    ''' <summary>
    ''' Runs before focus leaves the box. A code that validates to "0" reopens the picker instead of
    ''' showing a description.
    ''' </summary>
    Private Sub txtActionCode_PreviewLostKeyboardFocus(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        If Not String.IsNullOrEmpty(txtActionCode.Text) Then
            Dim actionDesc As String = ValidateActionCode()
            If actionDesc = "0" Then
                LoadActionCodePopup()
            Else
                lblActionDesc.Content = actionDesc
            End If
        Else
            lblActionDesc.Content = String.Empty
        End If
    End Sub

    Private Sub btnSelectAction_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectAction.Click
        LoadActionCodePopup()
    End Sub

    ''' <summary>
    ''' Files are processed row by row. A failure in one row is caught at the end of that iteration,
    ''' and the rest of the rows still import.
    ''' </summary>
    Private Sub SaveImportedAttachments(dtImportedAttachments, strImportFolder)

        Dim sbError As New System.Text.StringBuilder
        Dim actionTrack As Integer
        Dim actionID As Long
        Dim sLocation As String = ""

        actionTrack = 0
        actionID = 0

        For Each docrow As DataRow In dtImportedAttachments.Rows
            Dim newDoc As New NSDocItem
            Try
                newDoc.TrackReference = 0
                ' The CSV path is always the DocId plus ".PDF" inside the import folder. For
                ' example, DocId 42 becomes "<folder>\42.PDF".
                newDoc.FilePath = GetImportFilePath(strImportFolder, docrow("DocId").ToString + ".PDF")
                newDoc.Type = "PDF"
                newDoc.IMDocID = ""
                newDoc.DocumentName = docrow("Subject").ToString()

                Dim doctype As String = "PDF"

                Dim filepath As String = newDoc.FilePath
                sLocation = NSDocItem.GetEvlavelLocation(Globals.oMainWindow.moCurrentMatter.MatterCode)
                Dim docstatus = docrow("DocType").ToString
                Dim bSetReadOnly As Boolean = False
                Dim statusid As Short
                Dim status As String
                ' Complete gives status 1 "Completed", otherwise status 0 "Created". The file is
                ' made read-only only when the action is complete and the system setting is on;
                ' the setting defaults to False.
                If chkSetAsComplete.IsChecked = True Then
                    statusid = CShort(1)
                    bSetReadOnly = GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
                    status = "Completed"
                Else
                    statusid = CShort(0)
                    status = "Created"
                End If
                Dim IsGenerated As Short
                If chkActionAsGenerated.IsChecked = True Then
                    IsGenerated = CShort(1)
                Else
                    IsGenerated = CShort(0)
                End If

                Dim actiondate As String = Convert.ToString(docrow("Docdate"))

                If String.IsNullOrEmpty(actiondate) Then
                    actiondate = Date.Now.ToShortDateString()

                End If

                Dim actionByment As String = Convert.ToString(docrow("Author"))

                ' When the single-action box is unchecked, actionID is reset so every row gets its
                ' own action. When it is checked, the ActionID returned by the previous row is
                ' sent again, and later rows join that action.
                If chkImportInSingleAction.IsChecked = False Then
                    actionID = 0
                End If
                ' A missing date falls back to today's short date, which gives a time of 00:00:00.
                ' The value is parsed under the current culture.
                Dim actiontime As String = Convert.ToDateTime(actiondate).ToString("yyyyMMdd HH:mm:ss")

                Dim dsImportDoc As DataTable = Nothing

                Try
                    ' The arguments are positional for the stored procedure, so their order must
                    ' match it. The action time goes into four slots, and the document name into
                    ' two.
                    dsImportDoc = DBCode.FillDataSetStayConnected("InsertDocumentsFromCSV", actionID.ToString(), Globals.oMainWindow.moCurrentMatter.MatterCode, CurrentUser.msCurrentHandler, txtActionCode.Text, newDoc.DocumentName, newDoc.DocumentName, sLocation, doctype, docstatus, actiontime, actiontime, actiontime, statusid, status, actiontime, IsGenerated, actionByment).Tables(0)
                Catch
                End Try


                If dsImportDoc.Rows.Count = 0 Then
                    dsImportDoc.Dispose()
                    dsImportDoc = Nothing
                Else
                    With dsImportDoc.Rows(0)
                        actionID = .Item("ActionID")
                        actionTrack = .Item("TrackReference")

                    End With
                    dsImportDoc.Dispose()
                    dsImportDoc = Nothing
                End If

                ' The file is saved only when the insert returned a nonzero TrackReference. The
                ' file is then linked to that track.
                If actionTrack <> 0 Then
                    newDoc.TrackReference = actionTrack
                    'Save the doc
                    newDoc.SaveAsEvlavelDocument(Globals.oMainWindow.moCurrentMatter.MatterCode, bSetReadOnly)
                End If
                ' Reset here so a track returned for this row cannot cause the next row's file to
                ' be saved under it.
                actionTrack = 0


            Catch ex As Exception
                sbError.AppendLine(sLocation)

            End Try
        Next

        ' The success message appears only when no row failed. The dialog still closes either way.
        If sbError.Length = 0 Then

            Dim buttons = New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))

            Globals.ShowMessage(Window.GetWindow(Me), "Import documents from CSV is successful to " & Globals.oMainWindow.moCurrentMatter.MatterCode, Globals.CaseLabel & " Document", MessageDialog.IconType.Information, buttons, Nothing, 1)
        Else
            Dim st = New List(Of String)
            st.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), "Import of these documents failed:" & Convert.ToString(sbError), Globals.CaseLabel & " Document", MessageDialog.IconType.Warning, st, Nothing, 1)
        End If

        DialogResult = True
        Close()

    End Sub

    ''' <summary>
    ''' Rejects names that resolve outside importFolder, such as "..\x.PDF". The base gets a
    ''' trailing separator, so "C:\Imp" does not also accept "C:\Imp2\a.PDF". The check ignores
    ''' case. The combined path is returned, not the normalised one. The IOException is caught by
    ''' the caller's per-row handler.
    ''' </summary>
    Private Shared Function GetImportFilePath(ByVal importFolder As String, ByVal fileName As String) As String
        Dim combined As String = importFolder & "\" & fileName
        Dim baseFull As String = System.IO.Path.GetFullPath(importFolder & "\")
        If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fileFull As String = System.IO.Path.GetFullPath(combined)
        If Not fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New System.IO.IOException("The document path is outside the import folder: " & fileName)
        End If
        Return combined
    End Function

    Public Function LoadCaseDocumentsPath(selectedCase As String, ByVal docNamingMethod As String) As DataTable
        Dim dtFolderItems As New DataTable

        Dim ocol(1) As OleDbParameter
        ocol(0) = New OleDbParameter("@matter", selectedCase)
        ocol(1) = New OleDbParameter("@documentnamingmethod", docNamingMethod)

        Dim sSQL As String = ResCode.GetSQLStatement("GetCaseFoldersCSV")
        dtFolderItems = DBCode.moKHD.FillDataTableWithoutTransaction(sSQL, ocol)
        Return dtFolderItems
    End Function

    Private Sub SaveNuix(dtImportedAttachments, strImportFolder)

        Dim sbError As New System.Text.StringBuilder

        Dim actionTrack As Integer

        Dim actionID As Long
        Dim sLocation As String = ""

        Dim mfrom As String = ""
        Dim mto As String = ""
        Dim mcc As String = ""
        Dim mNote As String = ""
        actionTrack = 0
        actionID = 0


        For Each docrow As DataRow In dtImportedAttachments.Rows
            Dim newDoc As New NSDocItem
            Try
                newDoc.TrackReference = 0

                'set the import path
                newDoc.FilePath = GetImportFilePath(strImportFolder, docrow("PDFPA").ToString())

                'set the physical file extension
                newDoc.Type = Globals.Get3CharFileType(newDoc.FilePath)

                newDoc.IMDocID = ""

                newDoc.DocumentName = docrow("Name").ToString()
                Dim doctype As String
                Dim sFileFilePath As String = docrow("PDFPA").ToString()
                Dim sFileName As String = ""
                Try
                    ' If there is no backslash, LastIndexOf gives -1 and +1 gives 0, so the whole
                    ' string is kept. For example, "Docs\a.msg" becomes "a.msg".
                    sFileName = sFileFilePath.Substring(sFileFilePath.LastIndexOf("\") + 1)
                Catch ex As Exception

                End Try

                Try
                    ' The extension is upper-cased after the last dot, so "a.msg" gives "MSG". A
                    ' name with no dot gives the whole name, so "report" gives "REPORT".
                    doctype = sFileName.Substring(sFileName.LastIndexOf(".") + 1).ToUpper
                Catch ex As Exception
                    doctype = "PDF"
                End Try

                Dim filepath As String = newDoc.FilePath
                sLocation = NSDocItem.GetEvlavelLocation(Globals.oMainWindow.moCurrentMatter.MatterCode)
                Dim docstatus = docrow("Kind").ToString

                ' The From, To and Cc columns are read only for rows whose Kind is exactly
                ' "Email".
                If docstatus = "Email" Then
                    mfrom = docrow("From").ToString()
                    mto = docrow("To").ToString()
                    mcc = docrow("Cc").ToString()
                End If

                Dim bSetReadOnly As Boolean = False
                Dim statusid As Short
                Dim status As String
                If chkSetAsComplete.IsChecked = True Then
                    statusid = CShort(1)
                    bSetReadOnly = GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
                    status = "Completed"
                Else
                    statusid = CShort(0)
                    status = "Created"
                End If
                ' Builds a two-line note. For example, DOCID 7 and digest ab12 give "DOCID : 7"
                ' then "MD5 Digest :ab12".
                mNote = "DOCID" & " : " & docrow("DOCID").ToString() & Environment.NewLine & "MD5 Digest" & " :" & docrow("MD5 Digest").ToString()
                Dim IsGenerated As Short
                If chkActionAsGenerated.IsChecked = True Then
                    IsGenerated = CShort(1)
                Else
                    IsGenerated = CShort(0)
                End If

                Dim actiondate As String = Convert.ToString(docrow("Document Date"))

                If String.IsNullOrEmpty(actiondate) Then
                    actiondate = Date.Now.ToShortDateString()

                End If

                Dim actionByment As String = Convert.ToString(docrow("Name"))

                ' Same rule as the CSV path. Checked reuses the ActionID from the previous row;
                ' unchecked starts a new action per row.
                If chkImportInSingleAction.IsChecked = False Then
                    actionID = 0
                End If
                Dim actiontime As String = Convert.ToDateTime(actiondate).ToString("yyyyMMdd HH:mm:ss")

                Dim dsImportDoc As DataTable = Nothing

                Try
                    ' Positional arguments for the Nuix procedure. They differ from the CSV call:
                    ' one document name, then From, To, Cc and the note at the end.
                    dsImportDoc = DBCode.FillDataSetStayConnected("InsertDocumentsFromNuix", actionID.ToString(), Globals.oMainWindow.moCurrentMatter.MatterCode, CurrentUser.msCurrentHandler, txtActionCode.Text, newDoc.DocumentName, sLocation, doctype, docstatus, actiontime, actiontime, actiontime, statusid, status, actiontime, IsGenerated, actionByment, mfrom, mto, mcc, mNote).Tables(0)
                Catch
                End Try


                If dsImportDoc.Rows.Count = 0 Then
                    dsImportDoc.Dispose()
                    dsImportDoc = Nothing
                Else
                    With dsImportDoc.Rows(0)
                        actionID = .Item("ActionID")
                        actionTrack = .Item("TrackReference")

                    End With
                    dsImportDoc.Dispose()
                    dsImportDoc = Nothing
                End If

                ' As in the CSV path, only a nonzero TrackReference saves the file.
                If actionTrack <> 0 Then
                    newDoc.TrackReference = actionTrack
                    'Save the doc
                    newDoc.SaveAsEvlavelDocument(Globals.oMainWindow.moCurrentMatter.MatterCode, bSetReadOnly)
                End If
                actionTrack = 0


            Catch ex As Exception
                sbError.AppendLine(sLocation)

            End Try
        Next

        If sbError.Length = 0 Then
            Dim buttons = New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))

            Globals.ShowMessage(Window.GetWindow(Me), "Nuix documents import is successful to " & Globals.oMainWindow.moCurrentMatter.MatterCode, Globals.CaseLabel & " Document", MessageDialog.IconType.Information, buttons, Nothing, 1)
        Else
            Dim st = New List(Of String)
            st.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), "Import of these documents failed:" & Convert.ToString(sbError), Globals.CaseLabel & " Document", MessageDialog.IconType.Warning, st, Nothing, 1)
        End If

        DialogResult = True
        Close()

    End Sub


    Private Sub dxlookupCaseTypes_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles dxlookupCaseTypes.SelectedIndexChanged
        ' EditValue holds the CODE column, because CODE is the lookup's ValueMember.
        If dxlookupCaseTypes.EditValue Is Nothing Then
            Return
        End If
        Dim casetype As String = dxlookupCaseTypes.EditValue.ToString()

        Dim caseActions As DataTable = LoadCaseActions(casetype)
        dxgCaseActions.ItemsSource = caseActions
    End Sub
    Public Function LoadCaseTypeLookup() As DataTable
        Dim dtLookup As New DataTable
        Dim sSQL As String = "spGetCaseTypeLookupList"
        dtLookup = DBCode.moKHD.FillDataTableWithoutTransaction(sSQL)
        Return dtLookup
    End Function
    Public Function LoadCaseActions(casetype As String) As DataTable
        Dim dtLookup As New DataTable
        Dim sSQL As String = "spGetCaseActionsForCaseType"

        Dim ocol(0) As OleDbParameter
        ocol(0) = New OleDbParameter("@CaseType", casetype)

        dtLookup = DBCode.moKHD.FillDataTableWithoutTransaction(sSQL, ocol)
        Return dtLookup
    End Function

    Private Sub btnSelectCaseAction_Click_1(sender As Object, e As RoutedEventArgs)
        Try

            ' Values are read from the focused row. Both guards stop the read when the grid is
            ' empty or nothing is selected.
            If dxgCaseActions.VisibleRowCount = 0 Then
                Exit Sub
            End If
            If dxgCaseActions.SelectedItem Is Nothing Then
                Exit Sub
            End If
            txtActionCode.Text = dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString
            lblActionDesc.Content = dxgCaseActions.GetFocusedRowCellValue("DESC").ToString
            popupAction.IsOpen = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub dxgCaseActions_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dxgCaseActions.MouseDoubleClick
        Try
            If dxgCaseActions.VisibleRowCount = 0 Then
                Exit Sub
            End If
            If dxgCaseActions.SelectedItem Is Nothing Then
                Exit Sub
            End If
            txtActionCode.Text = dxgCaseActions.GetFocusedRowCellValue("ACTIONCODE").ToString
            lblActionDesc.Content = dxgCaseActions.GetFocusedRowCellValue("DESC").ToString
            popupAction.IsOpen = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' An empty action code does nothing, and the dialog stays open.
        If txtActionCode.Text <> "" Then
            ' The constructor's frompage flag picks the import: False uses the CSV columns, True
            ' uses the Nuix columns.
            If Not _from Then
                SaveImportedAttachments(dtSelectedFiles, strSelectedFolder)

            Else
                SaveNuix(dtSelectedFiles, strSelectedFolder)
                Close()
            End If

        End If


    End Sub

    Private Sub BtnPopupClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnPopupClose.Click
        popupAction.IsOpen = False
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Close()

    End Sub

    Private Sub Window_KeyDown_1(ByVal sender As System.Object, ByVal e As KeyEventArgs)

        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
End Class
