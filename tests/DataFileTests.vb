Imports Microsoft.SmallBasic.Library
Imports Xunit

Public Class DataFileTests
    ''' <summary>
    ''' A new GUID in each name keeps the tests from sharing a file.
    ''' </summary>
    Private Shared Function TempPath() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "zenlanix-" & Guid.NewGuid().ToString("N") & ".sbd")
    End Function

    ''' <summary>
    ''' ErraseData is passed through as given. The result is whatever CloseDataFile returns.
    ''' </summary>
    Private Shared Function WriteVariables(Path As String, ErraseData As Primitive, ParamArray Values As String()) As Primitive
        Dim Id As Primitive = FCDataFile.CreateNewFileWriter(Path, ErraseData)
        For Each Value In Values
            FCDataFile.WriteVariable(Id, Value)
        Next
        Return FCDataFile.CloseDataFile(Id)
    End Function

    ''' <summary>
    ''' Every record is read as a variable until CanReadAnything reports "False", so use this only
    ''' on files of variables.
    ''' </summary>
    Private Shared Function ReadVariables(Path As String) As List(Of String)
        Dim Id As Primitive = FCDataFile.CreateNewFileReader(Path)
        Dim Values As New List(Of String)
        While FCDataFile.CanReadAnything(Id)
            Values.Add(FCDataFile.ReadVariable(Id))
        End While
        FCDataFile.CloseDataFile(Id)
        Return Values
    End Function

    <Fact>
    Public Sub WritesADataFile()
        Dim Path As String = TempPath()
        Stack.PushValue("written", "v")
        Dim Id As Primitive = FCDataFile.CreateNewFileWriter(Path, "true")
        ' Each write reports "True" as text.
        Assert.Equal("True", FCDataFile.WriteVariable(Id, "x").ToString())
        Assert.Equal("True", FCDataFile.WriteArray(Id, Primitive.ConvertFromMap(New Dictionary(Of Primitive, Primitive) From {{1, "a"}})).ToString())
        Assert.Equal("True", FCDataFile.WriteStack(Id, "written").ToString())
        ' Writes are held until CloseDataFile, so the file does not exist yet.
        Assert.False(IO.File.Exists(Path))
        FCDataFile.CloseDataFile(Id)
        Dim Root As XElement = XDocument.Load(Path).Root
        Assert.Equal("SBDataFile", Root.Name.LocalName)
        ' The root must be SBDataFile, with one child element per write, named after its kind and
        ' in write order.
        Assert.Equal({"Variable", "Array", "Stack"}, Root.Elements().Select(Function(E) E.Name.LocalName))
        ' Writing a stack pops it empty.
        Assert.Equal(0, CInt(Stack.GetCount("written")))
    End Sub

    <Fact>
    Public Sub ReadsBackInOrderWhateverTheTextHolds()
        Dim Path As String = TempPath()
        ' The keys and values contain "=", ";" and line breaks, so both Primitive's array escaping
        ' and the XML storage must carry them unchanged.
        Dim Written As New Dictionary(Of Primitive, Primitive) From {{"k=1;", "v" & vbCrLf & "w"}, {2, "x=y;z" & vbLf}}
        Stack.PushValue("saved", "bottom;=")
        Stack.PushValue("saved", "top" & vbCrLf)
        Dim Id As Primitive = FCDataFile.CreateNewFileWriter(Path, "true")
        FCDataFile.WriteVariable(Id, "a=b;c" & vbCrLf)
        FCDataFile.WriteArray(Id, Primitive.ConvertFromMap(Written))
        FCDataFile.WriteStack(Id, "saved")
        FCDataFile.CloseDataFile(Id)

        Id = FCDataFile.CreateNewFileReader(Path)
        Assert.Equal("Variable", FCDataFile.ReadType(Id).ToString())
        Assert.Equal("a=b;c" & vbCrLf, FCDataFile.ReadVariable(Id).ToString())
        Assert.Equal("Array", FCDataFile.ReadType(Id).ToString())
        ' The maps are compared as lists, so the order of the indices counts too.
        Assert.Equal(Written.ToList(), Primitive.ConvertToMap(FCDataFile.ReadArray(Id)).ToList())
        Assert.Equal("Stack", FCDataFile.ReadType(Id).ToString())
        Assert.Equal("True", FCDataFile.ReadStack(Id, "loaded").ToString())
        ' The top that was pushed last comes back on top, and the stack holds nothing more.
        Assert.Equal("top" & vbCrLf, Stack.PopValue("loaded").ToString())
        Assert.Equal("bottom;=", Stack.PopValue("loaded").ToString())
        Assert.Equal(0, CInt(Stack.GetCount("loaded")))
        FCDataFile.CloseDataFile(Id)
    End Sub

    <Fact>
    Public Sub ReadingPastTheEndOrAfterCloseGivesNothing()
        Dim Path As String = TempPath()
        WriteVariables(Path, "true", "only")
        Dim Id As Primitive = FCDataFile.CreateNewFileReader(Path)
        ' Asking for an array at a variable record gives "". The next assert shows that the record
        ' is still consumed, since ReadType then finds "None".
        Assert.Equal("", FCDataFile.ReadArray(Id).ToString())
        Assert.Equal("None", FCDataFile.ReadType(Id).ToString())
        Assert.Equal("False", FCDataFile.CanReadAnything(Id).ToString())
        Assert.Equal("", FCDataFile.ReadVariable(Id).ToString())
        FCDataFile.CloseDataFile(Id)
        ' A closed reader gives "None" and "" instead of throwing.
        Assert.Equal("None", FCDataFile.ReadType(Id).ToString())
        Assert.Equal("", FCDataFile.ReadStack(Id, "none").ToString())
    End Sub

    <Fact>
    Public Sub AppendsUnlessAskedToEraseWithTrueOrYes()
        Dim Path As String = TempPath()
        ' "no" appends to the file, while "YES" and "True" erase it, so the erase test ignores
        ' case.
        WriteVariables(Path, "true", "first")
        WriteVariables(Path, "no", "second")
        Assert.Equal({"first", "second"}, ReadVariables(Path))
        WriteVariables(Path, "YES", "third")
        Assert.Equal({"third"}, ReadVariables(Path))
        WriteVariables(Path, "True", "fourth")
        Assert.Equal({"fourth"}, ReadVariables(Path))
    End Sub

    <Fact>
    Public Sub AFileOfAnotherKindIsNeitherReadNorKept()
        Dim Path As String = TempPath()
        ' A file whose root is not SBDataFile yields no records, and even a non-erasing write
        ' replaces it rather than appending.
        IO.File.WriteAllText(Path, "<Other><Variable>x</Variable></Other>")
        Assert.Empty(ReadVariables(Path))
        WriteVariables(Path, "false", "mine")
        Assert.Equal({"mine"}, ReadVariables(Path))
        Assert.Equal("SBDataFile", XDocument.Load(Path).Root.Name.LocalName)
    End Sub
End Class
