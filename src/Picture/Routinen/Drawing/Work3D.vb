' Builds stereoscopic output images from a left and a right bitmap of equal size, either as colour
' anaglyphs or as side-by-side layouts. Every public shared function checks its inputs in the same
' way and then draws both images into one target with a System.Drawing Graphics. The five anaglyph
' functions pass each eye through a ColorMatrix that routes its channels into red or into green
' and blue. They then blend the right eye over the left at about half alpha, and all of them
' except Convert2RedBlueView finish with the shared _FinalColorMatrix brightening pass. The layout
' functions copy or scale the two images into a wider canvas or into a fixed 16:9 canvas, and the
' shown code never modifies the one shared field between calls.
Imports System.Drawing.Drawing2D
Imports RenraRia.Picture.Routinen.Drawing
Imports System.Drawing.Imaging

Namespace Picture.Routinen.Drawing
''' <summary>
''' Holds only shared members, so it is used without an instance. Each function returns a newly
''' created or cloned Image that the caller then owns, and the caller's input bitmaps are only read,
''' never drawn onto.
''' </summary>
Public Class Work3D

    ''' <summary>
    ''' Final Matrix for High Contrast
    ''' </summary>
    Private Shared _FinalColorMatrix As New System.Drawing.Imaging.ColorMatrix(New Single()() { _
                                                                                          New Single() {1.25F, 0, 0, 0, 0}, _
                                                                                          New Single() {0, 1.25F, 0, 0, 0}, _
                                                                                          New Single() {0, 0, 1.25F, 0, 0}, _
                                                                                         New Single() {0, 0, 0, 1, 0}, _
                                                                                  New Single() {0, 0, 0, 0, 1}})

