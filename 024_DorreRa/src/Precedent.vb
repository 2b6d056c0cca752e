' Opens a precedent file for the user and, when blob storage is switched on, keeps a copy of it in
' Azure in step with the file share. OpenPrecedent first works out the file's path relative to one
' of two root folders and looks up its code in the database if none was given. It then makes sure
' the blob exists, uploading a local copy if it does not, and downloads a fresh copy into a
' mirrored folder tree before passing a path to LaunchPrecedent2. LaunchPrecedent2 opens the file
' in Word or Excel through COM, writes the code and relative path into custom document properties
' through SetDocPropsPrecedentCodeAndLocation, and brings the window forward. UploadPrecedent
' replaces a blob with a local file. Errors from the file system, Azure, the database and COM are
' mostly swallowed and returned as a PrecedentResult.
Imports KHNetworkSecurity
Imports KHAzureFunctions
Imports KHAzureAuthentication
Imports Microsoft.Office.Interop

Public Class Precedent

	''' <summary>
	''' OpenFailed is also returned when the file was handed to the shell instead of being opened
	''' through Office automation.
	''' </summary>
	Public Enum PrecedentResult
		Ok = 0
		FileNotFound = 1
		OpenFailed = 2
	End Enum

	''' <summary>
	''' Overload that always opens the file after any Azure sync.
	''' </summary>
	Public Shared Function OpenPrecedent(ByVal sCode As String, ByVal sPath As String) As PrecedentResult
		Return OpenPrecedent(sCode, sPath, True)
	End Function

	''' <summary>
	''' With bLaunchAfterOpen False, the sync and the existence check still run but Office is not
	''' started. A non-empty sCode skips the database lookup and is later written into the document.
	''' </summary>
	Public Shared Function OpenPrecedent(ByVal sCode As String, ByVal sPath As String, ByVal bLaunchAfterOpen As Boolean) As PrecedentResult
        Dim sFolderPath As String = KHNetworkSecurity.NetworkSecurity.PrecedentsFolder
        Dim sFileSubPath As String = String.Empty
        ' Case-insensitive prefix test: the path counts as on the share only when it starts with
        ' the precedents folder. For example, folder P:\Prec and path p:\prec\Wills\Will.docx
        ' match.
        Dim bIsOnOurFileSharing As Boolean = sPath.ToLower.IndexOf(sFolderPath.ToLower) = 0
        ' With blob storage on, a path under the doc-gen folder is treated the same way. If
        ' neither root matches, sFolderPath goes back to the precedents folder.
        If bIsOnOurFileSharing = False AndAlso Globals.UseAzureBlobStorage = True Then
            sFolderPath = Globals.EvlavelDocGenFolderPath
            bIsOnOurFileSharing = sPath.ToLower.IndexOf(sFolderPath.ToLower) = 0
            If bIsOnOurFileSharing = False Then
                sFolderPath = KHNetworkSecurity.NetworkSecurity.PrecedentsFolder
            End If
        End If

        ' Any other file goes straight to the final LaunchPrecedent2 call with sFileSubPath still
        ' empty, so any code written into it gets an empty location.
        If bIsOnOurFileSharing AndAlso Globals.UseAzureBlobStorage Then
            If String.IsNullOrEmpty(sCode) Then
                Dim ds As System.Data.DataSet = Nothing
                Try
                    ' Looks up the code by full path. A failed query, no rows, or a CODE value
                    ' that CStr cannot convert all leave sCode empty.
                    ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetPrecedentFromFile", New String() {sPath})
                Catch
                End Try
                If ds IsNot Nothing Then
                    If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                        Try
                            sCode = CStr(ds.Tables(0).Rows(0)("CODE"))
                        Catch
                        End Try
                    End If
                    Try
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                End If
            End If
            ' LaunchPrecedent2 skips the property write when the code is empty, so this path opens
            ' the file unchanged.
            If String.IsNullOrEmpty(sCode) Then 'don't have code then we just launch the local copy (if we can find it)
                Return LaunchPrecedent2(String.Empty, sPath, String.Empty, bLaunchAfterOpen)
            Else
                Try
                    ' Removes the matched root to get the relative path, which is also the blob
                    ' name. For example, root P:\Prec and path P:\Prec\Wills\Will.docx give
                    ' \Wills\Will.docx, which becomes Wills\Will.docx once the leading backslash
                    ' is removed below.
                    sFileSubPath = sPath.Substring(sFolderPath.Length)
                Catch
                End Try
                If String.IsNullOrEmpty(sFileSubPath) = False Then
                    If sFileSubPath.Substring(0, 1) = "\" Then
                        sFileSubPath = sFileSubPath.Substring(1)
                    End If
                End If

                Dim bLaunch As Boolean = False

                'check to see if file exists in azure
                Dim azresult As AzureResult = Nothing
                Try
                    ' The blob counts as present only when a result comes back with code Ok. An
                    ' exception or any other code leads to the upload attempts below.
                    azresult = AzureFunctions.DocumentExistsInAzure(sFileSubPath, Globals.AzureBlobStorageTemplatesFolder)
                Catch
                End Try

                If azresult IsNot Nothing Then
                    If azresult.ErrorCode = AzureResult.AzureResultCode.Ok Then
                        bLaunch = True
                    End If
                End If

                If bLaunch = False Then 'may not be in azure yet, try to upload it
                    ' The first upload source is the file at the original path.
                    If NetworkSecurity.FileExists(sPath) Then
                        azresult = Nothing
                        Try
                            azresult = AzureFunctions.UploadDocumentToAzure(sPath, sFileSubPath, Globals.AzureBlobStorageTemplatesFolder)
                        Catch
                        End Try
                        If azresult IsNot Nothing Then
                            If azresult.ErrorCode = AzureResult.AzureResultCode.Ok Then
                                bLaunch = True
                            End If
                        End If
                    Else
                        'file exists locally maybe it just hasn't been moved to azure yet
                        If NetworkSecurity.FileExists(IO.Path.Combine(Globals.EvlavelDocGenFolderPath, sFileSubPath)) Then
                            ' The second source is the same relative path under the doc-gen
                            ' folder. sPath switches to it, so that copy is the one opened if
                            ' later steps fail.
                            sPath = IO.Path.Combine(Globals.EvlavelDocGenFolderPath, sFileSubPath)
                            azresult = Nothing
                            Try
                                azresult = AzureFunctions.UploadDocumentToAzure(sPath, sFileSubPath, Globals.AzureBlobStorageTemplatesFolder)
                            Catch
                            End Try
                            If azresult IsNot Nothing Then
                                If azresult.ErrorCode = AzureResult.AzureResultCode.Ok Then
                                    bLaunch = True
                                End If
                            End If
                        End If
                    End If
                End If

                If bLaunch = False Then 'couldn't find it locally nor in azure
                    ' An empty template path is passed here, so the location property is written
                    ' as empty.
                    Return LaunchPrecedent2(sCode, sPath, String.Empty, bLaunchAfterOpen)
                Else
                    'see if the file already exists locally (pods\main\precedents\subfolderstuff)    if so compare timestamps
                    azresult = Nothing
                    ' Date = Nothing gives the default DateTime. If reading the blob's write time
                    ' fails, that default is stamped on the downloaded file.
                    Dim dtazdate As Date = Nothing
                    Try
                        dtazdate = AzureFunctions.GetDocumentFileTime(sFileSubPath, Globals.AzureBlobStorageTemplatesFolder, AzureFunctions.FileTimeValue.LastWriteTimeUtc, azresult)
                    Catch
                    End Try

                    'create subfolders if necessary
                    azresult = Nothing
                    ' Walks the sub path one backslash at a time and creates each missing folder
                    ' under EvlavelDocGenFolderPath. Example: "Wills\Simple\Will.docx" creates
                    ' Wills, then Wills\Simple, and leaves s = "Will.docx". A sub path without a
                    ' backslash creates nothing.
                    Dim sSoFarPath = Globals.EvlavelDocGenFolderPath
                    Dim s = sFileSubPath
                    While s.IndexOf("\") > -1
                        sSoFarPath = IO.Path.Combine(sSoFarPath, s.Substring(0, s.IndexOf("\")))
                        s = s.Substring(s.IndexOf("\") + 1)
                        ' Creation errors are swallowed, and the loop still goes on to the deeper
                        ' folders.
                        If NetworkSecurity.DirectoryExists(sSoFarPath) = False Then
                            Try
                                NetworkSecurity.DirectoryCreate(sSoFarPath)
                            Catch ex As Exception
                            End Try
                        End If
                    End While

                    Dim bExists As Boolean = False
                    ' On this first pass, a missing local copy is downloaded and given the blob's
                    ' write time. An existing copy is only marked as present.
                    If IO.File.Exists(IO.Path.Combine(sSoFarPath, s)) = False Then 'couldn't find it locally... try to download it
                        azresult = Nothing
                        Try
                            azresult = AzureFunctions.DownloadDocumentFromAzure(sFileSubPath, Globals.AzureBlobStorageTemplatesFolder, sSoFarPath, s)
                        Catch ex As Exception
                        End Try
                        If azresult IsNot Nothing Then
                            If azresult.ErrorCode = AzureResult.AzureResultCode.Ok Then
                                bExists = True
                                Try
                                    IO.File.SetLastWriteTime(IO.Path.Combine(sSoFarPath, s), dtazdate)
                                Catch
                                End Try
                            End If
                        End If
                    Else 'we found it locally. so just delete it.
                        bExists = True
                    End If

                    ' Whichever way bExists became True, the local copy is deleted and downloaded
                    ' again, so the opened file matches the current blob. If the delete fails, the
                    ' file still exists, the second download is skipped, bExists stays False and
                    ' sPath keeps its earlier value.
                    If bExists Then 'delete the local version of the file
                        Try
                            IO.File.Delete(IO.Path.Combine(sSoFarPath, s))
                        Catch
                        End Try
                        bExists = False
                        If IO.File.Exists(IO.Path.Combine(sSoFarPath, s)) = False Then 'couldn't find it locally... try to download it
                            azresult = Nothing
                            Try
                                azresult = AzureFunctions.DownloadDocumentFromAzure(sFileSubPath, Globals.AzureBlobStorageTemplatesFolder, sSoFarPath, s)
                            Catch ex As Exception
                            End Try
                            If azresult IsNot Nothing Then
                                If azresult.ErrorCode = AzureResult.AzureResultCode.Ok Then
                                    bExists = True
                                    Try
                                        IO.File.SetLastWriteTime(IO.Path.Combine(sSoFarPath, s), dtazdate)
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    End If

                    ' Only a successful second download points the launch at the mirrored copy,
                    ' for example EvlavelDocGenFolderPath\Wills\Will.docx.
                    If bExists Then
                        sPath = IO.Path.Combine(sSoFarPath, s)
                    End If

                End If
            End If
        End If
        ' sFileSubPath reaches here empty whenever the Azure branch was skipped.
        Return LaunchPrecedent2(sCode, sPath, sFileSubPath, bLaunchAfterOpen)
    End Function


	''' <summary>
	''' Opens sFile in Word or Excel through COM, or hands other file types to the shell. Control
	''' flows through labels: each Office branch jumps to CLEANUP on success and returns directly on
	''' failure. sTemplatePath is the value stored as the document's location property.
	''' </summary>
	Private Shared Function LaunchPrecedent2(ByVal sCode As String, ByVal sFile As String, ByVal sTemplatePath As String, ByVal bLaunch As Boolean) As PrecedentResult
		Try
			' A missing file, or an error while checking for it, gives FileNotFound before any
			' Office process is touched.
			If NetworkSecurity.FileExists(sFile) = False Then
				Return PrecedentResult.FileNotFound
			End If
		Catch
			Return PrecedentResult.FileNotFound
		End Try

		' With launching off, an existing file is reported as Ok.
		If bLaunch = False Then
			Return PrecedentResult.Ok
		End If

		Try
			Dim oActiveObject As Object
			Dim oWordApp As Word.Application = Nothing
			Dim oExcelApp As Excel.Application = Nothing
			' The extension match ignores case. .txt and .rtf go to Word, and any extension not
			' listed, such as .docm or .xlsm, goes to the shell.
			Select Case IO.Path.GetExtension(sFile).ToLower
				Case ".docx", ".doc", ".txt", ".rtf"
					GoTo OFFICW
				Case ".xlsx", ".xls"
					GoTo OFFICX
				Case Else
					GoTo NOTHANDLED
			End Select

