''' <summary>
''' The client/matter ledger of one matter in a window of its own, over the cheque request, payment
''' receipt or bill that asks for it (Globals.ShowACLedgerDialog, ChequeRequestDialog, ChequeRequestWindow,
''' PaymentReceiptDialog): the ledger page with that matter preset, which leaves the main window's
''' ribbon alone. This one holds ACLedgerPage, the ledger without SAM4.
''' </summary>
Public Class ACLedgerWindow
    Inherits Window

    Private ReadOnly moPage As ICenterForm

    Public Sub New(ByVal sMatter As String)
        Me.New(New ACLedgerPage With {.mbUsePresetMatterCode = True, .msCurrentMatterCode = sMatter, .ChangeRibbonBar = False}, sMatter)
    End Sub

    Protected Sub New(ByVal oPage As ICenterForm, ByVal sMatter As String)
        moPage = oPage
        Content = oPage
        Title = ResCode.GetResourceString("AccountLedger") & " - " & sMatter
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        KHSkins.AppSkin.SetSizeFromAppSkin(Me, 1000, 600)
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        moPage.RefreshDataContext()
        moPage.ReloadPage()
    End Sub

    Private Sub Window_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        CType(moPage, IDisposable).Dispose()
    End Sub

End Class

''' <summary>
''' The ledger window of SAM4 matters whose accounts screens are the program's own
''' (UseDotNetSAM4Billing): it holds ACLedgerPageSAM4.
''' </summary>
Public Class DotNetACLedgerWindow
    Inherits ACLedgerWindow

    Public Sub New(ByVal sMatter As String)
        MyBase.New(New ACLedgerPageSAM4 With {.mbUsePresetMatterCode = True, .msCurrentMatterCode = sMatter, .ChangeRibbonBar = False}, sMatter)
    End Sub

End Class
