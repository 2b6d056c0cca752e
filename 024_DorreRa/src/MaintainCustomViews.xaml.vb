' Dialog for defining named column views over stored data. A combo box picks an existing view, or
' the add area starts a new one, and columns move between an available list and an included list,
' with a search box filtering the available list. moIncludedColumns and moExcludedColumns hold the
' working state, and every move rebinds the list views and re-runs SearchExcludedColumns so the
' filtered list stays in step. Saving turns the included columns into XML and sends it with the
' name, description and where clause to one SQL statement fetched by key, first in preview mode to
' check that it yields at least one column and then for real. The preview tab runs the same
' preview call and shows its rows, and export saves the view, writes a template workbook and
' rewrites its connection so it reads that view.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Data.OleDb
Imports KHSkins
Imports KHNetworkSecurity
Imports System.Windows.Media
Imports System.ComponentModel
''' <summary>
''' Interaction logic for MaintainCustomViews.xaml
''' </summary>
Partial Public Class MaintainCustomViewsDialog
    Implements IDialog

#Region "Enum"

#End Region

#Region "Variables"

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Columns currently in the view, in the order RunViewQuery writes them; bound to lvVColumns
    ''' and replaced wholesale whenever a view is chosen, started or cleared.
    ''' </summary>
    Private moIncludedColumns As New Generic.List(Of UDFViewColumn)
    ''' <summary>
    ''' Columns that can still be added, shown in lvAColumns directly or through the filtered copy;
    ''' RemoveColumns inserts returning columns so an ordering by FilePrefix then FieldName is kept.
    ''' </summary>
    Private moExcludedColumns As New Generic.List(Of UDFViewColumn)
    ''' <summary>
    ''' The subset of moExcludedColumns matching the search text, or the very same list object when
    ''' the search box is empty.
    ''' </summary>
    Private moSearchedExcludedColumns As New Generic.List(Of UDFViewColumn)
    ''' <summary>
    ''' Shared key for GetExcludedItem, because a List.Find predicate receives only the item; it
    ''' must be set just before each Find call, and being Shared it is one value for every instance
    ''' of the dialog.
    ''' </summary>
    Private Shared moGetItem As UDFViewColumn
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Set True only after the saving call in btnUpdateView_Click returns; btnExportView_Click
    ''' reads it to decide whether to go on.
    ''' </summary>
    Private mbViewUpdated As Boolean

#End Region

#Region "Enums"

#End Region

#Region "Structures"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Shared search text read by Search, set just before FindAll for the same reason as moGetItem.
    ''' </summary>
    Private Shared msSearchValue As String
    ''' <summary>
    ''' Filters the available list by sForText and always assigns the result to lvAColumns, so each
    ''' caller that changes moExcludedColumns calls this afterwards. For "amt", a column with
    ''' FieldName "AmtDue" or Prompt "Total AMT" is kept, because both sides are lowered before the
    ''' substring test.
    ''' </summary>
    Private Sub SearchExcludedColumns(ByVal sForText As String)
        If String.IsNullOrEmpty(sForText) Then
            ' With no search text the full list itself is shown, so later inserts and removals on
            ' moExcludedColumns need only a rebind, not a new filter.
            moSearchedExcludedColumns = moExcludedColumns
            lvAColumns.ItemsSource = moExcludedColumns
            Return
        End If
        msSearchValue = sForText
        moSearchedExcludedColumns = moExcludedColumns.FindAll(AddressOf Search)
        lvAColumns.ItemsSource = moSearchedExcludedColumns
    End Sub
#End Region


#Region "Methods"

#End Region

#Region "Properties"

#End Region

#Region "Events"

#End Region

#Region "Event Handlers"

#End Region

    ''' <summary>
    ''' Predicate for FindAll: true when msSearchValue occurs anywhere in FieldName, otherwise
    ''' anywhere in Prompt, ignoring case.
    ''' </summary>
    Private Shared Function Search(ByVal oUDFViewColumn As UDFViewColumn) As Boolean
        If oUDFViewColumn.FieldName.ToLower.IndexOf(msSearchValue.ToLower) > -1 Then
            Return True
        ElseIf oUDFViewColumn.Prompt.ToLower.IndexOf(msSearchValue.ToLower) > -1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' GetExcludedItem
    ''' </summary>
    Private Shared Function GetExcludedItem(ByVal oUDFViewColumn As UDFViewColumn) As Boolean
        ' Matches on FilePrefix and FieldName together rather than on the object reference, so two
        ' columns with the same field name under different prefixes stay distinct.
        If moGetItem.FilePrefix = oUDFViewColumn.FilePrefix AndAlso moGetItem.FieldName = oUDFViewColumn.FieldName Then Return True
        Return False
    End Function