OFFICW:
			Try
				' TryCast turns anything that is not a Word.Application into Nothing, which leads
				' to the shell launch further down.
				oWordApp = TryCast(Globals.GetOrCreateCOMObject("Word.Application"), Word.Application)
			Catch
			End Try

			If oWordApp IsNot Nothing Then
				Try
					' Setting visibility, and reading Documents below, each get one retry after a
					' one-second pause when the first call throws.
					If oWordApp.Visible = False Then
						oWordApp.Visible = True
					End If
				Catch
					Try
						Threading.Thread.Sleep(1000)
						If oWordApp.Visible = False Then
							oWordApp.Visible = True
						End If
					Catch
					End Try
				End Try
				Dim oWordDoc As Word.Document = Nothing
				Dim oDocuments As Word.Documents = Nothing
                Try
                    Try
                        oDocuments = oWordApp.Documents
                    Catch
                        Try
                            Threading.Thread.Sleep(1000)
                            oDocuments = oWordApp.Documents
                        Catch
                        End Try
                    End Try
                    ' If Documents could not be read on either attempt, nothing is opened, yet
                    ' control still reaches CLEANUP and Ok is returned.
                    If oDocuments IsNot Nothing Then
                        Try
                            ' If the open fails, the collection and the application reference are
                            ' released and OpenFailed is returned. Word itself is not quit.
                            oWordDoc = oDocuments.Open(sFile)
                        Catch
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocuments)
                            Catch
                            End Try
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWordApp)
                            Catch
                            End Try
                            Return PrecedentResult.OpenFailed
                        End Try
                    End If
                    If oWordDoc IsNot Nothing Then
                        ' Properties are written only when a code is known, and a failure gets one
                        ' retry after a second.
                        If String.IsNullOrEmpty(sCode) = False Then
                            Try
                                SetDocPropsPrecedentCodeAndLocation(oWordDoc, sCode, sTemplatePath) 'write the ids into the document properties
                            Catch
                                Try
                                    Threading.Thread.Sleep(1000)
                                    SetDocPropsPrecedentCodeAndLocation(oWordDoc, sCode, sTemplatePath) 'write the ids into the document properties
                                Catch
                                End Try
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    ' Any other error in this block releases the document, collection and
                    ' application, quits Word without saving, and forces a collection so the
                    ' references are dropped.
                    If oWordDoc IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWordDoc)
                        Catch
                        End Try
                        oWordDoc = Nothing
                    End If
                    If oDocuments IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocuments)
                        Catch
                        End Try
                        oDocuments = Nothing
                    End If
                    If oWordApp IsNot Nothing Then
                        Try
                            oWordApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWordApp)
                        Catch
                        End Try
                        oWordApp = Nothing
                    End If
                    GC.Collect()
                    ' An error whose text contains 0x800A1066 becomes OpenFailed. Any other error
                    ' is rethrown, but the Try opened at the top of the method catches it, so the
                    ' caller gets Ok.
                    If ex.ToString.IndexOf("0x800A1066") = -1 Then
                        Throw ex
                    Else
                        Return PrecedentResult.OpenFailed
                    End If
                End Try

                Try
                    ' Brings Word and its active document to the front; failures here are ignored.
                    oWordApp.Activate()
                Catch
                End Try

				Try
					oWordApp.ActiveDocument.Activate()
				Catch
				End Try

                ' The document and collection references are released here, while the application
                ' reference is kept for CLEANUP.
                If oWordDoc IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oWordDoc)
                    Catch
                    End Try
                    oWordDoc = Nothing
                End If
                If oDocuments IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocuments)
                    Catch
                    End Try
                    oDocuments = Nothing
                End If
            Else
                Try
                    ' Without Word automation the shell opens the file, and OpenFailed is returned
                    ' even when that succeeds.
                    Process.Start(sFile)
                Catch
                End Try
                Return PrecedentResult.OpenFailed
            End If

            GoTo CLEANUP

