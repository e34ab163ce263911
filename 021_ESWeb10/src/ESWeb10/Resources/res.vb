' Exposes named string entries from the embedded resource set "ESWeb10.Resources.res" as shared
' read-only properties, so callers never type key strings themselves. Every property getter goes
' through the lazily created ResourceManager and passes the shared resourceCulture, so one Culture
' setting governs all lookups. When Culture is left at Nothing, the ResourceManager uses the
' calling thread's CurrentUICulture. The class keeps no instance state, and no call order is
' required: the first property read builds the manager, and later reads reuse it.
Namespace ESWeb10.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Class res

        ''' <summary>
        ''' Holds the single ResourceManager for this class. It stays Nothing until the
        ''' ResourceManager property is first read, and after that every string property reuses the
        ''' same instance.
        ''' </summary>
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Shared culture override passed to every GetString call. It stays Nothing until Culture
        ''' is set, and Nothing makes each lookup follow the current thread's CurrentUICulture
        ''' instead of a fixed culture.
        ''' </summary>
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' Lazy creation: the manager is built on the first read only. Every later read
                ' skips this branch and returns the stored instance.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name must equal the manifest name of the embedded .resources file,
                    ' and GetType(res).Assembly tells the manager where to load it and where to
                    ' look for satellite assemblies. Renaming the namespace, the class or the
                    ' resource file without updating this string makes every string property fail
                    ' at lookup time.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ESWeb10.Resources.res", GetType(res).Assembly)
                    ' The new manager is built in a local and assigned to the field only once
                    ' construction has finished.
                    resourceMan = temp
                End If
                ' Returns the cached manager. Every string property below reaches the resources
                ' only through this getter, so they all share one manager.
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                ' Returns the stored override, or Nothing if none has been set, in which case
                ' lookups use the thread's UI culture.
                Return resourceCulture
            End Get
            Set
                ' Because the field is Shared, this assignment changes the culture for every later
                ' lookup made through this class, in every caller, not just the caller that set
                ' it.
                resourceCulture = value
            End Set
        End Property

        ''' <summary>
        ''' Each property below follows one pattern: a read-only Shared String whose getter looks up
        ''' the key that matches its own name, with no extra logic.
        ''' </summary>
        Public Shared ReadOnly Property S00000001() As String
            Get
                ' Lookup falls back through the culture chain. For example, with Culture set to
                ' fr-FR the manager tries fr-FR resources, then fr, then the neutral resources
                ' embedded in this assembly, and returns the first match it finds.
                Return ResourceManager.GetString("S00000001", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00000002() As String
            Get
                ' The key literal is passed as written, and lookups are case-sensitive because
                ' IgnoreCase is left at its default. A key that differs from the resource entry
                ' only in letter case therefore still misses.
                Return ResourceManager.GetString("S00000002", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00001() As String
            Get
                ' If no resource set at any level contains this key, GetString returns Nothing
                ' rather than throwing. Callers that concatenate or format the result get an empty
                ' value or a null reference, depending on how they use it.
                Return ResourceManager.GetString("S00001", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00002() As String
            Get
                ' If the entry stored under this key is not a string, GetString throws
                ' InvalidOperationException instead of converting the value.
                Return ResourceManager.GetString("S00002", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00003() As String
            Get
                ' The string is not cached here. Each read repeats the lookup, so a Culture change
                ' made between two reads of this property can yield text in two different
                ' languages.
                Return ResourceManager.GetString("S00003", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00004() As String
            Get
                ' resourceCulture is read at the moment of the call, not captured when the class
                ' is loaded, so a Culture set at any point applies to the very next read.
                Return ResourceManager.GetString("S00004", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00005() As String
            Get
                Return ResourceManager.GetString("S00005", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00006() As String
            Get
                Return ResourceManager.GetString("S00006", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00007() As String
            Get
                ' To add a string, add the entry to the resource file under a new key and copy
                ' this pattern with the property name and the key literal kept identical.
                Return ResourceManager.GetString("S00007", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00008() As String
            Get
                Return ResourceManager.GetString("S00008", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00009() As String
            Get
                Return ResourceManager.GetString("S00009", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00010() As String
            Get
                Return ResourceManager.GetString("S00010", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00011() As String
            Get
                Return ResourceManager.GetString("S00011", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00012() As String
            Get
                Return ResourceManager.GetString("S00012", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00013() As String
            Get
                Return ResourceManager.GetString("S00013", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00014() As String
            Get
                Return ResourceManager.GetString("S00014", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00015() As String
            Get
                ' The key literal here is independent of the property name as far as the compiler
                ' is concerned. Renaming only the property keeps the old key, and renaming only
                ' the key breaks the lookup without any compile-time error.
                Return ResourceManager.GetString("S00015", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00016() As String
            Get
                Return ResourceManager.GetString("S00016", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00017() As String
            Get
                Return ResourceManager.GetString("S00017", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00018() As String
            Get
                Return ResourceManager.GetString("S00018", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00019() As String
            Get
                Return ResourceManager.GetString("S00019", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00020() As String
            Get
                Return ResourceManager.GetString("S00020", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00021() As String
            Get
                Return ResourceManager.GetString("S00021", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00022() As String
            Get
                Return ResourceManager.GetString("S00022", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00023() As String
            Get
                Return ResourceManager.GetString("S00023", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00024() As String
            Get
                ' Like every property here, this getter forces the ResourceManager property to
                ' run, so it can be the first read that builds the shared manager.
                Return ResourceManager.GetString("S00024", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00025() As String
            Get
                Return ResourceManager.GetString("S00025", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00026() As String
            Get
                Return ResourceManager.GetString("S00026", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00027() As String
            Get
                Return ResourceManager.GetString("S00027", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00028() As String
            Get
                Return ResourceManager.GetString("S00028", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00029() As String
            Get
                Return ResourceManager.GetString("S00029", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00030() As String
            Get
                Return ResourceManager.GetString("S00030", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00031() As String
            Get
                Return ResourceManager.GetString("S00031", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00032() As String
            Get
                Return ResourceManager.GetString("S00032", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00033() As String
            Get
                Return ResourceManager.GetString("S00033", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00034() As String
            Get
                Return ResourceManager.GetString("S00034", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00035() As String
            Get
                Return ResourceManager.GetString("S00035", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00036() As String
            Get
                Return ResourceManager.GetString("S00036", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00037() As String
            Get
                Return ResourceManager.GetString("S00037", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00038() As String
            Get
                Return ResourceManager.GetString("S00038", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00039() As String
            Get
                Return ResourceManager.GetString("S00039", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00040() As String
            Get
                Return ResourceManager.GetString("S00040", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00041() As String
            Get
                Return ResourceManager.GetString("S00041", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00044() As String
            Get
                ' Keys are matched exactly by string, so their numeric order carries no meaning
                ' for lookup. Each property works the same whichever neighbours are present.
                Return ResourceManager.GetString("S00044", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00045() As String
            Get
                Return ResourceManager.GetString("S00045", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00046() As String
            Get
                Return ResourceManager.GetString("S00046", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00047() As String
            Get
                Return ResourceManager.GetString("S00047", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00048() As String
            Get
                Return ResourceManager.GetString("S00048", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00049() As String
            Get
                Return ResourceManager.GetString("S00049", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00050() As String
            Get
                Return ResourceManager.GetString("S00050", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00051() As String
            Get
                Return ResourceManager.GetString("S00051", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00052() As String
            Get
                Return ResourceManager.GetString("S00052", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00053() As String
            Get
                Return ResourceManager.GetString("S00053", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00054() As String
            Get
                Return ResourceManager.GetString("S00054", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00055() As String
            Get
                Return ResourceManager.GetString("S00055", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00056() As String
            Get
                Return ResourceManager.GetString("S00056", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00057() As String
            Get
                Return ResourceManager.GetString("S00057", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00058() As String
            Get
                Return ResourceManager.GetString("S00058", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00059() As String
            Get
                Return ResourceManager.GetString("S00059", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00060() As String
            Get
                Return ResourceManager.GetString("S00060", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00061() As String
            Get
                ' When Culture is Nothing and the thread's UI culture has no satellite resources,
                ' the neutral embedded entry is returned. Missing translations therefore fall back
                ' silently rather than raising errors.
                Return ResourceManager.GetString("S00061", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00062() As String
            Get
                Return ResourceManager.GetString("S00062", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00063() As String
            Get
                Return ResourceManager.GetString("S00063", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00064() As String
            Get
                Return ResourceManager.GetString("S00064", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00065() As String
            Get
                Return ResourceManager.GetString("S00065", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00066() As String
            Get
                Return ResourceManager.GetString("S00066", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00067() As String
            Get
                Return ResourceManager.GetString("S00067", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00068() As String
            Get
                Return ResourceManager.GetString("S00068", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00069() As String
            Get
                Return ResourceManager.GetString("S00069", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00070() As String
            Get
                Return ResourceManager.GetString("S00070", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00071() As String
            Get
                Return ResourceManager.GetString("S00071", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00072() As String
            Get
                Return ResourceManager.GetString("S00072", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00073() As String
            Get
                Return ResourceManager.GetString("S00073", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00074() As String
            Get
                Return ResourceManager.GetString("S00074", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00075() As String
            Get
                Return ResourceManager.GetString("S00075", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00076() As String
            Get
                Return ResourceManager.GetString("S00076", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00077() As String
            Get
                Return ResourceManager.GetString("S00077", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00078() As String
            Get
                ' Failure to find any resources for the base name at all, as opposed to a single
                ' missing key, surfaces here as a MissingManifestResourceException from GetString.
                Return ResourceManager.GetString("S00078", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00079() As String
            Get
                Return ResourceManager.GetString("S00079", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00080() As String
            Get
                Return ResourceManager.GetString("S00080", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00081() As String
            Get
                Return ResourceManager.GetString("S00081", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00082() As String
            Get
                Return ResourceManager.GetString("S00082", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00083() As String
            Get
                Return ResourceManager.GetString("S00083", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00084() As String
            Get
                Return ResourceManager.GetString("S00084", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00085() As String
            Get
                Return ResourceManager.GetString("S00085", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00086() As String
            Get
                Return ResourceManager.GetString("S00086", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property S00087() As String
            Get
                ' The last property keeps the same contract as the rest: a read-only culture-aware
                ' lookup through the shared manager, returning Nothing when the key is absent.
                Return ResourceManager.GetString("S00087", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
