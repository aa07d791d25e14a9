Imports System.IO
Imports Microsoft.SmallBasic.Library

''' <summary>
''' A class that defines functions to log information into AppLog_x files in order to debug your programs.
''' </summary>
''' <remarks></remarks>
<HideFromIntellisense()>
Public Module Debug
    Private _isLogEnabled As Boolean

    Private _file As StreamWriter

    ''' <summary>
    ''' Enables the application log.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnableLog()
        ' Enabling again after DisableLog keeps writing to the same file.
        If _file Is Nothing Then
            Dim _fileIndex As Integer = 1
            ' The first unused number is taken: with AppLog_1 and AppLog_2 present, AppLog_3 is
            ' created in the current directory.
            While FileIO.FileSystem.FileExists("AppLog_" & _fileIndex & ".log")
                _fileIndex += 1
            End While
            Dim _fileStream As New FileStream("AppLog_" & _fileIndex & ".log", FileMode.Create, FileAccess.Write)
            _file = New StreamWriter(_fileStream)
            ' The writer is never closed, so AutoFlush is what gets each line onto the disk.
            _file.AutoFlush = True
        End If
        _isLogEnabled = True
    End Sub

    ''' <summary>
    ''' Disables the application log.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DisableLog()
        _isLogEnabled = False
    End Sub

    ''' <summary>
    ''' Logs the specified message.
    ''' </summary>
    ''' <param name="Message"></param>
    ''' <remarks></remarks>
    Public Sub Log(ByVal Message As String)
        ' Log is a no-op until EnableLog has created the file.
        If _isLogEnabled Then
            _file.WriteLine(DateTime.Now.ToString() & " ( " & DateTime.Now.Millisecond & ") : " & Message & " (Thread: " & System.AppDomain.GetCurrentThreadId() & ")")
            For Each _thread As System.Diagnostics.ProcessThread In System.Diagnostics.Process.GetCurrentProcess().Threads
                ' Mono lists the threads without describing them: each entry is Nothing there.
                If _thread Is Nothing Then Continue For
                ' Ticks are 100 ns, so dividing by 1000 gives units of 100 µs. For example, 2 s of
                ' CPU time is 20,000,000 ticks and is logged as 20000.
                _file.WriteLine("    " & _thread.Id & ": " & CInt(_thread.TotalProcessorTime.Ticks / 1000) & " (" & CInt(_thread.PrivilegedProcessorTime.Ticks / 1000) & ")")
            Next
        End If
    End Sub
End Module
