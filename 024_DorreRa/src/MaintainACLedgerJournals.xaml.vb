' Shows one ledger journal batch in a read-only dialog: the first table of the given DataSet fills
' the grid, and its first row supplies the header labels. Double-clicking a grid row opens a
' detail dialog built from that row plus values read back from those labels, so the header must
' already be filled. Escape closes the window.
Imports System.ComponentModel
Imports System.Windows
Imports KHSkins

Public Class LedgerJournalsDialog
    Implements IDialog

    Private _Cancelled As Boolean

    Sub New(ByVal ds As DataSet)
        InitializeComponent()
        AppSkin.SetSizeFromAppSkin(Me, 730, 500)
        PopulateValues(ds)
    End Sub

    Public Sub PopulateValues(ByRef ds As DataSet)
        Try
            ' A null DataSet, or one with no tables or rows, leaves every control at its default.
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                dxgJournals.ItemsSource = ds.Tables(0)

                lBranch.Content = ds.Tables(0).Rows(0)("BRANCH")
                ' A DBNull here or in NARR throws, so the catch logs it and the labels below stay
                ' unset.
                lDate.Content = Convert.ToDateTime(ds.Tables(0).Rows(0)("DATE")).ToShortDateString
                lRef.Content = ds.Tables(0).Rows(0)("REF")
                lBatchNo.Content = ds.Tables(0).Rows(0)("BATCHNO")
                lPostingPref.Content = ds.Tables(0).Rows(0)("PREF")
                lNarrative.Text = CStr(ds.Tables(0).Rows(0)("NARR"))
                lPer.Content = ds.Tables(0).Rows(0)("PERNO")
                lYear.Content = ds.Tables(0).Rows(0)("YEAR")
                lEnteredBy.Content = ds.Tables(0).Rows(0)("USERCODE")
                lEnteredOn.Content = Convert.ToDateTime(ds.Tables(0).Rows(0)("ENTRYDATE")).ToShortDateString

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    ''' <summary>
    ''' KillMyTimers is empty here, so closing does no extra work.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub dxgJournalsView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        Try
            ' The focused row is cast to DataRowView because ItemsSource is a DataTable.
            Dim da As DataRowView = CType(dxgJournals.GetRow(dxgJournalsView.FocusedRowHandle), DataRowView)
            ' Posting prefix, date and ref come from the labels, so the date passed is the short
            ' date string, not the stored value.
            Dim d As New MaintainACLedgerJournalDetailDialog(CStr(lPostingPref.Content), CStr(lDate.Content), CStr(lRef.Content), da("OUTLAY").ToString, String.Empty, da("MATTER").ToString, String.Empty, da("VALUE").ToString, da("NARR").ToString, da("VATVAL").ToString, lBranch.Content.ToString.Trim) With {
               .Owner = Window.GetWindow(Me)
            }
            d.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub MaintainACLedgerJournals_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Stored only, because nothing in this class sets it.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
End Class
