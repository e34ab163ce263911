/*
 * Maps a standard form control object onto the ES_FillStd table, read through the
 * ES_v_StdFormControl view, and onto three child tables, and runs load, add, update, delete and
 * query operations against them. Every write follows the same order: fill the object's relation
 * data, copy it into the table rows with SetFormControl2MainTable, open a transaction, save
 * through BOSet, record data references through the ESDataRef fields, commit, then log. Reads go
 * the other way: set a filter on the main table, call GetOne or GetList, and rebuild objects row
 * by row with GetFormControl_FromMainTable. DsType 0 selects the value-list path (ES_StdValSet);
 * any other value selects the field-based path (ES_StdFld and the rule agent).
 */
using System;
using System.Xml;

using CLDBCommon;

namespace ESCore
{
    #region ESStdFormControlRepo 类
    /// <summary>
    /// Repository built on BOSet whose table layout is fixed by Init_ in the constructor; one
    /// instance holds one working set of rows, so each public method clears values and filters
    /// before it fills them again.
    /// </summary>
    public class ESStdFormControlRepo : BOSet
    {
        /// <summary>
        /// Base of the private ErrCode numbers, so not_found is 86100 and del_error is 86109.
        /// </summary>
        private const int c_nErrBaseId = 86100;

        /// <summary>
        /// Reference recorder called with the relation lists of a control; it must share the
        /// repository's accessor so its writes fall inside the same transaction as the table
        /// writes.
        /// </summary>
        private ESDataRef m_refDataRef = new ESDataRef();
        /// <summary>
        /// Second reference recorder, called with only the reference type and id by Update and
        /// RefreshSpec; it is joined to the same accessor as m_refDataRef.
        /// </summary>
        private ESDataRef m_refDataField = new ESDataRef();

        #region 构造函数
        public ESStdFormControlRepo()
        {
            this.Init_();
        }
        #endregion //构造函数

        /// <summary>
        /// After the base connection is made, both reference recorders join m_oDba, so that later
        /// BeginTrans and CommitTrans calls cover their writes too.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            base.Connect(st, otherDB, ""); //本系统模块都不用localDB                 
            this.m_refDataRef.JoinTrans(this.m_oDba);
            this.m_refDataField.JoinTrans(this.m_oDba);

        }

        /// <summary>
        /// Joins an external accessor's transaction and passes it on to both reference recorders;
        /// without the two extra calls the reference rows would be written outside the caller's
        /// transaction.
        /// </summary>
        public void JoinTrans(IDBAccessor dba)
        {
            base.JoinTrans(dba);
            this.m_refDataRef.JoinTrans(dba);
            this.m_refDataField.JoinTrans(dba);
        }

        /// <summary>
        /// Same as the accessor overload, but joins an existing BaseDBOperator's transaction.
        /// </summary>
        public void JoinTrans(BaseDBOperator x)
        {
            base.JoinTrans(x);
            this.m_refDataRef.JoinTrans(x);
            this.m_refDataField.JoinTrans(x);
        }

