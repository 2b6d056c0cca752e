''' <summary>
''' Represents one worktype and loads lists of worktypes from the database. GetWorktypes reduces the
''' retired flag to "N" or "Y" and can first add an "All Worktypes" entry with an empty code. It
''' then adds one item for each row returned by the "MaintainLoadMaster" call for "Worktypes". On a
''' failed query or an empty result it returns whatever list it has built so far. Both shortcut
''' functions request the "N" flag.
''' </summary>
Public Class WorktypeItem
    Property Code As String
    Property Description As String
    Property Childcare As String
    Property Retired As String

    Shared Function GetActiveWorktypesWithAllOption() As List(Of WorktypeItem)
        Return GetWorktypes("N", True)
    End Function

    Shared Function GetActiveWorktypes() As List(Of WorktypeItem)
        Return GetWorktypes("N")
    End Function

    Shared Function GetWorktypes(sRetired As String, Optional bIncludeAllOption As Boolean = False) As List(Of WorktypeItem)
        Dim aReturn As List(Of WorktypeItem) = New List(Of WorktypeItem)

        ' The all option is added before any rows, so when requested it is always at index 0.
        If bIncludeAllOption Then
            Dim oAllOption As WorktypeItem = New WorktypeItem()
            oAllOption.Code = ""
            oAllOption.Description = "All Worktypes"
            oAllOption.Retired = "N"
            oAllOption.Childcare = ""

            aReturn.Add(oAllOption)
        End If

        ' Only "n" or "N" gives "N"; Nothing, empty, or any other value such as "no" gives "Y".
        If String.IsNullOrEmpty(sRetired) Then
            sRetired = "Y"
        Else
            If sRetired.ToLower = "n" Then
                sRetired = "N"
            Else
                sRetired = "Y"
            End If
        End If

        Dim oTbl As System.Data.DataTable = Nothing

        Try
            oTbl = DBCode.FillDataSetWithoutTransactionStayConnected("MaintainLoadMaster", {"Worktypes", sRetired}).Tables(0)
        Catch
            Return aReturn
        End Try

        If oTbl Is Nothing Then
            Return aReturn
        Else
            If oTbl.Rows.Count = 0 Then
                oTbl.Dispose()
                oTbl = Nothing
                Return aReturn
            Else
                For Each oRow As DataRow In oTbl.Rows
                    Dim oOne As WorktypeItem = New WorktypeItem
                    oOne.Code = oRow("Code").ToString
                    ' Only Description is trimmed. Childcare is never read from the row, so it
                    ' stays Nothing on loaded items.
                    oOne.Description = oRow("Description").ToString.Trim
                    oOne.Retired = oRow("Retired").ToString

                    aReturn.Add(oOne)
                Next

                Return aReturn
            End If
        End If
    End Function

End Class
