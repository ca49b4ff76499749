Namespace Dialog.Routinen
''' <summary>
''' Liest eine Windows-Verknüpfung (.lnk, Shell Link Binary File Format) selbst und liefert ihr Ziel:
''' den LocalBasePath aus LinkInfo, sonst den RELATIVE_PATH aus StringData.
''' </summary>
Public Class ShellLink
   Implements IDisposable

   Private _Target As String = ""

   Public Sub New(ByVal LinkFile As String)
      Dim lvLink As New Binary(System.IO.File.ReadAllBytes(LinkFile), "LittleEndian")
      ' Header: 0x4C Bytes, LinkFlags bei 0x14
      Dim lvFlags As UInteger = lvLink.getUInteger(&H14)
      Dim lvPos As Integer = &H4C

      ' HasLinkTargetIDList: IDListSize und IDList überspringen
      If (lvFlags And 1UI) <> 0 Then lvPos += 2 + lvLink.getUShort(lvPos)

      ' HasLinkInfo: LocalBasePath & CommonPathSuffix, falls VolumeIDAndLocalBasePath gesetzt ist
      If (lvFlags And 2UI) <> 0 Then
         If (lvLink.getUInteger(lvPos + 8) And 1UI) <> 0 Then
            _Target = lvLink.getASCIIZ(lvPos + CInt(lvLink.getUInteger(lvPos + 16))) & lvLink.getASCIIZ(lvPos + CInt(lvLink.getUInteger(lvPos + 24)))
         End If
         lvPos += CInt(lvLink.getUInteger(lvPos))
      End If
      If _Target.Length > 0 OrElse (lvFlags And 8UI) = 0 Then Return

      ' StringData: NAME_STRING (HasName) überspringen, dann RELATIVE_PATH, bei IsUnicode in UTF-16
      Dim lvCharSize As Integer = If((lvFlags And &H80UI) <> 0, 2, 1)
      If lvCharSize = 2 Then lvLink.CharSet = BinaryCharSet.Unicode
      If (lvFlags And 4UI) <> 0 Then lvPos += 2 + lvCharSize * lvLink.getUShort(lvPos)
      _Target = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(LinkFile), lvLink.getString(lvPos + 2, lvCharSize * lvLink.getUShort(lvPos)))
   End Sub

   ''' <summary>Pfad der Datei, auf die die Verknüpfung zeigt.</summary>
   Public ReadOnly Property Target() As String
      Get
         Return _Target
      End Get
   End Property

   Public Sub Dispose() Implements IDisposable.Dispose
   End Sub
End Class
End Namespace
