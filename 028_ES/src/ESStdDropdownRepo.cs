using System;
using System.Linq;
using System.Web;
using System.Xml;
using Newtonsoft.Json;
using CLDBCommon;
using Microsoft.VisualBasic;

/// <summary>
/// 标准下拉数据
/// </summary>
public class ESStdDropdownRepo : BOSet
{  //注意没有黑白名单
    /// <summary>
    /// 38700
    /// </summary>
    enum MsgNo
    {
        not_found = 38700,
        add_logFunc = 38701,
        add_logDesc,
        upd_logFunc,
        upd_logDesc,
        del_logFunc,
        del_logDesc,
        add_error = 38711,
        upd_error,
        del_error,
        Undefined = -1
    }
    private const int MsgBase = 38700;
    private ESDataRef m_dataRefRepo = new ESDataRef();
    private ESDataRef m_securityRefRepo = new ESDataRef();
    public ESStdDropdownRepo()
    {
        Init_();
    }

    public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, otherDB, "");
        m_dataRefRepo.JoinTrans(m_oDba);
        m_securityRefRepo.JoinTrans(m_oDba);
    }
    public new void JoinTrans(IDBAccessor dba)
    {
        base.JoinTrans(dba);
        m_dataRefRepo.JoinTrans(dba);
        m_securityRefRepo.JoinTrans(dba);
    }
    public new void JoinTrans(BaseDBOperator x)
    {
        base.JoinTrans(x);
        m_dataRefRepo.JoinTrans(x);
        m_securityRefRepo.JoinTrans(x);
    }
    protected override void Init_()
    {
        SetMainTable("ES_FillStd", "ES_v_StdDropdown");
        AddFldInMain("StdId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("StdName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_FillStd_StdName), "", 100, false);
        AddFldInMain("StdType", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("BuiltIn", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("BuiltInId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("DsType", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("DtId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("Filter", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
        AddFldInMain("Expr", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("CreUId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("CreUName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50, false);
        AddFldInMain("CreTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("UpdUId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("UpdUName", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50, false);
        AddFldInMain("UpdTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime));
        AddFldInMain("OtherCanUpd", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("UseIsNull", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("ClassId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("Path", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("ClassFullName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("DtName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("VFldId", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("VFldName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("OrdFldId", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("OrdFldName", ESDataTypes.esString, "", "", 0, false, CESEnum_SysId.none, true);
        AddFldInMain("OrdType", ESDataTypes.esInteger, "", "", 0, false, CESEnum_SysId.none, true);
        MainTable.AddAk("StdName,StdType");

        //注意：不支持数据库中对象级数据机制，一般情况是使用行级+列级，所以子表ES_StdValSet和ES_StdFld没有采用对象级数据机制，也不能追加该机制。
        AddSubTable("ES_StdValSet", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "VNo");
        AddFldInSub("ES_StdValSet", "StdId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_StdValSet", "VNo", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_StdValSet", "Value", ESDataTypes.esString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
        AddFldInSub("ES_StdValSet", "UpdTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFk("ES_StdValSet", "StdId", "StdId", Enum_DelAction.cascade);

        AddSubTable("ES_StdFld");
        AddFldInSub("ES_StdFld", "FldId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_StdFld", "StdId", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_StdFld", "Op", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);//1+=,2+<>,3+>,4+>=,5+<,6+<=，(让6+5+1=12可表达ext11,因为0<10)7+(),8+not()，9+as，10+order by，
        AddFldInSub("ES_StdFld", "OrdType", ESDataTypes.esInteger, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);//0:no,1:asc,2:desc
        AddFldInSub("ES_StdFld", "UpdTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFk("ES_StdFld", "StdId", "StdId", Enum_DelAction.cascade);

        AddFk("ES_RTF_STD", "StdId", "StdId", Enum_DelAction.cascade);//在ES_RTF_STD表中，StdId<0为替换表，>0为标准下拉框
    }

    /// <summary>
    /// 把主表和明细表中当前记录写入到BO中
    /// </summary>
    /// <param name="r">从0开始</param>
    /// <returns></returns>
    ESStdDropdown ReadBO(int r = 0)
    {
        ESStdDropdown x = new ESStdDropdown();
        x.ExistsInDB = true;
        x.Id = MainTable.GetFldValue<int>("StdId", r);
        x.Id_0 = x.Id;
        x.Name = MainTable.GetFldValue<string>("StdName", r);
        x.Name_0 = x.Name;
        x.BuiltIn = MainTable.GetFldValue<int>("BuiltIn", r) != 0;
        x.BuiltInId = MainTable.GetFldValue<int>("BuiltInId", r);
        x.Ds.DsType = MainTable.GetFldValue<int>("DsType", r);
        x.Ds.DtId = MainTable.GetFldValue<int>("DtId", r);
        x.Ds.DtName = MainTable.GetFldValue<string>("DtName", r);//只是方便运行期使用
        x.Ds.DtFilter = MainTable.GetFldValue<string>("Filter", r);
        x.Ds.UseIsNull = MainTable.GetFldValue<int>("UseIsNull", r) != 0;
        x.ExpSpec = MainTable.GetFldValue<string>("Expr", r);
        x.CreUid = MainTable.GetFldValue<int>("CreUId", r);
        x.CreUName = MainTable.GetFldValue<string>("CreUName", r);
        x.CreTime = MainTable.GetFldValue<DateTime>("CreTime", r);
        x.UpdUid = MainTable.GetFldValue<int>("UpdUId", r);
        x.UpdUName = MainTable.GetFldValue<string>("UpdUName", r);
        x.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", r);
        x.OtherCanDesign = MainTable.GetFldValue<int>("OtherCanUpd", r) != 0;
        x.ClassId = MainTable.GetFldValue<int>("ClassId", r);
        x.ClassFullName = MainTable.GetFldValue<string>("ClassFullName", r);

        x.VFldId = MainTable.GetFldValue<int>("VFldId", r);
        x.VFldName = MainTable.GetFldValue<string>("VFldName", r);//只是方便运行期使用
        x.OrderFldId = MainTable.GetFldValue<int>("OrdFldId", r);//是后增字段
        x.OrderFldName = MainTable.GetFldValue<string>("OrdFldName", r);
        x.OrderType = (CESEnum_OrdType)MainTable.GetFldValue<int>("OrdType", r);//是后增字段

        if (x.Ds.DsType == 0)
        {
            BOTable tb = SubTable("ES_StdValSet");
            x.ValSet.Clear();
            CESType_StdValItem item;
            for (int i = 0; i < tb.RecordNum; i++)
            {
                if (tb.GetFldValue<int>("StdId", i) == x.Id)
                {
                    item = new CESType_StdValItem();
                    item.Val = tb.GetFldValue<string>("Value", i);
                    x.ValSet.Add(item);
                }
            }
        }
        return x;
    }
    /// <summary>
    /// 将用户自定义类的数据写入动态集合（同时主表和子表都写）
    /// </summary>
    /// <param name="x"></param>
    void WriteBO(ESStdDropdown x)
    {
        ClearValues();
        int iR = 0;
        MainTable.SetFldValue("StdId", x.Id, x.Id_0, iR);
        MainTable.SetFldValue("StdName", x.Name, x.Name_0, iR);
        MainTable.SetFldValue("StdType", 3, 3, iR);
        MainTable.SetFldValue("DsType", x.Ds.DsType, iR, false);
        MainTable.SetFldValue("DtId", x.Ds.DtId, iR, false);
        MainTable.SetFldValue("Filter", x.Ds.DtFilter, iR, false);
        MainTable.SetFldValue("UseIsNull", x.Ds.UseIsNull ? 1 : 0, iR, false);
        MainTable.SetFldValue("Expr", x.ExpSpec, iR, false);
        MainTable.SetFldValue("CreUId", x.CreUid, iR, false);
        MainTable.SetFldValue("CreUName", x.CreUName, iR, false);
        MainTable.SetFldValue("CreTime", x.CreTime, iR, false);
        MainTable.SetFldValue("UpdUId", x.UpdUid, iR, false);
        MainTable.SetFldValue("UpdUName", x.UpdUName, iR, false);
        MainTable.SetFldValue("UpdTime", x.UpdTime, iR, false);
        MainTable.SetFldValue("OtherCanUpd", x.OtherCanDesign ? 1 : 0, iR, false);
        MainTable.SetFldValue("ClassId", x.ClassId, iR, false);
        //注意：此处没有处理路径
        BOTable tb;
        if (x.Ds.DsType == 0)
        {
            tb = SubTable("ES_StdValSet");
            for (int i = 0; i < x.ValSet.Count; i++)
            {
                tb.SetFldValue("StdId", x.Id, x.Id_0, i);
                tb.SetFldValue("VNo", i, i, false);//用于排序
                tb.SetFldValue("Value", x.ValSet[i].Val, i, false);
            }
        }
        else
        {
            tb = SubTable("ES_StdFld");
            int i = 0;
            tb.SetFldValue("StdId", x.Id, x.Id_0, i);
            tb.SetFldValue("FldId", x.VFldId, i, false);
            tb.SetFldValue("Op", (int)CESEnum_StdFldOp.sfDropdown, i, false);//1
            if (x.OrderType != CESEnum_OrdType.eOrderByNone)
            {
                i++;
                tb.SetFldValue("StdId", x.Id, x.Id_0, i);
                tb.SetFldValue("FldId", x.OrderFldId, i, false);
                tb.SetFldValue("Op", (int)CESEnum_StdFldOp.sfDropdownOrder, i, false);//10
                tb.SetFldValue("OrdType", (int)x.OrderType, i, false);
            }
        }
    }

    public ESStdDropdown GetOne(int id)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("StdId", id);
        bool brt = GetOne(false, "", "", true);
        if (!brt) return null;
        if (MainTable.RecordNum == 0)
        {
            SetErr((int)MsgNo.not_found);
            return null;
        }
        return ReadBO(0);
    }
    /// <summary>
    /// 用于普通用户界面中
    /// </summary>
    /// <param name="name"></param>
    /// <returns></returns>
    public ESStdDropdown GetOne(string name)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("StdName", name);
        bool brt = GetOne(false, "", "", true);
        if (!brt) return null;
        if (MainTable.RecordNum == 0)
        {
            SetErr((int)MsgNo.not_found);
            return null;
        }
        return ReadBO(0);
    }
    public bool Add(ref ESStdDropdown x)
    {
        bool inTrans = false;
        try
        {
            if (x.Ds.DsType == 1)
                x.getExpSpec(m_oConnState, "", "");
            //先做以下两步再开始事务
            int newid = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdId);
            x.Id = newid;
            x.RefreshDesigner_(m_oConnState);

            WriteBO(x);//将用户自定义类的数据写入动态集合
            BeginTrans(ref inTrans);

            if (!Add(false, "", true))
                return false;

            //处理数据引用
            if (!m_dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString(), x.Relation.RelaRtts,
                x.Relation.RelaRtfs, x.Relation.RelaDataTables, x.Relation.RelaDataFields))
            {
                SetErr(m_dataRefRepo.ErrInfo);
                return false;
            }

            bool brt = CommitTrans(ref inTrans);
            if (brt)
            {
                x.RefreshByDB_();
                LogAction((int)MsgNo.add_logFunc, GetErrMsg((int)MsgNo.add_logDesc, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            }
            return brt;
        }
        catch (Exception errs)
        {
            SetErr((int)MsgNo.add_error, CESEnum_ErrType.Customed, errs.Message, x.Name);
            return false;
        }
        finally
        {
            EndTrans(inTrans);
        }
    }

    /// <summary>
    /// VFldId,MappedDtId,MappedFldId数据在用户界面时已包含正确的值（除非数据中包含子查询、特殊列等）。
    /// 在运行期时，需要刷新dL，刷新VFldId,MappedDtId,MappedFldId数据。
    /// </summary>
    public bool Update(ref ESStdDropdown x)
    {
        bool inTrans = false;
        try
        {
            if (x.Ds.DsType == 1)
                x.getExpSpec(m_oConnState, "", "");
            x.RefreshDesigner_(m_oConnState);
            WriteBO(x);

            BeginTrans(ref inTrans);

            if (!Update(false, "", false, ""))
                return false;

            //处理数据引用
            if (!m_dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString(), x.Relation.RelaRtts,
                x.Relation.RelaRtfs, x.Relation.RelaDataTables, x.Relation.RelaDataFields))
            {
                SetErr(m_dataRefRepo.ErrInfo);
                return false;
            }
            if (!m_securityRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString()))
            {
                SetErr(m_securityRefRepo.ErrInfo);
                return false;
            }

            bool brt = CommitTrans(ref inTrans);
            if (brt)
            {
                x.RefreshByDB_();
                LogAction((int)MsgNo.upd_logFunc, GetErrMsg((int)MsgNo.upd_logDesc, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            }
            return brt;
        }
        catch (Exception errs)
        {
            SetErr((int)MsgNo.upd_error, CESEnum_ErrType.Customed, errs.Message, x.Name);
            return false;
        }
        finally
        {
            EndTrans(inTrans);
        }
    }
    public bool Delete(int id, string name = "")
    {
        bool inTrans = false;
        try
        {
            ClearFilter();
            MainTable.SetFilter("StdId", id);
            BeginTrans(ref inTrans);

            if (!Delete(true, false, true))
                return false;

            //数据引用
            if (!m_dataRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, id.ToString(), "", "", "", ""))//把rtts/rtfs/dts/dfs中的引用关系都删除掉
            {
                SetErr(m_dataRefRepo.ErrInfo);
                return false;
            }

            bool brt = CommitTrans(ref inTrans);
            if (brt)
            {
                LogAction((int)MsgNo.del_logFunc, GetErrMsg((int)MsgNo.del_logDesc, ""), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
            }
            return brt;
        }
        catch (Exception errs)
        {
            SetErr((int)MsgNo.del_error, CESEnum_ErrType.Customed, errs.Message);
            return false;
        }
        finally
        {
            EndTrans(inTrans);
        }
    }
    public IESRecordset Execute(ESStdDropdown x)
    {
        try
        {
            IESRecordset rs = null;
            if (x.BuiltInId != 0)//如果是系统级，执行新的算法
            {
                string sql = "";
                cESParams pa = new cESParams();
                switch ((Enum_esSysStd)x.BuiltInId)
                {
                    case Enum_esSysStd.esCboDept:
                        sql = "select deptName from es_dept order by path";
                        break;
                    case Enum_esSysStd.esCboRole:
                        sql = "select roleName from es_role where canassign=1";
                        break;
                    case Enum_esSysStd.esCboUser:
                        sql = "select userName from es_user";
                        break;
                }
                rs = m_oDba.ExecQuery(sql, pa);
                return rs;
            }


            if (x.Ds.DsType == 0)
            {
                BOTable tb = SubTable("ES_StdValSet");
                tb.ClearValuesAndFilter();
                tb.SetFilter("StdId", x.Id);
                rs = tb.GetRs(false, "Value", "VNo");//asc
                if (rs == null)
                {
                    SetErr(tb.ErrInfo);
                    return null;
                }
            }
            else
            {
                cRuleAgent ra = new cRuleAgent();
                ra.Connect(m_oConnState, "", m_sLocalDbKey);
                rs = ra.ApplySimple(x.ExpSpec, 0, 1);
                if (rs == null)
                {
                    SetErr(ra.ErrInfo);
                    return null;
                }
                //decrypt rs
                rs = DBHelper.DataDecryptSM4_rs(rs);
            }

            return rs;
        }
        catch (Exception e)
        {
            SetErr("Error in StdDropDown.Execute: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// 只管为数据库类型的标准下拉数据更新表达式和条件字段，不会加载或创建新的x
    /// </summary>
    /// <param name="x"></param>
    /// <param name="dba">用于在事务中调用</param>
    /// <returns></returns>
    public bool RefreshSpec(ref ESStdDropdown x, CLDBCommon.IDBAccessor dba = null, string replaceDtName = "", string replaceFldNames = "")
    {
        if (x.Ds.DsType == 0)
            return true;

        bool inTrans = false;
        try
        {
            if (dba != null) JoinTrans(dba);

            ESType_RuleRelation rr = new ESType_RuleRelation();
            x.getExpSpec(m_oConnState, replaceDtName, replaceFldNames);

            MainTable.ClearValues();
            MainTable.SetFldValue("StdId", x.Id, x.Id);
            MainTable.SetFldValue("Filter", x.Ds.DtFilter, 0, false);
            MainTable.SetFldValue("Expr", x.ExpSpec, 0, false);
            BeginTrans(ref inTrans);
            if (!MainTable.Update2DB(-1, "", "Filter,Expr"))
            {
                ThrowError(MainTable.ErrInfo);
            }
            //处理数据引用
            if (!m_securityRefRepo.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString()))
            {
                ThrowError(m_securityRefRepo.ErrInfo);
            }
            bool brt = CommitTrans(ref inTrans);
            return brt;
        }
        catch (Exception errs)
        {
            SetErr("Error in StdDropDown.RefreshSpec: " + errs.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(inTrans);
        }
    }

    public bool CheckUnique(ESStdDropdown x, ref string msg)
    {
        WriteBO(x);
        bool brt = MainTable.CheckUnique();
        if (!brt) msg = MainTable.ErrDescription;
        return brt;
    }

    public ESStdDropdowns GetAll(CESType_FilterDropdown filter, bool withDetail = false)
    {
        try
        {
            ESStdDropdowns xx = new ESStdDropdowns();
            ESStdDropdown x = null;
            ClearValuesAndFilter();
            if (filter.ClassId != 0)
                MainTable.SetFilter("Path", string.Format("%.{0}.%", filter.ClassId), "like");
            if (filter.FromDbOnly)
                MainTable.SetFilter("DsType", 1);
            if (!string.IsNullOrEmpty(filter.Ids))
            {
                string[] ids = filter.Ids.Split(',');
                MainTable.SetFilter("StdId", int.Parse(ids[0]), "in");
                for (int i = 1; i < ids.Length; i++)
                {
                    MainTable.AddValue2Filter("StdId", int.Parse(ids[i]));
                }
            }
            //psd.WhiteItems;不支持
            MainTable.SetFilter("OtherCanUpd", 1);
            if (!GetList(true, false, "", !withDetail))
                return null;

            //plus designer's
            if (filter.DesignerId != 0)
            {
                MainTable.SetFilter("OtherCanUpd", 0);
                MainTable.SetFilter("CreUId", filter.DesignerId);
                if (!GetList(true, true, "", !withDetail))
                    return null;
            }
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                x = ReadBO(i);
                xx.Add(x.Name, x, 0);
            }
            return xx;
        }
        catch (Exception e)
        {
            SetErr("Error in ESStdDropdownRepo.GetAll: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    public ESStdDropdowns GetAll(string stdIds)
    {
        try
        {
            ESStdDropdowns xx = new ESStdDropdowns();
            ESStdDropdown x = null;
            ClearValuesAndFilter();
            MainTable.SetFilterIn("StdId", stdIds);
            if (!GetList(true))
                return null;
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                x = ReadBO(i);
                xx.Add(x.Name, x, x.Id);
            }
            return xx;
        }
        catch (Exception e)
        {
            SetErr("Error in ESStdDropdownRepo.GetAll: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    /// <summary>
    /// 本方法不需要刷新系统级以及特殊对象的引用。
    /// </summary>
    /// <param name="filter"></param>
    /// <returns></returns>
    IESRecordset GetRs(CESType_FilterDropdown filter)
    {
        try
        {
            IESRecordset rs = null;
            BOTable tb = SubTable("ES_v_StdDropdown_1");
            tb.ClearValuesAndFilter();
            //psd.WhiteItems;不支持
            if (filter.DesignerId != 0)
                tb.SetFilter("CreUId", filter.DesignerId);
            if (filter.ClassId != 0)
                tb.SetFilter("Path", string.Format("%.{0}.%", filter.ClassId), "like");
            if (filter.FromDbOnly)
                tb.SetFilter("DsType", 1);

            string flds = "StdId,StdName,BuiltIn,DtName,ClassFullName,CreUName,UpdUName,UpdTime,ClassId";
            flds = tb.FldNames(EnumFldPrefix.none, true, false, false, false, flds, true);
            rs = tb.GetRs(false, flds, "");
            if (rs == null)
                SetErr(tb.ErrInfo);

            return rs;
        }
        catch (Exception e)
        {
            SetErr("Error in ESStdDropdownRepo.GetRs: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
    internal int ImportFromXml(XmlElement xne, string name)
    {
        ESStdDropdown x = GetOne(name);
        if (x != null)
            return x.Id;

        x = new ESStdDropdown();
        x.Name = Pubfunc.getNodeAttr(xne, "Name");
        x.OtherCanDesign = Pubfunc.getNodeAttr(xne, "otherCanDesign", 0) == 1;
        x.BuiltIn = Pubfunc.getNodeAttr(xne, "BuiltIn", 0) == 1;
        x.BuiltInId = Pubfunc.getNodeAttr(xne, "BuiltInId", 0);
        x.Ds.DtName = Pubfunc.getNodeAttr(xne, "DTName");
        x.Ds.DsType = Pubfunc.getNodeAttr(xne, "dsType", 0);
        x.Ds.DtFilter = Pubfunc.getNodeAttr(xne, "dtFilter");
        x.Ds.UseIsNull = Pubfunc.getNodeAttr(xne, "useIsNull", 0) == 1;//没有处理专表的orderby
        if (x.Ds.DsType == 0)
        {
            XmlElement val = (XmlElement)xne.SelectSingleNode("StdVals");
            if (val != null)
                x.ValSet.fromXml(val);
        }
        else
        {
            //找到存储表的id
            ESDBTableRepo tr = new ESDBTableRepo();
            tr.Connect(m_oDba);
            ESDBTable dt = tr.GetOne(x.Ds.DtName);
            if (dt == null)
                ThrowError(tr.ErrInfo);
            x.Ds.DtId = dt.Id;
            string vfldname = "";
            ESDBField vfld = null;
            vfldname = Pubfunc.getNodeAttr(xne, "vfldName");
            vfld = dt.Fields.Item(vfldname);
            if (vfld == null)
                ThrowError(string.Format("There is not a field named '{0}' in table '{1}'", vfldname, x.Ds.DtName));
            x.VFldId = vfld.Id;
            x.VFldName = vfld.Name;
        }
        x.ClassFullName = Pubfunc.getNodeAttr(xne, "classFullName");
        if (!string.IsNullOrEmpty(x.ClassFullName))
        {
            ESStdClassRepo scr = new ESStdClassRepo();
            scr.Connect(m_oConnState);
            x.ClassId = scr.GetIdByFullName(x.ClassFullName, CESEnum_StdType.stdDropdown);//把路径加进去，如果路径已存在则什么都不做
        }
        if (!Add(ref x))
            ThrowError(ErrInfo);
        return x.Id;
    }
}
