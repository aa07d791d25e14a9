Imports Microsoft.SmallBasic.Library
Imports Xunit

Public Class DebugAndKeyboardTests
    <Fact>
    Public Sub LogsToTheNextFreeAppLogFile()
        ' The log goes to the current directory as AppLog_N.log, with N the first free number.
        ' AppLog_1 already exists here, so AppLog_2 is expected.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "zenlanix-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "AppLog_1.log"), "")
        Dim Log As New IO.FileInfo(IO.Path.Combine(Folder, "AppLog_2.log"))
        Dim Previous As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Folder
        Try
            ZENLANIX.Debug.EnableLog()
            ZENLANIX.Debug.Log("started")
            ' Mono refuses to open the file while the log holds it, so its length tells what was written.
            Log.Refresh()
            Dim Written As Long = Log.Length
            ' The line written holds more than the message and the "(Thread: )" label, so
            ' something is written inside the brackets too.
            Assert.True(Written > "started (Thread: )".Length)
            ZENLANIX.Debug.DisableLog()
            ZENLANIX.Debug.Log("hidden")
            Log.Refresh()
            ' After DisableLog, Log writes nothing, so the length stays the same.
            Assert.Equal(Written, Log.Length)
        Finally
            ' The current directory is process-wide, so it is restored for the other tests.
            Environment.CurrentDirectory = Previous
        End Try
    End Sub

    <Fact>
    Public Sub ReportsTheKeyboardState()
        ' No window is open, so no modifier key reads as pressed.
        Assert.Equal("False", FCKeyboard.IsShiftPressed.ToString())
        Assert.Equal("False", FCKeyboard.IsControlPressed.ToString())
        Assert.Equal("False", FCKeyboard.IsAltPressed.ToString())
        ' LastReceivedKey must pass the window's LastKey through unchanged.
        Assert.Equal(GraphicsWindow.LastKey, FCKeyboard.LastReceivedKey)
    End Sub
End Class
