/*
 * Keeps a table's index definitions in memory and turns them into SQL column lists. ESDBIndex
 * holds one index: its flags, its ordered fields (keyed by field name and field id) and a baseline
 * of Id, Name and IsIndex captured when it is loaded from the database. ESDBIndexs collects
 * indexes keyed by Name. It sets aside deleted ones that already have an Id, and it can produce a
 * free default name and check the clustered-index and name-uniqueness rules. Field order in
 * IdxFlds is the column order GetValueStr emits.
 */
using System.Collections.Generic;

using Calteza.Talterel;
using CLDBCommon;

namespace Calteza.Talterel
{
    /// <summary>
    /// One column of an index: its name and id, its sort direction and two extra per-field values.
    /// </summary>
    public class CESType_IdxFld
    {
        public string FldName = "";
        public int FldId = 0;
        public CESEnum_OrdType OrderBy;
        public int FldNo = 0;
        public bool DelFlag = false;

        public CESType_IdxFld()
        {
        }
    }

    /// <summary>
    /// Ordered collection of index fields; items are added with both a string key and an integer
    /// id, so they can be looked up or removed either way.
    /// </summary>
    public class IdxFlds : BOList<CESType_IdxFld> 
    {
        public IdxFlds() : base() { }
    }

    public class ESDBIndex : BOItem
    {
        public string DtName = "";
        public string Name = "";
        public int DtId = 0;
        public bool IsClustered = false;
        public bool IsUnique = false;
        public bool IsIndex = false;
        public bool IsDelete = false;
        public bool IsChange = false;
        private IdxFlds mFlds = new IdxFlds();
        private int _Id = 0;
        private int mId = 0;
        private string mName = "";
        private bool mIsIndex = false;

        /// <summary>
        /// Hides the base Id; only code in this assembly can assign it, and ESDBIndexs.Add uses it
        /// as the list id.
        /// </summary>
        public new int Id
        {
            get { return _Id; }
            internal set { _Id = value; }
        }
        /// <summary>
        /// Baseline copy of Id taken by RefreshByDB_, kept apart from the live Id.
        /// </summary>
        internal int bId
        {
            get { return mId; }
            set { mId = value; }
        }
        /// <summary>
        /// Baseline of Name as loaded from the database; the public Name field can be edited
        /// without touching it.
        /// </summary>
        new public string Name_0
        {
            get { return mName; }
            internal set { mName = value; }
        }
        new public bool IsIndex_0
        {
            get { return mIsIndex; }
            internal set { mIsIndex = value; }
        }
        public IdxFlds IdxFlds { get { return mFlds; } }
        /// <summary>
        /// Keys the field by FldName and FldId, so RemoveFldId can later drop it by id.
        /// </summary>
        public void AddFld(CESType_IdxFld item)
        {
            mFlds.Add(item.FldName, item, item.FldId);
        }


        /// <summary>
        /// Marks the index as loaded. It copies the current Id, Name and IsIndex into their
        /// baseline fields and clears the delete and change flags.
        /// </summary>
        internal override void RefreshByDB_()
        {
            this.ExistsInDB = true;
            this.bId = this.Id;
            this.Name_0 = Name;
            this.IsIndex_0 = IsIndex;
            this.IsDelete = false;
            this.IsChange = false;
        }

        /// <summary>
        /// Builds the column list for an index definition in field order. Each name is quoted
        /// through SqlHelper for the current DBMS and gets " asc", " desc" or nothing, and the
        /// parts are joined with commas. Example: A ascending, then B with no order, gives the
        /// quoted A plus " asc", a comma, then the quoted B. With no fields the result is "".
        /// </summary>
        internal string GetValueStr()
        {
            string fld = "";
            CESType_IdxFld idfFld = null;
            string ordTyp = "";
            for (int i = 0; i < this.FldCount; i++)
            {
                idfFld = this.IdxFlds.Item(i);
                switch (idfFld.OrderBy)
                {
                    case CESEnum_OrdType.eOrderByAsc:
                        ordTyp = " asc";
                        break;
                    case CESEnum_OrdType.eOrderByDesc:
                        ordTyp = " desc";
                        break;
                    default:
                        ordTyp = "";
                        break;
                }
                Pubfunc.f_appItemToList(string.Format("{0}{1}",
                    SqlHelper.AddSquareBrackets(idfFld.FldName, DBMSType2), ordTyp), ref fld, ",", false);
            }
            return fld;
        }

