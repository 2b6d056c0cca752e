' Runs a six-step wizard that turns ticked rows of an Excel sheet into matters for one client and
' fills their fields from a column mapping. The steps on pvWizard are: choose an existing or new
' client, pick the workbook and tick rows, map sheet columns to fields, choose default settings,
' then optionally save everything as a named profile. Every step shares the client code in
' gClientCode, the mapping grid and the source preview grid. Next checks the current step before
' moving on. Finish saves a new client, then the optional profile, then creates or updates one
' matter per row and opens the case screen.
Imports System.Data.OleDb
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Grid
Imports EvlavelData
Imports hs = KHSkins
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.IO
Imports KHSkins
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.WindowsUI

''' <summary>
''' Dialog window whose XAML-named controls hold most of the wizard state; the fields below carry
''' the rest between steps.
''' </summary>
Public Class CaseImportWizard
    Implements IDialog
    ''' <summary>
    ''' Mapping of sheet columns to target fields, one row per mapping. After BuildDataTable it has
    ''' the columns ExcelColumn, Table, Field, AssociateType, AssociateNo, Code and Type. It is
    ''' replaced by the destination grid's table whenever that grid has rows.
    ''' </summary>
    Dim dtImportFormat As DataTable = New DataTable
    Dim dtTables As DataTable = New DataTable
    ''' <summary>
    ''' Fixed lists of matter and case associate fields. Type is "Text/&lt;max length&gt;",
    ''' "Numeric" or "Date", and the validators split it on "/". For example, "Text/12" gives the
    ''' type Text and a limit of 12.
    ''' </summary>
    Dim dtMatterField As DataTable = New DataTable
    Dim dtCaseAssociateField As DataTable = New DataTable
    ''' <summary>
    ''' Filled from the load query's thirteenth table. It stays an empty table with no columns when
    ''' that table has no rows.
    ''' </summary>
    Dim dtUserDefinedField As DataTable = New DataTable
    Dim dtAssociateType As DataTable = New DataTable
    ''' <summary>
    ''' Set by SelectClientCode. Read by profile saving and listing, matter creation, field updates
    ''' and record validation, so it must be set before any of them runs.
    ''' </summary>
    Dim gClientCode As String = String.Empty
    ''' <summary>
    ''' Default first step from a loaded profile. It is kept here because the first-step list is
    ''' only rebuilt after the case plan changes, and cmbCasePlan_SelectedIndexChanged applies this
    ''' value then.
    ''' </summary>
    Dim FirstAction As String = String.Empty
    ''' <summary>
    ''' "Y" when the load query reports automatic client numbering. In that case the client code box
    ''' is disabled and filled from LoadClientCode, and a duplicate code on save offers to fetch the
    ''' next one.
    ''' </summary>
    Dim IsAutoNumberClient As Char = "N"c
    ''' <summary>
    ''' Holds a message when the loaded profile's file colour is marked retired. MoveNext shows it
    ''' on entering the defaults step.
    ''' </summary>
    Dim _Retired As String = ""
    Dim BillingMatter As String = "OldMatter"
    ''' <summary>
    ''' Fee earner code returned by the most recent CreateMatter call. A non-empty value triggers
    ''' one information message after the import loop.
    ''' </summary>
    Dim _AssignedFECode As String = ""
    ''' <summary>
    ''' Excel column named in the profile-load error message. ValidateExcelDataProfileLoading sets
    ''' it on a conversion failure.
    ''' </summary>
    Private ErrorColumn As String = String.Empty

    ''' <summary>
    ''' Next and Previous only move between steps; all checking happens in MoveNext through
    ''' ValidateFields.
    ''' </summary>
    Private Sub btnNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        MoveNext()
    End Sub

    Private Sub btnFinish_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' The button is disabled while the import runs so a second click cannot start a second
        ' import. It is enabled again afterwards, even when ImportCase stopped early.
        btnFinish.IsEnabled = False
        BusyOrNot.SetBusy()
        Me.ImportCase()
        btnFinish.IsEnabled = True
    End Sub

    Private Sub btnPrevious_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        MovePrevious()
    End Sub

    ''' <summary>
    ''' Moves forward one step only when ValidateFields accepts the current one. Each branch selects
    ''' the next page, enables it and sets the header. Going forward from step 0 or 1 also sets
    ''' gClientCode and reloads the profile list, because both depend on which client was chosen.
    ''' </summary>
    Private Sub MoveNext()
        If (ValidateFields() = True) Then
            lblError.Text = ""
            If pvWizard.SelectedIndex = 0 Then
                ' A new client goes to step 1 to enter contact details. An existing client skips
                ' to step 2, after the composite-billing prompt for that client.
                If rbNewClient.IsChecked Then
                    pvWizard.SelectedIndex = 1
                    pviWizardNewClient.IsEnabled = True
                    pvWizard.Header = "New Client"
                Else
                    ' The prompt must run before the page changes, while gvClientList still has
                    ' the chosen client focused.
                    CheckBillingMatter()
                    pvWizard.SelectedIndex = 2
                    pviWizardSelctSource.IsEnabled = True
                    pvWizard.Header = "Select Source"
                    ' SelectClientCode must run before FetchProfileList, which filters profiles by
                    ' gClientCode.
                    SelectClientCode()
                    FetchProfileList()
                End If
                btnPrevious.Visibility = Windows.Visibility.Visible
            ElseIf pvWizard.SelectedIndex = 1 Then
                pvWizard.SelectedIndex = 2
                pviWizardSelctSource.IsEnabled = True
                pvWizard.Header = "Select Source"
                SelectClientCode()
                FetchProfileList()
            ElseIf pvWizard.SelectedIndex = 2 Then
                pvWizard.SelectedIndex = 3
                pviWizardMapping.IsEnabled = True
                pvWizard.Header = "Mapping"
            ElseIf pvWizard.SelectedIndex = 3 Then
                pvWizard.SelectedIndex = 4
                pvWizard.Header = "Select Defaults"
                btnNext.Visibility = Windows.Visibility.Visible
                btnPrevious.Visibility = Windows.Visibility.Visible
                pviWizarSelectDefault.IsEnabled = True
                ' Shown on arrival at the defaults step, because a profile picked on the source
                ' step can set this message.
                If Not _Retired = "" Then
                    lblError.Text = _Retired
                End If
            ElseIf pvWizard.SelectedIndex = 4 Then
                pvWizard.SelectedIndex = 5
                pvWizard.Header = "Save Time"

                ' At the last step Next is swapped for Finish. MovePrevious swaps them back.
                btnNext.Visibility = Windows.Visibility.Collapsed
                btnFinish.Visibility = Windows.Visibility.Visible
                pviWizardSaveTime.IsEnabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only runs when the "CompositeBilling" system setting is off. It reads the focused client's
    ''' BillingMatter value. If that value is non-empty, the user is asked: Yes (button 1) keeps
    ''' "OldMatter" and No (button 2) sets the field to empty. An empty value skips the prompt and
    ''' leaves BillingMatter from any earlier pass.
    ''' </summary>
    Private Sub CheckBillingMatter()
        If CommonMethods.GetSystemSettingsBool("CompositeBilling", False) = False Then
            BillingMatter = gvClientList.GetFocusedRowCellValue("BillingMatter").ToString
            If BillingMatter <> String.Empty Then
                Dim MessageButtons As New List(Of String)(New String() {hs.KHSkin.GetResourceString("YesButton"), _
                                                                        hs.KHSkin.GetResourceString("NoButton")})
                Select Case Globals.ShowMessage(Window.GetWindow(Me), _
                                      ResCode.GetResourceString("CompBillingMsg", BillingMatter), _
                                      ResCode.GetResourceString("CompBillingHeader"), _
                                      hs.IconType.Question, _
                                      MessageButtons, _
                                      Nothing, _
                                      1)
                    Case 1
                        BillingMatter = "OldMatter"
                    Case 2
                        BillingMatter = ""
                End Select

            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves back one step, disabling the page being left so it must be reached through Next again.
    ''' From step 2 it returns to step 1 only when the new-client option is set, and to step 0
    ''' otherwise.
    ''' </summary>
    Private Sub MovePrevious()
        If pvWizard.SelectedIndex = 5 Then
            pvWizard.SelectedIndex = 4
            pvWizard.Header = "Save Defaults"
            btnFinish.Visibility = Windows.Visibility.Collapsed
            btnNext.Visibility = Windows.Visibility.Visible
            pviWizardSaveTime.IsEnabled = False
        ElseIf pvWizard.SelectedIndex = 4 Then
            pvWizard.SelectedIndex = 3
            pvWizard.Header = "Mapping"
            btnNext.Visibility = Windows.Visibility.Visible
            pviWizarSelectDefault.IsEnabled = False
        ElseIf pvWizard.SelectedIndex = 3 Then
            pvWizard.SelectedIndex = 2
            pviWizardMapping.IsEnabled = False
            pvWizard.Header = "Select Source"
        ElseIf pvWizard.SelectedIndex = 2 Then
            If rbNewClient.IsChecked Then
                pvWizard.SelectedIndex = 1
                pviWizardSelctSource.IsEnabled = False
                pvWizard.Header = "New Client"
            Else
                pvWizard.SelectedIndex = 0
                pviWizardSelctSource.IsEnabled = False
                pvWizard.Header = "Select Client"
                btnPrevious.Visibility = Windows.Visibility.Hidden
            End If
        ElseIf pvWizard.SelectedIndex = 1 Then
            pvWizard.SelectedIndex = 0
            pviWizardSelctSource.IsEnabled = False
            pvWizard.Header = "Select Client"
            btnPrevious.Visibility = Windows.Visibility.Hidden
        End If

    End Sub
    ''' <summary>
    ''' Checks only the current step and puts the message for the first failed rule in lblError. It
    ''' returns True when nothing failed. On step 2 it also has a side effect:
    ''' GetValidRowsFromExcelPreview copies the ticked rows into the source preview used by all
    ''' later steps.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        Dim Result As Boolean
        Result = True
        If pvWizard.SelectedIndex = 0 Then
            If Not (rbExistingClient.IsChecked Or rbNewClient.IsChecked) Then
                Result = False
                lblError.Text = "Select option "
            End If
            ' The client list must have rows when an existing client is chosen.
            If rbExistingClient.IsChecked AndAlso gvClientList.VisibleRowCount <= 0 Then
                Result = False
                lblError.Text = ResCode.GetResourceString("SelectClientToImport")
                lblError.Visibility = Windows.Visibility.Visible
            End If
        ElseIf pvWizard.SelectedIndex = 1 Then
            If txtClientCode.Text = String.Empty Then
                txtClientCode.Focus()
                txtClientName.Focus()
            End If
            If txtClientCode.Text = String.Empty Then
                Result = False
                lblError.Text = "Please enter client code"
            ElseIf txtClientName.Text = String.Empty Then
                Result = False
                lblError.Text = "Please enter client name"
            ElseIf cmbClientFeeEarner.EditValue Is Nothing Then
                Result = False
                lblError.Text = "Please enter fee earner"
            End If
        ElseIf pvWizard.SelectedIndex = 2 Then
            ' A selected file is not enough here; at least one preview row must be ticked, or the
            ' step fails with the "valid rows" message.
            If txtFileName.Text = String.Empty Then
                Result = False
                lblError.Text = "Select excel file to import"
            Else
                Result = GetValidRowsFromExcelPreview()
                If Result = False Then
                    lblError.Text = "Select valid rows to import"
                End If

            End If
        ElseIf pvWizard.SelectedIndex = 3 Then
            ' The mapping step needs a description formula such as "A+B" and at least one mapping
            ' row in the destination grid.
            If txtMatterDescriptionFormula.Text = String.Empty Then
                lblError.Text = "Plese enter valid matter description formula"
                Result = False
            ElseIf dxgDestination.VisibleRowCount < 1 Then
                lblError.Text = "Invalid excel file mapping"
                Result = False
            End If
        ElseIf pvWizard.SelectedIndex = 4 Then

            If cmbFeeEarner.EditValue Is Nothing Then
                Result = False
                lblError.Text = "Please select Fee earner"
            ElseIf cmbPartner.EditValue Is Nothing Then
                Result = False
                lblError.Text = "Please select partner"
            ElseIf cmbDepartment.EditValue Is Nothing Then
                Result = False
                lblError.Text = "Please select department"
            ElseIf cmbWorkType.EditValue Is Nothing Then
                Result = False
                lblError.Text = "Please select work type"
            ElseIf cmbCasePlan.EditValue Is Nothing Then
                Result = False
                lblError.Text = "Please select case plan"
            ElseIf cmbFirstStep.EditValue IsNot Nothing Then
                If cmbFirstStep.EditValue.Equals("") = False Then
                    If cmbHandleFirstStep.EditValue Is Nothing Then
                        Result = False
                        lblError.Text = "Please select handler for first step"
                    End If
                End If
            End If
        ElseIf pvWizard.SelectedIndex = 5 Then
            ' The profile name is only needed when the profile is to be saved.
            If chkSaveProfile.IsChecked AndAlso txtProfileName.Text = String.Empty Then
                Result = False
                lblError.Text = "Please enter profile name"
            End If

        End If
        Return Result
    End Function
    ''' <summary>
    ''' The IDialog members below are left empty, so these dialog hooks do nothing for this window.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub


    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#Region "Loading Data"
    ''' <summary>
    ''' LoadClientInfo runs before BuildDataTable, and the lookup-field combo is bound only after
    ''' BuildDataTable has filled dtMatterField.
    ''' </summary>
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.LoadClientInfo()
        Me.BuildDataTable()
        Me.cmbCheckField.ItemsSource = dtMatterField
    End Sub

    ''' <summary>
    ''' Builds the fixed field lists and the empty mapping table. It adds named columns, so a second
    ''' call on the same tables would throw on the duplicate column names; it is called once, from
    ''' Window_Loaded.
    ''' </summary>
    Public Sub BuildDataTable()
        dtTables.Columns.Add("TableName")

        dtMatterField.Columns.Add("Code")
        dtMatterField.Columns.Add("Fields")
        dtMatterField.Columns.Add("Type")

        dtCaseAssociateField.Columns.Add("Code")
        dtCaseAssociateField.Columns.Add("Fields")
        dtCaseAssociateField.Columns.Add("Type")

        dtImportFormat.Columns.Add("ExcelColumn")
        dtImportFormat.Columns.Add("Table")
        dtImportFormat.Columns.Add("Field")
        dtImportFormat.Columns.Add("AssociateType")
        dtImportFormat.Columns.Add("AssociateNo")
        dtImportFormat.Columns.Add("Code")
        dtImportFormat.Columns.Add("Type")

        dtTables.Rows.Add("Matters")
        dtTables.Rows.Add("Case Associates")
        dtTables.Rows.Add("User Defined")

        ' Code is the column name sent to the database. Fields is the text shown in the field
        ' combo. Type drives conversion and the length check. For example, OldRef rows are limited
        ' to 12 characters and OriginalDebt is parsed as a number.
        dtMatterField.Rows.Add("User1", "User1", "Text/20")
        dtMatterField.Rows.Add("User2", "User2", "Text/20")
        dtMatterField.Rows.Add("User3", "User3", "Text/20")
        dtMatterField.Rows.Add("OldRef", "OldRef", "Text/12")
        dtMatterField.Rows.Add("YourRef", "YourRef", "Text/100")
        dtMatterField.Rows.Add("RecordNo", "RecordNo", "Text/12")
        dtMatterField.Rows.Add("OtherRef", "OtherRef", "Text/10")
        dtMatterField.Rows.Add("OriginalDebt", "OriginalDebt", "Numeric")

        dtCaseAssociateField.Rows.Add("Name", "Name", "Text/80")
        dtCaseAssociateField.Rows.Add("FORENAME", "FirstName", "Text/30")
        dtCaseAssociateField.Rows.Add("SurName", "SurName", "Text/40")
        dtCaseAssociateField.Rows.Add("Address", "Address", "Text/200")
        dtCaseAssociateField.Rows.Add("LegalAddress", "LegalAddress", "Text/200")
        dtCaseAssociateField.Rows.Add("Title", "Title", "Text/50")
        dtCaseAssociateField.Rows.Add("DOB", "DOB", "Date")
        dtCaseAssociateField.Rows.Add("Notes", "Notes", "Text/6000")
        dtCaseAssociateField.Rows.Add("Salutation", "Salutation", "Text/30")
        dtCaseAssociateField.Rows.Add("PhoneNo", "PhoneNo", "Text/20")
        dtCaseAssociateField.Rows.Add("MobileNo", "MobileNo", "Text/20")

        cmbTables.ItemsSource = dtTables
    End Sub

    ''' <summary>
    ''' Fills the wizard's lists from one query that returns fourteen result sets in a fixed order.
    ''' The order is: clients, fee earners, partners, departments, work types, case plans, branches,
    ''' default branch, secretaries, file colours, first-step handlers, associate types,
    ''' user-defined fields and the client auto-number setting. A list whose result set is empty
    ''' keeps its previous source. Any exception is logged and the remaining lists are left as they
    ''' are.
    ''' </summary>
    Public Sub LoadClientInfo()
        Dim MySet As DataSet = New DataSet
        Try
            Dim myParamArray() As OleDbParameter = {New OleDbParameter("@LoginHandlerCode", CurrentUser.msCurrentHandler)}
            ' The current handler's code is the only parameter, so the client list and the other
            ' lists can be limited to that handler.
            MySet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("WizFetchCaseImportWizardData"),
                                                 myParamArray,
                                                    True)

            If MySet.Tables.Count > 0 Then
                If MySet.Tables(0).Rows.Count > 0 Then
                    gvClientList.ItemsSource = MySet.Tables(0)
                End If
                If MySet.Tables(1).Rows.Count > 0 Then
                    cmbFeeEarner.ItemsSource = MySet.Tables(1)
                    ' The same fee earner table is shared by the defaults step and the new-client
                    ' step.
                    cmbClientFeeEarner.ItemsSource = MySet.Tables(1)
                End If
                If MySet.Tables(2).Rows.Count > 0 Then
                    cmbPartner.ItemsSource = MySet.Tables(2)
                End If
                If MySet.Tables(3).Rows.Count > 0 Then
                    cmbDepartment.ItemsSource = MySet.Tables(3)
                End If
                If MySet.Tables(4).Rows.Count > 0 Then
                    cmbWorkType.ItemsSource = MySet.Tables(4)
                End If
                If MySet.Tables(5).Rows.Count > 0 Then
                    cmbCasePlan.ItemsSource = MySet.Tables(5)
                End If
                If MySet.Tables(6).Rows.Count > 0 Then
                    cmbBranch.ItemsSource = MySet.Tables(6)
                    ' The default branch comes from the eighth result set, and only when a branch
                    ' list was returned.
                    If MySet.Tables(7).Rows.Count > 0 Then
                        cmbBranch.EditValue = MySet.Tables(7).Rows(0)("branch").ToString.Trim
                    End If
                End If
                If MySet.Tables(8).Rows.Count > 0 Then
                    cmbSecretary.ItemsSource = MySet.Tables(8)
                End If
                If MySet.Tables(9).Rows.Count > 0 Then
                    ' Two columns are added for the colour combo: a colour code string and an ARGB
                    ' integer. Both come from the row's FileDescription and RGBColour, with a null
                    ' RGBColour passed as -1.
                    MySet.Tables(9).Columns.Add("BackgroundColour", Type.GetType("System.String"))
                    MySet.Tables(9).Columns.Add("BackgroundColourInt", Type.GetType("System.Int32"))
                    Dim RGBColour As Integer
                    For Each Row In MySet.Tables(9).Rows
                        If IsDBNull(Row.Item("RGBColour")) = True Then
                            RGBColour = -1
                        Else
                            RGBColour = Row.Item("RGBColour")
                        End If
                        Dim bc As System.Drawing.Color = GetColour(Row.item("FileDescription"), RGBColour)
                        Row.item("BackgroundColour") = GetColourCode(bc)

                        bc = GetColour(Row.item("FileDescription"), RGBColour)
                        Row.Item("BackgroundColourInt") = bc.ToArgb()
                    Next
                    cmbFileColor.ItemsSource = MySet.Tables(9)
                End If
                If MySet.Tables(10).Rows.Count > 0 Then
                    cmbHandleFirstStep.ItemsSource = MySet.Tables(10)
                End If
                If MySet.Tables(11).Rows.Count > 0 Then
                    cmbAssociateType.ItemsSource = MySet.Tables(11)
                End If
                If MySet.Tables(12).Rows.Count > 0 Then
                    dtUserDefinedField = MySet.Tables(12)
                End If
                If MySet.Tables(13).Rows.Count > 0 Then
                    ' With auto-numbering, the code box is locked and the next code is fetched at
                    ' once. LoadClientCode sends the box's current text as the prefix.
                    If MySet.Tables(13).Rows(0)("AutoNumber").ToString = "Y" Then
                        IsAutoNumberClient = "Y"c
                        txtClientCode.IsEnabled = False
                        LoadClientCode()
                    End If
                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