OFFICX:
			Try
				' Follows the Word branch but without retries. Visibility errors and a failed
				' Workbooks read are ignored, and a null Workbooks skips the open but still
				' reaches CLEANUP.
				oExcelApp = TryCast(Globals.GetOrCreateCOMObject("Excel.Application"), Excel.Application)
			Catch
			End Try
			If oExcelApp IsNot Nothing Then
				Try
					If oExcelApp.Visible = False Then
						oExcelApp.Visible = True
					End If
				Catch
				End Try

				Dim oExcelWorkbooks As Excel.Workbooks = Nothing
				Dim oExcelWorkbook As Excel.Workbook = Nothing
				Try
					oExcelWorkbooks = oExcelApp.Workbooks
				Catch ex As Exception
                End Try
                If oExcelWorkbooks IsNot Nothing Then
                    Try
                        ' If the open fails, the collection and the application reference are
                        ' released and OpenFailed is returned, leaving Excel running.
                        oExcelWorkbook = oExcelWorkbooks.Open(sFile)
                    Catch
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcelWorkbooks)
                        Catch
                        End Try
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcelApp)
                        Catch
                        End Try
                        Return PrecedentResult.OpenFailed
                    End Try
                End If
                If oExcelWorkbook IsNot Nothing Then
                    If String.IsNullOrEmpty(sCode) = False Then
                        Try
                            SetDocPropsPrecedentCodeAndLocation(oExcelWorkbook, sCode, sTemplatePath) 'write the ids into the document properties
                        Catch
                            Try
                                Threading.Thread.Sleep(1000)
                                SetDocPropsPrecedentCodeAndLocation(oExcelWorkbook, sCode, sTemplatePath) 'write the ids into the document properties
                            Catch
                            End Try
                        End Try
                    End If
                End If
                ' The workbook and collection references are released before CLEANUP, which still
                ' needs the application.
                If oExcelWorkbook IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcelWorkbook)
                    Catch
                    End Try
                    oExcelWorkbook = Nothing
                End If
                If oExcelWorkbooks IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcelWorkbooks)
                    Catch
                    End Try
                    oExcelWorkbooks = Nothing
                End If
                GC.Collect()
                GoTo CLEANUP
            Else
                Try
                    Process.Start(sFile)
                Catch
                End Try
                Return PrecedentResult.OpenFailed
            End If

