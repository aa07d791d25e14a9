Imports System.IO
Imports System.Reflection
Imports Microsoft.SmallBasic.Library
Imports System.Text
Imports System.Collections.Generic

''' <summary>
''' FCSettings is a library that contains functions used to save / retrieve options into a file.
''' </summary>
''' <remarks></remarks>
<SmallBasicType()> _
Public Module FCSettings

  ''' <summary>
  ''' Must stay above Reg: fields initialize in order and LoadSettingFile reads this path, e.g.
  ''' Game.exe.sbsettings beside Game.exe.
  ''' </summary>
  Dim SF As String = Assembly.GetEntryAssembly.Location & ".sbsettings"
  Private Reg As Dictionary(Of String, String) = LoadSettingFile()

  ''' <summary>
  ''' Returns the path to the file used to save / retrieve options of a FCSettings.
  ''' </summary>
  ''' <remarks>Read Only.</remarks>
  Public ReadOnly Property SettingFile As Primitive
    Get
      Return SF
    End Get
  End Property

  ''' <summary>
  ''' Loads the options file.
  ''' </summary>
  ''' <returns>The settings by name, which Get reads.</returns>
  ''' <remarks></remarks>
  Private Function LoadSettingFile() As Dictionary(Of String, String)
    Try
      ' Created before reading, so a missing or unreadable file still yields an empty dictionary.
      Reg = New Dictionary(Of String, String)
      Dim txt As String = My.Computer.FileSystem.ReadAllText(SettingFile)

      ' Splitting on both CR and LF, dropping empties, accepts either line ending and skips blank
      ' lines.
      Dim Lines() As String = txt.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
      Dim line As String
      Dim LineSplited() As String
      For Each line In Lines
        Try
          LineSplited = line.Split(New Char() {"="c})
          ' A line without "=" or a repeated name throws; only that line is skipped, so the first
          ' occurrence wins.
          Reg.Add(Uri.UnescapeDataString(LineSplited(0)), Uri.UnescapeDataString(LineSplited(1)))
        Catch
        End Try
      Next
      Return Reg
    Catch
      Return Reg
    End Try
  End Function

  ''' <summary>
  ''' Saves settings in a text file.
  ''' </summary>
  ''' <remarks></remarks>
  Private Function SaveSettingFile() As Primitive
    Try
      Dim sb As New StringBuilder

      For Each key As String In Reg.Keys
        ' Escaping keeps "=", CR and LF in names or values from breaking the one-entry-per-line
        ' format.
        sb.AppendLine(Uri.EscapeDataString(key) & "=" & Uri.EscapeDataString(Reg(key)))
      Next

      My.Computer.FileSystem.WriteAllText(SettingFile, sb.ToString, False)
      Return "True"
    Catch ex As Exception
      Return "False"
    End Try
  End Function

  ''' <summary>
  ''' Returns the value of a setting saved.
  ''' </summary>
  ''' <param name="PropertyName">The property whose value you want to retrieve.</param>
  ''' <returns>Returns the value for a setting saved; otherwise a blank string.</returns>
  ''' <remarks>Read Only.</remarks>
  Public Function [Get](ByVal PropertyName As Primitive) As Primitive
    Try
      If Reg.ContainsKey(PropertyName) Then
        Return Reg(PropertyName)
      Else
        Return ""
      End If
    Catch ex As Exception
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Saves the value under the given name.
  ''' </summary>
  ''' <param name="PropertyName">The property whose value you want to save.</param>
  ''' <param name="StrValue">The value you want to save. An empty value removes the setting.</param>
  Public Sub [Set](ByVal PropertyName As Primitive, ByVal StrValue As Primitive)
    Try
      ' An empty value is never stored; Get returns "" for it anyway.
      If StrValue.ToString = "" Then
        Reg.Remove(PropertyName)
      ElseIf Reg.ContainsKey(PropertyName) Then
        Reg(PropertyName) = StrValue
      Else
        Reg.Add(PropertyName, StrValue)
      End If
      SaveSettingFile()
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Clears all save settings.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub ClearAll()
    Reg = New Dictionary(Of String, String)
    SaveSettingFile()
  End Sub
End Module
