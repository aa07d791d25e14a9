Imports Xunit

Public Class SettingsTests
    <Fact>
    Public Sub KeepsSettingsBesideTheProgram()
        ' The settings file is shared with every test run beside the test runner's entry assembly,
        ' so each test starts by clearing it.
        FCSettings.ClearAll()
        Assert.Equal(Reflection.Assembly.GetEntryAssembly().Location & ".sbsettings", FCSettings.SettingFile.ToString())
        FCSettings.Set("player", "Ada")
        FCSettings.Set("player", "Grace")
        Assert.Equal("Grace", FCSettings.Get("player").ToString())
        ' Setting the same key twice leaves a single line in the file.
        Assert.Equal("player=Grace", IO.File.ReadAllText(FCSettings.SettingFile).Trim())
        FCSettings.ClearAll()
        Assert.Equal("", FCSettings.Get("player").ToString())
        Assert.Equal("", IO.File.ReadAllText(FCSettings.SettingFile))
    End Sub

    <Fact>
    Public Sub EscapesEachEntryAndAnEmptyValueRemovesIt()
        FCSettings.ClearAll()
        ' The key holds "=" and the value holds a line break, so both must be escaped in the file.
        FCSettings.Set("a=b", "line 1" & vbCrLf & "x=y")
        FCSettings.Set("gone", "soon")
        ' An empty value removes the entry instead of storing "".
        FCSettings.Set("gone", "")
        Assert.Equal("line 1" & vbCrLf & "x=y", FCSettings.Get("a=b").ToString())
        Assert.Equal("", FCSettings.Get("gone").ToString())
        ' The key and the value are each percent-escaped: "=" as %3D, a space as %20 and CR LF as
        ' %0D%0A. The removed key leaves no line.
        Assert.Equal("a%3Db=line%201%0D%0Ax%3Dy", IO.File.ReadAllText(FCSettings.SettingFile).Trim())
        FCSettings.ClearAll()
    End Sub
End Class
