Imports Microsoft.SmallBasic.Library

Module XmlTests
    ''' <summary>
    ''' Two item elements with ids 1 and 2, which every check below loads again.
    ''' </summary>
    Private Const Sample = "<root><item id=""1"">a</item><item id=""2"">b</item></root>"

    Sub Run()
        Check("Xml: GetNode by XPath, then read the node", Sub()
            Dim Doc = ZENLANIX.Xml.LoadXMLString(Sample)
            Dim Item = ZENLANIX.Xml.GetNode(Doc, "/root/item[@id='2']")
            Assert.StartsWith("XML://", CStr(Item))
            Assert.Equal("b", CStr(ZENLANIX.Xml.GetInnerText(Item)))
            Assert.Equal("item", CStr(ZENLANIX.Xml.GetNodeName(Item)))
            Assert.Equal("2", CStr(ZENLANIX.Xml.GetAttribute(Item, "id")))
            Assert.Equal("<item id=""2"">b</item>", CStr(ZENLANIX.Xml.GetOuterXML(Item)))
            ' This XPath selects an attribute node, whose value is the text "1".
            Assert.Equal("1", CStr(ZENLANIX.Xml.GetNodeValue(ZENLANIX.Xml.GetNode(Doc, "/root/item/@id"))))
            ' The same node keeps its handle; a search that finds nothing gives "".
            Assert.Equal(CStr(Item), CStr(ZENLANIX.Xml.GetNode(Doc, "//item[2]")))
            Assert.Equal("", CStr(ZENLANIX.Xml.GetNode(Doc, "/root/missing")))
            ZENLANIX.Xml.CloseDocument(Doc)
        End Sub)

        Check("Xml.GetNodes gives an array of node handles", Sub()
            Dim Doc = ZENLANIX.Xml.LoadXMLString(Sample)
            Dim Items = ZENLANIX.Xml.GetNodes(Doc, "//item")
            ' Both items match "//item", so the array holds two handles at keys 0 and 1.
            Assert.Equal(2, CInt(Array.GetItemCount(Items)))
            Assert.Equal("a", CStr(ZENLANIX.Xml.GetInnerText(Primitive.GetArrayValue(Items, 0))))
            ZENLANIX.Xml.CloseDocument(Doc)
        End Sub)

        Check("Xml edits: text, attribute, inner XML, a copy inserted, a node deleted, then saved and loaded", Sub()
            Dim Doc = ZENLANIX.Xml.LoadXMLString(Sample)
            Dim Root = ZENLANIX.Xml.GetNode(Doc, "/root")
            Dim First = ZENLANIX.Xml.GetNode(Doc, "/root/item[1]")
            ZENLANIX.Xml.SetInnerText(First, "x<y")
            ZENLANIX.Xml.SetAttribute(First, "id", "9")
            ' At position -1 the copy is added last, and at 0 it is added first. The root goes
            ' from item9, item2 to item9, item2, item9copy, and then to item2copy, item9, item2,
            ' item9copy. Deleting item[3] removes the original item2, which leaves the order
            ' expected below.
            ZENLANIX.Xml.InsertCopyOfNode(Root, First, -1)
            ZENLANIX.Xml.InsertCopyOfNode(Root, ZENLANIX.Xml.GetNode(Doc, "/root/item[2]"), 0)
            ZENLANIX.Xml.DeleteNode(ZENLANIX.Xml.GetNode(Doc, "/root/item[3]"))
            ' SetInnerText treats "x<y" as text, so the "<" is escaped as &lt;.
            Assert.Equal("<item id=""2"">b</item><item id=""9"">x&lt;y</item><item id=""9"">x&lt;y</item>", CStr(ZENLANIX.Xml.GetInnerXML(Root)))
            ' First still names the original item, now second, and its text is replaced with a
            ' child element.
            ZENLANIX.Xml.SetInnerXML(First, "<sub/>")
            Dim File = IO.Path.Combine(TempFolder(), "doc.xml")
            Assert.Equal("True", CStr(ZENLANIX.Xml.SaveDocument(Doc, File)))
            ZENLANIX.Xml.CloseDocument(Doc)
            ' After CloseDocument, a handle into that document gives "".
            Assert.Equal("", CStr(ZENLANIX.Xml.GetInnerXML(First)))
            Dim Loaded = ZENLANIX.Xml.LoadXMLFile(File)
            ' "//item[sub]" finds the one item with a sub child. The reloaded element prints as
            ' "<sub />".
            Assert.Equal("<item id=""9""><sub /></item>", CStr(ZENLANIX.Xml.GetOuterXML(ZENLANIX.Xml.GetNode(Loaded, "//item[sub]"))))
            ' A file that does not exist gives "" instead of a document handle.
            Assert.Equal("", CStr(ZENLANIX.Xml.LoadXMLFile(IO.Path.Combine(TempFolder(), "missing.xml"))))
        End Sub)
    End Sub
End Module
