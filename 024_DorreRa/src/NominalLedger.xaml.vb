' Shows a nominal ledger browser. A lookup filled from the "FetchNominal" query selects an entry,
' and the grid is refilled from "FetchNominalLedger" whenever that selection changes. AfterLoad
' fills the lookup before the grid because the grid query reads the lookup's current value.
' Double-clicking a row loads that row's batch and opens a detail window chosen by the batch type,
' or shows the row's narrative when no window fits. The export buttons pass a format code to
' SaveFile, which writes the grid to a file and then opens it.
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins.KHSkin
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors

Public Class NominalLedgerDialog
    Implements IDialog

    Private prop_Cancelled As Boolean
    ''' <summary>
    ''' A plain stored flag for the IDialog contract; nothing in this class sets it.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return prop_Cancelled
        End Get
        Set(value As Boolean)
            prop_Cancelled = value
        End Set
    End Property
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' Nominal must run first: LoadGrid passes lkNominal.EditValue as its query parameter, so the
    ''' lookup needs its items before the grid is filled.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        Nominal()
        LoadGrid()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Escape closes the window, which raises Closing and so reaches Window_Closing.
    ''' </summary>
    Private Sub NominalLedger_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

#Region "Loads des données "
    ''' <summary>
    ''' Each change of the selected entry re-runs the ledger query with the new value.
    ''' </summary>
    Private Sub lkNominal_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles lkNominal.SelectedIndexChanged
        LoadGrid()
    End Sub

    Private Sub gvNominal_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gvNominal.MouseDoubleClick
        OpenLedgerForm()
    End Sub

    ''' <summary>
    ''' SaveFile format codes are 0 for PDF, 1 for text, 2 for RTF and 3 for Excel. Every export
    ''' button does nothing while the grid shows no rows.
    ''' </summary>
    Private Sub bExportPDF_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportPDF.Click
        If gvNominal.VisibleRowCount = 0 Then Exit Sub
        Dim i As Integer = 0
        SaveFile(FileType:=i)
    End Sub

    Private Sub bExportExcel_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportExcel.Click
        If gvNominal.VisibleRowCount = 0 Then Exit Sub
        SaveFile(FileType:=3)
    End Sub

    Private Sub bExportTxt_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportTxt.Click
        If gvNominal.VisibleRowCount = 0 Then Exit Sub
        SaveFile(FileType:=1)
    End Sub

    Private Sub bExportRTF_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportRTF.Click
        If gvNominal.VisibleRowCount = 0 Then Exit Sub
        SaveFile(FileType:=2)
    End Sub



    Private Sub LoadGrid()
        Try


            Dim loParam(0) As OleDb.OleDbParameter
            ' A null or empty lookup value is sent as "" so the parameter always carries a string.
            loParam(0) = New OleDb.OleDbParameter("@Supplier", If(String.IsNullOrEmpty(lkNominal.EditValue), "", lkNominal.EditValue))

            ' If the query throws, ItemsSource is not reassigned and the grid keeps its previous
            ' rows.
            Dim ds As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchNominalLedger"), loParam)
            gvNominal.ItemsSource = ds
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub


    Private Sub Nominal()

        Try
            ' On failure the lookup keeps its old items, and LoadGrid still runs afterwards.
            Dim oRes As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchNominal"))
            lkNominal.ItemsSource = oRes

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

#End Region


#Region "Open Listing Form"


    ''' <summary>
    ''' Returns the batch rows for iBatchNo, or Nothing if the query throws. The error is logged,
    ''' not raised.
    ''' </summary>
    Public Function GetBatchDetails(Optional ByVal iBatchNo As Integer = 0) As DataSet

        Try

            Dim oParams(0) As OleDb.OleDbParameter
            oParams(0) = New OleDb.OleDbParameter("@BatchNo", iBatchNo)


            GetBatchDetails = DBCode.moKHD.FillDataSetWithoutTransaction(GetSQLStatement("GetBatchDetails"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ouvre une fiche de carnet comptable 
    ''' </summary>
    Private Sub OpenLedgerForm()

        Try
            ' With no rows there is no focused row to read, so the method stops here.
            If gvNominal.VisibleRowCount = 0 Then Exit Sub
            Dim oRow As DataRowView = gvNominal.GetFocusedRow()
            Dim ds As New DataSet
            ' BATCHNO is read as text and converted with CInt. A value that is not a whole number
            ' throws, and the catch below logs it.
            ds = GetBatchDetails(CInt(oRow.Item("BATCHNO").ToString()))

            ' Nothing means GetBatchDetails failed and logged the error, so no window or message
            ' appears.
            If Not ds Is Nothing Then
                ' A batch with no rows has no TYPE to dispatch on, so the row's NARR text is shown
                ' instead.
                If ds.Tables(0).Rows.Count = 0 Then
                    Dim lButList As New List(Of String)
                    lButList.Add("Close")
                    ShowMessage(Window.GetWindow(Me), "Narrative: " & oRow.Item("NARR").ToString(),
                            GetResourceString("CommentsHeader"),
                            MessageDialog.IconType.Information, lButList, Nothing, 1)
                    Exit Sub
                End If
                ' Only the TYPE of the first row in the first table chooses the window. Each
                ' window receives the whole DataSet and opens modally, owned by this dialog. For
                ' example, TYPE "P" opens ChequePaymentWindow.
                Select Case ds.Tables(0).Rows(0).Item("TYPE")
                    Case "R"
                        Dim oForm As New LedgerLodgementWindow(ds)
                        oForm.Owner = Window.GetWindow(Me)
                        oForm.ShowDialog()
                    Case "P"
                        Dim oForm As New ChequePaymentWindow(ds)
                        oForm.Owner = Window.GetWindow(Me)
                        oForm.ShowDialog()
                    Case "I"
                        Dim oForm As New InvoiceCreditNoteDialog2(ds)
                        oForm.Owner = Window.GetWindow(Me)
                        oForm.ShowDialog()
                    Case "B"
                        Dim oForm As New BankDetailWindow(ds)
                        oForm.Owner = Window.GetWindow(Me)
                        oForm.ShowDialog()
                    Case "J"
                        Dim oForm As New LedgerJournalsDialog(ds)
                        oForm.Owner = Window.GetWindow(Me)
                        oForm.ShowDialog()
                    Case "T"
                        Dim oForm As New BankTransferWindow2(ds)
                        oForm.Owner = Window.GetWindow(Me)
                        oForm.ShowDialog()

                    ' Any other TYPE gets the same narrative message as an empty batch.
                    Case Else
                        Dim lButList As New List(Of String)
                        lButList.Add("Close")
                        ShowMessage(Window.GetWindow(Me), "Narrative: " & oRow.Item("NARR").ToString(),
                           GetResourceString("CommentsHeader"),
                           MessageDialog.IconType.Information, lButList, Nothing, 1)

                End Select
            End If

            oRow = Nothing
            ds = Nothing


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


    End Sub

