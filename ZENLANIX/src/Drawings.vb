' Lets Small Basic programs draw on offscreen GDI+ bitmaps that are reached through interop
' handles. A bitmap is first made from an image, as a blank, or as a snapshot of the graphics
' window or a control. Each draw or fill call then opens a new Graphics on that bitmap, applies
' OptGraph, draws once, and disposes the Graphics and the pen or brush. The result can be turned
' into a named WPF image in Clipboard.savedImages or saved to a file. Colours arrive as strings
' and are parsed by the graphics window.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Media.Imaging
Imports Microsoft.SmallBasic.Library
Imports Microsoft.SmallBasic.Library.Internal

<SmallBasicType>
Public Module Drawings

    ''' <summary>
    ''' Module constructor, which runs before any member is first used; it makes sure a graphics
    ''' window exists, since colour parsing and UI capture are routed through it.
    ''' </summary>
    Sub New()
        If (Not Shapes_Internal.GetGWinInternal("_windowCreated")) Then
            Shapes_Internal.CallGWinSubInternal("CreateWindow")
        End If
    End Sub

    ''' <summary>
    ''' Copies the parsed WPF colour into a GDI+ colour channel by channel, keeping alpha, so pens
    ''' and brushes get the same translucency as the string.
    ''' </summary>
    Private Function GetDrawingColor(ByVal LineColor As Primitive) As System.Drawing.Color
        Dim MWColor = GetColor(LineColor)
        Return System.Drawing.Color.FromArgb(MWColor.A, MWColor.R, MWColor.G, MWColor.B)
    End Function

    Private Function GetColor(ByVal Color As Primitive) As System.Windows.Media.Color
        ' Parsing is delegated to the window's GetColorFromString routine, so the accepted string
        ' forms are whatever that routine supports.
        Return CType(Shapes_Internal.CallGWinSubInternal("GetColorFromString", CStr(Color)), System.Windows.Media.Color)
    End Function

    Public Function GetRandomColor() As Primitive
        Return GraphicsWindow.GetRandomColor()
    End Function

    Public Function GetColorFromRGB(ByVal R As Primitive, ByVal G As Primitive, ByVal B As Primitive) As Primitive
        Return GraphicsWindow.GetColorFromRGB(R, G, B)
    End Function

    Public Function GetColorFromRGBA(ByVal R As Primitive, ByVal G As Primitive, ByVal B As Primitive, ByVal AlphaOpacity As Primitive) As Primitive
        ' Values wrap modulo 256, so 300 becomes 44 and -1 becomes 255.
        Dim _r As Byte = CByte((CInt(Val(R.ToString)) Mod 256 + 256) Mod 256)
        Dim _g As Byte = CByte((CInt(Val(G.ToString)) Mod 256 + 256) Mod 256)
        Dim _b As Byte = CByte((CInt(Val(B.ToString)) Mod 256 + 256) Mod 256)
        Dim _a As Byte = CByte((CInt(Val(AlphaOpacity.ToString)) Mod 256 + 256) Mod 256)
        ' Builds "#" followed by A, R, G and then B, each as two hex digits, the order in which
        ' colour strings are read. For example, 255, 0, 128, 64 gives "#40FF0080".
        Return "#" & Hex(_a).PadLeft(2, "0"c) & Hex(_r).PadLeft(2, "0"c) & Hex(_g).PadLeft(2, "0"c) & Hex(_b).PadLeft(2, "0"c)
    End Function

    ''' <summary>
    ''' Each channel getter parses the colour string and returns that byte as an integer from 0 to
    ''' 255.
    ''' </summary>
    Public Function GetRedOfColor(ByVal Color As Primitive) As Primitive
        Return CInt(GetColor(Color).R)
    End Function

    Public Function GetBlueOfColor(ByVal Color As Primitive) As Primitive
        Return CInt(GetColor(Color).B)
    End Function

    Public Function GetGreenOfColor(ByVal Color As Primitive) As Primitive
        Return CInt(GetColor(Color).G)
    End Function

    Public Function GetAlphaOfColor(ByVal Color As Primitive) As Primitive
        Return CInt(GetColor(Color).A)
    End Function

    ''' <summary>
    ''' Subtracts each channel from 255 and does not pass alpha on; for example "#FF0080" (255, 0,
    ''' 128) becomes 0, 255, 127.
    ''' </summary>
    Public Function Invert(ByVal Color As Primitive) As Primitive
        Dim C = GetColor(Color)
        Return GetColorFromRGB(255 - C.R, 255 - C.G, 255 - C.B)
    End Function

    ''' <summary>
    ''' Scales (channel + 1) by Coeff and caps at 255: above 1 lightens, below 1 darkens. With R =
    ''' 99 and Coeff 2, R becomes 200; with R = 199 it would be 400, so it is capped at 255. The +1
    ''' lets a zero channel still grow. Any exception falls through the empty Catch and returns the
    ''' default Primitive.
    ''' </summary>
    Public Function MakeLighterOrDarker(ByVal Color As Primitive, ByVal Coeff As Primitive) As Primitive
        Try
            Dim R As Primitive, G As Primitive, B As Primitive
            Dim C = GetColor(Color)
            R = Microsoft.SmallBasic.Library.Math.Min(Coeff * New Primitive(C.R + 1), 255)
            G = Microsoft.SmallBasic.Library.Math.Min(Coeff * New Primitive(C.G + 1), 255)
            B = Microsoft.SmallBasic.Library.Math.Min(Coeff * New Primitive(C.B + 1), 255)
            Return GetColorFromRGB(R, G, B)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Loads the image named by ImageSrc, converts it to a GDI+ Bitmap and returns a handle that
    ''' the Draw, Fill, Generate and Save members accept.
    ''' </summary>
    Public Function CreateGraphics(ByVal ImageSrc As Primitive) As Primitive '  Bitmap
        Try
            Dim src As BitmapSource
            Dim bmp As Bitmap
            src = Shapes_Internal.GetBitmapSource(ImageSrc)
            bmp = Shapes_Internal.GetLegacyImageFromBitmapSource(src)
            Return Interop.CreateHandleFor(bmp)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Sizes go through Val, so non-numeric text becomes 0; GDI+ rejects a zero-sized bitmap, and
    ''' the Catch then returns the default Primitive. The 32-bit ARGB format lets the bitmap hold
    ''' transparency.
    ''' </summary>
    Public Function CreateEmpyGraphics(ByVal Width As Primitive, ByVal Height As Primitive) As Primitive
        Try
            Dim bmp As Bitmap
            bmp = New Bitmap(CInt(Val(CStr(Width))), CInt(Val(CStr(Height))), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Return Interop.CreateHandleFor(bmp)
        Catch
        End Try
    End Function

    Public Function CreateGraphicsFromUI() As Primitive
        Try
            ' WPF visuals must be rendered on the thread that owns them, so the capture is passed
            ' as a delegate to the window's InvokeWithReturn routine, whose return value is handed
            ' back.
            Return Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(AddressOf CreateGraphicsFromUIInternal))
        Catch
        End Try
    End Function

    Private Function CreateGraphicsFromUIInternal() As Primitive
        Try
            ' The target has the window's current width and height at 96 DPI, giving one pixel per
            ' device-independent unit.
            Dim RTB As New RenderTargetBitmap(CInt(GraphicsWindow.Width), CInt(GraphicsWindow.Height), 96, 96, System.Windows.Media.PixelFormats.[Default])

            ' Only the window's main canvas is rendered into the snapshot.
            Dim C = Shapes_Internal.GetGWinInternal("_mainCanvas")
            RTB.Render(CType(C, System.Windows.Media.Visual))

            Dim bmp = Shapes_Internal.GetLegacyImageFromBitmapSource(RTB)
            Return Interop.CreateHandleFor(bmp)
        Catch
        End Try
    End Function

    Public Function CreateGraphicsFromControl(ByVal Ctr As Primitive) As Primitive
        Try
            ' The lambda captures Ctr so the control name reaches the delegated call.
            Return Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function() CreateGraphicsFromControlInternal(Ctr)))
        Catch
        End Try
    End Function
    Private Function CreateGraphicsFromControlInternal(ByVal Ctr As Primitive) As Primitive
        Try
            Dim fe = Shapes_Internal.GetShape(Ctr)
            Dim src As BitmapSource
            ' A WebBrowser hosts native content that RenderTargetBitmap cannot draw, so it goes
            ' through Drawings_Internal.Capture. Other elements are rendered directly, sized by
            ' their Width and Height properties.
            If fe.[GetType]().FullName = GetType(System.Windows.Controls.WebBrowser).FullName Then
                src = Drawings_Internal.Capture(fe)
            Else
                Dim RTB As New RenderTargetBitmap(CInt(fe.Width), CInt(fe.Height), 96, 96, System.Windows.Media.PixelFormats.[Default])
                RTB.Render(fe)
                src = RTB
            End If
            Dim bmp = Shapes_Internal.GetLegacyImageFromBitmapSource(src)
            Return Interop.CreateHandleFor(bmp)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' High-quality antialiasing and bicubic interpolation, applied to every Graphics opened on a
    ''' handle, including the crop in GeneratePartialImage.
    ''' </summary>
    Public Sub OptGraph(ByVal G As Graphics)
        G.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        G.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        G.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        G.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
    End Sub

    Public Sub DrawLine(ByVal GraphicsObject As Primitive, ByVal LineColor As Primitive, ByVal Width As Primitive, ByVal x0 As Primitive, ByVal y0 As Primitive, ByVal x1 As Primitive, ByVal y1 As Primitive)
        ' On Error Resume Next makes a bad handle, colour or number skip ahead instead of raising,
        ' so the Small Basic program keeps running.
        On Error Resume Next
        Dim G As Graphics, C As System.Drawing.Color
        ' Graphics.FromImage draws straight into the bitmap behind the handle, so every call adds
        ' to the same image.
        G = Graphics.FromImage(Interop.ValueOf(GraphicsObject))
        OptGraph(G)
        C = GetDrawingColor(LineColor)
        ' Pen width is rounded to a whole number with banker's rounding: "2.6" gives 3 and "2.5"
        ' gives 2.
        Dim P As New Pen(C, CSng(System.Math.Round(Val(CStr(Width)))))
        G.DrawLine(P, CInt(x0), CInt(y0), CInt(x1), CInt(y1))
        P.Dispose() : G.Dispose()
    End Sub

    Public Sub DrawRectangle(ByVal GraphicsObject As Primitive, ByVal LineColor As Primitive, ByVal Width As Primitive, ByVal x0 As Primitive, ByVal y0 As Primitive, ByVal RectWidth As Primitive, ByVal RectHeight As Primitive)
        On Error Resume Next
        Dim G As Graphics, C As System.Drawing.Color
        G = Graphics.FromImage(Interop.ValueOf(GraphicsObject))
        OptGraph(G)
        C = GetDrawingColor(LineColor)
        Dim P As New Pen(C, CSng(System.Math.Round(Val(CStr(Width)))))
        G.DrawRectangle(P, CInt(x0), CInt(y0), CInt(RectWidth), CInt(RectHeight))
        P.Dispose() : G.Dispose()
    End Sub

    Public Sub DrawEllipse(ByVal GraphicsObject As Primitive, ByVal LineColor As Primitive, ByVal Width As Primitive, ByVal x0 As Primitive, ByVal y0 As Primitive, ByVal EllWidth As Primitive, ByVal EllHeight As Primitive)
        On Error Resume Next
        Dim G As Graphics, C As System.Drawing.Color
        G = Graphics.FromImage(Interop.ValueOf(GraphicsObject))
        OptGraph(G)
        C = GetDrawingColor(LineColor)
        Dim P As New Pen(C, CSng(System.Math.Round(Val(CStr(Width)))))
        G.DrawEllipse(P, CInt(x0), CInt(y0), CInt(EllWidth), CInt(EllHeight))
        P.Dispose() : G.Dispose()
    End Sub

    ''' <summary>
    ''' The fill variants take no width; LineColor is used as the brush colour.
    ''' </summary>
    Public Sub FillRectangle(ByVal GraphicsObject As Primitive, ByVal LineColor As Primitive, ByVal x0 As Primitive, ByVal y0 As Primitive, ByVal RectWidth As Primitive, ByVal RectHeight As Primitive)
        On Error Resume Next
        Dim G As Graphics, C As System.Drawing.Color
        G = Graphics.FromImage(Interop.ValueOf(GraphicsObject))
        OptGraph(G)
        C = GetDrawingColor(LineColor)
        Dim SB As New SolidBrush(C)
        G.FillRectangle(SB, CInt(x0), CInt(y0), CInt(RectWidth), CInt(RectHeight))
        SB.Dispose() : G.Dispose()
    End Sub

    Public Sub FillEllipse(ByVal GraphicsObject As Primitive, ByVal LineColor As Primitive, ByVal x0 As Primitive, ByVal y0 As Primitive, ByVal EllWidth As Primitive, ByVal EllHeight As Primitive)
        On Error Resume Next
        Dim G As Graphics, C As System.Drawing.Color
        G = Graphics.FromImage(Interop.ValueOf(GraphicsObject))
        OptGraph(G)
        C = GetDrawingColor(LineColor)
        Dim SB As New SolidBrush(C)
        G.FillEllipse(SB, CInt(x0), CInt(y0), CInt(EllWidth), CInt(EllHeight))
        SB.Dispose() : G.Dispose()
    End Sub

    ''' <summary>
    ''' Points come from Interop.GetPtsFromPrimitve, and GDI+ draws a cardinal spline through them
    ''' in order.
    ''' </summary>
    Public Sub DrawCurve(ByVal GraphicsObject As Primitive, ByVal LineColor As Primitive, ByVal Width As Primitive, ByVal PointsArray As Primitive)
        On Error Resume Next
        Dim G As Graphics, C As System.Drawing.Color, W As Double
        Dim pts As List(Of PointF)
        G = Graphics.FromImage(Interop.ValueOf(GraphicsObject))
        OptGraph(G)
        C = GetDrawingColor(LineColor)
        W = System.Math.Round(Val(CStr(Width)))
        pts = Interop.GetPtsFromPrimitve(PointsArray)
        Dim P As New Pen(C, CSng(W))
        G.DrawCurve(P, pts.ToArray())
        P.Dispose() : G.Dispose()
    End Sub

    ''' <summary>
    ''' Same as DrawCurve, except that the spline is closed back from the last point to the first.
    ''' </summary>
    Public Sub DrawClosedCurve(ByVal GraphicsObject As Primitive, ByVal LineColor As Primitive, ByVal Width As Primitive, ByVal PointsArray As Primitive)
        On Error Resume Next
        Dim G As Graphics, C As System.Drawing.Color, W As Double
        Dim pts As List(Of PointF)
        G = Graphics.FromImage(Interop.ValueOf(GraphicsObject))
        OptGraph(G)
        C = GetDrawingColor(LineColor)
        W = System.Math.Round(Val(CStr(Width)))
        pts = Interop.GetPtsFromPrimitve(PointsArray)
        Dim P As New Pen(C, CSng(W))
        G.DrawClosedCurve(P, pts.ToArray())
        P.Dispose() : G.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the area enclosed by the closed spline through the points.
    ''' </summary>
    Public Sub FillClosedCurve(ByVal GraphicsObject As Primitive, ByVal LineColor As Primitive, ByVal PointsArray As Primitive)
        On Error Resume Next
        Dim G As Graphics, C As System.Drawing.Color, pts As List(Of PointF)
        G = Graphics.FromImage(Interop.ValueOf(GraphicsObject))
        OptGraph(G)
        C = GetDrawingColor(LineColor)
        pts = Interop.GetPtsFromPrimitve(PointsArray)
        Dim SB As New SolidBrush(C)
        G.FillClosedCurve(SB, pts.ToArray())
        SB.Dispose() : G.Dispose()
    End Sub

    ''' <summary>
    ''' Converts the handle's bitmap to a WPF image and stores it under the lowest free name
    ''' "GImage" plus a number. The name is returned so other image calls can refer to it.
    ''' </summary>
    Public Function GenerateImage(ByVal GraphicsObject As Primitive) As Primitive
        Try
            Dim BSRC As BitmapSource
            BSRC = Shapes_Internal.GetBitmapSourceFromLegacyImage(Interop.ValueOf(GraphicsObject))
            Dim count As Integer
            ' Searches from 1 upward, so released numbers are reused; with GImage1 and GImage3
            ' present, the next name is GImage2.
            For count = 1 To Integer.MaxValue
                If Not Clipboard.savedImages.ContainsKey("GImage" & count) Then
                    Exit For
                End If
            Next
            Clipboard.savedImages.Add("GImage" & count, Shapes_Internal.GetBitmapImageFromBitmapSource(BSRC))
            Return ("GImage" & count)
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Crops by drawing the source onto a new bitmap of the requested size, shifted by minus StartX
    ''' and minus StartY. For example, start 50, 20 and size 100×80 copies the source region x
    ''' 50–149, y 20–99. Any area past the source's edges stays transparent.
    ''' </summary>
    Public Function GeneratePartialImage(ByVal GraphicsObject As Primitive, ByVal StartX As Primitive, ByVal StartY As Primitive, ByVal ImgWidth As Primitive, ByVal ImgHeight As Primitive) As Primitive
        Try
            Dim BSRC As BitmapSource
            Dim bmp As Bitmap, G As Graphics
            Dim bm As System.Drawing.Image
            bm = Interop.ValueOf(GraphicsObject)
            bmp = New Bitmap(CInt(Val(CStr(ImgWidth))), CInt(Val(CStr(ImgHeight))), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            G = Graphics.FromImage(bmp)
            OptGraph(G)
            ' The offset is negated so that source point (StartX, StartY) lands at the new
            ' bitmap's origin.
            G.DrawImageUnscaled(bm, CInt(-StartX), CInt(-StartY))
            G.Dispose()
            BSRC = Shapes_Internal.GetBitmapSourceFromLegacyImage(bmp)
            ' Only the temporary crop bitmap is disposed; the source handle stays usable.
            bmp.Dispose()
            Dim count As Integer
            For count = 1 To Integer.MaxValue
                If Not Clipboard.savedImages.ContainsKey("GImage" & count) Then
                    Exit For
                End If
            Next
            Clipboard.savedImages.Add("GImage" & count, Shapes_Internal.GetBitmapImageFromBitmapSource(BSRC))
            Return ("GImage" & count)
        Catch
        End Try
    End Function

    Public Sub SaveGraphicsToFile(ByVal GraphicsObject As Primitive, ByVal FileName As Primitive)
        Try
            Dim IM As System.Drawing.Image = Interop.ValueOf(GraphicsObject)
            Dim fn = New FileInfo(CStr(FileName))
            ' The format comes from the upper-cased extension without its dot. Any other
            ' extension, or none, is saved as PNG under the given name, so "pic.tif" gets PNG
            ' data.
            Select Case (fn.Extension.ToUpper.TrimStart("."c))
                Case "PNG"
                    IM.Save(CStr(FileName), ImageFormat.Png)
                Case "JPG"
                    IM.Save(CStr(FileName), ImageFormat.Jpeg)
                Case "JPEG"
                    IM.Save(CStr(FileName), ImageFormat.Jpeg)
                Case "BMP"
                    IM.Save(CStr(FileName), ImageFormat.Bmp)
                Case "GIF"
                    IM.Save(CStr(FileName), ImageFormat.Gif)
                Case Else
                    IM.Save(CStr(FileName), ImageFormat.Png)
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Drops the interop handle; later draws on it fail silently under On Error Resume Next.
    ''' </summary>
    Public Sub ReleaseGraphics(ByVal GraphicsObject As Primitive)
        On Error Resume Next
        Interop.ReleaseObject(GraphicsObject)
    End Sub

    ''' <summary>
    ''' Removing the name frees its number for reuse by the Generate functions.
    ''' </summary>
    Public Sub ReleaseImageFromImageList(ByVal ImageName As Primitive)
        On Error Resume Next
        Clipboard.savedImages.Remove(CStr(ImageName))
    End Sub

End Module
