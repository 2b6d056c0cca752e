' Builds a conflict-of-interest search for the current matter and shows its results. The user
' enters rows of terms: terms within a row are joined by AND, and the rows are joined by OR.
' btnSearch_Click turns that grid into an XML document, sends it to the ConflictSearch stored
' procedure, binds the first returned table and keeps the XML in moSearchXML. SaveReport and
' SavePDF each write the template bytes from moReport to a temp .docx and fill its header and body
' parts from moSearchXML and the bound table. Both then try a PDF conversion: SaveReport files the
' result against a new diary action, while SavePDF lets the user save a copy. moReport is set only
' in AfterLoad and moSearchXML only by a search, so both saves rely on those having run first.
Imports System.Windows, System.Windows.Controls, System.Windows.Media
Imports KHSkins

Public Class ConflictSearchWindow
    Implements IDialog

    ''' <summary>
    ''' Template .docx bytes, set only in AfterLoad. Each save writes them out unchanged as the
    ''' starting file, then replaces its header and body entries.
    ''' </summary>
    Private moReport As Byte()
    ''' <summary>
    ''' Set by btnSearch_Click once a search gets past the no-criteria and database-error exits. The
    ''' save methods read its search/or/and nodes to print the query, so they reflect the last such
    ''' search rather than the current grid contents.
    ''' </summary>
    Private moSearchXML As Xml.XmlDocument
    ''' <summary>
    ''' A separate CurrentMatter loaded in New from the main window's matter code. Its code and
    ''' description label this window, go to the search and report header, and decide the matter
    ''' SaveReport switches the main window to.
    ''' </summary>
    Private moCurrentMatter As CurrentMatter

    ''' <summary>
    ''' Set only by HandleAccepted and HandleCancel just before they close the window. The close
    ''' paths in btnCancel_Click, SaveReport and SavePDF leave it as it is.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub AfterLoad() _
    Implements IDialog.AfterLoad

        ' Read once here. Both save methods depend on this having run, since they write moReport
        ' to disk before patching it.
        moReport = Globals.GetEmbeddedResourceBytes("Conflict of Interest Report.docx")

    End Sub

    Public Sub HandleAccepted() _
    Implements IDialog.HandleAccepted

        Cancelled = False
        Me.Close()

    End Sub

    Public Sub HandleCancel() _
    Implements IDialog.HandleCancel

        Cancelled = True
        Me.Close()

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) _
    Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() _
    Implements IDialog.SaveWindowState

    End Sub

    Public Sub New()

        InitializeComponent()

        ' A new object is loaded rather than keeping the main window's instance, so SaveReport can
        ' later compare the two matter codes and switch the main window to this one.
        Me.moCurrentMatter = New CurrentMatter()
        Me.moCurrentMatter.GetMatter(Globals.oMainWindow.moCurrentMatter.MatterCode)

        Me.rCaseCode.Text = Me.moCurrentMatter.MatterCode
        Me.rCaseDescription.Text = Me.moCurrentMatter.MatterDescription

        ' Only the selection panel starts visible. btnSearch_Click swaps to the results panel and
        ' shows the go-back, save and PDF controls, and GoBack reverses that.
        Me.gSave.Visibility = Visibility.Hidden
        Me.gOutputToPDF.Visibility = Visibility.Hidden
        Me.gGoBack.Visibility = Visibility.Hidden
        Me.gResult.Visibility = Visibility.Hidden

        Me.gSelection.Visibility = Visibility.Visible

        Me.dcLoad.DoLoaded(Me)

    End Sub

    ''' <summary>
    ''' Adds one more AND term to the row grid holding the clicked button. Each term after the first
    ''' takes two auto-width columns, an AND label then a text box, and the button always moves to
    ''' the last column. Example: a row with a box in column 0 and the button in column 1 grows to 4
    ''' columns, with AND in 1, the new box in 2 and the button in 3.
    ''' </summary>
    Private Sub AddCriterionToRow(sender As Object, e As Windows.RoutedEventArgs)

        Dim oButton As Button, oGrid As Grid, oColDef As ColumnDefinition

        oButton = TryCast(sender, Button)

        ' The sender must be a Button whose parent is a Grid; anything else makes the handler do
        ' nothing.
        If oButton IsNot Nothing Then

            oGrid = TryCast(oButton.Parent, Grid)

            If oGrid IsNot Nothing Then

                ' Check this row has no empty box already
                For Each oChild In oGrid.Children

                    ' Any blank or whitespace-only box in the row stops the add, so the user must
                    ' fill the open box before another appears.
                    If TypeOf (oChild) Is TextBox Then

                        If DirectCast(oChild, TextBox).Text.Trim = String.Empty Then Exit Sub

                    End If

                Next

                ' Every box in the row is filled, add two more columns
                oColDef = New ColumnDefinition()
                oColDef.Width = GridLength.Auto
                oGrid.ColumnDefinitions.Add(oColDef)

                oColDef = New ColumnDefinition()
                oColDef.Width = GridLength.Auto
                oGrid.ColumnDefinitions.Add(oColDef)

                ' Count - 1 is the second of the two columns just added. The button leaves its old
                ' column free for the AND label.
                oButton.SetValue(Grid.ColumnProperty, oGrid.ColumnDefinitions.Count - 1)

                ' Create and add an AND text block
                Dim oAppSkin As AppSkin = Nothing

                ' Each failure in the skin lookup (no application, no resource, wrong type or an
                ' exception) leaves oAppSkin as Nothing, and the box width falls back to 200.
                If Application.Current IsNot Nothing Then
                    If Application.Current.Resources IsNot Nothing Then
                        If Application.Current.Resources.Contains("MyAppSkin") Then
                            Try
                                oAppSkin = TryCast(Application.Current.Resources("MyAppSkin"), AppSkin)
                            Catch
                                ' Carry on
                            End Try
                        End If

                    End If

                End If

                Dim newText As New TextBlock
                newText.VerticalAlignment = System.Windows.VerticalAlignment.Center
                newText.Margin = New Thickness(5, 2, 5, 2)

                'add the text block to the grid before the new text box

                newText.Text = "AND"
                ' Count - 3 is the button's previous column. With 4 columns this is column 1, just
                ' right of the previous box.
                newText.SetValue(Grid.ColumnProperty, oGrid.ColumnDefinitions.Count - 3)
                oGrid.Children.Add(newText)

                'Create and add a new text box

                Dim newBox As New TextBox

                If oAppSkin IsNot Nothing Then
                    newBox.Width = oAppSkin.DefaultButtonWidth200
                Else
                    newBox.Width = 200
                End If

                newBox.Margin = New Thickness(2)
                newBox.Padding = New Thickness(2)

                ' Count - 2 puts the box between the new AND label and the moved button, column 2
                ' in the 4-column example.
                newBox.SetValue(Grid.ColumnProperty, oGrid.ColumnDefinitions.Count - 2)
                oGrid.Children.Add(newBox)

                Try
                    ' A failed focus is ignored; the box has already been added either way.
                    newBox.Focus()
                Catch
                    'Carry on
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds an OR row to gSearchCriteria, with an OR label in column 0 and a new row grid in column
    ''' 1. The row grid starts with one text box and receives the shared btnAddCriterion button.
    ''' </summary>
    Private Sub AddNewRow(sender As Object, e As Windows.RoutedEventArgs)

        ' Check we don't have any existing empty open boxes
        For Each oChild In Me.gSearchCriteria.Children

            If TypeOf (oChild) Is Grid Then

                For Each oGrandChild In CType(oChild, Grid).Children

                    ' Only Grid children of gSearchCriteria are searched, so the OR labels are
                    ' skipped. An empty box in any row grid blocks the new row.
                    If TypeOf (oGrandChild) Is TextBox Then

                        If DirectCast(oGrandChild, TextBox).Text.Trim = String.Empty Then Exit Sub

                    End If

                Next

            End If

        Next


        ' Add a new text block for the next query - with OR in it
        Dim newRow As New RowDefinition()
        newRow.Height = GridLength.Auto
        Me.gSearchCriteria.RowDefinitions.Add(newRow)

        Dim oText As New TextBlock()
        ' The row just added has index Count - 1. With one existing row, the OR label and the new
        ' grid both go in row 1.
        oText.SetValue(Grid.RowProperty, Me.gSearchCriteria.RowDefinitions.Count - 1)
        oText.SetValue(Grid.ColumnProperty, 0)
        oText.Text = "OR"
        oText.VerticalAlignment = VerticalAlignment.Center

        Me.gSearchCriteria.Children.Add(oText)

        ' Add a grid for the actual search query - with boxes for new entries to be entered
        Dim oGrid As New Grid()
        oGrid.SetValue(Grid.RowProperty, Me.gSearchCriteria.RowDefinitions.Count - 1)
        oGrid.SetValue(Grid.ColumnProperty, 1)
        oGrid.HorizontalAlignment = Windows.HorizontalAlignment.Left

        Me.gSearchCriteria.Children.Add(oGrid)

        ' Add two column definitions to that grid
        Dim oColDef As New ColumnDefinition()
        oColDef.Width = GridLength.Auto
        oGrid.ColumnDefinitions.Add(oColDef)

        oColDef = New ColumnDefinition()
        oColDef.Width = GridLength.Auto
        oGrid.ColumnDefinitions.Add(oColDef)

        Dim oAppSkin As AppSkin = Nothing

        If Application.Current IsNot Nothing Then
            If Application.Current.Resources IsNot Nothing Then
                If Application.Current.Resources.Contains("MyAppSkin") Then
                    Try
                        oAppSkin = TryCast(Application.Current.Resources("MyAppSkin"), AppSkin)
                    Catch
                        ' Carry on
                    End Try
                End If

            End If

        End If

        ' Add a text box in the first column
        Dim oTextBox As New TextBox()
        If oAppSkin IsNot Nothing Then
            oTextBox.Width = oAppSkin.DefaultButtonWidth200
        Else
            oTextBox.Width = 200
        End If

        oTextBox.Margin = New Thickness(2)
        oTextBox.Padding = New Thickness(2)

        ' With exactly two columns, Count - 2 is column 0 for the box, and Count - 1 below is
        ' column 1 for the button.
        oTextBox.SetValue(Grid.ColumnProperty, oGrid.ColumnDefinitions.Count - 2)
        oGrid.Children.Add(oTextBox)

        ' Move the Add Another button to the second column
        Dim oOptions As Grid = TryCast(Me.btnAddCriterion.Parent, Grid)
        If oOptions IsNot Nothing Then oOptions.Children.Remove(Me.btnAddCriterion)

        Me.btnAddCriterion.SetValue(Grid.ColumnProperty, oGrid.ColumnDefinitions.Count - 1)
        oGrid.Children.Add(Me.btnAddCriterion)
        Me.btnAddCriterion.Visibility = Visibility.Visible

        Try
            oTextBox.Focus()
        Catch
            'Carry on
        End Try

    End Sub

    ''' <summary>
    ''' Closes the hosting window directly, without going through HandleCancel.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancel.Click

        'close the window

        Dim oWindow As Window

        oWindow = Window.GetWindow(Me)
        oWindow.Close()

    End Sub

    ''' <summary>
    ''' Walks the criteria grid into the search XML. Example: a row with Smith and Jones plus a
    ''' second row with Acme gives a search root holding or item 1 (and item 1 Smith, and item 2
    ''' Jones) and or item 2 (and item 1 Acme).
    ''' </summary>
    Private Sub btnSearch_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSearch.Click

        'we need to create an XML search to guide the conflict of interest search

        Dim oXml As New Xml.XmlDocument

        Dim oElmtNot As Xml.XmlElement
        oElmtNot = oXml.CreateElement("search")
        oXml.AppendChild(oElmtNot)

        'each row corresponds to an object
        Dim iRows As Integer = Me.gSearchCriteria.Children.Count
        Dim iRow As Integer = 0

        Dim iActualRows As Integer = 0

        While iRow < iRows

            'there should be a text block preceding each but the first

            Dim oGridRow As Grid
            oGridRow = TryCast(Me.gSearchCriteria.Children(iRow), Grid)

            If oGridRow IsNot Nothing Then

                ' iActualRows is raised before a row is read and lowered again if the row adds no
                ' terms, so the item numbers of kept rows stay consecutive. Example: filled,
                ' empty, filled rows get items 1 and 2.
                iActualRows += 1

                Dim oElmtOr As Xml.XmlElement
                oElmtOr = oXml.CreateElement("or")
                oElmtNot.AppendChild(oElmtOr)

                'Add an attribute to the or tag
                Dim attr As Xml.XmlAttribute = oXml.CreateAttribute("item")
                attr.Value = iActualRows.ToString
                oElmtOr.Attributes.SetNamedItem(attr)

                ' Get the number of children of the row (the number of boxes in the 'and' part of the search)
                Dim iCols As Integer = oGridRow.Children.Count
                Dim iCol As Integer = 0

                Dim iActualCols As Integer = 0

                ' Only TextBox children count. AND labels and the button are skipped, and a blank
                ' box does not use up an item number.
                While iCol < oGridRow.Children.Count
                    Dim oHeaderBox As TextBox = Nothing
                    oHeaderBox = TryCast(oGridRow.Children(iCol), TextBox)
                    If oHeaderBox IsNot Nothing Then

                        If oHeaderBox.Text.Trim <> String.Empty Then

                            iActualCols += 1

                            'add the element and attribute
                            Dim oElmtAnd As Xml.XmlElement
                            oElmtAnd = oXml.CreateElement("and")
                            oElmtOr.AppendChild(oElmtAnd)

                            attr = oXml.CreateAttribute("item")
                            attr.Value = iActualCols.ToString
                            oElmtAnd.Attributes.SetNamedItem(attr)

                            'add the inner text
                            oElmtAnd.InnerText = oHeaderBox.Text.Trim
                        End If
                    End If

                    iCol += 1
                End While

                'check that reality matches expectations
                If oElmtOr.ChildNodes.Count = 0 Then
                    'the row was empty, so remove it from the xml and reduce the number of rows
                    oElmtNot.RemoveChild(oElmtOr)
                    iActualRows -= 1
                End If

            End If

            iRow += 1

        End While

        'we now have all the criteria for the search so send this to the stored procedure to carry out the search

        If oElmtNot.ChildNodes.Count = 0 Then
            'there are no criteria
            Dim colOptions As New List(Of String)
            colOptions.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoSearchCriteria"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, colOptions, Nothing, 1)

            Exit Sub
        End If

        Dim oResult As DataSet = Nothing
        Dim bOK As Boolean = True

        Try
            ' Sends the search as its serialized string together with the matter code. On any
            ' exception the message is shown and the method exits before moSearchXML or the views
            ' change.
            oResult = DBCode.FillDataSetStayConnected("ConflictSearch", {oXml.OuterXml, Me.moCurrentMatter.MatterCode, "0"})
        Catch ex As Exception
            Dim colErrOptions As New List(Of String)
            colErrOptions.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, colErrOptions, Nothing, 1)
            Exit Sub
        End Try

        ' Each check runs only if the previous ones passed, so Tables(0) and its Rows are never
        ' touched when the dataset or table is missing.
        If bOK Then
            If oResult Is Nothing Then bOK = False
        End If

        If bOK Then
            If oResult.Tables Is Nothing Then bOK = False
        End If

        If bOK Then
            If oResult.Tables.Count = 0 Then bOK = False
        End If

        If bOK Then
            If oResult.Tables(0).Rows Is Nothing Then bOK = False
        End If

        If bOK Then

            Try
                ' The table is bound before its row count is checked, so an empty result still
                ' replaces whatever the grid showed.
                Me.gConflictSearchResult.ItemsSource = oResult.Tables(0)
            Catch
                'Carry on
            End Try

            If oResult.Tables(0).Rows.Count = 0 Then bOK = False
        End If

        ' For a missing or empty result the dataset is disposed and a no-conflicts message is
        ' shown, but the method still goes on to the results view.
        If Not bOK Then
            If oResult IsNot Nothing Then
                Try
                    oResult.Dispose()
                Catch
                    'Carry on
                End Try

                oResult = Nothing
            End If

            Dim colOptions As New List(Of String)
            colOptions.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoConflictsFound"), ResCode.GetResourceString("NoResults"), MessageDialog.IconType.Information, colOptions, Nothing, 1)

        End If

        ' Stored only here, after the error and no-criteria exits, so both save methods print the
        ' terms of this search.
        Me.moSearchXML = oXml

        ' The results view opens even when nothing matched or no table came back. A report can
        ' still be produced from it, listing the search terms with whatever table is bound.
        Me.gSelection.Visibility = Visibility.Hidden
        Me.gResult.Visibility = Visibility.Visible

        Me.gGoBack.Visibility = Visibility.Visible
        Me.gSave.Visibility = Visibility.Visible
        Me.gOutputToPDF.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Returns from the results view to the selection view, keeping the typed criteria. moSearchXML
    ''' is kept until the next search overwrites it.
    ''' </summary>
    Private Sub GoBack(sender As Object, e As Input.MouseButtonEventArgs)

        'Go back to beginning

        'empty the data table
        Try
            ' Any failure, such as nothing being bound or the source not being a DataTable, is
            ' ignored before the binding is cleared.
            CType(Me.gConflictSearchResult.ItemsSource, DataTable).Dispose()
        Catch
            'Carry on
        End Try

        Me.gConflictSearchResult.ItemsSource = Nothing

        Me.gGoBack.Visibility = Visibility.Hidden
        Me.gSave.Visibility = Visibility.Hidden
        Me.gOutputToPDF.Visibility = Visibility.Hidden
        Me.gResult.Visibility = Visibility.Hidden
        Me.gSelection.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Produces the filled report, tries to convert it to PDF, and records it against a new diary
    ''' action for this matter. It then moves the main window to that action and closes this window.
    ''' </summary>
    Private Sub SaveReport(sender As Object, e As Input.MouseButtonEventArgs)

        BusyOrNot.SetBusy()

        Dim sFilePart As String
        Dim sOutputPath As String

        ' The temp file name ends with the current tick count, so successive saves get distinct
        ' names.
        sFilePart = "ConflictOfInterest" & Date.Now.Ticks.ToString
        sOutputPath = IO.Path.Combine(Globals.EvlavelTempFolderPath, sFilePart & ".docx")

        ' FileMode.Create replaces any existing file of that name.
        Dim oFileStream As New IO.FileStream(sOutputPath, IO.FileMode.Create)
        Dim oBinaryWriter As New IO.BinaryWriter(oFileStream)
        oBinaryWriter.Write(moReport)
        oBinaryWriter.Close()
        oBinaryWriter.Dispose()
        oFileStream.Close()
        oFileStream.Dispose()

        Dim oReport As Ionic.Zip.ZipFile = Nothing

        Try
            ' A .docx is a zip package, so DotNetZip opens it and parts can be replaced by entry
            ' name. If opening throws, oReport stays Nothing and all template filling below is
            ' skipped.
            oReport = New Ionic.Zip.ZipFile(sOutputPath)
        Catch ex As Exception
            'report not found
        End Try

        ' A scratch document whose single root node is reused for every value. It escapes text for
        ' XML, and the substring offsets used afterwards depend on the root being named work.
        Dim oDoc As New Xml.XmlDocument()
        oDoc.LoadXml("<work/>")
        Dim oTextNode As Xml.XmlNode = oDoc.SelectSingleNode("work")
        Dim sNodeText As String

        If oReport IsNot Nothing Then
            ' Replace the case code and description in the header
            Dim sStringHeader As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest header2.xml"))

            oTextNode.InnerText = Globals.CaseLabel & ": " & Me.moCurrentMatter.MatterCode & " - " & Me.moCurrentMatter.MatterDescription
            sNodeText = oDoc.InnerXml

            ' Setting InnerText on the scratch <work> node and reading InnerXml escapes &, < and >
            ' for the XML template. Substring(6, Length - 13) then strips the 6-character "<work>"
            ' and the 7-character "</work>". For "A & B" the InnerXml is "<work>A &amp; B</work>"
            ' (22 characters), so Substring(6, 9) gives "A &amp; B". Renaming the root element in
            ' LoadXml breaks both offsets.
            sStringHeader = sStringHeader.Replace("[case]", sNodeText.Substring(6, sNodeText.Length - 13))

            oReport.UpdateEntry("word\header2.xml", System.Text.Encoding.UTF8.GetBytes(sStringHeader))

            Dim sStringDoc As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest document.xml"))

            'Replace the date in the document
            oTextNode.InnerText = DateTime.Now.ToString("dd MMMM yyyy")
            sNodeText = oDoc.InnerXml
            sStringDoc = sStringDoc.Replace("[date]", sNodeText.Substring(6, sNodeText.Length - 13))

            'Replace the search parameters for the search document
            'create each line as per the query
            Dim sNameLine As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest NamesLine.xml"))

            Dim sNames As String = String.Empty

            ' Turns each or node into one bracketed line. Example: the earlier search gives (Smith
            ' AND Jones) with each term in double quotes, then OR (Acme).
            For Each xnNamesLine As Xml.XmlNode In Me.moSearchXML.SelectNodes("search/or")

                Dim sSearch As String
                Dim sOpenBracket As String

                If sNames <> String.Empty Then
                    sOpenBracket = "OR ("
                Else
                    sOpenBracket = "("
                End If

                For Each xnName As Xml.XmlNode In xnNamesLine.SelectNodes("and")
                    ' Until the first term is appended the text still equals its opening bracket,
                    ' so AND goes only between terms and never after the bracket.
                    If sOpenBracket <> "(" And sOpenBracket <> "OR (" Then sOpenBracket &= " AND "
                    sOpenBracket &= """" & xnName.InnerText & """"
                Next

                sOpenBracket &= ")"

                oTextNode.InnerText = sOpenBracket
                sNodeText = oDoc.InnerXml
                sSearch = sNodeText.Substring(6, sNodeText.Length - 13)

                ' From the second line on, a Word run holding a w:br is added before the line, so
                ' each OR group starts on a new line in the document.
                If sNames <> String.Empty Then

                    sNames &= vbCrLf & "            <w:r w:rsidR=""006A4F30"">"
                    sNames &= vbCrLf & "              <w:br/>"
                    sNames &= vbCrLf & "            </w:r>"
                    sNames &= vbCrLf
                End If

                sNames &= sNameLine.Replace("[name]", sSearch)

            Next

            ' Add the data table into the document
            sStringDoc = sStringDoc.Replace("[names]", sNames)
            Dim ssDataTable As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest DataTable.xml"))
            sStringDoc = sStringDoc.Replace("<!--[datatable]-->", ssDataTable)

            ' Create the two different types of lines
            Dim ssOddLine As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest oddline.xml"))
            Dim ssEvenLine As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest evenline.xml"))
            Dim ssResults As String = String.Empty
            ' bLine starts True and flips per row, so rows 1, 3, 5 use the odd template and rows
            ' 2, 4 the even one.
            Dim bLine As Boolean = True

            Dim oResults As DataTable = Nothing

            Try
                ' Rows come from whatever table is bound to the results grid. If nothing is bound,
                ' the table section is left with no rows.
                oResults = TryCast(Me.gConflictSearchResult.ItemsSource, DataTable)
            Catch
                'Carry on
            End Try

            If oResults IsNot Nothing Then
                If oResults.Rows IsNot Nothing Then

                    For Each oResult As DataRow In oResults.Rows

                        Dim sLine As String

                        If bLine Then
                            sLine = ssOddLine
                        Else
                            sLine = ssEvenLine
                        End If

                        bLine = Not bLine

                        ' Add type

                        oTextNode.InnerText = oResult.Item("Type").ToString.Replace(vbCrLf, "_newline_")
                        sNodeText = oDoc.InnerXml

                        sNodeText = sNodeText.Substring(6, sNodeText.Length - 13)

                        ' Each cell reuses the NamesLine template, putting the escaped value where
                        ' [name] was.
                        sNodeText = sNameLine.Replace("[name]", sNodeText)
                        sNodeText = sNodeText.Replace("_newline_", "</w:t><w:br/><w:t>")

                        sLine = sLine.Replace("<!--[type]-->", sNodeText)

                        ' Add name
                        oTextNode.InnerText = oResult.Item("Name").ToString.Replace(vbCrLf, "_newline_")
                        sNodeText = oDoc.InnerXml

                        sNodeText = sNodeText.Substring(6, sNodeText.Length - 13)

                        sNodeText = sNameLine.Replace("[name]", sNodeText)
                        sNodeText = sNodeText.Replace("_newline_", "</w:t><w:br/><w:t>")

                        sLine = sLine.Replace("<!--[name]-->", sNodeText)

                        ' Add details
                        oTextNode.InnerText = oResult.Item("Details").ToString.Replace(vbCrLf, "_newline_")
                        sNodeText = oDoc.InnerXml

                        sNodeText = sNodeText.Substring(6, sNodeText.Length - 13)

                        sNodeText = sNameLine.Replace("[name]", sNodeText)
                        sNodeText = sNodeText.Replace("_newline_", "</w:t><w:br/><w:t>")

                        sLine = sLine.Replace("<!--[details]-->", sNodeText)

                        ssResults &= sLine
                    Next

                End If

            End If

            ' Row fragments are joined with no separator, in table order.
            sStringDoc = sStringDoc.Replace("<!--[tabledata]-->", ssResults)

            oReport.UpdateEntry("word\document.xml", System.Text.Encoding.UTF8.GetBytes(sStringDoc))

        End If

        ' Save writes the changed entries back into the zip at sOutputPath.
        oReport.Save()
        oReport.Dispose()

        'convert to pdf
        Dim sPath As String = String.Empty

        Try

            ' On success sOutputPath switches to the PDF. An exception or empty return keeps the
            ' .docx path, and the message below says the Word file is being used.
            sPath = DocumentListItem.ConvertToPDF(sOutputPath, System.IO.Path.GetDirectoryName(sOutputPath), "DOCX", False)
            If Not String.IsNullOrEmpty(sPath) Then sOutputPath = sPath
        Catch
            'Carry on
        End Try
        If sPath = String.Empty Then

            Dim colOptions As New List(Of String)
            colOptions.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoPDFButWord"), ResCode.GetResourceString("UnableToSaveToPDF"), MessageDialog.IconType.Information, colOptions, Nothing, 1)

        End If

        ' The one file path is wrapped as a FileDrop so CopyDocuments receives it as if the file
        ' had been dropped.
        Dim oFiles() As String = {sOutputPath}
        Dim oDataObject As New DataObject(System.Windows.DataFormats.FileDrop, oFiles)

        Dim oData As DataSet = Nothing
        Dim sMessage As String = String.Empty
        Dim sSentTo As String = String.Empty
        Dim sCCTo As String = String.Empty
        Dim sBCCTo As String = String.Empty
        Dim sSubject As String = "Conflict Search"
        Dim sIsSent As String = "N"
        Dim sIsEmail As String = "N"
        Dim sLocation As String = String.Empty
        Dim iDurationInMins As Integer = 0

        ' Parameters for the CreateTemplatedDiaryStep statement. The order of the array below is
        ' what gets passed, not the numbers in the variable names. The three dates are converted
        ' with GetUTCTime, and AlreadyUTC is sent as True.
        Dim oParameter1 As New OleDb.OleDbParameter("STATUS", OleDb.OleDbType.Integer)
        oParameter1.Value = 0

        Dim oParameter2 As New OleDb.OleDbParameter("Date", OleDb.OleDbType.Date)
        oParameter2.Value = Globals.GetUTCTime(Date.Now)
        Dim oParameter3 As New OleDb.OleDbParameter("DueDate", OleDb.OleDbType.Date)
        oParameter3.Value = Globals.GetUTCTime(Date.Now)
        Dim oParameter4 As New OleDb.OleDbParameter("SentDate", OleDb.OleDbType.Date)
        oParameter4.Value = Globals.GetUTCTime(Date.Now)
        Dim oParameter5 As New OleDb.OleDbParameter("CaseCode", OleDb.OleDbType.VarChar, 20)
        oParameter5.Value = Me.moCurrentMatter.MatterCode
        Dim oParameter6 As New OleDb.OleDbParameter("ActionCode", OleDb.OleDbType.VarChar, 15)
        oParameter6.Value = "ADMCS"
        Dim oParameter7 As New OleDb.OleDbParameter("FNCode", OleDb.OleDbType.VarChar, 10)
        oParameter7.Value = CurrentUser.msCurrentHandler
        Dim oParameter8 As New OleDb.OleDbParameter("TeamCode", OleDb.OleDbType.VarChar, 10)
        oParameter8.Value = CurrentUser.msCurrentHandlerTeam
        Dim oParameter9 As New OleDb.OleDbParameter("Text", OleDb.OleDbType.VarChar, -1)
        oParameter9.Value = sMessage
        Dim oParameter10 As New OleDb.OleDbParameter("Attachments", OleDb.OleDbType.Char, 1)
        oParameter10.Value = sIsSent
        Dim oParameter11 As New OleDb.OleDbParameter("EmailAddress", OleDb.OleDbType.VarChar, -1)
        oParameter11.Value = CurrentUser.msCurrentHandlerEmail
        Dim oParameter12 As New OleDb.OleDbParameter("AddressTo", OleDb.OleDbType.VarChar, -1)
        oParameter12.Value = sSentTo
        Dim oParameter13 As New OleDb.OleDbParameter("CCTo", OleDb.OleDbType.VarChar, -1)
        oParameter13.Value = sCCTo
        Dim oParameter14 As New OleDb.OleDbParameter("BCCTo", OleDb.OleDbType.VarChar, -1)
        oParameter14.Value = sBCCTo
        Dim oParameter15 As New OleDb.OleDbParameter("IsEmail", OleDb.OleDbType.Char, 1)
        oParameter15.Value = sIsEmail
        Dim oParameter18 As New OleDb.OleDbParameter("Subject", OleDb.OleDbType.VarChar, -1)
        oParameter18.Value = sSubject
        Dim oParameter19 As New OleDb.OleDbParameter("Location", OleDb.OleDbType.VarChar, 50)
        oParameter19.Value = sLocation
        Dim oParameter20 As New OleDb.OleDbParameter("Duration", OleDb.OleDbType.Integer)
        oParameter20.Value = iDurationInMins
        Dim oParameter21 As New OleDb.OleDbParameter("AlreadyUTC", OleDb.OleDbType.Boolean)
        oParameter21.Value = True


        ' The variable numbers skip 16 and 17; only the array order matters.
        Dim oParameters() As OleDb.OleDbParameter = {oParameter1, oParameter2, oParameter3, oParameter4, oParameter5, oParameter6, oParameter7, oParameter8, oParameter9, oParameter10, oParameter11, oParameter12, oParameter13, oParameter14, oParameter15, oParameter18, oParameter19, oParameter20, oParameter21}

        Try
            oData = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CreateTemplatedDiaryStep"), oParameters, True)
        Catch ex As Exception
            Dim colErrOptions As New List(Of String)
            colErrOptions.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, colErrOptions, Nothing, 1)
            Exit Sub
        End Try

        Dim iNewActionID As Integer = 0

        If oData IsNot Nothing Then

            Try
                ' Any failure reading NewActionID leaves it at 0. In that case no document is
                ' attached, but the main window still switches pages below.
                iNewActionID = oData.Tables(0).Rows(0).Item("NewActionID")
            Catch ex As Exception
            End Try

            Try
                oData.Dispose()
            Catch
                'Carry on
            End Try

            oData = Nothing

        End If

        ' The file is attached only when a real action ID came back.
        If iNewActionID <> 0 Then DocumentListItem.CopyDocuments(String.Empty, oDataObject, iNewActionID, DocumentListItem.GoToWhere.Stay, "CFS")

        ' If a load screen is showing, it is dropped and the ribbon is made visible again so the
        ' diary page can show.
        If Globals.oMainWindow.moLoadScreen IsNot Nothing Then

            Globals.oMainWindow.moLoadScreen = Nothing

            ' Remove the load screen and bring back the ribbon
            Globals.oMainWindow.MainCenterForm.gCenterPage.Children.Clear()
            Globals.oMainWindow.MainRibbonBar.Visibility = Windows.Visibility.Visible

        End If

        ' Update the matter number and action so it gets switched to the right tab on the diary page
        If Globals.oMainWindow.moCurrentMatter IsNot Nothing Then
            ' The main window's matter is switched only when it has no code or a different one, so
            ' an already matching matter is not reloaded.
            If String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode) Then
                'set the new matter number
                Globals.SetCurrentMatterAndFormFields(Me.moCurrentMatter.MatterCode)
            Else
                If Globals.oMainWindow.moCurrentMatter.MatterCode <> Me.moCurrentMatter.MatterCode Then
                    'we are still using a different matter number
                    Globals.SetCurrentMatterAndFormFields(Me.moCurrentMatter.MatterCode)
                End If
            End If
        End If

        ' A fresh CurrentAction clears the previously selected action before the diary page
        ' selects the new one.
        Globals.oMainWindow.moCurrentAction = New CurrentAction()

        ' We set it active so the OutstandingActions page will be changed to the diary page
        Dim oPage As CaseDiaryPage = Globals.oMainWindow.MainBottomMenu.SetActive("ClientCase")
        oPage.mnAfterFetchAction = CaseDiaryPage.AfterFetchAction.SelectID
        oPage.mnAfterFetchActionID = iNewActionID

        Dim oWindow As Window

        oWindow = Window.GetWindow(Me)
        oWindow.Close()

    End Sub

    ''' <summary>
    ''' Builds the same filled report as SaveReport, then offers a save dialog instead of filing a
    ''' diary step. The chosen copy is opened, and the window closes whether or not the user saves.
    ''' </summary>
    Private Sub SavePDF(sender As Object, e As Input.MouseButtonEventArgs)

        BusyOrNot.SetBusy()

        Dim sFilePart As String
        Dim sOutputPath As String

        sFilePart = "ConflictOfInterest" & Date.Now.Ticks.ToString
        sOutputPath = IO.Path.Combine(Globals.EvlavelTempFolderPath, sFilePart & ".docx")

        Dim oFileStream As New IO.FileStream(sOutputPath, IO.FileMode.Create)
        Dim oBinaryWriter As New IO.BinaryWriter(oFileStream)
        oBinaryWriter.Write(moReport)
        oBinaryWriter.Close()
        oBinaryWriter.Dispose()
        oFileStream.Close()
        oFileStream.Dispose()

        Dim oReport As Ionic.Zip.ZipFile = Nothing

        Try
            oReport = New Ionic.Zip.ZipFile(sOutputPath)
        Catch ex As Exception
            'report not found
        End Try

        Dim oDoc As New Xml.XmlDocument()
        oDoc.LoadXml("<work/>")
        Dim oTextNode As Xml.XmlNode = oDoc.SelectSingleNode("work")
        Dim sNodeText As String

        ' Header, date, search lines and result rows are filled exactly as in SaveReport, from the
        ' same embedded templates.
        If oReport IsNot Nothing Then
            ' Replace the case code and description in the header
            Dim sStringHeader As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest header2.xml"))

            oTextNode.InnerText = Globals.CaseLabel & ": " & Me.moCurrentMatter.MatterCode & " - " & Me.moCurrentMatter.MatterDescription
            sNodeText = oDoc.InnerXml

            ' The same offsets strip the 6-character opening tag and the 7-character closing tag
            ' of the scratch work node.
            sStringHeader = sStringHeader.Replace("[case]", sNodeText.Substring(6, sNodeText.Length - 13))

            oReport.UpdateEntry("word\header2.xml", System.Text.Encoding.UTF8.GetBytes(sStringHeader))

            Dim sStringDoc As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest document.xml"))

            'Replace the date in the document
            oTextNode.InnerText = DateTime.Now.ToString("dd MMMM yyyy")
            sNodeText = oDoc.InnerXml
            sStringDoc = sStringDoc.Replace("[date]", sNodeText.Substring(6, sNodeText.Length - 13))

            'Replace the search parameters for the search document
            'create each line as per the query
            Dim sNameLine As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest NamesLine.xml"))

            Dim sNames As String = String.Empty

            For Each xnNamesLine As Xml.XmlNode In Me.moSearchXML.SelectNodes("search/or")

                Dim sSearch As String
                Dim sOpenBracket As String

                If sNames <> String.Empty Then
                    sOpenBracket = "OR ("
                Else
                    sOpenBracket = "("
                End If

                For Each xnName As Xml.XmlNode In xnNamesLine.SelectNodes("and")
                    If sOpenBracket <> "(" And sOpenBracket <> "OR (" Then sOpenBracket &= " AND "
                    sOpenBracket &= """" & xnName.InnerText & """"
                Next

                sOpenBracket &= ")"

                oTextNode.InnerText = sOpenBracket
                sNodeText = oDoc.InnerXml
                sSearch = sNodeText.Substring(6, sNodeText.Length - 13)

                If sNames <> String.Empty Then

                    sNames &= vbCrLf & "            <w:r w:rsidR=""006A4F30"">"
                    sNames &= vbCrLf & "              <w:br/>"
                    sNames &= vbCrLf & "            </w:r>"
                    sNames &= vbCrLf
                End If

                sNames &= sNameLine.Replace("[name]", sSearch)

            Next

            ' Add the data table into the document
            sStringDoc = sStringDoc.Replace("[names]", sNames)
            Dim ssDataTable As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest DataTable.xml"))
            sStringDoc = sStringDoc.Replace("<!--[datatable]-->", ssDataTable)

            ' Create the two different types of lines
            Dim ssOddLine As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest oddline.xml"))
            Dim ssEvenLine As String = System.Text.Encoding.UTF8.GetString(Globals.GetEmbeddedResourceBytes("Conflict of Interest evenline.xml"))
            Dim ssResults As String = String.Empty
            Dim bLine As Boolean = True

            Dim oResults As DataTable = Nothing

            Try
                oResults = TryCast(Me.gConflictSearchResult.ItemsSource, DataTable)
            Catch
                'Carry on
            End Try

            If oResults IsNot Nothing Then
                If oResults.Rows IsNot Nothing Then

                    For Each oResult As DataRow In oResults.Rows

                        Dim sLine As String

                        If bLine Then
                            sLine = ssOddLine
                        Else
                            sLine = ssEvenLine
                        End If

                        bLine = Not bLine

                        ' Add type

                        oTextNode.InnerText = oResult.Item("Type").ToString.Replace(vbCrLf, "_newline_")
                        sNodeText = oDoc.InnerXml

                        sNodeText = sNodeText.Substring(6, sNodeText.Length - 13)

                        sNodeText = sNameLine.Replace("[name]", sNodeText)
                        sNodeText = sNodeText.Replace("_newline_", "</w:t><w:br/><w:t>")

                        sLine = sLine.Replace("<!--[type]-->", sNodeText)

                        ' Add name
                        oTextNode.InnerText = oResult.Item("Name").ToString.Replace(vbCrLf, "_newline_")
                        sNodeText = oDoc.InnerXml

                        sNodeText = sNodeText.Substring(6, sNodeText.Length - 13)

                        sNodeText = sNameLine.Replace("[name]", sNodeText)
                        sNodeText = sNodeText.Replace("_newline_", "</w:t><w:br/><w:t>")

                        sLine = sLine.Replace("<!--[name]-->", sNodeText)

                        ' Add details
                        oTextNode.InnerText = oResult.Item("Details").ToString.Replace(vbCrLf, "_newline_")
                        sNodeText = oDoc.InnerXml

                        sNodeText = sNodeText.Substring(6, sNodeText.Length - 13)

                        sNodeText = sNameLine.Replace("[name]", sNodeText)
                        sNodeText = sNodeText.Replace("_newline_", "</w:t><w:br/><w:t>")

                        sLine = sLine.Replace("<!--[details]-->", sNodeText)

                        ssResults &= sLine
                    Next

                End If

            End If

            sStringDoc = sStringDoc.Replace("<!--[tabledata]-->", ssResults)

            oReport.UpdateEntry("word\document.xml", System.Text.Encoding.UTF8.GetBytes(sStringDoc))

        End If

        oReport.Save()
        oReport.Dispose()

        'convert to pdf
        Dim sPath As String = String.Empty

        Try

            ' As in SaveReport, success makes sOutputPath the PDF, and failure leaves the .docx
            ' path.
            sPath = DocumentListItem.ConvertToPDF(sOutputPath, System.IO.Path.GetDirectoryName(sOutputPath), "DOCX", False)
            If Not String.IsNullOrEmpty(sPath) Then sOutputPath = sPath
        Catch
            'Carry on
        End Try
        If sPath = String.Empty Then

            Dim colOptions As New List(Of String)
            colOptions.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoPDFButWord"), ResCode.GetResourceString("UnableToSaveToPDF"), MessageDialog.IconType.Information, colOptions, Nothing, 1)

        End If

        Dim oWindow As Window

        'Make sure we allow the user to choose a folder to save to

        Dim oSaveFileDialog As New Microsoft.Win32.SaveFileDialog()
        oSaveFileDialog.FileName = ""
        oSaveFileDialog.OverwritePrompt = True
        ' The dialog offers PDF only when conversion produced a path; otherwise it offers .docx,
        ' matching the file that will be copied.
        If String.IsNullOrEmpty(sPath) Then
            oSaveFileDialog.DefaultExt = ".docx"
            oSaveFileDialog.Filter = "Word Documents (.docx)|*.docx"
        Else
            oSaveFileDialog.DefaultExt = ".pdf"
            oSaveFileDialog.Filter = "PDF (.pdf)|*.pdf"
        End If

        Dim bResult As Boolean? = oSaveFileDialog.ShowDialog(Window.GetWindow(Me))

        If bResult.Value Then

            Dim sFilename As String = String.Empty

            ' bring back the path for the file
            sFilename = oSaveFileDialog.FileName

            ' File.Copy without the overwrite flag throws if the target exists, so an existing
            ' file the user agreed to overwrite is deleted first.
            If IO.File.Exists(sFilename) Then KHNetworkSecurity.NetworkSecurity.DeleteFileHard(sFilename)
            IO.File.Copy(sOutputPath, sFilename)

            ' Opens the user's copy, not the temp file.
            Globals.LaunchDocument(sFilename, Nothing)

        End If

        ' Closes the window whether the dialog was accepted or not.
        oWindow = Window.GetWindow(Me)
        oWindow.Close()

    End Sub

    ''' <summary>
    ''' Restores the criteria to a single row with one empty box and btnAddCriterion beside it,
    ''' whatever rows and terms were added.
    ''' </summary>
    Private Sub btnReset_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnReset.Click

        Dim iRow As Integer
        Dim oGrid As Grid
        Dim iCol As Integer
        Dim oContents As Object

        iRow = Me.gSearchCriteria.RowDefinitions.Count

        ' The button is detached first so it is not removed with a later row grid and can be added
        ' to the first row grid at the end without already having a parent.
        oGrid = TryCast(Me.btnAddCriterion.Parent, Grid)
        If oGrid IsNot Nothing Then
            oGrid.Children.Remove(Me.btnAddCriterion)
        End If

        ' Remove any extra rows - cells below the first row
        iCol = Me.gSearchCriteria.Children.Count - 1

        ' Walks backwards so removals do not shift the indexes still to be visited. Every child
        ' placed below row 0, meaning the OR labels and the extra row grids, is removed.
        While iCol >= 0

            oContents = Me.gSearchCriteria.Children(iCol)
            If oContents.GetValue(Grid.RowProperty) > 0 Then
                Me.gSearchCriteria.Children.Remove(oContents)
            End If

            iCol -= 1
        End While

        ' Get the remaining oGrid (the first one)
        oGrid = CType(Me.gSearchCriteria.Children(0), Grid)

        While Me.gSearchCriteria.RowDefinitions.Count > 1
            Me.gSearchCriteria.RowDefinitions.RemoveAt(1)
        End While

        ' btnNewLine is made visible so new OR rows can be added again.
        Me.btnNewLine.Visibility = Visibility.Visible

        ' Remove any extra cells in the first row
        iCol = oGrid.Children.Count - 1

        While iCol >= 0

            ' Removes every cell past column 1 plus any TextBlock, which clears the AND labels.
            ' Example: box 0, AND 1, box 2, AND 3, box 4 leaves only box 0.
            oContents = oGrid.Children(iCol)
            If oContents.GetValue(Grid.ColumnProperty) > 1 Then
                ' Remove the extra cell
                oGrid.Children.Remove(oContents)
            Else
                If TypeOf (oContents) Is TextBlock Then oGrid.Children.Remove(oContents)
            End If

            iCol -= 1
        End While

        ' Only the first child is checked; after the loop above it is normally the original box.
        If TypeOf (oGrid.Children(0)) Is TextBox Then
            ' Clear the first cell
            DirectCast(oGrid.Children(0), TextBox).Text = String.Empty
        End If
        'remove the columns to account for the new text boxes
        While oGrid.ColumnDefinitions.Count > 2

            oGrid.ColumnDefinitions.RemoveAt(2)

        End While

        ' Add the AddCriterion button
        Me.btnAddCriterion.SetValue(Grid.ColumnProperty, 1)
        oGrid.Children.Add(Me.btnAddCriterion)
        Me.btnAddCriterion.Visibility = System.Windows.Visibility.Visible

    End Sub

End Class
