Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class res
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New()
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Ocx11.res", GetType(res).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 弹出表单.
        '''</summary>
        Friend Shared ReadOnly Property R1() As String
            Get
                Return ResourceManager.GetString("R1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 尚未设定物料类别属性.
        '''</summary>
        Friend Shared ReadOnly Property R10() As String
            Get
                Return ResourceManager.GetString("R10", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 此属性配置库转工程后自动失效.
        '''</summary>
        Friend Shared ReadOnly Property R11() As String
            Get
                Return ResourceManager.GetString("R11", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 此属性配置库转工程后会转换为普通属性.
        '''</summary>
        Friend Shared ReadOnly Property R12() As String
            Get
                Return ResourceManager.GetString("R12", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Sheet已存在:{0}.
        '''</summary>
        Friend Shared ReadOnly Property R13() As String
            Get
                Return ResourceManager.GetString("R13", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 必选.
        '''</summary>
        Friend Shared ReadOnly Property R14() As String
            Get
                Return ResourceManager.GetString("R14", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 非必选.
        '''</summary>
        Friend Shared ReadOnly Property R15() As String
            Get
                Return ResourceManager.GetString("R15", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 推荐.
        '''</summary>
        Friend Shared ReadOnly Property R16() As String
            Get
                Return ResourceManager.GetString("R16", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 不推荐.
        '''</summary>
        Friend Shared ReadOnly Property R17() As String
            Get
                Return ResourceManager.GetString("R17", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 建议删除.
        '''</summary>
        Friend Shared ReadOnly Property R18() As String
            Get
                Return ResourceManager.GetString("R18", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 物料分类属性设置.
        '''</summary>
        Friend Shared ReadOnly Property R2() As String
            Get
                Return ResourceManager.GetString("R2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 不推荐.
        '''</summary>
        Friend Shared ReadOnly Property R20() As String
            Get
                Return ResourceManager.GetString("R20", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 不推荐.
        '''</summary>
        Friend Shared ReadOnly Property R21() As String
            Get
                Return ResourceManager.GetString("R21", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 不推荐.
        '''</summary>
        Friend Shared ReadOnly Property R22() As String
            Get
                Return ResourceManager.GetString("R22", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 返回.
        '''</summary>
        Friend Shared ReadOnly Property R23() As String
            Get
                Return ResourceManager.GetString("R23", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 推荐.
        '''</summary>
        Friend Shared ReadOnly Property R24() As String
            Get
                Return ResourceManager.GetString("R24", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 推荐.
        '''</summary>
        Friend Shared ReadOnly Property R25() As String
            Get
                Return ResourceManager.GetString("R25", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 推荐.
        '''</summary>
        Friend Shared ReadOnly Property R26() As String
            Get
                Return ResourceManager.GetString("R26", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 物料属性不能为{0}.
        '''</summary>
        Friend Shared ReadOnly Property R27() As String
            Get
                Return ResourceManager.GetString("R27", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 删除.
        '''</summary>
        Friend Shared ReadOnly Property R28() As String
            Get
                Return ResourceManager.GetString("R28", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 保存.
        '''</summary>
        Friend Shared ReadOnly Property R29() As String
            Get
                Return ResourceManager.GetString("R29", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 属性基础设置.
        '''</summary>
        Friend Shared ReadOnly Property R3() As String
            Get
                Return ResourceManager.GetString("R3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 物料属性分类.
        '''</summary>
        Friend Shared ReadOnly Property R30() As String
            Get
                Return ResourceManager.GetString("R30", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 默认选择项.
        '''</summary>
        Friend Shared ReadOnly Property R31() As String
            Get
                Return ResourceManager.GetString("R31", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 保存.
        '''</summary>
        Friend Shared ReadOnly Property R32() As String
            Get
                Return ResourceManager.GetString("R32", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 保存.
        '''</summary>
        Friend Shared ReadOnly Property R33() As String
            Get
                Return ResourceManager.GetString("R33", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 别名不能为空.
        '''</summary>
        Friend Shared ReadOnly Property R34() As String
            Get
                Return ResourceManager.GetString("R34", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 该别名已存在.
        '''</summary>
        Friend Shared ReadOnly Property R35() As String
            Get
                Return ResourceManager.GetString("R35", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 别名出现多种类型.
        '''</summary>
        Friend Shared ReadOnly Property R36() As String
            Get
                Return ResourceManager.GetString("R36", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 类型转换失败.
        '''</summary>
        Friend Shared ReadOnly Property R37() As String
            Get
                Return ResourceManager.GetString("R37", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 别名所对应的配件类型未设置.
        '''</summary>
        Friend Shared ReadOnly Property R38() As String
            Get
                Return ResourceManager.GetString("R38", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 配置编码不能为空.
        '''</summary>
        Friend Shared ReadOnly Property R39() As String
            Get
                Return ResourceManager.GetString("R39", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 物料属性分类设置.
        '''</summary>
        Friend Shared ReadOnly Property R4() As String
            Get
                Return ResourceManager.GetString("R4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 物料属性属性配置.
        '''</summary>
        Friend Shared ReadOnly Property R40() As String
            Get
                Return ResourceManager.GetString("R40", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象未初始化.
        '''</summary>
        Friend Shared ReadOnly Property R40500() As String
            Get
                Return ResourceManager.GetString("R40500", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象未设置.
        '''</summary>
        Friend Shared ReadOnly Property R40501() As String
            Get
                Return ResourceManager.GetString("R40501", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象为空.
        '''</summary>
        Friend Shared ReadOnly Property R40502() As String
            Get
                Return ResourceManager.GetString("R40502", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象被busy.
        '''</summary>
        Friend Shared ReadOnly Property R40503() As String
            Get
                Return ResourceManager.GetString("R40503", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象被禁止访问.
        '''</summary>
        Friend Shared ReadOnly Property R40504() As String
            Get
                Return ResourceManager.GetString("R40504", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象空间已分配完.
        '''</summary>
        Friend Shared ReadOnly Property R40505() As String
            Get
                Return ResourceManager.GetString("R40505", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象只读.
        '''</summary>
        Friend Shared ReadOnly Property R40506() As String
            Get
                Return ResourceManager.GetString("R40506", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象不应为读模式.
        '''</summary>
        Friend Shared ReadOnly Property R40507() As String
            Get
                Return ResourceManager.GetString("R40507", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 调用对象不应为写模式.
        '''</summary>
        Friend Shared ReadOnly Property R40508() As String
            Get
                Return ResourceManager.GetString("R40508", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 参数非法.
        '''</summary>
        Friend Shared ReadOnly Property R40509() As String
            Get
                Return ResourceManager.GetString("R40509", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 第{0}个参数长度超限，最大值:{1}，当前值:{2}.
        '''</summary>
        Friend Shared ReadOnly Property R40510() As String
            Get
                Return ResourceManager.GetString("R40510", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 第{0}个参数类型不符(期望类型:{1}实际类型:{2}).
        '''</summary>
        Friend Shared ReadOnly Property R40511() As String
            Get
                Return ResourceManager.GetString("R40511", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 不能为空.
        '''</summary>
        Friend Shared ReadOnly Property R40512() As String
            Get
                Return ResourceManager.GetString("R40512", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 不能为NULL.
        '''</summary>
        Friend Shared ReadOnly Property R40513() As String
            Get
                Return ResourceManager.GetString("R40513", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 集合数量不能少于{0}个.
        '''</summary>
        Friend Shared ReadOnly Property R40514() As String
            Get
                Return ResourceManager.GetString("R40514", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 集合数量不能大于{0}个.
        '''</summary>
        Friend Shared ReadOnly Property R40515() As String
            Get
                Return ResourceManager.GetString("R40515", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 值为NULL.
        '''</summary>
        Friend Shared ReadOnly Property R40516() As String
            Get
                Return ResourceManager.GetString("R40516", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 值为空.
        '''</summary>
        Friend Shared ReadOnly Property R40517() As String
            Get
                Return ResourceManager.GetString("R40517", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 值非法.
        '''</summary>
        Friend Shared ReadOnly Property R40518() As String
            Get
                Return ResourceManager.GetString("R40518", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 必选属性总价需为0(当前:{0}).
        '''</summary>
        Friend Shared ReadOnly Property R41() As String
            Get
                Return ResourceManager.GetString("R41", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 数字.
        '''</summary>
        Friend Shared ReadOnly Property R42() As String
            Get
                Return ResourceManager.GetString("R42", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 布尔.
        '''</summary>
        Friend Shared ReadOnly Property R43() As String
            Get
                Return ResourceManager.GetString("R43", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to {0}位.
        '''</summary>
        Friend Shared ReadOnly Property R44() As String
            Get
                Return ResourceManager.GetString("R44", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 默认值.
        '''</summary>
        Friend Shared ReadOnly Property R45() As String
            Get
                Return ResourceManager.GetString("R45", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 默认选择项[{0}]不存在.
        '''</summary>
        Friend Shared ReadOnly Property R46() As String
            Get
                Return ResourceManager.GetString("R46", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 默认选择项值[{0}]不存在.
        '''</summary>
        Friend Shared ReadOnly Property R47() As String
            Get
                Return ResourceManager.GetString("R47", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 选择项标签配置编码为空.
        '''</summary>
        Friend Shared ReadOnly Property R48() As String
            Get
                Return ResourceManager.GetString("R48", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 请选择保存路径.
        '''</summary>
        Friend Shared ReadOnly Property R49() As String
            Get
                Return ResourceManager.GetString("R49", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 取消.
        '''</summary>
        Friend Shared ReadOnly Property R5() As String
            Get
                Return ResourceManager.GetString("R5", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 最小值需为小于等于0的整数.
        '''</summary>
        Friend Shared ReadOnly Property R50() As String
            Get
                Return ResourceManager.GetString("R50", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 最小值需为大于0的整数.
        '''</summary>
        Friend Shared ReadOnly Property R51() As String
            Get
                Return ResourceManager.GetString("R51", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 最大值需为大于0的整数.
        '''</summary>
        Friend Shared ReadOnly Property R52() As String
            Get
                Return ResourceManager.GetString("R52", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 最大值需大于等于最小值.
        '''</summary>
        Friend Shared ReadOnly Property R53() As String
            Get
                Return ResourceManager.GetString("R53", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 长度限制.
        '''</summary>
        Friend Shared ReadOnly Property R54() As String
            Get
                Return ResourceManager.GetString("R54", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 干涉数量需为0或下个配件数量的最大公倍数.
        '''</summary>
        Friend Shared ReadOnly Property R55() As String
            Get
                Return ResourceManager.GetString("R55", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 干涉数量需 大于等于0.
        '''</summary>
        Friend Shared ReadOnly Property R56() As String
            Get
                Return ResourceManager.GetString("R56", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 必选属性的默认值需在选择项范围内.
        '''</summary>
        Friend Shared ReadOnly Property R57() As String
            Get
                Return ResourceManager.GetString("R57", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 必选属性的默认值需满足长度限制.
        '''</summary>
        Friend Shared ReadOnly Property R58() As String
            Get
                Return ResourceManager.GetString("R58", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 确定.
        '''</summary>
        Friend Shared ReadOnly Property R6() As String
            Get
                Return ResourceManager.GetString("R6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 文本.
        '''</summary>
        Friend Shared ReadOnly Property R7() As String
            Get
                Return ResourceManager.GetString("R7", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 列表.
        '''</summary>
        Friend Shared ReadOnly Property R8() As String
            Get
                Return ResourceManager.GetString("R8", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 保存文件失败.
        '''</summary>
        Friend Shared ReadOnly Property R8302() As String
            Get
                Return ResourceManager.GetString("R8302", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 是否计数.
        '''</summary>
        Friend Shared ReadOnly Property R9() As String
            Get
                Return ResourceManager.GetString("R9", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 对话操作.
        '''</summary>
        Friend Shared ReadOnly Property R98() As String
            Get
                Return ResourceManager.GetString("R98", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 文件操作.
        '''</summary>
        Friend Shared ReadOnly Property R99() As String
            Get
                Return ResourceManager.GetString("R99", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
