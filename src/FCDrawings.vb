' Gives Small Basic programs bitmap drawing built on System.Drawing. Bitmaps are made blank, from
' a named image or file, or by rendering the graphics window or one of its shapes, and FCInterop
' keeps each one under a handle that the returned Primitive carries. Each drawing call looks up
' the bitmap by that handle, wraps it in a new Graphics set up by OptGraph, and paints on it in
' place, so a handle must exist before any drawing. Colors arrive as strings and are parsed by the
' graphics window. Finished bitmaps are saved to disk or copied into FCClipboard.savedImages under
' a generated GImage name.
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports System.Drawing

''' <summary>
''' The SmallBasicType attribute exposes the public members of this module to Small Basic programs.
''' </summary>
<Microsoft.SmallBasic.Library.SmallBasicType()>
Public Module FCDrawings

    ''' <summary>
    ''' Converts a WPF color into a System.Drawing color, copying alpha, red, green and blue
    ''' unchanged, because every drawing routine here uses System.Drawing pens and brushes.
    ''' </summary>
    Private Function GetDrawingColor(LineColor As Microsoft.SmallBasic.Library.Primitive) As System.Drawing.Color
        Dim Color = GetColor(LineColor)
        Return Drawing.Color.FromArgb(Color.A, Color.R, Color.G, Color.B)
    End Function
    ''' <summary>
    ''' Parsing is left to the graphics window's own GetColorFromString, so a string the window
    ''' accepts as a color is read the same way here.
    ''' </summary>
    Private Function GetColor(Color As Microsoft.SmallBasic.Library.Primitive) As System.Windows.Media.Color
        Return Shapes_Internal.CallGWinSubInternal("GetColorFromString", CStr(Color))
    End Function

    ''' <summary>
    ''' The module constructor runs once, before the first use of any member. If the graphics window
    ''' has not been created yet, it calls VerifyAccess on it first.
    ''' </summary>
    Sub New()
        If Not Shapes_Internal.GetGWinInternal("_windowCreated") Then
            Shapes_Internal.CallGWinSubInternal("VerifyAccess")
        End If
    End Sub

#Region "Propriétés des couleurs"

    ''' <summary>
    ''' Renvoie une couleur aléatoire.
    ''' </summary>
    ''' <returns>Couleur aléatoire</returns>
    Public Function GetRandomColor() As Microsoft.SmallBasic.Library.Primitive

        ' Hands the call straight to the GraphicsWindow of the Small Basic library.
        Return Microsoft.SmallBasic.Library.GraphicsWindow.GetRandomColor()

    End Function

    ''' <summary>
    ''' Retourne la couleur correspondant aux valeurs Rouge, vert et bleu passées
    ''' </summary>
    ''' <param name="R"> Rouge</param>
    ''' <param name="G">Vert</param>
    ''' <param name="B">Bleu</param>
    ''' <returns>Couleur</returns>
    Public Function GetColorFromRGB(R As Microsoft.SmallBasic.Library.Primitive, G As Microsoft.SmallBasic.Library.Primitive, B As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive

        Return Microsoft.SmallBasic.Library.GraphicsWindow.GetColorFromRGB(R, G, B)

    End Function

    ''' <summary>
    ''' Retourne la valeur de la couleur passée en Rouge, vert, bleu et opacité
    ''' </summary>
    ''' <param name="R">Rouge</param>
    ''' <param name="G">Vert</param>
    ''' <param name="B">Bleu</param>
    ''' <param name="AlphaOpacity">Opacité</param>
    ''' <returns>Couleur au format #AARRGGBB</returns>
    Public Function GetColorFromRGBA(R As Microsoft.SmallBasic.Library.Primitive, G As Microsoft.SmallBasic.Library.Primitive, B As Microsoft.SmallBasic.Library.Primitive, AlphaOpacity As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive

        ' Val reads only the leading number of the text, so "12px" gives 12 and non-numeric text
        ' gives 0. CInt then rounds half to even, so 2.5 becomes 2, before the value is cut down
        ' to a byte.
        Dim _R As Byte = CInt(Val(R.ToString)) Mod 256
        Dim _G As Byte = CInt(Val(G.ToString)) Mod 256
        Dim _B As Byte = CInt(Val(B.ToString)) Mod 256
        Dim _A As Byte = CInt(Val(AlphaOpacity.ToString)) Mod 256

        ' Alpha comes first, as the graphics window reads eight digits. For example, R 255, G 0,
        ' B 128 and A 300 give "#2CFF0080".
        Return "#" & Hex(_A).PadLeft(2, "0"c) & Hex(_R).PadLeft(2, "0"c) & Hex(_G).PadLeft(2, "0"c) & Hex(_B).PadLeft(2, "0"c)
    End Function

    ''' <summary>
    ''' Each of these four getters parses the color string once and returns a single channel from 0
    ''' to 255.
    ''' </summary>
    Public Function GetRedOfColor(Color As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return GetColor(Color).R
    End Function
    Public Function GetBlueOfColor(Color As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return GetColor(Color).B
    End Function
    Public Function GetGreenOfColor(Color As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return GetColor(Color).G
    End Function
    Public Function GetAlphaOfColor(Color As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Return GetColor(Color).A
    End Function


    ''' <summary>
    ''' Retourne l'inverse d'une couleur
    ''' </summary>
    ''' <param name="Color">Couleur à inverser</param>
    ''' <returns>Couleur inversée</returns>
    Public Function Invert(Color As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive

        ' Each channel is mirrored around 255, so red 16, green 32, blue 48 becomes 239, 223, 207.
        ' The alpha of the input is not passed on to the result.
        Dim _color = GetColor(Color)
        Return GetColorFromRGB(255 - _color.R, 255 - _color.G, 255 - _color.B)
    End Function
    ''' <summary>
    ''' Retourne une couleur plus claire ou plus sombre, selon un coefficient donné
    ''' </summary>
    Public Function MakeLighterOrDarker(Color As Microsoft.SmallBasic.Library.Primitive, Coeff As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        ' Any parse or arithmetic failure is swallowed, and the function returns the default value
        ' of its result type.
        Try
            Dim _color = GetColor(Color)

            ' Each channel becomes Coeff times (channel + 1), capped at 255. The +1 lets black
            ' brighten, since 0 would otherwise stay 0 under any factor. For example, red 99 with
            ' Coeff 1.5 gives 150, with Coeff 0.5 gives 50, and red 200 with Coeff 2 gives 402,
            ' which is capped to 255.
            Return GetColorFromRGB(Microsoft.SmallBasic.Library.Math.Min(Coeff * New Microsoft.SmallBasic.Library.Primitive(_color.R + 1), 255), Microsoft.SmallBasic.Library.Math.Min(Coeff * New Microsoft.SmallBasic.Library.Primitive(_color.G + 1), 255), Microsoft.SmallBasic.Library.Math.Min(Coeff * New Microsoft.SmallBasic.Library.Primitive(_color.B + 1), 255))
        Catch
        End Try
    End Function

#End Region

#Region "Créer un GObject (graphics)"

    ''' <summary>
    ''' Crée un objet de type Graphics à partir d'une image
    ''' </summary>
    ''' <param name="ImageSrc">Nom de l'image (dans la liste des images ou chemin de fichier)</param>
    ''' <returns>Clé de l'objet Graphics</returns>
    Public Function CreateGraphicsFromImage(ImageSrc As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive

        ' The image name is resolved as a list entry or a file path and converted from a WPF
        ' BitmapSource to a System.Drawing bitmap. It is then registered so the caller gets a
        ' handle. On failure nothing is registered.
        Try


            Dim bmp As Drawing.Bitmap

            Dim bmpSrc = Shapes_Internal.GetBitmapSource(ImageSrc)
            bmp = Shapes_Internal.GetLegacyImageFromBitmapSource(bmpSrc)
            Return FCInterop.CreateHandleFor(bmp)

        Catch : End Try

    End Function

    ''' <summary>
    ''' Crée un objet de type Graphics à partir de 0.
    ''' </summary>
    ''' <param name="Width">Largeur de l'image</param>
    ''' <param name="Height">Hauteur de l'image</param>
    ''' <returns>Clé de l'objet Graphics</returns>
    Public Function CreateGraphics(Width As Microsoft.SmallBasic.Library.Primitive, Height As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive

        Try
            ' The 32-bit ARGB format keeps an alpha channel, so later drawings and pastes keep
            ' transparency. A width or height that Val reads as 0 makes the constructor throw, and
            ' the function returns the default value.
            Dim bmp As Bitmap = New Bitmap(Val(Width), Val(Height), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Return FCInterop.CreateHandleFor(bmp)
        Catch : End Try

    End Function

    ''' <summary>
    ''' Crée une image (legacy) à partir de ce que montre actuellement GraphicsWindow (screenshot).
    ''' </summary>
    ''' <returns>Clé de l'objet Graphics</returns>
    Public Function CreateGraphicsFromUI() As Microsoft.SmallBasic.Library.Primitive
        Try
            ' Rendering has to run on the thread that owns the window's visuals, so the work is
            ' passed through the window's InvokeWithReturn, which also carries the handle back.
            Return Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Microsoft.SmallBasic.Library.Internal.InvokeHelperWithReturn(AddressOf CreateGraphicsFromUIInternal))
        Catch : End Try


    End Function
    Private Function CreateGraphicsFromUIInternal() As Microsoft.SmallBasic.Library.Primitive
        Try
            ' A 96 DPI target maps one device-independent unit to one pixel, so the bitmap has the
            ' same pixel size as GraphicsWindow.Width by Height.
            Dim _target As New System.Windows.Media.Imaging.RenderTargetBitmap(
                Microsoft.SmallBasic.Library.GraphicsWindow.Width, Microsoft.SmallBasic.Library.GraphicsWindow.Height, 96D, 96D, System.Windows.Media.PixelFormats.[Default])

            ' Only the main canvas is rendered, so what the bitmap shows is the canvas content
            ' inside the window.
            Dim wObj = Shapes_Internal.GetGWinInternal("_mainCanvas")

            _target.Render(wObj)
            Dim bmp = Shapes_Internal.GetLegacyImageFromBitmapSource(_target)

            Return FCInterop.CreateHandleFor(bmp)

        Catch
        End Try
    End Function
    ''' <summary>
    ''' Prend une capture d'écran d'un contrôle ZENLANIX (Shapes, contrôle, etc..) et la met sous forme d'objet Graphics
    ''' </summary>
    ''' <param name="Ctr">La clé du contrôle à capturer</param>
    ''' <returns>Clé de l'objet Graphics</returns>
    Public Function CreateGraphicsFromControl(Ctr As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            ' The lambda captures Ctr, so the control key reaches the internal function when it
            ' runs on the window's thread.
            Return Shapes_Internal.CallGWinSubInternal("InvokeWithReturn", New Microsoft.SmallBasic.Library.Internal.InvokeHelperWithReturn(Function() CreateGraphicsFromControlInternal(Ctr)))
        Catch : End Try
    End Function
    Private Function CreateGraphicsFromControlInternal(Ctr As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim _ctr = Shapes_Internal.GetShape(Ctr)

            Dim bmp As System.Windows.Media.Imaging.BitmapSource


            ' A WebBrowser is hosted as a native window, which RenderTargetBitmap does not draw,
            ' so it is captured separately. The test compares exact type names, so a subclass of
            ' WebBrowser takes the other branch.
            If _ctr.GetType().FullName = GetType(System.Windows.Controls.WebBrowser).FullName Then
                bmp = Drawings_Internal.Capture(_ctr)
            Else


                ' The element is rendered at its own Width and Height, measured from its top-left
                ' corner.
                Dim Width = _ctr.Width
                Dim Height = _ctr.Height

                Dim _target As New System.Windows.Media.Imaging.RenderTargetBitmap(
                     Width, Height, 96D, 96D, System.Windows.Media.PixelFormats.[Default])


                _target.Render(_ctr)
                bmp = _target
            End If
            ' Both branches end in a BitmapSource, which is converted to a System.Drawing bitmap
            ' and registered under a new handle.
            Dim gbmp = Shapes_Internal.GetLegacyImageFromBitmapSource(bmp)

            Return FCInterop.CreateHandleFor(gbmp)

        Catch
        End Try
    End Function
    ''' <summary>
    ''' Applied to every Graphics before it draws, so lines, curves and text are antialiased and
    ''' pasted images use bicubic interpolation.
    ''' </summary>
    Public Sub OptGraph(ByVal G As System.Drawing.Graphics)
        With G
            .CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
            .InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            .PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            .SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
            .TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        End With
    End Sub

#End Region

#Region "Dessins"
    Public Sub DrawLine(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, LineColor As Microsoft.SmallBasic.Library.Primitive, Width As Microsoft.SmallBasic.Library.Primitive, x0 As Microsoft.SmallBasic.Library.Primitive, y0 As Microsoft.SmallBasic.Library.Primitive, x1 As Microsoft.SmallBasic.Library.Primitive, y1 As Microsoft.SmallBasic.Library.Primitive)
        ' With On Error Resume Next, a failed step is skipped and the following ones still run. An
        ' unknown handle leaves G unset, so every later call in the sub also fails silently and
        ' nothing is drawn.
        On Error Resume Next

        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(G)
        Dim c As Drawing.Color = GetDrawingColor(LineColor)
        ' The pen width is rounded half to even, so "2.5" gives a 2-pixel pen. The coordinates are
        ' converted from Primitive to numbers for the call.
        G.DrawLine(New System.Drawing.Pen(c, Math.Round(Val(Width))), x0, y0, x1, y1)

    End Sub
    Public Sub DrawRectangle(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, LineColor As Microsoft.SmallBasic.Library.Primitive, Width As Microsoft.SmallBasic.Library.Primitive, x0 As Microsoft.SmallBasic.Library.Primitive, y0 As Microsoft.SmallBasic.Library.Primitive, RectWidth As Microsoft.SmallBasic.Library.Primitive, RectHeight As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(G)
        Dim c As Drawing.Color = GetDrawingColor(LineColor)
        ' RectWidth and RectHeight are sizes, not a second corner. The rectangle spans x0 to x0 +
        ' RectWidth.
        G.DrawRectangle(New System.Drawing.Pen(c, Math.Round(Val(Width))), x0, y0, RectWidth, RectHeight)

    End Sub
    Public Sub DrawEllipse(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, LineColor As Microsoft.SmallBasic.Library.Primitive, Width As Microsoft.SmallBasic.Library.Primitive, x0 As Microsoft.SmallBasic.Library.Primitive, y0 As Microsoft.SmallBasic.Library.Primitive, EllWidth As Microsoft.SmallBasic.Library.Primitive, EllHeight As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(G)
        Dim c As Drawing.Color = GetDrawingColor(LineColor)
        ' The ellipse is inscribed in the box at x0, y0 of size EllWidth by EllHeight.
        G.DrawEllipse(New System.Drawing.Pen(c, Math.Round(Val(Width))), x0, y0, EllWidth, EllHeight)

    End Sub

    Public Sub FillRectangle(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, LineColor As Microsoft.SmallBasic.Library.Primitive, x0 As Microsoft.SmallBasic.Library.Primitive, y0 As Microsoft.SmallBasic.Library.Primitive, RectWidth As Microsoft.SmallBasic.Library.Primitive, RectHeight As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(G)
        Dim c As Drawing.Color = GetDrawingColor(LineColor)
        ' A solid brush fills the rectangle, so there is no pen width here.
        G.FillRectangle(New System.Drawing.SolidBrush(c), x0, y0, RectWidth, RectHeight)

    End Sub

    Public Sub FillEllipse(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, LineColor As Microsoft.SmallBasic.Library.Primitive, x0 As Microsoft.SmallBasic.Library.Primitive, y0 As Microsoft.SmallBasic.Library.Primitive, EllWidth As Microsoft.SmallBasic.Library.Primitive, EllHeight As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(G)
        Dim c As Drawing.Color = GetDrawingColor(LineColor)
        G.FillEllipse(New System.Drawing.SolidBrush(c), x0, y0, EllWidth, EllHeight)

    End Sub
    Public Sub DrawCurve(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, LineColor As Microsoft.SmallBasic.Library.Primitive, Width As Microsoft.SmallBasic.Library.Primitive, PointsArray As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(G)
        Dim c As Drawing.Color = GetDrawingColor(LineColor)
        Dim pts As List(Of PointF)

        Dim w = Math.Round(Val(Width))
        ' The points are built from the Small Basic array PointsArray. DrawCurve passes a smooth
        ' spline through them in order and leaves the ends open.
        pts = FCInterop.GetPtsFromPrimitve(PointsArray)

        G.DrawCurve(New System.Drawing.Pen(c, w), pts.ToArray())

    End Sub
    Public Sub DrawClosedCurve(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, LineColor As Microsoft.SmallBasic.Library.Primitive, Width As Microsoft.SmallBasic.Library.Primitive, PointsArray As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(G)
        Dim c As Drawing.Color = GetDrawingColor(LineColor)
        Dim pts As List(Of PointF)

        Dim w = Math.Round(Val(Width))
        pts = FCInterop.GetPtsFromPrimitve(PointsArray)

        ' Unlike DrawCurve, the spline also joins the last point back to the first.
        G.DrawClosedCurve(New System.Drawing.Pen(c, w), pts.ToArray())

    End Sub
    Public Sub FillClosedCurve(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, LineColor As Microsoft.SmallBasic.Library.Primitive, PointsArray As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(G)
        Dim c As Drawing.Color = GetDrawingColor(LineColor)
        Dim pts As List(Of PointF)

        pts = FCInterop.GetPtsFromPrimitve(PointsArray)

        ' Fills the area of the closed spline with one solid color.
        G.FillClosedCurve(New System.Drawing.SolidBrush(c), pts.ToArray())

    End Sub
#End Region

#Region "Images"
    ''' <summary>
    ''' Génère une image temporaire pour les besoins de l'utilisateur (à retourner dans GFrom). L'image n'est
    ''' pas sauvegardée sur disque.
    ''' </summary>
    ''' <param name="GraphicsObject">Objet de type Graphics (de GFrom)</param>
    ''' <returns>Image temp</returns>
    Public Function GenerateImage(GraphicsObject As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            ' The bitmap is converted before any name is picked, so a failed conversion reserves
            ' no name.
            Dim bmpSrc = Shapes_Internal.GetBitmapSourceFromLegacyImage(FCInterop.ValueOf(GraphicsObject))
            Dim i = 1
            ' Searches upward from 1 for the first free GImage key. If GImage1 and GImage3 exist,
            ' the new image gets GImage2, so names of released images are used again.
            While True
                If Not FCClipboard.savedImages.ContainsKey("GImage" + CStr(i)) Then
                    Exit While
                End If

                i += 1
            End While
            ' A WPF image copy is stored, so later drawing on the handle does not change the saved
            ' image.
            FCClipboard.savedImages.Add("GImage" + CStr(i), Shapes_Internal.GetBitmapImageFromBitmapSource(bmpSrc))
            Return "GImage" + CStr(i)
        Catch ex As Exception
            ' Unlike the other members, a failure here is reported in a message box. The function
            ' then returns the default value.
            System.Windows.MessageBox.Show("Erreur de génération de l'image" & vbCrLf & vbCrLf & ex.ToString())
        End Try
    End Function


    Public Function GeneratePartialImage(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, StartX As Microsoft.SmallBasic.Library.Primitive, StartY As Microsoft.SmallBasic.Library.Primitive, ImgWidth As Microsoft.SmallBasic.Library.Primitive, ImgHeight As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim SrcImg As System.Drawing.Image = FCInterop.ValueOf(GraphicsObject)

            ' The new bitmap has the requested size, and the source bitmap under the handle is
            ' left unchanged.
            Dim Dest As System.Drawing.Bitmap = New Bitmap(Val(ImgWidth), Val(ImgHeight), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Dim G = System.Drawing.Graphics.FromImage(Dest)
            OptGraph(G)
            ' Drawing the source at minus the start point puts (StartX, StartY) at the origin. For
            ' example, start 10, 20 with size 50 by 40 copies source columns 10 to 59 and rows 20
            ' to 59. Areas outside the source stay transparent.
            G.DrawImageUnscaled(SrcImg, -StartX, -StartY)
            G.Dispose()


            ' The bitmap must be converted before Dest is disposed, since disposal frees its
            ' pixels.
            Dim bmpSrc = Shapes_Internal.GetBitmapSourceFromLegacyImage(Dest)
            Dest.Dispose()
            ' Picks a free name with the same GImage search as GenerateImage, so both functions
            ' share one naming sequence.
            Dim i = 1
            While True
                If Not FCClipboard.savedImages.ContainsKey("GImage" + CStr(i)) Then
                    Exit While
                End If

                i += 1
            End While
            FCClipboard.savedImages.Add("GImage" + CStr(i), Shapes_Internal.GetBitmapImageFromBitmapSource(bmpSrc))
            Return "GImage" + CStr(i)
        Catch
        End Try
    End Function


    Public Sub SaveGraphicsToFile(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, FileName As Microsoft.SmallBasic.Library.Primitive)
        Try
            Dim i As System.Drawing.Image = FCInterop.ValueOf(GraphicsObject)
            Dim finfo As System.IO.FileInfo = New System.IO.FileInfo(FileName)
            ' The extension is matched without case and without its dot. An unknown or missing
            ' extension writes PNG data under the given name, so "pic.tif" holds a PNG. Errors are
            ' ignored.
            Select Case finfo.Extension.ToUpper().TrimStart("."c)
                Case "PNG"
                    i.Save(FileName, ImageFormat.Png)
                Case "JPG"
                    i.Save(FileName, ImageFormat.Jpeg)
                Case "JPEG"
                    i.Save(FileName, ImageFormat.Jpeg)
                Case "BMP"
                    i.Save(FileName, ImageFormat.Bmp)
                Case "GIF"
                    i.Save(FileName, ImageFormat.Gif)
                Case Else
                    i.Save(FileName, ImageFormat.Png)
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Libère la mémoire réservée à un objet de type Graphics.
    ''' </summary>
    ''' <param name="GraphicsObject">l'objet Graphics à détruire. L'appel à <seealso cref="ReleaseGraphics"/> renverra une erreur</param>
    Public Sub ReleaseGraphics(GraphicsObject As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        ' Any error, such as an unknown handle, is ignored.
        FCInterop.ReleaseObject(GraphicsObject)

    End Sub

    ''' <summary>
    ''' Libère la mémoire réservée par une image dans la liste d'images.
    ''' </summary>
    ''' <param name="ImageName">Le nom de l'image à libérer. L'appel à <seealso cref="GetImageFromImageList"/> renverra une erreur</param>
    Public Sub ReleaseImageFromImageList(ImageName As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        ' The name is used as the key, so an image from GenerateImage is freed by passing the
        ' exact GImage name.
        FCClipboard.savedImages.Remove(ImageName)

    End Sub

    ''' <summary>
    ''' Coupe une image graphique
    ''' </summary>
    ''' <param name="GraphicsObject">Objet de type Graphics (sera mis à jour)</param>
    ''' <param name="StartX">Index X de début</param>
    ''' <param name="StartY">Index Y de début</param>
    ''' <param name="ImgWidth">Largeur de l'image</param>
    ''' <param name="ImgHeight">Hauteur de l'image</param>
    Public Function CropGraphics(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, StartX As Microsoft.SmallBasic.Library.Primitive, StartY As Microsoft.SmallBasic.Library.Primitive, ImgWidth As Microsoft.SmallBasic.Library.Primitive, ImgHeight As Microsoft.SmallBasic.Library.Primitive) As Microsoft.SmallBasic.Library.Primitive
        Try
            Dim SrcImg As System.Drawing.Image = FCInterop.ValueOf(GraphicsObject)

            ' Builds the cropped bitmap with the same offset drawing as GeneratePartialImage.
            ' Afterwards the bitmap under the handle is replaced instead of being copied out.
            Dim Dest As System.Drawing.Bitmap = New Bitmap(Val(ImgWidth), Val(ImgHeight), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Dim G = System.Drawing.Graphics.FromImage(Dest)
            OptGraph(G)

            G.DrawImageUnscaled(SrcImg, -StartX, -StartY)
            G.Dispose()
            ' The old bitmap is released first, and the crop is then stored under the same key
            ' string. The returned handle equals the one passed in and now refers to the cropped
            ' bitmap.
            FCInterop.ReleaseObject(GraphicsObject)
            FCInterop._Dic.Add(GraphicsObject.ToString, Dest)
            Return GraphicsObject
        Catch
        End Try
    End Function
#End Region

#Region "Collage"

    Public Sub DrawText(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, Text As Microsoft.SmallBasic.Library.Primitive, Left As Microsoft.SmallBasic.Library.Primitive, Top As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        ' Text takes its font name, size, italic and bold from the GraphicsWindow settings and its
        ' color from GraphicsWindow.PenColor. Left and Top are converted to an integer point,
        ' which becomes the text's top-left corner.
        Dim GraphicsToPaint = Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(GraphicsToPaint)
        GraphicsToPaint.DrawString(Text, New Font(Microsoft.SmallBasic.Library.GraphicsWindow.FontName.ToString, CSng(Val(Microsoft.SmallBasic.Library.GraphicsWindow.FontSize)), If(Microsoft.SmallBasic.Library.GraphicsWindow.FontItalic, FontStyle.Italic, FontStyle.Regular) Or If(Microsoft.SmallBasic.Library.GraphicsWindow.FontBold, FontStyle.Bold, FontStyle.Regular)), New SolidBrush(GetDrawingColor(Microsoft.SmallBasic.Library.GraphicsWindow.PenColor)), New Point(Left, Top))

    End Sub

    ''' <summary>
    ''' Dessine une image graphique sur une autre
    ''' </summary>
    ''' <param name="GraphicsObject">Image destination (cible). L'objet sera mis à jour avec l'image peinte dessus.</param>
    ''' <param name="GraphicsToPaint">Image graphique à peindre par dessus (source)</param>
    ''' <param name="Left">Coordonnée X de destination sur la cible</param>
    ''' <param name="Top">Coordonnée y de destination sur la cible</param>
    Public Sub DrawGraphics(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, GraphicsToPaint As Microsoft.SmallBasic.Library.Primitive, Left As Microsoft.SmallBasic.Library.Primitive, Top As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim g = Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(g)
        ' The source is drawn at its own pixel size with no scaling, and its alpha is blended over
        ' the target. Only the target bitmap changes.
        g.DrawImageUnscaled(FCInterop.ValueOf(GraphicsToPaint), New Point(Left, Top))
    End Sub
    ''' <summary>
    ''' Peint une image (de la liste des images ou autre) sur un objet de type Graphics
    ''' </summary>
    ''' <param name="GraphicsObject">Objet Graphics (sera mis à jour)</param>
    ''' <param name="ImageSrc">Nom de l'image (tel que demandé dans la liste d'images) ou chemin de fichier. Si Null, renvoyera une erreur</param>
    ''' <param name="Left">Index X</param>
    ''' <param name="Top">Index Y</param>
    Public Sub DrawImage(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, ImageSrc As Microsoft.SmallBasic.Library.Primitive, Left As Microsoft.SmallBasic.Library.Primitive, Top As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next

        Dim g = Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(g)
        ' The image is resolved by list name or file path and converted again on every call, so a
        ' file that changes between calls is reread.
        g.DrawImageUnscaled(Shapes_Internal.GetLegacyImageFromBitmapSource(Shapes_Internal.GetBitmapSource(ImageSrc)), New Point(Left, Top))
    End Sub

    Public Sub DrawPolygon(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, Color As Microsoft.SmallBasic.Library.Primitive, Width As Microsoft.SmallBasic.Library.Primitive, Points As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next
        Dim g = Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(g)
        ' Here the width goes to the pen without rounding, unlike DrawLine. The polygon is closed
        ' from the last point back to the first.
        g.DrawPolygon(New Pen(New SolidBrush(GetDrawingColor(Color)), Width), FCInterop.GetPtsFromPrimitve(Points).ToArray())
    End Sub
    Public Sub FillPolygon(GraphicsObject As Microsoft.SmallBasic.Library.Primitive, Color As Microsoft.SmallBasic.Library.Primitive, Points As Microsoft.SmallBasic.Library.Primitive)
        On Error Resume Next
        Dim g = Graphics.FromImage(FCInterop.ValueOf(GraphicsObject))
        OptGraph(g)
        ' Uses the default Alternate fill mode, so regions where the outline crosses itself are
        ' left unfilled.
        g.FillPolygon(New SolidBrush(GetDrawingColor(Color)), FCInterop.GetPtsFromPrimitve(Points).ToArray())
    End Sub

#End Region

End Module
