Option Strict On
Option Explicit On

'''<summary>
'''  一个强类型的资源类，用于查找本地化的字符串等。
'''</summary>
<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")> _
Friend Class ResourceText

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    Friend Sub New()
    End Sub

    '''<summary>
    '''  返回此类使用的缓存的 ResourceManager 实例。
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared ReadOnly Property Manager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EsBarcode.res", GetType(ResourceText).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  使用此强类型资源类，为所有资源查找
    '''  重写当前线程的 CurrentUICulture 属性。
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    '''<summary>
    '''  查找键 R1001 的本地化字符串。
    '''</summary>
    Friend Shared ReadOnly Property Message1001() As String
        Get
            Return Manager.GetString("R1001", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  查找键 R1002 的本地化字符串。
    '''</summary>
    Friend Shared ReadOnly Property Message1002() As String
        Get
            Return Manager.GetString("R1002", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  查找键 R1003 的本地化字符串。
    '''</summary>
    Friend Shared ReadOnly Property Message1003() As String
        Get
            Return Manager.GetString("R1003", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  查找键 R1004 的本地化字符串。
    '''</summary>
    Friend Shared ReadOnly Property Message1004() As String
        Get
            Return Manager.GetString("R1004", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  查找键 R1005 的本地化字符串。
    '''</summary>
    Friend Shared ReadOnly Property Message1005() As String
        Get
            Return Manager.GetString("R1005", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  查找键 R1006 的本地化字符串。
    '''</summary>
    Friend Shared ReadOnly Property Message1006() As String
        Get
            Return Manager.GetString("R1006", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  查找键 R1007 的本地化字符串。
    '''</summary>
    Friend Shared ReadOnly Property Message1007() As String
        Get
            Return Manager.GetString("R1007", resourceCulture)
        End Get
    End Property
End Class