#End Region

#Region "Select Excel File"

    Private Sub btnSelectSource_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        OpenCaseDiaryDocument()
    End Sub
    ''' <summary>
    ''' Lets the user pick an .xls or .xlsx file and records its short name and full path. It then
    ''' loads the sheets and shows only the first table read. That table gains a "Checked" column,
    ''' cleared on every row, and an empty "MatterCode" column that btnValidate_Click fills later.
    ''' </summary>
    Private Sub OpenCaseDiaryDocument()
        ' Open Case Diary Spreadsheet
        Dim oDialog As System.Windows.Forms.OpenFileDialog
        Dim ds As DataSet = Nothing
        oDialog = New System.Windows.Forms.OpenFileDialog
        oDialog.DefaultExt = ".xls|.xlsx"
        oDialog.Filter = "Excel documents (*.xls, *.xlsx)|*.xls;*.xlsx"
        oDialog.Title = "Open Case Diary Spreadsheet"
        If oDialog.ShowDialog <> System.Windows.Forms.DialogResult.None Then
            ' A cancelled dialog leaves FileName empty, so nothing is loaded and the earlier file
            ' stays in place.
            If oDialog.FileName <> "" Then
                txtFileName.Text = oDialog.SafeFileName
                tbFilepath.Text = oDialog.FileName
                ds = ReadDataFromExcel()
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ds.Tables(0).Columns.Add("Checked")
                        ds.Tables(0).Columns.Add("MatterCode")
                        Dim i As Integer

                        For i = 0 To ds.Tables(0).Rows.Count - 1 Step 1
                            ds.Tables(0).Rows(i)("Checked") = False
                        Next
                        dxgExcelPreview.ItemsSource = ds.Tables(0)
                        ' The first grid column is made editable; all other columns are display
                        ' only.
                        dxgExcelPreview.Columns(0).ReadOnly = False

                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads every sheet of the workbook at tbFilepath into its own DataTable named after the
    ''' sheet. HDR=NO makes the first row data, and the provider then names columns F1, F2 and so
    ''' on, which is what GetColumnName relies on. IMEX=1 asks the driver to read mixed columns as
    ''' text. A sheet that fails is written to the console and skipped. An OleDbException shows the
    ''' "file in use" message, and an InvalidOperationException shows the driver-install message. In
    ''' every case the possibly empty DataSet is returned.
    ''' </summary>
    Private Function ReadDataFromExcel() As DataSet
        BusyOrNot.SetBusy()
        Dim ds As DataSet = New DataSet
        Dim HdrTest As String = "NO"
        Dim cnExcel As OleDbConnection = New OleDbConnection(
            "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & tbFilepath.Text & ";" &
            "Extended Properties=""Excel 12.0 Xml;HDR=" & HdrTest & ";IMEX=1;""")
        Try
            cnExcel.Open()
            Dim dtSheets As DataTable = New DataTable
            dtSheets = cnExcel.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
            If Not dtSheets Is Nothing OrElse dtSheets.Rows.Count > 0 Then
                For intSheet As Integer = 0 To (dtSheets.Rows.Count - 1) Step 1
                    Try
                        Dim strTable As String = dtSheets.Rows(intSheet)("table_name").ToString
                        Dim da As New OleDb.OleDbDataAdapter("SELECT * FROM [" & strTable & "]", cnExcel)
                        da.Fill(ds, strTable)
                    Catch D_ex As DataException
                        Console.WriteLine(D_ex.Message)
                    Catch E_ex As Exception
                        Console.WriteLine(E_ex.Message)
                    End Try
                Next
            End If
            cnExcel.Close()
        Catch dbe_ex As OleDbException
            Dim MessageButtons6 As New List(Of String)
            MessageButtons6 = New List(Of String)(New String() {hs.KHSkin.GetResourceString("OkButton")})
            Globals.ShowMessage(Window.GetWindow(Me), _
                                ResCode.GetResourceString("FileInUseException"), _
                                ResCode.GetResourceString("ImportCaseDiary"), _
                                hs.IconType.Warning, _
                                MessageButtons6, _
                                Nothing, _
                                1)
        Catch ioe_ex As InvalidOperationException
            Dim MessageButtons6 As New List(Of String)
            MessageButtons6 = New List(Of String)(New String() {hs.KHSkin.GetResourceString("OkButton")})
            ShowMessage(Window.GetWindow(Me), _
                        ResCode.GetResourceString("InstallDrivers"), _
                        ResCode.GetResourceString("ImportCaseDiary"), _
                        hs.IconType.Warning, _
                        MessageButtons6, _
                        Nothing, _
                        1)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Copies the rows whose Checked value is True into the source preview grid as a new table,
    ''' with Checked hidden. Because it is a copy, ticks changed after leaving step 2 take effect
    ''' only when step 2 is passed again. It returns False when no row is ticked.
    ''' </summary>
    Public Function GetValidRowsFromExcelPreview() As Boolean
        Dim ReturnFlag As Boolean = True
        Dim DV As DataView = New DataView(dxgExcelPreview.ItemsSource)
        DV.RowFilter = "Checked = True"
        If DV.Count > 0 Then
            dxgSourcePreview.ItemsSource = DV.ToTable()
            dxgSourcePreview.Columns("Checked").Visible = False
        Else
            ReturnFlag = False
        End If
        Return ReturnFlag
    End Function
