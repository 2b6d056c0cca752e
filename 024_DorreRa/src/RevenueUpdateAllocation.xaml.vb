' Dialog that lets the user allocate a payment's tax and interest amounts against one debt
' breakdown row of the current matter. The constructor stores the two available amounts, clamped
' at zero, and the payment reference, and AfterLoad fills the grid through LoadPage. Selecting a
' row shows its outstanding figures and pre-fills each allocation box with the lesser of
' outstanding and available. Leaving an allocation box subtracts a changed entry from the
' outstanding figure shown. OK checks the entries against the available amounts, writes one
' allocation record for the selected row and closes.
Imports DevExpress.Xpf.Grid

Public Class DebtAllocationDialog
    Implements IDialog
    ''' <summary>
    ''' Upper limits for the tax and interest entries checked in btnOK_Click and used for
    ''' pre-filling in gvDebtDetails_SelectedItemChanged; the constructor keeps them at zero or
    ''' above.
    ''' </summary>
    Private _AllocateAmt As Decimal
    Private _AllocateIntrest As Decimal
    Private _postref As Integer = 0
    ''' <summary>
    ''' Nothing in this class sets this flag; it changes only through the Cancelled property.
    ''' </summary>
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Text of each allocation box when it gained focus, so its LostFocus handler can tell whether
    ''' the user changed it.
    ''' </summary>
    Private GotFocusAllocateValue1 As String
    Private GotFocusAllocateValue2 As String
    ''' <summary>
    ''' Initialize the dialog
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        LoadPage()
    End Sub

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' A negative amount is stored as zero, so -5 behaves as having nothing to allocate. Any entry
    ''' above 0 then fails the OK check.
    ''' </summary>
    Public Sub New(ByVal AllocateAmt As Decimal, ByVal AllocateIntrest As Decimal, ByVal postref As Integer)
        ' This call is required by the designer.
        InitializeComponent()
        If (AllocateAmt < 0) Then
            _AllocateAmt = 0
        Else
            _AllocateAmt = AllocateAmt
        End If
        If (AllocateIntrest < 0) Then
            _AllocateIntrest = 0
        Else
            _AllocateIntrest = AllocateIntrest
        End If
        _postref = postref
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Private Sub LoadPage()
        Try
            Dim oResult As DataSet = Nothing
            Dim odtDebtBreakdowns As DataTable = Nothing

            ' Breakdowns are limited to the matter currently open in the main window.
            Dim oParams() As OleDb.OleDbParameter = { _
                New OleDb.OleDbParameter("@MATTERCODE", Globals.oMainWindow.moCurrentMatter.MatterCode)
            }

            Try
                ' A failed query is logged; the grid is then bound to Nothing and shows no
                ' rows.
                oResult = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDebtBreakDown"), oParams, True)
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
            ' Only the first table of the result is shown; a missing or empty result leaves the
            ' grid source as Nothing.
            If Not (oResult Is Nothing) AndAlso Not (oResult.Tables Is Nothing) AndAlso (oResult.Tables.Count > 0) Then
                odtDebtBreakdowns = oResult.Tables(0)
            End If
            gvDebtDetails.ItemsSource = odtDebtBreakdowns
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Closes without setting Cancelled.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Try
            ' Or does not short-circuit, so all four conversions run. Text that is not a number
            ' makes Convert.ToDecimal throw. The Catch below logs the error, and the dialog stays
            ' open. Example: with 100 available, an entry of 120 shows the warning.
            If _AllocateAmt < Convert.ToDecimal(txtAllocate1.Text) _
                Or _AllocateIntrest < Convert.ToDecimal(txtAllocate2.Text) _
                Or Convert.ToDecimal(txtAllocate1.Text) < 0 _
                Or Convert.ToDecimal(txtAllocate2.Text) < 0 Then
                Dim lst As New List(Of String)
                lst.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), "over allocation is not allowed,please unallocate and start again!!!", "revenue allocation", MessageDialog.IconType.Warning, lst, Nothing, 1)
            Else
                ' This is a numeric comparison, so any form of zero counts as nothing
                ' entered.
                If (Convert.ToDecimal(txtAllocate1.Text) <> 0) Or (Convert.ToDecimal(txtAllocate2.Text) <> 0) Then
                    ' With no row selected nothing is written, yet the dialog still closes below.
                    If gvDebtDetails.SelectedItems.Count > 0 Then
                        Dim rowView As DataRowView = DirectCast(gvDebtDetails.SelectedItems(0), DataRowView)

                        ' The chosen breakdown's record id is kept in the shared
                        ' CACommon.revenueRecordID for code outside this dialog.
                        CACommon.revenueRecordID = CInt(rowView.Row("RECORDID"))

                        ' The amounts are passed as the raw text of the boxes, which the checks
                        ' above have shown to be numbers.
                        Dim oParams() As OleDb.OleDbParameter = { _
                            New OleDb.OleDbParameter("@PAYMENTID", _postref), _
                            New OleDb.OleDbParameter("@BREAKDOWNID", rowView.Row("RECORDID")), _
                            New OleDb.OleDbParameter("@TAXAMOUNT", txtAllocate1.Text), _
                            New OleDb.OleDbParameter("@INTERESTAMOUNT", txtAllocate2.Text), _
                            New OleDb.OleDbParameter("@TYPE", ""), _
                            New OleDb.OleDbParameter("@MATTERCODE", Globals.oMainWindow.moCurrentMatter.MatterCode)}
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("RevenueInsertDebtAllocation"), oParams, True)
                    End If
                    Me.Close()
                Else
                    ' Both fields are zero here; when both read "0.00", txtAllocate2 gets focus last and keeps it.
                    If txtAllocate1.Text = "0.00" Then
                        txtAllocate1.Focus()
                    End If
                    If txtAllocate2.Text = "0.00" Then
                        txtAllocate2.Focus()
                    End If
                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The first selected row drives the outstanding and allocation boxes.
    ''' </summary>
    Private Sub gvDebtDetails_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs) Handles gvDebtDetails.SelectedItemChanged
        Try
            If gvDebtDetails.SelectedItems.Count > 0 Then
                Dim rowView As DataRowView = DirectCast(gvDebtDetails.SelectedItems(0), DataRowView)
                txtOutstanding1.Text = Convert.ToString(rowView.Row("OSTAXAMOUNT"))
                txtOutstanding2.Text = Convert.ToDecimal(rowView.Row("OSINTERESTAMT"))
                ' Pre-fills the lesser of outstanding and available. With 100 available, an
                ' outstanding 80 gives 80-100 = -20, so 80 is used. An outstanding 150 gives 50,
                ' so 100 is used. Interest follows the same rule below.
                If (Convert.ToDecimal(rowView.Row("OSTAXAMOUNT")) - _AllocateAmt <= 0) Then
                    txtAllocate1.Text = Convert.ToString(rowView.Row("OSTAXAMOUNT"))
                Else
                    txtAllocate1.Text = Convert.ToString(_AllocateAmt)
                End If
                If (Convert.ToDecimal(rowView.Row("OSINTERESTAMT")) - _AllocateIntrest <= 0) Then
                    txtAllocate2.Text = Convert.ToString(rowView.Row("OSINTERESTAMT"))
                Else
                    txtAllocate2.Text = Convert.ToString(_AllocateIntrest)
                End If
            End If
            ' Runs even when no row is selected. Any exception it raises is caught and logged
            ' here.
            CheckNegativeValues()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The outstanding text is converted to a number for the comparison. A negative outstanding
    ''' figure resets its allocation box to "0.00" and moves focus there. When both are negative,
    ''' focus ends on the interest box.
    ''' </summary>
    Public Sub CheckNegativeValues()
        If txtOutstanding1.Text < 0 Then
            txtAllocate1.Text = "0.00"
            txtAllocate1.Focus()
        End If
        If txtOutstanding2.Text < 0 Then
            txtAllocate2.Text = "0.00"
            txtAllocate2.Focus()
        End If
    End Sub

    Private Sub txtAllocate1_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Records the value on entry for comparison in txtAllocate1_LostFocus.
        GotFocusAllocateValue1 = txtAllocate1.Text
    End Sub

    Private Sub txtAllocate1_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtAllocate1.LostFocus
        ' A blank box becomes "0.00", so the conversions in btnOK_Click do not fail on an empty
        ' string.
        If (txtAllocate1.Text = String.Empty) Then
            txtAllocate1.Text = "0.00"
        End If
        ' Subtraction happens only when the text changed since focus, is a number and is not "0.00",
        ' and the outstanding figure is a number. It reduces
        ' the figure currently shown: 100.00 less 30 gives 70, and a later changed entry of 20
        ' gives 50.
        If (txtAllocate1.Text <> GotFocusAllocateValue1 AndAlso txtAllocate1.Text <> "0.00" AndAlso IsNumeric(txtAllocate1.Text) AndAlso IsNumeric(txtOutstanding1.Text)) Then
            ' Both texts are converted to numbers, and the difference is written back as text.
            txtOutstanding1.Text -= txtAllocate1.Text
        End If

    End Sub

    Private Sub txtAllocate2_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Records the value on entry for comparison in txtAllocate2_LostFocus.
        GotFocusAllocateValue2 = txtAllocate2.Text
    End Sub

    Private Sub txtAllocate2_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtAllocate2.LostFocus
        ' The interest box follows the same rules as the tax box, working on txtOutstanding2.
        If (txtAllocate2.Text = String.Empty) Then
            txtAllocate2.Text = "0.00"
        End If
        If (txtAllocate2.Text <> GotFocusAllocateValue2 AndAlso txtAllocate2.Text <> "0.00" AndAlso IsNumeric(txtAllocate2.Text) AndAlso IsNumeric(txtOutstanding2.Text)) Then
            ' Reduces the interest outstanding figure shown, as the tax handler does for tax.
            txtOutstanding2.Text -= txtAllocate2.Text
        End If
    End Sub
End Class
