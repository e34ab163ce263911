/*
 * Maps automatic-task rows in the ES_AutoTask main table, including their time-strategy columns,
 * to ESAutoTask and ESSchedule objects, and keeps a queue of planned runs in the ES_TaskSche
 * sub-table, which lives in the ESSystem database. Saving or enabling a task writes the main row
 * and then rebuilds the queue: pending (State 0) rows for the task and the current database are
 * deleted and one row is inserted with the schedule's next run time as PTime. Disabling, deleting
 * and RefreshSche remove pending queue rows inside the same transaction as their other changes.
 * The log queries build one SQL union of task schedules across ESSystem and each sub-application
 * database, sync schedules and system-log rows, then filter and page it. SaveLog exports that
 * union to a tab-separated file, and ClearSLog deletes every row that is no longer pending.
 */
using System;
using System.Collections.Generic;
using System.Text;
using CLDBCommon;
using System.IO;

namespace ESCore.BO.Admin
{
    /// <summary>
    /// 自动任务仓库
    /// 子表 ES_TaskSche 位于 ESSystem 库，记录调度时间 PTime。
    /// 
    /// </summary>
    public class ESAutoTaskRepo : BOSet
    {
        #region 构造函数

        /// <summary>
        /// Calls Init_ so that both tables' metadata is registered before any query or save touches
        /// MainTable or SubTable.
        /// </summary>
        public ESAutoTaskRepo()
            : base()
        { 
            this.Init_();
        }

        #region 属性

        #endregion

        #endregion

