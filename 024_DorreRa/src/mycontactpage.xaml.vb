' Shows the contacts the current handler may see, and loads the selected contact's matters into a
' second grid. Double-clicking a matter makes it current and switches the main window's bottom
' menu. Loading is deferred: ReloadPage starts a 100 ms timer, and its first tick discards the
' timer and runs InitialPageLoad. The shared fields carry each grid's search text and selected
' Code from one page instance to the next. Dispose(True) writes them and the next InitialPageLoad
' reads them back.
Imports System.Windows
Imports System.Windows.Forms
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.LayoutControl
Imports System.Data
Imports System.Data.OleDb
Imports DevExpress.DXperience.Demos
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.Xpf.Docking.Base

Partial Public Class MyContactPage
    Implements ICenterForm, IDisposable
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Holds at most one pending deferred load. ReloadPage creates it and the tick handler or
    ''' Dispose releases it.
    ''' </summary>
    Private WithEvents dtInitialLoad As System.Windows.Forms.Timer
    ''' <summary>
    ''' True only while InitialPageLoad is rebuilding the grids and restoring the saved selections.
    ''' </summary>
    Private mbLoading As Boolean
    Dim disposedValue As Boolean
    Shared msLastCaseViewed As String = ""
    ''' <summary>
    ''' These fields are Shared, so they outlive any single page. An empty string means there is no
    ''' selection to restore.
    ''' </summary>
    Shared msLastContactSearch As String = String.Empty
    Shared msLastSelectedContact As String = String.Empty
    Shared msLastMatterSearch As String = String.Empty
    Shared msLastSelectedMatter As String = String.Empty

#Region "Standard MiscForme code - do not change"


    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        RegCode.GetAppRegistryKey()
        Dim nvisible As Visibility = Me.Visibility
        ' Replacing the WithEvents field detaches the handler from the old timer. Calling
        ' ReloadPage again within 100 ms therefore leaves only one pending load.
        If dtInitialLoad IsNot Nothing Then
            dtInitialLoad.Stop()
            dtInitialLoad = Nothing
        End If

        dtInitialLoad = New System.Windows.Forms.Timer
        ' A Windows Forms timer raises Tick on the UI thread, so the grid work in InitialPageLoad
        ' runs there after ReloadPage has returned.
        dtInitialLoad.Interval = 100
        dtInitialLoad.Start()
    End Sub

#End Region

#Region "Page Constructor"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Page load and construction"

    ''' <summary>
    ''' Fills the contact grid first, because the saved contact Code can only be found once rows
    ''' exist. The matter search and selection are reapplied to whatever rows gvMatter holds at that
    ''' point.
    ''' </summary>
    Private Sub InitialPageLoad()
        BusyOrNot.SetBusy()
        mbLoading = True

        PageLoad()

        ' The search string is applied before the lookup, so the saved row is searched for in the
        ' grid as it is then filtered.
        gvClientContact.View.SearchString = msLastContactSearch
        If Not String.IsNullOrEmpty(msLastSelectedContact) Then
            Dim nCRow As Integer = -1
            ' If the lookup throws, nCRow stays at -1 and the grid keeps its default selection.
            ' The same happens if the lookup returns a negative handle because the saved Code is
            ' not found.
            Try
                nCRow = gvClientContact.FindRowByValue(gvClientContact.Columns.Item("Code"), msLastSelectedContact)
            Catch oE As Exception
            End Try
            If (nCRow > -1) Then
                gvClientContact.SelectedItem = gvClientContact.GetRow(nCRow)
            End If
        End If

        gvMatter.View.SearchString = msLastMatterSearch
        If Not String.IsNullOrEmpty(msLastSelectedMatter) Then
            Dim nCRow As Integer = -1
            Try
                nCRow = gvMatter.FindRowByValue(gvMatter.Columns.Item("Code"), msLastSelectedMatter)
            Catch oE As Exception
            End Try
            If (nCRow > -1) Then
                gvMatter.SelectedItem = gvMatter.GetRow(nCRow)
            End If
        End If
        mbLoading = False
    End Sub

#End Region

