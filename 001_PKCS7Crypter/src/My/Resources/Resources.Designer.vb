Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Возвращает кэшированный экземпляр ResourceManager, использованный этим классом.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Licensing.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Перезаписывает свойство CurrentUICulture текущего потока для всех
        '  обращений к ресурсу с помощью этого класса ресурса со строгой типизацией.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        '<summary>
        '  Ищет локализованный ресурс типа System.Byte[].
        '</summary>
        Friend ReadOnly Property selravio_ico() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("selravio_ico", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '<summary>
        '  Ищет локализованный ресурс типа System.Byte[].
        '</summary>
        Friend ReadOnly Property SelravioLic() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SelravioLic", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '<summary>
        '  Ищет локализованный ресурс типа System.Byte[].
        '</summary>
        Friend ReadOnly Property alosecurcom() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("alosecurcom", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '<summary>
        '  Ищет локализованный ресурс типа System.Byte[].
        '</summary>
        Friend ReadOnly Property CreateObjectexe() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("CreateObjectexe", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '<summary>
        '  Ищет локализованный ресурс типа System.Byte[].
        '</summary>
        Friend ReadOnly Property CreateObjectvbr() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("CreateObjectvbr", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '<summary>
        '  Ищет локализованный ресурс типа System.Drawing.Bitmap.
        '</summary>
        Friend ReadOnly Property egypt() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("egypt", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Ищет локализованный ресурс типа System.Drawing.Bitmap.
        '</summary>
        Friend ReadOnly Property Selravio_neu_cmyk_300dpi() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Selravio_neu_cmyk_300dpi", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
