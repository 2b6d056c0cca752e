' Decides whether a name code is linked to more than one case and, if so, shows a modal window
' listing those cases so the user can continue, cancel or go back. CheckCaseAssociatesCases loads
' the rows through CaseAssociateCaseItem.GetCaseAssociateItems, which runs a stored procedure and
' maps each row to an item. It then passes the list to the window, which binds it to its list
' view. Each button stores its choice in MyResult before closing, and the caller reads that value
' once ShowDialog returns.
Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' Interaction logic for CaseAssociateCases.xaml
''' </summary>
Public Class CaseAssociateCases
    Implements IDialog

    Public Enum CaseAssociateCasesResult
        OK = 0
        Cancel = 1
        ReturnToDialog = 2
    End Enum

    ''' <summary>
    ''' ReturnToDialog is the default, so closing the window without a button, or through
    ''' HandleAccepted or HandleCancel (which leave MyResult alone), reports ReturnToDialog.
    ''' </summary>
    Private _MyResult As CaseAssociateCasesResult = DorreRa.CaseAssociateCases.CaseAssociateCasesResult.ReturnToDialog
    Property MyResult As CaseAssociateCasesResult
        Set(value As CaseAssociateCasesResult)
            _MyResult = value
        End Set
        Get
            Return _MyResult
        End Get
    End Property
    ''' <summary>
    ''' Returns OK without showing anything when loading or window construction throws, or when at
    ''' most one item comes back. For example, one associated case gives OK, while two open the
    ''' window.
    ''' </summary>
    Public Shared Function CheckCaseAssociatesCases(oOwner As Window, sNameCode As String) As CaseAssociateCasesResult
        Dim oItems As List(Of CaseAssociateCaseItem) = Nothing
        Try
            oItems = CaseAssociateCaseItem.GetCaseAssociateItems(sNameCode)
        Catch ex As Exception

        End Try
        If oItems IsNot Nothing AndAlso oItems.Count > 1 Then
            Dim oCACs As CaseAssociateCases = Nothing
            Try
                oCACs = New CaseAssociateCases(oItems)
            Catch ex As Exception

            End Try
            If oCACs IsNot Nothing Then
                ' GetWindow resolves the window that contains oOwner, so the dialog is owned by a
                ' top-level window.
                oCACs.Owner = Window.GetWindow(oOwner)
                oCACs.ShowDialog()
                ' ShowDialog blocks until the window closes, so MyResult already holds the
                ' button's choice here.
                Dim myRet As CaseAssociateCases.CaseAssociateCasesResult = oCACs.MyResult
                oCACs = Nothing
                Return myRet
            End If
        End If
        Return DorreRa.CaseAssociateCases.CaseAssociateCasesResult.OK
    End Function

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Private _Cancelled As Boolean
    Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property

    ''' <summary>
    ''' Sets only Cancelled. MyResult keeps whatever value it already had.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub


    Public Sub New(oItems As List(Of CaseAssociateCaseItem))

        ' This call is required by the designer.
        InitializeComponent()
        ' The XAML title carries the %01 and %02 placeholders, which are filled with the
        ' configured associate and case labels.
        Title = Title.Replace("%01", Globals.AssociateLabel).Replace("%02", Globals.CaseLabel)
        Me.lvCaseAssociateCases.ItemsSource = oItems
        dcLoad.DoLoaded(Me)
    End Sub

    Private Sub btnOk_click(sender As Object, e As RoutedEventArgs)
        Me.MyResult = CaseAssociateCases.CaseAssociateCasesResult.OK
        Window.GetWindow(Me).Close()
    End Sub

    Private Sub btnReturn_click(sender As Object, e As RoutedEventArgs)
        Me.MyResult = CaseAssociateCases.CaseAssociateCasesResult.ReturnToDialog
        Window.GetWindow(Me).Close()
    End Sub

    Private Sub btnCancel_click(sender As Object, e As RoutedEventArgs)
        Me.MyResult = CaseAssociateCases.CaseAssociateCasesResult.Cancel
        Window.GetWindow(Me).Close()
    End Sub

End Class

Public Class CaseAssociateCaseItem
    Property CaseCode As String
    Property ClientCode As String
    Property ClientName As String
    Property MatterDescription As String
    Property Closed As Boolean

    ''' <summary>
    ''' Always returns a list, never Nothing. A failed query or an empty result set yields an empty
    ''' list.
    ''' </summary>
    Public Shared Function GetCaseAssociateItems(ByVal sNameCode As String) As List(Of CaseAssociateCaseItem)
        Dim oReturn As New List(Of CaseAssociateCaseItem)
        ' The name code is sent as a VarChar parameter of size 6.
        Dim parmNameCode As New OleDbParameter("NameCode", OleDbType.VarChar, 6)
        parmNameCode.Value = sNameCode
        Dim oParams() As OleDbParameter = {parmNameCode}
        Dim ds As System.Data.DataSet = Nothing
        Try
            ' Any exception is swallowed and leaves ds as Nothing, which skips mapping and
            ' disposal.
            ds = DBCode.moKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPListCaseAssociateCases]", oParams, True)
        Catch ex As Exception

        End Try
        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                    For Each dr As DataRow In ds.Tables(0).Rows
                        Dim oCACI As New CaseAssociateCaseItem
                        With dr
                            oCACI.CaseCode = CStr(.Item("CaseCode"))
                            oCACI.ClientCode = CStr(.Item("ClientCode"))
                            oCACI.ClientName = CStr(.Item("ClientName"))
                            ' Closed becomes True only when the column equals "Y". Any other value
                            ' gives False.
                            If .Item("Closed") = "Y" Then
                                oCACI.Closed = True
                            Else
                                oCACI.Closed = False
                            End If
                            oCACI.MatterDescription = CStr(.Item("MatterDescription"))
                        End With
                        oReturn.Add(oCACI)
                    Next
                End If
            End If
            Try
                ' A failure while disposing is ignored, so the mapped items are still returned.
                ds.Dispose()
            Catch ex As Exception

            End Try
            ds = Nothing
        End If
        Return oReturn
    End Function

End Class
