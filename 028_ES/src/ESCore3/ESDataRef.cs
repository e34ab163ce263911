/*
 * Stores and queries one-way reference rows in ES_DataRef, where each row links a referring item
 * (RefType, RefId, optional MainRefId) to one object given by ObjType and an integer ObjId.
 * SetDataRef replaces a referrer's rows inside a transaction: _Delete removes the old rows, then
 * _SaveData calls _SetBO to fill MainTable from one comma-separated id list and inserts those rows
 * with Add2DB. CanDelete_ and _GetRefList filter the table by ObjType and comma-separated ObjId
 * lists, and the getRefInfo methods run raw SQL over ES_v_DataRef with localized names bound to
 * RefType codes. All methods share the BOSet's MainTable values and filters, and most of them
 * clear that state before use.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

namespace ESCore3
{
    /// <summary>
    /// 下列objType是1的objId都是dtId，objType为2的objId都是rttId
    /// 所有referenct关系都是单向的
    /// *视图依存dt区域，视图依存查询dtif等都是“dt->view”单向的
    ///  其refType中的12、13两项不需要使用本dataref.在需要的情况下，进行一般工艺中的通用动作来维护即可。
    /// </summary>
    enum Enum_DataRef_ObjType
    {
        eObjIsDT = 1,
        eObjIsRT = 2,
        eObjIsDF = 3,
        eObjIsRF = 4
    }

    /// <summary>
    /// One reference row as _GetRefList returns it; ObjType, ObjId, RefType and RefId mirror the
    /// stored columns of the same names.
    /// </summary>
    internal class ESDataRefItem
    {
        public Enum_DataRef_ObjType ObjType = Enum_DataRef_ObjType.eObjIsDT;
        public int ObjId;
        public string ObjName = "";
        public string RefId = "";
        public string RefName = "";
        public Enum_DataRef_RefType RefType;
        /// <summary>
        /// 如果不存在，则是空字符串。当存在时，这是refId对应的root节点的refid。
        /// </summary>
        public string MainRefId = "";
    }

    internal class ESDataRefList : BOList<ESDataRefItem>
    {
    }

    /// <summary>
    /// Business object over the ES_DataRef table; the reading and writing of reference rows in this
    /// class goes through its MainTable and one sub-view.
    /// </summary>
    internal class ESDataRef: BOSet
    {
        public ESDataRef()
        {
            // Init_ runs in the constructor so the table and field definitions exist before any
            // method filters or fills MainTable.
            Init_();
        }

        override protected void Init_()
        {
            base.SetMainTable("ES_DataRef", "ES_v_DataRef", "", "", "", "");
            
            // ObjType, ObjId and RefType are stored as short codes; enum values are cast to int
            // when written and read back with GetFldValue<int>.
            base.AddFldInMain("ObjType", ESDataTypes.esShortType, "", "", 0, true,
                CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("ObjId", ESDataTypes.esShortType, "", "", 0, true,
                CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("RefType", ESDataTypes.esShortType, "", "", 0, true,
               CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            // RefId and MainRefId are strings of length 20, so callers pass ids as text even when
            // they are numeric.
            base.AddFldInMain("RefId", ESDataTypes.esStringType, "", "", 20, true,
               CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("MainRefId", ESDataTypes.esStringType, "", "", 20, true,
              CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            base.AddFldInMain("UpdTime", ESDataTypes.esDateTimeType, "", "", 0, false,
              CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

            // One-to-many sub-view with the same key columns; in this class only CanDelete_ reads
            // it, when pure is true.
            base.AddSubTable("ES_v_DataRef_1", "", "", "",false,
               Enum_SaveAction.none, Enum_RelaType.One2Many, "", "");
            base.AddFldInSub("ES_v_DataRef_1", "ObjType", ESDataTypes.esShortType, "", "", 0, true,
               CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            base.AddFldInSub("ES_v_DataRef_1", "ObjId", ESDataTypes.esShortType, "", "", 0, true,
               CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            base.AddFldInSub("ES_v_DataRef_1", "RefType", ESDataTypes.esShortType, "", "", 0, true,
               CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            base.AddFldInSub("ES_v_DataRef_1", "RefId", ESDataTypes.esStringType, "", "", 20, true,
               CESEnum_SysId.none, false, "", true, "", false, false, false, false);
            base.AddFldInSub("ES_v_DataRef_1", "MainRefId", ESDataTypes.esStringType, "", "", 20, true,
              CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        }

        /// <summary>
        /// Left empty; this class fills and reads MainTable rows directly in _SetBO and
        /// _GetRefList.
        /// </summary>
        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }

        private void _SetBO(Enum_DataRef_RefType refType, string refId,
            Enum_DataRef_ObjType objType, string objIds, string mainRefId = "")
        {
            // Cleared first so that rows from an earlier _SaveData call in the same SetDataRef are
            // not inserted a second time.
            this.MainTable.ClearValues();

            // Because the clear comes first, an empty refId or objIds leaves MainTable with no
            // rows.
            if (string.IsNullOrEmpty(refId) || string.IsNullOrEmpty(objIds))
            {
                return;
            }

            // Each id becomes one row at index i with the same RefType, RefId and MainRefId; for
            // objIds "3,8" rows 0 and 1 get ObjId 3 and 8.
            string[] objIdArray = objIds.Split(',');
            for (int i = 0; i < objIdArray.Length; i++)
            {
                MainTable.SetFldValue("ObjType", (int)objType, i);
                // A non-numeric entry makes int.Parse throw, which aborts the save; SetDataRef
                // turns that into an error and returns false.
                MainTable.SetFldValue("ObjId", int.Parse(objIdArray[i]), i);
                MainTable.SetFldValue("RefType", (int)refType, i);
                MainTable.SetFldValue("RefId", refId, i);
                MainTable.SetFldValue("MainRefId", mainRefId, i);
            }
        }

        private void _Delete(Enum_DataRef_RefType refType, string refId, string mainRefId = "")
        {
            // With neither key given, nothing is deleted, which stops a filter on RefType alone
            // from removing every row of that type.
            if (string.IsNullOrEmpty(refId) && string.IsNullOrEmpty(mainRefId))
            {
                return;
            }

            this.MainTable.ClearFilter();
            // The delete matches RefType plus whichever of RefId and MainRefId is non-empty; with
            // only mainRefId "X" it removes all rows of that type under X.
            MainTable.SetFilter("RefType", (int)refType);
            if (!string.IsNullOrEmpty(refId))
            {
                MainTable.SetFilter("RefId", refId);
            }
            if (!string.IsNullOrEmpty(mainRefId))
            {
                MainTable.SetFilter("MainRefId", mainRefId);
            }
            // A failed delete throws so the enclosing transaction in SetDataRef is not committed.
            if (!this.Delete(true, false, true))
            {
                throw new ESProgException(MainTable.ErrDescription);
            }
        }

        private void _SaveData(Enum_DataRef_RefType refType, string refId,
            Enum_DataRef_ObjType objType, string objIds, string mainRefId = "")
        {
            if (string.IsNullOrEmpty(refId) || string.IsNullOrEmpty(objIds))
            {
                return;
            }

            _SetBO(refType, refId, objType, objIds, mainRefId);

            // Inserts the rows _SetBO just placed in MainTable; a failure throws ESProgException
            // with the table's error text.
            if (!this.MainTable.Add2DB(-1, "", false, -1, false, true))
            {
                throw new ESProgException(MainTable.ErrDescription);
            }
        }

        /// <summary>
        /// 更新指定的Reference关系
        /// </summary>
        /// <param name="refType">Reference关系的类型</param>
        /// <param name="refId">Reference关系左侧项目的Id</param>
        /// <param name="relaRtts">Reference关系左侧项目是DateBase时，所依存的rtts</param>
        /// <param name="relaDts">Reference关系左侧项目是rtt时，所依存的dts。（即其含有的框的数据结构）</param>
        /// <param name="relaDfs">Reference关系左侧项目是rtt时，所依存的dfs。（即其含有的框中的项目）</param>
        /// <returns></returns>
        public bool SetDataRef(Enum_DataRef_RefType refType, string refId, 
            string relaRtts = "", string relaRtfs = "", string relaDts = "", string relaDfs = "",
            string mainRefId = "")
        {
            // Passed by ref to BeginTrans and CommitTrans and to EndTrans in finally, so the
            // transaction is ended on every path, including exceptions.
            bool bInside_ = false;

            try
            {
                base.BeginTrans(ref bInside_);

                // Old rows are deleted before new ones are saved, so the call replaces the
                // referrer's set instead of adding duplicates; with refId empty and mainRefId set,
                // rows are only deleted, because _SaveData returns early.
                _Delete(refType, refId, mainRefId);

                // Each non-empty list is saved under its own ObjType, in the order RT, RF, DT, DF;
                // each _SaveData call clears and refills MainTable.
                if (string.IsNullOrEmpty(relaRtts) == false)
                {
                    _SaveData(refType, refId, Enum_DataRef_ObjType.eObjIsRT, relaRtts, mainRefId);
                }
                if (string.IsNullOrEmpty(relaRtfs) == false)
                {
                    _SaveData(refType, refId, Enum_DataRef_ObjType.eObjIsRF, relaRtfs, mainRefId);
                }
                if (string.IsNullOrEmpty(relaDts) == false)
                {
                    _SaveData(refType, refId, Enum_DataRef_ObjType.eObjIsDT, relaDts, mainRefId);
                }
                if (string.IsNullOrEmpty(relaDfs) == false)
                {
                    _SaveData(refType, refId, Enum_DataRef_ObjType.eObjIsDF, relaDfs, mainRefId);
                }

                // The result is whatever CommitTrans reports.
                return base.CommitTrans(ref bInside_);
            }
            catch (Exception ex)
            {
                // Exceptions from _Delete, _SaveData or int.Parse end up here; the error is
                // recorded with SetErr and the caller sees false.
                SetErr("Error in ESDataRef.SetDataRef: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                base.EndTrans(bInside_);
            }
        }

        /// <summary>
        /// 判断某个对象是否被引用（引用仅算Es_DataRef中的引用）
        /// </summary>
        /// <param name="objType">检索引用内的哪个种类的objtype</param>
        /// <param name="objIds">引用的Id。以逗号分隔。</param>
        /// <returns></returns>
        internal bool CanDelete_(Enum_DataRef_ObjType objType, string objIds,bool pure = false,bool exceptMb = false)
        {
            // An empty id list counts as unreferenced and returns true without a query.
            if (string.IsNullOrEmpty(objIds))
            {
                return true;
            }
            ClearValuesAndFilter();
            BOTable t = null;

            // pure reads the ES_v_DataRef_1 sub-view; otherwise MainTable is used.
            if (pure)
            {
                t = this.SubTable("ES_v_DataRef_1");
            }
            else
            {
                t = this.MainTable;
            }
            t.SetFilter("ObjType", (int)objType);
            
            string[] objIdArray = objIds.Split(',');
            // The "in" filter starts with the first id and the loop below appends the rest; for
            // "4,9" it matches ObjId in (4, 9).
            t.SetFilter("ObjId", int.Parse(objIdArray[0]),"in");

            // When exceptMb is set, rows with RefType 25 or 26 are left out: the "not in" filter
            // starts with 25 and 26 is added to the same list.
            if (exceptMb)
            {
                //只看带主表的情况
                t.SetFilter("RefType", 25,"not in");
                t.AddValue2Filter("RefType", 26);
            }

            for (int i = 1; i < objIdArray.Length; i++)
            {
                t.AddValue2Filter("ObjId", int.Parse(objIdArray[i]));
            }

            
            // A failed query throws rather than returning false, so callers must handle
            // ESProgException.
            if (!t.GetList(false, "RefId", "", false))
            {
                throw new ESProgException(t.ErrDescription);
            }
            // True only when no reference row matches the given type and ids.
            return (t.RecordNum == 0);
        }

        /// <summary>
        /// 获取指定项目的RefList
        /// </summary>
        /// <param name="refType"></param>
        /// <returns></returns>
        internal ESDataRefList _GetRefList(Enum_DataRef_RefType refType, string dtIds, string fldIds, string rttIds, string rtfIds)
        {
            try
            {
                // Values are cleared once here so that the four queries below can append into the
                // same MainTable.
                this.ClearValues();

                // Each call skips an empty list; the others append rows of their ObjType, so the
                // result holds DT rows first, then DF, RT and RF.
                _GetRefList_0(refType, Enum_DataRef_ObjType.eObjIsDT, dtIds);
                _GetRefList_0(refType, Enum_DataRef_ObjType.eObjIsDF, fldIds);
                _GetRefList_0(refType, Enum_DataRef_ObjType.eObjIsRT, rttIds);
                _GetRefList_0(refType, Enum_DataRef_ObjType.eObjIsRF, rtfIds);
                
                ESDataRefList resultList = new ESDataRefList();
                ESDataRefItem item = null;

                // Each MainTable row is copied into a new item; ObjName and RefName keep their
                // empty defaults.
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    item = new ESDataRefItem();
                    item.ObjType = (Enum_DataRef_ObjType)MainTable.GetFldValue<int>("ObjType", i);
                    item.ObjId = MainTable.GetFldValue<int>("ObjId", i);
                    item.RefType = (Enum_DataRef_RefType)MainTable.GetFldValue<int>("RefType", i);
                    item.RefId = MainTable.GetFldValue<string>("RefId", i);
                    item.MainRefId = MainTable.GetFldValue<string>("MainRefId", i);
                    resultList.Add(item);
                }
                
                return resultList;
            }
            catch (Exception ex)
            {
                // Any exception gives a null list with the error recorded, so callers must check
                // for null.
                SetErr("Error in ESDataRef.GetRefList: " + ex.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }

        private void _GetRefList_0(Enum_DataRef_RefType refType, Enum_DataRef_ObjType objType,
            string objIds, bool append = true)
        {
            // An empty list adds no filter and runs no query.
            if (string.IsNullOrEmpty(objIds))
            {
                return;
            }

            // Filters on RefType, ObjType and an "in" list of ObjIds built from the
            // comma-separated string.
            MainTable.SetFilter("RefType", (int)refType);
            MainTable.SetFilter("ObjType", (int)objType);
            string[] objIdArray = objIds.Split(',');
            MainTable.SetFilter("ObjId", int.Parse(objIdArray[0]), "in");
            for (int i = 1; i < objIdArray.Length; i++)
            {
                MainTable.AddValue2Filter("ObjId", int.Parse(objIdArray[i]));
            }
            // append is passed through to GetList; _GetRefList relies on the default true to
            // collect all four object types.
            if (!GetList(true, append))
            {
                throw new ESProgException(ErrDescription);
            }
        }

        /// <summary>
        /// Keeps only entries that parse as integers and rewrites them in canonical form before
        /// they are formatted into SQL text. Example: " 5, x,07" becomes "5,7". When no valid id
        /// remains, "null" is returned so the IN list stays valid and matches nothing.
        /// </summary>
        private static string _ToIdList(string ids)
        {
            if (string.IsNullOrEmpty(ids))
            {
                return "null";
            }

            List<string> idList = new List<string>();
            foreach (string id in ids.Split(','))
            {
                int value;
                // Entries outside the int range fail TryParse and are dropped like non-numeric
                // ones.
                if (int.TryParse(id.Trim(), out value))
                {
                    idList.Add(value.ToString());
                }
            }
            return idList.Count > 0 ? string.Join(",", idList) : "null";
        }

        internal IESRecordset getRefInfo_(IDBAccessor dba,string objIds,bool bTab)
        {
            //页面、组合页面
            string strtab="";
            string strwnd = "";
            // Pubfunc.SplitStr fills strtab and strwnd from objIds using ":" as the separator.
            Pubfunc.SplitStr(objIds,":",ref strtab,ref strwnd);

            string strSQL = "";                        
            // The ? markers are positional, so the parameters below must be added in the same
            // order as the when branches; code 23 has no branch and its rows get a null
            // RefTypeName.
            strSQL = @"select distinct RtName,ObjName,RefType,
case RefType when 1 then ?
                           when 2 then ?
                           when 3 then ?
                           when 4 then ?
                           when 5 then ?
                           when 6 then ?
                           when 7 then ?
                           when 8 then ?
                           when 9 then ?
                           when 10 then ?
                           when 11 then ?
                           when 12 then ?
                           when 13 then ?
                           when 14 then ?
                           when 15 then ?
                           when 16 then ?
                           when 17 then ?
                           when 18 then ?
                           when 19 then ?
                           when 20 then ?
                           when 21 then ?
                           when 22 then ?
                           when 24 then ?
                           when 25 then ?
                           when 26 then ?
                           when 27 then ?
                           when 28 then ?
                           when 29 then ?
                           when 30 then ?
                           when 31 then ?
                           when 32 then ?
                           when 33 then ?
           end as RefTypeName ,u.UserName ,RefId from ES_v_DataRef 
 left join ES_User u on ES_v_DataRef.CreUId = u.UserId 
 where ((objType={0} and objId in ({1})) or (objType={2} and objId in ({3}))) order by RefType";

            // bTab true matches ObjType 3 (DF) against strtab and 1 (DT) against strwnd; false
            // uses 4 (RF) and 2 (RT); only sanitized id lists are formatted in.
            if (bTab)
            {
                strSQL = string.Format(strSQL, 3, _ToIdList(strtab), 1, _ToIdList(strwnd));
            }
            else
            {
                strSQL = string.Format(strSQL, 4, _ToIdList(strtab), 2, _ToIdList(strwnd));
            }

            cESParams Params = new cESParams();
            // Codes 1 to 16 take message 24117 + i, so i = 1 gives message 24118 and i = 16 gives
            // 24133.
            for (int i = 1; i <= 16; i++)
            {
                DBHelper.SetCol(ref Params, "refType" + i.ToString(), base.GetErrMsg(24117 + i), ESDataTypes.esStringType, false, null, false, -1);
            }            
            DBHelper.SetCol(ref Params, "refType17", base.GetErrMsg(24137), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType18", base.GetErrMsg(24138), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType19", base.GetErrMsg(24139), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType20", base.GetErrMsg(24140), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType21", base.GetErrMsg(24141), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType22", base.GetErrMsg(24142), ESDataTypes.esStringType, false, null, false, -1);
            // Code 24 takes message 24144 and code 28 takes 24148; codes 29 and 30 take 24150 and
            // 24151.
            DBHelper.SetCol(ref Params, "refType24", base.GetErrMsg(24144), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType25", base.GetErrMsg(24145), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType26", base.GetErrMsg(24146), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType27", base.GetErrMsg(24147), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType28", base.GetErrMsg(24148), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType29", base.GetErrMsg(24150), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType30", base.GetErrMsg(24151), ESDataTypes.esStringType, false, null, false, -1);
            // The last three names come from resource strings, with fallback text used when the
            // key is not found.
            DBHelper.SetCol(ref Params, "refType31", ResourceExternal.LoadResString("24152", "重存任务条件"), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType32", ResourceExternal.LoadResString("24153", "定时数据初始化条件"), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType33", ResourceExternal.LoadResString("R24154", "附加字段"), ESDataTypes.esStringType, false, null, false, -1);
            // The recordset is returned without being read, so the caller consumes and closes it.
            IESRecordset rs = dba.ExecQuery(strSQL, Params);

            return rs;
        }

        internal IESRecordset getRefInfo2_(IDBAccessor dba)
        {
            string strSQL = "";
            // Lists reference rows whose object is a view (ObjType 1 and IsView = 1) together with
            // the view name, with 22 RefType branches bound by position.
            strSQL = @"select distinct RtName,ObjName,RefType,
case RefType when 1 then ?
                           when 2 then ?
                           when 3 then ?
                           when 4 then ?
                           when 5 then ?
                           when 6 then ?
                           when 7 then ?
                           when 8 then ?
                           when 9 then ?
                           when 10 then ?
                           when 11 then ?
                           when 12 then ?
                           when 13 then ?
                           when 14 then ?
                           when 15 then ?
                           when 16 then ?
                           when 17 then ?
                           when 18 then ?
                           when 19 then ?
                           when 20 then ?
                           when 21 then ?
                           when 22 then ?
           end as RefTypeName ,ES_User.UserName,ES_v_DataTable.DtName 
 from ES_v_DataRef 
 left join ES_User on ES_v_DataRef.CreUId = ES_User.UserId 
 left join ES_v_DataTable on ES_v_DataRef.objId = ES_v_DataTable.DtId 
 where objType=1 and ES_v_DataTable.IsView = 1  order by ES_v_DataTable.DtName ";

            cESParams Params = new cESParams();
            // Only codes 1 to 22 are bound here, matching the 22 placeholders in this query.
            for (int i = 1; i <= 16; i++)
            {
                DBHelper.SetCol(ref Params, "refType" + i.ToString(), base.GetErrMsg(24117 + i), ESDataTypes.esStringType, false, null, false, -1);
            }
            DBHelper.SetCol(ref Params, "refType17", base.GetErrMsg(24137), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType18", base.GetErrMsg(24138), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType19", base.GetErrMsg(24139), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType20", base.GetErrMsg(24140), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType21", base.GetErrMsg(24141), ESDataTypes.esStringType, false, null, false, -1);
            DBHelper.SetCol(ref Params, "refType22", base.GetErrMsg(24142), ESDataTypes.esStringType, false, null, false, -1);            
            IESRecordset rs = dba.ExecQuery(strSQL, Params);

            return rs;
        }

        internal IESRecordset getRefInfo2_ViewNotRef(IDBAccessor dba)
        {
            string strSQL = "";
            // Returns the views from ES_v_View that have no DT reference row, ordered by DtId.
            strSQL = @"select DtId,DtName,ClassFullName,UpdTime from ES_v_View v where not exists ({0}) order by v.DtId";

            // Correlated on v.dtid, so the subquery yields a row only when that particular view is
            // referenced.
            string sqlSub = @"select distinct DtId from ES_v_DataRef 
 left join ES_v_DataTable on ES_v_DataRef.objId = ES_v_DataTable.DtId 
 where objType=1 and ES_v_DataTable.IsView = 1  and v.dtid = ES_v_DataTable.DtId ";

            strSQL = string.Format(strSQL, sqlSub);

            // The query has no ? markers, so an empty parameter set is passed.
            cESParams Params = new cESParams();

            IESRecordset rs = dba.ExecQuery(strSQL,Params);

            return rs;
        } 
    }

    /// <summary>
    /// new case 时进行base_isqls 初始化的时候需要的项目类型
    /// </summary>
    internal class CESType_FldInitOnNewCase
    {
        /// <summary>
        /// Plain field holder with no behaviour; stdName defaults to empty and baseType to
        /// esBaseTypeString.
        /// </summary>
        public int rttId;
        public int rtfId;
        public CESEnum_StdType stdType;
        public int builtInId;
        public string stdName = "";
        public CESEnum_BaseType baseType = CESEnum_BaseType.esBaseTypeString;

        public int stdValRefresh;

        public int headMark;

        public int style;
        public int l;
        public int d;
    }
}
