' Shows a grid of documents from a caller-supplied DataTable and, when OK is pressed, replaces
' each old file with its new version while keeping the old one as a numbered backup. btn_ok_Click
' collects the rows whose VersionStatus is 'NO', asks whether those should be synced too, stores
' the answer in the shared DocumentSyncValue, and then calls pc on the UI thread. pc walks every
' row: it backs up OldFilePath as name_V{NewVersion}.ext beside it, copies NewFilePath over
' OldFilePath, stamps Word files through IncreaseDocVersion, and inserts a version record in the
' database. The BackgroundWorker handlers run the same pc and closing steps when the worker is
' started. The id field marks that a sync has begun, so that closing the window resets
' Dialog.FormClosed.
Imports System.ComponentModel
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Data.OleDb
Imports System.Reflection
Imports KHNetworkSecurity
Imports KHSkins
Public Class DocumentSync
    Implements IDialog

    ''' <summary>
    ''' Shared by every instance and read by pc. True syncs all rows; False skips rows whose
    ''' VersionStatus is 'NO'. btn_ok_Click sets it before calling pc, so pc uses whatever value was
    ''' set last.
    ''' </summary>
    Public Shared DocumentSyncValue As Boolean = False
    Dim _Cancelled As Boolean
    Dim worker As New BackgroundWorker
    ''' <summary>
    ''' Last value passed to ReportCurrentStatus; the next call animates the progress bar onward
    ''' from here.
    ''' </summary>
    Dim CurrentProcessStatus As Integer = 0
    Dim oDT As DataTable
    Dim m_oME As DatabaseWindow
    ''' <summary>
    ''' Set to 1 when OK is pressed and back to 0 before each Close issued by the code; KillMyTimers
    ''' checks it.
    ''' </summary>
    Dim id As Integer = 0

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' The table must have the columns HandlerName, VersionStatus, FileName, NewVersion,
    ''' OldFilePath, NewFilePath and TrackReference for the sync, and Status for the grid icon. The
    ''' grid and pc share this one table.
    ''' </summary>
    Public Sub New(ByVal documenttable As DataTable)
        InitializeComponent()
        oDT = documenttable
        gvDocumentSync.ItemsSource = oDT
        ' ReportProgress throws InvalidOperationException unless this is set first.
        worker.WorkerReportsProgress = True

        AddHandler worker.DoWork, AddressOf worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf worker_RunWorkerCompleted
        AddHandler worker.ProgressChanged, AddressOf worker_ProgressChanged

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        ' Only a close that happens while id is still 1 resets Dialog.FormClosed. Every path that
        ' closes from code first sets id to 0, so a normal finish skips this.
        If id = 1 Then
            Dialog.FormClosed = False
        End If
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub gvDocumentSync_CustomUnboundColumnData(sender As Object, e As GridColumnDataEventArgs) Handles gvDocumentSync.CustomUnboundColumnData
        ' Rows whose Status is exactly "Success" get the success icon; every other value,
        ' including a different casing, shows the pending icon.
        If e.IsGetData And e.GetListSourceFieldValue("Status").ToString = "Success" Then
            e.Value = New Uri("pack://application:,,,/Images/Success.png", UriKind.Absolute)
        Else
            e.Value = New Uri("pack://application:,,,/Images/Pending.png", UriKind.Absolute)
        End If
    End Sub

    Private Sub btn_ok_Click(sender As Object, e As RoutedEventArgs) Handles btn_ok.Click
        Try
            id = 1
            BusyOrNot.SetBusy()
            ' Hiding both buttons stops a second click from starting another sync while this one
            ' runs.
            btn_ok.Visibility = Windows.Visibility.Collapsed
            btn_cancel.Visibility = Windows.Visibility.Collapsed
            Dim sNotSameVersionDoc As String = ""
            Dim sNotSameVersionHandlerName As String = ""
            Dim dv As New DataView(oDT)
            ' ToTable(True, ...) keeps distinct HandlerName/VersionStatus pairs, so a handler with
            ' several 'NO' documents is named once. For example, 'NO' rows for handlers A, A and B
            ' give "A, B".
            For Each dr As DataRow In dv.ToTable(True, "HandlerName", "VersionStatus").Select("VersionStatus = 'NO'")
                If sNotSameVersionHandlerName = "" Then
                    sNotSameVersionHandlerName = dr("HandlerName")
                Else
                    sNotSameVersionHandlerName += ", " + dr("HandlerName")
                End If
            Next
            ' File names are joined with a bare comma, unlike the handler names; both strings fill
            ' the placeholders of DocumentSyncMsg.
            Dim filterDr() As DataRow = oDT.Select("VersionStatus = 'NO'")
            For Each dr As DataRow In filterDr
                If sNotSameVersionDoc = "" Then
                    sNotSameVersionDoc = dr("FileName")
                Else
                    sNotSameVersionDoc += "," + dr("FileName")
                End If
            Next
            If sNotSameVersionDoc <> "" Then
                Dim lstButtons As New List(Of String)()
                lstButtons.Add(KHSkin.GetResourceString("YesButton"))
                lstButtons.Add(KHSkin.GetResourceString("NoButton"))
                ' Any result other than 1 is taken as No, so a value left by an earlier dialog
                ' is never reused.
                Select Case ShowMessage(m_oME, ResCode.GetResourceString("DocumentSyncMsg", sNotSameVersionDoc, sNotSameVersionHandlerName), ResCode.GetResourceString("DocumentSync"), MessageDialog.IconType.Information, lstButtons, Nothing, MessageDialog.DefaultKey.First)
                    Case 1
                        DocumentSyncValue = True
                    Case Else
                        DocumentSyncValue = False
                End Select
            Else
                ' When no document is out of date, no question is asked and every row is synced.
                DocumentSyncValue = True
            End If
            If DocumentSyncValue = False Then
                ' After a No, if every row is 'NO' there would be nothing to sync, so the dialog
                ' closes with False instead of running pc. If at least one row is not 'NO', pc
                ' still runs for those rows.
                If oDT.Rows.Count = filterDr.Count Then
                    id = 0
                    DialogResult = False
                    Close()
                    Exit Sub
                End If
            End If
            pc()
            BusyOrNot.SetBusy()
        Catch ex As Exception
            ' Errors here are only logged; the buttons stay hidden and the dialog stays open.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores nVersion + 1 as the string property EvlavelVersionNumber; nVersion 3 stores "4".
    ''' Item throws when the property is missing, which leads to Add. If Add also fails, the value
    ''' is left unchanged. The COM references are released here.
    ''' </summary>
    <DebuggerHidden()>
    Private Shared Sub IncreaseDocVersion(ByVal oDoc As Object, ByVal nVersion As Integer)
        Dim sTemp As String = String.Empty
        Dim oCustomDocProps As Object = Nothing
        Dim oDocPropsType As Type = Nothing
        Dim oDocProp As Object = Nothing
        Try
            Try
                oCustomDocProps = oDoc.CustomDocumentProperties
                oDocPropsType = oCustomDocProps.GetType()
            Catch ex As Exception
                Application.LogDebugError(ex, "SaveEvlavelProperties", "Trying to get CustomDocumentProperties and Type")
            End Try
            If oDocPropsType IsNot Nothing Then
                Try
                    oDocProp = oDocPropsType.InvokeMember("Item", BindingFlags.GetProperty, Nothing, oCustomDocProps, New Object() {"EvlavelVersionNumber"})
                Catch
                End Try
            End If
            ' Also reached when the properties could not be read. oDocPropsType is then Nothing,
            ' so the call throws, the error is logged, and nothing is stored.
            If oDocProp Is Nothing Then
                Try
                    oDocProp = oDocPropsType.InvokeMember("Add", BindingFlags.InvokeMethod, Nothing, oCustomDocProps, New Object() {"EvlavelVersionNumber", False, MsoDocProperties.msoPropertyTypeString, (nVersion + 1).ToString()})
                Catch ex As Exception
                    Application.LogDebugError(ex, "SaveEvlavelProperties", "Trying to add EvlavelVersionNumber property")
                End Try
            End If
            ' After a successful Add this writes the same value again; after Item it overwrites
            ' the old number.
            If oDocProp IsNot Nothing Then
                sTemp = "trying to set EvlavelVersionNumber"
                oDocProp.value = (nVersion + 1).ToString()
            End If
        Catch ex As Exception
            Application.LogDebugError(ex, "SaveEvlavelProperties", "Unexpected error " & sTemp)
        End Try
        ' This runs outside the outer Try, so the release happens whether or not setting the value
        ' failed.
        If oDocProp IsNot Nothing Then
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
            Catch
            End Try
        End If
        If oCustomDocProps IsNot Nothing Then
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oCustomDocProps)
            Catch
            End Try
        End If
        oDocProp = Nothing
        oCustomDocProps = Nothing
        oDocPropsType = Nothing
        ' Forces a collection right after the release, so the dropped COM wrappers are cleaned up
        ' now rather than later.
        GC.Collect()
    End Sub

    Private Sub pc()
        Try
            BusyOrNot.SetBusy()
            ' 100 / Count is a Double, so 3 rows give 33. With no rows it is Infinity, the
            ' conversion throws, and nothing is synced; the error is shown and the dialog closes.
            Dim ProcessPercentage As Integer = CType(100 / (oDT.Rows.Count), Integer)
            For Each row As Object In oDT.Rows
                Dim sVersion As Integer = row.Item("NewVersion")
                ' FileName must contain at least one dot. "report.docx" gives "report" and "docx";
                ' "a.b.docx" gives "a.b" and "docx"; no dot makes the split throw.
                Dim sFileName As String = row.Item("FileName").ToString
                Dim sName() As String = {sFileName.Substring(0, sFileName.LastIndexOf("."c)), sFileName.Substring(sFileName.LastIndexOf("."c) + 1)}
                ' Takes the folder of OldFilePath, without its last backslash. With OldFilePath
                ' C:\Docs\report.docx, FileName report.docx and NewVersion 3, sLastName becomes
                ' C:\Docs\report_V3.docx. The backup name comes from FileName, not from the old
                ' file's own name.
                Dim sLastName As String = row.Item("OldFilePath").ToString.Substring(0, row.Item("OldFilePath").ToString.LastIndexOf("\", Len(row.Item("OldFilePath").ToString)))
                sLastName += "\" + sName(0) + "_V" + sVersion.ToString + "." + sName(1)
                Dim bDocumentSyncDone As Boolean = False
                If DocumentSyncValue Then '/ Yes 
                    ' An existing backup of this version is overwritten by a copy. Otherwise the
                    ' old file is renamed in place, and RenameFile takes only the new name, not a
                    ' path. Either way, OldFilePath is then overwritten with the new file.
                    If NetworkSecurity.FileExists(sLastName) Then
                        NetworkSecurity.FileCopy(row.Item("OldFilePath"), sLastName, True)
                    Else
                        My.Computer.FileSystem.RenameFile(row.Item("OldFilePath"), "" & sName(0) + "_V" + sVersion.ToString + "." + sName(1) & "")
                    End If
                    NetworkSecurity.FileCopy(row.Item("NewFilePath"), row.Item("OldFilePath"), True)
                    bDocumentSyncDone = True
                Else                                '/ No
                    ' After a No, only rows not marked 'NO' are backed up and replaced; the 'NO'
                    ' rows are left untouched.
                    If Not (row.Item("VersionStatus") = "NO") Then
                        If NetworkSecurity.FileExists(sLastName) Then
                            NetworkSecurity.FileCopy(row.Item("OldFilePath"), sLastName, True)
                        Else
                            My.Computer.FileSystem.RenameFile(row.Item("OldFilePath"), "" & sName(0) + "_V" + (sVersion.ToString) + "." + sName(1) & "")
                        End If
                        NetworkSecurity.FileCopy(row.Item("NewFilePath"), row.Item("OldFilePath"), True)
                        bDocumentSyncDone = True
                    End If
                End If
                If bDocumentSyncDone Then
                    ' Only the lower-case extensions doc and docx match, so REPORT.DOCX is not
                    ' stamped.
                    If (sName(1) = "docx") Or (sName(1) = "doc") Then
                        Dim objWord As Word.Application = Nothing
                        Dim bQuitWord As Boolean = False
                        Try
                            Try
                                ' A running Word is reused first. bQuitWord is set only when a new
                                ' instance has to be made by GetObject or CreateObject.
                                objWord = Runtime.InteropServices.Marshal.GetActiveObject("Word.Application")
                            Catch
                            End Try

                            If objWord Is Nothing Then
                                bQuitWord = True
                                Try
                                    objWord = CType(GetObject("", "Word.Application"), Word.Application)
                                Catch
                                    Try
                                        objWord = CreateObject("Word.Application", "")
                                    Catch
                                    End Try
                                End Try
                            End If
                        Catch
                        End Try
                        If objWord IsNot Nothing Then
                            Try
                                With objWord.Documents
                                    ' OldFilePath now holds the copied new content, so the stamp
                                    ' and field refresh apply to the replaced file. The document
                                    ' that gets stamped is Word's ActiveDocument, read right after
                                    ' Open.
                                    Dim adoc As Word.Document = .Open(row.Item("OldFilePath"))
                                    Dim oDoc As Word.Document
                                    oDoc = adoc
                                    oDoc = objWord.ActiveDocument
                                    ' Stores NewVersion + 1, so NewVersion 3 writes "4" into the
                                    ' document while its backup is named _V3.
                                    IncreaseDocVersion(oDoc, sVersion)
                                    Try
                                        ' Updates the fields in every story range, headers and
                                        ' footers included, so fields that read document
                                        ' properties can show the new number. Any error here is
                                        ' ignored and the save still happens.
                                        For Each oSection As Word.Range In oDoc.StoryRanges
                                            oSection.Fields.Update()
                                        Next

                                    Catch ex As Exception

                                    End Try
                                    oDoc.Save()
                                    oDoc.Close()
                                    oDoc = Nothing
                                End With
                            Finally
                                ' Quit runs only for a Word instance started here, not for one
                                ' that was already running.
                                If bQuitWord Then
                                    objWord.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                                End If

                                objWord = Nothing
                            End Try
                        End If
                    End If
                End If
                ' After a No, only rows with VersionStatus 'YES' are recorded, so a row that is
                ' neither 'YES' nor 'NO' is synced but not recorded. After a Yes, every row is
                ' recorded.
                If Not DocumentSyncValue Then '/ No
                    If row.Item("VersionStatus") = "YES" Then
                        Dim sFullFilePath As String = row.Item("OldFilePath").ToString.Substring(0, row.Item("OldFilePath").ToString.LastIndexOf("\")) + "\" + sName(0) + "_V" + sVersion.ToString + "." + sName(1)
                        ' OleDb binds parameters by position, so their order must match the
                        ' placeholders of InsertDocumentsVersion. FilePath is the backup path
                        ' built above, not the live file.
                        Dim aParams = {
                            New OleDbParameter("@TrackReference", row.Item("TrackReference")),
                            New OleDbParameter("@Version", sVersion),
                            New OleDbParameter("@FilePath", sFullFilePath),
                            New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                        }
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertDocumentsVersion"), aParams, True)
                    End If
                Else
                    Dim sFullFilePath As String = row.Item("OldFilePath").ToString.Substring(0, row.Item("OldFilePath").ToString.LastIndexOf("\")) + "\" + sName(0) + "_V" + sVersion.ToString + "." + sName(1)
                    Dim aParams = {
                        New OleDbParameter("@TrackReference", row.Item("TrackReference")),
                        New OleDbParameter("@Version", sVersion),
                        New OleDbParameter("@FilePath", sFullFilePath),
                        New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                    }
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertDocumentsVersion"), aParams, True)
                End If
            Next
            ' Reached only after every row has been processed; the dialog then closes with True.
            Dim lstButtons As New List(Of String)()
            lstButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(m_oME, ResCode.GetResourceString("DocumentsSync"), ResCode.GetResourceString("DocumentSync"), MessageDialog.IconType.Information, lstButtons, Nothing, MessageDialog.DefaultKey.First)
            id = 0
            DialogResult = True
            Close()
        Catch ex As Exception
            ' A row that fails stops the sync; the rows after it are left as they were.
            Application.ApplicationExceptionHandler(Me, ex)
            id = 0
            DialogResult = False
            Close()
        End Try
    End Sub

    Private Sub ReportCurrentStatus(ByVal CurrentStatus As Integer)
        Try
            ' Steps by 0.1 with a 10 ms pause each, so going from 0 to 10 makes about 100 reports
            ' over roughly a second. Each Double step is converted to an Integer percentage, so
            ' several steps report the same value.
            For CurrentStep As Double = CurrentProcessStatus To CurrentStatus Step 0.1
                System.Threading.Thread.Sleep(10)
                worker.ReportProgress(CurrentStep)
            Next CurrentStep
            ' Stored so the next call starts from here. Any exception, for example from
            ' ReportProgress, is swallowed and this value is then not updated.
            CurrentProcessStatus = CurrentStatus
        Catch ex As Exception
        End Try
    End Sub

    Private Sub worker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        ' When the worker is started from the UI thread, this handler runs on that thread, so the
        ' progress bar can be set directly.
        pgUpdateStatus.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Shows the same completion message as the end of pc and closes with True.
    ''' </summary>
    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Dim lstButtons As New List(Of String)()
        lstButtons.Add(KHSkin.GetResourceString("OkButton"))
        ShowMessage(m_oME, ResCode.GetResourceString("DocumentsSync"), ResCode.GetResourceString("DocumentSync"), MessageDialog.IconType.Information, lstButtons, Nothing, MessageDialog.DefaultKey.First)
        id = 0
        DialogResult = True
        Close()
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ' pc sets DialogResult and closes the window itself, both on success and on error.
        pc()
    End Sub

    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        ' Closes without syncing; DocumentSyncValue keeps whatever value it had.
        DialogResult = False
        Close()
    End Sub
End Class
