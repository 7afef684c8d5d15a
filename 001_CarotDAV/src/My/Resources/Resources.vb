Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the program's resources (My/Resources/Resources.resx).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        ''' <summary>
        ''' Cached manager shared by every resource getter in this module. It stays Nothing until
        ''' the ResourceManager property first builds it, and is reused after that.
        ''' </summary>
        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Culture passed to each GetObject lookup below. While it is Nothing, ResourceManager uses
        ''' the thread's current UI culture, so lookups follow the user's language settings.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>
        ''' Builds the manager lazily the first time any getter runs. The base name
        ''' "CarotDAV.Resources" must match the name of the embedded resources in this assembly. If
        ''' it does not, lookups find no neutral resources and every getter below throws
        ''' MissingManifestResourceException.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' ReferenceEquals tests the field directly, without any overloaded equality. Only
                ' the first call creates a manager; later calls skip straight to the return.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("CarotDAV.Resources", GetType(Resources).Assembly)
                End If
                ' Returns the same instance on every call after the first, so the resource sets it
                ' loads are kept for the life of the module.
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' Overrides the culture for every lookup below. If no satellite resources exist for the
        ''' chosen culture, the lookup falls back to the neutral resources embedded in the main
        ''' assembly.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                ' Returns only a culture set here explicitly. It does not report the UI culture
                ' actually used while the field is Nothing.
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                ' Takes effect on the next getter call. Objects already returned by earlier calls
                ' are not changed.
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        ''' Program icon. Both password dialogs in the document assign it to Me.Icon in their Load
        ''' handlers.
        ''' </summary>
        Friend ReadOnly Property CarotDAV() As System.Drawing.Icon
            Get
                ' GetObject returns Nothing when no resource has this key, and CType passes
                ' Nothing through, so the caller then gets Nothing. A resource of another type
                ' makes the cast throw InvalidCastException.
                Return CType(ResourceManager.GetObject("CarotDAV", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        ''' <summary>
        ''' Each getter does its own lookup on every access and stores nothing, so only the manager
        ''' above is cached.
        ''' </summary>
        Friend ReadOnly Property Collection() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Collection", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Document() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Document", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Document_Split() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Document_Split", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        ''' <summary>
        ''' The resource key itself has the leading underscore. The property name and the key string
        ''' must both stay "_Error" for the lookup to find it.
        ''' </summary>
        Friend ReadOnly Property _Error() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("_Error", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Security_Overlay() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Security_Overlay", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Warning_Overlay() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Warning_Overlay", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        ''' <summary>
        ''' From here on, each resource is read as a Bitmap. If a resource's type changes in the
        ''' resource file but this cast does not, the getter throws at run time rather than at
        ''' compile time.
        ''' </summary>
        Friend ReadOnly Property Connect() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Connect", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ConnectNew() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ConnectNew", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NavBack() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("NavBack", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NavForward() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("NavForward", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GoToParentFolder() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GoToParentFolder", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Refresh() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Refresh", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Home() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Home", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property NewFolder() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("NewFolder", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Cut() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Cut", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>
        ''' Copy2 and Copy are separate keys. Each getter passes its own key string, so renaming a
        ''' property alone does not change which resource it loads.
        ''' </summary>
        Friend ReadOnly Property Copy2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Copy2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Paste() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Paste", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>
        ''' Key "Copy" is looked up exactly as written. ResourceManager matches names
        ''' case-sensitively unless IgnoreCase is set, and this module never sets it.
        ''' </summary>
        Friend ReadOnly Property Copy() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Copy", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Delete() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Delete", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property RenameFolderHS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("RenameFolderHS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Import() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Import", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Export() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Export", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Properties() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Properties", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FolderUpload() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FolderUpload", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Upload() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Upload", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Download() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Download", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property View() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("View", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Go() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Go", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>
        ''' Name lookups are exact, so a typo in a key string compiles fine but yields Nothing at
        ''' run time.
        ''' </summary>
        Friend ReadOnly Property CrossHS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CrossHS", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Lock() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Lock", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Warning() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Warning", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MoveUp() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MoveUp", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MoveDown() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MoveDown", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>
        ''' The key string here matches the property name character for character, lower case and
        ''' underscore included.
        ''' </summary>
        Friend ReadOnly Property logo_w() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("logo_w", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>
        ''' Keys ending in an underscore are passed through as written. The resource file must carry
        ''' the same trailing underscore.
        ''' </summary>
        Friend ReadOnly Property sd0_() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sd0_", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sd1_() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sd1_", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>
        ''' Last getter. A new resource needs a property of this same shape whose key string equals
        ''' the resource name, with the cast set to the resource's actual type.
        ''' </summary>
        Friend ReadOnly Property sd2_() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sd2_", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
