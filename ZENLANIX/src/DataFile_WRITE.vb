''' <summary>
''' Builds an XML data file rooted at SBDataFile in memory and saves it on Close. Each Write method
''' appends one element after those already stored, so a reader sees values in the order they were
''' written. Nothing reaches disk until Close.
''' </summary>
Class DataFile_WRITE
    Implements IDataFile

    Dim XML As System.Xml.XmlDocument
    Dim CurrentNode As System.Xml.XmlNode
    Dim _FilePath As String

    Public Sub New(ByVal FilePath As String, ByVal ErraseData As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next
        _FilePath = FilePath
        XML = New System.Xml.XmlDocument
        XML.XmlResolver = Nothing

        ' Compared as lowercase text: "True" or "YES" discards the old file, and any other value
        ' tries to keep it.
        If ErraseData.ToString.ToLower <> "true" AndAlso ErraseData.ToString.ToLower <> "yes" Then
            XML.Load(FilePath)
            ' A failed load is swallowed by On Error Resume Next and, like a file with another
            ' root, falls through to a fresh empty document.
            If Not XML Is Nothing AndAlso Not XML.DocumentElement Is Nothing AndAlso XML.DocumentElement.Name = "SBDataFile" Then Exit Sub
            XML = New System.Xml.XmlDocument
        End If
        XML.LoadXml("<SBDataFile></SBDataFile>")
    End Sub

    Public ReadOnly Property CanRead() As Boolean Implements IDataFile.CanRead
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanWrite() As Boolean Implements IDataFile.CanWrite
        Get
            Return Not XML Is Nothing
        End Get
    End Property
    Public ReadOnly Property FilePath() As String Implements IDataFile.FilePath
        Get
            Return _FilePath
        End Get
    End Property

    Public Sub WriteVariable(ByVal Data As String)
        ' Escaping removes '<' and '&' from the data, so appending it as raw markup cannot break
        ' the document.
        XML.DocumentElement.InnerXml &= "<Variable>" & System.Uri.EscapeDataString(Data) & "</Variable>"
    End Sub

    Public Sub WriteStack(ByVal Data() As String)
        Dim Items As New System.Text.StringBuilder("<Stack>")
        For Each Item As String In Data
            ' AppendLine ends each item with a line break, which is what the reader splits on.
            Items.AppendLine(System.Uri.EscapeDataString(Item))
        Next
        Items.AppendLine("</Stack>")
        XML.DocumentElement.InnerXml &= Items.ToString
    End Sub

    Public Sub WriteArray(ByVal Data As Generic.Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive))
        Dim Items As New System.Text.StringBuilder("<Array>")
        For Each Key As Microsoft.SmallBasic.Library.Primitive In Data.Keys
            Items.AppendLine(System.Uri.EscapeDataString(Key) & "=" & System.Uri.EscapeDataString(Data(Key)))
        Next
        Items.AppendLine("</Array>")
        XML.DocumentElement.InnerXml &= Items.ToString
    End Sub

    Public Sub Close() Implements IDataFile.Close
        My.Computer.FileSystem.WriteAllText(FilePath, XML.OuterXml, False)
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub

End Class
