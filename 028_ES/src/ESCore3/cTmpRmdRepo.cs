/*
 * Maps rows of the ES_TmpRmd table, read through the ES_v_TmpRmd view, to cTmpRmd reminder objects
 * and back. It also turns a reminder into a query whose matching rows cause mail, SMS and IM
 * notices to be queued for the users linked to its RtId. Reads go through ClearValuesAndFilter, a
 * filter on MainTable, a base load and GetObj_, while writes go through SetObj_ inside a
 * transaction opened by BeginTrans and closed by EndTrans. Public methods catch exceptions, record
 * them with SetErr and return null or false, so callers check ErrInfo rather than catching.
 * QrySchedule ties the rest together: it loads a reminder by task, builds its SQL with GetRunSpec
 * or GetSpec, runs it and queues notices, and ESAgentSet keeps a list of agent users as an XML
 * element.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ESCore3
{
        /// <summary>
        /// Repository for reminder records; each public method begins with ClearValuesAndFilter, so
        /// values and filters from an earlier call are not carried into the next one.
        /// </summary>
        public class cTmpRmdRepo : ESQryRepo
        {
            internal System.Xml.XmlDocument xmlFilter = new System.Xml.XmlDocument();
            
      /// <summary>
      /// Repository for the automatic task that a reminder's TaskId points to; Connect joins it to
      /// this repository's transaction so Delete can remove the task and the reminder in one
      /// transaction.
      /// </summary>
      ESAutoTaskRepo _tmpAutoRepo = new ESAutoTaskRepo();
        /// <summary>
        /// Init_ runs here so the field layout is in place before Connect or any query.
        /// </summary>
        public cTmpRmdRepo()
        {
            Init_();
        }

        /// <summary>
        /// Connects through base.Connect(st) and then joins _tmpAutoRepo to the transaction; Delete
        /// relies on that join, so call this first.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey="")
        {
            base.Connect(st);
            this._tmpAutoRepo.JoinTrans(this);
        }
        /// <summary>
        /// Declares the main table and its columns, all sharing one display-name value. Lengths
        /// given are 50 for RmdName and the user names, 20 for RtId, Cond and TriggerCond, and 500
        /// for Title; fields without a length take the defaults.
        /// </summary>
        protected override void Init_()
        {
            SetMainTable("ES_TmpRmd", "ES_v_TmpRmd", "", "", "", "");
       
            this.AddFldInMain("RmdId", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            this.AddFldInMain("RmdName", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, true);  //数据库新建的字段用默认名称
            this.AddFldInMain("RtId", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
       
    
            this.AddFldInMain("TaskId", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("TriggerType", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("RtfId", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("Cond", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            this.AddFldInMain("Expr", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("TriggerCond", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
            this.AddFldInMain("TriggerExpr", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("RmdTimeType", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("RmdTimeNum", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("RmdTimeUnit", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("RmdTimeVal", CLDBCommon.ESDataTypes.Date, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("Title", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500);

            this.AddFldInMain("Body", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("CreTime", CLDBCommon.ESDataTypes.Date, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("CreUId", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("CreUName", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            this.AddFldInMain("UpdTime", CLDBCommon.ESDataTypes.Date, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("UpdUId", CLDBCommon.ESDataTypes.Long, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
            this.AddFldInMain("UpdUName", CLDBCommon.ESDataTypes.varchar, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50);
            // Enable is declared with more arguments than the other fields; GetObj_ reads it as a
            // number in which any non-zero value means enabled.
            this.AddFldInMain("Enable", CLDBCommon.ESDataTypes.Long, "", "", 0, false, CESEnum_SysId.none, true);
        }
        /// <summary>
        /// No business-object mapping is done here; GetObj_ and SetObj_ copy the fields instead.
        /// </summary>
        protected override void GetBO_()
        {
        }
        protected override void SetBO_()
        {
        }

        /// <summary>
        /// Builds a cTmpRmd from row recIdx of MainTable, which must be below RecordNum. RmdId and
        /// RmdName are copied into their Old fields so SetObj_ and CheckUnique can compare later,
        /// and ExistsInDB is set true so Save sends the object to Modify rather than Add.
        /// </summary>
        private cTmpRmd GetObj_(int recIdx = 0)
        {
            cTmpRmd tmpRmd = new cTmpRmd();
            tmpRmd.RmdId = this.MainTable.GetFldValue<int>("RmdId", recIdx, false);
            tmpRmd.OldRmdId = tmpRmd.RmdId;
            tmpRmd.RmdName = this.MainTable.GetFldValue<string>("RmdName", recIdx, false);
            tmpRmd.OldRmdName = tmpRmd.RmdName;
            tmpRmd.RtId = this.MainTable.GetFldValue<string>("RtId", recIdx, false);
            tmpRmd.ExistsInDB = true;

            tmpRmd.TaskId = this.MainTable.GetFldValue<int>("TaskId", recIdx, false);
         
            tmpRmd.TriggerType = this.MainTable.GetFldValue<int>("TriggerType", recIdx, false);
            tmpRmd.RtfId = this.MainTable.GetFldValue<int>("RtfId", recIdx, false);
            tmpRmd.Cond = this.MainTable.GetFldValue<string>("Cond", recIdx, false);
            tmpRmd.Expr = this.MainTable.GetFldValue<string>("Expr", recIdx, false);

            tmpRmd.TriggerCond = this.MainTable.GetFldValue<string>("TriggerCond", recIdx, false);
            tmpRmd.TriggerExpr = this.MainTable.GetFldValue<string>("TriggerExpr", recIdx, false);
            tmpRmd.RmdTimeType = this.MainTable.GetFldValue<int>("RmdTimeType", recIdx, false);
            tmpRmd.RmdTimeNum = this.MainTable.GetFldValue<int>("RmdTimeNum", recIdx, false);
            tmpRmd.RmdTimeUnit = this.MainTable.GetFldValue<int>("RmdTimeUnit", recIdx, false);

            tmpRmd.RmdTimeVal = this.MainTable.GetFldValue<System.DateTime>("RmdTimeVal", recIdx, false);

            tmpRmd.Title = this.MainTable.GetFldValue<string>("Title", recIdx, false);
            tmpRmd.Body = this.MainTable.GetFldValue<string>("Body", recIdx, false);
            tmpRmd.CreTime = this.MainTable.GetFldValue<System.DateTime>("CreTime", recIdx, false);
            tmpRmd.CreUid = this.MainTable.GetFldValue<int>("CreUId", recIdx, false);
            tmpRmd.CreUName = this.MainTable.GetFldValue<string>("CreUName", recIdx, false);

            tmpRmd.UpdTime = this.MainTable.GetFldValue<System.DateTime>("UpdTime", recIdx, false);
            tmpRmd.UpdUid = this.MainTable.GetFldValue<int>("UpdUId", recIdx, false);
            tmpRmd.UpdUName = this.MainTable.GetFldValue<string>("UpdUName", recIdx, false);
            // Example: a stored 0 gives false, while 1 or any other non-zero value gives true.
            tmpRmd.Enable = this.MainTable.GetFldValue<int>("Enable", recIdx, false) != 0;
            return tmpRmd;
        }

        /// <summary>
        /// Writes the object's fields into row recIdx, 0 by default. RmdId and RmdName are passed
        /// together with their Old values, while the other fields take only the new value.
        /// </summary>
        private void SetObj_(cTmpRmd tmpRmd, int recIdx=0)
        {
            this.MainTable.SetFldValue("RmdId", tmpRmd.RmdId, tmpRmd.OldRmdId, recIdx);
            this.MainTable.SetFldValue("RmdName", tmpRmd.RmdName, tmpRmd.OldRmdName, recIdx);
            this.MainTable.SetFldValue("RtId", tmpRmd.RtId, recIdx);
     
            this.MainTable.SetFldValue("TaskId", tmpRmd.TaskId, recIdx);
            this.MainTable.SetFldValue("TriggerType", tmpRmd.TriggerType, recIdx);
            this.MainTable.SetFldValue("RtfId", tmpRmd.RtfId, recIdx);
            this.MainTable.SetFldValue("Cond", tmpRmd.Cond, recIdx);
            this.MainTable.SetFldValue("Expr", tmpRmd.Expr, recIdx);
            this.MainTable.SetFldValue("TriggerCond", tmpRmd.TriggerCond, recIdx);
            this.MainTable.SetFldValue("TriggerExpr", tmpRmd.TriggerExpr, recIdx);
            this.MainTable.SetFldValue("RmdTimeType", tmpRmd.RmdTimeType, recIdx);
            this.MainTable.SetFldValue("RmdTimeNum", tmpRmd.RmdTimeNum, recIdx);
            this.MainTable.SetFldValue("RmdTimeUnit", tmpRmd.RmdTimeUnit, recIdx);
            this.MainTable.SetFldValue("RmdTimeVal", tmpRmd.RmdTimeVal, recIdx);
            this.MainTable.SetFldValue("Title", tmpRmd.Title, recIdx);
            this.MainTable.SetFldValue("Body", tmpRmd.Body, recIdx);
            this.MainTable.SetFldValue("CreTime", tmpRmd.CreTime, recIdx);
            this.MainTable.SetFldValue("CreUId", tmpRmd.CreUid, recIdx);
            this.MainTable.SetFldValue("CreUName", tmpRmd.CreUName, recIdx);
            this.MainTable.SetFldValue("UpdTime", tmpRmd.UpdTime, recIdx);
            this.MainTable.SetFldValue("UpdUId", tmpRmd.UpdUid, recIdx);
            this.MainTable.SetFldValue("UpdUName", tmpRmd.UpdUName, recIdx);
    
        }

        /// <summary>
        /// Returns every reminder, or only those whose RtId equals rtId when it is non-empty; a
        /// null or empty rtId leaves the filter off. On a failed load the error is recorded and
        /// null is returned, so an empty list means only that no rows matched.
        /// </summary>
        public List<cTmpRmd> GetAll(string rtId = "")
        {
            try
            {
                this.ClearValuesAndFilter();
                if (!string.IsNullOrEmpty(rtId))
                {
                    this.MainTable.SetFilter("RtId", rtId, "=", null);
                }
                var result = this.GetList(true,false,"",false,"","",false,false);
                if (!result)
                {
                    this.ThrowError(this.ErrInfo);
                }
              
                List<cTmpRmd> list = new List<cTmpRmd>();
                // One object per loaded row, in the order the base load returned them.
                for (int i = 0; i < this.MainTable.RecordNum; i++)
                {
                    list.Add(this.GetObj_(i));
                }
                return list;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in cTmpRmdRepo.GetAll:" + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            } 
        }

        /// <summary>
        /// Loads the reminder with the given RmdId and maps row 0. A failed load is thrown, caught
        /// and turned into a null result, with the error text prefixed by the method name.
        /// </summary>
        public cTmpRmd GetOne(int rmdId)
        {
            try
            {
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("RmdId", rmdId, "=", null, false);
                var result = this.GetOne(false, "", "", true, false);
                if (!result)
                {
                    this.ThrowError(this.ErrInfo);
                }
                return GetObj_();
            }
            catch (Exception ex)
            {
                this.SetErr("Error in cTmpRmdRepo.GetOne:" + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            } 
        }

        /// <summary>
        /// Inserts when ExistsInDB is false and updates otherwise, inside one transaction.
        /// useLocalTrans is filled in by BeginTrans and passed on to CommitTrans and EndTrans, and
        /// EndTrans in finally runs on success and failure alike. On insert the caller's object is
        /// changed by Add, which gives it its new RmdId.
        /// </summary>
        public bool Save(ref cTmpRmd tmpRmd)
        {
            bool useLocalTrans = false;
            try
            {
                // Clearing first keeps values and filters from an earlier call out of this save.
                this.ClearValuesAndFilter();
                this.BeginTrans(ref useLocalTrans);
                if (!tmpRmd.ExistsInDB)
                {
                    this.Add(tmpRmd);
                }
                else
                {
                    this.Modify(tmpRmd);
                }
                // The commit result is the return value, so a failed commit gives false without
                // reaching the catch block.
                return this.CommitTrans(ref useLocalTrans);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in cTmpRmdRepo.Save:" + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(useLocalTrans);
            }
        }

        /// <summary>
        /// Takes a new id from the reminder id sequence and assigns it before SetObj_, so the
        /// inserted row and the caller's object share that id. RefreshByDB_ runs only after the
        /// insert succeeds; a failed insert is thrown back to Save.
        /// </summary>
        private void Add(cTmpRmd tmpRmd)
        {
            var rmdId = DBHelper.GetSysId(this.m_oConnState, CESEnum_SysId.SysIdTmpRmdId);
            tmpRmd.RmdId = rmdId;
            this.SetObj_(tmpRmd);
            if (!this.Add(true, "", true))
            {
                this.ThrowError(this.ErrInfo);
            }

            tmpRmd.RefreshByDB_();
        }
        /// <summary>
        /// Copies the object into row 0 and updates it; a failed update is thrown, so Save's catch
        /// records it and returns false.
        /// </summary>
        private void Modify(cTmpRmd tmpRmd)
        {

            this.SetObj_(tmpRmd);
            if (!this.Update())
            {
                this.ThrowError(this.ErrInfo);
            }
        }

        /// <summary>
        /// Checks that no stored reminder already uses the name. The query runs only when RmdName
        /// differs from OldRmdName, so an unchanged name, such as that of a record just loaded,
        /// passes without touching the database. Example: renaming from "A" to "B" while a row
        /// named "B" exists gives RecordNum 1, which throws "RmdName exist" and returns false with
        /// that text in the error.
        /// </summary>
        public bool CheckUnique(cTmpRmd tmpRmd)
        {
            try
            {
                if (tmpRmd.RmdName != tmpRmd.OldRmdName)
                {
                    this.ClearValuesAndFilter();
                    this.MainTable.SetFilter("RmdName", tmpRmd.RmdName, "=", null, false);
                    // This calls MainTable.GetOne directly, so its error is read from
                    // MainTable.ErrInfo rather than from this repository's ErrInfo.
                    var result = this.MainTable.GetOne("", false);
                    if (!result)
                    {
                        this.ThrowError(this.MainTable.ErrInfo);
                    }
                    if (this.MainTable.RecordNum != 0)
                    {
                        this.ThrowError("RmdName exist");
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in cTmpRmdRepo.CheckUnique:" + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
        }
        /// <summary>
        /// Deletes a reminder and, when it has one, its automatic task, in one transaction. The
        /// reminder is read first through GetOne to learn its TaskId; that call clears and sets the
        /// RmdId filter again, and the base Delete then runs under that filter. Any failure lands
        /// in the catch, which records the error and returns false, and EndTrans runs in finally.
        /// </summary>
        public bool Delete(int rmdId)
        {
            bool useLocalTrans = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref useLocalTrans);

                this.MainTable.SetFilter("RmdId", rmdId, "=", null, false);
                var qry = this.GetOne(rmdId);
                // A TaskId of 0 means no task is linked, so only the reminder row is deleted.
                if (qry.TaskId != 0)
                {
                    // _tmpAutoRepo was joined to this transaction in Connect, so this delete
                    // belongs to the same transaction as the reminder delete.
                    if (!this._tmpAutoRepo.Delete(qry.TaskId))
                    {
                        this.ThrowError(this._tmpAutoRepo.ErrInfo);
                    }
                }
                var result = this.Delete(true, false, true);
                if (!result)
                {
                    this.ThrowError(this.ErrInfo);
                }

                result = this.CommitTrans(ref useLocalTrans);
                if (!result)
                {
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in cTmpRmdRepo.Delete:" + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(useLocalTrans);
            }
        }
        #region trigger and qry

        /// <summary>
        /// Builds SQL for a simple rule query over the tables named in dtNames, filtered by filter.
        /// Only tables[0] supplies the RtId and the output columns, so tables must hold at least
        /// one entry. Each field of that table becomes a column named by its alias, or by its name
        /// when the alias is empty, taken from DtName.Name. Example: a field Amount in table Orders
        /// with no alias yields a column Amount read from Orders.Amount.
        /// </summary>
        public string GetSpec(string dtNames, ESRtTables tables, string filter)
        {
            cRuleQry qry = new cRuleQry();
            qry.RuleType = Enum_RuleType.eRuleQrySimple;
            qry.Dts = dtNames;

            qry.RtId = tables[0].RtId;
            qry.FilterCond = filter;

            qry.UseIsNull = true;

            // Cleared first so the column list holds only the fields added below.
            qry.FillManner.Clear();

            foreach (var fld in tables[0].Fields)
            {
                qry.FillManner.Add(fld.Id, string.IsNullOrEmpty(fld.Alias) ? fld.Name : fld.Alias, fld.DtName + "." + fld.Name, Enum_RuleFillOp.esFillOpSetVal, fld.OrdType, 1);
            }


            // GetSpec_ builds its text for the same database type as this connection.
            qry.DBMSType2 = this.DBMSType2;
            var sql = qry.GetSpec_(this.st);
            return sql;
        }

        /// <summary>
        /// Finds the reminder linked to an automatic task. A failed or empty lookup returns null
        /// without throwing or calling SetErr here, unlike GetOne. When TaskId is set, the schedule
        /// is read through a separate ESAutoTaskRepo; a null schedule throws that repository's
        /// error, and a schedule absent from the database resets TaskId and OldTaskId to 0 on the
        /// returned object while the schedule is still attached.
        /// </summary>
        public cTmpRmd GetOneByTaskId(int taskId)
        {
            try
            {
                cTmpRmd qry = new cTmpRmd();
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("TaskId", taskId, "=", null, false);
                var find = this.GetOne(false, "", "", false, false);
                if (!find)
                {
                    return null;
                }


                qry = this.GetObj_(0);
                if (qry.TaskId != 0)
                {
                    ESAutoTaskRepo autoTask = new ESAutoTaskRepo();
                    // This repository is connected with st but not joined to this one's
                    // transaction.
                    autoTask.Connect(st);
                    ESSchedule sche = autoTask.GetSche(qry.TaskId);
                    if (sche == null)
                    {
                        this.ThrowError(autoTask.ErrInfo);
                    }
                    if (!sche.ExistsInDB)
                    {
                        qry.TaskId = 0;
                        qry.OldTaskId = 0;
                    }
                    qry.Schedule = sche;
                }
                return qry;
            }
            catch (Exception ex)
            {
                this.SetErr("Error in cTmpRmdRepo.GetOneByTaskId: " + ex.Message, CESEnum_ErrType.Customed, "");
                return null;
            }
        }

        /// <summary>
        /// Builds the run-time SQL for a date-triggered reminder by changing qry.Cond in place. A
        /// non-empty Cond is wrapped in brackets, prefixed with one resource string and followed by
        /// the joining word held in 'and'; then a date test on the field whose FldId equals RtfId
        /// is appended. When no field matches RtfId, Cond is still wrapped but the Spec already on
        /// qry is returned.
        /// </summary>
        public string GetRunSpec(cTmpRmd qry)
        {
            string and = " " + ResourceExternal.LoadResString(6306) + " ";
            if (!string.IsNullOrEmpty(qry.Cond))
            {
                qry.Cond = ResourceExternal.LoadResString(6308) + "(" + qry.Cond + ")" + and;
            }
            // qry.Flds must be loaded first; QrySchedule calls GetFlds before this.
            var f = qry.Flds.FirstOrDefault(r => r.FldId == qry.RtfId);
            if (f != null)
            {
                var r = new ESRtTableRepo();
                r.Connect(this.m_oConnState);
                // Loads every table of the reminder's RtId, used both to name the field's table
                // and as the table list passed to GetSpec.
                var d = r.GetAll(new CESType_FilterRtTable()
                {
                    RtId = qry.RtId,
                });
                // The field is named as table name dot field name, with the table found by DtId;
                // First throws if no loaded table has that DtId.
                var fldName = d.First(t => t.DtId == f.DtId).Name + "." + f.FldName;
                var func = ResourceExternal.LoadResString(6412);
                var hour = ResourceExternal.LoadResString(6585);
                var min = ResourceExternal.LoadResString(6588);
                // Type 0 matches rows whose field falls on today's date, wrapping the field in the
                // function held in func with the 'YYYY-MM-DD' pattern and comparing it with today
                // as yyyy-MM-dd text.
                if (qry.RmdTimeType == 0)
                {
                    qry.Cond = qry.Cond + func + "(" + fldName + ",'YYYY-MM-DD')= '" + DateTime.Now.ToString("yyyy-MM-dd") + "'";
                }
                else
                {
                    // A type of 1 offsets by RmdTimeNum units; any other non-zero type offsets by
                    // the negated RmdTimeNum. For example, type 1 with num 3 gives now plus 3
                    // units, and type 2 with num 3 gives now minus 3 units.
                    var day =qry.RmdTimeType==1?qry.RmdTimeNum:(qry.RmdTimeNum*-1);
                    // Unit 3 adds hours, unit 2 adds minutes and any other unit adds days.
                    // Example: type 2, num 3, unit 1 gives day -3 and a date three days before
                    // today.
                    var at = qry.RmdTimeUnit == 3 ? DateTime.Now.AddHours(day) : (qry.RmdTimeUnit == 2 ? DateTime.Now.AddMinutes(day) : DateTime.Now.AddDays(day));
                    qry.Cond = qry.Cond + func + "(" + fldName + ",'YYYY-MM-DD')= '" + at.ToString("yyyy-MM-dd") + "'";
                    if (qry.RmdTimeUnit == 3)
                    {
                        // The hour check uses the same offset time as the date. With day 3 at
                        // 10:40 the field's hour must equal 13. Unit 2 does the same with minutes.
                        // Any other unit offsets in days and compares the date alone.
                        qry.Cond = qry.Cond + and + hour + "(" + fldName + ")= " + at.Hour;
                    }
                    else if (qry.RmdTimeUnit == 2)
                    {
                        qry.Cond = qry.Cond + and + min + "(" + fldName + ")= " + at.Minute;
                    }
                }

                    // Spec is rebuilt only when a field matched RtfId.
                    qry.Spec = GetSpec(string.Join(",", d.Select(b => b.Name)), d, qry.Cond);
            }
            return qry.Spec;
        }
        /// <summary>
        /// Runs the reminder for task taskId: it loads the reminder, builds its SQL, runs it with
        /// GetData and, when rows come back, queues notices for the users linked to the reminder's
        /// RtId. It returns false with qry null when no reminder is found, false when GetData
        /// leaves an error, and true otherwise, even if nothing was queued. hasAutoRmd becomes 1
        /// only when an IM notice is queued.
        /// </summary>
        public bool QrySchedule(int taskId, ref int hasAutoRmd, ref cTmpRmd qry)
        {
            try
            {
                this.ClearErr();
                hasAutoRmd = 0;
                qry = null;

                var cTmpRmd = GetOneByTaskId(taskId);
                if (cTmpRmd == null)
                {
                    return false;
                }
                else
                {
                    qry = cTmpRmd;
                    cTmpRmd.GetFlds(this.m_oConnState);

                    // TriggerType 0 uses the time-based condition from GetRunSpec, type 1 uses
                    // TriggerCond as the filter, and any other type keeps the Spec already on the
                    // object.
                    if (qry.TriggerType == 0)
                    {
                        cTmpRmd.Spec = this.GetRunSpec(qry);
                    }
                    else if (qry.TriggerType == 1)
                    {
                        var r = new ESRtTableRepo();
                        r.Connect(this.m_oConnState);
                        var d = r.GetAll(new CESType_FilterRtTable()
                        {
                            RtId = qry.RtId,
                        });
                        cTmpRmd.Spec = GetSpec(string.Join(",", d.Select(b => b.Name)), d, qry.TriggerCond);
                    }

                        // The queues are connected to the ESSystem database and all join mailq's
                        // dba, so the pushes below belong to the one transaction committed at the
                        // end.
                        var mailq = new ESMailQ();
                        mailq.Connect(m_oConnState);
                        var st2 = m_oConnState;
                        st2.db = "ESSystem";
                        mailq.Connect(st2);
                        var dba = mailq.dba;
                        mailq.JoinTrans(dba);
                        var smsQ = new ESSmsQ();
                        smsQ.Connect(st2);
                        smsQ.JoinTrans(dba);
                        var imQ = new ESImQ();
                        imQ.Connect(st2);
                        imQ.JoinTrans(dba);

                        string SpecErr = "";
                        int MaxExpr = 0;
                        // GetData runs the spec, and the rowCount of its result decides whether
                        // any notice is built.
                        var spec = GetData(cTmpRmd, ref MaxExpr, ref SpecErr);
                        if (this.m_err.HasError())
                        {
                            return false;
                        }
                        DateTime dt = DateTime.Now;


                        // With no rows the method still commits and returns true without queuing
                        // anything.
                        if (spec.rowCount > 0)
                        {
                            string SmSpec = "";
                            string EmailBody = "";
                            string EmailTitle = "";
                            string ImSpec2 = "";
                            // All three channels and AutoRmd are switched on, and Body and Title
                            // seed the texts that CreateNotice turns into the final IM, mail and
                            // SMS texts.
                            qry.RmdByIm = true;
                            qry.RmdBySm = true;
                            qry.RmdByMail = true;
                            qry.AutoRmd = true;
                            qry.ImSpec = qry.Body;
                            qry.EmailTitle = qry.Title;
                            qry.EmailBody = qry.Body;
                            qry.SmSpec = qry.Body;

                        CreateNotice(qry, spec, ref ImSpec2, ref EmailTitle, ref EmailBody, ref SmSpec);


                        var arr = new CLDBCommon.cESParams();
                        arr.SetText(0, "RtId", cTmpRmd.RtId);
                        // Picks users linked to RtId through ES_v_TmpAclUser with AccState below
                        // 2, together with their notice options; distinct keeps one row per user
                        // and option combination.
                        string sql = @"select distinct a.userId,a.userName,a.MobilePhone,a.Email,a.UserLogin,o.NoticeByMail,o.NoticeBySm,o.NoticeByIm  from ES_User a, ES_UserOption o, ES_v_TmpAclUser b where b.RtId = ? and a.userId=o.userId and a.userId = b.userId and a.AccState<2";

                        // spec now holds the user rows; the GetData result is not read again.
                        spec = m_oDba.ExecQuery(sql, arr);

                            while (!spec.eof)
                            {
                               var  Mobilephone = spec.get_fieldsText("MobilePhone");
                           var Email= spec.get_fieldsText("Email");
                            var userId = spec.get_fieldsInt("UserId");
                            var _userName = spec.get_fieldsText("UserName");
                            var NoticeByMail = spec.get_fieldsInt("NoticeByMail");
                            var NoticeBySm = spec.get_fieldsInt("NoticeBySm");
                            var NoticeByIm = spec.get_fieldsInt("NoticeByIm");

                            // Mail is queued only when the user opted in with 1 and has a
                            // non-empty address; SMS follows the same rule with the mobile number.
                            if (NoticeByMail == 1 && Email != "")
                                {
                                CESType_mail mail = new CESType_mail();
                                mail.AppId = m_oConnState.loginInfo.appId;
                                mail.Body = EmailBody;
                                mail.EmType=CESEnum_mailType.emQryRmd;
                                mail.MailTo = Email;
                                mail.Subject = EmailTitle;
                                mail.State=  CESEnum_mailState.mailWait;
                                    mail.CreTime = DateTime.Now;
                                    mailq.Push(mail, dba);
                                }
                                if (NoticeBySm == 1 && Mobilephone != "")
                                {
                                CESType_SmSend sm = new CESType_SmSend();
                                sm.AppId=m_oConnState.loginInfo.appId;
                                sm.MobilePhone = Mobilephone;
                                sm.UserId = userId;
                                sm.SmText = SmSpec;
                                sm.SmType = CESEnum_SmType.smQryRmd;
                                sm.State = CESEnum_SmState.smwait;
                                sm.RelaId = cTmpRmd.RmdId+"";
                                sm.Pri = 1;
                                sm.UserName = _userName;
                                sm.CreTime = DateTime.Now;
                                smsQ.Push(sm);
                                }

                                // IM needs only the opt-in flag, and its creation and send times
                                // share the dt captured before the loop.
                                if (NoticeByIm == 1)
                                {
                                CESType_Im im = new CESType_Im();

                                im.AppId=m_oConnState.loginInfo.appId;
                                im.ImBody = ImSpec2;

                                 im.TaskId = cTmpRmd.TaskId;
                                im.UserId = userId;
                                im.UserName = _userName;
                                im.UserLogin = spec.get_fieldsText("UserLogin");
                                im.CreTime = dt;
                                im.SendTime = dt;
                                im.SourceType=CESEnum_ImQSourceType.smartRmd;
                                im.Target=CESEnum_ImQTarget.client;
                                im.FromDisp = "system";
                                imQ.Push(im, true);


                                hasAutoRmd = 1;

                                }
                            spec.MoveNext();
                            }
                        }
                        // Commits the transaction that the mail, SMS and IM queues joined.
                        dba.CommitTrans();
                        return true;
                    }
            }
            catch (Exception e)
            {
                // Any exception resets hasAutoRmd and is recorded, and the method falls through to
                // return false.
                hasAutoRmd = 0;
                this.SetErr(e);
            }
            return false;
        }
    #endregion
    }


    /// <summary>
    /// Agent assignment with a time range, a state and a list of agent users kept as an XML element
    /// owned by m_oXmlDoc.
    /// </summary>
    public class ESAgentSet
    {
        private XmlDocument m_oXmlDoc = new XmlDocument();
        private XmlElement m_AgentUsers;
        public int Id;
        public int ClientID;
        internal int OldClientID;
        public int style;
        public DateTime BeginTime = DateTime.Now;
        public DateTime DueTime = DateTime.Now;
        public DateTime CreateTime;
        public DateTime RevokeTime;
        public int State;
        public ESAgentSet()
        {
            // Starts with an empty root that is created but not attached to the document, so
            // AgentUsers returns an empty AgentUsers element until something is set.
            m_AgentUsers = m_oXmlDoc.CreateElement("AgentUsers");

        }
        /// <summary>
        /// Records the current ClientID so a later change can be compared through OldClientID.
        /// </summary>
        internal void SaveOld()
        {
            this.OldClientID = this.ClientID;
        }

        /// <summary>
        /// Xml结构化对象
        /// </summary>
        public string AgentUsers
        {
            get
            {
                if (m_AgentUsers == null)
                {
                    return "";
                }
                else
                {
                    return m_AgentUsers.OuterXml;
                }
            }
            // Existing children are removed before the value is checked, so an empty or unparsable
            // value throws ESUserInputException 31701 and leaves the list empty. A valid value
            // replaces the root with the parsed document element, whatever its name.
            set
            {
                while (this.m_AgentUsers.HasChildNodes)
                {
                    this.m_AgentUsers.RemoveChild(this.m_AgentUsers.ChildNodes.Item(0));
                }

                if (string.IsNullOrEmpty(value))
                {
                    throw new ESUserInputException(31701);
                }

                try
                {
                    m_oXmlDoc.LoadXml(value);
                    this.m_AgentUsers = m_oXmlDoc.DocumentElement;
                }
                catch
                {
                    throw new ESUserInputException(31701);


                }

            }
        }

        /// <summary>
        /// Appends one AgentUser entry holding the user id, the level as AgentSphere and the
        /// template ids as TmpIDs, creating the root first if none exists. Entries are not checked
        /// for duplicates, so adding the same user twice gives two entries.
        /// </summary>
        internal void addRange(int agenUserId, int agentRightLevel, string tempIds)
        {
            if (this.m_AgentUsers == null)
            {
                this.m_AgentUsers = m_oXmlDoc.CreateElement("AgentUsers");
            }
            var detail = m_oXmlDoc.CreateElement("AgentUser");
            detail.SetAttribute("AgentUserID", agenUserId.ToString());
            detail.SetAttribute("AgentSphere", agentRightLevel.ToString());
            detail.SetAttribute("TmpIDs", tempIds);
            this.m_AgentUsers.AppendChild(detail);
        }

        /// <summary>
        /// Counts every child node of the root, so after a set the count includes any text or
        /// comment nodes parsed from the value. Example: two addRange calls on a new object give 2.
        /// </summary>
        internal int ruleCount
        {
            get
            {
                if (this.m_AgentUsers == null)
                {
                    return 0;
                }

                return this.m_AgentUsers.ChildNodes.Count;
            }
        }
        internal XmlElement ruleArea
        {
            get
            {
                // This returns the live element, so changes made through it show up in AgentUsers
                // and ruleCount.
                return this.m_AgentUsers;
            }
        }
    }
}
