' Supplies the three task priorities, H, N and L, each with a description and an image, from a
' cache that is built once and shared by every instance. IndexedPriorities builds the dictionary
' on first use, and AllPriorities turns its values into a list the first time it is read. The
' shared lookups map any code to an entry: codes other than "H" and "L" fall back to "N", so a
' lookup by code always finds an entry.
Imports System.Collections.Generic
Imports System.Windows.Media

Public Class PriorityList
    Private Shared mlPriorities As List(Of PriorityListItem)
    Private Shared mdPriorities As Dictionary(Of String, PriorityListItem) = Nothing

    ''' <summary>
    ''' Reading AllPriorities here fills both shared caches, so the first instance created pays the
    ''' cost of loading the images.
    ''' </summary>
    Public Sub New()
        Dim x = AllPriorities()
    End Sub

    ''' <summary>
    ''' Callers share the one cached list, so a change made to it through any instance is seen by
    ''' every later reader.
    ''' </summary>
    Public ReadOnly Property AllPriorities() As List(Of PriorityListItem)
        Get
            If mlPriorities IsNot Nothing Then
                Return mlPriorities
            Else
                mlPriorities = IndexedPriorities.Values.ToList
                Return mlPriorities
            End If
        End Get
    End Property

    Private Shared ReadOnly Property IndexedPriorities() As Dictionary(Of String, PriorityListItem)
        Get
            If mdPriorities IsNot Nothing Then
                Return mdPriorities
            Else
                ' The dictionary is stored in the shared field before the entries are added, and
                ' each key is the same code held in that item's Priority.
                mdPriorities = New Dictionary(Of String, PriorityListItem)

                Dim oNewItem As PriorityListItem = Nothing

                oNewItem = New PriorityListItem
                oNewItem.Priority = "H"
                oNewItem.Description = "High Priority"
                oNewItem.PriorityImage = GetURIImage("pack://application:,,,/Images/Tasks/HighPriority.png")
                mdPriorities.Add("H", oNewItem)

                oNewItem = New PriorityListItem
                oNewItem.Priority = "N"
                oNewItem.Description = "Normal Priority"
                oNewItem.PriorityImage = GetURIImage("pack://application:,,,/Images/Null20.png")
                mdPriorities.Add("N", oNewItem)

                oNewItem = New PriorityListItem
                oNewItem.Priority = "L"
                oNewItem.Description = "Low Priority"
                oNewItem.PriorityImage = GetURIImage("pack://application:,,,/Images/Tasks/Priority_Low.png")
                mdPriorities.Add("L", oNewItem)

                Return mdPriorities

            End If
        End Get
    End Property

    ''' <summary>
    ''' Unknown codes are mapped to "N" before the lookup; for example Nothing, "" or "X" all return
    ''' the Normal Priority item, because only "H" and "L" keep their own value.
    ''' </summary>
    Public Shared ReadOnly Property PriorityItem(ByVal sPriority As String) As PriorityListItem
        Get
            Dim poResult As PriorityListItem = Nothing
            Select Case sPriority
                Case "H", "L"
                    'Do Nothing
                Case Else
                    sPriority = "N"
            End Select
            If IndexedPriorities.ContainsKey(sPriority) Then
                Try
                    poResult = IndexedPriorities(sPriority)
                Catch
                    'Do Nothing
                End Try
            End If
            Return poResult
        End Get
    End Property

    ''' <summary>
    ''' Uses the same fallback as PriorityItem and returns the entry's Description, or an empty
    ''' string if no entry is found.
    ''' </summary>
    Public Shared ReadOnly Property PriorityDescription(ByVal sPriority As String) As String
        Get
            Dim poResult As String = String.Empty
            Select Case sPriority
                Case "H", "L"
                    'Do Nothing
                Case Else
                    sPriority = "N"
            End Select
            If IndexedPriorities.ContainsKey(sPriority) Then
                Try
                    poResult = IndexedPriorities(sPriority).Description
                Catch
                    'Do Nothing
                End Try
            End If
            Return poResult
        End Get
    End Property

    ''' <summary>
    ''' Uses the same fallback again, so an unknown code gets the Null20 image rather than Nothing.
    ''' </summary>
    Public Shared ReadOnly Property PriorityImage(ByVal sPriority As String) As ImageSource
        Get
            Dim poResult As ImageSource = Nothing
            Select Case sPriority
                Case "H", "L"
                    'Do Nothing
                Case Else
                    sPriority = "N"
            End Select
            If IndexedPriorities.ContainsKey(sPriority) Then
                Try
                    poResult = IndexedPriorities(sPriority).PriorityImage
                Catch
                    'Do Nothing
                End Try
            End If
            Return poResult
        End Get
    End Property

End Class

Public Class PriorityListItem
    Public Property Priority As String
    Public Property PriorityImage As ImageSource
    Public Property Description As String

End Class
