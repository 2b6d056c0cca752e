Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' Edits the current client's answer to one of its other details (the know your client page's other details and
''' forms). The field's prompt and type come from FetchOtherCase, its answer from
''' ClientOtherDetailsFetchEditDialog, and the answer is saved with ClientUDFAnswerInsertorUpdate, as the page saves
''' its form. The arrows save and step to the previous or next of the client's details (ClientOtherDetailsFetchMainGrid),
''' telling the page so that it can move its selection along.
''' </summary>
Public Class MaintainOtherCaseDetailWindow
    Implements IDialog

    Public Event ShowNextDocument()
    Public Event ShowPreviousDocument()

    Private msFilePrefix As String
    Private msFieldName As String
    Private msUDFCategory As String = String.Empty
    Private msType As String = String.Empty
    Private ReadOnly mdtDetails As DataTable
    Private mnIndex As Integer = -1

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled

    ''' <param name="nMode">1: the answer is edited.</param>
    ''' <param name="nFormID">The client form the field was opened from; 0 for the client's other details.</param>
    Public Sub New(ByVal nMode As Integer, ByVal sFilePrefix As String, ByVal sFieldName As String, ByVal nFormID As Integer)
        InitializeComponent()
        Title = "Maintain " & Globals.ClientLabel & " Other Details"
        msFilePrefix = If(sFilePrefix, String.Empty).Trim
        msFieldName = If(sFieldName, String.Empty).Trim
        Try
            Dim oParams As OleDbParameter() = {New OleDbParameter("@clientCode", Globals.oMainWindow.moCurrentMatter.ClientCode)}
            mdtDetails = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("ClientOtherDetailsFetchMainGrid"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        If mdtDetails IsNot Nothing AndAlso mdtDetails.Columns.Contains("FIELDNAME") Then
            For nRow As Integer = 0 To mdtDetails.Rows.Count - 1
                If mdtDetails.Rows(nRow)("FIELDNAME").ToString.Trim = msFieldName Then mnIndex = nRow : Exit For
            Next
        End If
        ' The arrows step through the client's other details, so a form's field has none.
        If nFormID <> 0 OrElse mnIndex < 0 Then
            btnPrevious.Visibility = Visibility.Collapsed
            btnNext.Visibility = Visibility.Collapsed
        End If
        LoadField()
        dcLoad.DoLoaded(Me)
    End Sub

    Private Shared Function TextOf(oRow As DataRow, sColumn As String) As String
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return String.Empty
        Return oRow(sColumn).ToString.Trim
    End Function

    ''' <summary>
    ''' Shows the prompt of msFieldName and its answer: a date field gets a date, any other a text (numbers masked).
    ''' </summary>
    Private Sub LoadField()
        If mnIndex >= 0 Then msUDFCategory = TextOf(mdtDetails.Rows(mnIndex), "UDFCategory")
        tbPrompt.Text = msFieldName
        msType = String.Empty
        txtValue.Text = String.Empty
        dpValue.EditValue = Nothing
        Try
            Dim oParams As OleDbParameter() = {New OleDbParameter("@FILEPREFIX", msFilePrefix),
                                               New OleDbParameter("@FIELDNAME", msFieldName),
                                               New OleDbParameter("@UDFCategory", msUDFCategory)}
            Dim dtField As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchOtherCase"), oParams)
            If dtField IsNot Nothing AndAlso dtField.Rows.Count > 0 Then
                If TextOf(dtField.Rows(0), "Detail") <> "" Then tbPrompt.Text = TextOf(dtField.Rows(0), "Detail")
                msType = TextOf(dtField.Rows(0), "TYPE")
            End If

            Dim oValueParams As OleDbParameter() = {New OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode),
                                                    New OleDbParameter("@FILEPREFIX", msFilePrefix),
                                                    New OleDbParameter("@FIELDNAME", msFieldName),
                                                    New OleDbParameter("@UDFCategory", msUDFCategory)}
            Dim dtValue As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("ClientOtherDetailsFetchEditDialog"), oValueParams)
            If dtValue IsNot Nothing AndAlso dtValue.Rows.Count > 0 Then
                Dim dDate As Date
                Select Case msType
                    Case "Date"
                        If Date.TryParse(TextOf(dtValue.Rows(0), "DATE"), dDate) Then dpValue.EditValue = dDate.Date
                    Case "Numeric"
                        txtValue.Text = TextOf(dtValue.Rows(0), "NUMBER")
                    Case Else
                        txtValue.Text = TextOf(dtValue.Rows(0), "TEXT")
                End Select
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        dpValue.Visibility = If(msType = "Date", Visibility.Visible, Visibility.Collapsed)
        txtValue.Visibility = If(msType = "Date", Visibility.Collapsed, Visibility.Visible)
        txtValue.MaskType = If(msType = "Numeric", DevExpress.Xpf.Editors.MaskType.Numeric, DevExpress.Xpf.Editors.MaskType.None)
    End Sub

    ''' <summary>
    ''' Saves the answer in the slot of its type: text, number (0 when empty) or date (empty when none).
    ''' </summary>
    Private Sub SaveField()
        Dim sText As String = String.Empty
        Dim dNumber As Decimal = 0
        Dim sDate As String = String.Empty
        Select Case msType
            Case "Date"
                If dpValue.EditValue.HasValue Then sDate = dpValue.EditValue.Value.ToShortDateString
            Case "Numeric"
                Decimal.TryParse(txtValue.Text.Trim, dNumber)
            Case Else
                sText = txtValue.Text
        End Select
        Dim oParams As OleDbParameter() = {New OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode),
                                           New OleDbParameter("@FILEPREFIX", msFilePrefix),
                                           New OleDbParameter("@FIELDNAME", msFieldName),
                                           New OleDbParameter("@Text", sText),
                                           New OleDbParameter("@Number", dNumber),
                                           New OleDbParameter("@Date", sDate)}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientUDFAnswerInsertorUpdate"), oParams, True)
    End Sub

    ''' <summary>
    ''' Saves the answer, tells the page, and shows the detail nOffset rows on, where there is one.
    ''' </summary>
    Private Sub StepTo(ByVal nOffset As Integer)
        Try
            SaveField()
        Catch ex As Exception
            Application.LogHandledError(ex)
            Exit Sub
        End Try
        If nOffset > 0 Then RaiseEvent ShowNextDocument() Else RaiseEvent ShowPreviousDocument()
        Dim nIndex As Integer = mnIndex + nOffset
        If nIndex < 0 OrElse nIndex >= mdtDetails.Rows.Count Then Exit Sub
        mnIndex = nIndex
        msFilePrefix = TextOf(mdtDetails.Rows(mnIndex), "FILEPREFIX")
        msFieldName = TextOf(mdtDetails.Rows(mnIndex), "FIELDNAME")
        LoadField()
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Try
            SaveField()
        Catch ex As Exception
            Application.LogHandledError(ex)
            Exit Sub
        End Try
        Cancelled = False
        DialogResult = True
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        DialogResult = False
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        StepTo(1)
    End Sub

    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs) Handles btnPrevious.Click
        StepTo(-1)
    End Sub

End Class
