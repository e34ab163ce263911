' Builds one ResourceManager on first use, reading the embedded resources of the assembly that
' defines this module, and keeps it for later reads alongside a culture value that stays unset
' until assigned.
Imports System.Globalization
Imports System.Resources

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
<Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module ResourceStrings
    Private resourceMan As Global.System.Resources.ResourceManager
    Private resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend ReadOnly Property Manager() As Global.System.Resources.ResourceManager
        Get
            ' On the first read the field is Nothing. Concurrent first reads can each build a
            ' manager, and the last one stored is kept.
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                ' The base name is resolved against this module's own assembly.
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("b\+YKMN78z27}C#0))>m^\,\&v48", GetType(ResourceStrings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Property Culture() As Global.System.Globalization.CultureInfo
        Get
            ' Returns Nothing until assigned. ResourceManager treats a Nothing culture as the
            ' current UI culture.
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            ' Only stores the value; Manager is left unchanged.
            resourceCulture = value
        End Set
    End Property
End Module
