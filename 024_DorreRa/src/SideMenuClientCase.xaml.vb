' Side menu panel for an open client case. It switches the main window's center page and ribbon
' view when a navigation item is clicked. Each page handler records the clicked item in
' moCurrentItem, asks MainCenterForm for the page, sets the Home tab and ribbon view, then
' refreshes the main window's data context. Items that open modal windows (client details, case
' details, linked cases) defer the dialog through a short one-shot timer and reselect
' moCurrentItem, so the highlighted page stays the same. The ledger item either runs an external
' program built from the current matter and waits for it, or shows an in-app ledger page,
' depending on settings. RefreshDataContext also runs whenever the panel's visibility changes; it
' applies access rights and shows or hides the linked cases and print ledger items.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Xpf.Grid
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports KHSkins
Imports KHCommonControls
Imports KHNetworkSecurity

Partial Public Class SideMenuClientCase
    Implements ISideBar
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' One-shot timers that postpone opening the client details, case details and linked cases
    ''' dialogs. Each is recreated by its item's click handler and is stopped and released in its
    ''' own Tick handler before the dialog opens.
    ''' </summary>
    Private WithEvents dtClientDetails As System.Windows.Forms.Timer
    Private WithEvents dtCaseDetails As System.Windows.Forms.Timer
    Private WithEvents dtMaintainStrongRoom As System.Windows.Forms.Timer
    Private WithEvents dtLinkedCases As System.Windows.Forms.Timer
    ''' <summary>
    ''' Item whose page is currently shown. Page click handlers set it, and the dialog items
    ''' reselect it after their click. It is cleared when the panel is hidden, so the next
    ''' RefreshDataContext reads it again from the nav bar's selection.
    ''' </summary>
    Private moCurrentItem As NavBarItem

    Public Sub RefreshDataContext() Implements ISideBar.RefreshDataContext
        ' Access rights are applied before the early exits, so they still take effect when the
        ' method returns because of an error state or a hidden panel.
        CurrentUser.SetControlAccess(Me)

        'Exit if there is a error
        If Application.IsDoingError = True Then Return
        ' check if the panel is visible
        If Me.Visibility <> Windows.Visibility.Visible Then
            'panel is invisible soo just exit
            moCurrentItem = Nothing
            Return
        End If
        ' Takes the selected item from the nav bar's active group; this is Nothing when no item
        ' there is selected.
        moCurrentItem = GetCurrentItem()

        ' Runs GetLinkedCases in SELECTCOUNT mode for the current matter's code. The item is shown
        ' only when the count is above zero: 0 hides it and 3 shows it. This needs a current
        ' matter on the main window.
        If Convert.ToInt32(DBCode.ExecuteScalarStayConnected("GetLinkedCases", {Globals.oMainWindow.moCurrentMatter.MatterCode, "SELECTCOUNT"})) > 0 Then
            smLinkedCases.IsVisible = True
        Else
            smLinkedCases.IsVisible = False
        End If
        'Show or hide Print Ledger
        If Globals.PrintLedgerVisibility = "True" Then
            ' The setting is compared with the exact string "True", so values such as "true" or
            ' "1" leave Print Ledger hidden.
            smPrintLedger.IsVisible = True
        Else
            smPrintLedger.IsVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Unlike the plain page items below, this handler logs the navigation, waits out background
    ''' threads and locks the side menu while the page loads.
    ''' </summary>
    Private Sub smCaseDiary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smCaseDiary.Click

        Globals.LogNavigation("Case Diary Click", "start", Nothing)
        ' When a background thread is running, a wait dialog is shown first. If the thread is
        ' still running after that dialog returns, the click is dropped without navigating.
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Return
        End If

        ' The side menu stops taking hits while the page is built, so a second click can't start
        ' another navigation. FWDoEvents lets the UI apply that change before the slow work
        ' begins.
        Globals.oMainWindow.MainSideMenu.IsHitTestVisible = False
        Globals.FWDoEvents()
        moCurrentItem = smCaseDiary
        With Globals.oMainWindow
            .MainCenterForm.GetCaseDiaryPage()
            .MainRibbonBar.grbHome.SetView("ClientCase")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
        ' Input is restored and the message pump is run again so the menu answers the next click.
        Globals.oMainWindow.MainSideMenu.IsHitTestVisible = True
        Globals.FWDoEvents()
    End Sub

    Private Sub smDocumentManager_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smDocumentManager.Click

        ' Same thread guard and menu lock as Case Diary, but without navigation logging.
        If Threaders.IsThreading Then
            ThreadingPleaseWait.DoThreadingPleaseWait()
            If Threaders.IsThreading Then Return
        End If

        Globals.oMainWindow.MainSideMenu.IsHitTestVisible = False
        Globals.FWDoEvents()
        moCurrentItem = smDocumentManager
        With Globals.oMainWindow
            .MainCenterForm.GetCaseDocumentsPage()
            .MainRibbonBar.grbHome.SetView("CaseDocuments")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
        Globals.oMainWindow.MainSideMenu.IsHitTestVisible = True
        Globals.FWDoEvents()

    End Sub

    ''' <summary>
    ''' Picks one of three ledger routes. With EnableP4WLink on, the program at P4WProgramPath runs
    ''' with barrister and team codes split from the matter's User1 field. Otherwise, on SAM4 with
    ''' bAppIsSam4b False, the program at SAM4AccFunctionsLocation runs for the matter. In every
    ''' other case the in-app ledger page is shown.
    ''' </summary>
    Private Sub smACLedger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smACLedger.Click

        Dim bUseP4WLink As Boolean = CommonMethods.GetSystemSettingsBool("EnableP4WLink", False)
        Dim sProgramPath As String = SharedProc.GetConfigurationSetting("P4WProgramPath")
        Dim sCodePattern As String = SharedProc.GetConfigurationSetting("P4WPattern")

        ' Holds the result of Process.Start. The program is waited on only if it reports that a
        ' process started.
        Dim bOK As Boolean = False

        If bUseP4WLink = True Then 'POST4WINS

            ' A missing path and an empty path both show the missing-path message and leave before
            ' any process is created.
            If sProgramPath Is Nothing Then
                Dim lsButtons As New List(Of String)
                lsButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), _
                            ResCode.GetResourceString("P4WMissingPathMessage"),
                            ResCode.GetResourceString("P4WGeneralProblemHeader"), _
                            MessageDialog.IconType.Information, _
                            lsButtons, Nothing, 1)
                Exit Sub
            End If

            If String.IsNullOrEmpty(sProgramPath) Then
                Dim lsButtons As New List(Of String)
                lsButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), _
                            ResCode.GetResourceString("P4WMissingPathMessage"),
                            ResCode.GetResourceString("P4WGeneralProblemHeader"), _
                            MessageDialog.IconType.Information, _
                            lsButtons, Nothing, 1)
                Exit Sub
            End If

            ' The file is checked through NetworkSecurity.FileExists, which gives a separate
            ' not-found message from the missing-path case.
            If NetworkSecurity.FileExists(sProgramPath) = False Then
                Dim lsButtons As New List(Of String)
                lsButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), _
                            ResCode.GetResourceString("P4WProgramNotFoundMessage"),
                            ResCode.GetResourceString("P4WGeneralProblemHeader"), _
                            MessageDialog.IconType.Information, _
                            lsButtons, Nothing, 1)
                Exit Sub
            End If

            Dim oProcess As Process = Nothing

            Try
                Dim sBarrister As String = ""
                Dim sTeam As String = ""

                ' Regex.Split with the P4WPattern setting must give exactly two pieces: the first
                ' is the barrister code and the second the team code. For example, a slash pattern
                ' and User1 "AB/T1" give "AB" and "T1", while "AB" alone gives one piece and
                ' leaves both codes empty. Exceptions thrown here are caught and logged below, and
                ' no program starts.
                Dim lsChunks() As String = Regex.Split(Globals.oMainWindow.moCurrentMatter.User1, sCodePattern)
                If lsChunks.Count = 2 Then 'it should match the pattern.
                    sBarrister = lsChunks(0)
                    sTeam = lsChunks(1)
                End If
                ' If either code is empty, including when the split did not give two pieces, the
                ' invalid-code message names the field by its configured prompt. When no prompt is
                ' set, it falls back to "User1".
                If String.IsNullOrEmpty(sBarrister) Or String.IsNullOrEmpty(sTeam) Then
                    Dim sUserPrompt As String = Globals.UserPrompt1
                    If String.IsNullOrEmpty(sUserPrompt) Then sUserPrompt = "User1"
                    Dim lsButtons As New List(Of String)
                    lsButtons.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), _
                                ResCode.GetResourceString("P4WInvalidCodeMessage", _
                                sUserPrompt), _
                                ResCode.GetResourceString("P4WGeneralProblemHeader"), _
                                MessageDialog.IconType.Information, _
                                lsButtons, Nothing, 1)
                    Exit Sub
                End If

                oProcess = New System.Diagnostics.Process
                oProcess.StartInfo.FileName = sProgramPath
                oProcess.StartInfo.UseShellExecute = False
                oProcess.StartInfo.RedirectStandardOutput = False
                ' The working directory is the path up to its last backslash. A path with no
                ' backslash makes Substring throw, which the Catch below logs.
                oProcess.StartInfo.WorkingDirectory = sProgramPath.Substring(0, sProgramPath.LastIndexOf("\"))
                ' Double quotes are removed from each code before it is wrapped in quotes, which
                ' keeps the quoting balanced. Barrister AB and team T1 give: /cmdFinLed /arg1="AB"
                ' /arg2="T1".
                oProcess.StartInfo.Arguments = "/cmdFinLed " & _
                "/arg1=" & """" & sBarrister.Replace("""", "") & """" & " " & _
                "/arg2=" & """" & sTeam.Replace("""", "") & """"
                bOK = oProcess.Start()
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try

            ' Cleanup runs whenever a Process object was created, even if Start failed. Each step
            ' has its own empty Catch, so a failure while waiting or closing doesn't skip Dispose.
            If Not oProcess Is Nothing Then
                Try
                    If bOK = True Then
                        ' Only a process that actually started is waited on, through the helper
                        ' given this panel's window.
                        WaitForProcessToExit.DoWaitForProcessToExit(oProcess, Window.GetWindow(Me))
                    End If
                Catch ex As Exception
                End Try
                Try
                    oProcess.Close()
                Catch ex As Exception
                End Try
                Try
                    oProcess.Dispose()
                Catch ex As Exception
                End Try
                oProcess = Nothing
            End If

        Else
            ' bAppIsSam4b is True when UseDotNetSAM4Billing is 1, or when it is 2 and the user
            ' preference is True. Any other value, such as 0, leaves it False.
            Dim bAppIsSam4b As Boolean = False
            If Globals.UseDotNetSAM4Billing = 1 Then
                bAppIsSam4b = True
            ElseIf Globals.UseDotNetSAM4Billing = 2 And Globals.UseDotNetSAM4BillingUserPreference = True Then
                bAppIsSam4b = True
            End If

            ' This external route runs only on SAM4 with bAppIsSam4b False. When
            ' SAM4AccFunctionsLocation is empty the click does nothing at all, and moCurrentItem
            ' is never changed on this route.
            If Globals.IsSAM4 And bAppIsSam4b = False Then
                'Call SAM4 Ledger Procedure if we are using a SAM4 Billing Version and the UseDotNetSAM4Billing setting is not 1 or UseDotNetSAM4Billing is 2 and UseDotNetSAM4BillingUserPreference is false
                If Not String.IsNullOrEmpty(Globals.SAM4AccFunctionsLocation) Then
                    Dim oProcess As Process = Nothing
                    Dim bIsStarted As Boolean = False
                    Try
                        oProcess = New System.Diagnostics.Process
                        oProcess.StartInfo.FileName = Globals.SAM4AccFunctionsLocation
                        oProcess.StartInfo.UseShellExecute = False
                        oProcess.StartInfo.RedirectStandardOutput = False
                        ' Same folder-from-path rule as the link route: a location with no
                        ' backslash throws here, and the error is logged.
                        oProcess.StartInfo.WorkingDirectory = Globals.SAM4AccFunctionsLocation.Substring(0, Globals.SAM4AccFunctionsLocation.LastIndexOf("\"))
                        'T8460 Add User to cmd line
                        oProcess.StartInfo.Arguments = "Matter=" & Chr(34) & Replace(Globals.oMainWindow.moCurrentMatter.MatterCode, Chr(34), "") & Chr(34) & " action=LEDGER" & " user=" & CurrentUser.msCurrentHandler
                        bIsStarted = oProcess.Start
                    Catch ex As Exception
                        Application.LogHandledError(ex)
                    End Try
                    ' Same guarded wait, close and dispose sequence as the link route.
                    If Not oProcess Is Nothing Then
                        Try
                            If bIsStarted Then WaitForProcessToExit.DoWaitForProcessToExit(oProcess, Window.GetWindow(Me))
                        Catch
                        End Try
                        Try
                            oProcess.Close()
                        Catch
                        End Try
                        Try
                            oProcess.Dispose()
                        Catch
                        End Try
                        oProcess = Nothing
                    End If
                End If
            Else 'We are on SAM
                ' Only this in-app route records the ledger item as current. It is reached when
                ' the system is not SAM4 or bAppIsSam4b is True, so the SAM4 page below is used
                ' only with bAppIsSam4b True.
                moCurrentItem = smACLedger
                If Globals.IsSAM4 Then
                    With Globals.oMainWindow
                        .MainCenterForm.GetACLedgerPageSAM4()
                        .MainRibbonBar.grbHome.SetView("ACLedger")
                        .MainRibbonBar.SetCurrentTab("Home")
                        .MainRibbonBar.Visibility = Windows.Visibility.Visible
                        .RefreshDataContext()
                    End With

                Else
                    With Globals.oMainWindow
                        .MainCenterForm.GetACLedgerPage()
                        .MainRibbonBar.grbHome.SetView("ACLedger")
                        .MainRibbonBar.SetCurrentTab("Home")
                        .MainRibbonBar.Visibility = Windows.Visibility.Visible
                        .RefreshDataContext()
                    End With
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Plain navigation with no thread guard and no menu lock. This same pattern repeats for the
    ''' remaining page items.
    ''' </summary>
    Private Sub smCaseAssociates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smCaseAssociates.Click
        moCurrentItem = smCaseAssociates
        With Globals.oMainWindow
            .MainCenterForm.GetCaseAssociatesPage()
            .MainRibbonBar.grbHome.SetView("CaseAssociates")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    Private Sub smTimeLedger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smTimeLedger.Click
        moCurrentItem = smTimeLedger
        With Globals.oMainWindow
            .MainCenterForm.GetTimeLedgerPage()
            .MainRibbonBar.grbHome.SetView("TimeLedger")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    ''' <summary>
    ''' Timer that delays rebuilding the other case details page by 500 ms.
    ''' </summary>
    Private WithEvents dtReloadCaseDetails As System.Windows.Forms.Timer
    ''' <summary>
    ''' Any pending reload timer is stopped and disposed before a new one starts. Several calls
    ''' within 500 ms therefore end in a single reload, from the latest call's timer.
    ''' </summary>
    Public Sub ReloadOtherCaseDetailsPage()

        If dtReloadCaseDetails IsNot Nothing Then
            Try
                dtReloadCaseDetails.Stop()
            Catch ex As Exception
            End Try
            Try
                dtReloadCaseDetails.Dispose()
            Catch ex As Exception
            End Try
            dtReloadCaseDetails = Nothing
        End If
        dtReloadCaseDetails = New System.Windows.Forms.Timer
        dtReloadCaseDetails.Interval = 500
        dtReloadCaseDetails.Start()
    End Sub
    ''' <summary>
    ''' Runs once per request. The timer is torn down first. Then any existing other case details
    ''' page is fetched without removing it, taken out of the center grid and disposed, so the page
    ''' requested afterwards is built fresh.
    ''' </summary>
    Private Sub dtReloadCaseDetails_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtReloadCaseDetails.Tick

        If dtReloadCaseDetails IsNot Nothing Then
            Try
                dtReloadCaseDetails.Stop()
            Catch ex As Exception
            End Try
            Try
                dtReloadCaseDetails.Dispose()
            Catch ex As Exception
            End Try
            dtReloadCaseDetails = Nothing
        End If


        Dim otherCaseDetailsPage As OtherCaseDetailsPage = Nothing
        Try
            ' Failures while fetching, removing or disposing the old page are ignored, so the new
            ' page is still requested.
            otherCaseDetailsPage = Globals.oMainWindow.MainCenterForm.GetOtherCaseDetailsPageNoRemove
        Catch ex As Exception
        End Try

        If otherCaseDetailsPage IsNot Nothing Then
            Try
                Globals.oMainWindow.MainCenterForm.gCenterPage.Children.Remove(otherCaseDetailsPage)
            Catch ex As Exception
            End Try
            Try
                otherCaseDetailsPage.Dispose()
            Catch ex As Exception
            End Try
            Try
                otherCaseDetailsPage = Nothing
            Catch ex As Exception
            End Try
        End If

        ' The rebuilt page is recorded as current even when the reload was started from code
        ' rather than by a click on this item.
        moCurrentItem = smOtherCaseDetails
        With Globals.oMainWindow
            .MainCenterForm.GetOtherCaseDetailsPage()
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub
    ''' <summary>
    ''' Unlike most page items, no ribbon view is set; only the Home tab is selected.
    ''' </summary>
    Private Sub smOtherCaseDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smOtherCaseDetails.Click
        moCurrentItem = smOtherCaseDetails
        With Globals.oMainWindow
            .MainCenterForm.GetOtherCaseDetailsPage()
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub
    Private Sub smDebtLedger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smDebtLedger.Click
        moCurrentItem = smDebtLedger
        With Globals.oMainWindow
            .MainCenterForm.GetDebtLedgerPage()
            .MainRibbonBar.grbHome.SetView("DebtLedger")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    Private Sub smReserveLedger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smReserveLedger.Click
        moCurrentItem = smReserveLedger
        With Globals.oMainWindow
            .MainCenterForm.GetReserveLedgerPage()
            .MainRibbonBar.grbHome.SetView("ReserveLedger")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub
    Private Sub smUndertakings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smUndertakings.Click
        moCurrentItem = smUndertakings
        With Globals.oMainWindow
            .MainCenterForm.GetUndertakingsPage()
            .MainRibbonBar.grbHome.SetView("Undertakings")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    Private Sub smPrintLedger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smPrintLedger.Click
        moCurrentItem = smPrintLedger
        With Globals.oMainWindow
            ' The print log page is opened for the MATTER scope.
            .MainCenterForm.GetPrintLogPage("MATTER")
            .MainRibbonBar.grbHome.SetView("PrintLedger")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With

    End Sub

    Private Sub smCaseSummary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smCaseSummary.Click
        moCurrentItem = smCaseSummary
        With Globals.oMainWindow
            .MainCenterForm.GetCaseSummaryPage()
            .MainRibbonBar.grbHome.SetView("CaseSummary")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    ''' <summary>
    ''' The dialog opens from a 100 ms timer after this handler returns. Meanwhile the clicked item
    ''' is unselected and the previous page's item reselected, so the highlighted page doesn't
    ''' change. A second click before the tick replaces the pending timer.
    ''' </summary>
    Private Sub smCaseDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smCaseDetails.Click
        If dtCaseDetails IsNot Nothing Then
            dtCaseDetails.Stop()
            dtCaseDetails.Enabled = False
            dtCaseDetails = Nothing
        End If
        dtCaseDetails = New System.Windows.Forms.Timer
        dtCaseDetails.Interval = 100
        dtCaseDetails.Enabled = True

        smCaseDetails.IsSelected = False
        If moCurrentItem IsNot Nothing Then moCurrentItem.IsSelected = True


    End Sub

    ''' <summary>
    ''' Same deferral and selection restore as Case Details, used for the client contact window.
    ''' </summary>
    Private Sub smClientDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smClientDetails.Click
        If dtClientDetails IsNot Nothing Then
            dtClientDetails.Stop()
            dtClientDetails.Enabled = False
            dtClientDetails = Nothing
        End If
        dtClientDetails = New System.Windows.Forms.Timer
        dtClientDetails.Interval = 100
        dtClientDetails.Enabled = True

        smClientDetails.IsSelected = False
        If moCurrentItem IsNot Nothing Then moCurrentItem.IsSelected = True

    End Sub

    ''' <summary>
    ''' Same deferral and selection restore, used for the linked cases window.
    ''' </summary>
    Private Sub smLinkedCases_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles smLinkedCases.Click
        If dtLinkedCases IsNot Nothing Then
            dtLinkedCases.Stop()
            dtLinkedCases.Enabled = False
            dtLinkedCases = Nothing
        End If
        dtLinkedCases = New System.Windows.Forms.Timer
        dtLinkedCases.Interval = 100
        dtLinkedCases.Enabled = True

        smLinkedCases.IsSelected = False
        If moCurrentItem IsNot Nothing Then moCurrentItem.IsSelected = True

    End Sub

    ''' <summary>
    ''' The timer is stopped and released before the modal dialog opens, so it can't tick again
    ''' while ShowDialog runs its own message loop.
    ''' </summary>
    Private Sub dtClientDetails_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtClientDetails.Tick
        If dtClientDetails IsNot Nothing Then
            dtClientDetails.Stop()
            dtClientDetails.Enabled = False
            dtClientDetails = Nothing
        End If

        ' Built with an empty string and owned by this panel's window, so it opens modal over it.
        Dim oChildForm As New ClientContactWindow(String.Empty)
        oChildForm.Owner = Window.GetWindow(Me)
        oChildForm.ShowDialog()
    End Sub

    Private Sub dtCaseDetails_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtCaseDetails.Tick
        If dtCaseDetails IsNot Nothing Then
            dtCaseDetails.Stop()
            dtCaseDetails.Enabled = False
            dtCaseDetails = Nothing
        End If

        Dim oChildForm As New MatterDetailsWindow("")
        oChildForm.Owner = Window.GetWindow(Me)
        oChildForm.ShowDialog()

    End Sub
    ''' <summary>
    ''' Opens the strong room enquiry page in FileManager mode with the
    ''' SearchOpenStrongRoomItemEnquiry ribbon view. It then tells the file manager it was reached
    ''' from FileManager, if that manager is visible. moCurrentItem is left unchanged.
    ''' </summary>
    Private Sub ClickMaintainStrongRoom(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        'Ok we have the case
        'Open the strongroom and select this btn user
        With Globals.oMainWindow
            .MainCenterForm.GetStrongRoomItemEnquiryPage("FileManager")
            .MainRibbonBar.grbHome.SetView("SearchOpenStrongRoomItemEnquiry")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            Dim FileManager As StrongRoomFileManager = Nothing
            ' Keeps the first child that casts to StrongRoomFileManager; the Nothing check stops
            ' later children from replacing it.
            For Each child As Object In .MainCenterForm.gCenterPage.Children
                If FileManager Is Nothing Then
                    FileManager = TryCast(child, StrongRoomFileManager)
                End If
            Next
            If FileManager.Visibility = Windows.Visibility.Visible Then
                FileManager.SetStrongRoomAccessFrom("FileManager")
            End If
            .RefreshDataContext()
        End With

    End Sub


    ''' <summary>
    ''' Same flow as ClickMaintainStrongRoom, but it records the file manager item as current and
    ''' uses the ClientStrongRoomItemEnquiry ribbon view.
    ''' </summary>
    Private Sub smFileManager_Click_1(ByVal sender As Object, ByVal e As System.EventArgs)
        moCurrentItem = smFileManager
        With Globals.oMainWindow
            .MainCenterForm.GetStrongRoomItemEnquiryPage("FileManager")
            .MainRibbonBar.grbHome.SetView("ClientStrongRoomItemEnquiry")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            Dim FileManager As StrongRoomFileManager = Nothing
            For Each child As Object In .MainCenterForm.gCenterPage.Children
                If FileManager Is Nothing Then
                    FileManager = TryCast(child, StrongRoomFileManager)
                End If
            Next
            If FileManager.Visibility = Windows.Visibility.Visible Then
                FileManager.SetStrongRoomAccessFrom("FileManager")
            End If
            .RefreshDataContext()
        End With
    End Sub

    ''' <summary>
    ''' Scans only the active group, in order, and returns the first selected NavBarItem. Entries
    ''' that are not NavBarItems are skipped, and Nothing means no selection.
    ''' </summary>
    Private Function GetCurrentItem() As NavBarItem
        For i As Integer = 0 To navBar.ActiveGroup.Items.Count - 1 Step 1
            Dim oCurrentItem As NavBarItem = Nothing
            oCurrentItem = TryCast(navBar.ActiveGroup.Items.Item(i), NavBarItem)
            If oCurrentItem IsNot Nothing Then
                If oCurrentItem.IsSelected Then
                    Return oCurrentItem
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Showing or hiding the panel reruns RefreshDataContext. Hiding clears moCurrentItem and
    ''' showing reads it again.
    ''' </summary>
    Private Sub SideMenuClientCase_IsVisibleChanged(ByVal sender As Object, _
                                                    ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        RefreshDataContext()
    End Sub


    Private Sub smKYC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles smKYC.Click
        moCurrentItem = smKYC
        With Globals.oMainWindow
            ' The KYC page is paired with the ClientCategory ribbon view.
            .MainCenterForm.GetKYC()
            .MainRibbonBar.grbHome.SetView("ClientCategory")
            .MainRibbonBar.SetCurrentTab("Home")
            .MainRibbonBar.Visibility = Windows.Visibility.Visible
            .RefreshDataContext()
        End With
    End Sub

    ''' <summary>
    ''' Hovering over a dialog item records the selected page item before the click. If
    ''' moCurrentItem was cleared, the click handler then still has an item to reselect.
    ''' </summary>
    Private Sub NonPermanent_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles smClientDetails.MouseEnter, smCaseDetails.MouseEnter
        If moCurrentItem Is Nothing Then moCurrentItem = GetCurrentItem()
    End Sub

    ''' <summary>
    ''' Same one-shot teardown as the other dialog timers. Errors while building or showing the
    ''' linked cases window are logged, not raised.
    ''' </summary>
    Private Sub dtLinkedCases_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtLinkedCases.Tick
        If dtLinkedCases IsNot Nothing Then
            dtLinkedCases.Stop()
            dtLinkedCases.Enabled = False
            dtLinkedCases = Nothing
        End If

        Try
            Dim oLinkedCases As New ShowLinkedCases
            oLinkedCases.Owner = Window.GetWindow(Me)
            oLinkedCases.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Reads Globals.CaseLabel on every get, so a later change there shows on the next read.
    ''' </summary>
    Public ReadOnly Property CaseLabel As String
        Get
            Return Globals.CaseLabel
        End Get
    End Property

    ''' <summary>
    ''' Reads Globals.ClientLabel on every get, like CaseLabel.
    ''' </summary>
    Public ReadOnly Property ClientLabel As String
        Get
            Return Globals.ClientLabel
        End Get
    End Property

End Class
