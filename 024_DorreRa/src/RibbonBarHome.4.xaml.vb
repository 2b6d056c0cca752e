Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar

#Region "Print Label/Export to PDF"

#End Region

#Region "Documents Tab Controls"

#End Region

#Region "Setup Tab Controls"

#End Region

#Region "Time Recording Tab Controls"

#End Region

#Region "Accounts & Finances Ledger Controls"

#End Region

#Region "Time Ledger Controls"

#End Region

#Region "Undertakings Tab Controls"

#End Region

#Region "Document Manager: Documents Ribbon Bar Tab Controls"

#End Region

#Region "Document Manager: Briefs Ribbon Bar Tab Controls"

#End Region

#Region "Print Case Properties"

#End Region

#Region "Print Firm Undertakings"

#End Region
End Class
