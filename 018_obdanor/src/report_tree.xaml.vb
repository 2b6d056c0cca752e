' Shows a tree of reports loaded from the database and lets the user run one, edit its parameters
' or save a default report folder. The second constructor fills the report-type combo and selects
' an entry. That selection change runs ComboReportType_SelectedIndexChanged, which maps the combo
' text to a one-letter type, calls ky_NETReports_load_tree, adds a PNG icon to each row and binds
' the table. On load, the id and pid columns turn the flat table into a hierarchy. Double-click
' and Run open a DynamicParameter dialog for the focused row's rid, and most handlers log caught
' exceptions to ErrorLog instead of letting them propagate.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Editors

Partial Public Class report_tree
    Implements IDisposable
    ''' <summary>
    ''' Logger for the exceptions the handlers catch; Dispose clears it.
    ''' </summary>
    Dim err As New ErrorLog
    ''' <summary>
    ''' Parameter array shared by the tree load and the default-path save; each of them replaces it
    ''' with a new array before executing.
    ''' </summary>
    Dim param() As OleDb.OleDbParameter
    ''' <summary>
    ''' User code sent with the tree query; if it is empty at the first load, it is fetched from
    ''' ReportModule.GetUserCode and then kept.
    ''' </summary>
    Dim _usercode As String
    Private disposedValue As Boolean 

    ''' <summary>
    ''' Hosts a user_parameter view for the given id in param_panel and opens the ppdy popup on it;
    ''' the combo is never filled here, so this constructor loads no tree.
    ''' </summary>
    Sub New(ByVal id As Integer)

        ' This call is required by the designer.
        InitializeComponent()
        Dim tmp As New user_parameter(id)
        param_panel.Children.Clear()
        param_panel.Children.Add(tmp)
        ppdy.IsOpen = True
        tmp = Nothing

        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' ReportType picks the preselected combo entry: SR is 0, BR is 1, UR is 2 and PR is 3. For
    ''' these four codes the combo, Edit and Path buttons are hidden, and Run is shifted 85 left to
    ''' take their place; any other value shows the full combo at index 0.
    ''' </summary>
    Sub New(Optional ByVal ReportType As String = "", Optional ByVal usercode As String = "", Optional ByVal IsSupervisor As Boolean = True)
        Try

            ' This call is required by the designer.
            InitializeComponent()
            _usercode = usercode
            ' Stored globally, so the report dialogs opened later from this control read it back.
            Globals.IsSupervisor = IsSupervisor

            ' Add any initialization after the InitializeComponent() call.
            Select Case ReportType
                Case "UR"
                    load_combo()
                    ' Index 2 is User Report only because of the order in which load_combo adds
                    ' its items; the resulting selection change is what loads the tree.
                    ComboReportType.SelectedIndex = 2
                    ComboReportType.Visibility = Windows.Visibility.Hidden
                    btnEdit.Visibility = Windows.Visibility.Hidden
                    btnPath.Visibility = Windows.Visibility.Hidden
                    btnRun.Margin = New Thickness(-85, 0, 5, 0)
                Case "BR"
                    load_combo()
                    ComboReportType.SelectedIndex = 1
                    ComboReportType.Visibility = Windows.Visibility.Hidden
                    btnEdit.Visibility = Windows.Visibility.Hidden
                    btnPath.Visibility = Windows.Visibility.Hidden
                    btnRun.Margin = New Thickness(-85, 0, 5, 0)
                Case "SR"
                    load_combo()
                    ComboReportType.SelectedIndex = 0
                    ComboReportType.Visibility = Windows.Visibility.Hidden
                    btnPath.Visibility = Windows.Visibility.Hidden
                    btnEdit.Visibility = Windows.Visibility.Hidden
                    btnRun.Margin = New Thickness(-85, 0, 5, 0)

                Case "PR"
                    load_combo()
                    ComboReportType.SelectedIndex = 3
                    ComboReportType.Visibility = Windows.Visibility.Hidden
                    btnPath.Visibility = Windows.Visibility.Hidden
                    btnEdit.Visibility = Windows.Visibility.Hidden
                    btnRun.Margin = New Thickness(-85, 0, 5, 0)


                Case Else
                    load_combo()
                    ComboReportType.SelectedIndex = 0
            End Select
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try

            ' id and pid stay in the data even though hidden, because KeyFieldName and
            ' ParentFieldName below nest each row under the row whose id equals its pid.
            TreeListControl1.Columns("id").Visible = False
            TreeListControl1.Columns("pid").Visible = False
            TreeListControl1.Columns("rid").Visible = False
            TreeListView1.KeyFieldName = "id"
            TreeListView1.ParentFieldName = "pid"
            TreeListView1.ShowNodeImages = True
            TreeListView1.ImageFieldName = "image"
            ' Expanding and then collapsing leaves every node collapsed when the control first
            ' shows.
            TreeListControl1.View.ExpandAllNodes()
            TreeListControl1.View.CollapseAllNodes()

        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' The constructor's SelectedIndex values depend on this order: System 0, Billing 1, User 2,
    ''' Partner 3. A second call would add the items again.
    ''' </summary>
    Private Sub load_combo()
        Try
            ComboReportType.Items.Add("System Report")
            ComboReportType.Items.Add("Billing Report")
            ComboReportType.Items.Add("User Report")
            ComboReportType.Items.Add("Partner Report")
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Reads a whole file from the application base directory into memory; a missing file or any
    ''' read error is logged and yields Nothing. The path is joined by plain concatenation, so
    ''' strFileName is a bare relative name.
    ''' </summary>
    Private Function GetByteArray(ByVal strFileName As String) As Byte()
        Try
            Dim path As String = AppDomain.CurrentDomain.BaseDirectory
            Dim fstr As New IO.FileStream(path + strFileName, IO.FileMode.Open)
            Dim br As New IO.BinaryReader(fstr)
            Dim padByte(fstr.Length) As Byte
            Dim str As Byte() = br.ReadBytes(Convert.ToInt32(fstr.Length))
            br.Close()
            fstr.Close()
            Return str
        Catch ex As Exception
            err.LogError(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Expanding after every filter change exposes matching child rows whose parents were
    ''' collapsed.
    ''' </summary>
    Private Sub TreeListControl1_FilterChanged(sender As Object, e As RoutedEventArgs) Handles TreeListControl1.FilterChanged
        TreeListControl1.View.ExpandAllNodes()
    End Sub
    Private Sub TreeListControl1_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TreeListControl1.MouseDoubleClick
        ' Hit-testing the element that was actually clicked lets double-clicks on headers or empty
        ' space be ignored; if the hit info can't be read, tmp stays empty and nothing happens.
        Dim info As TreeListViewHitInfo = TreeListControl1.View.CalcHitInfo(TryCast(e.OriginalSource, DependencyObject))
        Dim tmp As String = String.Empty
        Try
            tmp = info.HitTest.ToString
        Catch
        End Try
        If tmp = "RowCell" Then
            Try

                If TreeListView1.FocusedRowData.Row Is Nothing Then Exit Sub
                ' Val turns the rid cell into a number, so a non-numeric value gives 0 and no
                ' dialog is shown. The dialog object is built in either case.
                Dim dp As DynamicParameter = New DynamicParameter(Val(TreeListView1.FocusedRowData.Row("rid")), Nothing, Nothing, Nothing, "", "", "Report", Globals.IsSupervisor)
                ' Rows with rid 0, the ones given the Object_Project icon, open no dialog.
                If TreeListView1.FocusedRowData.Row("rid") <> 0 Then
                    dp.Owner = Window.GetWindow(Me)
                    dp.ShowDialog()
                End If
                dp = Nothing

            Catch ex As Exception
                err.LogError(ex)
            End Try
        End If

    End Sub


    Private Sub ComboReportType_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles ComboReportType.SelectedIndexChanged
        Try
            Dim combotext As String = ""
            ' Any other text leaves combotext empty, and the query still runs with an empty report
            ' type.
            Select Case ComboReportType.Text

                Case "System Report"
                    combotext = "S"
                Case "Billing Report"
                    combotext = "B"
                Case "User Report"
                    combotext = "U"
                Case "Partner Report"
                    combotext = "P"
            End Select
            ' Once fetched, the code is kept for later type changes; ReportModule.KHFUsercode is
            ' cleared at the same moment.
            If _usercode = "" Then
                _usercode = ReportModule.GetUserCode
                ReportModule.KHFUsercode = ""
            End If

            Dim data As New EvlavelData.KHData
            Dim xdata As New DataSet
            ' OleDb binds parameters by position, so this order must match the procedure's.
            ' @Supervisor is always sent as "No" here; Globals.IsSupervisor only reaches the
            ' dialogs.
            param = {New OleDb.OleDbParameter("@report_type", SqlDbType.Char) With {.Value = combotext}, _
                     New OleDb.OleDbParameter("@UserCode", SqlDbType.Char) With {.Value = _usercode}, _
                                    New OleDb.OleDbParameter("@Supervisor", SqlDbType.Char) With {.Value = "No"}}

            xdata = data.FillDataSetWithoutTransaction("ky_NETReports_load_tree", param, True)
            If (xdata.Tables(0).Rows.Count <> 0) Then
                ' The new column lands at index 5, which the loop writes by position, so this
                ' relies on the procedure returning five columns with rid at index 2.
                xdata.Tables(0).Columns.Add("image", GetType(Byte()))
                For idx As Integer = 0 To xdata.Tables(0).Rows.Count - 1
                    ' For example, a row with rid 0 gets the Object_Project icon and a row with
                    ' rid 14 gets Object_Stage. GetTreeImage runs once per row, so each row holds
                    ' its own PNG bytes.
                    If xdata.Tables(0).Rows(idx).Item(2) = 0 Then
                        xdata.Tables(0).Rows(idx).Item(5) = GetTreeImage("Object_Project")

                    Else
                        xdata.Tables(0).Rows(idx).Item(5) = GetTreeImage("Object_Stage")

                    End If
                    Dim rid As Integer = xdata.Tables(0).Rows(idx).Item(2)


                Next

            End If

            ' The first table is bound even when it is empty, which replaces any tree shown
            ' before.
            TreeListControl1.ItemsSource = xdata.Tables(0)
            TreeListControl1.Columns("rid").Visible = False
            TreeListControl1.View.ExpandAllNodes()
            data = Nothing
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces whatever the main window's dock_page holds with a parameter_add editor for the
    ''' focused report; rows with rid 0 do nothing.
    ''' </summary>
    Private Sub btnEdit_Click_1(sender As Object, e As RoutedEventArgs)
        Try

            If TreeListControl1.VisibleRowCount = 0 Then Exit Sub
            If TreeListView1.FocusedRowData.Row("rid") <> 0 Then
                kh_report.omain.dock_page.Children.Clear()
                Dim param_view As New parameter_add(TreeListView1.FocusedRowData.Row("rid"))
                kh_report.omain.dock_page.Children.Add(param_view)
                param_view = Nothing
            End If
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    Private Sub btnRun_Click(sender As Object, e As RoutedEventArgs) Handles btnRun.Click
        Try

            ' With no visible rows there is no focused row to read rid from.
            If TreeListControl1.VisibleRowCount = 0 Then Exit Sub
            ' Run passes Globals.IsSupervisor as the supervisor flag, as a double-click does.
            Dim dp As DynamicParameter = New DynamicParameter(TreeListView1.FocusedRowData.Row("rid"), Nothing, Nothing, Nothing, "", "", "Report", Globals.IsSupervisor)
            If TreeListView1.FocusedRowData.Row("rid") <> 0 Then
                dp.Owner = Window.GetWindow(Me)
                dp.ShowDialog()
            End If
            dp = Nothing
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Returns the named bitmap resource as PNG bytes, or Nothing when the name is empty, the
    ''' resource can't be read or encoding fails.
    ''' </summary>
    Private Function GetTreeImage(ByVal sIdentifier As String) As Byte()

        If String.IsNullOrEmpty(sIdentifier) Then
            Return Nothing
        End If

        Dim _bitmapImage As System.Drawing.Bitmap = Nothing
        Dim sAppName As String = ""
        Try
            sAppName = System.Reflection.Assembly.GetExecutingAssembly.GetName().ToString()
            ' A full assembly name has the form "Name, Version=..., Culture=..."; the part before
            ' the first comma is the root of the resource name.
            sAppName = sAppName.Substring(0, sAppName.IndexOf(","))
        Catch ex As Exception
        End Try

        If String.IsNullOrEmpty(sAppName) Then
            Return Nothing
        End If
        Dim rm As System.Resources.ResourceManager
        Try
            ' If this constructor fails, rm stays Nothing and the GetObject call below throws,
            ' which sends the lookup to the en-IE fallback.
            rm = New System.Resources.ResourceManager(sAppName & ".images", System.Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
            rm = Nothing
        End Try
        Try
            ' Only an exception triggers the fallback; a lookup that finds no such name returns
            ' Nothing, and the function then returns Nothing without trying en-IE.
            _bitmapImage = DirectCast(rm.GetObject(sIdentifier), System.Drawing.Bitmap)
        Catch ex As Exception
            Try
                rm = New System.Resources.ResourceManager(sAppName & ".en-IE", System.Reflection.Assembly.GetExecutingAssembly())
            Catch ex3 As Exception
                Return Nothing
            End Try
            Try
                _bitmapImage = DirectCast(rm.GetObject(sIdentifier), System.Drawing.Bitmap)
            Catch ex4 As Exception
                Return Nothing
            End Try
        End Try

        If _bitmapImage IsNot Nothing Then
            Dim oStream As System.IO.MemoryStream = Nothing
            Try
                oStream = New System.IO.MemoryStream()
                ' If encoding fails, the stream is dropped and the function returns Nothing, so
                ' that row gets no icon.
                _bitmapImage.Save(oStream, System.Drawing.Imaging.ImageFormat.Png)
            Catch ex As Exception

                Try
                    oStream.Dispose()
                Catch ex2 As Exception
                End Try
                Try
                    oStream = Nothing
                Catch ex3 As Exception
                End Try
            End Try
            ' Once it is encoded into the stream, the bitmap isn't needed and is released on both
            ' the success and the failure path.
            _bitmapImage.Dispose()
            _bitmapImage = Nothing
            If oStream IsNot Nothing Then
                Return oStream.ToArray()
            End If
        End If
        Return Nothing
    End Function 'GetTreeImage

    ''' <summary>
    ''' The chosen folder is saved only after the user confirms it. Errors here are logged and
    ''' reported to the user.
    ''' </summary>
    Private Sub btnPath_Click(sender As Object, e As RoutedEventArgs) Handles btnPath.Click
        Try

            Dim tmp_path As New Forms.FolderBrowserDialog()
            If tmp_path.ShowDialog() = Forms.DialogResult.OK Then
                Dim mydata As New EvlavelData.KHData()
                If MsgBox("Are you sure you want to save '" & tmp_path.SelectedPath & "' path as your default report path ", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    ' This overwrites the shared param array; the tree load builds a new array
                    ' each time, so it doesn't depend on what is left here.
                    param = {New OleDb.OleDbParameter("@reportpath", tmp_path.SelectedPath)}
                    mydata.ExecuteNonQuery("Ky_NETReportDefaultPathSetup", param, True)
                End If
                mydata = Nothing
            End If
            tmp_path = Nothing
        Catch ex As Exception
            err.LogError(ex)
            MsgBox("The default report path could not be saved.", MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Acts on all nodes at once; failures are logged.
    ''' </summary>
    Private Sub gvExpand_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvExpand.ItemClick
        Try
            TreeListView1.ExpandAllNodes()
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    Private Sub gvCollapse_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles gvCollapse.ItemClick
        Try
            TreeListView1.CollapseAllNodes()
        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Only drops references. disposedValue makes repeated calls harmless; with disposing False
    ''' nothing is cleared, but the flag is still set.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                err = Nothing
                param = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Root nodes are forced visible and marked handled, so a filter never hides top-level rows;
    ''' child nodes fall through to the default filter. Any exception is ignored, which leaves the
    ''' default filtering in place.
    ''' </summary>
    Private Sub TreeListView1_CustomNodeFilter_1(sender As Object, e As DevExpress.Xpf.Grid.TreeList.TreeListNodeFilterEventArgs)
        Try
            If IsNothing(e.Node.ParentNode) Then
                e.Visible = True
                e.Handled = True
            End If

        Catch ex As Exception
        End Try

    End Sub
End Class
