''' <summary>
''' Declares a converter for 16- and 32-bit signed and unsigned integers stored in byte arrays, with
''' ByteOrder naming the byte order an implementation uses. The get methods read one value at
''' Position, or Length values starting there. The set methods write one value or an array of values
''' and return a Boolean. The array setters take an optional Anzahl count that defaults to -1.
''' Because the interface is called Convert, it hides System.Convert for code in the same namespace,
''' so that code has to write System.Convert in full.
''' </summary>
Public Interface Convert
  ReadOnly Property ByteOrder() As String
#Region "One Item"
#Region "Unsigned Values"
  Function getUShort(ByVal Data As Byte(), ByVal Position As Integer) As UShort
  Function getUInteger(ByVal Data As Byte(), ByVal Position As Integer) As UInteger
#End Region
#Region "Signed Values"
  Function getShort(ByVal Data As Byte(), ByVal Position As Integer) As Short
  Function getInteger(ByVal Data As Byte(), ByVal Position As Integer) As Integer
#End Region
#Region "Set - Values"
  Function setUShort(ByVal Data As Byte(), ByVal Position As Integer, ByVal Value As UShort) As Boolean
  Function setShort(ByVal Data As Byte(), ByVal Position As Integer, ByVal Value As Short) As Boolean
  Function setUInteger(ByVal Data As Byte(), ByVal Position As Integer, ByVal Value As UInteger) As Boolean
  Function setInteger(ByVal Data As Byte(), ByVal Position As Integer, ByVal Value As Integer) As Boolean
#End Region
#End Region
#Region "Array"
#Region "Get - UShort"
  Function getUShortArray(ByVal Data As Byte(), ByVal Position As Integer, ByVal Length As Integer) As UShort()
#End Region
#Region "Get - UInteger"
  Function getUIntegerArray(ByVal Data As Byte(), ByVal Position As Integer, ByVal Length As Integer) As UInteger()
#End Region
#Region "Get - Short"
  Function getShortArray(ByVal Data As Byte(), ByVal Position As Integer, ByVal Length As Integer) As Short()
#End Region
#Region "Get - Integer"
  Function getIntegerArray(ByVal Data As Byte(), ByVal Position As Integer, ByVal Length As Integer) As Integer()
#End Region
#Region "Set - UShort"
  Function setUShortArray(ByVal Data As Byte(), ByVal Position As Integer, ByVal Values As UShort(), Optional ByVal Anzahl As Integer = -1) As Boolean
#End Region
#Region "Set - UInteger"
  Function setUIntegerArray(ByVal Data As Byte(), ByVal Position As Integer, ByVal Values As UInteger(), Optional ByVal Anzahl As Integer = -1) As Boolean
#End Region
#Region "Set - Short"
  Function setShortArray(ByVal Data As Byte(), ByVal Position As Integer, ByVal Values As Short(), Optional ByVal Anzahl As Integer = -1) As Boolean
#End Region
#Region "Set - Integer"
  Function setIntegerArray(ByVal Data As Byte(), ByVal Position As Integer, ByVal Values As Integer(), Optional ByVal Anzahl As Integer = -1) As Boolean
#End Region
#End Region
End Interface
