Imports EvlavelData

''' <summary>
''' The data calls of the iManage class lists: a statement by its id, sent as the statement itself
''' (as ResCode sends its ids), on one connection to the database that sam.ini names, which stays
''' open between calls.
''' </summary>
Friend Module DBCode

    Private moKHD As KHData

    Friend Function FillDataSetWithoutTransactionStayConnected(ByVal sSQLID As String) As DataSet
        If moKHD Is Nothing Then moKHD = New KHData
        Return moKHD.FillDataSetWithoutTransaction(sSQLID, Nothing, True)
    End Function

End Module