#Region "Constructors"

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' Fills the view picker once the dialog has loaded; cmView_SelectionChanged does the rest
        ' when a view is picked.
        cmView.ItemsSource = UDFView.ListUDFViews
    End Sub

    ''' <summary>
    ''' Cancelled
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' HandleAccepted 
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' Cancelled is set before Close so code reading it after the dialog closes sees the
        ' outcome.
        Cancelled = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' HandleCancel
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' KillMyTimers
    ''' </summary>
    ''' <param name="bClearPreview"></param>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    ''' <summary>
    ''' SaveWindowState
    ''' </summary>
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Public Sub New()
        InitializeComponent()
        dcLoad.DoLoaded(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Loads the chosen view into the detail panel, or hides the panel and empties both column
    ''' lists when nothing, or an item that is not a UDFView, is selected. Other handlers that clear
    ''' cmView's selection come through here as the empty case.
    ''' </summary>
    Private Sub cmView_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cmView.SelectionChanged
        Dim oView As UDFView
        If cmView.SelectedItem Is Nothing Then
            gViewDetails.Visibility = Visibility.Collapsed
            moIncludedColumns = New Generic.List(Of UDFViewColumn)
            moExcludedColumns = New Generic.List(Of UDFViewColumn)
            lvVColumns.ItemsSource = moIncludedColumns
            SearchExcludedColumns(tbSearchAvailable.Text.Trim)
            Return
        End If

        oView = TryCast(cmView.SelectedItem, UDFView)
        If oView Is Nothing Then
            gViewDetails.Visibility = Visibility.Collapsed
            moIncludedColumns = New Generic.List(Of UDFViewColumn)
            moExcludedColumns = New Generic.List(Of UDFViewColumn)
            lvVColumns.ItemsSource = moIncludedColumns
            SearchExcludedColumns(tbSearchAvailable.Text.Trim)
            Return
        End If

        ' For an existing view the name box is made read-only and tinted, since txtName.Text is
        ' what RunViewQuery and btnDeleteView_Click send as the Name parameter and what
        ' btnUpdateView_Click uses to reselect the view afterwards.
        txtName.Text = oView.Name
        txtName.IsHitTestVisible = False
        txtName.Focusable = False
        txtName.Background = SystemColors.InfoBrush
        txtDescription.Text = oView.Description
        txtWhereClause.Text = oView.WhereClause

        ' Existing-view mode: Update, Delete and Export shown, Add hidden;
        ' gAddNewView_MouseLeftButtonUp sets the opposite state.
        btnAddNewView.Visibility = Visibility.Collapsed
        btnDeleteView.Visibility = Visibility.Visible
        btnUpdateView.Visibility = Visibility.Visible
        btnExportView.Visibility = Visibility.Visible
        gViewDetails.Visibility = Visibility.Visible

        ' Both lists are reloaded for the view name, discarding any unsaved column moves.
        moIncludedColumns = UDFViewColumn.ListUDFViewColumns(oView.Name)
        moExcludedColumns = UDFViewColumn.ListAvailableUDFViewColumns(oView.Name)

        lvVColumns.ItemsSource = moIncludedColumns
        SearchExcludedColumns(tbSearchAvailable.Text.Trim)
    End Sub

    Private Sub gAddNewView_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles gAddNewView.MouseLeftButtonUp
        ' Clearing the selection first runs the empty case of cmView_SelectionChanged; the fields
        ' below are set after it so that reset does not undo them.
        cmView.SelectedItem = Nothing
        Globals.FWDoEvents()
        txtName.Text = String.Empty
        txtName.IsHitTestVisible = True
        txtName.Focusable = True
        txtName.Background = Brushes.White
        txtDescription.Text = String.Empty
        txtWhereClause.Text = String.Empty
        btnAddNewView.Visibility = Visibility.Visible
        btnDeleteView.Visibility = Visibility.Collapsed
        btnUpdateView.Visibility = Visibility.Collapsed
        btnExportView.Visibility = Visibility.Collapsed
        gViewDetails.Visibility = Visibility.Visible
        moIncludedColumns = New Generic.List(Of UDFViewColumn)
        ' An empty view name is passed because no view exists yet for the new column set.
        moExcludedColumns = UDFViewColumn.ListAvailableUDFViewColumns(String.Empty)
        lvVColumns.ItemsSource = moIncludedColumns
        SearchExcludedColumns(tbSearchAvailable.Text.Trim)
    End Sub

    ''' <summary>
    ''' Resets the panel explicitly as well, because when cmView already has no selection, setting
    ''' it to Nothing raises no SelectionChanged and the reset there would not run.
    ''' </summary>
    Private Sub btnCancelView_Click(sender As Object, e As RoutedEventArgs) Handles btnCancelView.Click
        cmView.SelectedItem = Nothing
        Globals.FWDoEvents()
        gViewDetails.Visibility = Visibility.Collapsed
        moIncludedColumns = New Generic.List(Of UDFViewColumn)
        moExcludedColumns = New Generic.List(Of UDFViewColumn)
        lvVColumns.ItemsSource = moIncludedColumns
        SearchExcludedColumns(tbSearchAvailable.Text.Trim)
    End Sub

    Private Sub tbSearchAvailable_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbSearchAvailable.TextChanged
        SearchExcludedColumns(tbSearchAvailable.Text.Trim)
    End Sub

    ''' <summary>
    ''' Moves the selected available columns to the end of the included list, in selection order.
    ''' </summary>
    Private Sub gInclude_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles gInclude.MouseLeftButtonUp
        Dim oArrAdd As New Generic.List(Of UDFViewColumn)

        If lvAColumns.SelectedItems Is Nothing Then Return
        If lvAColumns.SelectedItems.Count = 0 Then Return

        ' The selection is copied first so the loop below works on a fixed snapshot while
        ' moExcludedColumns, which may be lvAColumns' own source, is changed.
        For Each oItem In lvAColumns.SelectedItems
            oArrAdd.Add(TryCast(oItem, UDFViewColumn))
        Next
        For Each oTmpColumn In oArrAdd
            moIncludedColumns.Add(oTmpColumn)
            moGetItem = oTmpColumn
            Dim oToBeDeleted As UDFViewColumn = Nothing
            Try
                ' Looks the column up by key in the full available list, whichever list lvAColumns
                ' was showing; an exception from Find leaves oToBeDeleted as Nothing, and the
                ' column stays included.
                oToBeDeleted = moExcludedColumns.Find(AddressOf GetExcludedItem)
            Catch ex As Exception

            End Try
            If oToBeDeleted IsNot Nothing Then
                moExcludedColumns.Remove(oToBeDeleted)
            End If
        Next
        ' List(Of T) raises no change notifications, so the ListView is detached and reattached to
        ' show the new contents; the same pattern appears wherever the lists are edited.
        lvVColumns.ItemsSource = Nothing
        lvVColumns.ItemsSource = moIncludedColumns
        SearchExcludedColumns(tbSearchAvailable.Text.Trim)
    End Sub

    ''' <summary>
    ''' Collects the selected included columns and hands them to RemoveColumns, the same path the
    ''' context menu's Remove uses.
    ''' </summary>
    Private Sub gExclude_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles gExclude.MouseLeftButtonUp
        Dim oArrRemove As New Generic.List(Of UDFViewColumn)

        If lvVColumns.SelectedItems Is Nothing Then Return
        If lvVColumns.SelectedItems.Count = 0 Then Return

        For Each oItem In lvVColumns.SelectedItems
            oArrRemove.Add(TryCast(oItem, UDFViewColumn))
        Next

        RemoveColumns(oArrRemove)

    End Sub

    ''' <summary>
    ''' Moves each column out of the included list. Columns with FilePrefix "BSP:" are only dropped,
    ''' never returned to the available list. Others go in before the first entry whose FilePrefix
    ''' is greater, or whose FilePrefix ties and FieldName is greater, else at the end. Example:
    ''' available [(A:,X),(B:,M)], returning (A:,Z): at i=0 the prefix ties and X is not greater
    ''' than Z, so i moves on; at i=1 B: is greater, so it lands at index 1, giving
    ''' [(A:,X),(A:,Z),(B:,M)]. An exact key match is passed over, so the column lands after it.
    ''' </summary>
    Private Sub RemoveColumns(oSelectedList As Generic.List(Of UDFViewColumn))


        ' Detached before the loop so lvVColumns does not display moIncludedColumns while items
        ' are being removed from it.
        lvVColumns.ItemsSource = Nothing
        For Each oTmpColumn As UDFViewColumn In oSelectedList

            If oTmpColumn.FilePrefix <> "BSP:" Then
                Dim i As Integer = 0
                Dim bAdded As Boolean = False
                While i < moExcludedColumns.Count


                    If moExcludedColumns(i).FilePrefix >= oTmpColumn.FilePrefix Then
                        If moExcludedColumns(i).FilePrefix > oTmpColumn.FilePrefix Then
                            moExcludedColumns.Insert(i, oTmpColumn)
                            bAdded = True
                            Exit While
                        End If

                        If moExcludedColumns(i).FieldName >= oTmpColumn.FieldName Then
                            If moExcludedColumns(i).FieldName > oTmpColumn.FieldName Then
                                moExcludedColumns.Insert(i, oTmpColumn)

                                bAdded = True
                                Exit While
                            End If
                        End If
                    End If
                    i = i + 1
                End While
                If Not bAdded Then
                    moExcludedColumns.Add(oTmpColumn)
                End If
            End If
            moIncludedColumns.Remove(oTmpColumn)
        Next
        lvVColumns.ItemsSource = moIncludedColumns
        SearchExcludedColumns(tbSearchAvailable.Text.Trim)

    End Sub

    ''' <summary>
    ''' Handles both Add and Update. The view is first run in preview mode. Only a result whose
    ''' first table has at least one column counts as valid, and anything else shows
    ''' InvalidCustomView without saving. If the saving call throws, the exception leaves this
    ''' handler with mbViewUpdated still False.
    ''' </summary>
    Private Sub btnUpdateView_Click(sender As Object, e As RoutedEventArgs) Handles btnAddNewView.Click, btnUpdateView.Click
        Dim oViewData As DataSet = Nothing
        mbViewUpdated = False

        oViewData = RunViewQuery(True)
        If oViewData Is Nothing Then
            InvalidCustomView()
            Return
        End If
        If oViewData.Tables Is Nothing Then
            Try
                oViewData.Dispose()
            Catch
            End Try
            oViewData = Nothing
            InvalidCustomView()
            Return
        End If
        If oViewData.Tables.Count = 0 Then
            Try
                oViewData.Dispose()
            Catch
            End Try
            oViewData = Nothing
            InvalidCustomView()
            Return
        End If
        If oViewData.Tables(0).Columns Is Nothing Then
            Try
                oViewData.Dispose()
            Catch
            End Try
            oViewData = Nothing
            InvalidCustomView()
            Return
        End If
        If oViewData.Tables(0).Columns.Count = 0 Then
            Try
                oViewData.Dispose()
            Catch
            End Try
            oViewData = Nothing
            InvalidCustomView()
            Return
        End If

        ' Same parameters again with ForPreview False, which runs the statement through
        ' ExecuteNonQuery to store the view.
        RunViewQuery(False)
        mbViewUpdated = True

        Dim sName = txtName.Text.Trim

        ' The picker is refilled and the saved view reselected by name, which runs
        ' cmView_SelectionChanged and reloads both lists and the buttons; for a new view this
        ' switches the panel into existing-view mode.
        Dim oAllViews As Generic.List(Of UDFView) = UDFView.ListUDFViews()
        cmView.ItemsSource = oAllViews
        For Each oUDFView As UDFView In oAllViews
            If oUDFView.Name = sName Then
                cmView.SelectedItem = oUDFView
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' RunViewQuery
    ''' </summary>
    Private Function RunViewQuery(bForPreview As Boolean) As DataSet
        ' Builds XML from moIncludedColumns in list order and runs the CreateUDFView statement.
        ' Example: a column with FilePrefix "P:", FieldName "Amount" and Format "0.00" becomes
        ' <FieldName format="0.00">P:Amount</FieldName> under a <UDFS> root.
        Dim oXMLDoc As Xml.XmlDocument
        Dim oXMLPrefs As Xml.XmlElement
        Dim oXMLPref As Xml.XmlElement
        Dim oXMLAttribute As Xml.XmlAttribute

        oXMLDoc = New Xml.XmlDocument
        oXMLPrefs = oXMLDoc.CreateElement("UDFS")
        oXMLDoc.AppendChild(oXMLPrefs)

        For Each oTmpColumn In moIncludedColumns

            oXMLPref = oXMLDoc.CreateElement("FieldName")
            ' A column carrying its own SQL statement is written as "BSP:" plus its alias, with
            ' the statement in a sqlstatement attribute; without an alias it is left out of the
            ' document.
            If String.IsNullOrEmpty(oTmpColumn.SQLSTATEMENT) Then
                oXMLPref.InnerText = oTmpColumn.FilePrefix & oTmpColumn.FieldName
                oXMLPrefs.AppendChild(oXMLPref)
            Else
                oXMLPref.InnerText = "BSP:" & oTmpColumn.FieldAlias
                If (Not String.IsNullOrEmpty(oTmpColumn.FieldAlias)) Then
                    oXMLPrefs.AppendChild(oXMLPref)
                End If
            End If
            If (Not String.IsNullOrEmpty(oTmpColumn.Format)) Then
                oXMLAttribute = oXMLDoc.CreateAttribute("format")
                oXMLAttribute.Value = oTmpColumn.Format
                oXMLPref.Attributes.SetNamedItem(oXMLAttribute)
            End If
            If (Not String.IsNullOrEmpty(oTmpColumn.FieldAlias)) Then
                oXMLAttribute = oXMLDoc.CreateAttribute("alias")
                oXMLAttribute.Value = oTmpColumn.FieldAlias
                oXMLPref.Attributes.SetNamedItem(oXMLAttribute)
            End If
            If (Not String.IsNullOrEmpty(oTmpColumn.SQLSTATEMENT)) Then
                oXMLAttribute = oXMLDoc.CreateAttribute("sqlstatement")
                oXMLAttribute.Value = oTmpColumn.SQLSTATEMENT
                oXMLPref.Attributes.SetNamedItem(oXMLAttribute)
            End If
        Next

        ' OleDb binds parameters by position, so the order of this array has to match the
        ' placeholders in the CreateUDFView statement; size -1 is given to the XML and where
        ' clause, which have no fixed length.
        Dim prmXML As New OleDbParameter("XML", OleDbType.VarChar, -1)
        prmXML.Value = oXMLDoc.OuterXml()
        Dim prmName As New OleDbParameter("Name", OleDbType.VarWChar, 120)
        prmName.Value = txtName.Text
        Dim prmDescription As New OleDbParameter("Description", OleDbType.VarWChar, 500)
        prmDescription.Value = txtDescription.Text
        Dim prmWhereClause As New OleDbParameter("WhereClause", OleDbType.VarWChar, -1)
        prmWhereClause.Value = txtWhereClause.Text
        Dim prmForPreview As New OleDbParameter("ForPreview", OleDbType.Boolean)
        prmForPreview.Value = bForPreview
        Dim parameters() = New OleDbParameter() {prmXML, prmName, prmDescription, prmWhereClause, prmForPreview}
        Dim dsResult As DataSet

        dsResult = Nothing
        ' In preview mode any failure is swallowed and Nothing returned, which callers show as an
        ' invalid view; in save mode exceptions propagate and the function returns Nothing.
        If bForPreview = False Then
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CreateUDFView"), parameters, True)
        Else
            Try
                dsResult = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CreateUDFView"), parameters, True)
            Catch
            End Try
        End If
        Return dsResult
    End Function


    ''' <summary>
    ''' Deletes by the name in txtName, then refreshes the picker and clears the selection, which
    ''' collapses the panel through cmView_SelectionChanged.
    ''' </summary>
    Private Sub btnDeleteView_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteView.Click
        Dim prmName As New OleDbParameter("Name", OleDbType.VarWChar, 120)
        prmName.Value = txtName.Text
        Dim parameters() = New OleDbParameter() {prmName}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteUDFView"), parameters, True)

        cmView.ItemsSource = UDFView.ListUDFViews
        cmView.SelectedItem = Nothing

    End Sub

    Private Sub btnExportView_Click(sender As Object, e As RoutedEventArgs) Handles btnExportView.Click
        ' Export always saves the current edits first; when the preview check fails, that call has
        ' already shown its message, so this just stops.
        btnUpdateView_Click(sender, e)
        If Not mbViewUpdated Then Return

        Dim oFileDialog As System.Windows.Forms.SaveFileDialog = Nothing
        Try
            oFileDialog = New System.Windows.Forms.SaveFileDialog()
            oFileDialog.FilterIndex = 2
            oFileDialog.RestoreDirectory = True
            oFileDialog.Filter = "Excel File|*.xlsx"
            ' Win32Wrapper supplies the WPF window as owner of the Windows Forms dialog. Any
            ' exception from ExportView, including the rethrown write and archive-save failures,
            ' ends in the catch below with the FileCannotCreate message.
            If oFileDialog.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = System.Windows.Forms.DialogResult.OK Then
                Dim sFileName As String = ""
                sFileName = oFileDialog.FileName
                ExportView(sFileName, txtName.Text)
            End If

            oFileDialog.Dispose()
            oFileDialog = Nothing
        Catch ex As Exception
            If oFileDialog IsNot Nothing Then
                Try
                    oFileDialog.Dispose()
                Catch
                End Try
                oFileDialog = Nothing
            End If
            Dim slButtons As Generic.List(Of String) = New Generic.List(Of String)
            slButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCannotCreate"), "Custom Views", MessageDialog.IconType.Critical, slButtons, Nothing, 1)
            slButtons = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' ExportView
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <param name="sViewName"></param>
    Private Sub ExportView(sFileName As String, sViewName As String)
        ' Writes the embedded template workbook to sFileName, then edits two parts of it as a zip
        ' archive. docProps/core.xml gets the current handler name and dtTimeStamp, and
        ' xl/connections.xml gets a command reading the view and a connection string for the
        ' current database. dtTimeStamp is taken once so the document properties and the file's
        ' own times agree. When the temp folder or archive cannot be set up, the method returns
        ' with the unedited template in place and no message.
        Dim dtTimeStamp As DateTime = DateTime.Now
        Try
            ' if the file exists, lets extract data to connection string. if not, ignore.
            NetworkSecurity.FileWriteAllBytes(sFileName, Globals.GetEmbeddedResourceBytes("UDFViewOutput.xlsx"))
        Catch
            ' Rethrown so btnExportView_Click shows its file-creation message.
            Throw
        End Try

        If IO.File.Exists(sFileName) Then
            Dim sExtractionPath As String = String.Empty
            Try
                sExtractionPath = Globals.EvlavelTempFolderPath
            Catch
                Return
            End Try

            If (Not IO.Directory.Exists(sExtractionPath)) Then
                Try
                    IO.Directory.CreateDirectory(sExtractionPath)
                Catch
                    Return
                End Try
            End If

            ' Parts are extracted under an "exportview" subfolder of the temp path, overwriting
            ' copies left by an earlier export.
            sExtractionPath = IO.Path.Combine(sExtractionPath, "exportview")
            If (Not IO.Directory.Exists(sExtractionPath)) Then
                Try
                    IO.Directory.CreateDirectory(sExtractionPath)
                Catch
                    Return
                End Try
            End If

            Dim oZipFile As Ionic.Zip.ZipFile = Nothing
            Try
                oZipFile = New Ionic.Zip.ZipFile(sFileName)
            Catch ex As Exception

                Return
            End Try
            If oZipFile IsNot Nothing Then

                Try
                    ' Extracts the archive's docProps/core.xml to
                    ' sExtractionPath\docProps\core.xml, the path checked next; if the part is
                    ' missing or extraction fails, the edit below is skipped.
                    oZipFile.ExtractSelectedEntries("core.xml", "docProps", sExtractionPath, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Catch
                End Try
                If System.IO.File.Exists(IO.Path.Combine(sExtractionPath, "docProps", "core.xml")) Then
                    Dim oXMLDoc As Xml.XmlDocument

                    oXMLDoc = New Xml.XmlDocument
                    oXMLDoc.Load(IO.Path.Combine(sExtractionPath, "docProps", "core.xml"))
                    Dim nsmgr As Xml.XmlNamespaceManager = New Xml.XmlNamespaceManager(oXMLDoc.NameTable)
                    nsmgr.AddNamespace("cp", "http://schemas.openxmlformats.org/package/2006/metadata/core-properties")
                    nsmgr.AddNamespace("dc", "http://purl.org/dc/elements/1.1/")
                    nsmgr.AddNamespace("dcterms", "http://purl.org/dc/terms/")

                    Dim oRoot As Xml.XmlNode = oXMLDoc.SelectSingleNode("cp:coreProperties", nsmgr)
                    oRoot.SelectSingleNode("dc:creator", nsmgr).InnerText = CurrentUser.msCurrentHandlerName
                    oRoot.SelectSingleNode("cp:lastModifiedBy", nsmgr).InnerText = CurrentUser.msCurrentHandlerName
                    ' Written as yyyy-MM-ddTHH:mm:ssZ from dtTimeStamp (DateTime.Now) in UTC.
                    oRoot.SelectSingleNode("dcterms:created", nsmgr).InnerText = dtTimeStamp.ToUniversalTime.ToString("yyyy-MM-dd") & "T" & dtTimeStamp.ToUniversalTime.ToString("HH:mm:ss") & "Z"
                    oRoot.SelectSingleNode("dcterms:modified", nsmgr).InnerText = dtTimeStamp.ToUniversalTime.ToString("yyyy-MM-dd") & "T" & dtTimeStamp.ToUniversalTime.ToString("HH:mm:ss") & "Z"
                    Try
                        oXMLDoc.Save(IO.Path.Combine(sExtractionPath, "docProps", "core.xml"))
                        ' UpdateFile replaces the entry in the archive's docProps folder; the
                        ' change reaches the file only when Save runs below.
                        oZipFile.UpdateFile(IO.Path.Combine(sExtractionPath, "docProps", "core.xml"), "docProps")
                    Catch
                    End Try
                End If
                Try
                    oZipFile.ExtractSelectedEntries("connections.xml", "xl", sExtractionPath, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Catch
                End Try

                If System.IO.File.Exists(IO.Path.Combine(sExtractionPath, "xl", "connections.xml")) Then
                    Dim oXMLDoc As Xml.XmlDocument

                    oXMLDoc = New Xml.XmlDocument
                    oXMLDoc.Load(IO.Path.Combine(sExtractionPath, "xl", "connections.xml"))
                    Dim nsmgr As Xml.XmlNamespaceManager = New Xml.XmlNamespaceManager(oXMLDoc.NameTable)
                    nsmgr.AddNamespace("xl", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")

                    Dim oRoot As Xml.XmlNode = oXMLDoc.SelectSingleNode("xl:connections", nsmgr)

                    ' Every connection in the template is pointed at this view.
                    For Each oConnection As Xml.XmlNode In oRoot.SelectNodes("xl:connection", nsmgr)
                        CType(oConnection.Attributes.GetNamedItem("description"), Xml.XmlAttribute).Value = "Export"
                        CType(oConnection.Attributes.GetNamedItem("name"), Xml.XmlAttribute).Value = "Export for View"
                        Dim oDBPr As Xml.XmlNode = oConnection.SelectSingleNode("xl:dbPr", nsmgr)
                        ' A ] in the view name is doubled so it stays inside the bracketed
                        ' identifier: view "Q]1" gives SELECT * FROM [dbo].[ky_VUDF_Q]]1].
                        CType(oDBPr.Attributes.GetNamedItem("command"), Xml.XmlAttribute).Value = "SELECT * FROM [dbo].[ky_VUDF_" & Replace(sViewName, "]", "]]") & "]"

                        Dim oConnectionString As Xml.XmlAttribute = CType(oDBPr.Attributes.GetNamedItem("connection"), Xml.XmlAttribute)

                        ' looks like provider is not always specified - if it is not we will pull it out of where we can find it.
                        Dim sConnectionString = DBCode.moKHD.EvlavelConnection.ConnectionString

                        Dim sProvider As String = String.Empty
                        sProvider = DBCode.moKHD.EvlavelConnection().Provider
                        ' When the connection reports no provider, the value is cut from the
                        ' connection string. For "Provider=X;Data Source=S", "provider" is found
                        ' at 0 and "=" at 8, so tPos becomes 9; ";" is at 10, and Substring(9, 1)
                        ' gives "X". Without a following ";" the rest of the string is taken. The
                        ' lowercase copy only locates the keyword; the value keeps its case.
                        Dim tPos = sConnectionString.ToLower.IndexOf("provider")
                        Dim tNextPos = -1
                        If String.IsNullOrEmpty(sProvider) AndAlso tPos > -1 Then
                            tPos = sConnectionString.IndexOf("=", tPos)
                            If tPos > -1 Then
                                tPos += 1
                                tNextPos = sConnectionString.IndexOf(";", tPos)
                                If tNextPos > -1 Then
                                    sProvider = sConnectionString.Substring(tPos, tNextPos - tPos)
                                Else
                                    sProvider = sConnectionString.Substring(tPos)
                                End If
                            End If
                        End If
                        ' Built fresh rather than copied, with Windows integrated security and
                        ' this machine's name as workstation ID, so the workbook connects under
                        ' the Windows identity of whoever opens it.
                        oConnectionString.Value = "Provider=" & sProvider & ";"
                        oConnectionString.Value &= "Integrated Security=SSPI;Persist Security Info=True;Initial Catalog="
                        oConnectionString.Value &= DBCode.moKHD.EvlavelConnection.Database & ";"
                        oConnectionString.Value &= "Data Source="
                        oConnectionString.Value &= DBCode.moKHD.EvlavelConnection.DataSource & ";"
                        oConnectionString.Value &= "Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;Workstation ID="
                        oConnectionString.Value &= System.Environment.MachineName & ";Use Encryption for Data=False;Tag with column collation when possible=False"

                    Next

                    Try
                        oXMLDoc.Save(IO.Path.Combine(sExtractionPath, "xl", "connections.xml"))
                        oZipFile.UpdateFile(IO.Path.Combine(sExtractionPath, "xl", "connections.xml"), "xl")
                    Catch
                    End Try
                End If
                ' Save writes both updated parts into sFileName; on failure the archive is
                ' disposed and the exception rethrown to btnExportView_Click.
                Try
                    oZipFile.Save()
                Catch
                    Try
                        oZipFile.Dispose()
                    Catch
                    End Try
                    Throw
                End Try
                Try
                    oZipFile.Dispose()
                Catch
                End Try
                oZipFile = Nothing
                ' Set after the archive is closed, because saving the archive rewrites the file
                ' and would move its times.
                System.IO.File.SetCreationTime(sFileName, dtTimeStamp)
                System.IO.File.SetLastWriteTime(sFileName, dtTimeStamp)
                ' ok, now advise success
                Dim slButtons As Generic.List(Of String) = New Generic.List(Of String)
                slButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ExcelViewCreatedSuccessfully"), ResCode.GetResourceString("ExcelViewCreatedSuccessfullyHeader"), MessageDialog.IconType.Information, slButtons, Nothing, 1)
                slButtons = Nothing

                ' Opens the finished file with the program the shell associates with .xlsx.
                Process.Start(sFileName)


            End If
        End If
    End Sub

#Region "ContextMenuHandlers"

    ''' <summary>
    ''' The column list's menu items; the menu is a resource of the list, so its names make no
    ''' fields of the window.
    ''' </summary>
    Private ReadOnly Property mnuVRemove As MenuItem
        Get
            Return CType(LogicalTreeHelper.FindLogicalNode(CType(lvVColumns.Resources("lvColumnsCM"), ContextMenu), "mnuVRemove"), MenuItem)
        End Get
    End Property

    ''' <summary>
    ''' Looked up on each access like mnuVRemove; since the menu is one resource instance, a Tag set
    ''' through one access is read back through the next.
    ''' </summary>
    Private ReadOnly Property mnuVEdit As MenuItem
        Get
            Return CType(LogicalTreeHelper.FindLogicalNode(CType(lvVColumns.Resources("lvColumnsCM"), ContextMenu), "mnuVEdit"), MenuItem)
        End Get
    End Property

    ''' <summary>
    ''' Runs when Remove is chosen; lvVColumns_ContextMenuOpening put the row's column in the Tag.
    ''' Both Tags are cleared before removing so a later click cannot act on a stale item.
    ''' </summary>
    Private Sub RemoveThisItem(sender As Object, e As RoutedEventArgs)
        If sender Is mnuVRemove AndAlso mnuVRemove.Tag IsNot Nothing Then
            Dim oToBeRemoved As Generic.List(Of UDFViewColumn) = New Generic.List(Of UDFViewColumn)
            oToBeRemoved.Add(CType(mnuVRemove.Tag, UDFViewColumn))
            mnuVRemove.Tag = Nothing
            mnuVEdit.Tag = Nothing
            RemoveColumns(oToBeRemoved)
        End If
    End Sub

    ''' <summary>
    ''' Opens the column editor on the right-clicked column, offered only for "BSP:" columns. On OK
    ''' nothing in moIncludedColumns is replaced; the list is rebound and the dialog's
    ''' MyUDFViewColumn selected.
    ''' </summary>
    Private Sub EditThisItem(sender As Object, e As RoutedEventArgs)
        If sender Is mnuVEdit AndAlso mnuVEdit.Tag IsNot Nothing Then
            Dim oColumnManager As CustomViewColumnDialog = New CustomViewColumnDialog(CType(mnuVEdit.Tag, UDFViewColumn))
            oColumnManager.Owner = Window.GetWindow(Me)
            oColumnManager.ShowDialog()
            If (Not oColumnManager.Cancelled) Then
                lvVColumns.ItemsSource = Nothing
                lvVColumns.ItemsSource = moIncludedColumns
                lvVColumns.SelectedItem = oColumnManager.MyUDFViewColumn
            End If
            oColumnManager = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Works out which row was right-clicked and sets up the menu. Both Tags are reset first so a
    ''' click outside a row leaves no earlier item behind.
    ''' </summary>
    Private Sub lvVColumns_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles lvVColumns.ContextMenuOpening
        mnuVEdit.Tag = Nothing
        mnuVRemove.Tag = Nothing
        If e.OriginalSource Is Nothing Then
            mnuVEdit.Visibility = Visibility.Collapsed
            mnuVRemove.Visibility = Visibility.Collapsed
            Return
        End If

        Dim oSourceItem As UDFViewColumn = Nothing
        Try
            ' OriginalSource is typed Object, so DataContext is resolved late-bound; an element
            ' without that member throws, which is caught and treated as no row.
            oSourceItem = TryCast(e.OriginalSource.DataContext, UDFViewColumn)
        Catch
        End Try

        If oSourceItem Is Nothing Then
            mnuVEdit.Visibility = Visibility.Collapsed
            mnuVRemove.Visibility = Visibility.Collapsed
            Return
        End If


        mnuVRemove.Visibility = Visibility.Visible
        mnuVRemove.Tag = oSourceItem

        ' Remove is offered for every column, Edit only for columns with FilePrefix "BSP:".
        If oSourceItem.FilePrefix = "BSP:" Then
            mnuVEdit.Visibility = Visibility.Visible
            mnuVEdit.Tag = oSourceItem
        Else
            mnuVEdit.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Creates a column through CustomViewColumnDialog and appends it to the included list only; it
    ''' never enters moExcludedColumns.
    ''' </summary>
    Private Sub AddItem(sender As Object, e As RoutedEventArgs)
        Dim oColumnManager As CustomViewColumnDialog = New CustomViewColumnDialog(Nothing)
        oColumnManager.Owner = Window.GetWindow(Me)
        oColumnManager.ShowDialog()
        If (Not oColumnManager.Cancelled) Then

            lvVColumns.ItemsSource = Nothing

            moIncludedColumns.Add(oColumnManager.MyUDFViewColumn)
            lvVColumns.ItemsSource = moIncludedColumns
            lvVColumns.SelectedItem = oColumnManager.MyUDFViewColumn
        End If
        oColumnManager = Nothing

    End Sub

#End Region

    ''' <summary>
    ''' SelectionChanged is routed, so selections in the combo box or list views inside the tabs
    ''' also arrive here; the TryCast on e.Source keeps only the tab control's own changes. Any tab
    ''' change clears the preview rows.
    ''' </summary>
    Private Sub TabChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim oTabControl As TabControl = Nothing

        oTabControl = TryCast(e.Source, TabControl)
        If oTabControl IsNot Nothing Then
            lvPreview.ItemsSource = Nothing
            ' Tab index 1 is the preview. It needs a view chosen in cmView, so an unsaved new view
            ' is refused and the tab forced back to 0. The preview runs the current, unsaved
            ' columns and fields, not the stored view.
            If oTabControl.SelectedIndex = 1 Then
                If cmView.SelectedItem Is Nothing Then
                    oTabControl.SelectedIndex = 0
                    InvalidCustomView()
                    Return
                End If
                Dim oViewData As DataSet = Nothing
                oViewData = RunViewQuery(True)
                If oViewData Is Nothing Then
                    oTabControl.SelectedIndex = 0
                    InvalidCustomView()
                    Return
                End If

                ' Columns from the previous preview are removed so each run shows only the new
                ' result's columns.
                While gvPreview.Columns.Count > 0
                    gvPreview.Columns.RemoveAt(0)
                End While

                If oViewData.Tables Is Nothing Then
                    Try
                        oViewData.Dispose()
                    Catch
                    End Try
                    oViewData = Nothing
                    oTabControl.SelectedIndex = 0
                    InvalidCustomView()
                    Return
                End If
                If oViewData.Tables.Count = 0 Then
                    Try
                        oViewData.Dispose()
                    Catch
                    End Try
                    oViewData = Nothing
                    oTabControl.SelectedIndex = 0
                    InvalidCustomView()
                    Return
                End If
                If oViewData.Tables(0).Columns Is Nothing Then
                    Try
                        oViewData.Dispose()
                    Catch
                    End Try
                    oViewData = Nothing
                    oTabControl.SelectedIndex = 0
                    InvalidCustomView()
                    Return
                End If
                If oViewData.Tables(0).Columns.Count = 0 Then
                    Try
                        oViewData.Dispose()
                    Catch
                    End Try
                    oViewData = Nothing
                    oTabControl.SelectedIndex = 0
                    InvalidCustomView()
                    Return
                End If

                Try
                    ' One GridViewColumn per result column. Only the first underscore in the
                    ' header is doubled: "Net_Amt_Usd" shows as header text "Net__Amt_Usd", while
                    ' the binding keeps the real name "Net_Amt_Usd".
                    For Each Column As Object In oViewData.Tables(0).Columns
                        Dim gridViewColumn As New GridViewColumn
                        Dim sColumnName As String = Column.ColumnName
                        If sColumnName.IndexOf("_") > -1 Then
                            sColumnName = sColumnName.Substring(0, sColumnName.IndexOf("_")) & "_" & sColumnName.Substring(sColumnName.IndexOf("_"))

                        End If
                        gridViewColumn.Header = sColumnName
                        gridViewColumn.DisplayMemberBinding = New Binding(Column.ColumnName)
                        gvPreview.Columns.Add(gridViewColumn)
                    Next

                    ' The DataTable's IListSource list is the row source that the GridView
                    ' bindings read by column name.
                    lvPreview.ItemsSource = CType(oViewData.Tables(0), IListSource).GetList()
                Catch
                    oTabControl.SelectedIndex = 0
                    InvalidCustomView()
                End Try

                Try
                    oViewData.Dispose()
                Catch
                End Try
                oViewData = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared error message for every failed validation or preview path, with one OK button.
    ''' </summary>
    Private Sub InvalidCustomView()
        Dim slButtons As Generic.List(Of String) = New Generic.List(Of String)
        slButtons.Add(KHSkin.GetResourceString("OkButton"))
        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidCustomView"), ResCode.GetResourceString("InvalidCustomViewHeader"), MessageDialog.IconType.Critical, slButtons, Nothing, 1)
        slButtons = Nothing
    End Sub

End Class
