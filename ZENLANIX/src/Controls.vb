' Provides a Small Basic library module that creates WPF shapes and controls on the graphics
' window and reads or changes their text, check state, size, position, colours, opacity, zoom and
' event handlers. Each element gets a generated string name when it is created. AddShape registers
' the element under that name, and later members find it by name, either through the window's
' _objectsMap dictionary or through Shapes_Internal.GetShape. Work that touches WPF objects is
' wrapped in a delegate and passed to the window's InvokeWithReturn routine, while the private
' ...Internal functions do the actual work. Position, animation, rotation and removal are
' delegated to the Small Basic Shapes library, and most public members turn errors into fallback
' values such as "", "False", "0" or Nothing.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports Microsoft.SmallBasic.Library

<SmallBasicType>
Public Module Controls
    ''' <summary>
    ''' Holds the element last passed to SetLastEventSource. LastEventSource reads its Name, so
    ''' while this is still Nothing that property returns "".
    ''' </summary>
    Dim _Src As FrameworkElement

    ''' <summary>
    ''' A module's shared constructor runs once, before the first member is used. Checking
    ''' "_windowCreated" and calling CreateWindow here means every later call finds the window and
    ''' its canvas state (pen, fill brush, fonts, object map) already in place.
    ''' </summary>
    Sub New()
        If Not Shapes_Internal.GetGWinInternal("_windowCreated") Then Shapes_Internal.CallGWinSubInternal("CreateWindow", New Object() {})
    End Sub

    ''' <summary>
    ''' Public entry point that runs AddRectangleInternal through InvokeWithReturn and passes back
    ''' its result. If the call itself throws, the exception text is shown in a message box and the
    ''' function ends without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function AddRectangle(Width As Primitive, Height As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddRectangleInternal(Width, Height)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Builds a rectangle from the window's current pen and fill brush, registers it under a
    ''' freshly generated name, and returns that name. The name is the handle a Small Basic program
    ''' uses with every other member of this module.
    ''' </summary>
    Private Function AddRectangleInternal(Width As Primitive, Height As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"Rectangle"})
            Dim _pen As System.Windows.Media.Pen = CType(Shapes_Internal.GetGWinInternal("_pen"), System.Windows.Media.Pen)
            Dim rect As New System.Windows.Shapes.Rectangle
            rect.Name = name
            ' Width and Height arrive as Primitive and are converted to Double on assignment, so a
            ' non-numeric value throws and lands in the Catch below.
            rect.Width = Width
            rect.Height = Height
            rect.Fill = Shapes_Internal.GetGWinInternal("_fillBrush")
            ' A WPF Shape has no Pen property, so the pen is split into its brush for Stroke and
            ' its thickness for StrokeThickness.
            rect.Stroke = _pen.Brush
            rect.StrokeThickness = _pen.Thickness
            Shapes_Internal.AddShape(name, rect)
            Return name
        Catch ex As Exception
            System.Windows.MessageBox.Show(ex.ToString())
            ' On failure the caller receives "" after the message box, never a half-registered
            ' shape name.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Same wrapper pattern as AddRectangle, except that an exception from the call is swallowed
    ''' without a message and the function returns Nothing.
    ''' </summary>
    Public Function AddEllipse(Width As Primitive, Height As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddEllipseInternal(Width, Height)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Mirrors AddRectangleInternal with an Ellipse and the base name "Ellipse". Its Catch is
    ''' empty, so a failure here also returns Nothing.
    ''' </summary>
    Private Function AddEllipseInternal(Width As Primitive, Height As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"Ellipse"})
            Dim _pen As System.Windows.Media.Pen = CType(Shapes_Internal.GetGWinInternal("_pen"), System.Windows.Media.Pen)
            Dim rect As New Ellipse
            rect.Name = name
            rect.Width = Width
            rect.Height = Height
            rect.Fill = Shapes_Internal.GetGWinInternal("_fillBrush")
            rect.Stroke = _pen.Brush
            rect.StrokeThickness = _pen.Thickness
            Shapes_Internal.AddShape(name, rect)
            Return name
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Takes the three corner points as coordinates in the polygon's own space. Where the triangle
    ''' finally appears on the canvas depends on how AddShape and later Move calls place the
    ''' element.
    ''' </summary>
    Public Function AddTriangle(X1 As Primitive, Y1 As Primitive, X2 As Primitive, Y2 As Primitive, X3 As Primitive, Y3 As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddTriangleInternal(X1, Y1, X2, Y2, X3, Y3)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Converts each coordinate with CDbl into a three-point PointCollection. For example, (0,0),
    ''' (50,100) and (100,0) give a triangle 100 wide and 100 tall, pointing down inside the
    ''' element's own coordinate space.
    ''' </summary>
    Private Function AddTriangleInternal(X1 As Primitive, Y1 As Primitive, X2 As Primitive, Y2 As Primitive, X3 As Primitive, Y3 As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"Triangle"})
            Dim _pen As System.Windows.Media.Pen = CType(Shapes_Internal.GetGWinInternal("_pen"), System.Windows.Media.Pen)
            Dim poly As New Polygon
            poly.Name = name
            poly.Points = New PointCollection(New System.Windows.Point() {New System.Windows.Point(CDbl(X1), CDbl(Y1)), New System.Windows.Point(CDbl(X2), CDbl(Y2)), New System.Windows.Point(CDbl(X3), CDbl(Y3))})
            poly.Fill = Shapes_Internal.GetGWinInternal("_fillBrush")
            poly.Stroke = _pen.Brush
            poly.StrokeThickness = _pen.Thickness
            Shapes_Internal.AddShape(name, poly)
            Return name
        Catch ex As Exception
            ' A conversion or creation failure returns "" instead of a name.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other creators this wrapper has no Try block, so any exception from the invoke
    ''' reaches the Small Basic caller.
    ''' </summary>
    Public Function AddPolygon(PointsArray As Primitive) As Primitive
        Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                   Return AddPolygonInternal(PointsArray)
                                                                                                                               End Function)}), Primitive)
    End Function
    ''' <summary>
    ''' Builds a polygon whose vertices come from Interop.GetPtsFromPrimitve, kept in the order that
    ''' call yields them. If no points are returned, the result is a polygon with an empty point
    ''' list, which WPF draws as nothing.
    ''' </summary>
    Private Function AddPolygonInternal(PointsArray As Primitive) As Primitive
        Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"Polygon"})
        Dim pointsCol As PointCollection = New PointCollection()
        ' Each returned point is copied into a new System.Windows.Point using its X and Y values.
        For Each pt In Interop.GetPtsFromPrimitve(PointsArray)
            pointsCol.Add(New System.Windows.Point(pt.X, pt.Y))
        Next
        Dim _pen As System.Windows.Media.Pen = CType(Shapes_Internal.GetGWinInternal("_pen"), System.Windows.Media.Pen)
        Dim poly As New Polygon
        poly.Name = name
        poly.Points = pointsCol
        poly.Fill = Shapes_Internal.GetGWinInternal("_fillBrush")
        poly.Stroke = _pen.Brush
        poly.StrokeThickness = _pen.Thickness
        Shapes_Internal.AddShape(name, poly)
        Return name
    End Function

    ''' <summary>
    ''' Wrapper for AddImageInternal. An exception here is swallowed and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function AddImage(Src As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddImageInternal(Src)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Resolves the image in one of two ways. If src is a key in Clipboard.savedImages, the stored
    ''' bitmap is reused. Otherwise src is treated as a file path: System.Drawing loads the file, it
    ''' is re-encoded as PNG into memory, and WPF decodes the PNG. One PNG decoder therefore handles
    ''' every format System.Drawing can open.
    ''' </summary>
    Private Function AddImageInternal(src As Primitive) As Primitive
        Try
            Dim bSource As BitmapSource
            Dim tmpImage As System.Drawing.Image
            If (Clipboard.savedImages.ContainsKey(src)) Then
                bSource = CType(Clipboard.savedImages(src), BitmapSource)
            Else


                tmpImage = System.Drawing.Bitmap.FromFile(src)
                Dim memStream = New System.IO.MemoryStream
                tmpImage.Save(memStream, System.Drawing.Imaging.ImageFormat.Png)
                ' Copied into memory, so the file is released at once.
                tmpImage.Dispose()

                ' Save leaves the stream positioned at its end. Rewinding to 0 is required,
                ' otherwise the decoder would start reading at the end and find no image data.
                memStream.Position = 0

                ' The memory stream is not closed after decoding. With BitmapCacheOption.Default
                ' the frame may still read pixels from it later.
                Dim pngDecoder = New PngBitmapDecoder(memStream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
                ' Only the first frame is used, so a multi-frame source shows a single still
                ' image.
                bSource = pngDecoder.Frames(0)
            End If

            ' The name is requested only after the bitmap has loaded. A missing or unreadable file
            ' therefore exits through the Catch before any name is generated or any element is
            ' added.
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"Image"})
            Dim image As New System.Windows.Controls.Image
            image.Name = name
            image.Source = bSource
            Shapes_Internal.AddShape(name, image)
            Return name
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Wrapper for AddButtonInternal. An exception is swallowed and Nothing is returned.
    ''' </summary>
    Public Function AddButton(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddButtonInternal(Width, Height, Text)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Creates a button with the given size and the text as its content. No font or colour state
    ''' from the window is applied, unlike in AddLabelInternal.
    ''' </summary>
    Private Function AddButtonInternal(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"Button"})

            Dim button As New System.Windows.Controls.Button()
            button.Name = name
            button.Height = Height
            button.Width = Width
            ' Text.ToString() makes the content a plain string, so numbers are shown exactly as
            ' the Primitive formats them.
            button.Content = Text.ToString()
            Shapes_Internal.AddShape(name, button)
            Return name
        Catch ex As Exception

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wrapper for AddCheckBoxInternal. An exception is swallowed and Nothing is returned.
    ''' </summary>
    Public Function AddCheckBox(Text As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddCheckBoxInternal(Text)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Creates a check box with only a caption. No width or height is set, so WPF sizes it to fit
    ''' its content.
    ''' </summary>
    Private Function AddCheckBoxInternal(Text As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"CheckBox"})
            Dim button As New System.Windows.Controls.CheckBox()
            button.Name = name
            button.Content = Text.ToString()
            Shapes_Internal.AddShape(name, button)
            Return name
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for AddTextBoxInternal. An exception is swallowed and Nothing is returned.
    ''' </summary>
    Public Function AddTextBox(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddTextBoxInternal(Width, Height, Text)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Creates a single-line text box of the given size, pre-filled with Text. GetText and SetText
    ''' later read and write its Text property.
    ''' </summary>
    Private Function AddTextBoxInternal(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"TextBox"})
            Dim textb As New System.Windows.Controls.TextBox()
            textb.Name = name
            textb.Height = Height
            textb.Width = Width
            textb.Text = Text.ToString()
            Shapes_Internal.AddShape(name, textb)
            Return name
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for AddMultilineTextBoxInternal. An exception is swallowed and Nothing is returned.
    ''' </summary>
    Public Function AddMultilineTextBox(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddMultilineTextBoxInternal(Width, Height, Text)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Uses the same base name "TextBox" as AddTextBoxInternal, so generated names do not show
    ''' which kind of text box was created.
    ''' </summary>
    Private Function AddMultilineTextBoxInternal(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"TextBox"})
            Dim textb As New System.Windows.Controls.TextBox()
            textb.Name = name
            textb.Height = Height
            textb.Width = Width
            textb.Text = Text.ToString()
            ' AcceptsReturn lets Enter insert a line break instead of being ignored. Wrap folds
            ' long lines at the box width, and the vertical scroll bar is always shown, even when
            ' the text fits.
            textb.AcceptsReturn = True
            textb.TextWrapping = Windows.TextWrapping.Wrap
            textb.VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Visible
            Shapes_Internal.AddShape(name, textb)
            Return name
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for AddProgressBarInternal. The Percentage argument reaches the internal function's
    ''' parameter named Text.
    ''' </summary>
    Public Function AddProgressBar(Width As Primitive, Height As Primitive, Percentage As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddProgressBarInternal(Width, Height, Percentage)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Creates a progress bar with a fixed range of 0 to 100, so the passed value reads directly as
    ''' a percentage.
    ''' </summary>
    Private Function AddProgressBarInternal(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"ProgressBar"})
            Dim progress As New System.Windows.Controls.ProgressBar()
            progress.Name = name
            progress.Height = Height
            progress.Width = Width
            progress.Minimum = 0
            progress.Maximum = 100
            ' Val reads the leading number of the text. For example, "45%" gives 45 and "abc"
            ' gives 0. The bar's range base keeps Value within 0 to 100, so 150 ends up as 100.
            progress.Value = Val(Text.ToString())
            Shapes_Internal.AddShape(name, progress)
            Return name
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wrapper for AddWebBrowserInternal. An exception is swallowed and Nothing is returned.
    ''' </summary>
    Public Function AddWebBrowser(Width As Primitive, Height As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddWebBrowserInternal(Width, Height)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Creates an empty web browser of the given size. Pages are loaded later through SetText or
    ''' SetUrlOfWebBrowser.
    ''' </summary>
    Private Function AddWebBrowserInternal(Width As Primitive, Height As Primitive) As Primitive
        Try
            Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"WebBrowserControl"})
            Dim browser As New System.Windows.Controls.WebBrowser()
            browser.Name = name
            browser.Height = Height
            browser.Width = Width
            Shapes_Internal.AddShape(name, browser)
            Return name
        Catch ex As Exception

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Wrapper for AddLabelInternal. An exception is swallowed and Nothing is returned.
    ''' </summary>
    Public Function AddLabel(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return AddLabelInternal(Width, Height, Text)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

        End Try
    End Function
    Private Function AddLabelInternal(Width As Primitive, Height As Primitive, Text As Primitive) As Primitive
        ' With On Error Resume Next, a failing step is skipped and the following lines still run.
        ' For example, if a font value cannot be converted, the label keeps that property's
        ' default and is still registered and returned.
        On Error Resume Next
        Dim name As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", New Object() {"Label"})

        Dim txt As System.Windows.Controls.Label = New System.Windows.Controls.Label()
        txt.Name = name
        txt.Height = Height
        txt.Width = Width
        txt.Content = Text.ToString()
        With txt
            ' The font family, style, weight and size come from the window's current font state at
            ' creation time, so a label matches text drawn with the same settings.
            .FontFamily = CType(Shapes_Internal.GetGWinInternal("_fontFamily"), System.Windows.Media.FontFamily)
            .FontStyle = CType(Shapes_Internal.GetGWinInternal("_fontStyle"), System.Windows.FontStyle)
            .FontWeight = CType(Shapes_Internal.GetGWinInternal("_fontWeight"), System.Windows.FontWeight)
            .FontStretch = System.Windows.FontStretches.Normal
            .FontSize = CDbl(Shapes_Internal.GetGWinInternal("_fontSize"))
            ' The text colour is taken from the window's fill brush, not from the pen, so a
            ' label's text follows the same colour used to fill shapes.
            .Foreground = Shapes_Internal.GetGWinInternal("_fillBrush")
        End With
        Shapes_Internal.AddShape(name, txt)
        Return name
    End Function
    ''' <summary>
    ''' Builds a RoutedEventHandler from the named Small Basic sub before looking up the element,
    ''' then attaches it inside InvokeWithReturn. The result is the string "True" or "False". An
    ''' unknown element name, or any exception while building the delegate, gives "False".
    ''' </summary>
    Public Function RegisterEvent(Shape As Primitive, EventName As Primitive, SubName As Primitive) As Primitive
        Try
            Dim hndlr As RoutedEventHandler = CType(Interop.ConvertDelegate(SmallBasic.CreateDelegateForSub(SubName), "System.Windows.RoutedEventHandler"), RoutedEventHandler)
            Dim sh As FrameworkElement = Nothing

            If CType(Shapes_Internal.GetGWinInternal("_objectsMap"), Dictionary(Of String, UIElement)).TryGetValue(Shape, sh) Then
                Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                           Return RegisterEventInternal(sh, EventName.ToString(), hndlr)
                                                                                                                                       End Function)}), Primitive)
            End If
            Return "False"
        Catch ex As Exception
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Finds the routed event by name through reflection. It first looks for a public static field
    ''' on UIElement, where the mouse and key events live, ignoring case. If none is found, it walks
    ''' from the element's own type up through its base types. For example, "ClickEvent" on a Button
    ''' is not on UIElement but is found on the Button type's hierarchy in the first loop pass.
    ''' </summary>
    Private Function RegisterEventInternal(Shape As FrameworkElement, EventName As String, Handler As Windows.RoutedEventHandler) As Primitive
        Try
            Dim t As Type = Shape.GetType()
            Dim field As FieldInfo = GetType(UIElement).GetField(EventName, BindingFlags.[Static] Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.FlattenHierarchy)
            If field Is Nothing Then
                Do
                    field = t.GetField(EventName, BindingFlags.[Static] Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.FlattenHierarchy)
                    t = t.BaseType
                Loop While Not (field IsNot Nothing OrElse t Is Nothing)
            End If
            ' Passing True for handledEventsToo makes the handler run even after the control has
            ' marked the event handled. A Button, for instance, handles its own mouse-down input,
            ' so without this flag MouseDownEvent would not reach the sub. A field that holds
            ' something other than a RoutedEvent makes the CType throw, which also gives "False".
            Shape.AddHandler(CType(field.GetValue(Nothing), RoutedEvent), Handler, True)
            Return "True"
        Catch ex As Exception
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Returns "" for a name not in the object map. Otherwise the element is read inside
    ''' InvokeWithReturn.
    ''' </summary>
    Public Function GetText(Shape As Primitive) As Primitive
        Try
            Dim Shp As Object = Nothing
            If CType(Shapes_Internal.GetGWinInternal("_objectsMap"), Dictionary(Of String, UIElement)).TryGetValue(Shape, Shp) Then
                Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                           Return GetTextInternal(Shp)
                                                                                                                                       End Function)}), Primitive)
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Uses late binding on Object to cover several control types. A web browser reports its
    ''' current Source, and a progress bar reports its Value. Anything else tries a Text property
    ''' (text boxes). If that member is missing, the exception branch tries Content (buttons, check
    ''' boxes, labels). An element with neither member, such as a Rectangle, yields "".
    ''' </summary>
    Private Function GetTextInternal(T As Object) As Primitive
        Try
            If T.[GetType]().FullName Is GetType(System.Windows.Controls.WebBrowser).FullName Then
                Return CType(T, System.Windows.Controls.WebBrowser).Source.ToString()
            ElseIf T.[GetType]().FullName = GetType(System.Windows.Controls.ProgressBar).FullName Then
                Return CType(T, System.Windows.Controls.ProgressBar).Value
            End If
            Return T.Text.ToString()
        Catch ex As Exception
            Try
                Return T.Content.ToString()
            Catch ex2 As Exception
                Return ""
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Does nothing for an unknown name. Any exception, including one from inside the invoke, is
    ''' swallowed.
    ''' </summary>
    Public Sub SetText(Shape As Primitive, NewText As Primitive)
        Try
            Dim Shp As Object = Nothing
            If CType(Shapes_Internal.GetGWinInternal("_objectsMap"), Dictionary(Of String, UIElement)).TryGetValue(Shape, Shp) Then
                Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                              Return SetTextInternal(Shp, NewText)
                                                                                                                          End Function)})

            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Web browsers navigate to the text, which must parse as an absolute Uri or the constructor
    ''' throws. Progress bars take Val of the text. Other elements get Text, and if that fails,
    ''' Content. If both assignments throw, the element is left unchanged.
    ''' </summary>
    Private Function SetTextInternal(T As Object, Text As String) As Primitive
        Try
            If T.[GetType]().FullName = GetType(System.Windows.Controls.WebBrowser).FullName Then
                CType(T, System.Windows.Controls.WebBrowser).Navigate(New Uri(Text))
            ElseIf T.[GetType]().FullName = GetType(System.Windows.Controls.ProgressBar).FullName Then
                CType(T, System.Windows.Controls.ProgressBar).Value = Val(Text)
            Else
                T.Text = Text
            End If
        Catch ex As Exception
            Try
                T.Content = Text
            Catch ex2 As Exception
            End Try
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Treats the three words GoBack, GoForward and GoHome as commands, matched with exact case.
    ''' GoHome sets Source to a fixed home address. Any other string is treated as an address.
    ''' </summary>
    Public Sub SetUrlOfWebBrowser(WebBrowserCtrl As Primitive, URL As Primitive)

        Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
        Select Case URL.ToString()
            Case "GoBack"
                CType(Shapes_Internal.GetShape(WebBrowserCtrl), System.Windows.Controls.WebBrowser).GoBack()
            Case "GoForward"
                CType(Shapes_Internal.GetShape(WebBrowserCtrl), System.Windows.Controls.WebBrowser).GoForward()
            Case "GoHome"
                CType(Shapes_Internal.GetShape(WebBrowserCtrl), System.Windows.Controls.WebBrowser).Source = New Uri("http://www.smallbasic.com")
            Case Else

                Dim _url As String = URL.ToString()

                If _url.StartsWith("http://") OrElse _url.StartsWith("about:") OrElse _url.StartsWith("https://") OrElse _url.StartsWith("ftp://") Then
                    ' SetText does its own lookup and its own InvokeWithReturn, so navigation
                    ' passes through the same path as a direct SetText call.
                    SetText(WebBrowserCtrl, URL)
                Else
                    SetText(WebBrowserCtrl, "http://" + URL.ToString())
                End If
        End Select
                                                                                                                      Return Nothing
                                                                                                                  End Function)})
    End Sub
    ''' <summary>
    ''' Relies on GetTextInternal returning a web browser's Source, so this gives the current
    ''' address.
    ''' </summary>
    Public Function GetUrlOfWebBrowser(WebBrowserCtrl As Primitive) As Primitive
        Return GetText(WebBrowserCtrl)
    End Function
    ''' <summary>
    ''' Returns "" for an unknown name. Otherwise the check state is read inside InvokeWithReturn.
    ''' </summary>
    Public Function GetChecked(Shape As Primitive) As Primitive
        Try
            Dim Shp As Object = Nothing
            If CType(Shapes_Internal.GetGWinInternal("_objectsMap"), Dictionary(Of String, UIElement)).TryGetValue(Shape, Shp) Then
                Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                           Return GetCheckedInternal(Shp)
                                                                                                                                       End Function)}), Primitive)
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' IsChecked is a nullable Boolean, so ToString gives "True", "False", or "" for the
    ''' undetermined third state. An element without IsChecked throws here and gets "False".
    ''' </summary>
    Private Function GetCheckedInternal(T As Object) As Primitive
        Try
            Return T.IsChecked.ToString()
        Catch ex As Exception
            Return "False"
        End Try
    End Function
    ''' <summary>
    ''' Does nothing for an unknown name, and any exception is swallowed.
    ''' </summary>
    Public Sub SetChecked(Shape As Primitive, Value As Primitive)
        Try
            Dim Shp As Object = Nothing
            If CType(Shapes_Internal.GetGWinInternal("_objectsMap"), Dictionary(Of String, UIElement)).TryGetValue(Shape, Shp) Then
                Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                              Return SetCheckedInternal(Shp, Value)
                                                                                                                          End Function)})
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Value arrives as a String, and the late-bound assignment converts it to the Boolean that
    ''' IsChecked expects, so "True" and "False" work. A string that cannot be converted makes the
    ''' assignment throw, which is ignored, so the check state stays as it was.
    ''' </summary>
    Private Function SetCheckedInternal(T As Object, Text As String) As Primitive
        Try
            T.IsChecked = Text
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
#Region "Layout"

    ''' <summary>
    ''' Position is handled entirely by the Small Basic Shapes library. Errors, such as an unknown
    ''' name, are skipped.
    ''' </summary>
    Public Sub Move(Shape As Primitive, X As Primitive, Y As Primitive)
        On Error Resume Next
        Microsoft.SmallBasic.Library.Shapes.Move(Shape, X, Y)
    End Sub

    Public Sub MoveAsAnimation(Shape As Primitive, X As Primitive, Y As Primitive, Duration As Primitive)
        On Error Resume Next
        ' Passes the target position and duration straight to Shapes.Animate.
        Microsoft.SmallBasic.Library.Shapes.Animate(Shape, X, Y, Duration)
    End Sub

    Public Sub SetRotationAngle(Shape As Primitive, Angle As Primitive)
        On Error Resume Next
        ' Rotation goes through Shapes.Rotate, which also fills the rotate-transform map that
        ' GetRotationAngle reads.
        Microsoft.SmallBasic.Library.Shapes.Rotate(Shape, Angle)
    End Sub

    Public Function GetRotationAngle(Shape As Primitive) As Primitive
        Try
            ' Looks up the rotate transform the Shapes library keeps for this name and returns its
            ' angle. A shape that has never been rotated has no entry and returns 0.
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Primitive
            Dim rotate As RotateTransform = Nothing
            Shapes_Internal.GetShapesInternal("_rotateTransformMap").TryGetValue(Shape, rotate)
            If rotate IsNot Nothing Then
                Return CDbl(rotate.Angle)
            End If
            Return 0
                                                                                                                       End Function)}), Primitive)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Sub Remove(Shape As Primitive)
        On Error Resume Next
        ' Removal goes through Shapes.Remove. Errors are skipped.
        Microsoft.SmallBasic.Library.Shapes.Remove(Shape)
    End Sub

    Public Function GetLeft(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Returns the left position as the Shapes library tracks it. GetRight, SetTop, MoveBy and
        ' MoveAsAnimationBy build on this.
        Return Microsoft.SmallBasic.Library.Shapes.GetLeft(Shape)
    End Function

    ''' <summary>
    '''     Gets the Position.Y of the specified shape
    ''' </summary>
    Public Function GetTop(Shape As Primitive) As Primitive
        On Error Resume Next
        Return Microsoft.SmallBasic.Library.Shapes.GetTop(Shape)
    End Function

    ''' <summary>
    '''     Sets the Position.X of the specified shape
    ''' </summary>
    Public Sub SetLeft(Shape As Primitive, NewLeft As Primitive)
        On Error Resume Next
        ' Changes only the left edge by moving to the new left while keeping the current top. Top
        ' is read first, so an animation running at that moment can affect the value kept.
        Move(Shape, NewLeft, GetTop(Shape))
    End Sub

    ''' <summary>
    '''     Sets the Position.Y of the specified shape
    ''' </summary>
    Public Sub SetTop(Shape As Primitive, NewTop As Primitive)
        On Error Resume Next
        ' Same as SetLeft with the axes swapped: the current left is kept.
        Move(Shape, GetLeft(Shape), NewTop)
    End Sub

    Public Function GetWidth(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Reads the width inside InvokeWithReturn. With On Error Resume Next, a failure gives an
        ' empty result.
        Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                   Return GetWidthInternal(Shape)
                                                                                                                               End Function)}), Primitive)
    End Function
    Private Function GetWidthInternal(Shape As Primitive) As Primitive
        On Error Resume Next
        ' ActualWidth is the width after layout, not the requested Width. Right after creation,
        ' before a layout pass, it can still be 0, and Zoom's render transform does not change it.
        Return Shapes_Internal.GetShape(Shape).ActualWidth
    End Function
    ''' <summary>
    ''' Sets the requested Width. GetWidth reports ActualWidth, which only reflects the new value
    ''' after the next layout pass.
    ''' </summary>
    Public Sub SetWidth(Shape As Primitive, Value As Primitive)
        On Error Resume Next
        Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                      Return SetWidthInternal(Shape, Value)
                                                                                                                  End Function)})
    End Sub
    Private Function SetWidthInternal(Shape As Primitive, Value As Primitive) As Primitive
        On Error Resume Next
        ' The Primitive value converts to Double on assignment. A non-numeric value throws and is
        ' skipped.
        Shapes_Internal.GetShape(Shape).Width = Value
        Return Nothing
    End Function
    Public Function GetHeight(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Height counterpart of GetWidth, with the same inside-invoke read.
        Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                   Return GetHeightInternal(Shape)
                                                                                                                               End Function)}), Primitive)
    End Function
    Private Function GetHeightInternal(Shape As Primitive) As Primitive
        On Error Resume Next
        ' ActualHeight, like ActualWidth, is the laid-out height and ignores render transforms.
        Return Shapes_Internal.GetShape(Shape).ActualHeight
    End Function
    Public Sub SetHeight(Shape As Primitive, Value As Primitive)
        On Error Resume Next
        Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                      Return SetHeightInternal(Shape, Value)
                                                                                                                  End Function)})
    End Sub
    Private Function SetHeightInternal(Shape As Primitive, Value As Primitive) As Primitive
        On Error Resume Next
        ' Sets the requested Height. GetHeight catches up after layout.
        Shapes_Internal.GetShape(Shape).Height = Value
        Return Nothing
    End Function
    ''' <summary>Gets the right pos of the shape.</summary>
    Public Function GetRight(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Adds the tracked left position to the laid-out width. For example, left 10 and width 80
        ' give 90.
        Return GetLeft(Shape) + GetWidth(Shape)
    End Function

    ''' <summary>Gets the bottom pos of the shape.</summary>
    Public Function GetBottom(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Adds the tracked top position to the laid-out height. For example, top 20 and height 30
        ' give 50.
        Return GetTop(Shape) + GetHeight(Shape)
    End Function

    ''' <summary>Returns whether teh mouse pointer is over the specified shape or not</summary>
    ''' <returns>If the mouse pointer is over that shape. True or False</returns>
    Public Function IsMoveOver(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Checks mouse-over inside InvokeWithReturn and returns the string "True" or "False".
        Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                   Return IsMouseOverInternal(Shape)
                                                                                                                               End Function)}), Primitive)
    End Function
    Private Function IsMouseOverInternal(Shape As Primitive) As Primitive
        On Error Resume Next
        ' If GetShape fails, On Error Resume Next moves on to the next Return, so an unknown name
        ' yields "False".
        Return If(Shapes_Internal.GetShape(Shape).IsMouseOver, "True", "False")
        Return "False"
    End Function
    Public Function IsFocused(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Checks focus inside InvokeWithReturn and returns the string "True" or "False".
        Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                   Return IsFocusedInternal(Shape)
                                                                                                                               End Function)}), Primitive)
    End Function
    Private Function IsFocusedInternal(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Uses WPF's IsFocused. As in IsMouseOverInternal, an error falls through to the "False"
        ' on the next line.
        Return If(Shapes_Internal.GetShape(Shape).IsFocused, "True", "False")
        Return "False"
    End Function
    Public Sub MoveBy(Shape As Primitive, DeltaX As Primitive, DeltaY As Primitive)
        On Error Resume Next
        ' Computes the new position from the current one. For example, left 10 and DeltaX 5 move
        ' the shape to 15.
        Move(Shape, GetLeft(Shape) + DeltaX, GetTop(Shape) + DeltaY)
    End Sub

    Public Sub MoveAsAnimationBy(Shape As Primitive, DeltaX As Primitive, DeltaY As Primitive, Duration As Primitive)
        On Error Resume Next
        ' The target is fixed at call time as the current position plus the deltas, and is then
        ' animated over Duration.
        MoveAsAnimation(Shape, GetLeft(Shape) + DeltaX, GetTop(Shape) + DeltaY, Duration)
    End Sub
#End Region

#Region "Opacity"
    ''' <summary>
    ''' Returns "0" for an unknown name. Otherwise it reads Opacity on WPF's 0 to 1 scale, so 0.5
    ''' means half transparent.
    ''' </summary>
    Public Function GetOpacity(Shape As Primitive) As Primitive
        Try
            Dim Shp As Object = Nothing
            If CType(Shapes_Internal.GetGWinInternal("_objectsMap"), Dictionary(Of String, UIElement)).TryGetValue(Shape, Shp) Then
                Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                           Return GetOpacityInternal(Shp)
                                                                                                                                       End Function)}), Primitive)
            End If
            Return "0"
        Catch ex As Exception
            Return "0"
        End Try

    End Function
    Private Function GetOpacityInternal(T As UIElement) As Primitive
        Try
            ' Shp arrives typed as Object and is converted to UIElement on the call. If the read
            ' throws, the function ends with no value.
            Return T.Opacity
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Does nothing for an unknown name. NewOpacity is converted to Double when SetOpacityInternal
    ''' is called, so it is on the same 0 to 1 scale that GetOpacity reports.
    ''' </summary>
    Public Sub SetOpacity(Shape As Primitive, NewOpacity As Primitive)
        Try
            Dim Shp As Object = Nothing
            If CType(Shapes_Internal.GetGWinInternal("_objectsMap"), Dictionary(Of String, UIElement)).TryGetValue(Shape, Shp) Then
                Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                              Return SetOpacityInternal(Shp, NewOpacity)
                                                                                                                          End Function)})

            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Function SetOpacityInternal(T As UIElement, Text As Double) As Primitive
        Try
            ' WPF draws values outside 0 to 1 as fully transparent or fully opaque.
            T.Opacity = Text
        Catch ex As Exception
        End Try
    End Function

#End Region

    Public Function RegisterMouseDownEvent(Shape As Primitive, SubName As Primitive) As Primitive
        On Error Resume Next
        ' Passes the name of UIElement's MouseDownEvent field, which RegisterEventInternal finds
        ' in its first lookup. The "True" or "False" result is not passed on to the caller.
        RegisterEvent(Shape, "MouseDownEvent", SubName)
    End Function

    ''' <summary>
    '''     The sub will be called whenever the Mouse moves over the specified shape
    ''' </summary>
    Public Function RegisterMouseMoveEvent(Shape As Primitive, SubName As Primitive) As Primitive
        On Error Resume Next
        ' "MouseMoveEvent" is also a UIElement field, so the first lookup in RegisterEventInternal
        ' finds it.
        RegisterEvent(Shape, "MouseMoveEvent", SubName)
    End Function

    ''' <summary>
    '''     The sub will be called whenever a mouse button is released over the specified shape
    ''' </summary>
    Public Function RegisterMouseUpEvent(Shape As Primitive, SubName As Primitive) As Primitive
        On Error Resume Next
        ' Registered with handledEventsToo, so the sub also runs for controls that handle the
        ' mouse-up themselves.
        RegisterEvent(Shape, "MouseUpEvent", SubName)
    End Function

    ''' <summary>
    '''     The sub will be called whenever the Mouse enters the specified shape
    ''' </summary>
    Public Function RegisterMouseEnterEvent(Shape As Primitive, SubName As Primitive) As Primitive
        On Error Resume Next
        ' Resolves to UIElement's MouseEnterEvent field.
        RegisterEvent(Shape, "MouseEnterEvent", SubName)
    End Function

    ''' <summary>
    '''     The sub will be called whenever the Mouse leaves the specified shape
    ''' </summary>
    Public Function RegisterMouseLeaveEvent(Shape As Primitive, SubName As Primitive) As Primitive
        On Error Resume Next
        ' Resolves to UIElement's MouseLeaveEvent field.
        RegisterEvent(Shape, "MouseLeaveEvent", SubName)
    End Function

    ''' <summary>
    '''     The sub specified will be called when a key is pressed down on the specified control
    ''' </summary>
    ''' <remarks>
    '''     If the sub is being registered for a shape, then the shape must have
    '''     been focused before the event can be handled.
    ''' </remarks>
    Public Function RegisterKeyDownEvent(Shape As Primitive, SubName As Primitive) As Primitive
        On Error Resume Next
        ' Resolves to UIElement's KeyDownEvent field. As with the other Register functions, the
        ' registration result is discarded.
        RegisterEvent(Shape, "KeyDownEvent", SubName)
    End Function

    ''' <summary>
    '''     The sub specified will be called when a key is released off the specified control
    ''' </summary>
    ''' <remarks>
    '''     If the sub is being registered for a shape, then the shape must have
    '''     been focused before the event can be handled.
    ''' </remarks>
    Public Function RegisterKeyUpEvent(Shape As Primitive, SubName As Primitive) As Primitive
        On Error Resume Next
        ' Resolves to UIElement's KeyUpEvent field.
        RegisterEvent(Shape, "KeyUpEvent", SubName)
    End Function

    Public ReadOnly Property LastEventSource() As Primitive
        Get
            Try
                ' While nothing has been stored, _Src is Nothing, and reading Name throws into the
                ' Catch, which returns "".
                Return _Src.Name
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Only code inside this assembly can set the value. LastEventSource reports the name of
    ''' whatever element was stored last.
    ''' </summary>
    Friend Sub SetLastEventSource(Ctrl As FrameworkElement)
        On Error Resume Next
        _Src = Ctrl
    End Sub

    Public Function GetShapeAsNative(Shape As Primitive) As Primitive
        On Error Resume Next
        ' Looks up the WPF element by name and returns what Interop.CreateHandleFor produces for
        ' it. Errors give an empty result.
        Return Interop.CreateHandleFor(Shapes_Internal.GetShape(Shape))
    End Function

    Public Sub LoadTheme(Name As Primitive)
        On Error Resume Next
        ' Runs the theme load inside InvokeWithReturn. Errors are skipped.
        Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                      Return LoadThemeInternal(Name)
                                                                                                                  End Function)})
    End Sub
    ''' <summary>
    ''' Each recognised name, matched with exact case, selects a theme resource URI that is merged
    ''' into the main canvas's resources below. "Classic" exits without merging anything, so default
    ''' styling stays. Any other name picks a theme from the OS major version.
    ''' </summary>
    Private Function LoadThemeInternal(Name As String) As Primitive
        Try
            Dim themeUri As Uri = Nothing
            Select Case Name
                Case "Vista"
                    themeUri = New Uri("PresentationFramework.Aero;V3.0.0.0;31bf3856ad364e35;component/themes/aero.normalcolor.xaml", UriKind.Relative)
                    Exit Select
                Case "XP"
                    themeUri = New Uri("PresentationFramework.Luna, Version=3.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35, ProcessorArchitecture=MSIL;component/themes/Luna.normalcolor.xaml", UriKind.Relative)
                    Exit Select
                Case "XPBlue"
                    themeUri = New Uri("PresentationFramework.Luna, Version=3.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35, ProcessorArchitecture=MSIL;component/themes/Luna.normalcolor.xaml", UriKind.Relative)
                    Exit Select
                Case "XPGreen"
                    themeUri = New Uri("PresentationFramework.Luna, Version=3.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35, ProcessorArchitecture=MSIL;component/themes/Luna.homestead.xaml", UriKind.Relative)
                    Exit Select
                Case "XPSilver"
                    themeUri = New Uri("PresentationFramework.Luna, Version=3.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35, ProcessorArchitecture=MSIL;component/themes/Luna.metallic.xaml", UriKind.Relative)
                    Exit Select
                Case "XPRoyale"
                    themeUri = New Uri("PresentationFramework.Royale, Version=3.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35, ProcessorArchitecture=MSIL;component/themes/Royale.normalcolor.xaml", UriKind.Relative)
                    Exit Select
                Case "Classic"
                    Exit Function
                Case Else
                    ' The default branch calls this function again with a concrete name, and that
                    ' inner call does the merge. The outer call's own themeUri stays Nothing, so
                    ' its LoadComponent below throws and its Catch returns "". The theme is
                    ' already applied by then. For example, a major version of 5 loads "XPBlue".
                    Select Case Environment.OSVersion.Version.Major
                        Case Is < 5
                            LoadThemeInternal("Classic")
                        Case Is = 5
                            LoadThemeInternal("XPBlue")
                        Case Else
                            LoadThemeInternal("Vista")
                    End Select

                    Exit Select
            End Select

            ' The canvas is created on demand here, so a theme can be loaded even if the window
            ' has not been built yet.
            Dim mainCanvas As Canvas = CType(Shapes_Internal.GetGWinInternal("_mainCanvas"), Canvas)
            If mainCanvas Is Nothing Then
                Shapes_Internal.CallGWinSubInternal("CreateWindow", New Object() {})
                mainCanvas = CType(Shapes_Internal.GetGWinInternal("_mainCanvas"), Canvas)
            End If

            ' Merging into the canvas's resources styles the controls under that canvas. Each call
            ' adds another dictionary, and where keys repeat, WPF uses the dictionary added last.
            mainCanvas.Resources.MergedDictionaries.Add(CType(System.Windows.Application.LoadComponent(themeUri), ResourceDictionary))
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function GetAllShapes() As Primitive
        On Error Resume Next
        ' Converts the names of every registered shape into a Small Basic array.
        Return Interop.ConvertNativeArrayInternal(Shapes_Internal.AllShapes.Keys.ToArray, False)
    End Function

#Region "BackGround, BorderColor"
    ''' <summary>
    ''' Parses the colour through the window's GetColorFromString and applies it as a solid brush. A
    ''' Shape gets it as Fill, a Control as Background. Any other element, such as an Image, which
    ''' is neither, returns "False".
    ''' </summary>
    Public Function SetBackground(Shape As Primitive, Color As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Primitive
            Dim Ctrl As FrameworkElement = Shapes_Internal.GetShape(Shape)
            Dim brush As New System.Windows.Media.SolidColorBrush(CType(Shapes_Internal.CallGWinSubInternal("GetColorFromString", New Object() {CStr(Color)}), Windows.Media.Color))
            Dim shp As Windows.Shapes.Shape = TryCast(Ctrl, Windows.Shapes.Shape)
            If shp Is Nothing Then
                Dim ctl As Windows.Controls.Control = TryCast(Ctrl, Windows.Controls.Control)
                If ctl Is Nothing Then
                    Return "False"
                End If
                ctl.Background = brush
                Return "True"
            End If
            shp.Fill = brush
            Return "True"
                                                                                                                       End Function)}), Primitive)
        Catch ex As Exception
            Return "False"
        End Try


    End Function

    ''' <summary>
    ''' Reads Fill or Background as a SolidColorBrush and returns its colour as a Small Basic colour
    ''' string. Only red, green and blue are passed on, so transparency is dropped. For example,
    ''' R=255, G=0, B=0 gives a hex string such as #FF0000. An element that is neither a Shape nor a
    ''' Control returns "".
    ''' </summary>
    Public Function GetBackground(Shape As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Primitive
            Dim Ctrl As FrameworkElement = Shapes_Internal.GetShape(Shape)
            Dim shp As Windows.Shapes.Shape = TryCast(Ctrl, Windows.Shapes.Shape)
            Dim brush As System.Windows.Media.SolidColorBrush = Nothing
            If shp Is Nothing Then
                Dim ctl As Windows.Controls.Control = TryCast(Ctrl, Windows.Controls.Control)
                If ctl Is Nothing Then
                    Return ""
                End If
                ' A gradient or image brush makes this CType throw, and a brush that was never set
                ' leaves brush as Nothing, so reading Color below throws.
                brush = CType(ctl.Background, System.Windows.Media.SolidColorBrush)
            Else
                brush = CType(shp.Fill, System.Windows.Media.SolidColorBrush)
            End If
            Dim clr As Windows.Media.Color = brush.Color
            Return Microsoft.SmallBasic.Library.GraphicsWindow.GetColorFromRGB(CType(CInt(clr.R), Primitive), CType(CInt(clr.G), Primitive), CType(CInt(clr.B), Primitive))
                                                                                                                       End Function)}), Primitive)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as SetBackground, but the brush goes to Stroke for shapes and BorderBrush for
    ''' controls. A control still needs a non-zero BorderThickness for the border to show.
    ''' </summary>
    Public Function SetBorderColor(Shape As Primitive, Color As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Primitive
            Dim Ctrl As FrameworkElement = Shapes_Internal.GetShape(Shape)
            Dim brush As New System.Windows.Media.SolidColorBrush(CType(Shapes_Internal.CallGWinSubInternal("GetColorFromString", New Object() {CStr(Color)}), Windows.Media.Color))
            Dim shp As Windows.Shapes.Shape = TryCast(Ctrl, Windows.Shapes.Shape)
            If shp Is Nothing Then
                Dim ctl As Windows.Controls.Control = TryCast(Ctrl, Windows.Controls.Control)
                If ctl Is Nothing Then
                    Return "False"
                End If
                ctl.BorderBrush = brush
                Return "True"
            End If
            shp.Stroke = brush
            Return "True"
                                                                                                                       End Function)}), Primitive)
        Catch ex As Exception
            Return "False"
        End Try

    End Function

    ''' <summary>
    ''' Reads Stroke or BorderBrush the same way GetBackground reads the fill. The same solid-brush
    ''' requirement and RGB-only result apply.
    ''' </summary>
    Public Function GetBorderColor(Shape As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Primitive
            Dim Ctrl As FrameworkElement = Shapes_Internal.GetShape(Shape)
            Dim shp As Windows.Shapes.Shape = TryCast(Ctrl, Windows.Shapes.Shape)
            Dim brush As System.Windows.Media.SolidColorBrush = Nothing
            If shp Is Nothing Then
                Dim ctl As Windows.Controls.Control = TryCast(Ctrl, Windows.Controls.Control)
                If ctl Is Nothing Then
                    Return ""
                End If
                brush = CType(ctl.BorderBrush, System.Windows.Media.SolidColorBrush)
            Else
                brush = CType(shp.Stroke, System.Windows.Media.SolidColorBrush)
            End If
            Dim clr As Windows.Media.Color = brush.Color
            Return Microsoft.SmallBasic.Library.GraphicsWindow.GetColorFromRGB(CType(CInt(clr.R), Primitive), CType(CInt(clr.G), Primitive), CType(CInt(clr.B), Primitive))
                                                                                                                       End Function)}), Primitive)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs the source change inside InvokeWithReturn. Any exception is swallowed.
    ''' </summary>
    Public Sub SetImageSource(ImageControl As Primitive, Src As Primitive)
        Try
            Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                          Return SetImageSrcInternal(ImageControl, Src)
                                                                                                                      End Function)})
        Catch ex As Exception

        End Try
    End Sub
    Private Function SetImageSrcInternal(ImageControl As Primitive, Src As Primitive) As Primitive
        ' The named element must be an Image control, otherwise the CType throws. Src is resolved
        ' to a bitmap by Shapes_Internal.GetBitmapSource.
        CType(Shapes_Internal.GetShape(ImageControl), System.Windows.Controls.Image).Source = CType(Shapes_Internal.GetBitmapSource(Src), ImageSource)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the name of the element at a point measured from the main canvas's top-left corner,
    ''' or "" when nothing is there.
    ''' </summary>
    Public Function ElementFromPoint(DistanceFromLeft As Primitive, DistanceFromTop As Primitive) As Primitive
        Try
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                                       Return ElementFromPointInternal(DistanceFromLeft, DistanceFromTop)
                                                                                                                                   End Function)}), Primitive)
        Catch ex As Exception

            Return ""
        End Try
    End Function
    Private Function ElementFromPointInternal(DistanceFromLeft As Primitive, DistanceFromTop As Primitive) As Primitive
        ' Val then CInt rounds to whole pixels, and CInt rounds halves to the nearest even number.
        ' For example, "12.6" gives 13 and "12.5" gives 12.
        Dim x As Integer = CInt(Val(DistanceFromLeft))
        Dim y As Integer = CInt(Val(DistanceFromTop))

        ' InputHitTest returns the innermost hit element, which skips hidden or non-hit-testable
        ' elements. Over a control this can be a part of its template rather than the control
        ' itself.
        Dim el As Object = CType(Shapes_Internal.GetGWinInternal("_mainCanvas"), System.Windows.Controls.Canvas).InputHitTest(New System.Windows.Point(x, y))
        If el Is Nothing Then
            Return ""
        End If
        Try
            ' Name is read late-bound. A template part usually has an empty name, and an element
            ' with no Name member throws into the Catch, which returns "".
            Return New Primitive(el.Name)
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

