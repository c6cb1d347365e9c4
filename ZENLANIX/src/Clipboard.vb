' Exposes the system clipboard's text and image to Small Basic programs. Every clipboard access
' runs on a short-lived STA thread that the caller starts and then joins, so each get or set is
' synchronous, and module fields carry the value into or out of that thread. Images travel as PNG
' data in memory. They are kept in ImageList's private image dictionary under a generated name, so
' a program reads and writes images by that name.
Imports System.Windows.Media.Imaging
Imports Microsoft.SmallBasic.Library
Imports Microsoft.SmallBasic.Library.Internal
Imports ZENLANIX.Extensions

<SmallBasicType>
Public Module Clipboard
    ''' <summary>
    ''' Reads ImageList's private static "_savedImages" dictionary by reflection, so images added
    ''' here can be used by name wherever ImageList's images are.
    ''' </summary>
    Friend savedImages As Dictionary(Of String, BitmapImage) = GetType(ImageList).GetField("_savedImages", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
    'Copied Text
    Private _Text As String
    Private _NewText As String
    Public Property CopiedText As Primitive
        Get
            ' Clipboard calls need an STA apartment, so the read runs on its own thread. Join
            ' blocks until ReturnText has filled _Text.
            Dim T As New Threading.Thread(New Threading.ThreadStart(AddressOf ReturnText))
            T.SetApartmentState(Threading.ApartmentState.STA)
            T.Start()
            T.Join()
            Return New Primitive(_Text)
        End Get
        Set(value As Primitive)
            ' The value is stored before the thread starts because ModifyText reads it from this
            ' shared field.
            _NewText = value
            Dim T As New Threading.Thread(New Threading.ThreadStart(AddressOf ModifyText))
            T.SetApartmentState(Threading.ApartmentState.STA)
            T.Start()
            T.Join()
        End Set
    End Property
    Public Function GetText() As Primitive
        Return CopiedText
    End Function
    Public Sub SetText(value As Primitive)
        CopiedText = value
    End Sub
    Private Sub ReturnText()
        _Text = My.Computer.Clipboard.GetText(TextDataFormat.UnicodeText)
    End Sub
    Private Sub ModifyText()
        My.Computer.Clipboard.SetText(_NewText, TextDataFormat.UnicodeText)
    End Sub
    'Copied Image
    Private MS As IO.Stream
    Public Property CopiedImage As Primitive
        Get
            Dim T As New Threading.Thread(New Threading.ThreadStart(AddressOf ReturnImage))
            T.SetApartmentState(Threading.ApartmentState.STA)
            T.Start()
            T.Join()
            ' ReturnImage leaves MS as Nothing when there is no image or reading fails, so the
            ' getter returns an empty string instead of a name.
            If MS Is Nothing Then _
            Return New Primitive("")
            ' Builds the image on the graphics window thread through "InvokeWithReturn" and
            ' returns the new ImageList name.
            Return CType(Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(AddressOf CreateNewImage)), Primitive)
        End Get
        Set(value As Primitive)
            _NewImage = value
            Dim T As New Threading.Thread(New Threading.ThreadStart(AddressOf ModifyImage))
            T.SetApartmentState(Threading.ApartmentState.STA)
            T.Start()
            T.Join()
        End Set
    End Property
    Public Function GetImage() As Primitive
        Return CopiedImage
    End Function
    Public Sub SetImage(value As Primitive)
        CopiedImage = value
    End Sub
    Friend Function CreateNewImage() As Primitive
        Dim NewImage As New BitmapImage
        NewImage.BeginInit()
        ' Rewinds the stream, since ReturnImage leaves its position at the end after saving the
        ' PNG.
        MS.Position = 0  'In case it was already consumed
        NewImage.StreamSource = MS
        ' OnLoad reads the whole stream during EndInit, so the image no longer depends on MS.
        ' Freeze then lets other threads use it.
        NewImage.CacheOption = BitmapCacheOption.OnLoad
        NewImage.EndInit()
        NewImage.Freeze()
        Dim NewName As String = Shapes_Internal.CallGWinSubInternal("GenerateNewName", "ImageList")
        savedImages.Add(NewName, NewImage)
        Return New Primitive(NewName)
    End Function
    Private Sub ReturnImage()
        ' Any error jumps to L0 and clears MS, which the getter treats the same as an empty
        ' clipboard.
        On Error GoTo L0
        Dim Image = My.Computer.Clipboard.GetImage
        If Image IsNot Nothing Then
            MS = New IO.MemoryStream
            ' Re-encodes the clipboard image as PNG so CreateNewImage can decode it with a
            ' BitmapImage.
            Image.Save(MS, Imaging.ImageFormat.Png)
            Image.Dispose()
            Exit Sub
        End If
L0:
        MS = Nothing
    End Sub
    Private Sub ModifyImage()
        Try
            Dim TMS As New IO.MemoryStream
            ' Encodes the named image on the graphics window thread. An unknown name raises inside
            ' the Try, and the clipboard is then left unchanged.
            Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New InvokeHelperWithReturn(Function() savedImages(_NewImage).Save(TMS, New PngBitmapEncoder)))
            TMS.Position = 0
            ' Decodes the PNG into a System.Drawing.Bitmap, the type
            ' My.Computer.Clipboard.SetImage takes.
            Dim BM As New System.Drawing.Bitmap(TMS)
            My.Computer.Clipboard.SetImage(BM)
        Catch
        End Try
    End Sub
    Private _NewImage As String
End Module
Namespace Extensions
Module BitmapSourceExtensions
    'Does the opposite of BitmapFrame.Create(Uri)
    ''' <summary>
    ''' Saves the BitmapSource to a Stream using a specific encoder
    ''' </summary>
    ''' <param name="bitmapSource">the BitmapSource to save</param>
    ''' <param name="stream">the stream to save the BitmapSource to</param>
    ''' <param name="encoder">the encoder to encode the image</param>
    <Runtime.CompilerServices.Extension()>
    Friend Function Save(bitmapSource As BitmapSource, stream As IO.Stream, encoder As BitmapEncoder) As Byte
        ' Clearing the frames first means the encoder holds only this one frame.
        encoder.Frames.Clear()
        encoder.Frames.Add(BitmapFrame.Create(bitmapSource))
        encoder.Save(stream)
        stream.Flush()
        ' Returns a value only so the call can be the body of a single-line Function lambda, as in
        ' ModifyImage.
        Return Nothing
    End Function
End Module
End Namespace
