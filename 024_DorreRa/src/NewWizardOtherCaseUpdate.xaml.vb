' A modal WPF dialog for viewing and editing the value of one user-defined field that belongs to a
' row of a DataTable handed in by the caller. The constructor stores the field's prefix, name and
' current value, then LoadOtherCase looks up the field definition and shows exactly one matching
' editor. SaveOtherCaseDetails reads that editor back, choosing it from the validation and type
' labels that LoadOtherCase filled. It then writes the result into the shared properties and into
' the matching rows of the table. The preview control's next and previous events save the current
' field, step to the neighbouring table row and reload, so a load must always come before a save.
Imports KHNetworkSecurity
Imports System.Windows.Threading
Imports System.Security.AccessControl
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.LayoutControl
Imports System.Data.OleDb
Imports System.Globalization

Public Class OtherCaseDialog
    Implements IDialog
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Set from the constructor and reset to 1 after each next or previous step.
    ''' </summary>
    Dim _p1 As Integer
    ''' <summary>
    ''' FILEPREFIX and FIELDNAME together identify both the field definition queried in
    ''' LoadOtherCase and the rows updated in SaveOtherCaseDetails.
    ''' </summary>
    Dim FILEPREFIX As String
    Dim FIELDNAME As String
    Dim ClientName As String
    Dim Description As String
    Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return (_Cancelled)
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    ''' <summary>
    ''' These shared properties hold the outcome of the most recent save, so a caller can read them
    ''' after the dialog has closed; every instance shares the same values.
    ''' </summary>
    Shared Property _FilePrefixValue As String
    Shared Property _FiledNameValue As String
    Shared Property _TextValue As String
    Shared Property _NumericValue As Decimal
    Shared Property _DateValue As String
    ''' <summary>
    ''' Value currently being edited; LoadOtherCase pushes it into whichever editor is shown, and
    ''' navigation replaces it with the neighbouring row's Value.
    ''' </summary>
    Shared Property Textvalue1 As String
    ''' <summary>
    ''' Scratch result of a save; it is reset to an empty string at the end of every successful
    ''' save, which the Date branch relies on to leave a row untouched when no date is picked.
    ''' </summary>
    Shared Property _SetValue As String
    ''' <summary>
    ''' The constructor replaces this with the caller's table object itself, so row edits made by a
    ''' save are seen by the caller.
    ''' </summary>
    Shared Property _dtvalue As DataTable = New DataTable
    ''' <summary>
    ''' The fields must be assigned before LoadOtherCase because it reads FILEPREFIX, FIELDNAME and
    ''' Textvalue1; dtvalue needs the FILEPREFIX, FIELDNAME, Value and ValueType columns used by
    ''' saving and navigation.
    ''' </summary>
    Sub New(ByVal p1 As Integer, ByVal _FILEPREFIX As String, ByVal _FIELDNAME As String,
            ByVal _Name As String, ByVal _description As String, ByVal _value As String, dtvalue As DataTable)
        InitializeComponent()
        _p1 = p1
        FILEPREFIX = _FILEPREFIX
        FIELDNAME = _FIELDNAME
        ClientName = _Name
        Description = _description
        txtblkFieldName.Text = _FIELDNAME.Trim
        Textvalue1 = _value
        _dtvalue = dtvalue
        LoadOtherCase()
    End Sub
    Public Event ShowNextDocument()
    Public Event ShowPreviousDocument()
    Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub


    Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    ''' <summary>
    ''' Runs through the IDialog interface once the window is loaded and shows the client name and
    ''' description captions.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        Call PageLoadData()
    End Sub
    ''' <summary>
    ''' Designer constructor; it runs no query and leaves the field identity and the table unset.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    ''' <summary>
    ''' DialogResult is set to True only when the save succeeds; on failure the error is logged and
    ''' the dialog stays open.
    ''' </summary>
    Private Sub btn_Insert_Click(sender As Object, e As RoutedEventArgs)
        If Not SaveOtherCaseDetails() Then Return
        Me.DialogResult = True
        Me.Close()
    End Sub
    Private Sub btn_Close_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Escape closes without setting DialogResult, so ShowDialog reports False just as the Close
    ''' button does.
    ''' </summary>
    Private Sub NewWizardOtherCaseUpdate_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Returns the fetched document's path through the ByRef argument, or an empty string when
    ''' fetching throws, so the preview simply shows nothing.
    ''' </summary>
    Private Sub pvPreview_GetIManageDocument(ByVal msPreviewIMDocID As String, ByVal msTempFolder As String, ByRef msPreviewDoc As String) Handles pvPreview.GetIManageDocument

        Try
            msPreviewDoc = IManageHandler.GetIMDocument(msPreviewIMDocID, msTempFolder)
        Catch
            'Ignore problems opening files
            msPreviewDoc = String.Empty
        End Try


    End Sub
    ''' <summary>
    ''' Builds a document item with the matter code and matter count looked up from the track
    ''' reference.
    ''' </summary>
    Private Sub pvPreview_OpenDocument(ByVal sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer) Handles pvPreview.OpenDocument

        Dim oOptionsArray As New List(Of NSDocItem)
        Dim nMatterCountOnDocument As Integer = 0
        Dim sMatterCode As String = String.Empty

        NSDocItem.GetDocumentContext(nTrackReference, sMatterCode, nMatterCountOnDocument)

        Dim oOption As New NSDocItem
        oOption.IMDocID = sIMDocID
        oOption.FilePath = sFilePath
        oOption.Type = sType
        oOption.DocumentName = sDocName
        oOption.TrackReference = nTrackReference
        oOption.MatterCode = sMatterCode
        oOptionsArray.Add(oOption)
    End Sub
    ''' <summary>
    ''' The current field is saved first so its row holds the edited value before moving on; the
    ''' save result is not checked, so navigation continues even when it returns False.
    ''' </summary>
    Private Sub pvPreview_ShowNextDocument() Handles pvPreview.ShowNextDocument
        Try
            btn_Insert.Focus()
            Call SaveOtherCaseDetails()
            RaiseEvent ShowNextDocument()
            _p1 = 1
            ' Single quotes are doubled to fit DataTable.Select filter syntax, e.g. a field named
            ' O'Hara becomes the filter FIELDNAME = 'O''Hara'; if nothing matches, First throws
            ' and the catch ends the handler.
            Dim oValue As DataRow() = _dtvalue.Select("FIELDNAME = '" & txtblkFieldName.Text.Trim.Replace("'", "''") & "'")
            ' Position of the following row; with 5 rows and the current one at index 4 this gives
            ' 5, which fails the Count test below, so the last field stays loaded.
            Dim INDEX As Integer = _dtvalue.Rows.IndexOf(oValue.First()) + 1
            ' After navigating, the field is always treated as having the "UDF:" prefix, whatever
            ' the row's own FILEPREFIX column holds.
            FILEPREFIX = "UDF:"

            If _dtvalue.Rows.Count > INDEX Then
                FIELDNAME = _dtvalue.Rows(INDEX).Item("FIELDNAME").ToString.Trim
                txtblkFieldName.Text = _dtvalue.Rows(INDEX).Item("FIELDNAME").ToString.Trim
                gpDetails.Header = FIELDNAME.Trim
                Textvalue1 = _dtvalue.Rows(INDEX).Item("Value").ToString.Trim
                Call LoadOtherCase()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of the next handler: it saves first, then moves one row back.
    ''' </summary>
    Private Sub pvPreview_ShowPreviousDocument() Handles pvPreview.ShowPreviousDocument
        Try
            btn_Insert.Focus()
            Call SaveOtherCaseDetails()
            RaiseEvent ShowPreviousDocument()
            _p1 = 1
            Dim oValue As DataRow() = _dtvalue.Select("FIELDNAME = '" & txtblkFieldName.Text.Trim.Replace("'", "''") & "'")
            ' On the first row this gives -1, which fails the test below, so nothing is reloaded.
            Dim INDEX As Integer = _dtvalue.Rows.IndexOf(oValue.First()) - 1
            FILEPREFIX = "UDF:"
            If INDEX >= 0 Then
                FIELDNAME = _dtvalue.Rows(INDEX).Item("FIELDNAME").ToString.Trim
                txtblkFieldName.Text = _dtvalue.Rows(INDEX).Item("FIELDNAME").ToString.Trim
                gpDetails.Header = FIELDNAME.Trim
                Textvalue1 = _dtvalue.Rows(INDEX).Item("Value").ToString.Trim
                Call LoadOtherCase()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub PageLoadData()
        txtName.Content = ClientName
        txtAddress.Content = Description
    End Sub
    ''' <summary>
    ''' Chooses one editor from the first definition row; VALIDATION codes L, T, R and Y are tested
    ''' before TYPE, so for example a Numeric field with list validation gets the combo box. When
    ''' the query returns no rows, the editors and labels keep their earlier state.
    ''' </summary>
    Private Sub LoadOtherCase()
        txtValue.Text = Textvalue1
        Try
            ' Category is always passed as "1"; parameters are bound by position in OleDb, so this
            ' order must match the placeholders in the FetchOtherCase statement.
            Dim asParameters() As OleDbParameter = {
                New OleDbParameter("@FILEPREFIX", FILEPREFIX.Trim),
                New OleDbParameter("@FIELDNAME", FIELDNAME.Trim),
                New OleDbParameter("@UDFCategory", "1")
            }
            Dim oData As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchOtherCase"), asParameters)

            If oData.Rows.Count <> 0 Then
                ' L shows a combo box whose choices are fetched by field name alone.
                If oData.Rows(0).Item("VALIDATION").ToString.Trim = "L" Then
                    dteValue.Visibility = Visibility.Hidden
                    txtValue.Visibility = Visibility.Hidden
                    Dim asparam2() As OleDbParameter = {
                    New OleDbParameter("@FIELDNAME", FIELDNAME)}
                    Dim oListData As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("OtherCaseDetailsFetchListOnly"), asparam2)
                    cmbValue.ItemsSource = oListData.DefaultView
                    txtValue.Visibility = Visibility.Hidden
                    dteValue.Visibility = Visibility.Hidden
                    cmbValue.Visibility = Visibility.Visible
                    rdoTrueOrFalse.Visibility = Visibility.Hidden
                    rdoYesOrNo.Visibility = Visibility.Hidden
                    spnValue.Visibility = Visibility.Hidden
                    ' Selects the stored text among the list items.
                    cmbValue.EditValue = Textvalue1

                ElseIf oData.Rows(0).Item("VALIDATION").ToString.Trim = "T" Then
                    txtValue.Visibility = Visibility.Hidden
                    dteValue.Visibility = Visibility.Hidden
                    cmbValue.Visibility = Visibility.Hidden
                    rdoTrueOrFalse.Visibility = Visibility.Visible
                    rdoYesOrNo.Visibility = Visibility.Hidden
                    spnValue.Visibility = Visibility.Hidden
                    ' The box is ticked only when the stored text equals "True"; any other text,
                    ' including empty, leaves it unticked.
                    chkTrueOrFalse.IsChecked = (Textvalue1 = "True")
                ElseIf oData.Rows(0).Item("VALIDATION").ToString.Trim = "R" Then

                    txtValue.Visibility = Visibility.Hidden
                    dteValue.Visibility = Visibility.Hidden
                    cmbValue.Visibility = Visibility.Hidden
                    rdoTrueOrFalse.Visibility = Visibility.Hidden
                    rdoYesOrNo.Visibility = Visibility.Hidden
                    spnValue.Visibility = Visibility.Visible
                    spnValue.Text = Textvalue1
                    ' A blank HIGH or LOW becomes 0, so with both blank the spinner range is 0 to
                    ' 0; non-blank values are parsed with the current culture.
                    spnValue.MaxValue = If(oData.Rows(0).Item("HIGH").ToString.Trim = "", 0, Decimal.Parse(oData.Rows(0).Item("HIGH").ToString.Trim))
                    spnValue.MinValue = If(oData.Rows(0).Item("LOW").ToString.Trim = "", 0, Decimal.Parse(oData.Rows(0).Item("LOW").ToString.Trim))
                ElseIf oData.Rows(0).Item("VALIDATION").ToString.Trim = "Y" Then
                    txtValue.Visibility = Visibility.Hidden
                    dteValue.Visibility = Visibility.Hidden
                    cmbValue.Visibility = Visibility.Hidden
                    rdoTrueOrFalse.Visibility = Visibility.Hidden
                    rdoYesOrNo.Visibility = Visibility.Visible
                    spnValue.Visibility = Visibility.Hidden
                    ' Only the exact text "No" selects No; empty or any other text selects Yes.
                    If Textvalue1 = "No" Then
                        rdNo.IsChecked = True
                    Else
                        rdYes.IsChecked = True
                    End If
                ElseIf oData.Rows(0).Item("TYPE").ToString.Trim = "Text" Then
                    dteValue.Visibility = Visibility.Hidden
                    cmbValue.Visibility = Visibility.Hidden
                    rdoTrueOrFalse.Visibility = Visibility.Hidden
                    spnValue.Visibility = Visibility.Hidden
                    rdoYesOrNo.Visibility = Visibility.Hidden
                    txtValue.Mask = ""
                    txtValue.MaskType = DevExpress.Xpf.Editors.MaskType.None
                    txtValue.Visibility = Visibility.Visible
                    txtValue.Text = Textvalue1
                ElseIf oData.Rows(0).Item("TYPE").ToString.Trim = "Numeric" Then
                    ' DECIMAL sets the number of decimal places in the mask, and negatives are
                    ' shown in parentheses; any other value, e.g. "3", falls back to two places.
                    If oData.Rows(0).Item("DECIMAL").ToString.Trim = "0" Then
                        txtValue.Mask = "###,###,###,###,0;(###,###,###,###,0)"
                    ElseIf oData.Rows(0).Item("DECIMAL").ToString.Trim = "1" Then
                        txtValue.Mask = "###,###,###,###,0.0;(###,###,###,###,0.0)"
                    ElseIf oData.Rows(0).Item("DECIMAL").ToString.Trim = "2" Then
                        txtValue.Mask = "###,###,###,###,0.00;(###,###,###,###,0.00)"
                    Else
                        txtValue.Mask = "###,###,###,###,0.00;(###,###,###,###,0.00)"
                    End If
                    ' This limit is replaced after the branch by the one taken from SIZE.
                    txtValue.MaxLength = If(oData.Rows(0).Item("LENGTH").ToString.Trim = "", 0, Integer.Parse(oData.Rows(0).Item("LENGTH").ToString.Trim))
                    txtValue.MaskType = DevExpress.Xpf.Editors.MaskType.Numeric
                    txtValue.Visibility = Visibility.Visible
                    dteValue.Visibility = Visibility.Hidden
                    cmbValue.Visibility = Visibility.Hidden
                    rdoTrueOrFalse.Visibility = Visibility.Hidden
                    rdoYesOrNo.Visibility = Visibility.Hidden
                    spnValue.Visibility = Visibility.Hidden
                ElseIf oData.Rows(0).Item("TYPE").ToString.Trim = "Date" Then
                    txtValue.Visibility = Visibility.Hidden
                    dteValue.Visibility = Visibility.Visible
                    cmbValue.Visibility = Visibility.Hidden
                    rdoTrueOrFalse.Visibility = Visibility.Hidden
                    rdoYesOrNo.Visibility = Visibility.Hidden
                    spnValue.Visibility = Visibility.Hidden


                    ' The stored date must be in "dd MMM yyyy" form, e.g. "05 Mar 2021", matching
                    ' the format a save writes; "01 Jan 1900" is treated as no date and leaves the
                    ' display blank. Text in another form throws, and the outer catch logs it and
                    ' skips the remaining label setup.
                    If (Not String.IsNullOrEmpty(Textvalue1)) Then
                        If Date.ParseExact(Textvalue1, "dd MMM yyyy", Nothing).ToString("dd MMM yyyy") <> "01 Jan 1900" Then
                            dteValue.DateDisplay.Text = Textvalue1.ToString()
                            ' The parsed date is turned into the culture's short date text and
                            ' back into a Date, so the editor receives a Date value.
                            dteValue.EditValue = CDate(Date.ParseExact(Textvalue1, "dd MMM yyyy", Nothing).ToString(CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern))
                        Else
                            dteValue.DateDisplay.Text = Nothing
                        End If
                    Else
                        dteValue.DateDisplay.Text = Nothing
                    End If


                Else
                    txtValue.Visibility = Visibility.Visible
                    dteValue.Visibility = Visibility.Hidden
                    cmbValue.Visibility = Visibility.Hidden
                    rdoTrueOrFalse.Visibility = Visibility.Hidden
                    rdoYesOrNo.Visibility = Visibility.Hidden
                    spnValue.Visibility = Visibility.Hidden
                    txtValue.Text = Textvalue1
                    txtValue.Mask = ""
                End If

                ' SIZE drives the text box length; above 50 the box turns into a wrapping
                ' multi-line area 145 high, e.g. SIZE 60 wraps while SIZE 50 stays single-line.
                Dim nLength As Integer = If(oData.Rows(0).Item("SIZE").ToString.Trim = "", 0, Integer.Parse(oData.Rows(0).Item("SIZE").ToString.Trim))
                If nLength > 50 Then
                    txtValue.VerticalContentAlignment = VerticalAlignment.Top
                    txtValue.Height = "145"
                    txtValue.TextWrapping = TextWrapping.Wrap
                    txtValue.AcceptsReturn = True

                End If

                ' For True/False fields the prompt moves from the group header to the label beside
                ' the check box.
                If oData.Rows(0).Item("VALIDATION").ToString.Trim = "T" Then
                    gpDetails.Header = "Set True Or False"
                    lbTrueOrFalse.Content = oData.Rows(0).Item("Detail")
                Else
                    gpDetails.Header = oData.Rows(0).Item("Detail")
                End If

                ' lbValidationType and lbFieldType are read back by SaveOtherCaseDetails to decide
                ' which editor holds the value.
                lbFieldName.Content = oData.Rows(0).Item("FIELDNAME")
                lbFieldType.Content = oData.Rows(0).Item("TYPE")
                lbDocumentCode.Content = FILEPREFIX & FIELDNAME
                lbFormat.Content = oData.Rows(0).Item("Format")
                lbPrompt.Content = oData.Rows(0).Item("Detail")
                lbSize.Content = oData.Rows(0).Item("Size")
                txtValue.MaxLength = nLength
                lbValidationType.Content = oData.Rows(0).Item("VALIDATION")
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same priority as LoadOtherCase: the validation label first, then the field type
    ''' label. Text results go to _TextValue, numbers to _NumericValue and dates to _DateValue, and
    ''' the unused ones are left as an empty string or 0. Any exception is logged and turns into
    ''' False.
    ''' </summary>
    Private Function SaveOtherCaseDetails() As Boolean
        Try
            Dim nticetext As String = Nothing
            Dim sDateString As String = Nothing
            Dim [cType] As String = ""
            Dim nNumericValue As Decimal
            ' If no field has been loaded, the label content is Nothing, the call throws, and the
            ' save returns False.
            If lbValidationType.Content.ToString.Trim = "L" Then
                _SetValue = cmbValue.EditValue
                nticetext = cmbValue.EditValue
                sDateString = ""
                nNumericValue = 0
                [cType] = "Text"
            ElseIf lbValidationType.Content.ToString.Trim = "T" Then
                nticetext = If(chkTrueOrFalse.IsChecked, "True", "False")
                _SetValue = If(chkTrueOrFalse.IsChecked, "True", "False")
                sDateString = ""
                nNumericValue = 0
                [cType] = "Text"
            ElseIf lbValidationType.Content.ToString.Trim = "R" Then
                _SetValue = spnValue.Text.Trim
                nticetext = spnValue.Text.Trim
                sDateString = ""
                nNumericValue = 0
                [cType] = "Text"
            ElseIf lbValidationType.Content.ToString.Trim = "Y" Then

                nticetext = If(rdYes.IsChecked, "Yes", "No")
                _SetValue = If(rdYes.IsChecked, "Yes", "No")
                sDateString = ""
                nNumericValue = 0
                [cType] = "Text"
            ElseIf lbFieldType.Content.ToString.Trim = "Text" Then
                _SetValue = txtValue.Text.Trim
                nticetext = txtValue.Text.Trim
                sDateString = ""
                nNumericValue = 0
                [cType] = "Text"
            ElseIf lbFieldType.Content.ToString.Trim = "Numeric" Then
                ' Blank text counts as 0; the number is kept as a Decimal and also as text in
                ' _SetValue for the table row.
                nNumericValue = CDec(If(txtValue.Text.Trim = "", 0, txtValue.Text.Trim))
                _SetValue = CDbl(If(txtValue.Text.Trim = "", 0, txtValue.Text.Trim))
                sDateString = ""
                nticetext = ""
                [cType] = "Numeric"
            ElseIf lbFieldType.Content.ToString.Trim = "Date" Then
                ' When no date is picked, _SetValue stays empty and sDateString stays Nothing, so
                ' the row's Value is left unchanged below.
                Dim str = dteValue.EditValue
                If (str.HasValue) Then
                    _SetValue = dteValue.EditValue.ToString()
                    sDateString = dteValue.EditValue.ToString()
                End If
                nNumericValue = 0
                nticetext = ""
                [cType] = "Date"
            Else
                _SetValue = txtValue.Text
                nticetext = txtValue.Text
                sDateString = ""
                nNumericValue = 0
                [cType] = "Text"
            End If
            _FilePrefixValue = FILEPREFIX
            _FiledNameValue = FIELDNAME.Trim
            _TextValue = nticetext
            _NumericValue = nNumericValue
            _DateValue = sDateString
            ' Every row whose prefix and name both match is updated, not just the first. Dates are
            ' rewritten as "dd MMM yyyy", e.g. a picked 5 March 2021 becomes "05 Mar 2021", which
            ' is the form LoadOtherCase parses.
            For Each row As DataRow In _dtvalue.Rows
                If (row("FILEPREFIX") = FILEPREFIX And row("FIELDNAME") = FIELDNAME) Then
                    If [cType] = "Date" Then
                        If _SetValue <> "" Then
                            row("Value") = Date.Parse(_SetValue).ToString("dd MMM yyyy")
                        End If
                    Else
                        row("Value") = _SetValue
                    End If

                    row("ValueType") = [cType]
                End If
            Next
            ' Commits the edits, so the rows' RowState returns to Unchanged and GetChanges on this
            ' table will not report them.
            _dtvalue.AcceptChanges()
            _SetValue = ""
            Return True
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return False
        End Try
    End Function
End Class
