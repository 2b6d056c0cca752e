' Maintains control profiles through two DevExpress grids, saving every change straight to the
' database through DBCode stored-procedure calls. The profile grid gets one Boolean checkbox
' column per header, built when AfterLoad runs. The handler grid lists handlers, and selected
' handlers can be attached to or detached from the profile chosen in the combo. After each change
' the code reloads the affected ItemsSource from its List... function instead of editing the bound
' list in place. Either grid can be exported through the shared SaveFile routine, which picks the
' format from an integer code.
#Region "   Imports"
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports System.Threading
Imports System.Windows.Forms
Imports DevExpress.Xpf.Printing
Imports System.Drawing.Printing
Imports DevExpress.Xpf.Grid
#End Region

''' <summary>
''' Implements IDialog so the application manager can drive it: AfterLoad fills the grids, and
''' Cancelled reports how the dialog was closed.
''' </summary>
Public Class EvlavelControlProfilesDialog
    Implements IDialog

#Region " Attributes"
    ''' <summary>
    ''' Passed to Globals.ShowMessage when an export fails in SaveFile.
    ''' </summary>
    Private WithEvents m_oME As Window
#End Region


#Region "Functions"
    'Initialize class - this is called after constructor has completed
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' The first item of the list supplies both the number of checkbox columns and each header
        ' text, through its indexer. If the list is empty, no columns are built and the grid is
        ' bound to the empty list.
        Dim oProfileList As List(Of EvlavelControlProfileItem) = EvlavelControlProfileItem.ListHandlerControlProfileList()
        If oProfileList.Count > 0 Then
            Dim oProfileData As EvlavelControlProfileItem = oProfileList(0)
            Dim iNumColumns As Integer = oProfileData.ColumnCount
            For idx As Integer = 0 To iNumColumns - 1
                Dim oCol As New GridColumn
                oCol.UnboundType = DevExpress.Data.UnboundColumnType.Boolean
                ' The header text is also the key that CustomUnboundColumnData and
                ' CellValueChanging pass to the item's Boolean members and to the database, so it
                ' must match the member names exactly.
                oCol.Header = oProfileData(idx)
                'Adjust the column width to fit the header text.
                Dim sCol As System.Drawing.Font = Nothing
                Dim stl As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
                sCol = New System.Drawing.Font(KHSkins.KHSkin.FontFamily, KHSkins.KHSkin.DefaultFontSize, stl)
                Dim size As System.Drawing.Size = TextRenderer.MeasureText(oCol.Header, sCol)
                sCol.Dispose()
                ' The extra 50 on the measured text width leaves room beside the header, for
                ' example for the checkbox or filter glyph; a header measuring 80 pixels gives a
                ' column 130 pixels wide.
                oCol.Width = size.Width + 50
                ' Name and FieldName are "COL0", "COL1" and so on. The columns are unbound, so
                ' values come from CustomUnboundColumnData and not from a property with that name.
                oCol.Name = "COL" & idx.ToString
                oCol.FieldName = "COL" & idx.ToString
                oCol.AllowFocus = True
                oCol.ImmediateUpdateAutoFilter = True
                Dim oEditor As New DevExpress.Xpf.Editors.Settings.CheckEditSettings
                oCol.EditSettings = oEditor

                ' Columns are appended to whatever the grid already holds; nothing here clears the
                ' collection first.
                Me.gKHControlProfileGrid.Columns.Add(oCol)
            Next
            oProfileData = Nothing
        End If
        gKHControlProfileGrid.ItemsSource = oProfileList
        gKHProfileHandlers.ItemsSource = EvlavelHandlerProfileItem.ListEvlavelHandlerProfileItems()

        ' The combo is filled from EvlavelControlProfileClass, not from the grid's item type. It
        ' is refreshed after every add or delete.
        Me.cboPHSelectProfileCombo.ItemsSource = EvlavelControlProfileClass.ListEvlavelControlProfiles()
    End Sub
    ''' <summary>
    ''' HandleAccepted sets this False and HandleCancel sets it True before closing, so the caller
    ''' can read the outcome after the window is gone.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    'This function is called by the application manager.
    'If the form you are displaying is a preview window
    'or uses one, this is where you will destroy the timer
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Finds the row by its index in the bound list and shows the negation of the item's Boolean
    ''' member named by the column header. A stored True is therefore shown unchecked. An index
    ''' outside the list is swallowed, and e.Value is left unset.
    ''' </summary>
    Private Sub gKHControlProfile_CustomUnboundColumnData(sender As Object, e As DevExpress.Xpf.Grid.GridColumnDataEventArgs) Handles gKHControlProfileGrid.CustomUnboundColumnData
        Dim oList As List(Of EvlavelControlProfileItem) = TryCast(gKHControlProfileGrid.ItemsSource, List(Of EvlavelControlProfileItem))
        If oList IsNot Nothing Then
            Dim oItem As EvlavelControlProfileItem = Nothing
            Try
                oItem = oList(e.ListSourceRowIndex)
            Catch
            End Try
            If oItem IsNot Nothing Then
                e.Value = Not oItem.GetBooleanMember(e.Column.Header)
            End If
        End If
    End Sub
    ''' <summary>
    ''' No action is taken after a value changes; the write happens while it is changing.
    ''' </summary>
    Private Sub gKHControlProfileView_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles gKHControlProfileView.CellValueChanged

    End Sub

    ''' <summary>
    ''' Keeps the same inversion as CustomUnboundColumnData. Checking a box (e.Value True) stores
    ''' False in the member and sends 0, and unchecking stores True and sends 1. The item and the
    ''' database therefore agree, while the grid shows the opposite.
    ''' </summary>
    Private Sub gKHControlProfileView_CellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles gKHControlProfileView.CellValueChanging
        Dim oRow As EvlavelControlProfileItem = TryCast(e.Row, EvlavelControlProfileItem)
        oRow.SetBooleanMember(e.Column.Header, Not e.Value)
        ' e.Value is used directly as the If condition, so it must be a Boolean, which the
        ' CheckEditSettings editor supplies.
        Dim iVal As Integer = If(e.Value, 0, 1)
        DBCode.ExecuteNonQueryStayConnected("UpdateKHProfileGroupMembership", New String() {oRow.ProfileID, e.Column.Header, iVal})
    End Sub

    ''' <summary>
    ''' Decides first whether a full rebuild is needed: there is no bound list, the source is not a
    ''' list of profile items, or there are fewer than two columns. The last case covers a grid that
    ''' had no profiles, and so no columns, when AfterLoad ran.
    ''' </summary>
    Private Sub btnAddProfile_Click(sender As Object, e As RoutedEventArgs) Handles btnAddProfileButton.Click
        Dim bRefreshData As Boolean = False
        If gKHControlProfileGrid.ItemsSource Is Nothing Then
            bRefreshData = True
        Else
            Dim oList As List(Of EvlavelControlProfileItem) = TryCast(gKHControlProfileGrid.ItemsSource, List(Of EvlavelControlProfileItem))
            If oList Is Nothing Then
                bRefreshData = True
            Else
                If gKHControlProfileGrid.Columns.Count < 2 Then
                    bRefreshData = True
                End If
            End If
        End If
        ' A blank or whitespace-only name inserts nothing, but the combo is still reloaded and the
        ' text box cleared below.
        If tbProfileName.Text.Trim <> "" Then
            Dim iRet As Integer = DBCode.ExecuteNonQueryStayConnected("InsertKHCtlProfile", {tbProfileName.Text.Trim})
            ' Only a positive return from the insert refreshes the grid. A full rebuild goes
            ' through AfterLoad, which also reloads the handler grid and the combo.
            If iRet > 0 Then
                If bRefreshData Then
                    AfterLoad()
                Else
                    gKHControlProfileGrid.ItemsSource = EvlavelControlProfileItem.ListHandlerControlProfileList()
                End If
            End If
        End If
        cboPHSelectProfileCombo.ItemsSource = EvlavelControlProfileClass.ListEvlavelControlProfiles()
        tbProfileName.Text = ""
    End Sub

    ''' <summary>
    ''' Deletes each selected profile by its ProfileID, then reloads the grid and the combo once
    ''' after the loop. The columns are left as they are.
    ''' </summary>
    Private Sub btnDeleteProfile_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteProfileButton.Click
        If gKHControlProfileGrid.ItemsSource IsNot Nothing Then
            If gKHControlProfileGrid.SelectedItems IsNot Nothing Then
                If gKHControlProfileGrid.SelectedItems.Count <> 0 Then
                    For idx As Integer = 0 To gKHControlProfileGrid.SelectedItems.Count - 1
                        Dim oItem As EvlavelControlProfileItem = TryCast(gKHControlProfileGrid.SelectedItems(idx), EvlavelControlProfileItem)
                        If oItem IsNot Nothing Then
                            DBCode.ExecuteNonQueryStayConnected("DeleteKHCtlProfile", New String() {oItem.ProfileID})
                        End If
                    Next
                    gKHControlProfileGrid.ItemsSource = EvlavelControlProfileItem.ListHandlerControlProfileList()
                    cboPHSelectProfileCombo.ItemsSource = EvlavelControlProfileClass.ListEvlavelControlProfiles()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs a profile in the combo and at least one selected handler. Every failed check clears
    ''' the combo selection and returns without any database call.
    ''' </summary>
    Private Sub btnPHAssociate_Click(sender As Object, e As RoutedEventArgs) Handles btnPHAssociate.Click
        If cboPHSelectProfileCombo.SelectedIndex >= 0 Then
            If cboPHSelectProfileCombo.SelectedItem Is Nothing Then
                cboPHSelectProfileCombo.SelectedIndex = -1
                Return
            End If
            Dim oProfile As EvlavelControlProfileClass = TryCast(cboPHSelectProfileCombo.SelectedItem, EvlavelControlProfileClass)
            If oProfile Is Nothing Then
                cboPHSelectProfileCombo.SelectedIndex = -1
                Return
            End If
            If gKHProfileHandlers.SelectedItems Is Nothing Then
                cboPHSelectProfileCombo.SelectedIndex = -1
                Return
            End If
            If gKHProfileHandlers.SelectedItems.Count = 0 Then
                cboPHSelectProfileCombo.SelectedIndex = -1
                Return
            End If
            'Add the items to the profile
            For idx As Integer = 0 To gKHProfileHandlers.SelectedItems.Count - 1
                Dim oHandler As EvlavelHandlerProfileItem = TryCast(gKHProfileHandlers.SelectedItems(idx), EvlavelHandlerProfileItem)
                If oHandler IsNot Nothing Then
                    ' Each selected handler is sent with the combo's profile ID and the mode
                    ' "REPLACE"; the stored procedure interprets the mode.
                    DBCode.ExecuteNonQueryStayConnected("KHCtlAddHandlerToProfile", New String() {oProfile.ProfileID, oHandler.HandlerCode, "REPLACE"})
                End If
            Next
            ' The combo is cleared and the handler list reloaded after every association, so each
            ' new action needs the profile to be chosen again.
            cboPHSelectProfileCombo.SelectedIndex = -1
            gKHProfileHandlers.ItemsSource = EvlavelHandlerProfileItem.ListEvlavelHandlerProfileItems()
        End If
    End Sub
    ''' <summary>
    ''' Follows the same checks and loop as btnPHAssociate_Click but sends the mode "APPLY" instead
    ''' of "REPLACE".
    ''' </summary>
    Private Sub btnPHAssociate2_Click(sender As Object, e As RoutedEventArgs) Handles btnPHAssociate2.Click
        If cboPHSelectProfileCombo.SelectedIndex >= 0 Then
            If cboPHSelectProfileCombo.SelectedItem Is Nothing Then
                cboPHSelectProfileCombo.SelectedIndex = -1
                Return
            End If
            Dim oProfile As EvlavelControlProfileClass = TryCast(cboPHSelectProfileCombo.SelectedItem, EvlavelControlProfileClass)
            If oProfile Is Nothing Then
                cboPHSelectProfileCombo.SelectedIndex = -1
                Return
            End If
            If gKHProfileHandlers.SelectedItems Is Nothing Then
                cboPHSelectProfileCombo.SelectedIndex = -1
                Return
            End If
            If gKHProfileHandlers.SelectedItems.Count = 0 Then
                cboPHSelectProfileCombo.SelectedIndex = -1
                Return
            End If
            'Add the items to the profile
            For idx As Integer = 0 To gKHProfileHandlers.SelectedItems.Count - 1
                Dim oHandler As EvlavelHandlerProfileItem = TryCast(gKHProfileHandlers.SelectedItems(idx), EvlavelHandlerProfileItem)
                If oHandler IsNot Nothing Then
                    DBCode.ExecuteNonQueryStayConnected("KHCtlAddHandlerToProfile", New String() {oProfile.ProfileID, oHandler.HandlerCode, "APPLY"})
                End If
            Next
            cboPHSelectProfileCombo.SelectedIndex = -1
            gKHProfileHandlers.ItemsSource = EvlavelHandlerProfileItem.ListEvlavelHandlerProfileItems()
        End If
    End Sub

    ''' <summary>
    ''' The profile comes from each handler row's own ProfileID, not from the combo, so the combo is
    ''' only cleared here.
    ''' </summary>
    Private Sub btnPHDisassociate_Click(sender As Object, e As RoutedEventArgs) Handles btnPHDisassociate.Click
        cboPHSelectProfileCombo.SelectedIndex = -1
        For idx As Integer = 0 To gKHProfileHandlers.SelectedItems.Count - 1
            Dim oHandler As EvlavelHandlerProfileItem = TryCast(gKHProfileHandlers.SelectedItems(idx), EvlavelHandlerProfileItem)
            If oHandler IsNot Nothing Then
                DBCode.ExecuteNonQueryStayConnected("KHCtlRemoveHandlerFromProfile", New String() {oHandler.HandlerCode, "REMOVE", oHandler.ProfileID})
            End If
        Next
        gKHProfileHandlers.ItemsSource = EvlavelHandlerProfileItem.ListEvlavelHandlerProfileItems()
    End Sub
    ''' <summary>
    ''' Matches btnPHDisassociate_Click except that it sends the mode "NOTHING" instead of "REMOVE".
    ''' </summary>
    Private Sub btnPHDisassociate2_Click(sender As Object, e As RoutedEventArgs) Handles btnPHDisassociate2.Click
        cboPHSelectProfileCombo.SelectedIndex = -1
        For idx As Integer = 0 To gKHProfileHandlers.SelectedItems.Count - 1
            Dim oHandler As EvlavelHandlerProfileItem = TryCast(gKHProfileHandlers.SelectedItems(idx), EvlavelHandlerProfileItem)
            If oHandler IsNot Nothing Then
                DBCode.ExecuteNonQueryStayConnected("KHCtlRemoveHandlerFromProfile", New String() {oHandler.HandlerCode, "NOTHING", oHandler.ProfileID})
            End If
        Next
        gKHProfileHandlers.ItemsSource = EvlavelHandlerProfileItem.ListEvlavelHandlerProfileItems()
    End Sub

#Region "   Export functionality"

    ''' <summary>
    ''' The SaveFile codes are 0 PDF, 1 TXT, 2 RTF and 3 Excel. Handler exports pass
    ''' gKHProfileHandlersView, and each export runs only when the grid shows at least one row.
    ''' </summary>
    Private Sub bExportPDF_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportPDF.Click
        If gKHProfileHandlers.VisibleRowCount <> 0 Then
            SaveFile(0, gKHProfileHandlersView)
        End If
    End Sub

    Private Sub bExportExcel_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportExcel.Click
        If gKHProfileHandlers.VisibleRowCount <> 0 Then
            SaveFile(3, gKHProfileHandlersView)
        End If
    End Sub

    Private Sub bExportTxt_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportTxt.Click
        If gKHProfileHandlers.VisibleRowCount <> 0 Then
            SaveFile(1, gKHProfileHandlersView)
        End If
    End Sub

    Private Sub bExportRTF_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportRTF.Click
        If gKHProfileHandlers.VisibleRowCount <> 0 Then
            SaveFile(2, gKHProfileHandlersView)
        End If
    End Sub

    ''' <summary>
    ''' The profile-grid exports mirror the handler ones but pass gKHControlProfileView.
    ''' </summary>
    Private Sub bExportPDFProfile_Click(sender As Object, e As RoutedEventArgs) Handles bExportPDFProfileMnu.Click
        If gKHControlProfileGrid.VisibleRowCount <> 0 Then
            SaveFile(0, gKHControlProfileView)
        End If
    End Sub

    Private Sub bExportExcelProfile_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportExcelProfileMnu.Click
        If gKHControlProfileGrid.VisibleRowCount <> 0 Then
            SaveFile(3, gKHControlProfileView)
        End If
    End Sub

    Private Sub bExportTxtProfile_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportTxtProfileMnu.Click
        If gKHControlProfileGrid.VisibleRowCount <> 0 Then
            SaveFile(1, gKHControlProfileView)
        End If
    End Sub

    Private Sub bExportRTFProfile_ItemClick(sender As Object, e As RoutedEventArgs) Handles bExportRTFProfileMnu.Click
        If gKHControlProfileGrid.VisibleRowCount <> 0 Then
            SaveFile(2, gKHControlProfileView)
        End If
    End Sub

    ''' <summary>
    ''' Enables the handler export button only if rows are already selected when the mouse button
    ''' goes down.
    ''' </summary>
    Private Sub gKHProfileHandlers_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles gKHProfileHandlers.MouseDown
        If gKHProfileHandlers.SelectedItems.Count > 0 Then
            bExport.IsEnabled = True
        Else
            bExport.IsEnabled = False
        End If
    End Sub
    'Supports saving in PDF, TXT, RTF and XLS formats
    Public Sub SaveFile(FileType As Integer, _View As TableView)
        Try
            Dim validFiles As New SaveFileDialog

            ' FilterIndex is 1-based, so for Excel, which has two filter entries, 2 preselects
            ' "*.xlsx". The other formats have a single entry.
            validFiles.FilterIndex = 2
            validFiles.RestoreDirectory = True

            Select Case FileType
                Case 0 'PDF
                    validFiles.Filter = "PDF Files|*.pdf"
                Case 1 'TXT
                    validFiles.Filter = "TEXT Files|*.txt"
                Case 2 'RTF
                    validFiles.Filter = "RTF Files|*.rtf"
                Case 3 'Excel
                    validFiles.Filter = "Excel File|*.xls|Excel File|*.xlsx"
            End Select

            ' Win32Wrapper lets the WinForms dialog take the WPF window as its owner. If the user
            ' cancels, nothing is exported and AllowBestFit is left unchanged.
            If validFiles.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Windows.Forms.DialogResult.OK Then
                ' Best fit is enabled only for the export.
                _View.AllowBestFit = True
                Dim sName As String = ""
                sName = validFiles.FileName

                Select Case FileType
                    Case 0 'PDF
                        ' PDF, RTF and both Excel paths render through a PrintableControlLink in
                        ' landscape on B4 paper, fitted to one page width. CreateDocument has to
                        ' run before the Export call so there is a document to write.
                        Dim psPDF As New PrintableControlLink(_View) With {.Landscape = True, .PaperKind = PaperKind.B4}
                        psPDF.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        psPDF.CreateDocument()

                        psPDF.ExportToPdf(sName)
                    Case 1 'TXT
                        ' Text is exported straight from the view, without building a print
                        ' document.
                        _View.ExportToText(sName)
                    Case 2 'RTF
                        Dim psRTF As New PrintableControlLink(_View) With {.Landscape = True, .PaperKind = PaperKind.B4}
                        psRTF.PrintingSystem.Document.AutoFitToPagesWidth = 1
                        psRTF.CreateDocument()

                        psRTF.ExportToRtf(sName)
                    Case 3 'Excel
                        ' For example, "Data.XLS" splits into {"Data", "XLS"}, and the lowercased
                        ' last part matches. "Data" has only one part, so it goes to XLSX.
                        Dim sparts As String() = sName.Split(".")
                        ' Only "xls" after the last dot, in any case, takes the XLS path. Any
                        ' other ending, or no extension, is written as XLSX.
                        If sparts(sparts.Length - 1).ToLower = "xls" Then
                            Dim psXls As New PrintableControlLink(_View) With {.Landscape = True, .PaperKind = PaperKind.B4}
                            psXls.PrintingSystem.Document.AutoFitToPagesWidth = 1
                            psXls.CreateDocument()

                            psXls.ExportToXls(sName)
                        Else
                            Dim psXls As New PrintableControlLink(_View) With {.Landscape = True, .PaperKind = PaperKind.B4}
                            psXls.PrintingSystem.Document.AutoFitToPagesWidth = 1
                            psXls.CreateDocument()

                            psXls.ExportToXlsx(sName)
                        End If
                End Select
                ' Opens the exported file with its default application, but only when the file is
                ' found at the trimmed path.
                If KHNetworkSecurity.NetworkSecurity.FileExists(sName.Trim) Then
                    System.Diagnostics.Process.Start(sName)
                End If
                _View.AllowBestFit = False
            End If

            validFiles = Nothing
        Catch ex As Exception
            ' Any exception in this block, including one from the dialog or from opening the file,
            ' resets best fit and shows the same "FileCannotCreate" message.
            _View.AllowBestFit = False
            Dim saButtons As New List(Of String)
            saButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(m_oME, ResCode.GetResourceString("FileCannotCreate"), "Reserve Ledger", MessageDialog.IconType.Critical, saButtons, Nothing, MessageDialog.MessageFormButtons.Vert)
            saButtons = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Enables the profile export menu only if rows are already selected when the mouse button goes
    ''' down.
    ''' </summary>
    Private Sub gKHControlProfile_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles gKHControlProfileGrid.MouseDown
        If gKHControlProfileGrid.SelectedItems.Count > 0 Then
            bExportProfileMnu.IsEnabled = True
        Else
            bExportProfileMnu.IsEnabled = False
        End If
    End Sub
#End Region


#End Region

End Class
