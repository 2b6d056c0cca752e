Imports System.Xml

''' <summary>
''' One folder of a document folder tree. A tree travels as XML: folder elements, nested as the
''' folders are, under a docfolders element that names the tree (mode, key and folderid) when it is
''' saved:
''' &lt;docfolders mode="Matter" key="M001/1" folderid="0"&gt;&lt;folder id="7" foldername="Documents"
''' iconid="0" FolderIsShared="No" FolderIsOurs="No"&gt;&lt;folder id="-1" foldername="New Folder" .../&gt;
''' &lt;/folder&gt;&lt;/docfolders&gt;. A folder not yet saved has a negative id.
''' </summary>
Public Class DocFolderItem

    Public Property id As Integer
    Public Property foldername As String = String.Empty
    ''' <summary>The id of the folder's own icon in the images table; 0 for the plain folder icon.</summary>
    Public Property iconid As Integer
    ''' <summary>"Yes" when the folder is shared through a file-sharing server.</summary>
    Public Property FolderIsShared As String = "No"
    ''' <summary>"Yes" when this firm owns the shared folder.</summary>
    Public Property FolderIsOurs As String = "No"
    Public Property Parent As DocFolderItem
    Public ReadOnly Property Children As New List(Of DocFolderItem)

    ''' <summary>The folder names from the tree's root down to this folder, joined by "\".</summary>
    Public ReadOnly Property FolderPath As String
        Get
            If Parent Is Nothing Then Return foldername
            Return Parent.FolderPath & "\" & foldername
        End Get
    End Property

    ''' <summary>
    ''' The top folders of the tree in the first column of the first table; long XML may come split
    ''' over several rows, which are joined. No rows give no folders.
    ''' </summary>
    Friend Shared Function FromDataSet(ByVal oDS As DataSet) As List(Of DocFolderItem)
        Dim sXML As String = String.Empty
        If oDS IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Columns.Count > 0 Then
            sXML = String.Concat(oDS.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        End If
        Dim oDoc As New XmlDocument
        oDoc.LoadXml("<tree>" & sXML & "</tree>")
        Return ReadFolders(oDoc.DocumentElement.SelectNodes("folder | docfolders/folder"), Nothing)
    End Function

    Private Shared Function ReadFolders(ByVal oNodes As XmlNodeList, ByVal oParent As DocFolderItem) As List(Of DocFolderItem)
        Dim oFolders As New List(Of DocFolderItem)
        For Each oElement As XmlElement In oNodes
            Dim oItem As New DocFolderItem With {
                .id = CInt(Val(oElement.GetAttribute("id"))),
                .foldername = oElement.GetAttribute("foldername"),
                .iconid = CInt(Val(oElement.GetAttribute("iconid"))),
                .FolderIsShared = If(oElement.HasAttribute("FolderIsShared"), oElement.GetAttribute("FolderIsShared"), "No"),
                .FolderIsOurs = If(oElement.HasAttribute("FolderIsOurs"), oElement.GetAttribute("FolderIsOurs"), "No"),
                .Parent = oParent}
            oItem.Children.AddRange(ReadFolders(oElement.SelectNodes("folder"), oItem))
            oFolders.Add(oItem)
        Next
        Return oFolders
    End Function

    ''' <summary>The tree's XML as it is saved, naming the tree by its mode, key and folder id.</summary>
    Friend Shared Function ToXml(ByVal oFolders As IEnumerable(Of DocFolderItem), ByVal eMode As DocFolderMaintenanceMode, ByVal sKey As String, ByVal nFolderID As Integer) As String
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlElement = oDoc.CreateElement("docfolders")
        oRoot.SetAttribute("mode", eMode.ToString)
        oRoot.SetAttribute("key", sKey)
        oRoot.SetAttribute("folderid", nFolderID.ToString)
        oDoc.AppendChild(oRoot)
        WriteFolders(oRoot, oFolders)
        Return oDoc.OuterXml
    End Function

    Private Shared Sub WriteFolders(ByVal oParent As XmlElement, ByVal oFolders As IEnumerable(Of DocFolderItem))
        For Each oItem As DocFolderItem In oFolders
            Dim oElement As XmlElement = oParent.OwnerDocument.CreateElement("folder")
            oElement.SetAttribute("id", oItem.id.ToString)
            oElement.SetAttribute("foldername", oItem.foldername)
            oElement.SetAttribute("iconid", oItem.iconid.ToString)
            oElement.SetAttribute("FolderIsShared", oItem.FolderIsShared)
            oElement.SetAttribute("FolderIsOurs", oItem.FolderIsOurs)
            oParent.AppendChild(oElement)
            WriteFolders(oElement, oItem.Children)
        Next
    End Sub

End Class
