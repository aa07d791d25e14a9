' Reaches the non-public static methods and fields of the Small Basic GraphicsWindow and Shapes
' types through reflection, and converts images between System.Drawing and WPF by round-tripping
' them through in-memory PNG streams. The two Type fields are set by the module constructor before
' any lookup runs. Resolved methods are cached in SubCache by lowercased name, so reflection runs
' once per name, while field access is looked up on every call. AllShapes keeps the graphics
' window's shape dictionary after its first successful read, and GetShape looks names up in it.
Imports System.Reflection
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Drawing.Imaging
Imports Microsoft.SmallBasic.Library
Imports System.Windows

''' <summary>
''' A class that will make each Shape's action available through this class
''' </summary>
''' <remarks></remarks>
Friend Module Shapes_Internal
    Friend GraphicsWindowType As Type
    Friend ShapesType As Type

    ''' <summary>
    ''' Keys are lowercased, so "AddShape" and "addshape" share one entry.
    ''' </summary>
    Friend SubCache As New Dictionary(Of String, MethodInfo)
    Public Function GetBitmapSource(Src As Primitive) As BitmapSource
        Dim bm As BitmapSource
        ' A name saved in FCClipboard.savedImages is checked first, so it wins over a file path
        ' with the same text.
        If (FCClipboard.savedImages.ContainsKey(CType(Src, String))) Then
            bm = FCClipboard.savedImages.Item(CType(Src, String))
        Else
            Dim I As System.Drawing.Image = System.Drawing.Image.FromFile(CType(Src, String))
            bm = Shapes_Internal.GetBitmapSourceFromLegacyImage(I)
            ' The BitmapSource holds its own copy, so the file is released at once.
            I.Dispose()
        End If
        Return bm

    End Function
    ''' <summary>
    ''' Convert a Legacy Drawing image into a BitmapSource object
    ''' </summary>
    ''' <param name="LegacyImage">The Legacy Drawing Image to convert</param>
    ''' <returns>The converted image</returns>
    ''' <remarks></remarks>
    Public Function GetBitmapSourceFromLegacyImage(ByVal LegacyImage As System.Drawing.Image) As BitmapSource
        ' The image is saved as PNG and decoded again, so the result's pixels come from the PNG
        ' encoding, with PreservePixelFormat keeping the decoded format.
        Dim MS As New System.IO.MemoryStream
        LegacyImage.Save(MS, ImageFormat.Png)
        MS.Position = 0
        'Then we create the BitmapSource:
        Dim BD As New System.Windows.Media.Imaging.PngBitmapDecoder(MS, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
        Return BD.Frames(0)
    End Function

    ''' <summary>
    ''' Same PNG round trip in the other direction; MS is not disposed, since GDI+ needs the stream
    ''' of an image made by Image.FromStream to stay open while the image lives.
    ''' </summary>
    Public Function GetLegacyImageFromBitmapSource(ByVal Source As BitmapSource) As System.Drawing.Bitmap
        Dim png As New PngBitmapEncoder()
        png.Frames.Add(BitmapFrame.Create(Source))
        Dim MS As New IO.MemoryStream()
        png.Save(MS)
        MS.Position = 0

        Return CType(System.Drawing.Image.FromStream(MS), System.Drawing.Bitmap)
    End Function

    Public Function GetBitmapImageFromBitmapSource(ByVal Source As BitmapSource) As BitmapImage
        Dim png As New PngBitmapEncoder()
        png.Frames.Add(BitmapFrame.Create(Source))
        Dim MS As New IO.MemoryStream()
        png.Save(MS)
        MS.Position = 0
        ' The BitmapImage is built through the graphics window's internal InvokeWithReturn instead
        ' of directly. MS stays open because the image reads it through StreamSource.
        Return CType(CallGWinSubInternal("InvokeWithReturn", New Microsoft.SmallBasic.Library.Internal.InvokeHelperWithReturn(Function() GetBitmapImageFromBitmapSourceInternal(MS))), BitmapImage)

    End Function

    Private Function GetBitmapImageFromBitmapSourceInternal(ByVal MS As System.IO.Stream) As BitmapImage
        Dim Img As New BitmapImage
        Img.BeginInit()
        Img.StreamSource = MS
        Img.EndInit()
        Return Img
    End Function

#Region "Generic Functions"
    ''' <summary>
    ''' Module constructor: runs before any member of the module is first used, so
    ''' GraphicsWindowType and ShapesType are set before any lookup.
    ''' </summary>
    Sub New()
        GraphicsWindowType = GetType(Microsoft.SmallBasic.Library.GraphicsWindow)
        ShapesType = GetType(Microsoft.SmallBasic.Library.Shapes)
    End Sub

    ''' <summary>
    ''' Search order is GraphicsWindow, then Shapes by the same name, then Shapes with "OfShape" and
    ''' then "Shape" removed, so "MoveShape" falls back to Shapes.Move. Only non-public static
    ''' methods are searched, ignoring case. Params become the invoked method's arguments.
    ''' </summary>
    Public Function CallGWinSubInternal(ByVal SubName As String, ByVal ParamArray Params() As Object) As Object
        Dim GWinSub As MethodInfo = Nothing
        ' On a miss TryGetValue leaves GWinSub as Nothing, which starts the reflection search.
        SubCache.TryGetValue(SubName.ToLower, GWinSub)
        If (GWinSub Is Nothing) Then ' Sub has never been called by this method
            GWinSub = GraphicsWindowType.GetMethod(SubName, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.NonPublic)
            If GWinSub Is Nothing Then
                GWinSub = ShapesType.GetMethod(SubName, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.NonPublic)
                If GWinSub Is Nothing Then
                    Dim ShortName As String = SubName.Replace("OfShape", "").Replace("Shape", "")
                    GWinSub = ShapesType.GetMethod(ShortName, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.NonPublic)
                    If GWinSub Is Nothing Then
                        Throw New NotImplementedException("Aucune fonction de ce nom n'a été trouvée (" + ShortName + ")")
                    End If
                End If
            End If
            ' The entry is stored under the name asked for, so the next call with it finds it.
            SubCache.Add(SubName.ToLower, GWinSub)
        End If
        Return GWinSub.Invoke(Nothing, Params)
    End Function


    ''' <summary>
    ''' Looked up on every call; if no non-public static field has that name, GetField returns
    ''' Nothing and GetValue then throws a NullReferenceException.
    ''' </summary>
    Public Function GetGWinInternal(ByVal FieldName As String) As Object
        Return GraphicsWindowType.GetField(FieldName, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.NonPublic).GetValue(Nothing)
    End Function


    Public Sub SetGWinInternal(ByVal FieldName As String, ByVal Value As Object)
        GraphicsWindowType.GetField(FieldName, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.NonPublic).SetValue(Nothing, Value)
    End Sub


    Public Function GetShapesInternal(ByVal FieldName As String) As Object
        Return ShapesType.GetField(FieldName, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.NonPublic).GetValue(Nothing)
    End Function


    Public Sub SetShapesInternal(ByVal FieldName As String, ByVal Value As Object)
        ShapesType.GetField(FieldName, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.NonPublic).SetValue(Nothing, Value)
    End Sub

    Public Sub AddShape(ByVal Name As String, ByVal Shape As System.Windows.UIElement)
        CallGWinSubInternal("AddShape", Name, Shape)
    End Sub

    Private _objectsMap As Dictionary(Of String, UIElement)
    ''' <summary>
    ''' On Error Resume Next means a failed read leaves _objectsMap as Nothing and returns it, so
    ''' the next access tries again.
    ''' </summary>
    Public ReadOnly Property AllShapes As Dictionary(Of String, UIElement)
        Get
            On Error Resume Next
            If (_objectsMap Is Nothing) Then
                _objectsMap = GetGWinInternal("_objectsMap")
            End If
            Return _objectsMap
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the name is not in the map; the stored UIElement is converted to
    ''' FrameworkElement on return.
    ''' </summary>
    Friend Function GetShape(Name As Primitive) As System.Windows.FrameworkElement
        Dim Shape As Object = Nothing
        If AllShapes.TryGetValue(CType(Name, String), Shape) Then
            Return Shape
        Else
            Return Nothing
        End If
    End Function
#End Region
End Module
