' Shows a supplier's ledger entries in a grid, opens the source transaction behind a row, and
' exports the grid to a file. On load, AfterLoad fills the supplier lookup first, filtered by the
' retired checkbox, and then fills the grid and balance label for the selected supplier. Toggling
' the checkbox calls only Supplier, and changing the supplier calls only LoadGrid. A double-click
' fetches the focused row's batch details and opens a window chosen by the row's TYPE value. Each
' export button passes a numeric code to SaveFile, which uses that one code to pick both the
' dialog filter and the export method.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports KHSkins
Imports System.IO
Imports DevExpress.XtraPrinting
Imports KHNetworkSecurity

Public Class CreditorsLedgerWindow
    Implements IDialog
#Region " IDialog Implementation "
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return Me._Cancelled
        End Get
        Set(value As Boolean)
            Me._Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' Supplier must run first so the lookup has rows before LoadGrid reads its selection. With
    ''' nothing selected, LoadGrid sends an empty supplier and leaves the balance label unchanged.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        Supplier()
        LoadGrid()
    End Sub
#End Region

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Kill our timers before closing.
    ''' </summary>
    ''' <param name="sender">Sender object.</param>
    ''' <param name="e">Event arguments.</param>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' Both the Checked and Unchecked handlers requery, so the supplier list follows the checkbox
    ''' in either direction.
    ''' </summary>
    Private Sub Chk_Retired_Checked(sender As Object, e As RoutedEventArgs) Handles Chk_Retired.Checked
        Supplier()
    End Sub

    Private Sub Chk_Retired_Unchecked(sender As Object, e As RoutedEventArgs) Handles Chk_Retired.Unchecked
        Supplier()
    End Sub

    Private Sub lkSupplier_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkSupplier.SelectedIndexChanged
        LoadGrid()
    End Sub

    Private Sub gvCreditors_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles gvCreditors.MouseDoubleClick
        OpenLedgerForm()
    End Sub

    Private Sub CreditorsLedger_KeyDown(sender As Object, e As Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub

    Private Sub btnLedger_Click(sender As Object, e As RoutedEventArgs) Handles btnLedger.Click
        ' A null or empty lookup value is turned into "", so the ledger dialog always gets a
        ' string.
        Dim frm As ThirdPartyLedgerDialog = New ThirdPartyLedgerDialog(If(String.IsNullOrEmpty(lkSupplier.EditValue), "", lkSupplier.EditValue))
        frm.Owner = Window.GetWindow(Me)
        frm.ShowDialog()
    End Sub

    Private Sub bExportPDF_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportPDF.Click
        ' Every export handler exits when the grid shows no rows. The codes 0 for PDF, 1 for text,
        ' 2 for RTF and 3 for Excel must match the Select Case branches in SaveFile.
        If gvCreditors.VisibleRowCount = 0 Then Exit Sub
        Dim FileType As Integer = 0
        SaveFile(FileType)
    End Sub
    Private Sub bExportExcel_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportExcel.Click
        If gvCreditors.VisibleRowCount = 0 Then Exit Sub
        Dim FileType As Integer = 3
        SaveFile(FileType)
    End Sub
    Private Sub bExportTxt_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportTxt.Click
        If gvCreditors.VisibleRowCount = 0 Then Exit Sub
        Dim FileType As Integer = 1
        SaveFile(FileType)
    End Sub
    Private Sub bExportRTF_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportRTF.Click
        If gvCreditors.VisibleRowCount = 0 Then Exit Sub
        Dim FileType As Integer = 2
        SaveFile(FileType)
    End Sub
    Private Sub LoadGrid()
        Try
            Dim [ParamArray](0) As OleDb.OleDbParameter

            ' The array has one slot, index 0. An unselected supplier is sent as "" rather than a
            ' null value.
            [ParamArray](0) = New OleDb.OleDbParameter("@Supplier", If(String.IsNullOrEmpty(lkSupplier.EditValue), "", lkSupplier.EditValue))

            ' The SQL text comes from the resource key "FetchSupplierLedger", and only the first
            ' table of the result is bound to the grid.
            Dim ds As DataSet = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchSupplierLedger"), [ParamArray], True)

            gvCreditors.ItemsSource = ds.Tables(0)

            ' The balance comes from the TPBAL column of the first selected lookup row. When
            ' nothing is selected, the label keeps its earlier text.
            If lkSupplier.SelectedItems.Count > 0 Then
                lblThirdPartyBal.Text = lkSupplier.SelectedItems(0)("TPBAL")
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so the grid keeps whatever source it had before.
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub Supplier()
        Try
            Dim [ParamArray](0) As OleDb.OleDbParameter

            ' GetValueOrDefault turns an indeterminate (Nothing) checkbox into False, so that
            ' state sends "N" just like unchecked.
            [ParamArray](0) = New OleDb.OleDbParameter("@Option", If(Chk_Retired.IsChecked.GetValueOrDefault, "Y", "N"))

            Dim dt As DataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchSupplier"), [ParamArray])

            lkSupplier.ItemsSource = dt

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing when the query fails. OpenLedgerForm tests for this before it opens any
    ''' window.
    ''' </summary>
    Public Function GetBatchDetails(Optional iBatchNo As Integer = 0) As DataSet
        Try
            Dim ParArray(0) As OleDb.OleDbParameter
            ParArray(0) = New OleDb.OleDbParameter("@BatchNo", iBatchNo)
            Return moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetBatchDetails"), ParArray, True)

        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function
    Private Sub OpenLedgerForm()
        Try
            If gvCreditors.VisibleRowCount = 0 Then Exit Sub
            Dim dr As DataRowView = gvCreditors.GetFocusedRow
            Dim dsBatchDetails As New DataSet
            ' BATCHNO is passed as a string to an Integer parameter and depends on implicit
            ' conversion. A non-numeric value throws here and is logged by the Catch below.
            dsBatchDetails = GetBatchDetails(dr("BATCHNO").ToString())
            If Not dsBatchDetails Is Nothing Then
                Select Case dr("TYPE").ToString()
                    Case "R"
                        Dim frm As New LedgerLodgementWindow(dsBatchDetails)
                        frm.Owner = Window.GetWindow(Me)
                        frm.ShowDialog()
                    Case "P"
                        Dim frm As New ChequePaymentWindow(dsBatchDetails)
                        frm.Owner = Window.GetWindow(Me)
                        frm.ShowDialog()
                    Case "I"
                        Dim frm As New InvoiceCreditNoteDialog2(dsBatchDetails)
                        frm.Owner = Window.GetWindow(Me)
                        frm.ShowDialog()
                    Case "B"
                        Dim frm As New BankDetailWindow(dsBatchDetails)
                        frm.Owner = Window.GetWindow(Me)
                        frm.ShowDialog()
                    Case "J"
                        Dim frm As New LedgerJournalsDialog(dsBatchDetails)
                        frm.Owner = Window.GetWindow(Me)
                        frm.ShowDialog()
                    Case "T"
                        Dim frm As New BankTransferWindow2(dsBatchDetails)
                        frm.Owner = Window.GetWindow(Me)
                        frm.ShowDialog()
                    Case Else
                        Dim btns As New List(Of String)
                        btns.Add("Close")
                        ShowMessage(Window.GetWindow(Me), "Narrative: " & dr("NARR").ToString(), ResCode.GetResourceString("CommentsHeader"), MessageDialog.IconType.Information, btns, Nothing, 1)
                End Select

            End If
            dr = Nothing
            dsBatchDetails = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Public Sub SaveFile(FileType As Integer)
        Try
            Dim dlg As New Forms.SaveFileDialog()

            ' For the Excel filter, which has two entries, index 2 preselects the .xlsx entry.
            dlg.FilterIndex = 2
            dlg.RestoreDirectory = True
            Select Case FileType
                Case 0
                    dlg.Filter = "PDF Files|*.pdf"
                Case 1
                    dlg.Filter = "TEXT Files|*.txt"
                Case 2
                    dlg.Filter = "RTF Files|*.rtf"
                Case 3
                    dlg.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select

            If dlg.ShowDialog(New Win32Wrapper(System.Windows.Window.GetWindow(Me))) = Forms.DialogResult.OK Then
                ' Best fit is switched on only while exporting. It is switched off again after a
                ' successful export and also in the Catch, so a failure does not leave it on.
                gvCreditorsView.AllowBestFit = True
                Dim strFileName As String = ""

                strFileName = dlg.FileName

                Select Case FileType
                    Case 0
                        Dim ps As New DocumentPreview

                        ' The link wraps the grid view for printing. Landscape B4 with
                        ' AutoFitToPagesWidth set to 1 scales the columns to fit one page width
                        ' before the document is built and exported.
                        Dim compositeLink = New PrintableControlLink(gvCreditorsView)

                        compositeLink.Landscape = True
                        compositeLink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        compositeLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        compositeLink.CreateDocument()
                        compositeLink.ExportToPdf(strFileName)
                    Case 1


                        ' Text export is written straight from the view, without building a print
                        ' document.
                        gvCreditorsView.ExportToText(strFileName)
                    Case 2
                        ' RTF uses the same landscape B4, one-page-wide layout as PDF and differs
                        ' only in the final export call.
                        Dim ps As New DocumentPreview
                        Dim compositeLink = New PrintableControlLink(gvCreditorsView)

                        compositeLink.Landscape = True
                        compositeLink.PaperKind = System.Drawing.Printing.PaperKind.B4
                        compositeLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        compositeLink.CreateDocument()
                        compositeLink.ExportToRtf(strFileName)
                    Case 3
                        ' Only the text after the last dot is compared, and the test ignores
                        ' case. Only "xls" takes the XLS path; every other name is written as
                        ' XLSX.
                        Dim sFileType As String() = strFileName.Split(".")
                        If sFileType(sFileType.Length - 1).ToLower = "xls" Then
                            gvCreditorsView.ExportToXls(strFileName)
                        Else
                            ' The XLSX options write a single file, export cell values rather than
                            ' their display text, and keep the grid lines.
                            Dim oTableView = TryCast(gvCreditors.View, TableView)
                            oTableView.ExportToXlsx(strFileName, New XlsxExportOptions() With {
                                         .ExportMode = XlsxExportMode.SingleFile,
                                         .TextExportMode = TextExportMode.Value,
                                         .ShowGridLines = True
                            })
                        End If
                End Select
                ' Once the file exists, it is opened with whichever program the system associates
                ' with its extension.
                If NetworkSecurity.FileExists(strFileName.Trim) Then Process.Start(strFileName)
                gvCreditorsView.AllowBestFit = False
            End If
        Catch
            ' Any exception from the dialog or the export ends here. The exception is not logged;
            ' the user sees the "FileCannotCreate" message instead.
            gvCreditorsView.AllowBestFit = False
            Dim btns As New List(Of String)
            btns.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("FileCannotCreate"), ResCode.GetResourceString("CaseDiary", Globals.CaseLabel), MessageDialog.IconType.Question, btns, Nothing, 1)
        End Try

    End Sub
End Class
