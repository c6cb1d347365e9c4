''' <summary>
''' Reads values back from an XML file rooted at SBDataFile through a cursor over the root's child
''' elements. Each Read method consumes the node under the cursor and moves to the next sibling,
''' even when the element name does not match and an empty result comes back, so reads must follow
''' the order in which the values were written.
''' </summary>
Class DataFile_READ
    Implements IDataFile

    Dim XML As System.Xml.XmlDocument
    Dim CurrentNode As System.Xml.XmlNode
    Dim _FilePath As String

    Public Sub New(ByVal FilePath As String)
        ' Load failures are swallowed here; a missing or malformed file leaves CurrentNode
        ' Nothing, so CanRead reports False.
        On Error Resume Next
        _FilePath = FilePath
        XML = New System.Xml.XmlDocument
        XML.XmlResolver = Nothing
        XML.Load(FilePath)

        If Not XML Is Nothing AndAlso Not XML.DocumentElement Is Nothing AndAlso XML.DocumentElement.Name = "SBDataFile" Then
            CurrentNode = XML.DocumentElement.FirstChild
        End If
    End Sub

    Public ReadOnly Property CanRead() As Boolean Implements IDataFile.CanRead
        Get
            If XML Is Nothing OrElse CurrentNode Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property CanWrite() As Boolean Implements IDataFile.CanWrite
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property FilePath() As String Implements IDataFile.FilePath
        Get
            Return _FilePath
        End Get
    End Property

    Public Function ReadType() As String

        Try
            ' Past the last node CurrentNode is Nothing, and the thrown exception becomes "None".
            Return CurrentNode.Name
        Catch ex As Exception
            Return "None"
        End Try

    End Function

    Public Function ReadVariable() As String
        ReadVariable = ""
        If ReadType() = "Variable" Then ReadVariable = System.Uri.UnescapeDataString(CurrentNode.InnerXml)
        Try
            ' After the last sibling this yields Nothing; the Catch covers a cursor that was
            ' already empty.
            CurrentNode = CurrentNode.NextSibling
        Catch ex As Exception
            CurrentNode = Nothing
        End Try
    End Function

    Public Function ReadStack() As String()
        ReadStack = New String() {}
        If ReadType() = "Stack" Then
            ' Items were percent-escaped when written, so a line break inside a value cannot split
            ' it.
            ' A local array: "ReadStack(I)" would call this function again instead of indexing.
            Dim Items() As String = CurrentNode.InnerXml.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            For I = 0 To Items.Length - 1
                Items(I) = System.Uri.UnescapeDataString(Items(I))
            Next
            ReadStack = Items
        End If

        Try
            CurrentNode = CurrentNode.NextSibling
        Catch ex As Exception
            CurrentNode = Nothing
        End Try
    End Function

    Public Function ReadArray() As Microsoft.SmallBasic.Library.Primitive
        Dim Data As New Generic.Dictionary(Of Microsoft.SmallBasic.Library.Primitive, Microsoft.SmallBasic.Library.Primitive)
        If ReadType() = "Array" Then
            Dim Items() As String = CurrentNode.InnerXml.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            For I = 0 To Items.Length - 1
                Try
                    ' Only the first '=' separates key from value; both were percent-escaped, so a
                    ' literal '=' arrives as %3D. Example: the line "k%3D1=v" gives key "k=1" and
                    ' value "v".
                    Dim ItemData() As String = Items(I).Split(New Char() {"="c}, 2)
                    ' A line lacking '=' fails on ItemData(1) and is skipped by the empty Catch,
                    ' as is any entry that Add rejects.
                    Data.Add(System.Uri.UnescapeDataString(ItemData(0)), System.Uri.UnescapeDataString(ItemData(1)))
                Catch
                End Try
            Next
        End If

        Try
            CurrentNode = CurrentNode.NextSibling
        Catch ex As Exception
            CurrentNode = Nothing
        End Try

        Return Microsoft.SmallBasic.Library.Primitive.ConvertFromMap(Data)
    End Function


    Public Sub Close() Implements IDataFile.Close
        ' Calls Finalize directly, then stops the runtime from repeating it later.
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub

End Class