#End Region

    ''' <summary>
    ''' FileType chooses both the dialog filter and the export path. A code other than 0 to 3 sets
    ''' no filter and exports nothing, but the file-exists check and best-fit reset still run.
    ''' </summary>
    Public Sub SaveFile(ByVal FileType As Integer)
        Try
            Dim oNewFile As New System.Windows.Forms.SaveFileDialog()
            oNewFile.FilterIndex = 2
            oNewFile.RestoreDirectory = True
            Dim sSaveFileName As String
            Select Case FileType
                Case 0
                    oNewFile.Filter = "PDF Files|*.pdf"
                Case 1
                    oNewFile.Filter = "TEXT Files|*.txt"
                Case 2
                    oNewFile.Filter = "RTF Files|*.rtf"
                Case 3
                    oNewFile.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select
            ' If the user cancels, nothing is exported and best fit stays as it was.
            If oNewFile.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Forms.DialogResult.OK Then

                ' Best fit is switched on only while exporting and switched off again afterwards.
                gvNominalView.AllowBestFit = True
                sSaveFileName = ""
                sSaveFileName = oNewFile.FileName
                Select Case FileType
                    Case 0

                        Dim oViewer As New DevExpress.Xpf.Printing.DocumentPreview
                        ' Landscape B4 with AutoFitToPagesWidth = 1 makes the grid fit one page
                        ' width. These settings are applied before CreateDocument builds the pages
                        ' that ExportToPdf writes.
                        Dim link As New DevExpress.Xpf.Printing.PrintableControlLink(gvNominalView)
                        link.Landscape = True
                        link.PaperKind = System.Drawing.Printing.PaperKind.B4
                        link.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        link.CreateDocument()
                        link.ExportToPdf(sSaveFileName)

                    Case 1
                        gvNominalView.ExportToText(sSaveFileName)
                    Case 2

                        Dim oViewer As New DevExpress.Xpf.Printing.DocumentPreview
                        ' Uses the same page setup as the PDF path so that both documents lay out
                        ' alike.
                        Dim link As New DevExpress.Xpf.Printing.PrintableControlLink(gvNominalView)
                        link.Landscape = True
                        link.PaperKind = System.Drawing.Printing.PaperKind.B4
                        link.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        link.CreateDocument()
                        link.ExportToRtf(sSaveFileName)

                    Case 3  'Excel
                        ' The extension is the text after the last dot, and the comparison
                        ' ignores case. For example, "ledger.xls" or "ledger.XLS" takes the XLS
                        ' path, while a name with no dot takes the XLSX path.
                        Dim aFileName() As String = sSaveFileName.Split(".")
                        If aFileName(aFileName.Length - 1).ToLower = "xls" Then
                            gvNominalView.ExportToXls(sSaveFileName)
                        Else

                            ' The .xlsx path uses the grid's TableView and exports cell values
                            ' rather than display text, as one file with grid lines.
                            Dim gv As TableView = TryCast(Me.gvNominal.View, TableView)

                            gv.ExportToXlsx(sSaveFileName, New DevExpress.XtraPrinting.XlsxExportOptions() With {.ExportMode = DevExpress.XtraPrinting.XlsxExportMode.SingleFile, .TextExportMode = DevExpress.XtraPrinting.TextExportMode.Value, .ShowGridLines = True})
                        End If
                    Case Else

                End Select
                Dim aPath() As String = sSaveFileName.Split("\")

                ' The saved file is opened with its associated program only when the existence
                ' check finds it.
                If KHNetworkSecurity.NetworkSecurity.FileExists(sSaveFileName.Trim) Then
                    Process.Start(sSaveFileName)
                End If


                gvNominalView.AllowBestFit = False
            End If

        Catch ex As Exception
            ' Best fit is turned off here as well, so a failed export does not leave it on. The
            ' user then sees a cannot-create message.
            gvNominalView.AllowBestFit = False
            Dim lButList3 As New List(Of String)
            lButList3.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("FileCannotCreate"), GetResourceString("CaseDiary", Globals.CaseLabel),
                    MessageDialog.IconType.Question, lButList3, Nothing, 1)
        End Try
    End Sub

End Class
