' Collects every Visual reachable through the WPF logical tree below an element into one flat
' list, depth first, each parent before its children. GetChildren resets the list the instance
' holds and starts the recursive walk, which appends to it.
Imports System.Windows
Imports System.Windows.Media


Friend Class ChildControls
    Private lstChildren As List(Of Object)
    Public Sub New()
    End Sub
    Public Function GetChildren(ByVal p_vParent As Visual, ByVal p_nLevel As Integer) As List(Of Object)

        If p_vParent Is Nothing Then
            Throw New ArgumentNullException("p_vParent", "Element is null!")
        End If

        ' A fresh list on each call, so an earlier call's results are not carried over.
        lstChildren = New List(Of Object)

        GetChildControls(p_vParent, p_nLevel)

        Return lstChildren
    End Function

    Private Sub GetChildControls(ByVal p_vParent As Visual, ByVal p_nLevel As Integer)
        For Each vChild As Object In LogicalTreeHelper.GetChildren(p_vParent)
            Try
                ' Logical children that are not Visual, such as plain content strings, are neither
                ' collected nor descended into.
                Dim vVisualChild As Visual = TryCast(vChild, Visual)
                If vVisualChild IsNot Nothing Then
                    lstChildren.Add(vVisualChild)
                    GetChildControls(vVisualChild, p_nLevel + 1)
                End If
            Catch ex As Exception
                ' A failure on one child is logged and the loop goes on to the next sibling.
                Application.LogHandledError(ex)

            End Try
        Next vChild
    End Sub
End Class
