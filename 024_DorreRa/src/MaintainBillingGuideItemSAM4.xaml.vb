' A WPF dialog edits one billing guide item. The constructor copies the item's values into the
' controls and sets the allowed range for the amount to bill. AfterLoad fills the VAT code list,
' and OK writes the edits back to the item and saves it. Cancelled is true after construction and
' becomes false only on a successful accept, so callers should read it once the dialog closes.
Imports System.Windows

Public Class BillingGuideItemDialog
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Property oBillingGuideItemSAM4 As BillingGuideItemSAM4 = Nothing

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        leVATCodes.ItemsSource = VATCodeListItem.ListAllVATCodes()
        leVATCodes.EditValue = oBillingGuideItemSAM4.VatCode
        leVATCodes.gListView.BestFitColumns()
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' If no item was supplied, OK does nothing and the dialog stays open.
        If Not oBillingGuideItemSAM4 Is Nothing Then
            oBillingGuideItemSAM4.Description = tbNarrative.Text
            ' Only type "O" items, in either case, take the amount and VAT code. Other types keep
            ' their stored values.
            If oBillingGuideItemSAM4.Type.ToUpper = "O" Then
                oBillingGuideItemSAM4.ChargeValue = Convert.ToDecimal(seToBill.EditValue)
                oBillingGuideItemSAM4.VatCode = leVATCodes.EditValue
            End If

            oBillingGuideItemSAM4.Save()
            Cancelled = False
            Close()
        End If
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Sub New(ByRef oItem As BillingGuideItemSAM4, Optional bCompositeBill As Boolean = False)
        InitializeComponent()
        If oItem Is Nothing Then
            Cancelled = True
            Close()
        Else
            Me.oBillingGuideItemSAM4 = oItem

            teOriginalOutlay.Text = oItem.OriginalValue.ToString("N2")
            teOutlayBilled.Text = oItem.OutlayBilled.ToString()
            seToBill.EditValue = oItem.ChargeValue.ToString("N2")
            ' The range keeps the original's sign and stops at the unbilled remainder. For
            ' example, original 100 with 30 billed allows 0 to 70, and original -100 with -30
            ' billed allows -70 to 0.
            If (oItem.OriginalValue > 0) Then
                Me.seToBill.MinValue = New Decimal(0)
                Me.seToBill.MaxValue = oItem.OriginalValue - oItem.OutlayBilled
            Else
                Me.seToBill.MinValue = oItem.OriginalValue - oItem.OutlayBilled
                Me.seToBill.MaxValue = New Decimal(0)
            End If
            tbNarrative.Text = oItem.Description

            ' Outlay fields are shown only for type "O" items outside a composite bill.
            If oItem.Type.ToUpper = "O" And bCompositeBill = False Then
                gOutlayFields.Visibility = Windows.Visibility.Visible
            Else
                gOutlayFields.Visibility = Windows.Visibility.Collapsed
            End If

            dcLoad.DoLoaded(Me)
            ' Set here so that closing the window any other way counts as a cancel.
            Cancelled = True
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

End Class