#Region "Red Blue View"
    ''' <summary>
    ''' Convert to Red Blue View
    ''' </summary>
    Public Shared Function Convert2RedBlueView(ByVal leftImage As Bitmap, _
                                               ByVal rightImage As Bitmap) As Image
        ' The guards run in a fixed order: a missing left image is reported before a missing right
        ' one, and both are checked before the size test. Passing two Nothing arguments therefore
        ' yields the LeftImageMissing error type.
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        ' The size test compares both width and height. All later drawing uses the left image's
        ' dimensions for both sources, which holds only because this check has passed.
        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        ' The target is a fresh 24-bit RGB bitmap with no alpha channel, so whatever alpha the
        ' blended passes produce is not stored in the result.
        Dim outputImage = New Bitmap(leftImage.Width, leftImage.Height, PixelFormat.Format24bppRgb)
        Dim destinationBounds = New Rectangle(Point.Empty, leftImage.Size)
        Dim imageAttributes As New ImageAttributes()

        ' GDI+ multiplies the row vector (R, G, B, A, 1) by this matrix. The first column
        ' therefore gives new red = 0.299R + 0.587G + 0.114B, a luminance value, while green and
        ' blue become zero and alpha passes through unchanged.
        Dim redBlueMatrixLeft = New ColorMatrix(New Single()() {New Single() {0.299F, 0, 0, 0, 0}, _
                                                                New Single() {0.587F, 0, 0, 0, 0}, _
                                                                New Single() {0.114F, 0, 0, 0, 0}, _
                                                       New Single() {0, 0, 0, 1, 0}, _
                                                New Single() {0, 0, 0, 0, 1}})


        ' The right eye's luminance goes into blue only. The -0.5 in the bottom row's alpha column
        ' subtracts half from alpha, so an opaque right pixel is drawn with alpha 0.5 and mixes
        ' evenly with the red left pixel beneath it.
        Dim redBlueMatrixRight = New ColorMatrix(New Single()() {New Single() {0, 0, 0.299F, 0, 0}, _
                                                                 New Single() {0, 0, 0.587F, 0, 0}, _
                                                                 New Single() {0, 0, 0.114F, 0, 0}, _
                                                       New Single() {0, 0, 0, 1, 0}, _
                                                New Single() {0, 0, 0, -0.5F, 1}})

        Using g As Graphics = Graphics.FromImage(outputImage)
            imageAttributes.SetColorMatrix(redBlueMatrixLeft)
            ' SourceOver is used for both passes; for an opaque left image the first pass is
            ' effectively a copy onto the empty target.
            g.CompositingMode = CompositingMode.SourceOver
            g.CompositingQuality = CompositingQuality.HighQuality
            ' Source and destination rectangles have the same size, so no scaling takes place.
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, GraphicsUnit.Pixel, imageAttributes)

            ' The same ImageAttributes object is reused with the blue matrix. This draw must
            ' follow the left pass, because SourceOver blends onto what is already there. For
            ' white in both eyes, red 255 becomes about 128 and blue about 128.
            imageAttributes.SetColorMatrix(redBlueMatrixRight)
            g.DrawImage(rightImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, GraphicsUnit.Pixel, imageAttributes)
        End Using
        ' The attributes are disposed only after the Graphics block, since both DrawImage calls
        ' read them.
        imageAttributes.Dispose()

        ' No 1.25 brightening pass follows here, so the halved channels stay at roughly half
        ' intensity.
        Return outputImage
    End Function
#End Region

#Region "Gray View"
    ''' <summary>
    ''' Convert to gray stereoscopic view
    ''' </summary>
    Public Shared Function Convert2GrayView(ByVal leftImage As Bitmap, _
                                            ByVal rightImage As Bitmap) As Image
        ' The validation is the same as in Convert2RedBlueView: left image first, then right
        ' image, then equal size.
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        ' The left image is cloned so that the three passes below can overwrite it in place; the
        ' clone, not the caller's bitmap, is what gets changed and returned.
        leftImage = DirectCast(leftImage.Clone(), Bitmap)

        Dim destinationBounds = New Rectangle(Point.Empty, leftImage.Size)
        Dim imageAttributes As New ImageAttributes()
        Dim greyMatrixLeft = New ColorMatrix(New Single()() {New Single() {0.299F, 0, 0, 0, 0}, _
                                                             New Single() {0.587F, 0, 0, 0, 0}, _
                                                             New Single() {0.114F, 0, 0, 0, 0}, _
                                                             New Single() {0, 0, 0, 1, 0}, _
                                                             New Single() {0, 0, 0, 0, 1}})

        ' The right eye's luminance is written into both green and blue. The 0.5 at row four,
        ' column four halves alpha, which makes the later SourceOver blend roughly 50/50 for
        ' opaque pixels.
        Dim greyMatrixRight = New ColorMatrix(New Single()() {New Single() {0, 0.299F, 0.299F, 0, 0}, _
                                                              New Single() {0, 0.587F, 0.587F, 0, 0}, _
                                                              New Single() {0, 0.114F, 0.114F, 0, 0}, _
                                                              New Single() {0, 0, 0, 0.5F, 0}, _
                                                              New Single() {0, 0, 0, 0, 1}})

        ' Graphics.FromImage throws for indexed pixel formats, and the clone keeps the input's
        ' format, so indexed inputs fail at this point.
        Using g As Graphics = Graphics.FromImage(leftImage)
            g.CompositingQuality = CompositingQuality.GammaCorrected
            ' SourceCopy replaces each target pixel instead of blending. The first pass therefore
            ' rewrites the clone from itself with red = luminance and green = blue = 0, while
            ' alpha is kept.
            g.CompositingMode = CompositingMode.SourceCopy
            imageAttributes.SetColorMatrix(greyMatrixLeft)
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
            GraphicsUnit.Pixel, imageAttributes)

            imageAttributes.SetColorMatrix(greyMatrixRight)
            ' This switch to SourceOver lets the half-alpha right pixels mix with the red layer.
            ' For white in both eyes the result is roughly (128, 128, 128) before the final pass;
            ' gamma-corrected compositing shifts the exact numbers.
            g.CompositingMode = CompositingMode.SourceOver
            g.DrawImage(rightImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
            GraphicsUnit.Pixel, imageAttributes)
            ' _FinalColorMatrix scales red, green and blue by 1.25 and leaves alpha alone, and
            ' GDI+ clamps the results to 255, so 128 becomes 160 and 220 saturates. SourceCopy is
            ' set again so that this pass replaces pixels rather than blending the brightened copy
            ' over itself.
            imageAttributes.SetColorMatrix(_FinalColorMatrix)
            g.CompositingMode = CompositingMode.SourceCopy
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
                                    GraphicsUnit.Pixel, imageAttributes) '' Finish color Matrix --> HighContrast
        End Using
        imageAttributes.Dispose()

        ' The returned image is the clone, never the caller's leftImage.
        Return leftImage
    End Function
