' Shows the cheque requests of the handler chosen in the main window's top bar in a grid, and lets
' the user add, edit, delete and export them. Each reload passes the selector's EditValue to
' ChequeListItem.ListChequeRequestsForHandler, or msCurrentHandler while the selector has no
' items. It sets mbLoading around the call so that selector changes raised during it are ignored,
' and it records the time in mdLastLoad. Add and edit either run the program at
' SAM4AccFunctionsLocation and wait for it, or open an in-app window, depending on IsSAM4 and the
' UseDotNetSAM4Billing settings. The search text lives in a shared field, saved on Dispose and put
' back when the grid loads.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Controls
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Utils

Public Class MyChequesPage
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Held WithEvents but only ever cleared in Dispose; no handler for it appears on this page.
    ''' </summary>
    Private WithEvents m_oME As System.Windows.Window

    ''' <summary>
    ''' Handler that was selected the last time the grid raised Loaded; it decides whether the
    ''' stored grid view or the default view is applied.
    ''' </summary>
    Dim msLastHandlerViewed As String
    ''' <summary>
    ''' The top bar's handler lookup, bound in InitialPageLoad; WithEvents lets its EditValueChanged
    ''' drive list reloads on this page.
    ''' </summary>
    Private WithEvents m_oHandlerSelector As MyLookupControl
    ''' <summary>
    ''' True while the grid's ItemsSource is being replaced, so EditValueChanged does nothing during
    ''' a reload.
    ''' </summary>
    Private mbLoading As Boolean
    ''' <summary>
    ''' Stays MinValue until the first list load, which EditValueChanged uses to force that first
    ''' load regardless of timing.
    ''' </summary>
    Dim mdLastLoad As DateTime = DateTime.MinValue
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Shared, so the text survives this instance's Dispose and is restored by the next instance's
    ''' gCheques_Loaded.
    ''' </summary>
    Private Shared msLastSearch As String = String.Empty 'use this one to re-fill the search box when revisiting this page
    ''' <summary>
    ''' Handler whose list was last requested from the selector; a repeat of the same handler skips
    ''' the reload unless the grid has no source.
    ''' </summary>
    Private msLastListHandler As String = String.Empty

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        mbLoading = True

        ' The search panel needs both the grid and this page before it can store, restore or reset
        ' the grid view.
        gCheques_Search.oGrid = gCheques
        gCheques_Search.oOwner = Me
    End Sub

    'Extra procedure to allow a reload of this page as required when settings are changed, etc

    Private Sub InitialPageLoad()
        ' mbLoading is set before the list is replaced, so the selector's EditValueChanged cannot
        ' start a second reload in the middle of this one.
        Call SetBusy()
        mbLoading = True
        m_oHandlerSelector = oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler
        ' A selector without items has no meaningful EditValue, so the logged-on handler's list is
        ' shown instead.
        If m_oHandlerSelector.ItemsSource Is Nothing Then
            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(msCurrentHandler)
        Else
            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(m_oHandlerSelector.EditValue)
        End If
        mdLastLoad = DateTime.Now
        mbLoading = False
    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' Only reapplies control access to this page; the grid data is not reloaded here.
        SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        Dim oReg As Microsoft.Win32.RegistryKey = GetAppRegistryKey()
        ' A hidden page is not reloaded; it keeps its current list, and mbLoading keeps its value.
        If Me.Visibility = Windows.Visibility.Visible Then
            Call InitialPageLoad()
        End If
    End Sub


    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        'does not have a timer currently
    End Sub


    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' The disposedValue guard makes repeated calls harmless: saving the search and view
        ' happens at most once.
        If Not Me.disposedValue Then
            If disposing Then
                Dim oReg As Microsoft.Win32.RegistryKey = GetAppRegistryKey()
                ' The search text is copied into the shared field before the grid goes away so a
                ' later instance can restore it.
                msLastSearch = gCheques.View.SearchString
                oMainWindow.ctrTopBar.ctrTopBarAccounts.SaveCurrentHandler("SearchOpenCheques")

                ' Saving the view here is what lets gCheques_Loaded restore it with SetCurrentView
                ' when the same handler is shown again.
                gCheques_Search.StoreCurrentView()

                m_oHandlerSelector = Nothing
                m_oME = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) runs the saving and clearing steps above.
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub m_oHandlerSelector_EditValueChanged() Handles m_oHandlerSelector.EditValueChanged
        ' Events raised while loading or while the page is hidden are ignored, so only visible,
        ' user-driven changes reload the list.
        If mbLoading = False Then
            If Me.Visibility = Windows.Visibility.Visible Then
                ' An empty selection is replaced with the current handler rather than loading a
                ' list for no handler.
                If String.IsNullOrEmpty(m_oHandlerSelector.EditValue) Then
                    m_oHandlerSelector.EditValue = msCurrentHandler
                Else
                    SetBusy()
                    gCheques_Search.SetDefaultView()

                    'the datasource is only set to nothing in the search field command
                    If m_oHandlerSelector.EditValue <> msLastListHandler OrElse gCheques.ItemsSource Is Nothing = True Then
                        msLastListHandler = m_oHandlerSelector.EditValue
                        'only bother if the details of the change make it necessary to refresh the grid
                        'the date time part is to make sure we refresh if selecting a different teamkey
                        'should only need to refresh once a day really, but changes to teamkey are vital
                        If mdLastLoad = Date.MinValue Then
                            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(m_oHandlerSelector.EditValue)
                            mdLastLoad = DateTime.Now
                        ElseIf DateAndTime.DateDiff(DateInterval.Second, mdLastLoad, DateTime.Now) > 1 Then
                            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(m_oHandlerSelector.EditValue)
                            mdLastLoad = DateTime.Now
                        End If
                        ' Column widths are fitted to the grid again after the handler change.
                        gChequesTableView.AutoWidth = True
                    End If
                End If
            End If
        End If
     End Sub

    Private Sub gCheques_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles gCheques.ContextMenuOpening
        ' Edit and Delete start hidden and are shown only for exactly one selected row; Add is
        ' never hidden here.
        cmEdit.Visibility = Windows.Visibility.Collapsed
        cmDelete.Visibility = Windows.Visibility.Collapsed

        If gCheques.SelectedItems IsNot Nothing Then
            If gCheques.SelectedItems.Count = 1 Then
                cmEdit.Visibility = Windows.Visibility.Visible
                cmDelete.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    Private Sub gCheques_Loaded(sender As Object, e As RoutedEventArgs) Handles gCheques.Loaded
        'May 2023: When changes are made to teams, the view records settings causes the filter built from teams fails. 
        'Fix: If the user viewing the Search Results from a different team, then dont apply the filter.
        'If the user viewing the Search Results from the same team, then apply the teams filter and search filter from user settings.
        If msLastHandlerViewed <> oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler.EditValue() Then
            msLastHandlerViewed = oMainWindow.ctrTopBar.ctrTopBarAccounts.leHandler.EditValue()
            gCheques_Search.SetDefaultView()
        Else
            gCheques_Search.SetCurrentView()
        End If

        gChequesTableView.AutoWidth = True

        'K4-1257
        gCheques_Search.txtSearch.Text = msLastSearch
        gCheques.View.SearchString = msLastSearch
        'end K4-1257
    End Sub

    Private Sub gChequesTableView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gChequesTableView.RowDoubleClick
        Dim hi As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        ' Only left-button double clicks on a table row open the editor; TryCast yields Nothing
        ' for other hit info, and then nothing happens.
        If e.ChangedButton = Input.MouseButton.Left Then
            Try
                hi = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch
            End Try

            If hi IsNot Nothing Then
                Call EditCheque()
            End If
        End If
    End Sub

    Public Sub AddCheque()
        ' IsSAM4 first asks whether this is an office cheque or a client cheque. The first button
        ' gives type O, the second type C, and the third cancels.
        If IsSAM4 = True Then
            Dim ButtonsList As New List(Of String)
            ButtonsList.Add(GetResourceString("WhatKindOfChequeOfc"))
            ButtonsList.Add(GetResourceString("WhatKindOfChequeClt", ClientLabel))
            ButtonsList.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))

            Dim iAns As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("WhatKindOfCheque"), GetResourceString("WhatKindOfChequeHeader"), MessageDialog.IconType.Question, ButtonsList, , 1)
            If iAns = 3 Then Exit Sub 'user clicked cancel
            Dim bIsDotNet As Boolean = False
            ' UseDotNetSAM4Billing 1 always uses the in-app dialog, 2 leaves it to the user's
            ' preference, and any other value runs the external program.
            If UseDotNetSAM4Billing = 1 Then
                bIsDotNet = True
            ElseIf UseDotNetSAM4Billing = 2 And UseDotNetSAM4BillingUserPreference = True Then
                bIsDotNet = True
            End If
            If bIsDotNet = False Then
                ' With no program location configured, the method returns without doing anything.
                If String.IsNullOrEmpty(SAM4AccFunctionsLocation) = True Then Exit Sub
                Dim oProc As System.Diagnostics.Process = Nothing
                Dim bResult As Boolean = False
                Try
                    oProc = New System.Diagnostics.Process()
                    oProc.StartInfo.FileName = SAM4AccFunctionsLocation
                    oProc.StartInfo.UseShellExecute = False
                    oProc.StartInfo.RedirectStandardOutput = False
                    ' The working directory is everything before the last backslash; for example,
                    ' "C:\Acc\Fn.exe" gives "C:\Acc". A path without a backslash makes Substring
                    ' throw, which the Catch absorbs, so bResult stays False and nothing runs.
                    oProc.StartInfo.WorkingDirectory = SAM4AccFunctionsLocation.Substring(0, SAM4AccFunctionsLocation.LastIndexOf("\"))
                    If iAns = 1 Then
                        ' The arguments carry the quoted matter code, the NEWCHEQUEREQ action, the
                        ' chosen type and the current handler. For example: Matter="M1"
                        ' action=NEWCHEQUEREQ ChequeType=O user=H.
                        oProc.StartInfo.Arguments = "Matter=" & ControlChars.Quote & oMainWindow.moCurrentMatter.MatterCode & ControlChars.Quote & " action=NEWCHEQUEREQ ChequeType=O user=" & msCurrentHandler
                    Else
                        oProc.StartInfo.Arguments = "Matter=" & ControlChars.Quote & oMainWindow.moCurrentMatter.MatterCode & ControlChars.Quote & " action=NEWCHEQUEREQ ChequeType=C user=" & msCurrentHandler
                    End If
                    bResult = oProc.Start
                Catch
                End Try

                Try
                    If bResult = True Then
                        ' Waiting ties the program to this page's window, so the list is only
                        ' reloaded after the program has exited.
                        Call WaitForProcessToExit.DoWaitForProcessToExit(oProc, Window.GetWindow(Me))
                    End If
                Catch ex As Exception
                End Try

                ' Close and Dispose each sit in their own Try, so a failure in one, including a
                ' Nothing process after a failed start, still lets the other run.
                Try
                    oProc.Close()
                Catch
                End Try

                Try
                    oProc.Dispose()
                Catch
                End Try
                oProc = Nothing
            Else
                Dim ChequeType As String = String.Empty
                If iAns = 1 Then
                    ChequeType = "O"
                Else
                    ChequeType = "C"
                End If

                Dim oW As New ChequeRequestDialog(False, ChequeType) With {
                    .Owner = Window.GetWindow(Me)
                }
                oW.ShowDialog()
                ' On cancel, ForceNewMatterSelected is called only when the top bar's matter
                ' differs from the main window's current matter. The method then returns without
                ' reloading the list.
                If oW.Cancelled = True Then
                    'if the user cancelled, reset the original matter to force the center page etc to refresh
                    If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                        oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                    End If
                    Exit Sub
                End If
            End If
        Else
            Dim oW As New ChequeRequestWindow(False) With {
                .Owner = Window.GetWindow(Me)
            }
            oW.ShowDialog()
            If oW.Cancelled = True Then
                'if the user cancelled, reset the original matter to force the center page etc to refresh
                If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                    oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                End If
                Exit Sub
            End If
        End If

        ' After a completed add, or any run of the external program, the top bar's matter selector
        ' is set back to the main window's current matter before the list is reloaded.
        If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
            oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = oMainWindow.moCurrentMatter.MatterCode
        End If

        ' Same reload as InitialPageLoad, so a new request shows up in the grid.
        mbLoading = True
        If m_oHandlerSelector.ItemsSource Is Nothing Then
            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(msCurrentHandler)
        Else
            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(m_oHandlerSelector.EditValue)
        End If
        mdLastLoad = DateTime.Now
        mbLoading = False
    End Sub

    Public Sub EditCheque()
        ' Editing needs exactly one selected item that is a ChequeListItem; anything else is
        ' ignored.
        If gCheques.SelectedItems IsNot Nothing Then
            If gCheques.SelectedItems.Count = 1 Then
                Dim oChReq As ChequeListItem = Nothing
                oChReq = TryCast(gCheques.SelectedItem, ChequeListItem)
                If oChReq IsNot Nothing Then
                    ' The focused row handle is captured before the reload so the same grid
                    ' position can be reselected afterwards. After a reload it points at whichever
                    ' row now sits there.
                    Dim oRow As Integer = gCheques.View.FocusedRowHandle

                    If IsSAM4 = True Then
                        Dim bIsDotNet As Boolean = False
                        If UseDotNetSAM4Billing = 1 Then
                            bIsDotNet = True
                        ElseIf UseDotNetSAM4Billing = 2 And UseDotNetSAM4BillingUserPreference = True Then
                            bIsDotNet = True
                        End If
                        If bIsDotNet = False Then
                            If String.IsNullOrEmpty(SAM4AccFunctionsLocation) = True Then Exit Sub 'temporary default to cater for totally clean and new installations
                            Dim oProc As System.Diagnostics.Process = Nothing
                            Dim bResult As Boolean = False
                            Try
                                oProc = New System.Diagnostics.Process()
                                oProc.StartInfo.FileName = SAM4AccFunctionsLocation
                                oProc.StartInfo.UseShellExecute = False 'do not start the process through the shell
                                oProc.StartInfo.RedirectStandardOutput = False
                                oProc.StartInfo.WorkingDirectory = SAM4AccFunctionsLocation.Substring(0, SAM4AccFunctionsLocation.LastIndexOf("\"))
                                ' Same launch as in AddCheque, but with the CHEQUEREQ action and
                                ' the selected request's ID as actionID.
                                oProc.StartInfo.Arguments = "Matter=" & ControlChars.Quote & oMainWindow.moCurrentMatter.MatterCode & ControlChars.Quote & " action=CHEQUEREQ actionID=" & oChReq.ID.ToString & " user=" & msCurrentHandler
                                bResult = oProc.Start
                            Catch
                            End Try

                            Try
                                If bResult = True Then
                                    Call WaitForProcessToExit.DoWaitForProcessToExit(oProc, Window.GetWindow(Me))
                                End If
                            Catch ex As Exception
                            End Try

                            Try
                                oProc.Close()
                            Catch
                            End Try

                            Try
                                oProc.Dispose()
                            Catch
                            End Try
                            oProc = Nothing
                        Else
                            Dim oW As New ChequeRequestDialog(oChReq)
                            oW.Owner = Window.GetWindow(Me)
                            ' Only a ShowDialog result of True is examined; False or no result
                            ' skips the matter checks, but this IsSAM4 branch still reloads the
                            ' list below.
                            If oW.ShowDialog Then
                                If oW.Cancelled = True Then
                                    oW = Nothing
                                    'if the user cancelled, reset the original matter to force the center page etc to refresh
                                    If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                                        oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                                    End If
                                    oW = Nothing
                                    Exit Sub
                                End If
                                oW = Nothing
                                If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                                    oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = oMainWindow.moCurrentMatter.MatterCode
                                End If
                            End If
                        End If

                        ' In the IsSAM4 branch the reload and reselect run after every edit
                        ' attempt, except a cancelled dialog, which has already returned.
                        mbLoading = True
                        If m_oHandlerSelector.ItemsSource Is Nothing Then
                            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(msCurrentHandler)
                        Else
                            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(m_oHandlerSelector.EditValue)
                        End If
                        mdLastLoad = DateTime.Now
                        mbLoading = False

                        'highlight the row
                        gCheques.SelectedItems.Clear()
                        ' The previous selection is cleared first, so only the row at the saved
                        ' handle ends up selected and focused.
                        gCheques.SelectItem(oRow)
                        gCheques.View.Focus()
                        gCheques.View.FocusedRowHandle = oRow
                    Else
                        Dim oW As New ChequeRequestWindow(oChReq)
                        oW.Owner = Window.GetWindow(Me)
                        ' Outside IsSAM4, the list is only reloaded when ShowDialog returns True
                        ' and the window was not cancelled.
                        If oW.ShowDialog Then
                            If oW.Cancelled = True Then
                                oW = Nothing
                                'if the user cancelled, reset the original matter to force the center page etc to refresh
                                If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                                    oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.ForceNewMatterSelected()
                                End If
                                oW = Nothing
                                Exit Sub
                            End If
                            oW = Nothing
                            If oMainWindow.moCurrentMatter.MatterCode <> oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter Then
                                oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector.CurrentMatter = oMainWindow.moCurrentMatter.MatterCode
                            End If

                            mbLoading = True
                            If m_oHandlerSelector.ItemsSource Is Nothing Then
                                gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(msCurrentHandler)
                            Else
                                gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(m_oHandlerSelector.EditValue)
                            End If
                            mdLastLoad = DateTime.Now
                            mbLoading = False

                            'highlight the row
                            gCheques.SelectedItems.Clear()
                            gCheques.SelectItem(oRow)
                            gCheques.View.Focus()
                            gCheques.View.FocusedRowHandle = oRow
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Sub DeleteCheque()
        If gCheques.SelectedItems IsNot Nothing Then
            If gCheques.SelectedItems.Count = 1 Then
                Dim oChReq As ChequeListItem = Nothing
                oChReq = TryCast(gCheques.SelectedItem, ChequeListItem)
                If oChReq IsNot Nothing Then
                    Dim ButtonsList As New List(Of String)()
                    ' A request whose Status is exactly "Approved" cannot be deleted; the user
                    ' gets an information message with a single OK button.
                    If oChReq.Status = "Approved" Then
                        ButtonsList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                        ShowMessage(Window.GetWindow(Me), GetResourceString("CannotDeleteApprovedCheque"), GetResourceString("CannotDelete"), MessageDialog.IconType.Information, ButtonsList, , 1)
                        Exit Sub
                    End If

                    ButtonsList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                    ButtonsList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

                    Dim iAns As Integer = ShowMessage(Window.GetWindow(Me), GetResourceString("AboutToDelete"), GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, ButtonsList, , 2)
                    ' The first button, Yes, confirms; any other answer leaves the request
                    ' untouched.
                    If iAns = 1 Then
                        'do the deletion here
                        Call ExecuteNonQueryStayConnected("DeleteChequeRequest", {oChReq.ID.ToString, msCurrentHandler})
                        'refresh the data
                        mbLoading = True
                        ' The list is reloaded so the deleted request disappears, with mbLoading
                        ' guarding the selector as in the other reloads.
                        If m_oHandlerSelector.ItemsSource Is Nothing Then
                            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(msCurrentHandler)
                        Else
                            gCheques.ItemsSource = ChequeListItem.ListChequeRequestsForHandler(m_oHandlerSelector.EditValue)
                        End If
                        mdLastLoad = DateTime.Now
                        mbLoading = False
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub cmAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmAdd.Click
        AddCheque()
    End Sub

    Private Sub cmDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmDelete.Click
        DeleteCheque()
    End Sub

    Private Sub cmEdit_Click(sender As Object, e As RoutedEventArgs) Handles cmEdit.Click
        EditCheque()
    End Sub

    Private Sub gCheques_SelectionChanged(sender As Object, e As DevExpress.Xpf.Grid.GridSelectionChangedEventArgs) Handles gCheques.SelectionChanged
        ' The ribbon's Edit and Delete buttons follow the same rule as the context menu: they are
        ' enabled only for exactly one selected row.
        oMainWindow.MainRibbonBar.grbHome.dpEditCheque.IsEnabled = False
        oMainWindow.MainRibbonBar.grbHome.dpDeleteCheque.IsEnabled = False

        If gCheques.SelectedItems IsNot Nothing Then
            If gCheques.SelectedItems.Count = 1 Then
                oMainWindow.MainRibbonBar.grbHome.dpEditCheque.IsEnabled = True
                oMainWindow.MainRibbonBar.grbHome.dpDeleteCheque.IsEnabled = True
            End If
        End If
    End Sub

    Public Sub SaveFile(FileType As Integer)
        Try
            'FileType specifies what type of file user has selected through context menu - save as PDF / Text / RTF / Excel
            Dim SaveDialog As New SaveFileDialog()

            SaveDialog.FilterIndex = 2
            SaveDialog.RestoreDirectory = True

            ' FileType 0 is PDF, 1 text, 2 RTF and 3 Excel, where the Excel filter offers both xls
            ' and xlsx. Any other value leaves the filter unset.
            Select Case FileType
                Case 0
                    SaveDialog.Filter = "PDF Files|*.pdf"
                Case 1
                    SaveDialog.Filter = "TEXT Files|*.txt"
                Case 2
                    SaveDialog.Filter = "RTF Files|*.rtf"
                Case 3
                    SaveDialog.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select

            ' Cancelling the dialog does nothing; the export, the best-fit toggle and the file
            ' opening only happen after OK.
            If SaveDialog.ShowDialog(New Win32Wrapper(System.Windows.Window.GetWindow(Me))) = DialogResult.OK Then
                ' Best fit is allowed only for the duration of the export and is switched off
                ' again both after success and in the error handler.
                gChequesTableView.AllowBestFit = True
                Dim sFileName As String = ""
                sFileName = SaveDialog.FileName

                Select Case FileType
                    Case 0

                        Dim pv = New DocumentPreview()
                        Dim link As PrintableControlLink = New PrintableControlLink(gChequesTableView)
                        link.Landscape = True
                        ' PDF and RTF are printed from the table view in landscape on B4.
                        ' AutoFitToPagesWidth of 1 scales the columns to fit one page wide.
                        link.PaperKind = System.Drawing.Printing.PaperKind.B4

                        link.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        link.CreateDocument()
                        link.ExportToPdf(sFileName)

                    Case 1 'text
                        gChequesTableView.ExportToText(sFileName)
                    Case 2 'rtf
                        Dim pv = New DocumentPreview()
                        Dim link As PrintableControlLink = New PrintableControlLink(gChequesTableView)
                        link.Landscape = True
                        link.PaperKind = System.Drawing.Printing.PaperKind.B4

                        link.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        link.CreateDocument()
                        link.ExportToRtf(sFileName)
                    Case 3 'excel
                        ' The format comes from the text after the last dot. For example,
                        ' "report.v2.xls" gives "xls" and uses ExportToXls, while "report.xlsx" or
                        ' a name with no dot goes to the xlsx branch.
                        Dim _splitFileName() As String = sFileName.Split(".")
                        If _splitFileName(_splitFileName.Length - 1).ToLower() = "xls" Then
                            gChequesTableView.ExportToXls(sFileName)
                        Else
                            Dim tv As DevExpress.Xpf.Grid.TableView
                            tv = TryCast(gCheques.View, DevExpress.Xpf.Grid.TableView)
                            ' The xlsx export writes a single file with cell values as text and
                            ' grid lines shown.
                            tv.ExportToXlsx(sFileName, New DevExpress.XtraPrinting.XlsxExportOptions With {.ExportMode = DevExpress.XtraPrinting.XlsxExportMode.SingleFile, .TextExportMode = DevExpress.XtraPrinting.TextExportMode.Value, .ShowGridLines = True})
                        End If
                End Select

                Dim filepath = sFileName.Split("\")
                ' The file is opened with its associated program only when it exists after the
                ' export.
                If KHNetworkSecurity.NetworkSecurity.FileExists(sFileName.Trim) Then
                    Process.Start(sFileName)
                End If
                gChequesTableView.AllowBestFit = False
            End If
        Catch ex As Exception
            gChequesTableView.AllowBestFit = False
            'display an error
            Dim ButtonsList As New List(Of String)
            ButtonsList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("FileCannotCreate"), GetResourceString("ChequesTitle"), MessageDialog.IconType.Question, ButtonsList, , 1)
        End Try
    End Sub

    Private Sub cmExportPDF_ItemClick(sender As Object, e As RoutedEventArgs) Handles cmExportPDF.Click
        'only export if there is at least one row of data
        If gCheques.VisibleRowCount <> 0 Then
            ' Code 0 tells SaveFile to export a PDF.
            Call SaveFile(0)
        End If
    End Sub

    Private Sub cmExportExcel_ItemClick(sender As Object, e As RoutedEventArgs) Handles cmExportExcel.Click
        'only export if there is at least one row of data
        If gCheques.VisibleRowCount <> 0 Then
            ' Code 3 tells SaveFile to export Excel; the chosen extension then picks xls or xlsx.
            Call SaveFile(3)
        End If
    End Sub

    Private Sub cmExportTxt_ItemClick(sender As Object, e As RoutedEventArgs) Handles cmExportTxt.Click
        'only export if there is at least one row of data
        If gCheques.VisibleRowCount <> 0 Then
            ' Code 1 tells SaveFile to export plain text straight from the table view.
            Call SaveFile(1)
        End If
    End Sub

    Private Sub cmExportRTF_ItemClick(sender As Object, e As RoutedEventArgs) Handles cmExportRTF.Click
        'only export if there is at least one row of data
        If gCheques.VisibleRowCount <> 0 Then
            ' Code 2 tells SaveFile to export RTF through the same landscape B4 layout as PDF.
            Call SaveFile(2)
        End If
    End Sub

End Class
