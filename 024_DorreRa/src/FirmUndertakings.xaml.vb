' Shows the firm's undertakings in a grid with a document preview pane beside it, and lets the
' user add, edit, discharge and delete undertakings, attach files to their diary action and jump
' to the case diary. Selecting a row copies its id, ForWho code and discharge date into shared
' properties, loads that action's attachments into a table and previews the first one, or shows
' the action's text when there are none. The preview's next and previous events step through that
' same table. Editing, discharging, deleting and attaching all requery the grid through LoadPage
' and then reselect a row by URecordID. Preview docking and width are read from per-handler
' settings XML when the page is built and written back on Dispose, together with the grid's
' current view name, which a shared field carries into the next instance; PDF zoom preferences go
' to the registry.
Imports System.Windows
Imports DevExpress.Utils
Imports DevExpress.Xpf.Grid
Imports DevExpress.Data
Imports EvlavelData
Imports System.Data.OleDb
Imports ScanCapture
Imports System.IO
Imports KHCaseImport
Imports KHNetworkSecurity
Imports KHDocManager
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports KHPreviewControl
Imports System.Windows.Threading.Dispatcher

''' <summary>
''' Center-form page hosted by the main window: the host calls ReloadPage to refresh it,
''' KillMyTimers to stop the focus timer and RefreshDataContext to reapply access rights, while
''' Dispose persists the layout and view and releases the preview resources.
''' </summary>
Public Class FirmUndertakings
    Implements IDisposable
    Implements ICanGoBack
    Implements ICenterForm

    ''' <summary>
    ''' Window that owns the document processor and serves as the coordinate frame for the preview
    ''' mouse-leave test.
    ''' </summary>
    Private WithEvents m_oME As Window

    ''' <summary>
    ''' Attachment rows for the focused row's ActionID, replaced on each selection change; the
    ''' preview's next and previous buttons index into it through nPreviewRow, and Dispose releases
    ''' it.
    ''' </summary>
    Private dtPreviewAttachment As DataTable
    ''' <summary>
    ''' Created on the first open request from the preview, then reused for later opens; Dispose
    ''' stops its timers and releases it.
    ''' </summary>
    Private moDocumentProcessor As DocumentProcessor

    ''' <summary>
    ''' Zero-based index into dtPreviewAttachment of the document being previewed; reset to 0 on
    ''' every selection change and kept within 0 to Rows.Count - 1 by the next and previous
    ''' handlers.
    ''' </summary>
    Private nPreviewRow As Integer = 0

    ''' <summary>
    ''' Shared, so every instance sees the last selected row: the selection handler fills these,
    ''' DeleteUndertakings reads the id, code and discharge date, and LoadAttachments reads the id
    ''' to reselect the row after reloading.
    ''' </summary>
    Public Shared Property shrRecordId As Integer
    Public Shared Property shrCode As String
    Public Shared Property shrDISCHARGEDATE As String
    ''' <summary>
    ''' Index of the gMainContainer column that holds the preview; the splitter handlers read its
    ''' actual width.
    ''' </summary>
    Private Const mnPreviewColumn As Integer = 1
    ''' <summary>
    ''' Focus-recovery timer started after a PDF preview; being WithEvents, setting it to Nothing
    ''' also detaches mdtRefocusTimer_Tick. mnRefocusCounter holds the ticks left before it gives
    ''' up.
    ''' </summary>
    Private WithEvents mdtRefocusTimer As System.Windows.Forms.Timer
    Private mnRefocusCounter As Integer

    ''' <summary>
    ''' Shared across instances: the first LoadPage in the process applies the default grid view and
    ''' sets bLoadedBefore, and later loads restore msCurrentViewName, which Dispose captures.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    Private Shared msCurrentViewName As String = String.Empty


#Region "Implements ICenterForm"

    ''' <summary>
    ''' Reapplies the current user's control access rules to this page's controls.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Does nothing while the page is hidden; otherwise it requeries the grid, adds a count summary
    ''' over Client if none exists yet, and focuses the first row.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Me.Visibility = Windows.Visibility.Visible Then
            Me.LoadPage()
            Me.gUndertaking.CurrentItem = Nothing
            ' The check keeps repeated reloads from stacking duplicate count summaries.
            If Me.gUndertaking.TotalSummary.Count = 0 Then
                Me.gUndertaking.TotalSummary.Add(New GridSummaryItem() With {.FieldName = "Client", .SummaryType = SummaryItemType.Count})
            End If
            ' LoadPage has just cleared the selection, so row 0 is selected and given keyboard
            ' focus to leave the grid ready for navigation.
            Me.gUndertaking.SelectItem(0)
            Me.gUndertaking.View.Focus()
            Me.gUndertaking.View.FocusedRowHandle = 0
        End If
    End Sub


#End Region


    ''' <summary>
    ''' Builds the page: applies the saved PDF zoom preference from the registry, subscribes to zoom
    ''' changes so they are saved back, links the search control to the grid and applies the stored
    ''' preview layout. The grid data itself is loaded later by ReloadPage.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        Dim oKey As Microsoft.Win32.RegistryKey
        ' bGot ends up as the fit-to-width flag; it starts True so a missing value keeps
        ' fit-to-width.
        Dim bGot As Boolean = True
        Dim dZoomFactor As Double = 1.0

        bGot = True

        oKey = RegCode.GetAppRegistryKey
        Try
            ' A stored text that is not a Boolean, like an exception, keeps fit-to-width.
            If Not Boolean.TryParse(CStr(oKey.GetValue("FirmUndertakingsPageZoomFit", "True")), bGot) Then bGot = True
            Me.pvPreview.PDFFitToWidth = bGot
        Catch
            bGot = True
            Me.pvPreview.PDFFitToWidth = bGot
        End Try

        ' The stored factor is used only when fit-to-width is off. Example: fit stored as False
        ' and factor as 150 gives zoom 150; a factor of 0, or text that is not a number, falls
        ' back to fit-to-width.
        If Not bGot Then
            ' get the factor value 
            dZoomFactor = 100.0

            Try
                If Double.TryParse(CStr(oKey.GetValue("FirmUndertakingsPageZoomFactor", "100")), dZoomFactor) Then
                    If dZoomFactor <> 0 Then
                        Me.pvPreview.PDFZoomFactor = dZoomFactor
                    Else
                        Me.pvPreview.PDFFitToWidth = True
                    End If
                Else
                    Me.pvPreview.PDFFitToWidth = True
                End If
            Catch ex As Exception
                Me.pvPreview.PDFFitToWidth = True
            End Try

        End If

        ' Keeps the registry in step with any zoom change the user makes in the preview, so the
        ' next instance starts with it.
        AddHandler Me.pvPreview.PDFZoomSettingChanged, AddressOf Me.PDFZoomSettingChanged

        ' set the 'shared' on the field search object
        Me.gUndertaking_Search.oGrid = Me.gUndertaking
        Me.gUndertaking_Search.oOwner = Me

        'this is the new way to show the navigation buttons in the preview control
        Me.pvPreview.AutoShowNavigationButtons = True

        ' The layout is applied here, before any data is loaded, so the preview starts docked or
        ' auto-hidden as saved.
        LoadLayout()
    End Sub

    ''' <summary>
    ''' Writes the fit flag as True/False text and the zoom factor to the same registry values the
    ''' constructor reads.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim oKey As Microsoft.Win32.RegistryKey
        oKey = RegCode.GetAppRegistryKey

        oKey.SetValue("FirmUndertakingsPageZoomFit", Me.pvPreview.PDFFitToWidth.ToString)
        ' A factor of 0 is not stored, so the last nonzero factor survives for when fit-to-width
        ' is turned off again.
        If Me.pvPreview.PDFZoomFactor <> 0 Then
            oKey.SetValue("FirmUndertakingsPageZoomFactor", Me.pvPreview.PDFZoomFactor.ToString)
        End If
    End Sub