        #region 初始化BOMD
        /// <summary>
        /// Registers ES_AutoTask with TaskId as its key column, the task and schedule columns, a
        /// unique key over TaskName plus TaskType, and ES_TaskSche in ESSystem as a one-to-many
        /// child joined on TaskId. _GetBO0, _GetBOSche, _SetBO0 and the filters all address columns
        /// by these exact name strings, so renaming a field here means renaming it in every one of
        /// them.
        /// </summary>
        protected override void Init_()
        {
            //主表
            this.SetMainTable("ES_AutoTask", "", "", "", "TaskId");
            this.AddFldInMain("TaskId", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("TaskName", ESDataTypes.Text,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("TaskDesc", ESDataTypes.Text,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("TaskType", ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);
            this.AddFldInMain("CTime", ESDataTypes.DateTime,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);

            //=============================
            //时间策略
            this.AddFldInMain("SchType", ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//是否有时间计划
            this.AddFldInMain("Cycle", ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("CycleNum", ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("Wk", ESDataTypes.Text,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 7, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("Md", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("Tod", ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("StartTime", ESDataTypes.DateTime,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("EndTime", ESDataTypes.DateTime,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("IntervalUnit", ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("HInterval", ESDataTypes.Integer,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("SchDesc", ESDataTypes.Text,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式
            this.AddFldInMain("Months", ESDataTypes.Text,GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//固定式

            //启用及自定义方式
            this.AddFldInMain("Enable", ESDataTypes.Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//启用
            this.AddFldInMain("BaseTime", ESDataTypes.DateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//基准时间
            this.AddFldInMain("CustomUnit", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//自定义单位
            this.AddFldInMain("CustomInterval", ESDataTypes.Integer, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//自定义间隔
            this.AddFldInMain("Times", ESDataTypes.Integer, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", false, false, false);//次数


            //主表唯一性
            this.MainTable.AddAk("TaskName,TaskType");
            
            //子表
            this.AddSubTable("ES_TaskSche","", "","", false, BOSet.Enum_SaveAction.none, Enum_RelaType.One2Many, "ESSystem");
            // SchNo is the only sub-table field given true in that position. Its values are not
            // generated here: _InitQueue and NewSche draw them from the SysIdSchNo sequence before
            // inserting.
            this.AddFldInSub("ES_TaskSche", "SchNo", ESDataTypes.Integer, "", "", 0, true, CESEnum_SysId.none);
            this.AddFldInSub("ES_TaskSche", "TaskId", ESDataTypes.Integer, "", "", 0, false, CESEnum_SysId.none);
            this.AddFldInSub("ES_TaskSche", "PTime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none);
            this.AddFldInSub("ES_TaskSche", "ETime", ESDataTypes.DateTime, "", "", 0, false, CESEnum_SysId.none);
            // State is read in this class as 0 for pending, 1 for done and 2 for timed out. Queue
            // rebuilds delete only State 0 rows, and ClearSLog deletes every row whose state is
            // not 0.
            this.AddFldInSub("ES_TaskSche", "State", ESDataTypes.Integer, "", "", 0, false, CESEnum_SysId.none);
            this.AddFldInSub("ES_TaskSche", "Msg", ESDataTypes.Text, "", "", 1000, false, CESEnum_SysId.none);
            // Db names the database a queue row belongs to. This lets the single ESSystem queue
            // hold rows for ESSystem and for every sub-application, and the queue filters and log
            // SQL key on it.
            this.AddFldInSub("ES_TaskSche", "Db", ESDataTypes.Text, "", "", 256, false, CESEnum_SysId.none);
            //子表外键



            this.AddFk("ES_TaskSche", "TaskId", "TaskId");
        }
        #endregion

        #region 数据对象 基本CRUD

        /// <summary>
        /// Object mapping for this repository goes through _GetBO0 and _SetBO0 instead, because
        /// those take the row index and the task object explicitly.
        /// </summary>
        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }

        /// <summary>
        /// 获取数据对象
        /// </summary>
        /// <param name="x"></param>
        protected void _GetBO0(ref ESAutoTask x, int index = 0)
        {
            // Marking the object as existing sends a later Save of it down the Update branch. Id_0
            // and Name_0 keep the loaded values, which _SetBO0 passes as the original values of
            // TaskId and TaskName.
            x.ExistsInDB = true;//实体对象;
            x.Id = this.MainTable.GetFldValue<int>("TaskId",index);//Id主键
            x.Id_0 = x.Id;

            x.Name =  this.MainTable.GetFldValue<string>("TaskName",index);
            x.Name_0 = x.Name;

            x.Description = this.MainTable.GetFldValue<string>("TaskDesc",index);
            x.TaskType = (CESEnum_AutoTaskType)this.MainTable.GetFldValue<int>("TaskType",index,false);
            x.CreTime = this.MainTable.GetFldValue<DateTime>("CTime",index,false);

            // SchType is stored as an integer. Any non-zero value reads back as HasSche true, and
            // _SetBO0 writes only 1 or 0.
            x.HasSche = this.MainTable.GetFldValue<int>("SchType",index,false) != 0;

            x.Enable = this.MainTable.GetFldValue<int>("Enable",index,false) != 0;
            // GetSche can return null for an ESSchedule, so ESSchedule is a reference type, and
            // filling this local fills the same object that x.Schedule refers to.
            ESSchedule schedule = x.Schedule;
            this._GetBOSche(ref schedule,index);
        }

        /// <summary>
        /// Copies the schedule columns of the row at index into schedule, renaming as it goes: Md
        /// becomes MonthDay, Tod becomes TimesOneDay, IntervalUnit becomes ValUnit and HInterval
        /// becomes Interval. SchDesc is not read back, because _SetBO0 recomputes it from
        /// Description() on every save.
        /// </summary>
        private void _GetBOSche(ref ESSchedule schedule, int index = 0)
        { 
            // Cycle is stored as a plain integer and cast back to CESEnum_TimeUnit, so the enum's
            // numeric values must stay stable for stored rows to keep their meaning.
            schedule.Cycle = (CESEnum_TimeUnit)this.MainTable.GetFldValue<int>("Cycle", index, false);
            schedule.CycleNum = this.MainTable.GetFldValue<int>("CycleNum",index,false);
            schedule.Wks = this.MainTable.GetFldValue<string>("Wk", index, false);
            schedule.MonthDay = this.MainTable.GetFldValue<int>("Md", index, false);
            schedule.TimesOneDay = this.MainTable.GetFldValue<int>("Tod", index, false);
            schedule.StartTime = this.MainTable.GetFldValue<DateTime>("StartTime", index, false);
            schedule.EndTime = this.MainTable.GetFldValue<DateTime>("EndTime", index, false);

            schedule.ValUnit = this.MainTable.GetFldValue<int>("IntervalUnit", index, false);
            schedule.Interval = this.MainTable.GetFldValue<int>("HInterval", index, false);
            schedule.Months = this.MainTable.GetFldValue<string>("Months", index, false);

            //自定义
            schedule.BaseTime = this.MainTable.GetFldValue<DateTime>("BaseTime", index, false);
            schedule.CustomUnit = this.MainTable.GetFldValue<int>("CustomUnit", index, false);
            schedule.CustomInterval = this.MainTable.GetFldValue<int>("CustomInterval", index, false);
            schedule.Times = this.MainTable.GetFldValue<int>("Times", index, false);
        }

        /// <summary>
        /// 设置字段值
        /// </summary>
        /// <param name="x"></param>
        protected void _SetBO0(ref ESAutoTask x)
        {
            ////保存这个对象到数据库表里面
            //创建主键
            if (x.ExistsInDB == false && x.Id == 0)
            {
                // Only a brand-new object with Id 0 takes the next value from the SysIdAutoTaskId
                // sequence; a new object that already has a non-zero Id keeps it. The id is
                // assigned before the fields are set, so the TaskId column gets it, and because x
                // is passed by ref the caller and _InitQueue see it as well.
                x.Id = DBHelper.GetSysId(this.m_oDba, CESEnum_SysId.SysIdAutoTaskId, 1);//主键Id
            }
            //5.0、规整化设置字段值
            this.ClearValues();
            // ClearValues has just emptied the buffered values, so every write below goes to row 0
            // as a single-row image of the task.
            int k = 0;
            // Only TaskId and TaskName pass both the current and the original value (Id_0,
            // Name_0). Every other column passes just the new value.
            this.MainTable.SetFldValue("TaskId", x.Id, x.Id_0, k);
            this.MainTable.SetFldValue("TaskName", x.Name, x.Name_0, k);

            this.MainTable.SetFldValue("TaskDesc", x.Description,k);
            this.MainTable.SetFldValue("TaskType", (int)x.TaskType, k);

            this.MainTable.SetFldValue("Enable", x.Enable ? 1 : 0, k);
            if (x.ExistsInDB == false)
            {
                // The creation time is stamped only while the object is not yet in the database,
                // so updates never touch CTime.
                this.MainTable.SetFldValueCurrentTime("CTime", k);
            }

            this.MainTable.SetFldValue("SchType", x.HasSche ? 1 : 0, k);

            this.MainTable.SetFldValue("Cycle", (int)x.Schedule.Cycle, k);
            this.MainTable.SetFldValue("CycleNum", x.Schedule.CycleNum, k);
            this.MainTable.SetFldValue("Wk", x.Schedule.Wks, k);
            this.MainTable.SetFldValue("Md", x.Schedule.MonthDay, k);
            this.MainTable.SetFldValue("Tod", x.Schedule.TimesOneDay, k);
            this.MainTable.SetFldValue("StartTime", x.Schedule.StartTime, k);
            this.MainTable.SetFldValue("EndTime", x.Schedule.EndTime, k);

            this.MainTable.SetFldValue("IntervalUnit", x.Schedule.ValUnit, k);
            this.MainTable.SetFldValue("HInterval", x.Schedule.Interval, k);
            // The SchDesc text is derived from the schedule on each save, which keeps it in step
            // with the other schedule columns written here.
            this.MainTable.SetFldValue("SchDesc", x.Schedule.Description(), k);
            this.MainTable.SetFldValue("Months", x.Schedule.Months, k);

            //自定义方式
            this.MainTable.SetFldValue("BaseTime", x.Schedule.BaseTime, k);
            this.MainTable.SetFldValue("CustomInterval", x.Schedule.CustomInterval, k);
            this.MainTable.SetFldValue("CustomUnit", x.Schedule.CustomUnit, k);
            this.MainTable.SetFldValue("Times", x.Schedule.Times, k);
        }

        #endregion

        #region 对外的方法

        #region 获取单个对象

        public ESSchedule GetSche(int taskId)
        {
            // Loads only the schedule columns of one task. The result is null when GetOne(false)
            // reports false or an exception is caught, and the exception is recorded through
            // SetErr.
            try
            {
                ESSchedule schedule = new ESSchedule();
                // Filters and values are shared state on this BOSet. Clearing them first stops a
                // filter left by an earlier call from narrowing this query.
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("TaskId", taskId, "=");

                if (!this.GetOne(false))
                {
                    return null;
                }

                // ExistsInDB reflects whether the main-table read returned any row.
                schedule.ExistsInDB =  this.MainTable.RecordNum != 0;
                _GetBOSche(ref schedule);
                return schedule;
            }
            catch (System.Exception ee)
            {
                SetErr("Error in ESAutoTask.GetSche: " + ee.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }

        public ESAutoTask GetOne(int taskId)
        {
            // Same TaskId lookup as GetSche, but fills the whole task through _GetBO0 at row 0.
            // The inner this.GetOne(false) call binds to the base class's bool overload, not to
            // this method.
            try
            {
                ESAutoTask task = new ESAutoTask();
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("TaskId", taskId, "=");

                if (!this.GetOne(false))
                {
                    return null;
                }
                _GetBO0(ref task);
                return task;
            }
            catch (System.Exception ee)
            {
                SetErr("Error in ESAutoTask.GetSche: " + ee.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }

        #endregion

        #region 保存
        public bool Save(ref ESAutoTask x, bool checkUnique = true)
        {
            // bBegin records whether BeginTrans opened a transaction here. The finally block
            // passes it to EndTrans, so the transaction is closed on every exit path, including
            // the early return false.
            bool bBegin = false;
            try
            {
                // Insert versus update is decided by ExistsInDB at entry. checkUnique reaches Add
                // only, so it affects inserts against the TaskName plus TaskType key.
                bool bExists = x.ExistsInDB;
                this._SetBO0(ref x);
                bool bRet = false;
                this.BeginTrans(ref bBegin);
                
                if (bExists)
                {
                    bRet = this.Update(true);
                }
                else
                {
                    bRet = this.Add(true,"",checkUnique);
                }

                // A failed Update or Add returns before the queue is touched and before
                // CommitTrans.
                if (!bRet)
                {
                    return false;
                }

                //保存Sche
                this._InitQueue(x);

                // A single commit covers both the main row and the rebuilt queue row. ExistsInDB
                // is set only after the commit succeeds, so a failed first save leaves the object
                // to be inserted again.
                bRet = this.CommitTrans(ref bBegin);
                if (bRet)
                {
                    x.ExistsInDB = true;
                }
                return bRet;
            }
            catch (System.Exception ee)
            {
                SetErr("Error in ESAutoTask.Save: " + ee.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bBegin);
            }
            
        }
        /// <summary>
        /// Rebuilds the task's queue. It deletes the pending rows for the task in the connection's
        /// database, returns if the task has no id, computes the next run from the current time and
        /// inserts one queue row. Every failure goes through ThrowError, so the caller's catch
        /// abandons the transaction without committing.
        /// </summary>
        internal void _InitQueue(ESAutoTask task)
        {
            bool bRet = false;
            // The connection's database name is both the delete filter and the Db value stored on
            // the new row, which ties the queue row to the database the task lives in.
            string db = this.m_oConnState.db;

            #region 初始化子表
            BOTable sub1 = this.SubTable("ES_TaskSche");
            sub1.SetFilter("TaskId", task.Id, "=");
            sub1.SetFilter("Db", db, "=");
            sub1.SetFilter("State", 0, "=");
            // Only State 0 rows match, so executed and timed-out rows survive as history. A task
            // with two pending rows ends up with one after this method runs.
            bRet = sub1.Delete(true);
            if (!bRet)
            {
                ThrowError(sub1.ErrInfo);
            }

            //没有任务Id，退出
            if (task.Id == 0)
                return;

            //计算下次执行的时间
            DateTime nextTime = task.Schedule.GetNextTime(DateTime.Now);

            //生成调度记录

            CESTypeConnState st = m_oConnState;
            // SchNo is drawn against the sub-table's own database rather than the connection's, so
            // queue numbers share the ESSystem sequence that NewSche also uses.
            if (st.db != sub1.Db)
            {
                st.db = sub1.Db;
            }
            int nSchNo = DBHelper.GetSysId(st, CESEnum_SysId.SysIdSchNo, 1);
            sub1.ClearValues();
            sub1.SetFldValue("SchNo", nSchNo);
            sub1.SetFldValue("Db", db);
            sub1.SetFldValue("TaskId", task.Id);
            sub1.SetFldValue("PTime", nextTime);

            // The column list names exactly the four columns given values, so State, ETime and Msg
            // are not written on insert.
            bRet = sub1.Add2DB(-1, "SchNo,Db,TaskId,PTime");
            if (!bRet)
            {
                ThrowError(sub1.ErrInfo);
            }
            #endregion
        }


        internal void _RemoveQueue(int nTaskId)
        {
            // Deletes the pending (State 0) queue rows of one task for st.db. Delete,
            // SetEnable(false) and RefreshSche call it, and a failure is thrown for the caller's
            // catch.
            bool bRet = false;

            #region 初始化子表

            BOTable sub1 = this.SubTable("ES_TaskSche");
            // The sub-table keeps filters between calls, so they are cleared before this delete
            // builds its own.
            sub1.ClearFilter();
            sub1.SetFilter("TaskId", nTaskId, "=");
            sub1.SetFilter("Db", st.db, "=");
            sub1.SetFilter("State", 0, "=");
            bRet = sub1.Delete(true);
            if (!bRet)
            {
                ThrowError(sub1.ErrInfo);
            }
            #endregion

        }

        #endregion

        #region 删除

        public bool Delete(int taskId)
        {
            // Deletes the pending queue rows first and the main row second, in one transaction.
            // Any ThrowError lands in the catch, which records the error and returns false without
            // committing.
            bool bBegin = false;
            try
            {
                this.ClearFilter();
                this.BeginTrans(ref bBegin);
                
                bool bRet = false;
                //删除子表记录
                this._RemoveQueue(taskId);

                //删除主表记录
                this.MainTable.SetFilter("TaskId", taskId, "=");
                bRet = this.Delete(true, true, true);
                if (!bRet)
                {
                    ThrowError(this.MainTable.ErrInfo);
                }

                return this.CommitTrans(ref bBegin);
            }
            catch (System.Exception ee)
            {
                SetErr("Error in ESAutoTask.Delete: " + ee.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bBegin);
            }
        }

        #endregion

        #region 设置启/禁用

        public bool SetEnable(int taskId,bool enable)
        {
             // Disabling removes the pending queue rows. Enabling reloads the task and calls
             // _InitQueue, which deletes pending rows before inserting, so repeated enables leave
             // one pending row. Only after that is the Enable column updated, in the same
             // transaction.
             bool bBegin = false;
            try
            {
                this.ClearValuesAndFilter();
                this.BeginTrans(ref bBegin);

                #region 重置队列
                bool bRet = false;
                if (!enable)
                {
                    this._RemoveQueue(taskId);
                }
                else
                {
                    // GetOne returns null for a missing task. _InitQueue then throws on task.Id,
                    // and the method returns false through its catch.
                    ESAutoTask task = this.GetOne(taskId);
                    this._InitQueue(task);
                }

                #endregion

                // GetOne left its own filter and values on the set, so they are cleared again
                // before the update is built.
                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("TaskId", taskId, "=");
                this.MainTable.SetFldValue("Enable", enable ? 1 : 0);
                // Updates only the Enable column, on the rows that match the TaskId filter.
                bRet = this.MainTable.UpdateByFilter("Enable");
                if (!bRet)
                {
                    ThrowError(this.MainTable.ErrInfo);
                }

                return this.CommitTrans(ref bBegin);
            }
            catch (System.Exception ee)
            {
                SetErr("Error in ESAutoTask.SetEnable: " + ee.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bBegin);
            }
        }

        #endregion

        #region 获取集合

        public ESAutoTasks GetAll()
        {
            // Reads every main-table row and maps each one by its row index. It returns an empty
            // collection when there are no rows and null when an error is caught.
            try
            {
                this.ClearValuesAndFilter();
                if (!this.MainTable.GetList(false))
                {
                    ThrowError(this.MainTable.ErrInfo);
                }

                ESAutoTasks tasks = new ESAutoTasks();
                ESAutoTask task;
                for (int i = 0; i < this.MainTable.RecordNum;i++)
                {
                    task = new ESAutoTask();
                    _GetBO0(ref task, i);
                    tasks.Add(task);
                }

                return tasks;
            }
            catch (System.Exception ee)
            {
                SetErr("Error in ESAutoTaskRepo.GetList:" + ee.Message, CESEnum_ErrType.Customed);
                return null;
            }
        }
        #endregion

        #endregion


        #region 从已经执行完成的调度提取最后执行的一次

        /// <summary>
        /// 获取已完成调度的最后执行时间，没有记录时返回当前时间。
        /// </summary>
        /// <returns></returns>
        public DateTime GetLastPTime(int tId)
        {
            // Takes Max(PTime) over the task's completed (State 1) queue rows for st.db in
            // ESSystem. When the recordset has no rows it returns the current time; otherwise it
            // reads the first field with DateTime.MinValue as the fallback.
            try
            {
                
                CLDBCommon.cESParams pm = new cESParams();
                pm.SetInt(0, "TaskId", tId, false);
                pm.SetInt(1, "State", 1, false);
                pm.SetText(2, "Db", st.db, false, false, null);
                CLDBCommon.IESRecordset rd = dba.SelectTable("ES_TaskSche", "Max(PTime)", pm, null, "ESSystem" );

                if (dba.errNumber != 0)
                {
                    this.ThrowError(dba.errNumber, dba.errDescription);
                }


                if (rd.rowCount == 0)
                {
                    return DateTime.Now;
                }

                return rd.get_fieldsDate(0, DateTime.MinValue) ;

            }
            catch (System.Exception ee)
            {
                // Errors return DateTime.MinValue, which stays distinct from the current time
                // returned when no rows come back.
                SetErr(ee);
                return DateTime.MinValue;
            }

            
        }
        #endregion

        #region 自定义模式 更新计划表

        /// <summary>
        /// 新增一条调度记录
        /// </summary>
        /// <param name="tId"></param>
        /// <returns></returns>
        public bool  NewSche(int tId,DateTime pTime)
        {
            // A task id of 0 counts as success but inserts nothing. Unlike _InitQueue, this method
            // deletes no existing pending rows, so RefreshSche removes them before calling it.
            if (tId == 0)
            {
                return true;
            }
            try
            {
                this.ClearValuesAndFilter();
                int nSchNo = DBHelper.GetSysId(st, CESEnum_SysId.SysIdSchNo, 1, "ESSystem");
                BOTable sub1 = this.SubTable("ES_TaskSche");
                // The SchNo comes from the ESSystem SysIdSchNo sequence and is passed as both the
                // current and the original value of row 0. State is left unset, as it is in
                // _InitQueue.
                sub1.SetFldValue("SchNo", nSchNo, nSchNo, 0);
                sub1.SetFldValue("TaskId", tId);
                sub1.SetFldValue("Db", dba.db);
                sub1.SetFldValue("pTime", pTime );
                if (!sub1.Add2DB())
                {
                    ThrowError(sub1.ErrInfo);
                }
                return true;
            }
            catch (System.Exception ee)
            {
                SetErr(ee);
                return false;
            }
        }

        #endregion


        #region 从task 表按照条件来获取记录

        #region 构建查询字符串
        /// <summary>
        /// Builds one SQL union of queue rows. The first branch covers ESSystem's own tasks,
        /// matched on db 'ESSystem' with an empty AppName and AppId 0. Each ES_Application row then
        /// adds a branch that reads that application's ES_AutoTask through its Db name and tags the
        /// rows with its AppId. The same state clause follows every branch, so with two
        /// applications the result is three selects, each carrying the identical where.
        /// </summary>
        private string _GetLogSql(int state)
        {
            //状态 0.待执行，1.完成，2.超时

            //主表查询
            string ss0 = @"select s.TaskId,SchNo,'' as AppName,0 as AppId,t.TaskName,T.TaskType,PTime,ETime,s.State,Msg
            from ES_AutoTask t join ES_TaskSche s on t.TaskId=s.TaskId and s.db ='ESSystem'";
            // MSSQL reaches the application table by a three-part name with dbo, and other DBMS
            // types by Db.ES_AutoTask. ES_TaskSche and ES_Application are unqualified and resolve
            // in the connection's database.
            string ss1 = @"select s.TaskId,SchNo,a.AppName,a.AppId,t.TaskName,T.TaskType,PTime,ETime,s.State,Msg
            from {0}.dbo.ES_AutoTask t join ES_TaskSche s on t.TaskId=s.TaskId and s.db ='{0}' join ES_Application a on a.AppId = '{1}' ";
            if (this.m_oDba.DBMSType != DBMSTypes.MSSQL)
            {
                ss1 = @"select s.TaskId,SchNo,a.AppName,a.AppId,t.TaskName,T.TaskType,PTime,ETime,s.State,Msg
            from {0}.ES_AutoTask t join ES_TaskSche s on t.TaskId=s.TaskId and s.db ='{0}' join ES_Application a on a.AppId = '{1}' ";
            
            }
            string ssState = "";
            if (state != -1)
            {
                // A state of -1 means no filter. State 1 also takes timed-out rows that have an
                // end time, giving " where s.State =1 or (s.State=2 and ETime is not null) ".
                ssState = " where s.State ="+state;
                if (state == 1)//成功的，还要显示超时的
                {
                    ssState += " or (s.State=2 and ETime is not null) ";
                }
            }
            

            //子应用查询
            string sqlApps = "select AppId,Db from ES_Application";
            StringBuilder sb = new StringBuilder();
            sb.AppendLine(ss0);
            sb.AppendLine(ssState);

            // The application list is read fresh on every call, and its recordset is disposed
            // after the loop.
            IESRecordset rd = m_oDba.ExecQuery(sqlApps );
            while (!rd.eof)
            {
                sb.AppendLine(" union all ");
                sb.AppendLine(string.Format(ss1, rd.get_fieldsText("Db"), rd.get_fieldsInt("AppId")));
                
                sb.AppendLine(ssState);

                rd.MoveNext();
            }
            rd.Dispose();

            return sb.ToString();
        }
        #endregion

        public List<ESTaskSche> GetTaskScheLog(int pageNo, int pageSize, ref int rowCount, CESType_FilterTaskSche filter)
        {
            // Combines three sources into one paged list. The first is the task union from
            // _GetLogSql. The second is sync schedules from ES_SyncSetting and ES_SyncSche, typed
            // AppSync, with resource 53150 plus "-" prefixed to the application name. The third,
            // unless State is 0, is ES_SysLog rows whose FuncName equals resource 53151, typed
            // SysLog with State 2. The combined union is filtered by type and date and sorted
            // newest first.
            List<ESTaskSche> list = new List<ESTaskSche>();

            //1.获取查询的字符串
            string s1 = this._GetLogSql(filter.State);
            s1 += " union all ";
            if (m_oDba.DBMSType == DBMSTypes.MSSQL)
            {
                // MSSQL concatenates with '+' and the other DBMS types with CONCAT, which gives
                // the same TaskName either way.
                s1 += " select s.SyncId as TaskId,sche.SchNo,a.AppName,a.AppId,'{0}'+a.AppName as TaskName,{1} as TaskType,sche.PTime,sche.ETime,sche.State,sche.Msg";
            }
            else
            {
                s1 += " select s.SyncId as TaskId,sche.SchNo,a.AppName,a.AppId,CONCAT('{0}',a.AppName) as TaskName,{1} as TaskType,sche.PTime,sche.ETime,sche.State,sche.Msg";
            }
            s1 += " from ES_SyncSetting s inner join ES_SyncSche sche on s.SyncId = sche.SyncId left join ES_Application a on s.DB = a.Db";
            if (filter.State != -1)
            {
                s1 = s1 + " where sche.State =" + filter.State;
            }

            if (filter.State == 1)//成功的，还要显示超时的
            {
                s1 += " or (sche.State=2 and sche.ETime is not null) ";
            }
            // This Format must run before the system-log branch is appended, because that branch
            // reuses the {0} and {1} placeholders for different values. The text from _GetLogSql
            // is already formatted and carries no braces.
            s1 = string.Format(s1, ResourceExternal.Name(53150) + "-", (int)CESEnum_AutoTaskType.AppSync);
            //系统日志
            if (filter.State != 0)
            {
                s1 += " union all ";
                s1 += " select 0 as TaskId,0 as SchNo,'' as AppName,0 as AppId,FuncName as TaskName,{0} as TaskType,OpTime as PTime,OpTime as ETime,2 as State,OpDesc as Msg";
                s1 += " from ES_SysLog";
                s1 += " where FuncName ='{1}'";

                s1 = string.Format(s1,(int)CESEnum_AutoTaskType.SysLog, ResourceExternal.Name(53151));
            }

            //2.过滤语句
            string ss = "1=1";
            if (filter.TaskType != CESEnum_AutoTaskType.Unknown)
            {
                ss += " and TaskType = " + (int)filter.TaskType;
            }
            
            // A start later than the end clears the end. The query then runs open-ended from the
            // start date.
            if(filter.StartDate > filter.EndDate)
                filter.EndDate = DateTime.MinValue;

            if (filter.StartDate != DateTime.MinValue)
            {
                if (filter.EndDate != DateTime.MinValue)
                {
                    //同时指定开始结束时间
                    if (filter.StartDate <= filter.EndDate)
                    {
                        // With both dates set, the range runs from the start instant up to
                        // 23:59:59 of the end day, so an end date of day D includes every run on
                        // D.
                        ss += " and PTime between '" + filter.StartDate.ToString("yyyy/MM/dd HH:mm:ss") + "' and '" + filter.EndDate.Date.AddDays(1).AddSeconds(-1).ToString("yyyy/MM/dd HH:mm:ss") + "'";
                    }
                }
                else
                {
                    // Start only: PTime at or after the start instant.
                    ss += (" and PTime >= '" + filter.StartDate.ToString("yyyy/MM/dd HH:mm:ss")+"'");
                }
            }
            else if (filter.EndDate != DateTime.MinValue)
            {
                // End only: PTime before midnight of the following day, which again includes the
                // whole end day.
                ss += " and PTime < '" + filter.EndDate.AddDays(1).ToString("yyyy/MM/dd HH:mm:ss") + "'";
            }


           
            //构建语句
            string ss0 = "select TaskId,SchNo,AppName,AppId,TaskName,TaskType,PTime,ETime,State,Msg from ({0}) as q where {1} order by PTime desc";
            // Wrapping the union as subquery q lets a single where clause apply to the aliased
            // columns of every branch before ordering by PTime descending.
            ss0 = string.Format(ss0, s1,ss);
            

            //3.分页查询
            IESRecordset rd = SqlHelper.getPageData(m_oDba, ss0, pageSize, pageNo, ref rowCount, this.st.dbMajorVersion);
            // This method has no catch, so a paging error is thrown to the caller. SaveLog catches
            // it and returns false.
            if (m_oDba.errNumber != 0)
            {
                throw new Exception(m_oDba.errDescription);
            }
            // The using block disposes the recordset even if mapping a row throws.
            using (rd)
            {
                while (!rd.eof)
                {
                    ESTaskSche sche = new ESTaskSche();
                    sche.TaskId = rd.get_fieldsInt("TaskId");
                    sche.SchNo = rd.get_fieldsInt("SchNo");
                    sche.AppName = rd.get_fieldsText("AppName");
                    sche.TaskName = rd.get_fieldsText("TaskName");
                    sche.TaskType = (CESEnum_AutoTaskType)rd.get_fieldsInt("TaskType");
                    sche.PTime = rd.get_fieldsDate("PTime");
                    sche.ETime = rd.get_fieldsDate("ETime");
                    sche.State = rd.get_fieldsInt("State");
                    sche.Msg = rd.get_fieldsText("Msg");

                    list.Add(sche);
                    rd.MoveNext();
                }

            }
            //5.关闭
            return list;
        }

        #region 保存、清空日志

        public bool SaveLog(string bkFilePath)
        {

            // Loads every log row with a default filter and page number and size 0, writes one
            // tab-separated line per row, and then logs the export action in its own short
            // transaction. The file is written before the transaction begins.
            FileStream fs = null;
            System.IO.StreamWriter sw = null;
            bool bBegin = false;
            try
            {
               //0.准备工作

                int count = 0;

                List<ESTaskSche> list = new List<ESTaskSche>();
                CESType_FilterTaskSche filter = new CESType_FilterTaskSche();

                //1.获取所有的记录
                list = this.GetTaskScheLog(0, 0, ref count, filter);
               
                //2.保存文件
                fs = File.Open(bkFilePath, FileMode.Create, FileAccess.Write, FileShare.None);
                sw = new System.IO.StreamWriter(fs);

                string scheType = "";
                string state = "";
                for (int i = 0; i < list.Count; i++)
                {
                    ESTaskSche sche = list[i];
                    // Turns the task type into a label. WfDeadline uses the row's own task name,
                    // and any type not listed becomes "unknown".
                    switch (sche.TaskType)
	                {
                        case CESEnum_AutoTaskType.AutoFill://任务类型，自动填充
                            scheType = ResourceExternal.Name(53155);//53155自动填充
                            break;
                        case CESEnum_AutoTaskType.BackupDB://任务类型，备份数据库
                            scheType = ResourceExternal.Name(53156);//53156备份数据库
                            break;
                        case CESEnum_AutoTaskType.DelData://任务类型，删除数据
                            scheType = ResourceExternal.Name(53157);//53157删除数据
                            break;
                        case CESEnum_AutoTaskType.Qry://任务类型，执行查询
                            scheType = ResourceExternal.Name(53158);//53158执行查询
                            break;
                        case CESEnum_AutoTaskType.Ldap:
                        case CESEnum_AutoTaskType.LdapNotUpdateDept:
                            scheType = ResourceExternal.Name(53159);//53159LDAP同步
                            break;
                        case CESEnum_AutoTaskType.AppSync:
                            scheType = ResourceExternal.Name(53160);//53160子应用数据同步
                            break;
                        case CESEnum_AutoTaskType.WfDeadline:
                            scheType = sche.TaskName;
                            break;
                        case CESEnum_AutoTaskType.Resave:
                            scheType = ResourceExternal.Name(53175);//53175自动保存策略
                            break;
                        case CESEnum_AutoTaskType.InitData:
                            scheType = ResourceExternal.Name(53176);//53176自动初始化策略
                            break;
                        case CESEnum_AutoTaskType.RepairData:
                            scheType = ResourceExternal.Name(53181);
                            break;
                        case CESEnum_AutoTaskType.BackupLog:
                            scheType = ResourceExternal.Name(53182);
                            break;
                        default:
                            scheType ="unknown";
                            break;
	                }
                    string msg = sche.Msg;
                    // State 1 and State 0 replace the stored message with a resource text. Every
                    // other state keeps the stored Msg.
                    if (sche.State == 1)
                    {
                        msg = ResourceExternal.Name(53161);//53161成功
                    }
                    else if (sche.State == 0)
                    {
                         msg = ResourceExternal.Name(53162);//53162未执行，或者正在执行
                    }

                    // Column order is TaskId, SchNo, TaskName, AppName, type label, PTime, ETime,
                    // State and message, with both times formatted to the second.
                    sw.WriteLine(sche.TaskId + "\t" + sche.SchNo + "\t" + sche.TaskName + "\t" + sche.AppName + "\t" + scheType + "\t" + sche.PTime.ToString("yyyy-MM-dd HH:mm:ss") + "\t" + sche.ETime.ToString("yyyy-MM-dd HH:mm:ss") + "\t" + sche.State + "\t" + msg);
                }

                #region  日志
                this.BeginTrans(ref bBegin);
                DBHelper.LogSysAction(dba,this.st, ResourceExternal.Name(53163), ResourceExternal.Name(53163));//53163导出调度日志
                return this.CommitTrans(ref bBegin);

                #endregion
            }
            catch (System.Exception ee)
            {
                SetErr("Error in ESAutoTaskRepo.SaveLog:" + ee.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                // The writer is closed before the underlying stream, and the transaction is then
                // ended with the bBegin flag.
                if (sw != null)
                    sw.Close();

                if (fs != null)
                    fs.Close();

                this.EndTrans(bBegin);
            }
        }

        public bool ClearSLog()
        {
            // Deletes the finished (non-zero state) rows of ES_TaskSche and ES_SyncSche and the
            // system-log rows tagged with resource 53151, logs the action and commits. Any failed
            // statement records its error and returns false before the commit.
            bool bBegin = false;
            try
            {
                this.BeginTrans(ref bBegin);
                cESParams pm = new CLDBCommon.cESParams();

                string sql = "delete from ES_TaskSche where state <> 0";
                if (!this.dba.ExecSql(ref sql, pm))
                {
                    SetErr(this.dba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }

                sql = "delete from ES_SyncSche where state <> 0";
                if (!this.dba.ExecSql(ref sql, pm))
                {
                    SetErr(this.dba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }

                //清除系统日志
                sql = string.Format("delete from ES_SysLog where FuncName ='{0}'", ResourceExternal.Name(53151));
                if (!this.dba.ExecSql(ref sql, pm))
                {
                    SetErr(this.dba.errDescription, CESEnum_ErrType.Customed);
                    return false;
                }


                // 日志
                DBHelper.LogSysAction(dba,this.st, ResourceExternal.Name(53164), ResourceExternal.Name(53164));//53164清除调度日志

                return this.CommitTrans(ref bBegin);
            }
            catch (System.Exception ee)
            {
                SetErr("Error In ESAutoTaskRepo.ClearSLog:" + ee.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bBegin);
            }
        }

        #endregion

        #endregion


        #region 修改时间计划表

        /// <summary>
        /// 修改某个任务的时间计划表
        /// </summary>
        /// <param name="task">时间策略</param>
        /// <returns></returns>
        public bool RefreshSche(ESAutoTask task)
        {
            // Rebuilds a task's pending queue from history. It removes the pending rows, computes
            // the next time from the last completed PTime, and inserts one row through NewSche,
            // all in one transaction.
            bool bBegin = false;
            try
            {
                this.BeginTrans(ref bBegin);

                 //0、清空原有的时间计划表
                this._RemoveQueue(task.Id);

                //1、计算下次执行的时间 
                DateTime lastTime = this.GetLastPTime(task.Id);//上次执行的时间

                //1.2 计算下一次的时间
                DateTime nextTime = task.Schedule.GetNextTime(lastTime);
                // If the next time computed from the last run is already in the past, it is
                // recomputed from now. This also covers GetLastPTime returning DateTime.MinValue
                // after an error.
                if (nextTime < DateTime.Now)
                {
                    nextTime = task.Schedule.GetNextTime(DateTime.Now);
                }

                //2生成一个时间计划表

                if (!this.NewSche(task.Id,nextTime))
                {
                    // NewSche has already recorded its error through SetErr, so this returns false
                    // without committing.
                    return false;
                }

                return this.CommitTrans(ref bBegin);
            }
            catch (System.Exception ee)
            {
                SetErr(ee);
                return false;
            }
            finally
            {
                this.EndTrans(bBegin);
            }
        }

        #endregion

        #region 做任务调度查询 
        /// <summary>
        /// 查询调度日志
        /// </summary>
        /// <param name="pageNo"></param>
        /// <param name="pageSize"></param>
        /// <param name="rowCount"></param>
        /// <param name="state"></param>
        /// <param name="taskType"></param>
        /// <param name="search"></param>
        /// <returns></returns>
        public List<ESTaskSche> GetTaskScheLog(int pageNo, int pageSize, ref int rowCount,int state=-1,int taskType=0,string search="")
        {
            // Unlike the filter-based overload, this queries only the current database's tasks. It
            // joins the ESSystem queue to the connection's ES_AutoTask, excludes TaskType 0 and
            // attaches the application whose db equals st.db. A state of -1, a taskType of 0 or a
            // blank search each skip their filter, and rows come back in descending SchNo order.
            List<ESTaskSche> list = new List<ESTaskSche>();

            //1.获取查询的字符串
            string s1 = "select s.TaskId,SchNo,a.AppName,t.TaskName,T.TaskType,PTime,ETime,State,Msg " +

" from ESSystem..ES_TaskSche s inner join ES_AutoTask t on s.TaskId = t.TaskId left join ESSystem..ES_Application a on a.db = '" + st.db + "' " +

 " where (t.taskType <> 0) ";
            if (m_oDba.DBMSType != DBMSTypes.MSSQL)
            {
                // MSSQL's ESSystem..table form uses the default schema, and other DBMS types use
                // ESSystem.table instead.
                s1 = s1.Replace("ESSystem..", "ESSystem.");
            }
              
            if (state != -1)
            {
                s1 = s1 + " and s.State ="+state;   
            }
            if (taskType>0)
            {
                s1 = s1 + " and t.TaskType =" + taskType;
            }
            if (!string.IsNullOrWhiteSpace(search))
            {
                s1 += " and  t.TaskName like '%" + search.Replace("'", "''''") + "%' ESCAPE '''' ";
            }
            s1 += " order by SchNo desc";
            //2.查询
            IESRecordset rd = SqlHelper.getPageData(m_oDba, s1, pageSize, pageNo, ref rowCount, this.st.dbMajorVersion);
            // The recordset is disposed once all rows have been mapped or if mapping throws.
            using (rd)
            {
                while (!rd.eof)
                {
                    ESTaskSche sche = new ESTaskSche();
                    sche.TaskId = rd.get_fieldsInt("TaskId");
                    sche.SchNo = rd.get_fieldsInt("SchNo");
                    sche.AppName = rd.get_fieldsText("AppName");
                    sche.TaskName = rd.get_fieldsText("TaskName");
                    sche.TaskType = (CESEnum_AutoTaskType)rd.get_fieldsInt("TaskType");
                    sche.PTime = rd.get_fieldsDate("PTime");
                    sche.ETime = rd.get_fieldsDate("ETime");
                    sche.State = rd.get_fieldsInt("State");
                    sche.Msg = rd.get_fieldsText("Msg");

                    list.Add(sche);
                    rd.MoveNext();
                }

            }
            return list;
        }

        #endregion

        #region 删除Sche By SchNo

        public bool DeleteBySchNo(int schNo)
        {
            // Deletes one queue row by its SchNo whatever its state, in its own transaction, and
            // returns false through the catch if the delete fails.
            bool bBegin = false;
            try
            {
                this.ClearFilter();
                this.BeginTrans(ref bBegin);

                bool bRet = false;
                //删除子表记录
                BOTable scheTable = this.SubTable("ES_TaskSche");
                scheTable.SetFilter("SchNo", schNo);
                bRet = scheTable.Delete(true);
                if (!bRet)
                {
                    ThrowError( scheTable.ErrInfo);
                }

                return this.CommitTrans(ref bBegin);
            }
            catch (System.Exception ee)
            {
                SetErr("Error in DeleteBySchNo.Delete: " + ee.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bBegin);
            }
        }

        #endregion
    }
}
