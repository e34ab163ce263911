using System;

using CLDBCommon;


/// <summary>
/// A named operation group of a template, with the rules it runs.
/// </summary>
public class cTmpOpGroup : BOItem
{
    #region public Attribute
    public string RtId = "";
    public int OpGroupId = 0;
    internal int m_iOldOpGroupId = 0;
    internal override void RefreshByDB_()
    {
        m_iOldOpGroupId = OpGroupId;
        ExistsInDB = true;
    }
    public string OpGroupName = "";
    internal string m_sOldOpGroupName = "";
    public int RunType = 0; //1-运行 2-直接提交
    public bool Hide = false;
    /// <summary>
    /// One character per operation in the order of the comment; for example, "100010" allows add
    /// and print.
    /// </summary>
    public string FormOp = "000000"; //100000-增加，010000-修改，001000-删除，000100-查询，000010-打印,authorize
    public cTmpOpGroupRules Rules = new cTmpOpGroupRules(); //操作的业务场景列表
    #endregion
}
public class cTmpOpGroupRule
{
    public int OpGroupId = 0;
    public string RuleId = "";
    public int RuleType = 0; //1-查前 2-查后 3-过程
    public int OrdNo = 0;
    public DateTime UpdTime;
}
public class cTmpOpGroupRules : BOList<cTmpOpGroupRule>
{

}
