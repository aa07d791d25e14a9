' Contract for an open data file: its path, read and write access, and closing.
Imports Microsoft.SmallBasic.Library

Friend Interface IDataFile
    ReadOnly Property FilePath() As String
    ReadOnly Property CanRead() As Boolean
    ReadOnly Property CanWrite() As Boolean

    Sub Close()
End Interface
