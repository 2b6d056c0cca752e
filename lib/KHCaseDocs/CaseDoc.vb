Imports ComponentLogon
Imports EvlavelData
Imports KHNetworkSecurity
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' The document open in an Office add-in's host (moWordApp or moPowerPointApp) as a document in Case.
''' <para>A document in Case carries the custom document properties EvlavelTrackReference,
''' EvlavelMatterReference and EvlavelVersionNumber, as the program writes them when it files a
''' document, and has its [dbo].[DiaryAttachments] row, whose FILEPATH is the stored copy
''' (KHNetworkSecurity reaches it by the track reference).</para>
''' <para>A document that is not in Case yet is filed as the program captures documents: the user
''' names the case, the action code and the document name, ky_NETSPInsertCapturedDocuments makes the
''' action and its attachment row, and the document is saved as the stored copy in the case's folder.</para>
''' <para>Failures are written to %TEMP%\KHCaseWordLog.txt, which the Word add-in clears at start-up.</para>
''' </summary>
Public Class CaseDoc

    ''' <summary>What FindInCase found; the PowerPoint add-in reads the same codes under its own names.</summary>
    Public Enum FindInCaseReturnCodes
        iRetNoError = 0
        iRetNotFound = 1
        ''' <summary>The host is no application the library works with, or the document lives on the web.</summary>
        iRetCloudNotSupported = 2
        iRetNoDocument = 3
        iRetError = 4
        Success = iRetNoError
        DocNotInCase = iRetNotFound
        NoBookmarkSupport = iRetCloudNotSupported
    End Enum

    ' What SaveToCase and SaveAsVersion return; sKHDErrorString says why when it is not 0.
    Private Const iSaveNoError As Integer = 0
    Private Const iSaveNoDocument As Integer = 1
    Private Const iSaveNotFiled As Integer = 2
    Private Const iSaveFailed As Integer = 3

    Private Const TrackReferenceProperty As String = "EvlavelTrackReference"
    Private Const MatterReferenceProperty As String = "EvlavelMatterReference"
    Private Const VersionNumberProperty As String = "EvlavelVersionNumber"
    ''' <summary>The place of the track reference in a new document's path until the database gives it.</summary>
    Private Const NewTrackReference As String = "___NTR___"
    Private Const LogFileName As String = "KHCaseWordLog.txt"

    Public moWordApp As Word.Application
    Public moPowerPointApp As Microsoft.Office.Interop.PowerPoint.Application
    ''' <summary>Why the last save failed; the caller shows it and clears it.</summary>
    Public sKHDErrorString As String = String.Empty

    Private Shared msCaseLabel As String

#Region "Database"

    ''' <summary>
    ''' The firm's word for a case (setting CaseLabel), read once; "Case" when it is not set or the
    ''' database cannot be read.
    ''' </summary>
    Public Shared ReadOnly Property CaseLabel As String
        Get
            If String.IsNullOrEmpty(msCaseLabel) Then
                msCaseLabel = "Case"
                Try
                    Using oData As New KHData
                        Dim oTable As DataTable = oData.FillDataTable("[dbo].[ky_NETGetSettings]", {New OleDbParameter("@keyname", "CaseLabel")}, False)
                        If oTable.Rows.Count > 0 AndAlso oTable.Rows(0)("KeyValue").ToString.Trim <> "" Then msCaseLabel = oTable.Rows(0)("KeyValue").ToString.Trim
                    End Using
                Catch
                End Try
            End If
            Return msCaseLabel
        End Get
    End Property

    ''' <summary>
    ''' True when the Case database can be worked with: it can be reached and a handler is linked to
    ''' the Windows user (the handler files the documents). Every command asks first.
    ''' </summary>
    Public Shared ReadOnly Property IsDBCompatible As Boolean
        Get
            If LogonHandler.LogonToEvlavel("KHCaseDocs") Then Return True
            Log("The Case database cannot be reached, or no handler is linked to the Windows user " & Environment.UserName & ".")
            Return False
        End Get
    End Property

    ''' <summary>The case code and action that hold the document (GetDocumentContext); Nothing when it is not in Case.</summary>
    Private Shared Function DocumentContext(ByVal nTrackReference As Integer) As DataRow
        Using oData As New KHData
            Dim oTable As DataTable = oData.FillDataTableWithoutTransaction("GetDocumentContext", New OleDbParameter("@TrackReference", nTrackReference))
            If oTable.Rows.Count = 0 Then Return Nothing
            Return oTable.Rows(0)
        End Using
    End Function

    Private Shared Sub Log(ByVal sText As String)
        Try
            File.AppendAllText(Path.GetTempPath & LogFileName, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sText & Environment.NewLine)
        Catch
        End Try
    End Sub