        /// <summary>
        /// Does nothing when no field has this id, so unknown ids are ignored instead of raising.
        /// </summary>
        internal void RemoveFldId(int fldId)
        {
            if (mFlds.ContainsId(fldId))
            {
                mFlds.RemoveById(fldId);
            }
        }

        public int FldCount { get { return mFlds.Count; } }
        public CESType_IdxFld FldItem(int i)
        {
            return mFlds.Item(i);
        }
        public void RemoveFld(int i)
        {
            mFlds.RemoveAt(i);
        }
        public void ClearFld()
        {
            mFlds.Clear();
        }
    }

    public class ESDBIndexs : BOList<ESDBIndex>
    {
        /// <summary>
        /// Deleted indexes are never put in the keyed list. Ones that have an Id are kept in
        /// IdxDeleted; deleted ones with Id 0 are dropped. Live indexes are keyed by Name and Id.
        /// </summary>
        public void Add(ESDBIndex x)
        {
            if (x.IsDelete)
            {
                if (x.Id != 0)
                    idxDeleted.Add(x);
            }
            else
            {
                Add(x.Name, x, x.Id);
            }
        }
        private List<ESDBIndex> idxDeleted = new List<ESDBIndex>();
        internal List<ESDBIndex> IdxDeleted
        {
            get { return idxDeleted; }
        }
        /// <summary>
        /// Returns the first of IX_dtName, IX_dtName_1, IX_dtName_2, … that is not already a key.
        /// Example: with IX_T and IX_T_1 present, dtName "T" yields IX_T_2.
        /// </summary>
        public string GetIdxName(string dtName)
        {
            int idx = -1;
            bool find = false;
            string result = "";
            string idxPre = string.Format("IX_{0}", dtName);
            while (!find)
            {
                idx++;
                result = idxPre + (idx == 0 ? "" : "_" + idx.ToString());
                find = !this.ContainsKey(result);
            }
            return result;
        }

        /// <summary>
        /// 检查聚集索引，以下三种情况均可：
        /// 1、不存在聚集索引
        /// 2、对象索引名存在，并且为聚集索引
        /// 3、对象索引名不存在，但已经存在聚集索引，此时忽略聚集索引名
        /// </summary>
        /// <param name="idxName"></param>
        /// <returns></returns>
        public bool CheckClustered(ref string idxName)
        {
            // Only the first clustered index found is considered.
            string curClusteredName = "";
            foreach (ESDBIndex idx in this)
            {
                if (idx.IsClustered)
                {
                    curClusteredName = idx.Name;
                    break;
                }
            }
            // The ref parameter is always overwritten with the current clustered name, which is
            // empty when there is none. Example: existing clustered IX_A and idxName IX_B gives
            // false, and idxName becomes IX_A.
            bool result = string.IsNullOrEmpty(curClusteredName) || curClusteredName == idxName;
            idxName = curClusteredName;
            return result;
        }

        /// <summary>
        /// 检查索引名是否在当前表中重复
        /// </summary>
        /// <param name="idxName"></param>
        /// <returns></returns>
        public bool CheckNameUnique(string idxName)
        {
            // 不存在该名称的对象，则没有重复
            if (!this.ContainsKey(idxName))
                return true;
            //对象名存在（在用），但该对象已经标识为删除，则没有重复
            // 因为事务未提交前，不会删除该对象
            return this.Item(idxName).IsDelete;
        }
    }
}
