Imports System.IO
Imports System.Xml
Imports KHNetworkSecurity

''' <summary>
''' One document to generate from a precedent (Document is the precedent's code): where the
''' precedent is, its local copy (TempFile, in TempLocation), the generated file (TempGenFile, in
''' TempGenLocation), its name, class and fields, and where it was filed. Once it has a temporary
''' folder it is kept in the generator's garbage list, until Cleanup disposes of it with its folders.
''' </summary>
Public Class DocumentToGenerate
    Implements IDisposable

    Private msFilePathUNC As String
    Private msTempLocation As String = String.Empty
    Private msTempGenLocation As String = String.Empty
    Private mbInGarbage As Boolean

    Public Property Document As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property FilePath As String = String.Empty
    Public Property DocClass As String = String.Empty
    ''' <summary>The name the generated document is given at the end, when there is one.</summary>
    Public Property DocNaming As String = String.Empty
    Public Property IsOptional As Boolean
    Public Property IncludeDocument As Boolean = True
    Public Property AllowIncludeChange As Boolean
    Public Property ConvertToPDF As Boolean
    Public Property TempFile As String = String.Empty
    Public Property TempGenFile As String = String.Empty
    ''' <summary>&lt;Fields&gt; with a &lt;Field id="code"/&gt; for each code the document holds.</summary>
    Public Property Fields As New XmlDocument
    Public Property TargetUNC As String = String.Empty
    Public Property GeneratedTrackReference As Integer

    Public Sub New()
        Fields.AppendChild(Fields.CreateElement("Fields"))
    End Sub

    Public Property TempLocation As String
        Get
            Return msTempLocation
        End Get
        Set(ByVal value As String)
            msTempLocation = value
            If Not String.IsNullOrEmpty(value) Then AddToGarbage()
        End Set
    End Property

    Public Property TempGenLocation As String
        Get
            Return msTempGenLocation
        End Get
        Set(ByVal value As String)
            msTempGenLocation = value
            If Not String.IsNullOrEmpty(value) Then AddToGarbage()
        End Set
    End Property

    Private Sub AddToGarbage()
        If mbInGarbage Then Exit Sub
        mbInGarbage = True
        KHNetDocumentGenerator.moGarbage.Add(Guid.NewGuid, Me)
    End Sub

    ''' <summary>The precedent's path on the network (FilePath unless another was set), or its cached copy once prepared.</summary>
    Public ReadOnly Property FilePathUNC As String
        Get
            If String.IsNullOrEmpty(msFilePathUNC) Then Return FilePath
            Return msFilePathUNC
        End Get
    End Property

    Public Sub OverrideFilePathUNC(ByVal sPath As String)
        msFilePathUNC = sPath
    End Sub

    Public ReadOnly Property PrecedentExists As Boolean
        Get
            Return Not String.IsNullOrEmpty(FilePathUNC) AndAlso NetworkSecurity.FileExists(FilePathUNC)
        End Get
    End Property

    ''' <summary>A copy with its own fields, for one more person the document is generated for.</summary>
    Public Function Clone() As DocumentToGenerate
        Dim oNew As DocumentToGenerate = CType(MemberwiseClone(), DocumentToGenerate)
        oNew.Fields = CType(Fields.CloneNode(True), XmlDocument)
        oNew.mbInGarbage = False
        If Not String.IsNullOrEmpty(TempLocation) OrElse Not String.IsNullOrEmpty(TempGenLocation) Then oNew.AddToGarbage()
        Return oNew
    End Function

    ''' <summary>Deletes the temporary folders of the precedent's copy and of the generated file.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sFolder As String In {TempGenLocation, TempLocation}
            If Not String.IsNullOrEmpty(sFolder) Then KHNetDocumentGenerator.ClearFolder(sFolder, True)
        Next
    End Sub

    Friend Shared Function ColumnText(ByVal oRow As DataRow, ByVal sColumn As String) As String
        If Not oRow.Table.Columns.Contains(sColumn) OrElse IsDBNull(oRow(sColumn)) Then Return String.Empty
        Return oRow(sColumn).ToString.Trim
    End Function

    Private Shared Function IsSet(ByVal sValue As String) As Boolean
        Return sValue.ToUpper = "Y" OrElse sValue.ToUpper = "TRUE" OrElse sValue = "1"
    End Function

    ''' <summary>
    ''' A precedent as its row describes it (CODE, NAME, FILEPATH, UNCFILEPATH, DOCCLASS, DocNaming,
    ''' OPTIONAL, ConvertToPDF). A precedent that is missing cannot be included; an optional one can be
    ''' left out.
    ''' </summary>
    Private Shared Function FromRow(ByVal oRow As DataRow, ByVal sCode As String) As DocumentToGenerate
        Dim oDTG As New DocumentToGenerate
        oDTG.Document = ColumnText(oRow, "CODE")
        If String.IsNullOrEmpty(oDTG.Document) Then oDTG.Document = sCode
        oDTG.Name = ColumnText(oRow, "NAME")
        If String.IsNullOrEmpty(oDTG.Name) Then oDTG.Name = oDTG.Document
        oDTG.FilePath = ColumnText(oRow, "FILEPATH")
        If Not String.IsNullOrEmpty(ColumnText(oRow, "UNCFILEPATH")) Then oDTG.OverrideFilePathUNC(ColumnText(oRow, "UNCFILEPATH"))
        oDTG.DocClass = ColumnText(oRow, "DOCCLASS")
        oDTG.DocNaming = ColumnText(oRow, "DocNaming")
        oDTG.IsOptional = IsSet(ColumnText(oRow, "OPTIONAL"))
        oDTG.ConvertToPDF = IsSet(ColumnText(oRow, "ConvertToPDF"))
        oDTG.IncludeDocument = oDTG.PrecedentExists
        oDTG.AllowIncludeChange = oDTG.IsOptional AndAlso oDTG.PrecedentExists
        Return oDTG
    End Function

    Private Shared Function FromDataSet(ByVal oDS As DataSet, ByVal sCode As String) As List(Of DocumentToGenerate)
        Dim oList As New List(Of DocumentToGenerate)
        If oDS IsNot Nothing AndAlso oDS.Tables.Count <> 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                oList.Add(FromRow(oRow, sCode))
            Next
            oDS.Dispose()
        End If
        Return oList
    End Function

    ''' <summary>The precedents of a diary action (CCFetchPrecedent); empty when they cannot be read.</summary>
    Public Shared Function ListDocuments(ByVal nActionID As Integer) As List(Of DocumentToGenerate)
        Return FromDataSet(DBCode.FillDataSetWithoutTransaction("CCFetchPrecedent", nActionID.ToString), String.Empty)
    End Function

    ''' <summary>The precedent of a document code (FetchUpdateDocument).</summary>
    Public Shared Function ListDocuments(ByVal sDocumentCode As String) As List(Of DocumentToGenerate)
        Return FromDataSet(DBCode.FillDataSetWithoutTransaction("FetchUpdateDocument", sDocumentCode), sDocumentCode)
    End Function

End Class