#Region "Zoom"
    ''' <summary>
    ''' Applies the same factor on both axes. Each call multiplies the existing scale, so zooming by
    ''' 2 and then by 1.5 gives a total scale of 3.
    ''' </summary>
    Public Sub Zoom(Ctrl As Primitive, Factor As Primitive)
        Try
            Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Object() {New Internal.InvokeHelperWithReturn(Function() As Object
                                                                                                                          Return ZoomInternal(Ctrl, Factor, Factor)
                                                                                                                      End Function)})
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Factors of zero or below are ignored. Otherwise the scale transform kept for this name is
    ''' created on first use and then multiplied by the new factors.
    ''' </summary>
    Private Function ZoomInternal(ByVal shapeName As Primitive, ScaleX As Primitive, ScaleY As Primitive) As Primitive
        If ScaleX <= 0 Then
            Return ""
        End If
        If ScaleY <= 0 Then
            Return ""
        End If
        Dim shp As Windows.UIElement = Shapes_Internal.GetShape(shapeName)
        Dim transform As System.Windows.Media.ScaleTransform = Nothing
        ' Any RenderTransform that is not already a TransformGroup is replaced with a new empty
        ' group, so the scale transform can be added as one of its children.
        If Not TypeOf shp.RenderTransform Is Windows.Media.TransformGroup Then
            shp.RenderTransform = New Windows.Media.TransformGroup
        End If

        ' Transforms are looked up by the shape's name in _scaleTransformMap, so repeated zooms
        ' reuse one ScaleTransform rather than stacking new ones.
        If Not Shapes_Internal.GetGWinInternal("_scaleTransformMap").TryGetValue(shapeName.ToString(), transform) Then
            transform = New Windows.Media.ScaleTransform()
            Shapes_Internal.GetGWinInternal("_scaleTransformMap").Add(shapeName.ToString(), transform)

            ' The centre is fixed at half the rendered size at the first zoom, so scaling grows
            ' around the element's middle as it was then. Later size changes do not move this
            ' centre.
            transform.CenterX = shp.RenderSize.Width / 2
            transform.CenterY = shp.RenderSize.Height / 2
            CType(shp.RenderTransform, System.Windows.Media.TransformGroup).Children.Add(transform)
        End If
        ' Scaling is cumulative: a ScaleX of 1 starting value times a factor of 2 gives 2, and a
        ' later factor of 0.5 brings it back to 1.
        transform.ScaleX = transform.ScaleX * CDbl(ScaleX)
        transform.ScaleY = transform.ScaleY * CDbl(ScaleY)
        Return ""
    End Function
#End Region

End Module
