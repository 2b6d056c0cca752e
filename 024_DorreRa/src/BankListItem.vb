''' <summary>
''' Holds one bank or nominal account row as string and flag properties, and builds lists of such
''' rows from database queries. Each shared function fetches a table through
''' DBCode.FillDataSetWithoutTransactionStayConnected and copies each row's columns into a new item.
''' An item is marked retired only when an optional Retired column holds "Y", and the list functions
''' drop retired items apart from one code the caller asks to keep. When the fetch itself throws,
''' the list functions return an empty list and GetBank returns Nothing. Each function disposes what
''' it fetched, so callers own only the returned items.
''' </summary>
Public Class BankListItem
    Private _Code As String
    Private _Description As String
    Private _ClientAccount As String
    Private _DepositAccount As String
    Private _DepositType As String
    Private _Sequence As String
    Private _PorB As String
    Private _NominalTypeCode As String
    Private _NominalType As String

    ''' <summary>
    ''' Set True by AllNominals and when the cheque query's ValidBank column is null;
    ''' ListBanksForPostPayment never sets it, so it stays at the Boolean default False there.
    ''' </summary>
    Private _ValidBank As Boolean
    ''' <summary>
    ''' True only when the row has a Retired column holding "Y"; the list functions use it to decide
    ''' which rows to drop.
    ''' </summary>
    Private _Retired As Boolean

    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Public Property ClientAccount() As String
        Get
            Return _ClientAccount
        End Get
        Set(ByVal value As String)
            _ClientAccount = value
        End Set
    End Property

    Public Property DepositAccount() As String
        Get
            Return _DepositAccount
        End Get
        Set(ByVal value As String)
            _DepositAccount = value
        End Set
    End Property

    Public Property DepositType() As String
        Get
            Return _DepositType
        End Get
        Set(ByVal value As String)
            _DepositType = value
        End Set
    End Property

    Public Property Sequence() As String
        Get
            Return _Sequence
        End Get
        Set(ByVal value As String)
            _Sequence = value
        End Set
    End Property

    Public Property PorB() As String
        Get
            Return _PorB
        End Get
        Set(ByVal value As String)
            _PorB = value
        End Set
    End Property

    Public Property NominalTypeCode() As String
        Get
            Return _NominalTypeCode
        End Get
        Set(ByVal value As String)
            _NominalTypeCode = value
        End Set
    End Property

    Public Property NominalType() As String
        Get
            Return _NominalType
        End Get
        Set(ByVal value As String)
            _NominalType = value
        End Set
    End Property

    Public Property ValidBank() As Boolean
        Get
            Return _ValidBank
        End Get
        Set(value As Boolean)
            _ValidBank = value
        End Set
    End Property

    Public Property Retired() As Boolean
        Get
            Return _Retired
        End Get
        Set(value As Boolean)
            _Retired = value
        End Set
    End Property

    ''' <summary>
    ''' Lists the banks a cheque can be drawn on from the 'BanksForChequeRequest' query, dropping
    ''' retired rows except the one whose code matches the cheque's current bank, so that bank still
    ''' appears.
    ''' </summary>
    Public Shared Function ListBanksForChequeRequest(ByVal oCheque As ChequeListItem) As List(Of BankListItem)
        Dim aryBanks As New List(Of BankListItem)
        Dim oData As DataTable = Nothing
        ' Stays empty when there is no cheque or the cheque has no bank, which also changes how
        ' the retired filter below behaves.
        Dim sBank As String = ""

        Try
            ' A cheque with a matter code is queried by that matter, its client/office account
            ' value and its bank; a missing cheque or a blank matter code falls back to the main
            ' window's current matter with both filters empty.
            If Not oCheque Is Nothing Then
                If Not oCheque.Bank Is Nothing Then
                    sBank = oCheque.Bank.ToString
                End If
                If Not String.IsNullOrEmpty(oCheque.MatterCode) Then
                    oData = DBCode.FillDataSetWithoutTransactionStayConnected("BanksForChequeRequest", oCheque.MatterCode, oCheque.ClientOrOfficeAccount, sBank).Tables(0)
                Else
                    oData = DBCode.FillDataSetWithoutTransactionStayConnected("BanksForChequeRequest", Globals.oMainWindow.moCurrentMatter.MatterCode, "", "").Tables(0)
                End If
            Else
                oData = DBCode.FillDataSetWithoutTransactionStayConnected("BanksForChequeRequest", Globals.oMainWindow.moCurrentMatter.MatterCode, "", "").Tables(0)
            End If
        Catch
            Return aryBanks
        End Try

        If oData Is Nothing Then
            Return aryBanks
        End If

        ' An empty result disposes the table early and returns the empty list, so callers never
        ' get Nothing back.
        If oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return aryBanks
        End If

        For Each oRow As DataRow In oData.Rows
            Dim oBank As New BankListItem
            ' The code is read from the NominalCode column in this query, whereas AllNominals
            ' reads a column named Code.
            oBank.Code = oRow("NominalCode").ToString
            oBank.ClientAccount = oRow("Client Account").ToString
            oBank.DepositAccount = oRow("Deposit Account").ToString
            oBank.DepositType = oRow("Deposit Type").ToString
            oBank.Description = oRow("Description").ToString
            oBank.NominalType = oRow("Nominal Type").ToString
            oBank.NominalTypeCode = oRow("Nominal Type Code").ToString
            oBank.PorB = oRow("P or B").ToString
            oBank.Sequence = oRow("Sequence").ToString

            ' A null ValidBank counts as valid; any other value goes through CBool.
            If Not IsDBNull(oRow("ValidBank")) Then
                oBank.ValidBank = CBool(oRow("ValidBank"))
            Else
                oBank.ValidBank = True
            End If

            oBank.Retired = False
            ' Retired is optional: when the column is absent or null, the row counts as active.
            If oRow.Table.Columns.Contains("Retired") Then
                If Not IsDBNull(oRow("Retired")) Then
                    If oRow("Retired") = "Y" Then
                        oBank.Retired = True
                    End If
                End If
            End If
            ' Example: with the cheque's bank "1200", a retired row coded "1200" is kept and a
            ' retired row coded "1300" is dropped. With no bank, sBank is empty, so a retired row
            ' survives only if its code is empty too.
            If Not oBank.Retired Or oBank.Code = sBank Then
                aryBanks.Add(oBank)
            End If
        Next

        ' The items hold strings copied out of the rows with ToString, so the table can be
        ' disposed before the list is returned.
        oData.Dispose()
        oData = Nothing

        Return aryBanks
    End Function

    ''' <summary>
    ''' Lists nominals from the 'AllNominals' query, passing sPreferred through unchanged; retired
    ''' nominals are dropped unless their code equals sAlwaysIncludeNominal.
    ''' </summary>
    Public Shared Function AllNominals(ByVal sPreferred As String, Optional ByVal sAlwaysIncludeNominal As String = "") As List(Of BankListItem)
        Dim aryBanks As New List(Of BankListItem)
        Dim oData As DataTable = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("AllNominals", sPreferred).Tables(0)
        Catch ex As Exception
            ' A failed fetch is logged through Application.LogHandledError before the empty list
            ' is returned.
            Application.LogHandledError(ex)
            Return aryBanks
        End Try

        If oData Is Nothing Then
            Return aryBanks
        End If

        If oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return aryBanks
        End If

        For Each oRow As DataRow In oData.Rows
            Dim oBank As New BankListItem
            oBank.ClientAccount = oRow("Client Account").ToString
            oBank.Code = oRow("Code").ToString
            oBank.DepositAccount = oRow("Deposit Account").ToString
            oBank.DepositType = oRow("Deposit Type").ToString
            oBank.Description = oRow("Description").ToString
            oBank.NominalType = oRow("Nominal Type").ToString
            oBank.NominalTypeCode = oRow("Nominal Type Code").ToString
            oBank.PorB = oRow("P or B").ToString
            oBank.Sequence = oRow("Sequence").ToString
            ' No ValidBank column is read for this query, so every nominal it returns is marked
            ' valid.
            oBank.ValidBank = True
            oBank.Retired = False
            If oRow.Table.Columns.Contains("Retired") Then
                If Not IsDBNull(oRow("Retired")) Then
                    If oRow("Retired") = "Y" Then
                        oBank.Retired = True
                    End If
                End If
            End If
            ' With the default empty sAlwaysIncludeNominal, a retired row is kept only if its Code
            ' is also empty.
            If Not oBank.Retired Or oBank.Code = sAlwaysIncludeNominal Then
                aryBanks.Add(oBank)
            End If
        Next

        oData.Dispose()
        oData = Nothing

        Return aryBanks
    End Function

    ''' <summary>
    ''' Get listing of banks needed for the post client payment request
    ''' </summary>
    Public Shared Function ListBanksForPostPayment() As List(Of BankListItem)
        ' Reads rows from 'ListDebtLedgerBankAccounts', using only AccountName, NominalCode and
        ' the optional Retired column; every other property gets a fixed value or is left unset.
        Dim aryBanks As New List(Of BankListItem)
        Dim oData As DataTable = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("ListDebtLedgerBankAccounts").Tables(0)
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return aryBanks
        End Try

        If oData Is Nothing Then
            Return aryBanks
        End If

        If oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return aryBanks
        End If

        For Each oRow As DataRow In oData.Rows
            Dim oBank As New BankListItem
            oBank.Description = oRow("AccountName").ToString
            ' Every row is marked as a client account with PorB "B". DepositAccount, DepositType,
            ' Sequence and both nominal type fields stay Nothing, and ValidBank stays False.
            oBank.ClientAccount = "Y"
            oBank.PorB = "B"
            oBank.Code = oRow("NominalCode").ToString
            oBank.Retired = False
            If oRow.Table.Columns.Contains("Retired") Then
                If Not IsDBNull(oRow("Retired")) Then
                    If oRow("Retired") = "Y" Then
                        oBank.Retired = True
                    End If
                End If
            End If
            ' This list has no keep-this-code exception, so every retired row is dropped.
            If Not oBank.Retired Then
                aryBanks.Add(oBank)
            End If
        Next

        oData.Dispose()
        oData = Nothing

        Return aryBanks
    End Function

    ''' <summary>
    ''' Looks up one bank by account code through the 'GetBank' query. It returns Nothing when the
    ''' fetch throws or when the result has no table or no row.
    ''' </summary>
    Public Shared Function GetBank(sBankAcc As String) As BankListItem
        Dim dsBankItem As DataSet = Nothing
        Dim oBankItem As BankListItem = Nothing
        Try
            dsBankItem = DBCode.FillDataSetWithoutTransactionStayConnected("GetBank", sBankAcc)
        Catch ex As Exception
            Return oBankItem
        End Try
        If Not dsBankItem Is Nothing Then
            If Not dsBankItem.Tables Is Nothing Then
                If (dsBankItem.Tables.Count > 0) Then
                    If Not dsBankItem.Tables(0).Rows Is Nothing Then
                        ' When the query returns several rows, only the first is used.
                        If (dsBankItem.Tables(0).Rows.Count > 0) Then
                            oBankItem = New BankListItem
                            With dsBankItem.Tables(0).Rows(0)
                                oBankItem.Code = .Item("Code").ToString
                                oBankItem.Description = .Item("Description").ToString
                                oBankItem.ClientAccount = .Item("Client Account").ToString
                                oBankItem.DepositAccount = .Item("Deposit Account").ToString
                                oBankItem.DepositType = .Item("Deposit Type").ToString
                                oBankItem.NominalType = .Item("Nominal Type").ToString
                                oBankItem.NominalTypeCode = .Item("Nominal Type Code").ToString
                                oBankItem.PorB = .Item("P or B").ToString
                                oBankItem.Sequence = .Item("Sequence").ToString
                                oBankItem.ValidBank = CBool(.Item("ValidBank"))
                                ' GetBank does not filter on Retired, so a retired bank is still
                                ' returned, with Retired set to True for the caller to check.
                                oBankItem.Retired = False
                                If .Table.Columns.Contains("Retired") Then
                                    If Not IsDBNull(.Item("Retired")) Then
                                        If .Item("Retired") = "Y" Then
                                            oBankItem.Retired = True
                                        End If
                                    End If
                                End If
                            End With
                        End If
                    End If
                End If
            End If
        End If
        ' Any error raised while disposing is ignored; the returned item holds only copied strings
        ' and flags, so it does not depend on the data set.
        If Not dsBankItem Is Nothing Then
            Try
                dsBankItem.Dispose()
            Catch ex As Exception

            End Try
            dsBankItem = Nothing
        End If
        Return oBankItem
    End Function

End Class
