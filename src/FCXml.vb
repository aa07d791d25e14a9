Imports System.Xml
Imports Microsoft.SmallBasic.Library

<SmallBasicType()>
Public Module FCXml
    ''' <summary>
    ''' Maps each document handle to the nodes handed out for it; a node's list position is the
    ''' index in its reference, so entries are only appended, never reordered.
    ''' </summary>
    Private XMLNodes As New Dictionary(Of String, List(Of XmlNode))()

    Friend Function [GetNode](ByVal NodeName As String) As XmlNode
        Try
            Select Case NodeName.Substring(0, 6)
                Case "XML://"
                    Dim nName As String = NodeName.Substring(6)
                    Dim slashindex As Integer = nName.IndexOf("/")
                    Dim objName As String = "OBJ://" & nName.Substring(0, slashindex)
                    ' Val reads the leading number, so a non-numeric index becomes 0.
                    Dim index As Integer = CInt(Val(nName.Substring(slashindex + 1)))
                    Return XMLNodes(objName)(index)
                Case "OBJ://"
                    Return DirectCast(FCInterop.ValueOf(NodeName), XmlNode)
                Case Else
                    Return Nothing
            End Select
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A node already registered gets its existing index back, provided CreateHandleFor gives the
    ''' same handle for the same document. A Nothing node throws here, which the public callers
    ''' catch.
    ''' </summary>
    Friend Function CreateRequestForNode(ByVal XMLNode As XmlNode) As String
        Dim doc As XmlDocument = XMLNode.OwnerDocument
        Dim docH As String = CStr(FCInterop.CreateHandleFor(doc))
        Dim nodeList As List(Of XmlNode) = Nothing
        If Not XMLNodes.TryGetValue(docH, nodeList) Then
            nodeList = New List(Of XmlNode)()
            XMLNodes.Add(docH, nodeList)
        End If

        If XMLNodes(docH).Contains(XMLNode) Then
            Return "XML://" & docH.Substring(6) & "/" & CStr(XMLNodes(docH).IndexOf(XMLNode))
        End If

        Dim index As Integer = nodeList.Count
        nodeList.Add(XMLNode)
        Return "XML://" & docH.Substring(6) & "/" & CStr(index)
    End Function

    Public Function LoadXMLFile(ByVal FileName As Primitive) As Primitive
        Try
            Dim doc As New XmlDocument
            ' With no resolver, external DTDs and entities are not fetched.
            doc.XmlResolver = Nothing
            doc.Load(CStr(FileName))
            Return FCInterop.CreateHandleFor(doc)
        Catch
            Return Nothing
        End Try
    End Function

    Public Function LoadXMLString(ByVal XML As Primitive) As Primitive
        Try
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.LoadXml(CStr(XML))
            Return FCInterop.CreateHandleFor(doc)
        Catch
            Return Nothing
        End Try
    End Function

    Public Function SaveDocument(ByVal DocH As Primitive, ByVal FileName As Primitive) As Primitive
        Try
            Dim doc As XmlDocument = DirectCast(FCInterop.ValueOf(DocH), XmlDocument)
            doc.Save(CStr(FileName))
            Return "True"
        Catch ex As Exception
            Return "False"
        End Try
    End Function

    Public Sub CloseDocument(ByVal DocH As Primitive)
        Try
            ' If releasing throws, the node list is kept; once removed, references into this
            ' document no longer resolve.
            FCInterop.ReleaseObject(DocH)
            XMLNodes.Remove(CStr(DocH))
        Catch
        End Try
    End Sub

    Public Function GetNode(ByVal DocumentOrNode As Primitive, ByVal XPath As Primitive) As Primitive
        Try
            Dim Node As XmlNode = GetNode(CStr(DocumentOrNode))
            ' An XPath with no match gives Nothing, which makes CreateRequestForNode throw, so the
            ' result is an empty string.
            Return CreateRequestForNode(Node.SelectSingleNode(XPath.ToString()))
        Catch
            Return ""
        End Try
    End Function

    Public Function GetNodes(ByVal DocumentOrNode As Primitive, ByVal XPath As Primitive) As Primitive
        Try
            ' The root may be a document handle or a node handle, as in GetNode.
            Dim nRoot As XmlNode = GetNode(CStr(DocumentOrNode))
            Dim nodeList As XmlNodeList = nRoot.SelectNodes(CStr(XPath))
            Dim count As Integer = nodeList.Count
            ' Keys run from 0, so two matches give an array with indexes 0 and 1; no match gives
            ' an empty array.
            Dim nodeMap As New Dictionary(Of Primitive, Primitive)()
            For i As Integer = 0 To count - 1
                nodeMap(i) = CreateRequestForNode(nodeList(i))
            Next
            Return Primitive.ConvertFromMap(nodeMap)
        Catch
            Return 0
        End Try
    End Function

    Public Function GetOuterXML(ByVal NodeName As Primitive) As Primitive
        Try
            Dim Node As XmlNode = GetNode(CStr(NodeName))
            Return Node.OuterXml
        Catch
            Return ""
        End Try
    End Function

    Public Function GetInnerXML(ByVal NodeName As Primitive) As Primitive
        Try
            Dim Node As XmlNode = GetNode(CStr(NodeName))
            Return Node.InnerXml
        Catch
            Return ""
        End Try
    End Function

    Public Function GetInnerText(ByVal NodeName As Primitive) As Primitive
        Try
            Dim Node As XmlNode = GetNode(CStr(NodeName))
            Return Node.InnerText
        Catch
            Return ""
        End Try
    End Function

    Public Function GetNodeValue(ByVal NodeName As Primitive) As Primitive
        Try
            Dim Node As XmlNode = GetNode(CStr(NodeName))
            ' Elements have no value of their own; text and attribute nodes do.
            Return Node.Value
        Catch
            Return ""
        End Try
    End Function

    Public Function GetNodeName(ByVal NodeName As Primitive) As Primitive
        Try
            Dim Node As XmlNode = GetNode(CStr(NodeName))
            Return Node.Name
        Catch
            Return ""
        End Try
    End Function

    Public Function GetAttribute(ByVal NodeName As Primitive, ByVal AttributeName As Primitive) As Primitive
        Try
            ' A non-element fails the cast and gives an empty string, as does a missing attribute.
            Return CType(GetNode(CStr(NodeName)), XmlElement).GetAttribute(CStr(AttributeName))
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    Public Sub SetInnerXML(ByVal NodeName As Primitive, ByVal Value As Primitive)
        Try
            Dim Node As XmlNode = GetNode(CStr(NodeName))
            Node.InnerXml = CStr(Value)
        Catch
        End Try
    End Sub

    Public Sub SetInnerText(ByVal NodeName As Primitive, ByVal Value As Primitive)
        Try
            Dim Node As XmlNode = GetNode(CStr(NodeName))
            Node.InnerText = CStr(Value)
        Catch
        End Try
    End Sub

    Public Sub SetNodeValue(ByVal NodeName As Primitive, ByVal Value As Primitive)
        Try
            Dim Node As XmlNode = GetNode(CStr(NodeName))
            Node.Value = CStr(Value)
        Catch
        End Try
    End Sub


    Public Sub SetAttribute(ByVal NodeName As Primitive, ByVal AttributeName As Primitive, ByVal AttributeValue As Primitive)
        Try
            Dim Node As XmlElement = CType(GetNode(CStr(NodeName)), XmlElement)
            Node.SetAttribute(CStr(AttributeName), CStr(AttributeValue))
        Catch Ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deep-copies the node; a Position of -1 or at least the child count appends, a smaller one
    ''' inserts before that child, so with three children 1 puts the copy second and 5 puts it last.
    ''' </summary>
    Public Sub InsertCopyOfNode(ByVal NewParentNode As Primitive, ByVal NodeToCopy As Primitive, ByVal Position As Primitive)
        Try
            Dim parentnode As XmlNode = GetNode(CStr(NewParentNode))
            Dim nodeToClone As XmlNode = GetNode(CStr(NodeToCopy))
            If Position.ToString() = "-1" Then
                parentnode.AppendChild(nodeToClone.CloneNode(True))
                Return
            Else
                Dim pos As Integer = CInt(Val(Position.ToString()))
                If pos < parentnode.ChildNodes.Count Then
                    parentnode.InsertBefore(nodeToClone.CloneNode(True), parentnode.ChildNodes(pos))
                Else
                    parentnode.AppendChild(nodeToClone.CloneNode(True))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DeleteNode(ByVal Node As Primitive)
        Try
            Dim n As XmlNode = GetNode(CStr(Node))
            ' A parentless node, such as the document or an attribute, throws and stays; a removed
            ' node stays registered, so its reference still resolves to the detached node.
            n.ParentNode.RemoveChild(n)
        Catch
        End Try
    End Sub
End Module