        #region override Init_
        /// <summary>
        /// Declares the schema once: the main table with its fields, the alternate key, three child
        /// tables with their cascade foreign keys, and one foreign key with no child table. Field
        /// order and names here must match the column names that the row mappers read and write.
        /// </summary>
        protected override void Init_()
        {
            this.SetMainTable("ES_FillStd", "ES_v_StdFormControl");
          
            // StdId is the key column; the trailing true marks it the same way as the StdId fields
            // of every child table.
            this.AddFldInMain("StdId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            
            this.AddFldInMain("StdName", ESDataTypes.NVarchar, GetDisplayName(Enum_DispName.ES_FillStd_StdName), "", 100);
            this.AddFldInMain("StdType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("DsType", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            this.AddFldInMain("DtId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("Filter", ESDataTypes.NVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 1500);
            this.AddFldInMain("Expr", ESDataTypes.NVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0);


            this.AddFldInMain("CreUId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("CreUName", ESDataTypes.NVarchar, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50);
            this.AddFldInMain("CreTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));

            this.AddFldInMain("UpdUId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("UpdUName", ESDataTypes.NVarchar, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50);
            this.AddFldInMain("UpdTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime));
            
            this.AddFldInMain("OtherCanUpd", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("UseIsNull", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("ClassId", ESDataTypes.Int, GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            // Fields from here on are read-only and come only from the view; ControlType, MaxOfRow
            // and SplitChar are saved through the ES_StdFormControl child table instead.
            this.AddFldInMain("Path", ESDataTypes.NVarchar, isReadonly: true);

            this.AddFldInMain("ClassFullName", ESDataTypes.NVarchar, isReadonly: true);
            this.AddFldInMain("DtName", ESDataTypes.NVarchar, isReadonly: true);
            
            this.AddFldInMain("VFldId", ESDataTypes.Int, isReadonly: true);
            this.AddFldInMain("VFldName", ESDataTypes.NVarchar, isReadonly: true);
            this.AddFldInMain("OrdFldId", ESDataTypes.Int, isReadonly: true);
            this.AddFldInMain("OrdFldName", ESDataTypes.NVarchar, isReadonly: true);
            this.AddFldInMain("OrdType", ESDataTypes.Int, isReadonly: true);
            this.AddFldInMain("ControlType", ESDataTypes.Int, isReadonly: true);
            this.AddFldInMain("MaxOfRow", ESDataTypes.Int, isReadonly: true);
            this.AddFldInMain("SplitChar", ESDataTypes.NVarchar, isReadonly: true);
            
            // Alternate key used by CheckUnique: a name must be unique within one StdType, and
            // SetFormControl2MainTable always writes StdType 12.
            this.MainTable.AddAk("StdName,StdType");

            // One-to-one child holding the display settings of the control, linked to the main row
            // by StdId with cascade delete.
            this.AddSubTable("ES_StdFormControl", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2One);
            this.AddFldInSub("ES_StdFormControl", "StdId", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInSub("ES_StdFormControl", "ControlType", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_StdFormControl", "MaxOfRow", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_StdFormControl", "SplitChar", ESDataTypes.NVarchar, "");

            this.AddFldInSub("ES_StdFormControl", "UpdTime", ESDataTypes.DateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFk("ES_StdFormControl", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

            // One-to-many child holding the fixed value list; "VNo" is passed as the last
            // argument, and SetFormControl2MainTable numbers those rows 0, 1, 2 and so on.
            this.AddSubTable("ES_StdValSet", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many, "", "VNo");
            this.AddFldInSub("ES_StdValSet", "StdId", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInSub("ES_StdValSet", "VNo", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInSub("ES_StdValSet", "Value", ESDataTypes.NVarchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);
            this.AddFldInSub("ES_StdValSet", "UpdTime", ESDataTypes.DateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFk("ES_StdValSet", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

            // One-to-many child holding the field rows used when DsType is not 0: one value-field
            // row and an optional order-field row.
            this.AddSubTable("ES_StdFld", "", "", "", true, Enum_SaveAction.add_upd, Enum_RelaType.One2Many);
            this.AddFldInSub("ES_StdFld", "FldId", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInSub("ES_StdFld", "StdId", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInSub("ES_StdFld", "Op", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInSub("ES_StdFld", "OrdType", ESDataTypes.Int, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInSub("ES_StdFld", "UpdTime", ESDataTypes.DateTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFk("ES_StdFld", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);
        
            // Foreign key to ES_RTF_STD with cascade delete, declared without a child table, so
            // those rows are neither loaded nor saved here.
            this.AddFk("ES_RTF_STD", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);
        }
        #endregion

        /// <summary>
        /// Builds a control from row nRow of the main table. Id_0 and Name_0 receive copies of the
        /// loaded values, and ExistsInDB is set to true, so a later save sees the record as
        /// existing and unchanged in its key. Integer flags become true for any nonzero value.
        /// </summary>
        private ESStdFormControl GetFormControl_FromMainTable(int nRow = 0)
        {
            ESStdFormControl fc = new ESStdFormControl();
            fc.ExistsInDB = true;
            fc.Id = this.MainTable.GetFldValue<int>("StdId", nRow);
            fc.Id_0 = fc.Id;
            fc.Name = this.MainTable.GetFldValue<string>("StdName", nRow);
            fc.Name_0 = fc.Name;

            fc.Ds.DsType = this.MainTable.GetFldValue<int>("DsType", nRow);
            fc.Ds.DtId = this.MainTable.GetFldValue<int>("DtId", nRow);
            fc.Ds.DtName = this.MainTable.GetFldValue<string>("DtName", nRow);
            fc.Ds.DtFilter = this.MainTable.GetFldValue<string>("Filter", nRow);
            fc.Ds.UseIsNull = this.MainTable.GetFldValue<int>("UseIsNull", nRow) == 0 ? false : true;
            fc.ExpSpec = this.MainTable.GetFldValue<string>("Expr", nRow);

            fc.CreUid = this.MainTable.GetFldValue<int>("CreUId", nRow);
            fc.CreUName = this.MainTable.GetFldValue<string>("CreUName", nRow);
            fc.CreTime = this.MainTable.GetFldValue<DateTime>("CreTime", nRow);

            fc.UpdUid = this.MainTable.GetFldValue<int>("UpdUId", nRow);
            fc.UpdUName = this.MainTable.GetFldValue<string>("UpdUName", nRow);
            fc.UpdTime = this.MainTable.GetFldValue<DateTime>("UpdTime", nRow);

            fc.OtherCanDesign = this.MainTable.GetFldValue<int>("OtherCanUpd", nRow) == 0 ? false : true;
            fc.ClassId = this.MainTable.GetFldValue<int>("ClassId", nRow);
            fc.ClassFullName = this.MainTable.GetFldValue<string>("ClassFullName", nRow);

            fc.VFldId = this.MainTable.GetFldValue<int>("VFldId", nRow);
            fc.VFldName = this.MainTable.GetFldValue<string>("VFldName", nRow);
            fc.OrderFldId = this.MainTable.GetFldValue<int>("OrdFldId", nRow);
            fc.OrderFldName = this.MainTable.GetFldValue<string>("OrdFldName", nRow);
            fc.OrderType = (CESEnum_OrdType)this.MainTable.GetFldValue<int>("OrdType", nRow);

            fc.ControlType = (CESEnum_StdFormControlType)this.MainTable.GetFldValue<int>("ControlType", nRow);
            fc.MaxOfRow = this.MainTable.GetFldValue<int>("MaxOfRow", nRow);
            fc.SplitChar = this.MainTable.GetFldValue<string>("SplitChar", nRow);
            // The value list is filled only for DsType 0. Rows are taken from every loaded
            // ES_StdValSet row whose StdId matches, in the order the subtable holds them; for
            // example, after GetAll with detail, rows of other controls are skipped here.
            if (fc.Ds.DsType == 0)
            {
                BOTable valSetTbl = this.SubTable("ES_StdValSet");
                fc.ValSet.Clear();
                for (int i = 0; i < valSetTbl.RecordNum; i++)
                {
                    if (valSetTbl.GetFldValue<int>("StdId", i) == fc.Id)
                    {
                        CESType_StdValItem item = new CESType_StdValItem();
                        item.Val = valSetTbl.GetFldValue<string>("Value", i);
                        fc.ValSet.Add(item);
                    }
                }
            }

            return fc;
        }

        /// <summary>
        /// Writes a control into row 0 of the main and child tables. ClearValues runs first so that
        /// rows left from an earlier load or save cannot be saved with this control.
        /// </summary>
        private void SetFormControl2MainTable(ESStdFormControl fc)
        {
            this.ClearValues();
            int row = 0; //从第1行记录开始 //
            // The overload with both the current and the original value carries Id_0 and Name_0,
            // so a record loaded from the database keeps its original key beside the new value.
            this.MainTable.SetFldValue("StdId", fc.Id, fc.Id_0, row, null); //新建//
            this.MainTable.SetFldValue("StdName", fc.Name, fc.Name_0, row, null); //新建//
            // StdType is always the fixed value 12 for this repository, written as both current
            // and original value, and it is part of the alternate key.
            this.MainTable.SetFldValue("StdType", 12, 12, row, null); //新建//
            this.MainTable.SetFldValue("DsType", fc.Ds.DsType, row); 
            this.MainTable.SetFldValue("DtId", fc.Ds.DtId, row); 
            this.MainTable.SetFldValue("Filter", fc.Ds.DtFilter, row);
            this.MainTable.SetFldValue("UseIsNull", fc.Ds.UseIsNull == true ? 1 : 0, row);
            this.MainTable.SetFldValue("Expr", fc.ExpSpec, row);

            this.MainTable.SetFldValue("CreUId", fc.CreUid, row);
            this.MainTable.SetFldValue("CreUName", fc.CreUName, row);
            this.MainTable.SetFldValue("CreTime", fc.CreTime, row);

            this.MainTable.SetFldValue("UpdUId", fc.UpdUid, row);
            this.MainTable.SetFldValue("UpdUName", fc.UpdUName, row);
            this.MainTable.SetFldValue("UpdTime", fc.UpdTime, row);

            this.MainTable.SetFldValue("OtherCanUpd", fc.OtherCanDesign == true ? 1 : 0, row);
            this.MainTable.SetFldValue("ClassId", fc.ClassId, row);

            #region //ES_StdFormControl//
            //ES_StdFormControl 可以先初始化好
            BOTable stdFormControlTbl = this.SubTable("ES_StdFormControl");
            stdFormControlTbl.SetFldValue("StdId", fc.Id, fc.Id_0, row); //在刷新SubTable之前，指定StdId，这样在AddFk后，新记录就可以Link了//
            stdFormControlTbl.SetFldValue("ControlType", (int)fc.ControlType, row);
            stdFormControlTbl.SetFldValue("MaxOfRow", fc.MaxOfRow, row);
            stdFormControlTbl.SetFldValue("SplitChar", fc.SplitChar, row);
            stdFormControlTbl.SetFldValue("UpdTime", fc.UpdTime, row);
            #endregion

            //根据类型分别处理 ES_StdValSet, ES_StdFld //
            if (fc.Ds.DsType == 0)
            {
                #region //取值自单值集合//
                BOTable valSetTbl = this.SubTable("ES_StdValSet");
                // One row per list item, with VNo set to the item's index; a list of three values
                // gives rows with VNo 0, 1 and 2. An empty list writes no rows.
                for (int i = 0; i < fc.ValSet.Count; i++)
                {
                    valSetTbl.SetFldValue("StdId", fc.Id, fc.Id_0, i); 
                    valSetTbl.SetFldValue("VNo", i, i);
                    valSetTbl.SetFldValue("Value", fc.ValSet[i].Val, i);
                
                }
                #endregion
            }
            else
            {
                #region //ES_StdFld//
                BOTable stdFldTbl = this.SubTable("ES_StdFld");
                // Row 0 always holds the value field with Op 11. Row 1, with Op 12 and the order
                // type, is added only when OrderType is nonzero, so the table gets one or two
                // rows.
                int r = 0;
                stdFldTbl.SetFldValue("StdId", fc.Id, fc.Id_0, r);
                stdFldTbl.SetFldValue("FldId", fc.VFldId, r);
                stdFldTbl.SetFldValue("Op", 11, r);

                if ((int)fc.OrderType != 0)
                {
                    r++;
                    stdFldTbl.SetFldValue("StdId", fc.Id, fc.Id_0, r);
                    stdFldTbl.SetFldValue("FldId", fc.OrderFldId, r);
                    stdFldTbl.SetFldValue("Op", 12, r);
                    stdFldTbl.SetFldValue("OrdType", (int)fc.OrderType, r);
                }
                #endregion
            }
            
        }

        #region GetOne
        /// <summary>
        /// Loads one control by id. A failed query returns null with the error left by GetOne; a
        /// query that succeeds but finds no row sets not_found and also returns null, so callers
        /// check ErrInfo to tell the two apart.
        /// </summary>
        public ESStdFormControl GetOne(int id)
        {
            this.ClearValuesAndFilter(); //为了程序安全性，这里要清空Filter//
            this.MainTable.SetFilter("StdId", id);
            bool bSuc = this.GetOne();
            if (!bSuc)
            {
                return null;
            }

            // Only the first row is mapped; the StdId filter should match at most one record.
            if (this.MainTable.RecordNum == 0)
            {
                this.SetErr((int)ErrCode.not_found);
                return null;
            }

            ESStdFormControl fc = this.GetFormControl_FromMainTable();
            return fc;
        }
        #endregion

        #region GetOne(string name)
        /// <summary>
        /// Same as the id overload but filters on StdName. Because the key is StdName with StdType,
        /// only the first matching row is returned if more than one exists.
        /// </summary>
        public ESStdFormControl GetOne(string name)
        {
            this.ClearValuesAndFilter(); //为了程序安全性，这里要清空Filter//
            this.MainTable.SetFilter("StdName", name);
            bool bSuc = this.GetOne();
            if (!bSuc)
            {
                return null;
            }

            if (this.MainTable.RecordNum == 0)
            {
                this.SetErr((int)ErrCode.not_found);
                return null;
            }

            ESStdFormControl fc = this.GetFormControl_FromMainTable();
            return fc;
        }
        #endregion

        #region Add
        /// <summary>
        /// Adds a new control and, through the ref parameter, returns it with its new Id and its
        /// state refreshed from the database. Any failure returns false with the error set, and
        /// finally ends the transaction on every exit path.
        /// </summary>
        public bool Add(ref ESStdFormControl x)
        {
            bool bInTrans = false;
            try
            {
                // Relation data is rebuilt only for DsType 1, before the rows are written, because
                // the SetDataRef call below reads x.Relation.
                if (x.Ds.DsType == 1)
                {
                    x.RuleRelation_(this.m_oConnState);
                }

                // The new id is taken before the transaction opens and assigned before the rows
                // are written, since every child row carries x.Id as its StdId.
                int nId = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdStdId);
                x.Id = nId;

                x.RefreshDesigner_(this.m_oConnState);
                this.SetFormControl2MainTable(x);
                this.BeginTrans(ref bInTrans);

                // BOSet.Add is called with explicit arguments; a false return leaves the error
                // from the base and lets finally end the open transaction.
                if (!this.Add(false, "",true))
                {
                    return false;
                }

                // Records the tables, fields and other items this control refers to, keyed by
                // reference type and id, inside the same transaction as the insert.
                if (!this.m_refDataRef.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString(),
                    x.Relation.RelaRtts, x.Relation.RelaRtfs, x.Relation.RelaDataTables, x.Relation.RelaDataFields, ""))
                {
                    this.SetErr(this.m_refDataRef.ErrInfo);
                    return false;
                }

                bool bSuc = this.CommitTrans(ref bInTrans);
                if (bSuc)
                {
                    // RefreshByDB_ runs only after a successful commit, so the object is not
                    // marked as saved when the transaction failed.
                    x.RefreshByDB_();
                }
                if (bSuc)
                {
                    #region 写入日志
                    // The log function and description codes are 86101 and 86102; the description
                    // is built by GetErrMsg with the control name.
                    int logfunc = (int)ErrCode.add_logFunc;
                    int logdesc = (int)ErrCode.add_logDesc;
                    this.LogAction(logfunc, this.GetErrMsg(logdesc, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                    #endregion
                }
                return bSuc;
            }
            catch (Exception ex)
            {
                // Exceptions are turned into add_error with the exception text and control name;
                // the caller gets false rather than the exception.
                this.SetErr((int)ErrCode.add_error, CESEnum_ErrType.Normal, ex.Message, x.Name);
                return false;
            }
            finally
            {
                this.EndTrans(bInTrans);
            }

        }
        #endregion

        #region Update
        /// <summary>
        /// Saves changes to an existing control in one transaction, following the same steps as Add
        /// without taking a new id, and also refreshes the field references through m_refDataField.
        /// </summary>
        public bool Update(ref ESStdFormControl x)
        {
            bool bInTrans = false;
            try
            {
                if (x.Ds.DsType == 1)
                {
                    x.RuleRelation_(this.m_oConnState);
                }
                 x.RefreshDesigner_(this.m_oConnState);

                //BOSet 建议不使用内嵌的事务时，使用这种方式写数据//
                this.SetFormControl2MainTable(x);
                // The transaction opens only after the rows have been filled, so the work inside
                // it is the database calls alone.
                this.BeginTrans(ref bInTrans);

                if (!this.Update())
                {
                    return false;
                }

                //修改引用日志，现在是删除已有的，再建新的//
                if (!this.m_refDataRef.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString(),
                    x.Relation.RelaRtts, x.Relation.RelaRtfs, x.Relation.RelaDataTables, x.Relation.RelaDataFields, ""))
                {
                    this.SetErr(this.m_refDataRef.ErrInfo);
                    return false;
                }

                // Second reference update, using the overload with only the reference type and id.
                if (!this.m_refDataField.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString()))
                {
                    this.SetErr(this.m_refDataField.ErrInfo);
                    return false;
                }

                bool bSuc = this.CommitTrans(ref bInTrans);
                if (bSuc)
                {
                    x.RefreshByDB_();
                }
                if (bSuc)
                {
                    #region 写入日志
                    int logfunc = (int)ErrCode.upd_logFunc;
                    int logdesc = (int)ErrCode.upd_logDesc;
                    this.LogAction(logfunc, this.GetErrMsg(logdesc, x.Name), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                    #endregion
                }
                return bSuc;
            }
            catch (Exception ex)
            {
                // Exceptions become upd_error with the control name; finally still ends the
                // transaction.
                this.SetErr((int)ErrCode.upd_error, CESEnum_ErrType.Normal, ex.Message, x.Name);
                return false;
            }
            finally
            {
                this.EndTrans(bInTrans);
            }
        }
        #endregion

        #region Delete
        /// <summary>
        /// Deletes a control by id together with its references. The StdId filter on the main table
        /// selects the record; child rows are linked by the cascade foreign keys declared in Init_.
        /// </summary>
        public bool Delete(int id, string name = "")
        {
            bool bInTrans = false;
            try
            {
                this.ClearFilter(); // 主从表都Clear//
                this.MainTable.SetFilter("StdId", id);

                this.BeginTrans(ref bInTrans);
                // BOSet.Delete is called with the arguments true, false, true; on false the base
                // error is kept and finally ends the transaction.
                if (!this.Delete(true,false,true))
                {
                    return false;
                }

                // Calling SetDataRef with empty lists for this id is how the references of the
                // deleted control are written in the same transaction.
                if (!this.m_refDataRef.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, id.ToString(), "", "", "", "", ""))
                {
                    this.SetErr(this.m_refDataRef.ErrInfo);
                    return false;
                }

                bool bSuc = this.CommitTrans(ref bInTrans);
                if (bSuc)
                {
                    #region 写入日志
                    int logfunc = (int)ErrCode.del_logFunc;
                    int logdesc = (int)ErrCode.del_logDesc; 
                    // The log description is built with an empty name.
                    this.LogAction(logfunc, this.GetErrMsg(logdesc, ""), CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation);
                    #endregion
                }

                return bSuc;
            }
            catch (Exception ex)
            {
                this.SetErr((int)ErrCode.del_error, CESEnum_ErrType.Normal, ex.Message);
                return false;
            }
            finally
            {
                this.EndTrans(bInTrans);
            }
        }
        #endregion

        //获取其中的数据//
        public IESRecordset Execute(ESStdFormControl x)
        {
            try
            {
                IESRecordset rs = null;
                if (x.Ds.DsType == 0)
                {
                    BOTable valSetTbl = this.SubTable("ES_StdValSet");
                    // The value-list subtable is cleared and filtered by the control's own id, so
                    // only its rows are returned, with the arguments "Value" and "VNo".
                    valSetTbl.ClearValuesAndFilter();
                    valSetTbl.SetFilter("StdId", x.Id);
                    rs = valSetTbl.GetRs(false, "Value", "VNo");
                    if (rs == null)
                    {
                        this.SetErr(valSetTbl.ErrInfo);
                        return null;
                    }
                }
                else
                {
                    // A new rule agent is connected with this repository's connection state and
                    // local db key, then applies ExpSpec.
                    cRuleAgent agent = new cRuleAgent();
                    agent.Connect(this.m_oConnState, "", this.m_sLocalDbKey);
                    rs = agent.ApplySimple(x.ExpSpec);
                    if (rs == null)
                    {
                        this.SetErr(agent.ErrInfo);
                        return null;
                    }

                    // The recordset from the rule agent is passed through
                    // DBHelper.DataDecryptSM4_rs before it is returned; the value-list path does
                    // not do this.
                    rs= DBHelper.DataDecryptSM4_rs(rs);

                }
                return rs;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESStdFormControl.Execute: " + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }

        }

        #region RefreshSpec
        /// <summary>
        /// Rebuilds the filter and expression of a field-based control and saves only those two
        /// columns. For DsType 0 it returns true at once and writes nothing. When dba is given, the
        /// work joins that accessor's transaction.
        /// </summary>
        public bool RefreshSpec(ref ESStdFormControl x, IDBAccessor dba =null, string replaceDtName= "", string replaceFldNames="")
        {
            if (x.Ds.DsType == 0)
            {
                return true;
            }

            bool bInTrans = false;
            try
            {
                if (dba != null)
                {
                    this.JoinTrans(dba);
                }

                // RuleRelation_ receives the replacement table name and field names, which can
                // change DtFilter and ExpSpec before they are written.
                x.RuleRelation_(this.m_oConnState, replaceDtName, replaceFldNames);

                //只更新条件和分析式//
                this.MainTable.ClearValues();
                // Only StdId, Filter and Expr are set in row 0, and Update2DB gets the column list
                // "Filter,Expr", so the other columns of the record are left as they are.
                this.MainTable.SetFldValue("StdId", x.Id, x.Id, 0);
                this.MainTable.SetFldValue("Filter", x.Ds.DtFilter, 0);
                this.MainTable.SetFldValue("Expr", x.ExpSpec, 0);
             
                this.BeginTrans(ref bInTrans);
                // ThrowError is used instead of returning false, so the message reaches the catch
                // block, which records it with a prefix and returns false.
                if (!this.MainTable.Update2DB(-1, "", "Filter,Expr"))
                {
                    this.ThrowError(this.MainTable.ErrInfo);
                }

                if (!this.m_refDataField.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, x.Id.ToString()))
                {
                    this.ThrowError(this.m_refDataField.ErrInfo);
                }

                return this.CommitTrans(ref bInTrans);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESStdFormControl.RefreshSpec: " +  ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(bInTrans);
            }
        }
        #endregion

        /// <summary>
        /// Checks the alternate key (StdName with StdType 12) for a control. It overwrites the
        /// repository's current rows with x, so this should not be called between filling rows and
        /// saving them.
        /// </summary>
        public bool CheckUnique(ESStdFormControl x, ref string msg)
        {
            this.SetFormControl2MainTable(x);
            bool bUque = this.MainTable.CheckUnique();
            if (!bUque)
            {
                // On a duplicate, the message comes from the main table's error description.
                msg = this.MainTable.ErrDescription;
            }
            return bUque;
        }
        
        #region GetAll
        /// <summary>
        /// Lists controls that match a dropdown filter, keyed by name in the result. withDetail
        /// controls whether child tables are loaded; without detail, ValSet stays empty because
        /// only main rows are read.
        /// </summary>
        public ESStdFormControls GetAll(CESType_FilterDropdown filter, bool withDetail = false)
        {
            try
            {
                ESStdFormControls controls = new ESStdFormControls();
                ESStdFormControl fc = null;

                this.ClearValuesAndFilter();
                if (filter.ClassId != 0)
                {
                    // Matches any Path that contains the class id between dots; ClassId 7 gives
                    // the pattern "%.7.%".
                    this.MainTable.SetFilter("Path", String.Format("%.{0}.%", filter.ClassId), "like"); //ClassId是整数，没有SQL注入问题//
                }

                if (filter.FromDbOnly)
                {
                    this.MainTable.SetFilter("DsType", 1);
                }

                // Ids is a comma-separated list such as "3,5,7": the first value opens an "in"
                // filter and the rest are added to it. A non-numeric item makes int.Parse throw,
                // which the catch turns into an error and a null result.
                if(!string.IsNullOrEmpty(filter.Ids))
                {
                    string[] items = filter.Ids.Split(',');
                    this.MainTable.SetFilter("StdId", int.Parse(items[0]), "in");
                    for (int i = 1; i < items.Length; i++)
                    {
                        this.MainTable.AddValue2Filter("StdId", int.Parse(items[i]));
                    }
                }

                // The first query takes only controls open to others (OtherCanUpd 1).
                this.MainTable.SetFilter("OtherCanUpd", 1);
                if (!this.GetList(true, selectMainOnly: !withDetail))
                {
                    return null;
                }
                
                // With a designer id, a second query takes that designer's own controls that are
                // not open to others, with true as the second GetList argument; the loop below
                // then maps every row the main table holds.
                if (filter.DesignerId != 0)
                {
                    this.MainTable.SetFilter("OtherCanUpd", 0);
                    this.MainTable.SetFilter("CreUId", filter.DesignerId);
                    if (!this.GetList(true, true, selectMainOnly: !withDetail))
                    {
                       return null;
                    }
                }


                for (int row = 0; row < this.MainTable.RecordNum; row++)
                {
                    fc = this.GetFormControl_FromMainTable(row);
                    // Controls are added by name; the result therefore depends on how
                    // ESStdFormControls treats a name already present.
                    controls.Add(fc.Name, fc);
                }

                return controls;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESStdFormControlRepo.GetAll: " + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }

        /// <summary>
        /// Loads the controls whose ids are in stdIds, passing the string to SetFilterIn, and adds
        /// each under its name together with its id. Child tables are loaded as well, so value
        /// lists are filled.
        /// </summary>
        public ESStdFormControls GetAll(string stdIds)
        {
            try
            {
                ESStdFormControls controls = new ESStdFormControls();
                ESStdFormControl fc = null;
                this.ClearValuesAndFilter();
                this.MainTable.SetFilterIn("StdId", stdIds);
                if (!this.GetList(true, false))
                {
                    return null;
                }

                for (int row = 0; row < this.MainTable.RecordNum; row++)
                {
                    fc = this.GetFormControl_FromMainTable(row);
                    controls.Add(fc.Name, fc, fc.Id);
                }
                return controls;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in ESStdFormControlRepo.GetAll: " + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }
        #endregion

        //不含控制型：getDropdownItems, getCheckboxItems//
        internal int DesignStdFormControl_FromXmlNode(XmlElement ele, string name)
        {
            ESStdFormControl fc = this.GetOne(name);
            if (fc != null)
            {
                return fc.Id;
            }

            fc = new ESStdFormControl();
                        
              // Missing attributes fall back to defaults: empty strings, 0 for numbers and flags,
              // and "," for SplitChar; flags are true only for the value 1.
              fc.Name =Pubfunc.getNodeAttr(ele, "Name", "");
            fc.OtherCanDesign = Pubfunc.getNodeAttr(ele, "otherCanDesign", 0) == 1;
            fc.Ds.DtName = Pubfunc.getNodeAttr(ele, "DTName", "");
            fc.Ds.DsType = Pubfunc.getNodeAttr(ele, "dsType", 0);
            fc.Ds.DtFilter = Pubfunc.getNodeAttr(ele, "dtFilter", "");
            fc.Ds.UseIsNull = Pubfunc.getNodeAttr(ele, "useIsNull", 0) == 1;

            fc.ControlType = (CESEnum_StdFormControlType)Pubfunc.getNodeAttr(ele, "ControlType", 0);
            fc.MaxOfRow = Pubfunc.getNodeAttr(ele, "MaxOfRow", 0);
            fc.SplitChar = Pubfunc.getNodeAttr(ele, "SplitChar", ",");
            // The StdVals child element is optional; when it is absent a DsType 0 control is
            // created with an empty value list.
            if (fc.Ds.DsType == 0)
            {
                XmlElement valSetElement = (XmlElement)ele.SelectSingleNode("StdVals");
                if (valSetElement != null)
                {
                    fc.ValSet.fromXml(valSetElement);
                }
            }
            else
            {
                // For field-based controls, the table is looked up by DTName on the same accessor,
                // and its id is stored as DtId.
                ESDBTableRepo tableRepo = new ESDBTableRepo();
                tableRepo.Connect(this.m_oDba);
                ESDBTable tbl = tableRepo.GetOne(fc.Ds.DtName, true, false, false);
                if (tbl == null)
                {
                    this.ThrowError(tableRepo.ErrInfo);
                }
                fc.Ds.DtId = tbl.Id;

                string vfldName = "";
                ESDBField fld = null;
                // The value field must exist in that table; otherwise an error naming the field
                // and table is raised, and no control is added.
                vfldName = Pubfunc.getNodeAttr(ele, "vfldName", "");
                fld = tbl.Fields.Item(vfldName);
                if (fld == null)
                {
                    this.ThrowError(String.Format("There is not a field named '{0}' in table '{1}'", vfldName, fc.Ds.DtName));
                }
                fc.VFldId = fld.Id;
                fc.VFldName = fld.Name;
            }

            //Std Class 处理//
            fc.ClassFullName = Pubfunc.getNodeAttr(ele, "classFullName", "");
            // A class is looked up only when classFullName is given; otherwise ClassId keeps its
            // default.
            if (!String.IsNullOrEmpty(fc.ClassFullName))
            {
                ESStdClassRepo classRepo = new ESStdClassRepo();
                classRepo.Connect(this.m_oConnState, "", "");
                fc.ClassId = classRepo.GetIdByFullName(fc.ClassFullName, CESEnum_StdType.stdFormControl);
            }

            // Adding through Add gives the control a new id, runs its own transaction and logs the
            // action; the id it assigns is the one returned.
            if (!this.Add(ref fc))
            {
                this.ThrowError(this.ErrInfo);
            }


            return fc.Id;
        }

        /// <summary>
        /// Message and error numbers of this repository. The log function and description codes are
        /// passed to LogAction and GetErrMsg as message ids, not only as errors.
        /// </summary>
        private enum ErrCode : int
        {
            Undefined = -1,
            not_found = c_nErrBaseId + 0,
            add_logFunc = c_nErrBaseId + 1,
            add_logDesc = c_nErrBaseId + 2,
            upd_logFunc = c_nErrBaseId + 3,
            upd_logDesc = c_nErrBaseId + 4,
            del_logFunc = c_nErrBaseId + 5,
            del_logDesc = c_nErrBaseId + 6,
            add_error= c_nErrBaseId + 7,
            upd_error = c_nErrBaseId + 8,
            del_error = c_nErrBaseId + 9,
        }

    }
    #endregion //ESStdFormControlRepo
}
