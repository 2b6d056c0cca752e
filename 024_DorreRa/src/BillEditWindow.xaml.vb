''' <summary>
''' A draft bill of a matter: its addressee, address, date, description and message, its lines and
''' their totals (MyBillsPage's edit, Globals.DraftBill and Globals.EditBill without SAM4). Without a
''' bill it starts a new one for the current matter, dated today, requested by the handler. Save
''' stores the header through the bill's own Save; Save and Cancel both close it with ShowDialog
''' True, Cancelled telling them apart, and MustRefresh set once anything was stored. bDefault is
''' what DraftBill is given.
''' </summary>
Public Class BillEditWindow

    Public Property Cancelled As Boolean
    Public Property MustRefresh As Boolean

    ''' <summary>The bill shown: a BillListItem, or a BillListItemSAM4 in BillRequestDialog.</summary>
    Private moBill As Object

    Public Sub New(ByVal bDefault As Boolean, ByVal oBill As BillListItem)
        Me.New(If(oBill IsNot Nothing, oBill,
                  If(HasMatter(), New BillListItem With {.Addressee = "", .Address = "", .Description = "", .Type = "", .OurRef = "", .YourRef = "",
                                                         .OpenInvoice = "", .Message = "", .TransferToPay = "", .Released = "N", .BillSent = ""}, Nothing)))
    End Sub

    Protected Sub New(ByVal oBill As Object)
        InitializeComponent()
        moBill = oBill
        If moBill Is Nothing Then
            ' No current matter to bill.
            Cancelled = True
            Exit Sub
        End If
        If moBill.DraftNo = 0 Then
            moBill.Matter = Globals.oMainWindow.moCurrentMatter.MatterCode
            moBill.BillDate = Date.Today
            moBill.RequestedByCode = CurrentUser.msCurrentHandler
            moBill.FECode = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.lblFe.Text
        End If
        Title = Title & " - " & moBill.Matter
        lblMatter.Text = moBill.Matter
        txtAddressee.Text = moBill.Addressee
        txtAddress.Text = moBill.Address
        dtBillDate.EditValue = If(moBill.BillDate = Date.MinValue, Date.Today, moBill.BillDate)
        txtDescription.Text = moBill.Description
        txtMessage.Text = moBill.Message
        ShowLines()
    End Sub

    Protected Shared Function HasMatter() As Boolean
        Return Globals.oMainWindow IsNot Nothing AndAlso Globals.oMainWindow.moCurrentMatter IsNot Nothing AndAlso
               Not String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode)
    End Function

    Private Sub ShowLines()
        gDetails.ItemsSource = moBill.BillDetails
        lblTotals.Text = String.Format("Fees {0:0.00}   Outlay {1:0.00}   Misc {2:0.00}", moBill.TotalFees, moBill.TotalOutlay, moBill.TotalMisc)
    End Sub

    ''' <summary>Stores the header as shown; False (after telling the user) when the bill could not be stored.</summary>
    Private Function SaveBill() As Boolean
        moBill.Addressee = txtAddressee.Text.Trim
        moBill.Address = txtAddress.Text.Trim
        moBill.BillDate = If(dtBillDate.EditValue, Date.Today)
        moBill.Description = txtDescription.Text.Trim
        moBill.Message = txtMessage.Text.Trim
        Dim oSaved As Object = moBill.Save()
        If oSaved Is Nothing Then
            Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            Globals.ShowMessage(Me, ResCode.GetResourceString("UnableToUpdate"), ResCode.GetResourceString("UnableToUpdateHeader"), MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
            Return False
        End If
        moBill = oSaved
        MustRefresh = True
        Return True
    End Function

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        If SaveBill() Then
            Cancelled = False
            DialogResult = True
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Opens a line of a SAM4 bill, or a new one of the type given ("F", "O" or "M"), in the bill line
    ''' dialog (BillDetailDialog); a new bill is stored first, so that its lines have a bill.
    ''' </summary>
    Protected Sub EditLine(ByVal oLine As BillDetailItemSAM4, ByVal sType As String)
        If moBill.DraftNo = 0 AndAlso Not SaveBill() Then Exit Sub
        Dim oDetail As New BillDetailDialog(CType(moBill, BillListItemSAM4), oLine, sType) With {.Owner = Me}
        oDetail.ShowDialog()
        If Not oDetail.Cancelled Then
            moBill.BillDetails = Nothing
            MustRefresh = True
            ShowLines()
        End If
    End Sub

End Class

''' <summary>
''' The draft bill of a SAM4 matter whose accounts screens are the program's own (Globals.DraftBill and
''' Globals.EditBill): the bill window over a BillListItemSAM4, whose lines are added and changed in the
''' bill line dialog.
''' </summary>
Public Class BillRequestDialog
    Inherits BillEditWindow

    Public Sub New(ByVal bDefault As Boolean, ByVal oBill As BillListItemSAM4)
        MyBase.New(If(oBill IsNot Nothing, oBill,
                      If(HasMatter(), New BillListItemSAM4 With {.Addressee = "", .Address = "", .Description = "", .Type = "", .OpenInvoice = "",
                                                                 .Message = "", .TransferToPay = "", .Released = "N", .Proforma = "", .Branch = ""}, Nothing)))
        spAddLines.Visibility = Visibility.Visible
    End Sub

    Private Sub btnAddFee_Click(sender As Object, e As RoutedEventArgs) Handles btnAddFee.Click
        EditLine(Nothing, "F")
    End Sub

    Private Sub btnAddOutlay_Click(sender As Object, e As RoutedEventArgs) Handles btnAddOutlay.Click
        EditLine(Nothing, "O")
    End Sub

    Private Sub btnAddMisc_Click(sender As Object, e As RoutedEventArgs) Handles btnAddMisc.Click
        EditLine(Nothing, "M")
    End Sub

    Private Sub gDetails_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles gDetails.MouseDoubleClick
        Dim oLine As BillDetailItemSAM4 = TryCast(gDetails.CurrentItem, BillDetailItemSAM4)
        If oLine IsNot Nothing Then EditLine(oLine, oLine.Type)
    End Sub

End Class
