' A dialog for viewing and editing one user-defined field value of an associate, keyed by name
' code, file prefix, field name and an optional case code. When the dialog's AfterLoad hook runs,
' LoadData fetches the field definition and current value in table 0 and the associate's header in
' table 1. It then shows exactly one editor, chosen by the validation code (L, T, Y, R) or, when
' there is none, by the field type (Text, Numeric, Date, other). LoadData also records the
' validation code and type in labels, and SaveAssociateOtherDetails later reads those labels to
' decide which control supplies the value. Insert sends the value through an insert-or-update
' statement and closes the dialog with DialogResult True only when that succeeds.
Imports KHSecurity
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports DorreRa.CommonMethods
Imports DorreRa.KHMessageBox

Public Class AssociateOtherDetailDialog : Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' The first three keys identify the field record in both the fetch and the save; sCaseCode
    ''' goes only to the fetch.
    ''' </summary>
    Dim sNameCode, sFilePrefix, sFieldName, sCaseCode As String
    Public Property ForceCreate As Boolean

    ''' <summary>
    ''' These IDialog members have empty bodies, so cancel, accept, timer cleanup and window-state
    ''' saving do nothing for this dialog; only AfterLoad does work.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' The data load waits for this hook rather than the constructor, so the controls are populated
    ''' only once the dialog host calls AfterLoad.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadData()
    End Sub
#Region "Constructors"
    Public Sub New(ByVal NameCode As String, ByVal FilePrefix As String, ByVal FieldName As String, Optional ByVal CaseCode As String = "")
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        sNameCode = NameCode
        sFilePrefix = FilePrefix
        sFieldName = FieldName
        sCaseCode = CaseCode
        ' The trimmed field name is shown immediately, before LoadData has fetched anything.
        Me.txtblkFieldName.Text = FieldName.Trim

    End Sub

    Public Sub New()

    End Sub