#End Region

#Region "Color View"
    ''' <summary>
    ''' Convert to StereoColor
    ''' </summary>
    Public Shared Function Convert2ColorView(ByVal leftImage As Bitmap, _
                                              ByVal rightImage As Bitmap) As Image
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        ' Cloned for the same reason as in Convert2GrayView: every pass writes into this copy.
        leftImage = DirectCast(leftImage.Clone(), Bitmap)

        Dim destinationBounds = New Rectangle(Point.Empty, leftImage.Size)
        Dim imageAttributes As New ImageAttributes()

        ' Keeps only the left image's red channel; green and blue are zeroed and alpha is kept.
        Dim colorMatrixLeft = New ColorMatrix(New Single()() {New Single() {1, 0, 0, 0, 0}, _
                                                              New Single() {0, 0, 0, 0, 0}, _
                                                              New Single() {0, 0, 0, 0, 0}, _
                                                              New Single() {0, 0, 0, 1, 0}, _
                                                              New Single() {0, 0, 0, 0, 1}})

        ' Keeps the right image's green and blue, drops its red, and halves alpha for the blend.
        Dim colorMatrixRight = New ColorMatrix(New Single()() {New Single() {0, 0, 0, 0, 0}, _
                                                               New Single() {0, 1, 0, 0, 0}, _
                                                               New Single() {0, 0, 1, 0, 0}, _
                                                              New Single() {0, 0, 0, 0.5F, 0}, _
                                                              New Single() {0, 0, 0, 0, 1}})

        Using g As Graphics = Graphics.FromImage(leftImage)
            g.CompositingQuality = CompositingQuality.GammaCorrected
            g.CompositingMode = CompositingMode.SourceCopy
            imageAttributes.SetColorMatrix(colorMatrixLeft)
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
                               GraphicsUnit.Pixel, imageAttributes)

            imageAttributes.SetColorMatrix(colorMatrixRight)
            g.CompositingMode = CompositingMode.SourceOver
            ' Worked example, ignoring gamma effects: a left pixel (200, 100, 50) and a right
            ' pixel (40, 160, 220) give (200, 0, 0) after the first pass and about (100, 80, 110)
            ' after this half-alpha blend.
            g.DrawImage(rightImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
                               GraphicsUnit.Pixel, imageAttributes)
            imageAttributes.SetColorMatrix(_FinalColorMatrix)
            g.CompositingMode = CompositingMode.SourceCopy
            ' The 1.25 scale then brings that example to about (125, 100, 138).
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, GraphicsUnit.Pixel, imageAttributes) '' Finish color Matrix --> HighContrast
        End Using
        imageAttributes.Dispose()

        Return leftImage
    End Function

    ''' <summary>
    ''' Convert to Half Color Stereoscopic view
    ''' </summary>
    Public Shared Function Convert2HalfColorView(ByVal leftImage As Bitmap, _
                                                 ByVal rightImage As Bitmap) As Image
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        ' A clone again, so the caller's left bitmap stays untouched.
        leftImage = DirectCast(leftImage.Clone(), Bitmap)

        Dim destinationBounds = New Rectangle(Point.Empty, leftImage.Size)
        Dim imageAttributes As New ImageAttributes()

        ' The left eye is reduced to luminance in red, as in the gray view, while the right eye
        ' below keeps its green and blue in colour.
        Dim greyMatrixLeft = New ColorMatrix(New Single()() {New Single() {0.299F, 0, 0, 0, 0}, _
                                                             New Single() {0.587F, 0, 0, 0, 0}, _
                                                             New Single() {0.114F, 0, 0, 0, 0}, _
                                                             New Single() {0, 0, 0, 1, 0}, _
                                                             New Single() {0, 0, 0, 0, 1}})

        ' Identical to the right matrix of Convert2ColorView: green and blue kept, red dropped,
        ' alpha halved.
        Dim colorMatrixRight = New ColorMatrix(New Single()() {New Single() {0, 0, 0, 0, 0}, _
                                                               New Single() {0, 1, 0, 0, 0}, _
                                                               New Single() {0, 0, 1, 0, 0}, _
                                                              New Single() {0, 0, 0, 0.5F, 0}, _
                                                              New Single() {0, 0, 0, 0, 1}})

        Using g As Graphics = Graphics.FromImage(leftImage)
            g.CompositingQuality = CompositingQuality.GammaCorrected
            g.CompositingMode = CompositingMode.SourceCopy
            imageAttributes.SetColorMatrix(greyMatrixLeft)
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
                               GraphicsUnit.Pixel, imageAttributes)

            imageAttributes.SetColorMatrix(colorMatrixRight)
            g.CompositingMode = CompositingMode.SourceOver
            g.DrawImage(rightImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
                               GraphicsUnit.Pixel, imageAttributes)
            ' Here the mode is set before the matrix, unlike in the other functions, but both are
            ' set before the draw, so the final pass behaves the same.
            g.CompositingMode = CompositingMode.SourceCopy
            imageAttributes.SetColorMatrix(_FinalColorMatrix)
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, GraphicsUnit.Pixel, imageAttributes) '' Finish color Matrix --> HighContrast
        End Using
        imageAttributes.Dispose()

        Return leftImage
    End Function
