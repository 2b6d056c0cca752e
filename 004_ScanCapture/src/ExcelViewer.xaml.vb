' Shows a spreadsheet file by loading the given path into scExcelViewer.
Imports DevExpress.Xpf.Spreadsheet

Partial Class ExcelViewer


  Sub New(ByVal fileName As String)
    InitializeComponent()
    scExcelViewer.LoadDocument(fileName)
  End Sub 'New
End Class 'ExcelViewer
