' Runs as a command-line helper that moves attachment files between the database and a document
' server reached through PbsKeyhouseIntegration.WorksiteAdapter. Main reads the switches into
' module-level fields and prepares a dated work folder and log path. It then runs one mode,
' checked in this order: activate, sweep, store, get, print, list. DBConnection logs on, caches a
' KHData in moConn and loads the server and database names, plus optional per-handler credentials
' through SetHandlerCode, so it must run before any mode reads gsIManageServer. Store and sweep
' write the track-reference-to-document-id link back to the database, and results go to the log
' file, message boxes or StoreFile's return value.
Imports KeyhouseData
Imports KHNetworkSecurity

Module MainModule

	''' <summary>
	''' Credentials for the document server. They stay Nothing or empty until SetHandlerCode loads
	''' them, and an empty user makes every Connect call pass only the server name.
	''' </summary>
	Private msIManageUser As String                         	= Nothing
	Private msIManagePassword As String                     	= Nothing
	''' <summary>
	''' Nothing here means the value has not been read yet; the DefaultIManageClass and
	''' DefaultIManageFolder getters fill these once and return the cached value after that.
	''' </summary>
	Private msDefaultIManageClass As String                  	= Nothing
	Private msDefaultIManageFolder As String                  	= Nothing

	Public Property IManageUser As String
		Get
			Return msIManageUser
		End Get
		Set(value As String)
			msIManageUser = value
		End Set
	End Property
	Public Property IManagePassword As String
		Get
			Return msIManagePassword
		End Get
		Set(value As String)
			msIManagePassword = value
		End Set
	End Property
	''' <summary>
	''' Loads the encrypted server user and password stored for a handler. It queries
	''' Ky_NETGetUserSettings once per key and decrypts the Value column of the first row returned.
	''' A repeat call with the same handler code does nothing, so the settings are read at most once
	''' per handler change.
	''' </summary>
	Public Sub SetHandlerCode(oConn As KeyhouseData.KHData, sHandlerCode As String)

		Dim aParams As OleDb.OleDbParameter()
		Dim p1 As OleDb.OleDbParameter
		Dim p2 As OleDb.OleDbParameter
		Dim oDS As DataSet

		' msHandlerCode is updated before either query runs, so a failed lookup is not retried on
		' a later call with the same code.
		If String.IsNullOrEmpty(msHandlerCode) OrElse msHandlerCode <> sHandlerCode Then
			msHandlerCode = sHandlerCode
			' The user is cleared up front so a failed or empty lookup leaves no user from an
			' earlier handler; the password is not cleared here, only on the failure paths of its
			' own lookup.
			IManageUser = String.Empty
			p1 = New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarWChar, 10)
			p1.Value = msHandlerCode
			p2 = New OleDb.OleDbParameter("@Key", OleDb.OleDbType.VarWChar, 100)
			p2.Value = "IManageUserID"
			aParams = New OleDb.OleDbParameter() {p1, p2}
			oDS = Nothing
			Try
				' Parameters are bound as @Handler (up to 10 characters) and @Key; a query
				' exception ends the method with the user empty, and the password lookup below is
				' then skipped.
				oDS = oConn.FillDataSetWithoutTransaction("[dbo].[Ky_NETGetUserSettings]", aParams, True)
			Catch ex As Exception
				IManageUser = String.Empty
				Exit Sub
			End Try
			If oDS Is Nothing Then
				IManageUser = String.Empty
				Exit Sub
			End If
			If oDS.Tables.Count = 0 Then
				oDS.Dispose()
				oDS = Nothing
				IManageUser = String.Empty
				Exit Sub
			End If
			If oDS.Tables(0).Rows.Count > 0 Then
				' With no matching row the user stays empty, so later Connect calls fall back to
				' the server-only overload.
				IManageUser = Encryption.Decrypt(oDS.Tables(0).Rows(0).Item("Value").ToString)
			End If
			oDS.Dispose()
			oDS = Nothing
			' The parameter objects are rebuilt for the second query rather than reusing the first
			' pair after the earlier call consumed them.
			p1 = New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarWChar, 10)
			p1.Value = msHandlerCode
			p2 = New OleDb.OleDbParameter("@Key", OleDb.OleDbType.VarWChar, 100)
			p2.Value = "IManagePassword"
			aParams = New OleDb.OleDbParameter() {p1, p2}
			Try
				oDS = oConn.FillDataSetWithoutTransaction("[dbo].[Ky_NETGetUserSettings]", aParams, True)
			Catch ex As Exception
				IManagePassword = String.Empty
				Exit Sub
			End Try
			If oDS Is Nothing Then
				IManagePassword = String.Empty
				Exit Sub
			End If
			If oDS.Tables.Count = 0 Then
				oDS.Dispose()
				oDS = Nothing
				IManagePassword = String.Empty
				Exit Sub
			End If
			If oDS.Tables(0).Rows.Count > 0 Then
				IManagePassword = Encryption.Decrypt(oDS.Tables(0).Rows(0).Item("Value").ToString)
			End If
			oDS.Dispose()
			oDS = Nothing
		End If

	End Sub
	''' <summary>
	''' Handler code whose settings were last loaded; it is the cache key that SetHandlerCode
	''' compares against.
	''' </summary>
	Private msHandlerCode As String

	' Data Values
	Private gsStore As String
	Private gsGet As String
	Private gsPrint As String
	Private gsPath As String
	Private gsFolder As String
	Private gsMatter As String
	Private gsClass As String
	Private gsLog As String
	Private gsDocId As String
	Private gsList As String
	Private gsTempPath As String
	Private gsDocDesc As String
	''' <summary>
	''' Set to "yes" by -forpreview or by print mode; GetFile then fetches a copy instead of
	''' checking the document out.
	''' </summary>
	Private gsForPreview As String
	''' <summary>
	''' Numeric diary-attachment key given by -tr. StoreFile, GetFile and the sweep apply CInt to
	''' it, so a non-numeric value fails inside whichever try block reads it.
	''' </summary>
	Private sTrackReference As String
	Private gsActivate As String
	Private gsSweep As String
	Private gsToday As String
	Private gsNow As String
	''' <summary>
	''' Per-run folder TEMP\IMHandlerWrk\yyyyMMdd\HHmmss; the log file lives here, so each run
	''' normally gets a fresh log.
	''' </summary>
	Private gsSaveTo As String
	''' <summary>
	''' Filled by DBConnection from ky_NETSPGetImanageCfg; modes that connect to the server read
	''' them, which is why DBConnection must run first.
	''' </summary>
	Private gsIManageServer As String
	Private gsIManageDatabase As String
	Private gsIManageMatterField As String

	''' <summary>
	''' Cached data handler shared by all modes; DBConnection returns its connection instead of
	''' logging on again, and DestroyConnection resets it.
	''' </summary>
	Friend moConn As KHData         ' DB connection

	''' <summary>
	''' Entry point. Work folders are prepared first, then the switches are parsed, and finally the
	''' first requested mode is run and the program returns.
	''' </summary>
	Sub Main()

		Dim sString As String

		Dim aArg As String
		Dim iArg As Integer
		Dim iCount As Integer

		' Day and time stamps name the work folders; for example a run at 14:05:09 on a given day
		' uses the folders <day as yyyyMMdd>\140509.
		gsToday = Date.Today.ToString("yyyyMMdd")
		gsNow = Date.Now.ToString("HHmmss")

		' The work root is created outside the try, so a failure here ends the program before any
		' switch is read.
		If Not NetworkSecurity.DirectoryExists(IO.Path.GetTempPath & "IMHandlerWrk") Then
			NetworkSecurity.DirectoryCreate(IO.Path.GetTempPath & "IMHandlerWrk")
		End If

		Try

			' Any day folder whose name is not today's stamp is deleted with its contents, so work
			' files last at most until the first run on a later day.
			If NetworkSecurity.DirectoryGetDirectories(IO.Path.GetTempPath & "IMHandlerWrk").Length > 0 Then
				For Each sString In NetworkSecurity.DirectoryGetDirectories(IO.Path.GetTempPath & "IMHandlerWrk")
					If sString.Substring(sString.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1) <> gsToday Then
						If NetworkSecurity.DirectoryExists(sString) Then
							NetworkSecurity.DirectoryDelete(sString, True)
						End If
					End If
				Next
			End If
			If Not NetworkSecurity.DirectoryExists(IO.Path.Combine(IO.Path.GetTempPath, "IMHandlerWrk", gsToday)) Then
				NetworkSecurity.DirectoryCreate(IO.Path.Combine(IO.Path.GetTempPath, "IMHandlerWrk", gsToday))
			End If
			If Not NetworkSecurity.DirectoryExists(IO.Path.Combine(IO.Path.GetTempPath, "IMHandlerWrk", gsToday, gsNow)) Then
				NetworkSecurity.DirectoryCreate(IO.Path.Combine(IO.Path.GetTempPath, "IMHandlerWrk", gsToday, gsNow))
			End If
			' Errors in this block are swallowed, which leaves gsSaveTo unset when folder creation
			' fails.
			gsSaveTo = IO.Path.Combine(IO.Path.GetTempPath, "IMHandlerWrk", gsToday, gsNow)

		Catch ex As Exception

		End Try

		' Each switch is "-name:value" matched case-insensitively at the start of the argument;
		' the values of flag switches only count when they are "yes" after trimming.
		iCount = My.Application.CommandLineArgs.Count

		' defaults
		gsStore = "no"
		' Flags default to "no" or empty so that only the switches actually passed can select a
		' mode.
		gsGet = "no"
		gsPrint = "no"
		gsPath = ""
		gsMatter = ""
		gsClass = ""
		gsDocId = ""
		gsList = "no"
		gsTempPath = IO.Path.GetTempPath()
		gsDocDesc = ""
		gsForPreview = ""
		gsFolder = ""
		sTrackReference = ""
		gsActivate = ""
		gsSweep = ""
		' Later duplicates of a value switch overwrite earlier ones, while a flag once set to
		' "yes" cannot be turned back off by a later "-x:no".
		For iArg = 0 To (iCount - 1)
			aArg = My.Application.CommandLineArgs.Item(iArg)
			' Select Case True runs the first Case whose test is True; for example "-Store:YES"
			' lowercases to start with "-store:", its value "YES" trims and lowercases to "yes",
			' and gsStore becomes "yes".
			Select Case True
				Case aArg.ToLower.IndexOf("-store:") = 0            ' store file
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-store:") + Len("-store:"))
					Catch ex As Exception
						sString = ""
					End Try
					If Trim(sString.ToLower) = "yes" Then
						gsStore = "yes"
					End If
				Case aArg.ToLower.IndexOf("-sweep:") = 0            ' sweep
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-sweep:") + Len("-sweep:"))
					Catch ex As Exception
						sString = ""
					End Try
					If Trim(sString.ToLower) = "yes" Then
						gsSweep = "yes"
					End If
				' Only "yes" or "no" set gsActivate; any other value leaves it empty, so
				' activation mode is not entered.
				Case aArg.ToLower.IndexOf("-activate:") = 0            ' activate
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-activate:") + Len("-activate:"))
					Catch ex As Exception
						sString = ""
					End Try
					If Trim(sString.ToLower) = "yes" Then
						gsActivate = "yes"
					End If
					If Trim(sString.ToLower) = "no" Then
						gsActivate = "no"
					End If
				Case aArg.ToLower.IndexOf("-get:") = 0            ' get file
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-get:") + Len("-get:"))
					Catch ex As Exception
						sString = ""
					End Try
					If Trim(sString.ToLower) = "yes" Then
						gsGet = "yes"
					End If
				Case aArg.ToLower.IndexOf("-print:") = 0            ' print file
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-print:") + Len("-print:"))
					Catch ex As Exception
						sString = ""
					End Try
					If Trim(sString.ToLower) = "yes" Then
						gsPrint = "yes"
					End If
				Case aArg.ToLower.IndexOf("-forpreview:") = 0            ' for preview
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-forpreview:") + Len("-forpreview:"))
					Catch ex As Exception
						sString = ""
					End Try
					If Trim(sString.ToLower) = "yes" Then
						gsForPreview = "yes"
					End If
				Case aArg.ToLower.IndexOf("-list:") = 0              ' list documents
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-list:") + Len("-list:"))
					Catch ex As Exception
						sString = ""
					End Try
					If Trim(sString.ToLower) = "yes" Then
						gsList = "yes"
					End If
				' The track reference is kept as raw text, with no trimming or case change.
				Case aArg.ToLower.IndexOf("-tr:") = 0            ' track reference passed
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-tr:") + Len("-tr:"))
					Catch ex As Exception
						sString = ""
					End Try
					sTrackReference = sString

				Case aArg.ToLower.IndexOf("-docid:") = 0            ' document id passed
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-docid:") + Len("-docid:"))
					Catch ex As Exception
						sString = ""
					End Try
					gsDocId = sString

				Case aArg.ToLower.IndexOf("-docname:") = 0            ' document description passed
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-docname:") + Len("-docname:"))
					Catch ex As Exception
						sString = ""
					End Try
					gsDocDesc = sString

				' The path is kept only when the file exists; otherwise gsPath stays empty and
				' store or get fall back to database lookups.
				Case aArg.ToLower.IndexOf("-path:") = 0            ' file path passed
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-path:") + Len("-path:"))
					Catch ex As Exception
						sString = ""
					End Try
					If sString <> "" Then
						Try
							If NetworkSecurity.FileExists(sString) Then
								gsPath = sString
							End If
						Catch ex As Exception
						End Try
					End If
				Case aArg.ToLower.IndexOf("-folder:") = 0            ' folder passed
					Try
						sString = aArg.Substring(aArg.ToLower.IndexOf("-folder:") + Len("-folder:"))
					Catch ex As Exception
						sString = ""
					End Try
					If sString <> "" Then
						gsFolder = sString
					End If
				' Despite the switch name this replaces gsTempPath, the folder GetFile copies
				' preview files into, and only when that directory exists; the log path itself is
				' fixed below.
				Case aArg.ToLower.IndexOf("-log:") = 0          ' log passed
					sString = aArg.Substring(aArg.ToLower.IndexOf("-log:") + Len("-log:"))
					Try
						If NetworkSecurity.DirectoryExists(sString) Then
							gsTempPath = sString
						End If
					Catch ex As Exception
					End Try
				' The matter text is expected as "client.matter"; ListFiles splits it at the last
				' dot.
				Case aArg.ToLower.IndexOf("-matter:") = 0          ' matter passed
					sString = aArg.Substring(aArg.ToLower.IndexOf("-matter:") + Len("-matter:"))
					gsMatter = sString
				Case aArg.ToLower.IndexOf("-class:") = 0          ' document class passed
					sString = aArg.Substring(aArg.ToLower.IndexOf("-class:") + Len("-class:"))
					gsClass = sString
			End Select
		Next

		' check temp path end
		If Right(gsTempPath, 1) <> "\" Then
			' A trailing backslash is added so the temp path can be used directly as a folder
			' path, for example C:\Temp becomes C:\Temp\.
			gsTempPath = gsTempPath & "\"
		End If

		' set logpath and file
		gsLog = IO.Path.Combine(gsSaveTo, "IMHandler.log")
		' An old log from a run in the same second is removed first so the log only reflects this
		' run; the attribute reset lets a read-only file be deleted.
		If NetworkSecurity.FileExists(gsLog) Then
			Try
				NetworkSecurity.FileSetAttributes(gsLog, IO.FileAttributes.Normal)
			Catch ex As Exception
			End Try
			NetworkSecurity.DeleteFileHard(gsLog)
		End If

		' check requirements
		If gsActivate <> "" Then
			' Modes are exclusive and checked in priority order: activate, sweep, store, get,
			' print, then list.
			ActivateIManage()
			Exit Sub
		End If

		If gsSweep = "yes" Then
			Sweep()
			Exit Sub
		End If

		' store document
		If gsStore = "yes" Then
			' StoreFile reads moConn and the server settings directly, so the connection must be
			' created first; the returned document id is discarded here.
			DBConnection()
			StoreFile()
			Exit Sub
		End If

		' get document
		If gsGet = "yes" Then
			' GetFile opens its own connection; print mode shares it and is recognised inside
			' GetFile through gsPrint.
			GetFile()
			Exit Sub
		End If

		' print document
		If gsPrint = "yes" Then
			GetFile()
			Exit Sub
		End If

		' list documents
		If gsList = "yes" Then
			' DBConnection is needed only for the server and database names; ListFiles itself
			' never queries the database.
			DBConnection()
			ListFiles()
		End If

	End Sub

	''' <summary>
	''' Sets the Active flag on every row of the IManage table to 1 for "yes" or 0 for "no", but
	''' only after CheckDAIMXRef has created any missing cross-reference tables.
	''' </summary>
	Private Sub ActivateIManage()

		Dim oConn As OleDb.OleDbConnection
		Dim sSQL As String
		Dim oCmd As OleDb.OleDbCommand

		oConn = DBConnection()
		If oConn IsNot Nothing Then
			' This guard matters only if the method is reached with another value, since Main
			' calls it only when gsActivate is non-empty.
			If gsActivate = "yes" Then
				sSQL = "UPDATE [dbo].[IManage] SET [Active] = 1"
			ElseIf gsActivate = "no" Then
				sSQL = "UPDATE [dbo].[IManage] SET [Active] = 0"
			Else
				Return
			End If
			Try
				If oConn.State = ConnectionState.Open Then
					' If the tables cannot be ensured the update is skipped, so activation never
					' proceeds without the cross-reference schema.
					If Not CheckDAIMXRef(oConn) Then
						oConn.Close()
						Exit Sub
					End If
					oCmd = New OleDb.OleDbCommand
					With oCmd
						.Connection = oConn
						' CommandTimeout is in seconds, so 9999 lets a long-running command
						' continue for close to three hours.
						.CommandTimeout = 9999
						.CommandText = sSQL
					End With
					oCmd.ExecuteNonQuery()
				End If
			Catch ex As Exception
				Try
				Catch exX As Exception
				End Try
				Try
					If oConn IsNot Nothing Then
						If oConn.State = ConnectionState.Open Then
							oConn.Close()
						End If
						Try
							oConn.Dispose()
						Catch ex7 As Exception
						End Try
					End If
					oConn = Nothing
				Catch ex9 As Exception
				End Try
			End Try

		End If

		Return

	End Sub
	''' <summary>
	''' Imports the attachment found under sTrackReference into the document server and returns the
	''' new document id, or an empty string on any failure. It reads the attachment profile from
	''' ky_NETSPIMGetDocInfo and copies the file to a temp folder. It then builds the profile (type,
	''' class, author, client, matter) and imports it, retrying once with a save dialog, and finally
	''' stores the id back against the track reference. Local gsDocId and gsMatter hide the module
	''' fields of the same name.
	''' </summary>
	Public Function StoreFile() As String

		' uuid
		Dim gsDocId As String

		' doc
		Dim gsDocExt As String
		Dim gsDoc As String
		Dim gsDocType As String

		' matter
		Dim gsClient As String
		Dim gsMatter As String

		' general
		Dim gsFilePath As String
		Dim gsIMatter As String
		Dim gsDocument As String
		Dim gsDocClass As String
		Dim gsIMClass As String
		Dim gsIMDestination As String
		Dim gsIMSubClass As String

		' prepare
		Dim gsUser As String
		Dim oDS As DataSet
		Dim oRow As DataRow

		Dim bClassOkay As Boolean
		Dim gsIManClass As String
		Dim gsIManSubClass As String
		Dim oIMClass As cIManageClassFolder
		Dim oIMReference As cIManageClassReference

		' create a temp folder
		Dim sTempFolderName As String
		' CreateATempFolder returns the temp root itself if the dated folder cannot be made, so
		' sTempFolderName is normally non-empty.
		sTempFolderName = ""
		Try
			sTempFolderName = CreateATempFolder()
		Catch ex As Exception
		End Try
		If sTempFolderName <> "" Then
		End If

		gsDocId = ""
		gsIMClass = DefaultIManageClass
		gsIMSubClass = ""
		gsIMDestination = DefaultIManageFolder

		' get doc path and profile from trackreference and dbconnection
		gsFilePath = ""
		gsIMatter = ""
		gsDocId = ""
		gsDocument = ""
		gsDocClass = ""
		gsIMClass = ""
		gsIMDestination = ""
		' Without a track reference gsFilePath stays empty, so the function returns an empty
		' string further down without importing.
		If sTrackReference <> "" Then
			Try
				oDS = Nothing
				oRow = Nothing
				Try
					Dim aParams As OleDb.OleDbParameter()
					Dim P1 As OleDb.OleDbParameter

					P1 = New OleDb.OleDbParameter("@TrackReference", OleDb.OleDbType.Integer)
					' CInt throws for non-numeric text; the inner catch then leaves oRow Nothing,
					' and the missing file path below makes the function return an empty string.
					P1.Value = CInt(sTrackReference)
					aParams = New OleDb.OleDbParameter() {P1}

					' Only the first row of the first table is used; an empty result throws on
					' Rows(0) and is treated the same as no data.
					oDS = moConn.FillDataSetWithoutTransaction("[dbo].[ky_NETSPIMGetDocInfo]", aParams, True)
					oRow = oDS.Tables(0).Rows(0)
				Catch ex As Exception
				End Try
				Try
					If oRow IsNot Nothing Then
						'---------------------------------------
						' [FilePath]
						' [IMatter]
						' [IMDocID]
						' [Document]
						' [DOCCLASS]
						' [IMCLASS]
						' [IMLOCATION]
						' [IMSUBCLASS]
						'---------------------------------------
						gsFilePath = oRow.Item("FilePath").ToString
						gsIMatter = oRow.Item("IMatter").ToString
						gsDocId = oRow.Item("IMDocID").ToString
						gsDocument = oRow.Item("Document").ToString
						gsDocClass = oRow.Item("DOCCLASS").ToString
						gsIMClass = oRow.Item("IMCLASS").ToString
						gsIMDestination = oRow.Item("IMLOCATION").ToString
						' IMSUBCLASS is read only when the procedure returns that column, so
						' result sets without it still work.
						If oRow.Table.Columns.Contains("IMSUBCLASS") Then
							gsIMSubClass = CStr(oRow.Item("IMSUBCLASS"))
						End If
						oRow = Nothing
					End If
				Catch ex As Exception
				End Try
				Try
					If oDS IsNot Nothing Then
						oDS.Dispose()
						oDS = Nothing
					End If
				Catch ex As Exception
				End Try

				' check file exists
				Dim bFileExists As Boolean
				bFileExists = False
				' The source file must be reachable now; otherwise nothing is imported and the
				' caller gets an empty string.
				If Not String.IsNullOrEmpty(gsFilePath) Then
					Try
						bFileExists = NetworkSecurity.FileExists(gsFilePath)
					Catch ex As Exception
					End Try
				End If
				If bFileExists = False Then
					Return ""
				End If

			Catch ex As Exception
				If oRow IsNot Nothing Then
					oRow = Nothing
				End If
				If oDS IsNot Nothing Then
					Try
						oDS.Dispose()
					Catch exS2 As Exception
					End Try
					oDS = Nothing
				End If
				Return ""
			End Try
		End If

		' if doc id passed, then just return it back
		If gsDocId <> "" Then
			' A row that already carries a server document id is returned as-is, so a reference is
			' never imported twice through this path.
			Return gsDocId
		End If

		' check attachment, get attachment extension
		If gsFilePath = "" Then                 ' ** return blank if a passed file path does not exist
			' Reached when the lookup produced no path, which includes every call made without a
			' track reference.
			Return ""
		End If

		If String.IsNullOrEmpty(gsIMatter) Then
			Return ""
		End If
		' The matter must contain a dot because it is split at the last dot into client and matter
		' below.
		If gsIMatter.IndexOf(".") < 0 Then
			Return String.Empty
		End If
		If gsDocClass = "" Then                 ' ** document class must be defined
			Return ""
		End If

		' adjust attachment path to temp location if required and copy.  if the latter fails, then quit with no docid returned
		If gsFilePath.LastIndexOf("\") >= 0 Then

			' Up to ten copy attempts are made, with a half-second pause after each exception, so
			' locked files get about five seconds to free up.
			Dim iIterator As Integer = 0

			' The loop exits as soon as the copied file is visible in the temp folder.
			Do While iIterator < 10
				Try
					NetworkSecurity.FileCopy(gsFilePath, sTempFolderName & "\" & gsFilePath.Substring(gsFilePath.LastIndexOf("\") + 1), True)
					If NetworkSecurity.FileExists(sTempFolderName & "\" & gsFilePath.Substring(gsFilePath.LastIndexOf("\") + 1)) Then
						Exit Do
					End If
				Catch ex As Exception
					iIterator = iIterator + 1
					Threading.Thread.Sleep(500)
				End Try
			Loop
			If Not NetworkSecurity.FileExists(sTempFolderName & "\" & gsFilePath.Substring(gsFilePath.LastIndexOf("\") + 1)) Then
				Return ""
			End If
			' From here on the import uses the temp copy, so the source file is not held open
			' during the upload.
			gsFilePath = sTempFolderName & "\" & gsFilePath.Substring(gsFilePath.LastIndexOf("\") + 1)
		End If

		' get document description
		' if passed, we should use it as the document description
		' otherwise, default to the filename
		gsDoc = gsDocument
		' Without a stored description the file name minus extension is used; for example
		' C:\a\Letter.v2.docx gives Letter.v2.
		If gsDoc = "" Then
			Try
				' A path with no dot makes LastIndexOf return -1 and Substring throw, so the whole
				' path is kept and only the folder part is stripped below.
				gsDoc = gsFilePath.Substring(0, gsFilePath.LastIndexOf("."))
			Catch ex As Exception
				gsDoc = gsFilePath
			End Try
			Try
				gsDoc = gsDoc.Substring(gsDoc.LastIndexOf("\") + 1)
			Catch ex As Exception
			End Try
		End If

		' class
		gsIManClass = gsIMClass
		gsIManSubClass = String.Empty

		' get support class status
		bClassOkay = False

		' check default class
		For Each oIMClass In cIManageClassFolder.ListIManageClassFolders
			' The class from the database is accepted when it matches a configured class folder.
			If oIMClass.IManageClass = gsIManClass Then
				bClassOkay = True
				Exit For
			End If
		Next

		' check class references
		If Not bClassOkay Then
			' Otherwise every reference whose EvlavelClass is empty is scanned and, since the loop
			' does not stop early, the last such reference supplies the class.
			For Each oIMReference In cIManageClassReference.ListIManageClassReferences
				If oIMReference.EvlavelClass = String.Empty Then
					gsIManClass = oIMReference.IManageClass
					bClassOkay = True
				End If
			Next
		End If

		' substitute default class on error
		If Not bClassOkay Then
			' With neither list giving a match, "DOC" is the final fallback class.
			gsIManClass = "DOC"
		End If

		' set user id
		gsUser = Environment.UserName

		' set document type
		Try
			' The extension is lowercased to match SetProfileType's keys; for example report.PDF
			' gives "pdf" and then "ACROBAT".
			gsDocExt = gsFilePath.Substring(gsFilePath.LastIndexOf(".") + 1).ToLower
		Catch ex8 As Exception
			gsDocExt = ""
		End Try
		gsDocType = ""
		gsDocType = SetProfileType(gsDocExt)

		' set client / matter project
		Try
			' Client and matter split at the last dot; for example "1234.0005" gives client "1234"
			' and matter "0005", and "A.B.C" gives client "A.B" and matter "C".
			gsMatter = gsIMatter.Substring(gsIMatter.LastIndexOf(".") + 1)
		Catch ex As Exception
			gsMatter = ""
		End Try
		Try
			gsClient = gsIMatter.Substring(0, gsIMatter.LastIndexOf("."))
		Catch ex As Exception
			gsClient = gsIMatter
		End Try

		'--------------------------------------------
		' document profiling
		'--------------------------------------------
		'** Profile Document
		'--------------------------------------------

		Dim oAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
		Dim oProfileDataItems As PbsKeyhouseIntegration.Domain.ProfileDataItems
		Dim oImportDocumentInput As PbsKeyhouseIntegration.Domain.ImportDocumentInput
		Dim sDocId As String

		Try
			' Every failure from here on disconnects the adapter if it was connected and returns
			' an empty string, so the caller only needs to test for an empty id.
			oAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
		Catch ex As Exception
		End Try
		If oAdapter Is Nothing Then
			Return ""
		Else
			Try

				' The user-and-password overload is used only when SetHandlerCode found a stored
				' user.
				If String.IsNullOrEmpty(IManageUser) Then
					oAdapter.Connect(gsIManageServer)
				Else
					oAdapter.Connect(gsIManageServer, IManageUser, IManagePassword)
				End If

			Catch ex As Exception
				oAdapter = Nothing
				Return ""
			End Try

			oProfileDataItems = Nothing
			Try
				oProfileDataItems = New PbsKeyhouseIntegration.Domain.ProfileDataItems()
			Catch ex As Exception
				oAdapter.Disconnect()
				oAdapter = Nothing
				Return ""
			End Try

			If oProfileDataItems Is Nothing Then
				oAdapter.Disconnect()
				oAdapter = Nothing
				Return ""
			Else
				Try
					' Type, class and users go in one block and description, client and matter in
					' a second; a failure in either aborts the import.
					oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.DocType, gsDocType)
					oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Class, gsIManClass)
					oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Author, gsUser)
					oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Typist, gsUser)
					If Not String.IsNullOrEmpty(gsIMSubClass) Then
						oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.SubClass, gsIMSubClass)
					End If
				Catch ex As Exception
					oProfileDataItems = Nothing
					oAdapter.Disconnect()
					oAdapter = Nothing
					Return ""
				End Try
				Try
					' Description, Client and Matter come from the stored description or file name
					' and from the dotted matter split above.
					oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Description, gsDoc)
					oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Client, gsClient)
					oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Matter, gsMatter)
				Catch ex As Exception
					oProfileDataItems = Nothing
					oAdapter.Disconnect()
					oAdapter = Nothing
					Return ""
				End Try
			End If

			oImportDocumentInput = Nothing
			Try
				' The input object bundles the target database, the temp copy's path, the profile
				' and the destination folder from IMLOCATION.
				oImportDocumentInput = New PbsKeyhouseIntegration.Domain.ImportDocumentInput()
			Catch ex As Exception
				oProfileDataItems = Nothing
				oAdapter.Disconnect()
				oAdapter = Nothing
				Return ""
			End Try
			If oImportDocumentInput Is Nothing Then
				oProfileDataItems = Nothing
				oAdapter.Disconnect()
				oAdapter = Nothing
				Return ""
			End If

			Try
				With oImportDocumentInput
					' gsIManageDatabase comes from DBConnection, so an empty value here means the
					' configuration query returned no row.
					.DatabaseName = gsIManageDatabase
					.FilePath = gsFilePath
					.ProfileAttributes = oProfileDataItems
					.DestinationFolderPath = gsIMDestination
				End With
			Catch ex As Exception
				oImportDocumentInput = Nothing
				oProfileDataItems = Nothing
				oAdapter.Disconnect()
				oAdapter = Nothing
				Return ""
			End Try

			sDocId = ""
			Try
				' The first attempt is silent; an exception is swallowed and treated like an empty
				' id so the dialog retry below runs.
				sDocId = oAdapter.ImportDocument(oImportDocumentInput)
			Catch ex As Exception
			End Try

			If sDocId = "" Then
				' The retry lets the user finish the profile in the server's save dialog; an
				' exception there abandons the import and returns an empty string.
				oImportDocumentInput.ShowFileSaveDialog = True       ' pop dialog
				oImportDocumentInput.WindowHandle = 0   ' 0 is the hWnd for the active window
				Try
					sDocId = oAdapter.ImportDocument(oImportDocumentInput)
				Catch exE As Exception
					sDocId = "Import failed." & exE.ToString + ": " + exE.Message
					oImportDocumentInput = Nothing
					oProfileDataItems = Nothing
					oAdapter.Disconnect()
					oAdapter = Nothing
					Return ""
				End Try
			End If

			' The adapter is released before the database write so the server session does not
			' stay open while the id is recorded.
			oImportDocumentInput = Nothing
			oProfileDataItems = Nothing
			oAdapter.Disconnect()
			oAdapter = Nothing

			If sDocId = "" Then
				Return ""
			End If

			' The new id is written back against the track reference, so a later lookup finds
			' IMDocID filled and returns it without importing again.
			If sTrackReference <> "" Then
				Dim aParams As OleDb.OleDbParameter()
				Dim p1 As OleDb.OleDbParameter
				Dim p2 As OleDb.OleDbParameter

				p1 = New OleDb.OleDbParameter("@TrackReference", OleDb.OleDbType.Integer)
				p1.Value = CInt(sTrackReference)
				p2 = New OleDb.OleDbParameter("@IMDocID", OleDb.OleDbType.VarChar, 500)
				p2.Value = sDocId
				aParams = New OleDb.OleDbParameter() {p1, p2}
				' Parameters go to ky_NETSPStoreIMTrackRef as @TrackReference (int) and @IMDocID
				' (up to 500 characters).
				moConn.ExecuteNonQuery("[dbo].[ky_NETSPStoreIMTrackRef]", aParams, True)
			End If
		End If

		Return sDocId

	End Function
	''' <summary>
	''' Imports every diary attachment that has no matching cross-reference row. Each row is handled
	''' on its own: problems are added to sMessage and the loop moves to the next attachment. After
	''' a successful import the old link is archived to DAIMXRefRetired and the new one is written
	''' to DAIMXRef. The accumulated messages are written to the log as they grow and once more at
	''' the end.
	''' </summary>
	Private Sub Sweep()

		Dim oConn As OleDb.OleDbConnection
		Dim oCmd As OleDb.OleDbCommand

		Dim user As String
		Dim gsIMClass As String
		Dim sDocId As String
		Dim sSQL As String

		Dim gsIMSubClass As String = String.Empty
		Dim gsIMDestination As String

		Dim oDR As OleDb.OleDbDataReader = Nothing
		Dim bFileExists As Boolean
		Dim sMessage As String

		' One adapter connection is opened and reused for the whole sweep, and failures before the
		' loop are logged and end the sweep.
		oConn = DBConnection()
		If oConn IsNot Nothing Then
			Dim oAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing
			Try
				oAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
			Catch ex As Exception
			End Try
			If oAdapter Is Nothing Then
				sMessage = "Cannot Create Worksite Adapter"
				NetworkSecurity.FileWriteAllText(gsLog, sMessage)
				Exit Sub
			End If

			Try
				If String.IsNullOrEmpty(IManageUser) Then
					oAdapter.Connect(gsIManageServer)
				Else
					oAdapter.Connect(gsIManageServer, IManageUser, IManagePassword)
				End If

			Catch ex As Exception
				oAdapter = Nothing
				sMessage = "Cannot Create Worksite Adapter"
				NetworkSecurity.FileWriteAllText(gsLog, sMessage)
				Exit Sub
			End Try

			' The current Windows user name becomes both Author and Typist on each imported
			' profile.
			user = Environment.UserName
			oDR = Nothing

			If String.IsNullOrEmpty(gsClass) Then
				gsClass = "DOC"
			End If
			If gsClass <> "" Then
				gsClass = "DOC"
			End If
			' The cross-reference tables must exist before the unmatched query, since that query
			' joins DAIMXRef.
			Try
				If oConn.State = ConnectionState.Open Then
					If Not CheckDAIMXRef(oConn) Then
						oConn.Close()
						sMessage = "Failed to check DAIMXRef"
						NetworkSecurity.FileWriteAllText(gsLog, sMessage)
						Exit Sub
					End If
					' CommandTimeout 0 means no time limit, because the unmatched query can take a
					' long time over a large DiaryAttachments table.
					sSQL = GetUnmatchedDiaryAttachments()
					oCmd = New OleDb.OleDbCommand
					With oCmd
						.Connection = oConn
						' The reader stays open for the whole loop while other commands run on the
						' same connection to update DAIMXRef.
						.CommandTimeout = 0
						.CommandText = sSQL
					End With
					oDR = oCmd.ExecuteReader
				Else
					Try
						oConn.Close()
					Catch ex7 As Exception
					End Try
					Try
						oConn.Dispose()
					Catch ex As Exception
					End Try
					oConn = Nothing
					sMessage = "Connection Failure"
					NetworkSecurity.FileWriteAllText(gsLog, sMessage)
					Exit Sub
				End If
			Catch ex As Exception
				sMessage = "Connection Failure: " & ex.ToString & ": " & ex.Message
				NetworkSecurity.FileWriteAllText(gsLog, sMessage)

				If oDR IsNot Nothing Then
					Try
						If oDR.IsClosed = False Then
							oDR.Close()
						End If
					Catch exX As Exception
					End Try
				End If

				If oConn IsNot Nothing Then
					Try
						If oConn.State = ConnectionState.Open Then
							oConn.Close()
						End If
					Catch exX As Exception
					End Try
					Try
						oConn.Dispose()
					Catch exX As Exception
					End Try
					oConn = Nothing
				End If

				Exit Sub
			End Try
			sMessage = ""
			' IMSUBCLASS is optional in the result set; the schema lists one row per result column.
			Dim bHasSubClass As Boolean = oDR.GetSchemaTable().Select("ColumnName = 'IMSUBCLASS'").Length > 0

			' The full sMessage is passed to each log write, so the log holds everything reported
			' so far even if the sweep stops part-way.
			Do While oDR.Read

				' Row values are copied into the module fields, so the last processed row's values
				' remain in them after the sweep.
				sTrackReference = oDR.Item("TRACKREFERENCE").ToString
				gsPath = oDR.Item("FilePath").ToString
				gsMatter = oDR.Item("IMatter").ToString
				gsDocDesc = oDR.Item("Document").ToString
				gsClass = oDR.Item("DOCCLASS").ToString
				gsIMClass = oDR.Item("IMCLASS").ToString
				gsIMDestination = oDR.Item("IMLOCATION").ToString
				If bHasSubClass Then
					gsIMSubClass = oDR.Item("IMSUBCLASS").ToString
				End If

				' Unreachable or missing files are logged with their track reference and skipped,
				' so one bad row does not stop the sweep.
				bFileExists = False
				Try
					bFileExists = NetworkSecurity.FileExists(gsPath)
				Catch ex As Exception

				End Try
				' An empty path also fails the existence check and is reported here as a file that
				' cannot be found.
				If bFileExists = False Then
					sMessage = sMessage & "Cannot find / access trackreference """ & sTrackReference & """, file location: " & gsPath & vbNewLine
					NetworkSecurity.FileWriteAllText(gsLog, sMessage)
					Continue Do
				End If

				' check requirements 
				If gsPath = "" Then
					sMessage = sMessage & "Invalid path / No Path passed / File does not exist. Track Reference: " & sTrackReference & vbNewLine
					NetworkSecurity.FileWriteAllText(gsLog, sMessage)
					Continue Do
				End If

				If gsMatter = "" Then
					sMessage = sMessage & "Invalid client, matter, or client and matter have not been passed. Track Reference: " & sTrackReference & vbNewLine
					NetworkSecurity.FileWriteAllText(gsLog, sMessage)
					Continue Do
				End If

				' get document description
				' if passed, we should use it as the document description
				' otherwise, default to the filename
				Dim gsDoc As String
				' The description follows the same rule as StoreFile: the stored text, or else the
				' file name without folder and extension.
				gsDoc = gsDocDesc
				If gsDoc = "" Then
					Try
						gsDoc = gsPath.Substring(0, gsPath.LastIndexOf("."))
					Catch ex As Exception
						gsDoc = gsPath
					End Try
					Try
						gsDoc = gsDoc.Substring(gsDoc.LastIndexOf("\") + 1)
					Catch ex As Exception
					End Try
				End If

				' The class comes from IMCLASS: full names pass through, short codes map (ATN to
				' ATTNOTES, LTR to LETTER, MEM to MEMO, COR to LEGAL) and anything else becomes
				' "DOC".
				gsClass = gsIMClass
				Select Case gsClass
					Case "ATTNOTES", "MEMO", "LEGAL", "DOC", "FAX", "LETTER"
					Case "ATN"
						gsClass = "ATTNOTES"
					Case "LTR"
						gsClass = "LETTER"
					Case "MEM"
						gsClass = "MEMO"
					Case "COR"
						gsClass = "LEGAL"
					Case Else
						gsClass = "DOC"
				End Select

				' set document type
				Dim gsDocType As String
				Dim gsDocExt As String
				Try
					' For example D:\Files\Note.TXT gives "txt" and profile type "ANSI"; an
					' extension not in SetProfileType gives an empty type.
					gsDocExt = gsPath.Substring(gsPath.LastIndexOf(".") + 1).ToLower
				Catch ex As Exception
					gsDocExt = ""
				End Try
				gsDocType = ""
				gsDocType = SetProfileType(gsDocExt)

				' set client / matter project
				Dim gsClient As String
				Dim gsMatterId As String
				' Same last-dot split as StoreFile; a matter with no dot gives an empty matter id
				' and the whole text as client.
				Try
					gsMatterId = gsMatter.Substring(gsMatter.LastIndexOf(".") + 1)
				Catch ex As Exception
					gsMatterId = ""
				End Try
				Try
					gsClient = gsMatter.Substring(0, gsMatter.LastIndexOf("."))
				Catch ex As Exception
					gsClient = gsMatter
				End Try

				' ** Import
				Dim oProfileDataItems As PbsKeyhouseIntegration.Domain.ProfileDataItems
				Dim oImportDocumentInput As PbsKeyhouseIntegration.Domain.ImportDocumentInput

				oProfileDataItems = Nothing
				Try
					' Each build step that fails logs the track reference and moves on to the next
					' row.
					oProfileDataItems = New PbsKeyhouseIntegration.Domain.ProfileDataItems()
				Catch ex As Exception
					sMessage = sMessage & "Cannot create arguments. Track Reference: " & sTrackReference & vbNewLine
					NetworkSecurity.FileWriteAllText(gsLog, sMessage)
					Continue Do
				End Try
				If oProfileDataItems Is Nothing Then
					sMessage = sMessage & "Cannot create arguments [no error returned]. Track Reference: " & sTrackReference & vbNewLine
					NetworkSecurity.FileWriteAllText(gsLog, sMessage)
					Continue Do
				Else
					Try
						' SubClass is added only when a value was read, and gsIMSubClass starts
						' empty so rows without the column send none.
						oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.DocType, gsDocType)
						oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Class, gsClass)
						oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Author, user)
						oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Typist, user)
						If Not String.IsNullOrEmpty(gsIMSubClass) Then
							oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.SubClass, gsIMSubClass)
						End If
					Catch ex As Exception
						oProfileDataItems = Nothing
						sMessage = sMessage & "Cannot set mandatory arguments. Track Reference: " & sTrackReference & vbNewLine
						NetworkSecurity.FileWriteAllText(gsLog, sMessage)
						Continue Do
					End Try
					Try
						oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Description, gsDoc)
						oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Client, gsClient)
						oProfileDataItems.Add(PbsKeyhouseIntegration.Domain.ProfileAttribute.Matter, gsMatterId)
					Catch ex As Exception
						oProfileDataItems = Nothing
						sMessage = sMessage & "Cannot set other arguments. Track Reference: " & sTrackReference & vbNewLine
						NetworkSecurity.FileWriteAllText(gsLog, sMessage)
						Continue Do
					End Try

					oImportDocumentInput = Nothing
					Try
						oImportDocumentInput = New PbsKeyhouseIntegration.Domain.ImportDocumentInput()
					Catch ex As Exception
						oProfileDataItems = Nothing
						sMessage = sMessage & "Cannot create Document Input object. Track Reference: " & sTrackReference & vbNewLine
						NetworkSecurity.FileWriteAllText(gsLog, sMessage)
						Continue Do
					End Try
					If oImportDocumentInput Is Nothing Then
						oProfileDataItems = Nothing
						sMessage = sMessage & "Cannot create Document Input object [no error returned]. Track Reference: " & sTrackReference & vbNewLine
						NetworkSecurity.FileWriteAllText(gsLog, sMessage)
						Continue Do
					Else
						Try
							With oImportDocumentInput
								' Unlike StoreFile the original path is imported directly, with no
								' temp copy.
								.DatabaseName = gsIManageDatabase
								.FilePath = gsPath
								.ProfileAttributes = oProfileDataItems
								.DestinationFolderPath = gsIMDestination
							End With
						Catch ex As Exception
							oImportDocumentInput = Nothing
							oProfileDataItems = Nothing
							sMessage = sMessage & "Cannot set Document Input values. Track Reference: " & sTrackReference & vbNewLine
							NetworkSecurity.FileWriteAllText(gsLog, sMessage)
							Continue Do
						End Try

						sDocId = ""
						Try
							' No dialog retry is made here, so the sweep can run unattended; a
							' failed import is only logged.
							sDocId = oAdapter.ImportDocument(oImportDocumentInput)
						Catch ex As Exception
							sMessage = sMessage & "Import failed." & ex.ToString + ": " + ex.Message & ", Track Reference: " & sTrackReference & vbNewLine
							NetworkSecurity.FileWriteAllText(gsLog, sMessage)
							oImportDocumentInput = Nothing
							oProfileDataItems = Nothing
							Continue Do
						End Try

						' An empty id counts as a failure and leaves the attachment unmatched, so
						' a later sweep tries it again.
						If sDocId = "" Then
							sMessage = sMessage & "Import failed. No error was returned. Track Reference: " & sTrackReference & vbNewLine
							NetworkSecurity.FileWriteAllText(gsLog, sMessage)
							Continue Do
						Else
							' The three statements below run in order: copy any existing link to
							' DAIMXRefRetired, delete it, then insert the new one; the first two
							' ignore errors and only the insert failure is reported.
							If sTrackReference <> "" Then
								If oConn IsNot Nothing AndAlso oConn.State = ConnectionState.Open Then
									sSQL = ""
									sSQL = sSQL & vbCrLf & "INSERT"
									sSQL = sSQL & vbCrLf & "  INTO [dbo].[DAIMXRefRetired]"
									sSQL = sSQL & vbCrLf & "      ([TrackReference],"
									sSQL = sSQL & vbCrLf & "       [IMDocID],"
									sSQL = sSQL & vbCrLf & "       [FILEPATH])"
									sSQL = sSQL & vbCrLf & "SELECT XR.[TrackReference],"
									sSQL = sSQL & vbCrLf & "       XR.[IMDocID],"
									sSQL = sSQL & vbCrLf & "       XR.[FILEPATH]"
									sSQL = sSQL & vbCrLf & "  FROM [dbo].[DAIMXRef] XR"
									sSQL = sSQL & vbCrLf & " WHERE XR.[TrackReference] = ?"
									Try
										oCmd = New OleDb.OleDbCommand()
										With oCmd
											.Connection = oConn
											.CommandTimeout = 9999
											.CommandText = sSQL
											' OleDb binds "?" placeholders by position, so the
											' parameter name is informational and the order of Add
											' calls is what matters.
											.Parameters.Add("@TrackReference", OleDb.OleDbType.Integer).Value = CInt(sTrackReference)
										End With
										oCmd.ExecuteNonQuery()
									Catch ex As Exception
									End Try
									sSQL = ""
									' The delete clears any existing row for this track reference
									' first, which matters because DAIMXRef's primary key is
									' TrackReference and the insert below would otherwise fail.
									sSQL = sSQL & vbCrLf & "DELETE XR"
									sSQL = sSQL & vbCrLf & "  FROM [dbo].[DAIMXRef] XR"
									sSQL = sSQL & vbCrLf & " WHERE XR.[TrackReference] = ?"
									Try
										oCmd = New OleDb.OleDbCommand()
										With oCmd
											.Connection = oConn
											.CommandTimeout = 9999
											.CommandText = sSQL
											.Parameters.Add("@TrackReference", OleDb.OleDbType.Integer).Value = CInt(sTrackReference)
										End With
										oCmd.ExecuteNonQuery()
									Catch ex As Exception
									End Try
									sSQL = ""
									' The stored path uses RTRIM(ISNULL(...)), the same expression
									' as the unmatched query's join, so this attachment is not
									' picked up again by the next sweep.
									sSQL = sSQL & vbCrLf & "INSERT"
									sSQL = sSQL & vbCrLf & "  INTO [dbo].[DAIMXRef]"
									sSQL = sSQL & vbCrLf & "      ([TrackReference],"
									sSQL = sSQL & vbCrLf & "       [IMDocID],"
									sSQL = sSQL & vbCrLf & "       [FILEPATH])"
									sSQL = sSQL & vbCrLf & "SELECT NR.[TRACKREFERENCE],"
									sSQL = sSQL & vbCrLf & "       NR.[IMDocID],"
									sSQL = sSQL & vbCrLf & "       RTRIM(ISNULL(DAT.[FILEPATH], ''))"
									sSQL = sSQL & vbCrLf & "  FROM (  SELECT ? AS [TRACKREFERENCE],"
									' Single quotes in the id are doubled so it can sit inside a
									' T-SQL string literal.
									sSQL = sSQL & vbCrLf & "                 '" & sDocId.Replace("'", "''") & "' AS [IMDocID]) NR"
									sSQL = sSQL & vbCrLf & "       LEFT OUTER JOIN [dbo].[DiaryAttachments] DAT"
									sSQL = sSQL & vbCrLf & "                    ON DAT.[TrackReference] = NR.[TrackReference]"
									Try
										oCmd = New OleDb.OleDbCommand()
										With oCmd
											.Connection = oConn
											.CommandTimeout = 9999
											.CommandText = sSQL
											.Parameters.Add("@TrackReference", OleDb.OleDbType.Integer).Value = CInt(sTrackReference)
										End With
										oCmd.ExecuteNonQuery()
									Catch ex As Exception
										sMessage = sMessage & "Failed to write DAIMXREF. Track Reference: " & sTrackReference & vbNewLine
									End Try

								End If
								' The last imported id is also kept in the module field.
								gsDocId = sDocId
							End If
						End If
					End If
				End If

			Loop
			' Reader and connection are closed only after the loop ends, since the reader streams
			' rows from the open connection.
			If oDR.IsClosed = False Then
				oDR.Close()
			End If
			Try
				oConn.Close()
			Catch ex As Exception
			End Try
			oAdapter.Disconnect()
			oDR = Nothing
			Try
				oConn.Dispose()
			Catch ex7 As Exception
			End Try
			oConn = Nothing
			oAdapter = Nothing
			' The final log text lists every skipped row followed by the completion line.
			sMessage = sMessage & "Sweep complete"
			NetworkSecurity.FileWriteAllText(gsLog, sMessage)
		End If
	End Sub
	''' <summary>
	''' Opens a server document for the user, or prints or previews a copy of it. The document id
	''' comes from -docid or from the track reference's IMDocID, and when neither gives one an
	''' existing file is imported first via StoreFile. Preview and print fetch the latest version as
	''' a copy into gsTempPath; otherwise the latest version is checked out and launched. Failures
	''' are reported by message box.
	''' </summary>
	Private Sub GetFile()

		Dim oConn As OleDb.OleDbConnection
		Dim gsSQL As String
		Dim oDR As OleDb.OleDbDataReader

		oConn = DBConnection()
		If oConn IsNot Nothing Then

			' Print mode needs a local copy of the file, so it reuses the preview path.
			If gsPrint = "yes" Then
				gsForPreview = "yes"
			End If

			' get path from database if passed
			Dim sFileName As String
			sFileName = ""
			If sTrackReference <> "" Then
				oDR = Nothing
				Try
					If oConn.State = ConnectionState.Open Then
						' As in the other modes, the cross-reference tables are ensured before the
						' track-reference query runs.
						If Not CheckDAIMXRef(oConn) Then
							Try
								oConn.Close()
							Catch exX As Exception
							End Try
							Try
								oConn.Dispose()
							Catch exX As Exception
							End Try
							oConn = Nothing
							Exit Sub
						End If
						' GetTRData puts the numeric track reference into a call to the
						' IMGetDocInfo table function.
						gsSQL = GetTRData(sTrackReference)
						oDR = New OleDb.OleDbCommand With {.Connection = oConn, .CommandTimeout = 9999, .CommandText = gsSQL}.ExecuteReader
						' If several rows come back, the values of the last row are kept.
						Do While oDR.Read
							gsPath = oDR.Item("FilePath").ToString
							gsMatter = oDR.Item("IMatter").ToString
							sFileName = oDR.Item("IMDocID").ToString
							gsDocDesc = oDR.Item("Document").ToString
						Loop
						If oDR.IsClosed = False Then
							oDR.Close()
						End If
					End If
					Try
						NetworkSecurity.FileExists(gsPath)
					Catch ex As Exception
					End Try
					' A stored IMDocID replaces any -docid value; an empty one leaves the -docid
					' value unchanged.
					If sFileName <> "" Then
						gsDocId = sFileName
					End If
					Try
					Catch ex As Exception
					End Try
					Try
						If oDR IsNot Nothing Then
							If oDR.IsClosed = False Then
								oDR.Close()
							End If
						End If
						oDR = Nothing
					Catch ex2 As Exception
					End Try
					Try
						' close connection
						If oConn IsNot Nothing Then
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If
							Try
								oConn.Dispose()
							Catch ex7 As Exception
							End Try
						End If
						oConn = Nothing
					Catch ex3 As Exception
					End Try

				Catch ex As Exception

					Try
					Catch ex7 As Exception
					End Try
					Try
						If oDR IsNot Nothing Then
							If oDR.IsClosed = False Then
								oDR.Close()
							End If
						End If
						oDR = Nothing
					Catch ex2 As Exception
					End Try
					Try
						' close connection
						If oConn IsNot Nothing Then
							If oConn.State = ConnectionState.Open Then
								oConn.Close()
							End If
							Try
								oConn.Dispose()
							Catch ex7 As Exception
							End Try
						End If
						oConn = Nothing
					Catch ex3 As Exception
					End Try
					Exit Sub
				End Try
			End If

			' With no id yet, an existing file is imported on the spot and the id that StoreFile
			' returns is then opened.
			If gsDocId = "" Then

				' store document
				If NetworkSecurity.FileExists(gsPath) Then
					' gsClass is set before storing, but StoreFile takes its class from the
					' database row for the track reference.
					gsClass = "DOC"
					gsDocId = StoreFile()
				End If

				' check docid again
				If gsDocId = "" Then

					' warn of error and get out
					MsgBox("Invalid or no document ID")
					Exit Sub

				End If

			End If

			Dim oAdapter As PbsKeyhouseIntegration.WorksiteAdapter = Nothing

			' try to create connect to imanage
			Try
				oAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
			Catch ex As Exception
			End Try
			If oAdapter IsNot Nothing Then

				Try

					' Credential choice matches StoreFile: the stored user and password when
					' present, otherwise the server name only.
					If String.IsNullOrEmpty(IManageUser) Then
						oAdapter.Connect(gsIManageServer)
					Else
						oAdapter.Connect(gsIManageServer, IManageUser, IManagePassword)
					End If
				Catch ex As Exception
					oAdapter = Nothing
					MsgBox("Cannot connect to Imanage")
					Exit Sub
				End Try

				' The preview branch fetches the latest version into gsTempPath without checking
				' it out; the other branch checks it out for editing.
				If gsForPreview = "yes" Then

					Dim oPDF As PbsKeyhouseIntegration.Domain.GetCopyInput
					Dim sPath As String

					Try
						oPDF = New PbsKeyhouseIntegration.Domain.GetCopyInput()
					Catch ex As Exception
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Cannot create Document Input Arguments")
						Exit Sub
					End Try
					Try
						With oPDF
							.DocumentId = gsDocId
							.LatestVersion = True
							.Path = gsTempPath
						End With
					Catch ex As Exception
						oPDF = Nothing
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Cannot create Document Input Arguments")
						Exit Sub
					End Try
					' The copy's local path is logged, which is the only output when previewing
					' without printing.
					sPath = oAdapter.GetCopy(oPDF).FilePath
					oPDF = Nothing
					oAdapter.Disconnect()
					oAdapter = Nothing

					' Set up the Process and Passing info into the process' start info.
					Dim procStart As System.Diagnostics.Process
					Dim procInfo As System.Diagnostics.ProcessStartInfo

					procStart = Nothing
					NetworkSecurity.FileWriteAllText(gsLog, sPath)

					' Printing hands the file to the shell's "Print" verb, so the program
					' registered for that file type does the printing.
					If gsPrint = "yes" Then

						' print document
						Try
							procStart = New System.Diagnostics.Process()
						Catch ex2 As Exception
							MsgBox("1 Cannot print file: " & sPath)
							' Each failure shows a numbered message and opens Explorer at the
							' file's folder, so the user can still reach the copy; the number
							' tells which step failed.
							sPath = sPath.Substring(0, sPath.LastIndexOf("\"))
							Process.Start("explorer.exe", sPath)
							Exit Sub
						End Try

						procInfo = Nothing
						Try
							procInfo = New System.Diagnostics.ProcessStartInfo(sPath)
						Catch ex As Exception
							procStart = Nothing
							MsgBox("2 Cannot print file: " & sPath)
							sPath = sPath.Substring(0, sPath.LastIndexOf("\"))
							Process.Start("explorer.exe", sPath)
							Exit Sub
						End Try

						If procInfo Is Nothing Or procStart Is Nothing Then
							procStart = Nothing
							procInfo = Nothing
							MsgBox("3 Cannot print file: " & sPath)
							sPath = sPath.Substring(0, sPath.LastIndexOf("\"))
							Process.Start("explorer.exe", sPath)
							Exit Sub
						End If

						Try
							procInfo.UseShellExecute = True
							' UseShellExecute must be True for a Verb to apply; without it the
							' print verb is ignored.
							procInfo.Verb = "Print"
							procInfo.WindowStyle = ProcessWindowStyle.Normal

							procStart.StartInfo = procInfo
							procStart.Start()
						Catch ex As Exception
							procStart = Nothing
							procInfo = Nothing
							MsgBox("4 Cannot print file: " & sPath)
							sPath = sPath.Substring(0, sPath.LastIndexOf("\"))
							Process.Start("explorer.exe", sPath)
						End Try

					End If

				Else
					' open file
					Dim oCheckOut As PbsKeyhouseIntegration.Domain.CheckOutDocumentInput
					Dim oDocument As Object
					Dim sFilePath As String

					Try
						oCheckOut = New PbsKeyhouseIntegration.Domain.CheckOutDocumentInput()
					Catch ex As Exception
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Cannot create Document Input Arguments")
						Exit Sub
					End Try
					Try
						With oCheckOut
							.DocumentId = gsDocId
							' IntegratedCheckout and LatestVersion ask the adapter for the newest
							' version checked out for editing.
							.IntegratedCheckout = True
							.LatestVersion = True
						End With
					Catch ex As Exception
						oCheckOut = Nothing
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Cannot create Document Input Arguments")
						Exit Sub
					End Try
					Try
						oDocument = oAdapter.CheckOutDocument(oCheckOut)
					Catch ex As Exception
						oDocument = Nothing
						oCheckOut = Nothing
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Unable to get requested document " & vbNewLine & "Doc ID: " & gsDocId & vbNewLine & vbNewLine & ex.ToString & vbNewLine & vbNewLine & ex.Message)
						Exit Sub
					End Try
					' oDocument is typed Object, so FilePath is resolved at run time and a result
					' without that member throws here.
					sFilePath = oDocument.FilePath
					oDocument = Nothing
					oCheckOut = Nothing
					oAdapter.Disconnect()
					oAdapter = Nothing

					' Set up the Process and Passing info into the process' start info.
					Dim procStart As System.Diagnostics.Process
					Dim procInfo As System.Diagnostics.ProcessStartInfo

					procStart = Nothing
					' The checked-out path is logged before launching, so the log records where
					' the file went even if the launch fails.
					NetworkSecurity.FileWriteAllText(gsLog, sFilePath)
					' launch file
					Try
						procStart = New System.Diagnostics.Process()
					Catch ex2 As Exception
						MsgBox("1 Cannot launch file: " & sFilePath)
						sFilePath = sFilePath.Substring(0, sFilePath.LastIndexOf("\"))
						Process.Start("explorer.exe", sFilePath)
						Exit Sub
					End Try

					procInfo = Nothing
					Try
						' ProcessStartInfo with a document path plus UseShellExecute opens the
						' file in its associated application.
						procInfo = New System.Diagnostics.ProcessStartInfo(sFilePath)
					Catch ex As Exception
						procStart = Nothing
						MsgBox("2 Cannot launch file: " & sFilePath)
						sFilePath = sFilePath.Substring(0, sFilePath.LastIndexOf("\"))
						Process.Start("explorer.exe", sFilePath)
						Exit Sub
					End Try

					If procInfo Is Nothing Or procStart Is Nothing Then
						procStart = Nothing
						procInfo = Nothing
						MsgBox("3 Cannot launch file: " & sFilePath)
						sFilePath = sFilePath.Substring(0, sFilePath.LastIndexOf("\"))
						Process.Start("explorer.exe", sFilePath)
						Exit Sub
					End If

					Try
						procInfo.UseShellExecute = True
						procInfo.WindowStyle = ProcessWindowStyle.Normal

						procStart.StartInfo = procInfo
						procStart.Start()
					Catch ex As Exception
						procStart = Nothing
						procInfo = Nothing
						MsgBox("4 Cannot launch file: " & sFilePath)
						sFilePath = sFilePath.Substring(0, sFilePath.LastIndexOf("\"))
						Process.Start("explorer.exe", sFilePath)
					End Try
				End If
			End If

		End If

		Return

	End Sub
	''' <summary>
	''' Writes the ids of the matter's documents, one per line, to the log. The class picks a folder
	''' to search recursively; with no folder the whole client and matter is searched. Nothing is
	''' listed when no matter was passed.
	''' </summary>
	Private Sub ListFiles()

		Dim gsClient As String
		Dim gsMatterId As String
		Dim oAdapter As PbsKeyhouseIntegration.WorksiteAdapter
		Dim oSearchFolder As PbsKeyhouseIntegration.Domain.SearchDocumentsByFolderInput
		Dim oSearchClient As PbsKeyhouseIntegration.Domain.SearchDocumentsByClientAndMatterInput
		Dim oDocuments As PbsKeyhouseIntegration.Domain.Documents
		Dim oDocument As PbsKeyhouseIntegration.Domain.Document
		Dim iCount As Integer
		Dim sResult As String
		Dim sFolder As String

		'--------------------------------------------
		' document listing
		'--------------------------------------------

		If gsMatter <> "" Then

			' get and set folder
			sFolder = ""
			' Known classes and their short codes map to fixed folders, the same pairs
			' SetDestination uses; any other class uses -folder when it was given.
			Select Case gsClass
				Case "ATTNOTES", "ATN"
					sFolder = "\Correspondence\Attendance / Notes"
				Case "LETTER", "LTR"
					sFolder = "\Correspondence\Letters"
				Case "MEMO", "MEM"
					sFolder = "\Correspondence\Memo"
				Case "LEGAL", "COR"
					sFolder = "\Documents\Legal"
				Case "DOC"
					sFolder = "\Documents\Legal"
				Case "FAX"
					sFolder = "\Correspondence\Fax"
				Case Else
					If gsFolder <> "" Then
						sFolder = gsFolder
					End If
			End Select

			' ** Search for document
			oAdapter = Nothing
			Try
				oAdapter = New PbsKeyhouseIntegration.WorksiteAdapter()
			Catch ex As Exception
			End Try
			If oAdapter IsNot Nothing Then

				Try

					If String.IsNullOrEmpty(IManageUser) Then
						oAdapter.Connect(gsIManageServer)
					Else
						oAdapter.Connect(gsIManageServer, IManageUser, IManagePassword)
					End If
				Catch ex As Exception
					oAdapter = Nothing
					MsgBox("Cannot connect to Imanage")
					Exit Sub
				End Try

				' set client and matter
				Try
					' Same last-dot split as elsewhere; for example "1234.0005" gives client
					' "1234" and matter "0005".
					gsMatterId = gsMatter.Substring(gsMatter.LastIndexOf(".") + 1)
				Catch ex As Exception
					gsMatterId = ""
				End Try
				Try
					gsClient = gsMatter.Substring(0, gsMatter.LastIndexOf("."))
				Catch ex As Exception
					gsClient = gsMatter
				End Try

				' build profiles
				If sFolder = "" Then
					' An empty folder means no class match and no -folder, so the whole client and
					' matter is searched.
					Try
						oSearchClient = New PbsKeyhouseIntegration.Domain.SearchDocumentsByClientAndMatterInput()
					Catch ex As Exception
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Cannot create search criteria")
						Exit Sub
					End Try
					Try
						With oSearchClient
							.Database = gsIManageDatabase
							.ClientId = gsClient
							.MatterId = gsMatterId
						End With
					Catch ex As Exception
						oSearchClient = Nothing
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Cannot set search criteria")
						Exit Sub
					End Try
					Try
						oDocuments = oAdapter.SearchDocumentsByClientAndMatter(oSearchClient)
					Catch ex As Exception
						oDocuments = Nothing
						oSearchClient = Nothing
						oAdapter.Disconnect()
						oAdapter = Nothing
						Exit Sub
					End Try
				Else
					Try
						oSearchFolder = New PbsKeyhouseIntegration.Domain.SearchDocumentsByFolderInput()
					Catch ex As Exception
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Cannot create search criteria")
						Exit Sub
					End Try
					Try
						With oSearchFolder
							.Database = gsIManageDatabase
							.ClientId = gsClient
							.MatterId = gsMatterId
							.FolderPath = sFolder
							' RecursiveSearch includes subfolders, so a class folder such as
							' \Correspondence also covers everything beneath it.
							.RecursiveSearch = True ' to include subfolders
						End With
					Catch ex As Exception
						oSearchFolder = Nothing
						oAdapter.Disconnect()
						oAdapter = Nothing
						MsgBox("Cannot set search criteria")
						Exit Sub
					End Try
					Try
						oDocuments = oAdapter.SearchDocumentsByFolder(oSearchFolder)
					Catch ex As Exception
						oDocuments = Nothing
						oSearchClient = Nothing
						oAdapter.Disconnect()
						oAdapter = Nothing
						Exit Sub
					End Try
				End If

				' write results to log
				sResult = ""
				' The ids are joined with newlines and no trailing newline, and an empty result
				' writes an empty log.
				For iCount = 0 To (oDocuments.Count - 1)
					oDocument = oDocuments(iCount)
					If sResult <> "" Then
						sResult = sResult & vbNewLine
					End If
					sResult = sResult & oDocument.Id
				Next
				NetworkSecurity.FileWriteAllText(gsLog, sResult)

			End If

		End If

	End Sub

	''' <summary>
	''' Reads the IManageDefaultClass system setting once and caches it, falling back to "LEGAL"
	''' when the setting is missing, empty or unreadable. The setter stores the value both in the
	''' setting and in the cache.
	''' </summary>
	Public Property DefaultIManageClass As String
		Get
			Dim sValue As String

			' Nothing, not empty, marks "not yet loaded", so the cached "LEGAL" fallback is not
			' re-read on every call.
			If msDefaultIManageClass IsNot Nothing Then Return msDefaultIManageClass
			sValue = String.Empty
			Try
				sValue = CommonMethods.GetSystemSettings("IManageDefaultClass")
			Catch
			End Try
			If String.IsNullOrEmpty(sValue) Then
				msDefaultIManageClass = "LEGAL"
			Else
				msDefaultIManageClass = sValue
			End If
			Return msDefaultIManageClass
		End Get
		Set(Value As String)
			' An empty assignment is stored as "LEGAL", matching the getter's fallback.
			If String.IsNullOrEmpty(Value) Then Value = "LEGAL"
			CommonMethods.SetSystemSettings("IManageDefaultClass", Value)
			msDefaultIManageClass = Value
		End Set
	End Property
	''' <summary>
	''' Same lazy pattern as DefaultIManageClass, for IManageDefaultFolder with the fallback
	''' "Documents\Legal".
	''' </summary>
	Public Property DefaultIManageFolder As String
		Get
			Dim sValue As String

			' The cached value is returned without re-reading the setting, so setting changes made
			' elsewhere are not seen in the same run.
			If msDefaultIManageFolder IsNot Nothing Then Return msDefaultIManageFolder
			sValue = String.Empty
			Try
				sValue = CommonMethods.GetSystemSettings("IManageDefaultFolder")
			Catch
			End Try
			If String.IsNullOrEmpty(sValue) Then
				msDefaultIManageFolder = "Documents\Legal"
			Else
				msDefaultIManageFolder = sValue
			End If
			Return msDefaultIManageFolder
		End Get
		Set(Value As String)
			If String.IsNullOrEmpty(Value) Then Value = "Documents\Legal"
			CommonMethods.SetSystemSettings("IManageDefaultFolder", Value)
			msDefaultIManageFolder = Value
		End Set
	End Property

	''' <summary>
	''' Creates DAIMXRef, its IX_DocID index and DAIMXRefRetired if they do not exist, and returns
	''' False as soon as any statement fails. Each statement checks sys.objects first, so repeated
	''' calls change nothing.
	''' </summary>
	Private Function CheckDAIMXRef(oConn As OleDb.OleDbConnection) As Boolean

		Dim sSQL As String
		Dim oCmd As OleDb.OleDbCommand

		sSQL = ""
		' Each line is built as vbCrLf plus text, so the script starts with a line break that
		' Substring(2) later removes.
		sSQL = sSQL & vbCrLf & "IF NOT EXISTS"
		sSQL = sSQL & vbCrLf & "  (SELECT *"
		sSQL = sSQL & vbCrLf & "     FROM sys.objects SO"
		sSQL = sSQL & vbCrLf & "    WHERE SO.[name] = 'DAIMXref'"
		sSQL = sSQL & vbCrLf & "      AND SO.[type] = 'U')"
		sSQL = sSQL & vbCrLf & "BEGIN"
		sSQL = sSQL & vbCrLf & "  CREATE TABLE"
		sSQL = sSQL & vbCrLf & "         [dbo].[DAIMXRef]"
		sSQL = sSQL & vbCrLf & "        ([TrackReference]          int,"
		sSQL = sSQL & vbCrLf & "         [IMDocID]                 varchar(500),"
		sSQL = sSQL & vbCrLf & "         [FILEPATH]                varchar(255),"
		sSQL = sSQL & vbCrLf & "         CONSTRAINT [PK_DAIMXRef] PRIMARY KEY CLUSTERED"
		sSQL = sSQL & vbCrLf & "                   ([TrackReference] ASC))"
		sSQL = sSQL & vbCrLf & "      ON [PRIMARY]"
		sSQL = sSQL & vbCrLf & "END"
		' vbCrLf is two characters, so Substring(2) drops exactly the leading break.
		sSQL = sSQL.Substring(2)
		Try
			oCmd = New OleDb.OleDbCommand()
			With oCmd
				.Connection = oConn
				.CommandTimeout = 9999
				.CommandText = sSQL
			End With
			oCmd.ExecuteNonQuery()
		Catch ex As Exception
			' Callers treat False as fatal and stop their mode before touching the cross-reference
			' tables.
			Return False
		End Try

		sSQL = ""
		sSQL = sSQL & vbCrLf & "IF NOT EXISTS"
		sSQL = sSQL & vbCrLf & "  (SELECT *"
		sSQL = sSQL & vbCrLf & "     FROM sys.objects SO"
		sSQL = sSQL & vbCrLf & "          inner join sys.indexes SI"
		sSQL = sSQL & vbCrLf & "                  ON SI.[object_id] = SO.[object_id]"
		sSQL = sSQL & vbCrLf & "                 AND SI.[name] = 'IX_DocID'"
		sSQL = sSQL & vbCrLf & "    WHERE SO.[name] = 'DAIMXref'"
		sSQL = sSQL & vbCrLf & "      AND SO.[type] = 'U')"
		sSQL = sSQL & vbCrLf & "BEGIN"
		' The unique index on (IMDocID, TrackReference) allows lookup by document id; uniqueness
		' holds anyway through the TrackReference primary key.
		sSQL = sSQL & vbCrLf & "  CREATE UNIQUE NONCLUSTERED INDEX"
		sSQL = sSQL & vbCrLf & "         [IX_DocID]"
		sSQL = sSQL & vbCrLf & "      ON [dbo].[DAIMXRef]"
		sSQL = sSQL & vbCrLf & "        ([IMDocID]         ASC,"
		sSQL = sSQL & vbCrLf & "         [TrackReference]  ASC)"
		sSQL = sSQL & vbCrLf & "      ON [PRIMARY]"
		sSQL = sSQL & vbCrLf & "END"
		sSQL = sSQL.Substring(2)
		Try
			oCmd = New OleDb.OleDbCommand()
			With oCmd
				.Connection = oConn
				.CommandTimeout = 9999
				.CommandText = sSQL
			End With
			oCmd.ExecuteNonQuery()
		Catch ex As Exception
			Return False
		End Try

		sSQL = ""
		' The retired table has no key, so the same track reference can be archived many times
		' across sweeps.
		sSQL = sSQL & vbCrLf & "IF NOT EXISTS"
		sSQL = sSQL & vbCrLf & "  (SELECT *"
		sSQL = sSQL & vbCrLf & "     FROM sys.objects SO"
		sSQL = sSQL & vbCrLf & "    WHERE SO.[name] = 'DAIMXrefRetired'"
		sSQL = sSQL & vbCrLf & "      AND SO.[type] = 'U')"
		sSQL = sSQL & vbCrLf & "BEGIN"
		sSQL = sSQL & vbCrLf & "  CREATE TABLE"
		sSQL = sSQL & vbCrLf & "         [dbo].[DAIMXRefRetired]"
		sSQL = sSQL & vbCrLf & "        ([TrackReference]          int,"
		sSQL = sSQL & vbCrLf & "         [IMDocID]                 varchar(500),"
		sSQL = sSQL & vbCrLf & "         [FILEPATH]                varchar(255))"
		sSQL = sSQL & vbCrLf & "      ON [PRIMARY]"
		sSQL = sSQL & vbCrLf & "END"
		sSQL = sSQL.Substring(2)
		Try
			oCmd = New OleDb.OleDbCommand()
			With oCmd
				.Connection = oConn
				.CommandTimeout = 9999
				.CommandText = sSQL
			End With
			oCmd.ExecuteNonQuery()
		Catch ex As Exception
			Return False
		End Try

		Return True

	End Function
	''' <summary>
	''' Builds a query that calls IMGetDocInfo for one track reference; the value goes through CInt,
	''' so only an integer can reach the SQL text and anything else throws.
	''' </summary>
	Private Function GetTRData(sTrackReference As String)

		Dim sSQL As String

		sSQL = "select * from [dbo].[IMGetDocInfo](" & CInt(sTrackReference).ToString() & ")"

		Return sSQL

	End Function
	''' <summary>
	''' Builds the sweep query: diary attachments with no DAIMXRef row matching both track reference
	''' and trimmed file path, each expanded through IMGetDocInfo into the columns the sweep reads.
	''' </summary>
	Private Function GetUnmatchedDiaryAttachments()

		Dim sSQL As String

		sSQL = ""
		sSQL = sSQL & vbCrLf & "SELECT INF.*"
		' Anti-join: the LEFT JOIN with "XR.TrackReference is null" keeps only attachments that
		' have no matching link.
		sSQL = sSQL & vbCrLf & "  FROM (select DAT.[TRACKREFERENCE]"
		sSQL = sSQL & vbCrLf & "          from [dbo].[DiaryAttachments] DAT"
		sSQL = sSQL & vbCrLf & "               LEFT OUTER JOIN [dbo].[DAIMXRef] XR"
		sSQL = sSQL & vbCrLf & "                            ON XR.[TrackReference] = DAT.[TRACKREFERENCE]"
		' Matching on the path as well means an attachment whose file path changed after import
		' counts as unmatched and is imported again.
		sSQL = sSQL & vbCrLf & "                           AND XR.[FILEPATH] = RTRIM(ISNULL(DAT.[FILEPATH], ''))"
		sSQL = sSQL & vbCrLf & "         where XR.[TrackReference] is null) UNM"
		' CROSS APPLY drops attachments for which IMGetDocInfo returns no row.
		sSQL = sSQL & vbCrLf & "        CROSS APPLY [dbo].[IMGetDocInfo](UNM.[TrackReference]) INF"
		sSQL = sSQL.Substring(2)

		Return sSQL

	End Function
	''' <summary>
	''' Maps a lowercase file extension, without its dot, to a profile document-type code; for
	''' example "docx" gives "WORDX" and "csv" gives "EXCEL". An unknown, empty or uppercase
	''' extension gives an empty string.
	''' </summary>
	Private Function SetProfileType(ByVal sExtension As String)

		Dim gsProfileDoc As String

		gsProfileDoc = ""
		' The match is case-sensitive, so callers lowercase the extension first.
		Select Case sExtension
			Case "doc", "rtf"
				gsProfileDoc = "WORD"
			Case "docx"
				gsProfileDoc = "WORDX"
			Case "dot", "dotx"
				gsProfileDoc = "WORDXT"
			Case "txt"
				gsProfileDoc = "ANSI"
			Case "pdf"
				gsProfileDoc = "ACROBAT"
			Case "gif"
				gsProfileDoc = "GIF"
			Case "xls", "csv"
				gsProfileDoc = "EXCEL"
			Case "xlsx"
				gsProfileDoc = "EXCELX"
			Case "html", "htm"
				gsProfileDoc = "HTML"
			Case "ppt"
				gsProfileDoc = "PPT"
			Case "pptx"
				gsProfileDoc = "PPTX"
			Case "jpg", "jpeg"
				gsProfileDoc = "JPEG"
			Case "pub"
				gsProfileDoc = "PUB"
			Case "vsd"
				gsProfileDoc = "VISIO"
			Case "tif", "tiff"
				gsProfileDoc = "TIFF"
			Case "bmp"
				gsProfileDoc = "BMP"
			Case "xml"
				gsProfileDoc = "XML"
			Case "wmf"
				gsProfileDoc = "WMF"
			Case "msg"
				gsProfileDoc = "MIME"
			Case "png"
				gsProfileDoc = "PNG"
		End Select

		Return gsProfileDoc

	End Function
	''' <summary>
	''' Maps a class or its short code to a destination folder path, with "\Documents\Legal" as the
	''' default for unknown classes; for example "LTR" gives "\Correspondence\Letters".
	''' </summary>
	Private Function SetDestination(ByVal sClass As String)

		Dim gsDestination As String

		gsDestination = "\Documents\Legal"
		Select Case sClass
			Case "ATTNOTES", "ATN"
				gsDestination = "\Correspondence\Attendance / Notes"
			Case "LETTER", "LTR"
				gsDestination = "\Correspondence\Letters"
			Case "MEMO", "MEM"
				gsDestination = "\Correspondence\Memo"
			Case "LEGAL", "COR"
				gsDestination = "\Documents\Legal"
			Case "DOC"
				gsDestination = "\Documents\Legal"
			Case "FAX"
				gsDestination = "\Correspondence\Fax"
		End Select

		Return gsDestination

	End Function
	''' <summary>
	''' Returns the shared database connection, logging on and loading the server settings on first
	''' use. The handler is cached in moConn only after the configuration query succeeds; any
	''' failure tears the connection down and returns Nothing.
	''' </summary>
	Friend Function DBConnection() As Global.System.Data.OleDb.OleDbConnection

		' create database connection
		Dim oHandler As KHData
		Dim sSQL As String
		Dim oDR As OleDb.OleDbDataReader = Nothing
		Dim oCmd As OleDb.OleDbCommand = Nothing

		' Later calls reuse the cached handler, so logon, credentials and settings are loaded once
		' per run.
		If moConn IsNot Nothing Then
			Return moConn.KeyhouseConnection
		Else

			'create database connection and log on
			If Not ComponentLogon.LogonHandler.LogonToKeyhouse("DorreRa") Then
				' A failed logon also clears any half-built state so that a later call starts
				' over.
				DestroyConnection()
				Return Nothing
			End If

			' create data connection
			oHandler = New KHData
			' Handler credentials are loaded right after the data handler is created, so
			' IManageUser and IManagePassword are ready before any adapter connects.
			SetHandlerCode(oHandler, ComponentLogon.LogonHandler.sHandler)

			' get settings
			sSQL = "[dbo].[ky_NETSPGetImanageCfg]"
			Try
				oCmd = New OleDb.OleDbCommand()
				With oCmd
					.Connection = oHandler.KeyhouseConnection
					.CommandTimeout = 9999
					.CommandText = sSQL
				End With
				oDR = oCmd.ExecuteReader
				' Only the first configuration row is read; with no row the server settings stay
				' unset but the connection is still cached.
				If oDR.Read Then
					gsIManageDatabase = oDR.Item("IManageDatabase").ToString
					gsIManageServer = oDR.Item("IManageInstance").ToString
					gsIManageMatterField = oDR.Item("MatterField").ToString
				End If
				oDR.Close()
				oDR = Nothing
				oCmd.Dispose()
				oCmd = Nothing
			Catch ex As Exception
				Try
					If oDR IsNot Nothing Then
						Try
							oDR.Close()
						Catch exR As Exception
						End Try
						oDR = Nothing
					End If
					If oCmd IsNot Nothing Then
						Try
							oCmd.Dispose()
						Catch exC As Exception
						End Try
						oCmd = Nothing
					End If
					Try
						oHandler.CloseConnection()
					Catch exX As Exception
					End Try
					DestroyConnection()
					Return Nothing
				Catch exY As Exception
				End Try
			End Try

			' moConn is assigned only here, after settings were read, so an earlier failure never
			' leaves a half-configured handler cached.
			Try
				moConn = oHandler
				Return oHandler.KeyhouseConnection
			Catch ex As Exception
				DestroyConnection()
				Return Nothing
			End Try

		End If

	End Function
	''' <summary>
	''' Closes and disposes the cached handler and clears moConn so the next DBConnection call logs
	''' on again; errors during cleanup are ignored.
	''' </summary>
	Private Sub DestroyConnection()

		' release existing connection
		If moConn IsNot Nothing Then
			Try
				If moConn.KeyhouseConnection IsNot Nothing Then
					' attempt to reset the database connection
					Try
						moConn.KeyhouseConnection.Close()
					Catch exNull As Exception

					End Try

					Try
						moConn.Dispose()
					Catch exNull As Exception
					End Try
				End If

			Catch ex As Exception

			End Try
			' Cleared even when closing failed, so a broken handler is not handed out again.
			moConn = Nothing
		End If

	End Sub
	''' <summary>
	''' Returns a fresh TEMP\IMHandlerWrk\yyyyMMdd\HHmmss folder, using the same layout and
	''' day-folder cleanup as Main. It falls back to the temp root when creation fails, so callers
	''' get a usable folder path rather than an empty string.
	''' </summary>
	Private Function CreateATempFolder() As String

		Dim sStartPath As String

		Dim sDay As String
		Dim sTime As String
		Dim sEntry As String
		Dim sFullPath As String

		sFullPath = ""

		sStartPath = IO.Path.GetTempPath() & "IMHandlerWrk"

		sDay = Date.Today.ToString("yyyyMMdd")
		sTime = Date.Now.ToString("HHmmss")

		'check if this already exists
		If Not NetworkSecurity.DirectoryExists(sStartPath) Then
			NetworkSecurity.DirectoryCreate(sStartPath)
		End If
		Try
			' Folders from other days are deleted one by one, and a failed delete is skipped so
			' the others are still attempted.
			If NetworkSecurity.DirectoryGetDirectories(sStartPath).Length > 0 Then
				For Each sDirectory As String In NetworkSecurity.DirectoryGetDirectories(sStartPath)
					sEntry = sDirectory.Substring(sDirectory.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
					If sEntry <> sDay Then
						Try
							If NetworkSecurity.DirectoryExists(sDirectory) Then
								NetworkSecurity.DirectoryDelete(sDirectory, True)
							End If
						Catch

						End Try
					End If
				Next
			End If
			If Not NetworkSecurity.DirectoryExists(IO.Path.Combine(sStartPath, sDay)) Then
				NetworkSecurity.DirectoryCreate(IO.Path.Combine(sStartPath, sDay))
			End If
			If Not NetworkSecurity.DirectoryExists(IO.Path.Combine(sStartPath, sDay, sTime)) Then
				NetworkSecurity.DirectoryCreate(IO.Path.Combine(sStartPath, sDay, sTime))
			End If
			' Two calls in the same second share one folder, so files with the same name overwrite
			' each other.
			sFullPath = IO.Path.Combine(IO.Path.GetTempPath(), "IMHandlerWrk", sDay, sTime)
		Catch ex As Exception

		End Try

		' An empty result means the try failed before the path was set, so the temp root is used
		' instead.
		If sFullPath = "" Then sFullPath = IO.Path.GetTempPath()
		Return sFullPath

	End Function

End Module
