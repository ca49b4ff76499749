' Paints two-band gradient bars for button and bar backgrounds and converts bitmaps to grayscale,
' all through shared GDI+ routines. Each bar style has core routines that paint onto a caller's
' Graphics: one overload for a Rectangle and one clipped to a GraphicsPath. DrawVistaBar picks its
' four colors from a BarType preset, while DrawGlassBar, DrawGlassBarLight and DrawGlassBarPressed
' derive their shades from one color, chosen by that color's brightness. The Get... functions
' render a core routine into a new 32bpp ARGB bitmap, rotate or flip it, and return either the
' bitmap or a tiling TextureBrush over it. The GenerateBackgroundImage... routines render into a
' 24bpp bitmap, and their Control overloads install it as the control's stretched background,
' optionally reading the color from the control's Tag. Once a core routine has drawn, it calls
' ResetTransform, so a transform the caller set on the Graphics doesn't survive; the path overload
' of DrawVistaBar then also restores the state it saved.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports RenraRia.ColorUtilities

Namespace Dialog.Routinen
''' <summary>
''' Routinen für die Zeichnen von Grafiken 
''' </summary>
''' <remarks></remarks>
Public Class Graphics
    ''' <summary>
    ''' Stellt die Art der ColorButton Darstellung ein.
    ''' </summary>
    Enum ColorButtonStyle
        ''' <summary>
        ''' Standard Style (XP Style).
        ''' </summary>
        Standard
        ''' <summary>
        ''' Flach designter Button.
        ''' </summary>
        Flat
        ''' <summary>
        ''' ColorButtons wird nur als UserControl angezeigt.
        ''' </summary>
        UserControl
        ''' <summary>
        ''' ColorButton als Version 3.X im Ribbon Modern Design.
        ''' </summary>
        Modern
    End Enum
    ''' <summary>
    ''' Windows-GDI Graphicsobjekte
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly ZeroPoint As New Point(0, 0)

    ''' <summary>
    ''' Nothing in the class assigns it, so it keeps the default Point (0, 0), the same value as
    ''' ZeroPoint. The DrawVistaBar gradients start here and run straight down to just below each
    ''' band's height.
    ''' </summary>
    Private Shared ReadOnly MinusPoint As Point

    ''' <summary>
    ''' Weiss für oberen Vordergrund der DzBar (Vista / Win7)
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly UpperWhiteColor As Color = Color.FromArgb(200, 255, 255, 255)

    ''' <summary>
    ''' Weiss für unterrn Vordergrund der DzBar (Vista / Win7)
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly UnderWhiteColor As Color = Color.FromArgb(180, 255, 255, 255)

    'TextDrafts (Color Style MS Word 2007-2010)
    ''' <summary>
    ''' Stellt die Richtung des 3D-TextDrafts dar.
    ''' </summary>
    ''' <remarks></remarks>
    Enum Text3DDirection
        Unknown = -1
        ''' <summary>
        ''' Kein 3D-Effekt. Gibt nur den normalen Text aus.
        ''' </summary>
        None = 0
        ''' <summary>
        ''' 3D-Text oben links.
        ''' </summary>
        ''' <remarks></remarks>
        UpperLeft = 1
        ''' <summary>
        ''' 3D-Text unten rechts.
        ''' </summary>
        ''' <remarks></remarks>
        LowerRight = 2
    End Enum


    ''' <summary>
    ''' These pens and brushes are public, writable shared state. A value assigned here is seen by
    ''' every user of the class, and disposing one affects all of them.
    ''' </summary>
    Public Shared FramePen As Pen
    Public Shared FramePenDisabled As Pen
    Public Shared FramePenHover As Pen
    Public Shared FramePenHoverDark As Pen
    Public Shared FramePenToolstripHover As Pen
    Public Shared BrushWhiteTransparent As SolidBrush
    Public Shared BrushBlackTransparent As SolidBrush


    ''' <summary>
    ''' The same shared-state rule applies to these two pens as to the frame pens above.
    ''' </summary>
    Public Shared PenWhiteTransparent As Pen
    Public Shared PenBlackTransparent As Pen


    ''' <summary>
    ''' Ermöglicht ein Bild in ein Graustufenbild umzuwandeln.
    ''' </summary>
    ''' <param name="original">Original Bild</param>
    ''' <returns>Graustufenbild</returns>
    Public Shared Function ConvertBitmapColorToGray(ByVal original As Bitmap) As Bitmap
        'ColorMatrix erzeugen
        If original Is Nothing Then Return Nothing
        ' Row i holds the weights of input channel i (R, G, B, A, offset) in each output channel,
        ' so every output color channel gets 0.3·R + 0.59·G + 0.11·B. Alpha passes through
        ' unchanged and nothing is added. Example: pure red (255, 0, 0) gives 0.3·255 ≈ 76 in all
        ' three channels, a dark gray.
        Dim grayMatrix As Single()() = {New Single() {0.3, 0.3, 0.3, 0.0, 0.0}, New Single() {0.59, 0.59, 0.59, 0.0, 0.0}, New Single() {0.11, 0.11, 0.11, 0.0, 0.0}, New Single() {0.0, 0.0, 0.0, 1.0, 0.0}, New Single() {0.0, 0.0, 0.0, 0.0, 1.0}}
        Dim colorMatrix As New ColorMatrix(grayMatrix)

        'Neues Bitmap erzeugen und eine Graphics-Instanz erstellen
        Dim newBitmap As New Bitmap(original.Width, original.Height)
        'Aktuelle ColorMatrix zuweisen
        Using ia As New ImageAttributes
            ' The matrix is applied per pixel while DrawImage copies the whole source rectangle
            ' into the equally sized target. original is only read, and the caller owns both the
            ' original and the returned bitmap.
            Using gfx As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(newBitmap)
                'Rechteck erzeugen
                Dim rect As New Rectangle(0, 0, newBitmap.Width, newBitmap.Height)
                'ColorMatrix zuweisen
                ia.SetColorMatrix(colorMatrix)
                'Neues Bild erzeugen
                gfx.DrawImage(original, rect, 0, 0, original.Width, original.Height, GraphicsUnit.Pixel, ia)
            End Using
        End Using

        ' The constructor used above gives newBitmap the default 32bpp ARGB format, whatever pixel
        ' format original had, so transparency is kept through the alpha row of the matrix.
        Return newBitmap
    End Function

#Region "Enum Definitionen"
    ''' <summary>
    ''' Stellt die verschiedenen Typen von Bar-Hinterdgrund dar.
    ''' </summary>
    Enum BarType
        ''' <summary>
        ''' Standard Farben.
        ''' </summary>
        ''' <remarks></remarks>
        Standard
        ''' <summary>
        ''' Hover Farben.
        ''' </summary>
        ''' <remarks></remarks>
        Hover
        ''' <summary>
        ''' Press Farben.
        ''' </summary>
        ''' <remarks></remarks>
        Pressed
        ''' <summary>
        ''' Schwarze Farben.
        ''' </summary>
        ''' <remarks></remarks>
        Black
        ''' <summary>
        ''' Pressed in Schwarz.
        ''' </summary>
        ''' <remarks></remarks>
        BlackPressed
        ''' <summary>
        ''' Benutzer-Definierte Farben.
        ''' </summary>
        ''' <remarks></remarks>
        UserDefined
    End Enum
