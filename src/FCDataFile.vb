Imports System.Xml
Imports Microsoft.SmallBasic.Library

<SmallBasicType()> _
Public Module FCDataFile
    Friend Files As New List(Of IDataFile)

    Public Function CreateNewFileWriter(File As Primitive, ErraseData As Primitive) As Primitive
        Files.Add(New DataFile_WRITE(CType(File, String), ErraseData))
        ' IDs are never reused, because a closed file's slot is set to Nothing instead of removed.
        Return Files.Count - 1
    End Function

    Public Function CreateNewFileReader(File As Primitive) As Primitive
        Files.Add(New DataFile_READ(CType(File, String)))
        Return Files.Count - 1
    End Function

    Public Function CloseDataFile(DataFileID As Primitive) As Primitive
        ' Closing an ID twice throws NullReferenceException, and an out-of-range ID throws as
        ' well.
        Files(DataFileID).Close()
        ' The slot is kept so that the IDs of files opened later stay valid.
        Files(DataFileID) = Nothing
    End Function

    Public Function ReadType(DataFileID As Primitive) As Primitive
        ' ElementAtOrDefault turns an unknown or closed ID into "None" or "". The Write functions
        ' index Files directly instead, so an out-of-range ID throws there.
        Dim MyFile As IDataFile = Files.ElementAtOrDefault(DataFileID)
        If (MyFile Is Nothing) Then
            Return "None"
        End If
        If (MyFile.CanRead = False) Then
            Return "None"
        End If
        ' Only DataFile_READ reports CanRead as True, so this cast always succeeds.
        Return CType(MyFile, DataFile_READ).ReadType
    End Function

    Public Function ReadVariable(DataFileID As Primitive) As Primitive
        Dim MyFile As IDataFile = Files.ElementAtOrDefault(DataFileID)
        If (MyFile Is Nothing) Then
            Return ""
        End If
        If (MyFile.CanRead = False) Then
            Return ""
        End If
        Return CType(MyFile, DataFile_READ).ReadVariable
    End Function

    Public Function ReadArray(DataFileID As Primitive) As Primitive
        Dim MyFile As IDataFile = Files.ElementAtOrDefault(DataFileID)
        If (MyFile Is Nothing) Then
            Return ""
        End If
        If (MyFile.CanRead = False) Then
            Return ""
        End If
        Return CType(MyFile, DataFile_READ).ReadArray
    End Function

    Public Function ReadStack(DataFileID As Primitive, StackName As Primitive) As Primitive
        Dim MyFile As IDataFile = Files.ElementAtOrDefault(DataFileID)
        If (MyFile Is Nothing) Then
            Return ""
        End If
        If (MyFile.CanRead = False) Then
            Return ""
        End If
        Dim CMyFile As DataFile_READ = CType(MyFile, DataFile_READ)
        Dim Values As String() = CMyFile.ReadStack
        ' The writer ends every value with a newline, so the last split entry is empty and is
        ' skipped. Values are pushed from last to first: a stack pushed A, B, C is written C, B,
        ' A, and reading it back leaves C on top again.
        If (Values.Length > 1) Then
            For _i As Integer = Values.Length - 2 To 0 Step -1
                Stack.PushValue(StackName, Values(_i))
            Next
        End If
        ' Returns "True" even when the current entry was not a stack and nothing was pushed.
        Return "True"
    End Function

    Public Function CanReadAnything(DataFileID As Primitive) As Primitive
        Return (ReadType(DataFileID).ToString <> "None")
    End Function

    Public Function WriteVariable(DataFileID As Primitive, Variable As Primitive) As Primitive
        Dim MyFile As IDataFile = Files(DataFileID)
        If (MyFile Is Nothing) Then
            Return "False"
        End If
        If (MyFile.CanWrite = False) Then
            Return "False"
        End If
        Dim CMyFile As DataFile_WRITE = CType(MyFile, DataFile_WRITE)
        CMyFile.WriteVariable(CType(Variable, String))
        Return "True"
    End Function

    Public Function WriteArray(DataFileID As Primitive, Array As Primitive) As Primitive
        Dim MyFile As IDataFile = Files(DataFileID)
        If (MyFile Is Nothing) Then
            Return "False"
        End If
        If (MyFile.CanWrite = False) Then
            Return "False"
        End If
        Dim CMyFile As DataFile_WRITE = CType(MyFile, DataFile_WRITE)
        CMyFile.WriteArray(FCInterop.GetDictionnaryFromPrimitive(Array))
        Return "True"
    End Function

    Public Function WriteStack(DataFileID As Primitive, StackName As Primitive) As Primitive
        Dim MyFile As IDataFile = Files(DataFileID)
        If (MyFile Is Nothing) Then
            Return "False"
        End If
        If (MyFile.CanWrite = False) Then
            Return "False"
        End If
        Dim CMyFile As DataFile_WRITE = CType(MyFile, DataFile_WRITE)
        ' An empty stack gives a zero-length array and writes an empty Stack element.
        Dim StackDatas(Stack.GetCount(StackName) - 1) As String
        For _i As Integer = 0 To StackDatas.Length - 1
            ' Popping empties the named stack. Index 0 receives the top value.
            StackDatas(_i) = CType(Stack.PopValue(StackName), String)
        Next
        CMyFile.WriteStack(StackDatas)
        Return "True"
    End Function
