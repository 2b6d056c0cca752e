' Runs a WPF dialog where the user picks professional associates from a grid filtered by an
' associate-type list, links the chosen one to a case, and maintains associates and their types.
' AfterLoad fills the type list, applies any preset type and code, and loads the grid through
' CaseAssociatesShared. A type change, insert, edit, delete, import, merge, sort or scroll to the
' last rows reloads the grid through those same shared loaders. Saving goes through
' SaveOnCaseContact when the focused type row has a code, and otherwise through Saveoncase after
' asking for a type; both check the matter status and set MultiAddStatus, which the insert buttons
' read to decide whether to close. The last grid view name is kept in shared fields, so it carries
' from one instance of the dialog to the next.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.ComponentModel
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports System.Data.OleDb
Imports EvlaVel.EvlaVelData
Imports ScanCapture
Imports KHSkins
Partial Public Class CaseAssociatesDialog
    Inherits Window

    Implements IDialog

    ''' <summary>
    ''' The constructor chooses this value. With MatterDoesNotExist, AfterLoad collapses btn_Insert.
    ''' SaveOnCaseContact and Saveoncase then close the dialog with DialogResult True before writing
    ''' anything, and so do dxgTaskView_RowDoubleClick and btn_InsertMultiple_Click_1.
    ''' btn_Insert_Click does nothing in that state.
    ''' </summary>
    Public Enum MatterStatus
        MatterExists = 0
        MatterDoesNotExist = 1
    End Enum

    Private m_oGrid As System.Windows.Controls.Grid

    Public Event NewCaseSelected(ByVal Status As String)
    ''' <summary>
    ''' Handed to every CaseAssociatesShared grid loader together with the grid. SelectProfessionals
    ''' searches it row by row for a NAMECODE. When it is Nothing or has no rows,
    ''' SelectProfessionals leaves the selection as it was.
    ''' </summary>
    Private dtLoadgvAssociateParties As DataTable
    Private _oAssociateCode As String
    ''' <summary>
    ''' The caller may preset this so AfterLoad preselects a grid row by CODE. SaveOnCaseContact
    ''' writes the saved row's CODE back here and btn_Close_Click clears it. After the dialog closes
    ''' it therefore holds the last code saved through SaveOnCaseContact, or an empty string after a
    ''' Close click.
    ''' </summary>
    Public Property oAssociateCode() As String
        Get
            Return _oAssociateCode
        End Get
        Set(value As String)
            _oAssociateCode = value
        End Set
    End Property

    Private _oAssociateType As String
    Public Property oAssociateType() As String
        Get
            Return _oAssociateType
        End Get
        Set(value As String)
            _oAssociateType = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the outcome of the last save. It is -1 at first and again after
    ''' btn_InsertMultiple_Click_1 shows its message, 0 at the start of Saveoncase, 1 after a row
    ''' was inserted, and 2 when the user answered the already-linked prompt with the second button.
    ''' btn_Insert_Click and dxgTaskView_RowDoubleClick keep the dialog open only when it is 2.
    ''' </summary>
    Private MultiAddStatus As Integer = -1
    Private WithEvents oScroll As ScrollViewer ' The grid view's scroll area

    Private WithEvents dtScrollCheck As System.Windows.Forms.Timer 'Special timer to check where the user is scrolling

    ''' <summary>
    ''' Each selected row becomes a CaseContactItem. Columns missing from the table leave the field
    ''' at its default, and a DBNull in a present column gives an empty string.
    ''' </summary>
    Public ReadOnly Property SelectedAssociates() As List(Of CaseContactItem)
        Get
            ' Returns Nothing when the grid or its SelectedItems collection is missing, and an
            ' empty list when no row is selected. Each selected item is cast to DataRowView, so
            ' the grid must be bound to a DataTable or DataView.
            If gvAssociateParties Is Nothing Then
                Return Nothing
            ElseIf gvAssociateParties.SelectedItems Is Nothing Then
                Return Nothing
            End If
            Dim oSelected As New List(Of CaseContactItem)
            For Each oRowView As DataRowView In gvAssociateParties.SelectedItems
                Dim dr As DataRow = oRowView.Row
                Dim oItem As New CaseContactItem
                If dr.Table.Columns.Contains("NAMECODE") Then oItem.NameCode = Convert.ToString(dr("NAMECODE"))
                If dr.Table.Columns.Contains("TYPECODE") Then oItem.ConType = Convert.ToString(dr("TYPECODE"))
                If dr.Table.Columns.Contains("TYPE") Then oItem.TypeDescription = Convert.ToString(dr("TYPE"))
                If dr.Table.Columns.Contains("NAMECOMP") Then oItem.NameOrCompany = Convert.ToString(dr("NAMECOMP"))
                If dr.Table.Columns.Contains("NAME") Then oItem.Name = Convert.ToString(dr("NAME"))
                If dr.Table.Columns.Contains("SALUTATION") Then oItem.Salutation = Convert.ToString(dr("SALUTATION"))
                If dr.Table.Columns.Contains("TITLE") Then oItem.Title = Convert.ToString(dr("TITLE"))
                If dr.Table.Columns.Contains("COMPANY") Then oItem.Company = Convert.ToString(dr("COMPANY"))
                If dr.Table.Columns.Contains("ADDRESS") Then oItem.Address = Convert.ToString(dr("ADDRESS"))
                If dr.Table.Columns.Contains("PHONENO") Then oItem.PhoneNo = Convert.ToString(dr("PHONENO"))
                If dr.Table.Columns.Contains("FAXNO") Then oItem.FaxNo = Convert.ToString(dr("FAXNO"))
                If dr.Table.Columns.Contains("HOME") Then oItem.HomeNo = Convert.ToString(dr("HOME"))
                If dr.Table.Columns.Contains("MOBILENO") Then oItem.MobileNo = Convert.ToString(dr("MOBILENO"))
                If dr.Table.Columns.Contains("EMAIL") Then oItem.EMail = Convert.ToString(dr("EMAIL"))
                oSelected.Add(oItem)
            Next
            Return oSelected
        End Get
    End Property

    ''' <summary>
    ''' Passed as the last argument to LoadAddProfessionalGrid. SelectAssociateType stores its
    ''' second argument here: AddCaseAssociate passes the new associate's code, and the other
    ''' callers pass String.Empty. SearchAll, DeleteProfessional and ToggleSortField reset it to
    ''' empty before they reload.
    ''' </summary>
    Private msMustIncludeContact As String = String.Empty

    Private _CaseCode As String = ""
    Private eMatterExists As MatterStatus = MatterStatus.MatterExists
    Private _CanChangeAssociateType As Boolean = True
    ''' <summary>
    ''' Read only in AfterLoad, and only when oAssociateType is preset. False puts that type's
    ''' Description into the type grid's search box and makes both the search box and the type list
    ''' non-interactive, so the user stays on the preset type.
    ''' </summary>
    Public Property CanChangeAssociateType() As Boolean
        Get
            Return _CanChangeAssociateType
        End Get
        Set(value As Boolean)
            _CanChangeAssociateType = value
        End Set
    End Property


    'Forcing (Enforced) Connection person number
    Private _ForceNewConnum As Integer = 0
    ''' <summary>
    ''' SaveOnCaseContact sends this as text in the fourth argument of
    ''' InsertCaseContactForProfessional and resets it to 0 after every insert, so a nonzero value
    ''' set by a caller lasts for one save only.
    ''' </summary>
    Public Property ForceNewConnum() As Integer
        Get
            Return _ForceNewConnum
        End Get
        Set(ByVal value As Integer)
            _ForceNewConnum = value
        End Set
    End Property


    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' The setup steps run in a fixed order. The type list must be bound before SelectAssociateType
    ''' can find the preset row. The grid must be reloaded by NewAssociateTypeSelection(True) before
    ''' SelectAssociateItem searches its visible rows.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadAssociateTypes()

        ' oScroll is taken from the view's first visual child so that scroll changes can start the
        ' full load. If the view has no children yet, oScroll stays Nothing and the scroll check
        ' never runs for this instance.
        If VisualTreeHelper.GetChildrenCount(gvAssociateParties.View) > 0 Then
            oScroll = TryCast(VisualTreeHelper.GetChild(gvAssociateParties.View, 0), ScrollViewer)
        End If

        If oAssociateType <> "" Then
            SelectAssociateType(oAssociateType, String.Empty)
            If CanChangeAssociateType = False Then
                Dim r() As DataRow = Nothing
                Try
                    ' Single quotes are doubled for DataTable expression syntax, so a code such as
                    ' O'B becomes 'O''B' in the filter. A missing ItemsSource or a failed Select
                    ' leaves r as Nothing, and the search text is then not set.
                    r = TryCast(lstAssociateTypes.ItemsSource, DataTable).Select("Code = '" & oAssociateType.Replace("'", "''") & "'")
                Catch
                End Try

                If Not r Is Nothing Then
                    If r.Count > 0 Then
                        Try
                            ' The same lookup runs again to take the first matching row's
                            ' Description, trimmed, as the search text of the type list's search
                            ' control.
                            dxgView.SearchControl.SearchText = TryCast(lstAssociateTypes.ItemsSource, DataTable).Select("Code = '" & oAssociateType.Replace("'", "''") & "'")(0)("Description").ToString.Trim
                        Catch
                        End Try
                    End If
                End If
                ' The search box and the type list stop being hit-testable, focusable and tab
                ' stops, so the user cannot leave the preset type by mouse or keyboard.
                dxgView.SearchControl.IsHitTestVisible = False
                dxgView.SearchControl.IsTabStop = False
                dxgView.SearchControl.Focusable = False
                lstAssociateTypes.IsHitTestVisible = False
                lstAssociateTypes.IsTabStop = False
                lstAssociateTypes.Focusable = False
            End If
        End If
        ' True restores the view name that an earlier dialog instance saved on closing, if there
        ' is one.
        NewAssociateTypeSelection(True)

        If oAssociateCode <> "" Then
            SelectAssociateItem(oAssociateCode)
        End If


        If eMatterExists = MatterStatus.MatterDoesNotExist Then
            btn_Insert.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' An empty casecode makes the save methods and the report fall back to the main window's
    ''' current matter. The search control gets the grid and this window before any load. The second
    ''' parameter has the same name as the field, which is why the field is assigned through Me.
    ''' </summary>
    Public Sub New(Optional ByVal casecode As String = "", Optional eMatterExists As MatterStatus = MatterStatus.MatterExists)
        MyBase.New()
        _CaseCode = casecode

        InitializeComponent()
        gvAssociateParties_Search.oGrid = gvAssociateParties
        gvAssociateParties_Search.oOwner = Me
        Me.eMatterExists = eMatterExists
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private _Cancelled As Boolean

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Private Sub CaseAssociatesAddProfessional_Activated(ByVal sender As System.Object, ByVal e As EventArgs) Handles Me.Activated
    End Sub

    ''' <summary>
    ''' Shared across all instances in the process. It is False only until the first
    ''' NewAssociateTypeSelection, which applies the default view. After that, a call asked to reset
    ''' restores msCurrentViewName instead.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' Window_Closing writes this from the search control's current view name. The next
    ''' NewAssociateTypeSelection(True) of any instance reads it.
    ''' </summary>
    Private Shared msCurrentViewName As String = String.Empty

    ''' <summary>
    ''' The view name is captured before StoreCurrentView so that a later instance can restore the
    ''' same named view. This runs on every close, including closes caused by setting DialogResult.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        msCurrentViewName = gvAssociateParties_Search.GetViewName
        gvAssociateParties_Search.StoreCurrentView()
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub dpAssociates_AddProfessional_AddAssociate_ItemClick(sender As Object, e As ItemClickEventArgs)

        ' When no rows are selected, the grid's search text is cleared before the new-associate
        ' window opens.
        If gvAssociateParties.GetSelectedRowHandles.Count = 0 Then
            gvAssociateParties.View.SearchControl.SearchText = String.Empty
        End If
        AddCaseAssociate()

    End Sub

    Private Sub dpAssociates_AddProfessional_EditAssociate_ItemClick(sender As Object, e As ItemClickEventArgs)
        Try
            OnEditCaseAssociate()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub BarMDIButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs)
        AddCaseAssociate()
    End Sub

    Private Sub BarMDIButtonItem_ItemClick_1(sender As Object, e As ItemClickEventArgs)
        OnEditCaseAssociate()
    End Sub

    ''' <summary>
    ''' When the focused type row's CODE is empty, the type comes from AddCaseAssociateWindow and
    ''' Saveoncase links with it. Otherwise SaveOnCaseContact links with the associate row's own
    ''' TYPECODE. This path then sets DialogResult True without looking at MultiAddStatus.
    ''' </summary>
    Private Sub gvAssociateParties_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) = True Then
            Dim sSearchCode As String = gvAssociateParties.GetFocusedRowCellValue("CODE").ToString.Trim
            Dim _addAssociateType As New AddCaseAssociateWindow(sSearchCode)
            _addAssociateType.Owner = Window.GetWindow(Me)
            _addAssociateType.ShowDialog()
            If _addAssociateType.DialogResult = True Then
                Me.oAssociateType = _addAssociateType.AssociateTypevalue
                Saveoncase()
                DialogResult = True
                Me.Close()
            End If
        Else
            SaveOnCaseContact()
            DialogResult = True
        End If

    End Sub

    ''' <summary>
    ''' oAssociateType and oAssociateCode are cleared before the dialog returns False, so a caller
    ''' that reads them after close gets empty strings.
    ''' </summary>
    Private Sub btn_Close_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        gvAssociateParties_Search.StoreCurrentView()
        oAssociateType = ""
        oAssociateCode = ""
        DialogResult = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Needs a focused type row and a focused associate row. Without an associate row a warning is
    ''' shown. The dialog closes afterwards unless MultiAddStatus is 2, which keeps it open after
    ''' the user declined a duplicate link. In the MatterDoesNotExist state the handler does
    ''' nothing.
    ''' </summary>
    Private Sub btn_Insert_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If eMatterExists = MatterStatus.MatterExists Then
            ' Any focused type row will do here, even one with an empty CODE. With no focused type
            ' row the click is ignored without a message.
            If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then Exit Sub
            If gvAssociateParties.GetFocusedRowCellValue("CODE") Is Nothing Then
                Dim ResponseList As New List(Of String)
                ResponseList.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectAssociates"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, ResponseList, Nothing, 1)
                Exit Sub
            End If

            If String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) = True Then

                Dim sSearchCode As String = gvAssociateParties.GetFocusedRowCellValue("CODE").ToString.Trim
                Dim _addAssociateType As New AddCaseAssociateWindow(sSearchCode)
                _addAssociateType.Owner = Window.GetWindow(Me)
                _addAssociateType.ShowDialog()
                If _addAssociateType.DialogResult = True Then
                    Me.oAssociateType = _addAssociateType.AssociateTypevalue
                    Saveoncase()
                    DialogResult = True
                    Me.Close()
                End If
            Else
                SaveOnCaseContact()
                If MultiAddStatus <> 2 Then DialogResult = True


            End If
        End If
    End Sub

    Private Sub dpAssociates_AddProfessional_DeleteAssociate_ItemClick(sender As Object, e As ItemClickEventArgs)
        DeleteProfessional()
    End Sub

    Private Sub BarMDIButtonItem_ItemClick_2(sender As Object, e As ItemClickEventArgs)
        DeleteProfessional()
    End Sub
    Private Sub dpAssociates_AddProfessional_Import_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' The chosen file must hold a DataSet written with its schema, with its tables in the
        ' order the export handler writes them: professionals, contacts, then contact types. After
        ' the inserts, the grid reloads for the current type.
        Dim _fileOpen As New Microsoft.Win32.OpenFileDialog
        _fileOpen.FileName = ""
        _fileOpen.DefaultExt = ".xml"
        _fileOpen.Filter = "XML documents (.xml)|*.xml"
        Dim bResult = _fileOpen.ShowDialog(Window.GetWindow(Me))
        If bResult = True Then
            Dim sAssociateXmlFileName As String = _fileOpen.FileName
            Dim dsAssociateImportXmlData As New DataSet
            dsAssociateImportXmlData.Clear()
            Dim oReaderSettings As New System.Xml.XmlReaderSettings()
            ' DTD processing is refused and no resolver is set, so the reader fetches no external
            ' entities and a file that contains a DTD does not load.
            oReaderSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            oReaderSettings.XmlResolver = Nothing
            Using oReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(sAssociateXmlFileName, oReaderSettings)
                dsAssociateImportXmlData.ReadXml(oReader, XmlReadMode.ReadSchema)
            End Using
            InsertImportedData(dsAssociateImportXmlData)
            CaseAssociatesShared.LoadAddProfessionalGrid(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, "N", msMustIncludeContact)
        End If
    End Sub
    Private Sub dpAssociates_AddProfessional_Export_ItemClick(sender As Object, e As ItemClickEventArgs)
        ' Builds a three-table DataSet. The first table is a copy of the list from GetFullDataset,
        ' the second holds the contacts of each listed CODE, and the third holds the contact-type
        ' rows of each CODE. The second and third tables are filled by one query per professional
        ' and merged. Table order matters because InsertImportedData reads Tables(0), (1) and (2)
        ' by position.
        Dim _fileSave As New Microsoft.Win32.SaveFileDialog
        _fileSave.FileName = ""
        _fileSave.DefaultExt = ".xml"
        _fileSave.Filter = "XML documents (.xml)|*.xml"
        Dim bResult = _fileSave.ShowDialog(Window.GetWindow(Me))

        If bResult = True Then
            Dim sFileSave As String = _fileSave.FileName
            Dim ExportDataSet As New DataSet
            '################get first table ##################
            Dim ContactsDataTable As New DataTable
            Dim ContactDataTable As New DataTable


            Dim dtContact As New DataTable
            Dim dtContactType As New DataTable
            Dim dtDataTabl As DataTable

            dtDataTabl = CaseAssociatesShared.GetFullDataset(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, "N")

            ' The export set gets a copy, which leaves the table returned by GetFullDataset
            ' outside it so that both can be disposed separately below.
            Dim dtCaseAssociateContactsPro As DataTable = dtDataTabl.Copy

            'put copy of the dtCaseAssociateContactsPro to the main table
            ExportDataSet.Tables.Add(dtCaseAssociateContactsPro)
            For i = 0 To dtDataTabl.Rows.Count - 1

                ' Each per-code result is merged into dtContact, which takes its columns from the
                ' first merged result. Example: three professionals with two contacts each give
                ' six rows, provided the results have no primary key that would match rows.
                Dim NAMECODE As New OleDbParameter("@AssociateCode", dtDataTabl.Rows(i).Item("CODE"))
                Dim GetAssociateImportContacts = {NAMECODE}

                ContactsDataTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("CaseAssociateExportContact"), GetAssociateImportContacts, True)
                dtContact.Merge(ContactsDataTable)
            Next
            ExportDataSet.Tables.Add(dtContact)
            For u = 0 To dtDataTabl.Rows.Count - 1
                Dim NAMECODE As New OleDbParameter("@AssociateCode", dtDataTabl.Rows(u).Item("CODE"))
                Dim GetAssociateImportContacttype = {NAMECODE}
                ContactDataTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("CaseAssociateExportType"), GetAssociateImportContacttype, True)
                dtContactType.Merge(ContactDataTable)
            Next
            ExportDataSet.Tables.Add(dtContactType)

            ' WriteSchema stores the column types in the file, so the import can read it back with
            ' XmlReadMode.ReadSchema.
            ExportDataSet.WriteXml(sFileSave, XmlWriteMode.WriteSchema)

            sFileSave = Nothing
            ExportDataSet = Nothing
            ContactsDataTable = Nothing
            dtContact = Nothing
            ContactDataTable = Nothing
            dtContactType = Nothing
            dtDataTabl.Dispose()
            dtDataTabl = Nothing
            dtCaseAssociateContactsPro.Dispose()
            dtCaseAssociateContactsPro = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Writes the imported tables in this order: professionals, then contact types, then contacts,
    ''' each row through its own statement. One Try covers all three loops. The first failing row
    ''' ends the import and the error is logged; the rows and tables after it are not written by
    ''' this call. A DBNull column value is passed on as the parameter value.
    ''' </summary>
    Private Sub InsertImportedData(dsAssociateImportXmlData As DataSet)
        Try
            ' Every column named below must exist in Tables(0). A missing column throws, and the
            ' catch then ends the import.
            If dsAssociateImportXmlData.Tables(0).Rows.Count > 0 Then
                For i = 0 To dsAssociateImportXmlData.Tables(0).Rows.Count - 1

                    'Insert the Imported Professional Data into the Professional Table and processional details Table
                    Dim Result As New OleDbParameter("@Result", 0)
                    ' OleDb binds parameters by position, so this array must follow the
                    ' placeholder order of CaseAssociateImportProfessionalDetails. @Edit is fixed
                    ' at 0 for every row, and the @Result output comes last.
                    Dim AddProfessionalDetailsImportData() = {
                    New OleDbParameter("@Code", dsAssociateImportXmlData.Tables(0).Rows(i).Item("CODE")),
                    New OleDbParameter("@Fullname", dsAssociateImportXmlData.Tables(0).Rows(i).Item("NAME")),
                    New OleDbParameter("@Salutation", dsAssociateImportXmlData.Tables(0).Rows(i).Item("SALUTATION")),
                    New OleDbParameter("@JobTitle", dsAssociateImportXmlData.Tables(0).Rows(i).Item("TITLE")),
                    New OleDbParameter("@Address", dsAssociateImportXmlData.Tables(0).Rows(i).Item("ADDRESS")),
                    New OleDbParameter("@Area", dsAssociateImportXmlData.Tables(0).Rows(i).Item("AREA")),
                    New OleDbParameter("@Company", dsAssociateImportXmlData.Tables(0).Rows(i).Item("COMPANY")),
                    New OleDbParameter("@DXRel", dsAssociateImportXmlData.Tables(0).Rows(i).Item("DXREF")),
                    New OleDbParameter("@Email", dsAssociateImportXmlData.Tables(0).Rows(i).Item("EMAIL")),
                    New OleDbParameter("@FaxNo", dsAssociateImportXmlData.Tables(0).Rows(i).Item("FAXNO")),
                    New OleDbParameter("@Home", dsAssociateImportXmlData.Tables(0).Rows(i).Item("HOME")),
                    New OleDbParameter("@MobileNo", dsAssociateImportXmlData.Tables(0).Rows(i).Item("MOBILENO")),
                    New OleDbParameter("@Note", dsAssociateImportXmlData.Tables(0).Rows(i).Item("NOTES")),
                    New OleDbParameter("@Occupation", dsAssociateImportXmlData.Tables(0).Rows(i).Item("OCCUPATION")),
                    New OleDbParameter("@PhoneNo", dsAssociateImportXmlData.Tables(0).Rows(i).Item("PHONENO")),
                    New OleDbParameter("@PPSNo", dsAssociateImportXmlData.Tables(0).Rows(i).Item("SSNUMBER")),
                    New OleDbParameter("@Town", dsAssociateImportXmlData.Tables(0).Rows(i).Item("TOWN")),
                    New OleDbParameter("@WebAddress", dsAssociateImportXmlData.Tables(0).Rows(i).Item("WEBADDRESS")),
                    New OleDbParameter("@LegalName", dsAssociateImportXmlData.Tables(0).Rows(i).Item("LEGALNAME")),
                    New OleDbParameter("@LegalAddress", dsAssociateImportXmlData.Tables(0).Rows(i).Item("LEGALADDRESS")),
                    New OleDbParameter("@Tax", dsAssociateImportXmlData.Tables(0).Rows(i).Item("TAX")),
                    New OleDbParameter("@Deceased", dsAssociateImportXmlData.Tables(0).Rows(i).Item("DECEASED")),
                    New OleDbParameter("@DateOFBirth", dsAssociateImportXmlData.Tables(0).Rows(i).Item("DOB")),
                    New OleDbParameter("@DateSeparated", dsAssociateImportXmlData.Tables(0).Rows(i).Item("DATESEPARATED")),
                    New OleDbParameter("@DeceasedDate", dsAssociateImportXmlData.Tables(0).Rows(i).Item("DECEASEDDATE")),
                    New OleDbParameter("@MarriageDate", dsAssociateImportXmlData.Tables(0).Rows(i).Item("MARRIAGEDATE")),
                    New OleDbParameter("@Type", dsAssociateImportXmlData.Tables(0).Rows(i).Item("TYPE")),
                    New OleDbParameter("@Gender", dsAssociateImportXmlData.Tables(0).Rows(i).Item("GENDER")),
                    New OleDbParameter("@MaritalStatus", dsAssociateImportXmlData.Tables(0).Rows(i).Item("MARTIALSTATUS")),
                    New OleDbParameter("@Edit", 0),
                    Result}
                    Result.Direction = ParameterDirection.Output
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseAssociateImportProfessionalDetails"), AddProfessionalDetailsImportData, True)
                    ' The output is parsed as an integer. A value that does not parse throws into
                    ' the catch and stops the import.
                    Dim nResult As Integer = Integer.Parse(Result.Value.ToString())
                Next
            End If
            ' Contact types are read from Tables(2) and inserted before the contacts in Tables(1).
            If dsAssociateImportXmlData.Tables.Count > 1 Then
                If dsAssociateImportXmlData.Tables(2).Rows.Count > 0 Then
                    For i = 0 To dsAssociateImportXmlData.Tables(2).Rows.Count - 1
                        'Insert the Imported Associate Type Contact
                        Dim CaseAssociateTypeData() = {
                       New OleDbParameter("@NameCode", dsAssociateImportXmlData.Tables(2).Rows(i).Item("NAMECODE")),
                       New OleDbParameter("@TypeCode", dsAssociateImportXmlData.Tables(2).Rows(i).Item("TYPECODE")),
                       New OleDbParameter("@SearchCode", dsAssociateImportXmlData.Tables(2).Rows(i).Item("SEARCHCODE"))
                       }
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseAssociateImportCaseType"), CaseAssociateTypeData, True)
                    Next
                End If
            End If

            If IsNothing(dsAssociateImportXmlData.Tables(1)) = False Then
                Dim ct As DataTable = CACommon.dtCaseAssociateContactsPro
                If dsAssociateImportXmlData.Tables(1).Rows.Count > 0 Then
                    For i = 0 To dsAssociateImportXmlData.Tables(1).Rows.Count - 1

                        Dim Result As New OleDbParameter("@Result", "")
                        ' For every contact, the seven @txtAss parameters are sent as empty
                        ' strings and @Edit as 0. KEYID is converted to Integer for @ID, so a
                        ' non-numeric value ends the import. @Result is a string output of up to
                        ' 255 characters.
                        Dim CaseAssociateContacts() = {
                        New OleDbParameter("@NameCode", dsAssociateImportXmlData.Tables(1).Rows(i).Item("NAMECODE")),
                        New OleDbParameter("@ID", Integer.Parse(dsAssociateImportXmlData.Tables(1).Rows(i).Item("KEYID"))),
                        New OleDbParameter("@Name", dsAssociateImportXmlData.Tables(1).Rows(i).Item("NAME")),
                        New OleDbParameter("@Address", dsAssociateImportXmlData.Tables(1).Rows(i).Item("ADDRESS")),
                        New OleDbParameter("@Salutation", dsAssociateImportXmlData.Tables(1).Rows(i).Item("SALUTATION")),
                        New OleDbParameter("@JobTitle", dsAssociateImportXmlData.Tables(1).Rows(i).Item("JOBTITLE")),
                        New OleDbParameter("@Email", dsAssociateImportXmlData.Tables(1).Rows(i).Item("EMAIL")),
                        New OleDbParameter("@Relationship", dsAssociateImportXmlData.Tables(1).Rows(i).Item("RELATIONSHIP")),
                        New OleDbParameter("@Phone", dsAssociateImportXmlData.Tables(1).Rows(i).Item("PHONE")),
                        New OleDbParameter("@Fax", dsAssociateImportXmlData.Tables(1).Rows(i).Item("Fax")),
                        New OleDbParameter("@Mobile", dsAssociateImportXmlData.Tables(1).Rows(i).Item("MOBILE")),
                        New OleDbParameter("@Notes", dsAssociateImportXmlData.Tables(1).Rows(i).Item("NOTES")),
                        New OleDbParameter("@txtAssContact", ""),
                        New OleDbParameter("@txtAssName", ""),
                        New OleDbParameter("@txtAssJobTitle", ""),
                        New OleDbParameter("@txtAssFax", ""),
                        New OleDbParameter("@txtAssEmail", ""),
                        New OleDbParameter("@txtAssPhone", ""),
                        New OleDbParameter("@txtAssMobile", ""),
                        New OleDbParameter("@Edit", 0),
                        Result}
                        Result.Direction = ParameterDirection.Output
                        Result.Size = 255
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseAssociateImportCaseContact"), CaseAssociateContacts, True)
                    Next

                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In the MatterDoesNotExist state, a double-click accepts the dialog without writing anything.
    ''' Otherwise it runs the same type-dependent save as the insert button and stays open when
    ''' MultiAddStatus is 2.
    ''' </summary>
    Private Sub dxgTaskView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles dxgTaskView.RowDoubleClick
        If eMatterExists = MatterStatus.MatterDoesNotExist Then
            DialogResult = True
            Me.Close()
            Exit Sub
        End If
        If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) = True Then
            Dim sSearchCode As String = gvAssociateParties.GetFocusedRowCellValue("CODE").ToString.Trim
            Dim _addAssociateType As New AddCaseAssociateWindow(sSearchCode)
            _addAssociateType.Owner = Window.GetWindow(Me)
            _addAssociateType.ShowDialog()
            If _addAssociateType.DialogResult = True Then
                Me.oAssociateType = _addAssociateType.AssociateTypevalue
                Saveoncase()
                DialogResult = True
                Me.Close()

            End If
        Else
            SaveOnCaseContact()
            If MultiAddStatus <> 2 Then

                btn_Close.ClickMode = ClickMode.Press
                DialogResult = True

            End If

        End If
    End Sub

    ''' <summary>
    ''' Any filter change in the grid reloads it through SearchAll.
    ''' </summary>
    Private Sub gvAssociateParties_FilterChanged(sender As Object, e As RoutedEventArgs) Handles gvAssociateParties.FilterChanged
        SearchAll()
    End Sub

