''' <summary>
''' The document compare: compares two documents through the compare product and saves the redline.
''' </summary>
Public Class ChangePro
    Implements IDisposable

    Private moComparer As Litera.ChangePro.Comparer

    Public Sub New()
        Try
            moComparer = New Litera.ChangePro.Comparer
        Catch
            moComparer = Nothing
        End Try
    End Sub

    Public ReadOnly Property LiteraIsInstalled As Boolean
        Get
            Return moComparer IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' 0 after a compare that saved its result; above 0 when it failed.
    ''' </summary>
    Public Property LastErrorCode As Integer

    ''' <summary>
    ''' Compares sOriginal with sModified and saves the redline as sResult; returns the path saved,
    ''' or an empty string when nothing was saved.
    ''' </summary>
    Public Function CompareAndSave(ByVal sOriginal As String, ByVal sModified As String, ByVal sResult As String) As String
        If moComparer Is Nothing Then
            LastErrorCode = 1
            Return String.Empty
        End If
        If moComparer.Compare(sOriginal, sModified, sResult) Then
            LastErrorCode = 0
            Return sResult
        End If
        LastErrorCode = moComparer.LastError
        Return String.Empty
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If moComparer IsNot Nothing Then moComparer.Dispose()
        moComparer = Nothing
    End Sub

End Class
