Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Class Fortschritt
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New()
        End Sub
        
        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("My.Fortschritt", GetType(Fortschritt).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.DockStyle.
        '''</summary>
        Public Shared ReadOnly Property lblStatus_Dock() As System.Windows.Forms.DockStyle
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("bf9753f5f359"), resourceCulture)
                Return CType(obj,System.Windows.Forms.DockStyle)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Font.
        '''</summary>
        Public Shared ReadOnly Property lblStatus_Font() As System.Drawing.Font
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("a961ff67ac5ad145"), resourceCulture)
                Return CType(obj,System.Drawing.Font)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Point.
        '''</summary>
        Public Shared ReadOnly Property lblStatus_Location() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("af0a7f57663bfbbd84653071"), resourceCulture)
                Return CType(obj,System.Drawing.Point)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.Padding.
        '''</summary>
        Public Shared ReadOnly Property lblStatus_Margin() As System.Windows.Forms.Padding
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("fe755b3df0fe4136"), resourceCulture)
                Return CType(obj,System.Windows.Forms.Padding)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Size.
        '''</summary>
        Public Shared ReadOnly Property lblStatus_Size() As System.Drawing.Size
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("e7d682e6645fc239"), resourceCulture)
                Return CType(obj,System.Drawing.Size)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Int32.
        '''</summary>
        Public Shared ReadOnly Property lblStatus_TabIndex() As Integer
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("f44652e058bf36a3"), resourceCulture)
                Return CType(obj,Integer)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.DockStyle.
        '''</summary>
        Public Shared ReadOnly Property ProgressBar_Dock() As System.Windows.Forms.DockStyle
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("ff991f02ba1f83a8"), resourceCulture)
                Return CType(obj,System.Windows.Forms.DockStyle)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Point.
        '''</summary>
        Public Shared ReadOnly Property ProgressBar_Location() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("500e91cac942520a"), resourceCulture)
                Return CType(obj,System.Drawing.Point)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Size.
        '''</summary>
        Public Shared ReadOnly Property ProgressBar_Size() As System.Drawing.Size
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("a26eea26254abf7f"), resourceCulture)
                Return CType(obj,System.Drawing.Size)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Int32.
        '''</summary>
        Public Shared ReadOnly Property ProgressBar_TabIndex() As Integer
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("a7a05b7bac37154a"), resourceCulture)
                Return CType(obj,Integer)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Size.
        '''</summary>
        Public Shared ReadOnly Property staFehler_Size() As System.Drawing.Size
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("869aa7472c9a3d83"), resourceCulture)
                Return CType(obj,System.Drawing.Size)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Size.
        '''</summary>
        Public Shared ReadOnly Property staPosition_Size() As System.Drawing.Size
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("8a95e8e63432f477"), resourceCulture)
                Return CType(obj,System.Drawing.Size)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Boolean.
        '''</summary>
        Public Shared ReadOnly Property staTime_AutoSize() As Boolean
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("f28582b47915b0c2"), resourceCulture)
                Return CType(obj,Boolean)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Size.
        '''</summary>
        Public Shared ReadOnly Property staTime_Size() As System.Drawing.Size
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("f6987e6e9015dac6"), resourceCulture)
                Return CType(obj,System.Drawing.Size)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Point.
        '''</summary>
        Public Shared ReadOnly Property Status_Location() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("dd8286218062d4a47ed33931"), resourceCulture)
                Return CType(obj,System.Drawing.Point)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Size.
        '''</summary>
        Public Shared ReadOnly Property Status_Size() As System.Drawing.Size
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("38a6713b8721c92b"), resourceCulture)
                Return CType(obj,System.Drawing.Size)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Int32.
        '''</summary>
        Public Shared ReadOnly Property Status_TabIndex() As Integer
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("11f5b3cd5c72dd4a"), resourceCulture)
                Return CType(obj,Integer)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge.
        '''</summary>
        Public Shared ReadOnly Property Status_Text() As String
            Get
                Return ResourceManager.GetString(ak.gw("c5880d700eb349b96a856b020c86cf07"), resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Point.
        '''</summary>
        Public Shared ReadOnly Property Status_TrayLocation() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("e5a9755904cbcae59d89d29f18e002046a7fc25431c3cdeb4323bc0b2a0c6f830b1e714b058c13ff"), resourceCulture)
                Return CType(obj,System.Drawing.Point)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Int32.
        '''</summary>
        Public Shared ReadOnly Property tlpDialog_ColumnCount() As Integer
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("c9760d6ff23f2b000862a8cc8817bcd7"), resourceCulture)
                Return CType(obj,Integer)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.DockStyle.
        '''</summary>
        Public Shared ReadOnly Property tlpDialog_Dock() As System.Windows.Forms.DockStyle
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("2ed4c4f10ee8958d"), resourceCulture)
                Return CType(obj,System.Windows.Forms.DockStyle)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.TableLayoutSettings.
        '''</summary>
        Public Shared ReadOnly Property tlpDialog_LayoutSettings() As System.Windows.Forms.TableLayoutSettings
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("d0fbe71a061930289f448d812d05dfa7"), resourceCulture)
                Return CType(obj,System.Windows.Forms.TableLayoutSettings)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Point.
        '''</summary>
        Public Shared ReadOnly Property tlpDialog_Location() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("84659a47ac81e4949084"), resourceCulture)
                Return CType(obj,System.Drawing.Point)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.Padding.
        '''</summary>
        Public Shared ReadOnly Property tlpDialog_Padding() As System.Windows.Forms.Padding
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("53d74fe1ce5b374b"), resourceCulture)
                Return CType(obj,System.Windows.Forms.Padding)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Int32.
        '''</summary>
        Public Shared ReadOnly Property tlpDialog_RowCount() As Integer
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("9bf79dc16e94c575"), resourceCulture)
                Return CType(obj,Integer)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Size.
        '''</summary>
        Public Shared ReadOnly Property tlpDialog_Size() As System.Drawing.Size
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("06d298c0f2ee7e2e"), resourceCulture)
                Return CType(obj,System.Drawing.Size)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Int32.
        '''</summary>
        Public Shared ReadOnly Property tlpDialog_TabIndex() As Integer
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("21cb4e1cc8bb099e"), resourceCulture)
                Return CType(obj,Integer)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.DockStyle.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_Dock() As System.Windows.Forms.DockStyle
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("bf9753f5f359"), resourceCulture)
                Return CType(obj,System.Windows.Forms.DockStyle)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Font.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_Font() As System.Drawing.Font
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("21a1b5242f4b014de257c10423734e5feb88a3d27d85e082"), resourceCulture)
                Return CType(obj,System.Drawing.Font)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Point.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_Location() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("af0a7f57663bfbbd84653071"), resourceCulture)
                Return CType(obj,System.Drawing.Point)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.Padding.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_Margin() As System.Windows.Forms.Padding
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("fe755b3df0fe4136"), resourceCulture)
                Return CType(obj,System.Windows.Forms.Padding)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Int32.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_MaxLength() As Integer
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("3f267d17401f7e548810efd40ce15222"), resourceCulture)
                Return CType(obj,Integer)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Boolean.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_Multiline() As Boolean
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("8e0f7e26ca2ae6be"), resourceCulture)
                Return CType(obj,Boolean)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Windows.Forms.ScrollBars.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_ScrollBars() As System.Windows.Forms.ScrollBars
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("3abebaa73b345bf9ab0713be68a98602"), resourceCulture)
                Return CType(obj,System.Windows.Forms.ScrollBars)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Drawing.Size.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_Size() As System.Drawing.Size
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("19bf1c286f9a5fc2"), resourceCulture)
                Return CType(obj,System.Drawing.Size)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Int32.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_TabIndex() As Integer
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("e568cd5f8f4e2105"), resourceCulture)
                Return CType(obj,Integer)
            End Get
        End Property
        
        '''<summary>
        '''  Sucht eine lokalisierte Ressource vom Typ System.Boolean.
        '''</summary>
        Public Shared ReadOnly Property txtStatus_WordWrap() As Boolean
            Get
                Dim obj As Object = ResourceManager.GetObject(ak.gw("835f0c68a8af01ed"), resourceCulture)
                Return CType(obj,Boolean)
            End Get
        End Property
    End Class
End Namespace
