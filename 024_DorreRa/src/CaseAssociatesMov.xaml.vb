' Declares part of a WPF window class that implements IDialog and holds private string, integer
' and grid fields for the rest of the class.
#Region "imports"
Imports KHDTSearchS.EvlavelSearch
Imports EvlavelData
Imports DevExpress.Xpf.Editors
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Xml.XPath

#End Region

Partial Public Class CaseAssociatesNameAdd
    Inherits System.Windows.Window
    Implements IDialog
    Private Code As String
    Dim m_oGrid As System.Windows.Controls.Grid
    Dim OnEdit As Integer
    Dim CaseCode As String
    ''' <summary>
    ''' The As String clause applies to all three names in this list, so each one is a String.
    ''' </summary>
    Private _Contype, TempTradingAddress, TempLegalAddress As String
    Private _connum As String
#Region "Form Properties"
#End Region ' Form Properties

End Class
