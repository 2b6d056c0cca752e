' A WPF dialog that adds or changes one user-defined field record and writes it through one named
' SQL statement. The record holds a type, prompt, length, format, default, validation rule and
' several flags. The status string passed to the constructor picks the mode: "False" makes the
' load step read the stored record by file prefix and field name and lock those two keys, while
' other values leave the form blank for a new entry. Two side lists depend on the field name typed
' in txtName: the "in list" validation codes in GridValidate and the documents in gvDocument. Each
' is reloaded by querying with that name after an add, change or delete done through a child
' dialog, while the type combo enables and limits the other editors.
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors
Imports System.Windows.Threading
Imports System.Windows.Interop
Imports System.Windows
Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports DevExpress.Xpf.Controls
Imports System.ComponentModel
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports System.Data.OleDb

Public Class AddDocumentAssistDialog
    Implements IDialog
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Field name key of the record to edit; only LoadData reads it, and it trims the value before
    ''' querying.
    ''' </summary>
    Private _FieldName As String
    Private WithEvents m_oME As Window
    Private _Status As String
    Private _FilePrefix As String
    ''' <summary>
    ''' Caller tag; "SystemFields" shows the Other panel with three extra type names at construction
    ''' and lets a stored Document type show its document grid in LoadData.
    ''' </summary>
    Private _From As String
    ''' <summary>
    ''' Created anew on each qualifying click in dpAddContact_MouseUp_1, so every such click
    ''' replaces the previous timer reference.
    ''' </summary>
    Private WithEvents tmrClickedRibbonBarItem As DispatcherTimer

    ''' <summary>
    ''' Holds the dpTimeLedger_ grid that most recently started the timer.
    ''' </summary>
    Private m_oGrid As Grid
    ''' <summary>
    ''' Shared across all instances of the dialog: EditDocument writes the pre-edit document name
    ''' here before opening its child, so the value belongs to whichever edit was started last.
    ''' </summary>
    Public Shared Property OldDoc As String = ""
    Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' Reloads the list grid for the current name, fills the prefix choices and defaults the prefix
    ''' to "UDF:". In edit mode LoadData then overwrites that default with the stored record. Name
    ''' and prefix become read-only because LoadData looked the record up by exactly those two
    ''' values.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        oDlg.FormSubHeaderCaption.Text = ""
        GridLoad()
        cmbFilePrefix.ItemsSource = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("SystemFieldsFetch"), True)
        cmbFilePrefix.EditValue = "UDF:"

        If _Status = "False" Then

            Other.Visibility = Windows.Visibility.Visible
            LoadData()
            txtName.IsReadOnly = True
            cmbFilePrefix.IsEnabled = False
            cmbFilePrefix.IsReadOnly = True
        End If


    End Sub
    ''' <summary>
    ''' Only stores arguments and sets panel visibility; all data loading waits for AfterLoad, which
    ''' needs the named controls that InitializeComponent creates.
    ''' </summary>
    Public Sub New(ByVal status As String, Optional From As String = "", Optional ByVal Fileprfix As String = "", Optional ByVal fieldname As String = "")

        _Status = status
        _FilePrefix = Fileprfix
        _FieldName = fieldname
        _From = From
        Me.SetBinding(FrameworkElement.DataContextProperty, "DorreRa.KHSkin")
        InitializeComponent()
        ' With From = "SystemFields" the three type names are appended after whatever items the
        ' XAML already defines, so their indexes in cmbType_SelectedIndexChanged depend on that
        ' count.
        If From = "SystemFields" Then
            Other.Visibility = Windows.Visibility.Visible
            ' Add any initialization after the InitializeComponent() call.
            cmbType.Items.AddRange(New String() {"System", "Calculation", "Document"})

        Else
            Other.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub

    ''' <summary>
    ''' Validates, then saves. An empty name or prompt shows a warning and returns without touching
    ''' the database; the name is checked first, so with both empty only the name warning appears.
    ''' </summary>
    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Try

            If String.IsNullOrEmpty(txtName.Text) = True Then
                Dim lButtons As List(Of String) = New List(Of String)
                lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Dim nResult As Integer = ShowMessage(m_oME, ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("DocumentAssists"), MessageIcons.IconType.Warning, lButtons, Nothing, 1)
            ElseIf String.IsNullOrEmpty(txtScreenPrompt.Text) = True Then
                Dim lButtons As List(Of String) = New List(Of String)
                lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Dim nResult As Integer = ShowMessage(m_oME, ResCode.GetResourceString("ScreenPrompt"), ResCode.GetResourceString("DocumentAssists"), MessageIcons.IconType.Warning, lButtons, Nothing, 1)

            Else

                ' Radio buttons map to one-letter codes N, T, Y, L and R; with none checked the
                ' code stays empty. LoadData reads the same letters back into the same buttons.
                Dim Validation As String = ""
                If rdchecks.IsChecked = True Then
                    Validation = "N"
                ElseIf rdtureorfalse.IsChecked = True Then
                    Validation = "T"
                ElseIf rdYesorNo.IsChecked = True Then
                    Validation = "Y"
                ElseIf rdinlist.IsChecked = True Then
                    Validation = "L"
                ElseIf rdmustberange.IsChecked = True Then
                    Validation = "R"
                End If
                ' Twenty parameters, indexes 0 to 19. OleDb binds parameters by position rather
                ' than by name, so this order must match the placeholders in the
                ' InsertDocumentAssistValue statement; inserting or moving one entry shifts every
                ' later value.
                Dim oParams(19) As OleDbParameter

                oParams(0) = New OleDbParameter("@FILEPREFIX", cmbFilePrefix.EditValue)
                oParams(1) = New OleDbParameter("@FIELDNAME", txtName.Text.Trim)
                oParams(2) = New OleDbParameter("@TYPE", cmbType.EditValue)
                oParams(3) = New OleDbParameter("@PROMPT", txtScreenPrompt.Text.Trim)
                oParams(4) = New OleDbParameter("@LENGTH", SpinLength.Value)
                oParams(5) = New OleDbParameter("@DECMIAL", SpinDecimal.Value)
                oParams(6) = New OleDbParameter("@FORMAT", txtFormat.Text.Trim)
                oParams(7) = New OleDbParameter("@INITIALVALUE", txtDefaultValue.Text)
                ' The two calculated initial-value fields are always sent empty, and the category
                ' is always a database null.
                oParams(8) = New OleDbParameter("@CALCINITIALVALUE", "")
                oParams(9) = New OleDbParameter("@OVERRIDEINITIALVALUE", "")
                oParams(10) = New OleDbParameter("@REQUIRED", IIf(chkRequired.IsChecked, "Y", "N"))
                oParams(11) = New OleDbParameter("@VALIDATION", Validation)
                oParams(12) = New OleDbParameter("@LOW", spinlow.Value)
                oParams(13) = New OleDbParameter("@HIGH", spinHigh.Value)
                ' chkAlwaysPrompt travels in the HEIGHT column as "1" or "0"; LoadData reads
                ' HEIGHT back into the same checkbox.
                oParams(14) = New OleDbParameter("@HEIGHT", If(chkAlwaysPrompt.IsChecked = True, "1", "0"))
                oParams(15) = New OleDbParameter("@COMMON", IIf(chkcommon.IsChecked, "1", "0"))
                oParams(16) = New OleDbParameter("@UDFCategory", DBNull.Value)
                ' The same statement is used for adding and changing; the constructor's status
                ' string is passed through so the statement receives the mode.
                oParams(17) = New OleDbParameter("@Status", _Status)
                ' The formula text is saved here, while on load txtFormula is filled from the
                ' ACTUALNAME column.
                oParams(18) = New OleDbParameter("@Formula", txtFormula.Text.ToString().Trim())
                ' Lock is sent as the integer 1 or 0, unlike the string flags above; LoadData
                ' ticks chkLock when ISLock reads as 1.
                oParams(19) = New OleDbParameter("@Lock", If(chkLock.IsChecked = True, 1, 0))
                Dim oResult As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("InsertDocumentAssistValue"), oParams, True)
                ' Any scalar other than "True" is treated as message text and shown as a warning,
                ' and the dialog stays open so the user can correct the entry.
                If oResult <> "True" Then
                    Dim lButtons As List(Of String) = New List(Of String)
                    lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Dim nResult As Integer = ShowMessage(m_oME, oResult, ResCode.GetResourceString("DocumentAssists"), MessageIcons.IconType.Warning, lButtons, Nothing, 1)
                Else
                    ' Setting DialogResult to True is what makes the caller's ShowDialog return
                    ' True.
                    Me.DialogResult = True
                    Me.Hide()
                End If
            End If

        Catch ex As Exception
            ' Exceptions are only logged; the user sees no message and the dialog stays open.
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Re-enables the validation choices, default value and length/decimal editors and clears four
    ''' of the radio buttons, then narrows them by type index. Index 1 forces rdchecks and disables
    ''' every other validation choice, length and decimals. Index 2 allows length 1 to 18 (set to
    ''' 15) and decimals 0 to 2 (set to 2), and disables list, true/false, yes/no and the default
    ''' value. Index 5 alone shows the Document panel and reloads its grid; index 0 and every other
    ''' index give length 1 to 255, set to 20, with decimals off.
    ''' </summary>
    Private Sub cmbType_SelectedIndexChanged(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmbType.SelectedIndexChanged
        Try
            rdchecks.IsEnabled = True
            rdinlist.IsEnabled = True
            rdtureorfalse.IsEnabled = True
            rdYesorNo.IsEnabled = True
            rdmustberange.IsEnabled = True
            txtDefaultValue.IsEnabled = True

            rdinlist.IsChecked = False
            rdtureorfalse.IsChecked = False
            rdYesorNo.IsChecked = False
            rdmustberange.IsChecked = False
            SpinDecimal.IsEnabled = True
            SpinLength.IsEnabled = True
            ' High and low stay disabled here in every case; only checking rdmustberange turns
            ' them on, through its Checked handler.
            spinHigh.IsEnabled = False
            spinlow.IsEnabled = False
            Select Case cmbType.SelectedIndex
                Case 0
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False

                    SpinDecimal.IsEnabled = False
                    SpinLength.Text = 20
                    SpinLength.MaxValue = 255
                    SpinLength.MinValue = 1
                    Document.Visibility = Visibility.Hidden
                Case 1
                    SpinDecimal.IsEnabled = False
                    SpinLength.IsEnabled = False
                    rdchecks.IsChecked = True
                    rdmustberange.IsEnabled = False
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False
                    rdinlist.IsEnabled = False
                    rdtureorfalse.IsEnabled = False
                    rdYesorNo.IsEnabled = False
                    Document.Visibility = Windows.Visibility.Hidden
                Case 2
                    rdinlist.IsEnabled = False
                    rdtureorfalse.IsEnabled = False
                    rdYesorNo.IsEnabled = False
                    txtDefaultValue.IsEnabled = False
                    SpinLength.Text = 15
                    SpinDecimal.Text = 2
                    SpinLength.MaxValue = 18
                    SpinLength.MinValue = 1
                    SpinDecimal.MinValue = 0
                    SpinDecimal.MaxValue = 2
                    Document.Visibility = Visibility.Hidden
                Case 5

                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False

                    SpinDecimal.IsEnabled = False
                    SpinLength.Text = 20
                    SpinLength.MaxValue = 255
                    SpinLength.MinValue = 1
                    Document.Visibility = Windows.Visibility.Visible
                    LoadDocumentGrid()
                Case Else

                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False

                    SpinDecimal.IsEnabled = False
                    SpinLength.Text = 20
                    SpinLength.MaxValue = 255
                    SpinLength.MinValue = 1
                    Document.Visibility = Visibility.Hidden
            End Select
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both grids are keyed on the typed field name, so leaving the name box refreshes them for the
    ''' new name. The untrimmed text is queried here, while the child dialogs receive the trimmed
    ''' name.
    ''' </summary>
    Private Sub txtName_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles txtName.LostFocus
        GridLoad()
        LoadDocumentGrid()
    End Sub

    Private Sub rdmustberange_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdmustberange.Checked
        spinHigh.IsEnabled = True
        spinlow.IsEnabled = True
    End Sub

    Private Sub rdmustberange_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdmustberange.Unchecked
        spinHigh.IsEnabled = False
        spinlow.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Choosing "in list" enables the code grid and its button bar and reloads the codes for the
    ''' current name.
    ''' </summary>
    Private Sub rdinlist_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdinlist.Checked
        GridValidate.IsEnabled = True
        stBarButtons.IsEnabled = True
        GridLoad()
    End Sub

    Private Sub rdinlist_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdinlist.Unchecked
        GridValidate.IsEnabled = False
        stBarButtons.IsEnabled = False
    End Sub

    Private Sub btnExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Adds a list code. A name is required first because the child dialog is created with it;
    ''' "True" opens the child for a new code with an empty OldCode, and the list reloads only when
    ''' the child returns True.
    ''' </summary>
    Private Sub barSelectAction_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles barSelectAction.Click

        If String.IsNullOrEmpty(txtName.Text) = True Then
            Dim lButtons As List(Of String) = New List(Of String)
            lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim nResult As Integer = ShowMessage(m_oME, ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("DocumentAssists"), MessageIcons.IconType.Warning, lButtons, Nothing, 1)
        Else
            Dim oDlg As New ValidationItemDialog("True", txtName.Text.Trim)
            oDlg.OldCode = ""
            oDlg.Owner = Window.GetWindow(Me)
            If oDlg.ShowDialog() = True Then
                GridLoad()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Edits the focused code; nothing happens without one. The child gets "False", the current
    ''' code both as its text and as OldCode, and the description with a database null shown as
    ''' empty.
    ''' </summary>
    Private Sub barChangeAction_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles barChangeAction.Click

        If GridValidate.GetFocusedRowCellValue("CODE") Is Nothing Then

        Else

            Dim oDlg As New ValidationItemDialog("False", txtName.Text.Trim)
            oDlg.txtCode.Text = GridValidate.GetFocusedRowCellValue("CODE")
            oDlg.OldCode = If(String.IsNullOrEmpty(GridValidate.GetFocusedRowCellValue("CODE")) = True, "", GridValidate.GetFocusedRowCellValue("CODE"))
            oDlg.txtDescription.Text = If(GridValidate.GetFocusedRowCellValue("DESCRIPTION") Is DBNull.Value = True, "", GridValidate.GetFocusedRowCellValue("DESCRIPTION"))
            oDlg.Owner = Window.GetWindow(Me)
            If oDlg.ShowDialog() = True Then
                GridLoad()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Deletes the focused code at once, without a confirmation prompt, passing the row's own
    ''' FIELDNAME rather than the text box value. Only a "True" result reloads the grid; any other
    ''' result leaves it as it is.
    ''' </summary>
    Private Sub barDeleteAction_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles barDeleteAction.Click

        If GridValidate.GetFocusedRowCellValue("CODE") Is Nothing Then

        Else
            Dim oPara(1) As OleDbParameter
            oPara(0) = New OleDbParameter("@CODE", GridValidate.GetFocusedRowCellValue("CODE"))
            oPara(1) = New OleDbParameter("@FIELDNAME", GridValidate.GetFocusedRowCellValue("FIELDNAME"))

            Dim Result = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DeleteUDFList"), oPara, True)
            If Result = "True" Then
                GridLoad()
            Else

            End If

        End If


    End Sub

    ''' <summary>
    ''' Same steps as barSelectAction_Click, raised from the bar item instead of the button.
    ''' </summary>
    Private Sub add_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles add.ItemClick
        If String.IsNullOrEmpty(txtName.Text) = True Then
            Dim lButtons As List(Of String) = New List(Of String)
            lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim nResult As Integer = ShowMessage(m_oME, ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("DocumentAssists"), MessageIcons.IconType.Warning, lButtons, Nothing, 1)

        Else
            Dim oDlg As New ValidationItemDialog("True", txtName.Text.Trim)
            oDlg.OldCode = ""
            oDlg.Owner = Window.GetWindow(Me)
            If oDlg.ShowDialog() = True Then
                GridLoad()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same steps as barChangeAction_Click, raised from the bar item.
    ''' </summary>
    Private Sub Change_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles Change.ItemClick
        If GridValidate.GetFocusedRowCellValue("CODE") Is Nothing Then

        Else

            Dim oDlg As New ValidationItemDialog("False", txtName.Text.Trim)
            oDlg.txtCode.Text = GridValidate.GetFocusedRowCellValue("CODE")
            oDlg.OldCode = If(String.IsNullOrEmpty(GridValidate.GetFocusedRowCellValue("CODE")) = True, "", GridValidate.GetFocusedRowCellValue("CODE"))
            oDlg.txtDescription.Text = If(GridValidate.GetFocusedRowCellValue("DESCRIPTION") Is DBNull.Value = True, "", GridValidate.GetFocusedRowCellValue("DESCRIPTION"))
            oDlg.Owner = Window.GetWindow(Me)
            If oDlg.ShowDialog() = True Then
                GridLoad()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same steps as barDeleteAction_Click, raised from the bar item.
    ''' </summary>
    Private Sub Delete_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles Delete.ItemClick
        If GridValidate.GetFocusedRowCellValue("CODE") Is Nothing Then

        Else
            Dim oPara(1) As OleDbParameter
            oPara(0) = New OleDbParameter("@CODE", GridValidate.GetFocusedRowCellValue("CODE"))
            oPara(1) = New OleDbParameter("@FIELDNAME", GridValidate.GetFocusedRowCellValue("FIELDNAME"))

            Dim Result = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("DeleteUDFList"), oPara, True)
            If Result = "True" Then
                GridLoad()
            Else

            End If

        End If

    End Sub

    ''' <summary>
    ''' Double-clicking the list takes the same edit path as the change buttons.
    ''' </summary>
    Private Sub GridValidate_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GridValidate.MouseDoubleClick
        If GridValidate.GetFocusedRowCellValue("CODE") Is Nothing Then

        Else

            Dim oDlg As New ValidationItemDialog("False", txtName.Text.Trim)
            oDlg.txtCode.Text = GridValidate.GetFocusedRowCellValue("CODE")
            oDlg.OldCode = If(String.IsNullOrEmpty(GridValidate.GetFocusedRowCellValue("CODE")) = True, "", GridValidate.GetFocusedRowCellValue("CODE"))
            oDlg.txtDescription.Text = If(GridValidate.GetFocusedRowCellValue("DESCRIPTION") Is DBNull.Value = True, "", GridValidate.GetFocusedRowCellValue("DESCRIPTION"))
            oDlg.Owner = Window.GetWindow(Me)
            If oDlg.ShowDialog() = True Then
                GridLoad()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Mouse-up handler for the document action grids. Without a name a warning shows and the
    ''' General tab is selected so the user can type one. Senders that are not a Grid are ignored.
    ''' Other grids are dispatched by exact name to the add, edit or delete routine.
    ''' </summary>
    Private Sub dpAddContact_MouseUp_1(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If txtName.Text.ToString().Trim() = "" Then
            Dim lButtons As List(Of String) = New List(Of String)
            lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim nResult As Integer = ShowMessage(m_oME, ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("DocumentAssists"), MessageIcons.IconType.Warning, lButtons, Nothing, 1)
            General.IsSelected = True
            Exit Sub
        End If


        Dim oDock As Grid = TryCast(sender, Grid)
        If oDock Is Nothing Then Exit Sub


        ' IndexOf = 0 means the name starts with the prefix; a name that contains it further along
        ' does not match. A matching grid is remembered and a DispatcherTimer is started at
        ' ApplicationIdle priority with a one-tick interval.
        If oDock.Name.IndexOf("dpTimeLedger_") = 0 Then
            m_oGrid = oDock
            tmrClickedRibbonBarItem = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
            tmrClickedRibbonBarItem.Interval = TimeSpan.FromTicks(1)
            tmrClickedRibbonBarItem.IsEnabled = True
        Else

            If oDock IsNot Nothing Then
                Select Case oDock.Name

                    Case "dpAddContact"
                        AddDocument()
                    Case "dpEditContact"
                        EditDocument()
                    Case "dpDeleteContact"
                        DeleteDocument()

                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-click, the three bar items and the named grids all lead into the same three document
    ''' routines.
    ''' </summary>
    Private Sub gvDocument_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gvDocument.MouseDoubleClick
        EditDocument()
    End Sub

    Private Sub gvadd_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvadd.ItemClick
        AddDocument()
    End Sub

    Private Sub gvChange_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvChange.ItemClick
        EditDocument()
    End Sub

    Private Sub gvDelete_ItemClick(sender As System.Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvDelete.ItemClick
        DeleteDocument()
    End Sub

    ''' <summary>
    ''' Loads the documents for the field name in txtName; a null table clears the grid instead of
    ''' leaving rows from an earlier name.
    ''' </summary>
    Private Sub LoadDocumentGrid()
        Dim oDt As DataTable = Nothing
        Dim oPrams(0) As OleDbParameter

        oPrams(0) = New OleDbParameter("@FIELDNAME", txtName.Text)
        oDt = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("OtherCaseDetailsFetchDocumentGrid"), oPrams, True)
        If oDt Is Nothing = True Then
            gvDocument.ItemsSource = Nothing
        Else
            gvDocument.ItemsSource = oDt
        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the validation codes, using the list-only query and filling GridValidate.
    ''' </summary>
    Private Sub GridLoad()
        Dim oDt As DataTable = Nothing
        Dim oPrams(0) As OleDbParameter

        oPrams(0) = New OleDbParameter("@FIELDNAME", txtName.Text)
        oDt = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("OtherCaseDetailsFetchListOnly"), oPrams, True)
        If oDt Is Nothing = True Then
            GridValidate.ItemsSource = Nothing
        Else
            GridValidate.ItemsSource = oDt
        End If

    End Sub
    ''' <summary>
    ''' Edit-mode loader, called from AfterLoad. It looks the record up by trimmed prefix and field
    ''' name and reads only the first row; when no row comes back every control keeps what AfterLoad
    ''' set.
    ''' </summary>
    Private Sub LoadData()

        oDlg.FormHeaderCaption.Text = ResCode.GetResourceString("ChangeUserDefinedField")
        Dim oDT As DataTable
        Dim oPrams(1) As OleDbParameter
        Dim Validation As String
        oPrams(0) = New OleDbParameter("@FILEPREFIX", _FilePrefix.Trim)
        oPrams(1) = New OleDbParameter("@FIELDNAME", _FieldName.Trim)
        oDT = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("FetchDocumentAssistValue"), oPrams, True)
        ' The prefix choices are reloaded here as well, before the stored prefix is set as the
        ' edit value.
        cmbFilePrefix.ItemsSource = DBCode.moKHD.FillDataTable(ResCode.GetSQLStatement("SystemFieldsFetch"), True)
        If oDT.Rows.Count > 0 Then
            cmbFilePrefix.EditValue = _FilePrefix.Trim
            txtName.Text = _FieldName
            ' If setting the type raises the type-change handler, its resets happen here, before
            ' the stored values below are written over them.
            cmbType.EditValue = oDT.Rows.Item(0)("TYPE").ToString().Trim()
            ' Matched by type name, not by index; a "Document" record shows its document grid only
            ' when the dialog was opened with From = "SystemFields".
            Select Case oDT.Rows.Item(0)("TYPE").ToString().Trim()
                Case "Text"
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False

                    SpinDecimal.IsEnabled = False

                    rdmustberange.IsEnabled = False
                    Document.Visibility = Windows.Visibility.Hidden
                Case "Date"
                    SpinDecimal.IsEnabled = False
                    SpinLength.IsEnabled = False

                    rdmustberange.IsEnabled = False

                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False
                    rdinlist.IsEnabled = False
                    rdtureorfalse.IsEnabled = False
                    rdYesorNo.IsEnabled = False
                    Document.Visibility = Windows.Visibility.Hidden
                Case "Numeric"
                    rdinlist.IsEnabled = False
                    rdtureorfalse.IsEnabled = False
                    rdYesorNo.IsEnabled = False
                    txtDefaultValue.IsEnabled = False
                    Document.Visibility = Windows.Visibility.Hidden
                Case "Document"
                    If _From = "SystemFields" Then
                        Document.Visibility = Windows.Visibility.Visible
                        LoadDocumentGrid()
                    Else
                        Document.Visibility = Windows.Visibility.Hidden
                    End If
                Case Else
                    Document.Visibility = Windows.Visibility.Hidden
            End Select

            txtScreenPrompt.Text = oDT.Rows.Item(0)("PROMPT").ToString().Trim()
            SpinLength.Text = oDT.Rows.Item(0)("LENGTH").ToString().Trim()
            SpinDecimal.Text = oDT.Rows.Item(0)("DECMIAL").ToString().Trim()
            txtFormat.Text = oDT.Rows.Item(0)("FORMAT").ToString().Trim()
            txtDefaultValue.Text = oDT.Rows.Item(0)("INITIALVALUE").ToString().Trim()
            spinHigh.Text = oDT.Rows.Item(0)("HIGH").ToString().Trim()
            spinlow.Text = oDT.Rows.Item(0)("LOW").ToString().Trim()
            txtFormula.Text = oDT.Rows.Item(0)("ACTUALNAME").ToString().Trim()

            ' Inverse of the mapping in btnOk_Click; an empty or unknown code leaves every
            ' validation button as it was.
            Validation = oDT.Rows.Item(0)("VALIDATION").ToString().Trim()
            If Validation = "N" Then
                rdchecks.IsChecked = True
            ElseIf Validation = "T" Then
                rdtureorfalse.IsChecked = True
            ElseIf Validation = "Y" Then
                rdYesorNo.IsChecked = True
            ElseIf Validation = "L" Then
                rdinlist.IsChecked = True
            ElseIf Validation = "R" Then
                rdmustberange.IsChecked = True
            End If
            If oDT.Rows.Item(0)("REQUIRED").ToString().Trim() = "Y" Then
                chkRequired.IsChecked = True
            Else
                chkRequired.IsChecked = False
            End If
            ' The trimmed string is compared with the number 1, so an ISLock of "1" ticks the box
            ' and anything else clears it.
            If oDT.Rows.Item(0)("ISLock").ToString().Trim() = 1 Then
                chkLock.IsChecked = True
            Else
                chkLock.IsChecked = False
            End If
            If oDT.Rows.Item(0)("HEIGHT").ToString().Trim() = "1" Then
                chkAlwaysPrompt.IsChecked = True
            Else
                chkAlwaysPrompt.IsChecked = False
            End If
            If oDT.Rows.Item(0)("COMMON").ToString().Trim() = "1" Then
                chkcommon.IsChecked = True
            Else
                chkcommon.IsChecked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the document child for the current name with its status set to "True" and reloads the
    ''' grid only when the child reports True.
    ''' </summary>
    Private Sub AddDocument()
        Dim addform As New MaintainSystemFileDocumentsDialog(txtName.Text.ToString())
        addform._status = "True"
        addform.ShowDialog()
        If addform.DialogResult = True Then
            LoadDocumentGrid()
        End If

    End Sub

    ''' <summary>
    ''' Works on the first selected row only; with no selection it does nothing. It fills the
    ''' child's field, document and optional checkbox ("Y" ticks it) from that row and stores the
    ''' unedited document name in OldDoc before showing the child.
    ''' </summary>
    Private Sub EditDocument()
        Dim selectitem As IList = gvDocument.SelectedItems
        If selectitem.Count = 0 Then Exit Sub

        Dim editform As New MaintainSystemFileDocumentsDialog(txtName.Text.ToString())
        Dim rowView As DataRowView = TryCast(gvDocument.SelectedItems(0), DataRowView)
        editform.Title = ResCode.GetResourceString("ChangeL_UDFDOCRecord")
        editform.txtField.Text = rowView("UDFCODE").ToString().Trim()
        editform.txtDocument.Text = rowView("DOCUMENT").ToString().Trim()
        OldDoc = rowView("DOCUMENT").ToString().Trim()
        Dim [Optional] As String = rowView("OPTIONAL").ToString().Trim()
        If [Optional] = "Y" Then
            editform.chkOptional.IsChecked = True
        Else
            editform.chkOptional.IsChecked = False
        End If
        editform.ShowDialog()
        If editform.DialogResult = True Then
            LoadDocumentGrid()
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation with OK and Cancel, naming the document in the message. A result of 2
    ''' returns, 1 deletes, and any other value does nothing.
    ''' </summary>
    Private Sub DeleteDocument()
        Dim selectitem As IList = gvDocument.SelectedItems
        If selectitem.Count = 0 Then Exit Sub
        Dim rowView As DataRowView = TryCast(gvDocument.SelectedItems(0), DataRowView)
        Dim buttons As List(Of String) = New List(Of String)
        buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
        buttons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
        Select Case ShowMessage(m_oME, ResCode.GetResourceString("DeleteConfirm", {rowView("DOCUMENT").ToString().Trim()}), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageIcons.IconType.Question, buttons, Nothing, 1)
            Case 2
                Exit Sub
            Case 1
                Try
                    ' The statement reports back through a 255-character output parameter. Its
                    ' value is parsed as an integer and only 1 reloads the grid, so a returned 0
                    ' leaves the grid unchanged; text that does not parse throws into the catch
                    ' below.
                    Dim ResultOut As OleDbParameter
                    ResultOut = New OleDbParameter("@Result", "")
                    Dim oParams(2) As OleDbParameter
                    oParams(0) = New OleDbParameter("@Field", rowView("UDFCODE").ToString().Trim)
                    oParams(1) = New OleDbParameter("@Document", rowView("DOCUMENT").ToString().Trim)
                    oParams(2) = ResultOut
                    ResultOut.Direction = ParameterDirection.Output
                    ResultOut.Size = 255
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SystemFileDeleteDocument"), oParams, True)
                    If Integer.Parse(ResultOut.Value.ToString()) = 1 Then
                        LoadDocumentGrid()
                    End If
                Catch ex As Exception
                    Application.LogHandledError(ex)
                    Dim lButtons As List(Of String) = New List(Of String)
                    lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(m_oME, ex.Message, ResCode.GetResourceString("DocumentAssists"), MessageIcons.IconType.Warning, lButtons, Nothing, 1)
                End Try
        End Select
    End Sub
End Class
