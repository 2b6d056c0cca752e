' Shows one lodgement read-only. The constructor gets a DataSet, binds its first table to the grid
' and copies that table's first row into the header labels, so every detail row carries the same
' header columns. Double-clicking a grid row opens a modal detail window, built from that row plus
' the posting reference, date and reference labels filled earlier. Escape closes the window. Most
' dialog interface members have empty bodies.
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports DevExpress.Xpf.Grid
Imports ZalbeLor
Public Class LedgerLodgementDialog
    Implements IDialog

    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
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

    Public Sub New(ByVal ds As DataSet)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Call PopulateValues(ds)

        AppSkin.SetSizeFromAppSkin(Me, 730, 500)
    End Sub

    ''' <summary>
    ''' Nothing happens when ds is Nothing or has no tables or rows, and the labels keep their
    ''' designer text. A DBNull in any header column makes CStr or ToDateTime throw. That error is
    ''' caught and logged, so labels before the failing column stay set and later ones do not.
    ''' </summary>
    Sub PopulateValues(ByRef ds As DataSet)
        Try
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    ' write the header values and call grid population with ds for detail
                    dxgLodgement.ItemsSource = ds.Tables(0)
                    lBank.Text = CStr(ds.Tables(0).Rows(0).Item("BankAccount"))
                    lDate.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("DATE")).ToShortDateString
                    lRef.Text = CStr(ds.Tables(0).Rows(0).Item("REF"))
                    lTotal.Text = CStr(ds.Tables(0).Rows(0).Item("TOTAL"))
                    lBatchNo.Text = CStr(ds.Tables(0).Rows(0).Item("BATCHNO"))
                    lPostingPref.Text = CStr(ds.Tables(0).Rows(0).Item("HeadPostRef"))
                    lNarrative.Text = CStr(ds.Tables(0).Rows(0).Item("NARR"))
                    lPer.Text = CStr(ds.Tables(0).Rows(0).Item("PERNO"))
                    lYear.Text = CStr(ds.Tables(0).Rows(0).Item("YEAR"))
                    lEnteredBy.Text = CStr(ds.Tables(0).Rows(0).Item("USERCODE"))
                    lEnteredOn.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("ENTRYDATE")).ToShortDateString

                    ' The three pay-from elements are shown only when ClientBank is non-empty;
                    ' otherwise they are collapsed so they take no space.
                    If Not String.IsNullOrEmpty(CStr(ds.Tables(0).Rows(0).Item("ClientBank"))) Then
                        tbPayFrom.Visibility = Windows.Visibility.Visible
                        tbPayFromAc.Visibility = Windows.Visibility.Visible
                        lPayFromAc.Visibility = Windows.Visibility.Visible
                        lPayFromAc.Text = CStr(ds.Tables(0).Rows(0).Item("ClientBank"))
                    Else
                        tbPayFrom.Visibility = Windows.Visibility.Collapsed
                        tbPayFromAc.Visibility = Windows.Visibility.Collapsed
                        lPayFromAc.Visibility = Windows.Visibility.Collapsed
                    End If
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        ' just called in to do nothing for now
    End Sub

    ''' <summary>
    ''' Closing routes through KillMyTimers, whose body is empty, so no cleanup runs here.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Call KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub dxgLodgementView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        Try
            ' The row comes from the focused row handle, so it is the row under focus at the
            ' double-click. A null row makes the drv.Item calls throw, and that error is logged.
            Dim drv As DataRowView = DirectCast(dxgLodgement.GetRow(dxgLodgementView.FocusedRowHandle), DataRowView)

            ' Header values come from the label text, so the date arrives already as a short date
            ' string. The two String.Empty arguments fill positions that have no source in this
            ' grid.
            Dim mMaintainLedgerEntry As New LedgerLodgementDetailWindow(lPostingPref.Text, lDate.Text, lRef.Text, drv.Item("OUTLAY").ToString, String.Empty, drv.Item("MATTER").ToString, String.Empty, drv.Item("LineTotal").ToString, drv.Item("NARR").ToString, drv.Item("VATVAL").ToString)

            mMaintainLedgerEntry.Owner = Window.GetWindow(Me)
            mMaintainLedgerEntry.ShowDialog()

        Catch ex As Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Escape closes the window; other keys are ignored here.
    ''' </summary>
    Private Sub MaintainACLedgerLodgementSAM4_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then Me.Close()
    End Sub

End Class