#End Region


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnInsert_Click(sender As Object, e As RoutedEventArgs) Handles btnInsert.Click
        AddUDF()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape closes without saving, leaving DialogResult unset, the same as the Close button.
    ''' </summary>
    Private Sub MaintainOtherCaseDetail_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The value goes into exactly one of text, number or date, and the other two are sent as empty
    ''' string, zero and null. The branch is picked from lbValidationType and lbFieldType, so
    ''' LoadData must have filled those labels. Any exception is logged, shown to the user and
    ''' turned into False.
    ''' </summary>
    Private Function SaveAssociateOtherDetails() As Boolean
        Dim Parameter As New OleDb.OleDbParameter("@Result", 0)
        Try
            Dim sTextValue As String = Nothing
            Dim dNumberValue As Decimal
            Dim sDateValue As String = Nothing
            'Handle if validation is list
            If lbValidationType.Content.ToString.Trim() = "L" Then
                sTextValue = cmbValue.EditValue
                sDateValue = ""
                dNumberValue = New Decimal()
            ElseIf lbValidationType.Content.ToString.Trim() = "T" Then
                ' Stored as the text "True" or "False"; LoadData ticks the box only when the
                ' stored text is exactly "True".
                sTextValue = If(chkTrueOrFalse.IsChecked, "True", "False")
                sDateValue = ""
                dNumberValue = New Decimal()
            ElseIf lbValidationType.Content.ToString.Trim() = "Y" Then
                ' Stored as "Yes" or "No"; LoadData selects No only for the text "No", so a blank
                ' stored value reloads as Yes and saves as "Yes".
                sTextValue = If(rdYes.IsChecked, "Yes", "No")
                sDateValue = ""
                dNumberValue = New Decimal()
            ElseIf lbValidationType.Content.ToString.Trim() = "R" Then
                sTextValue = spnValue.Text.Trim
                sDateValue = ""
                dNumberValue = New Decimal()
            ElseIf lbFieldType.Content.ToString.Trim = "Text" Then
                'If COTextValue field has more than 50 characters, you use Not visible text box to insert data instead of text edit
                If txtValueText.Visibility = Visibility.Visible Then
                    sTextValue = txtValueText.Text.Trim
                Else
                    sTextValue = txtValue.Text.Trim
                End If

                sDateValue = ""
                dNumberValue = New Decimal()
            ElseIf lbFieldType.Content.ToString.Trim = "Numeric" Then
                ' NumberStyles.Any accepts thousands separators and parentheses produced by the
                ' numeric mask. For example, "(1,234.50)" parses to -1234.5, and a blank box saves
                ' as 0.
                dNumberValue = Double.Parse(If(txtValue.Text.Trim = "", "0", txtValue.Text.Trim), System.Globalization.NumberStyles.Any)
                sDateValue = ""
                sTextValue = ""
            ElseIf lbFieldType.Content.ToString.Trim = "Date" Then
                ' An empty date editor yields an empty string, which becomes DBNull for @Date
                ' below.
                sDateValue = If(Not dteValue.EditValue.HasValue, "", dteValue.EditValue.ToString)
                dNumberValue = New Decimal()
                sTextValue = ""
            Else
                'If COTextValue field has more than 50 characters, you use Not visible text box to insert data instead of text edit
                If txtValue.Visibility = Visibility.Visible Then
                    sTextValue = txtValue.Text.Trim
                Else
                    sTextValue = txtValueText.Text.Trim
                End If

                sDateValue = ""
                dNumberValue = New Decimal()
            End If
            Dim sSQLParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@NAMECODE", sNameCode),
                                                        New OleDb.OleDbParameter("@FILEPREFIX", sFilePrefix),
                                                        New OleDb.OleDbParameter("@FIELDNAME", sFieldName),
                                                        New OleDb.OleDbParameter("@Text", If(sTextValue Is Nothing, "", sTextValue)),
                                                        New OleDb.OleDbParameter("@Number", dNumberValue),
                                                        New OleDb.OleDbParameter("@Date", If(sDateValue = "", DBNull.Value, Convert.ToDateTime(sDateValue))),
                                                        New OleDb.OleDbParameter("@ADDIFMISSING", If(ForceCreate, 1, 0))}
            Dim sSQL As String = ResCode.GetSQLStatement("InsertOrUpdateAssociateUDF")
            DBCode.moKHD.ExecuteNonQuery(sSQL, sSQLParams, True)
            Return True
        Catch ex As Exception
            Application.LogHandledError(ex)
            Dim lstButtons As New List(Of String)
            lstButtons.Add(ResCode.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("Warning"), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the editor from table 0's single row, then fills the associate header from table 1.
    ''' Exceptions are only logged, which can leave the dialog partly filled.
    ''' </summary>
    Private Sub LoadData()
        Dim iLength As Integer
        Try
            txtValueText.Visibility = Visibility.Collapsed
            Dim sParameters() As OleDb.OleDbParameter = { _
                    New OleDb.OleDbParameter("@NAMECODE", sNameCode), _
                    New OleDb.OleDbParameter("@FILEPREFIX", sFilePrefix), _
                    New OleDb.OleDbParameter("@FIELDNAME", sFieldName), _
                    New OleDb.OleDbParameter("@CASECODE", sCaseCode) _
                }
            Dim sSQL As String = ResCode.GetSQLStatement("FetchAssociateUDFForEdit")

            Dim ds As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(sSQL, sParameters, True)
            ' A nonzero result from DataSetSafeToUse for table 0 ends the load here, before the
            ' other editors are collapsed and before the labels that the save reads are set.
            If DataSetSafeToUse(ds, 0) <> 0 Then
                Exit Sub
            End If

            ' Every editor starts collapsed, and the branches below reveal only the one that
            ' matches the field.
            txtValue.Visibility = Visibility.Collapsed
            txtValueText.Visibility = Visibility.Collapsed
            dteValue.Visibility = Visibility.Collapsed
            rdoTrueOrFalse.Visibility = Visibility.Collapsed
            rdoYesOrNo.Visibility = Visibility.Collapsed
            cmbValue.Visibility = Visibility.Collapsed
            spnValue.Visibility = Visibility.Collapsed
            If ds.Tables(0).Rows.Count <> 0 Then
                If ds.Tables(0).Rows(0)("VALIDATION").ToString.Trim = "L" Then ''Validation L is List (Combobox list)
                    Dim items() As OleDb.OleDbParameter = { _
                            New OleDb.OleDbParameter("@FIELDNAME", sFieldName) _
                            }
                    Dim sSQLList As String = ResCode.GetSQLStatement("OtherCaseDetailsFetchListOnly")
                    ' List choices come from a separate query keyed only by field name, and the
                    ' combo box shows its DataTable view.
                    Dim dtListDt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(sSQLList, items)
                    cmbValue.ItemsSource = dtListDt.DefaultView
                    cmbValue.Visibility = Visibility.Visible
                    cmbValue.EditValue = ds.Tables(0).Rows(0)("TextValue").ToString.Trim
                Else
                    If ds.Tables(0).Rows(0)("VALIDATION").ToString.Trim = "T" Then 'Validation T is True Or False radio button
                        rdoTrueOrFalse.Visibility = Visibility.Visible
                        If ds.Tables(0).Rows(0)("TextValue").ToString.Trim = "True" Then
                            chkTrueOrFalse.IsChecked = True
                        End If
                    ElseIf ds.Tables(0).Rows(0)("VALIDATION").ToString.Trim = "Y" Then 'Validation Y is Yes or No radio button
                        rdoYesOrNo.Visibility = Visibility.Visible
                        If ds.Tables(0).Rows(0)("TextValue").ToString.Trim = "No" Then
                            rdNo.IsChecked = True
                        Else
                            rdYes.IsChecked = True
                        End If
                    ElseIf ds.Tables(0).Rows(0)("VALIDATION").ToString.Trim = "R" Then 'Validation R is Range
                        spnValue.Visibility = Visibility.Visible
                        ' A blank HIGH or LOW becomes 0; for example, HIGH "100" with LOW blank
                        ' gives a range of 0 to 100.
                        spnValue.MaxValue = If(ds.Tables(0).Rows(0)("HIGH").ToString.Trim = "", 0, Decimal.Parse(ds.Tables(0).Rows(0)("HIGH").ToString.Trim))
                        spnValue.MinValue = If(ds.Tables(0).Rows(0)("LOW").ToString.Trim = "", 0, Decimal.Parse(ds.Tables(0).Rows(0)("LOW").ToString.Trim))
                        spnValue.Text = ds.Tables(0).Rows(0)("TextValue").ToString.Trim
                    Else ''Validation Not has
                        If ds.Tables(0).Rows(0)("TYPE").ToString.Trim = "Text" Then 'If field type is Text
                            ' A blank Size gives 0, which, like any Size above 50, selects the
                            ' multi-line txtValueText. For example, Size 30 keeps the single-line
                            ' txtValue limited to 30 characters.
                            iLength = If(ds.Tables(0).Rows(0)("Size").ToString.Trim = "", 0, Int32.Parse(ds.Tables(0).Rows(0)("Size").ToString.Trim))
                            txtValue.Text = ds.Tables(0).Rows(0)("TextValue").ToString.Trim
                            txtValueText.Text = ds.Tables(0).Rows(0)("TextValue").ToString.Trim
                            If iLength = 0 Or iLength > 50 Then 'If COTextValue field has more than 50 characters, you use not visible textbox to insert data instead of text edit
                                txtValueText.Visibility = Visibility.Visible
                            Else
                                txtValue.Mask = ""
                                txtValue.MaskType = DevExpress.Xpf.Editors.MaskType.None
                                txtValue.MaxLength = iLength
                                txtValue.Visibility = Visibility.Visible
                            End If

                        ElseIf ds.Tables(0).Rows(0)("TYPE").ToString.Trim = "Numeric" Then 'Field type is Numeric
                            ' DECIMAL "0", "1" or "2" sets that many decimal places in the mask,
                            ' and any other value falls back to two. Negative numbers display in
                            ' parentheses.
                            If ds.Tables(0).Rows(0)("DECIMAL").ToString.Trim = "0" Then
                                txtValue.Mask = "###,###,###,###,0;(###,###,###,###,0)"
                            ElseIf ds.Tables(0).Rows(0)("DECIMAL").ToString.Trim = "1" Then
                                txtValue.Mask = "###,###,###,###,0.0;(###,###,###,###,0.0)"
                            ElseIf ds.Tables(0).Rows(0)("DECIMAL").ToString.Trim = "2" Then
                                txtValue.Mask = "###,###,###,###,0.00;(###,###,###,###,0.00)"
                            Else
                                txtValue.Mask = "###,###,###,###,0.00;(###,###,###,###,0.00)"
                            End If
                            txtValue.MaxLength = ds.Tables(0).Rows(0)("LENGTH").ToString
                            txtValue.MaskType = DevExpress.Xpf.Editors.MaskType.Numeric
                            txtValue.Visibility = Visibility.Visible
                            ' The stored number is rounded to the same decimal places the mask
                            ' uses, and a blank value becomes 0. For example, 1234.567 with
                            ' DECIMAL "1" displays as 1234.6. Math.Round's default
                            ' midpoint-to-even rule turns 2.25 into 2.2.
                            txtValue.Text = Math.Round(Convert.ToDecimal(If(ds.Tables(0).Rows(0)("NumberValue").ToString.Trim = "", "0", ds.Tables(0).Rows(0)("NumberValue").ToString.Trim())), If(Array.IndexOf(New String() {"0", "1", "2"}, ds.Tables(0).Rows(0)("DECIMAL").ToString.Trim) >= 0, Convert.ToInt32(ds.Tables(0).Rows(0)("DECIMAL").ToString.Trim), 2))
                        ElseIf ds.Tables(0).Rows(0)("TYPE").ToString.Trim = "Date" Then 'Field type is Date
                            dteValue.Visibility = Visibility.Visible
                            If Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("DateValue").ToString) Then
                                Dim sResult As String = String.Empty
                                Try

                                    If Not IsDBNull(ds.Tables(0).Rows(0)("DateValue").ToString) Then
                                        sResult = ds.Tables(0).Rows(0)("DateValue").ToString
                                    End If
                                Catch

                                End Try
                                Dim dtParsedDate As DateTime = Nothing
                                If Not String.IsNullOrEmpty(sResult) Then
                                    ' A value containing a colon is parsed with the time pattern,
                                    ' and one without a colon uses the date-only pattern. Both use
                                    ' the current culture, and parse failures are swallowed.
                                    If sResult.IndexOf(":") < 0 Then
                                        Try
                                            dtParsedDate = DateTime.ParseExact(sResult, "dd MMM yyyy", Nothing)
                                        Catch

                                        End Try
                                    Else
                                        Try
                                            dtParsedDate = DateTime.ParseExact(sResult, "dd MMM yyyy HH:mm:ss", Nothing)
                                        Catch

                                        End Try
                                    End If
                                End If

                                ' Date Nothing is DateTime.MinValue, so an exact-pattern failure
                                ' falls back to a general DateTime.Parse. A value that parses to
                                ' MinValue is treated as unparsed.
                                If dtParsedDate = Nothing Then
                                    Try
                                        dtParsedDate = DateTime.Parse(sResult)
                                    Catch

                                    End Try
                                End If

                                If dtParsedDate <> Nothing Then
                                    dteValue.DateDisplay.Text = dtParsedDate.ToString("dd MMM yyyy")
                                    dteValue.EditValue = dtParsedDate
                                Else
                                    dteValue.DateDisplay.Text = Nothing
                                End If

                            Else
                                dteValue.DateDisplay.Text = Nothing
                            End If
                        Else
                            txtValue.Visibility = Visibility.Visible
                            txtValue.Text = ds.Tables(0).Rows(0)("TextValue").ToString.Trim
                            txtValueText.Text = txtValue.Text
                            txtValue.Mask = ""
                        End If
                    End If
                End If
                ' iLength is only assigned in the Text branch, so for every other kind it stays 0
                ' and this block runs too. A visible txtValue (numeric or untyped field) becomes a
                ' 180-high wrapping box; otherwise txtValueText gets these settings, even when it
                ' is collapsed.
                If iLength = 0 Or iLength > 50 Then
                    If txtValue.Visibility = Visibility.Visible Then
                        txtValue.VerticalContentAlignment = System.Windows.VerticalAlignment.Top
                        txtValue.Height = 180
                        txtValue.TextWrapping = TextWrapping.Wrap
                        txtValue.AcceptsReturn = True
                    Else
                        txtValueText.VerticalContentAlignment = System.Windows.VerticalAlignment.Top
                        txtValueText.MaxLength = iLength
                        txtValueText.Height = 180
                        txtValueText.TextWrapping = TextWrapping.Wrap
                        txtValueText.AcceptsReturn = True
                    End If
                End If
                ' For True/False fields the prompt moves next to the checkbox and the group header
                ' gets a fixed caption.
                If ds.Tables(0).Rows(0)("VALIDATION").ToString.Trim = "T" Then
                    gpDetails.Header = "Set True Or False"
                    lbTrueOrFalse.Content = ds.Tables(0).Rows(0)("Detail")
                Else
                    gpDetails.Header = ds.Tables(0).Rows(0)("Detail")
                End If
                lbFieldName.Content = ds.Tables(0).Rows(0)("FIELDNAME")
                lbFieldType.Content = ds.Tables(0).Rows(0)("TYPE")
                lbDocumentCode.Content = ds.Tables(0).Rows(0)("DocumentCode")
                lbFormat.Content = ds.Tables(0).Rows(0)("Format")
                lbPrompt.Content = ds.Tables(0).Rows(0)("Detail")
                lbSize.Content = ds.Tables(0).Rows(0)("Size")
                ' This runs after the Numeric branch has set MaxLength from LENGTH, so a non-blank
                ' Size overrides it.
                txtValue.MaxLength = If(ds.Tables(0).Rows(0)("Size").ToString.Trim = "", txtValue.MaxLength, Int32.Parse(ds.Tables(0).Rows(0)("Size").ToString.Trim))
                ' SaveAssociateOtherDetails compares this label with L, T, Y and R to choose its
                ' branch.
                lbValidationType.Content = ds.Tables(0).Rows(0)("VALIDATION")
            End If

            If DataSetSafeToUse(ds, 1) = 0 Then
                lblAssociateCodeValue.Content = ds.Tables(1).Rows(0)("Code")
                lblNameValue.Content = ds.Tables(1).Rows(0)("Name")
                lblTypeValue.Content = ds.Tables(1).Rows(0)("Type")
                ' A non-empty CaseCode shows both the case code and the associate sequence, and an
                ' empty one hides both label pairs.
                If Not String.IsNullOrEmpty(CStr(ds.Tables(1).Rows(0)("CaseCode"))) Then
                    lblCaseCode.Visibility = Visibility.Visible
                    lblCaseCodeValue.Visibility = Visibility.Visible
                    lblCaseCodeValue.Content = ds.Tables(1).Rows(0)("CaseCode")
                    lblAssociateSeq.Visibility = Visibility.Visible
                    lblAssociateSeqValue.Visibility = Visibility.Visible
                    lblAssociateSeqValue.Content = ds.Tables(1).Rows(0)("Sequence")
                Else
                    lblCaseCode.Visibility = Visibility.Collapsed
                    lblCaseCodeValue.Visibility = Visibility.Collapsed
                    lblAssociateSeq.Visibility = Visibility.Collapsed
                    lblAssociateSeqValue.Visibility = Visibility.Collapsed
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' SaveAssociateOtherDetails logs and shows its own errors, so the dialog only closes with
    ''' DialogResult True when the save completed.
    ''' </summary>
    Private Sub AddUDF()
        If Not SaveAssociateOtherDetails() Then Exit Sub
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
