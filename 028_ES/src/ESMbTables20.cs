/*
 * Builds, for one archive id, the list of field groups that a template shows, and answers lookups
 * on that list. GetAll reads the template's configured fields, or every coded field of the archive
 * when the template has none, then adds as hidden fields the ids that getRtfStdIds gathers from
 * data-range fill lists and fill rules. SetTables turns each recordset into groups keyed by RttId,
 * and the RtfId set shared across its calls keeps each field in only one group. ExistsFld and
 * FindByKey search whatever list GetAll or the constructor last stored.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Linq;

/// <summary>
/// ESMbTable20表的集合
/// </summary>
public class ESMbTables20 : BOSet
{
    public ESMbTables20() { }

    public ESMbTables20(CESTypeConnState connState, List<ESMbTable20> mbTables = null) : this()
    {
        // The connection is made before a supplied list is adopted; the list is taken by
        // reference, so later changes made by the caller show through MbTables.
        Connect(connState, "", "");
        if (mbTables != null)
        {
            this._mbTables = mbTables;
        }
    }

    private List<ESMbTable20> _mbTables = new List<ESMbTable20>();

    /// <summary>
    /// 界面/模板中的档案分组列表
    /// </summary>
    public List<ESMbTable20> MbTables
    {
        // Returns the live list, not a copy; GetAll swaps in a new instance, so a reference taken
        // before GetAll does not see its result.
        get { return _mbTables; }
    }

    #region  Methods

    /// <summary>
    /// 查询可用的字段档案编码(如NCode_45架构)
    /// 包括配置界面自定义的控件、模板中配置的扩展数据档案
    /// </summary>
    /// <param name="rtId"></param>
    /// <returns></returns>
    private string getRtfStdIds(string rtId)
    {
        string rtfStdIds = "";
        // A null id becomes an empty string, and each single quote is doubled so the value stays
        // inside the quoted SQL literals below.
        string safeRtId = (rtId ?? "").Replace("'", "''");
        //加载ES_v_RTFSTD中的数据范围中用到的档案字段
        string selectSql = @"SELECT ListFill as RtfId FROM ES_v_RTFSTD WHERE RtfId IN 
                                (SELECT RtfId FROM ES_v_Rtfs WHERE RtId='" + safeRtId + "')";

        IDBAccessor dba = GetLocalDba();
        IESRecordset rs = dba.ExecQuery(selectSql, null, null);
        string[] nms;
        int i, len;
        string colval;//单行的列值
        string rtfsStd;//暂存ES_v_Rtfs或者ES_Rtfs的字段
        while (!rs.eof)
        {
            colval = rs.get_fieldsText(0, "");
            if (!string.IsNullOrEmpty(colval))
            {
                //解析格式为"TA01->XXBM1522865381498,XXBM1522866035359"这类字段，其中的目标字段编码部分，才是需要控制的字段
                nms = colval.Split(',');
                // Each comma-separated entry is handled on its own, so "TA01->A,B" yields "A" and
                // "B".
                for (len = nms.Length, i = 0; i < len; i++)
                {
                    // An entry may or may not contain "->". Only the part after the arrow is
                    // kept, e.g. "TA01->X1" gives "X1", and "X2" stays "X2".
                    rtfsStd = nms[i].Split(new string[] { "->" }, StringSplitOptions.None).Last();
                    // The id is passed to Pubfunc.f_appItemToList, which builds rtfStdIds through
                    // the ref argument.
                    Pubfunc.f_appItemToList(rtfsStd, ref rtfStdIds);
                }
            }
            rs.MoveNext();
        }

        //加载规则中用到的相同系统库的目标档案编码
        selectSql = "SELECT f.RtfIdDest as RtfId from ES_v_RuleFill f,ES_Rules r where r.RuleId = f.RuleId and r.RtId='" + safeRtId + "'";
        rs = dba.ExecQuery(selectSql, null, null);
        while (!rs.eof)
        {
            // RtfIdDest is read as an integer and turned back into text before it joins the same
            // list as the ids from the first query.
            rtfsStd = rs.get_fieldsInt(0, 0) + "";
            Pubfunc.f_appItemToList(rtfsStd, ref rtfStdIds);
            rs.MoveNext();
        }

        return rtfStdIds;
    }

    /// <summary>
    /// 根据系统已有的form，获取可用的字段信息，并对档案进行分组
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="rwFlag"></param>
    /// <param name="tId"></param>
    /// <returns></returns>
	public bool GetAll(string rtId, Enum_ScenarioType rwFlag, int tId = 0)
    {
        // Clears the previous error so that a true result is not paired with a stale error.
        m_err.Reset();
        IESRecordset rs = null, rs2 = null;
        try
        {
            cESParams oRefParams = new cESParams();
            oRefParams.SetText(0, "LinkId", rtId);
            oRefParams.SetInt(1, "ScenarioType", (int)rwFlag);
            oRefParams.SetInt(2, "TId", tId);
            rs = m_oDba.SelectTable(
                    "ES_v_MbScenarioField", //库1中的界面模板里的内容
                    "RttId,DtName,Style,FldName,RtfId,Title,Hidden",
                    oRefParams,
                    "RttId, RtfId"
            );
            // Only this first query is checked for a database error; on failure _mbTables keeps
            // its earlier content.
            if (m_oDba.errNumber != (int)CGERPErrs.NoErr)
            {
                m_err.SetError(m_oDba.errNumber, m_oDba.errDescription, "", CESEnum_ErrType.Customed);
                return false;
            }

            // With no template rows, every field of the archive is used instead, titled with its
            // field name and shown (Hidden 0).
            if (rs.eof)
            {
                //无则读取编码定义中的可用项
                IDBAccessor localDBA2 = GetLocalDba();
                oRefParams.Clear();
                oRefParams.SetText(0, "RtId", rtId);
                rs = localDBA2.SelectTable(
                                       "ES_v_RTFS", //库1中的编码字段库
                                       "RttId,DtName,Style,FldName,RtfId,FldName as Title, 0 as Hidden",
                                       oRefParams,
                                       "RttId, RtfId"
                   );
            }

            // The dictionary and the RtfId set outlive both SetTables calls, so hidden fields from
            // the second query join groups from the first and never repeat a field already read.
            Dictionary<int, ESMbTable20> dictTables = new Dictionary<int, ESMbTable20>();
            HashSet<int> hashRttIds = new HashSet<int>();
            List<ESMbTable20> lstMbTables = new List<ESMbTable20>();
            //将rs中的记录转换到lstMbTables中
            SetTables(ref dictTables, ref hashRttIds, ref lstMbTables, rs);

            //增加可用rtStd
            string rtStdIds = getRtfStdIds(rtId);
            if (!string.IsNullOrEmpty(rtStdIds))
            {
                IDBAccessor localDBA3 = GetLocalDba();
                oRefParams.Clear();
                // The id list is placed raw inside parentheses with the IN operator, e.g.
                // "(12,15)", so it must hold only numbers.
                oRefParams.SetText(0, "RtfId", "(" + rtStdIds + ")", bRawValue: true, bWhere: false, sWhereOp: "IN");
                rs2 = localDBA3.SelectTable(
                                       "ES_v_RTFS", //库1中的编码字段库
                                       "RttId,DtName,Style,FldName,RtfId,FldName as Title, 1 as Hidden",
                                       oRefParams,
                                       "RttId, RtfId"
                   );
                if (localDBA3.errNumber != (int)CGERPErrs.NoErr)
                {
                    m_err.SetError(localDBA3.errNumber, localDBA3.errDescription, "", CESEnum_ErrType.Customed);
                    return false;
                }
                //将rs中的记录转换到lstMbTables中
                SetTables(ref dictTables, ref hashRttIds, ref lstMbTables, rs2);
            }
            // The result replaces the stored list only after both queries succeed.
            _mbTables = lstMbTables;

            return true;
        }
        catch (Exception ex)
        {
            // Any exception becomes an error message and a false result instead of propagating.
            m_err.SetError(ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            if (rs2 != null) rs2.Dispose();
        }
    }

    /// <summary>
    /// 将rs中的记录转换到lstMbTables中
    /// </summary>
    /// <param name="dictTables"></param>
    /// <param name="hashRttIds"></param>
    /// <param name="lstMbTables"></param>
    /// <param name="rs"></param>
    private void SetTables(ref Dictionary<int, ESMbTable20> dictTables, ref HashSet<int> hashRttIds, ref List<ESMbTable20> lstMbTables, IESRecordset rs)
    {
        // Rows are expected sorted by RttId then RtfId, so runs of one group arrive together and
        // the cached field list is reused.
        if (rs.eof) return;
        ESMbTable20 tbl = null;
        int i;
        int rttId = 0, rttIdPrior = 0;
        List<ESMbField20> fields = null;

        while (!rs.eof)
        {
            i = rs.get_fieldsInt("RtfId", 0);
            // Despite its name, the set holds RtfIds; rows (5,10), (5,11), (7,10) as (RttId,
            // RtfId) give group 5 with fields 10 and 11, and the third row is skipped.
            if (hashRttIds.Contains(i)) { rs.MoveNext(); continue; }
            hashRttIds.Add(i);

            rttId = rs.get_fieldsInt("RttId", 0);
            // The null check forces a lookup on the first row even when its RttId is 0, which
            // equals the starting rttIdPrior.
            if (rttId != rttIdPrior || fields == null)
            {
                //档案分组不存在则新建
                if (dictTables.TryGetValue(rttId, out tbl))
                {
                    fields = tbl.Fields;
                }
                else
                {
                    tbl = new ESMbTable20();
                    // A new group takes its title and style from the first row read for that
                    // RttId.
                    tbl.RttId = rttId; tbl.Title = rs.get_fieldsText("DtName", "");
                    tbl.Style = rs.get_fieldsInt("Style", 0);
                    fields = new List<ESMbField20>();
                    tbl.Fields = fields;
                    lstMbTables.Add(tbl);
                    dictTables.Add(rttId, tbl);
                }
                rttIdPrior = rttId;
            }

            ESMbField20 field = null;
            field = new ESMbField20();
            field.RtfId = i; field.Name = rs.get_fieldsText("FldName", "");
            field.Title = rs.get_fieldsText("Title", "");
            // Any nonzero Hidden value counts as hidden.
            field.Hidden = rs.get_fieldsInt("Hidden", 0) != 0 ? true : false;
            fields.Add(field);

            rs.MoveNext();
        }
    }

    /// <summary>
    /// 根据设置好的模板，检查是否包含指定字段
    /// </summary>
    /// <param name="rtfId"></param>
    /// <param name="rttId"></param>
    /// <returns></returns>
    public bool ExistsFld(int rtfId, ref int rttId)
    {
        // A zero id returns false at once and leaves rttId unchanged; otherwise rttId is reset and
        // set to the first group, in list order, holding the field.
        if (rtfId == 0) return false;
        rttId = 0;
        foreach (ESMbTable20 o in this._mbTables)
        {
            if (o.Fields.Find(p => p.RtfId == rtfId) != null)
            {
                rttId = o.RttId;
                return true;
            }
        }
        return false;
    }

    /// <summary>
    /// 根据rttId获取对象
    /// </summary>
    /// <param name="rttId"></param>
    /// <returns></returns>
    public ESMbTable20 FindByKey(int rttId)
    {
        // Zero is not a valid group key; otherwise the first group with that RttId is returned, or
        // null.
        if (rttId == 0) return null;
        foreach (ESMbTable20 e in _mbTables)
        {
            if (e.RttId == rttId) return e;
        }
        return null;
    }

    #endregion

    #region  抽象方法

    /// <summary>
    /// The base class hooks do nothing here; data is loaded only through GetAll.
    /// </summary>
    protected override void Init_()
    {
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    #endregion
}
