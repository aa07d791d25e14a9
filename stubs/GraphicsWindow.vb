' Stands in for the Small Basic host's library: its graphics window, as a plain stand-in. No window
' opens here; it keeps the state that the library reads and the private members that the library
' reaches by reflection.
Imports Microsoft.SmallBasic.Library.Internal

Public NotInheritable Class GraphicsWindow
    ' The host's window, its canvas and its table of shapes. They are typed Object, and stay Nothing,
    ' so that this stand-in loads where WPF is absent.
    Private Shared _windowCreated As Boolean
    Private Shared _window As Object
    Private Shared _mainCanvas As Object
    Private Shared _objectsMap As Object

    Private Shared ReadOnly _random As New Random()

    Private Sub New()
    End Sub

    Public Shared Property Width As Primitive = 640
    Public Shared Property Height As Primitive = 480
    Public Shared Property FontName As Primitive = "Tahoma"
    Public Shared Property FontSize As Primitive = 12
    Public Shared Property FontItalic As Primitive = False
    Public Shared Property FontBold As Primitive = False
    Public Shared Property PenColor As Primitive = "#000000"

    ''' <summary>The last key the window received: none, as no window opens here.</summary>
    Public Shared ReadOnly Property LastKey As Primitive

    ''' <summary>"#RRGGBB", each channel rounded and held between 0 and 255.</summary>
    Public Shared Function GetColorFromRGB(Red As Primitive, Green As Primitive, Blue As Primitive) As Primitive
        Return "#" & Channel(Red) & Channel(Green) & Channel(Blue)
    End Function

    Private Shared Function Channel(Value As Primitive) As String
        Return CInt(Global.System.Math.Max(0, Global.System.Math.Min(255, CDbl(Value)))).ToString("X2")
    End Function

    Public Shared Function GetRandomColor() As Primitive
        Return GetColorFromRGB(_random.Next(256), _random.Next(256), _random.Next(256))
    End Function

    ''' <summary>With no window to show it in, the message goes to the console.</summary>
    Public Shared Sub ShowMessage(Text As Primitive, Title As Primitive)
        Console.WriteLine(Title.ToString() & ": " & Text.ToString())
    End Sub

    ''' <summary>The host makes sure its window exists here; the stand-in has none to make.</summary>
    Private Shared Sub VerifyAccess()
    End Sub

    ''' <summary>The host runs the work on its window's thread; here it runs on the caller's.</summary>
    Private Shared Function InvokeWithReturn(Work As InvokeHelperWithReturn) As Object
        Return Work()
    End Function

    Private Shared Function GetColorFromString(Color As String) As System.Windows.Media.Color
        Return CType(System.Windows.Media.ColorConverter.ConvertFromString(Color), System.Windows.Media.Color)
    End Function
End Class

''' <summary>The host's shapes; Shapes_Internal looks their members up by reflection, and none are called.</summary>
Public NotInheritable Class Shapes
    Private Sub New()
    End Sub
End Class

''' <summary>The host's image list: the images saved under a name, which the library reads by reflection.</summary>
Public NotInheritable Class ImageList
    Private Shared _savedImages As New Dictionary(Of String, System.Windows.Media.Imaging.BitmapSource)

    Private Sub New()
    End Sub
End Class
