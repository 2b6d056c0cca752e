''' <summary>
''' Loads handler and team lookup lists from the database and turns each row into a HandlerListItem,
''' a flat record of strings plus two flags. Every shared function follows the same path: fetch a
''' table through DBCode, return an empty list if nothing comes back, map each row to a new item,
''' optionally filter it, dispose the table and return the list. Team lists reuse the same type,
''' marking items with IsTeamCode "Y" or leaving it empty. Fetch errors reach the caller from every
''' function except GetActiveHandlersWithAllOption, which returns only its "All handlers" entry
''' instead. No state is kept between calls.
''' </summary>
Public Class HandlerListItem
    Public Property Code As String
    Public Property Name As String
    Public Property Team As String
    Public Property ExchangeAlias As String
    ''' <summary>
    ''' Holds "Y" or "N" as text in most lists, taken from the row or forced to "N"; the diary lists
    ''' leave it empty.
    ''' </summary>
    Public Property Retired As String
    ''' <summary>
    ''' "N" for handler rows and "Y" for rows built by GetAllTeams; the diary lists leave it empty,
    ''' so callers cannot rely on it being set.
    ''' </summary>
    Public Property IsTeamCode As String
    Public Property Branch As String
    Public Property Nominal As String
    Public Property Email As String
    Public Property TeamName As String
    ''' <summary>
    ''' Filled only by OrphanedHandlerCodes; every other list leaves it at 0.
    ''' </summary>
    Public Property BitWiseID As Long
    ''' <summary>
    ''' Set only by the handler lists; a database null becomes False, and team and diary items keep
    ''' the default False.
    ''' </summary>
    Public Property IsFeeEarner As Boolean
    Public Property IsPartner As Boolean

    ''' <summary>
    ''' Returns items that carry just Code and BitWiseID; every other string property stays Nothing,
    ''' unlike the lookup lists, which fill them with text.
    ''' </summary>
    Public Shared Function OrphanedHandlerCodes() As List(Of HandlerListItem)
        Dim foRetList As New List(Of HandlerListItem)
        Dim odt As DataTable = Nothing

        Try
            ' Any error while fetching is passed on to the caller, so a database failure can be
            ' told apart from a query with no rows.
            odt = DBCode.FillDataSetWithoutTransactionStayConnected("GetOrphanedHandlers").Tables(0)
        Catch
            Throw
        End Try

        ' Guard for a helper that hands back no table; the caller gets an empty list in that case,
        ' the same as for a query with no rows.
        If odt Is Nothing Then
            Return foRetList
        Else
            ' An empty result is disposed and returned at once as an empty list, so callers see no
            ' difference between "no rows" and "no table".
            If odt.Rows.Count = 0 Then
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing
                Return foRetList
            Else
                For Each oRow As DataRow In odt.Rows
                    Dim oHandlerListItem As HandlerListItem = New HandlerListItem()
                    oHandlerListItem.Code = oRow("Code").ToString
                    ' The column value is converted implicitly to Long here, so the column must
                    ' hold something convertible to a number.
                    oHandlerListItem.BitWiseID = oRow("BitWiseID")
                    foRetList.Add(oHandlerListItem)
                Next

                'Dispose the datatable before returning
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing

                Return foRetList
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the active-handlers query and builds a full item per row. Retired is forced to "N"
    ''' rather than read from the result. When bFeeEarnersOnly is True, only items whose IsFeeEarner
    ''' ends up True are returned.
    ''' </summary>
    Public Shared Function GetActiveHandlers(bFeeEarnersOnly As Boolean) As List(Of HandlerListItem)
        Dim foRetList As New List(Of HandlerListItem)
        Dim odt As DataTable = Nothing

        Try
            odt = DBCode.FillDataSetWithoutTransactionStayConnected("GetActiveHandlersLookupList").Tables(0)
        Catch
            Throw
        End Try

        If odt Is Nothing Then
            Return foRetList
        Else
            If odt.Rows.Count = 0 Then
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing
                Return foRetList
            Else
                For Each oRow As DataRow In odt.Rows
                    Dim oHandlerListItem As HandlerListItem = New HandlerListItem()
                    oHandlerListItem.Code = oRow("CODE").ToString
                    oHandlerListItem.Name = oRow("NAME").ToString
                    oHandlerListItem.Team = oRow("TEAM").ToString
                    oHandlerListItem.ExchangeAlias = oRow("EXCHANGEALIAS").ToString
                    ' Retired and IsTeamCode are fixed values here rather than columns of the
                    ' result.
                    oHandlerListItem.Retired = "N"
                    oHandlerListItem.IsTeamCode = "N"
                    oHandlerListItem.Branch = oRow("BRANCH").ToString
                    oHandlerListItem.Nominal = oRow("NOMINAL").ToString
                    oHandlerListItem.Email = oRow("EMAIL").ToString
                    oHandlerListItem.TeamName = oRow("TeamName").ToString
                    ' A null flag counts as False; otherwise the column value is converted
                    ' implicitly to Boolean.
                    If IsDBNull(oRow("IsFeeEarner")) Then
                        oHandlerListItem.IsFeeEarner = False
                    Else
                        oHandlerListItem.IsFeeEarner = oRow("IsFeeEarner")
                    End If
                    If IsDBNull(oRow("IsPartner")) Then
                        oHandlerListItem.IsPartner = False
                    Else
                        oHandlerListItem.IsPartner = oRow("IsPartner")
                    End If
                    ' Filtering happens after the item is built. Take three rows whose IsFeeEarner
                    ' is True, null and False: with bFeeEarnersOnly False all three are returned,
                    ' and with True only the first is, because a null is already False by this
                    ' point.
                    If Not bFeeEarnersOnly Then
                        foRetList.Add(oHandlerListItem)
                    Else
                        If oHandlerListItem.IsFeeEarner Then foRetList.Add(oHandlerListItem)
                    End If
                Next

                'Dispose the datatable before returning
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing

                Return foRetList
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads every handler, retired ones included, then keeps those not marked retired plus the
    ''' handler named by sCurrentHandler even if retired. This lets a list still show a retired
    ''' handler who is already assigned. The fee-earner filter is applied afterwards and can still
    ''' drop that handler.
    ''' </summary>
    Public Shared Function GetActiveHandlersAndCurrentHandler(bFeeEarnersOnly As Boolean, ByVal sCurrentHandler As String) As List(Of HandlerListItem)
        Dim foRetList As New List(Of HandlerListItem)
        Dim odt As DataTable = Nothing

        Try
            odt = DBCode.FillDataSetWithoutTransactionStayConnected("GetAllHandlersLookupList").Tables(0)
        Catch
            Throw
        End Try

        If odt Is Nothing Then
            Return foRetList
        Else
            If odt.Rows.Count = 0 Then
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing
                Return foRetList
            Else
                For Each oRow As DataRow In odt.Rows
                    ' Only an exact "Y" counts as retired, so "y", blank or null rows are kept.
                    ' The code match ignores case and surrounding spaces: CODE " ABC " with
                    ' Retired "Y" is kept when sCurrentHandler is "abc". Or, not OrElse, is used,
                    ' so both sides are always evaluated.
                    If oRow("Retired").ToString <> "Y" Or (oRow("CODE").ToString.Trim.ToLower = sCurrentHandler.Trim.ToLower) Then
                        Dim oHandlerListItem As HandlerListItem = New HandlerListItem()
                        oHandlerListItem.Code = oRow("CODE").ToString
                        oHandlerListItem.Name = oRow("NAME").ToString
                        oHandlerListItem.Team = oRow("TEAM").ToString
                        oHandlerListItem.ExchangeAlias = oRow("EXCHANGEALIAS").ToString
                        ' Unlike GetActiveHandlers, the real Retired value is copied, so a kept
                        ' current handler shows "Y".
                        oHandlerListItem.Retired = oRow("Retired").ToString
                        oHandlerListItem.IsTeamCode = "N"
                        oHandlerListItem.Branch = oRow("BRANCH").ToString
                        oHandlerListItem.Nominal = oRow("NOMINAL").ToString
                        oHandlerListItem.Email = oRow("EMAIL").ToString
                        oHandlerListItem.TeamName = oRow("TeamName").ToString
                        If IsDBNull(oRow("IsFeeEarner")) Then
                            oHandlerListItem.IsFeeEarner = False
                        Else
                            oHandlerListItem.IsFeeEarner = oRow("IsFeeEarner")
                        End If
                        If IsDBNull(oRow("IsPartner")) Then
                            oHandlerListItem.IsPartner = False
                        Else
                            oHandlerListItem.IsPartner = oRow("IsPartner")
                        End If
                        ' With bFeeEarnersOnly True, a retired current handler whose IsFeeEarner
                        ' is null or False is still left out, even though the retired check kept
                        ' it.
                        If Not bFeeEarnersOnly Then
                            foRetList.Add(oHandlerListItem)
                        Else
                            If oHandlerListItem.IsFeeEarner Then foRetList.Add(oHandlerListItem)
                        End If
                    End If
                Next

                'Dispose the datatable before returning
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing

                Return foRetList
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the active handlers with an "All handlers" entry always in first place. The entry's
    ''' empty Code stands for no filter. It is added before the fetch, so it survives both the
    ''' fee-earner filter and a failed query.
    ''' </summary>
    Public Shared Function GetActiveHandlersWithAllOption(bFeeEarnersOnly As Boolean) As List(Of HandlerListItem)
        Dim foRetList As New List(Of HandlerListItem)
        Dim oAllhandlerListItem As HandlerListItem = New HandlerListItem()
        oAllhandlerListItem.Code = ""
        oAllhandlerListItem.Name = "All handlers"
        oAllhandlerListItem.Team = ""
        oAllhandlerListItem.ExchangeAlias = ""
        oAllhandlerListItem.Retired = "N"
        oAllhandlerListItem.IsTeamCode = "N"
        oAllhandlerListItem.Branch = ""
        oAllhandlerListItem.Nominal = ""
        oAllhandlerListItem.Email = ""
        oAllhandlerListItem.TeamName = ""
        oAllhandlerListItem.IsFeeEarner = False
        oAllhandlerListItem.IsPartner = False
        ' Added before the database call so that every return path, including the catch below,
        ' hands back at least this one item.
        foRetList.Add(oAllhandlerListItem)
        Dim odt As DataTable = Nothing
        Try
            odt = DBCode.FillDataSetWithoutTransactionStayConnected("GetActiveHandlersLookupList").Tables(0)
        Catch
            ' Unlike the other functions, a fetch error is swallowed here; the caller receives a
            ' one-item list holding only "All handlers" and cannot tell it apart from an empty
            ' result.
            Return foRetList
        End Try

        If odt Is Nothing Then
            Return foRetList
        Else
            If odt.Rows.Count = 0 Then
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing
                Return foRetList
            Else
                For Each oRow As DataRow In odt.Rows
                    Dim oHandlerListItem As HandlerListItem = New HandlerListItem()
                    oHandlerListItem.Code = oRow("CODE").ToString
                    oHandlerListItem.Name = oRow("NAME").ToString
                    oHandlerListItem.Team = oRow("TEAM").ToString
                    oHandlerListItem.ExchangeAlias = oRow("EXCHANGEALIAS").ToString
                    oHandlerListItem.Retired = "N"
                    oHandlerListItem.IsTeamCode = "N"
                    oHandlerListItem.Branch = oRow("BRANCH").ToString
                    oHandlerListItem.Nominal = oRow("NOMINAL").ToString
                    oHandlerListItem.Email = oRow("EMAIL").ToString
                    oHandlerListItem.TeamName = oRow("TeamName").ToString
                    If IsDBNull(oRow("IsFeeEarner")) Then
                        oHandlerListItem.IsFeeEarner = False
                    Else
                        oHandlerListItem.IsFeeEarner = oRow("IsFeeEarner")
                    End If
                    If IsDBNull(oRow("IsPartner")) Then
                        oHandlerListItem.IsPartner = False
                    Else
                        oHandlerListItem.IsPartner = oRow("IsPartner")
                    End If

                    ' The same filter as GetActiveHandlers; the sentinel at index 0 is not
                    ' affected by it.
                    If Not bFeeEarnersOnly Then
                        foRetList.Add(oHandlerListItem)
                    Else
                        If oHandlerListItem.IsFeeEarner Then foRetList.Add(oHandlerListItem)
                    End If
                Next

                'Dispose the datatable before returning
                Try
                    odt.Dispose()
                Catch
                End Try
                Return foRetList
            End If
        End If
    End Function

    ''' <summary>
    ''' Like GetActiveHandlers but over the all-handlers query, so retired handlers are included and
    ''' Retired holds the row's own value. bFeeEarnersOnly is the only filter applied.
    ''' </summary>
    Public Shared Function GetAllHandlers(bFeeEarnersOnly As Boolean) As List(Of HandlerListItem)
        Dim foRetList As New List(Of HandlerListItem)
        Dim odt As DataTable = Nothing

        Try
            odt = DBCode.FillDataSetWithoutTransactionStayConnected("GetAllHandlersLookupList").Tables(0)
        Catch
            Throw
        End Try

        If odt Is Nothing Then
            Return foRetList
        Else
            If odt.Rows.Count = 0 Then
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing
                Return foRetList
            Else
                For Each oRow As DataRow In odt.Rows
                    Dim oHandlerListItem As HandlerListItem = New HandlerListItem()
                    oHandlerListItem.Code = oRow("CODE").ToString
                    oHandlerListItem.Name = oRow("NAME").ToString
                    oHandlerListItem.Team = oRow("TEAM").ToString
                    oHandlerListItem.ExchangeAlias = oRow("EXCHANGEALIAS").ToString
                    oHandlerListItem.Retired = oRow("Retired").ToString
                    oHandlerListItem.IsTeamCode = "N"
                    oHandlerListItem.Branch = oRow("BRANCH").ToString
                    oHandlerListItem.Nominal = oRow("NOMINAL").ToString
                    oHandlerListItem.Email = oRow("EMAIL").ToString
                    oHandlerListItem.TeamName = oRow("TeamName").ToString
                    If IsDBNull(oRow("IsFeeEarner")) Then
                        oHandlerListItem.IsFeeEarner = False
                    Else
                        oHandlerListItem.IsFeeEarner = oRow("IsFeeEarner")
                    End If
                    If IsDBNull(oRow("IsPartner")) Then
                        oHandlerListItem.IsPartner = False
                    Else
                        oHandlerListItem.IsPartner = oRow("IsPartner")
                    End If
                    ' Retired status is not checked here; a caller that wants only current
                    ' handlers must filter on Retired or use GetActiveHandlers.
                    If Not bFeeEarnersOnly Then
                        foRetList.Add(oHandlerListItem)
                    Else
                        If oHandlerListItem.IsFeeEarner Then foRetList.Add(oHandlerListItem)
                    End If
                Next

                'Dispose the datatable before returning
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing

                Return foRetList
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps team rows onto HandlerListItem so they can share a list with handlers. Code and Team
    ''' both hold the team code, and Name and TeamName both hold the team name. IsFeeEarner and
    ''' IsPartner keep their default False.
    ''' </summary>
    Public Shared Function GetAllTeams() As List(Of HandlerListItem)
        Dim foRetList As New List(Of HandlerListItem)
        Dim odt As DataTable = Nothing

        Try
            odt = DBCode.FillDataSetWithoutTransactionStayConnected("GetAllTeamsLookupList").Tables(0)
        Catch
            Throw
        End Try

        If odt Is Nothing Then
            Return foRetList
        Else
            If odt.Rows.Count = 0 Then
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing
                Return foRetList
            Else
                For Each oRow As DataRow In odt.Rows
                    Dim oHandlerListItem As HandlerListItem = New HandlerListItem()
                    oHandlerListItem.Code = oRow("CODE").ToString
                    oHandlerListItem.Name = oRow("NAME").ToString
                    ' Team is set to the team's own code, so code that groups items by Team places
                    ' each team item in its own group.
                    oHandlerListItem.Team = oRow("CODE").ToString
                    oHandlerListItem.ExchangeAlias = ""
                    oHandlerListItem.Retired = oRow("Retired").ToString
                    ' "Y" marks the item as a team rather than a handler in lists that mix both.
                    oHandlerListItem.IsTeamCode = "Y"
                    oHandlerListItem.Branch = ""
                    oHandlerListItem.Nominal = ""
                    oHandlerListItem.Email = ""
                    oHandlerListItem.TeamName = oRow("NAME").ToString
                    foRetList.Add(oHandlerListItem)
                Next

                'Dispose the datatable before returning
                Try
                    odt.Dispose()
                Catch
                End Try
                odt = Nothing

                Return foRetList
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the handlers linked to one matter through a different path from the lookup lists.
    ''' The SQL text comes from ResCode by key and runs on DBCode.moKHD with a single parameter.
    ''' Only Code and Name come from the row; the rest are empty strings.
    ''' </summary>
    Public Shared Function GetDiaryHandlers(ByVal sMatterCode As String) As List(Of HandlerListItem)
        Dim foRetList As List(Of HandlerListItem) = New List(Of HandlerListItem)
        Dim ods As DataSet = Nothing
        Dim oParams() As OleDb.OleDbParameter

        Dim oParam As System.Data.OleDb.OleDbParameter

        ' The parameter is declared as VarChar with size 20. OLE DB binds parameters by position,
        ' not by name, so the placeholder order in the stored statement must match this
        ' one-element array.
        oParam = New System.Data.OleDb.OleDbParameter("Matter", OleDb.OleDbType.VarChar, 20)
        oParam.Value = sMatterCode
        ReDim oParams(0)
        oParams(0) = oParam

        Try
            ods = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDiaryHandlers"), oParams, True)
        Catch
            Throw
        End Try

        If ods Is Nothing Then
            Return foRetList
        Else
            ' Checks every level (tables present, at least one table, rows present, at least one
            ' row) before reading. If any check fails, the loop is skipped and an empty list is
            ' returned after the dataset is disposed below.
            If ods.Tables Is Nothing = False AndAlso ods.Tables.Count > 0 AndAlso ods.Tables(0).Rows Is Nothing = False AndAlso ods.Tables(0).Rows.Count > 0 Then
                For Each oRow As System.Data.DataRow In ods.Tables(0).Rows
                    Dim oHandlerListItem As HandlerListItem = New HandlerListItem()
                    oHandlerListItem.Code = oRow("HandlerCode").ToString
                    oHandlerListItem.Name = oRow("Name").ToString
                    oHandlerListItem.Team = String.Empty
                    oHandlerListItem.ExchangeAlias = String.Empty
                    oHandlerListItem.Retired = String.Empty
                    ' Left empty rather than "N", so diary items cannot be told apart from team
                    ' items by IsTeamCode.
                    oHandlerListItem.IsTeamCode = String.Empty
                    oHandlerListItem.Branch = ""
                    oHandlerListItem.Nominal = ""
                    oHandlerListItem.Email = ""
                    oHandlerListItem.TeamName = String.Empty
                    foRetList.Add(oHandlerListItem)
                Next
            End If

            ' Runs whether or not rows were found, so the dataset is released on both the filled
            ' and the empty path; errors from Dispose are ignored.
            Try
                ods.Dispose()
            Catch
            End Try
            ods = Nothing

            Return foRetList
        End If
    End Function

    ''' <summary>
    ''' The team counterpart of GetDiaryHandlers: the same statement lookup, matter parameter and
    ''' guards, with Code taken from the TeamCode column and Name from the Name column.
    ''' </summary>
    Public Shared Function GetDiaryTeams(ByVal sMatterCode As String) As List(Of HandlerListItem)
        Dim foRetList As List(Of HandlerListItem) = New List(Of HandlerListItem)
        Dim ods As DataSet = Nothing
        Dim oParams() As OleDb.OleDbParameter

        Dim oParam As System.Data.OleDb.OleDbParameter

        oParam = New System.Data.OleDb.OleDbParameter("Matter", OleDb.OleDbType.VarChar, 20)
        oParam.Value = sMatterCode
        ReDim oParams(0)
        oParams(0) = oParam

        Try
            ods = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDiaryTeams"), oParams, True)
        Catch
            Throw
        End Try

        If ods Is Nothing Then
            Return foRetList
        Else
            If ods.Tables Is Nothing = False AndAlso ods.Tables.Count > 0 AndAlso ods.Tables(0).Rows Is Nothing = False AndAlso ods.Tables(0).Rows.Count > 0 Then
                For Each oRow As System.Data.DataRow In ods.Tables(0).Rows
                    Dim oHandlerListItem As HandlerListItem = New HandlerListItem()
                    oHandlerListItem.Code = oRow("TeamCode").ToString
                    oHandlerListItem.Name = oRow("Name").ToString
                    oHandlerListItem.Team = String.Empty
                    oHandlerListItem.ExchangeAlias = String.Empty
                    oHandlerListItem.Retired = String.Empty
                    ' Empty rather than "Y", unlike GetAllTeams, so a caller cannot use IsTeamCode
                    ' to recognise these items as teams.
                    oHandlerListItem.IsTeamCode = String.Empty
                    oHandlerListItem.Branch = ""
                    oHandlerListItem.Nominal = ""
                    oHandlerListItem.Email = ""
                    oHandlerListItem.TeamName = String.Empty
                    foRetList.Add(oHandlerListItem)
                Next
            End If

            ' Disposes the dataset on both the empty and the filled path before returning, and
            ' ignores any error from Dispose.
            Try
                ods.Dispose()
            Catch
            End Try
            ods = Nothing

            Return foRetList
        End If
    End Function
End Class
