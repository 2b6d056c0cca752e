Imports System.Data.OleDb

''' <summary>
''' Adds or changes one fee earner's charge-out rate for a client (the client details window's
''' charge-out rate indicator). DialogResult is True once the rate is saved.
''' </summary>
Partial Public Class ChargeOutRateDialog
    Inherits Window

    Private ReadOnly msClientCode As String
    Private ReadOnly msOldFeCode As String = String.Empty
    Private ReadOnly mbIsEdit As Boolean

    ''' <summary>A new rate for the client.</summary>
    Public Sub New(ByVal sClientCode As String)
        InitializeComponent()
        msClientCode = sClientCode
        LoadFeeEarners(String.Empty)
    End Sub

    ''' <summary>The client's rate for a fee earner, to change.</summary>
    Public Sub New(ByVal sClientCode As String, ByVal sFeCode As String, ByVal sRate As String, ByVal sEffectiveDate As String)
        Me.New(sClientCode)
        mbIsEdit = True
        msOldFeCode = If(sFeCode, "").Trim
        LoadFeeEarners(msOldFeCode)
        lkFeeEarner.EditValue = msOldFeCode
        txtRate.Text = sRate
        Dim dEffective As Date
        If Date.TryParse(sEffectiveDate, dEffective) Then deEffectiveDate.EditValue = dEffective
    End Sub

    ''' <summary>The fee earners (CONFetchAllFeeEarners, as the matter's rate window reads them).</summary>
    Private Sub LoadFeeEarners(ByVal sCode As String)
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@Code", sCode)}
            Dim ds As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CONFetchAllFeeEarners"), oParams, True)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then lkFeeEarner.ItemsSource = ds.Tables(0)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dRate As Decimal
        If lkFeeEarner.EditValue Is Nothing OrElse lkFeeEarner.EditValue.ToString.Trim = String.Empty Then
            lblError.Text = ResCode.GetResourceString("SelectFeeEarner", KHCommonControls.SharedProc.FeeEarnerLabel)
            Exit Sub
        End If
        If Not Decimal.TryParse(txtRate.Text, dRate) Then
            lblError.Text = ResCode.GetResourceString("EnterRate")
            Exit Sub
        End If
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@ClientCode", msClientCode),
                                                New OleDbParameter("@OldFeCode", msOldFeCode),
                                                New OleDbParameter("@FeCode", lkFeeEarner.EditValue.ToString.Trim),
                                                New OleDbParameter("@Rate", dRate),
                                                New OleDbParameter("@EffectiveDate", If(deEffectiveDate.EditValue.HasValue, CObj(deEffectiveDate.EditValue.Value), DBNull.Value)),
                                                New OleDbParameter("@UserCode", CurrentUser.msCurrentHandler)}
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement(If(mbIsEdit, "CONUpdateClientChargeOutRate", "CONInsertClientChargeOutRate")), oParams, True)
            DialogResult = True
        Catch ex As Exception
            Application.LogHandledError(ex)
            lblError.Text = ResCode.GetResourceString("DuplicateChargeOutRates")
        End Try
    End Sub

End Class
