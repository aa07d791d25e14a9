Imports Microsoft.SmallBasic.Library
Imports Xunit

Public Class XmlTests
    ''' <summary>
    ''' Two books, where the second also holds a comment node, so the text, XML and node-value reads
    ''' differ for it.
    ''' </summary>
    Private Const Books As String = "<shelf><book id=""1"">Dune</book><book id=""2"">Emma<!--note--></book></shelf>"

    Private Shared Function Nodes(Doc As Primitive, XPath As String) As List(Of Primitive)
        Return Primitive.ConvertToMap(FCXml.GetNodes(Doc, XPath)).Values.ToList()
    End Function

    <Fact>
    Public Sub LoadsFromAFileOrAString()
        Dim Path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(Path, Books)
        Dim FromFile As Primitive = FCXml.LoadXMLFile(Path)
        Dim FromString As Primitive = FCXml.LoadXMLString(Books)
        Assert.StartsWith("OBJ://", FromFile.ToString())
        ' Each load gets its own handle, even for identical content.
        Assert.NotEqual(FromFile, FromString)
        Assert.Equal("Dune", FCXml.GetInnerText(FCXml.GetNode(FromFile, "//book")).ToString())
        ' Malformed XML gives "" instead of throwing.
        Assert.Equal("", FCXml.LoadXMLString("<shelf>").ToString())
    End Sub

    <Fact>
    Public Sub FindsNodesByXPath()
        Dim Doc As Primitive = FCXml.LoadXMLString(Books)
        Dim Found As List(Of Primitive) = Nodes(Doc, "//book")
        Assert.Equal(2, Found.Count)
        Assert.Equal("Emma", FCXml.GetInnerText(Found(1)).ToString())
        ' A node found by two different queries gets the same handle text, so the handles compare
        ' equal.
        Assert.Equal(Found(1), FCXml.GetNode(Doc, "//book[@id='2']"))
        ' A query that matches nothing gives "".
        Assert.Equal("", FCXml.GetNode(Doc, "//magazine").ToString())
        ' An XPath given with a node handle is evaluated relative to that node.
        Assert.Equal(Found, Nodes(FCXml.GetNode(Doc, "/shelf"), "book"))
    End Sub

    <Fact>
    Public Sub ReadsANode()
        Dim Doc As Primitive = FCXml.LoadXMLString(Books)
        Dim Emma As Primitive = FCXml.GetNode(Doc, "//book[2]")
        Assert.Equal("<book id=""2"">Emma<!--note--></book>", FCXml.GetOuterXML(Emma).ToString())
        Assert.Equal("Emma<!--note-->", FCXml.GetInnerXML(Emma).ToString())
        Assert.Equal("book", FCXml.GetNodeName(Emma).ToString())
        Assert.Equal("2", FCXml.GetAttribute(Emma, "id").ToString())
        ' A comment's value is its text without the delimiters.
        Assert.Equal("note", FCXml.GetNodeValue(FCXml.GetNode(Doc, "//comment()")).ToString())
    End Sub

    <Fact>
    Public Sub ChangesTheTree()
        Dim Doc As Primitive = FCXml.LoadXMLString(Books)
        Dim Shelf As Primitive = FCXml.GetNode(Doc, "/shelf")
        Dim Dune As Primitive = FCXml.GetNode(Doc, "//book[1]")
        Dim Emma As Primitive = FCXml.GetNode(Doc, "//book[2]")
        FCXml.SetInnerText(Dune, "Dune Messiah")
        FCXml.SetAttribute(Dune, "read", "yes")
        FCXml.SetNodeValue(FCXml.GetNode(Doc, "//comment()"), "lent")
        ' SetInnerXML replaces all of Emma's content, so the comment edited just above disappears.
        FCXml.SetInnerXML(Emma, "<title>Emma</title>")
        ' A deleted node is removed from the tree, but its handle still reads it with its changes.
        FCXml.DeleteNode(Dune)
        Assert.Equal("<book id=""2""><title>Emma</title></book>", FCXml.GetInnerXML(Shelf).ToString())
        Assert.Equal("<book id=""1"" read=""yes"">Dune Messiah</book>", FCXml.GetOuterXML(Dune).ToString())
    End Sub

    <Fact>
    Public Sub InsertsACopyAtTheGivenPosition()
        Dim Doc As Primitive = FCXml.LoadXMLString("<r><a/><b/><m/></r>")
        Dim Root As Primitive = FCXml.GetNode(Doc, "/r")
        Dim Mark As Primitive = FCXml.GetNode(Doc, "/r/m")
        ' Position 1 inserts before the second child. The mark stays where it was, since a copy is
        ' what gets inserted.
        FCXml.InsertCopyOfNode(Root, Mark, 1)
        Assert.Equal("<a /><m /><b /><m />", FCXml.GetInnerXML(Root).ToString())
        ' A position of -1 and one past the end both append at the end.
        FCXml.InsertCopyOfNode(Root, Mark, -1)
        FCXml.InsertCopyOfNode(Root, Mark, 9)
        Assert.Equal("<a /><m /><b /><m /><m /><m />", FCXml.GetInnerXML(Root).ToString())
    End Sub

    <Fact>
    Public Sub SavesAndCloses()
        Dim Doc As Primitive = FCXml.LoadXMLString(Books)
        Dim Dune As Primitive = FCXml.GetNode(Doc, "//book")
        FCXml.SetAttribute(Dune, "read", "yes")
        Dim Path As String = IO.Path.GetTempFileName()
        Assert.Equal("True", FCXml.SaveDocument(Doc, Path).ToString())
        Assert.Contains("read=""yes""", IO.File.ReadAllText(Path))
        FCXml.CloseDocument(Doc)
        ' After closing, node handles of that document give "".
        Assert.Equal("", FCXml.GetInnerText(Dune).ToString())
        Assert.Equal("False", FCXml.SaveDocument(Doc, Path).ToString())
    End Sub

    <Fact>
    Public Sub NodeHandlesNameTheDocumentAndKeepTheirIndex()
        Dim Doc As Primitive = FCXml.LoadXMLString(Books)
        Dim Emma As Primitive = FCXml.GetNode(Doc, "//book[2]")
        Assert.Equal("XML://" & Doc.ToString().Substring(6) & "/0", Emma.ToString())
        ' The same node found again keeps its index.
        Assert.Equal(Emma, Nodes(Doc, "//book")(1))
        Assert.Equal("XML://" & Doc.ToString().Substring(6) & "/1", FCXml.GetNode(Doc, "//book[1]").ToString())
        ' "." from a node handle gives that same node.
        Assert.Equal("2", FCXml.GetAttribute(FCXml.GetNode(Emma, "."), "id").ToString())
    End Sub
End Class
