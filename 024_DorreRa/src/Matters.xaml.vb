' Loads, deletes and updates data for the matter held in oMainWindow.moCurrentMatter, using SQL
' statements looked up by key through ResCode.GetSQLStatement and run through moKHD. Results are
' bound to DevExpress grids. The fetch methods clear a grid and rebind it only when rows come
' back, so an empty result leaves the grid blank. Charge-out rate deletion works through three
' private fields that FetchChargeOutRateIndicator fills from the selected grid row, and after a
' delete returns 1 the matching fetch reloads the grid. Tab visibility comes from Y/N flags in the
' second table returned by MATFetchUserVariables.
#Region " Imports "

Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports DorreRa.Controls
Imports DevExpress.Xpf.Ribbon

#End Region

Partial Public Class MatterDetailsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' When set, the debt-details button and the revenue check character panel are shown, but only
    ''' in the branch where the WKSRNDRC flag is Y.
    ''' </summary>
    Private isRevenueClient As Boolean























    ''' <summary>
    ''' Reloads the charge-out rate grid for the current matter, and is called again after a delete
    ''' reports success.
    ''' </summary>
    Private Sub FetchMatterChargeOutRates()
        Dim dtCaseAsociates As New DataTable
        Dim oParms(1) As OleDb.OleDbParameter
        Try
            oParms(0) = New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)
            ' A checked box sends "A", while an unchecked or indeterminate box sends "Y", because
            ' GetValueOrDefault turns a null check state into False.
            oParms(1) = New OleDb.OleDbParameter("@IncludeRetired", If(chkIncludeRetired.IsChecked.GetValueOrDefault(), "A", "Y"))
            dtCaseAsociates = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MATFetchMatterChargeOutRates"), oParms)
            ' The grid is cleared only after the fill succeeds, so an exception keeps the previous
            ' rows on screen, while an empty result leaves the grid blank.
            gcMatterChargeOutRateIndicator.ItemsSource = Nothing

            If (dtCaseAsociates.Rows.Count > 0) Then
                gcMatterChargeOutRateIndicator.ItemsSource = dtCaseAsociates

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the case associate in the focused grid row. The row is identified by its NAMECODE,
    ''' CONTYPE and CONNUM values together with the matter code.
    ''' </summary>
    Private Sub DeleteCaseAssociates()

        Dim sResult As String = String.Empty
        ' The @Result output parameter receives the statement's status. Its size of 5 limits the
        ' returned text to five characters.
        Dim oResultParm As New OleDb.OleDbParameter("@Result", sResult)
        Dim sConType As String
        Dim sConNum As String
        Dim sNameCode As String
        Try
            ' With no visible rows nothing is sent, so deleting from an empty grid does nothing.
            If gcCaseAsociates.VisibleRowCount > 0 Then
                sConType = gcCaseAsociates.GetFocusedRowCellValue("CONTYPE").ToString.Trim
                sConNum = gcCaseAsociates.GetFocusedRowCellValue("CONNUM").ToString.Trim
                sNameCode = gcCaseAsociates.GetFocusedRowCellValue("NAMECODE").ToString.Trim

                Dim oParms(4) As OleDb.OleDbParameter

                oParms(0) = New OleDb.OleDbParameter("@Code", sNameCode)
                oParms(1) = New OleDb.OleDbParameter("@CaseCode", oMainWindow.moCurrentMatter.MatterCode)
                oParms(2) = New OleDb.OleDbParameter("@ConType", sConType)
                oParms(3) = New OleDb.OleDbParameter("@ConNum", sConNum)
                oParms(4) = oResultParm
                oResultParm.Direction = ParameterDirection.Output
                oResultParm.Size = 5

                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteCaseAssociate"), oParms, True)
                ' The output value is converted to a string here and compared numerically below.
                sResult = oResultParm.Value

                ' The focused row still shows the deleted associate at this point because the grid
                ' has not been reloaded yet. If the override client name matches that associate's
                ' NAME1, all three override fields are cleared.
                If txtOverrideClientName.Text.Trim = gcCaseAsociates.GetFocusedRowCellValue("NAME1").ToString.Trim Then
                    txtOverrideClientName.Text = String.Empty
                    txtOverrideSalutation.Text = String.Empty
                    txtOverrideClientAddress.Text = String.Empty
                End If

                ' VB converts the string for this numeric comparison, so only a result of 1
                ' reloads the associates grid. Any other result leaves the grid showing the
                ' deleted row.
                If sResult = 1 Then
                    FetchCaseAssociates()
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' These fields hold the FECODE, RATE and EffectiveDate of the charge-out rate row being
    ''' deleted. Only the FECODE value is sent to the delete statement.
    ''' </summary>
    Private _ChargeoutRateIndFeCode As String
    Private _ChargeoutRateIndRate As String
    Private _ChargeoutRateIndModifyDate As String
    ''' <summary>
    ''' Deletes the selected charge-out rate row by matter code and FECODE.
    ''' </summary>
    Private Sub DeleteChargeOutRateIndicator()

        ' This refreshes the fields from the selected row. If the grid has no rows, the fields
        ' keep whatever values they held before.
        FetchChargeOutRateIndicator()

        Dim sResult As String = String.Empty
        Dim oResultParm As New OleDb.OleDbParameter("@Result", String.Empty)
        Try
            Dim oParms(2) As OleDb.OleDbParameter

            oParms(0) = New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)
            oParms(1) = New OleDb.OleDbParameter("@FeCode", _ChargeoutRateIndFeCode)
            oParms(2) = oResultParm
            oResultParm.Direction = ParameterDirection.Output
            oResultParm.Size = 5

            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATDeleteMatterChargeOutRateIndicator"), oParms, True)
            sResult = oResultParm.Value

            ' A result of 1 reloads the rates through FetchMatterChargeOutRates, which also
            ' applies the include-retired checkbox.
            If sResult = 1 Then
                FetchMatterChargeOutRates()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every visible charge-out rate row, one statement per row. Each row's values are
    ''' copied into the shared fields before its delete runs.
    ''' </summary>
    Private Sub DeleteAllChargeOutRateIndicator()
        Dim sResult As String = ""
        For i As Integer = 0 To gcMatterChargeOutRateIndicator.VisibleRowCount - 1

            Dim drv As DataRowView = CType(gcMatterChargeOutRateIndicator.GetRow(i), DataRowView)
            _ChargeoutRateIndFeCode = drv("FECODE").ToString
            _ChargeoutRateIndRate = drv("RATE").ToString
            _ChargeoutRateIndModifyDate = drv("EffectiveDate").ToString

            ' Each delete has its own Try, so a failing row is logged and the loop moves on to the
            ' next row.
            Try
                Dim oResultParm As New OleDb.OleDbParameter("@Result", "")
                Dim oParms(2) As OleDb.OleDbParameter

                oParms(0) = New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)
                oParms(1) = New OleDb.OleDbParameter("@FeCode", _ChargeoutRateIndFeCode)
                oParms(2) = oResultParm
                oResultParm.Direction = ParameterDirection.Output
                oResultParm.Size = 5

                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATDeleteMatterChargeOutRateIndicator"), oParms, True)
                sResult = oResultParm.Value

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        Next
        ' Only the result of the last delete in the loop decides whether the grid is reloaded. For
        ' example, with three rows where the last returns 0, the grid is not refreshed even if the
        ' first two succeeded.
        If sResult = 1 Then
            FetchMatterChargeOutRates()
        End If
    End Sub

    ''' <summary>
    ''' Loads the transaction data as a dataset of three tables. Table 0 is bound to gcDefendants,
    ''' table 1 to gcClient, and the first row of table 2 supplies the two balance fields.
    ''' </summary>
    Private Sub FetchTransaction()
        gcDefendants.ItemsSource = Nothing
        gcClient.ItemsSource = Nothing
        Dim dt As New DataSet
        Try
            Dim oParms(0) As OleDb.OleDbParameter
            oParms(0) = New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)

            dt = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("MATFetchMatterTransactions"), oParms, True)

            If dt.Tables.Count > 0 Then
                If dt.Tables(0).Rows.Count > 0 Then
                    gcDefendants.ItemsSource = dt.Tables(0)
                End If
                If dt.Tables(1).Rows.Count > 0 Then
                    gcClient.ItemsSource = dt.Tables(1)
                End If
                If dt.Tables(2).Rows.Count > 0 Then
                    txtCurrentBalance.Text = If(txtClientBalance.Text = "", True, False)
                    ' The balance text boxes are not cleared beforehand, so if table 2 has no rows
                    ' they keep their earlier values.
                    txtCurrentBalance.Text = dt.Tables(2).Rows(0)("CurrentBalance").ToString()
                    txtClientBalance.Text = dt.Tables(2).Rows(0)("ClientBalance").ToString()
                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Binds the user variables grid and sets tab visibility from the flags in the first row of the
    ''' second table. ChangeTabVisibility repeats the same flag logic without the grid, so both must
    ''' be changed together.
    ''' </summary>
    Private Sub FetchUserVariables()
        Dim ds As New DataSet
        Try
            Dim oParms(1) As OleDb.OleDbParameter
            oParms(0) = New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)
            ' With no case plan chosen, an empty string is sent.
            oParms(1) = New OleDb.OleDbParameter("@CasePlan", IIf(lkCasePlan.EditValue Is Nothing, "", lkCasePlan.EditValue))

            ds = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("MATFetchUserVariables"), oParms, True)

            gcUserVariables.ItemsSource = Nothing
            If ds.Tables.Count > 0 Then

                Dim i As Integer
                ' Every column is made writable so the bound grid can edit the values.
                For i = 0 To ds.Tables(0).Columns.Count - 1
                    ds.Tables(0).Columns(i).ReadOnly = False
                Next

                If ds.Tables(0).Rows.Count > 0 Then
                    gcUserVariables.ItemsSource = ds.Tables(0)
                Else
                    gcUserVariables.ItemsSource = Nothing
                End If
                ' The flags are applied in order: WKACCSRN, WKSRNLIT, WKSRNCON, WKSRNPRB,
                ' WKSRNDRC, then WKSRNGEN. A later flag overwrites the tab settings of an earlier
                ' one. For example, if both WKACCSRN and WKSRNGEN are Y, the transaction tab is
                ' shown and then collapsed, even though FetchTransaction has already run.
                If ds.Tables(1).Rows.Count > 0 Then
                    If ds.Tables(1).Rows(0)("WKACCSRN").ToString() = "Y" Then
                        tbTransaction.Visibility = Windows.Visibility.Visible
                        tbOtherDetails.Visibility = Windows.Visibility.Collapsed
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        ' Transaction data is loaded only when the WKACCSRN flag is Y.
                        FetchTransaction()
                    End If

                    If ds.Tables(1).Rows(0)("WKSRNLIT").ToString() = "Y" Then
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        tbOtherDetails.Visibility = Windows.Visibility.Collapsed
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                    End If
                    If ds.Tables(1).Rows(0)("WKSRNCON").ToString() = "Y" Then
                        tbOtherDetails.Visibility = Windows.Visibility.Visible
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        ODConveyancing.Visibility = Windows.Visibility.Visible
                        ODDebt.Visibility = Windows.Visibility.Collapsed
                        ODProbate.Visibility = Windows.Visibility.Collapsed
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible

                    End If


                    If ds.Tables(1).Rows(0)("WKSRNPRB").ToString() = "Y" Then
                        tbOtherDetails.Visibility = Windows.Visibility.Visible
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        ODConveyancing.Visibility = Windows.Visibility.Collapsed
                        ODDebt.Visibility = Windows.Visibility.Collapsed
                        ODProbate.Visibility = Windows.Visibility.Visible
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible

                    End If

                    If ds.Tables(1).Rows(0)("WKSRNDRC").ToString() = "Y" Then
                        tbOtherDetails.Visibility = Windows.Visibility.Visible
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        ODConveyancing.Visibility = Windows.Visibility.Collapsed
                        ODDebt.Visibility = Windows.Visibility.Visible
                        ODProbate.Visibility = Windows.Visibility.Collapsed
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                        ' These controls are only ever made visible here, never collapsed, so they
                        ' stay shown once set.
                        If isRevenueClient Then
                            btnDebtDetails.Visibility = Windows.Visibility.Visible
                            spRevenueCheckCharacter.Visibility = Windows.Visibility.Visible
                        End If

                    End If

                    If ds.Tables(1).Rows(0)("WKSRNGEN").ToString() = "Y" Then
                        tbOtherDetails.Visibility = Windows.Visibility.Collapsed
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                    End If


                End If
            End If
            ' The user variables tab is collapsed whenever the method runs without an exception,
            ' even when the grid was bound with rows.
            tbUserVariables.Visibility = Windows.Visibility.Collapsed
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same MATFetchUserVariables query as FetchUserVariables and applies the same flags
    ''' in the same order. It leaves the user variables grid and its column settings untouched.
    ''' </summary>
    Private Sub ChangeTabVisibility()
        Dim ds As New DataSet
        Try
            Dim oParms(1) As OleDb.OleDbParameter
            oParms(0) = New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)
            oParms(1) = New OleDb.OleDbParameter("@CasePlan", IIf(lkCasePlan.EditValue Is Nothing, "", lkCasePlan.EditValue))

            ds = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("MATFetchUserVariables"), oParms, True)


            If ds.Tables.Count > 0 Then

                ' When the second table has no rows, no visibility is changed apart from
                ' collapsing the user variables tab.
                If ds.Tables(1).Rows.Count > 0 Then
                    If ds.Tables(1).Rows(0)("WKACCSRN").ToString() = "Y" Then
                        tbTransaction.Visibility = Windows.Visibility.Visible
                        tbOtherDetails.Visibility = Windows.Visibility.Collapsed
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                        FetchTransaction()
                    End If

                    If ds.Tables(1).Rows(0)("WKSRNLIT").ToString() = "Y" Then
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        tbOtherDetails.Visibility = Windows.Visibility.Collapsed
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                    End If
                    If ds.Tables(1).Rows(0)("WKSRNCON").ToString() = "Y" Then
                        tbOtherDetails.Visibility = Windows.Visibility.Visible
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        ODConveyancing.Visibility = Windows.Visibility.Visible
                        ODDebt.Visibility = Windows.Visibility.Collapsed
                        ODProbate.Visibility = Windows.Visibility.Collapsed
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible

                    End If
                    If ds.Tables(1).Rows(0)("WKSRNPRB").ToString() = "Y" Then
                        tbOtherDetails.Visibility = Windows.Visibility.Visible
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        ODConveyancing.Visibility = Windows.Visibility.Collapsed
                        ODDebt.Visibility = Windows.Visibility.Collapsed
                        ODProbate.Visibility = Windows.Visibility.Visible
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                    End If

                    If ds.Tables(1).Rows(0)("WKSRNDRC").ToString() = "Y" Then
                        tbOtherDetails.Visibility = Windows.Visibility.Visible
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        ODConveyancing.Visibility = Windows.Visibility.Collapsed
                        ODDebt.Visibility = Windows.Visibility.Visible
                        ODProbate.Visibility = Windows.Visibility.Collapsed
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                        If isRevenueClient Then
                            btnDebtDetails.Visibility = Windows.Visibility.Visible
                            spRevenueCheckCharacter.Visibility = Windows.Visibility.Visible
                        End If

                    End If

                    If ds.Tables(1).Rows(0)("WKSRNGEN").ToString() = "Y" Then
                        tbOtherDetails.Visibility = Windows.Visibility.Collapsed
                        tbTransaction.Visibility = Windows.Visibility.Collapsed
                        txtRecordNo.Visibility = Windows.Visibility.Visible
                        tbRecordNoLabel.Visibility = Windows.Visibility.Visible
                    End If


                End If
            End If
            tbUserVariables.Visibility = Windows.Visibility.Collapsed

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the first selected row's FECODE, RATE and EffectiveDate into the shared fields. The
    ''' cast holds because FetchMatterChargeOutRates binds a DataTable, whose rows the grid exposes
    ''' as DataRowView. The only guard is the visible row count.
    ''' </summary>
    Private Sub FetchChargeOutRateIndicator()
        If gcMatterChargeOutRateIndicator.VisibleRowCount > 0 Then
            Dim oSelectedItems As Object = gcMatterChargeOutRateIndicator.SelectedItems
            Dim drv As DataRowView = CType(gcMatterChargeOutRateIndicator.SelectedItems(0), DataRowView)
            _ChargeoutRateIndFeCode = drv("FECODE").ToString
            _ChargeoutRateIndRate = drv("RATE").ToString
            _ChargeoutRateIndModifyDate = drv("EffectiveDate").ToString
        End If
    End Sub

    ''' <summary>
    ''' Reloads the case associates grid. It is used after a successful delete in
    ''' DeleteCaseAssociates.
    ''' </summary>
    Private Sub FetchCaseAssociates()

        Dim dtCaseAsociates As New DataTable
        Try
            Dim oParms(1) As OleDb.OleDbParameter
            oParms(0) = New OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)
            ' Unlike the charge-out rates fetch, the retired filter here is fixed at "Y" rather
            ' than taken from the checkbox.
            oParms(1) = New OleDb.OleDbParameter("@Retired", "Y")

            dtCaseAsociates = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CaseAssociateLoadMainGrid"), oParms)
            ' Clearing happens after the fill, so a failed query keeps the old rows while an empty
            ' result blanks the grid.
            gcCaseAsociates.ItemsSource = Nothing

            If (dtCaseAsociates.Rows.Count > 0) Then
                gcCaseAsociates.ItemsSource = dtCaseAsociates

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets a privilege group's permission on a matter. The Boolean is sent as 1 or 0, and nothing
    ''' is read back or reloaded afterwards.
    ''' </summary>
    Private Sub ChangePermissionGroup(ByVal MatterCode As String, ByVal GroupId As Integer, ByVal Permission As Boolean)

        Dim dtCaseAsociates As New DataTable
        Try
            ' The matter code is sent as a VarChar of length 20, and the group and permission
            ' values as integers.
            Dim pmCode As New OleDb.OleDbParameter("MatterCode", OleDb.OleDbType.VarChar, 20)
            pmCode.Value = MatterCode
            Dim pmGroup As New OleDb.OleDbParameter("GroupId", OleDb.OleDbType.Integer)
            pmGroup.Value = GroupId
            Dim pmPermission As New OleDb.OleDbParameter("Permission", OleDb.OleDbType.Integer)

            If Permission Then
                pmPermission.Value = 1
            Else
                pmPermission.Value = 0
            End If

            ' OLE DB binds parameters by position, not by name, so this order must match the
            ' placeholders in SPChangeMatterPrivilegeGroup.
            Dim Parms() As OleDb.OleDbParameter = New OleDb.OleDbParameter() {pmCode, pmGroup, pmPermission}

            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SPChangeMatterPrivilegeGroup"), Parms, True)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
