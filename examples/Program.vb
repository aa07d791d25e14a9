Imports Microsoft.SmallBasic.Library
Imports ZENLANIX

''' <summary>
''' Plays the Small Basic host's part: calls the library with Primitive values, as a program compiled
''' by Small Basic does, and prints what comes back.
''' </summary>
Module Program
    ''' <summary>
    ''' Args(0) is the XML file, Args(1) the XPath, Args(2) the data file, and Args(3) onward the
    ''' values; the four parts run in order, and each uses only handles and names that it created
    ''' itself.
    ''' </summary>
    Sub Main(Args As String())
        If Args.Length < 4 Then
            Console.WriteLine("usage: Example.exe XMLFILE XPATH DATAFILE VALUE [VALUE ...]")
            Environment.Exit(1)
        End If
        ZENLANIX.Debug.EnableLog()

        Dim Doc As Primitive = FCXml.LoadXMLFile(Args(0))
        ' GetNodes returns a Small Basic array of node handles, and ConvertToMap turns that text
        ' back into index/handle pairs in the array's order.
        Dim Nodes As Dictionary(Of Primitive, Primitive) = Primitive.ConvertToMap(FCXml.GetNodes(Doc, Args(1)))
        ZENLANIX.Debug.Log(Args(1) & " found " & Nodes.Count & " nodes in " & Args(0))
        For Each Node As Primitive In Nodes.Values
            Show("node " & Node.ToString(), FCXml.GetNodeName(Node) & " = " & FCXml.GetInnerText(Node))
        Next
        If Nodes.Count > 0 Then
            FCXml.SetAttribute(Nodes(0), "seen", "yes")
        End If
        ' ChangeExtension replaces only the last extension, so "books.xml" gives "books.saved.xml"
        ' and the source file is left untouched.
        Dim SavedXml As String = IO.Path.ChangeExtension(Args(0), ".saved.xml")
        Show("saved to " & SavedXml, FCXml.SaveDocument(Doc, SavedXml))
        ' Closing comes after saving because, once the document is closed, its node handles give
        ' empty text and SaveDocument gives "False".
        FCXml.CloseDocument(Doc)

        Dim Values As New Dictionary(Of Primitive, Primitive)
        ' Args(3) becomes index 1 of the array. The same value is also pushed on the "values"
        ' stack, so the last value ends up on top.
        For i As Integer = 3 To Args.Length - 1
            Values(i - 2) = Args(i)
            Stack.PushValue("values", Args(i))
        Next
        ' "true" erases any earlier content of the file. Nothing reaches the disk until
        ' CloseDataFile, and WriteStack empties the "values" stack.
        Dim Writer As Primitive = FCDataFile.CreateNewFileWriter(Args(2), "true")
        FCDataFile.WriteVariable(Writer, Args(3))
        FCDataFile.WriteArray(Writer, Primitive.ConvertFromMap(Values))
        FCDataFile.WriteStack(Writer, "values")
        FCDataFile.CloseDataFile(Writer)
        Dim Reader As Primitive = FCDataFile.CreateNewFileReader(Args(2))
        ' Records come back in the order they were written, and ReadType names the kind of the
        ' next one; each case reads exactly one record, which moves the reader to the record after
        ' it.
        While FCDataFile.CanReadAnything(Reader)
            Select Case FCDataFile.ReadType(Reader).ToString()
                Case "Variable"
                    Show("variable", FCDataFile.ReadVariable(Reader))
                Case "Array"
                    For Each Entry In Primitive.ConvertToMap(FCDataFile.ReadArray(Reader))
                        Show("array[" & Entry.Key.ToString() & "]", Entry.Value)
                    Next
                Case "Stack"
                    ' The stack is rebuilt with the same top, so popping shows the last value
                    ' pushed first.
                    FCDataFile.ReadStack(Reader, "read")
                    While Stack.GetCount("read") > 0
                        Show("stack", Stack.PopValue("read"))
                    End While
            End Select
        End While
        FCDataFile.CloseDataFile(Reader)

        ' The setting is written to a file beside the entry assembly, so it outlives this run.
        FCSettings.Set("first", Args(3))
        Show("setting first", FCSettings.Get("first"))
        Show("setting file", FCSettings.SettingFile)

        Show("shift", FCKeyboard.IsShiftPressed)
        Show("control", FCKeyboard.IsControlPressed)
        Show("alt", FCKeyboard.IsAltPressed)
        Show("last key", FCKeyboard.LastReceivedKey)

        ZENLANIX.Debug.DisableLog()
    End Sub

    Private Sub Show(Label As String, Value As Primitive)
        Console.WriteLine(Label & ": " & Value.ToString())
    End Sub
End Module
