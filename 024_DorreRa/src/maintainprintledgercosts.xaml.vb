Option Explicit On
Option Strict On

Imports System.Windows.Controls.Primitives

Partial Public Class PrintLedgerCostsDialog

End Class
