Option Explicit On
Option Strict On

Imports System.Windows.Controls

Partial Public Class CaseDiaryPage
    Inherits UserControl

#Region "Preview Controls"

#End Region

End Class
