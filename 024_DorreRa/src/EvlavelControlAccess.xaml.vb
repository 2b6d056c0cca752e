' A window lists handlers in a grid with one checkbox column per access entry, saves each checkbox
' change to the database at once, and exports the grid to PDF, text, RTF or Excel. AfterLoad
' builds the columns from the first list item and then binds the list. The grid asks
' CustomUnboundColumnData for each cell, which shows the inverse of the item's boolean member
' named by the column header. CellValueChanging writes that inverse back to the item and to the
' database. The export buttons pass a type code to SaveFile, which asks for a file name, exports,
' and opens the file.
Imports System.Windows
Imports System.Windows.Controls
Imports KHSkins.KHSkin
Imports KHNetworkSecurity.NetworkSecurity

Public Class EvlavelControlAccessDialog
  Inherits System.Windows.Window
  Implements IDialog


  ''' <summary>
  ''' Passed as the owner window to Globals.ShowMessage when an export fails.
  ''' </summary>
  Private WithEvents m_oME As Window
  Private _Cancelled As Boolean
  Public Sub AfterLoad() Implements IDialog.AfterLoad
    ' If the list is empty, no columns are built, but the empty list is still bound below.
    Dim khcols = EvlavelControlAccessItem.ListHandlerControlAccessList()
    If khcols.Count > 0 Then
      ' Column headers come only from the first item, so every item is read through those same
      ' headers.
      Dim item = khcols.Item(0)
      Dim numCols = item.ColumnCount
      For colCount = 0 To numCols - 1
        Dim col As DevExpress.Xpf.Grid.GridColumn = New DevExpress.Xpf.Grid.GridColumn()
        col.UnboundType = DevExpress.Data.UnboundColumnType.Boolean
        ' The header text is the key that GetBooleanMember and SetBooleanMember use, so it must
        ' match the item's member names.
        col.Header = item(colCount)
        Dim oFont As System.Drawing.Font = Nothing
        Dim oFontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
        oFont = New System.Drawing.Font(KHSkins.KHSkin.FontFamily, KHSkins.KHSkin.DefaultFontSize, oFontStyle)
        Dim textSize = System.Windows.Forms.TextRenderer.MeasureText(CType(col.Header, String), oFont)
        oFont.Dispose()
        ' The header is measured in the skin's regular font and given 50 extra pixels; a header
        ' that measures 80 pixels gives a column 130 pixels wide.
        col.Width = textSize.Width + 50
        col.Name = "COL" + colCount.ToString
        ' "COL0", "COL1" and so on are not item properties, so the grid gets these cells from
        ' CustomUnboundColumnData.
        col.FieldName = "COL" + colCount.ToString
        col.AllowFocus = True
        col.ImmediateUpdateAutoFilter = True
        Dim editSettings3 As DevExpress.Xpf.Editors.Settings.CheckEditSettings = New DevExpress.Xpf.Editors.Settings.CheckEditSettings()
        col.EditSettings = editSettings3
        Me.gKHControlAccess.Columns.Add(col)
      Next
      item = Nothing

    End If
    ' Bound after the columns exist, so the grid creates its rows with every unbound column in
    ' place.
    gKHControlAccess.ItemsSource = khcols

  End Sub


  Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Get
      Return _Cancelled
    End Get
    Set(ByVal value As Boolean)
      _Cancelled = value
    End Set
  End Property

  Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    Cancelled = False
    Me.Close()
  End Sub

  Public Sub HandleCancel() Implements IDialog.HandleCancel

    Cancelled = True
    Me.Close()

  End Sub


  Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

  End Sub

  Public Sub SaveWindowState() Implements IDialog.SaveWindowState

  End Sub

  Private Sub gKHControlAccess_CustomUnboundColumnData(sender As Object, e As DevExpress.Xpf.Grid.GridColumnDataEventArgs) Handles gKHControlAccess.CustomUnboundColumnData

    ' If the source is not this list type, the handler leaves the cell value unset.
    Dim khc = TryCast(gKHControlAccess.ItemsSource, List(Of EvlavelControlAccessItem))
    If khc IsNot Nothing Then
      Dim item As EvlavelControlAccessItem = Nothing
      Try
        ' A row index outside the list is caught, and the cell keeps no value.
        item = khc(e.ListSourceRowIndex)
      Catch
      End Try
      If item IsNot Nothing Then
        ' The checkbox is the inverse of the stored flag: a member that is True shows unchecked.
        e.Value = Not item.GetBooleanMember(CStr(e.Column.Header))
      End If
    End If
  End Sub

  Private Sub gKHControlAccessView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles gKHControlAccessView.CellValueChanged

  End Sub

  Private Sub gKHControlAccessView_CellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles gKHControlAccessView.CellValueChanging

    ' e.Value holds the new checkbox state, so the member gets its inverse, matching the display
    ' rule in CustomUnboundColumnData.
    Dim item = TryCast(e.Row, EvlavelControlAccessItem)
    item.SetBooleanMember(CType(e.Column.Header, String), CBool(Not e.Value))
    Dim iAllHandlers As Integer
    If item.AllHandlers Then
      iAllHandlers = 1
    Else
      iAllHandlers = 0
    End If
    Dim iValue As Integer
    ' Checked gives 0 and unchecked gives 1, the same as the inverted member; ticking a box stores
    ' False and sends "0".
    If CType(e.Value, Boolean) Then
      iValue = 0
    Else
      iValue = 1
    End If
    ' Every change is written at once as string arguments: handler, all-handlers flag (1 or 0),
    ' column header and value.
    DBCode.ExecuteNonQueryStayConnected("UpdateKHHandlerGroupMembership", item.Handler, CStr(iAllHandlers), CStr(e.Column.Header), CStr(iValue))
  End Sub

  Private Sub gKHControlAccess_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles gKHControlAccess.MouseDown

    ' Export is enabled only if rows are selected when the mouse button goes down on the grid.
    If Me.gKHControlAccess.SelectedItems.Count > 0 Then
      Me.bExport.IsEnabled = True
    Else
      Me.bExport.IsEnabled = False
    End If

  End Sub

  Private Sub bExportPDF_ItemClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles bExportPDF.Click
    ' Each export button does nothing when the grid shows no rows.
    If Me.gKHControlAccess.VisibleRowCount = 0 Then Return
    SaveFile(0)

  End Sub

  Private Sub bExportExcel_ItemClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles bExportExcel.Click
    If Me.gKHControlAccess.VisibleRowCount = 0 Then Return
    SaveFile(3)
  End Sub

  Private Sub bExportTxt_ItemClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles bExportTxt.Click
    If Me.gKHControlAccess.VisibleRowCount = 0 Then Return
    SaveFile(1)


  End Sub

  Private Sub bExportRTF_ItemClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles bExportRTF.Click
    If Me.gKHControlAccess.VisibleRowCount = 0 Then Return
    SaveFile(2)

  End Sub

  ''' <summary>
  ''' FileType codes: 0 PDF, 1 text, 2 RTF, 3 Excel, as set by the export buttons.
  ''' </summary>
  Public Sub SaveFile(FileType As Integer)

    Try
      Using saveDg As New System.Windows.Forms.SaveFileDialog()
      ' FilterIndex is 1-based, so for Excel the dialog starts on the second filter, *.xlsx.
      saveDg.FilterIndex = 2
      saveDg.RestoreDirectory = True

      Select Case FileType
        Case 0 'PDF
          saveDg.Filter = "PDF Files|*.pdf"
        Case 1 'TEXT
          saveDg.Filter = "TEXT Files|*.txt"
        Case 2 'RTF
          saveDg.Filter = "RTF Files|*.rtf"
        Case 3 'EXCEL
          saveDg.Filter = "Excel File|*.xls|Excel File|*.xlsx"
      End Select

      Dim dialogThemeWindow = System.Windows.Window.GetWindow(Me)
      ' Only OK goes on to export; a cancelled dialog leaves the grid as it was.
      If saveDg.ShowDialog(New Win32Wrapper(dialogThemeWindow)) = System.Windows.Forms.DialogResult.OK Then

        'Configure the appearance of the GridControl display area to avoid variations in its layout
        Me.gKHControlAccessView.AllowBestFit = True

        Dim fileName As String = ""
        fileName = saveDg.FileName
        Select Case FileType
          Case 0 'PDF
            ' PDF, RTF and both Excel formats are exported through a print link set to landscape
            ' B4 and fitted to one page width; text goes straight from the view.
            Dim printableControlLink = New DevExpress.Xpf.Printing.PrintableControlLink(Me.gKHControlAccessView)
            printableControlLink.Landscape = True
            printableControlLink.PaperKind = System.Drawing.Printing.PaperKind.B4
            printableControlLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
            printableControlLink.CreateDocument()
            printableControlLink.ExportToPdf(fileName)
          Case 1 'TEXT
            Me.gKHControlAccessView.ExportToText(fileName)
          Case 2 'RTF
            Dim printableControlLink = New DevExpress.Xpf.Printing.PrintableControlLink(Me.gKHControlAccessView)
            printableControlLink.Landscape = True
            printableControlLink.PaperKind = System.Drawing.Printing.PaperKind.B4
            printableControlLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
            printableControlLink.CreateDocument()
            printableControlLink.ExportToRtf(fileName)
          Case 3 'EXCEL
            ' The text after the last dot must be "xls" in any letter case. For example,
            ' "access.xls" or "access.XLS" gives xls, while no extension gives xlsx.
            Dim ext = fileName.Split(New Char() {"."c})
            If String.Equals(ext(ext.Length - 1), "xls", StringComparison.OrdinalIgnoreCase) Then
              Dim printableControlLink = New DevExpress.Xpf.Printing.PrintableControlLink(Me.gKHControlAccessView)
              printableControlLink.Landscape = True
              printableControlLink.PaperKind = System.Drawing.Printing.PaperKind.B4
              printableControlLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
              printableControlLink.CreateDocument()
              printableControlLink.ExportToXls(fileName)
            Else
              Dim printableControlLink = New DevExpress.Xpf.Printing.PrintableControlLink(Me.gKHControlAccessView)
              printableControlLink.Landscape = True
              printableControlLink.PaperKind = System.Drawing.Printing.PaperKind.B4
              printableControlLink.PrintingSystem.Document.AutoFitToPagesWidth = 1
              printableControlLink.CreateDocument()
              printableControlLink.ExportToXlsx(fileName)
            End If

        End Select

        Dim fileNameOnly = fileName.Split("\"c)
        ' The exported file is opened with the program set for its type, but only if it exists.
        If FileExists(fileName.Trim) Then
          System.Diagnostics.Process.Start(fileName)
        End If

        ' Best fit is turned off again here and in the catch block, so it stays on only while the
        ' export runs.
        Me.gKHControlAccessView.AllowBestFit = False

      End If
      End Using
    Catch ex As Exception
      Me.gKHControlAccessView.AllowBestFit = False
      Dim btns As New List(Of String)
      btns.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
      ' Any exception from the dialog, the export or the file launch shows the "FileCannotCreate"
      ' message with a single OK button.
      Globals.ShowMessage(Me.m_oME, ResCode.GetResourceString("FileCannotCreate"), "Reserve Ledger", MessageDialog.IconType.Critical, btns, Nothing, 1)
      btns = Nothing
    End Try


  End Sub


End Class
