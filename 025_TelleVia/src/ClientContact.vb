''' <summary>
''' A contact of the case's client (numbered by Seq), as the documents for client contacts are
''' generated per person. Selected is the choice made in the selection dialogs.
''' </summary>
Public Class ClientContact

    Public Property Seq As Integer
    Public Property Code As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Selected As Boolean

    Public ReadOnly Property Description As String
        Get
            Return (Seq.ToString & "  " & Name).Trim
        End Get
    End Property

    ''' <summary>
    ''' The client's contacts for a case (ListClientContactsForDocGen: CLCODE, CLNUMCONTACT,
    ''' CLNAMECON); empty when none can be read.
    ''' </summary>
    Public Shared Function ListClients(ByVal sCaseCode As String) As List(Of ClientContact)
        Dim oList As New List(Of ClientContact)
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransaction("ListClientContactsForDocGen", sCaseCode)
        If oDS IsNot Nothing AndAlso oDS.Tables.Count <> 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim oContact As New ClientContact
                oContact.Code = DocumentToGenerate.ColumnText(oRow, "CLCODE")
                oContact.Seq = CInt(Val(DocumentToGenerate.ColumnText(oRow, "CLNUMCONTACT")))
                oContact.Name = DocumentToGenerate.ColumnText(oRow, "CLNAMECON")
                oList.Add(oContact)
            Next
            oDS.Dispose()
        End If
        Return oList
    End Function

    ''' <summary>The same contacts keyed by Seq (the first of a number wins).</summary>
    Public Shared Function KeyedListClients(ByVal sCaseCode As String) As Dictionary(Of Integer, ClientContact)
        Dim oKeyed As New Dictionary(Of Integer, ClientContact)
        For Each oContact As ClientContact In ListClients(sCaseCode)
            If Not oKeyed.ContainsKey(oContact.Seq) Then oKeyed.Add(oContact.Seq, oContact)
        Next
        Return oKeyed
    End Function

End Class
