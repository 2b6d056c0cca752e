Imports System.Xml

''' <summary>
''' Searches the document indexes and returns the hits as
''' &lt;dtSearchResults&gt;&lt;Item&gt;&lt;Filename/&gt;&lt;Title/&gt;&lt;Date/&gt;&lt;/Item&gt;...&lt;/dtSearchResults&gt;,
''' the shape the document list reads.
''' </summary>
Public Class DocumentSearch

    Private moIndexes As New List(Of String)

    ''' <summary>
    ''' True when the last search found more documents than it was allowed to return.
    ''' </summary>
    Public Property MaxResultsExceeded As Boolean

    Public Sub AddIndex(ByVal sIndexPath As String)
        If Not String.IsNullOrEmpty(sIndexPath) AndAlso Not moIndexes.Contains(sIndexPath) Then moIndexes.Add(sIndexPath)
    End Sub

    ''' <summary>
    ''' An empty string when nothing is found.
    ''' </summary>
    Public Function Search(ByVal sQuery As String, ByVal nMaxResults As Integer) As String
        MaxResultsExceeded = False
        Using oJob As New dtSearch.Engine.SearchJob
            oJob.IndexesToSearch.AddRange(moIndexes)
            oJob.Request = sQuery
            oJob.MaxFilesToRetrieve = nMaxResults
            oJob.Execute()
            MaxResultsExceeded = oJob.MaxFilesExceeded
            If oJob.Results.Count = 0 Then Return String.Empty

            Dim oXml As New XmlDocument
            Dim oRoot As XmlElement = oXml.CreateElement("dtSearchResults")
            oXml.AppendChild(oRoot)
            For n As Integer = 0 To oJob.Results.Count - 1
                oJob.Results.GetNthDoc(n)
                Dim oItem As XmlElement = oXml.CreateElement("Item")
                oRoot.AppendChild(oItem)
                oItem.AppendChild(oXml.CreateElement("Filename")).InnerText = oJob.Results.DocName
                oItem.AppendChild(oXml.CreateElement("Title")).InnerText = oJob.Results.DocTitle
                oItem.AppendChild(oXml.CreateElement("Date")).InnerText = oJob.Results.DocModifiedDate.ToString("yyyy-MM-dd HH:mm:ss")
            Next
            Return oXml.OuterXml
        End Using
    End Function

End Class