End Module

Friend Class DataFile_READ
    Implements IDataFile

    Private XML As XmlDocument
    Private CurrentNode As XmlNode
    ''' <summary>
    ''' Initialize a new DataFile READER
    ''' </summary>
    ''' <param name="FilePath">The path where the file can be found</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal FilePath As String)
        ' A missing or malformed file does not throw. CurrentNode stays Nothing, so CanRead is
        ' False.
        On Error Resume Next
        Me._FilePath = FilePath
        XML = New XmlDocument
        ' Without a resolver, loading does not fetch external DTDs or entities.
        XML.XmlResolver = Nothing
        XML.Load(FilePath)
        If Not XML Is Nothing Then
            If Not XML.DocumentElement Is Nothing Then
                If XML.DocumentElement.Name = "SBDataFile" Then
                    ' Reading starts at the first child, and only when the root element is
                    ' SBDataFile.
                    CurrentNode = XML.DocumentElement.FirstChild
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Indicates that the file can be readed by this DataFile
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanRead As Boolean Implements IDataFile.CanRead
        Get
            If XML Is Nothing Then
                Return False
            End If
            If CurrentNode Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Indicates that the file can be written by this DataFile
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanWrite As Boolean Implements IDataFile.CanWrite
        Get
            Return False
        End Get
    End Property

    Dim _FilePath As String
    ''' <summary>
    ''' Return the file path of the DataFile
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FilePath As String Implements IDataFile.FilePath
        Get
            Return _FilePath
        End Get
    End Property

    ''' <summary>
    ''' Read and return the data type informed
    ''' </summary>
    ''' <returns>Variable, Stack, Array or None if the type cannot be identified</returns>
    ''' <remarks></remarks>
    Public Function ReadType() As String
        Try
            ' The element name serves as the type: Variable, Stack or Array. When no current node
            ' is left, the NullReferenceException is caught and reported as "None".
            Return CurrentNode.Name
        Catch ex As Exception
            Return "None"
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of the current Variable and then moves to the next data
    ''' </summary>
    ''' <returns>The value of the current Variable</returns>
    ''' <remarks></remarks>
    Public Function ReadVariable() As String
        Dim Results As String = ""
        If (ReadType() = "Variable") Then
            Results = System.Uri.UnescapeDataString(CurrentNode.InnerXml)
        End If
        ' The cursor advances even when the current entry is not a Variable, so a read with the
        ' wrong type skips that entry.
        Try
            CurrentNode = CurrentNode.NextSibling
        Catch ex As Exception
            CurrentNode = Nothing
        End Try
        Return Results
    End Function

    ''' <summary>
    ''' Return the list of values contained in the current stack and then moves to the next data
    ''' </summary>
    ''' <returns>The list of values for this stack</returns>
    ''' <remarks></remarks>
    Public Function ReadStack() As String()
        Dim Results(-1) As String
        If (ReadType() = "Stack") Then
            Results = CurrentNode.InnerXml.Split(New String() {vbNewLine}, StringSplitOptions.None)
            For _i As Integer = 0 To Results.Length - 1
                Results(_i) = Uri.UnescapeDataString(Results(_i))
            Next
        End If
        Try
            CurrentNode = CurrentNode.NextSibling
        Catch ex As Exception
            CurrentNode = Nothing
        End Try
        Return Results
    End Function

    ''' <summary>
    ''' Read the current Array data and moves to the next data
    ''' </summary>
    ''' <returns>A Map containing the Array datas</returns>
    ''' <remarks></remarks>
    Public Function ReadArray() As Primitive
        Dim Results As New Dictionary(Of Primitive, Primitive)
        If (ReadType() = "Array") Then
            Dim Values() As String = CurrentNode.InnerXml.Split(New String() {vbNewLine}, StringSplitOptions.None)
            For _i As Integer = 0 To Values.Length - 1
                Try
                    ' Each line is split at the first '=' only. The writer escapes both key and
                    ' value, so that first '=' is the separator.
                    Dim Splitted() As String = Values(_i).Split(New Char() {"="c}, 2)
                    ' A line with no '=' (such as the trailing empty one) and a duplicate key both
                    ' throw here and are skipped. For a duplicate key, the first value wins.
                    Results.Add(Uri.UnescapeDataString(Splitted(0)),
                                Uri.UnescapeDataString(Splitted(1)))
                Catch ex As Exception
                    'Variable ignorée
                End Try
            Next
        End If
        Try
            CurrentNode = CurrentNode.NextSibling
        Catch ex As Exception
            CurrentNode = Nothing
        End Try
        Return Primitive.ConvertFromMap(Results)
    End Function

    ''' <summary>
    ''' Close the file by releasing its handle
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close() Implements IDataFile.Close
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub

