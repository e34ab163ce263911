/*
 * Plain data object describing one function entry: its identity and class, the table or query it
 * opens, link target and user switch, display and fill flags, watermark settings, print
 * configuration, and icon and grouping options. It has no behaviour of its own.
 */
using System;
public class MbFuncInfo
{
    /// <summary>
    /// Public field set to a new instance, so a freshly created object never holds a null watermark
    /// object.
    /// </summary>
    public ESWaterMarking ESWaterMarking = new ESWaterMarking();

    public int ObjType { get; set; }
    public int Id { get; set; }
    public string Name { get; set; }
    public int ClassId { get; set; }
    public string ClassName { get; set; }
    public string OrdNum { get; set; }
    public int UserId { get; set; }

    /// <summary>
    /// RtId and LinkId are strings, while Id, ClassId, QryId and FuncId are ints, so these ids
    /// cannot be compared directly without conversion.
    /// </summary>
    public string RtId { get; set; }
    public bool RtQryOnly { get; set; }
    public int QryId { get; set; }

    public string FuncNo { get; set; }
    public string FuncName { get; set; }
    public string Icon { get; set; }
    public string FullName { get; set; }
    public int FuncId { get; set; }
    public int LinkType { get; set; }
    public string LinkId { get; set; }
    public string LinkName { get; set; }
    public int OpType { get; set; }
    public int Version { get; set; }
    public int FormList { get; set; }
    public string Path { get; set; }
    public int MpId { get; set; }
    /// <summary>
    /// 功能是否启用，若启用则正常显示并可以进入；若禁用则不显示
    /// </summary>
    public bool Enable { get; set; }
    /// <summary>
    /// 直填功能：对于三张表模式的功能，可以直填；直接按功能方式进入
    /// </summary>
    public bool DirectFill { get; set; }
    public string DirectFillName { get; set; }

    /// <summary>
    /// 功能是否是默认显示，Default=0 上层级菜单可访问的功能不显示；Default = 1功能总显示
    /// </summary>
    public bool W { get; set; }
    //非本系统链接
    public bool IsOuterLink { get; set; }
    //链接成功后切换到的用户
    public int LinkUserId { get; set; }
    //链接成功后切换到的用户
    public string LinkUserName { get; set; }
    //是否是匿名用户，匿名用户使用guest
    public bool Visitor { get; set; }
    /// <summary>
    /// 水印使用类型：不使用、所有、部分
    /// </summary>
    public CESEnum_WaterMarkingUseType WaterMarkingUseType { get; set; }
    /// <summary>
    /// 水印类型为部分时，指定水印使用的范围类型：特征项或四张表
    /// </summary>
    public string WaterMarkingUseRange { get; set; }

    /// <summary>
    /// 套打配置
    /// </summary>
    public string PrtCfg { get; set; }

    /// <summary>
    /// 图标样式设置json
    /// </summary>
    public string IconProp { get; set; }

    /// <summary>
    /// 功能分组用法(例行检查或DCP)
    /// </summary>
    public string Grp { get; set; }

    /// <summary>
    /// 是否实现了条件格式化
    /// </summary>
    public bool ApplyConditionFormat { get; set; }
}