#Region "Associate types"

    ''' <summary>
    ''' Opens the type editor in mode 0 with an empty code, for a new type. On OK the list reloads,
    ''' the returned type is selected when it is not empty, and the grid refreshes.
    ''' </summary>
    Private Sub ATInsert_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ATInsert.ItemClick
        Dim _AT As New CaseAssociateTypeWindow(0, "")
        _AT.Owner = Window.GetWindow(Me)
        _AT.ShowDialog()
        If _AT.DialogResult = True Then
            Me.oAssociateType = _AT.oAssociateType
            LoadAssociateTypes()
            If Me.oAssociateType <> "" Then
                SelectAssociateType(Me.oAssociateType, String.Empty)
            End If
            NewAssociateTypeSelection()
        End If
    End Sub

    Private Sub ATChange_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ATChange.ItemClick
        If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) = True Then Exit Sub

        OnEditAssociateType()

    End Sub

    ''' <summary>
    ''' Only a type row with a non-empty CODE can be deleted. The statement's output must equal 1;
    ''' any other value shows CannotDelete. The type list and the grid reload even when the user
    ''' cancels the confirmation.
    ''' </summary>
    Private Sub ATDelete_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ATDelete.ItemClick
        If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) = True Then Exit Sub
        If IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
            Dim ResponseList As New List(Of String)
            ResponseList.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectRecord"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, ResponseList, Nothing, 1)
            Exit Sub
        End If

        Dim sCode As String = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString
        Dim ResponseList1 As New List(Of String)
        ResponseList1.Add(KHSkin.GetResourceString("OkButton"))
        ResponseList1.Add(KHSkin.GetResourceString("CancelButton"))
        ' The confirmation shows the trimmed code. A return of 1, the first entry in
        ' ResponseList1, is taken as OK.
        Dim Result = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DeleteConfirm", sCode.Trim), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, ResponseList1, Nothing, 1)
        If Result = 1 Then
            Try
                Dim Default_x = 0
                Dim Result1 = New OleDbParameter("@Result", Default_x)
                Dim Delete_Contacttype() = {New OleDbParameter("@Code", sCode), Result1}
                Result1.Direction = ParameterDirection.Output
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteContactType"), Delete_Contacttype, True)
                If Integer.Parse(Result1.Value.ToString()) <> 1 Then
                    Dim ResponseList2 As New List(Of String)
                    ResponseList2.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotDelete"), ResCode.GetResourceString("AssociateType", Globals.AssociateLabel), MessageDialog.IconType.Warning, ResponseList2, Nothing, 1)
                End If
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
        LoadAssociateTypes()
        NewAssociateTypeSelection()
    End Sub
#End Region


    ''' <summary>
    ''' Adds the focused associate and keeps the dialog open so that more can be added. When a save
    ''' leaves MultiAddStatus at 1, lbMsg names the added row from its NAMECOMP column and the
    ''' status goes back to -1. A status of 2 shows nothing. Errors are logged.
    ''' </summary>
    Private Sub btn_InsertMultiple_Click_1(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If eMatterExists = MatterStatus.MatterDoesNotExist Then
            DialogResult = True
            Me.Close()
            Exit Sub
        End If
        Try
            If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then Exit Sub
            If gvAssociateParties.GetFocusedRowCellValue("CODE") Is Nothing Then
                Dim ResponseList As New List(Of String)
                ResponseList.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectAssociates"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, ResponseList, Nothing, 1)
                Exit Sub
            End If

            If String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) = True Then

                Dim sSearchCode As String = gvAssociateParties.GetFocusedRowCellValue("CODE").ToString.Trim
                Dim _addAssociateType As New AddCaseAssociateWindow(sSearchCode)
                _addAssociateType.Owner = Window.GetWindow(Me)
                _addAssociateType.ShowDialog()
                If _addAssociateType.DialogResult = True Then
                    Me.oAssociateType = _addAssociateType.AssociateTypevalue
                    Saveoncase()


                    If Me.MultiAddStatus = 1 Then
                        Dim AddItembName As String = ""
                        ' The name is read only when a row is selected. Otherwise the message
                        ' starts with an empty name and reads " has been added."
                        If gvAssociateParties.SelectedItems.Count > 0 Then AddItembName = Convert.ToString(gvAssociateParties.GetCellValue(Me.gvAssociateParties.View.FocusedRowHandle, "NAMECOMP"))
                        Me.lbMsg.Content = AddItembName & " has been added."
                        Me.MultiAddStatus = -1
                    End If


                End If
            Else
                SaveOnCaseContact()

                If Me.MultiAddStatus = 1 Then
                    Dim AddItembName As String = ""
                    If gvAssociateParties.SelectedItems.Count > 0 Then AddItembName = Convert.ToString(gvAssociateParties.GetCellValue(Me.gvAssociateParties.View.FocusedRowHandle, "NAMECOMP"))
                    Me.lbMsg.Content = AddItembName & " has been added."
                    Me.MultiAddStatus = -1
                End If


            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
            Exit Sub

        End Try


    End Sub

    Private Sub lstAssociateTypes_SelectedItemChanged(sender As Object, e As SelectedItemChangedEventArgs)
        NewAssociateTypeSelection()
    End Sub

    Private Sub NewAssociateTypeSelection()
        NewAssociateTypeSelection(False)
    End Sub

    ''' <summary>
    ''' Reloads the associate grid for the focused type. Which view is used depends on shared state:
    ''' the first call in the process applies the default view, a later call with bResetView
    ''' restores the view saved by Window_Closing, and any other call keeps the current view. The
    ''' search string is cleared and the view stored before the load, so the loader starts
    ''' unfiltered.
    ''' </summary>
    Private Sub NewAssociateTypeSelection(ByVal bResetView As Boolean)

        BusyOrNot.SetBusy()

        If bLoadedBefore = True Then
            If bResetView = True Then
                gvAssociateParties_Search.SetView(msCurrentViewName)
            End If
        Else
            gvAssociateParties_Search.SetDefaultView()
        End If
        bLoadedBefore = True

        gvAssociateParties.View.SearchString = String.Empty
        gvAssociateParties_Search.txtSearch.Text = String.Empty
        gvAssociateParties_Search.StoreCurrentView()
        CaseAssociatesShared.LoadAddProfessionalGrid(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, "N", msMustIncludeContact)

        ' Each column the load created is made non-focusable and given a Name built by
        ' MakeFieldNameValid from its FieldName. A column that rejects either assignment is
        ' skipped.
        For Each oCol As GridColumn In gvAssociateParties.Columns
            Try
                oCol.AllowFocus = False
                oCol.Name = MakeFieldNameValid(oCol.FieldName) 'create name for this column.
            Catch
            End Try
        Next

        ' The current item, column and selection are cleared after the reload so that no associate
        ' is preselected. Callers that need a row select it afterwards with SelectAssociateItem or
        ' SelectProfessionals.
        gvAssociateParties.CurrentItem = Nothing
        gvAssociateParties.CurrentColumn = gvAssociateParties.Columns.Item(0)
        gvAssociateParties.CurrentColumn = Nothing
        gvAssociateParties.SelectedItem = Nothing

    End Sub

    ''' <summary>
    ''' Change and Delete for types are shown only when the focused type has a non-empty CODE and
    ''' ATAllow is not collapsed. With no focused row the buttons keep their state.
    ''' </summary>
    Private Sub lstAssociateTypes_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstAssociateTypes.MouseDown
        If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) = True Then
            ATChange.IsVisible = False
            ATDelete.IsVisible = False
        Else
            If ATAllow.Visibility = Windows.Visibility.Collapsed Then
                ATChange.IsVisible = False
                ATDelete.IsVisible = False
            Else
                ATChange.IsVisible = True
                ATDelete.IsVisible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' A double-click on a type row opens the type editor only when ATAllow is visible and the
    ''' focused type has a non-empty CODE.
    ''' </summary>
    Private Sub dxgView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles dxgView.RowDoubleClick
        If ATAllow.Visibility = Windows.Visibility.Visible Then
            If lstAssociateTypes.GetFocusedRowCellValue("CODE") Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString) = True Then Exit Sub
            OnEditAssociateType()
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Escape marks the dialog cancelled and returns False, leaving oAssociateType and
    ''' oAssociateCode as they are. This differs from the Close button, which clears them.
    ''' </summary>
    Private Sub CaseAssociatesAddProfessional_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then
            Cancelled = True
            DialogResult = False
            Me.Close()
        End If
    End Sub

    Private Sub bMergeAssociateCase_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bMergeAssociateCase.ItemClick
        Try
            'get the select rows
            Dim nRowHandle As Integer() = gvAssociateParties.GetSelectedRowHandles
            Dim ResponseList As New List(Of String)
            ResponseList.Add(KHSkin.GetResourceString("OkButton"))
            ResponseList.Add(KHSkin.GetResourceString("CancelButton"))
            Dim Result = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("MergeCase", gvAssociateParties.GetCellValue(nRowHandle(0), "NAMECODE").ToString.Trim, gvAssociateParties.GetCellValue(nRowHandle(1), "NAMECODE").ToString.Trim, Globals.CaseLabel, Globals.AssociateLabel), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, ResponseList, Nothing, 1)
            If Result = 1 Then

                Dim MergeAssociates() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@NAMECODE", gvAssociateParties.GetCellValue(nRowHandle(0), "NAMECODE").ToString.Trim),
                                                                       New OleDbParameter("@NEWNAMECODE", gvAssociateParties.GetCellValue(nRowHandle(1), "NAMECODE").ToString.Trim),
                                                                       New OleDbParameter("@NEWCONTYPE", gvAssociateParties.GetCellValue(nRowHandle(1), "TYPECODE").ToString.Trim)}
                Dim dtProfessionals As DataTable = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("MergeCaseAssociates"), MergeAssociates, True)
                CaseAssociatesShared.LoadAddProfessionalGridFull(Me.lstAssociateTypes, Me.gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, "N")
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens MergeCaseAssociate for the focused row's NAMECODE and TYPECODE. The full grid reloads
    ''' only when that window returns True.
    ''' </summary>
    Private Sub bMergeAssociateCaseWith_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bMergeAssociateCaseWith.ItemClick
        Try
            Dim _MergeCaseAssociate As New MergeCaseAssociate(gvAssociateParties.GetFocusedRowCellValue("NAMECODE").ToString(), gvAssociateParties.GetFocusedRowCellValue("TYPECODE").ToString(), "", Nothing, "")
            Dim blnResult As Boolean? = _MergeCaseAssociate.ShowDialog()

            If blnResult = True Then
                CaseAssociatesShared.LoadAddProfessionalGridFull(Me.lstAssociateTypes, Me.gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, "N")
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the associate toolbar from the selection count. With one row: insert, change and delete
    ''' are on, pairwise merge is off, and merge-with is on only when FetchMergeCaseAssociates
    ''' returns rows for that NAMECODE and TYPECODE with an empty case code. With two rows: only
    ''' insert and pairwise merge, e.g. A/LAW with B/LAW enables the merge, while A/LAW with A/LAW,
    ''' or A/LAW with B/TAX, does not. Any other count leaves only insert on.
    ''' </summary>
    Private Sub dxgProfessionalAssociate_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gvAssociateParties.MouseDown

        If gvAssociateParties.SelectedItems.Count = 1 Then
            bInsert.IsEnabled = True
            bChange.IsEnabled = True
            bDelete.IsEnabled = True
            bMergeAssociateCase.IsEnabled = False
            Dim MergeCaseAssociate() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@CASECODE", ""),
                                                                       New OleDbParameter("@NAMECODE", gvAssociateParties.GetFocusedRowCellValue("NAMECODE").ToString),
                                                                       New OleDbParameter("@CONTYPE", gvAssociateParties.GetFocusedRowCellValue("TYPECODE").ToString)
                                                                        }
            Dim dtMergeCaseAssociate As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchMergeCaseAssociates"), MergeCaseAssociate)

            If dtMergeCaseAssociate.Rows.Count > 0 Then
                bMergeAssociateCaseWith.IsEnabled = True
            Else
                bMergeAssociateCaseWith.IsEnabled = False
            End If

        ElseIf gvAssociateParties.SelectedItems.Count = 2 Then
            Dim nRowHandle As Integer() = gvAssociateParties.GetSelectedRowHandles
            'compare Titlecodes of the selelcted records
            If gvAssociateParties.GetCellValue(nRowHandle(0), "NAMECODE").ToString.Trim = gvAssociateParties.GetCellValue(nRowHandle(1), "NAMECODE").ToString.Trim Then
                bMergeAssociateCase.IsEnabled = False
            ElseIf Not gvAssociateParties.GetCellValue(nRowHandle(0), "TYPECODE").ToString.Trim = gvAssociateParties.GetCellValue(nRowHandle(1), "TYPECODE").ToString.Trim Then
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
    ''' Rebinds the type list from CaseAssociateFetchLoadData. The SelectedItemChanged handler is
    ''' detached during the rebind so the new ItemsSource does not trigger a grid reload; callers
    ''' run NewAssociateTypeSelection themselves once they have chosen a row. A failed query is
    ''' logged.
    ''' </summary>
    Public Function LoadAssociateTypes()
        Try
            RemoveHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
        Catch
        End Try
        Try
            Dim _dt As DataTable
            BusyOrNot.SetBusy()
            _dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CaseAssociateFetchLoadData"))
            lstAssociateTypes.ItemsSource = _dt

        Catch ex As Exception
            Application.LogHandledError(ex)
            Return False
        End Try
        Try
            AddHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
        Catch
        End Try
        Return False
    End Function

#Region "Enabling of header clicking to sort"

    ''' <summary>
    ''' Opens CaseAssociateWindow for a new associate, preset to the focused type when there is one;
    ''' the shared CACommon.dtCaseAssociateContactsPro is cleared first. On OK the type and code are
    ''' read from the window's controls, each in its own Try so that an unreadable control leaves
    ''' the value empty. The type list and grid then reload, and the new row is selected when a code
    ''' was read.
    ''' </summary>
    Private Sub AddCaseAssociate()
        If Not IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
            oAssociateType = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim
        End If


        CACommon.dtCaseAssociateContactsPro = Nothing
        Dim oCAPro As New CaseAssociateWindow(False)
        If oAssociateType <> "" Then
            oCAPro.msCmbType = oAssociateType
        End If
        oCAPro.Owner = Window.GetWindow(Me)
        oCAPro.ShowDialog()
        If oCAPro.DialogResult = True Then
            Dim initialAssociateType As String = String.Empty
            Dim initialCode As String = String.Empty
            Try
                initialAssociateType = oCAPro.cmbType.EditValue
            Catch
            End Try
            Try
                initialCode = oCAPro.txtCode.Text
            Catch
            End Try
            LoadAssociateTypes()
            ' Both inner branches reload the grid; only a known code adds SelectAssociateItem.
            ' That call must come after the reload because it searches the visible rows.
            If String.IsNullOrEmpty(initialAssociateType) Then
                NewAssociateTypeSelection()
            Else
                SelectAssociateType(initialAssociateType, initialCode)
                If String.IsNullOrEmpty(initialCode) Then
                    NewAssociateTypeSelection()
                Else
                    NewAssociateTypeSelection()
                    SelectAssociateItem(initialCode)
                End If
            End If
        End If
        oCAPro = Nothing
    End Sub

    ''' <summary>
    ''' Finds the first visible non-group row whose CODE equals nCode and makes it the only selected
    ''' and focused row. An empty grid, no match, or any error leaves the selection as it was.
    ''' </summary>
    Private Sub SelectAssociateItem(ByVal nCode As String)
        Try
            If gvAssociateParties.ItemsSource Is Nothing Then Exit Sub
            If gvAssociateParties.VisibleRowCount = 0 Then
                Exit Sub
            End If
            Dim x As Integer = 0
            Dim bFoundName As Boolean = False
            Dim nHandle As Integer = 0
            For x = 0 To gvAssociateParties.VisibleRowCount - 1
                ' The comparison is an exact match with no trimming, and x is a visible row index
                ' turned into the row handle nHandle.
                nHandle = gvAssociateParties.GetRowHandleByVisibleIndex(x)
                If Not gvAssociateParties.IsGroupRowHandle(nHandle) AndAlso gvAssociateParties.GetCellValue(nHandle, "CODE") = nCode Then
                    bFoundName = True
                    Exit For
                End If
            Next

            If bFoundName = True Then
                Do Until gvAssociateParties.SelectedItems.Count <= 0
                    gvAssociateParties.SelectedItems.Remove(gvAssociateParties.SelectedItems.Item(0))
                Loop
                gvAssociateParties.SelectItem(nHandle)
                gvAssociateParties.View.Focus()
                gvAssociateParties.View.FocusedRowHandle = nHandle
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' msMustIncludeContact is set first, even when no row matches. The cell is trimmed, while
    ''' nCode is trimmed and upper-cased, so a match needs the stored code in upper case: "law "
    ''' finds "LAW", but a stored "Law" is never found. The SelectedItemChanged handler is detached
    ''' while the selection moves, so no grid reload happens here; callers call
    ''' NewAssociateTypeSelection next.
    ''' </summary>
    Private Sub SelectAssociateType(ByVal nCode As String, ByVal sMustIncludeContact As String)
        Try
            msMustIncludeContact = sMustIncludeContact
            If lstAssociateTypes.ItemsSource Is Nothing Then Exit Sub
            If lstAssociateTypes.VisibleRowCount = 0 Then
                Exit Sub
            End If
            Dim x As Integer = 0
            Dim bFoundName As Boolean = False
            Dim nHandle As Integer = 0
            For x = 0 To lstAssociateTypes.VisibleRowCount - 1
                nHandle = lstAssociateTypes.GetRowHandleByVisibleIndex(x)
                If Not lstAssociateTypes.IsGroupRowHandle(nHandle) AndAlso Convert.ToString(lstAssociateTypes.GetCellValue(nHandle, "CODE")).Trim = nCode.Trim.ToUpper Then
                    bFoundName = True
                    Exit For
                End If
            Next

            If bFoundName = True Then
                Try
                    RemoveHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
                Catch
                End Try
                Do Until lstAssociateTypes.SelectedItems.Count <= 0
                    lstAssociateTypes.SelectedItems.Remove(lstAssociateTypes.SelectedItems.Item(0))
                Loop
                lstAssociateTypes.SelectItem(nHandle)
                lstAssociateTypes.Focus()
                lstAssociateTypes.View.FocusedRowHandle = nHandle
                Try
                    AddHandler lstAssociateTypes.SelectedItemChanged, AddressOf lstAssociateTypes_SelectedItemChanged
                Catch
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens CaseAssociateWindow in mode 1 for the focused associate's CODE, preset to its TYPECODE
    ''' when that is not empty; with no selected row it does nothing. The type code and the row's
    ''' NAMECODE are read before the reloads, because LoadAssociateTypes and
    ''' NewAssociateTypeSelection replace the rows. Afterwards the same type is reselected and
    ''' SelectProfessionals refocuses the edited professional by trimmed NAMECODE.
    ''' </summary>
    Private Sub OnEditCaseAssociate()

        Dim nEnum As Integer = 1
        CACommon.dtCaseAssociateContactsPro = Nothing
        Dim nRowHandle = gvAssociateParties.GetSelectedRowHandles()

        If nRowHandle.Count = 0 Then Exit Sub
        Dim AssociasteType = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString
        Dim selectedcaseassociateCode = CType(gvAssociateParties.GetRow(gvAssociateParties.View.FocusedRowHandle), DataRowView)("CODE").ToString

        Dim oCaseAssociateItem As New CaseAssociateWindow(nEnum, selectedcaseassociateCode)
        If Not String.IsNullOrEmpty(gvAssociateParties.GetFocusedRowCellValue("TYPECODE").ToString) = True Then
            oCaseAssociateItem.msCmbType = gvAssociateParties.GetFocusedRowCellValue("TYPECODE").ToString
        End If
        oCaseAssociateItem.Owner = Window.GetWindow(Me)
        oCaseAssociateItem.ShowDialog()
        If oCaseAssociateItem.DialogResult = True Then
            Dim sNameCode As String = CType(gvAssociateParties.GetRow(gvAssociateParties.View.FocusedRowHandle), DataRowView)("NAMECODE").ToString

            Dim sPrevIousSubType As Object = lstAssociateTypes.GetFocusedRowCellValue("CODE")
            LoadAssociateTypes()
            SelectAssociateType(AssociasteType, String.Empty)
            NewAssociateTypeSelection()

            SelectProfessionals(sNameCode.Trim)
        End If
    End Sub

    ''' <summary>
    ''' Edits the focused type in CaseAssociateTypeWindow mode 1. After OK the list reloads and is
    ''' reselected by the trimmed code the type had before editing, while oAssociateType takes the
    ''' value the window returns.
    ''' </summary>
    Private Sub OnEditAssociateType()
        If IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
            Dim ResponseList As New List(Of String)
            ResponseList.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectRecord"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, ResponseList, Nothing, 1)
            Exit Sub
        End If

        Dim sSubType As String = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString

        Dim _AT As New CaseAssociateTypeWindow(1, sSubType)
        _AT.Owner = Window.GetWindow(Me)
        _AT.ShowDialog()

        If _AT.DialogResult = True Then
            oAssociateType = _AT.oAssociateType
            LoadAssociateTypes()
            SelectAssociateType(sSubType.Trim, String.Empty)
            NewAssociateTypeSelection()
        End If
        _AT = Nothing
        sSubType = Nothing

    End Sub
    ''' <summary>
    ''' Links the focused associate row to the case with the row's own TYPECODE.
    ''' CheckCaseAssociateIsLinked runs first. An output of 1 shows the AssociateAlreadyExist
    ''' prompt: the first button still inserts, and the second sets MultiAddStatus to 2 and skips.
    ''' The row comes from dxgTaskView's focused handle, so the focused row is the one saved even
    ''' when several are selected.
    ''' </summary>
    Public Sub SaveOnCaseContact()
        If eMatterExists = MatterStatus.MatterDoesNotExist Then
            DialogResult = True
            Me.Close()
            Exit Sub
        End If
        If gvAssociateParties.GetSelectedRowHandles.Count = 0 Then Return
        Dim dtv As DataRowView = CType(gvAssociateParties.GetRow(Me.dxgTaskView.FocusedRowHandle), DataRowView)
        ' IIf evaluates both arguments, so the main window's current matter is read even when a
        ' case code was passed. The result replaces an empty or Nothing _CaseCode, both for this
        ' save and for later ones.
        _CaseCode = IIf(_CaseCode = "" Or _CaseCode Is Nothing, Globals.oMainWindow.moCurrentMatter.MatterCode, _CaseCode)
        Dim CaseExist = New OleDbParameter("@Result", 0)
        Dim MergeCaseAssociate() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@CASECODE", _CaseCode),
                                                                       New OleDbParameter("@TYPECODE", dtv("TYPECODE").ToString),
                                                                       New OleDbParameter("@NAMECODE", dtv("CODE").ToString),
                                                                        CaseExist}
        CaseExist.Direction = ParameterDirection.Output
        CaseExist.Size = 255
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CheckCaseAssociateIsLinked"), MergeCaseAssociate, True)
        Dim InsertAssociateData As Integer = 0
        If CaseExist.Value = 1 Then
            Dim ResponseList As New List(Of String)
            ResponseList.Add(KHSkin.GetResourceString("OkButton"))
            ResponseList.Add(KHSkin.GetResourceString("CancelButton"))
            Select Case ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AssociateAlreadyExist", dtv("TYPECODE").ToString, Globals.CaseLabel, Globals.AssociateLabel), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, ResponseList, Nothing, 1)
                Case 1
                    InsertAssociateData = 1
                Case 2
                    Me.MultiAddStatus = 2
            End Select
        Else
            InsertAssociateData = 1
        End If
        If InsertAssociateData = 1 Then

            ' A Nothing return from FillDataSetStayConnected leads to a second call with the
            ' connection number reset to "0". Example: ForceNewConnum 4 sends "4"; on Nothing it
            ' becomes 0 and "0" is sent. MultiAddStatus becomes 1 whatever the retry returns.
            Dim oParam1 As Object = DBCode.FillDataSetStayConnected("InsertCaseContactForProfessional", {_CaseCode, dtv("TYPECODE").ToString, dtv("CODE").ToString, ForceNewConnum.ToString, "0"})
            If oParam1 Is Nothing = True Then
                ForceNewConnum = 0
                DBCode.FillDataSetStayConnected("InsertCaseContactForProfessional", {_CaseCode, dtv("TYPECODE").ToString, dtv("CODE").ToString, ForceNewConnum.ToString, "0"})
            End If
            ForceNewConnum = 0
            Me.MultiAddStatus = 1
        End If
        ' CODE is written back even when the user declined the duplicate link.
        Me.oAssociateCode = dtv("CODE").ToString
    End Sub

    ''' <summary>
    ''' Links the focused associate with oAssociateType, which the callers set from
    ''' AddCaseAssociateWindow just before. MultiAddStatus is reset to 0 first, so a caller sees 1
    ''' after an insert, 2 after a declined duplicate, and 0 when no row is selected or the prompt
    ''' returns another value.
    ''' </summary>
    Public Sub Saveoncase()
        If eMatterExists = MatterStatus.MatterDoesNotExist Then
            DialogResult = True
            Me.Close()
            Exit Sub
        End If
        Me.MultiAddStatus = 0
        If gvAssociateParties.GetSelectedRowHandles.Count = 0 Then Exit Sub
        Dim dtv As DataRowView = CType(gvAssociateParties.GetRow(Me.dxgTaskView.FocusedRowHandle), DataRowView)
        Dim CaseExist = New OleDbParameter("@Result", 0)
        ' @CASECODE falls back to the current matter when _CaseCode is empty. Unlike
        ' SaveOnCaseContact, this does not change _CaseCode itself.
        Dim MergeCaseAssociate() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@CASECODE", (If(_CaseCode = "", Globals.oMainWindow.moCurrentMatter.MatterCode, _CaseCode))),
                                                                       New OleDbParameter("@CONTYPE", oAssociateType),
                                                                       New OleDbParameter("@NAMECODE", dtv("CODE").ToString),
                                                                       New OleDbParameter("@FORCECONNUM", 0),
                                                                       CaseExist}
        ' The first execution carries @Result as an integer output preset to 1, and its value
        ' after the call decides whether the AssociateAlreadyExist prompt appears.
        CaseExist.Direction = ParameterDirection.Output
        CaseExist.OleDbType = OleDbType.Integer
        CaseExist.Value = 1
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertCaseContactForProfessional"), MergeCaseAssociate, True)
        Dim InsertAssociateData As Integer = 0
        If CaseExist.Value = 1 Then
            Dim ResponseList As New List(Of String)
            ResponseList.Add(KHSkin.GetResourceString("OkButton"))
            ResponseList.Add(KHSkin.GetResourceString("CancelButton"))
            Select Case ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AssociateAlreadyExist", oAssociateType, Globals.CaseLabel, Globals.AssociateLabel), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, ResponseList, Nothing, 1)
                Case 1
                    InsertAssociateData = 1
                Case 2
                    Me.MultiAddStatus = 2
            End Select
        Else
            InsertAssociateData = 1
        End If
        ' When the link is accepted, the same statement runs a second time with only the four
        ' input parameters, and MultiAddStatus becomes 1.
        If InsertAssociateData = 1 Then
            Dim MergeCaseAssociate2() As OleDbParameter = New OleDbParameter() {New OleDbParameter("@CASECODE", (If(_CaseCode = "", Globals.oMainWindow.moCurrentMatter.MatterCode, _CaseCode))),
                                                                       New OleDbParameter("@CONTYPE", oAssociateType),
                                                                       New OleDbParameter("@NAMECODE", dtv("CODE").ToString),
                                                                       New OleDbParameter("@FORCECONNUM", 0)
                                                                       }

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertCaseContactForProfessional"), MergeCaseAssociate2, True)
            Me.MultiAddStatus = 1
        End If

    End Sub

    ''' <summary>
    ''' Deletes the focused associate by CODE and TYPECODE after confirmation; the statement's
    ''' output must be 1, or CannotDelete is shown. With nothing selected, a warning is shown
    ''' instead. The grid reloads with the must-include contact cleared, even when the user cancels.
    ''' </summary>
    Private Sub DeleteProfessional()
        Try
            If gvAssociateParties.GetSelectedRowHandles.Count = 0 Then
                Dim ResponseList1 As New List(Of String)
                ResponseList1.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectRecord"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, ResponseList1, Nothing, 1)


                Exit Sub
            End If
            Dim dtv As DataRowView = CType(gvAssociateParties.GetRow(Me.dxgTaskView.FocusedRowHandle), DataRowView)
            Dim sCode As String = dtv("CODE").ToString
            Dim sSubType As String = dtv("TYPECODE").ToString


            Dim ResponseList As New List(Of String)
            ResponseList.Add(KHSkin.GetResourceString("OkButton"))
            ResponseList.Add(KHSkin.GetResourceString("CancelButton"))
            Dim Result = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DeleteConfirm", sCode), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Question, ResponseList, Nothing, 1)
            If Result = 1 Then
                Try
                    Dim Default_x = 0
                    Dim Result1 = New OleDbParameter("@Result", Default_x)
                    Dim Delete_Contacttype() = {New OleDbParameter("@Code", sCode), New OleDbParameter("@Type", sSubType), Result1}
                    Result1.Direction = ParameterDirection.Output
                    Result1.Size = 255
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteProfessional"), Delete_Contacttype, True)
                    If Integer.Parse(Result1.Value.ToString()) <> 1 Then
                        Dim ResponseList1 As New List(Of String)
                        ResponseList1.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotDelete"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, ResponseList1, Nothing, 1)


                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
            Me.msMustIncludeContact = String.Empty
            CaseAssociatesShared.LoadAddProfessionalGrid(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, "N", msMustIncludeContact)


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Finds the first row of dtLoadgvAssociateParties whose trimmed NAMECODE equals nFieldName
    ''' exactly, skipping DBNull values, and selects and focuses it. The DataTable index x is passed
    ''' as the grid row handle, so row 5 of the table becomes handle 5. nFieldName is not trimmed
    ''' here; OnEditCaseAssociate trims it before the call.
    ''' </summary>
    Public Sub SelectProfessionals(ByVal nFieldName As String)

        Dim dt = dtLoadgvAssociateParties
        If dt Is Nothing = True Then Exit Sub
        If dt.Rows Is Nothing = True Then Exit Sub
        If dt.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim x As Integer = 0
        Dim bFoundName As Boolean = False
        For x = 0 To dt.Rows.Count - 1
            Dim dr As DataRow = dt.Rows(x)
            If IsDBNull(dr("NAMECODE")) = False Then
                If dr("NAMECODE").ToString.Trim = nFieldName Then
                    bFoundName = True
                    Exit For
                End If
            End If
        Next

        If bFoundName = True Then
            Do Until gvAssociateParties.SelectedItems.Count <= 0
                gvAssociateParties.SelectedItems.Remove(gvAssociateParties.SelectedItems.Item(0))
            Loop
            gvAssociateParties.SelectItem(x)
            gvAssociateParties.View.Focus()
            gvAssociateParties.View.FocusedRowHandle = x
        End If
    End Sub


#End Region

#Region "searching"

    ''' <summary>
    ''' Reloads the grid for the focused type with the must-include contact cleared. Errors are
    ''' logged.
    ''' </summary>
    Private Sub SearchAll()
        Try
            Me.msMustIncludeContact = String.Empty
            CaseAssociatesShared.LoadAddProfessionalGrid(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, "N", msMustIncludeContact)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region


#Region "Handling sorting by header click"

    ''' <summary>
    ''' Cycles the sort on one field through ascending, descending and none, and drops any sort on
    ''' other fields. Only the first sort entry is compared. Example with NAME: unsorted or sorted
    ''' on CODE gives NAME ascending; NAME ascending gives descending; NAME descending clears all
    ''' sorting. ItemsSource is detached before the sort list changes, and the grid reloads
    ''' afterwards with the must-include contact cleared.
    ''' </summary>
    Private Sub ToggleSortField(ByVal sFieldname As String)

        '0 = ascending, 1 = descending
        Dim bIsDesc As Boolean = False
        Dim bWasDesc As Boolean = False
        gvAssociateParties.ItemsSource = Nothing
        If gvAssociateParties.SortInfo.Count > 0 Then
            Dim tmpSortInfo As GridSortInfo = gvAssociateParties.SortInfo(0)
            If tmpSortInfo.FieldName = sFieldname Then
                If tmpSortInfo.SortOrder() = ListSortDirection.Ascending Then
                    bIsDesc = True
                Else
                    bWasDesc = True
                End If
            End If
        End If

        Do While gvAssociateParties.SortInfo.Count > 0
            gvAssociateParties.SortInfo.RemoveAt(0)
        Loop

        If bIsDesc = True Then
            gvAssociateParties.SortInfo.Add(New GridSortInfo(sFieldname, ListSortDirection.Descending))
        ElseIf bWasDesc = False Then
            gvAssociateParties.SortInfo.Add(New GridSortInfo(sFieldname, ListSortDirection.Ascending))
        End If
        msMustIncludeContact = String.Empty
        CaseAssociatesShared.LoadAddProfessionalGrid(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, "N", msMustIncludeContact)

    End Sub

    Private WithEvents dtSortField As DispatcherTimer 'the timer used to control when the grid is ready to refresh
    Private mdSortMouseDown As DateTime
    ''' <summary>
    ''' Runs once per SetSort: the timer is stopped and discarded, and the field name is read from
    ''' its Tag. The sort is applied only if the left button is up at that moment; if the button is
    ''' still pressed when the tick arrives, nothing changes.
    ''' </summary>
    Private Sub dtSortField_Tick(sender As Object, e As EventArgs) Handles dtSortField.Tick
        Dim sField As String = String.Empty
        If dtSortField IsNot Nothing Then
            dtSortField.Stop()
        End If
        Try
            sField = CStr(dtSortField.Tag)
        Catch
        End Try
        dtSortField = Nothing

        If Mouse.LeftButton <> Input.MouseButtonState.Pressed Then
            If String.IsNullOrEmpty(sField) = False Then
                ToggleSortField(sField)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts a new 500 ms DispatcherTimer with the field name in its Tag and stops any earlier
    ''' one. A second header click within that time replaces the first, so only the last field
    ''' clicked is sorted.
    ''' </summary>
    Private Sub SetSort(ByVal sField As String)
        If dtSortField IsNot Nothing Then
            dtSortField.Stop()
        End If
        dtSortField = New DispatcherTimer
        dtSortField.Interval = TimeSpan.FromMilliseconds(500)
        dtSortField.Tag = sField
        dtSortField.Start()
    End Sub

    ''' <summary>
    ''' Each header handler marks the mouse event handled so that it routes no further, then passes
    ''' its column's field name to SetSort.
    ''' </summary>
    Private Sub gcCode_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("CODE")
    End Sub

    Private Sub gcNAMECOMP_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("NAMECOMP")
    End Sub

    Private Sub gcADDRESS_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("ADDRESS")
    End Sub

    Private Sub gcPHONENO_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("PHONENO")
    End Sub

    Private Sub gcCATEGORY_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("CATEGORY")
    End Sub

    Private Sub gcTYPE_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("TYPE")
    End Sub
    Private Sub gcNOTES_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("NOTES")
    End Sub
    Private Sub gcNAME_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("NAME")
    End Sub
    Private Sub gcCompany_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("COMPANY")
    End Sub
    Private Sub gcCONTACTNO_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("CONTACTNO")
    End Sub
    Private Sub gcNAMECODE_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("NAMECODE")
    End Sub
    Private Sub gcTYPECODE_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("TYPECODE")
    End Sub
    Private Sub gcSEARCHCODE_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("SEARCHCODE")
    End Sub
    Private Sub gcEMAIL_Sort(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        SetSort("EMAIL")
    End Sub
#End Region

#Region "grid scroll controls"

    ' handle the grid view's scroll area scroll
    Private Sub oScroll_ScrollChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs) Handles oScroll.ScrollChanged
        ' Stops the timer whenever the user scrolls.
        If Me.dtScrollCheck IsNot Nothing Then
            Me.dtScrollCheck.Stop()
            Me.dtScrollCheck = Nothing
        End If
        ' A new 250 ms WinForms timer is created on every scroll change, so dtScrollCheck_Tick
        ' runs only after scrolling has paused for that long.
        Me.dtScrollCheck = New System.Windows.Forms.Timer
        Me.dtScrollCheck.Interval = 250
        Me.dtScrollCheck.Start()
    End Sub
    ''' <summary>
    ''' Acts only when the grid holds exactly mnMaxGrid rows. It counts rows of 40 pixels from
    ''' TopRowIndex over the actual height less 39. Example: a height of 439 gives 400; with
    ''' TopRowIndex 90 and mnMaxGrid 100 the loop runs ten times to index 100, both tests pass, and
    ''' the full list loads.
    ''' </summary>
    Private Sub dtScrollCheck_Tick(sender As Object, e As EventArgs) Handles dtScrollCheck.Tick
        ' Make sure the timer is stopped.
        If Me.dtScrollCheck IsNot Nothing Then
            Me.dtScrollCheck.Stop()
            Me.dtScrollCheck = Nothing
        End If
        Dim dtMatters As DataTable = Nothing
        dtMatters = TryCast(gvAssociateParties.ItemsSource, DataTable)
        If dtMatters IsNot Nothing AndAlso dtMatters.Rows IsNot Nothing AndAlso dtMatters.Rows.Count = CaseAssociatesShared.mnMaxGrid Then
            Dim nFocussedTempRowIndex As Integer = dxgTaskView.TopRowIndex
            Dim nFocussedRowIndex As Integer = nFocussedTempRowIndex
            Dim nTempTotalHeight As Integer = 0
            Dim nGridHeight As Integer = Int(gvAssociateParties.ActualHeight) - 39
            While (nTempTotalHeight < nGridHeight) And (nFocussedTempRowIndex < CaseAssociatesShared.mnMaxGrid)
                nTempTotalHeight = nTempTotalHeight + 40
                nFocussedTempRowIndex = nFocussedTempRowIndex + 1
            End While
            If (nFocussedTempRowIndex >= CaseAssociatesShared.mnMaxGrid - 1) AndAlso (nTempTotalHeight >= nGridHeight) Then
                ' The selected handles, focused handle and top row index are captured before
                ' LoadAddProfessionalGridFull and reapplied after FWDoEvents. The handles are
                ' reused as numbers, so they point to whichever rows hold those positions after
                ' the reload.
                Dim nrowhandle As Integer() = gvAssociateParties.GetSelectedRowHandles
                Dim nTempRowHandle As Integer = gvAssociateParties.View.FocusedRowHandle
                CaseAssociatesShared.LoadAddProfessionalGridFull(lstAssociateTypes, gvAssociateParties, gvAssociateParties_Search, dtLoadgvAssociateParties, "N")
                FWDoEvents()
                gvAssociateParties.UnselectAll()
                For Each idx As Integer In nrowhandle
                    gvAssociateParties.SelectItem(idx)
                Next
                gvAssociateParties.View.FocusedRowHandle = nTempRowHandle
                dxgTaskView.TopRowIndex = nFocussedRowIndex
            End If
        End If
    End Sub
