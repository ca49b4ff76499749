Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("My.Fortschritt", GetType(Resources).Assembly)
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
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich "".
        '''</summary>
        Friend ReadOnly Property ZeroLengthString() As String
            Get
                Return ResourceManager.GetString("ZeroLengthString", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ": ".
        '''</summary>
        Friend ReadOnly Property BinaryClass_ObjectName_Sep1() As String
            Get
                Return ResourceManager.GetString("BinaryClass_ObjectName_Sep1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich "(".
        '''</summary>
        Friend ReadOnly Property BinaryClass_ObjectName_Sep2() As String
            Get
                Return ResourceManager.GetString("BinaryClass_ObjectName_Sep2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ")".
        '''</summary>
        Friend ReadOnly Property BinaryClass_ObjectName_Sep3() As String
            Get
                Return ResourceManager.GetString("BinaryClass_ObjectName_Sep3", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ": value type not supported: ".
        '''</summary>
        Friend ReadOnly Property BinaryClass_New_Exception01() As String
            Get
                Return ResourceManager.GetString("BinaryClass_New_Exception01", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ": ".
        '''</summary>
        Friend ReadOnly Property BinaryClass_ReadFile_Exception1_Sep1() As String
            Get
                Return ResourceManager.GetString("BinaryClass_ReadFile_Exception1_Sep1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich " (".
        '''</summary>
        Friend ReadOnly Property BinaryClass_ReadFile_Exception1_Sep2() As String
            Get
                Return ResourceManager.GetString("BinaryClass_ReadFile_Exception1_Sep2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich " bytes)".
        '''</summary>
        Friend ReadOnly Property BinaryClass_ReadFile_Exception1_Sep3() As String
            Get
                Return ResourceManager.GetString("BinaryClass_ReadFile_Exception1_Sep3", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ".tmp".
        '''</summary>
        Friend ReadOnly Property BinaryClass_WriteFile_Param1_Tempmarker() As String
            Get
                Return ResourceManager.GetString("BinaryClass_WriteFile_Param1_Tempmarker", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ".getStringByCursor".
        '''</summary>
        Friend ReadOnly Property BinaryClass_getStringByCursor_FuncName() As String
            Get
                Return ResourceManager.GetString("BinaryClass_getStringByCursor_FuncName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ", ".
        '''</summary>
        Friend ReadOnly Property BinaryClass_getStringByCursor_Exception02_Sep1() As String
            Get
                Return ResourceManager.GetString("BinaryClass_getStringByCursor_Exception02_Sep1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ".getString".
        '''</summary>
        Friend ReadOnly Property BinaryClass_getString_FuncName() As String
            Get
                Return ResourceManager.GetString("BinaryClass_getString_FuncName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ".getSubBinary".
        '''</summary>
        Friend ReadOnly Property BinaryClass_getSubBinary_OperationName() As String
            Get
                Return ResourceManager.GetString("BinaryClass_getSubBinary_OperationName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich " (empty)".
        '''</summary>
        Friend ReadOnly Property BinaryClass_getSubBinary_Info2() As String
            Get
                Return ResourceManager.GetString("BinaryClass_getSubBinary_Info2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ", ".
        '''</summary>
        Friend ReadOnly Property BinaryClass_setByteArray_Exception01_Sep1() As String
            Get
                Return ResourceManager.GetString("BinaryClass_setByteArray_Exception01_Sep1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich ", ".
        '''</summary>
        Friend ReadOnly Property BinaryClass_setByteArray_Exception01_Sep2() As String
            Get
                Return ResourceManager.GetString("BinaryClass_setByteArray_Exception01_Sep2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich "The left image is missing.".
        '''</summary>
        Friend ReadOnly Property EXCEPTION_LEFTIMAGEMISSING() As String
            Get
                Return ResourceManager.GetString("EXCEPTION_LEFTIMAGEMISSING", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich "The right image is missing.".
        '''</summary>
        Friend ReadOnly Property EXCEPTION_RIGHTIMAGEMISSING() As String
            Get
                Return ResourceManager.GetString("EXCEPTION_RIGHTIMAGEMISSING", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Sucht eine lokalisierte Zeichenfolge ähnlich "The images differ in size: left {0}, right {1}.".
        '''</summary>
        Friend ReadOnly Property EXCEPTION_IMAGESIZE() As String
            Get
                Return ResourceManager.GetString("EXCEPTION_IMAGESIZE", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
