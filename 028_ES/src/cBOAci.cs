/*
 * Serializable holders for an ACL entry's advanced rights: read scope, fill options and
 * date-expression settings for reading, and a self-update flag with field lists for updating.
 */
using System;

// 搬到这里，否则XML序列化不成功
[Serializable]
public class cBOAci_TmpRead // 配合查询窗体参数
{
    public CESEnum_TmpReadScope ReadScope;
    public bool PartInProc = false;
    public bool FillBySub = false;
    public bool FillBySuper = false;
    public string ByFlds = "";
    public string ExpDesc = ""; // 日期表达式说明
    public string ExpSpec = ""; // 日期表达式<>
    public string ExpDts = ""; // 分号分割的，Year:Month:Quarter:Day:Hour:Minute:Second
    public string ExpJoinCond = ""; // 分号分割的，Last:Cur:Next:-1:0:1:3:Y
}

[Serializable]
public class cBOAci_TmpUpd // 配合查询窗体参数
{
    public bool SelfUpd = false;
    public string FillFlds = "";
    public string HiddenFlds = "";
}
