Public Class OwnerView
    Public Property OwnerGrids As Dictionary(Of String, OwnerGrid) = New Dictionary(Of String, OwnerGrid)

End Class

Public Class OwnerGrid
    Public Property Views As List(Of GridViewItem) = New List(Of GridViewItem)
End Class

Public Class ViewDataHandler

    ''' <summary>
    ''' Shared across the whole process, so a layout stored by SetView is seen by every later
    ''' GetView call; keys compare case-sensitively.
    ''' </summary>
    Public Shared Property ViewList As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' Returns an empty string for an unknown key instead of throwing, so a missing key looks the
    ''' same as a stored empty layout.
    ''' </summary>
    Public Shared Function GetView(sKey As String) As String
        Dim sReturn As String = String.Empty
        If ViewList.ContainsKey(sKey) Then
            sReturn = ViewList(sKey)
        Else
            sReturn = String.Empty
        End If

        Return sReturn
    End Function

    ''' <summary>
    ''' Overwrites the layout for an existing key, so repeated calls with one key keep only the
    ''' latest.
    ''' </summary>
    Public Shared Sub SetView(sKey As String, sLayout As String)
        Dim sReturn As String = String.Empty

        If ViewList.ContainsKey(sKey) Then
            ViewList(sKey) = sLayout
        Else
            ViewList.Add(sKey, sLayout)
        End If

    End Sub

End Class
