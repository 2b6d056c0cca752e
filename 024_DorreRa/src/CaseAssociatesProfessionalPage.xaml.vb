' A WPF page that lists associate types in one grid and the associates of the focused type in a
' second grid, with add, edit, delete, merge, XML import and export actions. Nearly every action
' ends in NewAssociateTypeSelection, which reloads the associates grid through
' CaseAssociatesShared into dtLoadgvAssociateParties, normally capped at
' CaseAssociatesShared.mnMaxGrid rows. A debounced scroll timer switches to a full load when the
' last capped rows come into view. After an edit dialog the page reloads the types, reselects the
' type by code, reloads the associates and then reselects the row. Shared fields carry the grid's
' view name from one instance's Dispose to the next instance's ReloadPage. Column header clicks
' sort through a 500 ms one-shot timer.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports KHSkins

''' <summary>
''' Meets ICenterForm and IDisposable for its host. ReloadPage does nothing unless the control is
''' already Visible, so the host must call it after showing the page for the grids to fill.
''' </summary>
Public Class CaseAssociatesProfessionalPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable
    Private m_oGrid As System.Windows.Controls.Grid

    ''' <summary>
    ''' The mode decides what happens on a double-click or edit request: MaintenanceMode opens the
    ''' edit window, while SelectMode raises SelectedCaseAssociate and hands the row to the host.
    ''' The mode also decides whether bInsert2 shows on mouse-down.
    ''' </summary>
    Public Enum CAPModes
        MaintenanceMode
        SelectMode
    End Enum

    Public Event NewCaseSelected(ByVal Status As String)
    ''' <summary>
    ''' Holds the rows behind the associates grid. It is passed to both CaseAssociatesShared
    ''' loaders, and SelectProfessionals searches it by row index. Dispose disposes it.
    ''' </summary>
    Private dtLoadgvAssociateParties As New DataTable
    Public oAssociateCode As String
    ''' <summary>
    ''' A type code to preselect in the add dialog. AddCaseAssociate fills it from the focused type
    ''' row and clears it when it finishes. The type dialogs also set it from their result.
    ''' </summary>
    Public oAssociateType As String
    Private MultiAddStatus As Integer = -1
    ''' <summary>
    ''' The ScrollViewer taken as the first visual child of the grid view. It is found lazily, in
    ''' ReloadPage or the check timer's tick, because the template may not be built yet. WithEvents
    ''' lets each scroll restart the check timer.
    ''' </summary>
    Private WithEvents oScroll As System.Windows.Controls.ScrollViewer
    ''' <summary>
    ''' A one-shot WinForms timer used as a debounce. Every scroll replaces it, and its tick stops
    ''' it and sets it to Nothing, so one check runs after each pause in scrolling.
    ''' </summary>
    Private WithEvents dtScrollCheck As System.Windows.Forms.Timer

    ''' <summary>
    ''' Shared by every instance of the page. While it is False, the next load applies the search
    ''' control's default view. Once it is True, only a load that asks for a view reset restores
    ''' msCurrentViewName, which Dispose saved.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    Private Shared msCurrentViewName As String = String.Empty

    ''' <summary>
    ''' NameCode is the NAMECODE of the row selected while exactly one row was selected. NewNameCode
    ''' is the other row's code once two rows are selected. The merge command sends both.
    ''' </summary>
    Private NameCode As String = ""
    Private NewNameCode As String = ""

    Private msMustIncludeContact As String

    ''' <summary>
    ''' Raised only from OnEditCaseAssociate in SelectMode. It carries the focused row's CODE and
    ''' NAMECOMP.
    ''' </summary>
    Public Event SelectedCaseAssociate(sCode As String, sNameComp As String)
    Private mnMode As CAPModes = CAPModes.MaintenanceMode
    ''' <summary>
    ''' Read by the mouse-down toolbar logic. The double-click handler passes the backing field
    ''' directly.
    ''' </summary>
    Public Property Mode() As CAPModes
        Get
            Return mnMode
        End Get
        Set(ByVal value As CAPModes)
            mnMode = value
        End Set
    End Property

    ''' <summary>
    ''' The search control is linked to the grid and to this page before any load, because every
    ''' loader, the view handling and Dispose use gvAssociateParties_Search.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        gvAssociateParties_Search.oGrid = gvAssociateParties
        gvAssociateParties_Search.oOwner = Me
    End Sub

    ''' <summary>
    ''' ATAllow's visibility is tested only after CurrentUser.SetControlAccess(Me) has run, so it
    ''' reflects whatever that call set. A collapsed ATAllow acts as "no type maintenance": insert
    ''' is disabled, and change and delete are hidden.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)

        If Me.ATAllow.Visibility = System.Windows.Visibility.Collapsed Then
            ATInsert.IsEnabled = False
            ATDelete.IsVisible = False
            ATChange.IsVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: load the types, try to find the ScrollViewer, load the associates
    ''' with a view reset, then start a single 500 ms check if no check timer exists. Any exception
    ''' is logged and the page stays as it was.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        Try
            If Me.Visibility = System.Windows.Visibility.Visible Then
                LoadAssociateTypes()
                ' The ScrollViewer is the grid view's first visual child. When the view has no
                ' children yet, oScroll stays Nothing and the check timer's tick tries again.
                If oScroll Is Nothing AndAlso gvAssociateParties IsNot Nothing AndAlso gvAssociateParties.View IsNot Nothing Then
                    If System.Windows.Media.VisualTreeHelper.GetChildrenCount(gvAssociateParties.View) <> 0 Then
                        If System.Windows.Media.VisualTreeHelper.GetChildrenCount(gvAssociateParties.View) > 0 Then
                            oScroll = TryCast(System.Windows.Media.VisualTreeHelper.GetChild(gvAssociateParties.View, 0), System.Windows.Controls.ScrollViewer)
                        End If
                    End If
                End If

                ' Passing bResetView True means any load after the first restores the view name
                ' that the last disposed instance saved. The very first load uses the default view
                ' instead.
                NewAssociateTypeSelection(False, True)
                ' This first check runs without any scrolling, so a grid tall enough to show the
                ' last capped row switches to a full load straight away.
                If dtScrollCheck Is Nothing Then
                    dtScrollCheck = New System.Windows.Forms.Timer
                    dtScrollCheck.Interval = 500
                    dtScrollCheck.Start()
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The timers on this page are stopped in Dispose and by their own tick handlers, not here.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

    Private Sub BarMDIButtonItem_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        AddCaseAssociate()
    End Sub
    Private Sub BarMDIButtonItem_ItemClick_3(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        AddProfessional()
    End Sub
    Private Sub BarMDIButtonItem_ItemClick_1(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        OnEditCaseAssociate(CAPModes.MaintenanceMode)
    End Sub
    ''' <summary>
    ''' Deletes the focused associate row, not the focused type.
    ''' </summary>
    Private Sub BarMDIButtonItem_ItemClick_2(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        DeleteProfessional()
    End Sub
    Private Sub ATInsert_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles ATInsert.ItemClick
        AddAssociateType()
    End Sub
    Private Sub ATChange_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles ATChange.ItemClick
        ' The guard lets a Nothing CODE through and blocks only an empty one. In the Nothing case
        ' OnEditAssociateType shows its select-a-record warning.
        If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing OrElse Not String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) Then
            OnEditAssociateType()
        End If
    End Sub
    Private Sub ATDelete_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles ATDelete.ItemClick
        ' Same guard as for change. DeleteAssociateType warns when CODE is Nothing.
        If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing OrElse Not String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) Then
            DeleteAssociateType()
        End If
    End Sub

    ''' <summary>
    ''' Any filter change reloads through LoadAddProfessionalGridFull, using the same type grid,
    ''' search control, table and retired flag as the capped loader.
    ''' </summary>
    Private Sub gvAssociateParties_FilterChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles gvAssociateParties.FilterChanged
        SearchAll()
    End Sub
    ''' <summary>
    ''' Passes the current mode, so in SelectMode a double-click returns the row to the host instead
    ''' of opening the editor.
    ''' </summary>
    Private Sub gvAssociateParties_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gvAssociateParties.MouseDoubleClick
        OnEditCaseAssociate(mnMode)
    End Sub
    ''' <summary>
    ''' Stricter than the toolbar path: editing a type here needs ATAllow visible and a CODE that is
    ''' neither Nothing nor empty.
    ''' </summary>
    Private Sub lstAssociateTypes_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lstAssociateTypes.MouseDoubleClick
        If ATAllow.Visibility = System.Windows.Visibility.Visible Then
            If lstAssociateTypes.GetFocusedRowCellValue("CODE") IsNot Nothing Then
                If Not String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) Then
                    OnEditAssociateType()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Attached and detached in code by LoadAssociateTypes and SelectAssociateType, so refilling or
    ''' selecting in code does not reload the associates. A user's type change reloads them with the
    ''' capped row count.
    ''' </summary>
    Private Sub lstAssociateTypes_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs)
        NewAssociateTypeSelection()
    End Sub
    ''' <summary>
    ''' Change and delete show only for a focused row with a non-empty CODE while ATAllow is
    ''' visible. When CODE is Nothing the buttons keep whatever state they had.
    ''' </summary>
    Private Sub lstAssociateTypes_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lstAssociateTypes.MouseDown
        If lstAssociateTypes.GetFocusedRowCellValue("CODE") IsNot Nothing Then
            If Not String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) Then
                If ATAllow.Visibility = System.Windows.Visibility.Collapsed Then
                    ATChange.IsVisible = False
                    ATDelete.IsVisible = False
                Else
                    ATChange.IsVisible = True
                    ATDelete.IsVisible = True
                End If
            Else
                ATChange.IsVisible = False
                ATDelete.IsVisible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The selection handler is detached while ItemsSource is replaced, so the refill does not set
    ''' off an associates reload; callers reload explicitly afterwards. The handler is reattached on
    ''' both the success and the failure path. The function returns False on every path, so callers
    ''' cannot tell from its result whether the load worked.
    ''' </summary>
    Public Function LoadAssociateTypes()
        Try
            RemoveHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
        Catch
        End Try
        Try
            BusyOrNot.SetBusy()
            lstAssociateTypes.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CaseAssociateFetchLoadData"))
        Catch ex As Exception
            Application.LogHandledError(ex)
            AddHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
            Return False
        End Try
        Try
            AddHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes one DataSet with three tables in a fixed order: table 0 is the full grid rows for the
    ''' current type, filter and retired flag; table 1 is their contacts; table 2 is their type
    ''' links. InsertImportedData reads the tables by these same positions.
    ''' </summary>
    Public Sub AssociteExport()
        Dim dlg As New Microsoft.Win32.SaveFileDialog()

        dlg.FileName = ""
        dlg.DefaultExt = ".xml"
        dlg.Filter = "XML documents (.xml)|*.xml"
        ' ShowDialog returns a Nullable(Of Boolean). Both Nothing and False mean the user
        ' cancelled, and then nothing is queried or written.
        Dim result? As Boolean = dlg.ShowDialog(Window.GetWindow(Me))

        If result IsNot Nothing Then
            If result = True Then

                Dim sAssociateExportXmlFileName As String = dlg.FileName
                Dim dsSaveAssociateExportAsXMLFile As New DataSet
                Dim dtAssociateExportContact As New DataTable
                Dim dtTempAssociateExportContact As New DataTable
                Dim dtAssociateExportType As New DataTable
                Dim dtTempAssociateExportType As New DataTable
                Dim dtFullGrid As DataTable = CaseAssociatesShared.GetFullDataset(Me.lstAssociateTypes, Me.gvAssociateParties, gvAssociateParties_Search, If(Chk_Retired.IsChecked, "Y", "N"))
                ' A copy is added because a DataTable can belong to only one DataSet. The copy
                ' leaves dtFullGrid outside the new set.
                Dim dtFullGridCopy As DataTable = dtFullGrid.Copy
                dsSaveAssociateExportAsXMLFile.Tables.Add(dtFullGridCopy)

                ' Makes one stored procedure call per grid row here and another per row in the
                ' next loop, so 200 rows cost 400 calls. Merge appends each result; without a
                ' primary key, duplicate rows are kept.
                For i As Integer = 0 To dtFullGrid.Rows.Count - 1
                    Dim params() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@AssociateCode", dtFullGrid.Rows(i).Item("CODE"))}
                    dtTempAssociateExportContact = DBCode.moKHD.FillDataTable("ky_CaseAssociateExportContact", params, True)
                    dtAssociateExportContact.Merge(dtTempAssociateExportContact)
                Next

                dsSaveAssociateExportAsXMLFile.Tables.Add(dtAssociateExportContact)

                For i As Integer = 0 To dtFullGrid.Rows.Count - 1
                    Dim params() As System.Data.OleDb.OleDbParameter = {New System.Data.OleDb.OleDbParameter("@AssociateCode", dtFullGrid.Rows(i).Item("CODE"))}
                    dtTempAssociateExportType = DBCode.moKHD.FillDataTable("ky_CaseAssociateExportType", params, True)
                    dtAssociateExportType.Merge(dtTempAssociateExportType)
                Next

                dsSaveAssociateExportAsXMLFile.Tables.Add(dtAssociateExportType)

                ' WriteSchema puts the schema in the file, so the import's ReadXml with ReadSchema
                ' rebuilds the same tables, column names and types in the same order.
                dsSaveAssociateExportAsXMLFile.WriteXml(sAssociateExportXmlFileName, XmlWriteMode.WriteSchema)
                sAssociateExportXmlFileName = Nothing
                dsSaveAssociateExportAsXMLFile = Nothing
                dtAssociateExportContact = Nothing
                dtTempAssociateExportContact = Nothing
                dtAssociateExportType = Nothing
                dtTempAssociateExportType = Nothing
                dtFullGrid.Dispose()
                dtFullGrid = Nothing
                dtFullGridCopy.Dispose()
                dtFullGridCopy = Nothing
            End If
        End If
        dlg = Nothing
    End Sub

    ''' <summary>
    ''' The reader prohibits DTDs and has no XmlResolver, so the file cannot pull in external
    ''' entities or documents. After the insert, the associates grid is reloaded so the imported
    ''' rows show.
    ''' </summary>
    Public Sub AssociteImport()
        Dim dlg As New Microsoft.Win32.OpenFileDialog()

        dlg.FileName = ""
        dlg.DefaultExt = ".xml"
        dlg.Filter = "XML documents (.xml)|*.xml"
        Dim result? As Boolean = dlg.ShowDialog(Window.GetWindow(Me))

        If result IsNot Nothing Then
            If result = True Then

                Dim dsAssociateImportXmlFileDS As New DataSet

                Dim sAssociateImportXmlFileName As String = dlg.FileName
                dsAssociateImportXmlFileDS.Clear()
                Dim oReaderSettings As New System.Xml.XmlReaderSettings()
                oReaderSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
                oReaderSettings.XmlResolver = Nothing
                Using oReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(sAssociateImportXmlFileName, oReaderSettings)
                    dsAssociateImportXmlFileDS.ReadXml(oReader, XmlReadMode.ReadSchema)
                End Using

                InsertImportedData(dsAssociateImportXmlFileDS)
                NewAssociateTypeSelection()
                sAssociateImportXmlFileName = Nothing
                dsAssociateImportXmlFileDS = Nothing
            End If
        End If
        dlg = Nothing
    End Sub

    ''' <summary>
    ''' Reads the tables by position, as the export writes them: associates from table 0, then type
    ''' links from table 2, then contacts from table 1. All three steps share one Try, so the first
    ''' exception, such as a missing column, stops every later row and is only logged.
    ''' </summary>
    Private Sub InsertImportedData(ByVal dsAssociateImportXmlDS As DataSet)
        Dim nNewID As Integer
        Dim oResult As OleDb.OleDbParameter
        Dim params() As System.Data.OleDb.OleDbParameter

        Try
            If dsAssociateImportXmlDS.Tables(0).Rows.Count > 0 Then ' for contact
                For i As Integer = 0 To dsAssociateImportXmlDS.Tables(0).Rows.Count - 1
                    ' nNewID is never assigned, so @Result starts at 0. It is marked Output with
                    ' size 255 after it is placed in the array, before the call runs.
                    oResult = New OleDb.OleDbParameter("@Result", nNewID)
                    ' XML column names map to parameters here; for example SSNUMBER feeds @PPSNo
                    ' and MARTIALSTATUS feeds @MaritalStatus. A column absent from the file throws
                    ' ArgumentException. OleDb binds parameters by position, so this order must
                    ' match the statement's placeholders. @Edit is always 0.
                    params = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@Code", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("CODE")), New OleDb.OleDbParameter("@Fullname", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("NAME")), New OleDb.OleDbParameter("@Salutation", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("SALUTATION")), New OleDb.OleDbParameter("@JobTitle", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("TITLE")), New OleDb.OleDbParameter("@Address", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("ADDRESS")), New OleDb.OleDbParameter("@Area", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("AREA")), New OleDb.OleDbParameter("@Company", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("COMPANY")), New OleDb.OleDbParameter("@DXRel", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("DXREF")), New OleDb.OleDbParameter("@Email", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("EMAIL")), New OleDb.OleDbParameter("@FaxNo", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("FAXNO")), New OleDb.OleDbParameter("@Home", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("HOME")), New OleDb.OleDbParameter("@MobileNo", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("MOBILENO")), New OleDb.OleDbParameter("@Note", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("NOTES")), New OleDb.OleDbParameter("@Occupation", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("OCCUPATION")), New OleDb.OleDbParameter("@PhoneNo", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("PHONENO")), New OleDb.OleDbParameter("@PPSNo", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("SSNUMBER")), New OleDb.OleDbParameter("@Town", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("TOWN")), New OleDb.OleDbParameter("@WebAddress", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("WEBADDRESS")), New OleDb.OleDbParameter("@LegalName", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("LEGALNAME")), New OleDb.OleDbParameter("@LegalAddress", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("LEGALADDRESS")), New OleDb.OleDbParameter("@Tax", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("TAX")), New OleDb.OleDbParameter("@Deceased", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("DECEASED")), New OleDb.OleDbParameter("@DateOFBirth", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("DOB")), New OleDb.OleDbParameter("@DateSeparated", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("DATESEPARATED")), New OleDb.OleDbParameter("@DeceasedDate", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("DECEASEDDATE")), New OleDb.OleDbParameter("@MarriageDate", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("MARRIAGEDATE")), New OleDb.OleDbParameter("@Type", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("TYPE")), New OleDb.OleDbParameter("@Gender", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("GENDER")), New OleDb.OleDbParameter("@MaritalStatus", dsAssociateImportXmlDS.Tables(0).Rows(i).Item("MARTIALSTATUS")), New OleDb.OleDbParameter("@Edit", 0), oResult}
                    oResult.Direction = ParameterDirection.Output
                    oResult.Size = 255
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseAssociateImportProfessionalDetails"), params, True)
                    If Integer.Parse(oResult.Value.ToString) = 1 Then
                    End If
                Next
            End If

            If dsAssociateImportXmlDS.Tables.Count > 1 Then
                If dsAssociateImportXmlDS.Tables(2).Rows.Count > 0 Then
                    For i As Integer = 0 To dsAssociateImportXmlDS.Tables(2).Rows.Count - 1
                        ' Each type link row sends NAMECODE, TYPECODE and SEARCHCODE, in that
                        ' order.
                        params = New System.Data.OleDb.OleDbParameter() {New System.Data.OleDb.OleDbParameter("@NameCode", dsAssociateImportXmlDS.Tables(2).Rows(i).Item("NAMECODE")), New System.Data.OleDb.OleDbParameter("@TypeCode", dsAssociateImportXmlDS.Tables(2).Rows(i).Item("TYPECODE")), New System.Data.OleDb.OleDbParameter("@SearchCode", dsAssociateImportXmlDS.Tables(2).Rows(i).Item("SEARCHCODE"))}
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseAssociateImportCaseType"), params, True)
                    Next
                End If
            End If


            If Not IsNothing(dsAssociateImportXmlDS.Tables(1)) Then
                If dsAssociateImportXmlDS.Tables(1).Rows.Count > 0 Then ' for case contact
                    For i As Integer = 0 To dsAssociateImportXmlDS.Tables(1).Rows.Count - 1
                        oResult = New OleDb.OleDbParameter("@Result", nNewID)
                        ' KEYID is converted to Integer before binding, so a non-numeric value
                        ' throws. The seven @txtAss parameters are always sent as empty strings,
                        ' and @Edit as 0.
                        params = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@NameCode", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("NAMECODE")), New OleDb.OleDbParameter("@ID", Integer.Parse(dsAssociateImportXmlDS.Tables(1).Rows(i).Item("KEYID"))), New OleDb.OleDbParameter("@Name", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("NAME")), New OleDb.OleDbParameter("@Address", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("ADDRESS")), New OleDb.OleDbParameter("@Salutation", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("SALUTATION")), New OleDb.OleDbParameter("@JobTitle", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("JOBTITLE")), New OleDb.OleDbParameter("@Email", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("EMAIL")), New OleDb.OleDbParameter("@Relationship", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("RELATIONSHIP")), New OleDb.OleDbParameter("@Phone", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("PHONE")), New OleDb.OleDbParameter("@Fax", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("Fax")), New OleDb.OleDbParameter("@Mobile", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("MOBILE")), New OleDb.OleDbParameter("@Notes", dsAssociateImportXmlDS.Tables(1).Rows(i).Item("NOTES")), New OleDb.OleDbParameter("@txtAssContact", ""), New OleDb.OleDbParameter("@txtAssName", ""), New OleDb.OleDbParameter("@txtAssJobTitle", ""), New OleDb.OleDbParameter("@txtAssFax", ""), New OleDb.OleDbParameter("@txtAssEmail", ""), New OleDb.OleDbParameter("@txtAssPhone", ""), New OleDb.OleDbParameter("@txtAssMobile", ""), New OleDb.OleDbParameter("@Edit", 0), oResult}
                        oResult.Direction = ParameterDirection.Output
                        oResult.Size = 255
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseAssociateImportCaseContact"), params, True)
                    Next
                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the type window with 0 and an empty code; OnEditAssociateType opens the same window
    ''' with 1 and the focused code. DialogResult is a Nullable(Of Boolean), and If treats Nothing
    ''' as False. On OK the types are reloaded, the returned code is selected if it is not empty,
    ''' and the associates are reloaded.
    ''' </summary>
    Public Sub AddAssociateType()
        Dim dlg As New CaseAssociateTypeWindow(0, "")

        dlg.Owner = Window.GetWindow(Me)
        dlg.ShowDialog()
        If dlg.DialogResult Then
            oAssociateType = dlg.oAssociateType
            LoadAssociateTypes()
            If oAssociateType <> "" Then SelectAssociateType(oAssociateType, String.Empty)
            NewAssociateTypeSelection()
        End If
        dlg = Nothing
    End Sub

    ''' <summary>
    ''' Warns and stops if no type is focused. Otherwise it asks Ok/Cancel and runs
    ''' DeleteContactType only when the choice is 1. The types and associates are reloaded whatever
    ''' the choice, so the focus ends on the refreshed lists.
    ''' </summary>
    Public Sub DeleteAssociateType()
        Dim mlButtons As List(Of String)
        Dim sDeleteCode As String

        If IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
            mlButtons = New List(Of String)
            mlButtons.Add(KHSkin.GetResourceString(("OkButton")))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectRecord"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, mlButtons, Nothing, 1)
            mlButtons = Nothing
            Exit Sub
        End If
        sDeleteCode = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString()
        mlButtons = New List(Of String)
        mlButtons.Add(KHSkin.GetResourceString(("OkButton")))
        mlButtons.Add(KHSkin.GetResourceString(("CancelButton")))
        Dim nChoice As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DeleteConfirm", sDeleteCode.Trim), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, mlButtons, Nothing, 1)
        If nChoice = 1 Then
            Try
                Dim iResult As Integer = 0
                Dim oParmResult As New OleDb.OleDbParameter("@Result", iResult)
                Dim params() As OleDb.OleDbParameter = {
                    New OleDb.OleDbParameter("@Code", sDeleteCode),
                    oParmResult
                }
                oParmResult.Direction = ParameterDirection.Output
                oParmResult.Size = 255
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteContactType"), params, True)
                ' Any output other than 1 shows CannotDelete. A DBNull output converts to an empty
                ' string, so Integer.Parse throws and the Catch logs the error instead of showing
                ' the warning.
                If Integer.Parse(oParmResult.Value.ToString) <> 1 Then
                    mlButtons = New List(Of String)
                    mlButtons.Add(KHSkin.GetResourceString(("OkButton")))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotDelete"), ResCode.GetResourceString("AssociateType", Globals.AssociateLabel), MessageDialog.IconType.Warning, mlButtons, Nothing, 1)
                    mlButtons = Nothing
                End If
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
        LoadAssociateTypes()
        NewAssociateTypeSelection()
        mlButtons = Nothing
    End Sub
    ''' <summary>
    ''' Clears the shared contacts table so the dialog does not start with contacts left from an
    ''' earlier one. Nothing on the page is reloaded after it closes.
    ''' </summary>
    Private Sub AddProfessional()
        Dim dlg As New CaseAssociatesDialog("", CaseAssociatesDialog.MatterStatus.MatterExists)
        If Not IsNothing(CACommon.dtCaseAssociateContactsPro) Then
            CACommon.dtCaseAssociateContactsPro.Clear()
        End If
        dlg.Owner = Window.GetWindow(Me)
        dlg.ShowDialog()

    End Sub
    ''' <summary>
    ''' Preselects the focused type in the new-associate window. On OK it reads the chosen type and
    ''' code back from the window's controls; each read has its own Try, so a failed read leaves an
    ''' empty string. It then reloads and reselects the type, reloads the associates, and selects
    ''' the new row by CODE.
    ''' </summary>
    Public Sub AddCaseAssociate()
        If Not IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
            oAssociateType = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim
        End If
        ' Unlike AddProfessional, which clears the shared table, this sets it to Nothing before
        ' the window is built.
        CACommon.dtCaseAssociateContactsPro = Nothing
        Dim dlg As New CaseAssociateWindow(False)

        ' In Visual Basic string comparison, Nothing equals String.Empty, so a cleared
        ' oAssociateType leaves the window's type unset.
        If oAssociateType <> String.Empty Then dlg.msCmbType = oAssociateType

        dlg.Owner = Window.GetWindow(Me)

        dlg.ShowDialog()
        If dlg.DialogResult Then
            Dim sTypeCode As String = String.Empty
            Dim sNameCode As String = String.Empty
            Try
                sTypeCode = dlg.cmbType.EditValue
            Catch
            End Try
            Try
                sNameCode = dlg.txtCode.Text
            Catch
            End Try
            LoadAssociateTypes()
            If Not String.IsNullOrEmpty(sTypeCode) Then
                ' The type is selected with the handler detached, so NewAssociateTypeSelection
                ' must follow for the associates grid to match it. Only then can
                ' SelectAssociateItem find the new row.
                SelectAssociateType(sTypeCode, sNameCode)
                If Not String.IsNullOrEmpty(sNameCode) Then
                    NewAssociateTypeSelection()
                    SelectAssociateItem(sNameCode)
                Else
                    NewAssociateTypeSelection()
                End If
            Else
                NewAssociateTypeSelection()
            End If
        End If

        dlg = Nothing
        ' Cleared so a later add with no focused type does not reuse this type.
        oAssociateType = Nothing
    End Sub

    ''' <summary>
    ''' Scans visible rows only, skipping group rows, and compares CODE without trimming. A row
    ''' beyond a capped load is not visible and so is not found. All errors are swallowed.
    ''' </summary>
    Private Sub SelectAssociateItem(ByVal nCode As String)
        Try
            If gvAssociateParties.ItemsSource Is Nothing Then Exit Sub
            If gvAssociateParties.VisibleRowCount = 0 Then Exit Sub
            Dim nti As Integer = 0
            Dim nFound As Boolean = False
            Dim nHandle As Integer = 0
            For nti = 0 To gvAssociateParties.VisibleRowCount - 1
                nHandle = gvAssociateParties.GetRowHandleByVisibleIndex(nti)
                If Not gvAssociateParties.IsGroupRowHandle(nHandle) AndAlso gvAssociateParties.GetCellValue(nHandle, "CODE") = nCode Then
                    nFound = True
                    Exit For
                End If
            Next
            If nFound = True Then
                ' Removing item 0 until the collection is empty clears a multi-row selection
                ' before the single row is selected and focused.
                While gvAssociateParties.SelectedItems.Count > 0
                    gvAssociateParties.SelectedItems.Remove(gvAssociateParties.SelectedItems(0))
                End While
                gvAssociateParties.SelectItem(nHandle)
                gvAssociateParties.View.Focus()
                gvAssociateParties.View.FocusedRowHandle = nHandle
            End If
            nti = 0
            nFound = False
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Compares trimmed text. Convert.ToString turns DBNull into an empty string, so a padded "ABC
    ''' " matches "ABC". The selection handler is detached only while the selection changes, so the
    ''' associates are not reloaded here. Every caller runs NewAssociateTypeSelection itself
    ''' afterwards.
    ''' </summary>
    Private Sub SelectAssociateType(ByVal nCode As String, ByVal sMustIncludeContact As String)
        Try
            msMustIncludeContact = sMustIncludeContact
            If lstAssociateTypes.ItemsSource Is Nothing Then Exit Sub
            If lstAssociateTypes.VisibleRowCount = 0 Then Exit Sub
            Dim nti As Integer = 0
            Dim nFound As Boolean = False
            Dim nHandle As Integer = 0
            For nti = 0 To lstAssociateTypes.VisibleRowCount - 1
                nHandle = lstAssociateTypes.GetRowHandleByVisibleIndex(nti)
                If Not lstAssociateTypes.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(lstAssociateTypes.GetCellValue(nHandle, "CODE")).Trim = nCode.Trim Then
                    nFound = True
                    Exit For
                End If
            Next
            If nFound = True Then
                Try
                    RemoveHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
                Catch
                End Try
                While lstAssociateTypes.SelectedItems.Count > 0
                    lstAssociateTypes.SelectedItems.Remove(lstAssociateTypes.SelectedItems(0))
                End While
                lstAssociateTypes.SelectItem(nHandle)
                lstAssociateTypes.Focus()
                lstAssociateTypes.View.FocusedRowHandle = nHandle
                Try
                    AddHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
                Catch
                End Try
            End If
            nti = 0
            nFound = False
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the focused row through SelectedCaseAssociate whatever Mode is set to.
    ''' </summary>
    Public Sub DoSelect()
        OnEditCaseAssociate(CAPModes.SelectMode)
    End Sub
    ''' <summary>
    ''' Acts only with at least one selected associate and a focused type. The values come from the
    ''' focused row, which need not be the selected one. In MaintenanceMode it opens the editor with
    ''' nReadOnly (1) and the code. On OK it reloads the types, reselects the type, reloads the
    ''' associates and reselects the row by NAMECODE.
    ''' </summary>
    Public Sub OnEditCaseAssociate(ByVal nMode As CAPModes)
        Dim nReadOnly As Integer = 1

        CACommon.dtCaseAssociateContactsPro = Nothing

        If gvAssociateParties.GetSelectedRowHandles.Count <> 0 Then
            If lstAssociateTypes.GetFocusedRowCellValue("CODE") IsNot Nothing Then
                Dim sAssociateType As String = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString
                ' DirectCast needs the grid row to be a DataRowView, which is what a DataTable or
                ' DataView source supplies.
                Dim rowView As DataRowView = DirectCast(gvAssociateParties.GetRow(gvAssociateParties.View.FocusedRowHandle), DataRowView)
                Dim oAssociateCode As String = rowView("CODE").ToString
                Dim sAssociateNameComp As String = rowView("NAMECOMP").ToString

                If nMode = CAPModes.SelectMode Then
                    RaiseEvent SelectedCaseAssociate(oAssociateCode, sAssociateNameComp)
                Else
                    Dim dlg As New CaseAssociateWindow(nReadOnly, oAssociateCode)
                    ' A DBNull TYPECODE gives an empty string and leaves the editor's type combo
                    ' unset.
                    If Not String.IsNullOrEmpty(gvAssociateParties.GetFocusedRowCellValue("TYPECODE").ToString) Then dlg.msCmbType = gvAssociateParties.GetFocusedRowCellValue("TYPECODE").ToString
                    dlg.Owner = Window.GetWindow(Me)
                    dlg.ShowDialog()
                    If dlg.DialogResult Then
                        ' Read before the reload, because LoadAssociateTypes and
                        ' NewAssociateTypeSelection replace the grid's rows and its focused row.
                        Dim onameCodee As String = DirectCast(gvAssociateParties.GetRow(gvAssociateParties.View.FocusedRowHandle), DataRowView)("NAMECODE").ToString ' name code of the case associate selected from the grid

                        Dim ContactCode As Object = lstAssociateTypes.GetFocusedRowCellValue("CODE")

                        LoadAssociateTypes()
                        SelectAssociateType(sAssociateType.Trim, String.Empty)
                        NewAssociateTypeSelection()
                        SelectProfessionals(onameCodee.Trim)
                        onameCodee = Nothing
                    End If
                    oAssociateCode = Nothing
                    sAssociateType = Nothing
                    dlg = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reselects by the code that was focused before the dialog opened, trimmed, not by the
    ''' dialog's oAssociateType. A type whose code the dialog changed may therefore not be
    ''' reselected.
    ''' </summary>
    Private Sub OnEditAssociateType()
        Dim mlButtons As List(Of String)

        If IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
            mlButtons = New List(Of String)
            mlButtons.Add(KHSkin.GetResourceString(("OkButton")))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectRecord"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, mlButtons, Nothing, 1)
            mlButtons = Nothing
            Exit Sub
        End If

        Dim ContactCode As String = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString

        Dim dlg As New CaseAssociateTypeWindow(1, ContactCode)
        dlg.Owner = Window.GetWindow(Me)
        dlg.ShowDialog()
        If dlg.DialogResult Then
            oAssociateType = dlg.oAssociateType
            LoadAssociateTypes()
            SelectAssociateType(ContactCode.Trim, String.Empty)
            NewAssociateTypeSelection()
        End If
        dlg = Nothing
        ContactCode = Nothing
    End Sub

    Public Sub DeleteProfessional()
        Try
            If gvAssociateParties.GetSelectedRowHandles.Count = 0 Then
                Dim mlSelectButtons = New List(Of String)
                mlSelectButtons.Add(KHSkin.GetResourceString(("OkButton")))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectRecord"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, mlSelectButtons, Nothing, 1)
                mlSelectButtons = Nothing
                Exit Sub
            End If

            Dim rowView As DataRowView = DirectCast(gvAssociateParties.GetRow(dxgProfessionalView.FocusedRowHandle), DataRowView)  ' name code of the case associate selected from the grid
            Dim ContactCode As String = rowView("CODE").ToString
            Dim ContactCodeType As String = rowView("TYPECODE").ToString
            Dim mlButtons As List(Of String)

            mlButtons = New List(Of String)
            mlButtons.Add(KHSkin.GetResourceString(("OkButton")))
            mlButtons.Add(KHSkin.GetResourceString(("CancelButton")))
            Dim nChoice As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DeleteConfirm", ContactCode), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, mlButtons, Nothing, 1)
            If nChoice = 1 Then
                Try
                    Dim oResult As New OleDb.OleDbParameter("@Result", "")
                    Dim params() As OleDb.OleDbParameter = {
                        New OleDb.OleDbParameter("@Code", ContactCode),
                        New OleDb.OleDbParameter("@Type", ContactCodeType),
                    oResult}
                    oResult.Direction = ParameterDirection.Output
                    oResult.Size = 255
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteProfessional"), params, True)
                    ' As with the type delete, any result other than 1 shows CannotDelete, and a
                    ' DBNull result throws into the inner Catch.
                    If Integer.Parse(oResult.Value.ToString) <> 1 Then
                        mlButtons = New List(Of String)
                        mlButtons.Add(KHSkin.GetResourceString(("OkButton")))
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotDelete"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, mlButtons, Nothing, 1)
                        mlButtons = Nothing
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
            NewAssociateTypeSelection()
            mlButtons = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the trimmed NAMECODE in the loaded table and maps its row index to the grid row
    ''' handle. The only caller passes an already trimmed code. Nothing happens on an empty table or
    ''' when no row matches.
    ''' </summary>
    Public Sub SelectProfessionals(ByVal nFieldName As String)
        Dim dtTempDataTable As DataTable = dtLoadgvAssociateParties

        If dtTempDataTable Is Nothing OrElse dtTempDataTable.Rows Is Nothing OrElse dtTempDataTable.Rows.Count = 0 Then Exit Sub
        Dim nti As Integer = 0
        Dim nFound As Boolean = False
        For nti = 0 To dtTempDataTable.Rows.Count - 1
            Dim row As DataRow = dtTempDataTable.Rows(nti)
            ' Rows whose NAMECODE is DBNull are skipped rather than compared.
            If Not IsDBNull(row("NAMECODE")) Then
                If row("NAMECODE").ToString.Trim = nFieldName Then
                    nFound = True
                    Exit For
                End If
            End If
        Next
        If nFound = True Then
            ' Maps a table index to a grid handle, so this works only while the grid's list is
            ' this same table in the same row order. For example, a match at table row 7 selects
            ' list index 7 wherever sorting has placed it on screen.
            Dim nRowHandle As Integer = gvAssociateParties.GetRowHandleByListIndex(nti)
            While gvAssociateParties.SelectedItems.Count > 0
                gvAssociateParties.SelectedItems.Remove(gvAssociateParties.SelectedItems(0))
            End While
            gvAssociateParties.SelectItem(nRowHandle)
            gvAssociateParties.View.Focus()
            gvAssociateParties.View.FocusedRowHandle = nRowHandle
        End If
        dtTempDataTable = Nothing
        nti = 0
        nFound = False
    End Sub

    ''' <summary>
    ''' Default overload: capped row count, no view reset.
    ''' </summary>
    Private Sub NewAssociateTypeSelection()
        NewAssociateTypeSelection(False, False)
    End Sub
    Private Sub NewAssociateTypeSelection(ByVal bFull As Boolean)
        NewAssociateTypeSelection(bFull, False)
    End Sub
    ''' <summary>
    ''' Loads the associates for the focused type with the retired flag sent as "Y" or "N". It then
    ''' prepares the columns, clears the current item, column and selection so no stale row stays
    ''' highlighted, and settles the saved view. It sets bLoadedBefore at the end, so only the first
    ''' load of the process takes the default view.
    ''' </summary>
    Private Sub NewAssociateTypeSelection(ByVal bFull As Boolean, bResetView As Boolean)
        BusyOrNot.SetBusy()
        Dim nMaxGrid As Integer
        If bFull Then
            ' The cap used for a full load, which the scroll check asks for once a capped load's
            ' last rows are in view.
            nMaxGrid = 999999
        Else
            nMaxGrid = CaseAssociatesShared.mnMaxGrid
        End If
        CaseAssociatesShared.LoadAddProfessionalGrid2(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, If(Chk_Retired.IsChecked, "Y", "N"), nMaxGrid)
        ' Each column is made unfocusable and renamed from its field name. Each column has its own
        ' Try, so one failure does not stop the rest.
        For Each cColumn As DevExpress.Xpf.Grid.GridColumn In gvAssociateParties.Columns
            Try
                cColumn.AllowFocus = False
                cColumn.Name = Globals.MakeFieldNameValid(cColumn.FieldName)
            Catch
            End Try
        Next

        Me.gvAssociateParties.CurrentItem = Nothing
        Me.gvAssociateParties.CurrentColumn = gvAssociateParties.Columns(0)
        Me.gvAssociateParties.CurrentColumn = Nothing
        gvAssociateParties.SelectedItem = Nothing
        ' On later loads the view is reapplied only when bResetView is set, which only ReloadPage
        ' does. Other reloads keep the current layout.
        If bLoadedBefore = True Then
            If bResetView = True Then
                gvAssociateParties_Search.SetView(msCurrentViewName)
            End If
        Else
            gvAssociateParties_Search.SetDefaultView()
        End If

        bLoadedBefore = True
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' The view name is saved to the shared field and the current view is stored before the table
    ''' is released, so the next instance's ReloadPage can restore it. The scroll timer is stopped
    ''' before it is disposed, and each step has its own Try so one failure does not skip the rest.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                msCurrentViewName = gvAssociateParties_Search.GetViewName
                gvAssociateParties_Search.StoreCurrentView()
                If dtLoadgvAssociateParties IsNot Nothing Then
                    Try
                        dtLoadgvAssociateParties.Dispose()
                    Catch
                    End Try
                    dtLoadgvAssociateParties = Nothing
                End If
                If oScroll IsNot Nothing Then
                    oScroll = Nothing
                End If
                If dtScrollCheck IsNot Nothing Then
                    Try
                        dtScrollCheck.Stop()
                    Catch

                    End Try
                    Try
                        dtScrollCheck.Dispose()
                    Catch

                    End Try
                    dtScrollCheck = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Errors from the full loader are logged, and the grid keeps its previous rows.
    ''' </summary>
    Private Sub SearchAll()
        Try
            CaseAssociatesShared.LoadAddProfessionalGridFull(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, If(Chk_Retired.IsChecked, "Y", "N"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Cycles the sort on one field: ascending goes to descending, descending goes to no sort, and
    ''' a field not currently sorted first goes to ascending. The flags name the next step:
    ''' bCurrentStateIsDescending is set while the current order is ascending. Only SortInfo(0) is
    ''' checked, and every sort is removed before the reload. For example, with CODE ascending,
    ''' clicking CODE gives descending, clicking again clears it, and clicking NAME sorts by NAME
    ''' ascending only.
    ''' </summary>
    Private Sub ToggleSortField(ByVal sFieldname As String)
        Dim oColumn As DevExpress.Xpf.Grid.GridSortInfo
        Dim bCurrentStateIsDescending As Boolean = False
        Dim bCurrentStateIsAscending As Boolean = False
        gvAssociateParties.ItemsSource = Nothing
        If gvAssociateParties.SortInfo.Count > 0 Then
            oColumn = gvAssociateParties.SortInfo(0)
            If oColumn.FieldName = sFieldname Then
                If oColumn.SortOrder = System.ComponentModel.ListSortDirection.Ascending Then
                    bCurrentStateIsDescending = True
                Else
                    bCurrentStateIsAscending = True
                End If
            End If
        End If
        Do While gvAssociateParties.SortInfo.Count > 0
            gvAssociateParties.SortInfo.RemoveAt(0)
        Loop
        NewAssociateTypeSelection()
        If bCurrentStateIsDescending = True Then
            gvAssociateParties.SortInfo.Add(New GridSortInfo(sFieldname, System.ComponentModel.ListSortDirection.Descending))
        Else
            If bCurrentStateIsAscending = False Then
                gvAssociateParties.SortInfo.Add(New GridSortInfo(sFieldname, System.ComponentModel.ListSortDirection.Ascending))
            End If
        End If
    End Sub
    Private mdSortMouseDown As Date
    ''' <summary>
    ''' A one-shot timer that delays a header-click sort by 500 ms. Its Tag carries the field name.
    ''' </summary>
    Private WithEvents dtSortField As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Stops the timer and sets it to Nothing so it fires once. The sort runs only if the left
    ''' button has been released by then, so a press still held after 500 ms never sorts.
    ''' </summary>
    Private Sub dtSortField_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles dtSortField.Tick
        Dim sFieldname As String = String.Empty
        If dtSortField IsNot Nothing Then dtSortField.Stop()
        Try
            sFieldname = dtSortField.Tag
        Catch
        End Try
        dtSortField = Nothing
        If Mouse.LeftButton <> MouseButtonState.Pressed Then
            If Not String.IsNullOrEmpty(sFieldname) Then
                ToggleSortField(sFieldname)
            End If
        End If
    End Sub
    ''' <summary>
    ''' A new click within 500 ms stops the pending timer and replaces it, so only the last clicked
    ''' field sorts. A quick double-click therefore sorts once, not twice.
    ''' </summary>
    Private Sub SetSort(ByVal sField As String)
        If dtSortField IsNot Nothing Then dtSortField.Stop()
        dtSortField = New System.Windows.Threading.DispatcherTimer()
        dtSortField.Interval = TimeSpan.FromMilliseconds(500)
        dtSortField.Tag = sField
        dtSortField.Start()
    End Sub
    ''' <summary>
    ''' Marking the routed mouse event handled stops it here, so every header sort goes through
    ''' SetSort and ToggleSortField.
    ''' </summary>
    Private Sub gcCode_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("CODE")
    End Sub
    Private Sub gcNAMECOMP_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("NAMECOMP")
    End Sub
    Private Sub gcADDRESS_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("ADDRESS")
    End Sub
    Private Sub gcPHONENO_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("PHONENO")
    End Sub
    Private Sub gcCATEGORY_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("CATEGORY")
    End Sub
    Private Sub gcTYPE_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("TYPE")
    End Sub
    Private Sub gcNOTES_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("NOTES")
    End Sub
    Private Sub gcNAME_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("NAME")
    End Sub
    Private Sub gcCompany_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("COMPANY")
    End Sub
    Private Sub gcCONTACTNO_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("CONTACTNO")
    End Sub
    Private Sub gcNAMECODE_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("NAMECODE")
    End Sub
    Private Sub gcTYPECODE_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("TYPECODE")
    End Sub
    Private Sub gcSEARCHCODE_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("SEARCHCODE")
    End Sub
    Private Sub gcEMAIL_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("EMAIL")
    End Sub

    ''' <summary>
    ''' Passes "Retired" in mixed case, matching how the field is read elsewhere on this page.
    ''' </summary>
    Private Sub gcRetired_Sort(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("Retired")
    End Sub

    ''' <summary>
    ''' Each scroll event replaces the check timer with a 250 ms one, so the check runs 250 ms after
    ''' scrolling stops rather than on every scroll step.
    ''' </summary>
    Private Sub oScroll_ScrollChanged(sender As Object, e As System.Windows.Controls.ScrollChangedEventArgs) Handles oScroll.ScrollChanged
        If dtScrollCheck IsNot Nothing Then
            dtScrollCheck.Stop()
            dtScrollCheck = Nothing
        End If
        dtScrollCheck = New System.Windows.Forms.Timer
        dtScrollCheck.Interval = 250
        dtScrollCheck.Start()
    End Sub

    ''' <summary>
    ''' The check runs only when the grid's DataTable holds exactly mnMaxGrid rows, meaning a capped
    ''' load hit its cap. It estimates the last visible row from TopRowIndex, assuming 40 px per row
    ''' and 39 px of header. For example, with a cap of 100, TopRowIndex 90 and a height of 439 px,
    ''' ten steps reach 400 px and row 100, so a full load runs. With TopRowIndex 80 it stops at row
    ''' 90 and nothing happens.
    ''' </summary>
    Private Sub dtScrollCheck_Tick(sender As Object, e As EventArgs) Handles dtScrollCheck.Tick
        If oScroll Is Nothing Then
            ' This exit comes before the timer is stopped, so the timer keeps ticking until the
            ' grid view has a visual child.
            If System.Windows.Media.VisualTreeHelper.GetChildrenCount(gvAssociateParties.View) = 0 Then
                Exit Sub
            End If
            If System.Windows.Media.VisualTreeHelper.GetChildrenCount(gvAssociateParties.View) > 0 Then
                oScroll = TryCast(System.Windows.Media.VisualTreeHelper.GetChild(gvAssociateParties.View, 0), System.Windows.Controls.ScrollViewer)
            End If
        End If


        If dtScrollCheck IsNot Nothing Then
            dtScrollCheck.Stop()
            dtScrollCheck = Nothing
        End If
        Dim dtDataTable As DataTable = Nothing
        dtDataTable = TryCast(gvAssociateParties.ItemsSource, DataTable)
        If dtDataTable IsNot Nothing AndAlso dtDataTable.Rows IsNot Nothing AndAlso dtDataTable.Rows.Count = CaseAssociatesShared.mnMaxGrid Then
            Dim nVisRow, nTopVis, nVisTotal As Integer
            nTopVis = dxgProfessionalView.TopRowIndex
            nVisRow = nTopVis
            nVisTotal = Int(gvAssociateParties.ActualHeight) - 39
            Dim nVisPixels As Integer = 0

            Do While nVisPixels < nVisTotal And nVisRow < CaseAssociatesShared.mnMaxGrid
                nVisPixels += 40
                nVisRow += 1
            Loop

            If nVisRow >= CaseAssociatesShared.mnMaxGrid - 1 AndAlso nVisPixels >= nVisTotal Then
                ' The selected handles, the focused handle and the top row are captured before the
                ' full reload and reapplied to the reloaded rows afterwards.
                Dim nSelectedRows() = gvAssociateParties.GetSelectedRowHandles
                Dim nFocusRow As Integer = gvAssociateParties.View.FocusedRowHandle
                NewAssociateTypeSelection(True)
                Globals.FWDoEvents()
                gvAssociateParties.UnselectAll()
                For Each nRow As Integer In nSelectedRows
                    gvAssociateParties.SelectItem(nRow)
                Next
                gvAssociateParties.View.FocusedRowHandle = nFocusRow

                dxgProfessionalView.TopRowIndex = nTopVis

            End If
        End If
    End Sub

    ''' <summary>
    ''' Both Checked and Unchecked reload, because the loader reads Chk_Retired's state as "Y" or
    ''' "N".
    ''' </summary>
    Private Sub Chk_Retired_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Chk_Retired.Checked
        NewAssociateTypeSelection()
    End Sub

    Private Sub Chk_Retired_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Chk_Retired.Unchecked
        NewAssociateTypeSelection()
    End Sub

    ''' <summary>
    ''' Enabled only by the two-row branch of gvAssociateParties_MouseDown, which is why
    ''' nSelectedRows(1) exists here. The confirmation text shows both codes. The table that
    ''' MergeCaseAssociates returns is not read; the associates grid is reloaded instead.
    ''' </summary>
    Private Sub bMergeAssociateCase_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bMergeAssociateCase.ItemClick
        Try
            Dim nSelectedRows() = gvAssociateParties.GetSelectedRowHandles
            Dim mlButtons = New List(Of String)
            mlButtons.Add(KHSkin.GetResourceString(("OkButton")))
            mlButtons.Add(KHSkin.GetResourceString(("CancelButton")))
            ' Merges NameCode into NewNameCode, taking the type from the second selected row; by
            ' the enable rule it equals the first. Any error here is logged.
            Dim mResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("MergeCase", Me.NameCode, Me.NewNameCode, Globals.CaseLabel, Globals.AssociateLabel), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, mlButtons, Nothing, 1)
            If mResult = 1 Then
                Dim params() As System.Data.OleDb.OleDbParameter = {
                New System.Data.OleDb.OleDbParameter("@NAMECODE", Me.NameCode),
                 New System.Data.OleDb.OleDbParameter("@NEWNAMECODE", Me.NewNameCode),
               New System.Data.OleDb.OleDbParameter("@NEWCONTYPE", gvAssociateParties.GetCellValue(nSelectedRows(1), "TYPECODE").ToString.Trim)
                }
                Dim dt As DataTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("MergeCaseAssociates"), params, True)
                NewAssociateTypeSelection()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Enabled only when exactly one row is selected and FetchMergeCaseAssociates found rows for
    ''' it. The dialog gets the focused NAMECODE and TYPECODE, and the grid reloads only when the
    ''' dialog returns True.
    ''' </summary>
    Private Sub bMergeAssociateCaseWith_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bMergeAssociateCaseWith.ItemClick
        Try
            Dim MergeAssociateWith As MergeCaseAssociate = New MergeCaseAssociate(gvAssociateParties.GetFocusedRowCellValue("NAMECODE").ToString, gvAssociateParties.GetFocusedRowCellValue("TYPECODE").ToString, "", Nothing, "")
            Dim dlgResult? As Boolean = MergeAssociateWith.ShowDialog()
            If dlgResult IsNot Nothing Then
                If dlgResult = True Then
                    NewAssociateTypeSelection()
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the toolbar from the selection count. One row enables change and delete and sets
    ''' merge-with from a database query. Two rows disable change and delete and enable merge only
    ''' when the codes differ, the types match and the target is not retired. Any other count leaves
    ''' only insert enabled.
    ''' </summary>
    Private Sub gvAssociateParties_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gvAssociateParties.MouseDown
        If Mode = CAPModes.MaintenanceMode Then
            bInsert2.IsVisible = False
            bInsert2.IsEnabled = False
        Else
            bInsert2.IsEnabled = True
            bInsert2.IsVisible = True
        End If
        If gvAssociateParties.SelectedItems.Count = 1 Then
            bInsert.IsEnabled = True
            bChange.IsEnabled = True
            bDelete.IsEnabled = True
            bMergeAssociateCase.IsEnabled = False
            Dim params() As System.Data.OleDb.OleDbParameter = {
                   New System.Data.OleDb.OleDbParameter("@CASECODE", ""),
                      New System.Data.OleDb.OleDbParameter("@NAMECODE", gvAssociateParties.GetFocusedRowCellValue("NAMECODE").ToString),
                     New System.Data.OleDb.OleDbParameter("@CONTYPE", gvAssociateParties.GetFocusedRowCellValue("TYPECODE").ToString)
             }

            ' Runs a query on each mouse press that finds exactly one row selected. Merge-with is
            ' enabled only if the query returns at least one row.
            Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchMergeCaseAssociates"), params)
            If dt.Rows.Count > 0 Then
                bMergeAssociateCaseWith.IsEnabled = True
            Else
                bMergeAssociateCaseWith.IsEnabled = False
            End If
        ElseIf gvAssociateParties.SelectedItems.Count = 2 Then
            Dim nSelectedRows() = gvAssociateParties.GetSelectedRowHandles
            Dim bRetired As String = ""
            ' The row that is not NameCode becomes the target. For example, with NameCode "A1",
            ' selecting A1 and B2 sets NewNameCode to "B2" in either order, and reads Retired from
            ' that same row. If neither row matches NameCode, row 0 becomes the target.
            If Not gvAssociateParties.GetCellValue(nSelectedRows(0), "NAMECODE").ToString.Trim = Me.NameCode Then
                Me.NewNameCode = gvAssociateParties.GetCellValue(nSelectedRows(0), "NAMECODE").ToString.Trim
                bRetired = gvAssociateParties.GetCellValue(nSelectedRows(0), "Retired").ToString().Trim
            Else
                Me.NewNameCode = gvAssociateParties.GetCellValue(nSelectedRows(1), "NAMECODE").ToString.Trim
                bRetired = gvAssociateParties.GetCellValue(nSelectedRows(1), "Retired").ToString().Trim
            End If
            ' With A1 and B2 both of TYPECODE "PRO" and B2 Retired "N", merge is enabled. Equal
            ' codes, differing types or a retired target disable it.
            If Me.NameCode = Me.NewNameCode Then
                bMergeAssociateCase.IsEnabled = False
            ElseIf Not gvAssociateParties.GetCellValue(nSelectedRows(0), "TYPECODE").ToString.Trim.Equals(gvAssociateParties.GetCellValue(nSelectedRows(1), "TYPECODE").ToString.Trim) Then
                bMergeAssociateCase.IsEnabled = False
            ElseIf bRetired = "Y" Then
                bMergeAssociateCase.IsEnabled = False

            Else
                bMergeAssociateCase.IsEnabled = True
            End If
            bInsert.IsEnabled = True
            bChange.IsEnabled = False
            bDelete.IsEnabled = False
            bMergeAssociateCaseWith.IsEnabled = False
        Else
            bInsert.IsEnabled = True
            bChange.IsEnabled = False
            bDelete.IsEnabled = False
            bMergeAssociateCase.IsEnabled = False
            bMergeAssociateCaseWith.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Records NAMECODE only while exactly one row is selected. Adding a second row therefore keeps
    ''' the first row's code in NameCode, which the two-row merge logic needs. The assignment sits
    ''' in a Try because converting a DBNull to String throws, and then the old value stays.
    ''' </summary>
    Private Sub gvAssociateParties_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles gvAssociateParties.SelectedItemChanged
        If gvAssociateParties.SelectedItems.Count = 1 Then
            gvAssociateParties.CurrentItem = gvAssociateParties.SelectedItem
            Dim drv As System.Data.DataRowView = Nothing
            drv = TryCast(gvAssociateParties.SelectedItem, DataRowView)
            If drv IsNot Nothing AndAlso drv.Row IsNot Nothing Then
                Try
                    Me.NameCode = drv.Row("NAMECODE")
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each time a grid menu opens, any menu button named ItemGroupBox is disabled.
    ''' </summary>
    Private Sub dxgProfessionalView_ShowGridMenu(sender As System.Object, e As DevExpress.Xpf.Grid.GridMenuEventArgs) Handles dxgProfessionalView.ShowGridMenu

        For Each i As DevExpress.Xpf.Bars.BarItem In e.Items
            Dim bi As DevExpress.Xpf.Bars.BarButtonItem = Nothing
            bi = TryCast(i, DevExpress.Xpf.Bars.BarButtonItem)
            If bi IsNot Nothing AndAlso bi.Name = "ItemGroupBox" Then
                bi.IsEnabled = False
            End If
        Next
    End Sub
End Class