#End Region


    ''' <summary>
    ''' Looks up the report ID for "Case Associates By Matter", using 0 when none comes back, and
    ''' opens DynamicParameter with the same matter at both ends of the range. Example: case code
    ''' ABC gives "FromMatter;ABC;ToMatter;ABC". An empty case code uses the current matter instead.
    ''' </summary>
    Private Sub barButtonItem9_ItemClick(ByVal sender As Object, ByVal e As ItemClickEventArgs) Handles barButtonItem9.ItemClick
        Try
            BusyOrNot.SetBusy()
            Dim GetReportName() = {New OleDbParameter("@reportname", "Case Associates By Matter")}
            Dim nReportID As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), GetReportName, True)

            Dim dp As Window = New obdanor.DynamicParameter(CInt(IIf(nReportID = Nothing, 0, Convert.ToInt64(nReportID))), Nothing, Nothing, Nothing, "FromMatter;" & If(Me._CaseCode = "", Globals.oMainWindow.moCurrentMatter.MatterCode, Me._CaseCode) & ";ToMatter;" & If(Me._CaseCode = "", Globals.oMainWindow.moCurrentMatter.MatterCode, Me._CaseCode), "", "", True)
            dp.Owner = Window.GetWindow(Me)
            dp.ShowDialog()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' When ATAllow is collapsed, the type toolbar disables Insert and hides Change and Delete.
    ''' lstAssociateTypes_MouseDown applies the same ATAllow rule each time a type row is clicked.
    ''' </summary>
    Private Sub oDlg_LoadComplete() Handles oDlg.LoadComplete
        If ATAllow.Visibility = Windows.Visibility.Collapsed Then
            ATInsert.IsEnabled = False
            ATDelete.IsVisible = False
            ATChange.IsVisible = False


        End If
    End Sub
End Class
