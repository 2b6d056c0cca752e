Imports System.IO
Imports DevExpress.XtraPrinting
Imports Xunit

''' <summary>
''' "Export the list" of the ledgers, cheques, case diary and the rest: a grid view (Excel) or its print link (PDF, RTF) hands
''' its visible columns and rows to the one export writer of the DevExpress stand-in. The views are WPF, which Mono cannot
''' load, so the writer is tried here with the table a view hands it, on the paper the case diary's link sets.
''' </summary>
Public Class GridExportTests

    Private Shared ReadOnly Captions As New List(Of String) From {"Client", "Amount", "Date"}
    Private Shared ReadOnly Rows As New List(Of Object()) From {
        New Object() {"Renée {Ltd}", 12.5D, New Date(2024, 3, 1)},
        New Object() {"Smith", 3, DBNull.Value}}

    Private Shared Function Export(sFormat As String) As String
        Dim sPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & "." & sFormat)
        TableExport.Write(sPath, sFormat, Captions, Rows, True, System.Drawing.Printing.PaperKind.B4)
        Return sPath
    End Function

    <Fact>
    Public Sub Columns_OfTheSameVisibleIndex_KeepTheirDeclaredOrder()
        ' The order a view hands the writer; the views' columns set no VisibleIndex (-1), and 024's ledgers have 17-30.
        Dim oColumns = Enumerable.Range(0, 20).Select(Function(i) "C" & i.ToString("00")).ToList()
        Assert.Equal(oColumns, TableExport.InVisibleOrder(oColumns, Function(c) -1))
    End Sub

    <Fact>
    Public Sub Xlsx_HoldsTheCaptionsThenTheRows_NumbersAndDatesAsValues()
        Using oDocument = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(Export("xlsx"), False)
            Dim oRows = oDocument.WorkbookPart.WorksheetParts.First().Worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row)().ToList()
            Assert.Equal({"Client", "Amount", "Date"}, oRows(0).Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().Select(Function(c) c.InnerText))
            Dim oCells = oRows(1).Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().ToList()
            Assert.Equal("Renée {Ltd}", oCells(0).InnerText)
            Assert.Equal(12.5, Double.Parse(oCells(1).CellValue.Text, Globalization.CultureInfo.InvariantCulture))
            Assert.Equal(New Date(2024, 3, 1), Date.FromOADate(Double.Parse(oCells(2).CellValue.Text, Globalization.CultureInfo.InvariantCulture)))
            Assert.NotNull(oCells(2).StyleIndex)
            Assert.Equal(3, oRows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Xls_HoldsTheCaptionsThenTheRows_NumbersAndDatesAsValues()
        Using oFile As FileStream = File.OpenRead(Export("xls"))
            Dim oSheet = New NPOI.HSSF.UserModel.HSSFWorkbook(oFile).GetSheetAt(0)
            Assert.Equal("Amount", oSheet.GetRow(0).GetCell(1).StringCellValue)
            Assert.Equal("Renée {Ltd}", oSheet.GetRow(1).GetCell(0).StringCellValue)
            Assert.Equal(12.5, oSheet.GetRow(1).GetCell(1).NumericCellValue)
            Assert.Equal(New Date(2024, 3, 1), oSheet.GetRow(1).GetCell(2).DateCellValue)
            Assert.Equal(3, oSheet.GetRow(2).GetCell(1).NumericCellValue)
        End Using
    End Sub

    <Fact>
    Public Sub Pdf_IsALandscapeB4PageOfTheTable_InTheStandardFont()
        Using oDocument = UglyToad.PdfPig.PdfDocument.Open(Export("pdf"))
            Dim oPage = oDocument.GetPage(1)
            Assert.Equal(1, oDocument.NumberOfPages)
            Assert.True(oPage.Width > oPage.Height)
            Dim sText As String = String.Join(" ", oPage.GetWords().Select(Function(w) w.Text))
            ' The standard font has no accented letters: the accents go, the letters stay.
            Assert.Equal("Client Amount Date Renee {Ltd} 12.5 " & New Date(2024, 3, 1).ToString() & " Smith 3", sText)
        End Using
    End Sub

    <Fact>
    Public Sub Rtf_IsATableWithTheCaptionsRowRepeated_AndItsTextEscaped()
        Dim sRtf As String = File.ReadAllText(Export("rtf"))
        Assert.StartsWith("{\rtf1", sRtf)
        Assert.Contains("\landscape", sRtf)
        Assert.Contains("\trhdr", sRtf)
        Assert.Contains("\b Client\b0\cell", sRtf)
        Assert.Contains(" Ren\u233?e \{Ltd\}\cell", sRtf)
        Assert.Equal(3, sRtf.Split({"\row"}, StringSplitOptions.None).Length - 1)
    End Sub

End Class
