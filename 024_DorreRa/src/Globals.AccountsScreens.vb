Partial Public Class Globals

    ''' <summary>
    ''' Who gets the program's own accounts screens instead of the SAM4 accounts program: the values
    ''' of UseDotNetSAM4Billing ("Y" everyone, "U" users who prefer them). The cheque request's ledger
    ''' link (ChequeRequestDialog.ShowAcLedgerDialog) compares the setting with them.
    ''' </summary>
    Public Enum DotNetSAM4BillingAcFunctionsType
        All = 1
        User = 2
    End Enum

End Class
