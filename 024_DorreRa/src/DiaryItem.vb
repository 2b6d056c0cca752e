' Moves diary actions between matters, prepares template emails for one action, deletes an action
' along with its stored files, and writes a timed diary log. MoveActionsTo asks the user for a
' target case code and calls the MoveAction statement for each eligible action. When the current
' matter's storage method is "C", it also relocates each attachment's file and updates the
' attachment row. With Azure blob storage on, attachments are first copied into a MoveActionTemp
' folder, and the move copies from there. DeleteAction collects attachment rows before running
' AADelete, then removes the related files or blobs only when the delete reports true. LogDiary
' keeps its file path and last-write time in shared fields, so one log file serves the whole
' process.
Imports System.IO
Imports System.Windows
Imports KHNetworkSecurity
Imports KHAzureFunctions
Imports TelleVia

''' <summary>
''' Holds one diary action id; the shared members work on ids, and the instance method uses ActionID
''' as the action that owns the template emails.
''' </summary>
Public Class DiaryItem
    Public Property ActionID As Integer
    ''' <summary>
    ''' Empty means the log is not set up yet; "*cannotlog*" turns logging off for the rest of the
    ''' process; any other value is the full path of the log file.
    ''' </summary>
    Private Shared msDiaryLogFile As String = String.Empty
    ''' <summary>
    ''' DateTime ticks of the last successful log write, used to work out the Duration shown in the
    ''' next entry.
    ''' </summary>
    Private Shared mlLastLog As Long = 0
    ''' <summary>
    ''' Splits a comma list such as "12,15,40" into three DiaryItems with those ActionIDs; a null or
    ''' empty string gives an empty list, and an entry CInt cannot convert (for example "" from
    ''' "12,,15") throws.
    ''' </summary>
    Public Shared Function ProcessActionIDList(sActionIDs As String) As List(Of DiaryItem)
        Dim oDiaryList As New List(Of DiaryItem)
        If String.IsNullOrEmpty(sActionIDs) Then Return oDiaryList
        Dim sIDs() As String = sActionIDs.Split(CChar(","))
        For Each sID In sIDs
            Dim nID As Integer = CInt(sID)
            Dim oNewItem As New DiaryItem
            oNewItem.ActionID = nID
            oDiaryList.Add(oNewItem)
        Next
        Return oDiaryList
    End Function

    ''' <summary>
    ''' Returns True when at least one action was moved; nFirstActionID then holds the first moved
    ''' action and sToMatter holds the chosen case code. Every early exit returns False with both
    ''' outputs cleared.
    ''' </summary>
    Public Shared Function MoveActionsTo(oActions As List(Of DiaryItem), oME As Window, ByRef nFirstActionID As Integer, ByRef sToMatter As String) As Boolean
        nFirstActionID = 0
        If oActions Is Nothing = True Then
            nFirstActionID = 0
            sToMatter = ""
            Return False
        End If
        If oActions.Count = 0 Then
            nFirstActionID = 0
            sToMatter = ""
            Return False
        End If
        ' Busy is set again after the matter search, which suggests the search dialog's use can
        ' reset it.
        BusyOrNot.SetBusy()
        Dim sMatterCaseCode As String = ""
        ' The source matter id is captured before the search, so later existence and delete checks
        ' still point at the matter the actions are leaving.
        Dim nFromMatterID As Integer = Globals.oMainWindow.moCurrentMatter.MatterUniqueID
        ' sMatterCaseCode is filled by the search; if it comes back empty the user chose nothing
        ' and no action is touched.
        Globals.DoMatterSearch(oME, sMatterCaseCode)
        If String.IsNullOrEmpty(sMatterCaseCode) = True Then
            nFirstActionID = 0
            sToMatter = ""
            Return False
        End If
        BusyOrNot.SetBusy()
        Dim bAtLeastOneMoved As Boolean = False
        For Each oItem In oActions
            Dim oParams(0) As OleDb.OleDbParameter
            oParams(0) = New OleDb.OleDbParameter("@ACTIONID", oItem.ActionID)
            Dim oDT As DataTable
            ' Only the first row of the fetched diary record is read for its type and status.
            oDT = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), oParams)
            ' Actions of type S, U or C are skipped entirely: they are not moved, counted or given
            ' to nFirstActionID.
            If Not (oDT.Rows(0)("ACTIONTYPE") = "S" Or oDT.Rows(0)("ACTIONTYPE") = "U" Or oDT.Rows(0)("ACTIONTYPE") = "C") Then
                Dim bMakeReadonlyAfterMoving As Boolean = False
                ' Only a completed action (STATUS 1) looks up the system setting that makes moved
                ' files read-only; all others keep False.
                If oDT.Rows(0)("STATUS") = 1 Then
                    bMakeReadonlyAfterMoving = CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
                End If
                ' With blob storage, every attachment of this action is downloaded into an emptied
                ' MoveActionTemp folder, named by its file name only, so the later copy has a
                ' local source.
                If Globals.UseAzureBlobStorage = True Then
                    If NetworkSecurity.DirectoryExists(Globals.EvlavelTempFolderPath) = False Then
                        NetworkSecurity.DirectoryCreate(Globals.EvlavelTempFolderPath)
                    End If
                    If NetworkSecurity.DirectoryExists(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp")) = False Then
                        NetworkSecurity.DirectoryCreate(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"))
                    End If
                    Try
                        ' Clearing errors are ignored so a locked leftover file does not stop the
                        ' move.
                        Globals.ClearFolder(Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"), False)
                    Catch : End Try

                    Dim oAttParams(0) As OleDb.OleDbParameter
                    oAttParams(0) = New OleDb.OleDbParameter("@DIARYID", oItem.ActionID)
                    Dim oAttDT As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), oAttParams)
                    If oAttDT IsNot Nothing AndAlso oAttDT.Rows.Count > 0 Then
                        For Each oRow As DataRow In oAttDT.Rows
                            Dim sFilePath As String = oRow("FILEPATH").ToString.Trim
                            sFilePath = Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sFilePath))
                            NetworkSecurity.FileCopy(CInt(oRow("TRACKREFERENCE")), 0, sFilePath)
                        Next
                    End If
                End If
                ' This is set only on the first eligible action, so it holds the first one moved.
                If bAtLeastOneMoved = False Then
                    nFirstActionID = oItem.ActionID
                End If
                bAtLeastOneMoved = True
                Dim oParams2(2) As OleDb.OleDbParameter
                oParams2(0) = New OleDb.OleDbParameter("@ACTIONID", oItem.ActionID)
                oParams2(1) = New OleDb.OleDbParameter("@CASECODE", sMatterCaseCode)
                oParams2(2) = New OleDb.OleDbParameter("@FNCODE", CurrentUser.msCurrentHandler)
                ' Attachments are relocated only when MoveAction returns True and the current
                ' matter stores copies ("C"); And evaluates both sides, so the storage method is
                ' read even when the move fails.
                If CBool(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("MoveAction"), oParams2, True) = True And Globals.oMainWindow.moCurrentMatter.StorageMethod = "C") Then
                    'Move any attachments if using CHDMS copies
                    Dim oAttParams(0) As OleDb.OleDbParameter
                    oAttParams(0) = New OleDb.OleDbParameter("@DIARYID", oItem.ActionID)
                    Dim oAttDT As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), oAttParams)
                    If oAttDT IsNot Nothing AndAlso oAttDT.Rows.Count > 0 Then
                        For Each oRow As DataRow In oAttDT.Rows
                            Dim sStorageType As String = String.Empty
                            If IsDBNull(oRow("TYPE")) = False Then
                                sStorageType = oRow("TYPE").ToString.Trim.ToUpper
                            End If
                            ' Rows of storage type FOL are left where they are; any other type,
                            ' including a null TYPE, is relocated.
                            If sStorageType <> "FOL" Then
                                Dim sCurrentPath As String = oRow("FILEPATH").ToString.Trim
                                Dim aPathParts() As String = sCurrentPath.Split(CChar("\"))
                                Dim sFolder As String = ""
                                ' Keeps all but the last three path segments. For example,
                                ' "D:\Store\OLD\123\file.doc" splits into 5 parts, the loop runs n
                                ' = 0 to 1, and sFolder becomes "D:\Store\".
                                For n As Integer = 0 To aPathParts.Count - 4
                                    If sFolder <> Nothing Then
                                        sFolder = sFolder & aPathParts(n) & "\"
                                    Else
                                        sFolder = aPathParts(n) & "\"
                                    End If
                                Next

                                ' In blob mode no folders are created; the path is still built
                                ' because it becomes the target name.
                                If Globals.UseAzureBlobStorage = False Then
                                    If NetworkSecurity.DirectoryExists(sFolder) = False Then
                                        Try
                                            NetworkSecurity.DirectoryCreate(sFolder)
                                        Catch ex As Exception
                                            Dim asButtons As New List(Of String)
                                            asButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                            ' A failure to create the folder is shown to the user,
                                            ' but the loop carries on with this attachment.
                                            Globals.ShowMessage(oME, ResCode.GetResourceString("ErrorCreateStorageFolder", sFolder), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, asButtons, Nothing, 1)
                                        End Try
                                    End If
                                End If
                                ' Expects a case code with a "/", since part (1) must exist.
                                ' "ABC/456" turns "D:\Store\" into "D:\Store\ABC\456".
                                Dim aCasecodeParts() As String = sMatterCaseCode.Split(CChar("/"))
                                sFolder = sFolder & aCasecodeParts(0).ToString.Trim & "\" & aCasecodeParts(1).ToString.Trim

                                If Globals.UseAzureBlobStorage = False Then
                                    If NetworkSecurity.DirectoryExists(sFolder) = False Then
                                        Try
                                            NetworkSecurity.DirectoryCreate(sFolder)
                                        Catch ex As Exception
                                            Dim asButtons As New List(Of String)
                                            asButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                            Globals.ShowMessage(oME, ResCode.GetResourceString("ErrorCreateStorageFolder", sFolder), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, asButtons, Nothing, 1)
                                        End Try
                                    End If
                                End If
                                ' Appends the original file name, giving, for example,
                                ' "D:\Store\ABC\456\file.doc" as the new path stored for the
                                ' attachment.
                                sFolder = sFolder & "\" & aPathParts(aPathParts.Length - 1)

                                Dim oAttParams2(2) As OleDb.OleDbParameter
                                oAttParams2(0) = New OleDb.OleDbParameter("@DIARYID", oItem.ActionID)
                                oAttParams2(1) = New OleDb.OleDbParameter("@TRACKREFERENCE", oRow("TRACKREFERENCE").ToString.Trim)
                                oAttParams2(2) = New OleDb.OleDbParameter("@FILEPATH", sFolder)
                                ' Nothing happens to an attachment whose source file is missing
                                ' under the old matter, or whose target already exists, so a
                                ' repeat run does not overwrite.
                                If NetworkSecurity.FileExists(nFromMatterID, CInt(oRow("TRACKREFERENCE")), 0, sCurrentPath) Then
                                    Dim bTargetExists As Boolean = False
                                    If Globals.UseAzureBlobStorage = False Then
                                        bTargetExists = NetworkSecurity.FileExists(sFolder)
                                    Else
                                        bTargetExists = NetworkSecurity.FileExists(CInt(oRow("TRACKREFERENCE")), 0, sFolder)
                                    End If
                                    If bTargetExists = False Then
                                        Dim sExtension As String
                                        ' Takes the text after the last dot, upper-cased:
                                        ' "file.doc" gives "DOC"; a path with no dot gives an
                                        ' empty extension.
                                        If sCurrentPath.LastIndexOf(".") > -1 Then
                                            sExtension = sCurrentPath.Substring(sCurrentPath.LastIndexOf(".") + 1).ToUpper
                                        Else
                                            sExtension = ""
                                        End If
                                        ' In blob mode the copy source becomes the file downloaded
                                        ' earlier into MoveActionTemp.
                                        If Globals.UseAzureBlobStorage = True Then
                                            sCurrentPath = Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", Path.GetFileName(sCurrentPath))
                                        End If
                                        ' The attachment row is updated to the new path only after
                                        ' a successful copy, and the old file is removed only
                                        ' after that update.
                                        If NSDocItem.CopyToNewPath(sCurrentPath, sFolder, sExtension, CInt(oRow("TRACKREFERENCE")), sToMatter, bMakeReadonlyAfterMoving) Then
                                            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MoveActionAttachment"), oAttParams2, True)
                                            If Globals.UseAzureBlobStorage = False Then
                                                Try
                                                    ' Failures to delete the old file are ignored; the
                                                    ' row already points at the new copy.
                                                    NetworkSecurity.DeleteFileHard(sCurrentPath)
                                                Catch exDel As Exception

                                                End Try
                                            Else
                                                ' The copy is stored as the document's blob, now under the new matter, before the old one goes.
                                                Dim bStored As Boolean = False
                                                NetworkSecurity.FileCopy(sFolder, CInt(oRow("TRACKREFERENCE")), 0, bStored, Nothing)
                                                Try
                                                    ' The old blob is deleted only if the store step set
                                                    ' bStored.
                                                    If bStored Then NetworkSecurity.DeleteFileHard(nFromMatterID, CInt(oRow("TRACKREFERENCE")), 0, sCurrentPath, False)
                                                Catch exDel As Exception

                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next
        ' sToMatter is set only when something moved, so a caller can tell "nothing eligible" from
        ' a real move.
        If bAtLeastOneMoved = False Then
            nFirstActionID = 0
            sToMatter = ""
        Else
            sToMatter = sMatterCaseCode
        End If

        Return bAtLeastOneMoved
    End Function

    ''' <summary>
    ''' Loads the email templates tied to this action, its case code and its action code, fills
    ''' their placeholders, and hands each one to MailOut to prepare an Outlook email. Logging calls
    ''' are wrapped in empty Try blocks so a logging failure never stops the emails.
    ''' </summary>
    Public Sub PrepareTemplateEmails(oDocs As List(Of NSDocItem), sCaseCode As String, sActionCode As String)
        'This next part does lookup Email Templates against this Action
        Try
            Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Start PrepareTemplateEmails", Nothing)
        Catch
        End Try

        Dim oECDS As DataSet = Nothing
        Try
            ' A query failure leaves oECDS as Nothing, which the next check treats as "no
            ' templates".
            oECDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetTemplateEmails", ActionID, sCaseCode, sActionCode)
        Catch
        End Try
        If oECDS Is Nothing = True Then
            Try
                Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Nothing returned", Nothing)
            Catch
            End Try
            Exit Sub
        End If
        ' Each early exit below disposes the data set before leaving.
        If Not DBCode.HasDataSetTables(oECDS) Then
            Try
                Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "No tables returned", Nothing)
            Catch
            End Try
            oECDS.Dispose()
            oECDS = Nothing
            Exit Sub
        End If
        If Not DBCode.HasTableRows(oECDS.Tables(0)) Then
            Try
                Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "No rows returned", Nothing)
            Catch
            End Try
            oECDS.Dispose()
            oECDS = Nothing
            Exit Sub
        End If

        Try
            Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Read Templates", Nothing)
        Catch
        End Try

        ' Column presence is checked once, so a result missing any column just leaves that
        ' template property at its default instead of throwing.
        Dim bHasRecordId As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "RECORDID")
        Dim bHasCaseCode As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "CASECODE")
        Dim bHasActionCode As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "ACTIONCODE")
        Dim bHasEmailTo As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "EMAILTO")
        Dim bHasEmailCc As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "EMAILCC")
        Dim bHasEmailBcc As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "EMAILBCC")
        Dim bHasSubject As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "SUBJECT")
        Dim bHasIncludeAttachments As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "INCLUDEATTACHMENTS")
        Dim bHasIncludeAttachmentsPDF As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "INCLUDEATTACHMENTSPDF")
        Dim bHasRequestReadReceipt As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "REQUESTREADRECEIPT")
        Dim bHasPriority As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "PRIORITY")
        Dim bHasBody As Boolean = DBCode.HasTableColumn(oECDS.Tables(0), "BODY")

        Dim oEmails As New List(Of TemplateEmail)

        For Each oRow As DataRow In oECDS.Tables(0).Rows
            Dim oCT As New TemplateEmail
            If bHasRecordId = True Then
                If IsDBNull(oRow("RECORDID")) = False Then
                    oCT.RECORDID = CInt(oRow("RECORDID"))
                End If
            End If
            If bHasCaseCode = True Then
                If IsDBNull(oRow("CASECODE")) = False Then
                    oCT.CASECODE = CStr(oRow("CASECODE"))
                End If
            End If
            If bHasActionCode = True Then
                If IsDBNull(oRow("ACTIONCODE")) = False Then
                    oCT.ACTIONCODE = CStr(oRow("ACTIONCODE"))
                End If
            End If
            If bHasEmailTo = True Then
                If IsDBNull(oRow("EMAILTO")) = False Then
                    oCT.EMAILTO = CStr(oRow("EMAILTO"))
                End If
            End If
            If bHasEmailCc = True Then
                If IsDBNull(oRow("EMAILCC")) = False Then
                    oCT.EMAILCC = CStr(oRow("EMAILCC"))
                End If
            End If
            If bHasEmailBcc = True Then
                If IsDBNull(oRow("EMAILBCC")) = False Then
                    oCT.EMAILBCC = CStr(oRow("EMAILBCC"))
                End If
            End If
            If bHasSubject = True Then
                If IsDBNull(oRow("SUBJECT")) = False Then
                    oCT.SUBJECT = CStr(oRow("SUBJECT"))
                End If
            End If
            If bHasIncludeAttachments = True Then
                If IsDBNull(oRow("INCLUDEATTACHMENTS")) = False Then
                    ' Only the exact value "Y" turns a flag on; anything else, or null, leaves it
                    ' at its default.
                    If oRow("INCLUDEATTACHMENTS") = "Y" Then
                        oCT.INCLUDEATTACHMENTS = True
                    End If
                End If
            End If
            If bHasIncludeAttachmentsPDF = True Then
                If IsDBNull(oRow("INCLUDEATTACHMENTSPDF")) = False Then
                    If oRow("INCLUDEATTACHMENTSPDF") = "Y" Then
                        oCT.INCLUDEATTACHMENTSPDF = True
                    End If
                End If
            End If
            If bHasRequestReadReceipt = True Then
                If IsDBNull(oRow("REQUESTREADRECEIPT")) = False Then
                    If oRow("REQUESTREADRECEIPT") = "Y" Then
                        oCT.REQUESTREADRECEIPT = True
                    End If
                End If
            End If
            If bHasPriority = True Then
                If IsDBNull(oRow("PRIORITY")) = False Then
                    ' "L" and "H" (any case) set low or high priority; any other value keeps the
                    ' TemplateEmail default.
                    Select Case oRow("PRIORITY").ToString.ToUpper
                        Case "L"
                            oCT.PRIORITY = MailOut.MailPriority.Low
                        Case "H"
                            oCT.PRIORITY = MailOut.MailPriority.High
                    End Select
                End If
            End If
            If bHasBody = True Then
                If IsDBNull(oRow("BODY")) = False Then
                    oCT.BODY = CStr(oRow("BODY"))
                End If
            End If

            oEmails.Add(oCT)
        Next
        ' The data set is released before parsing begins, since all values now live in oEmails.
        oECDS.Dispose()
        oECDS = Nothing

        Try
            Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Start Processing", Nothing)
        Catch
        End Try

        'Process the email parse items
        For Each oTE In oEmails
            ' Parse settings tie placeholder lookup to the template's case code and this action.
            Dim oUDFPS As New UDFParseSettings
            oUDFPS.sCase = oTE.CASECODE
            oUDFPS.nActionID = ActionID
            ' One dictionary gathers the bracketed placeholders from all five fields, so a
            ' placeholder used twice is resolved once and fills every field the same way.
            Dim oUDFPis As New Dictionary(Of String, UDFParseItem)
            ' Only fields containing "[" are scanned; text without brackets is passed through
            ' unchanged.
            If oTE.EMAILTO.IndexOf("[") > -1 Then
                UDFParser.ReadString(oTE.EMAILTO, oUDFPis)
            End If
            If oTE.EMAILCC.IndexOf("[") > -1 Then
                UDFParser.ReadString(oTE.EMAILCC, oUDFPis)
            End If
            If oTE.EMAILBCC.IndexOf("[") > -1 Then
                UDFParser.ReadString(oTE.EMAILBCC, oUDFPis)
            End If
            If oTE.SUBJECT.IndexOf("[") > -1 Then
                UDFParser.ReadString(oTE.SUBJECT, oUDFPis)
            End If
            If oTE.BODY.IndexOf("[") > -1 Then
                UDFParser.ReadString(oTE.BODY, oUDFPis)
            End If

            Try
                Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Process Parse Items", Nothing)
            Catch
            End Try
            ' Resolves the values of every collected placeholder before any field is rewritten.
            UDFParser.ProcessItems(oUDFPis, oUDFPS)
            Try
                Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Parse Items Processed", Nothing)
            Catch
            End Try
            Dim bHasBlanks As Boolean = False
            Dim asBlankFields As New List(Of String)
            ' A placeholder whose value is null or empty is listed as "field (prompt)" for the
            ' warning.
            For Each oUDFP In oUDFPis
                If oUDFP.Value IsNot Nothing Then
                    If oUDFP.Value.sValue Is Nothing Then
                        bHasBlanks = True
                        asBlankFields.Add(oUDFP.Value.sField & " (" & oUDFP.Value.sPrompt & ")")
                    ElseIf String.IsNullOrEmpty(oUDFP.Value.sValue) = True Then
                        bHasBlanks = True
                        asBlankFields.Add(oUDFP.Value.sField & " (" & oUDFP.Value.sPrompt & ")")
                    End If
                End If
            Next
            ' Blanks only raise an information message; the email is still prepared with the empty
            ' values.
            If bHasBlanks = True Then

                Dim sBlankFields As String = ""
                For Each sVal In asBlankFields
                    ' Joins the entries with CRLF and no trailing break: two blanks give "A (x)"
                    ' CRLF "B (y)".
                    If sBlankFields <> "" Then
                        sBlankFields = sBlankFields & vbCrLf
                    End If
                    sBlankFields = sBlankFields & sVal
                Next

                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Globals.oMainWindow, ResCode.GetResourceString("EmptyDocAssists", sBlankFields), ResCode.GetResourceString("EmptyDocAssistsHeader"), MessageDialog.IconType.Information, asButtons, Nothing, 1)
            End If

            ' Each field is rewritten with the resolved values from the shared dictionary.
            If oTE.EMAILTO.IndexOf("[") > -1 Then
                oTE.EMAILTO = UDFParser.ParseString(oTE.EMAILTO, oUDFPS, oUDFPis)
            End If
            If oTE.EMAILCC.IndexOf("[") > -1 Then
                oTE.EMAILCC = UDFParser.ParseString(oTE.EMAILCC, oUDFPS, oUDFPis)
            End If
            If oTE.EMAILBCC.IndexOf("[") > -1 Then
                oTE.EMAILBCC = UDFParser.ParseString(oTE.EMAILBCC, oUDFPS, oUDFPis)
            End If
            If oTE.SUBJECT.IndexOf("[") > -1 Then
                oTE.SUBJECT = UDFParser.ParseString(oTE.SUBJECT, oUDFPS, oUDFPis)
            End If
            If oTE.BODY.IndexOf("[") > -1 Then
                oTE.BODY = UDFParser.ParseString(oTE.BODY, oUDFPS, oUDFPis)
            End If
            Try
                Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Prepare Outlook Email", Nothing)
            Catch
            End Try
            ' Templates without an action code are prepared under "EMI".
            Dim sActCode As String = "EMI"
            If String.IsNullOrEmpty(oTE.ACTIONCODE) = False Then
                sActCode = oTE.ACTIONCODE
            End If
            MailOut.OLPrepareTemplateEmail(oTE.EMAILTO, oTE.EMAILCC, oTE.EMAILBCC, oTE.SUBJECT, oTE.BODY,
                                   oTE.PRIORITY, ActionID, oTE.CASECODE, sActCode, oDocs,
                                   oTE.INCLUDEATTACHMENTS, oTE.INCLUDEATTACHMENTSPDF, False,
                                   oTE.REQUESTREADRECEIPT)
            Try
                Globals.LogNavigation(System.Reflection.MethodBase.GetCurrentMethod.Name, "Outlook Email Prepared", Nothing)
            Catch
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Deletes one action through the AADelete statement and returns "True" on success, "Unknown
    ''' Error" when it returns nothing or throws, or otherwise the text it returned. Files are
    ''' removed only on success.
    ''' </summary>
    Public Shared Function DeleteAction(nActionID As Integer) As String
        Dim ds As DataSet = Nothing
        Dim oPar0 As New OleDb.OleDbParameter("DiaryID", OleDb.OleDbType.Integer)
        oPar0.Value = nActionID
        Dim oParams(0) As OleDb.OleDbParameter
        oParams(0) = oPar0
        Try
            ' A failed attachment query is ignored; the action is still deleted, just with no
            ' files to clean up.
            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), oParams, True)
        Catch ex As Exception

        End Try
        ' Attachment details are collected before the delete runs and are used afterwards to find
        ' the files.
        Dim oList As List(Of DiaryItemAtt) = New List(Of DiaryItemAtt)
        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows IsNot Nothing Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            For Each oRow As DataRow In ds.Tables(0).Rows
                                Dim oNewItem As New DiaryItemAtt
                                oNewItem.MatterUniqueID = CInt(oRow("MatterUniqueID"))
                                oNewItem.TrackReference = CInt(oRow("TRACKREFERENCE"))
                                oNewItem.FilePath = CStr(oRow("FILEPATH"))
                                oList.Add(oNewItem)
                            Next
                        End If
                    End If
                End If
            End If
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If
        Dim po0 As New OleDb.OleDbParameter("ActionID", OleDb.OleDbType.Integer)
        po0.Value = nActionID
        Dim po1 As New OleDb.OleDbParameter("HANDLERCODE", OleDb.OleDbType.VarChar, 10)
        po1.Value = CurrentUser.msCurrentHandler
        Dim oParams2(1) As OleDb.OleDbParameter
        oParams2(0) = po0
        oParams2(1) = po1
        Dim sReply As String = String.Empty
        Try
            ' The scalar is trimmed text; an empty reply and a failed call both end as "Unknown
            ' Error".
            sReply = CObj(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("AADelete"), oParams2, True)).ToString.Trim
        Catch ex As Exception

        End Try
        If String.IsNullOrEmpty(sReply) = True Then
            Return "Unknown Error"
        Else
            ' Compares without case, so "TRUE" or "True" from the database counts as success.
            If sReply.ToLower = "true" Then
                'now delete the related legacy files
                If Globals.UseAzureBlobStorage = False Then
                    For Each oItem In oList
                        Try
                            ' Each file step has its own Try, so one failure does not stop cleanup
                            ' of the rest.
                            If NetworkSecurity.FileExists(oItem.FilePath) = True Then
                                NetworkSecurity.DeleteFileHard(oItem.FilePath)
                            End If
                        Catch
                        End Try
                        Try
                            ' Also removes a folder named after the file with "_mirrorpath"
                            ' appended, along with its contents.
                            If NetworkSecurity.DirectoryExists(oItem.FilePath & "_mirrorpath") = True Then
                                NetworkSecurity.DirectoryDelete(oItem.FilePath & "_mirrorpath", True)
                            End If
                        Catch
                        End Try
                        ' Removes numbered versions until the first missing one: for
                        ' "C:\x\doc.pdf" it deletes "C:\x\doc_V1.pdf", "C:\x\doc_V2.pdf" and so
                        ' on, so a gap in numbering leaves later versions behind.
                        Dim nVerNum As Integer = 1
                        Dim sVerPath As String = Path.Combine(Path.GetDirectoryName(oItem.FilePath), Path.GetFileNameWithoutExtension(oItem.FilePath) & "_V" & nVerNum.ToString & Path.GetExtension(oItem.FilePath))
                        Try
                            Do While NetworkSecurity.FileExists(sVerPath)
                                Try
                                    NetworkSecurity.DeleteFileHard(sVerPath)
                                Catch
                                End Try
                                nVerNum = nVerNum + 1
                                sVerPath = Path.Combine(Path.GetDirectoryName(oItem.FilePath), Path.GetFileNameWithoutExtension(oItem.FilePath) & "_V" & nVerNum.ToString & Path.GetExtension(oItem.FilePath))
                            Loop
                        Catch ex As Exception

                        End Try
                    Next
                Else
                    For Each oItem In oList
                        ' Blobs are named by matter id and track reference, not by the stored
                        ' path: matter 12 and track 345 with "doc.pdf" give "12\345.pdf".
                        Dim sPath As String = oItem.MatterUniqueID.ToString & "\" & oItem.TrackReference.ToString & Path.GetExtension(oItem.FilePath)
                        Try
                            Dim oResult = AzureFunctions.DocumentExistsInAzure(sPath, Globals.AzureBlobStorageClientFolder)
                            If oResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                AzureFunctions.DeleteAzureDocument(sPath, Globals.AzureBlobStorageClientFolder)
                            End If
                        Catch
                        End Try
                        Dim sPreFolderPath As String = oItem.MatterUniqueID.ToString.Trim & "\"
                        sPreFolderPath = sPreFolderPath & oItem.TrackReference.ToString.Trim & "\"
                        Dim sCheckPath As String
                        Dim nVerNum As Integer = 1
                        ' Page images are numbered with four digits: (10000 + 1).ToString is
                        ' "10001", and Substring(1) gives "0001", so the first name is
                        ' "12\345\Page_0001.png".
                        sCheckPath = sPreFolderPath & "Page_" & (10000 + nVerNum).ToString.Substring(1) & ".png"
                        Do While AzureFunctions.DocumentExistsInAzure(sCheckPath, Globals.AzureBlobStorageBriefMirrors).ErrorCode = AzureResult.AzureResultCode.Success
                            Dim nRetries As Integer = 10
                            Dim oRep As AzureResult = Nothing
                            oRep = AzureFunctions.DeleteAzureDocument(sCheckPath, Globals.AzureBlobStorageBriefMirrors)
                            ' Each page gets up to 10 more delete attempts 200 ms apart, about 2
                            ' seconds at most; the loop then moves to the next page number whether
                            ' or not the delete worked.
                            Do While nRetries > 0 And oRep.ErrorCode <> AzureResult.AzureResultCode.Success
                                System.Threading.Thread.Sleep(200)
                                nRetries -= 1
                                oRep = AzureFunctions.DeleteAzureDocument(sCheckPath, Globals.AzureBlobStorageBriefMirrors)
                            Loop
                            nVerNum += 1
                            sCheckPath = sPreFolderPath & "Page_" & (10000 + nVerNum).ToString.Substring(1) & ".png"
                        Loop
                        nVerNum = 1
                        ' Version blobs follow the same pattern in the versions container:
                        ' "12\345_V1.pdf", "12\345_V2.pdf" and so on, until one is missing.
                        sPath = oItem.MatterUniqueID.ToString & "\" & oItem.TrackReference.ToString & "_V" & nVerNum.ToString & Path.GetExtension(oItem.FilePath)
                        Do While AzureFunctions.DocumentExistsInAzure(sPath, Globals.AzureBlobStorageClientVersionsFolder).ErrorCode = AzureResult.AzureResultCode.Success
                            Dim nRetries As Integer = 10
                            Dim oRep As AzureResult = Nothing
                            oRep = AzureFunctions.DeleteAzureDocument(sPath, Globals.AzureBlobStorageClientVersionsFolder)
                            Do While nRetries > 0 And oRep.ErrorCode <> AzureResult.AzureResultCode.Success
                                System.Threading.Thread.Sleep(200)
                                nRetries -= 1
                                oRep = AzureFunctions.DeleteAzureDocument(sPath, Globals.AzureBlobStorageClientVersionsFolder)
                            Loop
                            nVerNum += 1
                            sPath = oItem.MatterUniqueID.ToString & "\" & oItem.TrackReference.ToString & "_V" & nVerNum.ToString & Path.GetExtension(oItem.FilePath)
                        Loop
                    Next
                End If
                ' The reply was already found to be true, so the fixed "True" is returned for any
                ' casing of it.
                Return "True"
            Else
                Return sReply
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends timed entries to a per-process diary log when DiaryLogEnabled is on. The first call
    ''' creates the log file and writes only its start line. Any setup or write failure sets the
    ''' "*cannotlog*" marker, which silences every later call.
    ''' </summary>
    Public Shared Sub LogDiary(sText As String, Optional ex As Exception = Nothing)
        If LoggingFlags.DiaryLogEnabled = False Then Exit Sub
        Dim sLogText As String = String.Empty
        If String.IsNullOrEmpty(msDiaryLogFile) = True Then
            Try
                ' An empty application path skips the existence check, and Path.Combine then gives
                ' the relative folder "DiaryLog".
                msDiaryLogFile = Globals.EvlavelAppPath
            Catch
                msDiaryLogFile = "*cannotlog*"
                Exit Sub
            End Try
            If String.IsNullOrEmpty(msDiaryLogFile) = False Then
                If NetworkSecurity.DirectoryExists(msDiaryLogFile) = False Then
                    msDiaryLogFile = "*cannotlog*"
                    Exit Sub
                End If
            End If
            msDiaryLogFile = Path.Combine(msDiaryLogFile, "DiaryLog")
            Try
                If NetworkSecurity.DirectoryExists(msDiaryLogFile) = False Then
                    NetworkSecurity.DirectoryCreate(msDiaryLogFile)
                End If
            Catch
                msDiaryLogFile = "*cannotlog*"
                Exit Sub
            End Try
            Try
                If NetworkSecurity.DirectoryExists(msDiaryLogFile) = False Then
                    msDiaryLogFile = "*cannotlog*"
                    Exit Sub
                End If
            Catch
                msDiaryLogFile = "*cannotlog*"
                Exit Sub
            End Try

            ' Adds the current ticks to the file name, so each process run that sets up logging
            ' gets its own file.
            msDiaryLogFile = Path.Combine(msDiaryLogFile, String.Concat("DiaryLog", DateTime.Now.Ticks.ToString, ".log"))

            Try
                NetworkSecurity.FileWriteAllText(msDiaryLogFile, "Diary Logging Started: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                ' Starts the timer that the first Duration entry is measured from.
                mlLastLog = DateTime.Now.Ticks
            Catch
                msDiaryLogFile = "*cannotlog*"
            End Try
        ElseIf msDiaryLogFile = "*cannotlog*" Then
            Exit Sub
        Else
            Dim lNow As Long = DateTime.Now.Ticks
            ' Time since the last successful write; ticks are 100 ns, so 5,000,000 ticks shows as
            ' 500 milliseconds.
            Dim ts As TimeSpan = TimeSpan.FromTicks(lNow - mlLastLog)
            sLogText = sLogText & vbCrLf & vbCrLf
            sLogText = sLogText & "Duration: " & ts.TotalMilliseconds.ToString & " milliseconds" & vbCrLf
            sLogText = sLogText & "          " & sText
            If ex IsNot Nothing Then
                sLogText = sLogText & vbCrLf & "          - error: " & ex.ToString & " - " & ex.Message
            End If
            Try
                NetworkSecurity.FileAppendAllText(msDiaryLogFile, sLogText)
            Catch
                msDiaryLogFile = "*cannotlog*"
                Exit Sub
            End Try
            ' The timer is reset only after a successful append, so each Duration is measured from
            ' the last entry written.
            mlLastLog = lNow
        End If
    End Sub

End Class
