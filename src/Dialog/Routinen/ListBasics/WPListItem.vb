' Holds a display text, a bold flag and an image for a list entry, exposed through the
' ExtendedListItem interface.
Imports System.Drawing

Namespace Dialog.Routinen.ListBasics
Public Class WPListItem
   Implements ExtendedListItem

   Private _Bold As Boolean
   Private _Value As String
   Private _Image As Image

   ''' <summary>
   ''' Assigning through the Overridable properties means a subclass's overrides already run during
   ''' construction.
   ''' </summary>
   Public Sub New()
      Me.Bold = False
      Me.Value = ""
      Me.Image = Nothing
   End Sub

   Public Overridable Property Bold() As Boolean Implements ExtendedListItem.Bold
      Get
         Return _Bold
      End Get
      Set(ByVal value As Boolean)
         _Bold = value
      End Set
   End Property

   Public Overridable Property Value() As String Implements ExtendedListItem.Value
      Get
         Return _Value
      End Get
      Set(ByVal value As String)
         _Value = value
      End Set
   End Property

   ''' <summary>
   ''' Controls that show items through ToString display Value; a Value of Nothing yields Nothing.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return _Value
   End Function

   Public Overridable Property Image() As Image Implements ExtendedListItem.Image
      Get
         Return _Image
      End Get
      Set(ByVal Value As Image)
         _Image = Value
      End Set
   End Property
End Class
End Namespace
