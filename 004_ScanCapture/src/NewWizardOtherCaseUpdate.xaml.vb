' A WPF dialog that edits the value of one "other case" field. The constructor stores the file
' prefix and field name and keeps the incoming value in Textvalue1. It then calls LoadOtherCase,
' which fetches the field definition, shows one editor chosen by VALIDATION (L, T, R) and then by
' TYPE (Text, Numeric, Date), and copies the definition into labels. On Insert,
' SaveOtherCaseDetails reads those labels back to pick the same editor and writes the result into
' Shared properties, not a return value, before closing with DialogResult True. Cancel and the
' close button set DialogResult False and write nothing.
Imports System.Windows
Imports EvlavelData
Imports DevExpress
Imports DevExpress.Xpf.Editors

Partial Public Class NewWizardOtherCaseUpdate

#Region "Global Variables"

    'Global variables to hold the details of other case details from the previous screen

    Private _p1 As Integer
    ''' <summary>
    ''' FILEPREFIX and FIELDNAME together select the field definition in LoadOtherCase, and they are
    ''' copied into the Shared output on save.
    ''' </summary>
    Private FILEPREFIX As String
    Private FIELDNAME As String
    ''' <summary>
    ''' ClientName and Description are only displayed; PageLoadData puts them in the header labels
    ''' once the window has loaded.
    ''' </summary>
    Private ClientName As String 'Case Name field
    Private Description As String 'Description or subject

    'Global variables to hold the details that wants to update.

    Public Shared Property _FilePrefixValue As String
    ''' <summary>
    ''' These Shared properties belong to the class, not to an instance, so each successful save
    ''' overwrites whatever an earlier dialog left in them.
    ''' </summary>
    Public Shared Property _FiledNameValue As String
    Public Shared Property _TextValue As String
    ''' <summary>
    ''' _NumericValue is 0 on every save path except the Numeric one.
    ''' </summary>
    Public Shared Property _NumericValue As Integer
    Public Shared Property _DateValue As String
    ''' <summary>
    ''' Textvalue1 holds the starting value, and LoadOtherCase seeds whichever editor it shows from
    ''' it.
    ''' </summary>
    Public Shared Property Textvalue1 As String
    ''' <summary>
    ''' _SetValue carries the saved value as a string for every field kind, including Numeric and
    ''' Date.
    ''' </summary>
    Public Shared Property _SetValue As String

#End Region

#Region "New Wizard Other Case Update"

    ''' <summary>
    ''' Initialise Other case parameters.
    ''' </summary>
    ''' <param name="p1">Evlavel Client/Matter Key(CLIENTKEY or MTTLINK)</param>
    ''' <param name="_FILEPREFIX">Database File Prefix</param>
    ''' <param name="_FIELDNAME">Field identifier(FIELDNAME)</param>
    ''' <param name="_Name">CLIENTNAME or MATTERNAME for Header</param>
    ''' <param name="_description">CLIENTADDRESS1 or MATTERDESCRIPTION</param>
    ''' <param name="_value">Initial value of the field (if there is one) - for editing</param>
    Public Sub New(ByVal p1 As Integer, ByVal _FILEPREFIX As String, ByVal _FIELDNAME As String, ByVal _Name As String, ByVal _description As String, ByVal _value As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        _p1 = p1
        ' These assignments must come before LoadOtherCase, which builds its query from FILEPREFIX
        ' and FIELDNAME and fills the editors from Textvalue1.
        FILEPREFIX = _FILEPREFIX
        FIELDNAME = _FIELDNAME
        ClientName = _Name
        Description = _description
        txtblkFieldName.Text = _FIELDNAME.Trim
        Textvalue1 = _value
        LoadOtherCase()
        Me.Title = "Update other " & CaseLabel
    End Sub
    ''' <summary>
    ''' Return if the window was cancelled
    ''' </summary>
    Public Property Cancelled() As Boolean
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Initialise Other case parameters.
    ''' </summary>
    Public Sub New()

        ' This constructor only binds the DataContext and sets the title; it never calls
        ' LoadOtherCase, so the editors and labels keep their XAML state.
        Me.SetBinding(FrameworkElement.DataContextProperty, "DorreRa.KHSkin")

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Title = "Update other " & CaseLabel

    End Sub
    ''' <summary>
    ''' Load other case data
    ''' </summary>
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Loaded fires after the constructor has finished, so ClientName and Description are
        ' already set when PageLoadData runs.
        PageLoadData()
    End Sub
    ''' <summary>
    ''' Assign the CLIENTNAME and CLIENTADDRESS
    ''' </summary>
    Private Sub PageLoadData()

        txtName.Content = ClientName
        txtAddress.Content = Description

    End Sub
    Public Event ShowNextDocument()
    Public Event ShowPreviousDocument()
    ''' <summary>
    ''' When Pressing insert button store the record into the database
    ''' </summary>
    Private Sub btn_Insert_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' If saving fails, the error has already been shown and the window stays open with
        ' DialogResult unset.
        If Not SaveOtherCaseDetails() Then Exit Sub
        DialogResult = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' Save other case details to the global variables which will be used on the other window
    ''' </summary>
    Private Function SaveOtherCaseDetails() As Boolean
        ' Any exception in this block, such as Decimal.Parse rejecting the numeric text, is shown
        ' and logged, and the method returns False.
        Try
            Dim sTextValue As String = Nothing
            Dim iNumericValue As Integer
            Dim sDateValue As String = Nothing

            ' The branch order mirrors LoadOtherCase: validation is tested before type. A
            ' list-validated field therefore saves from the combo, whatever its TYPE is. The label
            ' contents were set from the database row by LoadOtherCase.
            If lbValidationType.Content.ToString.Trim = "L" Then

                _SetValue = cmbValue.EditValue

                sTextValue = cmbValue.EditValue
                sDateValue = ""
                iNumericValue = 0

            ElseIf lbValidationType.Content.ToString.Trim = "T" Then

                ' An indeterminate (Nothing) check state counts as False.
                sTextValue = If(chkTrueOrFalse.IsChecked.GetValueOrDefault, "True", "False")
                _SetValue = If(chkTrueOrFalse.IsChecked.GetValueOrDefault, "True", "False")
                sDateValue = ""
                iNumericValue = 0

            ElseIf lbValidationType.Content.ToString.Trim = "R" Then


                ' A range value is stored as text in _TextValue; _NumericValue stays 0.
                _SetValue = CStr(spnValue.Text).Trim

                sTextValue = CStr(spnValue.Text).Trim
                sDateValue = ""
                iNumericValue = 0

            ElseIf lbFieldType.Content.ToString.Trim = "Text" Then


                _SetValue = txtValue.Text.Trim

                sTextValue = txtValue.Text.Trim
                sDateValue = ""
                iNumericValue = 0

            ElseIf lbFieldType.Content.ToString.Trim = "Numeric" Then

                ' Blank text gives 0. Otherwise the text is parsed with the current culture's
                ' separators, then CInt rounds half to even. For example, "1,234.56" becomes
                ' 1234.56 and then 1235, while "2.5" becomes 2.
                iNumericValue = CInt(If(CStr(txtValue.Text).Trim = "", 0D, Decimal.Parse(CStr(txtValue.Text).Trim, Globalization.NumberStyles.Number)))
                _SetValue = CStr(iNumericValue)

                sDateValue = ""
                sTextValue = ""


            ElseIf lbFieldType.Content.ToString.Trim = "Date" Then

                ' With no date picked, _SetValue is stored empty and _DateValue ends up
                ' Nothing.
                _SetValue = ""
                ' The date is stored through ToString, so its text follows the current culture's
                ' date format.
                If dteValue.EditValue IsNot Nothing Then
                    _SetValue = dteValue.EditValue.ToString

                    sDateValue = dteValue.EditValue.ToString
                End If

                iNumericValue = 0
                sTextValue = ""

            Else
                ' Unlike the Text branch, this fallback keeps leading and trailing spaces.
                _SetValue = txtValue.Text

                sTextValue = txtValue.Text
                sDateValue = ""
                iNumericValue = 0
            End If
            ' The remaining Shared values are written only here, after a branch has completed. An
            ' exception raised inside a branch therefore leaves them as they were.
            _FilePrefixValue = FILEPREFIX
            _FiledNameValue = FIELDNAME.Trim
            _TextValue = sTextValue
            _NumericValue = iNumericValue
            _DateValue = sDateValue
            Return True

        Catch ex As Exception
            MessageBox.Show("Error during saving other " & CaseLabel & " details", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim el As New ErrorLog
            el.LogError(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Load other case Details
    ''' </summary>
    Private Sub LoadOtherCase()
        ' The text box is filled before the query, so it shows the starting value even if the
        ' lookup fails or returns no rows.
        txtValue.Text = Textvalue1
        Try
            Dim dataObj As New KHData
            Dim dt As DataTable

            ' sqlParams(2) gives three slots, indexes 0 to 2.
            Dim sqlParams(2) As OleDb.OleDbParameter
            sqlParams(0) = New OleDb.OleDbParameter("@FILEPREFIX", FILEPREFIX.Trim)
            sqlParams(1) = New OleDb.OleDbParameter("@FIELDNAME", FIELDNAME.Trim)
            sqlParams(2) = New System.Data.OleDb.OleDbParameter("@UDFCategory", "1")
            dt = dataObj.FillDataTable("ky_NETFetchOtherCase", sqlParams, True)
            ' With no matching row, no editor visibility changes and the labels keep their XAML
            ' content, which SaveOtherCaseDetails then reads.
            If dt.Rows.Count <> 0 Then

                ' "L" means a pick list: a second query supplies the items, and setting EditValue
                ' to the starting value selects the matching entry.
                If dt.Rows(0)("VALIDATION").ToString.Trim = "L" Then
                    dteValue.Visibility = Visibility.Collapsed
                    txtValue.Visibility = Visibility.Collapsed
                    Dim dtCombo As DataTable

                    Dim sqlParams1(0) As OleDb.OleDbParameter
                    ' This list query passes FIELDNAME untrimmed, unlike the definition query
                    ' above.
                    sqlParams1(0) = New OleDb.OleDbParameter("@FIELDNAME", FIELDNAME)
                    dtCombo = dataObj.FillDataTable("ky_NETOtherCaseDetailsFetchListOnly", sqlParams1, True)

                    cmbValue.ItemsSource = dtCombo.DefaultView
                    txtValue.Visibility = Visibility.Collapsed
                    dteValue.Visibility = Visibility.Collapsed
                    cmbValue.Visibility = Visibility.Visible
                    rdoTrueOrFalse.Visibility = Visibility.Collapsed
                    spnValue.Visibility = Visibility.Collapsed
                    cmbValue.EditValue = Textvalue1

                ElseIf dt.Rows(0)("VALIDATION").ToString.Trim = "T" Then
                    txtValue.Visibility = Visibility.Collapsed
                    dteValue.Visibility = Visibility.Collapsed
                    cmbValue.Visibility = Visibility.Collapsed
                    rdoTrueOrFalse.Visibility = Visibility.Visible
                    spnValue.Visibility = Visibility.Collapsed
                    ' Only the exact text "True" ticks the box; any other starting value leaves
                    ' the checkbox as designed.
                    If Textvalue1 = "True" Then
                        chkTrueOrFalse.IsChecked = True
                    End If

                ElseIf dt.Rows(0)("VALIDATION").ToString.Trim = "R" Then

                    txtValue.Visibility = Visibility.Collapsed
                    dteValue.Visibility = Visibility.Collapsed
                    cmbValue.Visibility = Visibility.Collapsed
                    rdoTrueOrFalse.Visibility = Visibility.Collapsed
                    spnValue.Visibility = Visibility.Visible
                    spnValue.Text = Textvalue1
                    ' A blank HIGH or LOW becomes 0, so a definition with both blank limits the
                    ' spinner to 0..0. Non-numeric text throws and is reported by the Catch.
                    spnValue.MaxValue = If(dt.Rows(0)("HIGH").ToString.Trim = "", 0, Decimal.Parse(dt.Rows(0)("HIGH").ToString.Trim))
                    spnValue.MinValue = If(dt.Rows(0)("LOW").ToString.Trim = "", 0, Decimal.Parse(dt.Rows(0)("LOW").ToString.Trim))

                ElseIf dt.Rows(0)("TYPE").ToString.Trim = "Text" Then

                    dteValue.Visibility = Visibility.Collapsed
                    cmbValue.Visibility = Visibility.Collapsed
                    rdoTrueOrFalse.Visibility = Visibility.Collapsed
                    spnValue.Visibility = Visibility.Collapsed
                    ' The mask is cleared so free text is not constrained; the Numeric branch sets
                    ' the "n" numeric mask instead.
                    txtValue.Mask = ""
                    txtValue.Visibility = Visibility.Visible
                    txtValue.Text = Textvalue1

                ElseIf dt.Rows(0)("TYPE").ToString.Trim = "Numeric" Then
                    txtValue.Mask = "n"
                    txtValue.MaskType = MaskType.Numeric
                    txtValue.Visibility = Visibility.Visible
                    txtValue.Text = Textvalue1
                    dteValue.Visibility = Visibility.Collapsed
                    cmbValue.Visibility = Visibility.Collapsed
                    rdoTrueOrFalse.Visibility = Visibility.Collapsed
                    spnValue.Visibility = Visibility.Collapsed

                ElseIf dt.Rows(0)("TYPE").ToString.Trim = "Date" Then

                    txtValue.Visibility = Visibility.Collapsed
                    dteValue.Visibility = Visibility.Visible
                    cmbValue.Visibility = Visibility.Collapsed
                    rdoTrueOrFalse.Visibility = Visibility.Collapsed
                    spnValue.Visibility = Visibility.Collapsed
                    dteValue.Text = Textvalue1

                Else
                    txtValue.Visibility = Visibility.Visible
                    dteValue.Visibility = Visibility.Collapsed
                    cmbValue.Visibility = Visibility.Collapsed
                    rdoTrueOrFalse.Visibility = Visibility.Collapsed
                    spnValue.Visibility = Visibility.Collapsed
                    txtValue.Text = Textvalue1
                    txtValue.Mask = ""
                End If

                'Change the size of the text box than 50 text entering to wrap if the number of charector are mora than 50
                If If(dt.Rows(0)("SIZE").ToString.Trim = "", 0, Integer.Parse(dt.Rows(0)("SIZE").ToString.Trim)) > 50 Then

                    txtValue.VerticalContentAlignment = Windows.VerticalAlignment.Top
                    txtValue.Height = "145"
                    txtValue.TextWrapping = TextWrapping.Wrap
                    txtValue.AcceptsReturn = True

                End If
                ' For true/false fields the group header is fixed, and the field's Detail text
                ' goes beside the checkbox instead.
                If dt.Rows(0)("VALIDATION").ToString.Trim = "T" Then
                    gpDetails.Header = "Set True Or False"
                    lbTrueOrFalse.Content = dt.Rows(0)("Detail")
                Else
                    gpDetails.Header = dt.Rows(0)("Detail")
                End If
                lbFieldName.Content = dt.Rows(0)("FIELDNAME")

                ' lbFieldType and lbValidationType are the state SaveOtherCaseDetails reads back
                ' to choose which editor to save from.
                lbFieldType.Content = dt.Rows(0)("TYPE")
                lbDocumentCode.Content = FILEPREFIX & FIELDNAME

                lbFormat.Content = dt.Rows(0)("Format")
                lbPrompt.Content = dt.Rows(0)("Detail")
                lbSize.Content = dt.Rows(0)("Size")
                ' MaxLength uses the same Size column, with a blank value treated as 0.
                txtValue.MaxLength = If(dt.Rows(0)("Size").ToString.Trim = "", 0, Integer.Parse(dt.Rows(0)("Size").ToString.Trim))
                lbValidationType.Content = dt.Rows(0)("VALIDATION")

            End If
        Catch ex As Exception
            ' After a load failure, the dialog still opens with whatever editors were already
            ' visible.
            MessageBox.Show("Error during loading other " & CaseLabel & " details", "Evlavel - Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Dim el As New ErrorLog
            el.LogError(ex)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' If cancel the operation return false
    ''' </summary>
    Private Sub btn_Close_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Cancelling returns False from ShowDialog and leaves the Shared output values untouched.
        DialogResult = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' If cancel the operation return false
    ''' </summary>
    Private Sub xButton_Click(sender As Object, e As RoutedEventArgs) Handles xButton.Click
        ' The close button behaves exactly like Cancel.
        DialogResult = False
        Me.Close()
    End Sub

#End Region

End Class
