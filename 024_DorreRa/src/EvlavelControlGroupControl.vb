''' <summary>
''' Reads group-control rows for an id from a stored procedure and writes a row's group-membership
''' flag back. GetControls turns each row of the first result table into an object, and Save sends
''' that object's groupid, masterid and membership as 1 or 0.
''' </summary>
Public Class EvlavelControlGroupControl
    Public Property Form As String
    Public Property Control As String
    Public Property DisableMode As String
    Public Property IsInGroup As Boolean
    Public Property groupid As Integer
    Public Property masterid As Integer
    Public Property groupcontrolid As Integer

    Public Shared Function GetControls(id As Integer) As List(Of EvlavelControlGroupControl)
        Dim output = New List(Of EvlavelControlGroupControl)()
        Dim ds As DataSet = Nothing
        Try
            ' Any exception here is swallowed, so ds stays Nothing and an empty list is returned.
            ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetKHGroupControls", New String() {CStr(id)})
        Catch : End Try
        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim mem = New EvlavelControlGroupControl
                    mem.Form = dr("Form").ToString()
                    mem.Control = dr("Control").ToString()
                    mem.DisableMode = dr("DisableMode").ToString()
                    ' Any nonzero value counts as in the group.
                    If dr("IsInGroup") = 0 Then
                        mem.IsInGroup = False
                    Else
                        mem.IsInGroup = True
                    End If
                    mem.groupid = CInt(dr("groupid"))
                    mem.masterid = CInt(dr("masterid"))
                    mem.groupcontrolid = CInt(dr("groupcontrolid"))
                    output.Add(mem)
                Next
            End If
            ' Disposal errors are ignored because the list is already built.
            Try
                ds.Dispose()
            Catch : End Try
            ds = Nothing
        End If
        Return output
    End Function

    Public Function Save() As Boolean
        Dim group As Integer
        If IsInGroup Then
            group = 1
        Else
            group = 0
        End If
        ' Form, Control, DisableMode and groupcontrolid are not sent. The result is True only when
        ' the call reports at least one affected row.
        If DBCode.ExecuteNonQueryStayConnected("UpdateKHGroupControl", New String() {CStr(groupid), CStr(masterid), CStr(group)}) > 0 Then
            Return True
        End If
        Return False
    End Function
End Class