#End Region

    ''' <summary>
    ''' Zeichnet einen MS-Vista-Bar
    ''' </summary>
    ''' <param name="bounds">Rectangle des Zeichenbereiches</param>
    ''' <param name="g">Graphic Objekt des Steuerelements</param>
    ''' <param name="mode">Modus zum Zeichnen des VistaBars</param>
    ''' <param name="color">Farbe für ColorButton (Only BarType.UserDefined)</param>
    ''' <remarks></remarks>
    Public Shared Sub DrawVistaBar(ByVal bounds As Rectangle, ByVal g As System.Drawing.Graphics, ByVal mode As BarType, Optional ByVal color As Color = Nothing)
        ' The names ending in 1 are the top and bottom stops of the upper band's gradient, and the
        ' names ending in 2 are those of the lower band.
        Dim colorVistaBar1, colorVistaBar1Under, colorVistaBar2, colorVistaBar2Under As Color
        Dim vistaBarGradientRect, vistaBarGradientRect2 As Rectangle
        Dim vistaBarPoint As Point

        ' This negative value is kept only by Pressed and BlackPressed; every other preset
        ' replaces it with the positive form. CInt rounds to even, so for a height of 24 the term
        ' 0.72 becomes 1, and lowerDiff starts at -2.
        Dim lowerDiff As Integer = CInt(-3 * bounds.Height / 100) - 1


        ' Every preset except UserDefined uses fixed RGB stops. The mode alone decides which
        ' colors are used and whether lowerDiff becomes positive.
        Select Case mode
            Case BarType.Standard
                colorVistaBar1 = Color.FromArgb(250, 250, 250)
                colorVistaBar1Under = Color.FromArgb(230, 230, 230)
                colorVistaBar2 = Color.FromArgb(219, 219, 219)
                colorVistaBar2Under = Color.FromArgb(207, 207, 207)
                ' A positive lowerDiff shortens the upper band. For a height of 100, 3·100/100 − 1
                ' = 2, so the upper band gets 50 − 2 = 48 rows instead of 50.
                lowerDiff = CInt(3 * bounds.Height / 100) - 1
            Case BarType.Hover
                colorVistaBar1 = Color.FromArgb(234, 246, 253)
                colorVistaBar1Under = Color.FromArgb(194, 234, 255)
                colorVistaBar2 = Color.FromArgb(186, 224, 249)
                colorVistaBar2Under = Color.FromArgb(167, 217, 245)
                lowerDiff = CInt(3 * bounds.Height / 100) - 1
            ' Pressed keeps the negative lowerDiff, so its upper band grows. For a height of 100,
            ' lowerDiff is −4 and the upper band gets 54 rows.
            Case BarType.Pressed
                colorVistaBar1 = Color.FromArgb(229, 244, 252)
                colorVistaBar1Under = Color.FromArgb(196, 229, 246)
                colorVistaBar2 = Color.FromArgb(152, 209, 239)
                colorVistaBar2Under = Color.FromArgb(104, 179, 219)
            Case BarType.Black
                colorVistaBar1 = Color.FromArgb(162, 162, 162)
                colorVistaBar1Under = Color.FromArgb(73, 73, 73)
                colorVistaBar2 = Color.FromArgb(1, 1, 1)
                colorVistaBar2Under = Color.FromArgb(2, 2, 2)
                lowerDiff = CInt(3 * bounds.Height / 100) - 1
            ' Like Pressed, BlackPressed keeps the negative lowerDiff, which makes its upper band
            ' taller than half the height.
            Case BarType.BlackPressed
                colorVistaBar1 = Color.FromArgb(64, 64, 64)
                colorVistaBar1Under = Color.FromArgb(41, 41, 41)
                colorVistaBar2 = Color.FromArgb(2, 2, 2)
                colorVistaBar2Under = Color.FromArgb(0)
            ' Here the four stops come from the caller's color. The branch depends on
            ' GetBrightness, the HSL lightness (max + min)/2 of the RGB channels on a 0..1 scale.
            Case BarType.UserDefined
                lowerDiff = CInt(3 * bounds.Height / 100) - 1
                ' Example: (100, 150, 200) has lightness (200 + 100)/510 ≈ 0.59, so it takes Case
                ' Else. Navy (0, 0, 128) gives ≈ 0.25 and takes the < 0.3 branch. Exactly 0.3 or
                ' 0.8 also falls to Case Else.
                Select Case color.GetBrightness()
                    Case 0.0F
                        ' Lightness 0 means all RGB channels are 0. Color equality in
                        ' System.Drawing also compares the known-color identity, so only
                        ' Color.Black itself jumps to the fixed grays. A black built with
                        ' FromArgb, or the default Color.Empty when no color is passed, stays in
                        ' this branch.
                        If color = Color.Black Then
                            GoTo ColorBlack
                        End If

                        ' For a zero-lightness color that isn't Color.Black, the upper band fades
                        ' from a lifted shade to the color itself. The lower band uses FromArgb(0)
                        ' for both stops.
                        colorVistaBar1 = color.SetBrightness(0.6)
                        colorVistaBar1Under = color
                        colorVistaBar2 = Color.FromArgb(0)
                        colorVistaBar2Under = Color.FromArgb(0)

                        GoTo ColorEnd
' These are the same fixed stops as the Black preset, reached only from the Color.Black test
' above.
ColorBlack:
                        colorVistaBar1 = Color.FromArgb(162, 162, 162)
                        colorVistaBar1Under = Color.FromArgb(73, 73, 73)
                        colorVistaBar2 = Color.FromArgb(1, 1, 1)
                        colorVistaBar2Under = Color.FromArgb(2, 2, 2)

                        GoTo ColorEnd
                    ' For dark colors, the upper band's top stop is ModifyBrightness(2.0) of the
                    ' color, and the lower band uses factors 0.9 and 0.8.
                    Case Is < 0.3F
                        colorVistaBar1 = color.ModifyBrightness(2.0)
                        colorVistaBar1Under = color
                        colorVistaBar2 = color.ModifyBrightness(0.9)
                        colorVistaBar2Under = color.ModifyBrightness(0.8)
                        GoTo ColorEnd
                    ' For very light colors, the lower band's bottom stop (factor 1.3) has a
                    ' larger factor than its top stop (0.8).
                    Case Is > 0.8F
                        colorVistaBar1 = color.ModifyBrightness(1.6)
                        colorVistaBar1Under = color
                        colorVistaBar2 = color.ModifyBrightness(0.8)
                        colorVistaBar2Under = color.ModifyBrightness(1.3)
                        GoTo ColorEnd
                    ' For mid-range colors, all four stops come from factors close to 1. This
                    ' branch reaches ColorEnd by falling out of both Select blocks rather than by
                    ' GoTo.
                    Case Else
                        colorVistaBar1 = color.ModifyBrightness(1.025)
                        colorVistaBar1Under = color.ModifyBrightness(0.935)
                        colorVistaBar2 = color.ModifyBrightness(0.85)
                        colorVistaBar2Under = color.ModifyBrightness(0.75)
                End Select

            ' An undefined BarType value exits before any drawing or transform change, so nothing
            ' is painted and the Graphics is left as it was.
            Case Else
                Exit Sub
        End Select

