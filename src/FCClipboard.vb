Imports System.Reflection
Imports System.Windows.Media.Imaging
Imports Microsoft.SmallBasic.Library

''' <summary>
''' The host's image list, la liste d'images: a name saved here works wherever Small Basic takes an
''' image name.
''' </summary>
Friend Module FCClipboard
    ''' <summary>
    ''' ImageList keeps its saved images in a private shared field, reached by reflection as
    ''' Shapes_Internal reaches the graphics window's fields.
    ''' </summary>
    Friend ReadOnly Property savedImages As Dictionary(Of String, BitmapSource)
        Get
            Return GetType(ImageList).GetField("_savedImages", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        End Get
    End Property
End Module
