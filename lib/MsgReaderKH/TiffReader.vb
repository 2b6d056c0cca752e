Imports System.Drawing
Imports System.Drawing.Imaging
Imports BitMiracle.LibTiff.Classic

Namespace TiffReader

    ''' <summary>
    ''' Renders the pages of a TIFF file (FileName) as Page001.png, Page002.png, ... into the folder
    ''' RenderTo. The pages are read by LibTiff.NET and written through System.Drawing.
    ''' </summary>
    Public Class TiffReader

        Public Property FileName As String = String.Empty
        Public Property RenderTo As String = String.Empty

        ''' <summary>The number of pages in FileName; 0 when it cannot be read as a TIFF.</summary>
        Public ReadOnly Property NumberOfPages As Integer
            Get
                Try
                    Using oTiff As Tiff = Tiff.Open(Me.FileName, "r")
                        If oTiff Is Nothing Then Return 0
                        Return oTiff.NumberOfDirectories
                    End Using
                Catch
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Writes every page, in order, as a PNG of its own size; a file that is no TIFF writes nothing.
        ''' </summary>
        Public Sub Render()
            Using oTiff As Tiff = Tiff.Open(Me.FileName, "r")
                If oTiff Is Nothing Then Exit Sub
                Dim nPages As Integer = oTiff.NumberOfDirectories
                For nPage As Integer = 0 To nPages - 1
                    oTiff.SetDirectory(CShort(nPage))
                    Dim nWidth As Integer = oTiff.GetField(TiffTag.IMAGEWIDTH)(0).ToInt
                    Dim nHeight As Integer = oTiff.GetField(TiffTag.IMAGELENGTH)(0).ToInt
                    Dim aRaster(nWidth * nHeight - 1) As Integer
                    If Not oTiff.ReadRGBAImageOriented(nWidth, nHeight, aRaster, Orientation.TOPLEFT) Then Continue For
                    Using oBitmap As New Bitmap(nWidth, nHeight, PixelFormat.Format32bppArgb)
                        Dim oData As BitmapData = oBitmap.LockBits(New Rectangle(0, 0, nWidth, nHeight), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                        ' LibTiff gives A B G R from the high byte down; a bitmap row wants A R G B.
                        For i As Integer = 0 To aRaster.Length - 1
                            Dim n As Integer = aRaster(i)
                            aRaster(i) = (n And &HFF00FF00) Or ((n And &HFF) << 16) Or ((n >> 16) And &HFF)
                        Next
                        For nRow As Integer = 0 To nHeight - 1
                            Runtime.InteropServices.Marshal.Copy(aRaster, nRow * nWidth, oData.Scan0 + nRow * oData.Stride, nWidth)
                        Next
                        oBitmap.UnlockBits(oData)
                        oBitmap.Save(IO.Path.Combine(Me.RenderTo, "Page" & (1001 + nPage).ToString.Substring(1) & ".png"), ImageFormat.Png)
                    End Using
                Next
            End Using
        End Sub

    End Class

End Namespace
