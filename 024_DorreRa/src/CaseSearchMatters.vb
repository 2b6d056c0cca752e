Imports System.Xml

''' <summary>
''' What the search and open section's matter lists (CaseSearchPage) ask the matter search
''' statement and which of its rows they keep. It holds no WPF type.
''' </summary>
Public NotInheritable Class CaseSearchMatters

    ''' <summary>
    ''' The search the matter search statement takes, in the form the matter selector and the
    ''' advanced search send it: at most 500 matters, sClosed "N" open, "Y" closed or "B" both.
    ''' </summary>
    Public Shared Function SearchXml(sSearch As String, sClosed As String, sHandler As String) As String
        Dim oSearch As New XmlDocument
        Dim oElement As XmlElement = oSearch.CreateElement("search")
        oSearch.AppendChild(oElement)
        oElement.SetAttribute("closed", sClosed)
        oElement.SetAttribute("howmany", "500")
        oElement.SetAttribute("handler", sHandler)
        oElement.SetAttribute("which", "2")
        oElement.SetAttribute("orderby", "Code")
        oElement.SetAttribute("order", "ASC")
        oElement.SetAttribute("search", sSearch)
        Return oSearch.OuterXml
    End Function

    ''' <summary>
    ''' The matters found, kept to those of the fee earner (FeeCode, in any case) when one is given;
    ''' none when the statement returned no table.
    ''' </summary>
    Public Shared Function Rows(oFound As DataSet, sFeeEarner As String) As List(Of DataRow)
        Dim oRows As New List(Of DataRow)
        If oFound Is Nothing OrElse oFound.Tables.Count = 0 Then Return oRows
        Dim oTable As DataTable = oFound.Tables(0)
        For Each oRow As DataRow In oTable.Rows
            If String.IsNullOrEmpty(sFeeEarner) OrElse (oTable.Columns.Contains("FeeCode") AndAlso
                String.Equals(oRow("FeeCode").ToString.Trim, sFeeEarner.Trim, StringComparison.OrdinalIgnoreCase)) Then
                oRows.Add(oRow)
            End If
        Next
        Return oRows
    End Function

End Class