#Region "ICanGoBack"

    Public Sub GoBack() Implements ICanGoBack.GoBack

    End Sub

    Public Property GoBackData As Object Implements ICanGoBack.GoBackData
    Public Property GoBackTo As String Implements ICanGoBack.GoBackTo

#End Region

    ''' <summary>
    ''' Stops the refocus timer and clears its counter; each step swallows its own failure so the
    ''' host can always call this. The timer reference is dropped here rather than disposed.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        If Me.mdtRefocusTimer IsNot Nothing Then
            Me.mnRefocusCounter = 0
            Try
                Me.mdtRefocusTimer.Stop()
            Catch
            End Try
            Try
                Me.mdtRefocusTimer.Enabled = False
            Catch
            End Try

            Try
                ' Assigning Nothing to the WithEvents field also removes the Tick handler from the
                ' old timer.
                Me.mdtRefocusTimer = Nothing
            Catch
            End Try
        End If
    End Sub
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The view name goes into the shared field before the view is stored, so the next
                ' instance's first LoadPage can restore it.
                msCurrentViewName = Me.gUndertaking_Search.GetViewName
                Me.gUndertaking_Search.StoreCurrentView()

                If Me.mdtRefocusTimer IsNot Nothing Then
                    Try
                        Me.mdtRefocusTimer.Stop()
                    Catch
                    End Try
                    Try
                        Me.mdtRefocusTimer.Dispose()
                    Catch
                    End Try
                    Me.mdtRefocusTimer = Nothing
                End If
                If Me.dtPreviewAttachment IsNot Nothing Then
                    Try
                        Me.dtPreviewAttachment.Dispose()
                    Catch
                    End Try
                    Me.dtPreviewAttachment = Nothing
                End If
                If Me.moDocumentProcessor IsNot Nothing Then
                    ' The processor's timers are stopped before it is disposed.
                    Me.moDocumentProcessor.KillMyTimers(True)
                    Me.moDocumentProcessor.Dispose()
                    Me.moDocumentProcessor = Nothing
                End If
                ' Writes the preview dock state and width to the per-handler settings that
                ' LoadLayout reads.
                StoreCasediaryLayout()
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#Region "GRID control"
    ''' <summary>
    ''' Double-clicking a row opens it in the undertaking dialog through EditUndertakings.
    ''' </summary>
    Private Sub gUndertakingView_RowDoubleClick(ByVal sender As Object, ByVal e As RowDoubleClickEventArgs) Handles gUndertakingView.RowDoubleClick
        EditUndertakings()
    End Sub

    ''' <summary>
    ''' Mirrors the ribbon's undertaking permissions in the context menu each time it opens.
    ''' </summary>
    Private Sub gUndertaking_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles gUndertaking.ContextMenuOpening
        ' set up enabled state of the context menu dependant on the ribbon state
        Dim bReadOnly As Boolean = False
        ' A hidden undertakings group on the ribbon means the user may only read, which disables
        ' both add entries and discharge.
        If Globals.oMainWindow.MainRibbonBar.grbHome.bdrUndertakings.Visibility <> Windows.Visibility.Visible Then
            bReadOnly = True
        End If

        ' Without edit rights the modify entry stays enabled but is relabelled View, so the dialog
        ' can still be opened to look at the record.
        If bReadOnly Or Not Globals.oMainWindow.MainRibbonBar.grbHome.dpUndertakings_Edit.GetEnabled Then
            Me.bAddMenu.IsEnabled = False
            Me.bAddUndertakingsMenu.IsEnabled = False
            Me.bModifyUndertakingsMenu.IsEnabled = True
            Me.bModifyUndertakingsMenu.Header = "View"
        Else
            Me.bAddMenu.IsEnabled = True
            Me.bAddUndertakingsMenu.IsEnabled = True
            Me.bModifyUndertakingsMenu.IsEnabled = True
            Me.bModifyUndertakingsMenu.Header = "Edit"
        End If
        ' Discharge follows its own ribbon button, independent of the edit button.
        If bReadOnly Or Not Globals.oMainWindow.MainRibbonBar.grbHome.dpUndertakings_Discharge.GetEnabled Then
            Me.bdischargeMenu.IsEnabled = False
        Else
            Me.bdischargeMenu.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Moving onto the grid hides an auto-hidden preview pane.
    ''' </summary>
    Private Sub gUndertaking_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gUndertaking.MouseEnter
        HidePreviewToggle()
    End Sub

    ''' <summary>
    ''' Runs whenever the grid selection changes: records the selected row's key values in the
    ''' shared properties, then loads that row's diary attachments and previews the first, or falls
    ''' back to the action's text field.
    ''' </summary>
    Private Sub gUndertaking_SelectedItemChanged(ByVal sender As Object, ByVal e As SelectedItemChangedEventArgs) Handles gUndertaking.SelectedItemChanged
        Dim dataRow As DataRowView
        Dim aobjSelectedItems As System.Collections.ObjectModel.ObservableCollection(Of Object) = Me.gUndertaking.SelectedItems
        Dim objItemsSource As Object = Me.gUndertaking.GetFocusedRow

        If objItemsSource Is Nothing Then Exit Sub

        If Me.gUndertaking.SelectedItems.Count = 0 Then Exit Sub '    Nothing selected so quit. 


        ' The first selected item supplies the shared values, while the attachment lookup below
        ' uses the focused row's ActionID.
        dataRow = Me.gUndertaking.SelectedItems(0)

        If IsNothing(dataRow) = False Then


            ' Blank fields become defaults: an empty URecordID parses as 0, and an empty
            ' DischargeDate becomes the text 0, which DeleteUndertakings treats as not discharged.
            shrRecordId = Integer.Parse(If(dataRow("URecordID").ToString = "", "0", dataRow("URecordID").ToString))
            shrCode = If(dataRow("ForWho").ToString = "", "", dataRow("ForWho").ToString).Trim
            shrDISCHARGEDATE = If(dataRow("DischargeDate").ToString = "", "0", dataRow("DischargeDate").ToString).Trim

        Else
            shrRecordId = 0
            shrCode = ""
            shrDISCHARGEDATE = ""
        End If

        ' Each new selection starts previewing from its first attachment.
        Me.nPreviewRow = 0

        Dim oParams(0) As OleDbParameter
        oParams(0) = New OleDbParameter("@DIARYID", Me.gUndertaking.GetFocusedRowCellValue("ActionID"))
        Me.dtPreviewAttachment = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchDiaryAttachments"), oParams)
        ' Both conditions are evaluated (And, not AndAlso); attachments are previewed only when
        ' there is at least one and the preview folder exists, otherwise the text branch runs.
        If Me.dtPreviewAttachment.Rows.Count > 0 And Globals.SCWPFolderExists Then
            Me.pvPreview.PreviewTempSubfolder = "KHUndertaking"

            'We only log a count of 0 when user changes namin method in settings so don`t log a document preview with this count
            If Me.dtPreviewAttachment.Rows(0)("TRACKREFERENCE") <> 0 Then
                DocumentListItem.LogAccess(CInt(Me.dtPreviewAttachment.Rows(0)("TRACKREFERENCE")), "Preview")
            End If

            ' For a PDF the preview is disabled while PreviewFile runs. Afterwards a 500 ms timer
            ' keeps pulling focus back to the grid until the grid view holds it or 20 ticks pass,
            ' and the preview is re-enabled.
            If Me.dtPreviewAttachment.Rows(0)("TYPE").ToString.Trim.ToUpper = "PDF" Then
                Me.pvPreview.IsEnabled = False
            End If
            ' Previews attachment row 0 by document name, path, upper-case type, document id and
            ' track reference.
            Me.pvPreview.PreviewFile(Me.dtPreviewAttachment.Rows(0)("DOCUMENT").ToString.Trim, Me.dtPreviewAttachment.Rows(0)("FILEPATH").ToString.Trim, Me.dtPreviewAttachment.Rows(0)("TYPE").ToString.Trim.ToUpper, Me.dtPreviewAttachment.Rows(0)("IMDOCID").ToString.Trim, CInt(Me.dtPreviewAttachment.Rows(0)("TRACKREFERENCE")))
            ' Still disabled here after the PDF case above, so this starts the refocus timer for
            ' PDFs and then re-enables the preview.
            If Me.pvPreview.IsEnabled = False Then
                ' 20 ticks at 500 ms give the grid up to about 10 seconds to regain focus before
                ' the timer gives up.
                Me.mnRefocusCounter = 20
                ' A timer left from an earlier PDF selection is stopped and disposed before a new
                ' one replaces it.
                If Me.mdtRefocusTimer IsNot Nothing Then
                    Me.mdtRefocusTimer.Stop()
                    Me.mdtRefocusTimer.Dispose()
                End If
                Me.mdtRefocusTimer = New System.Windows.Forms.Timer()
                Me.mdtRefocusTimer.Interval = 500
                Me.mdtRefocusTimer.Enabled = True
                Me.mdtRefocusTimer.Start()
                Me.pvPreview.IsEnabled = True
            End If
        Else
            ' No attachments, or no preview folder: the action's text field is fetched by the same
            ' ActionID and shown as a generated description file.
            Dim dtDescription As New DataTable
            Dim oParams2(0) As OleDbParameter
            oParams2(0) = New OleDbParameter("@DairyId", Me.gUndertaking.GetFocusedRowCellValue("ActionID"))
            dtDescription = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CASEDIARYFetchTextField"), oParams2)
            If dtDescription IsNot Nothing Then
                If dtDescription.Rows.Count > 0 Then
                    Dim sFilePath As String = ""
                    Try
                        sFilePath = Me.pvPreview.CreatePreviewFileForText(Convert.ToString(dtDescription.Rows(0)("Txt")))
                    Catch ex As Exception
                        '-- Catch occures when the path is _MEI LOCATION. "%TEMP%\SCW32\DESCRIPTION." and it does not have administrator access.
                        Dim oButtons As New List(Of String)
                        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), "Please run as administrator", ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, oButtons, Nothing, 1)
                    End Try
                    ' An empty path, including the one left when creating the file failed, clears
                    ' the preview instead of leaving the previous document on screen.
                    If sFilePath = "" Then
                        Me.pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        Me.pvPreview.Clear()
                    Else
                        Me.pvPreview.PreviewTempSubfolder = "KHTasksMain"
                        Me.pvPreview.PreviewFile("Description", sFilePath, Globals.Get3CharFileType(sFilePath), "", 0)
                    End If
                    Me.pvPreview.NextButtonVisibility = Windows.Visibility.Visible
                    Me.pvPreview.PreviousButtonVisibility = Windows.Visibility.Visible
                Else
                    ' no description field so clear the preview - otherwise the previous preview comes up, which is confusing!
                    Me.pvPreview.PreviewTempSubfolder = "KHTasksMain"
                    Me.pvPreview.Clear()
                    Me.pvPreview.NextButtonVisibility = Windows.Visibility.Collapsed
                    Me.pvPreview.PreviousButtonVisibility = Windows.Visibility.Collapsed
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collapses the preview pane and greys the toggle strip, but only in auto-hide mode (toggle
    ''' visible) and not while the preview's own context menu is open, so using that menu does not
    ''' hide the pane.
    ''' </summary>
    Private Sub HidePreviewToggle()
        If Me.gPreviewToggle.Visibility = Windows.Visibility.Visible AndAlso Me.pvPreview.IsShowingContextMenu = False Then
            Me.bdrPreview.Visibility = Windows.Visibility.Collapsed
            Me.gPreviewToggle.Background = New System.Windows.Media.BrushConverter().ConvertFromString("#FFABABAB")
            Me.tbPreviewToggle.Foreground = New System.Windows.Media.BrushConverter().ConvertFromString("#FF444444")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Reads this handler's stored layout XML and applies the preview dock state and width; any
    ''' missing or unreadable part falls back to auto-hide at 300 pixels wide.
    ''' </summary>
    Public Sub LoadLayout()
        Dim nPreviewWidth As Integer
        Dim sPreviewState As String = ""
        Dim sActionState As String = ""
        Dim nActionWidth As Integer
        Dim sAttachState As String = ""

        Dim oParams(2) As OleDbParameter

        Dim sSettings As String

        oParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
        oParams(1) = New OleDbParameter("@ControlName", "dxdoDockLayout")
        oParams(2) = New OleDbParameter("@OwnerName", "FirmUndertaking")
        ' The settings row is keyed by handler, control name and owner name; StoreCasediaryLayout
        ' writes with the same three keys.
        sSettings = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseDiaryGetSettings"), oParams, True)

        sPreviewState = ""
        nPreviewWidth = 300
        Dim objXML As New Xml.XmlDocument
        ' Malformed XML leaves the document empty, so the root check below fails and the defaults
        ' apply.
        Try
            If Not String.IsNullOrEmpty(sSettings) Then
                objXML.LoadXml(sSettings)
            End If
        Catch
            'do nothing
        End Try


        If objXML.SelectSingleNode("XtraSerializer") IsNot Nothing Then
            ' check for preview settings 
            Dim oEl As Xml.XmlElement = objXML.SelectSingleNode("XtraSerializer/PreviewSettings")
            If oEl IsNot Nothing Then

                Dim oElNode As Xml.XmlElement

                ' A PreviewSettings block without PreviewState counts as auto-hide.
                oElNode = oEl.SelectSingleNode("PreviewState")
                If oElNode Is Nothing Then
                    sPreviewState = "Auto Hide"
                Else
                    sPreviewState = oElNode.InnerText
                End If

                nPreviewWidth = 300
                oElNode = oEl.SelectSingleNode("PreviewWidth")
                If oElNode IsNot Nothing Then
                    Try
                        ' Text that CInt cannot convert keeps 300; a fractional width such as
                        ' 312.5, which a stored ActualWidth can hold, is rounded by CInt to 312.
                        nPreviewWidth = CInt(oElNode.InnerText)
                    Catch
                    End Try
                End If

                ' as this is now done, I have to remove it! I don't want to overwrite any saved states
                objXML.SelectSingleNode("XtraSerializer").RemoveChild(oEl)
                sSettings = objXML.InnerXml
            Else
                sSettings = ""
                nPreviewWidth = 300

                sPreviewState = "Auto Hide"
            End If

            ' check for action log settings 
            oEl = objXML.SelectSingleNode("XtraSerializer/ActionSettings")
            If oEl IsNot Nothing Then

                Dim oElNode As Xml.XmlElement

                oElNode = oEl.SelectSingleNode("ActionState")
                If oElNode IsNot Nothing Then
                    sActionState = oElNode.InnerText
                End If

                nActionWidth = 0
                oElNode = oEl.SelectSingleNode("ActionWidth")
                If oElNode IsNot Nothing Then
                    Try
                        If Not String.IsNullOrEmpty(oElNode.InnerText) Then
                            nActionWidth = CInt(oElNode.InnerText)
                        End If
                    Catch
                    End Try
                End If

                ' as this is now done, I have to remove it! I don't want to overwrite any saved states
                objXML.SelectSingleNode("XtraSerializer").RemoveChild(oEl)
                sSettings = objXML.InnerXml
            Else
                sSettings = ""
            End If


            ' check for attachment log settings 
            oEl = objXML.SelectSingleNode("XtraSerializer/AttachSettings")
            If oEl IsNot Nothing Then

                Dim oElNode As Xml.XmlElement

                oElNode = oEl.SelectSingleNode("AttachState")
                If oElNode IsNot Nothing Then
                    sAttachState = oElNode.InnerText
                End If

                ' as this is now done, I have to remove it! I don't want to overwrite any saved states
                objXML.SelectSingleNode("XtraSerializer").RemoveChild(oEl)
                sSettings = objXML.InnerXml
            Else
                sSettings = ""
            End If

        Else
            sPreviewState = "Auto Hide"
            nPreviewWidth = 300
            sSettings = ""
        End If
        ' Only the exact text Docked docks the pane; the stored AutoHide, the default Auto Hide
        ' and any other value give the auto-hide layout.
        If sPreviewState = "Docked" Then
            Me.gPreviewToggle.Visibility = Windows.Visibility.Collapsed
            Me.gsPreviewSplitter.Visibility = Windows.Visibility.Visible
            Me.bdrPreview.Visibility = Windows.Visibility.Visible
            ' A docked pane is visible from the start, so its preview is reloaded at once.
            Me.pvPreview.ForceReload()
            Me.iPreviewUnPin.Visibility = Windows.Visibility.Visible
            Me.iPreviewPinSet.Visibility = Windows.Visibility.Collapsed
        Else
            Me.bdrPreview.Visibility = Windows.Visibility.Collapsed
            Me.iPreviewPinSet.Visibility = Windows.Visibility.Visible
            Me.iPreviewUnPin.Visibility = Windows.Visibility.Collapsed
            Me.gPreviewToggle.Visibility = Windows.Visibility.Visible
            Me.gsPreviewSplitter.Visibility = Windows.Visibility.Hidden
            Me.gPreviewToggle.Background = New System.Windows.Media.BrushConverter().ConvertFromString("#FFABABAB")
            Me.tbPreviewToggle.Foreground = New System.Windows.Media.BrushConverter().ConvertFromString("#FF444444")
        End If
        ' The width is applied whatever the dock state, so an auto-hidden pane slides in at its
        ' saved width.
        Me.gPreview.Width = nPreviewWidth
        DatabaseWindow.TaskLoadLayout = False
    End Sub

    ''' <summary>
    ''' Serialises the preview layout into an XtraSerializer document and saves it for the current
    ''' handler; any failure is logged and swallowed so closing the page is not interrupted.
    ''' </summary>
    Public Sub StoreCasediaryLayout()
        Dim oDoc As Xml.XmlDocument
        Dim oEl As Xml.XmlElement
        Dim oElNode As Xml.XmlElement
        Dim sSettings As String = ""

        Try

            oDoc = New Xml.XmlDocument()

            '' create initial blank structure
            oEl = oDoc.CreateElement("XtraSerializer")
            oDoc.AppendChild(oEl)

            If oEl IsNot Nothing Then

                oElNode = oDoc.CreateElement("PreviewSettings")
                oEl.AppendChild(oElNode)

                Dim oElSubNode As Xml.XmlElement

                oElSubNode = oDoc.CreateElement("PreviewState")
                oElNode.AppendChild(oElSubNode)
                ' A visible toggle strip means auto-hide mode; the pin handler uses the same test
                ' to switch modes.
                If Me.gPreviewToggle.Visibility = Windows.Visibility.Visible Then
                    oElSubNode.InnerText = "AutoHide"
                Else
                    oElSubNode.InnerText = "Docked"
                End If

                oElSubNode = oDoc.CreateElement("PreviewWidth")
                oElNode.AppendChild(oElSubNode)

                Try
                    ' Widths below 300 are saved as 300, matching the minimum the splitter
                    ' enforces; an actual width of 250 is stored as 300, while 412 is stored as
                    ' 412.
                    If Me.gPreview.ActualWidth < 300 Then
                        oElSubNode.InnerText = "300"
                    Else
                        oElSubNode.InnerText = Me.gPreview.ActualWidth.ToString
                    End If
                Catch
                    oElSubNode.InnerText = "300"
                End Try

                ' Store Action log values here 
                oElNode = oDoc.CreateElement("ActionSettings")
                oEl.AppendChild(oElNode)

                ' The action and attachment blocks are written with empty values, so LoadLayout
                ' reads an empty state and skips the empty width.
                oElSubNode = oDoc.CreateElement("ActionState")
                oElNode.AppendChild(oElSubNode)

                oElSubNode = oDoc.CreateElement("ActionWidth")
                oElNode.AppendChild(oElSubNode)

                ' Attachment settings
                oElNode = oDoc.CreateElement("AttachSettings")
                oEl.AppendChild(oElNode)

                oElSubNode = oDoc.CreateElement("AttachState")
                oElNode.AppendChild(oElSubNode)

                sSettings = oDoc.InnerXml
            End If
            Dim oParams(3) As OleDbParameter


            oParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            oParams(1) = New OleDbParameter("@ControlName", "dxdoDockLayout")
            oParams(2) = New OleDbParameter("@OwnerName", "FirmUndertaking")
            oParams(3) = New OleDbParameter("@ControlSettings", sSettings)
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseDiarySetSettings"), oParams, True)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Answers the preview control's query with whether the pane's border is currently visible.
    ''' </summary>
    Private Sub pvPreview_AmIVisible(ByRef bVisible As Boolean) Handles pvPreview.AmIVisible
        If Me.bdrPreview.Visibility = Windows.Visibility.Visible Then
            bVisible = True
        Else
            bVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Requested by the preview; gives focus back to the grid and its single selected row unless
    ''' the grid already has focus.
    ''' </summary>
    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus
        'only reset focus if the grid does not have the focus
        If Me.gUndertaking.IsFocused = False AndAlso Me.gUndertaking.SelectedItems.Count = 1 Then
            Me.gUndertaking.View.Focus()
            Me.gUndertaking.View.FocusedRowHandle = Me.gUndertaking.GetSelectedRowHandles()(0)
        End If
    End Sub

    ''' <summary>
    ''' Hovering the toggle strip slides in the auto-hidden pane, reloads its preview and highlights
    ''' the strip; HidePreviewToggle undoes this.
    ''' </summary>
    Private Sub gPreviewToggle_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewToggle.MouseEnter
        Me.bdrPreview.Visibility = Windows.Visibility.Visible
        Me.pvPreview.ForceReload()
        Me.gPreviewToggle.Background = New System.Windows.Media.BrushConverter().ConvertFromString("Transparent")
        Me.tbPreviewToggle.Foreground = New System.Windows.Media.BrushConverter().ConvertFromString("#2B579A")
    End Sub

    ''' <summary>
    ''' Switches between docked and auto-hide by swapping the toggle strip, splitter and pin icons;
    ''' the pane's own visibility is left alone, and the new mode is saved by StoreCasediaryLayout
    ''' on dispose.
    ''' </summary>
    Private Sub gPreviewPin_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gPreviewPin.MouseLeftButtonUp
        If Me.gPreviewToggle.Visibility = Windows.Visibility.Collapsed Then
            'set it as an autohide
            Me.iPreviewPinSet.Visibility = Windows.Visibility.Visible
            Me.iPreviewUnPin.Visibility = Windows.Visibility.Collapsed
            Me.gPreviewToggle.Visibility = Windows.Visibility.Visible
            Me.gsPreviewSplitter.Visibility = Windows.Visibility.Hidden
        Else
            Me.gPreviewToggle.Visibility = Windows.Visibility.Collapsed
            Me.gsPreviewSplitter.Visibility = Windows.Visibility.Visible
            Me.iPreviewUnPin.Visibility = Windows.Visibility.Visible
            Me.iPreviewPinSet.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Handles leaving either the outer preview grid or the preview control, but hides the pane
    ''' only when the pointer is outside gPreviewWPF's bounds, so moving from the control into its
    ''' surrounding grid keeps it open.
    ''' </summary>
    Private Sub gPreviewWPF_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gPreviewWPF.MouseLeave, pvPreview.MouseLeave
        Dim poMousePoint As Point = System.Windows.Input.Mouse.GetPosition(Me.m_oME)
        Dim poElementPoint As Point = Me.gPreviewWPF.TranslatePoint(New Point(0, 0), Me.m_oME)

        ' Example: with the pane at X 800 and 400 wide, a pointer at X 1250 lies beyond 1200 and
        ' hides it, while a pointer on the edge at X 1200 does not.
        If poMousePoint.X < poElementPoint.X Then
            HidePreviewToggle()
        Else
            If poMousePoint.X > poElementPoint.X + Me.gPreviewWPF.ActualWidth Then
                HidePreviewToggle()
            Else
                If poMousePoint.Y < poElementPoint.Y Then
                    HidePreviewToggle()
                Else
                    If poMousePoint.Y > poElementPoint.Y + Me.gPreviewWPF.ActualHeight Then
                        HidePreviewToggle()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a drag the preview width becomes the column width less 8 pixels and the column goes
    ''' back to Auto, so it then follows gPreview.Width. Example: a 358-pixel column gives a width
    ''' of 350.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles gsPreviewSplitter.DragCompleted
        Try
            Me.gPreview.Width = Me.gMainContainer.ColumnDefinitions(mnPreviewColumn).ActualWidth - 8
            Me.gMainContainer.ColumnDefinitions(mnPreviewColumn).Width = GridLength.Auto
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stops the drag once the preview would fall below 300 pixels. Example: a column at 305 leaves
    ''' 297, so the drag is cancelled, pending UI work is pumped and the width is pinned at 300.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles gsPreviewSplitter.DragDelta
        Try
            If Me.gMainContainer.ColumnDefinitions(mnPreviewColumn).ActualWidth - 8 < 300 Then
                Me.gsPreviewSplitter.CancelDrag()
                Globals.FWDoEvents()
                Me.gPreview.Width = 300
                Me.gMainContainer.ColumnDefinitions(mnPreviewColumn).Width = GridLength.Auto
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a file and stores it as an attachment to the focused row's diary action:
    ''' checks whether completed actions make files read-only, opens the dialog in the last used
    ''' folder, asks for a folder class, inserts the attachment record, saves the file, then reloads
    ''' and reselects the row.
    ''' </summary>
    Private Sub LoadAttachments()
        BusyOrNot.SetBusy()
        Dim ofd As New System.Windows.Forms.OpenFileDialog


        Dim nActionId As Integer = CInt(Me.gUndertaking.GetFocusedRowCellValue("ActionID"))
        Dim sMatterCode As String = CStr(Me.gUndertaking.GetFocusedRowCellValue("MatterRef"))

        'Fetch Status of Diary item to check whether Diary Status is Complete
        Dim bToReadOnly As Boolean = False
        Dim params(0) As OleDbParameter

        params(0) = New OleDbParameter("@ACTIONID", nActionId)
        Dim dtEvent As DataTable = Nothing
        Try
            dtEvent = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CCFetchAllDiary"), params)

        Catch
        End Try
        If dtEvent IsNot Nothing Then
            If dtEvent.Rows IsNot Nothing AndAlso dtEvent.Rows.Count > 0 Then
                Try
                    ' A STATUS of 1 applies the system setting that makes the saved file
                    ' read-only; any other status, or a failed lookup, keeps it writable.
                    If dtEvent.Rows(0)("STATUS") = 1 Then
                        bToReadOnly = CommonMethods.GetSystemSettingsBool("MakeFileReadonlyWhenComplete", False)
                    End If

                Catch
                End Try
            End If

            Try
                dtEvent.Dispose()
            Catch
            End Try
            dtEvent = Nothing
        End If

        'End of Fetch Status of Diary item to check whether Diary Status is Complete

        ofd.Title = ResCode.GetResourceString("OpenFile")

        Dim oParams(1) As OleDbParameter

        oParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
        oParams(1) = New OleDbParameter("@Key", "TaskAttachmentPath")

        ' The last folder used is stored per handler; if it is missing or no longer exists the
        ' dialog opens in the user's documents folder.
        Dim s As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetUserSettings"), oParams, True)

        If s IsNot Nothing Then
            If KHNetworkSecurity.NetworkSecurity.DirectoryExists(CStr(s)) Then
                ofd.InitialDirectory = s.ToString
            Else
                ofd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End If
        Else
            ofd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If

        ofd.Filter = "All files (*.*)|*.*"
        Dim ofdResult As System.Windows.Forms.DialogResult = ofd.ShowDialog(New Win32Wrapper((Window.GetWindow(Me))))
        If ofdResult = Windows.Forms.DialogResult.OK Then
            Try
                'save here
                Dim sFolderID As String = ""
                Dim oWFD As New WorkFlowDocumentClass("")
                oWFD.Owner = Window.GetWindow(Me)
                ' Cancelling the folder class dialog files the attachment under GEN.
                Dim anResult As Boolean? = oWFD.ShowDialog()
                If anResult.GetValueOrDefault = True Then
                    sFolderID = WorkFlowDocumentClass.ClassCode
                Else
                    sFolderID = "GEN"
                End If

                ' Remembers the chosen file's folder. Example: C:\Docs\a.pdf stores C:\Docs.
                UpdateUserSettings("TaskAttachmentPath", ofd.FileName.Substring(0, ofd.FileName.LastIndexOf("\")))

                BusyOrNot.SetBusy()
                Dim nTrackReference As Int64
                ' A fresh track reference is fetched before the document item is built.
                nTrackReference = Convert.ToInt64(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("GetNextTrackReferenceInDiaryAttachments"), True).ToString)
                Dim doBlobDoc As New NSDocItem

                doBlobDoc.TrackReference = CInt(nTrackReference)
                doBlobDoc.FilePath = ofd.FileName
                ' The type is the extension without its dot, so .pdf gives pdf; a file with no
                ' extension makes Substring(1) throw, which the Catch below reports as a capture
                ' error.
                doBlobDoc.Type = Path.GetExtension(ofd.FileName).Substring(1)
                doBlobDoc.IMDocID = ""
                doBlobDoc.DocumentName = Path.GetFileNameWithoutExtension(ofd.FileName)

                'Insert the Entry in the ky50columns table

                Dim sFileExt As String = Path.GetExtension(ofd.FileName).Substring(1)

                Dim oRes As String
                'This function will get the actual location where the file will be saved
                oRes = NSDocItem.GetEvlavelLocation(sMatterCode, doBlobDoc.DocumentName, doBlobDoc.TrackReference) 'Evlavel location.TrackRefrence

                ' Without a storage location nothing is inserted or saved, and the user sees the
                ' capture error.
                If oRes Is Nothing Then

                    Dim oButtons1 As New List(Of String)
                    oButtons1.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, oButtons1, Nothing, 1)

                    Exit Sub
                Else
                    'Get the Extension From File First
                    If String.IsNullOrEmpty(Path.GetExtension(ofd.FileName)) = False Then
                        ' The location gains the original extension, so picking a .pdf gives a
                        ' location ending in .pdf.
                        oRes = oRes & Path.GetExtension(ofd.FileName)
                    End If
                    Dim sUseWorkFlow As String = "N"

                    ' WAV files are the only ones flagged for workflow.
                    If UCase(sFileExt) = "WAV" Then
                        sUseWorkFlow = "Y"
                    End If

                    ' Records the attachment against the action, defaulting the folder class to
                    ' GEN, with the current handler as creator and modifier.
                    Dim sInsertResult As String = Globals.InsertDiaryAttachment(nActionId, CInt(nTrackReference), sMatterCode, String.Empty, doBlobDoc.DocumentName, oRes, sFileExt, If(sFolderID = "", "GEN", sFolderID), Date.Now, CurrentUser.msCurrentHandler, Date.Now, CurrentUser.msCurrentHandler, "Y", sUseWorkFlow, "Capture", 0, 0, doBlobDoc.DocumentText)

                    ' NOCHANGE means the record was not inserted: the file is not saved and the
                    ' path-limit message is shown.
                    If Not sInsertResult = "NOCHANGE" Then
                        Dim sFileName As String = String.Empty

                        Try
                            sFileName = System.IO.Path.GetFileName(oRes) 'Get file full 
                        Catch ex As Exception
                        End Try

                        'Check 'T = Track Reference Based' Naming Method
                        If Not String.IsNullOrEmpty(sFileName) Then
                            ' Unless the naming method is T, the saved name drops everything from
                            ' the last underscore. Example: Report_1234.pdf gives the name Report.
                            If Not String.Equals(Globals.msDocumentNamingMethod, "T") Then
                                If sFileName.LastIndexOf("_") > -1 Then
                                    doBlobDoc.DocumentName = sFileName.Substring(0, sFileName.LastIndexOf("_"))
                                End If
                            End If
                        End If

                        ' Writes the file to the matter's storage, read-only when the
                        ' completed-status rule applied.
                        doBlobDoc.SaveAsEvlavelDocument(sMatterCode, bToReadOnly)
                    Else
                        Dim oButtons1 As New List(Of String)
                        oButtons1.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FilePathlimitExceeded"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Exclamation, oButtons1, Nothing, 1)

                        Exit Sub
                    End If

                    ' The id is copied first because ReloadPage resets the selection and selects
                    ' row 0, which can change shrRecordId.
                    Dim nSelectedRecordId As Integer = shrRecordId
                    ReloadPage()
                    SelectItem(nSelectedRecordId)
                End If
            Catch
                ' Any failure after the file was chosen shows the capture error; anything already
                ' inserted or saved is left as it is.
                Dim oButtons1 As New List(Of String)
                oButtons1.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCaptureDocument"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, oButtons1, Nothing, 1)

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Saves one per-handler user setting; failures are ignored so a lost preference never stops
    ''' the caller.
    ''' </summary>
    Private Sub UpdateUserSettings(ByVal key As String, ByVal value As String)
        Try

            Dim oParams(2) As OleDbParameter
            oParams(0) = New OleDbParameter(" @Handler", CurrentUser.msCurrentHandler)
            oParams(1) = New OleDbParameter("@key", key)
            oParams(2) = New OleDbParameter("@value", value)

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), oParams, True)
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected undertaking after confirmation unless it has been discharged; the
    ''' outcome comes back in an output parameter, and any unexpected failure is swallowed.
    ''' </summary>
    Public Sub DeleteUndertakings()
        Try
            If Me.gUndertaking.SelectedItems.Count = 0 Then Exit Sub

            If Me.gUndertaking.VisibleRowCount <> 0 Then
                ' Only the text 0, which the selection handler stores for an empty discharge date,
                ' allows deletion; any real date shows the cannot-delete message.
                If shrDISCHARGEDATE <> "0" Then
                    Dim oButtons1 As New List(Of String)
                    oButtons1.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DischargeCannotDeletedMsg"), ResCode.GetResourceString("Undertakings"), MessageDialog.IconType.Warning, oButtons1, Nothing, 1)
                Else
                    Dim oButtons As New List(Of String)
                    oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    oButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))

                    Dim nResult As Integer
                    ' The confirmation names the undertaking by shrCode; only a result of 1 goes
                    ' on to delete.
                    nResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DeleteConfirm", shrCode), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, oButtons, Nothing, 1)


                    If nResult = 1 Then
                        Try
                            Dim result As Integer = 0
                            ' @Result is an output parameter read back after the call; the code
                            ' treats 1 as success.
                            Dim oRes As OleDbParameter = New OleDbParameter("@Result", result)

                            Dim oParams(4) As OleDbParameter
                            oParams(0) = New OleDbParameter("@RecordId", shrRecordId)
                            oParams(1) = New OleDbParameter("@CurrentFee", CurrentUser.msCurrentHandler)
                            oParams(2) = New OleDbParameter("@CurrentTeam", CurrentUser.msCurrentHandlerTeam)
                            oParams(3) = New OleDbParameter("@Details", Me.gUndertaking.GetFocusedRowCellValue("Undertaking"))
                            oParams(4) = oRes
                            oRes.Direction = ParameterDirection.Output

                            DBCode.moKHD.ExecuteNonQuery("ky_NETDeleteUndertakings2", oParams, True)
                            result = Integer.Parse(oRes.Value.ToString) 'get result from database

                            If result <> 1 Then
                                Dim ovButtons1 As New List(Of String)
                                ovButtons1.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                                Dim nvResult As Integer
                                nvResult = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("UndertakingCannotDelete"), ResCode.GetResourceString("Undertakings"), MessageDialog.IconType.Warning, ovButtons1, Nothing, 1)

                                ' The warning offers a single button. A return of 0 closes m_oME,
                                ' which this page never assigns.
                                If nvResult = 0 Then
                                    If m_oME IsNot Nothing Then
                                        m_oME.Close()
                                    End If
                                End If

                            Else
                                ' After a successful delete the grid is requeried and the first
                                ' row focused, since the deleted row is gone.
                                LoadPage()
                                Me.gUndertaking.SelectItem(0)
                                Me.gUndertaking.View.Focus()
                                Me.gUndertaking.View.FocusedRowHandle = 0
                            End If
                        Catch ex As Exception
                            ' A failure during the call is logged and reported as cannot-delete,
                            ' and the grid is reloaded to show whatever the database now holds.
                            Application.LogHandledError(ex)
                            Dim oErrButtons As New List(Of String)
                            oErrButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("UndertakingCannotDelete"), ResCode.GetResourceString("Undertakings"), MessageDialog.IconType.Warning, oErrButtons, Nothing, 1)
                            LoadPage()
                        End Try

                    End If
                End If

            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Opens the undertaking dialog in mode 1 for the focused row, modally, then reloads the grid
    ''' and reselects the same record.
    ''' </summary>
    Public Sub EditUndertakings()
        If Me.gUndertaking.SelectedItems.Count = 0 Then Exit Sub

        If Me.gUndertaking.VisibleRowCount <> 0 Then

            ' The id is read before LoadPage, which clears the selection.
            Dim nRecordId As Integer = CInt(Me.gUndertaking.GetFocusedRowCellValue("URecordID"))

            Dim oNote As New UndertakingDialog(1, CStr(Me.gUndertaking.GetFocusedRowCellValue("MatterRef")), CInt(Me.gUndertaking.GetFocusedRowCellValue("URecordID")), Me.gUndertaking.GetFocusedRowCellValue("Matter").ToString) With {.Owner = Window.GetWindow(Me)}
            oNote.ShowDialog()
            LoadPage()

            SelectItem(nRecordId)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as EditUndertakings, but opens the dialog in mode 2.
    ''' </summary>
    Public Sub DischargeUndertakings()
        If Me.gUndertaking.SelectedItems.Count = 0 Then Exit Sub

        If Me.gUndertaking.VisibleRowCount <> 0 Then

            Dim nRecordId As Integer = CInt(Me.gUndertaking.GetFocusedRowCellValue("URecordID"))

            Dim oNote As New UndertakingDialog(2, CStr(Me.gUndertaking.GetFocusedRowCellValue("MatterRef")), CInt(Me.gUndertaking.GetFocusedRowCellValue("URecordID")), Me.gUndertaking.GetFocusedRowCellValue("Matter").ToString)
            oNote.Owner = Window.GetWindow(Me)
            oNote.ShowDialog()
            LoadPage()
            SelectItem(nRecordId)
        End If
    End Sub

    ''' <summary>
    ''' Requeries the firm undertakings for the current handler, rebinds the grid, makes every
    ''' column unfocusable with a valid control name, clears the cursor and selection, and applies
    ''' the grid view.
    ''' </summary>
    Private Sub LoadPage()
        ' Example: handler ABC gives <search handler="ABC"/>.
        Dim sSearchXML As String = "<search handler=""" & CurrentUser.msCurrentHandler & """/>"
        Dim oParams(0) As OleDbParameter
        oParams(0) = New OleDbParameter("@XML", sSearchXML)
        Dim dt As DataTable

        dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetFirmUnderTakings"), oParams)
        Me.gUndertaking.ItemsSource = dt

        Dim gcCOL As DevExpress.Xpf.Grid.GridColumn
        For Each gcCOL In Me.gUndertaking.Columns
            Try
                ' Columns cannot take cell focus, so navigation moves by row; a column that
                ' rejects either change is skipped.
                gcCOL.AllowFocus = False
                gcCOL.Name = Globals.MakeFieldNameValid(gcCOL.FieldName)
            Catch
            End Try
        Next

        Me.gUndertaking.CurrentItem = Nothing
        Me.gUndertaking.CurrentColumn = Me.gUndertaking.Columns(0)
        Me.gUndertaking.CurrentColumn = Nothing
        Me.gUndertaking.SelectedItem = Nothing

        ' see if our view needs to be set
        If bLoadedBefore Then
            ' set it to the old values 
            Me.gUndertaking_Search.SetView(msCurrentViewName)
        Else
            ' First load in this process: apply the default view and set the shared flag; later
            ' loads restore the view name Dispose saved.
            Me.gUndertaking_Search.SetDefaultView()
            bLoadedBefore = True
        End If

    End Sub
    ''' <summary>
    ''' Finds the visible row whose URecordID equals the argument, clears the selection, then
    ''' selects and focuses that row; if none matches, the selection is left as it is. Errors are
    ''' swallowed.
    ''' </summary>
    Public Sub SelectItem(ByVal nActionID As Integer)
        Try
            If Me.gUndertaking.ItemsSource Is Nothing Then Exit Sub ' no items in the grid 
            If Me.gUndertaking.VisibleRowCount = 0 Then Exit Sub

            Dim nIndex As Integer = 0
            Dim nFound As Boolean = False
            For nIndex = 0 To CInt(Me.gUndertaking.VisibleRowCount) - 1
                ' Visible indices 0 to VisibleRowCount - 1 are used as row handles, so the search
                ' covers rows as currently displayed and the first match wins.
                If Me.gUndertaking.GetCellValue(nIndex, "URecordID") = nActionID Then
                    nFound = True
                    Exit For
                End If
            Next
            If nFound Then
                Try

                    ' Removes the selected items one at a time so only the target row ends up
                    ' selected.
                    While Me.gUndertaking.SelectedItems.Count > 0
                        Me.gUndertaking.SelectedItems.Remove(Me.gUndertaking.SelectedItems(0))
                    End While

                Catch ex As Exception

                End Try

                ' found the row handle so we will move to it, focus in on that row and return
                Me.gUndertaking.ForceCursor = True
                Me.gUndertaking.SelectItem(nIndex)
                Me.gUndertaking.View.Focus()
                Me.gUndertaking.View.FocusedRowHandle = nIndex
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens a previewed document in its application: looks up its matter and checkout status from
    ''' the track reference, wraps it in a single-item list and hands it to the page's
    ''' DocumentProcessor.
    ''' </summary>
    Private Sub pvPreview_OpenDocument(sIMDocID As String, sFilePath As String, sType As String, sDocName As String, nTrackReference As Integer) Handles pvPreview.OpenDocument

        Dim oCurrentDocArray As New List(Of NSDocItem)

        Dim nCheckoutStatus As Integer = 0
        Dim sMatterCode As String = String.Empty
        NSDocItem.GetDocumentContext(nTrackReference, sMatterCode, nCheckoutStatus)

        Dim oDocItem As New NSDocItem
        oDocItem.IMDocID = sIMDocID
        oDocItem.FilePath = sFilePath
        oDocItem.Type = sType
        oDocItem.DocumentName = sDocName
        oDocItem.TrackReference = nTrackReference
        oDocItem.MatterCode = sMatterCode
        oCurrentDocArray.Add(oDocItem)
        ' Created once with its own temp folder and reused for later opens.
        If Me.moDocumentProcessor Is Nothing Then
            Me.moDocumentProcessor = New DocumentProcessor
            Me.moDocumentProcessor.OwnerWindow = Me.m_oME
            Me.moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If

        'Set the processor's document to the current document
        Me.moDocumentProcessor.Documents = oCurrentDocArray

        'Open this item, via DocumentProcessor
        Me.moDocumentProcessor.DocumentOpen()

    End Sub

    ''' <summary>
    ''' Advances to the next attachment, staying on the last one at the end. Example: with 3 rows,
    ''' index 2 stays at 2.
    ''' </summary>
    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        If Me.dtPreviewAttachment Is Nothing Then Exit Sub
        If Me.dtPreviewAttachment.Rows.Count - 1 > Me.nPreviewRow Then
            Me.nPreviewRow += 1
        End If
        ShowNextDocument(Me.nPreviewRow)
    End Sub

    ''' <summary>
    ''' Steps back one attachment, staying at 0.
    ''' </summary>
    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        If Me.dtPreviewAttachment Is Nothing Then Exit Sub
        If Me.nPreviewRow <> 0 Then
            Me.nPreviewRow -= 1
        End If
        ShowPreviousDocument(Me.nPreviewRow)
    End Sub

    ''' <summary>
    ''' Reselects the grid row of the focused ActionID, then previews attachment row _ID and logs
    ''' the access when its track reference is nonzero.
    ''' </summary>
    Private Sub ShowNextDocument(_ID As Integer)
        Try
            BusyOrNot.SetBusy()
            Dim nCurrentActionID As Object = Me.gUndertaking.GetFocusedRowCellValue("ActionID")

            Dim nRowHandle As Integer = 0
            Dim bDiaryIDFound As Boolean = False
            ' Scans visible rows for the focused ActionID and stops at the first match.
            For nRowHandle = 0 To CInt(Me.gUndertaking.VisibleRowCount - 1)
                If CObj(Me.gUndertaking.GetCellValue(nRowHandle, "ActionID")) = nCurrentActionID Then
                    bDiaryIDFound = True
                End If
                If bDiaryIDFound Then Exit For
            Next
            If bDiaryIDFound Then
                ' found the row handle so we will move to it, focus in on that row 
                Me.gUndertaking.SelectItem(nRowHandle)
                Me.gUndertaking.View.Focus()
                Me.gUndertaking.Focus()
                Me.gUndertaking.View.FocusedRowHandle = nRowHandle
            End If
            If Me.dtPreviewAttachment Is Nothing Then Exit Sub
            If Me.dtPreviewAttachment.Rows.Count > 0 And Globals.SCWPFolderExists Then
                Me.pvPreview.PreviewTempSubfolder = "KHTasksMain"

                'We only log a count of 0 when user changes namin method in settings so don`t log a document preview with this count
                If Me.dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CInt(Me.dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE")), "Preview")
                End If

                Me.pvPreview.PreviewFile(Me.dtPreviewAttachment.Rows(_ID)("DOCUMENT").ToString.Trim, Me.dtPreviewAttachment.Rows(_ID)("FILEPATH").ToString.Trim, Me.dtPreviewAttachment.Rows(_ID)("TYPE").ToString.Trim.ToUpper, Me.dtPreviewAttachment.Rows(_ID)("IMDOCID").ToString.Trim, CInt(Me.dtPreviewAttachment.Rows(_ID)("TRACKREFERENCE")))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as ShowNextDocument, but reads the attachment at nPreviewRow, which the caller has just
    ''' set to the value it passes in.
    ''' </summary>
    Private Sub ShowPreviousDocument(_ID As Integer)
        Try
            BusyOrNot.SetBusy()
            Dim nCurrentActionID As Object = Me.gUndertaking.GetFocusedRowCellValue("ActionID")

            Dim nRowHandle As Integer = 0
            Dim bDiaryIDFound As Boolean = False
            For nRowHandle = 0 To CInt(Me.gUndertaking.VisibleRowCount - 1)
                If CObj(Me.gUndertaking.GetCellValue(nRowHandle, "ActionID")) = nCurrentActionID Then
                    bDiaryIDFound = True
                End If
                If bDiaryIDFound Then Exit For
            Next
            If bDiaryIDFound Then
                ' found the row handle so we will move to it, focus in on that row 
                Me.gUndertaking.SelectItem(nRowHandle)
                Me.gUndertaking.View.Focus()
                Me.gUndertaking.Focus()
                Me.gUndertaking.View.FocusedRowHandle = nRowHandle
            End If
            If Me.dtPreviewAttachment Is Nothing Then Exit Sub
            If Me.dtPreviewAttachment.Rows.Count > 0 And Globals.SCWPFolderExists Then
                Me.pvPreview.PreviewTempSubfolder = "KHTasksMain"

                'We only log a count of 0 when user changes namin method in settings so don`t log a document preview with this count
                If Me.dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CInt(Me.dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE")), "Preview")
                End If

                Me.pvPreview.PreviewFile(Me.dtPreviewAttachment.Rows(nPreviewRow)("DOCUMENT").ToString.Trim, Me.dtPreviewAttachment.Rows(nPreviewRow)("FILEPATH").ToString.Trim, Me.dtPreviewAttachment.Rows(nPreviewRow)("TYPE").ToString.Trim.ToUpper, Me.dtPreviewAttachment.Rows(nPreviewRow)("IMDOCID").ToString.Trim, CInt(Me.dtPreviewAttachment.Rows(nPreviewRow)("TRACKREFERENCE")))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After a search, text containing a slash is rewritten with wildcards around each side; text
    ''' without a slash is left as typed. Examples: smith/2020 becomes %smith%/%2020%, /2020 becomes
    ''' %/%2020%, and smith/ becomes %smith%/%.
    ''' </summary>
    Private Sub gUndertaking_Search_PostSearch() Handles gUndertaking_Search.PostSearch
        Dim sSearchText As String = ""

        sSearchText = Me.gUndertaking_Search.txtSearch.Text

        If sSearchText.IndexOf("/") > -1 Then
            Dim sText1 As String = sSearchText.Substring(0, sSearchText.IndexOf("/"))
            Dim sText2 As String = sSearchText.Substring(sSearchText.IndexOf("/") + 1)

            If sText1 <> "" Then
                sText1 = "%" & sText1
            End If
            sText1 = sText1 & "%"

            If sText2 <> "" Then
                sText2 = "%" & sText2
            End If
            sText2 = sText2 & "%"

            sSearchText = sText1 & "/" & sText2
            Me.gUndertaking.View.SearchString = sSearchText
        End If

    End Sub

    ''' <summary>
    ''' This menu entry attaches a file to the selected row's action, and needs exactly one selected
    ''' row.
    ''' </summary>
    Private Sub bAddUndertakingsMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bAddUndertakingsMenu.Click
        If Not Me.gUndertaking.SelectedItems Is Nothing AndAlso Me.gUndertaking.SelectedItems.Count = 1 Then LoadAttachments()
    End Sub

    Private Sub bModifyUndertakingsMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bModifyUndertakingsMenu.Click
        If Not Me.gUndertaking.SelectedItems Is Nothing AndAlso Me.gUndertaking.SelectedItems.Count = 1 Then EditUndertakings()
    End Sub

    ''' <summary>
    ''' Switches to the case diary for the selected row: sets the current action and matter,
    ''' activates the client case view and, if the first case diary page found is visible, selects
    ''' the action in it. Any failure, including finding no case diary page, ends quietly.
    ''' </summary>
    Private Sub bGotoCaseMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bGotoCaseMenu.Click
        If Not Me.gUndertaking.SelectedItems Is Nothing AndAlso Me.gUndertaking.SelectedItems.Count = 1 Then

            Try
                Dim nActionID As Integer = 0
                Globals.oMainWindow.moCurrentAction.ActionID = CStr(Me.gUndertaking.GetCellValue(Me.gUndertaking.View.FocusedRowHandle, "ActionID"))
                nActionID = CInt(Me.gUndertaking.GetCellValue(Me.gUndertaking.View.FocusedRowHandle, "ActionID"))
                Globals.SetCurrentMatterAndFormFields(CStr(Me.gUndertaking.GetCellValue(Me.gUndertaking.View.FocusedRowHandle, "MatterRef")))
                Globals.oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
                Dim opage As CaseDiaryPage = Nothing
                ' Only the first child that is a CaseDiaryPage is kept.
                For Each obj As Object In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                    If opage Is Nothing Then
                        opage = TryCast(obj, CaseDiaryPage)
                    End If
                Next

                If opage.Visibility = Windows.Visibility.Visible Then
                    opage.SelectDiaryItem(CInt(Convert.ToInt64(nActionID)))
                End If

            Catch ex As Exception
            End Try
        End If

    End Sub

    Private Sub bdischargeMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bdischargeMenu.Click
        If Not Me.gUndertaking.SelectedItems Is Nothing AndAlso Me.gUndertaking.SelectedItems.Count = 1 Then DischargeUndertakings()
    End Sub

    ''' <summary>
    ''' Adds a firm-level undertaking through the dialog and, when it reports success, reloads and
    ''' selects the new id the dialog exposes as the shared UndertakingID.
    ''' </summary>
    Private Sub bAddMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bAddMenu.Click
        Dim oNote As New UndertakingDialog("Firm") With {.Owner = Window.GetWindow(Me)}
        oNote.ShowDialog()
        If oNote.DialogResult Then
            LoadPage()
            SelectItem(UndertakingDialog.UndertakingID)
        End If
    End Sub

    ''' <summary>
    ''' Opens the selected row's diary action in an edit window tagged as coming from this page; an
    ''' empty ActionID does nothing.
    ''' </summary>
    Private Sub bOpenActionMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bOpenActionMenu.Click
        If Not Me.gUndertaking.SelectedItems Is Nothing AndAlso Me.gUndertaking.SelectedItems.Count = 1 Then
            Try
                If String.IsNullOrEmpty(CStr(Me.gUndertaking.GetFocusedRowCellValue("ActionID"))) Then Exit Sub

                If Me.gUndertaking.GetFocusedRowCellValue("ActionID") IsNot Nothing Then
                    Dim sHeading As String = "Modify"
                    Dim nStatusUpdate As Integer = 1
                    ' Shown with Show rather than ShowDialog, so this page is not reloaded when
                    ' the window closes.
                    Dim oActionView As New DiaryActionWindow(sHeading, CInt(Me.gUndertaking.GetFocusedRowCellValue("ActionID")), StatusUpdateType.Action, nStatusUpdate, "", "", "", "", "", "", "", False) With {.Owner = Window.GetWindow(Me)}
                    Dim oActionData As New TaskAddActionData()
                    oActionData.FromAction = "FirmUndertakingEditAction"
                    oActionView.oTasksAddActionData = oActionData
                    oActionView.Show()
                End If
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs every 500 ms after a PDF preview. It stops once the grid view has focus or after
    ''' mnRefocusCounter ticks. Until then it refocuses the selected row, but only when exactly
    ''' one row is selected.
    ''' </summary>
    Private Sub mdtRefocusTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtRefocusTimer.Tick
        If Me.mdtRefocusTimer IsNot Nothing Then
            ' The counter drops before the check, so the 20th tick stops the timer even if focus
            ' never returns.
            Me.mnRefocusCounter -= 1
            If Me.gUndertaking.View.IsFocused OrElse Me.mnRefocusCounter <= 0 Then
                Me.mdtRefocusTimer.Enabled = False
                Me.mdtRefocusTimer.Stop()
            Else
                If Me.gUndertaking.SelectedItems.Count = 1 Then
                    Me.gUndertaking.View.Focus()
                    Me.gUndertaking.View.FocusedRowHandle = Me.gUndertaking.GetSelectedRowHandles()(0)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fetches a document for preview through IManageHandler into the given temp folder and passes
    ''' its path back by reference; on failure the path is empty.
    ''' </summary>
    Private Sub pvPreview_GetIManageDocument(msPreviewIMDocID As String, msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument
        Try
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)

        Catch ex As Exception
            msPreviewDoc = String.Empty
        End Try
    End Sub

End Class
