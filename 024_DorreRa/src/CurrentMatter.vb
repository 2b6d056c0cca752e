''' <summary>
''' The matter the main window has open (DatabaseWindow.moCurrentMatter): its header, read by
''' SetCurrentMatter through the statement GetCurrentMatterHeader, one row whose columns bear the
''' names of the properties below. Pages that follow the open matter handle CurrentMatterChanged.
''' </summary>
Public Class CurrentMatter

    Public Event CurrentMatterChanged()

    ''' <summary>While True, SetCurrentMatter loads the matter without raising CurrentMatterChanged.</summary>
    Public Property DoNotRaiseCurrentMatterChangedEvent As Boolean = False

    Public Property MatterCode As String = String.Empty
    Public Property MatterUniqueID As Integer
    Public Property MatterDescription As String = String.Empty
    Public Property TopBarMatterDescription As String = String.Empty
    Public Property ClientCode As String = String.Empty
    Public Property ClientName As String = String.Empty
    Public Property ClientTelNo As String = String.Empty
    Public Property ClientTelNoTooltip As String = String.Empty
    Public Property FeeEarner As String = String.Empty
    Public Property FeeEarnerName As String = String.Empty
    Public Property Partner As String = String.Empty
    Public Property Closed As Boolean
    Public Property StorageMethod As String = String.Empty
    Public Property User1 As String = String.Empty
    Public Property User2 As String = String.Empty
    Public Property User3 As String = String.Empty
    Public Property YourRef As String = String.Empty
    Public Property OldRef As String = String.Empty
    Public Property RecordNo As String = String.Empty
    Public Property OriginalDebt As String = String.Empty
    Public Property DebtBalance As String = String.Empty
    ''' <summary>The iManage workspace of the matter, once IManageHandler.CheckImanageMatter has found it.</summary>
    Public Property IMMatter As String = String.Empty
    ''' <summary>The handler whose tasks the timer posts to, when it is not the current user.</summary>
    Public Property TaskCurrentHandler As String

    ''' <summary>
    ''' Opens sCase as the main window's matter: its header replaces the one held, then the pages
    ''' that follow the open matter are told (CurrentMatterChanged).
    ''' </summary>
    Public Sub SetCurrentMatter(ByVal sCase As String)
        GetMatter(sCase)
        If Not DoNotRaiseCurrentMatterChangedEvent Then RaiseEvent CurrentMatterChanged()
    End Sub

    ''' <summary>
    ''' Reads sCase's header into this object (a copy that a page or thread keeps for itself). A
    ''' case that the statement does not return leaves only its code and empty details.
    ''' </summary>
    Public Sub GetMatter(ByVal sCase As String)
        Dim oRow As DataRow = Nothing
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetCurrentMatterHeader", sCase)
        If DBCode.HasDataSetTables(oDS) AndAlso DBCode.HasTableRows(oDS.Tables(0)) Then oRow = oDS.Tables(0).Rows(0)

        MatterCode = If(sCase, String.Empty)
        MatterUniqueID = CInt(Value(oRow, "MatterUniqueID", "0"))
        MatterDescription = Value(oRow, "MatterDescription")
        TopBarMatterDescription = Value(oRow, "TopBarMatterDescription")
        ClientCode = Value(oRow, "ClientCode")
        ClientName = Value(oRow, "ClientName")
        ClientTelNo = Value(oRow, "ClientTelNo")
        ClientTelNoTooltip = Value(oRow, "ClientTelNoTooltip")
        FeeEarner = Value(oRow, "FeeEarner")
        FeeEarnerName = Value(oRow, "FeeEarnerName")
        Partner = Value(oRow, "Partner")
        Closed = CBool(Value(oRow, "Closed", "False"))
        StorageMethod = Value(oRow, "StorageMethod")
        User1 = Value(oRow, "User1")
        User2 = Value(oRow, "User2")
        User3 = Value(oRow, "User3")
        YourRef = Value(oRow, "YourRef")
        OldRef = Value(oRow, "OldRef")
        RecordNo = Value(oRow, "RecordNo")
        OriginalDebt = Value(oRow, "OriginalDebt")
        DebtBalance = Value(oRow, "DebtBalance")
        IMMatter = String.Empty
        If oDS IsNot Nothing Then oDS.Dispose()
    End Sub

    ''' <summary>
    ''' Points the matter search controls (the advanced search that the pages share) at the current
    ''' handler, whose matters they search; the pages call it as they show a matter list.
    ''' </summary>
    Public Shared Sub UpdateSelectControls(ByVal bReload As Boolean)
        KHWPFMatSearch.AdvancedMatterSearchFmw.msCurrentHandler = CurrentUser.msCurrentHandler
    End Sub

    ''' <summary>The column's text; sDefault where there is no row, no such column or a null.</summary>
    Private Shared Function Value(ByVal oRow As DataRow, ByVal sColumn As String, Optional ByVal sDefault As String = "") As String
        If oRow Is Nothing OrElse Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return sDefault
        Return oRow(sColumn).ToString.Trim
    End Function

End Class
