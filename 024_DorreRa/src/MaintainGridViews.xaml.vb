' Shows the grid views saved for the current handler and lets the user tick rows to export them to
' an XML file or import them from one. LoadAvailableView fills dtGridViewList from a SQL statement
' and adds Selection, Status and SharedView columns. Export copies the ticked rows of the grid's
' current source to a file together with its schema. Import reads a file into a clone of that
' table, flags names that already exist, and shows the rows in the same grid; on OK the ticked
' rows are inserted, ReloadLists is raised and the window closes. PageViewState tells the OK
' button which of these modes is active, and import needs dtGridViewList loaded first because it
' copies that table's columns.
Imports DevExpress.Xpf.Grid
Imports System.Xml
Imports System.Linq.Expressions
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows
Imports KHSkins
Imports Microsoft.Win32

Partial Public Class ViewMaintenanceDialog
    Inherits System.Windows.Window
    Implements IDialog
    ''' <summary>
    ''' Shared, so handlers attach to the class rather than to a dialog instance; it is raised after
    ''' ticked imported rows have been inserted.
    ''' </summary>
    Public Shared Event ReloadLists()
    ''' <summary>
    ''' Rows read from an import file; set to Nothing when reading fails, which
    ''' CheckViewNameAlreadyExists treats as nothing to import.
    ''' </summary>
    Dim dtImportList As DataTable
    ''' <summary>
    ''' Ticked rows copied by CheckRecordSelectForAction and ExportViews; these are the rows written
    ''' to the export file.
    ''' </summary>
    Dim dtExportList As DataTable
    ''' <summary>
    ''' Views loaded from the database for the current handler, with the Selection, Status and
    ''' SharedView columns added in LoadAvailableView.
    ''' </summary>
    Dim dtGridViewList As DataTable
    ''' <summary>
    ''' Whatever table the grid currently shows, set by CheckRecordSelectForAction and read by
    ''' ExportViews, so that method must run first.
    ''' </summary>
    Dim dtGridCloneItemSource As DataTable

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Private _Cancelled As Boolean
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub


    Public Sub New()


        ' Initialize components
        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    Dim WithEvents m_oME As DatabaseWindow

    Private m_oGrid As System.Windows.Controls.Grid


    Private Sub MaintainGridViews_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded, Me.Loaded

        LoadAvailableView()


    End Sub


    ''' <summary>
    ''' Walks the children of a group row. Because the grid is grouped by Handler and then
    ''' OwnerName, a group can hold further group rows, and this recurses into them. Each data row
    ''' it reaches gets its Selection cell set in dxgGridViews and is redrawn.
    ''' </summary>
    Private Sub SetIsGroupSelected(ByVal grid As GridControl, ByVal rowHandle As Integer, ByVal value As Boolean)

        For i As Integer = 0 To grid.GetChildRowCount(rowHandle) - 1

            Dim childHandle As Integer = grid.GetChildRowHandle(rowHandle, i)

            If grid.IsGroupRowHandle(childHandle) Then
                SetIsGroupSelected(grid, childHandle, value)
            Else
                dxgGridViews.SetCellValue(childHandle, "Selection", value)
                dxgGridViews.RefreshRow(childHandle)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Mode of the dialog, "View", "Import" or "Export", which btnOk_Click_1 uses to decide between
    ''' closing and importing. It stays empty until the first load.
    ''' </summary>
    Dim PageViewState As String = String.Empty

    ''' <summary>
    ''' Applies the group checkbox value to every data row under each selected row handle, so
    ''' ticking a Handler group ticks all its OwnerName groups as well.
    ''' </summary>
    Private Sub chkGroupSelect_EditValueChanged_1(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)

        For Each rowHandle As Integer In dxgGridViews.GetSelectedRowHandles
            SetIsGroupSelected(dxgGridViews, rowHandle, CBool(e.NewValue))
        Next
    End Sub

    ''' <summary>
    ''' Returns to the list. LoadAvailableView queries the database again and resets the mode to
    ''' "View".
    ''' </summary>
    Private Sub dpViewList_ItemClick_1(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)


        txtActionHeader.Text = ResCode.GetResourceString("AvailableViews")
        btnActionPanel.Visibility = Visibility.Collapsed
        LoadAvailableView()
    End Sub

    ''' <summary>
    ''' Import waits for the OK button, so the action panel is shown; the file is chosen and read at
    ''' once.
    ''' </summary>
    Private Sub dpImportView_ItemClick_1(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        PageViewState = "Import"
        txtActionHeader.Text = ResCode.GetResourceString("ImportViews")
        btnActionPanel.Visibility = Visibility.Visible
        ImportViews()

    End Sub

    ''' <summary>
    ''' Export writes the file straight away, so no OK/Cancel panel is needed.
    ''' </summary>
    Private Sub dpExportView_ItemClick_1(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        PageViewState = "Export"

        txtActionHeader.Text = ResCode.GetResourceString("ExportViews")
        btnActionPanel.Visibility = Visibility.Collapsed

        dxgGridViews.View.FocusedRowHandle = 1


        ' This check also stores the grid's source in dtGridCloneItemSource, which ExportViews
        ' reads, so the order of these calls matters.
        If (CheckRecordSelectForAction()) Then

            ExportViews()
        Else

            Dim vItems As List(Of String) = New List(Of String)()
            vItems.Add(KHSkin.GetResourceString("OkButton"))


            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoRecordSelected"), ResCode.GetResourceString("ExportViews"), MessageDialog.IconType.Exclamation, vItems, , 1)
        End If

    End Sub

    Private Sub btnCancel_Click_1(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Only the "Import" mode does work here. The other modes just close, because export has
    ''' already written its file.
    ''' </summary>
    Private Sub btnOk_Click_1(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        If PageViewState = "View" Then

            Me.Close()

        ElseIf PageViewState = "Import" Then
            ' At least one row must be ticked; CheckViewNameAlreadyExists then inserts the rows
            ' and closes the dialog.
            If (CheckRecordSelectForAction()) Then
                CheckViewNameAlreadyExists()

            Else
                Dim vItems As List(Of String) = New List(Of String)()
                vItems.Add(KHSkin.GetResourceString("OkButton"))


                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoViewSelected"), ResCode.GetResourceString("ImportViews"), MessageDialog.IconType.Exclamation, vItems, , 1)

            End If


        ElseIf PageViewState = "Export" Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' When a view name is edited, the name, control and owner are checked again against the
    ''' database. A True result means the name is free and the status becomes "Success"; otherwise
    ''' it becomes the "already exists" text that the OK check looks for.
    ''' </summary>
    Private Sub dxgGridExportViews_CellValueChanged_1(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        Dim CurrentRowHandle As Integer = dxgGridExportViews.FocusedRowHandle
        If e.Column.FieldName = "View" Then
            If CheckViewNameAlreadyExists(dxgGridViews.GetCellValue(CurrentRowHandle, "View"), dxgGridViews.GetCellValue(CurrentRowHandle, "ControlName"), dxgGridViews.GetCellValue(CurrentRowHandle, "OwnerName")) Then

                dxgGridViews.SetCellValue(CurrentRowHandle, "Status", "Success")
                dxgGridViews.RefreshRow(CurrentRowHandle)
            Else
                dxgGridViews.SetCellValue(CurrentRowHandle, "Status", ResCode.GetResourceString("ViewAlreadyExist"))
                dxgGridViews.RefreshRow(CurrentRowHandle)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Context-menu twin of dpImportView_ItemClick_1 with the same steps.
    ''' </summary>
    Private Sub cmManageViewsImport_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        PageViewState = "Import"
        txtActionHeader.Text = ResCode.GetResourceString("ImportViews")
        btnActionPanel.Visibility = Visibility.Visible
        ImportViews()

    End Sub

    ''' <summary>
    ''' Context-menu twin of dpExportView_ItemClick_1 with the same steps.
    ''' </summary>
    Private Sub cmManageViewsExport_Click_1(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        PageViewState = "Export"
        txtActionHeader.Text = ResCode.GetResourceString("ExportViews")
        btnActionPanel.Visibility = Visibility.Collapsed
        dxgGridViews.View.FocusedRowHandle = 1
        If (CheckRecordSelectForAction()) Then

            ExportViews()
        Else

            Dim vItems As List(Of String) = New List(Of String)()
            vItems.Add(KHSkin.GetResourceString("OkButton"))


            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoRecordSelected"), ResCode.GetResourceString("ExportViews"), MessageDialog.IconType.Exclamation, vItems, , 1)
        End If
    End Sub
    Private Sub MaintainGridViews_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Finds the row by Id and writes the Boolean as text, which the Boolean column converts back.
    ''' AcceptChanges commits the edit so the row carries no pending change. If no row has that Id,
    ''' DtCheck(0) throws.
    ''' </summary>
    Private Sub SetViewSelection(ViewId As Integer, BoolValue As Boolean, CurrentRowHandle As Integer)

        Dim DtCheck As DataRow() = dtGridViewList.Select("Id=" & ViewId.ToString())
        dtGridViewList.Columns("Selection").ReadOnly = False
        DtCheck(0)("Selection") = BoolValue.ToString()
        dtGridViewList.AcceptChanges()

    End Sub

    ''' <summary>
    ''' The handler code of the current user limits which views the statement returns. The columns
    ''' are added only when rows come back.
    ''' </summary>
    Private Sub LoadAvailableView()
        PageViewState = "View"

        Dim oParams(0) As System.Data.OleDb.OleDbParameter
        oParams(0) = New System.Data.OleDb.OleDbParameter("@HandlerCode", CurrentUser.msCurrentHandler)
        dtGridViewList = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("IEListControlViews"), oParams)
        If dtGridViewList.Rows.Count > 0 Then
            dxgGridViews.ItemsSource = dtGridViewList
            ' When a column with a default value is added, existing rows get that default. So
            ' every loaded row starts unticked, shared and with status "Success".
            Dim SelectColumn As DataColumn = New DataColumn("Selection", GetType(Boolean))
            SelectColumn.DefaultValue = False
            Dim SharedViewColumn As DataColumn = New DataColumn("SharedView", GetType(Boolean))
            SharedViewColumn.DefaultValue = True
            Dim statusColumn As DataColumn = New DataColumn("Status", GetType(String))
            statusColumn.DefaultValue = "Success"
            dtGridViewList.Columns.Add(SelectColumn)
            dtGridViewList.Columns.Add(statusColumn)
            dtGridViewList.Columns.Add(SharedViewColumn)
            ' Grouping first by Handler and then by OwnerName makes the two levels of group rows
            ' that SetIsGroupSelected recurses through.
            dxgGridViews.GroupBy("Handler")
            dxgGridViews.GroupBy("OwnerName")
            ' Status and SharedView matter only for imported rows, so they stay hidden in list
            ' mode and ImportViews shows them.
            dxgGridViews.Columns("Status").Visible = False
            dxgGridViews.Columns("SharedView").Visible = False
        End If

    End Sub


    ''' <summary>
    ''' Does nothing if the save dialog is cancelled. A Nothing or False result fails the "= True"
    ''' test.
    ''' </summary>
    Private Sub ExportViews()


        Dim saveFileDialog As SaveFileDialog = New SaveFileDialog()
        saveFileDialog.FileName = ""
        saveFileDialog.DefaultExt = ".xml"
        saveFileDialog.Filter = "XML documents (.xml)|*.xml"

        Dim result? As Boolean = saveFileDialog.ShowDialog(Window.GetWindow(Me))

        If result = True Then

            Dim filename As String = saveFileDialog.FileName

            ' The filter runs on whichever table the grid shows, so after an import this exports
            ' the ticked imported rows.
            If dtGridCloneItemSource.Select("Selection = True").Count > 0 Then
                dtExportList = dtGridCloneItemSource.Select("Selection = True").CopyToDataTable()
                If dtExportList.Rows.Count > 0 Then
                    ' The table name becomes the XML element name, and WriteSchema embeds column
                    ' names and types. ImportViews relies on both, since it sets the same table
                    ' name before ReadXml.
                    dtExportList.TableName = "ControlViews"
                    dtExportList.WriteXml(filename, XmlWriteMode.WriteSchema)
                End If
            Else
                Dim vItems As List(Of String) = New List(Of String)()
                vItems.Add(KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoRecordSelected"), ResCode.GetResourceString("ExportViews"), MessageDialog.IconType.Exclamation, vItems, , 1)
                Return
            End If


        End If
    End Sub

    ''' <summary>
    ''' Cloning dtGridViewList gives the import table the same columns, including Selection, Status
    ''' and SharedView, so the grid columns and the later Select filters still apply.
    ''' </summary>
    Private Sub ImportViews()

        Dim dlg As OpenFileDialog = New OpenFileDialog()
        dlg.FileName = ""
        dlg.DefaultExt = ".xml"
        dlg.Filter = "XML documents (.xml)|*.xml"

        Dim result? As Boolean = dlg.ShowDialog(Window.GetWindow(Me))

        If result = True Then

            Dim filename As String = dlg.FileName

            dtImportList = dtGridViewList.Clone()
            dtImportList.Clear()
            Try

                dtImportList.TableName = "ControlViews"
                Dim readerSettings As XmlReaderSettings = New XmlReaderSettings()
                ' A file that contains a DOCTYPE makes ReadXml throw. It then reaches the Catch,
                ' which shows the error text and drops the import table.
                readerSettings.DtdProcessing = DtdProcessing.Prohibit
                ' With no resolver, the reader does not fetch any external resource the file
                ' refers to.
                readerSettings.XmlResolver = Nothing
                Using reader As XmlReader = XmlReader.Create(filename, readerSettings)
                    dtImportList.ReadXml(reader)
                End Using

                ' A file that parses but has no rows gets the "no views" message.
                If dtImportList.Rows.Count > 0 Then

                    ' Runs before the table is bound, so rows whose names already exist show their
                    ' status as soon as the grid appears.
                    CheckAlreadyExistView()

                    dtImportList.Columns(2).ReadOnly = False
                    ' From here on the grid shows the import table, so later selection checks and
                    ' the OK button work on imported rows rather than on the database list.
                    dxgGridViews.ItemsSource = dtImportList
                    dxgGridViews.Columns("Status").Visible = True
                    dxgGridViews.Columns("SharedView").Visible = True

                Else
                    Dim vItems As List(Of String) = New List(Of String)()
                    vItems.Add(KHSkin.GetResourceString("OkButton"))

                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoViewsAvailable"), ResCode.GetResourceString("ImportView"), MessageDialog.IconType.Exclamation, vItems, , 1)
                End If


            Catch ex As Exception
                dtImportList = Nothing
                Dim vItems As List(Of String) = New List(Of String)()
                vItems.Add(KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("ImportView"), MessageDialog.IconType.Exclamation, vItems, , 1)
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Runs the availability statement once per imported row and reads the Boolean from its output
    ''' parameter. False means a view with that name, control and owner already exists, and that
    ''' row's Status is set to the resource text that CheckViewNameAlreadyExists filters on.
    ''' </summary>
    Private Sub CheckAlreadyExistView()
        If dtImportList.Rows.Count > 0 Then
            For i As Integer = 0 To dtImportList.Rows.Count - 1 Step 1
                Dim result As Boolean = True
                Dim OutputResult As OleDbParameter = New OleDbParameter("@Result", result)
                Dim params(3) As System.Data.OleDb.OleDbParameter
                params(0) = New System.Data.OleDb.OleDbParameter("@ViewName", dtImportList.Rows(i)("View").ToString())
                params(1) = New System.Data.OleDb.OleDbParameter("@ControlName", dtImportList.Rows(i)("ControlName").ToString())
                params(2) = New System.Data.OleDb.OleDbParameter("@OwnerName", dtImportList.Rows(i)("OwnerName").ToString())
                params(3) = OutputResult
                OutputResult.Direction = ParameterDirection.Output
                OutputResult.Size = 10

                Dim AvailabilityCheckSql As String = ResCode.GetSQLStatement("IECheckAvailabilityforViewName")

                DBCode.moKHD.ExecuteNonQuery(AvailabilityCheckSql, params, True)
                result = OutputResult.Value

                If result = False Then
                    ' The row is found again by Id. With duplicate Ids, only the first matching
                    ' row is marked.
                    Dim DtCheck As DataRow() = dtImportList.Select("Id=" & dtImportList.Rows(i)("Id").ToString())
                    dtImportList.Columns("Status").ReadOnly = False
                    DtCheck(0)("Status") = ResCode.GetResourceString("ViewAlreadyExist")
                    dtImportList.AcceptChanges()
                End If

            Next

        End If
    End Sub

    ''' <summary>
    ''' Nothing or a failed import just closes the dialog. An import table with no rows leaves the
    ''' dialog open.
    ''' </summary>
    Private Sub CheckViewNameAlreadyExists()
        Dim vItems As List(Of String)
        If dtImportList IsNot Nothing Then
            If dtImportList.Rows.Count > 0 Then

                vItems = New List(Of String)()
                vItems.Add(KHSkin.GetResourceString("YesButton"))
                vItems.Add(KHSkin.GetResourceString("NoButton"))
                ' If any ticked row is marked as existing, the user must confirm. A return of 1
                ' goes ahead with the import; any other value keeps the dialog open for changes.
                If dtImportList.Select("Status='" + ResCode.GetResourceString("ViewAlreadyExist") + "' and Selection='True'").Count > 0 Then
                    Dim click As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("OverwriteView"), ResCode.GetResourceString("ViewAlreadyExist"), MessageDialog.IconType.Question, vItems, , 1)
                    If click = 1 Then
                        ImportValidRows()
                        RaiseEvent ReloadLists()
                        Me.Close()
                    Else
                        Return
                    End If
                Else
                    ImportValidRows()
                    RaiseEvent ReloadLists()
                    Me.Close()
                End If
            End If

        Else
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Same availability check as in CheckAlreadyExistView, but for one name. True means no
    ''' matching view was found.
    ''' </summary>
    Public Function CheckViewNameAlreadyExists(ByVal ViewName As String, ByVal ControlName As String, ByVal OwnerName As String) As Boolean
        Dim result As Boolean = True
        Dim OutputResult As OleDbParameter = New OleDbParameter("@Result", result)
        Dim params(3) As System.Data.OleDb.OleDbParameter
        params(0) = New System.Data.OleDb.OleDbParameter("@ViewName", ViewName)
        params(1) = New System.Data.OleDb.OleDbParameter("@ControlName", ControlName)
        params(2) = New System.Data.OleDb.OleDbParameter("@OwnerName", OwnerName)
        params(3) = OutputResult
        OutputResult.Direction = ParameterDirection.Output
        OutputResult.Size = 10
        Dim AvailabilityCheckSql As String = ResCode.GetSQLStatement("IECheckAvailabilityforViewName")
        DBCode.moKHD.ExecuteNonQuery(AvailabilityCheckSql, params, True)
        result = OutputResult.Value
        Return result
    End Function

    ''' <summary>
    ''' Sends one insert for each ticked row, including rows marked as existing, because the user
    ''' has already confirmed those.
    ''' </summary>
    Private Sub ImportValidRows()

        Dim vItems As List(Of String)
        vItems = New List(Of String)()
        vItems.Add(KHSkin.GetResourceString("OkButton"))
        Dim dtValidRows As DataRow() = dtImportList.Select("Selection='True'")
        If dtValidRows.Count > 0 Then
            For i As Integer = 0 To dtValidRows.Count - 1 Step 1

                Dim params(7) As System.Data.OleDb.OleDbParameter
                params(0) = New System.Data.OleDb.OleDbParameter("@ViewName", dtValidRows(i)("View").ToString())
                params(1) = New System.Data.OleDb.OleDbParameter("@ControlName", dtValidRows(i)("ControlName").ToString())
                params(2) = New System.Data.OleDb.OleDbParameter("@OwnerName", dtValidRows(i)("OwnerName").ToString())
                params(3) = New System.Data.OleDb.OleDbParameter("@Default", dtValidRows(i)("Default").ToString())
                params(4) = New System.Data.OleDb.OleDbParameter("@ControlSettings", dtValidRows(i)("ControlSettings").ToString())
                params(5) = New System.Data.OleDb.OleDbParameter("@QueryId", dtValidRows(i)("QueryId").ToString())
                ' Only views with SharedView False are tied to the current handler; shared views
                ' are stored with an empty handler.
                params(6) = New System.Data.OleDb.OleDbParameter("@Handler", IIf(dtValidRows(i)("SharedView").ToString() = "False", CurrentUser.msCurrentHandler, ""))
                params(7) = New System.Data.OleDb.OleDbParameter("@ControlViews", dtValidRows(i)("ControlViews").ToString())

                Dim ImportControlViewsQuery As String = ResCode.GetSQLStatement("IEImportView")

                Dim rowAffected = DBCode.moKHD.ExecuteNonQuery(ImportControlViewsQuery, params, True)

            Next
        Else
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoViewSelected"), ResCode.GetResourceString("ImportViews"), MessageDialog.IconType.Exclamation, vItems, , 1)
        End If


    End Sub

    ''' <summary>
    ''' Takes the grid's current source, dtGridViewList in list mode or dtImportList after an
    ''' import. Returns True when at least one row has Selection True, and fills dtExportList with
    ''' those rows as a side effect.
    ''' </summary>
    Public Function CheckRecordSelectForAction() As Boolean

        Dim RecordSelected As Boolean = False

        dtExportList = dtGridViewList.Clone()
        dtGridCloneItemSource = dtGridViewList.Clone()
        dtGridCloneItemSource = dxgGridViews.ItemsSource

        If dtGridCloneItemSource IsNot Nothing AndAlso dtGridCloneItemSource.Select("Selection = True").Count > 0 Then
            dtExportList = dtGridCloneItemSource.Select("Selection = True").CopyToDataTable()
            If dtExportList.Rows.Count > 0 Then
                RecordSelected = True
            End If
        End If

        Return RecordSelected
    End Function

End Class
