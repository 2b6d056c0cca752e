Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Docnet.Core
Imports Docnet.Core.Models

''' <summary>
''' The in-house PDF viewer: the pages of a PDF one under the other in a scroll viewer, rendered by
''' PDFium through the Docnet.Core package. The view is fitted to the viewer's width (FitToWidth) or
''' shown at ZoomFactor (1 is 100 %). Ctrl and the mouse wheel zoom in and out; that ends fitting to
''' the width and raises ZoomSettingChanged, so that the host can keep the setting.
''' </summary>
Public Class KHPDFViewer
    Inherits UserControl

    Public Event ZoomSettingChanged()

    ''' <summary>Pages are rendered at twice their size in points, so that a zoom up to 200 % stays sharp.</summary>
    Private Const RenderScale As Double = 2
    Private Const MinimumZoom As Double = 0.1
    Private Const MaximumZoom As Double = 5

    Private ReadOnly moScroll As New ScrollViewer
    Private ReadOnly moPages As New StackPanel
    Private ReadOnly moScale As New ScaleTransform(1, 1)
    Private mbFitToWidth As Boolean = True
    Private mdZoomFactor As Double = 1

    Public Sub New()
        Me.moScroll.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        Me.moScroll.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        Me.moScroll.Background = Brushes.Gray
        Me.moPages.LayoutTransform = Me.moScale
        Me.moScroll.Content = Me.moPages
        Me.Content = Me.moScroll
        AddHandler Me.moScroll.SizeChanged, Sub() Me.ApplyZoom()
        AddHandler Me.moScroll.PreviewMouseWheel, AddressOf Me.Scroll_PreviewMouseWheel
    End Sub

    Public Property FitToWidth As Boolean
        Get
            Return Me.mbFitToWidth
        End Get
        Set(ByVal value As Boolean)
            Me.mbFitToWidth = value
            Me.ApplyZoom()
        End Set
    End Property

    ''' <summary>The zoom used while FitToWidth is off; values outside 0.1 to 5 are brought within.</summary>
    Public Property ZoomFactor As Double
        Get
            Return Me.mdZoomFactor
        End Get
        Set(ByVal value As Double)
            Me.mdZoomFactor = Math.Max(MinimumZoom, Math.Min(MaximumZoom, value))
            Me.ApplyZoom()
        End Set
    End Property

    ''' <summary>
    ''' Shows the PDF at sFile in place of the one shown. A file PDFium cannot open raises its error
    ''' and leaves the viewer empty.
    ''' </summary>
    Public Sub SetDocument(ByVal sFile As String)
        Me.moPages.Children.Clear()
        Using oDocument = DocLib.Instance.GetDocReader(sFile, New PageDimensions(RenderScale))
            For nPage As Integer = 0 To oDocument.GetPageCount - 1
                Using oPage = oDocument.GetPageReader(nPage)
                    Dim nWidth As Integer = oPage.GetPageWidth
                    Dim nHeight As Integer = oPage.GetPageHeight
                    Dim oBitmap As BitmapSource = BitmapSource.Create(nWidth, nHeight, 96, 96, PixelFormats.Bgra32, Nothing, oPage.GetImage(), nWidth * 4)
                    oBitmap.Freeze()
                    ' A page of w points is w * 96 / 72 device-independent pixels wide at 100 %.
                    Dim oImage As New Image With {.Source = oBitmap, .Width = nWidth / RenderScale * 96 / 72, .Height = nHeight / RenderScale * 96 / 72}
                    Me.moPages.Children.Add(New Border With {.Child = oImage, .Background = Brushes.White, .Margin = New Thickness(4)})
                End Using
            Next
        End Using
        Me.moScroll.ScrollToTop()
        Me.ApplyZoom()
    End Sub

    Private Sub ApplyZoom()
        Dim dScale As Double = Me.mdZoomFactor
        If Me.mbFitToWidth Then
            Dim dWidest As Double = 0
            For Each oPage As Border In Me.moPages.Children
                dWidest = Math.Max(dWidest, CType(oPage.Child, Image).Width + oPage.Margin.Left + oPage.Margin.Right)
            Next
            If dWidest > 0 AndAlso Me.moScroll.ViewportWidth > 0 Then dScale = Me.moScroll.ViewportWidth / dWidest
        End If
        Me.moScale.ScaleX = dScale
        Me.moScale.ScaleY = dScale
    End Sub

    Private Sub Scroll_PreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        If (Keyboard.Modifiers And ModifierKeys.Control) = 0 Then Exit Sub
        e.Handled = True
        ' Zooming starts from what is shown, also when that was fitted to the width.
        Dim dZoom As Double = Me.moScale.ScaleX * If(e.Delta > 0, 1.1, 1 / 1.1)
        Me.mbFitToWidth = False
        Me.ZoomFactor = dZoom
        RaiseEvent ZoomSettingChanged()
    End Sub

End Class
