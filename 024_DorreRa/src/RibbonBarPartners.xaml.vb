' Ribbon bar of partner and ledger report buttons, all sharing one click handler that chooses its
' action by the clicked button's name. Each report window it opens is owned by the window hosting
' this ribbon bar.
Imports System.Windows.Controls
Imports System.Windows
Imports KHSkins
Imports KHDocFolderTree

Public Class RibbonBarPartners
    Implements IRibbonBar

    Public Sub New()

        InitializeComponent()

    End Sub

    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext

        ' Access to this bar's controls is decided by the current user through
        ' CurrentUser.SetControlAccess whenever the data context is refreshed.
        CurrentUser.SetControlAccess(Me)

    End Sub

    Private Sub ClickRibbonBarItem(sender As Object, e As RoutedEventArgs)
        Dim oSender As ImageButton

        '' Test if it is of type ImageButton.
        oSender = TryCast(sender, ImageButton)

        If Not oSender Is Nothing Then
            ' The case strings must match the button names given in the XAML, or the click does
            ' nothing. The two ledger windows open modally, while the partner report opens without
            ' blocking.
            Select Case oSender.Name
                Case "dpReports_CreditorsLedger"
                    Dim oReport As CreditorsLedgerWindow = New CreditorsLedgerWindow()
                    oReport.Owner = Window.GetWindow(Me)
                    oReport.ShowDialog()
                    Exit Sub
                Case "dpReports_NominalLedger"
                    Dim oReport As NominalLedgerDialog = New NominalLedgerDialog()
                    oReport.Owner = Window.GetWindow(Me)
                    oReport.ShowDialog()
                    Exit Sub
                Case "dpReports_PartnerReport"

                    Dim [oR] As Window = New obdanor.main_windows("PR", CurrentUser.msCurrentHandler, True)

                    [oR].Owner = Window.GetWindow(Me)
                    [oR].Show()

                    Exit Sub
                ' The balance sheet button is matched but does nothing.
                Case "dpTypes_BalanceSheet"
                    Exit Sub
            End Select
        End If

    End Sub

End Class