#End Region

#Region "The document"

    ''' <summary>Word's active document or PowerPoint's active presentation; Nothing when none is open.</summary>
    Private Function ActiveDocument() As Object
        Try
            If moWordApp IsNot Nothing Then Return moWordApp.ActiveDocument
            If moPowerPointApp IsNot Nothing Then Return moPowerPointApp.ActivePresentation
        Catch
        End Try
        Return Nothing
    End Function

    Private Function ActiveWordDocument() As Word.Document
        Try
            If moWordApp IsNot Nothing Then Return moWordApp.ActiveDocument
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>A custom document property's value; empty when the document has none of that name.</summary>
    Private Shared Function GetProperty(ByVal oDoc As Object, ByVal sName As String) As String
        Try
            Return CStr(oDoc.CustomDocumentProperties.Item(sName).Value)
        Catch
            Return String.Empty
        End Try
    End Function

    Private Shared Sub SetProperty(ByVal oDoc As Object, ByVal sName As String, ByVal sValue As String)
        Dim oProperties As Object = oDoc.CustomDocumentProperties
        Try
            oProperties.Item(sName).Value = sValue
        Catch
            oProperties.Add(sName, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sValue)
        End Try
    End Sub

    ''' <summary>The document's track reference; 0 when it was never filed in Case.</summary>
    Private Shared Function TrackReference(ByVal oDoc As Object) As Integer
        Dim nTrackReference As Integer
        Integer.TryParse(GetProperty(oDoc, TrackReferenceProperty), nTrackReference)
        Return nTrackReference
    End Function

#End Region

