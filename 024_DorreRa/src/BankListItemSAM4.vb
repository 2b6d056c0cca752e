''' <summary>
''' Represents a bank or nominal account as string and flag properties, with shared functions that
''' fill lists of such items from the 'BanksForChequeRequest', 'AllNominals' and
''' 'ListDebtLedgerBankAccounts' queries and look one up through 'GetBank'. Each function runs
''' DBCode.FillDataSetWithoutTransactionStayConnected inside a Try, turning a failed fetch into an
''' empty list (or Nothing for GetBank) without logging. It then copies the row columns into new
''' items and disposes the fetched data. Retired status comes from an optional Retired column, and
''' the list functions leave out retired items apart from one code the caller wants kept.
''' </summary>
Public Class BankListItemSAM4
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
    ''' AllNominals always sets this True, and the cheque query sets it True when its column is
    ''' null; ListBanksForPostPayment leaves it False.
    ''' </summary>
    Private _ValidBank As Boolean
    ''' <summary>
    ''' Set only from a Retired column holding "Y"; the column may be absent from a query's result.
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
    ''' Returns the banks available to a cheque, taken from 'BanksForChequeRequest'. Retired banks
    ''' are excluded unless one is the bank already on the cheque.
    ''' </summary>
    Public Shared Function ListBanksForChequeRequest(ByVal oCheque As ChequeListItem) As List(Of BankListItemSAM4)
        Dim aryBanks As New List(Of BankListItemSAM4)
        Dim oData As DataTable = Nothing
        ' Remains "" when the cheque or its Bank is Nothing; the retired filter compares codes
        ' against it.
        Dim sBank As String = ""

        Try
            ' With a matter code, the query is filtered by that matter, the cheque's
            ' ClientOrOfficeAccount and its bank. Otherwise it uses the main window's current
            ' matter with empty filters.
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

        ' With no rows, the table is disposed at once and an empty list, not Nothing, is returned.
        If oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return aryBanks
        End If

        For Each oRow As DataRow In oData.Rows
            Dim oBank As New BankListItemSAM4
            ' This query names the code column NominalCode; AllNominals reads Code instead.
            oBank.Code = oRow("NominalCode").ToString
            oBank.ClientAccount = oRow("Client Account").ToString
            oBank.DepositAccount = oRow("Deposit Account").ToString
            oBank.DepositType = oRow("Deposit Type").ToString
            oBank.Description = oRow("Description").ToString
            oBank.NominalType = oRow("Nominal Type").ToString
            oBank.NominalTypeCode = oRow("Nominal Type Code").ToString
            oBank.PorB = oRow("P or B").ToString
            oBank.Sequence = oRow("Sequence").ToString

            ' Null ValidBank is treated as valid; non-null values are converted with CBool.
            If Not IsDBNull(oRow("ValidBank")) Then
                oBank.ValidBank = CBool(oRow("ValidBank"))
            Else
                oBank.ValidBank = True
            End If

            oBank.Retired = False
            ' Without a Retired column, or with a null in it, the bank is treated as active.
            If oRow.Table.Columns.Contains("Retired") Then
                If Not IsDBNull(oRow("Retired")) Then
                    If oRow("Retired") = "Y" Then
                        oBank.Retired = True
                    End If
                End If
            End If
            ' Example: cheque bank "0400" keeps a retired row coded "0400" but drops a retired row
            ' coded "0410". When sBank is empty, only retired rows with an empty code get through.
            If Not oBank.Retired Or oBank.Code = sBank Then
                aryBanks.Add(oBank)
            End If
        Next

        ' Each item's properties are strings produced by ToString, so disposing the table here
        ' leaves the returned items intact.
        oData.Dispose()
        oData = Nothing

        Return aryBanks
    End Function

    ''' <summary>
    ''' Returns nominals from 'AllNominals' with sPreferred passed straight through. A retired
    ''' nominal is dropped unless its Code equals sAlwaysIncludeNominal.
    ''' </summary>
    Public Shared Function AllNominals(ByVal sPreferred As String, Optional ByVal sAlwaysIncludeNominal As String = "") As List(Of BankListItemSAM4)
        Dim aryBanks As New List(Of BankListItemSAM4)
        Dim oData As DataTable = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("AllNominals", sPreferred).Tables(0)
        Catch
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
            Dim oBank As New BankListItemSAM4
            oBank.ClientAccount = oRow("Client Account").ToString
            oBank.Code = oRow("Code").ToString
            oBank.DepositAccount = oRow("Deposit Account").ToString
            oBank.DepositType = oRow("Deposit Type").ToString
            oBank.Description = oRow("Description").ToString
            oBank.NominalType = oRow("Nominal Type").ToString
            oBank.NominalTypeCode = oRow("Nominal Type Code").ToString
            oBank.PorB = oRow("P or B").ToString
            oBank.Sequence = oRow("Sequence").ToString
            ' The query's rows are not read for validity; every nominal is marked valid.
            oBank.ValidBank = True
            oBank.Retired = False
            If oRow.Table.Columns.Contains("Retired") Then
                If Not IsDBNull(oRow("Retired")) Then
                    If oRow("Retired") = "Y" Then
                        oBank.Retired = True
                    End If
                End If
            End If
            ' When sAlwaysIncludeNominal keeps its default "", retired rows survive only if their
            ' Code is empty.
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
    Public Shared Function ListBanksForPostPayment() As List(Of BankListItemSAM4)
        ' Only AccountName, NominalCode and an optional Retired column are read from
        ' 'ListDebtLedgerBankAccounts'; the remaining properties are fixed or left unset.
        Dim aryBanks As New List(Of BankListItemSAM4)
        Dim oData As DataTable = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("ListDebtLedgerBankAccounts").Tables(0)
        Catch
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
            Dim oBank As New BankListItemSAM4
            oBank.Description = oRow("AccountName").ToString
            ' Each row is given ClientAccount "Y" and PorB "B". DepositAccount, DepositType,
            ' Sequence and the nominal type fields remain Nothing, and ValidBank remains False.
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
            ' No code is exempted here, so all retired rows are left out.
            If Not oBank.Retired Then
                aryBanks.Add(oBank)
            End If
        Next

        oData.Dispose()
        oData = Nothing

        Return aryBanks
    End Function

    ''' <summary>
    ''' Fetches a single bank by account code via 'GetBank'. It returns Nothing if the call throws,
    ''' or if there is no table or no row.
    ''' </summary>
    Public Shared Function GetBank(sBankAcc As String) As BankListItemSAM4
        Dim dsBankItem As DataSet = Nothing
        Dim oBankItem As BankListItemSAM4 = Nothing
        Try
            dsBankItem = DBCode.FillDataSetWithoutTransactionStayConnected("GetBank", sBankAcc)
        Catch ex As Exception
            Return oBankItem
        End Try
        If Not dsBankItem Is Nothing Then
            If Not dsBankItem.Tables Is Nothing Then
                If (dsBankItem.Tables.Count > 0) Then
                    If Not dsBankItem.Tables(0).Rows Is Nothing Then
                        ' Only the first row is read when the query returns more than one.
                        If (dsBankItem.Tables(0).Rows.Count > 0) Then
                            oBankItem = New BankListItemSAM4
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
                                ' There is no retired filtering here: a retired bank is returned
                                ' with Retired True, and the caller decides what to do with it.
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
        ' Exceptions from Dispose are swallowed; the item already holds copied values.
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
