' Supplies the three complete-or-generate states N (Outstanding), G (Generated) and C (Completed),
' each with a description and an image, from a dictionary built once and shared by all instances.
' Lookups by code fall back to N for any code other than G or C. The list properties are
' per-instance but read shared fields. ActionedCompleteOrGenerates reads the dictionary field
' directly, so it relies on the constructor having built it first.
Imports System.Collections.Generic
Imports System.Windows.Media
Imports EvlavelData

Public Class CompleteOrGenerateList
#Region "Static Variables"
    ''' <summary>
    ''' Cached list of all three items, filled on first use and reused after that.
    ''' </summary>
    Private Shared mlCompleteOrGenerates As List(Of DorreRa.CompleteOrGenerateListItem)
    ''' <summary>
    ''' Cached list holding only G then C, leaving out the outstanding N item.
    ''' </summary>
    Private Shared mlCompleteOrGeneratesWithoutN As List(Of DorreRa.CompleteOrGenerateListItem)
    ''' <summary>
    ''' Shared dictionary keyed by "N", "G" and "C"; it is Nothing until IndexedCompleteOrGenerates
    ''' first runs.
    ''' </summary>
    Private Shared mdCompleteOrGenerates As Dictionary(Of String, CompleteOrGenerateListItem) = Nothing
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Touching AllCompleteOrGenerates forces the shared dictionary to be built, which
    ''' ActionedCompleteOrGenerates needs because it indexes mdCompleteOrGenerates without going
    ''' through IndexedCompleteOrGenerates.
    ''' </summary>
    Sub New()
        'initialise the list of complete or generate commands
        Dim olAll As List(Of DorreRa.CompleteOrGenerateListItem) = Me.AllCompleteOrGenerates
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property ActionedCompleteOrGenerates As List(Of DorreRa.CompleteOrGenerateListItem)
        Get
            ' Built once and then returned as the same list object, so a caller that changes it
            ' changes it for every later caller.
            If mlCompleteOrGeneratesWithoutN IsNot Nothing Then Return mlCompleteOrGeneratesWithoutN
            'returns the list of status types without the not actioned one
            mlCompleteOrGeneratesWithoutN = New List(Of CompleteOrGenerateListItem)
            'add in so that it has the correct order
            mlCompleteOrGeneratesWithoutN.Add(mdCompleteOrGenerates("G"))
            mlCompleteOrGeneratesWithoutN.Add(mdCompleteOrGenerates("C"))
            Return mlCompleteOrGeneratesWithoutN
        End Get
    End Property

    Public ReadOnly Property AllCompleteOrGenerates As List(Of DorreRa.CompleteOrGenerateListItem)
        Get
            If mlCompleteOrGenerates IsNot Nothing Then Return mlCompleteOrGenerates
            ' The list is made from the dictionary's values and cached, so it holds the same item
            ' objects as the lookups below.
            mlCompleteOrGenerates = IndexedCompleteOrGenerates.Values.ToList()
            Return mlCompleteOrGenerates
        End Get
    End Property

    Private Shared ReadOnly Property IndexedCompleteOrGenerates As Dictionary(Of String, CompleteOrGenerateListItem)
        Get
            ' Once built, the dictionary is never rebuilt, so the images are loaded only on the
            ' first call.
            If mdCompleteOrGenerates IsNot Nothing Then Return mdCompleteOrGenerates
            'reset the dictionary
            mdCompleteOrGenerates = New Dictionary(Of String, CompleteOrGenerateListItem)
            Dim oCompleteOrGenerate As CompleteOrGenerateListItem = Nothing
            'add the items in order
            'outstanding
            oCompleteOrGenerate = New CompleteOrGenerateListItem()
            oCompleteOrGenerate.CompleteOrGenerate = "N"
            oCompleteOrGenerate.Description = "Outstanding"
            oCompleteOrGenerate.CompleteOrGenerateImage = Globals.GetURIImage("pack://application:,,,/Images/Null20.png")
            mdCompleteOrGenerates.Add("N", oCompleteOrGenerate)
            'Generated
            oCompleteOrGenerate = New CompleteOrGenerateListItem()
            oCompleteOrGenerate.CompleteOrGenerate = "G"
            oCompleteOrGenerate.Description = "Generated"
            oCompleteOrGenerate.CompleteOrGenerateImage = Globals.GetURIImage("pack://application:,,,/Images/Tasks/generate256.png")
            mdCompleteOrGenerates.Add("G", oCompleteOrGenerate)
            'completed
            oCompleteOrGenerate = New CompleteOrGenerateListItem()
            oCompleteOrGenerate.CompleteOrGenerate = "C"
            oCompleteOrGenerate.Description = "Completed"
            oCompleteOrGenerate.CompleteOrGenerateImage = Globals.GetURIImage("pack://application:,,,/Images/Tasks/Taken.png")
            mdCompleteOrGenerates.Add("C", oCompleteOrGenerate)

            Return mdCompleteOrGenerates
        End Get
    End Property
#End Region

#Region "Methods"
    Public Shared ReadOnly Property CompleteOrGenerateItem(ByVal sCompleteOrGenerate As String) As CompleteOrGenerateListItem
        Get
            Dim oCompleteOrGenerateListItem As CompleteOrGenerateListItem = Nothing
            'a little test to ensure a valid status
            'N and G and C
            Select Case sCompleteOrGenerate
                Case "G", "C" 'OK
                Case Else
                    'default back to N 
                    sCompleteOrGenerate = "N"
            End Select
            ' Codes such as "X", an empty string or Nothing become "N" above, so this returns the
            ' Outstanding item; after that mapping the key is always N, G or C, all of which are
            ' present.
            If IndexedCompleteOrGenerates.ContainsKey(sCompleteOrGenerate) Then
                Try
                    oCompleteOrGenerateListItem = IndexedCompleteOrGenerates.Item(sCompleteOrGenerate)
                Catch

                End Try
            End If
            Return oCompleteOrGenerateListItem
        End Get
    End Property

    Public Shared ReadOnly Property CompleteOrGenerateDescription(ByVal sCompleteOrGenerate As String) As String
        Get
            Dim sDescription As String = String.Empty
            'a little test to ensure a valid status
            'N and G and C
            Select Case sCompleteOrGenerate
                Case "G", "C" 'OK
                Case Else
                    'default back to N 
                    sCompleteOrGenerate = "N"
            End Select
            ' Same fallback as CompleteOrGenerateItem: "X" gives "Outstanding", while "G" gives
            ' "Generated".
            If IndexedCompleteOrGenerates.ContainsKey(sCompleteOrGenerate) Then
                Try
                    sDescription = IndexedCompleteOrGenerates.Item(sCompleteOrGenerate).Description
                Catch

                End Try
            End If
            Return sDescription
        End Get
    End Property

    Public Shared ReadOnly Property CompleteOrGenerateImage(ByVal sCompleteOrGenerate As String) As ImageSource
        Get
            Dim oImage As ImageSource = Nothing
            'a little test to ensure a valid status
            'N and G and C
            Select Case sCompleteOrGenerate
                Case "G", "C" 'OK
                Case Else
                    'default back to N 
                    sCompleteOrGenerate = "N"
            End Select
            ' Returns the image loaded when the dictionary was built, the same object for every
            ' call with the same code.
            If IndexedCompleteOrGenerates.ContainsKey(sCompleteOrGenerate) Then
                Try
                    oImage = IndexedCompleteOrGenerates.Item(sCompleteOrGenerate).CompleteOrGenerateImage
                Catch

                End Try
            End If
            Return oImage
        End Get
    End Property
#End Region

End Class
