Imports System.Windows
Imports System.Windows.Media.Imaging

''' <summary>
''' Drawing helpers for what WPF's Render does not draw.
''' </summary>
Friend Module Drawings_Internal
    ''' <summary>
    ''' Copies the element's rectangle from the screen, so a hosted control such as a WebBrowser is
    ''' captured as it is shown.
    ''' </summary>
    Friend Function Capture(ByVal Element As FrameworkElement) As BitmapSource
        Dim TopLeft As Point = Element.PointToScreen(New Point(0, 0))
        Using Bmp As New System.Drawing.Bitmap(CInt(Element.ActualWidth), CInt(Element.ActualHeight))
            Using G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Bmp)
                G.CopyFromScreen(CInt(TopLeft.X), CInt(TopLeft.Y), 0, 0, Bmp.Size)
            End Using
            Return Shapes_Internal.GetBitmapSourceFromLegacyImage(Bmp)
        End Using
    End Function
End Module
