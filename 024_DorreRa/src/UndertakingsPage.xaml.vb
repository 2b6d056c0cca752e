' Hosts the undertakings list for the current matter: a DevExpress grid filled from the
' ky_NETUndertakingsPageLoad procedure, a search and view bar bound to that grid, and a preview
' pane that shows the focused row's attachments or its text field. Matter changes reach the page
' through the main window's CurrentMatterChanged event and, while the page is visible, through the
' top bar's MatterSelector, whose handler ReloadPage attaches and detaches; both paths end in
' Undertakings_LoadData. Selecting a row copies its record id, WHO code and discharge date into
' shared properties, and the edit, discharge, delete and reselect routines read those values
' afterwards, so a selection must come before those actions. The preview pane's docked or
' auto-hide state and its width are read from stored settings by LoadLayout in both constructors
' and written back by StoreCasediaryLayout during Dispose, which also detaches the event handlers
' and clears the page's temporary preview folder.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.IO
Imports System.Xml
Imports System.ComponentModel
Imports DevExpress.Xpf.Grid
Imports DevExpress.Utils
Imports DevExpress.Xpf.Printing
Imports EvlavelData
Imports KHNetworkSecurity
Imports KHPreviewControl
Imports KHSkins.KHSkin

''' <summary>
''' Implements ICenterForm, so the main center form can drive it through RefreshDataContext,
''' ReloadPage and KillMyTimers, and IDisposable, whose Dispose saves the layout and unhooks the
''' shared matter events.
''' </summary>
Public Class UndertakingsPage
    Inherits UserControl
    Implements ICenterForm
    Implements IDisposable

    ''' <summary>
    ''' Window used as the coordinate space in the preview mouse-leave check and as the owner handed
    ''' to DocumentProcessor; the delete warnings close it when it is set, and Dispose clears it.
    ''' </summary>
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Set only by ReloadPage while the page is visible and cleared when the page is hidden or
    ''' disposed; the matter-change handlers do nothing while it is Nothing.
    ''' </summary>
    Private m_oMatterSelector As MatterSelector
    Private WithEvents m_oCaseAssociatesAddProfessional As CaseAssociatesDialog
    Private msCurrentMatterCode As String
    ''' <summary>
    ''' shrRecordId, shrCode and shrDISCHARGEDATE are written by gvUndertakings_SelectedItemChanged;
    ''' being Shared, every instance of the page reads and overwrites the same values.
    ''' </summary>
    Shared Property shrRecordId As Int32
    Shared Property shrCode As String
    ''' <summary>
    ''' Holds "0" when the selected row has no discharge date; DeleteUndertakings only goes ahead
    ''' with the delete when the value is exactly "0".
    ''' </summary>
    Shared Property shrDISCHARGEDATE As String
    ''' <summary>
    ''' Refreshed with the grid's visible row count after each load and matter reload.
    ''' </summary>
    Shared Property shrgvUndertakingPage As Int32
    ''' <summary>
    ''' Construction mode passed to New(_Flow): 1 opens the edit dialog at once, 2 opens the
    ''' discharge dialog, any other value just shows the list.
    ''' </summary>
    Private Flow As Integer
    ''' <summary>
    ''' Shared across instances: the first load in the process applies the default view, and every
    ''' later load restores the view named in msCurrentView.
    ''' </summary>
    Shared bLoadedBefore As Boolean = False

    ''' <summary>
    ''' Attachment rows for the focused undertaking; nPreviewRow is the index of the one shown,
    ''' reset to 0 on each new selection and moved by the preview's next and previous buttons.
    ''' </summary>
    Private dtPreviewAttachment As DataTable
    Private moDocumentProcessor As DocumentProcessor
    Private nPreviewRow As Integer = 0
    ''' <summary>
    ''' Column index in gMainContainer that holds the preview pane, used by the splitter handlers to
    ''' read and reset its width.
    ''' </summary>
    Private Const mnPreviewColumn As Integer = 1

    ''' <summary>
    ''' Shared view name, captured before a matter change and in Dispose so the next load of any
    ''' instance restores the same grid view.
    ''' </summary>
    Shared msCurrentView As String = String.Empty

    ''' <summary>
    ''' Declared WithEvents so mdtRefocusTimer_Tick is bound to whichever timer instance is
    ''' currently assigned.
    ''' </summary>
    Private WithEvents mdtRefocusTimer As System.Windows.Forms.Timer
    Private mnRefocusCounter As Integer

    Private disposedValue As Boolean

    ''' <summary>
    ''' Runs on the main window's matter change: it clears the search text and saves the current
    ''' view name first, so the reload that follows restores the view without an old search filter.
    ''' </summary>
    Private Sub CurrentMatterChanged()
        gvUndertakings_Search.txtSearch.Text = ""
        gvUndertakings.View.SearchString = ""
        msCurrentView = gvUndertakings_Search.GetViewName()
        gvUndertakings_Search.StoreCurrentView()

        ' Only a visible page with an attached MatterSelector reloads; a hidden page picks up the
        ' new matter on its next ReloadPage instead.
        If Visibility = System.Windows.Visibility.Visible Then
            If m_oMatterSelector IsNot Nothing Then
                m_oMatterSelector_NewMatterSelected(oMainWindow.moCurrentMatter.MatterCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Constructor used when the page should open straight into an action; it loads the current
    ''' matter's data before acting on _Flow.
    ''' </summary>
    Sub New(_Flow As Integer)
        ' This call is required by the designer.
        InitializeComponent()
        PDFGetZoomSettings()

        gvUndertakings_Search.oGrid = gvUndertakings
        gvUndertakings_Search.oOwner = Me

        AddHandler oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged

        ' Loading comes first because EditUndertakings and DischargeUndertakings return at once
        ' when the grid has no visible rows.
        Call Undertakings_LoadData(oMainWindow.moCurrentMatter.MatterCode)
        Flow = _Flow

        If Flow = 1 Then
            Call EditUndertakings()
        ElseIf Flow = 2 Then
            Call DischargeUndertakings()
        End If

        pvPreview.AutoShowNavigationButtons = True

        ' Reads the stored preview state and width last, after the grid and preview control are
        ' wired up.
        Call LoadLayout()
    End Sub

    ''' <summary>
    ''' Applies the stored PDF zoom to the preview control from the application registry key,
    ''' falling back to fit-to-width whenever a value is missing, unreadable or zero.
    ''' </summary>
    Private Sub PDFGetZoomSettings()
        Dim bPDFFitToWidth As Boolean = True

        'Get the zoom setting
        Dim oKey As Microsoft.Win32.RegistryKey
        oKey = GetAppRegistryKey()
        Try
            ' A missing value defaults to fit-to-width. A stored value that cannot be parsed
            ' also keeps fit-to-width and skips the zoom factor below.
            If Not Boolean.TryParse(oKey.GetValue("UndertakingsPageZoomFit", "True"), bPDFFitToWidth) Then bPDFFitToWidth = True
            pvPreview.PDFFitToWidth = bPDFFitToWidth
        Catch
            bPDFFitToWidth = True
            pvPreview.PDFFitToWidth = bPDFFitToWidth
        End Try
        ' Only a stored fit flag of False reads the zoom factor: for example a stored "150" sets
        ' PDFZoomFactor to 150, while "0" or text that does not parse switches back to
        ' fit-to-width.
        If bPDFFitToWidth = False Then
            Dim dPDFZoomFactor As Double = 100D
            Try
                If Double.TryParse(oKey.GetValue("UndertakingsPageZoomFactor", "100"), dPDFZoomFactor) Then
                    If Not dPDFZoomFactor = 0D Then
                        pvPreview.PDFZoomFactor = dPDFZoomFactor
                    Else
                        pvPreview.PDFFitToWidth = True
                    End If
                Else
                    pvPreview.PDFFitToWidth = True
                End If
            Catch
                pvPreview.PDFFitToWidth = True
            End Try
        End If

        ' Subscribing only after the stored values are applied means any change raised during this
        ' setup is not written back to the registry.
        AddHandler pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged
    End Sub

    ''' <summary>
    ''' Saves the current fit flag on every zoom change; the factor is saved only when it is
    ''' non-zero, matching the read path, which treats zero as fit-to-width.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim oKey As Microsoft.Win32.RegistryKey
        oKey = GetAppRegistryKey()
        oKey.SetValue("UndertakingsPageZoomFit", pvPreview.PDFFitToWidth.ToString)
        If Not pvPreview.PDFZoomFactor = 0D Then
            oKey.SetValue("UndertakingsPageZoomFactor", pvPreview.PDFZoomFactor.ToString)
        End If
    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Called by the center form whenever the page is shown or hidden; the visible branch takes
    ''' over the matter selector and reloads, the hidden branch lets go of it.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Visibility = System.Windows.Visibility.Visible Then
            msCurrentMatterCode = oMainWindow.moCurrentMatter.MatterCode
            m_oMatterSelector = oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
            Try
                If Not m_oMatterSelector Is Nothing Then
                    ' Removing before adding keeps exactly one subscription even when the page is
                    ' reloaded many times while visible.
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                    AddHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try

            Call Undertakings_LoadData(oMainWindow.moCurrentMatter.MatterCode)
            shrgvUndertakingPage = gvUndertakings.VisibleRowCount
            ' For a closed matter the undertakings group on the Home ribbon is collapsed;
            ' gvUndertakings_ContextMenuOpening reads that same visibility to disable Add and
            ' Discharge.
            If oMainWindow.moCurrentMatter.Closed = True Then
                oMainWindow.MainRibbonBar.grbHome.bdrUndertakings.Visibility = System.Windows.Visibility.Collapsed
            Else
                oMainWindow.MainRibbonBar.grbHome.bdrUndertakings.Visibility = System.Windows.Visibility.Visible
            End If
            CurrentUser.SetControlAccess(Me)
        Else
            ' Detaching and dropping the selector makes m_oMatterSelector_NewMatterSelected and
            ' CurrentMatterChanged ignore matter changes until the page is shown again.
            Try
                If Not m_oMatterSelector Is Nothing Then
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                End If
            Catch
            End Try
            m_oMatterSelector = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stops the refocus timer and drops it; bClearPreview plays no part in this routine.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        If Not mdtRefocusTimer Is Nothing Then
            mnRefocusCounter = 0
            Try
                mdtRefocusTimer.Stop()
            Catch
            End Try
            Try
                mdtRefocusTimer.Enabled = False
            Catch
            End Try
            Try
                ' Assigning Nothing to the WithEvents field also unhooks mdtRefocusTimer_Tick, and
                ' the tick handler checks for Nothing in case a tick is already queued.
                mdtRefocusTimer = Nothing
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The passed code is not used; the data is always reloaded from oMainWindow.moCurrentMatter,
    ''' and only while the selector is attached and the page is visible.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String)

        If m_oMatterSelector IsNot Nothing Then
            If Me.Visibility = System.Windows.Visibility.Visible Then
                NewMatterSelected()
                Call Undertakings_LoadData(oMainWindow.moCurrentMatter.MatterCode)
                shrgvUndertakingPage = gvUndertakings.VisibleRowCount

                If oMainWindow.moCurrentMatter.Closed = True Then
                    oMainWindow.MainRibbonBar.grbHome.bdrUndertakings.Visibility = System.Windows.Visibility.Collapsed
                Else
                    oMainWindow.MainRibbonBar.grbHome.bdrUndertakings.Visibility = System.Windows.Visibility.Visible
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Parameterless constructor: same wiring as New(_Flow) but no data load, so the grid stays
    ''' empty until ReloadPage or a matter change fills it.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        PDFGetZoomSettings()

        gvUndertakings_Search.oGrid = gvUndertakings
        gvUndertakings_Search.oOwner = Me

        AddHandler oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged

        shrgvUndertakingPage = gvUndertakings.VisibleRowCount

        pvPreview.AutoShowNavigationButtons = True

        Call LoadLayout()

    End Sub

    Public Sub ProcessPage(ByVal sAction As String)

    End Sub


    ''' <summary>
    ''' Fills the grid from ky_NETUndertakingsPageLoad for the given matter code, then resets column
    ''' settings, selection and the saved view; any exception is logged and the grid keeps whatever
    ''' state it reached.
    ''' </summary>
    Private Sub Undertakings_LoadData(ByVal CaseCode As Object)
        Dim oData As New DataTable

        Try
            ' An empty matter code skips the query and leaves the previous items source in place,
            ' but the column and view reset below still runs.
            If CaseCode <> "" Then
                Dim poParams(0) As OleDb.OleDbParameter
                poParams(0) = New OleDb.OleDbParameter("@CaseCode", CaseCode)
                'Data Call
                oData = DBCode.moKHD.FillDataTableWithoutTransaction("ky_NETUndertakingsPageLoad", poParams)

                gvUndertakings.ItemsSource = If(Not IsNothing(oData), oData.DefaultView, "")
            End If

            shrgvUndertakingPage = gvUndertakings.VisibleRowCount

            ' Columns are made non-focusable so navigation works by row, and each Name is built
            ' from its FieldName through MakeFieldNameValid; a failure on one column is swallowed
            ' so the rest are still set.
            For Each oColumn As GridColumn In gvUndertakings.Columns
                Try
                    oColumn.AllowFocus = False
                    oColumn.Name = MakeFieldNameValid(oColumn.FieldName)
                Catch
                End Try
            Next
            ' Setting CurrentColumn to the first column and then to Nothing leaves no focused
            ' cell; with no columns Columns(0) throws, the Catch logs it and the view restore
            ' below is skipped.
            gvUndertakings.CurrentItem = Nothing
            gvUndertakings.CurrentColumn = gvUndertakings.Columns(0)
            gvUndertakings.CurrentColumn = Nothing
            gvUndertakings.SelectedItem = Nothing
            ' bLoadedBefore is set only after the view has been applied, so an exception before
            ' this point leaves the next load also using the default view.
            If bLoadedBefore Then
                gvUndertakings_Search.SetView(msCurrentView)
            Else
                gvUndertakings_Search.SetDefaultView()
            End If
            bLoadedBefore = True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ribbon click handler that picks the action from the clicked Grid's Name; senders that are
    ''' not a Grid and unknown names are ignored.
    ''' </summary>
    Private Sub ClickRibbonBarItem(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim oBarItem As System.Windows.Controls.Grid = TryCast(sender, System.Windows.Controls.Grid)
        If oBarItem Is Nothing Then Exit Sub
        Select Case oBarItem.Name
            Case "dpAddTypes"
                Call AddUndertakings()
            Case "dpEditUndertakings"
                Call EditUndertakings()
        End Select
    End Sub

#Region "Add"

    ''' <summary>
    ''' Opens the add dialog with this page's window as owner and, on confirmation, has the main
    ''' window show the undertakings page with the Home tab and its undertakings view.
    ''' </summary>
    Public Sub AddUndertakings()
        Dim oUndertakings As New UndertakingDialog("")
        oUndertakings.Owner = Window.GetWindow(Me)
        oUndertakings.ShowDialog()
        ' DialogResult is a nullable Boolean; a dialog closed without setting it is treated as not
        ' confirmed.
        If oUndertakings.DialogResult Then

            With oMainWindow
                .MainCenterForm.GetUndertakingsPage()
                .MainRibbonBar.grbHome.SetView("Undertakings")
                .MainRibbonBar.SetCurrentTab("Home")
                .MainRibbonBar.Visibility = Visibility.Visible
            End With
        End If

        ' Runs whether or not the dialog was confirmed, reselecting the row whose id is currently
        ' held in shrRecordId.
        SelectDiaryItem(shrRecordId)

    End Sub

#End Region

#Region "Edit"

    Public Sub EditUndertakings()
        If gvUndertakings.VisibleRowCount = 0 Then Exit Sub
        Dim oUndertakings As New UndertakingDialog(1, "", 0, "")
        oUndertakings.Owner = Window.GetWindow(Me)
        oUndertakings.ShowDialog()

        ' The id is copied before ReloadPage because the reload resets the grid selection, and any
        ' selection change goes through gvUndertakings_SelectedItemChanged, which can rewrite
        ' shrRecordId; if the page is hidden ReloadPage does nothing and the old data is searched.
        Dim nRecordId As Integer
        nRecordId = shrRecordId

        ' ReLoad
        Call ReloadPage()

        Call SelectDiaryItem(nRecordId)

    End Sub

#End Region

#Region "Discharge"

    ''' <summary>
    ''' Same flow as EditUndertakings with dialog mode 2: guard on an empty grid, show the dialog,
    ''' keep the id, reload, reselect.
    ''' </summary>
    Public Sub DischargeUndertakings()
        If gvUndertakings.VisibleRowCount = 0 Then Exit Sub
        Dim oUndertakings As New UndertakingDialog(2, "", 0, "")
        oUndertakings.Owner = Window.GetWindow(Me)
        oUndertakings.ShowDialog()

        Dim nRecordId As Integer
        nRecordId = shrRecordId

        'Reload
        Call ReloadPage()

        Call SelectDiaryItem(nRecordId)

    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes the selected undertaking after confirmation, but only when it has not been
    ''' discharged; all data comes from the shared selection values and the focused row's
    ''' DESCRIPTION.
    ''' </summary>
    Public Sub DeleteUndertakings()
        If gvUndertakings.VisibleRowCount = 0 Then Exit Sub

        ' Any value other than "0" blocks deletion, including the empty string set when the
        ' selected item is not a row view, and a value never set by a selection.
        If shrDISCHARGEDATE <> "0" Then
            Dim oButtonsAsListDischarge As New List(Of String)
            oButtonsAsListDischarge.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim nResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), GetResourceString("DischargeCannotDeletedMsg"), GetResourceString("Undertakings"), MessageDialog.IconType.Warning, oButtonsAsListDischarge, Nothing, 1)
            ' With only the OK button shown, a result of 0 or 2 closes m_oME when it is set; a
            ' result of 1 leaves it open.
            If nResult = 0 Or nResult = 2 Then
                If m_oME IsNot Nothing Then
                    m_oME.Close()
                End If
            End If

        Else

            Dim oButtonsAsList As New List(Of String)
            oButtonsAsList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            oButtonsAsList.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
            ' Buttons are OK then Cancel, and the result is matched as 1 for the first button
            ' (delete) and 2 for the second (reload only); any other result does nothing.
            Select Case Globals.ShowMessage(Window.GetWindow(Me), GetResourceString("DeleteConfirm", shrCode), GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, oButtonsAsList, Nothing, 1)

                Case 1
                    ' delete
                    Try
                        Dim nResult As Integer = 0
                        ' @Result is an output parameter; the procedure reports success with 1,
                        ' and any other value shows the cannot-delete warning instead of
                        ' refreshing the ribbon.
                        Dim poResultParam As New OleDb.OleDbParameter("@Result", nResult)
                        Dim poParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@RecordId", shrRecordId), New OleDb.OleDbParameter("@CurrentFee", CurrentUser.msCurrentHandler), New OleDb.OleDbParameter("@CurrentTeam", CurrentUser.msCurrentHandlerTeam), New OleDb.OleDbParameter("@Details", gvUndertakings.GetFocusedRowCellValue("DESCRIPTION")), poResultParam}
                        poResultParam.Direction = ParameterDirection.Output
                        DBCode.moKHD.ExecuteNonQuery("ky_NETDeleteUndertakings2", poParams, True)
                        nResult = Integer.Parse(poResultParam.Value.ToString)
                        ' Integer.Parse throws when the output value is empty or not numeric,
                        ' which lands in the Catch below with the same warning text.
                        If nResult <> 1 Then
                            Dim oButtonsAsList1 As New List(Of String)
                            oButtonsAsList1.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                            Dim nResultUndertaking As Integer = Globals.ShowMessage(Window.GetWindow(Me), GetResourceString("UndertakingCannotDelete"), GetResourceString("Undertakings"), MessageDialog.IconType.Warning, oButtonsAsList1, Nothing, 1)
                            ' Only a result of 0 from the single-button warning closes m_oME.
                            If nResultUndertaking = 0 Then
                                If m_oME IsNot Nothing Then
                                    m_oME.Close()
                                End If
                            End If
                        Else

                            With oMainWindow
                                .MainCenterForm.GetUndertakingsPage()
                                .MainRibbonBar.grbHome.SetView("Undertakings")
                                .MainRibbonBar.SetCurrentTab("Home")
                                .MainRibbonBar.Visibility = Visibility.Visible
                            End With
                        End If

                        ' The grid is reloaded after both a successful and a refused delete so the
                        ' list matches the database.
                        Call Undertakings_LoadData(oMainWindow.moCurrentMatter.MatterCode)
                    Catch ex As Exception
                        ' A failed delete is logged and reported, then a reload is tried; a second
                        ' failure there is swallowed.
                        Application.LogHandledError(ex)
                        Dim oErrButtons As New List(Of String)
                        oErrButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Globals.ShowMessage(Window.GetWindow(Me), GetResourceString("UndertakingCannotDelete"), GetResourceString("Undertakings"), MessageDialog.IconType.Warning, oErrButtons, Nothing, 1)
                        Try
                            Call Undertakings_LoadData(oMainWindow.moCurrentMatter.MatterCode)
                        Catch
                        End Try
                    End Try

                ' Cancel still reloads the grid, discarding any error from that reload.
                Case 2
                    ' Cancel
                    Try
                        Call Undertakings_LoadData(oMainWindow.moCurrentMatter.MatterCode)
                    Catch ex As Exception
                    End Try

            End Select
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Selects and focuses the grid row whose RECORDID equals nRecordId, searching the underlying
    ''' DataTable; with no DataView source, no rows or no match it leaves the selection unchanged.
    ''' </summary>
    Public Sub SelectDiaryItem(ByVal nRecordId As Integer)
        Dim oDataTable As DataTable
        Dim oDataView As DataView

        oDataView = TryCast(gvUndertakings.ItemsSource, DataView)
        If oDataView Is Nothing Then Exit Sub
        oDataTable = oDataView.Table

        If oDataTable Is Nothing Then Exit Sub
        If oDataTable.Rows Is Nothing Then Exit Sub
        If oDataTable.Rows.Count = 0 Then Exit Sub

        Dim nItem As Integer = 0
        Dim bFound As Boolean = False
        Dim oDataRow As DataRow
        For nItem = 0 To oDataTable.Rows.Count - 1
            oDataRow = CType(oDataTable.Rows(nItem), DataRow)
            ' Rows with a null RECORDID are skipped, since the comparison below cannot match them.
            If IsDBNull(oDataRow.Item("RECORDID")) Then Continue For
            If oDataRow.Item("RECORDID") = nRecordId Then
                bFound = True
                Exit For
            End If
        Next
        If bFound = True Then
            ' Existing selections are removed one by one from the front so only the found row ends
            ' up selected.
            Do While gvUndertakings.SelectedItems.Count > 0
                gvUndertakings.SelectedItems.Remove(gvUndertakings.SelectedItems.Item(0))
            Loop
            ' The row's table position is handed to GetRowHandleByListIndex so the grid maps it to
            ' its own handle regardless of how it is sorted or grouped.
            gvUndertakings.SelectItem(gvUndertakings.GetRowHandleByListIndex(nItem))
            gvUndertakings.View.Focus()
            gvUndertakings.View.FocusedRowHandle = gvUndertakings.GetRowHandleByListIndex(nItem)
        End If

    End Sub

    ''' <summary>
    ''' Exports dxgTaskView to a file chosen by the user; FileType 0 is PDF, 1 text, 2 RTF and 3
    ''' Excel, and any other value leaves the filter unset and writes nothing.
    ''' </summary>
    Public Sub SaveFile(ByVal FileType As Integer)

        Try
            Dim oSaveFile As New System.Windows.Forms.SaveFileDialog()
            ' FilterIndex is 1-based; with the Excel filter it preselects the second entry,
            ' *.xlsx, while the other filters have a single entry.
            oSaveFile.FilterIndex = 2
            oSaveFile.RestoreDirectory = True

            Select Case FileType
                Case 0
                    oSaveFile.Filter = "PDF Files|*.pdf"
                Case 1
                    oSaveFile.Filter = "TEXT Files|*.txt"
                Case 2
                    oSaveFile.Filter = "RTF Files|*.rtf"
                Case 3
                    oSaveFile.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select

            If oSaveFile.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = System.Windows.Forms.DialogResult.OK Then
                ' Best fit is switched on only for the export and switched off again after it and
                ' in the Catch below.
                dxgTaskView.AllowBestFit = True

                Dim foldername As String = ""
                foldername = oSaveFile.FileName
                Select Case FileType
                    Case 0
                        Dim docPreview As New DocumentPreview
                        Dim dxgLink As New PrintableControlLink(dxgTaskView)

                        ' PDF and RTF go through a PrintableControlLink set to landscape B4 and
                        ' scaled to fit one page across, so wide grids are not split over pages
                        ' horizontally.
                        dxgLink.Landscape = True
                        dxgLink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        dxgLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        dxgLink.CreateDocument()
                        dxgLink.ExportToPdf(foldername)

                    Case 1
                        dxgTaskView.ExportToText(foldername)
                    Case 2
                        Dim docPreview As New DocumentPreview
                        Dim dxgLink As New PrintableControlLink(dxgTaskView)

                        dxgLink.Landscape = True
                        dxgLink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        dxgLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        dxgLink.CreateDocument()
                        dxgLink.ExportToRtf(foldername)
                    Case 3
                        ' The extension is the text after the last dot. An "xls" extension in any
                        ' case uses the XLS writer, and a name with no dot is written as XLSX.
                        Dim parts As String() = foldername.Split(New Char() {"."c})
                        Dim part As String
                        ' The split covers the whole path, so for C:\a.b\report the last piece is
                        ' b\report and the XLSX writer is used.
                        part = parts(parts.Length - 1)
                        If String.Equals(part, "xls", StringComparison.OrdinalIgnoreCase) Then
                            dxgTaskView.ExportToXls(foldername)
                        Else
                            dxgTaskView.ExportToXlsx(foldername)
                        End If
                End Select

                Dim fileStrs As String() = foldername.Split(New Char() {"\"c})

                dxgTaskView.AllowBestFit = False

                ' The written file is opened with the shell's default program only if it exists;
                ' the check trims the name but the open call does not.
                If NetworkSecurity.FileExists(foldername.Trim) Then
                    System.Diagnostics.Process.Start(foldername)
                End If
            End If

        Catch ex As Exception
            ' Any failure, including from the dialog or the shell open, shows the generic
            ' cannot-create message.
            dxgTaskView.AllowBestFit = False
            Dim oButtonsAsList As New List(Of String)
            oButtonsAsList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), GetResourceString("FileCannotCreate"), GetResourceString("Undertakings"), MessageDialog.IconType.Exclamation, oButtonsAsList, Nothing, 1)
        End Try

    End Sub

    Public Sub ShowEditDocument()

    End Sub

    Public Sub PrintUndertakingsByMatter()

    End Sub

    Public Sub PrintUndertakingsByClient()

    End Sub

    ''' <summary>
    ''' Runs on each grid selection change: it copies the first selected row's key fields into the
    ''' shared properties, then fills the preview with that row's first attachment or, failing that,
    ''' its text field.
    ''' </summary>
    Private Sub gvUndertakings_SelectedItemChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs)


        Dim oRowDataSelectedUndertakings As IList = gvUndertakings.SelectedItems

        Dim oCurRow As DataRowView

        If gvUndertakings.GetFocusedRow Is Nothing = False Then

            If gvUndertakings.SelectedItems.Count <> 0 Then
                oCurRow = CType(gvUndertakings.SelectedItems(0), DataRowView)
                If IsNothing(oCurRow) = False Then
                    ' An empty RECORDID becomes 0, an empty WHO stays empty, and an empty
                    ' DISCHARGEDATE becomes "0", the value DeleteUndertakings reads as not
                    ' discharged.
                    shrRecordId = Integer.Parse(If(oCurRow.Item("RECORDID").ToString = "", "0", oCurRow.Item("RECORDID").ToString))
                    shrCode = If(oCurRow.Item("WHO").ToString = "", "", oCurRow.Item("WHO").ToString).Trim
                    shrDISCHARGEDATE = If(oCurRow.Item("DISCHARGEDATE").ToString = "", "0", oCurRow.Item("DISCHARGEDATE").ToString).Trim
                Else
                    ' When the first selected item is not a DataRowView the shared values are
                    ' cleared; shrDISCHARGEDATE becomes "" here, not "0", so a delete is refused.
                    shrRecordId = 0
                    shrCode = ""
                    shrDISCHARGEDATE = ""
                End If
                ' Next and previous start again from the first attachment of the new row.
                nPreviewRow = 0
                ' Attachments are fetched by the focused row's ACTIONID, while the shared values
                ' above come from the first selected item.
                Dim poParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@DIARYID", gvUndertakings.GetFocusedRowCellValue("ACTIONID"))}
                dtPreviewAttachment = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CCFetchDiaryAttachments"), poParams)

                ' Both conditions are evaluated even when there are no attachment rows; the
                ' attachment path also needs SCWPFolderExists, otherwise the text field is shown.
                If dtPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                    pvPreview.PreviewTempSubfolder = "KHUndertaking"
                    ' A PDF disables the preview while it loads; the IsEnabled check below then
                    ' starts the refocus timer and re-enables the control, so keyboard focus
                    ' returns to the grid.
                    If dtPreviewAttachment.Rows(0).Item("TYPE").ToString.Trim.ToUpper = "PDF" Then
                        pvPreview.IsEnabled = False
                    End If
                    ' Access is logged only for attachments with a non-zero tracking reference;
                    ' the same value is passed to PreviewFile after CInt.
                    If dtPreviewAttachment.Rows(0).Item("TRACKREFERENCE") <> 0 Then
                        DocumentListItem.LogAccess(CInt(dtPreviewAttachment.Rows(0).Item("TRACKREFERENCE")), "Preview")
                    End If
                    pvPreview.PreviewFile(dtPreviewAttachment.Rows(0).Item("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(0).Item("FILEPATH").ToString.Trim, dtPreviewAttachment.Rows(0).Item("TYPE").ToString.Trim.ToUpper, dtPreviewAttachment.Rows(0).Item("IMDOCID").ToString.Trim, CInt(dtPreviewAttachment.Rows(0).Item("TRACKREFERENCE")))
                    'This code fragment is for forcing the focus back to the grid so that user can use keyboard navigation. 
                    If Not pvPreview.IsEnabled Then
                        ' 20 ticks at the 500 ms interval set below give the grid about 10 seconds
                        ' to regain focus before the timer gives up.
                        mnRefocusCounter = 20
                        If mdtRefocusTimer IsNot Nothing Then
                            mdtRefocusTimer.Stop()
                            mdtRefocusTimer.Dispose()
                        End If
                        mdtRefocusTimer = New System.Windows.Forms.Timer
                        ' The timer ticks every 500 ms until the grid view has focus or 20 ticks
                        ' have passed. mdtRefocusTimer_Tick stops it.
                        mdtRefocusTimer.Interval = 500
                        mdtRefocusTimer.Enabled = True
                        mdtRefocusTimer.Start()
                        pvPreview.IsEnabled = True
                    End If
                Else
                    ' No attachments, or no SCWP folder: the row's diary text is written to a
                    ' temporary file and previewed instead.
                    Dim dt As New DataTable
                    Dim param As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@DairyId", gvUndertakings.GetFocusedRowCellValue("ACTIONID"))}
                    dt = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("CASEDIARYFetchTextField"), param)

                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim sPath As String = ""
                            Try
                                ' If the temporary file cannot be created the user is told and
                                ' sPath stays empty, so the preview is cleared below.
                                sPath = pvPreview.CreatePreviewFileForText(Convert.ToString(dt.Rows(0)("Txt")))
                            Catch ex As Exception
                                Dim oButtonsAsList As New List(Of String)
                                oButtonsAsList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                                Globals.ShowMessage(Window.GetWindow(Me), "Please run as administrator", GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, oButtonsAsList, Nothing, 1)
                            End Try
                            ' An empty path, from a failed or empty write, clears the preview;
                            ' otherwise the text file is previewed with a type taken from its
                            ' extension and no tracking reference.
                            If sPath = "" Then
                                pvPreview.PreviewTempSubfolder = "KHUndertaking"
                                pvPreview.Clear()
                            Else
                                pvPreview.PreviewTempSubfolder = "KHUndertaking"
                                pvPreview.PreviewFile("Description", sPath, Get3CharFileType(sPath), "", 0)
                            End If
                            pvPreview.NextButtonVisibility = System.Windows.Visibility.Visible
                            pvPreview.PreviousButtonVisibility = System.Windows.Visibility.Visible
                        Else
                            ' With no text row the preview is cleared and the navigation buttons
                            ' hidden; a Nothing result leaves the preview unchanged.
                            pvPreview.PreviewTempSubfolder = "KHUndertaking"
                            pvPreview.Clear()
                            pvPreview.NextButtonVisibility = Windows.Visibility.Collapsed
                            pvPreview.PreviousButtonVisibility = Windows.Visibility.Collapsed
                        End If
                    End If
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' In auto-hide mode only (toggle tab shown), collapses the preview and restores the tab's idle
    ''' colours, but not while the preview's context menu is open.
    ''' </summary>
    Private Sub HidePreviewToggle()
        If gPreviewToggle.Visibility = Visibility.Visible Then
            If Not pvPreview.IsShowingContextMenu Then
                bdrPreview.Visibility = Visibility.Collapsed
                gPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
                tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads this handler's stored settings for the Undertaking owner and applies the preview
    ''' pane's docked or auto-hide state and width; empty, unparsable or incomplete settings fall
    ''' back to auto-hide at 300 wide.
    ''' </summary>
    Public Sub LoadLayout()
        'load layout for this page
        Dim oParams(2) As OleDb.OleDbParameter
        oParams(0) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
        oParams(1) = New OleDb.OleDbParameter("@ControlName", "dxdoDockLayout")
        oParams(2) = New OleDb.OleDbParameter("@OwnerName", "Undertaking")

        Dim oLayout As String = DBCode.moKHD.ExecuteScalar(GetSQLStatement("CaseDiaryGetSettings"), oParams, True)
        Dim sPreviewState As String = ""
        Dim nPreviewSize As Integer = 300
        Dim oDocument As New XmlDocument

        Try
            ' A load failure leaves the XmlDocument empty, which sends the code to the default
            ' branch at the end.
            If Not String.IsNullOrEmpty(oLayout) Then
                oDocument.LoadXml(oLayout)
            End If
        Catch
        End Try

        If Not oDocument.SelectSingleNode("XtraSerializer") Is Nothing Then
            Dim oPreviewSettingsElement As XmlElement = CType(oDocument.SelectSingleNode("XtraSerializer/PreviewSettings"), XmlElement)
            If Not oPreviewSettingsElement Is Nothing Then
                Dim oPreviewStateElement As XmlElement = CType(oPreviewSettingsElement.SelectSingleNode("PreviewState"), XmlElement)
                ' A missing PreviewState means auto-hide, since only the exact text "Docked"
                ' selects the docked layout.
                If oPreviewStateElement Is Nothing Then
                    sPreviewState = "Auto Hide"
                Else
                    sPreviewState = oPreviewStateElement.InnerText
                End If
                nPreviewSize = 300
                Dim oPreviewWidthElement As XmlElement = CType(oPreviewSettingsElement.SelectSingleNode("PreviewWidth"), XmlElement)
                If Not oPreviewWidthElement Is Nothing Then
                    Try
                        ' CInt rounds numeric text, so a stored "350.6" gives 351; text that does
                        ' not convert keeps the 300 default.
                        nPreviewSize = CInt(oPreviewWidthElement.InnerText)
                    Catch
                    End Try
                End If
                ' Each settings block is removed from the document once read, and oLayout is
                ' rebuilt from what remains.
                oDocument.SelectSingleNode("XtraSerializer").RemoveChild(oPreviewSettingsElement)
                oLayout = oDocument.InnerXml
            Else
                oLayout = ""
                nPreviewSize = 300
                sPreviewState = "Auto Hide"
            End If

            ' ActionSettings and AttachSettings are read the same way as the preview block; an
            ' empty ActionWidth is skipped rather than converted.
            Dim oActionSettingsElement As XmlElement = CType(oDocument.SelectSingleNode("XtraSerializer/ActionSettings"), XmlElement)
            If Not oActionSettingsElement Is Nothing Then
                Dim oActionStateElement As XmlElement = CType(oActionSettingsElement.SelectSingleNode("ActionState"), XmlElement)
                Dim sActionState As String
                If oActionStateElement Is Nothing Then
                    sActionState = ""
                Else
                    sActionState = oActionStateElement.InnerText
                End If
                Dim oActionWidthElement As XmlElement = CType(oActionSettingsElement.SelectSingleNode("ActionWidth"), XmlElement)
                Dim nActionSize As Integer
                If Not oActionWidthElement Is Nothing Then
                    Try
                        If Not String.IsNullOrEmpty(oActionWidthElement.InnerText) Then
                            nActionSize = CInt(oActionWidthElement.InnerText)
                        End If
                    Catch
                    End Try
                End If
                oDocument.SelectSingleNode("XtraSerializer").RemoveChild(oActionSettingsElement)
                oLayout = oDocument.InnerXml
            Else
                oLayout = ""
            End If

            Dim oAttachSettingsElement As XmlElement = CType(oDocument.SelectSingleNode("XtraSerializer/AttachSettings"), XmlElement)
            If Not oAttachSettingsElement Is Nothing Then
                Dim oAttachStateElement As XmlElement = CType(oAttachSettingsElement.SelectSingleNode("AttachState"), XmlElement)
                Dim sAttachState As String
                If oAttachStateElement Is Nothing Then
                    sAttachState = ""
                Else
                    sAttachState = oAttachStateElement.InnerText
                End If
                oDocument.SelectSingleNode("XtraSerializer").RemoveChild(oAttachSettingsElement)
                oLayout = oDocument.InnerXml
            Else
                oLayout = ""
            End If

        Else
            sPreviewState = "Auto Hide"
            nPreviewSize = 300
            oLayout = ""
        End If

        'Set Preview pane properties
        If sPreviewState = "Docked" Then
            ' Docked: the tab is hidden, the splitter and pane are shown and the preview reloaded.
            ' Any other state collapses the pane behind the grey tab; Hidden keeps the splitter's
            ' layout space.
            gPreviewToggle.Visibility = Visibility.Collapsed
            gsPreviewSplitter.Visibility = Visibility.Visible
            bdrPreview.Visibility = Visibility.Visible
            pvPreview.ForceReload()
            iPreviewUnPin.Visibility = Visibility.Visible
            iPreviewPinSet.Visibility = Visibility.Collapsed
        Else
            bdrPreview.Visibility = Visibility.Collapsed
            iPreviewPinSet.Visibility = Visibility.Visible
            iPreviewUnPin.Visibility = Visibility.Collapsed
            gPreviewToggle.Visibility = Visibility.Visible
            gsPreviewSplitter.Visibility = Visibility.Hidden
            gPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
            tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
        End If

        ' The width is applied in both modes, so a pane opened from the tab keeps the stored size.
        gPreview.Width = nPreviewSize

        DatabaseWindow.TaskLoadLayout = False
    End Sub

    ''' <summary>
    ''' Writes the current preview mode and width as XtraSerializer XML under this handler, control
    ''' name and owner; errors are logged and the settings left as they were.
    ''' </summary>
    Public Sub StoreCasediaryLayout()
        Try
            Dim sLastLayout As String = ""

            Dim oDocument As New XmlDocument
            Dim oCasediaryElement As XmlElement = oDocument.CreateElement("XtraSerializer")

            oDocument.AppendChild(oCasediaryElement)

            If Not oCasediaryElement Is Nothing Then
                'Store Preview Setting
                Dim oPreviewSettingsElement As XmlElement = oDocument.CreateElement("PreviewSettings")
                oCasediaryElement.AppendChild(oPreviewSettingsElement)

                Dim oPreviewStateElement As XmlElement = oDocument.CreateElement("PreviewState")
                oPreviewSettingsElement.AppendChild(oPreviewStateElement)

                ' The mode is read from the toggle tab: a visible tab saves "AutoHide", which
                ' LoadLayout treats as auto-hide because it only checks for "Docked".
                If gPreviewToggle.Visibility = Visibility.Visible Then
                    oPreviewStateElement.InnerText = "AutoHide"
                Else
                    oPreviewStateElement.InnerText = "Docked"
                End If

                Dim oPreviewWidthElement As XmlElement = oDocument.CreateElement("PreviewWidth")
                oPreviewSettingsElement.AppendChild(oPreviewWidthElement)

                Try
                    ' Widths below 300 are saved as 300, the same minimum that
                    ' gsPreviewSplitter_DragDelta enforces.
                    If gPreview.ActualWidth < 300 Then
                        oPreviewWidthElement.InnerText = "300"
                    Else
                        oPreviewWidthElement.InnerText = gPreview.ActualWidth.ToString
                    End If
                Catch
                    oPreviewWidthElement.InnerText = "300"
                End Try

                'ActionSettings
                Dim oActionSettingsElement As XmlElement = oDocument.CreateElement("ActionSettings")
                ' The action and attach blocks are written with empty values; LoadLayout accepts
                ' the empty ActionWidth.
                oCasediaryElement.AppendChild(oActionSettingsElement)

                Dim oActionStateElement As XmlElement = oDocument.CreateElement("ActionState")
                oActionSettingsElement.AppendChild(oActionStateElement)

                Dim oActionWidthElement As XmlElement = oDocument.CreateElement("ActionWidth")
                oActionSettingsElement.AppendChild(oActionWidthElement)

                'AttachSettings
                Dim oAttachSettingsElement As XmlElement = oDocument.CreateElement("AttachSettings")
                oCasediaryElement.AppendChild(oAttachSettingsElement)

                Dim oAttachStateElement As XmlElement = oDocument.CreateElement("AttachState")
                oAttachSettingsElement.AppendChild(oAttachStateElement)

                sLastLayout = oDocument.InnerXml
            End If

            ' The same three key values used by LoadLayout, plus the serialized XML, so the next
            ' load finds this record.
            Dim poParams(3) As OleDb.OleDbParameter
            poParams(0) = New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            poParams(1) = New OleDb.OleDbParameter("@ControlName", "dxdoDockLayout")
            poParams(2) = New OleDb.OleDbParameter("@OwnerName", "Undertaking")
            poParams(3) = New OleDb.OleDbParameter("@ControlSettings", sLastLayout)

            DBCode.moKHD.ExecuteNonQuery(GetSQLStatement("CaseDiarySetSettings"), poParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Runs its body once; the disposedValue flag is set after it, so later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then

                Try
                    ' Collapsing first makes CurrentMatterChanged and
                    ' m_oMatterSelector_NewMatterSelected skip any reload if a matter event
                    ' arrives during teardown.
                    Me.Visibility = System.Windows.Visibility.Collapsed
                Catch
                End Try

                ' Saves the view name into the shared field so a later instance restores it on its
                ' next load.
                msCurrentView = gvUndertakings_Search.GetViewName
                gvUndertakings_Search.StoreCurrentView()

                nPreviewRow = 0

                ' Both event sources outlive this page; detaching here stops them from keeping the
                ' page alive or calling into it after disposal.
                Try
                    If Not m_oMatterSelector Is Nothing Then
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                    End If
                    RemoveHandler oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
                Catch
                End Try
                m_oMatterSelector = Nothing
                m_oME = Nothing

                ' The processor is stopped and disposed before the reference is dropped; a new one
                ' is created lazily by pvPreview_OpenDocument if needed.
                If moDocumentProcessor IsNot Nothing Then
                    moDocumentProcessor.KillMyTimers(True)
                    moDocumentProcessor.Dispose()
                    moDocumentProcessor = Nothing
                End If
                If Not dtPreviewAttachment Is Nothing Then
                    Try
                        dtPreviewAttachment.Dispose()
                    Catch
                    End Try
                    dtPreviewAttachment = Nothing
                End If
                If Not m_oCaseAssociatesAddProfessional Is Nothing Then
                    m_oCaseAssociatesAddProfessional = Nothing
                End If
                ' The layout is stored while the preview controls still exist, since their
                ' visibility and width are what gets saved.
                Call StoreCasediaryLayout()

            End If
            ' The temporary preview folder is cleared for either value of disposing.
            ClearTempSubfolder("KHUndertaking")
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Dispose(True) has done the cleanup, so the runtime is told not to finalize the object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' Returns the local path of the requested document through the ByRef argument; any failure
    ''' returns an empty string instead of raising into the preview control.
    ''' </summary>
    Private Sub pvPreview_GetIManageDocument(ByVal msPreviewIMDocID As String, ByVal msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument
        Try
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
        Catch
            msPreviewDoc = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Opens the previewed document through a DocumentProcessor, looking up its matter code from
    ''' the tracking reference and passing it as a one-item list.
    ''' </summary>
    Private Sub pvPreview_OpenDocument(ByVal sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer) Handles pvPreview.OpenDocument
        Dim oDocList As New List(Of NSDocItem)
        Dim nFileNo As Integer = 0
        Dim sMatterCode As String = String.Empty
        NSDocItem.GetDocumentContext(nTrackReference, sMatterCode, nFileNo)

        Dim oNSDocItem As New NSDocItem()
        oNSDocItem.IMDocID = sIMDocID
        oNSDocItem.FilePath = sFilePath
        oNSDocItem.Type = sType
        oNSDocItem.DocumentName = sDocName
        oNSDocItem.TrackReference = nTrackReference
        oNSDocItem.MatterCode = sMatterCode

        oDocList.Add(oNSDocItem)

        ' One processor is created per page and reused, with its own temporary folder and m_oME as
        ' owner.
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = m_oME
            moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        End If

        moDocumentProcessor.Documents = oDocList
        moDocumentProcessor.DocumentOpen()
    End Sub

    ''' <summary>
    ''' Moves to the next attachment, stopping at the last one: with three rows the index goes 0, 1,
    ''' 2 and then stays at 2.
    ''' </summary>
    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        If dtPreviewAttachment IsNot Nothing Then
            If dtPreviewAttachment.Rows.Count - 1 > nPreviewRow Then
                nPreviewRow += 1
            End If
            ShowNextDocument(nPreviewRow)
        End If
    End Sub

    ''' <summary>
    ''' Moves to the previous attachment, stopping at the first.
    ''' </summary>
    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        If dtPreviewAttachment IsNot Nothing Then
            ' VB converts the Integer to Boolean, so any non-zero index is True and is
            ' decremented, while 0 stays at 0.
            If nPreviewRow Then
                nPreviewRow -= 1
            End If
            ShowPreviousDocument(nPreviewRow)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the focused undertaking row selected and focused on the grid, then previews attachment
    ''' _ID of dtPreviewAttachment.
    ''' </summary>
    Private Sub ShowNextDocument(ByVal _ID As Integer)
        Try
            SetBusy()
            Dim ActionId = gvUndertakings.GetFocusedRowCellValue("ACTIONID")
            Dim nRow As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0
            ' The focused row is found again by ACTIONID among visible rows, skipping group rows;
            ' if no row matches, nothing is selected but the preview still updates.
            For nRow = 0 To gvUndertakings.VisibleRowCount - 1
                nHandle = gvUndertakings.GetRowHandleByVisibleIndex(nRow)
                If Not gvUndertakings.IsGroupRowHandle(nHandle) AndAlso gvUndertakings.GetCellValue(nHandle, "ACTIONID") = ActionId Then
                    bFound = True
                    Exit For
                End If
            Next nRow
            If bFound Then
                gvUndertakings.SelectItem(nHandle)
                gvUndertakings.View.Focus()
                gvUndertakings.Focus()
                gvUndertakings.View.FocusedRowHandle = nHandle
            End If
            ' An index beyond the attachment rows throws in the Rows lookup below and is logged.
            If dtPreviewAttachment Is Nothing Then Exit Sub
            If dtPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                pvPreview.PreviewTempSubfolder = "KHUndertaking"
                If dtPreviewAttachment.Rows(_ID).Item("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CInt(dtPreviewAttachment.Rows(_ID).Item("TRACKREFERENCE")), "Preview")
                End If
                pvPreview.PreviewFile(dtPreviewAttachment.Rows(_ID).Item("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(_ID).Item("FILEPATH").ToString.Trim, dtPreviewAttachment.Rows(_ID).Item("TYPE").ToString.Trim.ToUpper, dtPreviewAttachment.Rows(_ID).Item("IMDOCID").ToString.Trim, CInt(dtPreviewAttachment.Rows(_ID).Item("TRACKREFERENCE")))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as ShowNextDocument; the attachment shown is taken from nPreviewRow, which
    ''' pvPreview_ShowPreviousDocument passes in as _ID.
    ''' </summary>
    Private Sub ShowPreviousDocument(ByVal _ID As Integer)
        Try
            SetBusy()
            Dim ActionId = gvUndertakings.GetFocusedRowCellValue("ACTIONID")
            Dim nRow As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0
            For nRow = 0 To gvUndertakings.VisibleRowCount - 1
                nHandle = gvUndertakings.GetRowHandleByVisibleIndex(nRow)
                If Not gvUndertakings.IsGroupRowHandle(nHandle) AndAlso gvUndertakings.GetCellValue(nHandle, "ACTIONID") = ActionId Then
                    bFound = True
                    Exit For
                End If
            Next nRow
            If bFound Then
                gvUndertakings.SelectItem(nHandle)
                gvUndertakings.View.Focus()
                gvUndertakings.Focus()
                gvUndertakings.View.FocusedRowHandle = nHandle
            End If

            If dtPreviewAttachment Is Nothing Then Exit Sub
            If dtPreviewAttachment.Rows.Count > 0 And SCWPFolderExists Then
                pvPreview.PreviewTempSubfolder = "KHUndertaking"
                If dtPreviewAttachment.Rows(nPreviewRow).Item("TRACKREFERENCE") <> 0 Then
                    DocumentListItem.LogAccess(CInt(dtPreviewAttachment.Rows(nPreviewRow).Item("TRACKREFERENCE")), "Preview")
                End If
                pvPreview.PreviewFile(dtPreviewAttachment.Rows(nPreviewRow).Item("DOCUMENT").ToString.Trim, dtPreviewAttachment.Rows(nPreviewRow).Item("FILEPATH").ToString.Trim, dtPreviewAttachment.Rows(nPreviewRow).Item("TYPE").ToString.Trim.ToUpper, dtPreviewAttachment.Rows(nPreviewRow).Item("IMDOCID").ToString.Trim, CInt(dtPreviewAttachment.Rows(nPreviewRow).Item("TRACKREFERENCE")))
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking a row and pressing Enter both open the edit dialog for the current
    ''' selection.
    ''' </summary>
    Private Sub dxgTaskView_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles dxgTaskView.RowDoubleClick
        Call EditUndertakings()
    End Sub

    Private Sub dxgTaskView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            Call EditUndertakings()
        End If
    End Sub

    Private Sub pvPreview_AmIVisible(ByRef bVisible As Boolean) Handles pvPreview.AmIVisible
        'Used to make the Preview control preview the current document when it becomes visible.
        'Under the hood, it calls ForceReload() on PreviewControl.
        If bdrPreview.Visibility = Visibility.Visible Then
            ' In auto-hide mode this reports False until the tab is hovered and the pane is shown.
            bVisible = True
        Else
            bVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Returns focus to the grid only when exactly one row is selected, focusing that row.
    ''' </summary>
    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus
        If Not gvUndertakings.IsFocused AndAlso gvUndertakings.SelectedItems.Count = 1 Then
            gvUndertakings.View.Focus()
            gvUndertakings.View.FocusedRowHandle = gvUndertakings.GetSelectedRowHandles(0)
        End If
    End Sub

    ''' <summary>
    ''' Hovering the auto-hide tab opens the preview, reloads its content and highlights the tab.
    ''' </summary>
    Private Sub gPreviewToggle_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gPreviewToggle.MouseEnter
        bdrPreview.Visibility = Visibility.Visible
        pvPreview.ForceReload()
        gPreviewToggle.Background = New BrushConverter().ConvertFromString("Transparent")
        tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#2B579A")
    End Sub

    ''' <summary>
    ''' Switches between docked and auto-hide without changing the pane's own visibility;
    ''' StoreCasediaryLayout later saves the mode from the tab's visibility.
    ''' </summary>
    Private Sub gPreviewPin_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gPreviewPin.MouseLeftButtonUp
        If gPreviewToggle.Visibility = Visibility.Collapsed Then
            iPreviewPinSet.Visibility = Visibility.Visible
            iPreviewUnPin.Visibility = Visibility.Collapsed
            gPreviewToggle.Visibility = Visibility.Visible
            gsPreviewSplitter.Visibility = Visibility.Hidden
        Else
            gPreviewToggle.Visibility = Visibility.Collapsed
            gsPreviewSplitter.Visibility = Visibility.Visible
            iPreviewUnPin.Visibility = Visibility.Visible
            iPreviewPinSet.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Closes the auto-hide preview only when the pointer is really outside gPreviewWPF, measured
    ''' in m_oME coordinates, so leave events raised inside its area are ignored.
    ''' </summary>
    Private Sub gPreviewWPF_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gPreviewWPF.MouseLeave, pvPreview.MouseLeave
        Dim mousePosition As System.Windows.Point = Mouse.GetPosition(m_oME)
        Dim frame As System.Windows.Point = gPreviewWPF.TranslatePoint(New System.Windows.Point(0, 0), m_oME)

        ' For a frame at X 600 and 300 wide, a pointer at X 650 keeps the pane open, while X 590
        ' or X 910 hides it.
        If mousePosition.X < frame.X Then
            HidePreviewToggle()
        ElseIf mousePosition.X > frame.X + gPreviewWPF.ActualWidth Then
            HidePreviewToggle()
        ElseIf mousePosition.Y < frame.Y Then
            HidePreviewToggle()
        ElseIf mousePosition.Y > frame.Y + gPreviewWPF.ActualHeight Then
            HidePreviewToggle()
        End If

    End Sub

    ''' <summary>
    ''' After a drag the pane takes the column's width minus 8 and the column goes back to Auto, so
    ''' gPreview's explicit width sets the layout; a 420 column gives a width of 412.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragCompleted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles gsPreviewSplitter.DragCompleted
        Try
            gPreview.Width = gMainContainer.ColumnDefinitions(mnPreviewColumn).ActualWidth - 8
            gMainContainer.ColumnDefinitions(mnPreviewColumn).Width = GridLength.Auto
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A drag that would leave the pane under 300 is cancelled and the width set to 300; for
    ''' example a 305 column gives 297, which triggers this.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles gsPreviewSplitter.DragDelta
        Try
            If gMainContainer.ColumnDefinitions(mnPreviewColumn).ActualWidth - 8 < 300 Then
                gsPreviewSplitter.CancelDrag()
                FWDoEvents()
                gPreview.Width = 300
                gMainContainer.ColumnDefinitions(mnPreviewColumn).Width = GridLength.Auto
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets the context menu from the ribbon state: a hidden undertakings group or a disabled Edit
    ''' button disables Add and relabels Edit as View.
    ''' </summary>
    Private Sub gvUndertakings_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles gvUndertakings.ContextMenuOpening
        Dim bCollapse As Boolean = False

        If oMainWindow.MainRibbonBar.grbHome.bdrUndertakings.Visibility <> System.Windows.Visibility.Visible Then
            bCollapse = True
        End If

        If bCollapse = True Or oMainWindow.MainRibbonBar.grbHome.dpUndertakings_Edit.GetEnabled = False Then
            bAddMenu.IsEnabled = False
            bModifyUndertakingsMenu.IsEnabled = True
            bModifyUndertakingsMenu.Header = "View"
        Else
            bAddMenu.IsEnabled = True
            bModifyUndertakingsMenu.IsEnabled = True
            bModifyUndertakingsMenu.Header = "Edit"
        End If

        ' Discharge is disabled when the group is hidden or the ribbon's Discharge button is
        ' disabled.
        If bCollapse = True Or oMainWindow.MainRibbonBar.grbHome.dpUndertakings_Discharge.GetEnabled = False Then
            bDischargeMenu.IsEnabled = False
        Else
            bDischargeMenu.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Moving onto the grid closes an auto-hide preview.
    ''' </summary>
    Private Sub gvUndertakings_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gvUndertakings.MouseEnter
        HidePreviewToggle()
    End Sub

    Private Sub mdtRefocusTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtRefocusTimer.Tick
        ' The field can already be Nothing if KillMyTimers ran while a tick was pending.
        If mdtRefocusTimer Is Nothing Then Exit Sub
        ' The timer stops once the grid view is focused or the tick count runs out. With more
        ' than one row selected it ticks without moving focus.
        mnRefocusCounter -= 1
        If gvUndertakings.View.IsFocused OrElse mnRefocusCounter <= 0 Then
            mdtRefocusTimer.Enabled = False
            mdtRefocusTimer.Stop()
            Exit Sub
        End If
        If gvUndertakings.SelectedItems.Count = 1 Then
            gvUndertakings.View.Focus()
            gvUndertakings.View.FocusedRowHandle = gvUndertakings.GetSelectedRowHandles(0)
        End If
    End Sub

    Private Sub bAddMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bAddMenu.Click
        Call AddUndertakings()
    End Sub

    Private Sub bModifyUndertakingsMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bModifyUndertakingsMenu.Click
        Call EditUndertakings()
    End Sub

    Private Sub bDischargeMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bDischargeMenu.Click
        Call DischargeUndertakings()
    End Sub

    ''' <summary>
    ''' The export menus map to SaveFile codes 0 for PDF, 3 for Excel, 1 for text and 2 for RTF.
    ''' </summary>
    Private Sub bExportPDFMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bExportPDFMenu.Click
        Call SaveFile(0)
    End Sub

    Private Sub bExportExcelMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bExportExcelMenu.Click
        Call SaveFile(3)
    End Sub

    Private Sub bExportTxtMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bExportTxtMenu.Click
        Call SaveFile(1)
    End Sub

    Private Sub bExportRTFMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles bExportRTFMenu.Click
        Call SaveFile(2)
    End Sub
End Class
