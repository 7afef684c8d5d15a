Namespace My.Resources

    ''' <summary>
    ''' Generated from the resource file. Hand edits here are lost when it is regenerated.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Public Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' Built on the first access and cached in the module field. Later calls reuse that
                ' instance.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name must match the embedded resource name in this assembly.
                    ' Otherwise lookups throw MissingManifestResourceException.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valrador.Fs.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal Value As Global.System.Globalization.CultureInfo)
                ' Nothing means lookups use the current thread's CurrentUICulture. Any other value
                ' applies to every property in this module.
                resourceCulture = Value
            End Set
        End Property

        '<summary>
        '  Looks up a localized resource of type System.Byte[].
        '</summary>
        Public ReadOnly Property BrotliStaticDic() As Byte()
            Get
                ' GetObject returns Nothing when the name is absent, and the cast then passes
                ' Nothing through. Callers must check before use.
                Dim obj As Object = ResourceManager.GetObject("BrotliStaticDic", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        '<summary>
        '  Looks up a localized resource of type System.Drawing.Icon.
        '</summary>
        Public ReadOnly Property CarotDAV() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("CarotDAV", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Public ReadOnly Property CopyHS() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CopyHS", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '<summary>
        '  Looks up a localized resource of type System.Drawing.Icon.
        '</summary>
        Public ReadOnly Property NetFolder() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("NetFolder", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        '<summary>
        '  Looks up a localized resource of type System.Drawing.Icon.
        '</summary>
        Public ReadOnly Property security() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("security", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