' The shell opens unsupported types, and OpenFailed is reported whether or not that worked.
NOTHANDLED:
			Try
				Process.Start(sFile)
			Catch
			End Try
			Return PrecedentResult.OpenFailed

' Exactly one of oWordApp and oExcelApp is set on arrival, since each branch assigns only its own
' and jumps here only when it is not Nothing.
CLEANUP:

            If oWordApp IsNot Nothing Then
                Try
                    If oWordApp.Visible = False Then
                        oWordApp.Visible = True
                    End If
                Catch
                End Try
                Try
                    oWordApp.Activate()
                Catch
                End Try

                ' Lets pending messages run before the active window is fetched and passed to
                ' OLEWindow.BringToFore.
                Globals.FWDoEvents()
                Dim oWindow As Object = Nothing
                Try
                    oWindow = oWordApp.ActiveWindow
                Catch
                End Try
                Try
                    If oWindow IsNot Nothing Then
                        OLEWindow.BringToFore(oWindow)
                    End If
                Catch
                End Try
                Try
                    If oWindow IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oWindow)
                    End If
                Catch
                End Try
                oWindow = Nothing
                Try
                    ' Releasing the reference leaves Word running with the opened document.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oWordApp)
                Catch
                End Try
                oWordApp = Nothing

                GC.Collect()
                Return PrecedentResult.Ok
            End If

            If oExcelApp IsNot Nothing Then
                Try
                    If oExcelApp.Visible = False Then
                        oExcelApp.Visible = True
                    End If
                Catch
                End Try
                Try
                    oExcelApp.ActiveWorkbook.Activate()
                Catch
                End Try

                Globals.FWDoEvents()
                Dim oWindow As Object = Nothing
                Try
                    oWindow = oExcelApp.ActiveWindow
                Catch
                End Try
                Try
                    If oWindow IsNot Nothing Then
                        OLEWindow.BringToFore(oWindow)
                    End If
                Catch
                End Try
                Try
                    If oWindow IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oWindow)
                    End If
                Catch
                End Try
                oWindow = Nothing
                Try
                    ' Releasing the reference leaves Excel running with the opened workbook.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcelApp)
                Catch
                End Try
                oExcelApp = Nothing

                GC.Collect()
                Return PrecedentResult.Ok
            End If
        Catch
        End Try

        ' Reached when an exception ends up in the outer Catch.
        Return PrecedentResult.Ok
    End Function

	''' <summary>
	''' Writes the code and location into the custom properties EvlavelPrecedentCode and
	''' EvlavelPrecedentLocation, adding them as text properties when absent. The document is
	''' late-bound and reached through reflection, so one routine serves both a Word document and an
	''' Excel workbook. Errors are logged through Application.LogDebugError and not rethrown.
	''' DebuggerHidden keeps the debugger from stepping into it.
	''' </summary>
	<DebuggerHidden()> _
	Private Shared Sub SetDocPropsPrecedentCodeAndLocation(ByVal oDoc As Object, ByVal sPrecedentCode As String, ByVal sPrecedentLocation As String)
		Dim sLocation As String = String.Empty
		Dim oProperties As Object = Nothing
		Dim oTyp As Type = Nothing
		Dim oPrecedentCodeProperty As Object = Nothing
		Dim oPrecedentLocationProperty As Object = Nothing

		Try
			Try
				If oDoc IsNot Nothing Then
					oProperties = oDoc.CustomDocumentProperties
				End If
				If oProperties IsNot Nothing Then
					oTyp = oProperties.GetType()
				End If
			Catch ex As Exception
				Application.LogDebugError(ex, "SetDocPropsPrecedentCodeAndLocation", "Trying to get CustomDocumentProperties and Type")
			End Try

			If oTyp IsNot Nothing Then
				Try
					' A failed lookup leaves the variable Nothing, which is what triggers the Add
					' below.
					oPrecedentCodeProperty = oTyp.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oProperties, New Object() {"EvlavelPrecedentCode"})
				Catch
				End Try
				Try
					oPrecedentLocationProperty = oTyp.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oProperties, New Object() {"EvlavelPrecedentLocation"})
				Catch
				End Try
			End If

			If oPrecedentCodeProperty Is Nothing Then
				Try
					If oTyp IsNot Nothing Then
						' The Add arguments are name, LinkToContent False, string type and value.
						' A new property therefore already holds sPrecedentCode, and the
						' comparison below finds no difference.
						oPrecedentCodeProperty = oTyp.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, oProperties, New Object() {"EvlavelPrecedentCode", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sPrecedentCode})
					End If
				Catch ex As Exception
					Application.LogDebugError(ex, "SetDocPropsPrecedentCodeAndLocation", "Trying to add EvlavelPrecedentCode property")
				End Try
			End If
			If oPrecedentCodeProperty IsNot Nothing Then
				sLocation = "trying to set EvlavelPrecedentCode"
				' Late-bound read and write. The value is assigned only when it differs, so an
				' equal value is not written again.
				If oPrecedentCodeProperty.value <> sPrecedentCode Then
					oPrecedentCodeProperty.value = sPrecedentCode
				End If
			End If

			If oPrecedentLocationProperty Is Nothing Then
				Try
					If oTyp IsNot Nothing Then
						oPrecedentLocationProperty = oTyp.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, oProperties, New Object() {"EvlavelPrecedentLocation", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sPrecedentLocation})
					End If
				Catch ex As Exception
					Application.LogDebugError(ex, "SetDocPropsPrecedentCodeAndLocation", "Trying to add EvlavelPrecedentCode property")
				End Try
			End If
			If oPrecedentLocationProperty IsNot Nothing Then
				sLocation = "trying to set PrecedentLocation"
				' sPrecedentLocation may be empty, for example when OpenPrecedent found no
				' relative path, and that empty value is then stored.
				If oPrecedentLocationProperty.value <> sPrecedentLocation Then
					oPrecedentLocationProperty.value = sPrecedentLocation
				End If
			End If

		Catch ex As Exception
			Application.LogDebugError(ex, "SetDocPropsPrecedentCodeAndLocation", "Unexpected error " & sLocation)
		End Try

		' All three references are released whether or not the writes succeeded, and GC.Collect
		' follows to finalize any remaining wrappers.
		If oPrecedentCodeProperty IsNot Nothing Then
			Try
				System.Runtime.InteropServices.Marshal.ReleaseComObject(oPrecedentCodeProperty)
			Catch
			End Try
		End If
		If oPrecedentLocationProperty IsNot Nothing Then
			Try
				System.Runtime.InteropServices.Marshal.ReleaseComObject(oPrecedentLocationProperty)
			Catch
			End Try
		End If
		If oProperties IsNot Nothing Then
			Try
				System.Runtime.InteropServices.Marshal.ReleaseComObject(oProperties)
			Catch
			End Try
		End If
		oPrecedentCodeProperty = Nothing
		oPrecedentLocationProperty = Nothing
		oProperties = Nothing
		oTyp = Nothing

		GC.Collect()
	End Sub

	''' <summary>
	''' Replaces the blob named sTemplatePath in the templates folder with the local file sFilePath
	''' by deleting it and then uploading. Only a successful upload returns Ok. Any failure,
	''' including a missing local file, returns FileNotFound.
	''' </summary>
	Public Shared Function UploadPrecedent(ByVal sTemplatePath As String, ByVal sFilePath As String) As PrecedentResult
		Dim bExists As Boolean = False
		Try
			bExists = NetworkSecurity.FileExists(sFilePath)
		Catch
		End Try
		If bExists = False Then
			Return PrecedentResult.FileNotFound
		End If

		Dim azresult As AzureResult = Nothing
		Try
			' bExists is already True from the local check, so this test cannot change it and the
			' delete below is always tried.
			azresult = AzureFunctions.DocumentExistsInAzure(sTemplatePath, Globals.AzureBlobStorageTemplatesFolder)
		Catch
		End Try

		If azresult IsNot Nothing Then
			If azresult.ErrorCode = AzureResult.AzureResultCode.Ok Then
				bExists = True
			End If
		End If

		If bExists Then
			azresult = Nothing
			Try
				' Only an Ok delete clears bExists. Otherwise the upload is skipped and
				' FileNotFound is returned.
				azresult = AzureFunctions.DeleteAzureDocument(sTemplatePath, Globals.AzureBlobStorageTemplatesFolder)
			Catch
			End Try
			If azresult IsNot Nothing Then
				If azresult.ErrorCode = AzureResult.AzureResultCode.Ok Then
					bExists = False
				End If
			End If
		End If

		If bExists = False Then
			azresult = Nothing
			Try
				azresult = AzureFunctions.UploadDocumentToAzure(sFilePath, sTemplatePath, Globals.AzureBlobStorageTemplatesFolder)
			Catch
			End Try
			If azresult IsNot Nothing Then
				If azresult.ErrorCode = AzureResult.AzureResultCode.Ok Then
					Return PrecedentResult.Ok
				End If
			End If
		End If

		Return PrecedentResult.FileNotFound
	End Function

End Class
