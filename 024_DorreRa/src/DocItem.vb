' DocItem holds one document's identity (track reference, matter, path, type) and files copies of
' it into a matter's storage folder. Both save methods do the same things: take a source path,
' split off the extension, ask GetEvlavelLocation for a folder template, fill in the name and
' track reference, append the extension, clear any file already at that target, then call
' CopyToNewPath. CopyToNewPath opens Word, Excel and PowerPoint files through Office automation so
' it can stamp custom properties before saving the copy, and falls back to a plain file copy.
' SaveAsNewDocument also takes a new track reference from the database and records the attachment
' against a diary action, retrying up to ten times. GetDocumentContext and IsReadOnly are
' standalone lookups that need no save first.
Imports System.Runtime.InteropServices
Imports EvlavelData
Imports KHNetworkSecurity
Imports KHCommonControls
Imports DevExpress.Xpf.Bars

Public Class DocItem

    ''' <summary>
    ''' Read only by IsReadOnly, and only when FilePath is empty: no IMDocID there means the
    ''' document is treated as read-only.
    ''' </summary>
    Public IMDocID As String
    ''' <summary>
    ''' Source file for SaveAsEvlavelDocument and the file IsReadOnly inspects; the name is taken
    ''' after the last backslash and the extension after the last dot.
    ''' </summary>
    Public FilePath As String
    ''' <summary>
    ''' Read only by IsReadOnly when FilePath is empty, and matched case-sensitively, so it must be
    ''' the upper-case extension without the dot, e.g. "PDF".
    ''' </summary>
    Public Type As String ' PDF, MSG, EML, etc
    ''' <summary>
    ''' Placed into the {DocumentName} placeholder after Globals.MakeFilePathEvenSafer, and only
    ''' when the naming method is not "T".
    ''' </summary>
    Public DocumentName As String
    ''' <summary>
    ''' SaveAsEvlavelDocument uses this as the stored file's number and its return value;
    ''' SaveAsNewDocument sends it to CopyDiaryAttachment as the source reference and returns a
    ''' different, newly issued number.
    ''' </summary>
    Public TrackReference As Integer
    Public MatterCode As String
    ''' <summary>
    ''' The stored version (0 the current one), the diary action, the subject and the text that the
    ''' document processor and its callers carry with the document.
    ''' </summary>
    Public Version As Integer
    Public ActionID As Integer
    Public Subject As String
    Public DocumentText As String

    ''' <summary>
    ''' Nothing is set here; callers fill the public fields before calling the save methods or
    ''' reading IsReadOnly.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads the matter code and action id for a track reference from the first row of
    ''' GetDocumentContext. The outputs are cleared to "" and 0 first, so an exception, a missing
    ''' table, no rows, a missing column or a DBNull value leaves those defaults rather than values
    ''' from an earlier call.
    ''' </summary>
    Public Shared Sub GetDocumentContext(nTrackReference As Integer, ByRef sMatterCode As String, ByRef nActionID As Integer)
        Dim dsData As DataSet = Nothing

        sMatterCode = ""
        nActionID = 0

        Try
            ' A query exception is swallowed and dsData stays Nothing, which the next line turns
            ' into the default outputs.
            dsData = DBCode.FillDataSetWithoutTransactionStayConnected("GetDocumentContext", {nTrackReference.ToString})
        Catch
        End Try

        If dsData Is Nothing Then Exit Sub
        If Not DBCode.HasDataSetTables(dsData) Then
            dsData.Dispose()
            dsData = Nothing
            Exit Sub
        End If
        If Not DBCode.HasTableRows(dsData.Tables(0)) Then
            dsData.Dispose()
            dsData = Nothing
            Exit Sub
        End If

        Try
            ' The columns are checked separately, so a row with only MatterCode still yields it
            ' with ActionID 0. A cast exception in the ActionID read skips the MatterCode read,
            ' because both share one Try.
            If DBCode.HasTableColumn(dsData.Tables(0), "ActionID") Then
                If Not IsDBNull(dsData.Tables(0).Rows(0)("ActionID")) Then
                    nActionID = CInt(dsData.Tables(0).Rows(0)("ActionID"))
                End If
            End If

            If DBCode.HasTableColumn(dsData.Tables(0), "MatterCode") Then
                If Not IsDBNull(dsData.Tables(0).Rows(0)("MatterCode")) Then
                    sMatterCode = CStr(dsData.Tables(0).Rows(0)("MatterCode"))
                End If
            End If
        Catch
        End Try

        dsData.Dispose()
        dsData = Nothing

    End Sub

    ' Saves an existing document/manually created file in the file system to the matter folder,
    ' with no processing of the file name and no attachment to an action
    Public Function SaveAsEvlavelDocument(ByVal sMatter As String, ByVal bReadOnly As Boolean) As Integer
        ' Files FilePath under the current TrackReference. No new number is issued, so
        ' TrackReference must already be set; it doubles as the stored file's name part and the
        ' return value. Every failure before the copy returns 0, and 0 is also returned when
        ' CopyToNewPath reports failure.
        Dim sSourceFilePath As String = ""
        Dim sType As String = ""
        Dim sFile As String = ""
        Dim dpos As Integer
        Dim sEvlavelFilePath As String = ""

        sSourceFilePath = FilePath
        ' An empty path, a missing file, or an exception while checking existence all end with 0
        ' before any destination is worked out.
        If String.IsNullOrEmpty(sSourceFilePath) Then Return 0
        Try
            If Not NetworkSecurity.FileExists(sSourceFilePath) Then
                Return 0
            End If
        Catch
            Return 0
        End Try

        ' Get the name of the file
        dpos = sSourceFilePath.LastIndexOf("\")
        ' Example: "Work\Letter.v2.docx" gives sFile "Letter.v2.docx". The next step takes the
        ' text after the last dot and upper-cases it, so sType is "DOCX" and the earlier dot is
        ' left in the name.
        If dpos > -1 Then
            sFile = sSourceFilePath.Substring(dpos + 1)
        Else
            sFile = sSourceFilePath
        End If

        ' Get the file type/extension
        dpos = sFile.LastIndexOf(".")
        If dpos > -1 Then
            sType = sFile.Substring(dpos + 1).ToUpper
        Else
            ' With no dot, sType is "", so CopyToNewPath takes its plain-copy branch and no
            ' extension is appended to the target.
            sType = ""
        End If

        ' Get evlavel destination path
        sEvlavelFilePath = DocItem.GetEvlavelLocation(sMatter, DocumentName, TrackReference)
        ' GetEvlavelLocation returns "" when the case folders cannot be read or created, so ""
        ' means there is nowhere to put the file.
        If String.IsNullOrEmpty(sEvlavelFilePath) Then Return 0

        ' Add the file extension
        If Not String.IsNullOrEmpty(sType) Then
            ' The dot and the original-case extension are appended after the placeholders are
            ' filled. Example: template "...\P01\{DocumentName}_{NewTrackRef}" with name "Letter"
            ' and reference 1234 becomes "...\P01\Letter_1234", then ".docx" is added.
            dpos = sFile.LastIndexOf(".")
            If dpos > -1 Then
                sEvlavelFilePath &= sFile.Substring(dpos)
            End If
        End If

        ' Make sure there is no existing file with that name
        Try
            ' An existing file at the target is deleted before the copy. If that delete or the
            ' existence check throws, the method returns 0 and the copy is not attempted.
            If NetworkSecurity.FileExists(sEvlavelFilePath) Then
                Try
                    NetworkSecurity.DeleteFileHard(sEvlavelFilePath)
                Catch
                    Return 0
                End Try
            End If
        Catch
            Return 0
        End Try

        ' Copy and save the document
        If Not CopyToNewPath(sSourceFilePath, sEvlavelFilePath, sType, TrackReference, sMatter, bReadOnly) Then Return 0

        ' Attach the document to the file in iManage
        Try
            ' StoreFile runs only when bImanageActive is set, and any exception from it is
            ' ignored, so the method still returns TrackReference after a successful copy.
            If IManageHandler.bImanageActive Then
                Dim sIMAN As String = IManageHandler.StoreFile(CStr(TrackReference))
            End If
        Catch
        End Try

        ' Return the new doc ID
        Return TrackReference

    End Function

    ' Saves a new document to the database, attaches it to an existing action, and renames and saves it in the matter folder
    Public Function SaveAsNewDocument(ByVal nActionID As Integer, oProcessor As DocumentProcessor, Optional _status As String = "0") As Integer
        ' Returns the newly issued track reference, or 0 on failure. The matter comes from the
        ' action's diary row, and the source file comes from oProcessor. _status is passed
        ' unchanged to CopyDiaryAttachment. When all ten attempts in the loop fail, nTrack was
        ' reset on each failure, so 0 is returned.
        Dim sSourceFilePath As String = ""
        Dim sType As String = ""
        Dim sMatter As String = ""
        Dim sFile As String = ""
        Dim dpos As Integer
        Dim bRO As Boolean = False
        Dim dtDiary As DataTable = Nothing
        Dim nActStatus As Integer

        ' Get matter code from action id
        Try
            ' Only the first FetchAllDiary row is read. A query that returns no table throws at
            ' Tables(0) and is caught, leaving dtDiary Nothing, which returns 0.
            dtDiary = DBCode.FillDataSetWithoutTransactionStayConnected("FetchAllDiary", {nActionID.ToString}).Tables(0)
        Catch
        End Try
        If dtDiary Is Nothing Then Return 0
        If dtDiary.Rows.Count = 0 Then
            dtDiary.Dispose()
            dtDiary = Nothing
            Return 0
        End If
        sMatter = CStr(dtDiary.Rows(0)("CASECODE"))
        ' A diary status of 1 makes the stored copy read-only only if the system setting
        ' MakeFileReadonlyWhenComplete is on; its default here is False.
        If dtDiary.Rows(0)("STATUS") = 1 Then
            bRO = CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
        End If
        dtDiary.Dispose()
        dtDiary = Nothing

        ' Get the document/file
        Dim sErr As String = String.Empty
        ' The processor is given this item and produces the local file to store. Its error text in
        ' sErr is not inspected here; only an empty path or a missing file stops the method.
        sSourceFilePath = oProcessor.GetDocument(Me, True, sErr)
        If String.IsNullOrEmpty(sSourceFilePath) Then Return 0
        Try
            If Not NetworkSecurity.FileExists(sSourceFilePath) Then
                Return 0
            End If
        Catch
            Return 0
        End Try

        ' Get the name of the file
        dpos = sSourceFilePath.LastIndexOf("\")
        If dpos > -1 Then
            sFile = sSourceFilePath.Substring(dpos + 1)
        Else
            sFile = sSourceFilePath
        End If

        ' Get the file type/extension, if applicable
        dpos = sFile.LastIndexOf(".")
        If dpos > -1 Then
            sType = sFile.Substring(dpos + 1).ToUpper
        Else
            sType = ""
        End If

        ' Each failed attempt sleeps 250 ms, decrements nTries and resets nTrack to 0. Ten
        ' failures therefore spend about 2.5 seconds sleeping and end the loop with nTrack 0.
        Dim nTrack As Integer = 0
        Dim nTries As Integer = 10
        Dim sUNC As String
        While nTries > 0

            ' Get a new, unused, track reference number
            nTrack = 0
            Try
                ' A fresh number is requested on every attempt, so a retry never reuses the
                ' reference whose file or record just failed.
                nTrack = Convert.ToInt32(DBCode.moKHD.ExecuteScalar("spGetNextTrackReferenceInDiaryAttachments", True).ToString)
            Catch
                Threading.Thread.Sleep(250)
                nTries -= 1
                nTrack = 0
                Continue While
            End Try

            ' The template is filled with the new number each attempt, so the destination file
            ' name changes with every retry.
            sUNC = DocItem.GetEvlavelLocation(sMatter, DocumentName, nTrack)
            If sUNC Is Nothing Then
                Threading.Thread.Sleep(250)
                nTries -= 1
                nTrack = 0
                Continue While
            End If

            ' Add the file extension
            If Not String.IsNullOrEmpty(sType) Then
                dpos = sFile.LastIndexOf(".")
                If dpos > -1 Then
                    sUNC &= sFile.Substring(dpos)
                End If
            End If

            ' Make sure there is no existing file with that name
            Try
                ' A failed delete or existence check counts as a failed attempt, so the copy is
                ' never made over a file that could not be cleared.
                If NetworkSecurity.FileExists(sUNC) Then
                    Try
                        NetworkSecurity.DeleteFileHard(sUNC)
                    Catch
                        Threading.Thread.Sleep(250)
                        nTries -= 1
                        nTrack = 0
                        Continue While
                    End Try
                End If
            Catch
                Threading.Thread.Sleep(250)
                nTries -= 1
                nTrack = 0
                Continue While
            End Try

            ' Mark us as busy before we start writing the file to the database
            BusyOrNot.SetBusy()

            ' Copy and save the document
            If Not CopyToNewPath(sSourceFilePath, sUNC, sType, nTrack, sMatter, bRO) Then
                Threading.Thread.Sleep(250)
                nTries -= 1
                nTrack = 0
                Continue While
            End If

            ' Attach the document to the action
            Try
                ' The file is copied before the record is written, so a record call that affects
                ' no rows deletes the just-copied file before retrying. The arguments are the
                ' source TrackReference, the action, the new number, the stored path, the current
                ' handler and the status.
                If DBCode.ExecuteNonQueryStayConnected("CopyDiaryAttachment", {TrackReference.ToString, nActionID.ToString, nTrack.ToString, sUNC, CurrentUser.msCurrentHandler, _status}) <= 0 Then
                    Try
                        NetworkSecurity.DeleteFileHard(sUNC)
                    Catch
                    End Try
                    Threading.Thread.Sleep(250)
                    nTries -= 1
                    nTrack = 0
                    Continue While
                End If
                Try
                    ' As in SaveAsEvlavelDocument, any exception from StoreFile is ignored, so the
                    ' attempt still counts as a success.
                    If IManageHandler.bImanageActive Then
                        Dim sIMAN As String = IManageHandler.StoreFile(CStr(nTrack))
                    End If
                Catch
                End Try

                ' Leaves the loop only after the file is copied and the attachment record was
                ' written with at least one row affected.
                Exit While
            Catch
                ' An exception from the record call also costs one attempt and resets the number.
                Threading.Thread.Sleep(250)
                nTries -= 1
                nTrack = 0
            End Try
        End While

        ' Return the new doc ID
        Return nTrack

    End Function

    ''' <summary>
    ''' nVersion is not forwarded; this overload gives exactly the result of the six-argument form.
    ''' </summary>
    Public Shared Function CopyToNewPath(ByVal sOldPath As String, ByVal sNewPath As String, ByVal sExtension As String, ByVal nTrackRef As Integer, ByVal nVersion As Integer, sMatter As String, ByVal bReadOnly As Boolean) As Boolean
        ' The callers that name a version pass 0 (the current one); the copy is stamped as version 1.
        Return CopyToNewPath(sOldPath, sNewPath, sExtension, nTrackRef, sMatter, bReadOnly)
    End Function

    ''' <summary>
    ''' Writes sOldPath to sNewPath and returns True once the target is written, either by an Office
    ''' save-and-move or by a plain copy. False comes only from a failed folder check or a failed
    ''' final plain copy. sExtension must be upper case without the dot, as both save methods
    ''' produce it; any other form falls to Case Else.
    ''' </summary>
    Public Shared Function CopyToNewPath(ByVal sOldPath As String, ByVal sNewPath As String, ByVal sExtension As String, ByVal nTrackRef As Integer, sMatter As String, ByVal bReadOnly As Boolean) As Boolean

        ' Set True only when an Office branch saved and moved the file; while False, that branch
        ' finishes with a plain copy.
        Dim d As Boolean = False

        ' Ensure that evlavel path is a UNC path
        sNewPath = Globals.GetUNCPath(sNewPath)

        ' Ensure that path exists before copying the file
        If Not Globals.CheckAndCreatePath(sNewPath) Then Return False

        ' Only the exact value "N" selects the plain copy for every type, and then no properties
        ' are stamped.
        If KHCommonControls.SharedProc.GetConfigurationSetting("UpdateDocFieldsOnCopy") = "N" Then
            ' Old behaviour, just copy the file without updating doc fields etc
            Try
                KHNetworkSecurity.NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                If bReadOnly Then
                    ' Make the new file read only
                    Try
                        KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sNewPath, System.IO.FileAttributes.ReadOnly)
                    Catch
                    End Try
                End If
            Catch ex As Exception
                If KHCommonControls.Globals.DebugLogging Then
                    Application.LogDebugError(ex, "DocItem.CopyToNewPath", "Copy, no update")
                End If
                Return False
            End Try
            Return True
        End If   ' done with old system

        ' Updated before each risky step, so the debug log names the step that threw.
        Dim sActivity As String = "" ' for debugging

        Select Case sExtension
            Case "DOC", "DOCX", "RTF"
                ' Word doc, set custom properties, update fields, and read only

                ' Get a reference to Word.
                Dim Word As Microsoft.Office.Interop.Word.Application = Nothing
                Dim objDocs As Microsoft.Office.Interop.Word.Documents = Nothing
                Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing

                ' The Office save goes to a tick-named file in the temp folder, and only the later
                ' move writes the target. A failed save therefore leaves nothing at sNewPath, and
                ' the catch deletes the temp file.
                Dim sTempFile As String = System.IO.Path.Combine(Globals.EvlavelTempFolderPath, Date.Now.Ticks.ToString & "." & sExtension)
                Dim generate As Guid
                Try
                    sActivity = "launch word"
                    ' The application object is created late-bound from this class id and used as
                    ' the Word application for the rest of the branch.
                    generate = New Guid("000209FF-0000-0000-C000-000000000046")
                    Word = Activator.CreateInstance(Marshal.GetTypeFromCLSID(generate))

                ' Get a reference to the Documents object.
                    sActivity = "get documents object"
                    objDocs = Word.Documents

                ' Open the existing document.
                    sActivity = "open original document"
                    oDoc = objDocs.Open(FileName:=sOldPath)

                    sActivity = "save evlavel properties"
                    ' Properties are stamped before the fields update, so fields that show
                    ' document properties can pick up the new values; the version is always
                    ' written as 1.
                    DocItem.SaveEvlavelProperties(oDoc, nTrackRef, sMatter, 1)

                    sActivity = "update document fields"
                    UpdateDocFields(oDoc)

                    sActivity = "save to new location"
                    ' SaveAs writes the temp copy and leaves sOldPath untouched, so the Close that
                    ' follows discards nothing that matters.
                    oDoc.SaveAs(sTempFile)

                    sActivity = "close document"
                    oDoc.Close(SaveChanges:=False)

                    sActivity = "marshal release doc"
                    ' COM references are released child first, then Word quits and its own
                    ' reference is released. GC.Collect lets any remaining wrappers finalize, so
                    ' the Word process is not kept alive.
                    Marshal.ReleaseComObject(oDoc)
                    Marshal.ReleaseComObject(objDocs)
                    objDocs = Nothing

                    sActivity = "quit application"
                    Word.Quit(SaveChanges:=False)

                    sActivity = "marshal release app"
                    Marshal.ReleaseComObject(Word)

                    oDoc = Nothing
                    Word = Nothing
                    GC.Collect()

                    ' If the move or the read-only step throws, the catch cleans up and d stays
                    ' False, so the fallback copy below still runs.
                    KHNetworkSecurity.NetworkSecurity.FileMove(sTempFile, sNewPath)
                    If bReadOnly Then
                        ' Make the new file read only
                        Try
                            KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sNewPath, System.IO.FileAttributes.ReadOnly)
                        Catch
                        End Try
                    End If

                    d = True

                Catch ex As Exception
                    ' Each close, quit and release is wrapped on its own, so one failing COM call
                    ' does not stop the remaining releases or the temp file cleanup.
                    If KHCommonControls.Globals.DebugLogging Then
                        Application.LogDebugError(ex, "DocItem.CopyToNewPath", sActivity)
                    End If
                    If oDoc IsNot Nothing Then
                        Try
                            oDoc.Close(SaveChanges:=False)
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                        Catch
                        End Try
                        oDoc = Nothing
                    End If
                    If objDocs IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objDocs)
                        Catch
                        End Try
                        objDocs = Nothing
                    End If
                    If objDocs IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objDocs)
                        Catch
                        End Try
                        objDocs = Nothing
                    End If
                    If Word IsNot Nothing Then
                        Try
                            Word.Quit(SaveChanges:=False)
                        Catch
                        End Try
                        Try
                            Marshal.ReleaseComObject(Word)
                        Catch
                        End Try
                        Word = Nothing
                    End If
                    Try
                        If NetworkSecurity.FileExists(sTempFile) Then
                            NetworkSecurity.DeleteFileHard(sTempFile)
                        End If
                    Catch
                    End Try
                End Try

                GC.Collect()

                ' Fallback after any Word failure: a byte copy with no stamped properties or
                ' refreshed fields. Only this copy failing returns False.
                If Not d Then
                    Try
                        sActivity = "Try OS copy after Word open and save fail"
                        KHNetworkSecurity.NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                        If bReadOnly Then
                            ' Make the new file read only
                            Try
                                KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sNewPath, System.IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If
                    Catch ex As Exception
                        If KHCommonControls.Globals.DebugLogging Then
                            Application.LogDebugError(ex, "DocItem.CopyToNewPath", "Copy, no update")
                        End If
                        Return False
                    End Try
                End If

            ' Same temp-save, move and fallback pattern as the Word branch, but fields are not
            ' refreshed.
            Case "XLS", "XLSX"
                ' excel, set custom properties and read only
                Dim Excel As Microsoft.Office.Interop.Excel.Application = Nothing
                Dim objWorkBooks As Microsoft.Office.Interop.Excel.Workbooks = Nothing
                Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

                Dim sTempFile As String = System.IO.Path.Combine(Globals.EvlavelTempFolderPath, Date.Now.Ticks.ToString & "." & sExtension)
                Dim generate As Guid

                Try
                    sActivity = "Open and save Excel"
                    ' The Excel application object is created late-bound from this class id.
                    generate = New Guid("00024500-0000-0000-C000-000000000046")
                    Excel = Activator.CreateInstance(Marshal.GetTypeFromCLSID(generate))

                    sActivity = "Get Workbooks"
                    objWorkBooks = Excel.Workbooks
                    sActivity = "Open Workbook"
                    objWorkBook = objWorkBooks.Open(sOldPath)
                    DocItem.SaveEvlavelProperties(objWorkBook, nTrackRef, sMatter, 1)

                    ' xlNoChange keeps the workbook's access mode as it was when saving to the
                    ' temp path.
                    objWorkBook.SaveAs(sTempFile, AccessMode:=Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange)
                    objWorkBook.Close(SaveChanges:=False)

                    Marshal.ReleaseComObject(objWorkBook)
                    Marshal.ReleaseComObject(objWorkBooks)
                    Excel.Quit()
                    Marshal.ReleaseComObject(Excel)
                    objWorkBook = Nothing
                    objWorkBooks = Nothing
                    Excel = Nothing
                    ' change here to make typed as filename to work.
                    KHNetworkSecurity.NetworkSecurity.FileMove(sTempFile, sNewPath)
                    If bReadOnly Then
                        ' Make the new file read only
                        Try
                            KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sNewPath, System.IO.FileAttributes.ReadOnly)
                        Catch
                        End Try
                    End If

                    GC.Collect()

                    d = True

                Catch ex As Exception
                    If KHCommonControls.Globals.DebugLogging Then
                        Application.LogDebugError(ex, "DocItem.CopyToNewPath", sActivity)
                    End If
                    If objWorkBook IsNot Nothing Then
                        Try
                            objWorkBook.Close(SaveChanges:=False)
                        Catch
                        End Try
                        Try
                            Marshal.ReleaseComObject(objWorkBook)
                        Catch
                        End Try
                        objWorkBook = Nothing
                    End If
                    If objWorkBooks IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(objWorkBooks)
                        Catch
                        End Try
                        objWorkBooks = Nothing
                    End If
                    If Excel IsNot Nothing Then
                        Try
                            Excel.Quit()
                        Catch
                        End Try
                        Try
                            Marshal.ReleaseComObject(Excel)
                        Catch
                        End Try
                        Excel = Nothing
                    End If
                    Try
                        If NetworkSecurity.FileExists(sTempFile) Then
                            NetworkSecurity.DeleteFileHard(sTempFile)
                        End If
                    Catch
                    End Try
                End Try

                GC.Collect()

                ' Plain-copy fallback when any Excel step failed, with the same read-only
                ' handling.
                If Not d Then
                    Try
                        sActivity = "Copy Excel after open and save fail"
                        KHNetworkSecurity.NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                        If bReadOnly Then
                            ' Make the new file read only
                            Try
                                KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sNewPath, System.IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If
                    Catch ex As Exception
                        If KHCommonControls.Globals.DebugLogging Then
                            Application.LogDebugError(ex, "DocItem.CopyToNewPath", sActivity)
                        End If
                        Return False
                    End Try
                End If

            ' Same pattern again for presentations. Open is called with ReadOnly and Untitled
            ' false and WithWindow true.
            Case "PPT", "PPTX"
                ' powerpoint, set custom file properties and read only
                sActivity = "open and save powerpoint"
                Dim PPT As Microsoft.Office.Interop.PowerPoint.Application = Nothing
                Dim objPresentations As Microsoft.Office.Interop.PowerPoint.Presentations = Nothing
                Dim objPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

                Dim sTempFile As String = System.IO.Path.Combine(Globals.EvlavelTempFolderPath, Date.Now.Ticks.ToString & "." & sExtension)
                Dim generate As Guid

                Try
                    ' The PowerPoint application object is created late-bound from this class id.
                    generate = New Guid("91493441-5A91-11CF-8700-00AA0060263B")
                    PPT = Activator.CreateInstance(Marshal.GetTypeFromCLSID(generate))

                    objPresentations = PPT.Presentations
                    objPresentation = objPresentations.Open(sOldPath, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                    DocItem.SaveEvlavelProperties(objPresentation, nTrackRef, sMatter, 1)
                    ' Saved in the default format for the presentation to the temp path; the third
                    ' argument is passed as msoTriStateMixed.
                    objPresentation.SaveAs(sTempFile, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsDefault, Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
                    objPresentation.Close()
                    Marshal.ReleaseComObject(objPresentation)
                    Marshal.ReleaseComObject(objPresentations)
                    PPT.Quit()
                    Marshal.ReleaseComObject(PPT)
                    objPresentation = Nothing
                    PPT = Nothing

                    GC.Collect()

                    KHNetworkSecurity.NetworkSecurity.FileMove(sTempFile, sNewPath)
                    If bReadOnly Then
                        ' Make the new file read only
                        Try
                            KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sNewPath, System.IO.FileAttributes.ReadOnly)
                        Catch
                        End Try
                    End If

                    d = True
                Catch ex As Exception
                    If KHCommonControls.Globals.DebugLogging Then
                        Application.LogDebugError(ex, "DocItem.CopyToNewPath", sActivity)
                    End If
                    If objPresentation IsNot Nothing Then
                        Try
                            objPresentation.Close()
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objPresentation)
                        Catch
                        End Try
                        objPresentation = Nothing
                    End If
                    If objPresentations IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objPresentations)
                        Catch
                        End Try
                        objPresentations = Nothing
                    End If
                    If PPT IsNot Nothing Then
                        Try
                            PPT.Quit()
                        Catch
                        End Try
                        Try
                            Marshal.ReleaseComObject(PPT)
                        Catch
                        End Try
                        PPT = Nothing
                    End If
                    Try
                        If NetworkSecurity.FileExists(sTempFile) Then
                            NetworkSecurity.DeleteFileHard(sTempFile)
                        End If
                    Catch
                    End Try
                End Try

                GC.Collect()

                ' Plain-copy fallback when any PowerPoint step failed.
                If Not d Then
                    Try
                        sActivity = "copy OS after open save powerpoint fail"
                        KHNetworkSecurity.NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                        If bReadOnly Then
                            ' Make the new file read only
                            Try
                                KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sNewPath, System.IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If
                    Catch ex As Exception
                        If KHCommonControls.Globals.DebugLogging Then
                            Application.LogDebugError(ex, "DocItem.CopyToNewPath", sActivity)
                        End If
                        Return False
                    End Try
                End If

            ' Covers every other extension, including "" when the source name has no dot.
            Case Else
                ' other file types, just copy the file
                Try
                    sActivity = "OS copy for non-office doc"
                    KHNetworkSecurity.NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                    If bReadOnly Then
                        ' Make the new file read only
                        Try
                            KHNetworkSecurity.NetworkSecurity.FileSetAttributes(sNewPath, System.IO.FileAttributes.ReadOnly)
                        Catch
                        End Try
                    End If
                Catch ex As Exception
                    If KHCommonControls.Globals.DebugLogging Then
                        Application.LogDebugError(ex, "DocItem.CopyToNewPath", sActivity)
                    End If
                    Return False
                End Try
        End Select

        ' Reached after an Office branch either succeeded or finished its fallback copy.
        Return True

    End Function


    ''' <summary>
    ''' Fills the template from the one-argument overload. Example:
    ''' "X:\Client\P01\{DocumentName}_{NewTrackRef}" with name "Letter/1" and reference 1234 becomes
    ''' "X:\Client\P01\" plus the made-safe name, "_1234". Under naming method "T" only
    ''' "{NewTrackRef}" is present, so the name is ignored. The extension is appended by callers.
    ''' </summary>
    Public Shared Function GetEvlavelLocation(ByVal sMatter As String, ByVal sDocumentName As String, ByVal nTrackReference As Integer) As String
        Dim sLocation As String

        sLocation = GetEvlavelLocation(sMatter)

        sLocation = Replace(sLocation, "{DocumentName}", Globals.MakeFilePathEvenSafer(sDocumentName))
        sLocation = Replace(sLocation, "{NewTrackRef}", nTrackReference.ToString)

        Return sLocation

    End Function


    ''' <summary>
    ''' Builds the folder path plus a file-name template, creating folders as needed, or returns ""
    ''' when the case row is missing, the storage method is neither "D" nor "C", or a folder cannot
    ''' be created. This overload has no declared return type, so it returns Object and callers
    ''' receive a string.
    ''' </summary>
    Public Shared Function GetEvlavelLocation(ByVal sMatter As String)
        Dim sSCWPFolder As String = ""
        Dim sUNCSCWPFolder As String = ""
        Dim sClientFolder As String = ""
        Dim sUNCClientFolder As String = ""
        Dim sDocumentFolder As String = ""
        Dim sUNCDocumentFolder As String = ""
        Dim sStorageMethod As String = ""
        Dim sEvlavelPath As String = ""

        Dim d As DataTable = Nothing
        Try
            ' Rows are looked up by matter and the global naming method; a query exception leaves
            ' d Nothing and the result is "".
            d = DBCode.FillDataSetWithoutTransactionStayConnected("GetCaseFolders", {sMatter, Globals.msDocumentNamingMethod}).Tables(0)
        Catch
        End Try

        If d Is Nothing Then Return ""
        If d.Rows.Count = 0 Then
            d.Dispose()
            d = Nothing
            Return ""
        End If
        With d.Rows(0)
            ' ToString turns DBNull into "", so an empty column looks the same as a missing value.
            sSCWPFolder = .Item("SCWPFolder").ToString
            sUNCSCWPFolder = .Item("UNCSCWPFolder").ToString
            sClientFolder = .Item("ClientFolder").ToString
            sUNCClientFolder = .Item("UNCClientFolder").ToString
            sDocumentFolder = .Item("DocumentFolder").ToString
            sUNCDocumentFolder = .Item("UNCDocumentFolder").ToString
            sStorageMethod = .Item("StorageMethod").ToString
        End With
        d.Dispose()
        d = Nothing

        sEvlavelPath = ""
        Select Case sStorageMethod

            ' Date storage appends the current year and a two-digit month to the UNC root. Month 3
            ' gives 100 + 3 = 103, whose last two characters are "03".
            Case "D"
                ' Date based storage
                sEvlavelPath = sUNCSCWPFolder
                If Microsoft.VisualBasic.Right(sEvlavelPath, 1) <> "\" Then sEvlavelPath &= "\"
                sEvlavelPath &= Year(Date.Today).ToString
                sEvlavelPath &= Microsoft.VisualBasic.Right(((100 + Month(Date.Today)).ToString), 2)


            ' Case storage starts from the UNC client folder and gives up with "" when that is
            ' empty.
            Case "C"
                ' Case code based storage
                If String.IsNullOrEmpty(sUNCClientFolder) Then Return ""
                sEvlavelPath = sUNCClientFolder

        End Select

        If sEvlavelPath = "" Then Return ""


        ' Create the user folder for the document
        If Not NetworkSecurity.DirectoryExists(sEvlavelPath) Then
            Try
                NetworkSecurity.DirectoryCreate(sEvlavelPath)
            Catch ex As Exception
            End Try
            If Not NetworkSecurity.DirectoryExists(sEvlavelPath) Then
                Return ""
            End If
        End If

        Dim sProjectCode As String = ""
        If sStorageMethod = "C" Then
            ' The project folder is the trimmed text after the last "/" of the matter code, e.g.
            ' "ABC/ 0042" gives "0042"; a code with no slash is used whole.
            If sMatter.LastIndexOf("/") > -1 Then
                sProjectCode = sMatter.Substring(sMatter.LastIndexOf("/") + 1).Trim
            Else
                sProjectCode = sMatter
            End If

            ' Create the project code folder for the document
            If Microsoft.VisualBasic.Right(sEvlavelPath, 1) <> "\" Then sEvlavelPath &= "\"
            sEvlavelPath &= sProjectCode
            If Not NetworkSecurity.DirectoryExists(sEvlavelPath) Then
                Try
                    NetworkSecurity.DirectoryCreate(sEvlavelPath)
                Catch ex As Exception
                End Try
                If Not NetworkSecurity.DirectoryExists(sEvlavelPath) Then
                    Return ""
                End If
            End If

        End If    ' end case code create folder sections


        ' OK - Now we should have the full evlavel path for the file, except for the file name and type
        If Microsoft.VisualBasic.Right(sEvlavelPath, 1) <> "\" Then sEvlavelPath &= "\"
        ' The placeholders stay literal here and are replaced by the three-argument overload once
        ' the track reference is known.
        If Globals.msDocumentNamingMethod = "T" Then
            sEvlavelPath &= "{NewTrackRef}"
        Else
            sEvlavelPath &= "{DocumentName}_{NewTrackRef}"
        End If

        Return sEvlavelPath


    End Function

    ''' <summary>
    ''' Writes three string custom properties (track reference, matter code and version) through
    ''' late binding. It accepts a Word Document, Excel Workbook or PowerPoint Presentation, since
    ''' each exposes CustomDocumentProperties. A missing property makes Item throw; that throw is
    ''' swallowed, leaving the variable Nothing, and triggers Add. Errors are logged or swallowed
    ''' rather than passed to the caller.
    ''' </summary>
    <DebuggerHidden()> _
    Private Shared Sub SaveEvlavelProperties(ByVal oDoc As Object, ByVal nTrackReference As Integer, ByVal sMatterCode As String, ByVal nCurrentVersion As Integer)
        Dim sActivity As String = String.Empty
        Dim prop As Object = Nothing
        Dim t As Type = Nothing

        Dim objEvlavelTrackReference As Object = Nothing
        Dim objEvlavelMatterReference As Object = Nothing
        Dim objEvlavelVersionNumber As Object = Nothing

        Try
            Try
                prop = oDoc.CustomDocumentProperties
                t = prop.GetType()
            Catch ex As Exception
                Application.LogDebugError(ex, "SaveEvlavelProperties", "Trying to get CustomDocumentProperties and Type")
            End Try

            If t IsNot Nothing Then
                Try
                    ' Each lookup has its own Try, so one missing property does not stop the other
                    ' two from being found.
                    objEvlavelTrackReference = t.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, prop, {"EvlavelTrackReference"})
                Catch
                End Try
                Try
                    objEvlavelMatterReference = t.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, prop, {"EvlavelMatterReference"})
                Catch
                End Try
                Try
                    objEvlavelVersionNumber = t.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, prop, {"EvlavelVersionNumber"})
                Catch
                End Try
            End If

            If objEvlavelTrackReference Is Nothing Then
                Try
                    ' The arguments to Add are the name, LinkToContent False, the string property
                    ' type and the initial value.
                    objEvlavelTrackReference = t.InvokeMember("Add", System.Reflection.BindingFlags.InvokeMethod, Nothing, prop, {"EvlavelTrackReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, nTrackReference.ToString})
                Catch ex As Exception
                    Application.LogDebugError(ex, "SaveEvlavelProperties", "Trying to add EvlavelTrackReference property")
                End Try
                If objEvlavelTrackReference IsNot Nothing Then
                    sActivity = "trying to set EvlavelTrackReference"
                    objEvlavelTrackReference.value = nTrackReference.ToString
                End If
            End If
            If objEvlavelMatterReference Is Nothing Then
                Try
                    objEvlavelMatterReference = t.InvokeMember("Add", System.Reflection.BindingFlags.InvokeMethod, Nothing, prop, {"EvlavelMatterReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sMatterCode})
                Catch ex As Exception
                    Application.LogDebugError(ex, "SaveEvlavelProperties", "Trying to add EvlavelMatterReference property")
                End Try
                If objEvlavelMatterReference IsNot Nothing Then
                    sActivity = "trying to set EvlavelMatterReference"
                    objEvlavelMatterReference.value = sMatterCode.ToString
                End If
            End If
            If objEvlavelVersionNumber Is Nothing Then
                Try
                    objEvlavelVersionNumber = t.InvokeMember("Add", System.Reflection.BindingFlags.InvokeMethod, Nothing, prop, {"EvlavelVersionNumber", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, nCurrentVersion.ToString})
                Catch ex As Exception
                    Application.LogDebugError(ex, "SaveEvlavelProperties", "Trying to add EvlavelVersionNumber property")
                End Try
                If objEvlavelVersionNumber IsNot Nothing Then
                    sActivity = "trying to set EvlavelVersionNumber"
                    objEvlavelVersionNumber.value = nCurrentVersion.ToString
                End If
            End If

        Catch ex As Exception
            Application.LogDebugError(ex, "SaveEvlavelProperties", "Unexpected error " & sActivity)
        End Try

        ' The Add branches run only for missing properties, so this assignment is what overwrites
        ' the value of a property the file already had. The release order mirrors the lookups in
        ' reverse, ending with the collection.
        If objEvlavelVersionNumber IsNot Nothing Then
            Try
                objEvlavelVersionNumber.value = nCurrentVersion.ToString
            Catch
            End Try
            Try
                Marshal.ReleaseComObject(objEvlavelVersionNumber)
            Catch
            End Try
        End If
        If objEvlavelMatterReference IsNot Nothing Then
            Try
                objEvlavelMatterReference.value = sMatterCode
            Catch
            End Try
            Try
                Marshal.ReleaseComObject(objEvlavelMatterReference)
            Catch
            End Try
        End If
        If objEvlavelTrackReference IsNot Nothing Then
            Try
                objEvlavelTrackReference.value = nTrackReference.ToString
            Catch ex As Exception
            End Try
            Try
                Marshal.ReleaseComObject(objEvlavelTrackReference)
            Catch
            End Try
        End If
        If prop IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(prop)
            Catch
            End Try
        End If

        objEvlavelTrackReference = Nothing
        objEvlavelMatterReference = Nothing
        objEvlavelVersionNumber = Nothing
        prop = Nothing
        t = Nothing

        ' Forces collection so the released property wrappers do not keep the document's COM
        ' objects alive.
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Deletes whichever of the three properties exist, by invoking Delete on each property object
    ''' found through Item. t is reused for each property's own type. If one Delete throws, the
    ''' outer catch logs it and the remaining deletions are skipped; the references are still
    ''' released afterwards.
    ''' </summary>
    Public Shared Sub RemoveEvlavelProperties(ByVal oDoc As Object)
        Dim sActivity As String = String.Empty
        Dim prop As Object = Nothing
        Dim t As Type = Nothing

        Dim objEvlavelTrackReference As Object = Nothing
        Dim objEvlavelMatterReference As Object = Nothing
        Dim objEvlavelVersionNumber As Object = Nothing

        Try
            Try
                prop = oDoc.CustomDocumentProperties
                t = prop.GetType()
            Catch ex As Exception
                Application.LogDebugError(ex, "RemoveEvlavelProperties", "Trying to get CustomDocumentProperties and Type")
            End Try

            If t IsNot Nothing Then
                Try
                    objEvlavelTrackReference = t.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, prop, {"EvlavelTrackReference"})
                Catch
                End Try
                Try
                    objEvlavelMatterReference = t.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, prop, {"EvlavelMatterReference"})
                Catch
                End Try
                Try
                    objEvlavelVersionNumber = t.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, prop, {"EvlavelVersionNumber"})
                Catch
                End Try
            End If

            If objEvlavelTrackReference IsNot Nothing Then
                sActivity = "trying to remove EvlavelTrackReference"
                Try
                    t = objEvlavelTrackReference.GetType()
                Catch
                End Try
                If t IsNot Nothing Then
                    t.InvokeMember("Delete", System.Reflection.BindingFlags.InvokeMethod, Nothing, objEvlavelTrackReference, Nothing)
                End If
            End If
            If objEvlavelMatterReference IsNot Nothing Then
                sActivity = "trying to remove EvlavelMatterReference"
                Try
                    t = objEvlavelMatterReference.GetType()
                Catch
                End Try
                If t IsNot Nothing Then
                    t.InvokeMember("Delete", System.Reflection.BindingFlags.InvokeMethod, Nothing, objEvlavelMatterReference, Nothing)
                End If
            End If
            If objEvlavelVersionNumber IsNot Nothing Then
                sActivity = "trying to remove EvlavelVersionNumber"
                Try
                    t = objEvlavelVersionNumber.GetType()
                Catch
                End Try
                If t IsNot Nothing Then
                    t.InvokeMember("Delete", System.Reflection.BindingFlags.InvokeMethod, Nothing, objEvlavelVersionNumber, Nothing)
                End If
            End If
        Catch ex As Exception
            Application.LogDebugError(ex, "RemoveEvlavelProperties", "Unexpected error " & sActivity)
        End Try


        If objEvlavelVersionNumber IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(objEvlavelVersionNumber)
            Catch
            End Try
        End If
        If objEvlavelMatterReference IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(objEvlavelMatterReference)
            Catch
            End Try
        End If
        If objEvlavelTrackReference IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(objEvlavelTrackReference)
            Catch
            End Try
        End If
        If prop IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(prop)
            Catch
            End Try
        End If

        objEvlavelTrackReference = Nothing
        objEvlavelMatterReference = Nothing
        objEvlavelVersionNumber = Nothing
        prop = Nothing
        t = Nothing

        GC.Collect()

    End Sub

    ''' <summary>
    ''' Refreshes fields in every story of the document. StoryRanges yields only the first range of
    ''' each story type, so for stories other than the main text the NextStoryRange chain is
    ''' followed, for instance to reach the headers of later sections. Any exception ends the
    ''' refresh silently, leaving later stories unrefreshed.
    ''' </summary>
    Public Shared Sub UpdateDocFields(ByVal oDocW As Microsoft.Office.Interop.Word.Document)
        If oDocW Is Nothing Then Exit Sub

        Dim strDocRange As Microsoft.Office.Interop.Word.Range

        Try
            For Each strDocRange In oDocW.StoryRanges
                strDocRange.Fields.Update()
                If strDocRange.StoryType <> Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory Then
                    While Not (strDocRange.NextStoryRange Is Nothing)
                        strDocRange = strDocRange.NextStoryRange
                        strDocRange.Fields.Update()
                    End While
                End If
            Next
        Catch
        End Try
        strDocRange = Nothing

    End Sub

    ''' <summary>
    ''' With no FilePath, read-only depends on IMDocID and on Type. With a path, it depends on the
    ''' extension, whether the file exists and its ReadOnly attribute. Example: "Work\Scan.pdf"
    ''' gives "PDF" and returns True without touching the disk, while an existing ".docx" without
    ''' the attribute gives False.
    ''' </summary>
    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            If String.IsNullOrEmpty(Me.FilePath) Then
                ' Bad Path
                If String.IsNullOrEmpty(Me.IMDocID) Then
                    ' We don't have an IMan ID either, so default to read only
                    Return True
                End If
                ' Type is matched without upper-casing, so a lower-case "pdf" falls to Case Else
                ' and reports editable.
                Select Case Type
                    Case "MSG", "OFT", "PDF", "JPG", "JPEG", "JPE", "BMP", "PNG", "GIF", "TIF", "TIFF", "AVI", "WMV", "MOV", "MP4", "MP3", "MP2", "OGG", "FLAC", "WAV", "MPG", "MPEG", "3GP", "SWF", "FLV", "HTM", "HTML", "XML"
                        ' A non editable file type from iMan - default to Read Only
                        Return True
                    Case Else
                        Return False
                End Select


            Else
                ' Non iMan doc
                Dim sType As String
                Dim sFile As String
                Dim dpos As Integer
                ' Get the file type/extension
                sFile = Me.FilePath
                ' Get the name of the file
                dpos = sFile.LastIndexOf("\")
                ' Only the last backslash is used, so a dot in a folder name cannot be mistaken
                ' for the extension.
                If dpos > -1 Then
                    sFile = sFile.Substring(dpos + 1)
                End If

                dpos = sFile.LastIndexOf(".")
                If dpos > -1 Then
                    sType = sFile.Substring(dpos + 1).ToUpper
                Else
                    sType = ""
                End If

                ' Extensions not in this list fall through to the disk checks below.
                Select Case sType
                    Case "MSG", "OFT", "PDF", "JPG", "JPEG", "JPE", "BMP", "PNG", "GIF", "TIF", "TIFF", "AVI", "WMV", "MOV", "MP4", "MP3", "MP2", "OGG", "FLAC", "WAV", "MPG", "MPEG", "3GP", "SWF", "FLV", "HTM", "HTML", "XML"
                        ' A non editable file type - default to Read Only
                        Return True
                End Select

                ' Non iman file with editable extension. Just see if the current file is a read only file on disk.
                If Not NetworkSecurity.FileExists(Me.FilePath) Then
                    ' A path that no longer exists is reported as read-only.
                    Return True
                End If
                Dim dFlags As System.IO.FileAttributes = NetworkSecurity.FileGetAttributes(Me.FilePath)
                ' The attribute is tested as a bit mask, so other flags such as Archive do not
                ' affect the result.
                If (dFlags And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                    Return True
                End If
                Return False

            End If

        End Get
    End Property


End Class
