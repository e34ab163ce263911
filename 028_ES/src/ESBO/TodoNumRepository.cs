using System;
using System.Collections.Generic;
using CLDBCommon;

namespace ESBO {
    public class TodoNumRepository : BOSet {
        protected override void Init_() {
            MainTable.SetTableName("ES_v_MbTodoNum");
            MainTable.AddField("UserId", ESDataTypes.Int);
            MainTable.AddField("RtId", ESDataTypes.String);
            MainTable.AddField("RtName", ESDataTypes.String);
            MainTable.AddField("TaskId", ESDataTypes.Int);
            MainTable.AddField("TaskName", ESDataTypes.String);
            MainTable.AddField("Num", ESDataTypes.Int);
            MainTable.AddField("IconProp", ESDataTypes.String);
            MainTable.AddField("ReadCount", ESDataTypes.Int);
        }

        public TodoNumRepository() {
            Init_();
        }
        public TodoNumRepository(CESTypeConnState c) : this() {
            Connect(c);
        }

        private TodoNum_ GetObjectFromTable_(int rowIndex = 0) {
            TodoNum_ r = new TodoNum_();
            r.UserId = MainTable.GetFldValue<int>("UserId", rowIndex);
            r.RtId = MainTable.GetFldValue<string>("RtId", rowIndex);
            r.RtName = MainTable.GetFldValue<string>("RtName", rowIndex);
            r.TaskId = MainTable.GetFldValue<int>("TaskId", rowIndex);
            r.TaskName = MainTable.GetFldValue<string>("TaskName", rowIndex);
            r.Num = MainTable.GetFldValue<int>("Num", rowIndex);
            // Text is taken from the table's own string form of the whole row, not from a single
            // field.
            r.SetText(MainTable.ToString(rowIndex));
            r.IconProp = MainTable.GetFldValue<string>("IconProp", rowIndex);
            r.ReadCount = MainTable.GetFldValue<int>("ReadCount", rowIndex);
            return r;
        }

        /// <summary>
        /// Writes to the default row, since no row index is passed to SetFldValue.
        /// </summary>
        private void SetValuesToTable_(TodoNum_ r) {
            MainTable.SetFldValue("UserId", r.UserId);
            MainTable.SetFldValue("RtId", r.RtId);
            MainTable.SetFldValue("RtName", r.RtName);
            MainTable.SetFldValue("TaskId", r.TaskId);
            MainTable.SetFldValue("TaskName", r.TaskName);
            MainTable.SetFldValue("Num", r.Num);
            MainTable.SetFldValue("IconProp", r.IconProp);
            MainTable.SetFldValue("ReadCount", r.ReadCount);
        }

        public List<TodoNum_> GetAll(int userId) {
            ClearErr();
            List<TodoNum_> all = new List<TodoNum_>();
            ClearValuesAndFilter();
            MainTable.SetFilter("UserId", userId);
            // The list is returned in the order GetList produces; no sorting is applied
            // afterwards.
            if (!MainTable.GetList(false, "", "RtName", false, 0, false)) {
                SetErr(MainTable.ErrInfo);
                // Callers get the same empty list for a failure and for a user with no rows, so
                // ErrInfo must be checked to tell them apart.
                return all;
            }
            for (int i = 0; i < MainTable.RecordNum; i++) {
                all.Add(GetObjectFromTable_(i));
            }
            return all;
        }

        protected override void GetBO_() {
        }
        protected override void SetBO_() {
        }
    }
}