#End Region

#Region "Optimized Color View"
    ''' <summary>
    ''' Convert to Optimized Color Stereoscopic view
    ''' </summary>
    Public Shared Function Convert2OptimizeColorView(ByVal leftImage As Bitmap, _
                                                     ByVal rightImage As Bitmap) As Image
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        ' The passes below overwrite this clone, not the input.
        leftImage = DirectCast(leftImage.Clone(), Bitmap)

        Dim destinationBounds = New Rectangle(Point.Empty, leftImage.Size)
        Dim imageAttributes As New ImageAttributes()

        ' Left red is rebuilt from the left image's green and blue only, as red = 0.7G + 0.3B, and
        ' the original red is ignored. For (255, 100, 50) that gives 70 + 15 = 85.
        Dim colorMatrixLeft = New ColorMatrix(New Single()() {New Single() {0, 0, 0, 0, 0}, _
                                                              New Single() {0.7F, 0, 0, 0, 0}, _
                                                              New Single() {0.3F, 0, 0, 0, 0}, _
                                                              New Single() {0, 0, 0, 1, 0}, _
                                                              New Single() {0, 0, 0, 0, 1}})

        ' Matches the colour view's right matrix: green and blue kept, alpha halved for the
        ' SourceOver blend.
        Dim colorMatrixRight = New ColorMatrix(New Single()() {New Single() {0, 0, 0, 0, 0}, _
                                                               New Single() {0, 1, 0, 0, 0}, _
                                                               New Single() {0, 0, 1, 0, 0}, _
                                                              New Single() {0, 0, 0, 0.5F, 0}, _
                                                              New Single() {0, 0, 0, 0, 1}})

        Using g As Graphics = Graphics.FromImage(leftImage)
            g.CompositingQuality = CompositingQuality.GammaCorrected
            g.CompositingMode = CompositingMode.SourceCopy
            imageAttributes.SetColorMatrix(colorMatrixLeft)
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
                               GraphicsUnit.Pixel, imageAttributes)

            g.CompositingMode = CompositingMode.SourceOver
            imageAttributes.SetColorMatrix(colorMatrixRight)
            g.DrawImage(rightImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
                               GraphicsUnit.Pixel, imageAttributes)
            g.CompositingMode = CompositingMode.SourceCopy
            imageAttributes.SetColorMatrix(_FinalColorMatrix)
            ' Final 1.25 brightening pass with clamping at 255, as in the other anaglyph views.
            g.DrawImage(leftImage, destinationBounds, 0, 0, leftImage.Width, leftImage.Height, _
                                    GraphicsUnit.Pixel, imageAttributes) '' Finish color Matrix --> HighContrast
        End Using
        imageAttributes.Dispose()

        Return leftImage
    End Function
#End Region

#Region "Parallel View im 2:1 Format"
    ''' <summary>
    ''' Convert to parallel Stereoscopic view
    ''' </summary>
    Public Shared Function Convert2ParallelView(ByVal leftImage As Bitmap, _
                                                ByVal rightImage As Bitmap) As Image
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        ' The output doubles the width and keeps the height, so a 640x480 pair becomes 1280x480.
        Dim outputImageSize As Size = leftImage.Size
        outputImageSize.Width = outputImageSize.Width * 2
        Dim outputImage As Bitmap = _
            New Bitmap(outputImageSize.Width, outputImageSize.Height, PixelFormat.Format24bppRgb)
        ' Source and destination start as the same rectangle, so each image is copied at 1:1
        ' scale.
        Dim destinationBounds As New Rectangle(Point.Empty, rightImage.Size)
        Dim sourceBounds As Rectangle = destinationBounds
        Using gP As Graphics = Graphics.FromImage(outputImage)
            With gP
                ' SourceCopy writes pixels straight into the fresh target without blending.
                .CompositingMode = CompositingMode.SourceCopy

                .DrawImage(leftImage, destinationBounds, sourceBounds, GraphicsUnit.Pixel)
                ' Shifting by one image width places the right image directly after the left one,
                ' at x = 640 in the example.
                destinationBounds.X += sourceBounds.Width
                .DrawImage(rightImage, destinationBounds, sourceBounds, GraphicsUnit.Pixel)
            End With
        End Using

        Return outputImage
    End Function

    ''' <summary>
    ''' Convert to cross Stereoscopic view
    ''' </summary>
    Public Shared Function Convert2CrossView(ByVal leftImage As Bitmap, _
                                             ByVal rightImage As Bitmap) As Image
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        ' Same canvas and arithmetic as Convert2ParallelView; only the drawing order of the two
        ' eyes is swapped.
        Dim outputImageSize As Size = leftImage.Size
        outputImageSize.Width = outputImageSize.Width * 2
        Dim outputImage As Bitmap = _
            New Bitmap(outputImageSize.Width, outputImageSize.Height, PixelFormat.Format24bppRgb)
        Dim destinationBounds As New Rectangle(Point.Empty, rightImage.Size)
        Dim sourceBounds As Rectangle = destinationBounds
        Using gP As Graphics = Graphics.FromImage(outputImage)
            With gP
                .CompositingMode = CompositingMode.SourceCopy
                ' The right eye goes to the left half and the left eye to the right half.
                .DrawImage(rightImage, destinationBounds, sourceBounds, GraphicsUnit.Pixel)
                destinationBounds.X += sourceBounds.Width
                .DrawImage(leftImage, destinationBounds, sourceBounds, GraphicsUnit.Pixel)
            End With
        End Using

        Return outputImage
    End Function
#End Region

#Region "SideBySide in halbe Breite"
    ''' <summary>
    ''' Convert to side by side Stereoscopic view in half width
    ''' </summary>
    Public Shared Function Convert2SideBySideView(ByVal leftImage As Bitmap, _
                                                  ByVal rightImage As Bitmap) As Image
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        ' The output keeps the size of a single input, so each eye must be squeezed to half width.
        Dim outputImageSize As Size = leftImage.Size
        Dim outputImage As Bitmap = _
            New Bitmap(outputImageSize.Width, outputImageSize.Height, PixelFormat.Format24bppRgb)
        Dim destinationBounds As New Rectangle(Point.Empty, rightImage.Size)
        Dim sourceBounds As Rectangle = destinationBounds
        ' Integer division: a 1920-wide image gives two 960-wide halves. With an odd width such as
        ' 641, each half is 320 wide and the last output column is not drawn to.
        destinationBounds.Width = (destinationBounds.Width \ 2)
        Using gP As Graphics = Graphics.FromImage(outputImage)
            With gP
                .CompositingMode = CompositingMode.SourceCopy
                ' Because destination and source widths differ, DrawImage performs a horizontal
                ' downscale here.
                .CompositingQuality = CompositingQuality.HighQuality
                .DrawImage(leftImage, destinationBounds, sourceBounds, GraphicsUnit.Pixel)
                ' The offset is the half width, not the source width, so the right eye starts
                ' exactly where the left one ends.
                destinationBounds.X += destinationBounds.Width
                .DrawImage(rightImage, destinationBounds, sourceBounds, GraphicsUnit.Pixel)
            End With
        End Using

        Return outputImage
    End Function
