''' <summary>
''' The preview's own resources.
''' </summary>
Friend Class ResCode
    ''' <summary>
    ''' The image sName, a PNG of the library's Resources folder, or Nothing. The library holds one
    ''' set of images, which serves every culture.
    ''' </summary>
    Friend Shared Function GetImage(ByVal sName As String, ByVal sCulture As String) As System.Drawing.Image
        Using oStream As IO.Stream = GetType(ResCode).Assembly.GetManifestResourceStream("KHPreviewControl." & sName & ".png")
            If oStream Is Nothing Then Return Nothing
            Using oImage As System.Drawing.Image = System.Drawing.Image.FromStream(oStream)
                Return New System.Drawing.Bitmap(oImage)
            End Using
        End Using
    End Function
End Class
