' Builds a report-criteria window from a table of parameter definitions, then passes the collected
' values to a Crystal Reports viewer. The constructor loads the current year and period.
' CreateDynamicParameter then resolves the report path, pre-parses coded defaults into
' ParsedCodes, and adds one input control per definition row to a single layout group, filling
' defaults through Syntax. A run starts when the button is pressed, or straight after loading for
' auto-run and e-mail export; CreateUI then reads every control back into a name/value table and
' checks required entries before the viewer opens. Closing resets the shared DynamicPageOpen flag,
' which the viewer's result event checks before it reopens a fresh copy of this dialog with the
' same arguments.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports obdanor.CustomExtensions
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid.LookUp
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports KeyhouseData

''' <summary>
''' A DXWindow dialog; each instance collects the criteria for one report.
''' </summary>
Public Class DynamicParameter
    Inherits DXWindow
    ''' <summary>
    ''' Used by every catch block that logs anything; set to Nothing during closing.
    ''' </summary>
    Dim err As ErrorLog = New ErrorLog()
    ''' <summary>
    ''' Data access object for every stored-procedure call in this class; it is disposed when the
    ''' window closes, so no query can run on this instance after that.
    ''' </summary>
    Dim obj As New KHData
    ''' <summary>
    ''' Shared parameter array, overwritten before each query that uses it.
    ''' </summary>
    Dim param() As OleDb.OleDbParameter
#Region "vars"
    ''' <summary>
    ''' The single group that holds every generated control, in creation order. CreateUI and the
    ''' ParameterValue override both walk its children, so each child must be a LayoutItem whose
    ''' Content is one input control.
    ''' </summary>
    Dim lay_group As LayoutGroup = New LayoutGroup
    ''' <summary>
    ''' Report id handed to the viewer; it is assigned from id only when the definitions are loaded
    ''' from the database.
    ''' </summary>
    Dim rid As String ' for the id of the parmas
    ''' <summary>
    ''' Receives the name of each lookup or matter box as it is built.
    ''' </summary>
    Dim textbox_name As String = ""
    ''' <summary>
    ''' Resolved report location handed to the viewer; CreateDynamicParameter builds it from the
    ''' file path and a base folder.
    ''' </summary>
    Dim _path As String = ""
    ''' <summary>
    ''' A non-empty value makes the report run as soon as the window loads.
    ''' </summary>
    Dim _AutoRun As String = ""
    ''' <summary>
    ''' Parameter definitions, one row per control, read by column name (Type, Control Type, Name,
    ''' Value, Default Value, User Prompt, Length, List Option, seqno) and, in CreateUI, by
    ''' position.
    ''' </summary>
    Dim dtDynamicParameter As New DataTable
    ''' <summary>
    ''' This field and the next five keep the constructor arguments, so that
    ''' oCReportResult_ResultReturned can build an identical new dialog.
    ''' </summary>
    Private _ReportID As Integer
    ''' <summary>
    ''' When this equals "Report", whether the window closes after a run depends on the report; any
    ''' other value closes it on every run.
    ''' </summary>
    Private _FromPage As String = ""
    ''' <summary>
    ''' Shared with each viewer this dialog opens; its ResultReturned event may reopen the dialog.
    ''' It is created once, on the first run.
    ''' </summary>
    Private WithEvents oCReportResult As CReportResult
    ''' <summary>
    ''' The viewer from the latest run; each run replaces it.
    ''' </summary>
    Public report As CRReport_viewer
    Private _Name As String
    Private _filepath As String
    Private _ParamTable As DataTable
    Private _ParameterValue As String
    Dim bLaunchApp As Boolean = False
    ''' <summary>
    ''' Set only by ExportToEmailAsPDF. A non-empty value makes the window run on load and close
    ''' after running, and it stops the result handler from reopening the dialog.
    ''' </summary>
    Private sExport As String
    Private sExportLocation As String
    Private sEmailRecipient As String
    Private sEmailSubject As String
    Private sEmailBody As String
    ''' <summary>
    ''' Attachment list and index from ExportToEmailAsPDF, passed on unchanged to the viewer's
    ''' export.
    ''' </summary>
    Private lEmailAttachments As List(Of String) = Nothing
    Private nEmailAttachmentIndex As Integer

    ''' <summary>
    ''' Maps each raw coded default (one that contains a colon) to the value the external parser
    ''' returned for it; Syntax looks here before trying its own keywords.
    ''' </summary>
    Private Property dictParsedCodes As Dictionary(Of String, String)
    ''' <summary>
    ''' Created on first read, so callers get an empty dictionary rather than Nothing unless Nothing
    ''' is assigned.
    ''' </summary>
    Public Property ParsedCodes As Dictionary(Of String, String)
        Get
            If dictParsedCodes Is Nothing Then
                dictParsedCodes = New Dictionary(Of String, String)
            End If
            Return dictParsedCodes
        End Get
        Set(value As Dictionary(Of String, String))
            dictParsedCodes = value
        End Set
    End Property
    Private Property nCurrentYear As Integer
    ''' <summary>
    ''' Filled by the constructor from ky_CurrentYearPeriod; it is 0 when the query gives no row or
    ''' a null. Syntax uses it for the year keywords.
    ''' </summary>
    Public Property CurrentYear As Integer
        Get
            Return nCurrentYear
        End Get
        Set(value As Integer)
            nCurrentYear = value
        End Set
    End Property
    Private Property nCurrentPeriod As Integer
    ''' <summary>
    ''' Filled alongside CurrentYear from the second column of the same row; 0 when missing or null.
    ''' </summary>
    Public Property CurrentPeriod As Integer
        Get
            Return nCurrentPeriod
        End Get
        Set(value As Integer)
            nCurrentPeriod = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' When name, filepath and ParamTable are all supplied, the definitions come from the caller
    ''' and no report lookup is made; otherwise everything is loaded by id. A non-empty
    ''' ParameterValue overrides control values after they are built.
    ''' </summary>
    Public Sub New(id As Integer,
                    Optional name As String = Nothing, Optional filepath As String = Nothing,
                    Optional ParamTable As DataTable = Nothing, Optional ParameterValue As String = "",
                    Optional AutoRun As String = "", Optional FromPage As String = "", Optional IsSupervisor As Boolean = True)
        ' This call is required by the designer.
        InitializeComponent()
        GetConnUserPwd()
        ' Marks a criteria dialog as open. Closing sets it back to 0, and the result handler
        ' reopens a dialog only when it is 0.
        DynamicPageOpen = 1
        ' Stored globally, so it also controls how the Handlers lookups below behave, and it is
        ' passed on when the dialog is reopened.
        Globals.IsSupervisor = IsSupervisor
        'assign parameter to dictParsedCodes
        ParsedCodes = New Dictionary(Of String, String)
        ' Year and period must be loaded before CreateDynamicParameter, because Syntax reads them
        ' while defaults are filled. Column 0 is the year and column 1 the period.
        Dim dtCurrent As DataTable = obj.FillDataTableWithoutTransaction("ky_CurrentYearPeriod")
        If Not dtCurrent Is Nothing Then
            If dtCurrent.Rows.Count > 0 Then
                ' A DBNull in either column gives 0, which Syntax treats as "no year known" for
                ' PREVIOUSYEAR() and NEXTYEAR().
                CurrentYear = IIf(IsDBNull(dtCurrent.Rows(0)(0)), 0, dtCurrent.Rows(0)(0))
                CurrentPeriod = IIf(IsDBNull(dtCurrent.Rows(0)(1)), 0, dtCurrent.Rows(0)(1))
            End If

            dtCurrent.Dispose()
            dtCurrent = Nothing
        End If
        ' Controls are built here, before the fields below are stored. The build does not read
        ' those fields, and the run itself waits for Loaded or the button.
        CreateDynamicParameter(id, name, filepath, ParamTable, ParameterValue)
        _FromPage = FromPage
        ' An empty AutoRun leaves _AutoRun as its initial empty string, so the dialog waits for
        ' the user.
        If AutoRun <> "" Then
            _AutoRun = AutoRun
        End If
        _ReportID = id
        _Name = name
        _filepath = filepath
        _ParamTable = ParamTable
        _ParameterValue = ParameterValue

    End Sub
#Region "functions"
    ''' <summary>
    ''' Attached to numeric text boxes. Setting Handled stops any key that is neither a digit, a
    ''' minus key nor an action key, so the decimal point is blocked and only whole numbers can be
    ''' typed.
    ''' </summary>
    Private Sub on_keypress(sender As Object, e As System.Windows.Input.KeyEventArgs)
        e.Handled = Not (IsNumberKey(e.Key) _
         OrElse IsActionKey(e.Key))
    End Sub

    ''' <summary>
    ''' Accepts the top-row and keypad digits plus both minus keys; for example Key.D5 and
    ''' Key.NumPad5 pass, and Key.OemPeriod does not.
    ''' </summary>
    Private Function IsNumberKey(ByVal inKey As Windows.Input.Key) As Boolean
        If (inKey >= Key.D0 AndAlso inKey <= Key.D9) _
         OrElse (inKey >= Key.NumPad0 AndAlso inKey <= Key.NumPad9) _
         OrElse inKey = Key.OemMinus OrElse inKey = Key.Subtract Then

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Editing and navigation keys always pass, and so does any key pressed while Alt is held,
    ''' which keeps Alt shortcuts working in numeric boxes.
    ''' </summary>
    Private Function IsActionKey(ByVal inKey As Windows.Input.Key) As Boolean
        Return inKey = Key.Delete OrElse inKey = Key.Back OrElse inKey = Key.Tab OrElse inKey = Key.Return _
         OrElse inKey = Key.Left OrElse inKey = Key.Right _
         OrElse (Keyboard.Modifiers And ModifierKeys.Alt) <> 0

    End Function

    ''' <summary>
    ''' Chooses which columns of the load_infiles result a lookup shows and which it stores, based
    ''' on the In File name. Matches are exact and case-sensitive. Unknown names fall back to CODE
    ''' for both, Matters clears both, and Client Groups uses mixed-case column names.
    ''' </summary>
    Private Sub get_infile_displaymember(name As String, lookup As LookUpEdit)
        If name = "Contacts" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE" 'newly added
        ElseIf name = "Matters" Then
            lookup.DisplayMember = ""
            lookup.ValueMember = ""
        ElseIf name = "Handlers" Then
            lookup.DisplayMember = "NAME"
            lookup.ValueMember = "CODE" 'newly added
        ElseIf name = "Team" Then
            lookup.DisplayMember = "NAME"
            lookup.ValueMember = "CODE"
        ElseIf name = "Departments" Then
            lookup.DisplayMember = "DESC"
            lookup.ValueMember = "CODE"
        ElseIf name = "WorkTypes" Then
            lookup.DisplayMember = "DESC"
            lookup.ValueMember = "CODE"
        ElseIf name = "Fee Earners" Then
            lookup.DisplayMember = "NAME"
            lookup.ValueMember = "CODE" 'newly added
        ElseIf name = "Partner" Then
            lookup.DisplayMember = "NAME"
            lookup.ValueMember = "CODE" 'newly added
        ElseIf name = "Nominal" Then
            lookup.DisplayMember = "DESCRIPTION"
            lookup.ValueMember = "CODE"
        ElseIf name = "Suppliers" Then
            lookup.DisplayMember = "NAME"
            lookup.ValueMember = "CODE"
        ElseIf name = "Client Groups" Then
            lookup.DisplayMember = "Name"
            lookup.ValueMember = "Code"
        ElseIf name = "Client Bank" Then
            lookup.DisplayMember = "DESCRIPTION"
            lookup.ValueMember = "CODE"
        ElseIf name = "Action" Then
            lookup.DisplayMember = "DESC"
            lookup.ValueMember = "ACTIONCODE"
        ElseIf name = "Task" Then
            lookup.DisplayMember = "DESC"
            lookup.ValueMember = "CODE"
        ElseIf name = "UndertakingStatus" Then
            ' This source stores the description itself rather than a code, so the report receives
            ' the status text.
            lookup.DisplayMember = "STATUSDESC"
            lookup.ValueMember = "STATUSDESC"
        ElseIf name = "CaseAssociates" Then
            lookup.DisplayMember = "NAME"
            lookup.ValueMember = "CODE"
        ElseIf name = "Item Types" Then
            lookup.DisplayMember = "DESCRIPTION"
            lookup.ValueMember = "CODE"
        ElseIf name = "Client Category Type" Then
            lookup.DisplayMember = "DESCRIPTION"
            lookup.ValueMember = "CODE"
        ElseIf name = "Branches" Then
            lookup.DisplayMember = "DESCRIPTION"
            lookup.ValueMember = "CODE"
        ElseIf name = "Fee Types" Then
            lookup.DisplayMember = "DESCRIPTION"
            lookup.ValueMember = "CODE"
        Else
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Also called by btn_run_Click_1 to close after a run, which raises Closing and resets
    ''' DynamicPageOpen.
    ''' </summary>
    Private Sub btn_close_Click_1(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Reads the controls back into a one-table DataSet with one Name/Value row per control, in
    ''' layout order, then rejects the run if any required parameter is empty. It returns Nothing
    ''' for a missing required value or for any error, which btn_run_Click_1 treats as "do not run".
    ''' </summary>
    Private Function CreateUI() As DataSet
        Dim ds As New DataSet
        Dim row As Integer = 0
        Try
            ds.Tables.Add()
            ds.Tables(0).Columns.Add("Name")
            ds.Tables(0).Columns.Add("Value")
            ' Every child is cast to LayoutItem, matching how CreateDynamicParameter adds them.
            For Each layitem As LayoutItem In lay_group.Children

                ds.Tables(0).Rows.Add()
                Dim id(), t As String
                ' The control kind comes from the control's ToString text split on dots, taking
                ' the first four letters of the fourth part. For example,
                ' "System.Windows.Controls.TextBox: abc" gives "Text", and
                ' "System.Windows.Controls.ComboBox Items.Count:2" gives "Comb".
                id = Split(layitem.Content.ToString, ".")
                t = ""
                Try
                    ' Text that yields fewer than four parts, or any error while splitting it,
                    ' counts as a date picker, so "Date" is the default kind.
                    t = "Date"
                    If Not id Is Nothing Then

                        If id.Count > 3 Then
                            t = Strings.Left(id(3).ToString, 4)
                        End If
                    End If
                Catch ex As Exception
                    t = "Date"
                End Try

                ' A kind other than these five leaves its row with no name and no value, but the
                ' row still takes its place in the table.
                If t = "Text" Then
                    ds.Tables(0).Rows(row).Item(0) = CType(layitem.Content, TextBox).Name
                    ds.Tables(0).Rows(row).Item(1) = CType(layitem.Content, TextBox).Text
                ElseIf t = "Date" Then
                    ds.Tables(0).Rows(row).Item(0) = CType(layitem.Content, DatePicker).Name
                    Try
                        ' An empty date leaves Value as DBNull, which the required check below
                        ' treats as empty.
                        If CType(layitem.Content, DatePicker).SelectedDate.HasValue Then
                            Dim selecteddate As Date = CType(layitem.Content, DatePicker).SelectedDate.Value
                            ' Dates are passed as text in year/month/day order, e.g. 5 March 2024
                            ' becomes 2024/03/05 when the culture's date separator is a slash.
                            ds.Tables(0).Rows(row).Item(1) = selecteddate.ToString("yyyy/MM/dd")
                        End If
                    Catch ex As Exception
                    End Try

                ElseIf t = "Comb" Then
                    ds.Tables(0).Rows(row).Item(0) = CType(layitem.Content, ComboBox).Name
                    ds.Tables(0).Rows(row).Item(1) = CType(layitem.Content, ComboBox).Text
                ElseIf t = "Look" Then
                    ds.Tables(0).Rows(row).Item(0) = CType(layitem.Content, LookUpEdit).Name
                    ' Stores EditValue, which holds the ValueMember column chosen in
                    ' get_infile_displaymember rather than the displayed text.
                    ds.Tables(0).Rows(row).Item(1) = CType(layitem.Content, DevExpress.Xpf.Editors.LookUpEditBase).EditValue
                ElseIf t = "Chec" Then
                    ds.Tables(0).Rows(row).Item(0) = CType(layitem.Content, CheckBox).Name
                    ' An unchecked box leaves Value empty rather than storing "N", so a required
                    ' check box counts as filled only when ticked.
                    If CType(layitem.Content, CheckBox).IsChecked Then
                        ds.Tables(0).Rows(row).Item(1) = "Y"
                    End If
                End If
                ' The row index advances for every child, matched or not, so the DataSet rows stay
                ' aligned with the layout children.
                row += 1
            Next
            'check the required parameters against the values on the UI
            For Each r As DataRow In dtDynamicParameter.Rows
                ' Column 8 holding "Yes" marks a required parameter. Column 2 is compared with
                ' each control name, and column 1 supplies the text of the prompt.
                If r(8).ToString.Trim = "Yes" Then
                    'loop all on the UI
                    For Each rds As DataRow In ds.Tables(0).Rows
                        If rds(0).ToString = r(2).ToString Then
                            If String.IsNullOrEmpty(rds(1).ToString) Then
                                ' Only the first empty required entry is reported, and checking
                                ' stops there; no report runs.
                                MessageBox.Show("Please " & Convert.ToString(r(1)))
                                Return Nothing
                            End If
                        End If
                    Next
                End If

            Next


        Catch ex As Exception
            err.LogError(ex)
            ' On any error the failure is logged and Nothing is returned, so no report runs.
            Return Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Builds the viewer from the collected criteria, starts any pending e-mail export, decides
    ''' whether this dialog closes, then shows the viewer with the shared result object attached.
    ''' Any error is logged, and no viewer is shown.
    ''' </summary>
    Private Sub btn_run_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            ' CreateUI runs here, so values are collected and required entries are checked before
            ' the viewer is created.
            Dim dsCriteria As DataSet = CreateUI()
            If dsCriteria Is Nothing Then Exit Sub
            ' rid and _path were set by CreateDynamicParameter; the criteria table is exactly as
            ' CreateUI built it.
            report = New CRReport_viewer(dsCriteria, rid, _path)
            ' Kept across runs, so the same object, and this window's handler for it, serve every
            ' viewer opened from this dialog.
            If oCReportResult Is Nothing Then
                oCReportResult = New CReportResult()
            End If

            ' This branch is taken only when ExportToEmailAsPDF was called on this instance before
            ' it loaded.
            If sExport = "ExportToEmailAsPDF" Then
                report.ExportToEmailAsPDF(sEmailRecipient, sEmailSubject, sEmailBody, lEmailAttachments, nEmailAttachmentIndex)
            End If

            ' From the report list, the dialog stays open after an ordinary run so the criteria
            ' can be changed, but it closes for burst reports (report_type B), auto-run or export.
            ' From any other page it always closes.
            If _FromPage = "Report" Then
                'check if the report is a burst report
                Dim param0(0) As OleDb.OleDbParameter
                ' A local parameter array is used here, so the shared param field is left
                ' untouched.
                param0(0) = New OleDb.OleDbParameter("@ReportID", _ReportID)
                Dim dt_BurstReport As DataTable = obj.FillDataTableWithoutTransaction("ky_NETGetReportDetails", param0)
                ' Rows(0) expects ky_NETGetReportDetails to return a row for this id; an empty
                ' result raises an error that the catch logs, and the viewer is then not shown.
                If dt_BurstReport.Rows(0).Item("report_type").ToString.Trim = "B" Or _AutoRun <> "" Or Not String.IsNullOrEmpty(sExport) Then
                    ' Closing runs the Closing handler, which disposes obj and sets
                    ' DynamicPageOpen to 0; nothing after this point queries the database.
                    btn_close_Click_1(sender, e)
                End If
            Else
                btn_close_Click_1(sender, e)
            End If
            ' The viewer gets the same object this window listens to, so its ResultReturned event
            ' reaches oCReportResult_ResultReturned here.
            report.oCReportResult = oCReportResult
            report.Show()
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub
    Private Sub oCReportResult_ResultReturned() Handles oCReportResult.ResultReturned
        ' Reopens the criteria dialog only once this one has closed, and only for interactive
        ' runs; exports never reopen it. The new instance keeps the current supervisor flag.
        If DynamicPageOpen = 0 And String.IsNullOrEmpty(sExport) Then
            ' The original constructor arguments are reused, so the new dialog rebuilds the same
            ' controls and ParameterValue overrides; values typed into this dialog are not carried
            ' over.
            Dim DynamicParameter As New DynamicParameter(_ReportID, _Name, _filepath, _ParamTable, _ParameterValue, _AutoRun, _FromPage, Globals.IsSupervisor)
            ' ShowDialog blocks until the reopened dialog is closed.
            DynamicParameter.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Runs the matter search when the box gets focus, and on a mouse-down in a box that has it. A
    ''' returned code replaces the box text, and an empty result leaves the text as it was.
    ''' </summary>
    Private Sub AdvanceMatterSearch(sender As Object, e As RoutedEventArgs)
        ' Stays empty unless the search call writes a matter code back into it.
        Dim sMatterCode As String = ""
        ' A press on a box without focus is left to GotFocus, so the search opens once.
        If e.RoutedEvent Is UIElement.PreviewMouseDownEvent AndAlso Not CType(sender, ComboBox).IsKeyboardFocusWithin Then Exit Sub
        EventOwner.RaiseDoMatterSearch(Window.GetWindow(Me), sMatterCode)
        If Not String.IsNullOrEmpty(sMatterCode) Then
            Try
                ' An error while setting the text is ignored, and the earlier text stays.
                CType(sender, ComboBox).Text = sMatterCode
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Must be called after construction and before the window loads: Loaded sees sExport and runs
    ''' at once, and the run passes these values to the viewer's own ExportToEmailAsPDF. The list
    ''' must contain an entry at nAttachmentIndex, because it is indexed here.
    ''' </summary>
    Public Sub ExportToEmailAsPDF(sRecipient As String, sSubject As String, sBody As String, lAttachments As List(Of String), nAttachmentIndex As Integer)
        sEmailRecipient = sRecipient
        sEmailSubject = sSubject
        sEmailBody = sBody
        lEmailAttachments = lAttachments
        nEmailAttachmentIndex = nAttachmentIndex
        sExport = "ExportToEmailAsPDF"
        sExportLocation = lAttachments(nAttachmentIndex)
        bLaunchApp = False
    End Sub

    ''' <summary>
    ''' Runs without user input when AutoRun was given or an export is pending, and the run then
    ''' closes the window.
    ''' </summary>
    Private Sub DynamicParameter_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If _AutoRun <> "" Or Not String.IsNullOrEmpty(sExport) Then 'button is disclosed from list screen and the report is an auto run report
                btn_run_Click_1(sender, e)
            End If
        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Definitions come from one of two sources. When filename, filepath and paramdata are all
    ''' given, they are used as they are and the title is filename. Otherwise the report name, file
    ''' and definitions are loaded by id, and the method ends without building controls if either
    ''' query returns nothing. Either way the report path is resolved by the same rule, one control
    ''' per row is added to lay_group, and ParameterValue overrides are applied last.
    ''' </summary>
    Private Sub CreateDynamicParameter(id As Integer, Optional filename As String = "", Optional filepath As String = "", Optional paramdata As DataTable = Nothing, Optional ParameterValue As String = "")

        Try
            If filename <> "" And filepath <> "" And Not IsNothing(paramdata) Then 'just to avoid unnecessary query to the server
                ' _path starts as the directory part of filepath. An empty directory part means
                ' filepath is a bare file name that must be joined to a base folder below.
                _path = Path.GetDirectoryName(filepath)
                Dim DefaultReportPath As String = ""
                param = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@paramid", "DefaultReportpath")}
                ' Reads KeyValue from the first settings row. A missing row or any other failure
                ' is ignored and leaves the default path empty, which selects the executable's
                ' ReportsCR folder below.
                Try
                    DefaultReportPath = obj.FillDataTableWithoutTransaction("Ky_NETReportGetSettings", param).Rows(0)("KeyValue")
                Catch
                End Try

                ' Example: with the setting C:\Reports and filepath Aged.rpt, the directory part
                ' is empty, so _path becomes C:\Reports\Aged.rpt. With filepath D:\Rpt\Aged.rpt,
                ' the directory part is D:\Rpt, and _path is filepath unchanged.
                If IIf(IsDBNull(DefaultReportPath), "", DefaultReportPath) <> "" Then
                    If _path = "" Or _path Is Nothing Then
                        _path = DefaultReportPath & "\" & filepath
                    Else
                        _path = filepath
                    End If
                Else
                    If _path = "" Or _path Is Nothing Then
                        _path = obj.KeyhouseExePath & "\" & "ReportsCR" & "\" & filepath
                    Else
                        _path = filepath
                    End If
                End If
                dtDynamicParameter = paramdata
                Title = filename
            Else
                Dim dt As New DataTable
                ' @report_type is a single string holding a quoted list of type codes, and
                ' @Supervisor is always "No" here.
                param = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@id", id),
                                                    New OleDb.OleDbParameter("@report_type", "'S','B','U','P'"),
                                                    New OleDb.OleDbParameter("@UserCode", GetUserCode),
                                                    New OleDb.OleDbParameter("@Supervisor", "No")
                                                   }
                dt = obj.FillDataTableWithoutTransaction("Load_reports_name", param)
                If dt Is Nothing Then
                    Exit Sub
                Else
                    If dt.Rows.Count = 0 Then
                        Exit Sub
                    End If
                End If

                ' Column 1 of the first report row is the window title, and column 2 is the report
                ' file, which is resolved by the same rule as in the other branch.
                Title = dt.Rows(0).Item(1).ToString
                _path = Path.GetDirectoryName(Convert.ToString(dt.Rows(0).Item(2)))
                Dim DefaultReportPath As String = ""
                param = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@paramid", "DefaultReportpath")}
                Try
                    DefaultReportPath = obj.FillDataTableWithoutTransaction("Ky_NETReportGetSettings", param).Rows(0)("KeyValue")
                Catch
                End Try
                If IIf(IsDBNull(DefaultReportPath), "", DefaultReportPath) <> "" Then
                    If _path = "" Or _path = Nothing Then
                        _path = DefaultReportPath & "\" & Convert.ToString(dt.Rows(0).Item(2))
                    Else
                        _path = Convert.ToString(dt.Rows(0).Item(2))
                    End If
                Else
                    If _path = "" Or _path = Nothing Then
                        _path = obj.KeyhouseExePath() & "\ReportsCR\" & Convert.ToString(dt.Rows(0).Item(2))
                    Else
                        _path = Convert.ToString(dt.Rows(0).Item(2))
                    End If
                End If
                param = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@id", id)}
                ' An empty definitions result ends the method before any control is built, which
                ' leaves the window with no inputs.
                dtDynamicParameter = obj.FillDataTableWithoutTransaction("load_parameters", param)
                If dtDynamicParameter Is Nothing Then
                    Exit Sub
                Else
                    If dtDynamicParameter.Rows.Count = 0 Then
                        Exit Sub
                    End If
                End If
                rid = id
            End If

            _title.Content = "Enter Report Criteria"
            ' Any earlier content is removed; lay_group is added back once all its controls exist.
            LayoutControl1.Children.Clear()
            lay_group.Header = "Add Parameter"
            lay_group.Orientation = Orientation.Vertical
            If dtDynamicParameter.Rows.Count <> 0 Then
                dtDynamicParameter.DefaultView.Sort = "seqno ASC"
                Dim name As String = ""
                Dim sdefaultVal As String = ""

                ' First pass: gathers each distinct Default Value that contains a colon, so they
                ' can all be parsed in one call rather than once per control.
                Dim lParseCode As New List(Of String)
                For r = 0 To dtDynamicParameter.Rows.Count - 1
                    sdefaultVal = ""
                    With dtDynamicParameter.Rows(r)
                        If .Item("Default Value") IsNot Nothing Then
                            If Not String.IsNullOrEmpty(.Item("Default Value")) Then
                                sdefaultVal = .Item("Default Value").ToString
                                If sdefaultVal.Contains(":") Then
                                    If Not lParseCode.Contains(sdefaultVal) Then
                                        lParseCode.Add(sdefaultVal)
                                    End If
                                End If
                            End If
                        End If
                    End With
                Next


                If lParseCode.Count > 0 Then
                    ' The parser results are paired with the inputs by position, so it must return
                    ' one result per code in the same order. Duplicate keys cannot reach Add,
                    ' because the list was de-duplicated.
                    Dim oParser As List(Of TelleVia.ParserOutput) = TelleVia.ParserOutput.ParseCode(lParseCode, Globals.CurrentHandler, "", "", "")
                    If oParser IsNot Nothing Then
                        For i As Integer = 0 To oParser.Count - 1
                            Dim z = oParser(i)
                            ParsedCodes.Add(lParseCode(i), oParser(i).Value)
                        Next
                    End If
                    oParser = Nothing
                End If
                lParseCode = Nothing
                ' Second pass: each row becomes one LayoutItem. Within each branch, Value is
                ' applied first, and a non-empty Default Value then overwrites it, through Syntax
                ' where it resolves and as raw text otherwise.
                For i = 0 To dtDynamicParameter.Rows.Count - 1 'assign each row
                    Try
                        ' Types other than Text, Date and Number produce no control.
                        Select Case dtDynamicParameter.Rows(i).Item("Type") 'Type
                            Case "Text"
                                ' Text rows with Control Type "Entry" and an In File source become
                                ' a lookup, or for Matters a combo box tied to the matter search;
                                ' other Text rows become a list, a check box or a plain text box.
                                If IIf(IsDBNull(dtDynamicParameter.Rows(i).Item("Control Type")), "", dtDynamicParameter.Rows(i).Item("Control Type")) = "Entry" And IIf(IsDBNull(dtDynamicParameter.Rows(i).Item("In File")), "", dtDynamicParameter.Rows(i).Item("In File")) <> "" Then ' Control Type
                                    If dtDynamicParameter.Rows(i).Item("In File") <> "Matters" Then
                                        Dim lookup As New DevExpress.Xpf.Grid.LookUp.LookUpEdit
                                        ' Control names keep only letters, digits, hyphens and
                                        ' slashes, e.g. "From Date" becomes "FromDate"; names in
                                        ' ParameterValue must match this stripped form.
                                        name = Regex.Replace(dtDynamicParameter.Rows(i).Item("Name"), "[^A-Za-z0-9\-/]", "") 'Name
                                        lookup.Name = Name
                                        lookup.StyleSettings = New SearchLookUpEditStyleSettings
                                        lookup.PopupWidth = 300
                                        lookup.IsEnabled = True
                                        lookup.IsTextEditable = True
                                        lookup.AllowNullInput = True
                                        lookup.NullText = String.Empty
                                        textbox_name = Name
                                        lookup.Height = 25
                                        lookup.Width = 150
                                        ReDim param(0)
                                        param(0) = New OleDb.OleDbParameter("@type", SqlDbType.VarChar)
                                        param(0).Value = dtDynamicParameter.Rows(i).Item("In File")
                                        Dim ds As New DataSet
                                        ' load_infiles returns the source list for the In File
                                        ' name, and its first table feeds the lookup.
                                        ds = obj.FillDataSetWithoutTransaction("load_infiles", param, True)
                                        Dim dt As New DataTable
                                        dt = ds.Tables(0)
                                        ' A blank first row, with "" for string columns and 0 for
                                        ' the others, lets the user choose no value.
                                        Dim row As DataRow = dt.NewRow
                                        Dim z As Integer = 0
                                        Do While z < dt.Columns.Count
                                            If dt.Columns(z).DataType.Name = "String" Then
                                                row(z) = ""
                                            Else
                                                row(z) = 0
                                            End If
                                            z += 1
                                        Loop
                                        dt.Rows.InsertAt(row, 0)
                                        lookup.ItemsSource = dt
                                        ' Display and value columns are chosen after ItemsSource
                                        ' is set, based on the In File name.
                                        get_infile_displaymember(dtDynamicParameter.Rows(i).Item("In File").ToString, lookup)
                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Value")) Then 'Value
                                            If dtDynamicParameter.Rows(i).Item("Value") <> "" Then
                                                lookup.EditValue = dtDynamicParameter.Rows(i).Item("Value")
                                            End If
                                        End If
                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then
                                            If dtDynamicParameter.Rows(i).Item("Default Value") <> "" Then
                                                ' Syntax returns Nothing for text it does not
                                                ' recognise, so a plain code such as ACC is used
                                                ' exactly as typed.
                                                Dim s1 = Syntax(dtDynamicParameter.Rows(i).Item("Default Value")) 'default value
                                                If Not s1 Is Nothing Then
                                                    lookup.EditValue = s1.ToString
                                                Else
                                                    lookup.EditValue = dtDynamicParameter.Rows(i).Item("Default Value").ToString
                                                End If
                                            End If
                                        End If

                                        If CType(dtDynamicParameter.Rows(i).Item("In File"), String) = "Handlers" Or CType(dtDynamicParameter.Rows(i).Item("In File"), String) = "Fee Earners" Or
                                           CType(dtDynamicParameter.Rows(i).Item("In File"), String) = "Partner" Then
                                            If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then
                                                ' Syntax does not handle CURRENTUSER(), so the raw
                                                ' text set above is replaced here by the current
                                                ' handler.
                                                If dtDynamicParameter.Rows(i).Item("Default Value").ToString.ToUpper = "CURRENTUSER()" Then
                                                    Try
                                                        lookup.EditValue = Globals.CurrentHandler
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                            End If
                                            If dtDynamicParameter.Rows(i).Item("In File").ToString = "Handlers" And Globals.IsSupervisor = False Then 'only supervisors can upload on behalf of handlers. other login users will only be restricted to their own uploads
                                                Try
                                                    lookup.EditValue = Globals.CurrentHandler
                                                    lookup.IsEnabled = False
                                                Catch ex As Exception
                                                End Try
                                            End If

                                        End If
                                        Dim lay As New LayoutItem
                                        lay.Content = lookup
                                        lay.Label = dtDynamicParameter.Rows(i).Item("User Prompt").ToString
                                        lay_group.Children.Add(lay)
                                        lookup = Nothing
                                        lay = Nothing
                                    Else
                                        Dim cbox As New ComboBox
                                        name = Regex.Replace(dtDynamicParameter.Rows(i).Item("Name"), "[^A-Za-z0-9\-/]", "") 'Name
                                        cbox.Name = Name
                                        textbox_name = Name
                                        ' Registering the name makes this combo box findable by
                                        ' name within the window's name scope.
                                        RegisterName(Name, cbox)
                                        cbox.Height = 25
                                        cbox.Width = 150
                                        cbox.IsEditable = True
                                        ' Both events call the same handler, which ignores a mouse
                                        ' press unless the box already has keyboard focus.
                                        AddHandler cbox.GotFocus, AddressOf AdvanceMatterSearch
                                        AddHandler cbox.PreviewMouseDown, AddressOf AdvanceMatterSearch
                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Value")) Then 'Value
                                            If dtDynamicParameter.Rows(i).Item("Value") <> "" Then
                                                cbox.Text = dtDynamicParameter.Rows(i).Item("Value")
                                            End If
                                        End If

                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then
                                            If dtDynamicParameter.Rows(i).Item("Default Value") <> "" Then
                                                Dim s1 = Syntax(dtDynamicParameter.Rows(i).Item("Default Value"))
                                                If Not s1 Is Nothing Then
                                                    cbox.Text = s1.ToString
                                                Else
                                                    cbox.Text = dtDynamicParameter.Rows(i).Item("Default Value").ToString
                                                End If
                                            End If
                                        End If
                                        Dim lay As New LayoutItem
                                        lay.Content = cbox
                                        lay.Label = dtDynamicParameter.Rows(i).Item("User Prompt").ToString
                                        lay_group.Children.Add(lay)
                                        cbox = Nothing
                                        lay = Nothing
                                    End If
                                Else
                                    ' List: the options come from List Option split on semicolons,
                                    ' e.g. "Yes;No;All" gives three items.
                                    If IIf(IsDBNull(dtDynamicParameter.Rows(i).Item("Control Type")), "", dtDynamicParameter.Rows(i).Item("Control Type")) = "List" Then ' Control Type
                                        Dim cbox As New ComboBox
                                        name = Regex.Replace(dtDynamicParameter.Rows(i).Item("Name"), "[^A-Za-z0-9\-/]", "") 'Name
                                        cbox.Name = Name
                                        cbox.Height = 25
                                        cbox.Width = 150
                                        Dim sArr As String()
                                        If dtDynamicParameter.Rows(i).Item("List Option") <> "" Then 'List Option
                                            sArr = Split(dtDynamicParameter.Rows(i).Item("List Option"), ";")
                                            For k As Integer = 0 To UBound(sArr)
                                                cbox.Items.Add(sArr(k))
                                            Next
                                        End If
                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Value")) Then 'Value
                                            If dtDynamicParameter.Rows(i).Item("Value") <> "" Then
                                                cbox.Text = dtDynamicParameter.Rows(i).Item("Value")
                                            End If
                                        End If

                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then
                                            If dtDynamicParameter.Rows(i).Item("Default Value") <> "" Then
                                                Dim s1 = Syntax(dtDynamicParameter.Rows(i).Item("Default Value"))
                                                If Not s1 Is Nothing Then
                                                    cbox.Text = s1.ToString
                                                Else
                                                    cbox.Text = dtDynamicParameter.Rows(i).Item("Default Value").ToString
                                                End If
                                            End If
                                        End If

                                        Dim lay As New LayoutItem
                                        lay.Content = cbox
                                        lay.Label = dtDynamicParameter.Rows(i).Item("User Prompt").ToString
                                        lay_group.Children.Add(lay)
                                        cbox = Nothing
                                        lay = Nothing
                                    ElseIf IIf(IsDBNull(dtDynamicParameter.Rows(i).Item("Control Type")), "", dtDynamicParameter.Rows(i).Item("Control Type")) = "Check Box" Then
                                        Dim check As New CheckBox
                                        name = Regex.Replace(dtDynamicParameter.Rows(i).Item("Name"), "[^A-Za-z0-9\-/]", "") 'Name
                                        check.Name = Name
                                        check.Height = 25
                                        check.Width = 150
                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Value")) Then 'Value
                                            If dtDynamicParameter.Rows(i).Item("Value") = "Y" Then
                                                check.IsChecked = True
                                            End If
                                        End If
                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then 'Default Value
                                            If dtDynamicParameter.Rows(i).Item("Default Value") <> "" Then
                                                Dim s1 = Syntax(dtDynamicParameter.Rows(i).Item("Default Value"))
                                                If Not s1 Is Nothing Then
                                                    If s1.ToString.ToUpper = "Y" Then
                                                        check.IsChecked = True
                                                    End If
                                                Else
                                                    If dtDynamicParameter.Rows(i).Item("Default Value").ToString.ToUpper = "Y" Then
                                                        check.IsChecked = True
                                                    End If
                                                End If

                                            End If
                                        End If
                                        Dim lay As New LayoutItem
                                        lay.Content = check
                                        lay.Label = dtDynamicParameter.Rows(i).Item("User Prompt").ToString
                                        lay_group.Children.Add(lay)
                                        check = Nothing
                                        lay = Nothing
                                    Else
                                        ' Any other Control Type gives a free-text box limited to
                                        ' Length characters.
                                        Dim tbox As New TextBox
                                        name = Regex.Replace(dtDynamicParameter.Rows(i).Item("Name"), "[^A-Za-z0-9\-/]", "") 'Name
                                        tbox.Name = Name
                                        tbox.Height = 25
                                        tbox.Width = 150
                                        tbox.MaxLength = dtDynamicParameter.Rows(i).Item("Length")
                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Value")) Then 'Value
                                            If dtDynamicParameter.Rows(i).Item("Value") <> "" Then
                                                tbox.Text = dtDynamicParameter.Rows(i).Item("Value")
                                            End If
                                        End If

                                        If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then
                                            If dtDynamicParameter.Rows(i).Item("Default Value") <> "" Then
                                                Dim s1 = Syntax(dtDynamicParameter.Rows(i).Item("Default Value"))
                                                If Not s1 Is Nothing Then
                                                    tbox.Text = s1.ToString
                                                Else
                                                    tbox.Text = dtDynamicParameter.Rows(i).Item("Default Value").ToString
                                                End If
                                            End If
                                        End If

                                        Dim lay As New LayoutItem
                                        lay.Content = tbox
                                        lay.Label = dtDynamicParameter.Rows(i).Item("User Prompt").ToString
                                        lay_group.Children.Add(lay)
                                        tbox = Nothing
                                        lay = Nothing
                                    End If
                                End If
                            ' Date rows ignore Value and use only Default Value, which must
                            ' resolve through Syntax to a date or to date text. A number such as
                            ' CURRENTYEAR() or an unrecognised code leaves the picker empty, and
                            ' conversion errors are swallowed.
                            Case "Date"
                                Dim dtpick As New DatePicker
                                name = Regex.Replace(dtDynamicParameter.Rows(i).Item("Name"), "[^A-Za-z0-9\-/]", "") 'Name
                                dtpick.Name = Name
                                dtpick.Height = 25
                                dtpick.Width = 150

                                If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then
                                    Try
                                        Dim s1 = Syntax(dtDynamicParameter.Rows(i).Item("Default Value").ToString)
                                        If Not s1 Is Nothing Then
                                            If s1.ToString <> "" Then
                                                If (TypeOf s1 Is DateTime) OrElse (TypeOf s1 Is Date) Then
                                                    dtpick.SelectedDate = s1
                                                End If
                                                If TypeOf s1 Is String Then
                                                    ' Date text from the parser is converted using the
                                                    ' current culture's date rules.
                                                    dtpick.SelectedDate = Convert.ToDateTime(s1)
                                                End If

                                            End If
                                        End If
                                    Catch exx As Exception
                                    End Try
                                End If

                                Dim lay As New LayoutItem
                                lay.Content = dtpick
                                lay.Label = dtDynamicParameter.Rows(i).Item("User Prompt").ToString
                                lay_group.Children.Add(lay)
                                dtpick = Nothing
                                lay = Nothing
                            Case "Number"
                                ' Number rows follow the same List and default rules as Text
                                ' lists, but other Control Types get a digits-only text box.
                                If IIf(IsDBNull(dtDynamicParameter.Rows(i).Item("Control Type")), "", dtDynamicParameter.Rows(i).Item("Control Type")) = "List" Then ' Control Type
                                    Dim cbox As New ComboBox
                                    name = Regex.Replace(dtDynamicParameter.Rows(i).Item("Name"), "[^A-Za-z0-9\-/]", "") 'Name
                                    cbox.Name = Name
                                    cbox.Height = 25
                                    cbox.Width = 150
                                    Dim sArr As String()
                                    If dtDynamicParameter.Rows(i).Item("List Option") <> "" Then 'List Option
                                        sArr = Split(dtDynamicParameter.Rows(i).Item("List Option"), ";")
                                        For k As Integer = 0 To UBound(sArr)
                                            cbox.Items.Add(sArr(k))
                                        Next
                                    End If
                                    If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Value")) Then 'Value
                                        If dtDynamicParameter.Rows(i).Item("Value") <> "" Then
                                            cbox.Text = dtDynamicParameter.Rows(i).Item("Value")
                                        End If
                                    End If

                                    If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then 'default value
                                        If dtDynamicParameter.Rows(i).Item("Default Value") <> "" Then
                                            Dim s1 = Syntax(dtDynamicParameter.Rows(i).Item("Default Value"))
                                            If Not s1 Is Nothing Then
                                                cbox.Text = s1.ToString
                                            Else
                                                cbox.Text = dtDynamicParameter.Rows(i).Item("Default Value").ToString
                                            End If
                                        End If
                                    End If

                                    Dim lay As New LayoutItem
                                    lay.Content = cbox
                                    lay.Label = dtDynamicParameter.Rows(i).Item("User Prompt").ToString
                                    lay_group.Children.Add(lay)
                                    cbox = Nothing
                                    lay = Nothing
                                Else
                                    Dim tbox As New TextBox
                                    name = Regex.Replace(dtDynamicParameter.Rows(i).Item("Name"), "[^A-Za-z0-9\-/]", "") 'Name
                                    tbox.Name = Name
                                    tbox.Height = 25
                                    tbox.Width = 150
                                    tbox.MaxLength = dtDynamicParameter.Rows(i).Item("Length")
                                    If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Value")) Then 'Value
                                        If dtDynamicParameter.Rows(i).Item("Value") <> "" Then
                                            tbox.Text = dtDynamicParameter.Rows(i).Item("Value")
                                        End If
                                    End If
                                    If Not IsDBNull(dtDynamicParameter.Rows(i).Item("Default Value")) Then 'default value
                                        If dtDynamicParameter.Rows(i).Item("Default Value") <> "" Then
                                            Dim sParameter = dtDynamicParameter.Rows(i).Item("Default Value").ToString.Trim
                                            ' !CurPeriod= and !CurYear= are resolved by SpSyntax
                                            ' on the server rather than by Syntax, and the trimmed
                                            ' text must match exactly.
                                            If sParameter = "!CurPeriod=" Then
                                                param = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@SyntaxType", "!CurPeriod=")}
                                                tbox.Text = obj.ExecuteScalar("SpSyntax", param, True).ToString
                                            ElseIf sParameter = "!CurYear=" Then
                                                param = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@SyntaxType", "!CurYear=")}
                                                tbox.Text = obj.ExecuteScalar("SpSyntax", param, True).ToString
                                            Else
                                                ' Unlike the other branches, an empty Syntax result
                                                ' here also falls back to the raw default.
                                                Dim s1 = Syntax(dtDynamicParameter.Rows(i).Item("Default Value").ToString)
                                                If Not s1 Is Nothing Then
                                                    If s1.ToString <> "" Then
                                                        tbox.Text = s1.ToString
                                                    Else
                                                        tbox.Text = dtDynamicParameter.Rows(i).Item("Default Value")
                                                    End If
                                                Else
                                                    tbox.Text = dtDynamicParameter.Rows(i).Item("Default Value")
                                                End If
                                            End If

                                        End If
                                    End If
                                    ' Limits typing in this box to whole numbers through
                                    ' on_keypress.
                                    AddHandler tbox.PreviewKeyDown, AddressOf on_keypress
                                    Dim lay As New LayoutItem
                                    lay.Content = tbox
                                    lay.Label = dtDynamicParameter.Rows(i).Item("User Prompt").ToString
                                    lay_group.Children.Add(lay)
                                    tbox = Nothing
                                    lay = Nothing
                                End If

                        End Select
                    Catch ex As Exception
                        ' A failing row is logged and skipped; later rows are still built, so the
                        ' layout simply lacks that one control.
                        err.LogError(ex)
                    End Try
                Next
                LayoutControl1.Children.Add(lay_group)
            End If

            ' ParameterValue is a semicolon list of name;value pairs, e.g.
            ' "FromDate;2024-01-31;Dept;ACC", in which even positions are control names and each
            ' is followed by its value. Every control is compared against every name, and a match
            ' overwrites whatever Value or default set.
            If ParameterValue <> "" Then ' override all values on the control if this is true
                Dim pval() As Object = Split(ParameterValue, ";") 'separate the text and values
                For Each layitem As LayoutItem In lay_group.Children 'get each layoutitem
                    For i As Integer = 0 To UBound(pval) ' look for every object in the name value pair
                        ' If the list ends with a name that has no value and matches a control,
                        ' reading the missing value fails; the outer handler logs it, and the
                        ' remaining overrides are skipped.
                        If i Mod 2 = 0 Then ' trap only for the name
                            Dim sParts(), t As String
                            ' Uses the same dot-split kind detection as CreateUI.
                            sParts = Split(layitem.Content.ToString, ".")
                            t = ""
                            Try
                                t = "Date"
                                If Not sParts Is Nothing Then

                                    If sParts.Count > 3 Then
                                        t = Strings.Left(sParts(3).ToString, 4)
                                    End If
                                End If
                            Catch ex As Exception
                                t = "Date"
                            End Try

                            If t = "Text" Then
                                If CType(layitem.Content, TextBox).Name = pval(i).ToString Then
                                    CType(layitem.Content, TextBox).Text = pval(i + 1)
                                End If
                            ElseIf t = "Date" Then
                                If CType(layitem.Content, DatePicker).Name = pval(i).ToString Then
                                    ' Dates are set through the picker's Text, so the value must
                                    ' be in a form the picker can parse.
                                    CType(layitem.Content, DatePicker).Text = pval(i + 1)
                                End If
                            ElseIf t = "Comb" Then
                                If CType(layitem.Content, ComboBox).Name = pval(i).ToString Then
                                    CType(layitem.Content, ComboBox).Text = pval(i + 1)
                                End If
                            ElseIf t = "Look" Then
                                If CType(layitem.Content, LookUpEdit).Name = pval(i).ToString Then
                                    CType(layitem.Content, DevExpress.Xpf.Editors.LookUpEditBase).EditValue = pval(i + 1)
                                End If
                            ElseIf t = "Chec" Then
                                If CType(layitem.Content, CheckBox).Name = pval(i).ToString Then
                                    ' Only "Y" ticks a box; any other value leaves it as it was,
                                    ' so an override cannot untick a default.
                                    If pval(i + 1).ToString = "Y" Then
                                        CType(layitem.Content, CheckBox).IsChecked = True

                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If


        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Setting DynamicPageOpen to 0 is what lets oCReportResult_ResultReturned reopen a dialog
    ''' later. obj is disposed here, so no query may run on this instance after closing. Any error
    ''' here is ignored and does not cancel the close.
    ''' </summary>
    Private Sub DynamicParameter_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            DynamicPageOpen = 0
            err = Nothing
            obj.Dispose()
            lay_group = Nothing
            dtDynamicParameter.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns a default-value expression into a value, or returns Nothing when it is not recognised.
    ''' Exact, case-sensitive matches in ParsedCodes win first; everything else is compared in upper
    ''' case, so today() and TODAY() mean the same. Callers fall back to the raw text when Nothing
    ''' comes back.
    ''' </summary>
    Private Function Syntax(ByVal Text As String)
        For Each pCode As KeyValuePair(Of String, String) In ParsedCodes
            If pCode.Key = Text Then
                Return pCode.Value
            End If
        Next
        Dim c As Object = Nothing
        Try
            Text = Text.ToUpper
            Select Case Text
                Case "TODAY()"
                    c = Date.Today
                Case "CURRENTYEAR()"
                    c = CurrentYear
                Case "PREVIOUSYEAR()"
                    ' With no current year loaded (0), PREVIOUSYEAR() and NEXTYEAR() give 0 rather
                    ' than -1 or 1.
                    If Not CurrentYear = 0 Then
                        c = CurrentYear - 1
                    Else
                        c = 0
                    End If
                Case "NEXTYEAR()"
                    If Not CurrentYear = 0 Then
                        c = CurrentYear + 1
                    Else
                        c = 0
                    End If
                Case "CURRENTPERIOD()"
                    c = CurrentPeriod
                Case "Handler()"
                    c = "ADM"
                Case Else
                    ' TODAY followed by a sign is an offset; the unit is WEEK, MONTH or YEAR,
                    ' tested in that order, and days when none is present.
                    If Text.Contains("TODAY") And (Text.Contains("+") Or Text.Contains("-")) Then
                        Dim nSign As Integer = Text.IndexOfAny(New Char() {"+"c, "-"c})
                        If Text.Contains("WEEK") Then
                            ' Example: TODAY()+2WEEK has its sign at index 7 and WEEK at index 9,
                            ' so the text between them is "+2"; Compute evaluates it to 2, and the
                            ' date moves 14 days ahead.
                            Dim nterval As String = Text.Substring(nSign, Text.LastIndexOf("WEEK") - nSign)
                            Dim dt As DataTable = New DataTable()
                            Dim v As Object = dt.Compute(nterval, Math.Sin(6))
                            c = Date.Today.AddDays(Convert.ToInt32(v) * 7)
                        ElseIf Text.Contains("MONTH") Then
                            Dim nterval As String = Text.Substring(nSign, Text.LastIndexOf("MONTH") - nSign)
                            Dim dt As DataTable = New DataTable()
                            Dim v As Object = dt.Compute(nterval, Math.Sin(6))
                            ' For example, TODAY()-1MONTH takes "-1" and moves back one calendar
                            ' month.
                            c = Date.Today.AddMonths(Convert.ToInt32(v))
                        ElseIf Text.Contains("YEAR") Then
                            Dim nterval As String = Text.Substring(nSign, Text.LastIndexOf("YEAR") - nSign)
                            Dim dt As DataTable = New DataTable()
                            Dim v As Object = dt.Compute(nterval, Math.Sin(6))
                            c = Date.Today.AddYears(Convert.ToInt32(v))
                        Else
                            ' Without a unit, everything after the seven characters of TODAY() is
                            ' the day offset: TODAY()+3 gives "+3", three days ahead.
                            Dim nterval As String = Text.Substring("today()".Count)
                            Dim dt As DataTable = New DataTable()
                            Dim v As Object = dt.Compute(nterval, Math.Sin(6))
                            c = Date.Today.AddDays(Convert.ToInt32(v))
                        End If
                    ElseIf Text.Contains("CURRENTYEAR") And (Text.Contains("+") Or Text.Contains("-")) Then
                        ' Everything after CURRENTYEAR() is evaluated and added, e.g.
                        ' CURRENTYEAR()-1 with a current year of 2020 gives 2019.
                        Dim nterval As String = Text.Substring("CURRENTYEAR()".Count)
                        Dim dt As DataTable = New DataTable()
                        Dim v As Object = dt.Compute(nterval, Math.Sin(6))
                        c = CurrentYear + Convert.ToInt32(v)
                    End If
            End Select
        Catch ex As Exception
            ' Errors such as an offset that cannot be evaluated are logged, and the method returns
            ' Nothing.
            err.LogError(ex)
        End Try
        Return c
    End Function

#Region "functions to be merged later" 'so that the custom functions could be called by any other report launching

    ''' <summary>
    ''' Sets sender's EditValue to a VAT return reference for the report id taken from this window's
    ''' Tag. The id is the Tag with its last trimmed character removed, e.g. "45X" gives "45".
    ''' sender is late bound, so it must expose EditValue; any error is ignored, and no value is
    ''' returned.
    ''' </summary>
    Function CustomUploadReports(sender As Object, e As RoutedEventArgs)
        Try

            Dim len = Me.Tag.Trim.Length - 1
            Dim id As String = Me.Tag.Remove(len, 1).Trim()
#Region "Vat Returns"


            'assign the date ranges here
            Dim dt As New DataTable
            param = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@id", id)}
            dt = obj.FillDataTableWithoutTransaction("ky_NETCheckVATXMLReporting", param)
            ' No rows means no reference, and sender is left unchanged.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then

            Else
                Dim vatreturnref As Object = ""
                If (Not dt Is Nothing) Then
                    ' Each pass overwrites the previous value, so only column 5 of the last row is
                    ' used.
                    For i As Integer = 0 To dt.Rows.Count - 1
                        vatreturnref = dt.Rows(i)(5)
                    Next
                    If vatreturnref IsNot Nothing Or vatreturnref <> "" Then
                        sender.EditValue = vatreturnref
                    End If
                End If
            End If

#End Region
        Catch ex As Exception

        End Try

    End Function
#End Region


End Class
