Imports System.Windows
Imports System.Data.OleDb
Imports KHCaseImport
Imports KHDocTextHandler

Partial Public Class Globals


	''' <summary>
	''' These caches are tri-state: 0 means not read yet, 1 means True and 2 means False. Only 0
	''' causes a lookup.
	''' </summary>
	Private Shared mnShowClosePrompt As Integer
	Private Shared mnDisableHardwareAcceleration As Integer
	Private Shared mnDoNotIncludeDiaryTextWhenEmailingAttachments As Integer
	Private Shared mnDoNotIncludeDiaryTextWhenEmailingAttachments_Prompt As Integer

	''dataset of options for debt ledger fields.  Effectively these lists are hardcoded and actually have no table mapped to them
	Private Shared dsDebtLedgerPaymentOptions As DataSet

	''The only AMS in the system
	Private Shared moAMS As KHWPFMatSearch.AdvancedMatterSearchFmw


	'variable to hold full text index lookup

	Private Shared msDiaryHasFullTextIndex As String
	''' <summary>
	''' 0 means not checked yet, 1 means local and 2 means remote or unknown.
	''' </summary>
	Private Shared mnRunningLocally As Integer


	''Load the details of a folder
	Public Shared Sub GetFolderIcon(ByVal nID As Integer, ByRef oImg As Byte())
		Dim oDBImage As DataSet = Nothing
		' oImg stays Nothing on every failure path: a query error, no tables, no "image" column,
		' no rows, or a value that cannot be cast to Byte().
		oImg = Nothing
		Try
			oDBImage = DBCode.FillDataSetWithoutTransactionStayConnected(
				"GetDocFolderUploadedImage",
				nID.ToString()
				)
		Catch
		End Try

		If oDBImage Is Nothing Then
			oImg = Nothing
		Else

#Region "Write image to button"
			If oDBImage.Tables Is Nothing Then
				Try
					oDBImage.Dispose()
					oDBImage = Nothing
					Exit Sub
				Catch

				End Try
			End If
			If oDBImage.Tables.Count = 0 Then
				Try
					oDBImage.Dispose()
					oDBImage = Nothing
					Exit Sub
				Catch

				End Try
			End If
			If oDBImage.Tables(0).Columns Is Nothing Then
				Try
					oDBImage.Dispose()
					oDBImage = Nothing
					Exit Sub
				Catch

				End Try
			End If
			If oDBImage.Tables(0).Columns.Contains("image") = False Then
				Try
					oDBImage.Dispose()
					oDBImage = Nothing
					Exit Sub
				Catch

				End Try
			End If
			If oDBImage.Tables(0).Rows Is Nothing Then
				Try
					oDBImage.Dispose()
					oDBImage = Nothing
					Exit Sub
				Catch

				End Try
			End If
			If oDBImage.Tables(0).Rows.Count = 0 Then
				Try
					oDBImage.Dispose()
					oDBImage = Nothing
					Exit Sub
				Catch

				End Try
			End If

			Try
				' A DBNull or non-binary value fails the cast and leaves oImg as Nothing.
				oImg = CType(oDBImage.Tables(0).Rows(0).Item("image"), Byte())
			Catch

			End Try

			Try
				oDBImage.Dispose()
				oDBImage = Nothing
			Catch

			End Try
#End Region
		End If
	End Sub


	''routine to check if this application is running locally
	Public Shared ReadOnly Property RunningLocally() As Boolean
		Get

			''Have we already checked? How did we go?
			If mnRunningLocally = 0 Then

				Dim sAppDir As String = Reflection.Assembly.GetExecutingAssembly.Location

				''Service cannot access App Domain

				If String.IsNullOrEmpty(sAppDir) Then
					' An empty path, a path shorter than three characters, or a UNC path starting
					' with \\ is treated as remote.
					mnRunningLocally = 2
				ElseIf sAppDir.Length < 3 Then
					mnRunningLocally = 2
				ElseIf sAppDir.Substring(0, 2) = "\\" Then
					mnRunningLocally = 2
				Else

					' Get list of available drives
					Dim oAllDrives() As IO.DriveInfo = Nothing
					Try
						oAllDrives = IO.DriveInfo.GetDrives

					Catch

					End Try

					If oAllDrives Is Nothing Then
						mnRunningLocally = 2
					Else
						For Each oDrive As IO.DriveInfo In oAllDrives
							' This compares the drive root with the first three characters of the
							' path. For example, "C:\Apps\x.exe" gives "c:\". If no drive matches,
							' mnRunningLocally stays 0, the check runs again on the next call, and
							' the result is False.
							If oDrive.RootDirectory.ToString.ToLower = sAppDir.Substring(0, 3).ToLower Then
								' This is the drive where the application resides

								' Check if this is a network drive
								If oDrive.DriveType = IO.DriveType.Network Then

									' It is a network drive, so assume that we are running in REMOTE MODE
									mnRunningLocally = 2
								Else

									' It is a local drive, so assume that we are running LOCALLY
									mnRunningLocally = 1
								End If

							End If
						Next


					End If

				End If

			End If

			If mnRunningLocally = 1 Then
				Return True
			Else
				Return False
			End If

		End Get
	End Property

	Public Shared Sub DoOpenCase(ByVal strCase As String)

		If dtOpenCase Is Nothing = False Then

			dtOpenCase.Stop()
			dtOpenCase = Nothing

		End If

		' Any earlier pending timer has just been stopped and dropped, so when several cases are
		' requested in quick succession only the last one is opened.
		dtOpenCase = New Windows.Forms.Timer

		dtOpenCase.Tag = strCase
		' This is a Windows Forms timer, so the tick runs on the UI message loop after the current
		' event handling has finished, roughly 10 ms later.
		dtOpenCase.Interval = 10
		dtOpenCase.Start()

		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Started Yet Another OpenCase Timer", Nothing)

	End Sub

	Private Shared Sub dtOpenCase_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles dtOpenCase.Tick
		Dim sTag As String = ""
		' The timer is stopped and cleared before any work is done, so each request opens the case
		' once. If the timer is already gone, sTag stays empty and nothing happens.
		If dtOpenCase Is Nothing = False Then
			sTag = dtOpenCase.Tag.ToString
			dtOpenCase.Stop()
			dtOpenCase = Nothing
		End If
		If sTag = "" Then
			Exit Sub
		End If

		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Yet Another OpenCase Timer Ticked", Nothing)

		SetCurrentMatterAndFormFields(sTag)

		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Set Current Matter And Form Fields", Nothing)

		''Now set the current screen
		oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")

		LogNavigation(Reflection.MethodBase.GetCurrentMethod.Name, "Set ClientCaseMain Active", Nothing)

	End Sub

	Public Shared Sub SetCurrentMatterAndFormFields(ByVal sCase As String)
		SetCurrentMatterAndFormFields(sCase, True)
	End Sub

	Public Shared Sub CallDummyCallToDocFolderTree(ByVal sCase As String)

		' The thread is STA and not marked as a background thread, so the process waits for this
		' query to finish. The result is thrown away and any error is swallowed.
		Dim oNewThread As New System.Threading.Thread(Sub() DummyCallToDocFolderTree(sCase))
		oNewThread.SetApartmentState(System.Threading.ApartmentState.STA)
		oNewThread.Start()

	End Sub
	Private Shared Sub DummyCallToDocFolderTree(ByVal sCase As String)
		' This is a background thread call to the GetMatterDocFolderTree which seems (in tests with users) to take an extremely long time. 
		' As currently it is the FIRST call to the database in the document manager it means that the whole thing hangs 
		' By doing a dummy call to it at some other part of the Main Window load seems to allow it to fill the underlying database cache quickly so that it is quick when called form the Document Manager
		' This is a temporary solution until the underlying cause of the endle

		Try
			DBCode.FillDataSetWithoutTransactionStayConnected(
					   "GetMatterDocFolderTree",
					   sCase
				   )
		Catch
		End Try

	End Sub

	Public Shared Sub SetCurrentMatterAndFormFields(ByVal sCase As String, ByVal bCheckTimer As Boolean)

		''Need to set a new current MATTER if it is different from the current one
		SetCurrentMatterAndFormFields(sCase, bCheckTimer, False)

	End Sub


	Public Shared Sub SetCurrentMatterAndFormFields(ByVal sCase As String, ByVal bCheckTimer As Boolean, ByVal bForced As Boolean)

		Dim nNewMatter As Boolean = False
		' bForced reloads the matter even when the case code has not changed. Without it, a change
		' is detected only when the main window and its current matter exist and the code differs
		' or is empty.
		If bForced Then nNewMatter = True
		If oMainWindow Is Nothing = False Then
			If oMainWindow.moCurrentMatter Is Nothing = False Then
				If String.IsNullOrEmpty(oMainWindow.moCurrentMatter.MatterCode) Then
					nNewMatter = True
				Else
					If sCase <> oMainWindow.moCurrentMatter.MatterCode Then
						nNewMatter = True
					End If
				End If

			End If

		End If

		If nNewMatter Then
			oMainWindow.moCurrentMatter.SetCurrentMatter(sCase)
		End If

		' Timer handling runs only when the case really changes. A stopped timer is restarted
		' first, then the running timer is either auto-posted or deleted if it is zero. After
		' that, any existing timer for the new case is picked up.
		If bCheckTimer And nNewMatter Then
			If NewTimerPopup.SyncRequired Then

				''Save existing time if it has a billing amount
				If NewTimerPopup.TimerIsVisible Then
					NewTimerPopup.RestartCurrentTimerIfStopped()
				End If

				If NewTimerPopup.AutoPostTimerOnCaseChange Then
					''Never need to prompt for autopost as it always postes the timer to the existing diary item
					''So right at the moment NO POP UP REQUIRED
					NewTimerPopup.DoAutoPost(oMainWindow)

				Else
					NewTimerPopup.DeleteZeroRunningTimer()

				End If


				If NewTimerPopup.TimerIsVisible Then

					''Set up the overall timer record for this one

					NewTimerPopup.AddPossibleExistingTimer(sCase)

				End If


			End If

		End If

		''Now set the top bar info
		If nNewMatter Then
			' The top bar is refreshed before NewMatterSelected, which is run here once per change
			' of case.
			SetTopBarClientCase()

			''Set the current screen to its latest value
			''NewMatterSelected used to be called by  MainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector_MatterIsSelected
			''But it was being called TWICE because of a bug elsewhere.
			NewMatterSelected()
		End If

	End Sub


	''Tidy up issue around showing the Main top bar.
	Public Shared Sub SetTopBarClientCase()
		FWDoEvents()
		BusyOrNot.SetBusy()

		With oMainWindow

			.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = .moCurrentMatter.MatterCode
			.ctrTopBar.ctrTopBarClientCase.lblClientName.Text = .moCurrentMatter.ClientName
			.ctrTopBar.ctrTopBarClientCase.lblMatterDescription.Text = .moCurrentMatter.TopBarMatterDescription
			.ctrTopBar.ctrTopBarClientCase.lblPhoneNo.Text = .moCurrentMatter.ClientTelNo

			.ctrTopBar.ctrTopBarClientCase.lblPhoneNo.ToolTip = .moCurrentMatter.ClientTelNoTooltip

			.ctrTopBar.ctrTopBarClientCase.lblFe.Text = .moCurrentMatter.FeeEarner
			.ctrTopBar.ctrTopBarClientCase.lblFe.ToolTip = .moCurrentMatter.FeeEarnerName

			.ctrTopBar.ctrTopBarClientCase.ImgCaseClosed.Visibility = If(.moCurrentMatter.Closed, Visibility.Visible, Visibility.Collapsed)

			TopBarBinding()
		End With
	End Sub

	Public Shared Sub TopBarBinding()
		Dim nTotalCount As Integer = 0

		With oMainWindow.moCurrentMatter
			Dim sUser1 As String = .User1
			Dim sUser2 As String = .User2
			Dim sUser3 As String = .User3

			Dim sYourRef As String = .YourRef
			Dim sOldRef As String = .OldRef
			Dim sRecordNo As String = .RecordNo
			Dim sOriginalDebt As String = .OriginalDebt
			Dim sDebtBalance As String = .DebtBalance
		End With


		''MatterDetails bits
		If TopBarMatterDetailsEnabled Then
			''The matter details is enabled - force into display mode

			Dim aTopBarFields As New List(Of TopBarField)

			With oMainWindow.ctrTopBar.ctrTopBarClientCase
				''Leave Ref1 etc here, as it's object
				aTopBarFields.Add(New TopBarField(TopBarRef1Enabled, oMainWindow.moCurrentMatter.User1, .gRef1, .cRef1, .txtRef1, .lblRef1, UserPrompt1 & ":", "(Double click to modify)"))
				aTopBarFields.Add(New TopBarField(TopBarRef2Enabled, oMainWindow.moCurrentMatter.User2, .gRef2, .cRef2, .txtRef2, .lblRef2, UserPrompt2 & ":", "(Double click to modify)"))
				aTopBarFields.Add(New TopBarField(TopBarRef3Enabled, oMainWindow.moCurrentMatter.User3, .gRef3, .cRef3, .txtRef3, .lblRef3, UserPrompt3 & ":", "(Double click to modify)"))
				aTopBarFields.Add(New TopBarField(TopBarYourRefEnabled, oMainWindow.moCurrentMatter.YourRef, .gYourRef, .cYourRef, .txtYourRef, .lblYourRef, YourRefPrompt & ":", "(Double click to modify)"))
				aTopBarFields.Add(New TopBarField(TopBarOldRefEnabled, oMainWindow.moCurrentMatter.OldRef, .gOldRef, .cOldRef, .txtOldRef, .lblOldRef, "", "(Double click to modify)"))
				aTopBarFields.Add(New TopBarField(TopBarRecordNoEnabled, oMainWindow.moCurrentMatter.RecordNo, .gRecNo, .cRecNo, .txtRecNo, .lblRecNo, "", "(Double click to modify)"))
				aTopBarFields.Add(New TopBarField(TopBarOriginalDebtEnabled, oMainWindow.moCurrentMatter.OriginalDebt, .gOriginalDebt, .cOriginalDebt, .txtOriginalDebt, .lblOriginalDebt, "", "(Double click to modify)"))
				' The debt balance passes an empty hint, so its tooltip is only the value.
				aTopBarFields.Add(New TopBarField(TopBarDebtBalanceEnabled, oMainWindow.moCurrentMatter.DebtBalance, .gDebtBalance, .cDebtBalance, .txtDebtBalance, .lblDebtBalance, "", String.Empty))
			End With

			''Text Field is always safe for null, but has a K-I-S-S immutable interface

			For Each oTopBarField As TopBarField In aTopBarFields
				If oTopBarField.Enabled Then
					' Each field is handled in its own Try, so one failing field is logged and the
					' remaining fields are still laid out.
					Try
						oTopBarField.Grid.Visibility = Visibility.Visible
						' Enabled fields share the free width equally. Disabled ones use Auto
						' width while collapsed, so they take no space.
						oTopBarField.Column.Width = New GridLength(1, GridUnitType.Star)
						oTopBarField.TextField.Visibility = Visibility.Visible
						oTopBarField.Label.Visibility = Visibility.Visible

						' An empty override keeps the label's current text. Old ref, record no and
						' the debt fields rely on this.
						If Not String.IsNullOrEmpty(oTopBarField.OverrideLabel) Then
							oTopBarField.Label.Text = oTopBarField.OverrideLabel

						End If

						oTopBarField.TextField.Text = oTopBarField.DisplayText

						oTopBarField.Grid.ToolTip = oTopBarField.DisplayText

						If Not String.IsNullOrEmpty(oTopBarField.GridTooltip) Then
							If Not String.IsNullOrEmpty(oTopBarField.DisplayText) Then
								' The tooltip is built from the display text and the hint. For
								' example, "ABC" with the hint becomes "ABC", a blank line, then
								' "(Double click to modify)". With empty text it is only the hint.
								oTopBarField.Grid.ToolTip = oTopBarField.Grid.ToolTip + vbCrLf + vbCrLf
							End If
							oTopBarField.Grid.ToolTip += oTopBarField.GridTooltip
						End If
					Catch ex As Exception
						Application.LogHandledError(ex)

					End Try
				Else
					oTopBarField.Grid.Visibility = Visibility.Collapsed
					oTopBarField.Column.Width = GridLength.Auto
					oTopBarField.TextField.Visibility = Visibility.Collapsed
					oTopBarField.Label.Visibility = Visibility.Collapsed
				End If
				nTotalCount += 1
			Next
			If nTotalCount = 0 Then
				oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG1.Visibility = Visibility.Collapsed
			Else
				oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG1.Visibility = Visibility.Visible
			End If
		Else
			''The matter details is disabled. Force hide.
			oMainWindow.ctrTopBar.ctrTopBarClientCase.gBG1.Visibility = Visibility.Collapsed
		End If

	End Sub

	Public Shared ReadOnly Property DiaryHasFullTextIndex() As Boolean
		Get
			If msDiaryHasFullTextIndex = "Yes" Then
				Return True
			End If

			If msDiaryHasFullTextIndex = "No" Then
				Return False
			End If

			' The value is set to "No" before the query, so a failed or unreadable lookup is not
			' retried and the property stays False for the rest of the session.
			msDiaryHasFullTextIndex = "No"
			Dim oSet As DataSet = Nothing
			Try
				oSet = DBCode.FillDataSetWithoutTransactionStayConnected(
					   "HasDiaryFullTextIndex"
				   )
			Catch
				' We can't interrogate the databse so just return false
				Return False
			End Try

			If oSet Is Nothing Then
				Return False
			End If

			If oSet.Tables.Count = 0 Then
				oSet.Dispose()
				oSet = Nothing
				Return False
			End If

			If oSet.Tables(0).Rows.Count = 0 Then
				oSet.Dispose()
				oSet = Nothing
				Return False
			End If

			Try
				' If the column is missing or does not convert to Boolean, the cached value stays
				' "No".
				If CBool(oSet.Tables(0).Rows(0)("DiaryHasFullTextIndex")) Then
					msDiaryHasFullTextIndex = "Yes"
				End If
			Catch ex As Exception
				''Nop
			End Try
			oSet.Dispose()
			oSet = Nothing

			''Done
			If msDiaryHasFullTextIndex = "Yes" Then
				Return True
			Else
				Return False
			End If

		End Get
	End Property

	''Returns Advanced Matter Search Object created on demand
	Public Shared ReadOnly Property AMS() As KHWPFMatSearch.AdvancedMatterSearchFmw
		Get
			' One search control is created lazily and reused for the whole session.
			If moAMS Is Nothing Then
				moAMS = New KHWPFMatSearch.AdvancedMatterSearchFmw
				moAMS.HorizontalAlignment = HorizontalAlignment.Stretch
				moAMS.VerticalAlignment = VerticalAlignment.Stretch
				moAMS.Margin = New Thickness(0)
				moAMS.StartExpanded = True
				' The handler is set on the shared class member only when the instance is first
				' created.
				KHWPFMatSearch.AdvancedMatterSearchFmw.msCurrentHandler = CurrentUser.msCurrentHandler
				moAMS.ShowOpenClosedOptions = True
			End If
			''Done
			Return moAMS
		End Get
	End Property

	Public Shared Property ShowClosePrompt() As Boolean
		Get

			' With no current handler this returns False and caches nothing, so the setting is
			' read once a handler is known.
			If String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then
				Return False
			End If

			If mnShowClosePrompt = 0 Then
				Dim oPrompt As DataTable

				Dim oParam(1) As OleDbParameter
				oParam(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
				oParam(1) = New OleDbParameter("@key", "ClosePrompt")
				oPrompt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParam)
				' When no setting row exists, mnShowClosePrompt stays 0, so the query runs again
				' on every read.
				If oPrompt.Rows.Count > 0 Then
					' Only the exact text "True" turns the prompt on.
					If oPrompt.Rows(0).Item(0) = "True" Then
						mnShowClosePrompt = 1
					Else
						mnShowClosePrompt = 2
					End If
				End If
			End If
			If mnShowClosePrompt = 1 Then Return True
			Return False

		End Get
		Set(ByVal value As Boolean)

			' This changes only the cached value for this session. Nothing is written to the
			' database here.
			If value Then
				mnShowClosePrompt = 1
			Else
				mnShowClosePrompt = 2
			End If

		End Set
	End Property


	Public Shared Property DisableHardwareAcceleration() As Boolean
		Get

			If mnDisableHardwareAcceleration = 0 Then
				' A missing registry value defaults to "True", so hardware acceleration is
				' disabled unless the value is exactly "False".
				If RegCode.GetAppRegistryKey.GetValue("DisableHardwareAcceleration", "True") = "False" Then
					' Hardware Acceleration - NOT DISABLED (Defaulted to NOT disabled)
					mnDisableHardwareAcceleration = 2

				Else
					' Hardware Acceleration - DISABLED (default)
					mnDisableHardwareAcceleration = 1


				End If

			End If
			If mnDisableHardwareAcceleration = 2 Then Return False
			Return True

		End Get
		Set(ByVal value As Boolean)

			Dim oRegKey As Microsoft.Win32.RegistryKey

			oRegKey = RegCode.GetAppRegistryKey
			If value Then

				' Hardware Acceleration - DISABLED
				mnDisableHardwareAcceleration = 1

				' Set REGISTRY ITEM
				oRegKey.SetValue("DisableHardwareAcceleration", "True")

				' NOW SET (If possible)
				System.Windows.Media.RenderOptions.ProcessRenderMode = System.Windows.Interop.RenderMode.SoftwareOnly

			Else


				' Hardware Acceleration - NOT DISABLED
				mnDisableHardwareAcceleration = 2

				' Set REGISTRY ITEM
				oRegKey.SetValue("DisableHardwareAcceleration", "False")

				' NOW SET (If possible)
				System.Windows.Media.RenderOptions.ProcessRenderMode = System.Windows.Interop.RenderMode.Default

			End If


		End Set
	End Property

	Public Shared Property DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt() As Boolean
		Get
			If mnDoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = 0 Then
				' The default is True. It is kept if the query fails or no setting row exists, and
				' the query is then not repeated.
				mnDoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = 1
				Try
					Dim oParam(1) As OleDbParameter
					oParam(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
					oParam(1) = New OleDbParameter("@key", "DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt")
					Dim oPrompt As DataSet
					oPrompt = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParam, True)
					If CommonMethods.DataSetSafeToUse(oPrompt, 0) = 0 Then
						If oPrompt.Tables(0).Rows.Count > 0 Then
							' Matching ignores case and surrounding spaces, so " TRUE " counts as
							' true.
							If oPrompt.Tables(0).Rows(0).Item("Value").ToString().ToLower.Trim = "true" Then
								mnDoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = 1
							Else
								mnDoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = 2
							End If
						End If
					End If
				Catch ex As Exception
					Application.LogHandledError(ex)
				End Try
			End If
			If mnDoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = 1 Then Return True
			Return False
		End Get

		Set(ByVal value As Boolean)
			If value = True Then
				mnDoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = 1
				DatabaseWindow.UpdateUserSettings("DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt", "True")
			Else
				mnDoNotIncludeDiaryTextWhenEmailingAttachments_Prompt = 2
				DatabaseWindow.UpdateUserSettings("DoNotIncludeDiaryTextWhenEmailingAttachments_Prompt", "False")
			End If
		End Set

	End Property

	Public Shared Property DoNotIncludeDiaryTextWhenEmailingAttachments() As Boolean
		Get
			If mnDoNotIncludeDiaryTextWhenEmailingAttachments = 0 Then
				' The default is False. It is kept if the query fails or no setting row exists,
				' and the query is then not repeated.
				mnDoNotIncludeDiaryTextWhenEmailingAttachments = 2
				Try
					Dim oParam(1) As OleDbParameter
					oParam(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
					oParam(1) = New OleDbParameter("@key", "DoNotIncludeDiaryTextWhenEmailingAttachments")
					Dim oPrompt As DataSet
					oPrompt = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), oParam, True)
					If CommonMethods.DataSetSafeToUse(oPrompt, 0) = 0 Then
						If oPrompt.Tables(0).Rows.Count > 0 Then
							If oPrompt.Tables(0).Rows(0).Item("Value").ToString().ToLower.Trim = "true" Then
								mnDoNotIncludeDiaryTextWhenEmailingAttachments = 1
							Else
								mnDoNotIncludeDiaryTextWhenEmailingAttachments = 2
							End If
						End If
					End If
				Catch ex As Exception
					Application.LogHandledError(ex)
				End Try
			End If
			If mnDoNotIncludeDiaryTextWhenEmailingAttachments = 1 Then Return True
			Return False
		End Get

		Set(ByVal value As Boolean)
			If value = True Then
				mnDoNotIncludeDiaryTextWhenEmailingAttachments = 1
				DatabaseWindow.UpdateUserSettings("DoNotIncludeDiaryTextWhenEmailingAttachments", "True")
			Else
				mnDoNotIncludeDiaryTextWhenEmailingAttachments = 2
				DatabaseWindow.UpdateUserSettings("DoNotIncludeDiaryTextWhenEmailingAttachments", "False")
			End If
		End Set

	End Property

	Private Shared Sub dsDebtLedgerPaymentOptions_Init()

		' The tables are built only once. They are read by index: 0 is Method, 1 is Type and 2 is
		' Status, so keep this order.
		If dsDebtLedgerPaymentOptions Is Nothing Then

			dsDebtLedgerPaymentOptions = New DataSet

			dsDebtLedgerPaymentOptions.Tables.Add("Method")
			dsDebtLedgerPaymentOptions.Tables(0).Columns.Add("Description")
			' The first row of each table is blank, which gives an empty choice in the lists.
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({""})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Cheque"})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Cash"})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Standing Order"})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Transfer"})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Bank Draft"})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Post Order"})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Money Order"})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Debit Card"})
			dsDebtLedgerPaymentOptions.Tables(0).Rows.Add({"Credit Card"})

			dsDebtLedgerPaymentOptions.Tables.Add("Type")
			dsDebtLedgerPaymentOptions.Tables(1).Columns.Add("Description")
			dsDebtLedgerPaymentOptions.Tables(1).Rows.Add({""})
			dsDebtLedgerPaymentOptions.Tables(1).Rows.Add({"Receipt"})
			dsDebtLedgerPaymentOptions.Tables(1).Rows.Add({"Sent-On"})
			dsDebtLedgerPaymentOptions.Tables(1).Rows.Add({"Direct Payment"})
			dsDebtLedgerPaymentOptions.Tables(1).Rows.Add({"Credit"})
			dsDebtLedgerPaymentOptions.Tables(1).Rows.Add({"Set off"})

			dsDebtLedgerPaymentOptions.Tables.Add("Status")
			dsDebtLedgerPaymentOptions.Tables(2).Columns.Add("Description")
			dsDebtLedgerPaymentOptions.Tables(2).Rows.Add({""})
			dsDebtLedgerPaymentOptions.Tables(2).Rows.Add({"Full Payment"})
			dsDebtLedgerPaymentOptions.Tables(2).Rows.Add({"Part Payment"})
			dsDebtLedgerPaymentOptions.Tables(2).Rows.Add({"Settlement"})

		End If

	End Sub

End Class
