' Lists security net groups for display, and saves a group before re-granting handler privileges.
' List turns each row's usage values into the shared gsYes or gsNo strings. Save passes the
' instance's id and name to SaveSecurityNetGroup. After a successful create, that method walks
' every handler and runs SetHandlerPrivileges for each one whose stored Supervisor value matches a
' hash built from the handler's code.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Collections.Generic

Public Class SecurityNetGroupItem

    Public Property GroupID As Integer
    Public Property InUse As String
    Public Property GroupName As String
    Public Property UsedInMatters As String
    Public Property UsedByHandler As String

    Public Shared Function List() As List(Of SecurityNetGroupItem)
        Dim oResults As New List(Of SecurityNetGroupItem)

        Dim oData As DataTable = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("ListSecurityNetGroups").Tables(0)
        Catch
            Return oResults
        End Try

        If oData Is Nothing Then
            Return oResults
        ElseIf oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return oResults
        End If

        For Each odRow As DataRow In oData.Rows
            Dim oNewListItem As New SecurityNetGroupItem

            oNewListItem.GroupID = odRow("GroupID")

            ' Null or zero gives gsNo and any other value gives gsYes; for example, an InUse of 3
            ' shows as gsYes. The two columns below follow the same rule.
            If IsDBNull(odRow("InUse")) Then
                oNewListItem.InUse = gsNo
            ElseIf odRow("InUse") = 0 Then
                oNewListItem.InUse = gsNo
            Else
                oNewListItem.InUse = gsYes
            End If

            If IsDBNull(odRow("AppliedToMatter")) Then
                oNewListItem.UsedInMatters = gsNo
            ElseIf odRow("AppliedToMatter") = 0 Then
                oNewListItem.UsedInMatters = gsNo
            Else
                oNewListItem.UsedInMatters = gsYes
            End If

            If IsDBNull(odRow("AppliedToHandler")) Then
                oNewListItem.UsedByHandler = gsNo
            ElseIf odRow("AppliedToHandler") = 0 Then
                oNewListItem.UsedByHandler = gsNo
            Else
                oNewListItem.UsedByHandler = gsYes
            End If

            oNewListItem.GroupName = odRow("GroupName").ToString

            oResults.Add(oNewListItem)
        Next

        oData.Dispose()
        oData = Nothing

        Return oResults
    End Function

    Public Function Save() As Boolean
        Return SaveSecurityNetGroup(GroupID, GroupName)
    End Function

    Public Shared Function SaveSecurityNetGroup(ByVal nGroupID As Integer, ByVal sGroupName As String) As Boolean

        ' A Nothing name is sent as an empty string.
        If String.IsNullOrEmpty(sGroupName) Then sGroupName = ""

        ' Handlers are only processed when the create call reports more than zero rows; otherwise
        ' the method returns False straight away.
        If DBCode.ExecuteNonQueryStayConnected("CreateSecurityNetGroup", nGroupID.ToString, sGroupName) > 0 Then
            Dim oHandlers As List(Of HandlerListItem) = HandlerListItem.GetAllHandlers(False)

            If oHandlers IsNot Nothing Then
                ' Each handler costs a read and possibly an update, so the number of database
                ' calls grows with the handler count.
                For cHand = 0 To oHandlers.Count - 1
                    Dim Handler As HandlerListItem = oHandlers(cHand)

                    Dim sNetID As String = String.Empty

                    Dim data As DataSet = Nothing
                    ' A failed read is swallowed and sNetID keeps its empty starting value for
                    ' that handler; a result with no rows also leaves it empty.
                    Try
                        data = DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerNETLogon", Handler.Code)
                        If data IsNot Nothing Then
                            If data.Tables.Count > 0 Then
                                If data.Tables(0).Rows.Count = 0 Then
                                    sNetID = ""
                                Else
                                    sNetID = data.Tables(0).Rows(0).Item("Supervisor")
                                End If
                            End If
                        End If
                    Catch
                        'Do Nothing
                    End Try

                    ' data is Nothing when the fill threw, so Dispose is wrapped to ignore that
                    ' case.
                    Try
                        data.Dispose()
                    Catch
                        'Do Nothing
                    End Try

                    ' The stored Supervisor value is compared with HashString of "Yes" keyed on
                    ' the handler code plus "Supervisor", and a match passes "-1" to
                    ' SetHandlerPrivileges.
                    If HashString("Yes", Handler.Code & "Supervisor") = sNetID Then
                        DBCode.ExecuteNonQueryStayConnected("SetHandlerPrivileges", Handler.Code, "-1")
                    End If
                Next
            End If

            ' True reflects only the create step; the outcomes of the per-handler updates are not
            ' checked.
            Return True
        End If

        Return False
    End Function

End Class
