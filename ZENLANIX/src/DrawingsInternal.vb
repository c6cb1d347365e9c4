Imports System.Drawing
Imports System.Windows
Imports System.Windows.Media.Imaging

Module Drawings_Internal
    ''' <summary>
    ''' Takes a picture of the screen where the element shows, so content that WPF does not draw
    ''' itself, such as a web browser's page, is in it. Run on the window's thread.
    ''' </summary>
    Friend Function Capture(ByVal Element As FrameworkElement) As BitmapSource
        ' PointToScreen gives device pixels, so the size follows the screen's DPI.
        Dim TopLeft = Element.PointToScreen(New Windows.Point(0, 0))
        Dim BottomRight = Element.PointToScreen(New Windows.Point(Element.ActualWidth, Element.ActualHeight))
        Dim Size As New Drawing.Size(CInt(BottomRight.X - TopLeft.X), CInt(BottomRight.Y - TopLeft.Y))
        Using Shot As New Bitmap(Size.Width, Size.Height)
            Using G = Graphics.FromImage(Shot)
                G.CopyFromScreen(CInt(TopLeft.X), CInt(TopLeft.Y), 0, 0, Size)
            End Using
            Return Shapes_Internal.GetBitmapSourceFromLegacyImage(Shot)
        End Using
    End Function
End Module