#Region "Commands"

    ''' <summary>
    ''' Saves the document into Case: a document in Case is saved over its stored copy; one that is
    ''' not is filed as a new document (see the class notes). 0 when it worked or the user cancelled.
    ''' </summary>
    Public Function SaveToCase() As Integer
        Return Save(False)
    End Function

    ''' <summary>
    ''' Saves the document into Case as its next version: the stored copy is kept as a version
    ''' (name_Vn) and EvlavelVersionNumber goes up by one. A document not in Case is filed as new.
    ''' </summary>
    Public Function SaveAsVersion() As Integer
        Return Save(True)
    End Function

    Private Function Save(ByVal bNewVersion As Boolean) As Integer
        sKHDErrorString = String.Empty
        Dim oDoc As Object = ActiveDocument()
        If oDoc Is Nothing Then
            sKHDErrorString = "No document is open."
            Return iSaveNoDocument
        End If
        Try
            Dim nTrackReference As Integer = TrackReference(oDoc)
            Dim sStored As String = String.Empty
            If nTrackReference <> 0 Then
                Try
                    sStored = NetworkSecurity.DocumentPath(nTrackReference, 0)
                Catch ex As FileNotFoundException
                    ' Its attachment row is gone, so it is filed again as a new document.
                    nTrackReference = 0
                End Try
            End If
            If nTrackReference = 0 Then Return SaveAsNewDocument(oDoc)

            Dim sFile As String = CStr(oDoc.FullName)
            Dim bIsStoredCopy As Boolean = String.Equals(sFile, sStored, StringComparison.OrdinalIgnoreCase)
            If bNewVersion Then
                Dim nVersion As Integer
                Integer.TryParse(GetProperty(oDoc, VersionNumberProperty), nVersion)
                SetProperty(oDoc, VersionNumberProperty, (Math.Max(nVersion, 1) + 1).ToString)
                ' The stored copy is kept as a version before the document is saved over it.
                If bIsStoredCopy Then NetworkSecurity.FileSaveNewVersion(nTrackReference, sStored, sStored, LogonHandler.sHandler, String.Empty)
                oDoc.Save()
                If Not bIsStoredCopy Then NetworkSecurity.FileSaveNewVersion(nTrackReference, sFile, sStored, LogonHandler.sHandler, String.Empty)
            Else
                oDoc.Save()
                If Not bIsStoredCopy Then
                    Dim bCopied As Boolean
                    Dim oError As Exception = Nothing
                    NetworkSecurity.FileCopy(sFile, nTrackReference, 0, bCopied, oError)
                    If Not bCopied Then Throw oError
                End If
            End If
            NetworkSecurity.UpdateMetaData(nTrackReference, 0)
            Return iSaveNoError
        Catch ex As Exception
            sKHDErrorString = ex.Message
            Log("Save to Case: " & ex.ToString)
            Return iSaveFailed
        End Try
    End Function

    ''' <summary>Files a document that is not in Case yet; see the class notes.</summary>
    Private Function SaveAsNewDocument(ByVal oDoc As Object) As Integer
        Dim sFile As String = CStr(oDoc.FullName)
        Dim sExtension As String = Path.GetExtension(sFile)
        If sExtension = "" Then sExtension = If(moWordApp IsNot Nothing, ".docx", ".pptx")

        Dim sMatter As String = InputBox("The " & CaseLabel & " code to save this document to:", "Save to " & CaseLabel).Trim
        If sMatter = "" Then Return iSaveNoError
        Dim sActionCode As String = InputBox("The action code of the new action that holds the document:", "Save to " & CaseLabel).Trim
        If sActionCode = "" Then Return iSaveNoError
        Dim sName As String = InputBox("The document's name:", "Save to " & CaseLabel, Path.GetFileNameWithoutExtension(sFile)).Trim
        If sName = "" Then Return iSaveNoError
        For Each cBad As Char In "\/:*?""<>|"
            sName = sName.Replace(cBad, "_"c)
        Next

        Dim nTrackReference As Integer
        Dim sPath As String
        Using oData As New KHData
            If oData.ExecuteScalar("ky_NETSPValidateEnteredCase", {New OleDbParameter("@MatterCode", sMatter)}, True).ToString = "0" Then
                sKHDErrorString = "There is no " & CaseLabel & " " & sMatter & "."
                Return iSaveNotFiled
            End If
            If oData.ExecuteScalar("ky_NETSPValidateEnteredActionCode", {New OleDbParameter("@ActionCode", sActionCode)}, True).ToString = "0" Then
                sKHDErrorString = "There is no action code " & sActionCode & "."
                Return iSaveNotFiled
            End If

            Dim sNamingMethod As String = oData.DocumentNamingMethod()
            Dim sFolder As String = CaseFolder(oData, sMatter, sNamingMethod)
            If sFolder = "" Then
                sKHDErrorString = "The " & CaseLabel & " " & sMatter & " has no document folder."
                Return iSaveNotFiled
            End If
            sPath = sFolder & "\" & If(sNamingMethod = "T", "", sName & "_") & NewTrackReference & sExtension

            ' The same order as the program's capture: the procedure binds its parameters by position.
            Dim sNow As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:yyyyMMdd hh:mm:ss tt}", Date.UtcNow)
            Dim oTrackReference As New OleDbParameter("TrackRefNo", 0) With {.Direction = ParameterDirection.Output, .Size = 50}
            Dim oActionID As New OleDbParameter("RETURNACTIONID", 0) With {.Direction = ParameterDirection.Output, .Size = 50}
            Dim aParams() As OleDbParameter = {
                New OleDbParameter("@ActionID", 0), oTrackReference,
                New OleDbParameter("@MatterCode", sMatter), New OleDbParameter("@HandlerCode", LogonHandler.sHandler),
                New OleDbParameter("@ActionCode", sActionCode), New OleDbParameter("@Description", sName),
                New OleDbParameter("@DocumentName", sName), New OleDbParameter("@DocumentPath", sPath),
                New OleDbParameter("@DocumentExtn", sExtension.TrimStart("."c)), New OleDbParameter("@DocumentClass", String.Empty),
                New OleDbParameter("@AssignDate", sNow), New OleDbParameter("@FileModifyDate", sNow),
                New OleDbParameter("@FileLastAccessedDate", sNow), New OleDbParameter("@SetAsComplete", 0),
                New OleDbParameter("@SetDelType", "Created"), New OleDbParameter("@DueDate", sNow),
                New OleDbParameter("@WorkProcess", 0), New OleDbParameter("@DocumentText", String.Empty), oActionID}
            oData.ExecuteNonQuery("[dbo].[ky_NETSPInsertCapturedDocuments]", aParams, True)
            nTrackReference = Convert.ToInt32(oTrackReference.Value)
        End Using

        Try
            sPath = sPath.Replace(NewTrackReference, nTrackReference.ToString)
            SetProperty(oDoc, TrackReferenceProperty, nTrackReference.ToString)
            SetProperty(oDoc, MatterReferenceProperty, sMatter)
            SetProperty(oDoc, VersionNumberProperty, "1")
            oDoc.SaveAs(sPath)
            NetworkSecurity.UpdateMetaData(nTrackReference, 0)
        Catch ex As Exception
            sKHDErrorString = "The document has track reference " & nTrackReference & " but could not be saved to " & sPath & ": " & ex.Message
            Log("Save to Case: " & ex.ToString)
            Return iSaveFailed
        End Try
        Return iSaveNoError
    End Function

    ''' <summary>
    ''' The folder of a case's documents (ky_NETGetCaseFolders), made when it is missing: by date
    ''' (storage method D) under the document store, else the case's own folder. Empty when there is none.
    ''' </summary>
    Private Shared Function CaseFolder(ByVal oData As KHData, ByVal sMatter As String, ByVal sNamingMethod As String) As String
        Dim oTable As DataTable = oData.FillDataSet("ky_NETGetCaseFolders", {New OleDbParameter("@matter", sMatter), New OleDbParameter("@documentnamingmethod", If(sNamingMethod = "", "D", sNamingMethod))}, True).Tables(0)
        If oTable.Rows.Count = 0 Then Return String.Empty
        Dim oRow As DataRow = oTable.Rows(0)
        Dim sFolder As String
        If oRow("StorageMethod").ToString.ToUpper = "D" Then
            sFolder = oRow("UNCSCWPFolder").ToString & "\" & Today.Year.ToString & Today.Month.ToString
        Else
            sFolder = oRow("UNCDocumentFolder").ToString
            If sFolder = "" Then sFolder = oRow("DocumentFolder").ToString
        End If
        If sFolder <> "" AndAlso Not NetworkSecurity.DirectoryExists(sFolder) Then NetworkSecurity.DirectoryCreate(sFolder)
        Return sFolder
    End Function

    ''' <summary>
    ''' Looks the document up in Case and tells the user which case and action hold it. Nothing is
    ''' shown for the other codes; the caller tells the user.
    ''' </summary>
    Public Function FindInCase() As FindInCaseReturnCodes
        If moWordApp Is Nothing AndAlso moPowerPointApp Is Nothing Then Return FindInCaseReturnCodes.iRetCloudNotSupported
        Dim oDoc As Object = ActiveDocument()
        If oDoc Is Nothing Then Return FindInCaseReturnCodes.iRetNoDocument
        If CStr(oDoc.FullName).StartsWith("http", StringComparison.OrdinalIgnoreCase) Then Return FindInCaseReturnCodes.iRetCloudNotSupported
        Dim nTrackReference As Integer = TrackReference(oDoc)
        If nTrackReference = 0 Then Return FindInCaseReturnCodes.iRetNotFound
        Try
            Dim oRow As DataRow = DocumentContext(nTrackReference)
            If oRow Is Nothing Then Return FindInCaseReturnCodes.iRetNotFound
            MsgBox("This document is in " & CaseLabel & " " & oRow("MatterCode").ToString.Trim & ", action " & oRow("ActionID").ToString & " (track reference " & nTrackReference & ").",
                   MsgBoxStyle.Information, "Find in " & CaseLabel)
            Return FindInCaseReturnCodes.iRetNoError
        Catch ex As Exception
            Log("Find in Case: " & ex.ToString)
            Return FindInCaseReturnCodes.iRetError
        End Try
    End Function

    ''' <summary>Shows where the document stands in Case: track reference, case, action, version and stored copy.</summary>
    Public Sub ShowDocInfo()
        Dim oDoc As Object = ActiveDocument()
        If oDoc Is Nothing Then Exit Sub
        Dim nTrackReference As Integer = TrackReference(oDoc)
        Dim sInfo As String = "This document has not been saved to " & CaseLabel & "."
        Try
            Dim oRow As DataRow = If(nTrackReference = 0, Nothing, DocumentContext(nTrackReference))
            If oRow IsNot Nothing Then
                sInfo = "Track reference: " & nTrackReference & vbCrLf &
                        CaseLabel & ": " & oRow("MatterCode").ToString.Trim & vbCrLf &
                        "Action: " & oRow("ActionID").ToString & vbCrLf &
                        "Version: " & GetProperty(oDoc, VersionNumberProperty) & vbCrLf &
                        "Stored at: " & NetworkSecurity.DocumentPath(nTrackReference, 0)
            End If
        Catch ex As Exception
            Log("Document information: " & ex.ToString)
            sInfo = "The document's information cannot be read from " & CaseLabel & ": " & ex.Message
        End Try
        MsgBox(sInfo, MsgBoxStyle.Information, "Document Information")
    End Sub

    ''' <summary>
    ''' Puts the document's track reference (and with bWithVersion "/" and its version number) at the
    ''' Word selection as DOCPROPERTY fields, which UpdateDocFields keeps up to date.
    ''' </summary>
    Public Sub DocumentVersionInfo(ByVal bWithVersion As Boolean)
        Dim oDoc As Word.Document = ActiveWordDocument()
        If oDoc Is Nothing Then Exit Sub
        If TrackReference(oDoc) = 0 Then
            MsgBox("Save this document to " & CaseLabel & " first: it has no track reference yet.", MsgBoxStyle.Information, "Insert Track Reference")
            Exit Sub
        End If
        Dim oSelection As Word.Selection = moWordApp.Selection
        oSelection.Fields.Add(oSelection.Range, Word.WdFieldType.wdFieldDocProperty, TrackReferenceProperty, False)
        If bWithVersion Then
            oSelection.TypeText("/")
            oSelection.Fields.Add(oSelection.Range, Word.WdFieldType.wdFieldDocProperty, VersionNumberProperty, False)
        End If
    End Sub

    ''' <summary>Updates the fields of every story of the Word document (main text, headers, footers, ...).</summary>
    Public Sub UpdateDocFields()
        Dim oDoc As Word.Document = ActiveWordDocument()
        If oDoc Is Nothing Then Exit Sub
        Try
            For Each oRange As Word.Range In oDoc.StoryRanges
                oRange.Fields.Update()
                Do While oRange.NextStoryRange IsNot Nothing
                    oRange = oRange.NextStoryRange
                    oRange.Fields.Update()
                Loop
            Next
        Catch ex As Exception
            Log("Update fields: " & ex.ToString)
        End Try
    End Sub

#End Region

End Class