#Region "Interface Implementation"

    Private Sub dtInitialLoad_Tick(sender As Object, e As EventArgs) Handles dtInitialLoad.Tick
        ' The timer is one-shot. Stopping it first keeps a slow InitialPageLoad from being
        ' re-entered by a second tick.
        dtInitialLoad.Stop()
        dtInitialLoad.Enabled = False
        dtInitialLoad = Nothing

        InitialPageLoad()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

    End Sub

    ''' <summary>
    ''' Saves the search text and selected Codes into the shared fields before releasing the timer,
    ''' so a later instance can restore them.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    ' Hiding the page is best-effort; a failure here must not stop the state from
                    ' being saved.
                    Me.Visibility = Visibility.Collapsed
                Catch
                End Try

                msLastContactSearch = gvClientContact.View.SearchString
                ' The saved Code is replaced only when the selection is a DataRowView with a row.
                ' Otherwise the previously saved Code is kept.
                If gvClientContact.SelectedItem IsNot Nothing Then
                    Dim clientRow As System.Data.DataRowView = TryCast(gvClientContact.SelectedItem, System.Data.DataRowView)
                    If clientRow IsNot Nothing Then
                        If clientRow.Row IsNot Nothing Then
                            msLastSelectedContact = clientRow.Row.Item("Code").ToString()
                        End If
                    End If
                End If


                msLastMatterSearch = gvMatter.View.SearchString
                If gvMatter.SelectedItem IsNot Nothing Then
                    Dim clientRow As System.Data.DataRowView = TryCast(gvMatter.SelectedItem, System.Data.DataRowView)
                    If clientRow IsNot Nothing Then
                        If clientRow.Row IsNot Nothing Then
                            msLastSelectedMatter = clientRow.Row.Item("Code").ToString()
                        End If
                    End If
                End If

                ' A timer still pending here means disposal happened within 100 ms of ReloadPage.
                ' Stopping it keeps InitialPageLoad from running on a disposed page.
                If dtInitialLoad IsNot Nothing Then
                    Try
                        dtInitialLoad.Stop()
                    Catch
                    End Try
                    Try
                        dtInitialLoad.Dispose()
                    Catch
                    End Try
                    dtInitialLoad = Nothing
                End If

                m_oME = Nothing
                dtInitialLoad = Nothing
            End If
        End If

        ' Set even when disposing is False, so any later call skips all cleanup.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Control Navigation"


    ''' <summary>
    ''' Reads the row at the focused row handle rather than the event's new item, then loads that
    ''' contact's matters. A contact whose trimmed Code is blank leaves the matter grid unchanged.
    ''' </summary>
    Private Sub gvClientContact_SelectedItemChanged_1(sender As Object, e As SelectedItemChangedEventArgs)
        If IsNothing(e.Source.GetRow(gvClientContact.View.FocusedRowHandle)) = False Then
            Dim sCasecode As String = e.Source.GetRow(gvClientContact.View.FocusedRowHandle)("Code").ToString.Trim
            Dim dt As System.Data.DataTable = Nothing
            If sCasecode <> "" Then
                Try
                    ' These three output parameters receive the captions for the User1 to User3
                    ' columns. OleDb needs a Size on string output parameters, so each is given
                    ' 100.
                    Dim p_out1 As OleDbParameter = New OleDbParameter("@userprompt1", "")
                    Dim p_out2 As OleDbParameter = New OleDbParameter("@userprompt2", "")
                    Dim p_out3 As OleDbParameter = New OleDbParameter("@userprompt3", "")
                    Dim params() As System.Data.OleDb.OleDbParameter =
                        {New System.Data.OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                         New System.Data.OleDb.OleDbParameter("@CaseCode", sCasecode),
                         New System.Data.OleDb.OleDbParameter("@which", 2),
                         New System.Data.OleDb.OleDbParameter("@BitWiseID", CurrentUser.mnCurrentHandlerPrivileges.ToString),
                         p_out1, p_out2, p_out3}
                    ' The array holds references to these same objects, so setting Direction after
                    ' building it still takes effect.
                    p_out1.Direction = ParameterDirection.Output
                    p_out1.Size = 100
                    p_out2.Direction = ParameterDirection.Output
                    p_out2.Size = 100
                    p_out3.Direction = ParameterDirection.Output
                    p_out3.Size = 100

                    ' The output values can be read once the fill completes, which is why the
                    ' column renaming follows it.
                    dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MyContactFetchMatters"), params)
                    gvMatter.ItemsSource = dt


                    'Rename "Case Code" to "Matter Code" or NewField1, 2 and 3 labels
                    For Each goCol As DevExpress.Xpf.Grid.GridColumn In gvMatter.Columns
                        Try
                            If goCol IsNot Nothing AndAlso Not String.IsNullOrEmpty(goCol.HeaderCaption) Then
                                If goCol.HeaderCaption = "Case Code" Then
                                    goCol.Header = Globals.ClientLabel & " Code"
                                ElseIf goCol.HeaderCaption = "User1" Then
                                    ' A caption replaces the header only when it is neither DB
                                    ' null nor empty. Otherwise the column keeps its User1 header.
                                    If p_out1 IsNot Nothing AndAlso Not IsDBNull(p_out1.Value) AndAlso Not String.IsNullOrEmpty(p_out1.Value) Then
                                        goCol.Header = p_out1.Value.ToString.Trim
                                    End If
                                ElseIf goCol.HeaderCaption = "User2" Then
                                    If p_out2 IsNot Nothing AndAlso Not IsDBNull(p_out2.Value) AndAlso Not String.IsNullOrEmpty(p_out2.Value) Then
                                        goCol.Header = p_out2.Value.ToString.Trim
                                    End If
                                ElseIf goCol.HeaderCaption = "User3" Then
                                    If p_out3 IsNot Nothing AndAlso Not IsDBNull(p_out3.Value) AndAlso Not String.IsNullOrEmpty(p_out3.Value) Then
                                        goCol.Header = p_out3.Value.ToString.Trim
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    ' For example, a MatterLabel of "Matter" and a contact Code "ABC" give the
                    ' caption "Matters (ABC)".
                    lyplMatters.Caption = Globals.MatterLabel & "s (" & sCasecode & ")"
                Catch ex As Exception
                    ' On failure the error is logged and the matter grid keeps whichever source it
                    ' had before.
                    Application.LogHandledError(ex)
                End Try
            End If
            sCasecode = Nothing
            dt = Nothing
        End If
    End Sub

#End Region

#Region "Grid Loading"
    Private Sub dxgMatterView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles dxgMatterView.RowDoubleClick
        Dim hi As DevExpress.Xpf.Grid.TableViewHitInfo = Nothing
        ' Only left-button double-clicks act. The row comes from the hit info's RowHandle, not
        ' from the focused row.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            Try
                hi = TryCast(e.HitInfo, DevExpress.Xpf.Grid.TableViewHitInfo)
            Catch
            End Try
            If hi IsNot Nothing Then
                Dim rowView As DataRowView = Nothing
                rowView = TryCast(gvMatter.GetRow(hi.RowHandle), DataRowView)
                If (rowView IsNot Nothing) Then
                    Dim oRow As DataRow = Nothing
                    Try
                        oRow = rowView.Row
                    Catch
                    End Try
                    If oRow IsNot Nothing Then
                        ' The matter is made current before the menu switches to ClientCaseMain,
                        ' so that view opens on this matter.
                        SetCurrentMatterAndFormFields(oRow.Item("Code"))
                        oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")

                        hi = Nothing
                        oRow = Nothing
                        rowView = Nothing
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the contacts for the current handler, then relabels two columns from application-wide
    ''' labels.
    ''' </summary>
    Private Sub PageLoad()
        Dim dt As DataTable = New DataTable

        Try
            Dim params() As System.Data.OleDb.OleDbParameter =
                                  {New System.Data.OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)}
            ' Only the first table of the returned data set is bound to the grid.
            dt = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetContactsByHandlerPrivilege"), params, True).Tables(0)
            gvClientContact.ItemsSource = dt
            For Each goCol As DevExpress.Xpf.Grid.GridColumn In gvClientContact.Columns
                Try
                    If goCol IsNot Nothing AndAlso Not String.IsNullOrEmpty(goCol.HeaderCaption) Then
                        ' Headers are matched on HeaderCaption. For example, "Billing Matter"
                        ' becomes "Billing " plus MatterLabel, so a label of "Case" gives "Billing
                        ' Case".
                        If goCol.HeaderCaption = "Fe" Then
                            goCol.Header = KHCommonControls.SharedProc.FSlashELabel
                        ElseIf goCol.HeaderCaption = "Billing Matter" Then
                            goCol.Header = "Billing " & Globals.MatterLabel
                        End If
                    End If
                Catch
                End Try
            Next

            params = Nothing
        Catch ex As Exception
            ' When the data object is missing the error is not logged, and the grid keeps its
            ' previous source.
            If DBCode.moKHD Is Nothing Then Exit Sub
            Application.LogHandledError(ex)
        End Try
        dt = Nothing
    End Sub
#End Region

End Class
