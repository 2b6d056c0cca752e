' Shared helpers on Globals that the document generator calls back into. They cover cached
' per-user and precedent-folder settings read from the database, and modal dialogs that let the
' user supply missing field values, associates or associate types partway through generation. They
' also include a dispatcher for "sys:" function text embedded in precedents, COM object lookup,
' and the entry points that check a file out and queue it on an STA thread for launch. Settings
' are cached in shared fields on first read, and the database is queried again only while a cache
' field is still empty. Launching shares the moLaunchThreads list: checkouts are reviewed only
' when that list is empty, and a file path already in the list is not queued a second time.
Option Strict Off

Imports System.IO
Imports System.Diagnostics
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Linq
Imports System.Threading
Imports System.Data
Imports System.Windows
Imports KHSkins

Partial Public Class Globals
#Region "Properties"
    ''' <summary>
    ''' Kept as an Integer rather than a Boolean so that 0 can mean "not read yet"; the public
    ''' property maps 1 to True and every other value to False.
    ''' </summary>
    Private Shared mnPromptForFolderWhileGenerating As Integer '0 - No value, 1 - Prompt, 2 - DnP
    ''' <summary>
    ''' Full path of the executable started for SAM4 cheque requests. The folder part, up to the
    ''' last backslash, becomes the working directory, so the path needs at least one backslash or
    ''' the Substring call throws and no process is started.
    ''' </summary>
    Public Shared SAM4AccFunctionsLocation As String

    Public Shared Property PromptForFolderWhileGenerating() As Boolean
        Get
            ' First read only: the cache is set to "don't prompt" before any lookup, so an absent
            ' row, or UseDocFolders being False, leaves it at 2 and the database is never asked
            ' again this session.
            If mnPromptForFolderWhileGenerating = 0 Then
                mnPromptForFolderWhileGenerating = 2 'Don't Prompt
                If UseDocFolders Then
                    Dim oParams(1) As OleDb.OleDbParameter
                    Dim oData As DataTable
                    oParams(0) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                    oParams(1) = New OleDb.OleDbParameter("@key", "PromptForFolderWhileGenerating")
                    ' GetUserSettings is filtered by the current handler and the setting key; only
                    ' the first column of the first row is examined.
                    oData = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParams)
                    If oData.Rows.Count > 0 Then
                        If oData.Rows(0).Item(0) = "True" Then
                            mnPromptForFolderWhileGenerating = 1 'PROMPT
                        Else
                            mnPromptForFolderWhileGenerating = 2 'DONT PROMPT
                        End If
                    End If
                End If
            End If
            If mnPromptForFolderWhileGenerating = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Writes the setting to the database first and then updates the cache, so the next Get
            ' returns the new value without another query. The write happens whether or not
            ' UseDocFolders is set.
            If value Then
                DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "PromptForFolderWhileGenerating", "True")
                mnPromptForFolderWhileGenerating = 1
            Else
                DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "PromptForFolderWhileGenerating", "False")
                mnPromptForFolderWhileGenerating = 2
            End If
        End Set
    End Property
    ''' <summary>
    ''' Local and UNC forms of the precedent folder, always filled together by
    ''' ReadPrecedentFolderInfo from the same row.
    ''' </summary>
    Private Shared msPrecedentFolderPath As String
    Private Shared msPrecedentFolderUNCPath As String
    ''' <summary>
    ''' Loads both precedent folder paths from the first row of GetPrecedentFolderpath. A failed
    ''' query, an empty result or a missing column is swallowed, and the fields keep their previous
    ''' values (Nothing on a first call), so the property getters simply try again on their next
    ''' access.
    ''' </summary>
    Private Shared Sub ReadPrecedentFolderInfo()
        Dim oData As DataSet = Nothing
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("GetPrecedentFolderpath")
        Catch

        End Try
        If oData IsNot Nothing Then
            Try
                If oData.Tables IsNot Nothing AndAlso oData.Tables.Count > 0 AndAlso oData.Tables(0).Rows IsNot Nothing AndAlso oData.Tables(0).Rows.Count > 0 Then
                    msPrecedentFolderPath = oData.Tables(0).Rows(0).Item("PRECEDENTFOLDER").ToString()
                    msPrecedentFolderUNCPath = oData.Tables(0).Rows(0).Item("PRECEDENTFOLDERUNC").ToString()
                End If
            Catch

            End Try
            ' Dispose is wrapped separately so a failure there cannot undo the values already
            ' copied into the shared fields.
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Lazy getter: an empty or Nothing path triggers a fresh database read on every access until a
    ''' non-empty value has been stored.
    ''' </summary>
    Public Shared ReadOnly Property PrecedentFolder As String
        Get
            If Not String.IsNullOrEmpty(msPrecedentFolderPath) Then
                Return msPrecedentFolderPath
            Else
                ReadPrecedentFolderInfo()
                Return msPrecedentFolderPath
            End If
        End Get
    End Property
    Public Shared ReadOnly Property PrecedentFolderUNC As String
        Get
            ' The local path is used as the "already loaded" marker for the UNC value, because
            ' both are assigned from the same row in one call.
            If Not String.IsNullOrEmpty(msPrecedentFolderPath) Then
                Return msPrecedentFolderUNCPath
            Else
                ReadPrecedentFolderInfo()
                Return msPrecedentFolderUNCPath
            End If
        End Get
    End Property
#End Region

    'this needs to be first into the mess
    Friend Shared Sub SetDocGeneratorDataComponent(ByRef oData As EvlavelData.KHData)
        ' ByRef hands the generator the same shared data component reference that DBCode uses, so
        ' both work through one connection object.
        oData = DBCode.moKHD
    End Sub
    ''' <summary>
    ''' Shows the field-creation dialog modally over the main window with the "UDF:" prefix. Nothing
    ''' about the user's choice is returned to the caller.
    ''' </summary>
    Friend Shared Sub PromptForMissingUDF(ByVal sUDFFieldName As String)
        Dim oMaintenance As UdfFieldPrompt
        oMaintenance = New UdfFieldPrompt("UDF:", sUDFFieldName, False)
        oMaintenance.ForceCreate = True
        oMaintenance.Owner = oMainWindow
        oMaintenance.ShowDialog()
    End Sub
    Friend Shared Sub PromptForMissingAUD(ByVal sAUDFieldName As String, ByVal sAUDFieldType As String, ByVal nAUDFieldNumber As Integer)
        Dim oMaintenance As AssociateOtherDetailDialog
        Dim sNameCode As String
        ' The associate's name code is resolved from the current matter, associate type and
        ' sequence number; if none is found, no dialog is shown and the call returns quietly.
        sNameCode = GetAssociateNameCode(oMainWindow.moCurrentMatter.MatterCode, sAUDFieldType, nAUDFieldNumber)
        If Not String.IsNullOrEmpty(sNameCode) Then
            oMaintenance = New AssociateOtherDetailDialog(sNameCode, "AUD:", sAUDFieldName, oMainWindow.moCurrentMatter.MatterCode)
            oMaintenance.ForceCreate = True
            oMaintenance.Owner = oMainWindow
            oMaintenance.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' Returns the NameCode of the case associate whose Seq equals nConNum, for the given matter
    ''' and associate type. OleDb binds parameters by position, so the order matter code then type
    ''' is what counts. A failed query or no matching row gives an empty string. If several rows
    ''' match, the last one scanned wins. Example: rows with Seq 1, 2 and 3 and nConNum = 2 return
    ''' the second row's NameCode.
    ''' </summary>
    Private Shared Function GetAssociateNameCode(ByVal sCaseCode As String, ByVal sConType As String, ByVal nConNum As Integer) As String
        Dim oData As DataSet = Nothing
        Dim sNameCode As String = String.Empty
        Dim oParam1 As New OleDb.OleDbParameter("matter", OleDb.OleDbType.VarChar, 20)
        oParam1.Value = sCaseCode
        Dim oParam2 As New OleDb.OleDbParameter("matter", OleDb.OleDbType.VarChar, 12)
        oParam2.Value = sConType
        Dim oParameters() As OleDb.OleDbParameter = {oParam1, oParam2}
        Try
            oData = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("SelectCaseAssociateForDocGen"), oParameters, True)
        Catch
        End Try
        If oData IsNot Nothing AndAlso oData.Tables IsNot Nothing AndAlso oData.Tables.Count <> 0 AndAlso oData.Tables(0).Rows IsNot Nothing AndAlso oData.Tables(0).Rows.Count <> 0 Then
            For Each oRow As DataRow In oData.Tables(0).Rows
                ' With Option Strict Off this comparison is late-bound, so the Seq column value is
                ' converted for comparison against the Integer at run time.
                If oRow("Seq") = nConNum Then
                    sNameCode = oRow("NameCode")
                End If
            Next
        End If
        Try
            If oData IsNot Nothing Then
                oData.Dispose()
            End If
        Catch
        End Try
        Try
            oData = Nothing
        Catch

        End Try
        Return sNameCode
    End Function

    ''' <summary>
    ''' Opens the associate dialog for an existing matter. The associate type is locked unless
    ''' sConType is "all" in any letter case. The two ByRef results are written only when the dialog
    ''' returns True; on cancel they keep whatever the caller passed in.
    ''' </summary>
    Friend Shared Sub MaintainCaseAssociates(ByVal oOwner As Window, ByVal sConType As String, ByVal nForceNewConnum As Integer, ByRef sNewAssociateCode As String, ByRef sNewAssociateType As String)
        Dim oInsertMatter As CaseAssociatesDialog
        oInsertMatter = New CaseAssociatesDialog("", CaseAssociatesDialog.MatterStatus.MatterExists)
        oInsertMatter.ForceNewConnum = nForceNewConnum
        If Not sConType.ToLower = "all" Then
            oInsertMatter.CanChangeAssociateType = False
        End If
        oInsertMatter.oAssociateType = sConType
        oInsertMatter.Owner = oOwner
        If oInsertMatter.ShowDialog() = True Then
            'set the associate code
            sNewAssociateCode = oInsertMatter.oAssociateCode
            sNewAssociateType = oInsertMatter.oAssociateType
        End If
        oInsertMatter = Nothing
    End Sub
    Friend Shared Sub EditCaseAssociate(ByVal oOwner As Window, ByVal sNameCode As String, ByVal sContype As String, ByVal nSeq As Integer)
        Dim oMaint As CaseAssociatesNameAdd
        oMaint = New CaseAssociatesNameAdd(sNameCode, sContype, nSeq)
        oMaint.Owner = oOwner
        oMaint.ShowDialog()
    End Sub
    ''' <summary>
    ''' Shows nothing to the user. It only raises the shared delay flag and records the precedent
    ''' path once in moDocGenDelayPrecedents, so repeated failures on one file do not add
    ''' duplicates.
    ''' </summary>
    Friend Shared Sub ErrorUpdatingPrecedent(ByVal oOwner As Window, ByVal sFilePath As String, ByVal oRes As KHDocManager.DocManagerResult)
        mbUnnecessaryDocGenDelays = True
        If Not moDocGenDelayPrecedents.Contains(sFilePath) Then
            moDocGenDelayPrecedents.Add(sFilePath)
        End If
    End Sub
    ''' <summary>
    ''' When the user may maintain associate types, the maintenance window opens pre-filled with
    ''' sCode and its dialog result becomes bSuccess. Otherwise a critical message with a single OK
    ''' button explains the refusal and bSuccess is forced to False.
    ''' </summary>
    Friend Shared Sub CreateCaseAssociateType(ByVal oOwner As Window, ByVal sCode As String, ByRef bSuccess As Boolean)
        Dim sOptions As List(Of String), nRes As Integer
        If CanMaintainAssociateTypes Then
            Dim oMaintain As CaseAssociateTypeWindow = New CaseAssociateTypeWindow(0, sCode)
            oMaintain.Owner = oOwner
            oMaintain.ShowDialog()
            bSuccess = oMaintain.DialogResult.Value
            oMaintain = Nothing
        Else
            sOptions = New List(Of String)
            sOptions.Add(KHSkin.GetResourceString("OkButton"))
            nRes = ShowMessage(oOwner, ResCode.GetResourceString("NotAuthorisedToCreateAssociateTypes", AssociateLabel, sCode), ResCode.GetResourceString("CannotGenerateDocument"), MessageDialog.IconType.Critical, sOptions, Nothing, 1)
            bSuccess = False
        End If
    End Sub
    ''' <summary>
    ''' Dispatches on the prefix of the embedded system function text. IndexOf(...) = 0 means the
    ''' text must start with the token, matched case-sensitively. Every recognised branch leaves
    ''' sResult empty. Text that matches no branch leaves sResult as the caller passed it.
    ''' </summary>
    Friend Shared Sub DoSysFunction(ByVal oOwner As Window, ByVal sSystemFunction As String, ByRef sResult As String)
        If sSystemFunction.IndexOf("sys:updatematter") = 0 Then
            'maintain the matter details
            Dim oMatters As MatterDetailsWindow
            oMatters = New MatterDetailsWindow("")
            oMatters.Owner = oOwner
            oMatters.ShowDialog()
            sResult = String.Empty
        ElseIf sSystemFunction.IndexOf("sys:updatecontacts") = 0 Then
            'maintain other contact details
            Dim oContacts As ClientContactWindow
            oContacts = New ClientContactWindow(String.Empty)
            oContacts.Owner = oOwner
            oContacts.ShowDialog()
            sResult = String.Empty
        ElseIf sSystemFunction.IndexOf("sys:updatecontacts") = 0 Then
            'maintain clients
            Dim oContacts As ClientContactWindow
            oContacts = New ClientContactWindow(String.Empty)
            oContacts.Owner = oOwner
            oContacts.ShowDialog()
            sResult = String.Empty
        ElseIf sSystemFunction.IndexOf("sys:requestnewcheque") = 0 Then
            ' In SAM4 mode an external program raises the cheque request; otherwise the built-in
            ' ChequeRequestWindow is used.
            If IsSAM4 Then
                Dim nRes As Integer
                Dim sOptions As List(Of String) = New List(Of String)
                sOptions.Add(ResCode.GetResourceString("WhatKindOfChequeOfc"))
                sOptions.Add(ResCode.GetResourceString("WhatKindOfChequeClt", ClientLabel))
                sOptions.Add(KHSkin.GetResourceString("CancelButton"))
                ' ShowMessage returns the 1-based position of the chosen option: 1 is the office
                ' cheque, 2 the client cheque, and 3 the cancel button.
                nRes = ShowMessage(oOwner, ResCode.GetResourceString("WhatKindOfCheque"), ResCode.GetResourceString("WhatKindOfChequeHeader"), MessageDialog.IconType.Question, sOptions, Nothing, 1)
                If nRes = 3 Then
                    sResult = String.Empty
                Else
                    If String.IsNullOrEmpty(SAM4AccFunctionsLocation) Then
                        sResult = String.Empty
                        Exit Sub
                    End If
                    'We need to launch another application called (sure) accountfunctions.exe
                    'using the values specified in the field.
                    Dim oProcess As Process, bStarted As Boolean
                    oProcess = Nothing
                    bStarted = False
                    Try
                        'start the new process:
                        oProcess = New Process
                        oProcess.StartInfo.FileName = SAM4AccFunctionsLocation
                        oProcess.StartInfo.UseShellExecute = False
                        oProcess.StartInfo.RedirectStandardOutput = False
                        oProcess.StartInfo.WorkingDirectory = SAM4AccFunctionsLocation.Substring(0, SAM4AccFunctionsLocation.LastIndexOf("\"))
                        If nRes = 1 Then
                            ' Double quotes are stripped from the matter code so it cannot close
                            ' the quoted Matter argument early. Example: matter A"1 with handler
                            ' JS gives Matter="A1" action=NEWCHEQUEREQ ChequeType=O user=JS.
                            oProcess.StartInfo.Arguments = "Matter=""" & Replace(oMainWindow.moCurrentMatter.MatterCode, """", "") & """ action=NEWCHEQUEREQ ChequeType=O user=" & CurrentUser.msCurrentHandler
                        Else
                            oProcess.StartInfo.Arguments = "Matter=""" & Replace(oMainWindow.moCurrentMatter.MatterCode, """", "") & """ action=NEWCHEQUEREQ ChequeType=C user=" & CurrentUser.msCurrentHandler
                        End If

                        ' Any failure while building or starting the process is swallowed and
                        ' leaves bStarted False, so the wait below is skipped.
                        bStarted = oProcess.Start()
                    Catch

                    End Try
                    Try
                        If bStarted Then
                            WaitForProcessToExit.DoWaitForProcessToExit(oProcess, oOwner)
                        End If
                    Catch ex As Exception
                    End Try
                    ' Close and Dispose each have their own Try so that a failure in one still
                    ' lets the other run and sResult still gets cleared.
                    Try
                        oProcess.Close()
                    Catch
                    End Try
                    Try
                        oProcess.Dispose()
                    Catch

                    End Try
                    oProcess = Nothing
                    sResult = String.Empty
                End If
            Else
                Dim oReq As ChequeRequestWindow = New ChequeRequestWindow(True)
                oReq.Owner = oOwner
                oReq.ShowDialog()
                ' After the built-in cheque window closes, the top bar's matter selector is
                ' brought back in line with moCurrentMatter whenever the two differ. A cancelled
                ' request forces a re-selection of the selector's matter; otherwise the selector
                ' is switched to the current matter.
                If oReq.Cancelled Then
                    'refresh the debt
                    If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                        oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                    End If
                    sResult = String.Empty
                Else
                    If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                        oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = oMainWindow.moCurrentMatter.MatterCode
                    End If
                    sResult = String.Empty
                End If
            End If
        ElseIf sSystemFunction.IndexOf("sys:costingledger") = 0 Then

            ' The four ledger functions open the same DebtLedgerWindow and differ only in the
            ' action passed to its constructor.
            Dim oPostChange As New DebtLedgerWindow(DebtLedgerWindow.DebtLedgerAction.DebtLedger)
            oPostChange.Owner = oOwner
            oPostChange.ShowDialog()

            sResult = String.Empty
        ElseIf sSystemFunction.IndexOf("sys:postcosts") = 0 Then

            Dim oPostCost As New DebtLedgerWindow(DebtLedgerWindow.DebtLedgerAction.PostCost)
            oPostCost.Owner = oOwner
            oPostCost.ShowDialog()

            sResult = String.Empty
        ElseIf sSystemFunction.IndexOf("sys:postpayments") = 0 Then
            Dim oPostPayment As New DebtLedgerWindow(DebtLedgerWindow.DebtLedgerAction.PostPayment)
            oPostPayment.Owner = oOwner
            oPostPayment.ShowDialog()
            sResult = String.Empty
        ElseIf sSystemFunction.IndexOf("sys:postinterest") = 0 Then
            Dim oPostInterest As New DebtLedgerWindow(DebtLedgerWindow.DebtLedgerAction.PostInterest)
            oPostInterest.Owner = oOwner
            oPostInterest.ShowDialog()
            sResult = String.Empty
        ElseIf sSystemFunction.IndexOf("sys:runtimeslip2") = 0 Then
            ' Takes the text between the first "(" and the next ")", strips straight and curly
            ' quotes, and posts time with that text as the code argument and an empty narrative.
            ' Example: sys:runtimeslip2('F10') posts F10 against the current matter for the
            ' current handler. Without a "(" the code is empty.
            Dim sNamecode As String
            Dim sString As String

            sNamecode = String.Empty
            sString = sSystemFunction
            If sString.IndexOf("(") > -1 Then
                sString = sString.Substring(sString.IndexOf("(") + 1)
            Else
                sString = String.Empty
            End If
            If sString.IndexOf(")") > -1 Then
                sString = sString.Substring(0, sString.IndexOf(")"))
            End If
            sString = sString.Replace("'", "")
            sString = sString.Replace("""", "")
            sString = sString.Replace("‘", "")
            sString = sString.Replace("’", "")
            sString = sString.Replace("“", "")
            sString = sString.Replace("”", "")

            sNamecode = sString

            RibbonBarHome.PostTime(oOwner, "P", sNamecode, oMainWindow.moCurrentMatter.MatterCode, CurrentUser.msCurrentHandler, "")
            sResult = String.Empty

        ElseIf sSystemFunction.IndexOf("sys:timeslip2") = 0 Then

            Dim sNamecode As String
            Dim sFeeCode As String
            Dim sHandler As String
            Dim sNarrative As String
            Dim sString As String

            ' Arguments are read by comma position: the first is skipped over, the last is the fee
            ' code, the one before it is the handler, and everything between the first and the
            ' second-last comma is the narrative. Because only those commas split the text, a
            ' narrative may itself contain commas.
            sString = sSystemFunction
            If sString.IndexOf("(") > -1 Then
                sString = sString.Substring(sString.IndexOf("(") + 1)
            Else
                sString = String.Empty
            End If
            If sString.IndexOf(")") > -1 Then
                sString = sString.Substring(0, sString.IndexOf(")"))
            End If
            sString = sString.Replace("'", "")
            sString = sString.Replace("""", "")
            sString = sString.Replace("‘", "")
            sString = sString.Replace("’", "")
            sString = sString.Replace("“", "")
            sString = sString.Replace("”", "")

            sNamecode = oMainWindow.moCurrentMatter.MatterCode
            sFeeCode = String.Empty
            sHandler = CurrentUser.msCurrentHandler
            sNarrative = String.Empty

            If sString.IndexOf(",") > -1 Then
                Dim sFile As String
                sFile = sString.Substring(0, sString.IndexOf(",")).Trim()
                If Not String.IsNullOrEmpty(sFile) Then
                    If sFile.IndexOf(":") <= -1 Then
                        If Not sFile.IndexOf("current", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            sFile = sFile.Replace("'", "")
                            sFile = sFile.Replace("""", "")
                            sFile = sFile.Replace("‘", "")
                            sFile = sFile.Replace("’", "")
                            sFile = sFile.Replace("“", "")
                            sFile = sFile.Replace("”", "")
                        End If
                    End If
                End If
                ' Example: inner text current, Drafting letter, JS, F10 becomes Drafting letter,
                ' JS, F10 here. The lines below then take F10 as the fee code and JS as the
                ' handler.
                sString = sString.Substring(sString.IndexOf(",") + 1).Trim()
            End If
            If sString.IndexOf(",") > -1 Then
                sFeeCode = sString.Substring(sString.LastIndexOf(",") + 1).Trim()
                sString = sString.Substring(0, sString.LastIndexOf(",")).Trim()
            Else
                sFeeCode = sString
                sString = String.Empty
            End If
            sFeeCode = sFeeCode.Replace("'", "")
            sFeeCode = sFeeCode.Replace("""", "")
            sFeeCode = sFeeCode.Replace("‘", "")
            sFeeCode = sFeeCode.Replace("’", "")
            sFeeCode = sFeeCode.Replace("“", "")
            sFeeCode = sFeeCode.Replace("”", "")

            ' The handler is taken from the last remaining segment only when it contains neither
            ' ":" nor "current" (any case); otherwise the logged-in handler set above is kept.
            If sString.IndexOf(",") > -1 Then
                Dim sHandlerTemp As String = sString.Substring(sString.LastIndexOf(",") + 1).Trim()
                If Not String.IsNullOrEmpty(sHandlerTemp) Then
                    If sHandlerTemp.IndexOf(":") <= -1 Then
                        If Not sHandlerTemp.IndexOf("current", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            sHandler = sHandlerTemp
                        End If
                    End If
                End If
                sHandler = sHandler.Replace("'", "")
                sHandler = sHandler.Replace("""", "")
                sHandler = sHandler.Replace("‘", "")
                sHandler = sHandler.Replace("’", "")
                sHandler = sHandler.Replace("“", "")
                sHandler = sHandler.Replace("”", "")
            End If

            ' The narrative is cut from the raw function text rather than the quote-stripped copy,
            ' so apostrophes inside it survive. It takes everything after the first comma and then
            ' drops the last two comma segments (handler and fee code, with the closing bracket).
            sString = sSystemFunction
            If sString.IndexOf(",") > -1 Then
                sString = sString.Substring(sString.IndexOf(",") + 1).Trim()
            End If
            If sString.IndexOf(",") > -1 Then
                sString = sString.Substring(0, sString.LastIndexOf(",")).Trim()
            End If
            If sString.IndexOf(",") > -1 Then
                sString = sString.Substring(0, sString.LastIndexOf(",")).Trim()
            End If

            ' Curly quotes are turned into straight ones so the trimming below treats both kinds
            ' alike. Up to two quote characters are removed from each end, then doubled quotes are
            ' collapsed. Example: 'It''s done' becomes It's done.
            sString = sString.Replace("‘", "'")
            sString = sString.Replace("’", "'")
            sString = sString.Replace("“", """")
            sString = sString.Replace("”", """")
            If Not String.IsNullOrEmpty(sString) Then
                If sString.Substring(0, 1) = "'" Or sString.Substring(0, 1) = """" Then
                    sString = sString.Substring(1, sString.Length - 1)
                End If
            End If
            If Not String.IsNullOrEmpty(sString) Then
                If sString.Substring(0, 1) = "'" Or sString.Substring(0, 1) = """" Then
                    sString = sString.Substring(1, sString.Length - 1)
                End If
            End If
            If Not String.IsNullOrEmpty(sString) Then
                If sString.Substring(sString.Length - 1, 1) = "'" Or sString.Substring(sString.Length - 1, 1) = """" Then
                    sString = sString.Substring(0, sString.Length - 1)
                End If
            End If
            If Not String.IsNullOrEmpty(sString) Then
                If sString.Substring(sString.Length - 1, 1) = "'" Or sString.Substring(sString.Length - 1, 1) = """" Then
                    sString = sString.Substring(0, sString.Length - 1)
                End If
            End If
            sString = sString.Replace("''", "'")
            sString = sString.Replace("""""", """")

            sNarrative = sString

            RibbonBarHome.PostTime(oOwner, "P", sFeeCode, oMainWindow.moCurrentMatter.MatterCode, sHandler, sNarrative)
            sResult = String.Empty

        ElseIf sSystemFunction.IndexOf("sys:aupdatearr") = 0 Or sSystemFunction.IndexOf("sys:bupdatearr") = 0 Then
            Dim sArrangement As String, sClientMatter As String
            Dim sString As String

            sString = sSystemFunction
            If sString.IndexOf("(") > -1 Then
                sString = sString.Substring(sString.IndexOf("(") + 1)
            Else
                sString = String.Empty
            End If
            If sString.IndexOf(")") > -1 Then
                sString = sString.Substring(0, sString.IndexOf(")"))
            End If
            sString = sString.Replace("'", "")
            sString = sString.Replace("""", "")
            sString = sString.Replace("‘", "")
            sString = sString.Replace("’", "")
            sString = sString.Replace("“", "")
            sString = sString.Replace("”", "")

            If sString.IndexOf(",") < 0 Then
                sArrangement = sString.Trim()
                sString = String.Empty
            Else
                sArrangement = sString.Substring(0, sString.IndexOf(",")).Trim()
                sString = sString.Substring(sString.IndexOf(",") + 1).Trim()
            End If
            If sString.IndexOf(",") < 0 Then
                sClientMatter = sString.Trim()
            Else
                sClientMatter = sString.Substring(0, sString.IndexOf(",")).Trim()
            End If
            If sClientMatter.IndexOf(":") > -1 Then
                sClientMatter = oMainWindow.moCurrentMatter.ClientCode
            End If
            If sClientMatter.IndexOf("current", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                sClientMatter = oMainWindow.moCurrentMatter.ClientCode
            End If
            If oMainWindow.moCurrentMatter.ClientCode.ToLower = sClientMatter.ToLower Then
                Dim oParam1 As OleDb.OleDbParameter, oParam2 As OleDb.OleDbParameter, oParam3 As OleDb.OleDbParameter, oParamArr(2) As OleDb.OleDbParameter
                oParam1 = New OleDb.OleDbParameter("@NewArrangement", OleDb.OleDbType.Char, 3)
                oParam1.Value = sArrangement
                oParam2 = New OleDb.OleDbParameter("@MatterCode", OleDb.OleDbType.VarChar, 20)
                oParam2.Value = oMainWindow.moCurrentMatter.MatterCode
                oParam3 = New OleDb.OleDbParameter("@ResetCollectingBalance", OleDb.OleDbType.Boolean)
                ' The fifth character distinguishes the two functions: sys:aupdatearr keeps the
                ' collecting balance (False), while sys:bupdatearr resets it (True).
                If sSystemFunction.Substring(4, 1) = "a" Then
                    oParam3.Value = False
                Else
                    oParam3.Value = True
                End If
                ' OleDb binds by position, so the array order of matter code, new arrangement and
                ' reset flag must follow the placeholders in UpdateMatterChargeArrangement.
                oParamArr(0) = oParam2
                oParamArr(1) = oParam1
                oParamArr(2) = oParam3
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateMatterChargeArrangement"), oParamArr, True)
            End If
            sResult = String.Empty
        ElseIf sSystemFunction.IndexOf("sys:playmacro") > -1 Then
            sResult = String.Empty
        End If
    End Sub

    Friend Shared Sub EditClientContact(ByVal oOwner As Window, ByVal ContactCode As String, ByVal OtherContactDetailsInitials As String, ByVal OtherContactDetailsFullName As String, _
                                 ByVal OtherContactDetailsHomePhone As String, ByVal OtherContactDetailsFWorkPhone As String, ByVal OtherContactDetailsMobile As String, _
                                 ByVal OtherContactDetailsFirstName As String, ByVal OtherContactDetailsSurname As String, ByVal OtherContactDetailsSalutation As String, _
                                 ByVal OtherContactDetailsPPSNumber As String, ByVal OtherContactDetailsTitle As String, ByVal OtherContactDetailsAddress As String, ByVal OtherContactDetailsEamilAddress As String, _
                                 ByVal OtherContactDetailsDOB As String, ByVal OtherContactDetailsMarriageDate As String, ByVal OtherContactDetailsOccupation As String, _
                                 ByVal OtherContactDetailsDateofDeath As String, ByVal OtherContactDetailsMaritalStatus As String, ByVal OtherContactDetailsFaxNumber As String, _
                                 ByVal OtherContactDetailsPostalCode As String, ByVal OtherContactDetailsCounty As String, ByVal OtherContactDetailsClientNumber As String)
        ' Opens the contact maintenance window for the contact code and the client number
        ' converted to Integer, owned by oOwner.
        Dim oMaintain As MaintainContactOtherContactWindow = Nothing
        Try
            ' A client number that is not numeric makes CType throw. The exception is logged
            ' and no window is shown.
            oMaintain = New MaintainContactOtherContactWindow(ContactCode, CType(OtherContactDetailsClientNumber, Integer))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        If oMaintain IsNot Nothing Then
            oMaintain.Owner = oOwner
            oMaintain.ShowDialog()
        End If
    End Sub
    Friend Shared Sub MaintainClientContacts(ByVal oOwner As Window)
        Dim oContacts As ClientContactWindow
        oContacts = New ClientContactWindow(String.Empty)
        ' The window is told by tab name to open on its client contacts page.
        oContacts.GoToTab = "Client Contacts"
        oContacts.Owner = oOwner
        oContacts.ShowDialog()
    End Sub
    Friend Shared Sub MaintainPopupParagraphs(ByVal oOwner As Window)
        Dim oMaintain As MaintainDocumentParagraphWindow
        oMaintain = New MaintainDocumentParagraphWindow
        oMaintain.Owner = oOwner
        oMaintain.ShowDialog()
    End Sub

    ''' <summary>
    ''' Gets an instance of a COM object - if type name is supplied, tries to get the actively running component, tries to open the exe, creates a new instance (and starts the app)
    ''' </summary>
    ''' <param name="sTypeName">e.g. Word.Application</param>
    <DebuggerHidden> _
    Public Shared Function GetOrCreateCOMObject(ByVal sTypeName As String) As Object
        ' Tries progressively stronger ways to get the object: attach to a running instance first,
        ' so a second copy of the application is not started, and only then create a new one.
        ' Every failure is swallowed; Nothing comes back only when all three attempts fail.
        ' DebuggerHidden keeps the debugger from stopping inside these expected exceptions.
        Dim oComObject As Object = Nothing

        Try
            oComObject = Marshal.GetActiveObject(sTypeName)
        Catch
            'Can complain for XP but work for Win 7!
        End Try

        If oComObject IsNot Nothing Then
            Return oComObject
        End If

        Try
            oComObject = GetObject(, sTypeName) 'this doesn't start the app if not running
        Catch
            'Can complain for XP but work for Win 7!
        End Try

        If oComObject IsNot Nothing Then
            Return oComObject
        End If

        'Can complain for XP but work for Win 7!
        Try
            ' Last resort: CreateObject starts a new instance of the server application when the
            ' class can be created.
            oComObject = CreateObject(sTypeName)
        Catch
        End Try

        Return oComObject
    End Function
    ''' <summary>
    ''' Same lookup as GetOrCreateCOMObject without the CreateObject step, so it returns Nothing
    ''' instead of starting the application when no instance is running.
    ''' </summary>
    <DebuggerHidden> _
    Private Shared Function GetCOMObject(ByVal sTypeName As String) As Object
        Dim oComObject As Object = Nothing

        Try
            oComObject = Marshal.GetActiveObject(sTypeName)
        Catch
            'Can complain for XP but work for Win 7!
        End Try

        If oComObject IsNot Nothing Then
            Return oComObject
        End If

        Try
            oComObject = GetObject(, sTypeName) 'this doesn't start the app if not running
        Catch
            'Can complain for XP but work for Win 7!
        End Try

        Return oComObject
    End Function
    ''' <summary>
    ''' Launches sFile against the current matter with recalculation and bring-to-front both off.
    ''' </summary>
    Shared Sub LaunchDocument(ByVal sFile As String, ByVal oOwner As Window)
        Dim sMatter As String
        sMatter = oMainWindow.moCurrentMatter.MatterCode
        LaunchDocument(sFile, sMatter, oOwner, False, False)
    End Sub
    Shared Sub LaunchPrecedent(ByVal sFile As String)
        Dim sUser As String

        sUser = String.Empty 'always call with knowledge it is a precedent - sets it to read only etc.
        ' An empty user name is passed through to OpenPrecedent.
        Precedent.OpenPrecedent(sUser, sFile)
    End Sub
    ''' <summary>
    ''' Keeps the caller's recalculation flag and turns bring-to-front off.
    ''' </summary>
    Shared Sub LaunchDocument(ByVal sFile As String, ByVal sDocMatter As String, ByVal oOwner As Window, ByVal bRecalculate As Boolean)
        LaunchDocument(sFile, sDocMatter, oOwner, bRecalculate, False)
    End Sub
    Shared Sub LaunchDocument(ByVal sFile As String, ByVal sDocMatter As String, ByVal nTrackReference As Integer, ByVal nCurrentVersion As Integer, ByVal oOwner As Window, ByVal bRecalculate As Boolean, ByVal bBringToFore As Boolean)
        'locate file (will move if req'd)
        'log associated events from template under new doc number
        'send email if required
        'launch doc
        Dim bPerformReviewCheckouts As Boolean = False

        ' Checkouts are reviewed only when no launch is queued: on the very first call, when the
        ' list is created, or whenever the list has emptied.
        If moLaunchThreads Is Nothing Then
            moLaunchThreads = New List(Of KHLaunchThread)
            bPerformReviewCheckouts = True
        End If
        If moLaunchThreads.Count = 0 Then bPerformReviewCheckouts = True
        If bPerformReviewCheckouts Then
            KHNetworkSecurity.NetworkSecurity.ReviewCheckouts(CurrentUser.msCurrentHandler)
        End If

        Dim sOldFilePath As String
        sOldFilePath = sFile
        ' FileCheckout returns the path to open, which can differ from the one given; the original
        ' is kept in sOldFilePath for the launch thread. An empty result means no checkout, so the
        ' finish time is stamped and nothing is launched.
        sFile = KHNetworkSecurity.NetworkSecurity.FileCheckout(sFile, oOwner, CurrentUser.msCurrentHandler, nTrackReference, nCurrentVersion)
        If String.IsNullOrEmpty(sFile) Then
            dGenerateOrLaunchFinished = Date.Now
            Exit Sub
        End If

        ' A file whose checked-out path already has a queued launch thread is not queued again.
        If moLaunchThreads IsNot Nothing Then
            For Each oLThread As KHLaunchThread In moLaunchThreads
                If oLThread.sFile = sFile Then
                    Exit Sub
                End If
            Next
        End If
        ' The lambda captures the argument values, so the thread works with the checked-out path
        ' and the original path as they stood at this point.
        Dim oThread As New Thread(Sub() LaunchDocumentThread(sFile, sDocMatter, oOwner, nTrackReference, nCurrentVersion, sOldFilePath, bRecalculate, bBringToFore))
        Dim oKHLaunchThread As New KHLaunchThread
        oKHLaunchThread.oThread = oThread
        oKHLaunchThread.sFile = sFile

        ' The apartment state can only be set before the thread starts; STA is the model COM
        ' automation from this thread relies on.
        oThread.SetApartmentState(ApartmentState.STA)
        moLaunchThreads.Add(oKHLaunchThread)
        ' The thread is only added to the list here; Start is left to StartNextLaunchThread.
        StartNextLaunchThread()
    End Sub
    Shared Sub LaunchDocument(ByVal sFile As String, ByVal sDocMatter As String, ByVal nTrackReference As Integer, ByVal oOwner As Window, ByVal bRecalculate As Boolean, ByVal bBringToFore As Boolean)
        ' Passes 0 as the current version to the full overload.
        LaunchDocument(sFile, sDocMatter, nTrackReference, 0, oOwner, bRecalculate, bBringToFore)
    End Sub
End Class
