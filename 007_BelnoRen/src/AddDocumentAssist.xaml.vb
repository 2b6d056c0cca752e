' Shows a dialog for defining one user-defined field, including its type, prompt, size, validation
' rule and its list of allowed values. The constructor stores the mode and the keys. AfterLoad
' then fills the lookup combos and, when status is "False", loads the stored row through LoadData
' and locks the key fields. btnOk_Click packs every editor into parameters for one insert
' statement, passing the status along, and treats the scalar "True" as success. The allowed-values
' grid is keyed by the name in txtName and is reloaded by GridLoad after each add, change or
' delete done through ValidationItemDialog or the delete statement.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports EvlavelData

Partial Public Class AddDocumentAssistDialog
    Implements IDialog

    Dim _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Dim _FieldName As String
    Dim _Status As String
    Dim _FilePrefix As String
    Dim _From As String
    ''' <summary>
    ''' Created and enabled in dpAddContact_MouseUp_1 with a 1 ms interval, so the work for a
    ''' clicked "dpTimeLedger_" grid runs on a later tick rather than inside the mouse event.
    ''' </summary>
    Dim WithEvents tmrClickedRibbonBarItem As System.Windows.Forms.Timer
    ''' <summary>
    ''' The grid that was clicked when the timer above was started.
    ''' </summary>
    Dim m_oGrid As System.Windows.Controls.Grid
    ''' <summary>
    ''' Shared, so all instances of the dialog see one value.
    ''' </summary>
    Shared Property OldDoc As String = ""

    Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' GridLoad runs before LoadData, while txtName still holds whatever the constructor left. In
    ''' load mode, LoadData checks rdinlist when the stored validation is "L", and the Checked
    ''' handler then reloads the grid with the real field name.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad

        GridLoad()
        Dim oData As KHData = New KHData()
        ' Filled from a fixed procedure name here. LoadData later replaces this list with the
        ' result of the "SystemFieldsFetch" statement.
        cmbFilePrefix.ItemsSource = oData.FillDataTable("ky_NETSystemFieldsFetch", True)
        Dim pSQL = {New OleDb.OleDbParameter("@mastername", "UDFCategory"), New OleDb.OleDbParameter("@retired", "")}
        Dim dtCat = oData.FillDataTable(ResCode.GetSQLStatement("MaintainLoadMaster"), pSQL, True)
        cmbCategory.ItemsSource = dtCat
        ' Set after ItemsSource so the prefix passed to the constructor can match an item in the
        ' list just loaded.
        cmbFilePrefix.EditValue = _FilePrefix

        ' Status "False" loads the stored definition. Name and prefix are then made read-only so
        ' the values saved back still identify the same row.
        If _Status = "False" Then
            Other.Visibility = Windows.Visibility.Visible
            LoadData()
            txtName.IsReadOnly = True
            cmbFilePrefix.IsEnabled = False
            cmbFilePrefix.IsReadOnly = True
        End If
    End Sub

    ''' <summary>
    ''' The fields are stored before InitializeComponent. The Other tab is touched only afterwards,
    ''' because named XAML controls exist only once InitializeComponent has run.
    ''' </summary>
    Sub New(ByVal status As String, Optional From As String = "", Optional Fileprfix As String = "", Optional fieldname As String = "")
        _Status = status
        _FilePrefix = Fileprfix
        _FieldName = fieldname
        _From = From
        InitializeComponent()
        If From = "SystemFields" Then
            Other.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' Any exception during checking or saving is shown as a warning, and the dialog stays open.
        Try
            If String.IsNullOrWhiteSpace(txtName.Text) Then
                Dim oButtons = New List(Of String)()
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, oButtons, Nothing, 1)
            ElseIf String.IsNullOrWhiteSpace(txtScreenPrompt.Text) Then
                Dim oButtons = New List(Of String)()
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("ScreenPrompt"), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, oButtons, Nothing, 1)
            Else
                ' Stays "" when no validation radio is checked. The letters N, T, Y, L and R are
                ' the same codes LoadData maps back to the radios.
                Dim m_Validation As String = ""
                If rdchecks.IsChecked Then
                    m_Validation = "N"
                ElseIf rdtureorfalse.IsChecked Then
                    m_Validation = "T"
                ElseIf rdYesorNo.IsChecked Then
                    m_Validation = "Y"
                ElseIf rdinlist.IsChecked Then
                    m_Validation = "L"
                ElseIf rdmustberange.IsChecked Then
                    m_Validation = "R"
                End If
                ' OleDb binds parameters by position, so this order must match the statement's
                ' placeholders. Flags are encoded in two ways: Required is "Y"/"N", Always prompt
                ' goes into @HEIGHT as "1"/"0", and Common is also a string, while Lock, Top and
                ' Left are the integers 1/0. A cleared category is saved as "", and both
                ' calculated-initial-value parameters are always "".
                Dim pSQL = {New OleDb.OleDbParameter("@FILEPREFIX", cmbFilePrefix.EditValue), New OleDb.OleDbParameter("@FIELDNAME", txtName.Text.Trim), New OleDb.OleDbParameter("@TYPE", cmbType.EditValue), New OleDb.OleDbParameter("@PROMPT", txtScreenPrompt.Text.Trim),
                    New OleDb.OleDbParameter("@LENGTH", SpinLength.Value), New OleDb.OleDbParameter("@DECMIAL", SpinDecimal.Value), New OleDb.OleDbParameter("@FORMAT", txtFormat.Text.Trim),
                    New OleDb.OleDbParameter("@INITIALVALUE", txtDefaultValue.Text), New OleDb.OleDbParameter("@CALCINITIALVALUE", ""), New OleDb.OleDbParameter("@OVERRIDEINITIALVALUE", ""),
                    New OleDb.OleDbParameter("@REQUIRED", IIf(chkRequired.IsChecked.Value = True, "Y", "N")), New OleDb.OleDbParameter("@VALIDATION", m_Validation), New OleDb.OleDbParameter("@LOW", spinlow.Value),
                    New OleDb.OleDbParameter("@HIGH", spinHigh.Value), New OleDb.OleDbParameter("@HEIGHT", If(chkAlwaysPrompt.IsChecked = True, "1", "0")), New OleDb.OleDbParameter("@COMMON", IIf(chkcommon.IsChecked.Value = True, "1", "0")),
                    New OleDb.OleDbParameter("@UDFCategory", If(cmbCategory.EditValue Is Nothing, "", cmbCategory.EditValue)), New OleDb.OleDbParameter("@Status", _Status),
                    New OleDb.OleDbParameter("@Formula", txtFormula.Text.Trim), New OleDb.OleDbParameter("@Lock", If(chkLock.IsChecked = True, 1, 0)), New OleDb.OleDbParameter("@SQLStatement", txtSqlStatement.Text),
                    New OleDb.OleDbParameter("@Top", If(chkTop.IsChecked = True, 1, 0)), New OleDb.OleDbParameter("@Left", If(chkLeft.IsChecked = True, 1, 0))}
                Dim oKHData As KHData = New KHData()
                ' The statement reports success with the scalar "True". Any other value is taken
                ' to be message text and shown to the user, and the dialog stays open.
                Dim Value = oKHData.ExecuteScalar(ResCode.GetSQLStatement("InsertDocumentAssistValue"), pSQL, True)
                If Value <> "True" Then
                    Dim oButtons = New List(Of String)()
                    oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Windows.Window.GetWindow(Me), Value, ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, oButtons, Nothing, 1)
                Else


                    ' This runs only after a successful save. For the four prefixes handled below,
                    ' and only when a SQL statement was entered, a matching routine is run with
                    ' the argument "1". If its first table has any rows, they are listed in
                    ' InvalidSQLStatement under that prefix.
                    If cmbFilePrefix.EditValue = "UDF:" Then
                        If Not txtSqlStatement.Text.Trim = "" Then

                            Dim oDS As DataSet = Nothing
                            ' A failure here is swallowed, so the field stays saved and the dialog
                            ' still closes. oDS then stays Nothing and the check below is skipped.
                            Try
                                oDS = DBCode.FillDataSetStayConnected("CreateUDFSQLStatementFunctions", {"1"})
                            Catch ex As Exception
                            End Try
                            If Not oDS Is Nothing Then
                                If Not oDS.Tables Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso Not oDS.Tables(0).Rows Is Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                                    Dim frm2 As InvalidSQLStatement
                                    frm2 = New InvalidSQLStatement("UDF:", oDS)
                                    frm2.Owner = Windows.Window.GetWindow(Me)
                                    frm2.ShowDialog()
                                End If
                                Try
                                    oDS.Dispose()
                                Catch ex As Exception
                                End Try
                                Try
                                    oDS = Nothing
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    ElseIf cmbFilePrefix.EditValue = "MAT:" Then
                        ' Same sequence as the "UDF:" branch, using the routine for this prefix.
                        If Not txtSqlStatement.Text.Trim = "" Then

                            Dim oDS As DataSet = Nothing
                            Try
                                oDS = DBCode.FillDataSetStayConnected("CreateUDFMATStatementFunctions", {"1"})
                            Catch ex As Exception
                            End Try
                            If Not oDS Is Nothing Then
                                If Not oDS.Tables Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso Not oDS.Tables(0).Rows Is Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                                    Dim frm2 As InvalidSQLStatement
                                    frm2 = New InvalidSQLStatement("MAT:", oDS)
                                    frm2.Owner = Windows.Window.GetWindow(Me)
                                    frm2.ShowDialog()
                                End If
                                Try
                                    oDS.Dispose()
                                Catch ex As Exception
                                End Try
                                Try
                                    oDS = Nothing
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    ElseIf cmbFilePrefix.EditValue = "CAN:" Then
                        ' Same sequence as the "UDF:" branch, using the routine for this prefix.
                        If Not txtSqlStatement.Text.Trim = "" Then

                            Dim oDS As DataSet = Nothing
                            Try
                                oDS = DBCode.FillDataSetStayConnected("CreateUDFCANStatementFunctions", {"1"})
                            Catch ex As Exception
                            End Try
                            If Not oDS Is Nothing Then
                                If Not oDS.Tables Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso Not oDS.Tables(0).Rows Is Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                                    Dim frm2 As InvalidSQLStatement
                                    frm2 = New InvalidSQLStatement("CAN:", oDS)
                                    frm2.Owner = Windows.Window.GetWindow(Me)
                                    frm2.ShowDialog()
                                End If
                                Try
                                    oDS.Dispose()
                                Catch ex As Exception
                                End Try
                                Try
                                    oDS = Nothing
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    ElseIf cmbFilePrefix.EditValue = "LCN:" Then
                        ' Same sequence as the "UDF:" branch, using the routine for this prefix.
                        If Not txtSqlStatement.Text.Trim = "" Then
                            Dim oDS As DataSet = Nothing
                            Try
                                oDS = DBCode.FillDataSetStayConnected("CreateUDFLCNStatementFunctions", {"1"})
                            Catch ex As Exception
                            End Try
                            If Not oDS Is Nothing Then
                                If Not oDS.Tables Is Nothing AndAlso oDS.Tables.Count > 0 AndAlso Not oDS.Tables(0).Rows Is Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                                    Dim frm2 As InvalidSQLStatement
                                    frm2 = New InvalidSQLStatement("LCN:", oDS)
                                    frm2.Owner = Windows.Window.GetWindow(Me)
                                    frm2.ShowDialog()
                                End If
                                Try
                                    oDS.Dispose()
                                Catch ex As Exception
                                End Try
                                Try
                                    oDS = Nothing
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                    ' Setting DialogResult to True ends the caller's ShowDialog with a success
                    ' result. This is reached only after the insert returned "True".
                    DialogResult = True
                    Me.Hide()
                End If
            End If
        Catch ex As Exception
            Dim oButtons = New List(Of String)()
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Windows.Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, oButtons, Nothing, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled states are first reset to a common baseline, then narrowed for the chosen type.
    ''' Every validation radio except rdchecks is unchecked, which fires the Unchecked handlers that
    ''' disable the range spinners and the list grid. Any exception is ignored, so a type change
    ''' never shows an error.
    ''' </summary>
    Private Sub cmbType_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles cmbType.SelectedIndexChanged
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
            spinHigh.IsEnabled = False
            spinlow.IsEnabled = False
            Select Case cmbType.SelectedIndex
                ' Text, and also index 5 and any other index below: length defaults to 20 within 0
                ' to 255, decimals and range limits are off.
                Case 0 'Text
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False
                    SpinDecimal.IsEnabled = False
                    SpinLength.Text = 20
                    SpinLength.MaxValue = 255
                    SpinLength.MinValue = 0
                    chkTop.IsEnabled = True
                ' Date forces the "checks" validation and disables every other rule, the size
                ' fields and the default value. Top is also cleared and disabled.
                Case 1 'Date

                    SpinDecimal.IsEnabled = False
                    SpinLength.IsEnabled = False
                    txtDefaultValue.IsEnabled = False
                    rdchecks.IsChecked = True
                    rdmustberange.IsEnabled = False
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False
                    rdinlist.IsEnabled = False
                    rdtureorfalse.IsEnabled = False
                    rdYesorNo.IsEnabled = False
                    chkTop.IsChecked = False
                    chkTop.IsEnabled = False
                ' Numeric keeps range validation available and defaults to length 15 and 2
                ' decimals, limited to 0–18 and 0–2.
                Case 2 'Numeric
                    rdinlist.IsEnabled = False
                    rdtureorfalse.IsEnabled = False
                    rdYesorNo.IsEnabled = False
                    SpinLength.Text = 15
                    SpinDecimal.Text = 2
                    SpinLength.MaxValue = 18
                    SpinLength.MinValue = 0
                    SpinDecimal.MinValue = 0
                    SpinDecimal.MaxValue = 2
                    chkTop.IsEnabled = True
                Case 5
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False
                    SpinDecimal.IsEnabled = False
                    SpinLength.Text = 20
                    SpinLength.MaxValue = 255
                    SpinLength.MinValue = 0
                    chkTop.IsEnabled = True
                Case Else
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False
                    SpinDecimal.IsEnabled = False
                    SpinLength.Text = 20
                    SpinLength.MaxValue = 255
                    SpinLength.MinValue = 0
                    chkTop.IsEnabled = True

            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the grid after the name changes, so the grid lists the values stored for the name as
    ''' now typed.
    ''' </summary>
    Private Sub txtName_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtName.LostFocus
        GridLoad()
    End Sub

    Private Sub rdmustberange_Checked(sender As Object, e As RoutedEventArgs) Handles rdmustberange.Checked
        spinHigh.IsEnabled = True
        spinlow.IsEnabled = True
    End Sub

    Private Sub rdmustberange_Unchecked(sender As Object, e As RoutedEventArgs) Handles rdmustberange.Unchecked
        spinHigh.IsEnabled = False
        spinlow.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Choosing the list rule enables the grid and its toolbar and refreshes the grid for the
    ''' current name.
    ''' </summary>
    Private Sub rdinlist_Checked(sender As Object, e As RoutedEventArgs) Handles rdinlist.Checked
        GridValidate.IsEnabled = True
        stBarButtons.IsEnabled = True
        GridLoad()
    End Sub

    Private Sub rdinlist_Unchecked(sender As Object, e As RoutedEventArgs) Handles rdinlist.Unchecked
        GridValidate.IsEnabled = False
        stBarButtons.IsEnabled = False
    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' A new value belongs to the field name, so the name must be filled in first. "True" with an
    ''' empty OldCode opens the item dialog for a new entry, and the grid is reloaded only when that
    ''' dialog returns True.
    ''' </summary>
    Private Sub barSelectAction_Click(sender As Object, e As RoutedEventArgs) Handles barSelectAction.Click
        If String.IsNullOrWhiteSpace(txtName.Text) Then
            Dim oButtons = New List(Of String)()
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, oButtons, Nothing, 1)
        Else
            Dim oSelectAction As New ValidationItemDialog("True", txtName.Text.Trim())
            oSelectAction.OldCode = ""
            oSelectAction.Owner = Windows.Window.GetWindow(Me)
            Dim Result = oSelectAction.ShowDialog()
            If Result Then
                GridLoad()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs a focused row. The dialog gets "False", the current code and description (DBNull
    ''' becomes ""), and OldCode, which holds the code as it was before editing.
    ''' </summary>
    Private Sub barChangeAction_Click(sender As Object, e As RoutedEventArgs) Handles barChangeAction.Click
        If GridValidate.GetFocusedRowCellValue("CODE") IsNot Nothing Then
            Dim oSelectAction As New ValidationItemDialog("False", txtName.Text.Trim())
            oSelectAction.txtCode.Text = GridValidate.GetFocusedRowCellValue("CODE")
            oSelectAction.OldCode = If(String.IsNullOrEmpty(GridValidate.GetFocusedRowCellValue("CODE")), "", GridValidate.GetFocusedRowCellValue("CODE"))
            oSelectAction.txtDescription.Text = If(GridValidate.GetFocusedRowCellValue("DESCRIPTION") Is DBNull.Value, "", GridValidate.GetFocusedRowCellValue("DESCRIPTION"))
            oSelectAction.Owner = Windows.Window.GetWindow(Me)
            Dim Result = oSelectAction.ShowDialog()
            If Result Then
                GridLoad()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes by the focused row's CODE and its own FIELDNAME column, not by txtName. The grid is
    ''' refreshed only when the statement returns "True"; any other result is silently ignored.
    ''' </summary>
    Private Sub barDeleteAction_Click(sender As Object, e As RoutedEventArgs) Handles barDeleteAction.Click
        If GridValidate.GetFocusedRowCellValue("CODE") IsNot Nothing Then
            Dim pRetDRSQL = {New OleDb.OleDbParameter("@CODE", GridValidate.GetFocusedRowCellValue("CODE")),
                             New OleDb.OleDbParameter("@FIELDNAME", GridValidate.GetFocusedRowCellValue("FIELDNAME"))}
            Dim oKHData As KHData = New KHData()
            Dim m_Value = oKHData.ExecuteScalar(ResCode.GetSQLStatement("DeleteUDFList"), pRetDRSQL, True)
            If m_Value = "True" Then
                GridLoad()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ribbon counterpart of barSelectAction_Click, with the same name check and the same refresh.
    ''' </summary>
    Private Sub add_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles add.ItemClick
        If String.IsNullOrWhiteSpace(txtName.Text) Then
            Dim oButtons = New List(Of String)()
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, oButtons, Nothing, 1)
        Else
            Dim oSelectAction As New ValidationItemDialog("True", txtName.Text.Trim())
            oSelectAction.OldCode = ""
            oSelectAction.Owner = Windows.Window.GetWindow(Me)
            Dim Result = oSelectAction.ShowDialog()
            If Result Then
                GridLoad()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ribbon counterpart of barChangeAction_Click.
    ''' </summary>
    Private Sub Change_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles Change.ItemClick
        If GridValidate.GetFocusedRowCellValue("CODE") IsNot Nothing Then
            Dim oSelectAction As New ValidationItemDialog("False", txtName.Text.Trim())
            oSelectAction.txtCode.Text = GridValidate.GetFocusedRowCellValue("CODE")
            oSelectAction.OldCode = If(String.IsNullOrEmpty(GridValidate.GetFocusedRowCellValue("CODE")), "", GridValidate.GetFocusedRowCellValue("CODE"))
            oSelectAction.txtDescription.Text = If(GridValidate.GetFocusedRowCellValue("DESCRIPTION") Is DBNull.Value, "", GridValidate.GetFocusedRowCellValue("DESCRIPTION"))
            oSelectAction.Owner = Windows.Window.GetWindow(Me)
            Dim Result = oSelectAction.ShowDialog()
            If Result Then
                GridLoad()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ribbon counterpart of barDeleteAction_Click.
    ''' </summary>
    Private Sub Delete_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles Delete.ItemClick
        If GridValidate.GetFocusedRowCellValue("CODE") IsNot Nothing Then
            Dim pRetDRSQL = {New OleDb.OleDbParameter("@CODE", GridValidate.GetFocusedRowCellValue("CODE")),
                             New OleDb.OleDbParameter("@FIELDNAME", GridValidate.GetFocusedRowCellValue("FIELDNAME"))}
            Dim oKHData As KHData = New KHData()
            Dim m_Value = oKHData.ExecuteScalar(ResCode.GetSQLStatement("DeleteUDFList"), pRetDRSQL, True)
            If m_Value = "True" Then
                GridLoad()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking a row opens the same change dialog as the Change buttons.
    ''' </summary>
    Private Sub GridValidate_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles GridValidate.MouseDoubleClick
        If GridValidate.GetFocusedRowCellValue("CODE") IsNot Nothing Then
            Dim oSelectAction As New ValidationItemDialog("False", txtName.Text.Trim())
            oSelectAction.txtCode.Text = GridValidate.GetFocusedRowCellValue("CODE")
            oSelectAction.OldCode = If(String.IsNullOrEmpty(GridValidate.GetFocusedRowCellValue("CODE")), "", GridValidate.GetFocusedRowCellValue("CODE"))
            oSelectAction.txtDescription.Text = If(GridValidate.GetFocusedRowCellValue("DESCRIPTION") Is DBNull.Value, "", GridValidate.GetFocusedRowCellValue("DESCRIPTION"))
            oSelectAction.Owner = Windows.Window.GetWindow(Me)
            Dim Result = oSelectAction.ShowDialog()
            If Result Then
                GridLoad()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Without a field name, a warning is shown and the General tab is selected so the name can be
    ''' entered. IndexOf(...) = 0 means the clicked grid's name starts with "dpTimeLedger_".
    ''' </summary>
    Private Sub dpAddContact_MouseUp_1(sender As Object, e As MouseButtonEventArgs)
        If txtName.Text.Trim = "" Then
            Dim oButtons = New List(Of String)()
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("FieldName"), ResCode.GetResourceString("DocumentAssists"), MessageDialogHelper.IconType.Warning, oButtons, Nothing, 1)
            General.IsSelected = True
            Exit Sub
        End If
        Dim oGrid As System.Windows.Controls.Grid = TryCast(sender, System.Windows.Controls.Grid)
        If oGrid IsNot Nothing Then
            If oGrid.Name.IndexOf("dpTimeLedger_") = 0 Then
                m_oGrid = oGrid
                tmrClickedRibbonBarItem = New System.Windows.Forms.Timer()
                tmrClickedRibbonBarItem.Interval = 1
                tmrClickedRibbonBarItem.Enabled = True
                Exit Sub
            End If
            If oGrid IsNot Nothing Then
                Select Case oGrid.Name
                    Case "dpAddContact"
                    Case "dpEditContact"
                    Case "dpDeleteContact"
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the dialog without saving, the same as btnExit.
    ''' </summary>
    Private Sub AddDocumentAssist_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        cmbCategory.EditValue = Nothing
        cmbCategory.Text = ""
    End Sub

    ''' <summary>
    ''' Passes txtName.Text untrimmed, while the save and the item dialogs use the trimmed name. A
    ''' Nothing result empties the grid instead of keeping stale rows.
    ''' </summary>
    Private Sub GridLoad()

        Dim pSQL = {New OleDb.OleDbParameter("@FIELDNAME", txtName.Text)}
        Dim dtList As DataTable = New KHData().FillDataTable(ResCode.GetSQLStatement("OtherCaseDetailsFetchListOnly"), pSQL, True)
        If dtList Is Nothing Then
            GridValidate.ItemsSource = Nothing
        Else
            GridValidate.ItemsSource = dtList
        End If
    End Sub


    ''' <summary>
    ''' Reads the stored row keyed by the trimmed prefix and name. If no row comes back, every
    ''' editor keeps the defaults from XAML and AfterLoad.
    ''' </summary>
    Private Sub LoadData()
        Dim pSQL = {New OleDb.OleDbParameter("@FILEPREFIX", _FilePrefix.Trim), New OleDb.OleDbParameter("@FIELDNAME", _FieldName.Trim)}
        Dim oData As KHData = New KHData()
        Dim oDt As DataTable = oData.FillDataTable(ResCode.GetSQLStatement("FetchDocumentAssistValue"), pSQL, True)

        ' Replaces the prefix list that AfterLoad filled, before the stored prefix is selected
        ' from it.
        cmbFilePrefix.ItemsSource = oData.FillDataTable(ResCode.GetSQLStatement("SystemFieldsFetch"), True)
        If oDt.Rows.Count > 0 Then

            cmbFilePrefix.EditValue = _FilePrefix.Trim

            txtName.Text = _FieldName

            ' The type is set before the size fields, so the stored length and decimals written
            ' below replace any defaults applied when the type changes.
            cmbType.EditValue = oDt.Rows(0)("TYPE").ToString.Trim
            ' Matches the stored type name rather than an index, and repeats the narrowing done in
            ' cmbType_SelectedIndexChanged.
            Select Case oDt.Rows(0)("TYPE").ToString.Trim
                Case "Text"
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False
                    SpinDecimal.IsEnabled = False
                    rdmustberange.IsEnabled = False
                Case "Date"
                    SpinDecimal.IsEnabled = False
                    SpinLength.IsEnabled = False
                    rdmustberange.IsEnabled = False
                    spinHigh.IsEnabled = False
                    spinlow.IsEnabled = False
                    rdinlist.IsEnabled = False
                    rdtureorfalse.IsEnabled = False
                    rdYesorNo.IsEnabled = False
                Case "Numeric"
                    rdinlist.IsEnabled = False
                    rdtureorfalse.IsEnabled = False
                    rdYesorNo.IsEnabled = False
                    txtDefaultValue.IsEnabled = True
                Case "Document"
                    If _From = "SystemFields" Then

                    End If
            End Select

            txtScreenPrompt.Text = oDt.Rows(0)("PROMPT").ToString.Trim
            SpinLength.Text = oDt.Rows(0)("LENGTH").ToString.Trim
            SpinDecimal.Text = oDt.Rows(0)("DECMIAL").ToString.Trim
            txtFormat.Text = oDt.Rows(0)("FORMAT").ToString.Trim
            txtDefaultValue.Text = oDt.Rows(0)("INITIALVALUE").ToString.Trim
            spinHigh.Text = oDt.Rows(0)("HIGH").ToString.Trim
            spinlow.Text = oDt.Rows(0)("LOW").ToString.Trim
            ' The formula box is filled from the ACTUALNAME column and saved back as @Formula.
            txtFormula.Text = oDt.Rows(0)("ACTUALNAME").ToString.Trim
            cmbCategory.EditValue = oDt.Rows(0)("UDFCATEGORY").ToString.Trim
            txtSqlStatement.Text = oDt.Rows(0)("SQLStatement").ToString.Trim
            ' TOP and LEFT are compared with 1. The resulting 1 or 0 is converted to True or False
            ' for the check box.
            chkTop.IsChecked = If(oDt.Rows(0)("TOP") = 1, 1, 0)
            chkLeft.IsChecked = If(oDt.Rows(0)("LEFT") = 1, 1, 0)

            ' Reverse of the letter mapping in btnOk_Click. Checking rdinlist or rdmustberange
            ' also fires their Checked handlers, which enable the grid or the range limits.
            Select Case oDt.Rows(0)("VALIDATION").ToString.Trim
                Case "N"
                    rdchecks.IsChecked = True
                Case "T"
                    rdtureorfalse.IsChecked = True
                Case "Y"
                    rdYesorNo.IsChecked = True
                Case "L"
                    rdinlist.IsChecked = True
                Case "R"
                    rdmustberange.IsChecked = True
            End Select

            If oDt.Rows(0)("REQUIRED").ToString.Trim = "Y" Then

                chkRequired.IsChecked = True
            Else
                chkRequired.IsChecked = False
            End If
            ' ISLock is read as text and compared with the number 1, so a stored "1" checks Lock
            ' and any other value clears it.
            If oDt.Rows(0)("ISLock").ToString.Trim = 1 Then
                chkLock.IsChecked = True
            Else
                chkLock.IsChecked = False
            End If

            ' A stored HEIGHT of "1" is shown as Always prompt, matching how btnOk_Click writes
            ' @HEIGHT.
            If oDt.Rows(0)("HEIGHT").ToString.Trim = "1" Then
                chkAlwaysPrompt.IsChecked = True
            Else
                chkAlwaysPrompt.IsChecked = False
            End If

            If oDt.Rows(0)("COMMON").ToString.Trim = "1" Then
                chkcommon.IsChecked = True
            Else
                chkcommon.IsChecked = False
            End If

        End If
    End Sub


End Class
