' Holds a horizontal and a vertical resolution with a unit and reduces them to one dots-per-inch
' figure. CalcDPI prefers XResolution, falls back to YResolution, and returns 0 when neither is
' set or the unit matches no case.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Picture
  Public Class DPI
    Public Unit As DPIUnit = DPIUnit.Unknown
    Public XResolution As Types.Bruch = Nothing
    Public YResolution As Types.Bruch = Nothing
    Public Sub New()
    End Sub
    Public Sub New(ByVal DPI As Integer, ByVal Unit As DPIUnit)
      Me.XResolution = New Types.Bruch_UINT(DPI)
      Me.YResolution = New Types.Bruch_UINT(DPI)
      Me.Unit = Unit
    End Sub
    Public Function CalcDPI() As Double
      Select Case Me.Unit
        Case DPIUnit.DPI
          If Me.XResolution IsNot Nothing Then
            Return Me.XResolution.ToDouble
          ElseIf Me.YResolution IsNot Nothing Then
            Return Me.YResolution.ToDouble
          End If
        Case DPIUnit.DPCM
          If Me.XResolution IsNot Nothing Then
            ' Per-centimetre values are scaled by 2.54, e.g. 118 per cm gives 299.72.
            Return Me.XResolution.ToDouble * 2.54
          ElseIf Me.YResolution IsNot Nothing Then
            Return Me.YResolution.ToDouble * 2.54
          End If
        ' Unit and Unknown return the stored value unscaled.
        Case DPIUnit.Unit, DPIUnit.Unknown
          If Me.XResolution IsNot Nothing Then
            Return Me.XResolution.ToDouble
          ElseIf Me.YResolution IsNot Nothing Then
            Return Me.YResolution.ToDouble
          End If
      End Select
      Return 0
    End Function
  End Class

End Namespace