' Every preset and every UserDefined branch arrives here with all four colors and lowerDiff set.
ColorEnd:

        'Verlaufsgradient 1

        vistaBarGradientRect = bounds
        ' Worked example for height 24 with Standard (lowerDiff 0): the upper band is 12 rows and
        ' the lower band 24 − 12 + 1 = 13. With Pressed (lowerDiff −2) they are 14 and 11. Both
        ' bands keep bounds' X and Width.
        With vistaBarGradientRect
            .Height = bounds.Height \ 2
            .Y = 0

            ' The copy is taken before the height adjustment so that the lower rectangle inherits
            ' X and Width. Its Height is set anew two lines down.
            vistaBarGradientRect2 = vistaBarGradientRect
            .Height -= lowerDiff
            ' The lower band takes whatever the upper band leaves plus one row. Together the bands
            ' cover height + 1 rows, which matches the extra row gained by starting one pixel
            ' above bounds.Y.
            vistaBarGradientRect2.Height = bounds.Height - .Height + 1
            vistaBarGradientRect2.Y = 0
        End With
        vistaBarPoint.X = 0
        ' The gradient runs from y 0 to one row past the upper band, so the bottom stop is just
        ' reached at the band's last row.
        vistaBarPoint.Y = vistaBarGradientRect.Height + 1
        Using lgb1 As New Drawing2D.LinearGradientBrush(MinusPoint, vistaBarPoint, colorVistaBar1, colorVistaBar1Under)
            Dim vistaBarPoint2 As Point
            vistaBarPoint2.X = 0
            ' The lower band's gradient also spans its own height plus one, measured from its own
            ' top, because the second translation below moves the origin there.
            vistaBarPoint2.Y = vistaBarGradientRect2.Height + 1
            Using lgb2 As New Drawing2D.LinearGradientBrush(MinusPoint, vistaBarPoint2, colorVistaBar2, colorVistaBar2Under)
                Try
                    ' Both rectangles have Y = 0, so this translation places the upper band at
                    ' bounds.Y − 1. The translation is added to any transform already on g.
                    g.TranslateTransform(0, bounds.Y - 1)

                    g.FillRectangle(lgb1, vistaBarGradientRect)

                    ' Only UserDefined gets the translucent white overlay (alpha 200 fading to
                    ' 180) over its upper band, which lightens the caller's color there.
                    If mode = BarType.UserDefined Then
                        Using lgb As New LinearGradientBrush(MinusPoint, vistaBarPoint, UpperWhiteColor, UnderWhiteColor)
                            g.FillRectangle(lgb, vistaBarGradientRect)
                        End Using
                    End If

                    ' Moving the origin down by the upper band's height makes the lower band start
                    ' directly under it, with no gap or overlap.
                    g.TranslateTransform(0, vistaBarGradientRect.Height)

                    g.FillRectangle(lgb2, vistaBarGradientRect2)
                Finally
                    ' ResetTransform sets the identity matrix, so both translations are removed
                    ' even if a fill throws. Any transform the caller had set on g is gone as
                    ' well.
                    g.ResetTransform()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Zeichnet einen Vista-Bar
    ''' </summary>
    ''' <param name="bounds">Rectangle des Zeichenbereiches</param>
    ''' <param name="g">Graphic Objekt des Steuerelements</param>
    ''' <param name="mode">Modus zum Zeichnen des VistaBars</param>
    ''' <param name="color">Farbe für ColorButton (Only Color.UserDefined)</param>
    ''' <remarks></remarks>
    Public Shared Sub DrawVistaBar(ByVal bounds As GraphicsPath, ByVal g As System.Drawing.Graphics, ByVal mode As BarType, Optional ByVal color As Color = Nothing)
        ' The bar is laid out in the truncated bounding box of the path, and the clip trims it to
        ' the path's shape.
        Dim graphicsPathRectangle As Rectangle = Rectangle.Truncate(bounds.GetBounds())

        Dim colorVistaBar1, colorVistaBar1Under, colorVistaBar2, colorVistaBar2Under As Color
        Dim vistaBarGradientRect, vistaBarGradientRect2 As Rectangle
        Dim vistaBarPoint As Point

        ' Both the clip and the full graphics state are captured so that the Finally block can put
        ' them back, including on the early Exit Sub below.
        Dim oldRegion As System.Drawing.Region = g.Clip
        Dim graphicsState As System.Drawing.Drawing2D.GraphicsState = g.Save()
        Try
            ' Clipping to a Region built from the path limits the rectangular fills to the path's
            ' interior.
            g.Clip = New System.Drawing.Region(bounds)
            'Path prüfen auf einfärben
            bounds.FillMode = FillMode.Alternate


            ' The lowerDiff rule and the preset colors match the Rectangle overload, computed from
            ' the height of the path's bounding box.
            Dim lowerDiff As Integer = CInt(-3 * graphicsPathRectangle.Height / 100) - 1

            Select Case mode
                Case BarType.Standard
                    colorVistaBar1 = Color.FromArgb(250, 250, 250)
                    colorVistaBar1Under = Color.FromArgb(230, 230, 230)
                    colorVistaBar2 = Color.FromArgb(219, 219, 219)
                    colorVistaBar2Under = Color.FromArgb(207, 207, 207)
                    lowerDiff = CInt(3 * graphicsPathRectangle.Height / 100) - 1
                Case BarType.Hover
                    colorVistaBar1 = Color.FromArgb(234, 246, 253)
                    colorVistaBar1Under = Color.FromArgb(194, 234, 255)
                    colorVistaBar2 = Color.FromArgb(186, 224, 249)
                    colorVistaBar2Under = Color.FromArgb(167, 217, 245)
                    lowerDiff = CInt(3 * graphicsPathRectangle.Height / 100) - 1
                Case BarType.Pressed
                    colorVistaBar1 = Color.FromArgb(229, 244, 252)
                    colorVistaBar1Under = Color.FromArgb(196, 229, 246)
                    colorVistaBar2 = Color.FromArgb(152, 209, 239)
                    colorVistaBar2Under = Color.FromArgb(104, 179, 219)

                Case BarType.Black
                    colorVistaBar1 = Color.FromArgb(162, 162, 162)
                    colorVistaBar1Under = Color.FromArgb(73, 73, 73)
                    colorVistaBar2 = Color.FromArgb(1, 1, 1)
                    colorVistaBar2Under = Color.FromArgb(2, 2, 2)
                    lowerDiff = CInt(3 * graphicsPathRectangle.Height / 100) - 1
                Case BarType.BlackPressed
                    colorVistaBar1 = Color.FromArgb(64, 64, 64)
                    colorVistaBar1Under = Color.FromArgb(41, 41, 41)
                    colorVistaBar2 = Color.FromArgb(2, 2, 2)
                    colorVistaBar2Under = Color.FromArgb(0)
                Case BarType.UserDefined
                    lowerDiff = CInt(3 * graphicsPathRectangle.Height / 100) - 1
                    Select Case color.GetBrightness()
                        ' Unlike the Rectangle overload, there is no Color.Black test here. Every
                        ' zero-lightness color, Color.Black included, gets the lifted top stop and
                        ' FromArgb(0) stops for the lower band.
                        Case 0.0F
                            colorVistaBar1 = color.SetBrightness(0.6)
                            colorVistaBar1Under = color
                            colorVistaBar2 = Color.FromArgb(0)
                            colorVistaBar2Under = Color.FromArgb(0)

                            GoTo ColorEnd
                        Case Is < 0.3F
                            colorVistaBar1 = color.ModifyBrightness(2.0)
                            colorVistaBar1Under = color
                            colorVistaBar2 = color.ModifyBrightness(0.9)
                            colorVistaBar2Under = color.ModifyBrightness(0.8)
                            GoTo ColorEnd
                        Case Is > 0.8F
                            colorVistaBar1 = color.ModifyBrightness(1.6)
                            colorVistaBar1Under = color
                            colorVistaBar2 = color.ModifyBrightness(0.8)
                            colorVistaBar2Under = color.ModifyBrightness(1.3)
                            GoTo ColorEnd
                        Case Else
                            colorVistaBar1 = color.ModifyBrightness(1.025)
                            colorVistaBar1Under = color.ModifyBrightness(0.935)
                            colorVistaBar2 = color.ModifyBrightness(0.85)
                            colorVistaBar2Under = color.ModifyBrightness(0.75)
                    End Select
                ' Exit Sub here still runs the outer Finally, so the clip and the saved state are
                ' restored even though nothing was drawn.
                Case Else
                    Exit Sub
            End Select

