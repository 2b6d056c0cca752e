' Pairs a month number with a month text as a simple settable data holder.
Imports System.Data.SqlClient
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Docking
Imports System.Data.Common
Imports EvlavelData
Imports DevExpress.Xpf.Editors
Imports ObdaNor
Imports System.Management

Public Class MonthItem

#Region "Variables and Constructors"

    Private _MonthNumber As Integer
    Private _Month As String

    ''' <summary>
    ''' Leaves MonthNumber at 0 and Month at Nothing until the setters are called.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Accepts any integer, because no range check is made.
    ''' </summary>
    Public Property MonthNumber() As Integer
        Get
            Return _MonthNumber
        End Get
        Set(value As Integer)
            _MonthNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Stored independently of MonthNumber, so nothing keeps the text and number consistent.
    ''' </summary>
    Public Property Month() As String
        Get
            Return _Month
        End Get
        Set(value As String)
            _Month = value
        End Set
    End Property

#End Region

End Class
