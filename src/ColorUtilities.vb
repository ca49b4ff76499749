Imports System.Runtime.CompilerServices

Namespace ColorUtilities
    ''' <summary>
    ''' Helligkeit einer Farbe im HSL-Modell ändern; Farbton, Sättigung und Alpha bleiben.
    ''' </summary>
    Public Module ColorExtensions
        ''' <summary>Multipliziert die HSL-Helligkeit mit factor (Ergebnis 0 bis 1).</summary>
        <Extension()> _
        Public Function ModifyBrightness(ByVal color As Color, ByVal factor As Double) As Color
            ' SetBrightness clamps the product, so factor 2 on lightness 0.7 gives 1.0 (white) and
            ' a negative factor gives 0 (black).
            Return SetBrightness(color, color.GetBrightness() * factor)
        End Function

        ''' <summary>Setzt die HSL-Helligkeit auf brightness (0 bis 1).</summary>
        <Extension()> _
        Public Function SetBrightness(ByVal color As Color, ByVal brightness As Double) As Color
            Dim l As Double = Math.Max(0.0, Math.Min(1.0, brightness))
            Dim h As Double = color.GetHue() / 360.0
            Dim s As Double = color.GetSaturation()
            ' This is the usual HSL-to-RGB step. Halving pure red (h 0, s 1, l 0.5 becomes 0.25)
            ' gives q 0.5 and p 0, and the channels come out as red 128, green 0, blue 0.
            Dim q As Double = If(l < 0.5, l * (1 + s), l + s - l * s)
            Dim p As Double = 2 * l - q
            Return color.FromArgb(color.A, HueToByte(p, q, h + 1 / 3), HueToByte(p, q, h), HueToByte(p, q, h - 1 / 3))
        End Function

        ''' <summary>
        ''' t wraps once into 0..1, so the ±1/3 offsets stay in range. The piecewise ramp then gives
        ''' a level between p and q, which is scaled to 0–255 and rounded.
        ''' </summary>
        Private Function HueToByte(ByVal p As Double, ByVal q As Double, ByVal t As Double) As Integer
            If t < 0 Then t += 1
            If t > 1 Then t -= 1
            Dim v As Double
            If t < 1 / 6 Then
                v = p + (q - p) * 6 * t
            ElseIf t < 1 / 2 Then
                v = q
            ElseIf t < 2 / 3 Then
                v = p + (q - p) * (2 / 3 - t) * 6
            Else
                v = p
            End If
            Return CInt(Math.Round(v * 255))
        End Function
    End Module
End Namespace
