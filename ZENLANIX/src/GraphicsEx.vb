Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports Microsoft.SmallBasic.Library
Imports System.Windows.Media.Imaging
Imports System.Reflection
Imports System.Drawing
Imports System.Drawing.Imaging
''' <summary>
''' Reflection helpers that reach non-public static members of GraphicsWindow and Shapes.
''' </summary>
Module Shapes_Internal

    ''' <summary>
    ''' Keyed by the lowercased requested name, so lookups ignore case just as the binding flags do.
    ''' </summary>
    Friend SubCache As New Dictionary(Of String, MethodInfo)
    Friend ShapesType As Type = GetType(Shapes)
    Friend GraphicsWindowType As Type = GetType(GraphicsWindow)

    ' 13/1/15
    Public Function GetBitmapSource(Src As Primitive) As BitmapSource
        ' A saved clipboard image under this key wins over a file at the same path.
        If Clipboard.savedImages.ContainsKey(Src) Then Return CType(Clipboard.savedImages(Src), BitmapSource)
        ' Image.FromFile throws if the file is missing or is not an image. The image is disposed
        ' once copied, so the file is not left locked.
        Using OldImage As Image = Image.FromFile(Src)
            Return GetBitmapSourceFromLegacyImage(OldImage)
        End Using
    End Function
    ' also 13/1/15
    Public Function GetBitmapSourceFromLegacyImage(LegacyImage As Image) As BitmapSource
        Dim MS As New IO.MemoryStream
        ' Saving as PNG bytes bridges GDI+ to WPF. The position must be reset to 0 or the decoder
        ' reads from the end of the stream.
        LegacyImage.Save(MS, ImageFormat.Png)
        MS.Position = 0
        ' MS is not disposed, because the returned frame comes from a decoder built over it.
        Dim decoder = New PngBitmapDecoder(MS, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
        Return decoder.Frames.Item(0)
    End Function
    ' also 13/1/15
    Public Function GetLegacyImageFromBitmapSource(Source As BitmapSource) As Bitmap
        'convert the bitmapsource to stream
        Dim encoder As New PngBitmapEncoder() 'PngBitmapEncoder
        encoder.Frames.Add(BitmapFrame.Create(Source))
        Dim MS As New MemoryStream
        encoder.Save(MS)
        MS.Position = 0
        ' GDI+ needs the source stream kept open for the image's lifetime, so MS is not disposed.
        Return System.Drawing.Image.FromStream(MS)
    End Function

    ' also 13/1/15
    Public Function GetBitmapImageFromBitmapSource(Source As BitmapSource) As BitmapImage
        'convert the bitmapsource to stream
        Dim encoder As New PngBitmapEncoder() 'PngBitmapEncoder
        encoder.Frames.Add(BitmapFrame.Create(Source))
        Dim MS As New MemoryStream
        encoder.Save(MS)
        MS.Position = 0
        ' The BitmapImage is created inside GraphicsWindow's internal InvokeWithReturn call, not
        ' directly here.
        Return CType(CallGWinSubInternal("InvokeWithReturn", New Internal.InvokeHelperWithReturn(Function() GetBitmapImageFromBitmapSourceInternal(MS))), BitmapImage)
    End Function

    Private Function GetBitmapImageFromBitmapSourceInternal(MS As Stream) As BitmapImage
        Dim BI As New BitmapImage()
        BI.BeginInit()
        ' MS is handed over as StreamSource and left open, already rewound to 0.
        BI.StreamSource = MS
        BI.CacheOption = BitmapCacheOption.OnLoad
        BI.EndInit()
        BI.Freeze()
        Return BI
    End Function

    ''' <summary>
    ''' Exécute une méthode (privée, static) de GraphicsWindow ou de Shapes par son nom
    ''' Le premier appel memorise le memberInfo en cache, mais ensuite c'est très rapide (2 fois pas si mal)
    ''' </summary>
    ''' <param name="SubName">Le nom de la méthode</param>
    ''' <param name="Params">Les paramètres de l'appel</param>
    ''' <returns>La valeur retournée par l'appel</returns>
    Public Function CallGWinSubInternal(SubName As String, ParamArray Params As Object()) As Object
        Dim MI As MethodInfo = Nothing
        Dim Key = SubName.ToLower
        SubCache.TryGetValue(Key, MI)
        ' Lookup order is GraphicsWindow, then Shapes, then Shapes again with the name shortened.
        If MI Is Nothing Then
            MI = GraphicsWindowType.GetMethod(SubName, BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Static)
            If MI Is Nothing Then
                MI = ShapesType.GetMethod(SubName, BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Static)
                If MI Is Nothing Then
                    ' This replace is case-sensitive. For example, "GetLeftOfShape" becomes
                    ' "GetLeft" and "RemoveShape" becomes "Remove".
                    SubName = SubName.Replace("OfShape", "").Replace("Shape", "")
                    MI = ShapesType.GetMethod(SubName, BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Static)
                    ' A name found nowhere throws, and nothing is cached for it.
                    If MI Is Nothing Then Throw New NotImplementedException("Aucune fonction de ce nom n'a été trouvée (" & SubName & ")")
                End If
            End If
            ' The method is cached under the name as first requested, so later calls skip all
            ' three lookups.
            SubCache.Add(Key, MI)
        End If
        ' Params must match the target's signature. Errors thrown by the target arrive wrapped in
        ' TargetInvocationException.
        Return MI.Invoke(Nothing, Params)
    End Function
    Public Function GetGWinInternal(FieldName As String) As Object
        ' An unknown field name makes GetField return Nothing, so this and the three helpers below
        ' throw NullReferenceException.
        Return GraphicsWindowType.GetField(FieldName, BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Static).GetValue(Nothing)
    End Function
    Sub SetGWinInternal(FieldName As String, Value As Object)
        GraphicsWindowType.GetField(FieldName, BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Static).SetValue(Nothing, Value)
    End Sub
    Public Function GetShapesInternal(FieldName As String) As Object
        Return ShapesType.GetField(FieldName, BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Static).GetValue(Nothing)
    End Function
    Sub SetShapesInternal(FieldName As String, Value As Object)
        ShapesType.GetField(FieldName, BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.Static).SetValue(Nothing, Value)
    End Sub

    ' 9/12/2016 ajoutées
    Public Sub AddShape(Name As String, Shape As UIElement)
        CallGWinSubInternal("AddShape", Name, Shape)
    End Sub

    Private _objectsMap As Dictionary(Of String, UIElement)
    ''' <summary>
    ''' Permet de récupérer le conteneur de toutes les formes
    ''' </summary>
    Public ReadOnly Property AllShapes As Dictionary(Of String, UIElement)
        Get
            ' Any failure is skipped and leaves _objectsMap as Nothing, so the next read tries
            ' again.
            On Error Resume Next
            ' The map is read once and then reused. The reference is GraphicsWindow's own map, not
            ' a copy.
            If _objectsMap Is Nothing Then _objectsMap = CType(GetGWinInternal("_objectsMap"), Dictionary(Of String, UIElement))
            Return _objectsMap
        End Get
    End Property


    Friend Function GetShape(Name As Primitive) As FrameworkElement
        Dim obj = Nothing
        ' Unknown names give Nothing. If AllShapes is Nothing, this throws.
        If AllShapes.TryGetValue(Name, obj) Then Return obj
        Return Nothing
    End Function

End Module


<SmallBasicType>
Public Module Xml

    ''' <summary>
    ''' For each document handle, this holds the nodes already handed out. A node handle's number is
    ''' its index in that list.
    ''' </summary>
    Dim XMLNodes As New Dictionary(Of String, List(Of System.Xml.XmlNode))


    Friend Function GetNode(NodeName As String) As System.Xml.XmlNode
        Try
            ' Handles shorter than six characters fail Substring and end in the Catch, giving
            ' Nothing.
            Select Case NodeName.Substring(0, 6)
                Case "XML://"
                    Dim SN = NodeName.Substring(6)
                    Dim I = SN.IndexOf("/")
                    Dim DocName = "OBJ://" & SN.Substring(0, I)
                    ' Val turns a non-numeric index into 0. A missing slash fails Substring and
                    ' gives Nothing.
                    Dim ID = CInt(Val(SN.Substring(I + 1)))
                    Return XMLNodes(DocName).Item(ID)
                Case "OBJ://"
                    Return ValueOf(NodeName)
                Case Else
                    Return Nothing
            End Select
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each node gets one stable handle. A node asked for again gets its first index back.
    ''' </summary>
    Friend Function CreateRequestForNode(XMLNode As System.Xml.XmlNode) As String
        Dim D = XMLNode.OwnerDocument
        Dim HandleD As String = CreateHandleFor(D)
        Dim XNL As List(Of System.Xml.XmlNode) = Nothing
        If Not XMLNodes.TryGetValue(HandleD, XNL) Then
            XNL = New List(Of System.Xml.XmlNode)
            XMLNodes.Add(HandleD, XNL)
        End If
        If XMLNodes(HandleD).Contains(XMLNode) Then Return "XML://" & HandleD.Substring(6) & "/" & XMLNodes(HandleD).IndexOf(XMLNode)
        Dim I = XNL.Count
        ' Indexes only grow. Entries leave only when CloseDocument drops the whole list.
        XNL.Add(XMLNode)
        Return "XML://" & HandleD.Substring(6) & "/" & I
    End Function

    ''' <summary>
    ''' Charge un document XML dans la mémoire du programme
    ''' </summary>
    ''' <param name="FileName">Chemin du fichier XML à charger</param>
    ''' <returns>Handle du document chargé</returns>
    ''' <remarks>Retourne une valeur vide si erreur de chargement du document (notamment si le fichier n'existe pas)</remarks>
    Public Function LoadXMLFile(FileName As Primitive) As Primitive
        Try
            Dim Document As New System.Xml.XmlDocument()
            Document.Load(FileName)
            Return CreateHandleFor(Document)
        Catch
            ' Any error, including a missing file or malformed XML, gives an empty value.
            Return Nothing 'No document was loaded.
        End Try
    End Function

    ''' <summary>
    ''' Charge un document sous forme de chaine dans la mémoire du programme
    ''' </summary>
    ''' <param name="XML">La chaine sous forme de document xml</param>
    ''' <returns>Handle du document chargé</returns>
    Public Function LoadXMLString(XML As Primitive) As Primitive
        Try
            Dim Document As New System.Xml.XmlDocument()
            Document.LoadXml(XML)
            Return CreateHandleFor(Document)
        Catch
            Return Nothing 'No document was loaded.
        End Try
    End Function

    ''' <summary>
    ''' Sauvegarde un document dans un fichier XML 
    ''' </summary>
    ''' <param name="DocH">Handle (identifiant) du document</param>
    ''' <param name="FileName">Le chemin du fichier pour la sauvegarde de ce document</param>
    ''' <returns>Retourne True s'il n'y a pas d'erreur, False en cas d'erreur</returns>
    Public Function SaveDocument(DocH As Primitive, FileName As Primitive) As Primitive
        Try
            Dim doc As System.Xml.XmlDocument = ValueOf(DocH)
            doc.Save(FileName)
            Return "True"
        Catch ex As Exception
            Return "False"
        End Try
    End Function

    ''' <summary>
    ''' Ferme un document XML et libère sa mémoire
    ''' </summary>
    ''' <param name="DocH">Handle (identifiant) du document</param>
    Public Sub CloseDocument(DocH As Primitive)
        Try
            ' If ReleaseObject throws, the node list stays. Once the list is removed, this
            ' document's node handles resolve to Nothing.
            ReleaseObject(DocH)
            XMLNodes.Remove(DocH)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Navigue dans un document XML comme on le faisait avec GWSB1 en passant par un nom de noeud
    ''' </summary>
    ''' <param name="DocumentOrNode">Handle (identifiant) du document</param>
    ''' <param name="XPath">Expression XPath, voir <a href="http://www.w3schools.com/xpath/">w3schools</a></param>
    ''' <returns>Retourne un nom de noeud qui permet d'accèder au noeud trouvé. Les méthodes qui suivent vont passer par ce nom de noeud</returns>
    Public Function GetNode(DocumentOrNode As Primitive, XPath As Primitive) As Primitive
        Try
            Dim node As System.Xml.XmlNode = GetNode(DocumentOrNode)
            ' When nothing matches, SelectSingleNode gives Nothing, CreateRequestForNode then
            ' fails, and the result is "".
            Return CreateRequestForNode(node.SelectSingleNode(XPath.ToString))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Navigue dans un document XML comme on le faisait avec GWSB1 en passant par un nom de noeud 
    ''' </summary>
    ''' <param name="DocumentOrNode">Handle (identifiant) du document</param>
    ''' <param name="XPath">Expression XPath, voir <a href="http://www.w3schools.com/xpath/">w3schools</a></param>
    ''' <returns>Retourne une liste de noeud sous forme de Map. Les noms de chacun de ces noeuds peuvent être passés aux méthodes qui suivent </returns>
    Public Function GetNodes(DocumentOrNode As Primitive, XPath As Primitive) As Primitive
        Try
            ' DocumentOrNode is resolved with ValueOf directly, not through GetNode as the
            ' single-node search does.
            Dim node As System.Xml.XmlNode = ValueOf(DocumentOrNode)
            Dim NL As System.Xml.XmlNodeList = node.SelectNodes(XPath)
            Dim N As Integer = NL.Count
            Dim Result As New Dictionary(Of Primitive, Primitive)
            For I = 0 To N - 1
                Result(I) = CreateRequestForNode(NL.Item(I))
            Next
            Return Primitive.ConvertFromMap(Result)
        Catch
            ' Any failure gives 0, not an empty map.
            Return 0
        End Try
    End Function

    Public Function GetOuterXML(NodeName As Primitive) As Primitive
        Try
            Return GetNode(NodeName).OuterXml
        Catch
            Return ""
        End Try
    End Function


    Public Function GetInnerXML(NodeName As Primitive) As Primitive
        Try
            Return GetNode(NodeName).InnerXml
        Catch
            Return ""
        End Try
    End Function

    Public Function GetInnerText(NodeName As Primitive) As Primitive
        Try
            Return GetNode(NodeName).InnerText
        Catch
            Return ""
        End Try
    End Function

    Public Function GetNodeValue(NodeName As Primitive) As Primitive
        Try
            ' Elements have no Value, so they give empty text. This suits text and attribute
            ' nodes.
            Return GetNode(NodeName).Value
        Catch
            Return ""
        End Try
    End Function

    Public Function GetNodeName(NodeName As Primitive) As Primitive
        Try
            Return GetNode(NodeName).Name
        Catch
            Return ""
        End Try
    End Function

    Public Function GetAttribute(NodeName As Primitive, AttributeName As Primitive) As Primitive
        Try
            ' Non-element nodes fail the cast and give "". A missing attribute also gives "".
            Return CType(GetNode(NodeName), System.Xml.XmlElement).GetAttribute(AttributeName)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub SetInnerXML(NodeName As Primitive, Value As Primitive)
        Try
            GetNode(NodeName).InnerXml = Value
        Catch
        End Try
    End Sub

    Public Sub SetInnerText(NodeName As Primitive, Value As Primitive)
        Try
            GetNode(NodeName).InnerText = Value
        Catch
        End Try
    End Sub

    Public Sub SetNodeValue(NodeName As Primitive, Value As Primitive)
        Try
            ' Setting Value on an element throws, and the error is swallowed.
            GetNode(NodeName).Value = Value
        Catch
        End Try
    End Sub

    Public Sub SetAttribute(NodeName As Primitive, AttributeName As Primitive, AttributeValue As Primitive)
        Try
            CType(GetNode(NodeName), System.Xml.XmlElement).SetAttribute(AttributeName, AttributeValue)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub InsertCopyOfNode(NewParentNode As Primitive, NodeToCopy As Primitive, Position As Primitive)
        Try
            Dim PN As System.Xml.XmlNode = GetNode(NewParentNode)
            Dim CN As System.Xml.XmlNode = GetNode(NodeToCopy)
            ' Only the exact text "-1" means append. Other values go through Val, so non-numeric
            ' text means position 0.
            If Position.ToString = "-1" Then
                ' The copy is deep. A node from another document cannot be inserted, and that
                ' failure is swallowed.
                PN.AppendChild(CN.CloneNode(True))
            Else
                Dim I = CInt(Val(Position.ToString))
                ' An index at or past the child count appends instead.
                If I < PN.ChildNodes.Count Then
                    PN.InsertBefore(CN.CloneNode(True), PN.ChildNodes(I))
                Else
                    PN.AppendChild(CN.CloneNode(True))
                End If
            End If
        Catch
        End Try
    End Sub

    Public Sub DeleteNode(Node As Primitive)
        Try
            Dim N = GetNode(Node)
            ' A node without a parent, such as the document, fails silently. The node's handle
            ' still resolves to the removed node.
            N.ParentNode.RemoveChild(N)
        Catch
        End Try
    End Sub

End Module
