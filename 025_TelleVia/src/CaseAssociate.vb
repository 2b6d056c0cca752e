''' <summary>
''' An associate of a case (a person of an associate type, numbered by Seq within it), as the
''' documents for associates are generated per person. Selected is the choice made in the
''' selection dialogs.
''' </summary>
Public Class CaseAssociate

    Public Property Seq As Integer
    Public Property ConType As String = String.Empty
    Public Property NameCode As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Selected As Boolean

    Public ReadOnly Property Description As String
        Get
            Return (ConType & " " & Seq.ToString & "  " & If(String.IsNullOrEmpty(Name), NameCode, Name)).Trim
        End Get
    End Property

    ''' <summary>
    ''' The associates of a type on a case (SelectCaseAssociateForDocGen: Seq, NameCode and, where
    ''' given, Name and ConType), all selected or none as bSelected says; empty when none can be read.
    ''' </summary>
    Public Shared Function ListAssociates(ByVal sCaseCode As String, ByVal sConType As String, ByVal bSelected As Boolean) As List(Of CaseAssociate)
        Dim oList As New List(Of CaseAssociate)
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransaction("SelectCaseAssociateForDocGen", sCaseCode, sConType)
        If oDS IsNot Nothing AndAlso oDS.Tables.Count <> 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim oAssociate As New CaseAssociate With {.Selected = bSelected}
                oAssociate.Seq = CInt(Val(DocumentToGenerate.ColumnText(oRow, "Seq")))
                oAssociate.NameCode = DocumentToGenerate.ColumnText(oRow, "NameCode")
                oAssociate.Name = DocumentToGenerate.ColumnText(oRow, "Name")
                oAssociate.ConType = DocumentToGenerate.ColumnText(oRow, "ConType")
                If String.IsNullOrEmpty(oAssociate.ConType) Then oAssociate.ConType = sConType
                oList.Add(oAssociate)
            Next
            oDS.Dispose()
        End If
        Return oList
    End Function

    ''' <summary>The description of an associate type (FetchCaseAssociateTypeOnCode), or the code when it has none.</summary>
    Public Shared Function GetConTypeDescription(ByVal sConType As String) As String
        Dim sDescription As String = String.Empty
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransaction("FetchCaseAssociateTypeOnCode", sConType)
        If oDS IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            sDescription = DocumentToGenerate.ColumnText(oDS.Tables(0).Rows(0), "DESCRIPTION")
        End If
        If oDS IsNot Nothing Then oDS.Dispose()
        If String.IsNullOrEmpty(sDescription) Then Return sConType
        Return sDescription
    End Function

End Class
