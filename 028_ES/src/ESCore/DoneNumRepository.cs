/*
 * Reads count rows from the ES_v_MbDoneNum view and turns each into a DoneNum_. Init_ registers
 * the columns, and GetAll filters on ComBy, runs the query, then maps each row through
 * _GetDoneNum. No insert or update method is exposed, and GetBO_ and SetBO_ throw
 * NotSupportedException.
 */
namespace ESCore
{
    using System;
    using System.Collections.Generic;
    using CLDBCommon;

    /// <summary>
    /// 按每个发起单位做的统计
    /// </summary>
    public class DoneNumRepository : BOSet
    {
        #region overrides
        /// <summary>
        /// Only a view name is set, so this repository serves as a read source; the fields listed
        /// here are the ones _GetDoneNum can read.
        /// </summary>
        protected override void Init_()
        {
            this.MainTable.SetTableName("ES_v_MbDoneNum", "", "", "", "");
            this.MainTable.AddField("ComBy", ESDataTypes.Int);
            this.MainTable.AddField("RtId", ESDataTypes.String);
            this.MainTable.AddField("RtName", ESDataTypes.String);
            this.MainTable.AddField("TaskId", ESDataTypes.Int);
            this.MainTable.AddField("TaskName", ESDataTypes.String);
            this.MainTable.AddField("Num", ESDataTypes.Int);
            this.MainTable.AddField("IconProp", ESDataTypes.String);
        }
        #endregion

        #region 构造函数
        public DoneNumRepository()
            : base()
        {
            this.Init_();
        }
        public DoneNumRepository(CESTypeConnState connTypeState)
            : this()
        {
            // Connects with an empty database name string passed straight to Connect.
            Connect(connTypeState, "");
        }
        #endregion

        #region private methods
        /// <summary>
        /// 从Recordset中获取当前数据实体
        /// </summary>
        /// <param name="recordIndex"></param>
        /// <returns></returns>
        private DoneNum_ _GetDoneNum(int recordIndex = 0)
        {
            // Copies row recordIndex into a new DoneNum_, including the row's text form from
            // MainTable.ToString; recordIndex must be below MainTable.RecordNum.
            DoneNum_ doneNum = new DoneNum_();
            doneNum.ComBy = this.MainTable.GetFldValue<int>("ComBy", recordIndex);
            doneNum.RtId = this.MainTable.GetFldValue<string>("RtId", recordIndex);
            doneNum.RtName = this.MainTable.GetFldValue<string>("RtName", recordIndex);
            doneNum.TaskId = this.MainTable.GetFldValue<int>("TaskId", recordIndex);
            doneNum.TaskName = this.MainTable.GetFldValue<string>("TaskName", recordIndex);
            doneNum.Num = this.MainTable.GetFldValue<int>("Num", recordIndex);
            doneNum.SetText(MainTable.ToString(recordIndex));
            doneNum.IconProp = MainTable.GetFldValue<string>("IconProp", recordIndex);
            return doneNum;
        }
        /// <summary>
        /// 设置对象中存储的值
        /// </summary>
        /// <param name="doneNum"></param>
        private void _SetDoneNumValues(DoneNum_ doneNum)
        {
            this.MainTable.SetFldValue("ComBy", doneNum.ComBy);
            this.MainTable.SetFldValue("RtId", doneNum.RtId);
            this.MainTable.SetFldValue("RtName", doneNum.RtName);
            this.MainTable.SetFldValue("TaskId", doneNum.TaskId);
            this.MainTable.SetFldValue("TaskName", doneNum.TaskName);
            this.MainTable.SetFldValue("Num", doneNum.Num);
            this.MainTable.SetFldValue("IconProp", doneNum.IconProp);
        }
        #endregion
        #region 获取
        /// <summary>
        /// 获取某用户所有的统计
        /// </summary>
        /// <returns></returns>
        public List<DoneNum_> GetAll(int userId)
        {
            List<DoneNum_> ret = new List<DoneNum_>();
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("ComBy", userId);
            // Sorts by LastComDate descending, then by RtName; LastComDate is not among the
            // registered fields and appears only in this order text. The loop below reads as many
            // rows as RecordNum reports after the query.
            this.MainTable.GetList(false, "", "LastComDate desc,RtName");
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                ret.Add(_GetDoneNum(i));
            }
            return ret;
        }
        #endregion
        #region ftns
        /// <summary>
        /// Object-level load and store are not supported here, so GetAll is the only way to read
        /// data.
        /// </summary>
        protected override void GetBO_()
        {
            throw new NotSupportedException();
        }

        protected override void SetBO_()
        {
            throw new NotSupportedException();
        }
        #endregion
    }
}