#End Region

#Region "SideBySide im 16:9 Format"
    ''' <summary>
    ''' Convert to side by side Stereoscopic view cut to 16:9
    ''' </summary>
    Public Shared Function Convert2SideBySideViewHDTVCut(ByVal leftImage As Bitmap, _
                                                         ByVal rightImage As Bitmap) As Image
        If leftImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_LEFTIMAGEMISSING), Exception3D.ErrorType.LeftImageMissing)
        End If
        If rightImage Is Nothing Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_RIGHTIMAGEMISSING), Exception3D.ErrorType.RightImageMissing)
        End If

        If leftImage.Size <> rightImage.Size Then
            Throw New Exception3D(String.Format(My.Resources.EXCEPTION_IMAGESIZE, leftImage.Size.ToString(), rightImage.Size.ToString()), Exception3D.ErrorType.ImageSize)
        End If

        Dim AspectRatioNewSize As Size
        ' The canvas size depends only on the left width. A width of 1920 or more gives 1920x1080,
        ' and anything narrower gives 1280x720 through either inner branch.
        If leftImage.Width < 1920 Then
            If leftImage.Width < 1280 Then
                AspectRatioNewSize.Width = 1280
                AspectRatioNewSize.Height = 720
            Else
                AspectRatioNewSize.Width = 1280
                AspectRatioNewSize.Height = 720
            End If
        Else
            AspectRatioNewSize.Width = 1920
            AspectRatioNewSize.Height = 1080
        End If

        ' Both canvas sizes share the ratio 16/9, about 1.7778, which drives the crop below.
        Dim outputAspectRatio As Double = (AspectRatioNewSize.Width / AspectRatioNewSize.Height)  '' 16:9 = 1,7777777777777777777777777777778
        Dim outputImage As Bitmap = _
            New Bitmap(AspectRatioNewSize.Width, AspectRatioNewSize.Height, PixelFormat.Format24bppRgb)
        ' Each eye gets one half of the canvas: 640x720 or 960x1080.
        Dim destinationBounds As Rectangle = New Rectangle(0, 0, (AspectRatioNewSize.Width \ 2), AspectRatioNewSize.Height)

        Dim sourceBounds As Rectangle
        Dim sourceAspectRatio As Double = (leftImage.Width / leftImage.Height)
        ' Select Case compares the doubles exactly, so only an exact ratio match takes the first
        ' branch. Near matches fall to the crop branches, which then trim at most about a pixel.
        Select Case sourceAspectRatio
            Case outputAspectRatio
                sourceBounds = New Rectangle(0, 0, leftImage.Width, leftImage.Height)
            ' A wider source keeps its height, and its width is cut to ratio times height and
            ' centred. For 2560x1080 the width is CInt(1.7778 x 1080) = 1920 and x = (2560 - 1920)
            ' \ 2 = 320. For 1366x768 the width is 1365 and x = 0.
            Case Is > outputAspectRatio
                Dim sourceWidth_Conv As Integer = CInt((outputAspectRatio * leftImage.Height))
                sourceBounds = New Rectangle(((leftImage.Width - sourceWidth_Conv) \ 2), 0, sourceWidth_Conv, leftImage.Height)
            ' A taller source keeps its width, and its height is cut to width divided by ratio and
            ' centred. For 1024x768 the height is CInt(1024 / 1.7778) = 576 and y = (768 - 576) \
            ' 2 = 96.
            Case Is < outputAspectRatio
                Dim sourceHeight_Conv As Integer = CInt((leftImage.Width / outputAspectRatio))
                sourceBounds = New Rectangle(0, ((leftImage.Height - sourceHeight_Conv) \ 2), leftImage.Width, sourceHeight_Conv)
        End Select

        Using gP As Graphics = Graphics.FromImage(outputImage)
            With gP
                .CompositingMode = CompositingMode.SourceCopy
                .CompositingQuality = CompositingQuality.HighQuality
                ' The crop is then scaled into the half-width destination, so each eye is squeezed
                ' horizontally by two. The same sourceBounds serves the right image because both
                ' sizes were checked to be equal.
                .DrawImage(leftImage, destinationBounds, sourceBounds, GraphicsUnit.Pixel)
                destinationBounds.X += destinationBounds.Width
                .DrawImage(rightImage, destinationBounds, sourceBounds, GraphicsUnit.Pixel)
            End With
        End Using

        ' The result always has one of the two fixed canvas sizes, whatever the input size.
        Return outputImage
    End Function
#End Region

End Class
End Namespace