ColorEnd:

            'Verlaufsgradient 1

            vistaBarGradientRect = graphicsPathRectangle
            ' The geometry is the same as in the Rectangle overload. The X and Width of the
            ' bounding box carry into both bands.
            With vistaBarGradientRect
                .Height = graphicsPathRectangle.Height \ 2
                .Y = 0

                vistaBarGradientRect2 = vistaBarGradientRect
                .Height -= lowerDiff
                vistaBarGradientRect2.Height = graphicsPathRectangle.Height - .Height + 1
                vistaBarGradientRect2.Y = 0
            End With
            vistaBarPoint.X = 0
            vistaBarPoint.Y = vistaBarGradientRect.Height + 1
            Using lgb1 As New Drawing2D.LinearGradientBrush(MinusPoint, vistaBarPoint, colorVistaBar1, colorVistaBar1Under)
                Dim vistaBarPoint2 As Point
                vistaBarPoint2.X = 0
                vistaBarPoint2.Y = vistaBarGradientRect2.Height + 1
                Using lgb2 As New Drawing2D.LinearGradientBrush(MinusPoint, vistaBarPoint2, colorVistaBar2, colorVistaBar2Under)
                    Try
                        ' The origin moves to one pixel above the top of the bounding box,
                        ' mirroring bounds.Y − 1 in the Rectangle overload.
                        g.TranslateTransform(0, graphicsPathRectangle.Y - 1)

                        g.FillRectangle(lgb1, vistaBarGradientRect)

                        If mode = BarType.UserDefined Then
                            Using lgb As New LinearGradientBrush(MinusPoint, vistaBarPoint, UpperWhiteColor, UnderWhiteColor)
                                g.FillRectangle(lgb, vistaBarGradientRect)
                            End Using
                        End If

                        g.TranslateTransform(0, vistaBarGradientRect.Height)

                        g.FillRectangle(lgb2, vistaBarGradientRect2)
                    Finally
                        ' ResetTransform clears the translations right away; the outer Finally
                        ' then restores the transform that was saved before drawing.
                        g.ResetTransform()
                    End Try
                End Using
            End Using
        Finally
            ' The clip is set back first, and Restore then reapplies the whole saved state, clip
            ' and transform included.
            g.Clip = oldRegion
            g.Restore(graphicsState)
        End Try
    End Sub

    ''' <summary>
    ''' Liefert ein Vista-Bar als Bitmap
    ''' </summary>
    ''' <param name="size">Größe des nachzubildenden Vista-Bars</param>
    ''' <param name="mode">Modus zum Zeichnen des VistaBars</param>
    ''' <param name="color">Farbe für ColorButton (Only Color.UserDefined)</param>
    ''' <param name="rotate">Ausrichtung des Vista-Bars</param>
    ''' <returns>Bitmap mit dem Vista-Bar</returns>
    ''' <remarks></remarks>
    Public Shared Function GetVistaBarImage(ByVal size As Size, ByVal mode As BarType, Optional ByVal color As Color = Nothing, Optional ByVal rotate As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As Bitmap
        ' A 32bpp ARGB target keeps any pixels the bar doesn't paint transparent. Width and height
        ' must be positive, or the Bitmap constructor throws.
        Dim b As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(b)
            Dim bounds As New Rectangle(ZeroPoint, size)
            ' The bar is always drawn horizontally, filling the whole bitmap from the origin.
            DrawVistaBar(bounds, g, mode, color)
        End Using


        ' Rotation happens after drawing, so a 90° or 270° option turns the bar vertical and swaps
        ' the bitmap's width and height.
        b.RotateFlip(rotate)

        Return b
    End Function

    ''' <summary>
    ''' Liefert ein Vista-Bar als Pinsel
    ''' </summary>
    ''' <param name="size">Größe des nachzubildenden Vista-Bars</param>
    ''' <param name="mode">Modus zum Zeichnen des VistaBars</param>
    ''' <param name="color">Farbe für ColorButton (Only Color.UserDefined)</param>
    ''' <param name="rotate">Ausrichtung des Vista-Bars</param>
    ''' <returns>Pinsel mit dem Vista-Bar als Texture</returns>
    ''' <remarks></remarks>
    Public Shared Function GetVistaBarBrush(ByVal size As Size, ByVal mode As BarType, Optional ByVal color As Color = Nothing, Optional ByVal rotate As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As System.Drawing.Brush
        ' The bar's gradients vary only with y, so a strip at most 32 pixels wide tiles into the
        ' same picture across any width while keeping the bitmap small.
        If size.Width > 32 Then size.Width = 32
        Dim b As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(b)
            Dim bounds As New Rectangle(ZeroPoint, size)
            DrawVistaBar(bounds, g, mode, color)
        End Using


        b.RotateFlip(rotate)
        ' A TextureBrush tiles from the drawing surface's origin, not from the filled shape. The
        ' bands line up with a fill only when its top sits at a multiple of the tile height, or
        ' when the brush transform is adjusted.
        Dim res As New TextureBrush(b)

        res.WrapMode = WrapMode.Tile
        Return res
    End Function

    ''' <summary>
    ''' Zeichnet einen Glass-Bar
    ''' </summary>
    ''' <param name="bounds">Rechteck (Rectangle), wo der Bar gezeichnet werden soll</param>
    ''' <param name="c2">Farbe</param>
    ''' <param name="g">Graphics-Objekt des Controls</param>
    Public Shared Sub DrawGlassBar(ByVal bounds As Rectangle, ByVal c2 As Color, ByVal g As System.Drawing.Graphics)
        ' An empty rectangle returns before the transform is touched.
        If bounds.IsEmpty Then Exit Sub

        ' When both sides are below 2 pixels (for example 1×1), no gradient is drawn and the area
        ' gets a plain fill. A rectangle that is only narrow in one direction still takes the
        ' gradient path.
        If bounds.Width < 2 AndAlso bounds.Height < 2 Then
            Using br As New SolidBrush(c2) : g.FillRectangle(br, bounds) : End Using
            Exit Sub
        End If

        ' For height 20, the upper band covers rows 0–10 (11 rows) and the lower band covers rows
        ' 11–20 (10 rows). For height 21, the rows are 0–10 and 11–20, which fill it exactly.
        Dim halfheight As Integer = bounds.Height \ 2
        Dim otherstart As Integer = halfheight + 1
        ' The two fills below use coordinates relative to the bar's top-left corner.
        g.TranslateTransform(bounds.X, bounds.Y)
        ' pb is the top of the lower band and the end of the upper band's gradient. pa is
        ' halfheight, one row earlier, and ends the lower band's gradient.
        Dim pb As PointF = New PointF(0, otherstart)
        Dim pa As PointF = New PointF(0, halfheight)

        ' The branch thresholds match the UserDefined branches of DrawVistaBar: exactly 0, below
        ' 0.3, above 0.8, and everything else.
        Select Case c2.GetBrightness()
            Case 0.0F
                ' Zero lightness gets a solid lower band, and its upper band fades from a lifted
                ' shade down to the color.
                Using br As New SolidBrush(c2) : g.FillRectangle(br, 0, otherstart, bounds.Width, halfheight) : End Using
                Using br As New LinearGradientBrush(ZeroPoint, pb, c2.SetBrightness(0.6), c2) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using
            Case Is < 0.3F
                ' The lower band's gradient runs from y 0 to halfheight and tiles, because tiling
                ' is the default wrap mode of LinearGradientBrush. The band starts at otherstart,
                ' so its colors begin again near the top stop.
                Using br As New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(0.9), c2.ModifyBrightness(0.8)) : g.FillRectangle(br, 0, otherstart, bounds.Width, halfheight) : End Using
                Using br As New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(2.0), c2) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using
            Case Is > 0.8F
                Using br As New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(0.8), c2.ModifyBrightness(1.3)) : g.FillRectangle(br, 0, otherstart, bounds.Width, halfheight) : End Using
                Using br As New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(1.6), c2) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using
            Case Else
                Using br As New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(0.85), c2.ModifyBrightness(0.75)) : g.FillRectangle(br, 0, otherstart, bounds.Width, halfheight) : End Using
                Using br As New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(1.025), c2.ModifyBrightness(0.935)) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using
        End Select

        ' The translucent white overlay is drawn over the upper band for every color, on top of
        ' the branch's own gradient.
        Using br As New LinearGradientBrush(ZeroPoint, pb, UpperWhiteColor, UnderWhiteColor) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using

        ' This clears the translation set above, together with any transform the caller had on g.
        g.ResetTransform()
    End Sub

    ''' <summary>
    ''' Zeichnet einen Glass-Bar
    ''' </summary>
    ''' <param name="bounds">Pfad, wo der Bar gezeichnet werden soll</param>
    ''' <param name="c2">Farbe</param>
    ''' <param name="g">Graphics-Objekt des Controls</param>
    Public Shared Sub DrawGlassBar(ByVal bounds As GraphicsPath, ByVal c2 As Color, ByVal g As System.Drawing.Graphics)
        ' The band layout uses the truncated bounding box of the path, and the clip limits the
        ' paint to the path itself.
        Dim graphicsPathRectangle As Rectangle = Rectangle.Truncate(bounds.GetBounds())

        Dim oldRegion As System.Drawing.Region = g.Clip
        ' The previous clip is held in oldRegion and put back once drawing is done.
        g.Clip = New System.Drawing.Region(bounds)
        ' The path object belongs to the caller, so this fill mode stays set on it after the call.
        bounds.FillMode = FillMode.Alternate

        Dim halfheight As Integer = graphicsPathRectangle.Height \ 2
        Dim otherstart As Integer = halfheight + 1
        Dim pb As PointF = New PointF(0, otherstart)
        Dim pa As PointF = New PointF(0, halfheight)

        ' The branches and the overlay match the Rectangle overload, with the bounding box in
        ' place of the rectangle.
        g.TranslateTransform(graphicsPathRectangle.X, graphicsPathRectangle.Y)
        Select Case c2.GetBrightness()
            Case 0.0F
                g.FillRectangle(New SolidBrush(c2), 0, otherstart, graphicsPathRectangle.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.SetBrightness(0.6), c2), 0, 0, graphicsPathRectangle.Width, otherstart)
            Case Is < 0.3F
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(0.9), c2.ModifyBrightness(0.8)), 0, otherstart, graphicsPathRectangle.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(2.0), c2), 0, 0, graphicsPathRectangle.Width, otherstart)
            Case Is > 0.8F
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(0.8), c2.ModifyBrightness(1.3)), 0, otherstart, graphicsPathRectangle.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(1.6), c2), 0, 0, graphicsPathRectangle.Width, otherstart)
            Case Else
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(0.85), c2.ModifyBrightness(0.75)), 0, otherstart, graphicsPathRectangle.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(1.025), c2.ModifyBrightness(0.935)), 0, 0, graphicsPathRectangle.Width, otherstart)
        End Select

        ' This is the same translucent white overlay on the upper band as in the Rectangle
        ' overload.
        g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, UpperWhiteColor, UnderWhiteColor), 0, 0, graphicsPathRectangle.Width, otherstart)
        g.ResetTransform()

        ' The clip is set back to what the caller had. The transform has already been reset to
        ' identity at this point.
        g.Clip = oldRegion
    End Sub

    ''' <summary>
    ''' Liefert einen Glass-Bar als Bitmap
    ''' </summary>
    ''' <param name="size">Größe des nachzubildenden Glass Bars</param>
    ''' <param name="c1">Farbe als Color</param>
    ''' <param name="rotate">Ausrichtung des Glass Bars</param>
    ''' <returns>Bitmap mit der Abbildung des Glass Bars</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGlassBarImage(ByVal size As Size, ByVal c1 As Color, Optional ByVal rotate As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As Bitmap
        ' The bitmap is transparent wherever the bar isn't painted, and it is rotated or flipped
        ' after drawing, as in GetVistaBarImage.
        Dim res As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(res)
            Dim bounds As New Rectangle(ZeroPoint, size)
            DrawGlassBar(bounds, c1, g)
        End Using
        res.RotateFlip(rotate)
        Return res
    End Function

    ''' <summary>
    ''' Liefert einen Glass-Bar als Pinsel
    ''' </summary>
    ''' <param name="size">Größe des nachzubildenden Vista-Bars</param>
    ''' <param name="c1">Farbe als Color</param>
    ''' <param name="rotate">Ausrichtung des Glass Bars</param>
    ''' <returns>Pinsel mit dem Glass Bar als Texture</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGlassBarLightBrush(ByVal size As Size, ByVal c1 As Color, Optional ByVal rotate As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As System.Drawing.Brush
        ' The width is capped at 32 here, as in GetVistaBarBrush, because this bar also varies
        ' only with y. The brush is filled from DrawGlassBarLight.
        If size.Width > 32 Then size.Width = 32
        Dim res As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(res)
            Dim bounds As New Rectangle(ZeroPoint, size)
            DrawGlassBarLight(bounds, c1, g)
        End Using
        res.RotateFlip(rotate)
        Dim b As New TextureBrush(res)
        b.WrapMode = WrapMode.Tile
        Return b
    End Function

    ''' <summary>
    ''' Zeichnet einen hellen Glass-Bar für Hover 
    ''' </summary>
    ''' <param name="bounds">Rechteck (Rectangle), wo der Bar gezeichnet werden soll</param>
    ''' <param name="c2">Farbe</param>
    ''' <param name="g">Graphics-Objekt des Controls</param>
    Public Shared Sub DrawGlassBarLight(ByVal bounds As Rectangle, ByVal c2 As Color, ByVal g As System.Drawing.Graphics)
        ' The bands are split as in DrawGlassBar, with no white overlay. This overload starts
        ' computing directly, without the empty or tiny size check that DrawGlassBar makes.
        Dim halfheight As Integer = bounds.Height \ 2
        Dim otherstart As Integer = halfheight + 1
        Dim pb As PointF = New PointF(0, otherstart)
        Dim pa As PointF = New PointF(0, halfheight)

        g.TranslateTransform(bounds.X, bounds.Y)
        Select Case c2.GetBrightness()
            Case 0.0F
                ' For zero lightness, the lower band fades from the color to SetBrightness(0.2),
                ' and the upper band fades from SetBrightness(0.8) down to the color.
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pa, c2, c2.SetBrightness(0.2)), 0, otherstart, bounds.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.SetBrightness(0.8), c2), 0, 0, bounds.Width, otherstart)
            Case Is < 0.3F
                ' Here the lower band's gradient runs from pa to pb, only one pixel apart. The
                ' gradient therefore tiles with a one-row period across the band.
                g.FillRectangle(New LinearGradientBrush(pa, pb, c2.ModifyBrightness(0.8), c2.ModifyBrightness(1.3)), 0, otherstart, bounds.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(2.0), c2), 0, 0, bounds.Width, otherstart)
            ' For very light colors, both bands use the one-pixel pa to pb gradient. The lower
            ' band spans factors 1.3 to 1.0, and the upper band goes from 1.6 to the color.
            Case Is > 0.8F
                g.FillRectangle(New LinearGradientBrush(pa, pb, c2.ModifyBrightness(1.3), c2.ModifyBrightness(1.0)), 0, otherstart, bounds.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(pa, pb, c2.ModifyBrightness(1.6), c2), 0, 0, bounds.Width, otherstart)
            ' For mid-range colors, the factors are above 1 throughout, which keeps this variant
            ' lighter than DrawGlassBar for the same color.
            Case Else
                g.FillRectangle(New LinearGradientBrush(pa, pb, c2.ModifyBrightness(1.3), c2.ModifyBrightness(1.1)), 0, otherstart, bounds.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(pa, pb, c2.ModifyBrightness(1.2), c2), 0, 0, bounds.Width, otherstart)
        End Select
        ' This clears the translation set above, together with any transform the caller had set on
        ' g.
        g.ResetTransform()
    End Sub


    ''' <summary>
    ''' Zeichnet einen Glass-Bar für Hover 
    ''' </summary>
    ''' <param name="bounds">Pfad, wo der Bar gezeichnet werden soll</param>
    ''' <param name="c2">Farbe</param>
    ''' <param name="g">Graphics-Objekt des Controls</param>
    Public Shared Sub DrawGlassBarLight(ByVal bounds As GraphicsPath, ByVal c2 As Color, ByVal g As System.Drawing.Graphics)
        ' This overload has only three branches. Its gradients all start at ZeroPoint, unlike the
        ' pa to pb gradients of the Rectangle overload.
        Dim graphicsPathRectangle As Rectangle = Rectangle.Truncate(bounds.GetBounds())

        Dim oldRegion As System.Drawing.Region = g.Clip
        g.Clip = New System.Drawing.Region(bounds)
        ' The fill mode is left set on the caller's path after the call.
        bounds.FillMode = FillMode.Alternate

        Dim halfheight As Integer = graphicsPathRectangle.Height \ 2
        Dim otherstart As Integer = halfheight + 1
        Dim pb As PointF = New PointF(0, otherstart)
        Dim pa As PointF = New PointF(0, halfheight)

        g.TranslateTransform(graphicsPathRectangle.X, graphicsPathRectangle.Y)
        Select Case c2.GetBrightness()
            Case 0.0F
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pa, c2, c2.SetBrightness(0.2)), 0, otherstart, graphicsPathRectangle.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.SetBrightness(0.8), c2), 0, 0, graphicsPathRectangle.Width, otherstart)
            Case Is < 0.3F
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(0.8), c2.ModifyBrightness(1.3)), 0, otherstart, graphicsPathRectangle.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(2.0), c2), 0, 0, graphicsPathRectangle.Width, otherstart)
            ' Every color with lightness 0.3 or more uses the factors of DrawGlassBar's > 0.8
            ' branch: 0.8 to 1.3 below, and 1.6 to the color above.
            Case Else
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(0.8), c2.ModifyBrightness(1.3)), 0, otherstart, graphicsPathRectangle.Width, halfheight)
                g.FillRectangle(New LinearGradientBrush(ZeroPoint, pb, c2.ModifyBrightness(1.6), c2), 0, 0, graphicsPathRectangle.Width, otherstart)
        End Select

        g.ResetTransform()

        ' The caller's clip comes back after the transform has been reset to identity.
        g.Clip = oldRegion
    End Sub

    ''' <summary>
    ''' Liefert einen hellen Glass-Bar als Bitmap
    ''' </summary>
    ''' <param name="size">Größe des nachzubildenden Glass Bars</param>
    ''' <param name="c1">Farbe als Color</param>
    ''' <param name="rotate">Ausrichtung des Glass Bars</param>
    ''' <returns>Bitmap mit der Abbildung des Glass Bars</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGlassBarLightImage(ByVal size As Size, ByVal c1 As Color, Optional ByVal rotate As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As Bitmap
        ' The bitmap is rendered with DrawGlassBarLight, then rotated or flipped.
        Dim res As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(res)
            Dim bounds As New Rectangle(ZeroPoint, size)
            DrawGlassBarLight(bounds, c1, g)
        End Using
        res.RotateFlip(rotate)
        Return res
    End Function

    ''' <summary>
    ''' Liefert einen Glass-Bar als Pinsel
    ''' </summary>
    ''' <param name="size">Größe des nachzubildenden Vista-Bars</param>
    ''' <param name="c1">Farbe als Color</param>
    ''' <param name="rotate">Ausrichtung des Glass Bars</param>
    ''' <returns>Pinsel mit dem Glass Bar als Texture</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGlassBarBrush(ByVal size As Size, ByVal c1 As Color, Optional ByVal rotate As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As System.Drawing.Brush
        ' The width is capped at 32 because the bar varies only with y. This brush is filled from
        ' DrawGlassBar, the normal glass bar.
        If size.Width > 32 Then size.Width = 32
        Dim res As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(res)
            Dim bounds As New Rectangle(ZeroPoint, size)
            DrawGlassBar(bounds, c1, g)
        End Using
        res.RotateFlip(rotate)
        Dim b As New TextureBrush(res)
        b.WrapMode = WrapMode.Tile
        Return b
    End Function

    ''' <summary>
    ''' Zeichnet einen Glass-Bar für Press
    ''' </summary>
    ''' <param name="bounds">Rechteck (Rectangle), wo der Bar gezeichnet werden soll</param>
    ''' <param name="c2">Farbe (c1 ist für die oberen Hälfte automatisch ein Weiss)</param>
    ''' <param name="g">Graphics-Objekt des Controls</param>
    Public Shared Sub DrawGlassBarPressed(ByVal bounds As Rectangle, ByVal c2 As Color, ByVal g As System.Drawing.Graphics)
        ' The band split is the same as in DrawGlassBar, with no overlay. Most branches here place
        ' the darker end of each gradient toward the top of its band.
        Dim halfheight As Integer = bounds.Height \ 2
        Dim otherstart As Integer = halfheight + 1
        Dim pb As PointF = New PointF(0, otherstart)
        Dim pa As PointF = New PointF(0, halfheight)

        g.TranslateTransform(bounds.X, bounds.Y)
        ' The two exact cases come first: only pure black has lightness 0, and only pure white has
        ' lightness 1. The range cases after them apply to everything else.
        Select Case c2.GetBrightness()
            Case 0.0F
                Using br As New LinearGradientBrush(ZeroPoint, pa, c2.SetBrightness(0.7), c2) : g.FillRectangle(br, 0, otherstart, bounds.Width, halfheight) : End Using
                Using br As New LinearGradientBrush(ZeroPoint, pb, c2, c2.SetBrightness(0.5)) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using
            ' White can't be lifted further, so this branch darkens it slightly instead, using
            ' SetBrightness(0.95) and SetBrightness(0.8).
            Case 1.0F
                Using br As New LinearGradientBrush(ZeroPoint, pa, c2, c2.SetBrightness(0.95)) : g.FillRectangle(br, 0, otherstart, bounds.Width, halfheight) : End Using
                Using br As New LinearGradientBrush(ZeroPoint, pb, c2.SetBrightness(0.8), c2) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using
            ' For dark colors, each band brightens toward one end, with factors between 1.2 and
            ' 1.75.
            Case Is < 0.3F
                Using br As New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(1.75), c2.ModifyBrightness(1.2)) : g.FillRectangle(br, 0, otherstart, bounds.Width, halfheight) : End Using
                Using br As New LinearGradientBrush(ZeroPoint, pb, c2, c2.ModifyBrightness(1.6)) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using
            ' Any lightness of 0.3 or more that isn't pure white, including very light colors,
            ' takes these factors between 1.1 and 1.4.
            Case Else
                Using br As New LinearGradientBrush(ZeroPoint, pa, c2.ModifyBrightness(1.4), c2.ModifyBrightness(1.1)) : g.FillRectangle(br, 0, otherstart, bounds.Width, halfheight) : End Using
                Using br As New LinearGradientBrush(ZeroPoint, pb, c2, c2.ModifyBrightness(1.3)) : g.FillRectangle(br, 0, 0, bounds.Width, otherstart) : End Using
        End Select
        g.ResetTransform()
    End Sub

    ''' <summary>
    ''' Liefert einen Glass-Bar als Bitmap
    ''' </summary>
    ''' <param name="size">Größe des nachzubildenden Glass Bars</param>
    ''' <param name="c1">Farbe als Color</param>
    ''' <param name="rotate">Ausrichtung des Glass Bars</param>
    ''' <returns>Bitmap mit der Abbildung des Glass Bars</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGlassBarPressedImage(ByVal size As Size, ByVal c1 As Color, Optional ByVal rotate As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As Bitmap
        ' The bitmap is rendered with DrawGlassBarPressed, then rotated or flipped, in the same
        ' pattern as the other image getters.
        Dim res As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(res)
            Dim bounds As New Rectangle(ZeroPoint, size)
            DrawGlassBarPressed(bounds, c1, g)
        End Using
        res.RotateFlip(rotate)
        Return res
    End Function

    ''' <summary>
    ''' Liefert einen Glass-Bar als Pinsel
    ''' </summary>
    ''' <param name="size">Größe des nachzubildenden Vista-Bars</param>
    ''' <param name="c1">Farbe als Color</param>
    ''' <param name="rotate">Ausrichtung des Glass Bars</param>
    ''' <returns>Pinsel mit dem Glass Bar als Texture</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGlassBarPressedBrush(ByVal size As Size, ByVal c1 As Color, Optional ByVal rotate As RotateFlipType = RotateFlipType.RotateNoneFlipNone) As System.Drawing.Brush
        ' The width is capped at 32 and the brush tiles, as in the other brush getters.
        If size.Width > 32 Then size.Width = 32
        Dim res As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(res)
            Dim bounds As New Rectangle(ZeroPoint, size)
            DrawGlassBarPressed(bounds, c1, g)
        End Using
        res.RotateFlip(rotate)
        Dim b As New TextureBrush(res)
        b.WrapMode = WrapMode.Tile
        Return b
    End Function

    ''' <summary>
    ''' Generiert ein Hintergrundbild aus einem Glass Bar
    ''' </summary>
    ''' <param name="color">Farbe für den Hintergrund</param>
    ''' <param name="size">Größe des Bitmaps</param>
    ''' <remarks></remarks>
    Public Shared Function GenerateBackgroundImageGlassBar(ByVal color As Color, ByVal size As Size) As Bitmap
        ' The 24bpp format has no alpha channel, so the returned image is opaque. It is not
        ' rotated.
        Dim glassBarBitmap As Bitmap = New Bitmap(size.Width, size.Height, PixelFormat.Format24bppRgb)
        Using glassBarGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(glassBarBitmap)
            ' New Point is (0, 0), so the bar fills the whole bitmap.
            Dim glassBarRectangle As New Rectangle(New Point, glassBarBitmap.Size)
            DrawGlassBar(glassBarRectangle, color, glassBarGraphics)
        End Using
        Return glassBarBitmap
    End Function

    ''' <summary>
    ''' Generiert ein Hintergrundbild für einen GlasBar im Pressed (Gedrückt) Zustand.
    ''' </summary>
    ''' <param name="color">Farbe für den Hintergrund</param>
    ''' <param name="size">Größe des Bitmaps</param>
    ''' <returns>Bitmap als Hintergrundbild</returns>
    ''' <remarks></remarks>
    Public Shared Function GenerateBackgroundImagePressedGlassBar(ByVal color As Color, ByVal size As Size) As Bitmap
        ' This is the same opaque 24bpp pattern, drawn with DrawGlassBarPressed.
        Dim glassBarBitmap As Bitmap = New Bitmap(size.Width, size.Height, PixelFormat.Format24bppRgb)
        Using glassBarGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(glassBarBitmap)
            Dim glassBarRectangle As New Rectangle(New Point, glassBarBitmap.Size)
            DrawGlassBarPressed(glassBarRectangle, color, glassBarGraphics)
        End Using
        Return glassBarBitmap
    End Function

    ''' <summary>
    ''' Generiert ein Hintergrundbild aus den Tooltipdaten aus einem Vista Bar
    ''' </summary>
    ''' <param name="control">Control, welches ein Backgroundimage erhalten soll</param>
    ''' <param name="index">Index des Tooltips, falls mehrere enthalten sind (Standard:0)</param>
    ''' <remarks>Das Tooltip des Controls in Form eines Int32 (HTML-Style ohne #)</remarks>
    Public Shared Sub GenerateBackgroundImageVistaBar(ByVal control As Control, Optional ByVal index As Integer = 0)
        ' The color comes from the control's Tag, which must be a String. Otherwise, or when the
        ' index is past the last entry, the control is left unchanged.
        With control
            If Not ((TypeOf .Tag Is String)) Then Exit Sub
            ' Entries are separated by ':'. Example: Tag "Red:0-128-255" with index 1 selects
            ' "0-128-255", which becomes FromArgb(255, 0, 128, 255); index 0 selects the named
            ' color Red.
            Dim values As String() = Split(CType(.Tag, String), ":")
            If values.Length <= index Then Exit Sub
            ' The bitmap is only 10 pixels wide because the Stretch layout below widens it to the
            ' control. It is created before the Try, so a control height of 0 makes the
            ' constructor throw to the caller.
            Dim returnObject As Bitmap = New Bitmap(10, .Height, PixelFormat.Format24bppRgb)
            Try
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(returnObject)
                    ' Any '-' marks the entry as a decimal R-G-B triple. Otherwise the whole entry
                    ' is treated as a color name.
                    If InStr(values(index), "-") > 0 Then
                        Dim rgbValues() As String = Split(values(index), "-")
                        ' A missing part, a non-numeric part or a value outside 0..255 throws
                        ' here. The Catch handles it, and the control keeps its old background.
                        DrawVistaBar(New Rectangle(ZeroPoint, returnObject.Size), g, Graphics.BarType.UserDefined, Color.FromArgb(255, CInt(rgbValues(0)), CInt(rgbValues(1)), CInt(rgbValues(2))))
                    Else
                        DrawVistaBar(New Rectangle(ZeroPoint, returnObject.Size), g, Graphics.BarType.UserDefined, Color.FromName(values(index)))
                    End If
                End Using
                ' The background changes only after drawing has succeeded. The control then holds
                ' the new bitmap.
                .BackgroundImage = returnObject
                .BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            Catch
                returnObject.Dispose()
                returnObject = Nothing
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Generiert ein Hintergrundbild aus einem Vista Bar
    ''' </summary>
    ''' <param name="control">Control, welches ein Backgroundimage erhalten soll</param>
    ''' <param name="color">Farbe, die als Hintergrund verwendet werden soll</param>
    ''' <remarks></remarks>
    Public Shared Sub GenerateBackgroundImageVistaBar(ByVal control As Control, ByVal color As Color)
        ' The color is passed in directly, with the same 10-pixel strip, stretch layout and
        ' failure handling as the Tag overload.
        With control
            Dim returnObject As Bitmap = New Bitmap(10, .Height, PixelFormat.Format24bppRgb)
            Try
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(returnObject)
                    DrawVistaBar(New Rectangle(ZeroPoint, returnObject.Size), g, BarType.UserDefined, color)
                End Using
                .BackgroundImage = returnObject
                .BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            Catch
                returnObject.Dispose()
                returnObject = Nothing
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Generiert ein Hintergrundbild aus den Tooltipdaten aus einem GlassBar
    ''' </summary>
    ''' <param name="control">Control, welches ein Backgroundimage erhalten soll</param>
    ''' <param name="index">Index des Tooltips, falls mehrere enthalten sind (Standard:0)</param>
    ''' <remarks>Das Tooltip des Controls in Form eines Int32 (HTML-Style ohne #)</remarks>
    Public Shared Sub GenerateBackgroundImageGlassBar(ByVal control As Control, Optional ByVal index As Integer = 0)
        ' The Tag format and parsing are the same as in the Vista bar overload; the strip is drawn
        ' with DrawGlassBar instead.
        With control
            If Not ((TypeOf .Tag Is String)) Then Exit Sub
            Dim values As String() = Split(CType(.Tag, String), ":")
            If values.Length <= index Then Exit Sub
            Dim returnObject As Bitmap = New Bitmap(10, .Height, PixelFormat.Format24bppRgb)
            Try
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(returnObject)
                    If InStr(values(index), "-") > 0 Then
                        Dim rgbValues() As String = Split(values(index), "-")
                        ' Parts that aren't numeric, or that are out of range, throw into the
                        ' Catch below, which leaves the control's background untouched.
                        DrawGlassBar(New Rectangle(ZeroPoint, returnObject.Size), Color.FromArgb(255, CInt(rgbValues(0)), CInt(rgbValues(1)), CInt(rgbValues(2))), g)
                    Else
                        DrawGlassBar(New Rectangle(ZeroPoint, returnObject.Size), Color.FromName(values(index)), g)
                    End If
                End Using
                .BackgroundImage = returnObject
                .BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            Catch
                returnObject.Dispose()
                returnObject = Nothing
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Generiert ein Hintergrundbild aus einem GlassBar
    ''' </summary>
    ''' <param name="control">Control, welches ein Backgroundimage erhalten soll</param>
    ''' <param name="color">Farbe, die als Hintergrund verwendet werden soll</param>
    ''' <remarks></remarks>
    Public Shared Sub GenerateBackgroundImageGlassBar(ByVal control As Control, ByVal color As Color)
        ' The caller's color is drawn as a glass bar into a 10-pixel strip that is stretched
        ' across the control.
        With control
            Dim returnObject As Bitmap = New Bitmap(10, .Height, PixelFormat.Format24bppRgb)
            Try
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(returnObject)
                    DrawGlassBar(New Rectangle(ZeroPoint, returnObject.Size), color, g)
                End Using
                .BackgroundImage = returnObject
                .BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            Catch
                returnObject.Dispose()
                returnObject = Nothing
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Generiert ein Hintergrundbild für einen GlasBar im Pressed (Gedrückt) Zustand.
    ''' </summary>
    ''' <param name="control">Steuerelement, dessen Hintergrund aktualisiert wird</param>
    ''' <param name="color">Farbe, die als Hintergrund verwendet werden soll</param>
    ''' <remarks></remarks>
    Public Shared Sub GenerateBackgroundImagePressedGlassBar(ByVal control As Control, ByVal color As Color)
        ' Same as the overload above, drawn with DrawGlassBarPressed. A failure while drawing
        ' leaves the previous background in place.
        With control
            Dim returnObject As Bitmap = New Bitmap(10, .Height, PixelFormat.Format24bppRgb)
            Try
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(returnObject)
                    DrawGlassBarPressed(New Rectangle(ZeroPoint, returnObject.Size), color, g)
                End Using
                .BackgroundImage = returnObject
                .BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            Catch
                returnObject.Dispose()
                returnObject = Nothing
            End Try
        End With
    End Sub

End Class
End Namespace
