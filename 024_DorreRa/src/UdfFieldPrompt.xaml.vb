Imports System.Data.OleDb
Imports System.Globalization

''' <summary>
''' Asks for the value of one other-case-detail field (a UDF: FILEPREFIX and FIELDNAME) with the
''' editor its type needs. For a matter that does not exist yet (the new-case wizards) the value is
''' only handed back (ValueAsString); for the current matter it is saved (OtherCaseDetailsUpdate),
''' creating the field's row when ForceCreate is set (a document asking for a missing field). Next
''' and Previous accept the value and tell the caller which field to open next.
''' </summary>
Partial Public Class UdfFieldPrompt
    Inherits Window

    Public Enum MatterStatus
        MatterExists = 0
        MatterDoesNotExist = 1
    End Enum

    Public Enum UDFDirection
        None
        NextUDF
        PreviousUDF
    End Enum

    Private Const sDateFormat As String = "dd MMM yyyy"

    Private ReadOnly msFilePrefix As String
    Private ReadOnly msFieldName As String
    Private ReadOnly meStatus As MatterStatus

    Public Property ForceCreate As Boolean
    Public Property Cancelled As Boolean = True
    Public Property OpenUDFDirection As UDFDirection = UDFDirection.None
    ''' <summary>The field's type in capitals: TEXT, NUMERIC or DATE.</summary>
    Public ReadOnly Property FieldType As String = "TEXT"

    Public Sub New(ByVal sFilePrefix As String, ByVal sFieldName As String, ByVal eStatus As MatterStatus)
        InitializeComponent()
        msFilePrefix = If(sFilePrefix, "").Trim
        msFieldName = If(sFieldName, "").Trim
        meStatus = eStatus
        tbFieldName.Text = msFieldName
        LoadField()
    End Sub

    ''' <summary>The field's definition (FetchOtherCase): its type, prompt and, for a list, its values.</summary>
    Private Sub LoadField()
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@FILEPREFIX", msFilePrefix),
                                                New OleDbParameter("@FIELDNAME", msFieldName),
                                                New OleDbParameter("@UDFCategory", "1")}
            Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchOtherCase"), oParams)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub
            _FieldType = dt.Rows(0)("TYPE").ToString.Trim.ToUpperInvariant
            tbPrompt.Text = dt.Rows(0)("Detail").ToString.Trim
            If dt.Rows(0)("VALIDATION").ToString.Trim = "L" Then
                Dim oList() As OleDbParameter = {New OleDbParameter("@FIELDNAME", msFieldName)}
                Dim dtList As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("OtherCaseDetailsFetchListOnly"), oList)
                cmbValue.ItemsSource = dtList.AsEnumerable.Select(Function(r) r(0).ToString.Trim).ToList
                ShowEditor(cmbValue)
            ElseIf _FieldType = "DATE" Then
                ShowEditor(deValue)
            Else
                ShowEditor(txtValue)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub ShowEditor(ByVal oEditor As UIElement)
        txtValue.Visibility = If(oEditor Is txtValue, Visibility.Visible, Visibility.Collapsed)
        deValue.Visibility = If(oEditor Is deValue, Visibility.Visible, Visibility.Collapsed)
        cmbValue.Visibility = If(oEditor Is cmbValue, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Public Property TextValue As String
        Get
            Return If(cmbValue.Visibility = Visibility.Visible, Convert.ToString(cmbValue.EditValue), txtValue.Text)
        End Get
        Set(ByVal value As String)
            txtValue.Text = value
            cmbValue.EditValue = value
        End Set
    End Property

    Public Property NumericValue As String
        Get
            Return txtValue.Text
        End Get
        Set(ByVal value As String)
            txtValue.Text = value
        End Set
    End Property

    ''' <summary>The date as "dd MMM yyyy" (the form the field editors read back), or "".</summary>
    Public Property DateValue As String
        Get
            Return If(deValue.EditValue.HasValue, deValue.EditValue.Value.ToString(sDateFormat, CultureInfo.InvariantCulture), String.Empty)
        End Get
        Set(ByVal value As String)
            Dim dValue As Date
            If Date.TryParseExact(value, sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, dValue) OrElse Date.TryParse(value, dValue) Then
                deValue.EditValue = dValue
            End If
        End Set
    End Property

    ''' <summary>The value as text, in the form of its type.</summary>
    Public ReadOnly Property ValueAsString As String
        Get
            Select Case FieldType
                Case "DATE" : Return DateValue
                Case "NUMERIC" : Return NumericValue.Trim
                Case Else : Return TextValue
            End Select
        End Get
    End Property

    ''' <summary>Saves the value against the current matter (only when the matter exists).</summary>
    Private Function SaveValue() As Boolean
        If meStatus <> MatterStatus.MatterExists Then Return True
        Dim dNumber As Decimal
        If FieldType = "NUMERIC" AndAlso NumericValue.Trim <> String.Empty AndAlso Not Decimal.TryParse(NumericValue, dNumber) Then Return False
        Try
            Dim oResult As New OleDbParameter("@Result", 0) With {.Direction = ParameterDirection.Output}
            Dim oParams() As OleDbParameter = {New OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode),
                                                New OleDbParameter("@FILEPREFIX", msFilePrefix),
                                                New OleDbParameter("@FIELDNAME", msFieldName),
                                                New OleDbParameter("@Text", If(FieldType = "TEXT", TextValue, String.Empty)),
                                                New OleDbParameter("@Number", dNumber),
                                                New OleDbParameter("@Date", If(deValue.EditValue.HasValue AndAlso FieldType = "DATE", CObj(deValue.EditValue.Value), DBNull.Value)),
                                                oResult}
            If ForceCreate Then
                ' The field is added to the matter first, as the other-case-detail add dialog does.
                Dim oAddResult As New OleDbParameter("@Result", 0) With {.Direction = ParameterDirection.Output}
                Dim oAdd() As OleDbParameter = {New OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode),
                                                 New OleDbParameter("@FIELDNAME", msFieldName), oAddResult}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("OtherCaseDetailsInsert"), oAdd, True)
            End If
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("OtherCaseDetailsUpdate"), oParams, True)
            Return True
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return False
        End Try
    End Function

    Private Sub Accept(ByVal eDirection As UDFDirection)
        If Not SaveValue() Then Exit Sub
        OpenUDFDirection = eDirection
        Cancelled = False
        Close()
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Accept(UDFDirection.None)
    End Sub

    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Accept(UDFDirection.NextUDF)
    End Sub

    Private Sub btnPrevious_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Accept(UDFDirection.PreviousUDF)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Cancelled = True
        Close()
    End Sub

    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape Then btnCancel_Click(sender, e)
    End Sub

End Class
