' The base of the encoders. It stands in a namespace that only the project imports, so that in
' files importing System.Drawing.Imaging the name Encoder still means System.Drawing.Imaging.Encoder.
Namespace Picture.Encoding.Base
    Public MustInherit Class Encoder
    End Class
End Namespace

Namespace Picture.Encoding
    ''' <summary>
    ''' A Huffman code: its length in bits and its value.
    ''' </summary>
    Public Structure BitString
        Public length As Byte
        Public value As UShort
    End Structure

    ''' <summary>
    ''' Pixel access over a Bitmap: its pixels are read once as 32-bit BGRA rows.
    ''' </summary>
    Public Class WPBitmapData
        Implements IDisposable

        Protected _Disposed As Boolean
        Private _Bitmap As Bitmap
        Private _Pixels() As Byte = {}
        Private _Stride As Integer
        Private _Size As Size

        Public Property Bitmap() As Bitmap
            Get
                Return _Bitmap
            End Get
            Set(ByVal value As Bitmap)
                _Bitmap = value
                _Size = value.Size
                Dim data As Imaging.BitmapData = value.LockBits(New Rectangle(Point.Empty, _Size), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
                Try
                    _Stride = data.Stride
                    ReDim _Pixels(_Stride * _Size.Height - 1)
                    Runtime.InteropServices.Marshal.Copy(data.Scan0, _Pixels, 0, _Pixels.Length)
                Finally
                    value.UnlockBits(data)
                End Try
            End Set
        End Property

        Public ReadOnly Property Size() As Size
            Get
                Return _Size
            End Get
        End Property

        ''' <summary>Bytes per pixel row.</summary>
        Public ReadOnly Property Stride() As Integer
            Get
                Return _Stride
            End Get
        End Property

        ''' <summary>The value of bit i (1 shifted left by i).</summary>
        Public ReadOnly Property BitMask(ByVal i As Integer) As Integer
            Get
                Return 1 << i
            End Get
        End Property

        Public Function GetPixelOffset(ByVal pt As Point) As Integer
            Return pt.Y * _Stride + pt.X * 4
        End Function

        ''' <summary>
        ''' Reads the pixel at a byte offset; an offset past the last pixel (the blocks at the right and
        ''' lower edges) reads the last pixel.
        ''' </summary>
        Public Sub GetPixel(ByVal offset As Integer, ByRef r As Byte, ByRef g As Byte, ByRef b As Byte)
            offset = Math.Max(0, Math.Min(offset, _Pixels.Length - 4))
            b = _Pixels(offset)
            g = _Pixels(offset + 1)
            r = _Pixels(offset + 2)
        End Sub

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            _Pixels = Nothing
            _Disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