End Class

Friend Class DataFile_WRITE
    Implements IDataFile

    Private XML As XmlDocument
    Private CurrentNode As XmlNode

    ''' <summary>
    ''' Initialize a new DataFile WRITER
    ''' </summary>
    ''' <param name="FilePath">The path where the file will be writed</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal FilePath As String, ErraseData As Primitive)
        On Error Resume Next
        Me._FilePath = FilePath
        XML = New XmlDocument
        XML.XmlResolver = Nothing
        ' Any value other than "true" or "yes" (in any case) keeps the existing content, and new
        ' data is appended after it.
        If (ErraseData.ToString.ToLower <> "true") AndAlso (ErraseData.ToString.ToLower <> "yes") Then
            ' Because of On Error Resume Next, a missing or unreadable file falls through to a
            ' fresh document below.
            XML.Load(FilePath)
            If Not XML Is Nothing Then
                If Not XML.DocumentElement Is Nothing Then
                    If XML.DocumentElement.Name = "SBDataFile" Then
                        Exit Sub
                    End If
                End If
            End If
            ' An existing file whose root is not SBDataFile is replaced by an empty data file when
            ' Close saves.
            XML = New XmlDocument
            XML.LoadXml("<SBDataFile></SBDataFile>")
            Exit Sub
        End If
        XML.LoadXml("<SBDataFile></SBDataFile>")
    End Sub

    ''' <summary>
    ''' Indicates that the file can be readed by this DataFile
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanRead As Boolean Implements IDataFile.CanRead
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Indicates that the file can be written by this DataFile
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CanWrite As Boolean Implements IDataFile.CanWrite
        Get
            Return (XML IsNot Nothing)
        End Get
    End Property

    Dim _FilePath As String
    ''' <summary>
    ''' Return the file path of the DataFile
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FilePath As String Implements IDataFile.FilePath
        Get
            Return _FilePath
        End Get
    End Property

    ''' <summary>
    ''' Write the value to a / the variable
    ''' </summary>
    ''' <param name="Data">The value to write</param>
    ''' <remarks></remarks>
    Public Sub WriteVariable(Data As String)
        With XML.DocumentElement
            ' EscapeDataString keeps the data from being parsed as markup. Appending to InnerXml
            ' reparses the whole content on every write.
            .InnerXml &= "<Variable>" + System.Uri.EscapeDataString(Data) + "</Variable>"
        End With
    End Sub

    ''' <summary>
    ''' Write the stack to the datafile
    ''' </summary>
    ''' <param name="Data">The stack's values</param>
    ''' <remarks></remarks>
    Public Sub WriteStack(Data() As String)
        Dim TmpText As New System.Text.StringBuilder("<Stack>")
        For Each _current As String In Data
            ' Every value, including the last, is followed by a newline. The reader relies on this
            ' and drops the final empty entry.
            TmpText.Append(System.Uri.EscapeDataString(_current) & vbNewLine)
        Next
        TmpText.AppendLine("</Stack>")
        With XML.DocumentElement
            .InnerXml &= TmpText.ToString
        End With
    End Sub

    ''' <summary>
    ''' Write an array to the datafile
    ''' </summary>
    ''' <param name="Data">The map containing the array's values</param>
    ''' <remarks></remarks>
    Public Sub WriteArray(Data As Dictionary(Of Primitive, Primitive))
        Dim TmpText As New System.Text.StringBuilder("<Array>")
        For Each _current As Primitive In Data.Keys
            ' Each entry is written as one line, escaped key = escaped value.
            TmpText.Append(System.Uri.EscapeDataString(CType(_current, String)) + "=" + System.Uri.EscapeDataString(CType(Data(_current), String)) + vbNewLine)
        Next
        TmpText.AppendLine("</Array>")
        With XML.DocumentElement
            .InnerXml &= TmpText.ToString
        End With
    End Sub


    ''' <summary>
    ''' Close the file by releasing its handle and save its content
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close() Implements IDataFile.Close
        ' Nothing reaches the disk before Close, and the file is overwritten, not appended to. A
        ' writer that is never closed loses its data.
        My.Computer.FileSystem.WriteAllText(FilePath, XML.OuterXml, False)
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub

End Class
