Imports System.Windows
Imports KHSkins

''' <summary>
''' Shared helpers for pasting copied documents into case actions, copying an attachment into the
''' document store and editing document properties; every member is Shared, so all windows see the
''' same field values.
''' </summary>
Public Class CACommon

	Public Shared dtCaseAssociateContacts As DataTable = Nothing
	Public Shared dtCaseAssociateContactsPro As DataTable = Nothing
	Public Shared _NextActionXML As DataTable = Nothing
	Public Shared _DebtDetails As DataTable = Nothing
	''' <summary>
	''' Non-null means a case document row was copied inside the application; PasteTooltip uses it
	''' to pick its message when the clipboard holds no Explorer files.
	''' </summary>
	Public Shared dtAttachment As DataRow = Nothing
	Public Shared dtCaseAttchment As DataTable = Nothing
	Public Shared _CopyOrCut As String = ""

	Public Shared dtRevenuedebt As New DataTable
	Public Shared revenueRecordID As Integer = 0

	''' <summary>
	''' Callers read the table through this property; the Private setter can only be used from
	''' inside CACommon.
	''' </summary>
	Public Shared Property NextActionXML() As DataTable
		Get
			Return _NextActionXML
		End Get
		Private Set(ByVal value As DataTable)
			_NextActionXML = value
		End Set
	End Property

	''' <summary>
	''' Explorer files on the clipboard take priority over a copied case document; if neither is
	''' present, or the clipboard throws, the nothing-copied text is returned.
	''' </summary>
	Public Shared Function PasteTooltip()
		Try
			If Clipboard.GetDataObject IsNot Nothing AndAlso _
			Clipboard.GetDataObject().GetDataPresent(DataFormats.FileDrop) = True Then
				Return ResCode.GetResourceString("PasteExplorerDocument")
			ElseIf dtAttachment IsNot Nothing Then
				Return ResCode.GetResourceString("PasteCaseDocument", Globals.CaseLabel)
			End If

		Catch
		End Try


		Return ResCode.GetResourceString("PasteNothingCopied")
	End Function

	''' <summary>
	''' Copies the document or folder described by row into case sMatter as a new attachment of
	''' action actionid and returns the new track reference; every failure path returns False, which
	''' converts to 0 for this Integer function.
	''' </summary>
	Public Shared Function SaveAttachment(ByVal row As DataRow, ByVal sMatter As String, ByVal actionid As Integer, ByVal o_ME As Window) As Integer

		Dim bReadonlyWhenComplete As Boolean = False


		'setting to make file readonly will be stored in the xml file
		Dim params() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@ACTIONID", actionid)}


		Dim dt As DataTable = Nothing
		Try
			' The action's diary row is fetched only to read STATUS; a failed query leaves dt as
			' Nothing and bReadonlyWhenComplete False.
			dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), params)
		Catch ex As Exception
		End Try


		If dt IsNot Nothing Then
			If dt.Rows IsNot Nothing AndAlso dt.Rows.Count > 0 Then

				Try
					' A missing column or an unconvertible STATUS is swallowed and leaves
					' bReadonlyWhenComplete False.
					If dt.Rows(0).Item("STATUS") = 1 Then
						'Case Complete 

						'return setting that makes document readonly when case completed from xml file
						bReadonlyWhenComplete = CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)

					End If
				Catch

				End Try

			End If

			Try
				dt.Dispose()
			Catch
			End Try

			dt = Nothing
		End If

		' The new track reference comes from the database and passes through String and Int64
		' before narrowing to Integer, so a value above Integer.MaxValue throws and lands in the
		' Catch below.
		Try

			'kh_action_diary_attachments
			Dim nTrackReference As Integer = CInt(Convert.ToInt64(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString))

			Dim oDocumentItem As New NSDocItem


			oDocumentItem.TrackReference = nTrackReference

			oDocumentItem.FilePath = row.Item("FILEPATH").ToString.Trim
			oDocumentItem.Type = System.IO.Path.GetExtension(oDocumentItem.FilePath).TrimStart("."c)
			oDocumentItem.IMDocID = ""
			oDocumentItem.DocumentName = row.Item("DOCUMENT").ToString


			' Folder rows skip the existence check; for documents the lookup uses the source row's
			' TRACKREFERENCE, not the new nTrackReference.
			If row.Item("TYPE").ToString <> "FOL" AndAlso Not KHNetworkSecurity.NetworkSecurity.FileExists(CType(row.Item("TRACKREFERENCE"), Integer), 0, oDocumentItem.FilePath) Then

				Dim oButtons As New List(Of String)
				oButtons.Add(KHSkin.GetResourceString("OkButton"))
				Globals.ShowMessage(o_ME, ResCode.GetResourceString("AttachmentNotFound", oDocumentItem.FilePath), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, oButtons, Nothing, 1)
				Return False
			End If

			' The temp root and its MoveActionTemp subfolder are created on demand, then the
			' subfolder is emptied so the copy below is the only file staged there; a clearing
			' failure is ignored.
			If Not KHNetworkSecurity.NetworkSecurity.DirectoryExists(Globals.EvlavelTempFolderPath) Then
				KHNetworkSecurity.NetworkSecurity.DirectoryCreate(Globals.EvlavelTempFolderPath)
			End If

			If Not KHNetworkSecurity.NetworkSecurity.DirectoryExists(System.IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp")) Then
				KHNetworkSecurity.NetworkSecurity.DirectoryCreate(System.IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"))
			End If
			Try
				Globals.ClearFolder(System.IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp"), False)
			Catch
			End Try

			' The source item is copied into the staging folder under its original file name, and
			' FilePath is repointed to that copy so the later steps see the staged file.
			KHNetworkSecurity.NetworkSecurity.FileCopy(CType(row.Item("TRACKREFERENCE"), Integer), 0, System.IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", System.IO.Path.GetFileName(row.Item("FILEPATH").ToString.Trim)))
			oDocumentItem.FilePath = System.IO.Path.Combine(Globals.EvlavelTempFolderPath, "MoveActionTemp", System.IO.Path.GetFileName(row.Item("FILEPATH").ToString.Trim))

			Dim sTemp As String = ""
			Dim sCaseID As String = row.Item("CASECODE").ToString.Trim

			' Folders keep the staged path as their target; documents get a location built from
			' the matter, document name and new track reference, and a Nothing result from that
			' call aborts with an error.
			If row.Item("TYPE").ToString.ToUpper = "FOL" Then
				sTemp = oDocumentItem.FilePath

			Else
				sTemp = NSDocItem.GetEvlavelLocation(sMatter, oDocumentItem.DocumentName, oDocumentItem.TrackReference)
			End If

			Dim sExt As String = String.Empty

			If sTemp Is Nothing Then
				Dim oButtons As New List(Of String)
				oButtons.Add(KHSkin.GetResourceString("OkButton"))
				Globals.ShowMessage(o_ME, ResCode.GetResourceString("ErrorCaptureDocument"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, oButtons, Nothing, 1)
				Return False
			End If

			If row.Item("TYPE").ToString <> "FOL" Then
				'add .pdf to file to be stored in dictation courts case
				Dim nIndex As Integer = 0
				' The file name is the text after the last backslash and its extension the text
				' after the last dot, e.g. ...\Letter.docx gives sExt docx and appends .docx to
				' sTemp, while a name with no dot leaves sExt empty and sTemp unchanged.
				nIndex = oDocumentItem.FilePath.LastIndexOf("\")

				Dim sDummy As String = String.Empty
				If nIndex > -1 Then
					sDummy = oDocumentItem.FilePath.Substring(nIndex + 1)
				Else
					sDummy = oDocumentItem.FilePath
				End If


				'the problem exists if the original document did not have an extension, i.e. was saved with only doc title or file name???
				'Check if doc has an extension
				nIndex = sDummy.LastIndexOf(".")
				If nIndex > -1 Then
					sExt = sDummy.Substring(nIndex + 1)
				Else
					sExt = ""
				End If

				'~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
				'Get extension of document in copied folder
				'sTemp can have a document name without an extension
				'if file doc located in copied folder has extension then it must be added to sTemp to avoid locating
				'~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
				If sExt <> "" Then
					nIndex = sDummy.LastIndexOf(".")
					If nIndex > -1 Then
						sTemp = sTemp & sDummy.Substring(nIndex)
					End If
				End If
			Else
				' Folders are recorded with FOL as their extension value.
				sExt = "FOL"
			End If

			Dim sReturn As String = ""

			' Both the entered and last-access dates are set to now; the NOCHANGE result is
			' checked below for documents only.
			sReturn = Globals.InsertDiaryAttachment(actionid, nTrackReference, sMatter, _
						  row.Item("NAME").ToString.Trim, _
						  row.Item("DOCUMENT").ToString.Trim, _
						  sTemp, _
						  sExt, _
						  row.Item("DOCCLASS").ToString.Trim, _
						  Date.Now, _
						  row.Item("ENTEREDBY").ToString.Trim, _
						  Date.Now, _
						  row.Item("LASTACCESSBY").ToString.Trim, _
						  row.Item("SYSTEM").ToString.Trim, _
						  row.Item("DICTATIONFILE").ToString.Trim, _
						  row.Item("Source").ToString.Trim, _
						  0, 0, oDocumentItem.DocumentText)

			If row.Item("TYPE").ToString <> "FOL" Then

				If sReturn <> "NOCHANGE" Then

					Dim sSaveAsPasteFileName As String = String.Empty
					Try
						sSaveAsPasteFileName = IO.Path.GetFileName(sTemp)
					Catch ex As Exception

					End Try
					' Unless the naming method is T, the document name becomes the text before the
					' last underscore of the saved file name, e.g. Letter_1234.docx gives Letter;
					' a name without an underscore keeps the name set from the row.
					If String.IsNullOrEmpty(sSaveAsPasteFileName) = False Then

						If Globals.msDocumentNamingMethod <> "T" Then
							If sSaveAsPasteFileName.LastIndexOf("_") > -1 Then
								oDocumentItem.DocumentName = sSaveAsPasteFileName.Substring(0, sSaveAsPasteFileName.LastIndexOf("_"))
							End If
						End If
					End If
					' bReadonlyWhenComplete, worked out at the top from the action's status, is
					' passed through here.
					oDocumentItem.SaveAsEvlavelDocument(sMatter, bReadonlyWhenComplete)

				Else
					' A NOCHANGE result is reported as an exceeded path length, and the method
					' returns 0 without saving.
					Dim oButtons As New List(Of String)
					oButtons.Add(KHSkin.GetResourceString("OkButton"))
					Globals.ShowMessage(o_ME, ResCode.GetResourceString("FilePathlimitExceeded"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Exclamation, oButtons, Nothing, 1)

					Return False

				End If
			End If

			Return nTrackReference

		Catch ex As Exception
			' Any exception after the track reference was taken is logged, and the method falls
			' through to return 0.
			Application.LogHandledError(ex)
		End Try

		Return False

	End Function

	Public Shared Function DoPasteDocsToAction(ByVal oData As IDataObject, ByVal actionid As Integer, ByVal sSubject As String, ByVal o_Me As System.Windows.Window) As Boolean
		' Same paste with no brief; oBrief is passed as Nothing.
		Return DoPasteDocsToAction(oData, actionid, sSubject, o_Me, Nothing)

	End Function


	''' <summary>
	''' Pastes the clipboard's documents into action actionid, either at once when the user has
	''' turned off the question or after a dialog that also picks the document class; returns True
	''' only after CopyDocuments was called.
	''' </summary>
	Public Shared Function DoPasteDocsToAction(ByVal oData As IDataObject, ByVal actionid As Integer, ByVal sSubject As String, ByVal o_Me As System.Windows.Window, ByVal oBrief As BriefInfo) As Boolean
		Dim sActionSubject As String = ""
		Dim nActionID As Integer
		' With actionid 0, nActionID stays 0 and the subject stays empty.
		If actionid <> 0 Then

			If String.IsNullOrEmpty(sSubject) = True Then
				sActionSubject = ""
			Else
				sActionSubject = sSubject
			End If

			nActionID = actionid
		End If

		Dim bAddActionCopiedDocumentsPTA As Boolean = False
		Dim bAddActionCopiedDocumentsAsk As Boolean = False
		' Document class used when the user has no stored AddActionPTADocClassPicked value.
		Dim sUserSetting As String = "GEN"

		Dim ds As DataSet = Nothing
		Try
			' An exception, a Nothing result or a result with no tables when reading either user
			' setting ends the paste with False before anything is copied.
			ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "AddActionPTADocClassPicked")
		Catch ex As Exception
			Return False
		End Try


		If ds Is Nothing Then
			Return False
		ElseIf ds.Tables.Count = 0 Then
			ds.Dispose()
			ds = Nothing

			Return False
		Else
			If ds.Tables(0).Rows.Count > 0 Then
				sUserSetting = ds.Tables(0).Rows(0).Item("Value").ToString
			End If

			ds.Dispose()
			ds = Nothing

			Try
				ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "AddActionPTADocClassAsk")
			Catch ex As Exception
				Return False
			End Try

			If ds Is Nothing Then
				Return False
			ElseIf ds.Tables.Count = 0 Then
				ds.Dispose()
				ds = Nothing

				Return False
			Else
				' AddActionPTADocClassAsk stored as the text False means do not ask, so the
				' documents are pasted at once with the stored class; any other value, or no row,
				' shows the dialog.
				If ds.Tables(0).Rows.Count > 0 AndAlso ds.Tables(0).Rows(0).Item("Value").ToString = "False" Then
					bAddActionCopiedDocumentsPTA = True
				End If

				ds.Dispose()
				ds = Nothing


				Dim _Target As String = String.Empty

				Try
					' Clipboard text is passed to CopyDocuments alongside oData; if reading it
					' throws, an empty string is passed.
					_Target = Clipboard.GetText
				Catch
				End Try

				If bAddActionCopiedDocumentsPTA = True Then
					DocumentListItem.CopyDocuments(_Target, oData, nActionID, oBrief, DocumentListItem.GoToWhere.Stay, sUserSetting)
					Return True
				Else
					Dim oButtons As New List(Of String)
					oButtons.Add(ResCode.GetResourceString("PasteDocumentsAction"))
					oButtons.Add(KHSkin.GetResourceString("CancelButton"))

					Dim sRet As Integer

					' Button 1 pastes and button 2 cancels; any other result also returns False.
					sRet = Globals.ShowMessageWithDocumentClassSelector(o_Me, ResCode.GetResourceString("PasteDocumentsActionQuestion", Globals.oMainWindow.moCurrentMatter.MatterDescription, sActionSubject, Globals.CaseLabel), ResCode.GetResourceString("PasteDocumentsQuestionHeader"), MessageDialog.IconType.Question, oButtons, Nothing, 1, False, True, bAddActionCopiedDocumentsAsk, bAddActionCopiedDocumentsPTA, False, sUserSetting)

					Select Case sRet

						Case 1	'Copy Documents

							' The flag was False on entering this branch, so it is True here only
							' if the dialog call changed it; the choice and the selected class are
							' then stored so later pastes skip the question.
							If bAddActionCopiedDocumentsPTA = True Then
								DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "AddActionPTADocClassAsk", "False")
								DBCode.ExecuteNonQueryStayConnected("SetUserSettings", CurrentUser.msCurrentHandler, "AddActionPTADocClassPicked", sUserSetting)
							End If
							DocumentListItem.CopyDocuments(_Target, oData, nActionID, oBrief, DocumentListItem.GoToWhere.Stay, sUserSetting)
							Return True

						Case 2	'cancel
							Return False

					End Select

					Return False
				End If
			End If
		End If

	End Function

	''' <summary>
	''' Opens a folder row in the shell or shows the properties dialog for a document; returns True
	''' only after a document's dialog closes without cancel, when sSubject receives the document's
	''' current name.
	''' </summary>
	Public Shared Function ModifyDocument(ByVal nTrackReference As Integer, ByVal sType As String, ByVal sFilePath As String, ByVal actionid As Integer, ByRef sSubject As String, ByVal sActionType As String, ByVal o_Me As System.Windows.Window, Optional ByVal SendtoNewAction As String = "") As Boolean

		' Folders always return False, whether or not the folder could be opened.
		If sType = "FOL" Then
			Dim sKHPath As String = sFilePath
			If KHNetworkSecurity.NetworkSecurity.DirectoryExists(sKHPath) = True Then
				System.Diagnostics.Process.Start(sKHPath)
			Else
				Dim oButtons As New List(Of String)
				oButtons.Add(KHSkin.GetResourceString("OkButton"))
				Globals.ShowMessage(o_Me, ResCode.GetResourceString("FolderNotExists", sKHPath), ResCode.GetResourceString("HeaderError"), MessageDialog.IconType.Critical, oButtons, Nothing, 1)
			End If
			Return False
		Else

			Dim oDoc As DocumentListItem = Nothing
			Dim oEditDoc As DocumentPropertiesDialog = Nothing

			Try
				oDoc = DocumentListItem.GetDocument(nTrackReference)

				' SendtoNewAction is handed to the dialog unchanged; the dialog is modal and owned
				' by o_Me.
				oEditDoc = New DocumentPropertiesDialog(SendtoNewAction)
				oEditDoc.oDoc = oDoc
				oEditDoc.Owner = o_Me
				oEditDoc.ShowDialog()

				If oEditDoc.Cancelled = False Then


					'vs 5.8.0.0 we need to update the ORIGINAL document from kh_documents table
					oDoc = DocumentListItem.GetDocument(nTrackReference)

					' An empty name leaves the caller's sSubject as it was.
					If String.IsNullOrEmpty(oDoc.DocumentName) = False Then
						sSubject = oDoc.DocumentName
					End If

				Else
					oEditDoc.Dispose()
					oEditDoc = Nothing

					Return False
				End If

				oEditDoc.Dispose()
				oEditDoc = Nothing

			Catch
				' On any error the dialog is closed and disposed, each step guarded so a second
				' failure cannot escape, and False is returned.
				If oEditDoc IsNot Nothing Then
					Try
						oEditDoc.Close()
					Catch
					End Try
					Try
						oEditDoc.Dispose()
					Catch
					End Try
					oEditDoc = Nothing
				End If

				Return False
			End Try
		End If

		Return True

	End Function

End Class
