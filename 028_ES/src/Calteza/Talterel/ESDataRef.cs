/*
 * Stores and queries reference records that link a referrer to the objects it uses. A referrer is
 * a reference type, a reference id and an optional main reference id; each object is an object
 * type and an integer id. The mapping is on ES_DataRef (read through ES_v_DataRef), with
 * ES_v_DataRef_1 as a one-to-many sub table. SetDataRef rewrites a referrer's rows in one
 * transaction: DeleteRef first, then one SetRefToDB per non-empty id set. IsBeUsed and GetRefList
 * filter by object ids. The three IESRecordset methods run hand-built SQL through a supplied
 * IDBAccessor. MainTable values and filters are shared state, so each path clears them before use.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;
namespace Calteza.Talterel
{
    internal class ESDataRef : BOSet
    {
        /// <summary>
        /// Builds the field definitions at construction, so the main and sub tables exist before
        /// any query or save.
        /// </summary>
        public ESDataRef() : base()
        {
            Init_();
        }

        protected override void Init_()
        {
            // Main table ES_DataRef is read through the view ES_v_DataRef. The key columns and
            // UpdTime are declared below, and RefId and MainRefId are strings of length 20.
            this.SetMainTable("ES_DataRef", "ES_v_DataRef", "", "", "", "");
            this.AddFldInMain("ObjType", ESDataTypes.eDTInteger, "", "", 0, 
                true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("ObjId", ESDataTypes.eDTInteger, "", "", 0, 
                true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("RefType", ESDataTypes.eDTInteger, "", "", 0, 
                true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("RefId", ESDataTypes.eDTString, "", "", 20, 
                true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("MainRefId", ESDataTypes.eDTString, "", "", 20, 
                true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
			this.AddFldInMain("UpdTime", ESDataTypes.eDTDate, "", "", 0, 
                false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // The sub view repeats the key columns without UpdTime; IsBeUsed can query it instead
            // of the main table.
            this.AddSubTable("ES_v_DataRef_1", "", "", "", false,
                BOSet.Enum_SaveAction.none, BOSet.Enum_RelaType.One2Many, "", "");
            this.AddFldInSub("ES_v_DataRef_1", "ObjType", ESDataTypes.eDTInteger, "", "", 0,
                true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_DataRef_1", "ObjId", ESDataTypes.eDTInteger, "", "", 0,
                true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_DataRef_1", "RefType", ESDataTypes.eDTInteger, "", "", 0,
                true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_DataRef_1", "RefId", ESDataTypes.eDTString, "", "", 20,
                true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            this.AddFldInSub("ES_v_DataRef_1", "MainRefId", ESDataTypes.eDTString, "", "", 20,
                true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        }

        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }

        /// <summary>
        /// Clears MainTable and fills one row per comma-separated object id at row index i,
        /// repeating the referrer columns on each row. Example: objId "5,9" makes rows 0 and 1 with
        /// ObjId 5 and 9. If refId or objId is empty, the table is left cleared. A non-numeric id
        /// makes int.Parse throw.
        /// </summary>
        private void SetMainTable(Enum_DataRef_RefType refType, string refId,
            Enum_DataRef_ObjType objType, string objId, string mainRefId = "")
        {
            MainTable.ClearValues();
            if (string.IsNullOrEmpty(refId) || string.IsNullOrEmpty(objId)) return;
            string[] objIdStrs = objId.Split(',');
            for (int i = 0; i < objIdStrs.Length; i++)
            {
                MainTable.SetFldValue("ObjType", (int)objType, i);
                MainTable.SetFldValue("ObjId", int.Parse(objIdStrs[i]), i);
                MainTable.SetFldValue("RefType", (int)refType, i);
                MainTable.SetFldValue("RefId", refId, i);
                MainTable.SetFldValue("MainRefId", mainRefId, i);
            }
        }

        /// <summary>
        /// Returns without deleting when both refId and mainRefId are empty, so rows are never
        /// removed by RefType alone. Otherwise it filters on RefType plus whichever ids are given.
        /// A failed Delete throws with the table's error text.
        /// </summary>
        private void DeleteRef(Enum_DataRef_RefType refType, string refId, string mainRefId = "")
        {
            if (string.IsNullOrEmpty(refId) && string.IsNullOrEmpty(mainRefId)) return;
            MainTable.ClearFilter();
            MainTable.SetFilter("RefType", (int)refType, "=");
            if (!string.IsNullOrEmpty(refId))
            {
                MainTable.SetFilter("RefId", refId, "=");
            }
            if (!string.IsNullOrEmpty(mainRefId))
            {
                MainTable.SetFilter("MainRefId", mainRefId, "=");
            }
            if (!Delete())
            {
                throw new ESProgException(MainTable.ErrDescription);
            }
        }

        /// <summary>
        /// Writes the rows built by SetMainTable; a failed insert throws so the caller's
        /// transaction handling takes over.
        /// </summary>
        private void SetRefToDB(Enum_DataRef_RefType refType, string refId,
            Enum_DataRef_ObjType objType, string objId, string mainRefId = "")
        {
            if (string.IsNullOrEmpty(refId) || string.IsNullOrEmpty(objId)) return;
            SetMainTable(refType, refId, objType, objId,mainRefId);
            if (!MainTable.Add2DB()) throw new ESProgException(MainTable.ErrDescription);           
        }

        /// <summary>
        /// Keeps only the items that parse as integers, re-printed, so the result can be put into
        /// SQL text. Example: " 1, x,2" becomes "1,2". Empty input, or input with no numeric items,
        /// gives "".
        /// </summary>
        private static string ToIdList(string ids)
        {
            if (string.IsNullOrEmpty(ids)) return "";
            List<string> idList = new List<string>();
            foreach (string id in ids.Split(','))
            {
                int value;
                if (int.TryParse(id.Trim(), out value))
                {
                    idList.Add(value.ToString());
                }
            }
            return string.Join(",", idList.ToArray());
        }

        #region public method

        /// <summary>
        /// Replaces the referrer's references: the old rows are deleted first, then one batch is
        /// inserted per non-empty id set. Any exception is caught, recorded with SetErr and turned
        /// into false. The finally block passes the isLocalTrans flag to EndTrans on every path.
        /// </summary>
        public bool SetDataRef(Enum_DataRef_RefType refType, string refId,
            string objRT_Id_set = "", string objRF_Id_set = "",
            string objDT_Id_set = "", string objDF_Id_set = "", string mainRefId = "")
        {
            bool isLocalTrans = false;
            try
            {
                BeginTrans(ref isLocalTrans);
                //删除原有引用
                DeleteRef(refType, refId, mainRefId);
                //添加取数规则中使用的数据结构b_id
                if (!string.IsNullOrEmpty(objRT_Id_set))
                {
                    SetRefToDB(refType, refId, Enum_DataRef_ObjType.eObjIsRT, objRT_Id_set, mainRefId);
                }
                if (!string.IsNullOrEmpty(objRF_Id_set))
                {
                    SetRefToDB(refType, refId, Enum_DataRef_ObjType.eObjIsRF, objRF_Id_set, mainRefId);
                }
                if (!string.IsNullOrEmpty(objDT_Id_set))
                {
                    SetRefToDB(refType, refId, Enum_DataRef_ObjType.eObjIsDT, objDT_Id_set, mainRefId);
                }
                //添加分配权限使用的表结构p_id
                if (!string.IsNullOrEmpty(objDF_Id_set))
                {
                    SetRefToDB(refType, refId, Enum_DataRef_ObjType.eObjIsDF, objDF_Id_set, mainRefId);
                }
                return CommitTrans(ref isLocalTrans);
            }
            catch (Exception ex)
            {
                SetErr("Error in ESDataRef.SetDataRef: " + ex.Message);
                return false;
            }
            finally
            {
                EndTrans(isLocalTrans);
            }
        }

        /// <summary>
        /// Returns true when objId is empty or when no reference row matches, so true means the ids
        /// are unused. The first id opens an "in" filter and later ids are appended to it.
        /// ignorView also excludes RefType values 25 and 26. A failed query throws instead of
        /// returning.
        /// </summary>
        internal bool IsBeUsed(Enum_DataRef_ObjType objType, string objId,
            bool isSub = false, bool ignorView = false)
        {
            if (string.IsNullOrEmpty(objId))return true;

            // Values and filters from earlier calls are dropped so they do not narrow this query.
            this.ClearValuesAndFilter();

            BOTable tabUse = null;

            if (isSub)
            {
                tabUse = this.SubTable("ES_v_DataRef_1");
            }
            else
            {
                tabUse = this.MainTable;
            }
            tabUse.SetFilter("ObjType", (int)objType, "=");

            string[] strings = objId.Split(',');
            tabUse.SetFilter("ObjId", int.Parse(strings[0]), "in");
            if (ignorView)
            {
                tabUse.SetFilter("RefType", 25, "not in");
                tabUse.AddValue2Filter("RefType", 26);
            }
            for (int i = 1; i < strings.Length; i++)
            {
                tabUse.AddValue2Filter("ObjId", int.Parse(strings[i]));
            }
            if (!tabUse.GetList(false, "RefId"))
                throw new ESProgException(tabUse.ErrDescription);
            return (tabUse.RecordNum == 0);
        }

        /// <summary>
        /// Clears values once, then runs SetQueryFilter for each non-empty id set in the order DT,
        /// DF, RT, RF. It then copies every MainTable row into an ESDataRefItem. Empty sets add no
        /// filter and no query. On any exception the error is recorded and null is returned.
        /// </summary>
        internal ESDataRefList GetRefList(Enum_DataRef_RefType refType,
                string objDT_Id_set, string objDF_Id_set, string objRT_Id_set, string objRF_Id_set)
        {
            try
            {
                ClearValues();
                SetQueryFilter(refType, Enum_DataRef_ObjType.eObjIsDT, objDT_Id_set);
                SetQueryFilter(refType, Enum_DataRef_ObjType.eObjIsDF, objDF_Id_set);
                SetQueryFilter(refType, Enum_DataRef_ObjType.eObjIsRT, objRT_Id_set);
                SetQueryFilter(refType, Enum_DataRef_ObjType.eObjIsRF, objRF_Id_set);
                ESDataRefList refList = new ESDataRefList();
                ESDataRefItem refRecord = null;
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    refRecord = new ESDataRefItem();
                    refRecord.objType = (Enum_DataRef_ObjType)MainTable.GetFldValue<int>("ObjType", i);
                    refRecord.objId = MainTable.GetFldValue<int>("ObjId", i);
                    refRecord.refType = (Enum_DataRef_RefType)MainTable.GetFldValue<int>("RefType", i);
                    refRecord.refId = MainTable.GetFldValue<string>("RefId", i);
                    refRecord.mainRefId = MainTable.GetFldValue<string>("MainRefId", i);
                    refList.Add(refRecord);
                }
                return refList;

            }
            catch (Exception ex)
            {
                SetErr("Error in ESDataRef.GetRefList: " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Sets RefType, ObjType and an ObjId "in" list, then calls GetList(true, isOr), throwing
        /// if it fails. Each GetRefList step calls this, so the filters it leaves on MainTable stay
        /// in place for the next step.
        /// </summary>
        private void SetQueryFilter(Enum_DataRef_RefType refType,
            Enum_DataRef_ObjType objType, string objId,bool isOr = true)
        {
            if (string.IsNullOrEmpty(objId)) return;
            MainTable.SetFilter("RefType", (int)refType, "=");
            MainTable.SetFilter("ObjType", (int)objType, "=");
            string[] objIdStrs = objId.Split(',');
            MainTable.SetFilter("ObjId", int.Parse(objIdStrs[0]), "in");
            for (int i = 1; i < objIdStrs.Length; i++)
            {
                MainTable.AddValue2Filter("ObjId", int.Parse(objIdStrs[i]));
            }
            if (!GetList(true, isOr))
                throw new ESProgException(ErrDescription);
        }

        /// <summary>
        /// Lists who references a table or field: tbPath is split at ":" into a table-id list and a
        /// field-id list. The CASE fills RefTypeName through positional "?" placeholders, so the
        /// parameters below must be added in exactly the order of the WHEN branches.
        /// </summary>
        internal IESRecordset GetRefUseInfo(IDBAccessor dbAccessor, string tbPath, bool isDT)
        {
            string tbId = "";
            string tbFld = "";
            Pubfunc.SplitStr(tbPath, ":", ref tbId, ref tbFld);
            string strSql = "";

            strSql =" select distinct RtName,ObjName,RefType,case RefType "
                +" when 1 then ?"//'查询'
                +"           when 2 then ?"//'图表'
                +"           when 3 then ?"//'下载图表'
                +"           when 4 then ?"//'下载数据'
                +"           when 5 then ?"//'导入数据'
                +"           when 6 then ?"//'归档'
                +"           when 7 then ?"//'作废'
                +"           when 8 then ?"//'取数规则'
                +"           when 9 then ?"//'数据计算'
                +"           when 10 then ?"//'输入检查'
                +"           when 11 then ?"//'数据结构'
                +"           when 12 then ?"//'抽取数据实体'
                +"           when 13 then ?"//'生成数据表'
                +"           when 14 then ?"//'数据属性'
                +"           when 15 then ?"//'数据列表'
                +"           when 16 then ?"//'直接传递'
                +"           when 17 then ?"//'应计算字段'
                +"           when 18 then ?"//'字段初始化'
                +"           when 19 then ?"//'重存附加字段'
                +"           when 20 then ?"//'重存视图'
                +"           when 21 then ?"//'重存流水表'
                +"           when 22 then ?"//'重存库中表'
                +"           when 24 then ?"//'过滤条件'
                +"           when 25 then ?"//'打印'
                +"           when 26 then ?"//'预览'
                +"           when 27 then ?"//'导入数据'
                +"           when 28 then ?"//'表格拆分'
                +"           when 29 then ?"//'审核条件'
                +"           when 30 then ?"//'明细表初始化'
                +"           when 31 then ?"//'重存任务条件'
                +"           when 32 then ?"//'定时数据初始化条件'
                +"           when 33 then ?"//'附加字段'
                +"           end as RefTypeName "
                +" ,u.UserName "
                +" ,RefId from ES_v_DataRef "
                +" left join ES_User u on ES_v_DataRef.CreUId = u.UserId "
                +" where ((objType={0} and objId in ({1})) or (objType={2} and objId in ({3}))) order by RefType";
            // Ids pass through ToIdList before being formatted into the SQL. An empty list becomes
            // "null", so "objId in (null)" matches no rows and the query stays valid.
            string tbIdList = ToIdList(tbId);
            if (tbIdList == "") tbIdList = "null";
            string tbFldList = ToIdList(tbFld);
            if (tbFldList == "") tbFldList = "null";
            // isDT picks the object-type pair placed in the WHERE clause: 3 with the table ids and
            // 1 with the field ids, or 4 and 2 otherwise.
            if (isDT)
            {
                strSql = string.Format(strSql, 3, tbIdList, 1, tbFldList);
            }
            else
            {
                strSql = string.Format(strSql, 4, tbIdList, 2, tbFldList);
            }
            cESParams eParams = new cESParams();
            // Placeholders 1 to 16 take messages 24117+i; for example, i = 1 reads message 24118.
            for (int i = 1; i <= 16; i++)
            {
                DBHelper.SetCol(ref eParams, "refType" + i.ToString(), GetErrMsg(24117 + i), ESDataTypes.eDTString, false);
            }
            DBHelper.SetCol(ref eParams, "refType17", GetErrMsg(24137), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType18", GetErrMsg(24138), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType19", GetErrMsg(24139), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType20", GetErrMsg(24140), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType21", GetErrMsg(24141), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType22", GetErrMsg(24142), ESDataTypes.eDTString, false);
            // Value 23 has no WHEN branch and no parameter, so both lists skip it and stay
            // aligned.
            DBHelper.SetCol(ref eParams, "refType24", GetErrMsg(24144), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType25", GetErrMsg(24145), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType26", GetErrMsg(24146), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType27", GetErrMsg(24147), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType28", GetErrMsg(24148), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType29", GetErrMsg(24150), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType30", GetErrMsg(24151), ESDataTypes.eDTString, false);
            // The last three labels come from resource strings with inline default text instead of
            // GetErrMsg.
            DBHelper.SetCol(ref eParams, "refType31", ResourceExternal.LoadResString("24152", "重存任务条件"), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType32", ResourceExternal.LoadResString("24153", "定时数据初始化条件"), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType33", ResourceExternal.LoadResString("R24154", "附加字段"), ESDataTypes.eDTString, false);
            IESRecordset rs = dbAccessor.ExecQuery(strSql, eParams);
            return rs;
        }
        /// <summary>
        /// Lists every reference whose object type is 1 and whose object is a DtId that
        /// ES_v_DataTable marks as a view, ordered by view name. It has 22 CASE placeholders,
        /// filled by the parameters below in the same order.
        /// </summary>
        internal IESRecordset GetViewUseInfo(IDBAccessor dbAccessor)
        {
            string strSql = "";
            strSql = " select distinct RtName,ObjName,RefType,case RefType "
                + " when 1 then ?"//'查询'
                + "           when 2 then ?"//'图表'
                + "           when 3 then ?"//'下载图表'
                + "           when 4 then ?"//'下载数据'
                + "           when 5 then ?"//'导入数据'
                + "           when 6 then ?"//'归档'
                + "           when 7 then ?"//'作废'
                + "           when 8 then ?"//'取数规则'
                + "           when 9 then ?"//'数据计算'
                + "           when 10 then ?"//'输入检查'
                + "           when 11 then ?"//'数据结构'
                + "           when 12 then ?"//'抽取数据实体'
                + "           when 13 then ?"//'生成数据表'
                + "           when 14 then ?"//'数据属性'
                + "           when 15 then ?"//'数据列表'
                + "           when 16 then ?"//'直接传递'
                + "           when 17 then ?"//'应计算字段'
                + "           when 18 then ?"//'字段初始化'
                + "           when 19 then ?"//'重存附加字段'
                + "           when 20 then ?"//'重存视图'
                + "           when 21 then ?"//'重存流水表'
                + "           when 22 then ?"//'重存库中表'
                + "           end as RefTypeName "
                + ",ES_User.UserName,ES_v_DataTable.DtName "
                + " from ES_v_DataRef "
                + " left join ES_User on ES_v_DataRef.CreUId = ES_User.UserId "
                + " left join ES_v_DataTable on ES_v_DataRef.objId = ES_v_DataTable.DtId "
                + " where objType=1 and ES_v_DataTable.IsView = 1 "
                +" order by ES_v_DataTable.DtName ";

            cESParams eParams = new cESParams();
            for (int i = 1; i <= 16; i++)
            {
                DBHelper.SetCol(ref eParams, "refType" + i.ToString(), GetErrMsg(24117 + i), ESDataTypes.eDTString, false);
            }
            DBHelper.SetCol(ref eParams, "refType17", GetErrMsg(24137), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType18", GetErrMsg(24138), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType19", GetErrMsg(24139), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType20", GetErrMsg(24140), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType21", GetErrMsg(24141), ESDataTypes.eDTString, false);
            DBHelper.SetCol(ref eParams, "refType22", GetErrMsg(24142), ESDataTypes.eDTString, false);
            IESRecordset rs = dbAccessor.ExecQuery(strSql, eParams);
            return rs;
        }
        /// <summary>
        /// Lists views in ES_v_View with no reference row of object type 1 pointing at them. The
        /// inner query is correlated to the outer alias v through v.dtid, so it must stay inside
        /// the NOT EXISTS. No parameters are bound.
        /// </summary>
        internal IESRecordset GetViewMaybeDelInfo(IDBAccessor dbAccessor)
        {
            string strSql = "select DtId,DtName,ClassFullName,UpdTime " +
                " from ES_v_View v where not exists ({0}) order by v.DtId";

            string strWhere = "select distinct DtId from ES_v_DataRef "
                + " left join ES_v_DataTable on ES_v_DataRef.objId = ES_v_DataTable.DtId "
                + " where objType=1 and ES_v_DataTable.IsView = 1 "
                + " and v.dtid = ES_v_DataTable.DtId ";
            strSql = string.Format(strSql, strWhere);

            cESParams eParams = new cESParams();
            IESRecordset rs = dbAccessor.ExecQuery(strSql, eParams);
            return rs;
        }
        #endregion

    }
}
