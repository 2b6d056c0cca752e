' Shows one purchase bill as read-only. The constructor sizes the window, then fills the header
' labels and a line grid from the first table of a DataSet. Double-clicking a grid line opens a
' modal detail window built from that line plus the header's posting ref, date and reference. That
' detail window comes from an overridable factory, so derived dialogs can supply their own. Escape
' closes the window, and closing calls the empty timer hook the IDialog contract requires.
Imports DevExpress.Xpf
Imports System.Windows
Imports System.Windows.Input

Public Class PurchaseBillMaintenanceDialog : Inherits Window : Implements IDialog

    '// interface properties
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    '// interface methods
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        '// do any pre-processing before cancel click fires
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        '// do any pre-processing before accept click fires
    End Sub
#Region "Interface-Related"
    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
#End Region

    Public Sub New(ds As DataSet)

        ' This call is required by the designer.
        InitializeComponent()

        '// Add any initialization after the InitializeComponent() call.
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 750, 500)
        ' Sizing runs before population, so a DataSet with no rows still gives an empty, correctly
        ' sized window.
        PopulateValues(ds)

    End Sub
    Public Sub PopulateValues(ByRef ds As DataSet)
        Try
            ' Nothing is shown unless the first table has at least one row, so a null or empty
            ' DataSet leaves the grid and labels blank.
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                dxgPurchaseBill.ItemsSource = ds.Tables(0)
                ' The header fields are read only from the first row, while the grid shows every
                ' row as a bill line.
                lSupplier.Text = ds.Tables(0).Rows(0).Item("SUPP").ToString.Trim
                ' DATE is converted from its trimmed string form, while ENTRYDATE below is
                ' converted directly; both display as short dates in the current culture.
                lDate.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("DATE").ToString.Trim).ToShortDateString()
                lRef.Text = ds.Tables(0).Rows(0).Item("REF").ToString.Trim
                lTotal.Text = ds.Tables(0).Rows(0).Item("TOTAL").ToString.Trim
                lBatchNo.Text = ds.Tables(0).Rows(0).Item("BATCHNO").ToString.Trim
                lPostingPref.Text = ds.Tables(0).Rows(0).Item("HeadPostRef").ToString.Trim
                lNarrative.Text = ds.Tables(0).Rows(0).Item("NARR").ToString.Trim
                lPer.Text = ds.Tables(0).Rows(0).Item("PERNO").ToString.Trim
                lYear.Text = ds.Tables(0).Rows(0).Item("YEAR").ToString.Trim
                lEnteredBy.Text = CStr(ds.Tables(0).Rows(0).Item("USERCODE"))
                lEnteredOn.Text = Convert.ToDateTime(ds.Tables(0).Rows(0).Item("ENTRYDATE")).ToShortDateString()
            End If

        Catch ex As System.Exception
            ' A failure part-way through leaves the labels filled up to the failing field; the
            ' error is logged rather than shown.
            Application.LogHandledError(ex)

        End Try

    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        ' unused - but the controls call it.  MUST stay.
    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub

    Private Sub dxgPurchaseBillView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs)
        Try
            ' The row is read through the view's focused handle and cast to DataRowView, because
            ' the grid is bound to a DataTable.
            Dim oRow As DataRowView = CType(dxgPurchaseBill.GetRow(dxgPurchaseBillView.FocusedRowHandle), DataRowView)
            ' OUTLAY fills the sType parameter, and the outlay code and matter details are passed
            ' empty. Date, posting ref and reference come from the header labels, so they arrive
            ' as display text rather than raw row values.
            Dim oPurchaseBillDetailDialog As Window = NewDetailDialog(Me.lPostingPref.Text, Me.lDate.Text, Me.lRef.Text, oRow.Item("OUTLAY").ToString, _
                                                                    String.Empty, oRow.Item("MATTER").ToString, String.Empty, _
                                                                    oRow.Item("VatCode").ToString, oRow.Item("LineTotal").ToString, oRow.Item("VATVAL").ToString, _
                                                                    oRow.Item("NARR").ToString)
            ' Setting the owner keeps the detail window tied to this dialog while it runs modally.
            oPurchaseBillDetailDialog.Owner = Window.GetWindow(Me)
            oPurchaseBillDetailDialog.ShowDialog()
        Catch oEx As Exception
            Application.LogHandledError(oEx)
        End Try
    End Sub

    ''' <summary>
    ''' The window of one line of the bill: SAM4's here; the ledgers without SAM4 open theirs
    ''' (BankDetailWindow).
    ''' </summary>
    Protected Overridable Function NewDetailDialog(ByVal sPostingRef As String, ByVal sDate As String, ByVal sRef As String, ByVal sType As String, ByVal sOutlayCode As String,
                                                   ByVal sMatter As String, ByVal sMatterDetails As String, ByVal sVatCode As String, ByVal sGross As String, ByVal sVat As String, ByVal sNarrative As String) As Window
        ' Returns the SAM4 detail window, passing the arguments through in the same order.
        Return New PurchaseBillDetailDialog(sPostingRef, sDate, sRef, sType, sOutlayCode, sMatter, sMatterDetails, sVatCode, sGross, sVat, sNarrative)
    End Function

    ''' <summary>
    ''' Escape is the only key handled; every other key passes through untouched.
    ''' </summary>
    Private Sub MaintainACLedgerPurchaseBillSAM4_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        '// off-ramp
        If e.Key = Key.Escape Then
            Me.Close()
        End If

    End Sub
End Class