#End Region
#Region "Add Source file column to Destination"

    ''' <summary>
    ''' Points the field combo at the list for the chosen table. Associate type and number are
    ''' enabled only for "Case Associates", because only those rows use them.
    ''' </summary>
    Private Sub cmbTables_SelectedIndexChanged(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmbTables.SelectedIndexChanged
        cmbFields.ItemsSource = (Nothing)
        If cmbTables.EditValue = "Matters" Then
            cmbFields.ItemsSource = dtMatterField
            txtAssociateNumber.IsEnabled = False
            cmbAssociateType.IsEnabled = False
        ElseIf cmbTables.EditValue = "Case Associates" Then
            cmbFields.ItemsSource = dtCaseAssociateField
            txtAssociateNumber.IsEnabled = True
            cmbAssociateType.IsEnabled = True
        ElseIf cmbTables.EditValue = "User Defined" Then
            cmbFields.ItemsSource = dtUserDefinedField
            txtAssociateNumber.IsEnabled = False
            cmbAssociateType.IsEnabled = False
        End If
    End Sub
    ''' <summary>
    ''' Adds one mapping row after the entry and its data pass validation. When the destination grid
    ''' already has rows, its table is reused so new rows add to a loaded profile or to earlier
    ''' entries. Field stores the combo's display text and Code stores its value. Type is copied
    ''' from the selected field row so later checks need not look it up again.
    ''' </summary>
    Private Sub btnAdd_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If ValidateDefiniationAdd() Then
            If ValidateExcelData() Then
                lblError.Text = String.Empty
                If dxgDestination.VisibleRowCount > 0 Then
                    dtImportFormat = dxgDestination.ItemsSource
                End If
                Dim rv As DataRowView = CType(cmbFields.SelectedItems(0), DataRowView)
                Dim strtype As String = rv("Type").ToString
                Dim strColumnType As String = strtype
                dtImportFormat.Rows.Add(txtExcelColumn.Text, cmbTables.EditValue, cmbFields.Text, cmbAssociateType.EditValue, txtAssociateNumber.Text, cmbFields.EditValue, strColumnType)
                dxgDestination.ItemsSource = (dtImportFormat)
                ClearData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks only that the column box and both combos have values; it does not check the column
    ''' text itself.
    ''' </summary>
    Public Function ValidateDefiniationAdd() As Boolean
        Dim Result As Boolean
        Result = True
        If txtExcelColumn.Text = String.Empty Then
            Result = False
            lblError.Text = "Please enter valid Excel Column name between A-Z."
        ElseIf cmbTables.EditValue Is Nothing Then
            Result = False
            lblError.Text = "Please Select Tables name to be updated"
        ElseIf cmbFields.EditValue Is Nothing Then
            Result = False
            lblError.Text = "Please Select fields to be updated."
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Resets the entry controls after a mapping row is added so the next one starts empty.
    ''' </summary>
    Private Sub ClearData()
        txtExcelColumn.Text = ""
        cmbTables.EditValue = ""
        cmbFields.EditValue = ""
        cmbAssociateType.EditValue = ""
        txtAssociateNumber.Text = ""
        cmbFields.EditValue = ""
    End Sub

#End Region
#Region "Import Content Process"
    ''' <summary>
    ''' For a new client, the contact is saved first. The profile and the import run only when
    ''' SaveContact returns 1; any other result stops here with the save message already shown. The
    ''' profile is saved before the import in both cases. Exceptions are logged rather than shown.
    ''' </summary>
    Private Sub ImportCase()
        Try
            If rbNewClient.IsChecked Then
                If SaveContact() = 1 Then
                    If chkSaveProfile.IsChecked Then
                        SaveProfile()
                    End If
                    ImportCaseProcess()
                Else
                    Return
                End If
            Else
                If chkSaveProfile.IsChecked Then
                    SaveProfile()
                End If
                ImportCaseProcess()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub SaveProfile()
        If dxgDestination.VisibleRowCount > 0 Then
            If txtProfileName.Text <> String.Empty Then
                Dim dt As DataTable = New DataTable

                dt = dxgDestination.ItemsSource

                ' This renames the grid's own table, not a copy, because dt is the same object as
                ' the ItemsSource.
                dt.TableName = "Profile"

                Dim sw As New StringWriter()
                dt.WriteXml(sw, XmlWriteMode.WriteSchema)

                Dim PublishString As String = "N"
                If (chkPublishMatters.IsChecked) Then
                    PublishString = "P"
                End If

                Dim myParamArray() As OleDbParameter = {New OleDbParameter("@ClientCode", gClientCode),
                                                        New OleDbParameter("@ProfileName", txtProfileName.Text),
                                                        New OleDbParameter("@DescriptionFormula", txtMatterDescriptionFormula.Text),
                                                        New OleDbParameter("@XMLData", sw.ToString),
                                                        New OleDbParameter("@FeeEarner", If(cmbFeeEarner.EditValue Is Nothing, String.Empty, cmbFeeEarner.EditValue)),
                                                        New OleDbParameter("@Partner", If(cmbPartner.EditValue Is Nothing, String.Empty, cmbPartner.EditValue)),
                                                        New OleDbParameter("@Department", If(cmbDepartment.EditValue Is Nothing, String.Empty, cmbDepartment.EditValue)),
                                                        New OleDbParameter("@WorkType", If(cmbWorkType.EditValue Is Nothing, String.Empty, cmbWorkType.EditValue)),
                                                        New OleDbParameter("@CasePlan", If(cmbCasePlan.EditValue Is Nothing, String.Empty, cmbCasePlan.EditValue)),
                                                        New OleDbParameter("@Secretary", If(cmbSecretary.EditValue Is Nothing, String.Empty, cmbSecretary.EditValue)),
                                                        New OleDbParameter("@Branch", If(cmbBranch.EditValue Is Nothing, String.Empty, cmbBranch.EditValue)),
                                                        New OleDbParameter("@FileColour", If(cmbFileColor.EditValue Is Nothing, String.Empty, cmbFileColor.EditValue)),
                                                        New OleDbParameter("@Publish", If(PublishString Is Nothing, "N", PublishString)),
                                                        New OleDbParameter("@FirstAction", If(cmbFirstStep.EditValue Is Nothing, String.Empty, cmbFirstStep.EditValue)),
                                                        New OleDbParameter("@HandlerFor", If(cmbHandleFirstStep.EditValue Is Nothing, String.Empty, cmbHandleFirstStep.EditValue))}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveAndUpdateCaseImportProfile"),
                                                                  myParamArray,
                                                                  True)
            End If
        End If
    End Sub
    Private Sub chkSaveProfile_EditValueChanged(sender As System.Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If chkSaveProfile.IsChecked Then
            txtProfileName.Visibility = Windows.Visibility.Visible
        Else
            txtProfileName.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' With "Load all profiles" ticked, an empty client code is sent. When no profiles come back,
    ''' the list is cleared.
    ''' </summary>
    Private Sub FetchProfileList()
        ' The list depends on gClientCode, so MoveNext calls SelectClientCode first.
        ' chkLoadAllProfile_EditValueChanged reloads the list when that box changes.
        Dim dt As DataTable = New DataTable
        Dim ClientCode As String = String.Empty
        If chkLoadAllProfile.IsChecked Then
            ClientCode = ""
        Else
            ClientCode = gClientCode
        End If
        Dim myParamArray() As OleDbParameter = {New OleDbParameter("@ClientCode", ClientCode)}
        dt = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("FetchProfileListbyClientCode"),
                                       myParamArray,
                                       True)
        If dt.Rows.Count > 0 Then
            cmbProfileName.ItemsSource = dt
        Else
            cmbProfileName.ItemsSource = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Applies a saved profile. The defaults fill their combos, publish and save-profile are
    ''' ticked, and the mapping XML is read back into the destination grid. That mapping is then
    ''' checked against the current source rows. If any mapped column cannot be converted, the whole
    ''' profile is unloaded and the failing column is reported. No profile row returned leaves the
    ''' controls unchanged.
    ''' </summary>
    Private Sub SelectProfileData()

        Dim dt As DataTable = New DataTable

        Dim myParamArray() As OleDbParameter = {New OleDbParameter("@ProfileId", IIf(cmbProfileName.EditValue IsNot Nothing, cmbProfileName.EditValue, String.Empty))}
        dt = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("FetchCaseImportProfileData"),
                                        myParamArray,
                                        True)
        If dt.Rows.Count > 0 Then
            txtMatterDescriptionFormula.Text = dt.Rows(0)("DescriptionFormula")
            cmbFeeEarner.EditValue = dt.Rows(0)("FeeEarner")
            txtProfileName.Text = dt.Rows(0)("ProfileName")
            cmbPartner.EditValue = dt.Rows(0)("Partner")
            cmbDepartment.EditValue = dt.Rows(0)("Department")
            cmbWorkType.EditValue = dt.Rows(0)("WorkType")
            ' Kept in a field as well, because cmbCasePlan_SelectedIndexChanged sets the
            ' first-step combo from it once the step list for the new case plan has loaded.
            Me.FirstAction = dt.Rows(0)("FirstAction")
            cmbCasePlan.EditValue = dt.Rows(0)("CasePlan")
            cmbSecretary.EditValue = dt.Rows(0)("Secretary")
            cmbBranch.EditValue = dt.Rows(0)("Branch")
            cmbFileColor.EditValue = dt.Rows(0)("FileColour")
            ' A retired colour only sets the message that MoveNext shows on the defaults step. The
            ' colour value itself is still applied.
            If dt.Rows(0)("Retired").ToString() = "Y" Then
                _Retired = ResCode.GetResourceString("ActionStatusRetired", "file colour")
            Else
                _Retired = ""
            End If
            If Not dt.Rows(0)("Publish") Is Nothing Then
                ' A profile that is not published does not clear a box the user already ticked.
                If dt.Rows(0)("Publish") = "P" Then
                    chkPublishMatters.IsChecked = True
                End If
            End If
            chkSaveProfile.IsChecked = True
            cmbHandleFirstStep.EditValue = dt.Rows(0)("HandlerFor")

            Dim dtXmlData As DataTable = New DataTable

            ' Cloning dtImportFormat gives an empty table with the mapping columns. Naming it
            ' "Profile" matches the table name written by SaveProfile, so ReadXml loads the saved
            ' rows into it.
            dtXmlData = dtImportFormat.Clone
            dtXmlData.TableName = "Profile"
            dtXmlData.Clear()
            Dim xmlSR As StringReader = New StringReader(dt.Rows(0)("XmlData").ToString)

            dtXmlData.ReadXml(xmlSR)
            dxgDestination.ItemsSource = dtXmlData

            ' The check runs against dxgSourcePreview, so it only has rows to test once ticked
            ' rows were copied there on leaving step 2.
            If (Not ValidateExcelDataProfileLoading()) Then
                UnloadProfileData()
                Dim MessageButtons6 As New List(Of String)
                MessageButtons6 = New List(Of String)(New String() {hs.KHSkin.GetResourceString("OkButton")})
                ShowMessage(Nothing, _
                            ResCode.GetResourceString("UnloadProfileError", ErrorColumn), _
                            ResCode.GetResourceString("ErrorHeader"), _
                            hs.IconType.Exclamation, _
                            MessageButtons6, _
                            Nothing, _
                            1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears every control a profile fills and empties the mapping. dtImportFormat is reset to an
    ''' empty clone so the next btnAdd_Click starts a fresh mapping instead of adding to the old
    ''' rows.
    ''' </summary>
    Private Sub UnloadProfileData()
        cmbProfileName.EditValue = Nothing
        txtMatterDescriptionFormula.Text = ""
        cmbFeeEarner.EditValue = Nothing
        txtProfileName.Text = Nothing
        cmbPartner.EditValue = Nothing
        cmbDepartment.EditValue = Nothing
        cmbWorkType.EditValue = Nothing
        FirstAction = Nothing
        cmbCasePlan.EditValue = Nothing
        cmbSecretary.EditValue = Nothing
        cmbBranch.EditValue = Nothing
        cmbFileColor.EditValue = Nothing
        chkPublishMatters.IsChecked = False
        chkSaveProfile.IsChecked = False
        cmbHandleFirstStep.EditValue = Nothing
        dxgDestination.ItemsSource = Nothing
        dtImportFormat = dtImportFormat.Clone()
        _Retired = ""
    End Sub

    ''' <summary>
    ''' For an existing client, the code comes from the first selected row of the client grid; with
    ''' no visible rows, gClientCode keeps its previous value. For a new client, the typed code is
    ''' used.
    ''' </summary>
    Private Sub SelectClientCode()
        If rbExistingClient.IsChecked Then
            If gvClientList.VisibleRowCount > 0 Then
                Dim DRV As DataRowView = CType(gvClientList.SelectedItems(0), DataRowView)
                gClientCode = DRV("Code").ToString
            End If
        Else
            gClientCode = txtClientCode.Text
        End If
    End Sub
    Private Sub cmbProfileName_SelectedIndexChanged(sender As System.Object, e As System.Windows.RoutedEventArgs)
        SelectProfileData()
    End Sub
    ''' <summary>
    ''' Processes each source row in order. The row's matter code comes from btnValidate_Click when
    ''' updating existing matters; otherwise a new matter is created whose description is the
    ''' formula's cells joined with ", ". Each mapping row's cell text is then written to that
    ''' matter. CaseCode ends as the last matter handled and becomes the current matter. Nothing
    ''' runs when the source or destination grid has no rows, but the redirect and close still
    ''' happen.
    ''' </summary>
    Private Sub ImportCaseProcess()

        Dim RowsfromSource As Integer = 0
        Dim RowsFromDestination As Integer = 0
        Dim CaseCode As String = String.Empty
        Dim PublishString As String = "N"


        Try


            RowsfromSource = dxgSourcePreview.VisibleRowCount
            RowsFromDestination = dxgDestination.VisibleRowCount
            If RowsfromSource > 0 AndAlso RowsFromDestination > 0 Then
                For i As Integer = 0 To RowsfromSource - 1 Step 1
                    Dim MatterCode As String = String.Empty
                    Dim DRV As DataRowView = dxgSourcePreview.GetRow(i)

                    If chkPublishMatters.IsChecked Then
                        PublishString = "P"
                    End If

                    ' Without update mode, MatterCode stays empty, so every row gets a new matter.
                    ' In update mode, only rows whose lookup found no match get a new matter.
                    If chkUpdateExistingMatter.IsChecked Then
                        MatterCode = DRV("MatterCode").ToString
                    End If

                    If MatterCode = "" Then
                        MatterCode = CreateMatter(GetDataFromExcelRows(DRV, txtMatterDescriptionFormula.Text, "Description"),
                                                  cmbFeeEarner.EditValue,
                                                  cmbPartner.EditValue,
                                                  cmbDepartment.EditValue,
                                                  cmbWorkType.EditValue,
                                                  cmbCasePlan.EditValue,
                                                  cmbSecretary.EditValue,
                                                  cmbBranch.EditValue,
                                                  cmbFileColor.EditValue,
                                                  PublishString,
                                                  cmbFirstStep.EditValue,
                                                  cmbHandleFirstStep.EditValue)

                    End If
                    ' The chosen first step is added to every matter handled, including existing
                    ' matters in update mode.
                    If Not cmbFirstStep.EditValue Is Nothing Then
                        If cmbFirstStep.EditValue.Equals("") = False Then
                            AddFirstStepForHandler(MatterCode)
                        End If
                    End If
                    For j As Integer = 0 To RowsFromDestination - 1 Step 1
                        Dim rvDestination As DataRowView = dxgDestination.GetRow(j)
                        Dim ExcelColumn As String = rvDestination("ExcelColumn").ToString.Trim
                        Dim TabletoUpdate As String = rvDestination("Table").ToString.Trim
                        Dim FieldDescription As String = rvDestination("Code").ToString.Trim
                        Dim AssociateType As String = rvDestination("AssociateType").ToString.Trim
                        Dim AssociateNo As String = rvDestination("AssociateNo").ToString.Trim
                        Dim FieldType As String = rvDestination("Type").ToString.Trim

                        ' Formula parts are joined with line breaks here. Single quotes are
                        ' doubled before the value is passed on, so "O'Neill" becomes "O''Neill".
                        Dim CellValue As String = GetDataFromExcelRows(DRV, ExcelColumn, "Address").Replace("'", "''")

                        UpdateMatterInformation(gClientCode, MatterCode, TabletoUpdate, FieldDescription, CellValue, AssociateType, AssociateNo, FieldType)
                        CaseCode = MatterCode

                    Next


                Next
            End If
            ' Only the value from the last CreateMatter call is checked, so the message appears at
            ' most once per import.
            If Not _AssignedFECode = "" Then
                Dim MessageButtons6 As New List(Of String)
                MessageButtons6 = New List(Of String)(New String() {hs.KHSkin.GetResourceString("OkButton")})
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CaseImportEmptyFEMsg"), ResCode.GetResourceString("Caseimport"), _
                             hs.IconType.Information, MessageButtons6, Nothing, 1)
            End If
            SetCurrentMatterAndFormFields(CaseCode)

            RedirecttoCaseDiary()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the cell text to the database form for its field type and sends one field update.
    ''' FieldType is used only for the conversion; it is not a parameter. Blank values are sent
    ''' unchanged. A numeric cell is parsed with currency rules after removing quotes; for example,
    ''' "\"1,250.50\"" becomes 1250.50 under a culture with comma grouping. A date becomes an
    ''' eight-digit yyyyMMdd string. A failed date parse is logged and the raw text is sent.
    ''' </summary>
    Private Sub UpdateMatterInformation(ClientCode As Object, MatterCode As Object, TableName As Object, ColumnName As Object, FieldValue As Object, AssociateType As Object, AssociateNo As Object, FieldType As Object)
        Dim dResult As Decimal
        Dim dtResult As DateTime

        If Not FieldValue.ToString.Trim.Length = 0 Then
            If FieldType.ToString.ToLower.IndexOf("numeric") = 0 Then
                Try
                    Dim NumString As String = FieldValue.Replace("""", "")
                    dResult = Decimal.Parse(NumString, NumberStyles.Currency)
                    FieldValue = dResult.ToString
                Catch ex As Exception
                    ' If currency parsing fails, the first matched dollar, euro, yen or rupee sign
                    ' is removed and the rest is parsed with default rules. When no such sign is
                    ' present, the original text is sent unchanged.
                    Dim ConvertPattern As String = "[$€¥₹]"
                    If Regex.Match(FieldValue, ConvertPattern).Success Then
                        dResult = _
                         Decimal.Parse(FieldValue.Replace(Regex.Match(FieldValue, ConvertPattern).Value, ""))
                        FieldValue = dResult.ToString
                    End If

                End Try
            End If
            If FieldType.ToString.ToLower.IndexOf("date") = 0 Then
                Try
                    dtResult = DateTime.Parse(FieldValue)
                    FieldValue = dtResult.ToString("yyyyMMdd")
                Catch ex As Exception
                    Application.LogHandledError(ex)
                End Try
            End If
        End If

        Dim ResultCaseCode As String = String.Empty
        Dim myParamArray() As OleDbParameter = {New OleDbParameter("@ClientCode", gClientCode),
                                                New OleDbParameter("@MatterCode", MatterCode),
                                                New OleDbParameter("@TableName", TableName),
                                                New OleDbParameter("@ColumnName", ColumnName),
                                                New OleDbParameter("@FieldValue", FieldValue),
                                                New OleDbParameter("@AssociateType", AssociateType),
                                                New OleDbParameter("@AssociateNo", AssociateNo)}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseImportUpdateData"),
                                                          myParamArray,
                                                          True)

    End Sub
    Public Function CreateMatter(MatterDescription As Object, FeeEarner As Object, Partner As Object, Department As Object, WorkType As Object, CasePlan As Object, Secretary As Object, Branch As Object, FileColour As Object, Publish As Object, FirstAction As Object, HandlerForFirstAction As Object) As String

        Dim ResultCaseCode As String = String.Empty
        Dim ResultParam As OleDbParameter = New OleDbParameter("@Result", "")
        Dim ResultFeeEarner As OleDbParameter = New OleDbParameter("@ResultFECode", "")
        Dim myParamArray() As OleDbParameter = {New OleDbParameter("@ClientCode", gClientCode),
                                                New OleDbParameter("@MatterDescription", MatterDescription),
                                                New OleDbParameter("@FeeEarner", If(FeeEarner Is Nothing, String.Empty, FeeEarner)),
                                                New OleDbParameter("@Partner", If(Partner Is Nothing, String.Empty, Partner)),
                                                New OleDbParameter("@Department", If(Department Is Nothing, String.Empty, Department)),
                                                New OleDbParameter("@WorkType", If(WorkType Is Nothing, String.Empty, WorkType)),
                                                New OleDbParameter("@CasePlan", If(CasePlan Is Nothing, String.Empty, CasePlan)),
                                                New OleDbParameter("@Secretary", If(Secretary Is Nothing, String.Empty, Secretary)),
                                                New OleDbParameter("@Branch", If(Branch Is Nothing, String.Empty, Branch)),
                                                New OleDbParameter("@FileColour", If(FileColour Is Nothing, String.Empty, FileColour)),
                                                New OleDbParameter("@Publish", If(Publish Is Nothing, "N", Publish)),
                                                New OleDbParameter("@FirstAction", If(FirstAction Is Nothing, String.Empty, FirstAction)),
                                                New OleDbParameter("@HandlerForFirstAction", If(HandlerForFirstAction Is Nothing, String.Empty, HandlerForFirstAction)),
                                                New OleDbParameter("@LoginCode", CurrentUser.msCurrentHandler),
                                                New OleDbParameter("@BillingMatter", BillingMatter),
                                                ResultParam,
                                                ResultFeeEarner}
        ' String output parameters need a size before the call, or the provider cannot return the
        ' value. The result code is limited to 20 characters.
        ResultParam.Direction = ParameterDirection.Output
        ResultParam.Size = 20
        ResultFeeEarner.Direction = ParameterDirection.Output
        ResultFeeEarner.Size = 8000


        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseImportCreateMatter"),
                                                          myParamArray,
                                                          True)
        ResultCaseCode = ResultParam.Value
        _AssignedFECode = ResultFeeEarner.Value
        Return ResultCaseCode
    End Function

    ''' <summary>
    ''' Maps a single upper-case letter A to Z to the provider's column name for HDR=NO sheets, so
    ''' "C" becomes "F3". Anything else, such as "c", "AA" or "A+B", returns an empty string, which
    ''' callers treat as a formula to pass to GetDataFromExcelRows.
    ''' </summary>
    Public Function GetColumnName(ColumnName As Object) As String
        Dim ResultColumn As String = String.Empty

        Try
            Select Case ColumnName
                Case "A"
                    ResultColumn = "F1"
                Case "B"
                    ResultColumn = "F2"
                Case "C"
                    ResultColumn = "F3"
                Case "D"
                    ResultColumn = "F4"
                Case "E"
                    ResultColumn = "F5"
                Case "F"
                    ResultColumn = "F6"
                Case "G"
                    ResultColumn = "F7"
                Case "H"
                    ResultColumn = "F8"
                Case "I"
                    ResultColumn = "F9"
                Case "J"
                    ResultColumn = "F10"
                Case "K"
                    ResultColumn = "F11"
                Case "L"
                    ResultColumn = "F12"
                Case "M"
                    ResultColumn = "F13"
                Case "N"
                    ResultColumn = "F14"
                Case "O"
                    ResultColumn = "F15"
                Case "P"
                    ResultColumn = "F16"
                Case "Q"
                    ResultColumn = "F17"
                Case "R"
                    ResultColumn = "F18"
                Case "S"
                    ResultColumn = "F19"
                Case "T"
                    ResultColumn = "F20"
                Case "U"
                    ResultColumn = "F21"
                Case "V"
                    ResultColumn = "F22"
                Case "W"
                    ResultColumn = "F23"
                Case "X"
                    ResultColumn = "F24"
                Case "Y"
                    ResultColumn = "F25"
                Case "Z"
                    ResultColumn = "F26"


            End Select
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        Return ResultColumn
    End Function
    ''' <summary>
    ''' Builds text from a "+" separated list of column letters. Each letter is read from the row
    ''' through GetColumnName, and letters that do not map are skipped. Values are joined with a
    ''' line break when DataType is "Address" and with ", " otherwise. For example, "A+C" over
    ''' F1="Smith" and F3="Dublin" gives "Smith, Dublin" for a description. An empty formula returns
    ''' an empty string.
    ''' </summary>
    Public Function GetDataFromExcelRows(CurrentRows As DataRowView, Formula As String, DataType As String) As String
        Dim ResultString As String = String.Empty
        Dim CurrentColumnName As String = String.Empty

        Try
            If Not Formula = String.Empty Then
                Dim arr() As String = Formula.Split("+"c)
                For i As Integer = 0 To arr.Count - 1 Step 1
                    CurrentColumnName = GetColumnName(arr(i))
                    If Not CurrentColumnName = String.Empty Then

                        ResultString = ResultString & CurrentRows(CurrentColumnName).ToString
                        ' The separator is decided by position in the formula, so it follows each
                        ' mapped part except one standing in the last position.
                        If Not i = arr.Count - 1 Then
                            ResultString = ResultString & IIf(DataType = "Address", Environment.NewLine, ", ")
                        End If
                    End If

                Next

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


        Return ResultString
    End Function

    ''' <summary>
    ''' Reloads the first-step list for the chosen case plan and reapplies FirstAction from a loaded
    ''' profile. When no steps come back, the list is cleared.
    ''' </summary>
    Private Sub cmbCasePlan_SelectedIndexChanged(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim dt As DataTable = New DataTable
        Dim myParamArray() As OleDbParameter = {New OleDbParameter("@ActionCode", If(cmbCasePlan.EditValue Is Nothing, String.Empty, cmbCasePlan.EditValue))}
        dt = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("CASEDIARYFetchActionWorkTypebyActionCode"),
                                        myParamArray,
                                        True)
        If dt.Rows.Count > 0 Then
            cmbFirstStep.ItemsSource = dt
            cmbFirstStep.EditValue = FirstAction
        Else
            cmbFirstStep.ItemsSource = Nothing
        End If
    End Sub

    Private Sub txtClientCode_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        LoadClientCode()

    End Sub
    ''' <summary>
    ''' Sends the client code box text as a prefix and receives a code and an error text. An error
    ''' longer than one character, or an empty code, clears the box; otherwise the box shows the
    ''' code in upper case. Any error other than "0" is shown in lblError. Exceptions are logged and
    ''' the box is left as it was.
    ''' </summary>
    Public Sub LoadClientCode()
        Dim Result As String = ""
        Dim Error1 As String = ""
        Dim ResultParm As OleDbParameter = New OleDbParameter("@Result", Result)
        Dim ErrorParam As OleDbParameter = New OleDbParameter("@Error", Error1)
        Try
            Dim myParamArray() As OleDbParameter = {New OleDbParameter("@ClientCodePrefix", txtClientCode.Text),
                                                    ResultParm,
                                                    ErrorParam}
            ' The output sizes must be set before the call so the provider can return up to 8
            ' characters of code and 100 of error text.
            ResultParm.Size = 8
            ResultParm.Direction = ParameterDirection.Output
            ErrorParam.Size = 100
            ErrorParam.Direction = ParameterDirection.Output
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizFetchContactCode"),
                                                             myParamArray,
                                                             True)

            Result = ResultParm.Value
            Error1 = ErrorParam.Value

            If Error1.Length > 1 Then
                txtClientCode.Text = String.Empty
            Else
                If Result.Trim.Length = 0 Then
                    txtClientCode.Text = String.Empty
                Else
                    txtClientCode.Text = Result.ToUpper
                End If
            End If
            If Not Error1 = "0" Then
                lblError.Visibility = Windows.Visibility.Visible
                lblError.Text = Error1
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Public Function SaveContact() As Integer
        Dim SaveResult As Integer
        Dim ResultParam As OleDbParameter = New OleDbParameter("@Result", SaveResult)
        Dim myParamArray() As OleDbParameter = {New OleDbParameter("@Code", txtClientCode.Text),
                                                New OleDbParameter("@Name", txtClientName.Text),
                                                New OleDbParameter("@Address", txtAddress.Text),
                                                New OleDbParameter("@Salut", txtSalutation.Text),
                                                New OleDbParameter("@Tel", txtTelephone.Text),
                                                New OleDbParameter("@Mobile", txtMobile.Text),
                                                New OleDbParameter("@Fax", txtFax.Text),
                                                New OleDbParameter("@Email", txtEmail.Text),
                                                New OleDbParameter("@FeeEarner", IIf(cmbClientFeeEarner.EditValue Is Nothing, "", cmbClientFeeEarner.EditValue)),
                                                New OleDbParameter("@IsApproved", chkIsMoneyLaundering.IsChecked),
                                                New OleDbParameter("@SecondaryEmail", ""),
                                                New OleDbParameter("@RSINo", txtContactPPSNO.Text),
                                                New OleDbParameter("@LoginCode", CurrentUser.msCurrentHandler),
                                                ResultParam
                                     }
        ResultParam.Size = 8
        ResultParam.Direction = ParameterDirection.Output

        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("WizInsertNewContact"),
                                                     myParamArray,
                                                     True)
        ' The output value comes back as text and is converted to Integer on assignment.
        SaveResult = ResultParam.Value.ToString
        If SaveResult = 2 Then
            If IsAutoNumberClient = "Y" Then
                Dim MessageButtons As New List(Of String)
                MessageButtons = New List(Of String)(New String() {hs.KHSkin.GetResourceString("YesButton"),
                                                                    hs.KHSkin.GetResourceString("NoButton")})

                Dim result As Integer = ShowMessage(Nothing,
                                                    ResCode.GetResourceString("ConfirmNextClientCode", txtClientCode.Text),
                                                    ResCode.GetResourceString("ErrorHeader"),
                                                    hs.IconType.Exclamation,
                                                    MessageButtons,
                                                    Nothing,
                                                    1)
                If (result = 1) Then
                    LoadClientCode()
                End If
            Else
                Dim MessageButtons6 As New List(Of String)
                MessageButtons6 = New List(Of String)(New String() {hs.KHSkin.GetResourceString("OkButton")})
                ShowMessage(Nothing,
                            ResCode.GetResourceString("ChangeClientCode", txtClientCode.Text),
                            ResCode.GetResourceString("ErrorHeader"),
                            hs.IconType.Exclamation,
                            MessageButtons6,
                            Nothing,
                            1)
            End If

        End If
        Return SaveResult
    End Function

    ''' <summary>
    ''' Makes the main window's current matter active again and switches to the client case screen.
    ''' It then runs the page auto-post and closes the wizard. ImportCaseProcess calls it last,
    ''' after the import loop.
    ''' </summary>
    Private Sub RedirecttoCaseDiary()
        SetCurrentMatterAndFormFields(oMainWindow.moCurrentMatter.MatterCode)
        oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
        Timer.Autopostpage(Me)
        Me.Close()
    End Sub

#End Region

#Region "Edit/Delete Selected Defniations"
    ''' <summary>
    ''' Loads the selected mapping row back into the entry controls and deletes it, so adding it
    ''' again replaces the old row instead of creating a duplicate.
    ''' </summary>
    Private Sub biChange_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Dim rv As DataRowView = CType(dxgDestination.SelectedItems(0), DataRowView)
        txtExcelColumn.Text = rv("ExcelColumn").ToString
        cmbTables.EditValue = rv("Table").ToString
        cmbFields.EditValue = rv("Code").ToString
        cmbAssociateType.EditValue = rv("AssociateType").ToString
        txtAssociateNumber.Text = rv("AssociateNo").ToString
        DeleteCurrentRow()
    End Sub

    Private Sub biDelete_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        DeleteCurrentRow()

    End Sub

    ''' <summary>
    ''' Marks the focused destination row as deleted and rebinds the grid. Any exception is logged
    ''' and the grid is left unchanged.
    ''' </summary>
    Private Sub DeleteCurrentRow()
        Try
            Dim oDT As DataTable = New DataTable
            oDT = Me.dxgDestination.ItemsSource
            oDT.Rows(Me.dxgDestination.View.FocusedRowHandle).Delete()
            Me.dxgDestination.ItemsSource = oDT
            oDT.Dispose()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Other Methods"

    Private Sub btnUnload_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        UnloadProfileData()
    End Sub
    ''' <summary>
    ''' Sets Checked to True on each visible row of the given grid. With no rows, it does nothing.
    ''' UnTagAll below does the same with False.
    ''' </summary>
    Private Sub TagAll(oGridName As DevExpress.Xpf.Grid.GridControl)
        Try
            If oGridName.VisibleRowCount > 0 Then
                Dim iCurrentRow As Integer = oGridName.View.FocusedRowHandle
                Dim i As Integer
                For i = 0 To oGridName.VisibleRowCount - 1
                    oGridName.SetCellValue(i, "Checked", True)
                Next
            End If
        Catch oEx As Exception
            Application.LogHandledError(oEx)
        End Try
    End Sub
    Private Sub UnTagAll(oGridName As DevExpress.Xpf.Grid.GridControl)
        Try
            If oGridName.VisibleRowCount > 0 Then
                Dim i As Integer
                For i = 0 To oGridName.VisibleRowCount - 1
                    oGridName.SetCellValue(i, "Checked", False)
                Next
            End If
        Catch oEx As Exception
            Application.LogHandledError(oEx)
        End Try
    End Sub

    Private Sub dxgExcelPreviewTagAll_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        TagAll(dxgExcelPreview)

    End Sub
    Private Sub dxgExcelPreviewUnTagAll_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        UnTagAll(dxgExcelPreview)

    End Sub

    Private Sub chkLoadAllProfile_EditValueChanged(sender As System.Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        FetchProfileList()
    End Sub

    ''' <summary>
    ''' Shows the shared conversion error, naming the Excel column and the field type that failed.
    ''' </summary>
    Private Sub ShowConvertionError(ColumnToLookup As String, FieldType As String)
        Dim MessageButtons6 As New List(Of String)
        MessageButtons6 = New List(Of String)(New String() {hs.KHSkin.GetResourceString("OkButton")})
        ShowMessage(Window.GetWindow(Me),
                    ResCode.GetResourceString("ConvertionError", ColumnToLookup, FieldType),
                    ResCode.GetResourceString("ErrorHeader"),
                    hs.IconType.Exclamation,
                    MessageButtons6,
                    Nothing,
                    1)
    End Sub

    ''' <summary>
    ''' Checks the entry being added against every source preview row before btnAdd_Click accepts
    ''' it. Type "Text/20" gives the type "Text" and a limit of "20"; a type with no "/" leaves the
    ''' limit at "0". The first value that fails numeric or date conversion shows an error and
    ''' returns False. A text value over the limit moves focus to that row and shows a warning, then
    ''' stops checking without clearing the flag, so the mapping is still added.
    ''' </summary>
    Public Function ValidateExcelData() As Boolean
        Dim ResultFlag As Boolean
        ResultFlag = True

        Dim ExcelColumn As String = txtExcelColumn.Text
        Dim TableName As String = cmbTables.EditValue
        Dim FieldName As String = cmbFields.EditValue
        Dim rv As DataRowView = CType(cmbFields.SelectedItems(0), DataRowView)
        Dim strtype As String = rv("Type").ToString
        Dim arr As String() = strtype.Split("/"c)
        Dim FieldType As String = arr(0)
        Dim Fieldlength As String = 0
        If arr.Length > 1 Then
            Fieldlength = arr(1)
        End If
        For i As Integer = 0 To dxgSourcePreview.VisibleRowCount - 1 Step 1
            Dim ColumnToLookup As String = GetColumnName(ExcelColumn)
            Dim CelValue As String = String.Empty
            If Not dxgSourcePreview.GetCellValue(i, ColumnToLookup) Is Nothing Then
                CelValue = dxgSourcePreview.GetCellValue(i, ColumnToLookup).ToString
            End If

            ' A column entry that is not a single letter is treated as a formula, and its combined
            ' cell text is checked instead.
            If ColumnToLookup = String.Empty Then
                Dim drv As DataRowView = dxgSourcePreview.GetRow(i)
                CelValue = GetDataFromExcelRows(drv, ExcelColumn, "Address")
            End If
            If Not CelValue.Trim.Length = 0 Then


                Try
                    If FieldType.ToLower.IndexOf("numeric") = 0 Then
                        Try
                            Dim dResult As Decimal
                            Dim NumString As String = CelValue.Replace("""", "")
                            dResult = Decimal.Parse(NumString, NumberStyles.Currency)
                        Catch ex As Exception
                            Dim ConvertPattern As String = "[$€¥₹]"
                            ' A currency sign alone does not fail the row; the sign is removed and
                            ' the value is accepted for this check.
                            If Regex.Match(CelValue, ConvertPattern).Success Then
                                CelValue = CelValue.Replace(Regex.Match(CelValue, ConvertPattern).Value, "")
                            Else
                                ResultFlag = False
                                ShowConvertionError(ExcelColumn, FieldType)
                                GoTo Getout
                            End If

                        End Try
                    ElseIf FieldType.ToLower.IndexOf("date") = 0 Then
                        Dim dtResult As DateTime
                        dtResult = DateTime.Parse(CelValue)
                    Else
                        Dim CharResult As String
                        CharResult = CelValue
                    End If
                Catch ex As Exception
                    ShowConvertionError(ExcelColumn, FieldType)
                    ResultFlag = False
                    GoTo Getout
                End Try

                Try
                    Dim StrLength As Int32 = 0

                    If FieldType.ToLower.IndexOf("text") = 0 Then
                        StrLength = CelValue.Length
                        ' Compares the length with the limit text converted to a number. For a
                        ' "Text/20" field, a 25-character value triggers the warning.
                        If CelValue.Length > Fieldlength Then
                            dxgSourcePreview.SelectItem(i)
                            Me.dxgSourcePreview.View.Focus()
                            dxgSourcePreview.View.FocusedRowHandle = i
                            Dim MessageButtons6 As New List(Of String)
                            MessageButtons6 = New List(Of String)(New String() {hs.KHSkin.GetResourceString("OkButton")})
                            ShowMessage(Window.GetWindow(Me),
                                        ResCode.GetResourceString("TruncatedError", ExcelColumn, cmbFields.EditValue, Fieldlength),
                                        ResCode.GetResourceString("Warning"),
                                        hs.IconType.Warning,
                                        MessageButtons6,
                                        Nothing,
                                        1)
                            GoTo Getout
                        End If
                    End If

                Catch ex As Exception
                    MsgBox(ex.InnerException.ToString)
                End Try
            End If

        Next
Getout:
        Return ResultFlag
    End Function
    ''' <summary>
    ''' Adds the chosen first step to the given matter, copying the step's action code, status,
    ''' category, process type, description, priority, highlight, milestone type and flag from the
    ''' selected step row. The handler and their team come from the handler combo. Both combos must
    ''' have a selected row, which the defaults step enforces when a first step is set.
    ''' </summary>
    Private Sub AddFirstStepForHandler(CaseCode As String)
        Dim dtFirstStep As DataRowView = CType(cmbFirstStep.SelectedItems(0), DataRowView)
        Dim dtHandlerCode As DataRowView = CType(cmbHandleFirstStep.SelectedItems(0), DataRowView)
        Dim ResultParam As OleDbParameter = New OleDbParameter("@RESULT", "")
        ResultParam.Size = 20
        ResultParam.Direction = ParameterDirection.Output
        Dim myParamArray() As OleDbParameter = {New OleDbParameter("@CASECODE", CaseCode),
                                                New OleDbParameter("@ActionCode", Convert.ToString(dtFirstStep("ACTIONCODE"))),
                                                New OleDbParameter("@ACTIONSTATUS", Convert.ToString(dtFirstStep("STATUS"))),
                                                New OleDbParameter("@ACTIONTYPE", Convert.ToString(dtFirstStep("ACTIONCATEGORY"))),
                                                New OleDbParameter("@PROCESSTYPE", Convert.ToString(dtFirstStep("PROCESSTYPE"))),
                                                New OleDbParameter("@TEXT1", Convert.ToString(dtFirstStep("DESCRIPTION"))),
                                               New OleDbParameter("@TEXT2", DBNull.Value),
                                               New OleDbParameter("@PRIORITY", Convert.ToString(dtFirstStep("PRIORITY"))),
                                               New OleDbParameter("@HIGHLIGHTED", Convert.ToString(dtFirstStep("HIGHLIGHTED"))),
                                               New OleDbParameter("@MILESTEONETYPE", Convert.ToString(dtFirstStep("MILESTONETYPE"))),
                                               New OleDbParameter("@FNCODE", cmbHandleFirstStep.EditValue),
                                               New OleDbParameter("@TEAMCODE", Convert.ToString(dtHandlerCode("Team"))),
                                               New OleDbParameter("@FLAG", dtFirstStep("Flag")),
                                               ResultParam}
        DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseDiaryInsertAction"), myParamArray, True)
    End Sub


    Private Sub btnClearBranch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        cmbBranch.EditValue = ""

    End Sub

    ''' <summary>
    ''' Switching update mode off clears every row's matched matter code through ResetRows, so the
    ''' import creates new matters for all rows.
    ''' </summary>
    Private Sub chkUpdateExistingMatter_EditValueChanged(sender As System.Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If chkUpdateExistingMatter.IsChecked Then
            spUpdateExistingMatter.Visibility = Windows.Visibility.Visible
        Else
            spUpdateExistingMatter.Visibility = Windows.Visibility.Collapsed
            ResetRows()
        End If
    End Sub

    ''' <summary>
    ''' For each source row, the value built from the lookup formula is looked up in the chosen
    ''' matter field for gClientCode. The matter code that comes back is written into the row's
    ''' MatterCode cell. Rows that come back empty are later given new matters by ImportCaseProcess.
    ''' The lookup field and the lookup column are both required.
    ''' </summary>
    Private Sub btnValidate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If chkUpdateExistingMatter.IsChecked Then
            spRemark.Visibility = Windows.Visibility.Visible
        Else
            spRemark.Visibility = Windows.Visibility.Collapsed
        End If
        Dim MatterCode As String = String.Empty

        If dxgSourcePreview.VisibleRowCount > 0 Then
            If Not (cmbCheckField.EditValue Is Nothing Or txtLookupColumn.Text = String.Empty) Then
                lblError.Text = String.Empty
                For i As Integer = 0 To dxgSourcePreview.VisibleRowCount - 1 Step 1
                    Dim ResultParam As OleDbParameter = New OleDbParameter("@MatterCode", "")
                    Dim DRV As DataRowView = dxgSourcePreview.GetRow(i)
                    Dim myParamArray() As OleDbParameter = {New OleDbParameter("@CASECODE", gClientCode),
                                                New OleDbParameter("@FieldLookup", cmbCheckField.EditValue),
                                                New OleDbParameter("@ValueLookup", GetDataFromExcelRows(DRV, txtLookupColumn.Text, "Description")),
                                                ResultParam}
                    ResultParam.Direction = ParameterDirection.Output
                    ResultParam.Size = 20

                    DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseValidateRecords"), myParamArray, True)
                    MatterCode = ResultParam.Value.ToString
                    dxgSourcePreview.SetCellValue(i, "MatterCode", MatterCode)
                    dxgSourcePreview.RefreshRow(i)
                Next
            Else
                lblError.Text = ResCode.GetResourceString("FieldsRequired")
                spRemark.Visibility = Windows.Visibility.Collapsed

            End If
        Else
            lblError.Text = ResCode.GetResourceString("NoRowsToValidate")

        End If
    End Sub

    ''' <summary>
    ''' Clears MatterCode on every visible source row and hides the remark panel.
    ''' </summary>
    Private Sub ResetRows()
        For i As Integer = 0 To dxgSourcePreview.VisibleRowCount - 1 Step 1
            dxgSourcePreview.SetCellValue(i, "MatterCode", String.Empty)
            dxgSourcePreview.RefreshRow(i)
        Next
        spRemark.Visibility = Windows.Visibility.Collapsed
    End Sub


    ''' <summary>
    ''' Checks every mapping row of a loaded profile against every source preview row with the same
    ''' conversions as ValidateExcelData. A failure sets the result to False and stores the column
    ''' in ErrorColumn. Exit For ends only the inner row loop, so later mapping rows are still
    ''' checked and ErrorColumn ends as the last failing column. An over-long text value shows a
    ''' warning but does not change the result.
    ''' </summary>
    Public Function ValidateExcelDataProfileLoading() As Boolean
        Dim ResultFlag As Boolean
        ResultFlag = True
        For k As Integer = 0 To Me.dxgDestination.VisibleRowCount - 1 Step 1
            Dim ExcelColumn As String = Me.dxgDestination.GetCellValue(k, "ExcelColumn").ToString
            Dim TableName As String = Me.dxgDestination.GetCellValue(k, "Table").ToString
            Dim FieldName As String = dxgDestination.GetCellValue(k, "Field").ToString
            Dim strtype As String = dxgDestination.GetCellValue(k, "Type").ToString
            Dim arr As String() = strtype.Split("/"c)
            Dim FieldType As String = arr(0)
            Dim Fieldlength As String = 0
            If arr.Length > 1 Then
                Fieldlength = arr(1)
            End If
            For i As Integer = 0 To dxgSourcePreview.VisibleRowCount - 1 Step 1
                Dim ColumnToLookup As String = GetColumnName(ExcelColumn)
                Dim CelValue As String = String.Empty
                If Not dxgSourcePreview.GetCellValue(i, ColumnToLookup) Is Nothing Then
                    CelValue = dxgSourcePreview.GetCellValue(i, ColumnToLookup).ToString
                End If

                If ColumnToLookup = String.Empty Then
                    Dim drv As DataRowView = dxgSourcePreview.GetRow(i)
                    CelValue = GetDataFromExcelRows(drv, ExcelColumn, "Address")
                End If
                If Not CelValue.Trim.Length = 0 Then


                    Try
                        If FieldType.ToLower.IndexOf("numeric") = 0 Then
                            Try
                                Dim dResult As Decimal
                                Dim NumString As String = CelValue.Replace("""", "")
                                dResult = Decimal.Parse(NumString, NumberStyles.Currency)
                            Catch ex As Exception
                                Dim ConvertPattern As String = "[$€¥₹]"
                                If Regex.Match(CelValue, ConvertPattern).Success Then
                                    CelValue = CelValue.Replace(Regex.Match(CelValue, ConvertPattern).Value, "")
                                Else
                                    ResultFlag = False
                                    ErrorColumn = ExcelColumn
                                End If

                            End Try
                        ElseIf FieldType.ToLower.IndexOf("date") = 0 Then
                            Dim dtResult As DateTime
                            dtResult = DateTime.Parse(CelValue)
                        Else
                            Dim CharResult As String
                            CharResult = CelValue
                        End If
                    Catch ex As Exception
                        ResultFlag = False
                        ErrorColumn = ExcelColumn
                        Exit For
                    End Try

                    Try
                        Dim StrLength As Int32 = 0

                        If FieldType.ToLower.IndexOf("text") = 0 Then
                            StrLength = CelValue.Length
                            If CelValue.Length > Fieldlength Then
                                Me.dxgSourcePreview.SelectItem(i)
                                Me.dxgSourcePreview.View.Focus()
                                Me.dxgSourcePreview.View.FocusedRowHandle = i
                                Dim MessageButtons6 As New List(Of String)
                                MessageButtons6 = New List(Of String)(New String() {hs.KHSkin.GetResourceString("OkButton")})
                                ShowMessage(Window.GetWindow(Me),
                                            ResCode.GetResourceString("TruncatedError", ExcelColumn, FieldName, Fieldlength),
                                            ResCode.GetResourceString("Warning"),
                                            hs.IconType.Warning,
                                            MessageButtons6,
                                            Nothing,
                                            1)
                                Exit For
                            End If
                        End If

                    Catch ex As Exception
                        MsgBox(ex.InnerException.ToString)
                    End Try
                End If

            Next
        Next
        Return ResultFlag
    End Function


    ''' <summary>
    ''' Pressing the mouse anywhere on the client grid selects the existing-client option, so
    ''' picking a row is enough for step 0.
    ''' </summary>
    Private Sub dxggvClientList_PreviewMouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles dxggvClientList.PreviewMouseDown
        rbExistingClient.IsChecked = True

    End Sub
#End Region

End Class
