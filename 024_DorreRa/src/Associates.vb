Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient

Public Class Associates
    ''' <summary>
    ''' Returns a Data Table of Case Associates based on Associate Type
    ''' </summary>
    ''' <param name="sSortBy">Field to sort by</param>
    ''' <param name="sSortOrder">Asc / DESC</param>
    ''' <param name="sType">Associate Type</param>
    ''' <returns>Returns the Associate Data Table</returns>
    Public Shared Function LoadAssociateParties(ByVal sSortBy As String, ByVal sSortOrder As String, ByVal sType As String, ByVal sSearch As String, ByVal sRetired As String, ByVal sMustIncludeContact As String, ByVal nReturn As Integer) As DataTable
        ' Builds one search element whose attributes carry every filter, and passes its XML text
        ' as the single argument to LoadAssociateParties.
        Dim xDoc As New XmlDocument
        Dim xNodeParent As XmlElement = xDoc.CreateElement("search")
        xDoc.AppendChild(xNodeParent)
        Dim xAttr As XmlAttribute

        xAttr = xDoc.CreateAttribute("associatetype")
        xAttr.Value = sType
        xNodeParent.Attributes.SetNamedItem(xAttr)

        xAttr = xDoc.CreateAttribute("orderby")
        xAttr.Value = sSortBy
        xNodeParent.Attributes.SetNamedItem(xAttr)

        xAttr = xDoc.CreateAttribute("order")
        xAttr.Value = sSortOrder
        xNodeParent.Attributes.SetNamedItem(xAttr)

        xAttr = xDoc.CreateAttribute("return")
        ' nReturn is sent as decimal text, for example 50 becomes "50".
        xAttr.Value = nReturn.ToString()
        xNodeParent.Attributes.SetNamedItem(xAttr)

        xAttr = xDoc.CreateAttribute("search")
        xAttr.Value = sSearch
        xNodeParent.Attributes.SetNamedItem(xAttr)

        xAttr = xDoc.CreateAttribute("Retired")
        ' sRetired and sMustIncludeContact must not be Nothing, because ToString is called on
        ' them. The other string arguments may be Nothing.
        xAttr.Value = sRetired.ToString()
        xNodeParent.Attributes.SetNamedItem(xAttr)

        xAttr = xDoc.CreateAttribute("MustInclude")
        xAttr.Value = sMustIncludeContact.ToString()
        xNodeParent.Attributes.SetNamedItem(xAttr)

        Dim oDS As DataSet = Nothing
        ' Any failure from the database call is passed on to the caller, so it is not
        ' mistaken for an empty result.
        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("LoadAssociateParties", xNodeParent.OuterXml)
        Catch e As Exception
            Throw
        End Try
        If oDS Is Nothing Then
            Return Nothing
        End If
        If oDS.Tables Is Nothing Then
            Return Nothing
        End If
        If oDS.Tables.Count = 0 Then
            Return Nothing
        End If
        ' Only the first table is returned. Any further tables the call produces are ignored.
        Return oDS.Tables(0)
    End Function
End Class
