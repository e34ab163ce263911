/*
 * Keeps the definition and in-memory rows of one database table: a set of fields keyed by
 * lower-cased name, a primary key, alternate unique keys and self-references, plus a record count
 * that every field's value list follows. Callers first call SetTableName, then AddField and AddAk,
 * and only then set or load values, because SetTableName wipes the field definitions. Records come
 * from SetFldValue or from GetList/GetOne, which run through GetRs and GetListFromRs. Per-field
 * filters set by the SetFilter methods become parameterised where clauses in GetWherePartByFilter,
 * which the read methods, UpdateByFilter and Delete use. Saving goes through CheckUnique,
 * FillOneRecordPara and a BeginTrans/CommitTrans/EndTrans cycle, and ends with _MarkSaved so that
 * current values become the new original values.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.XPath;
namespace ES
{
    public class BOTable : BaseDBOperator
    {
        /// <summary>
        /// Separator for every field-name or index list this class splits (flds, fldsInKey, PkFlds,
        /// ps). Lists are lower-cased but not trimmed, so "code, name" looks up " name" and does
        /// not find it.
        /// </summary>
        const char mSplitChar = ',';
        const int mErr_field_not_found = 10100;
        string mTableName;
        string mViewName;
        string mTableAlias;
        string mTableNameDisp;
        /// <summary>
        /// Stays null unless SetTableName gets a non-empty db. Null means TableSpec and ViewSpec
        /// produce a bare bracketed name, and SpecForSql checks it with IsNullOrEmpty.
        /// </summary>
        string mDb;

        /// <summary>
        /// Keyed by the lower-cased field name, while BOFld.FldName keeps the case it was declared
        /// with. Enumerating Values sets the column order in FldNames, ToString, Create and
        /// GetWherePartByPk.
        /// </summary>
        Dictionary<string, BOFld> dicFld;

        bool m_bChanged;

        /// <summary>
        /// Comma-joined lower-case primary key names, in the order AddField received them. An empty
        /// string means the table has no primary key, and CheckUnique and GetWherePartByPk then
        /// skip key matching.
        /// </summary>
        string mPkFlds;
        /// <summary>
        /// Each entry links a field of this same table (Fk) to the field it references (Pk), both
        /// lower-cased, with Prompt as the error code to report. Only Delete reads this list, to
        /// refuse deleting rows that other rows still point to.
        /// </summary>
        List<_BORela> mListRela;
        /// <summary>
        /// Counter that numbers alternate keys. AddAk increments it before use, so the first key
        /// gets id 1.
        /// </summary>
        short mAkNum;
        Dictionary<int, string> dicAkFld;
        /// <summary>
        /// Error code per alternate-key id. A value of 0 makes UnicityCheck fall back to 10104.
        /// </summary>
        Dictionary<int, int> dicAkErrCode;

        string mDftOrderFlds;
        /// <summary>
        /// Number of records. Each field is expected to hold this many values. AddNewRecord,
        /// InsertNewEmptyRecord, RemoveRecord, GetListFromRs and ClearValues keep the two in step.
        /// The public RecordNum setter changes only this counter and leaves the fields untouched.
        /// </summary>
        int mRecordNum;
        /// <summary>获取所有字段共有多少个值</summary>
        public int RecordNum
        {
            get { return mRecordNum; }
            set { mRecordNum = value; }
        }
        /// <summary>获取表名。</summary>
        public string TableName
        {
            get { return mTableName; }
        }
        public string TableSpec
        {
            // Wraps the database and table names in square brackets unless a name already both
            // starts and ends with one. For example, mDb "sales" and table "orders" give
            // "[sales].[orders]". With mDb null the result is just "[orders]".
            get
            {
                string sDb = mDb;
                string sTable = mTableName;
                if (mDb != null)
                {
                    if (!mDb.StartsWith("[") || !mDb.EndsWith("]"))
                        sDb = "[" + mDb + "]";
                }
                if (!mTableName.StartsWith("[") || !mTableName.EndsWith("]"))
                    sTable = "[" + mTableName + "]";
                if (mDb != null)
                    return sDb + "." + sTable;
                else
                    return sTable;
            }
        }
        /// <summary>获取视图名。</summary>
        public string ViewName
        {
            get { return mViewName; }
        }
        public string ViewSpec
        {
            // Builds the same kind of qualified name as TableSpec, but from the view name.
            // SetTableName defaults the view name to the table name, so without an explicit view
            // both properties name the same object.
            get
            {
                string sDb = mDb;
                string sView = mViewName;
                if (mDb != null)
                {
                    if (!mDb.StartsWith("[") || !mDb.EndsWith("]"))
                        sDb = "[" + mDb + "]";
                }
                if (!mViewName.StartsWith("[") || !mViewName.EndsWith("]"))
                    sView = "[" + mViewName + "]";
                if (mDb != null)
                    return sDb + "." + sView;
                else
                    return sView;
            }
        }
        /// <summary>获取表的别名。</summary>
        public string TableAlias
        {
            get { return mTableAlias; }
        }
        /// <summary>获取表的最终用户看到的名称。</summary>
        public string TableNameDisp
        {
            get { return mTableNameDisp; }
        }
        /// <summary>获取该表的所有字段。</summary>
        public Dictionary<string, BOFld> Flds
        {
            get { return dicFld; }
        }
        /// <summary>
        /// Folder where ReadFldValueFromRs writes blob columns that are stored as files. The
        /// constructor starts it at the application base directory.
        /// </summary>
        string mFolderForExport;
        CESEnum_DBMSType mFdsDMBSType;
        /// <summary>
        /// 根据 DBMSType，获取字段的类型
        /// </summary>
        public CESEnum_DBMSType FdsDbmsType
        {
            get { return mFdsDMBSType; }
            set { mFdsDMBSType = value; }
        }
        /// <summary>
        /// 读取Blob字段时，导出文件所在的目录。
        /// </summary>
        internal string FolderForExport
        {
            get { return mFolderForExport; }
            set { mFolderForExport = value; }
        }
        /// <summary>获取主键字段列表。多个字段名之间用逗号分隔。
        /// 若是空字符串，则表明本表无主键。
        /// </summary>
        public string PkFlds
        {
            get { return mPkFlds; }
        }
        /// <summary>获取除了主键外的唯一键个数。如果为0，则无其他唯一键。
        /// </summary>
        public int AkNum
        {
            get { return mAkNum; }
        }
        /// <summary>
        /// 获取指定ID的非主键的唯一键的字段列表。
        /// </summary>
        public Dictionary<int, string> Aks
        {
            get { return dicAkFld; }
        }
        /// <summary>获取该BO是否发生改变。</summary>
        public bool Changed
        {
            get { return m_bChanged; }
        }
        /// <summary>获取该表所在的数据库。</summary>
        public string Db
        {
            get { return mDb; }
        }
        /// <summary>默认的排序字段。</summary>
        public string DftOrderFlds
        {
            get { return mDftOrderFlds; }
            set { mDftOrderFlds = value; }
        }

        public BOTable()
        {
            // Names start as empty strings, not null, because the rest of the class compares them
            // with "" and calls StartsWith on them. mDb is deliberately left null here.
            mTableName = "";
            mViewName = "";
            mTableAlias = "";
            mTableNameDisp = "";
            mPkFlds = "";
            dicAkFld = new Dictionary<int, string>();
            dicAkErrCode = new Dictionary<int, int>();
            dicFld = new Dictionary<string, BOFld>();
            mListRela = new List<_BORela>();
            mDftOrderFlds = "";
            mFolderForExport = AppDomain.CurrentDomain.BaseDirectory;
        }

        /// <summary>
        /// 清楚当前对象，回到init状态。
        /// </summary>
        void ResetToInit()
        {
            // Drops field definitions, alternate-key field lists and relations. mPkFlds, mAkNum,
            // dicAkErrCode and mRecordNum are left as they are.
            dicAkFld.Clear();
            dicFld.Clear();
            mListRela.Clear();
        }

        /// <summary>
        /// Tells FillFldPara which value to read. v is the current value of a record, old is its
        /// original value (as loaded or as passed in oldV), and filter is the field's first filter
        /// value, with the filter operator passed on as the parameter type.
        /// </summary>
        enum UsedValue
        {
            v, old, filter
        }
        /// <summary>
        /// 判断某类型的系统ID是否为字符串类型。
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        bool IsStrSysId(CESEnum_SysId i)
        {
            // The listed system-id kinds are generated as strings through DBHelper.GetSysId_s.
            // Every other kind is treated as an int and generated with DBHelper.GetSysId in
            // FillOneRecordPara.
            bool re = false;
            switch (i)
            {
                case CESEnum_SysId.SysIdTmpId:
                case CESEnum_SysId.SysIdRuleId:
                case CESEnum_SysId.SysIdSesId:
                case CESEnum_SysId.SysIdLogId:
                case CESEnum_SysId.SysIdPiId:
                case CESEnum_SysId.SysIdWiId:
                case CESEnum_SysId.SysIdRcId:
                case CESEnum_SysId.SysIdPicNo:
                case CESEnum_SysId.SysIdLinkNo:
                    re = true;
                    break;
            }


            return re;
        }
        /// <summary>将字段值衔接成字符串。
        /// flds，split，valueOnly分别表示仅列出哪几个字段，其分隔符，以及是否仅显示值。
        /// </summary>
        public string ToString(int index = 0, string flds = "", string split = ",", bool valueOnly = false)
        {
            // Example: fields code and name with default aliases, holding "A1" and "Widget" at
            // record 0, give "code:A1,name:Widget". With valueOnly they give "A1,Widget". With a
            // flds list, output follows that list's order and unknown names are skipped silently.
            string re = "";
            if (flds == "")
            {
                foreach (BOFld f in dicFld.Values)
                {
                    if (re != "")
                        re += split;
                    if (!valueOnly)
                        re += f.FldAlias + ":";
                    re += f.Text(index);
                }
            }
            else
            {
                string[] sFlds = flds.ToLower().Split(mSplitChar);
                for (int i = 0; i < sFlds.Length; i++)
                {
                    if (dicFld.ContainsKey(sFlds[i]))
                    {
                        BOFld f = dicFld[sFlds[i]];
                        if (re != "")
                            re += split;
                        if (!valueOnly)
                            re += f.FldAlias + ":";
                        re += f.Text(index);
                    }
                }
            }
            return re;
        }
        /// <summary>设置该表的表名。</summary>
        public void SetTableName(string tableName, string viewName = "", string tableNameDisp = "", string tableAlias = "", string db = "")
        {
            // Blank display name, alias and view name all fall back to the table name. A blank db
            // keeps whatever database was set earlier. The closing ResetToInit erases every field,
            // so this must be called before AddField, not after.
            this.mTableName = tableName;
            this.mTableNameDisp = tableNameDisp == "" ? tableName : tableNameDisp;
            this.mTableAlias = tableAlias == "" ? tableName : tableAlias;
            this.mViewName = viewName == "" ? tableName : viewName;
            if (db != "")
                this.mDb = db;
            ResetToInit();
        }

        /// <summary>为BO添加一个字段。
        /// isPk:表示是否是主键；sysIdName：为None时不设置，否则保存时为空的字段自动取得系统ID。
        /// </summary>
        public void AddField(string fldName, CLDBCommon.ESDataTypes dataType = CLDBCommon.ESDataTypes.Text,
            string fldNameDisp = "", string fldAlias = "", int strLen = 0, bool isPk = false,
            CESEnum_SysId sysIdName = CESEnum_SysId.none, bool isReadonly = false
            , string fldExpr = "", string selfFk = "", int selfFkPrompt = 0,
            bool isAbstractFld = false, bool blobIsFile = true
            , string dftBlobFileName = "", int dec = 0
            , string innerType = "",
            string collate = "", bool noRead = false, bool isIdentity = false,
            bool dftWhenNull = true, bool noDftOfDatetime = true)
        {
            // A name already present, compared case-insensitively, is ignored without an error, so
            // the first definition of a field wins.
            string sFldName = fldName.ToLower();
            if (dicFld.ContainsKey(sFldName))
                return;
            bool useDftWhenNull = dftWhenNull;
            // With the defaults (dftWhenNull and noDftOfDatetime both true), a DateTime field gets
            // UseDefaultWhenNull = false while, for example, a Text field gets true. Passing
            // noDftOfDatetime false lets DateTime fields keep dftWhenNull.
            if (dftWhenNull && noDftOfDatetime)
            {
                if (dataType == ESDataTypes.DateTime)
                    useDftWhenNull = false;
            }
            BOFld fld;
            fld = new BOFld()
            {
                FldName = fldName,
                DataType = dataType,
                FldNameDisp = fldNameDisp == "" ? fldName : fldNameDisp,
                FldAlias = fldAlias == "" ? fldName : fldAlias,
                ReadOnly = isReadonly,
                SysIdName = sysIdName,
                IsPk = isPk,
                Len = strLen,
                FldExpr = fldExpr == "" ? fldName : fldExpr,
                IsAbstractFld = isAbstractFld,
                BlobIsFile = blobIsFile,
                DftBlobFileName = dftBlobFileName,
                Dec = dec,
                InnerType = innerType,
                Collate = collate,
                NoRead = noRead,
                IsIdentity = isIdentity,
                UseDefaultWhenNull = useDftWhenNull
            };
            dicFld.Add(sFldName, fld);
            // Key order follows the order of the calls. AddField("OrgId", isPk: true) followed by
            // AddField("Code", isPk: true) gives mPkFlds "orgid,code". That order is used when
            // PkFlds is passed to UnicityCheck and to RecAbstract in GetListFromRs.
            if (isPk)
            {
                if (mPkFlds == "")
                    mPkFlds = sFldName;
                else
                    mPkFlds += "," + sFldName;
            }
            // selfFk names the field of this same table that this field refers to. It is stored
            // lower-cased so that Delete can index dicFld with it directly.
            if (selfFk != "")
            {
                mListRela.Add(new _BORela() { Pk = selfFk.ToLower(), Fk = sFldName, Prompt = selfFkPrompt });
            }
        }

        /// <summary>增加一个唯一键的字段列表，可以是多个，如"key1"或"key1,key2"。</summary>
        public bool AddAk(string fldsInKey, int errCode = 0)
        {
            // Every named field is checked before anything is recorded. If any are missing, error
            // 10101 lists all of them and the key is not added. On success the first key gets id
            // 1, the next id 2, and each member field's AkId is set, so a field in two keys keeps
            // the later id.
            string sFldsKey = fldsInKey.ToLower();
            string[] flds = sFldsKey.Split(mSplitChar);
            string sFldsNotExist = "";
            foreach (string s in flds)
            {
                if (!this.dicFld.ContainsKey(s))
                {
                    if (sFldsNotExist != "")
                        sFldsNotExist += ",";
                    sFldsNotExist += s;
                }
            }
            if (sFldsNotExist != "")
            {
                SetErr(10101, CESEnum_ErrType.ESTableError, sFldsNotExist);
                return false;
            }
            mAkNum++;
            dicAkFld.Add(mAkNum, sFldsKey);
            dicAkErrCode.Add(mAkNum, errCode);
            foreach (string s in flds)
            {
                dicFld[s].AkId = mAkNum;
            }
            return true;
        }

        /// <summary>
        /// 新增一条记录。
        /// </summary>
        /// <returns>返回的是刚添加的记录的索引号</returns>
        public int AddNewRecord(int num=1)
        {
            // Each field receives num null values marked as not from the database. The result is
            // the index of the last new record: with 3 records and num = 2, indices 3 and 4 are
            // added and 4 is returned.
            foreach (BOFld f in dicFld.Values)
                f.AddValues(null, false, num);
            mRecordNum +=num;
            return mRecordNum - 1;
        }

        /// <summary>
        /// 在指定位置,前面,或后面插入指定数目的记录。
        /// </summary>
        /// <param name="at">从0开始.无论当前有多少记录，均有效。</param>
        /// <param name="before">表示是要插在指定位置的前面，还是后面。</param>
        /// <param name="num">插入记录数目。</param>
        /// <returns></returns>
        public int InsertNewEmptyRecord(int at, bool before = true, int num = 1)
        {
            // A negative position becomes 0. An empty table simply appends and returns 0.
            // Otherwise a position past the end is clamped to the last record.
            if (at < 0)
                at = 0;
            if (mRecordNum == 0)
            {
                AddNewRecord(num);
                return 0;
            }
            if (at >= mRecordNum)
                at = mRecordNum - 1;
            // The result is the index of the first inserted record. Example: 5 records, at = 10,
            // before = false clamps at to 4 and returns 5, so the new records follow the last one.
            int re = before ? at : at + 1;
            foreach (BOFld f in dicFld.Values)
                f.InsertValues(at, null, before, num);
            mRecordNum += num;
            return re;
        }

        /// <summary>
        /// 在指定位置删除记录。
        /// </summary>
        /// <param name="at">从0开始.无论当前有多少记录，均有效。</param>
        public void RemoveRecord(int at, int num = 1)
        {
            // An empty table is a no-op. The position is clamped into 0..count-1 and num is capped
            // at the record count, and the counter drops by that capped num.
            if (mRecordNum == 0)
                return;
            if (at < 0)
                at = 0;
            if (at > mRecordNum - 1)
                at = mRecordNum - 1;
            if (num > mRecordNum)
                num = mRecordNum;
            foreach (BOFld f in dicFld.Values)
                f.RemoveValues(at, num);
            mRecordNum -= num;
        }
        /// <summary>
        /// 检查字段名fldName（已经转化为小写）是否存在，不存在则抛异常。
        /// </summary>
        /// <param name="fldName"></param>
        void CheckFldName(string fldName)
        {
            // Expects the name already lower-cased, as dicFld keys are. An unknown name raises
            // ESProgException formatted with the field and table names.
            if (!dicFld.ContainsKey(fldName))
                throw new ESProgException(string.Format(
                    eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(1920)
                    , fldName, TableName));
        }
        /// <summary>获取字段的文本值。不能处理Blob字段。</summary>
        public string GetFldText(string fldName, int i = 0)
        {
            string sFldName = fldName.ToLower();
            // FindFld throws ESProgException for an unknown name, so this and the other getters
            // fail loudly rather than returning an empty value.
            BOFld f = FindFld(sFldName);
            return f.Text(i);
        }
        /// <summary>获取字段的值。如果指定的字段为Blob类型，则返回相应的路径。</summary>
        public T GetFldValue<T>(string fldName, int i = 0, bool oldValue = false)
        {
            string sFldName = fldName.ToLower();
            BOFld f = FindFld(sFldName);
            // A stored null yields default(T), for example 0 for int. Otherwise the result is an
            // unboxing cast, so T must match the exact type the field holds, or an
            // InvalidCastException is raised.
            object v = f.Value(i, oldValue);
            if (v == null)
                return default(T);
            return (T)v;
        }
        object GetFldValueObj(string fldName, int i = 0, bool oldValue = false)
        {
            string sFldName = fldName.ToLower();
            BOFld f = FindFld(sFldName);
            // Returns the raw object without a cast. SetFldValue uses it to read the original
            // value of an existing record.
            object v = f.Value(i, oldValue);
            return v;

        }

        /// <summary>
        /// 获取指定字段值的来源问题，用于多记录处理时调用

        /// </summary>
        /// <param name="fldName">字段名.</param>
        /// <param name="i">记录索引，从0开始.</param>
        /// <returns>返回字段值的数据来源，没有时返回空字符串。</returns>
        public string GetFldSource(string fldName, int i = 0)
        {
            string sFldName = fldName.ToLower();
            BOFld f = FindFld(sFldName);
            // The source is whatever object was passed as source to SetFldValue; SetFldBlob passes
            // the file path or string there. When none was set the result is "".
            if (f.Source(i) == null)
                return "";
            return f.Source(i).ToString();
        }

        /// <summary>
        /// 设置字段操作的过滤条件。仅对此一次操作有效。一次性的。默认为=号。当v1为string且v2为null时，则两个均为查询值
        /// </summary>
        public void SetFilter(string fldName, object v, string op = "=", object v1 = null)
        {
            string sFldName = fldName.ToLower();
            // The filter is stored on the field and stays there until ClearFilter or
            // ClearValuesAndFilter removes it.
            CheckFldName(sFldName);
            this.dicFld[sFldName].SetFilter(v, op, v1);
        }

        /// <summary>
        /// 过滤条件: field无 或 field is null/''
        /// </summary>
        public void SetFilterNullOrEmpty(string fldName)
        {
            string sFldName = fldName.ToLower();
            CheckFldName(sFldName);
            // Stores the "<special>" operator with an empty string. GetWherePartByFilter renders
            // "<special>" as an in-list on the column, with this value as a parameter.
            this.dicFld[sFldName].SetFilter("", "<special>");
        }
        /// <summary>
        /// 过滤条件:设置in集合的查询。支持number和string类型。如果values为空，则集合为(NULL)，但notIn=true时，则不过滤。
        /// </summary>
        public void SetFilterIn(string fldName, string values, bool notIn = false, char splitChar = ',')
        {
            // Null or empty values with notIn set add no filter at all. Without notIn, null is
            // turned into "" and becomes a single-value filter.
            if (string.IsNullOrEmpty(values))
            {
                if (notIn)
                {
                    return;
                }
            }
            if (values == null)
                values = "";
            string sFldName = fldName.ToLower();
            string sOp = notIn ? "<specialNotIn>" : "<special>";
            BOFld f = FindFld(sFldName);
            string[] vs = values.Split(splitChar);
            // A single value switches to the "One" operators. "5" gives "<specialOne>", while
            // "1,2,3" gives "<special>" with 1 as the first value and 2 and 3 added after it.
            if (vs.Length == 1)
                sOp = notIn ? "<specialNotInOne>" : "<specialOne>";
            f.SetFilter(ConvertFilterValue(vs[0], f.DataType), sOp);
            for (int i = 1; i < vs.Length; i++)
            {
                f.AddValue2Filter(ConvertFilterValue(vs[i], f.DataType));
            }
        }

        object ConvertFilterValue(string v, CLDBCommon.ESDataTypes dataType)
        {
            // Text and any other unlisted type keep the string as it is. Int, Decimal and DateTime
            // are parsed with TryParse under the current culture, and a value that fails to parse
            // becomes null instead of throwing. For example, "12a" on an Int field becomes null.
            object filterV = null;
            bool converted = false;
            switch (dataType)
            {
                case ESDataTypes.Text:
                    filterV = v;
                    break;
                case ESDataTypes.Int:
                    int intv = 0;
                    converted = int.TryParse(v, out intv);
                    if (converted)
                        filterV = intv;
                    break;
                case ESDataTypes.Decimal:
                    decimal dv = 0;
                    converted = decimal.TryParse(v, out dv);
                    if (converted)
                        filterV = dv;
                    break;
                case ESDataTypes.DateTime:
                    DateTime dtv;
                    converted = DateTime.TryParse(v, out dtv);
                    if (converted)
                        filterV = dtv;
                    break;
                default:
                    filterV = v;
                    break;

            }
            return filterV;
        }

        /// <summary>
        /// 为字段的过滤条件增加一个值。
        /// </summary>
        public void AddValue2Filter(string fldName, object v)
        {
            string sFldName = fldName.ToLower();
            CheckFldName(sFldName);
            this.dicFld[sFldName].AddValue2Filter(v);
        }

        /// <summary>设置一个字段的值。</summary>
        public void SetFldValue(string fldName, object v, int index = 0, bool fromDB = false, object source = null,
            Enum_FldValueState valueState = Enum_FldValueState.normal)
        {
            // If the index lies in 0..RecordNum, the existing original value of that record is
            // kept as oldV. Beyond that range, oldV is v itself when the value comes from the
            // database, so it does not count as a change, and null otherwise.
            object oldV;//若index索引指向的位置已经有值，则取其原值，否则按fromDB决定
            if (index >= 0 && index <= RecordNum)
                oldV = GetFldValueObj(fldName, index, true);
            else
                oldV = fromDB ? v : null;
            SetFldValue(fldName, v, oldV, index, source, valueState);
        }

        /// <summary>
        /// 设置日期时间型字段为数据库的当前日期时间。当调用当前函数前，记录集为空，会创建一个新记录。可以后续Add2DB.
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="index"></param>
        public void SetFldValueCurrentTime(string fldName, int index)
        {
            string sFldName = fldName.ToLower();
            BOFld fld = FindFld(sFldName);
            // A field that is not DateTime raises ESUserInputException 10106, naming the field as
            // "table display name.field display name".
            if (fld.DataType != ESDataTypes.DateTime)
            {
                throw new ESUserInputException(10106, TableNameDisp + "." + fld.FldNameDisp);
            }
            // Stores the DBMS-specific current-time function text from SqlHelper.dbFuncSpec. It is
            // flagged plainText, and FillFldPara forwards that flag as isPlainText to
            // DBHelper.SetCol when the record is saved.
            SetFldValue(fldName, SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, m_oConnState.dbmsType), index, false, null, Enum_FldValueState.plainText);
        }

        /// <summary>设置一个字段的值及其原值。</summary>
        public void SetFldValue(string fldName, object v, object oldV, int index = 0, object source = null,
            Enum_FldValueState valueState = Enum_FldValueState.normal)
        {
            string sFldName = fldName.ToLower();
            BOFld fld = FindFld(sFldName);
            // Setting beyond the end grows the table. With 2 records and index 4, AddNewRecord(4 -
            // (2 - 1)) adds 3 records, giving a count of 5 with index 4 valid. With 0 records and
            // index 0, one record is added.
            if (index >= mRecordNum)
            {//允许指定索引来设置，如果当前索引超出记录数，则中间的记录需要都填充。
                AddNewRecord(index - (mRecordNum - 1));
            }
            fld.SetValue(v, oldV, index, source, valueState);
        }
        /// <summary>
        /// 设置Blob字段值
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="source">文件路径或字符串</param>
        /// <param name="index"></param>
        public void SetFldBlob(string fldName, string source, int index = 0)
        {
            string sFldName = fldName.ToLower();
            BOFld fld = FindFld(sFldName);
            // A non-Blob field raises ESProgException. The field value itself is set to "" and the
            // path or text goes in as the source, which FillBlobPara later reads when saving.
            if (fld.DataType != ESDataTypes.Blob)
                throw new ESProgException(string.Format(
                    eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2058),
                    fldName, TableName));
            SetFldValue(sFldName, "", index, false, source);
        }

        /// <summary>返回所有字段名列表。</summary>
        public string FldNames(EnumFldPrefix fldPrefix = EnumFldPrefix.none, bool asAlias = false, bool useFldExpr = false, bool excludeReadOnly = false, 
            bool pkOnly = false, string flds = "", bool dispNameAsAlias = false
            , bool abstractOnly = false, bool includeNoRead = false, bool addBracket = false)
        {
            StringBuilder fldstr = new StringBuilder();
            bool first = true;
            // The prefix uses the raw table, view or alias name followed by a dot; only the field
            // part gets brackets, and only when addBracket is set. For example, alias "t" with
            // addBracket gives "t.[Code]".
            string prefix = "";
            switch (fldPrefix)
            {
                case EnumFldPrefix.tableName:
                    prefix = TableName + ".";
                    break;
                case EnumFldPrefix.viewName:
                    prefix = ViewName + ".";
                    break;
                case EnumFldPrefix.tableAlias:
                    prefix = TableAlias + ".";
                    break;
            }
            string fieldIntact = "";
            // In the explicit-list branch every name must exist (FindFld throws). The
            // excludeReadOnly, pkOnly, abstractOnly and includeNoRead switches are ignored, and
            // the output keeps the list's order.
            if (flds != "")
            {
                string[] fdsName = flds.ToLower().Split(mSplitChar);
                BOFld f;
                for (int i = 0; i < fdsName.Length; i++)
                {
                    f = FindFld(fdsName[i]);
                    if (i > 0)
                        fldstr.Append(",");
                    fieldIntact = prefix + (addBracket ? ("[" + f.FldName + "]") : f.FldName);
                    // This branch compares FldExpr with FldName as written, while the full-list
                    // branch below compares DBHelper._pureFldName(FldExpr). Because AddField
                    // defaults FldExpr to the field name, a field without an expression prints its
                    // plain name.
                    if (useFldExpr && f.FldExpr != f.FldName)
                        fldstr.Append(f.FldExpr);
                    else
                        fldstr.Append(fieldIntact);
                    // AddField defaults FldAlias to the field name, so whenever asAlias is set an
                    // " as ..." part is usually added. dispNameAsAlias switches it to the display
                    // name, as GetRs requests.
                    if (asAlias && f.FldAlias != "")
                        fldstr.Append(" as " + (dispNameAsAlias ? f.FldNameDisp : f.FldAlias) + "");
                }
            }
            else
            {
                // A field appears only if it passes all four switches. Example: Code, Name
                // (ReadOnly) and Memo (NoRead). With excludeReadOnly the result is "Code"; adding
                // includeNoRead gives "Code,Memo". With no arguments it is "Code,Name".
                foreach (BOFld f in dicFld.Values)
                {
                    if (!excludeReadOnly || !f.ReadOnly)
                    {
                        if (!pkOnly || f.IsPk)
                        {
                            if (!abstractOnly || f.IsAbstractFld)
                            {
                                if (!f.NoRead || includeNoRead)
                                {
                                    if (!first)
                                        fldstr.Append(",");
                                    fieldIntact = prefix + (addBracket ? ("[" + f.FldName + "]") : f.FldName);
                                    if (useFldExpr && DBHelper._pureFldName(f.FldExpr) != f.FldName)
                                        fldstr.Append(f.FldExpr);
                                    else
                                        fldstr.Append(fieldIntact);
                                    if (asAlias && f.FldAlias != "")
                                        fldstr.Append(" as " + (dispNameAsAlias ? f.FldNameDisp : f.FldAlias) + "");
                                    first = false;
                                }
                            }
                        }
                    }
                }
            }
            return fldstr.ToString();
        }
        /// <summary>
        /// 清除过滤条件。
        /// </summary>
        public void ClearFilter()
        {
            foreach (BOFld f in dicFld.Values)
            {
                f.ClearFilter();
            }
        }
        /// <summary>清除所有字段的所有值。</summary>
        public void ClearValues()
        {
            // Keeps all filters. The record count goes to 0 and the changed flag is cleared.
            foreach (BOFld f in dicFld.Values)
            {
                f.ClearValues();
            }
            mRecordNum = 0;
            m_bChanged = false;
        }
        /// <summary>清除和字段的所有值和过滤条件</summary>
        public void ClearValuesAndFilter()
        {
            // Same as ClearValues followed by ClearFilter, done in a single pass over the fields.
            foreach (KeyValuePair<string, BOFld> kv in dicFld)
            {
                kv.Value.ClearValues();
                kv.Value.ClearFilter();
            }
            mRecordNum = 0;
            m_bChanged = false;
        }

        /// <summary>
        /// 将内存中的记录作为新记录写入数据库表
        /// </summary>
        /// <param name="index">-1时全部写，否则仅写一条</param>
        /// <param name="flds">存储哪些字段，为空时存储所有非只读字段</param>
        /// <param name="checkUnique"></param>
        /// <param name="useTrans"></param>
        /// <returns></returns>
        public bool Add2DB(int index = -1, string flds = "", bool checkUnique = true, int useTrans = -1)
        {
            // With -1, records are written in index order, one BeginTrans/CommitTrans cycle each.
            // The && short-circuits, so after the first failure the remaining records are not
            // attempted at all; records written before it are not undone here.
            if (index == -1)
            {

                bool b = true;
                for (int i = 0; i < mRecordNum; i++)
                {
                    b = b && _AddRecord2DB(i, flds, checkUnique, useTrans);
                }
                return b;
            }
            else
                return _AddRecord2DB(index, flds, checkUnique, useTrans);
        }
        /// <summary>
        /// 将内存中的一条记录作为新记录写入数据库表
        /// </summary>
        /// <param name="index">记录索引</param>
        /// <param name="flds">存储哪些字段</param>
        /// <param name="checkUnique"></param>
        /// <param name="useTrans"></param>
        /// <returns></returns>
        protected bool _AddRecord2DB(int index = 0, string flds = "", bool checkUnique = true, int useTrans = -1)
        {
            bool bTrans = false;
            try
            {
                if (checkUnique)
                {
                    // The uniqueness check runs against the values in memory before any system id
                    // is generated below, and a conflict returns false with the error already
                    // recorded.
                    if (!CheckUnique(index, false))
                        return false;
                }
                cESParams s_params = new cESParams();
                cESParams s_blobcollection = new cESParams();
                // By default every field that is not read-only is written, including NoRead
                // fields. FillOneRecordPara then also skips identity fields.
                string sFlds = flds == "" ? FldNames(excludeReadOnly: true, includeNoRead: true) : flds;
                if (!FillOneRecordPara(sFlds, ref s_params, ref  s_blobcollection, index
                    , UsedValue.v, true))
                    return false;
                BeginTrans(ref bTrans);
                if (useTrans != -1)
                    m_oDba.InsertTable(TableName, s_params, mDb,
                        default(string), useTrans);
                else
                    m_oDba.InsertTable(TableName, s_params, mDb,
                        default(string));
                if (s_blobcollection.count > 0)//有些数据库不支持无记录时更新blob字段，因为无法定位是哪条记录,所以前面要插入，此处更新再填充.
                {
                    cESParams s_where = new cESParams();
                    // The blob update finds the row by the current primary key values of this
                    // record. Without primary key fields the where part and its parameters are
                    // empty.
                    GetWherePartByPk(ref s_where, EnumFldPrefix.none, false, index);
                    m_oDba.SetBlob(TableName, s_blobcollection, s_where, Db);
                }
                CommitTrans(ref bTrans);
                // Refreshing the original values means a later Update2DB finds this row through
                // its newly saved key values.
                _MarkSaved(index);
                return true;
            }
            catch (Exception err)
            {
                // Any exception, including ones from InsertTable or SetBlob, is turned into the
                // object's error state and false. The finally block still ends the transaction.
                SetErr(err);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>将内存记录更新到数据库中。</summary>
        /// <param name="index">数据在内存中的索引，如果为-1，则保存全部记录。</param>
        /// <param name="keyFlds">用于和数据库记录匹配的字段，如a,b。如果为空，则使用表的主键。
        /// </param>
        public bool Update2DB(int index = -1, string keyFlds = "", string flds = "")
        {
            bool b = true;
            if (index == -1)
            {
                // Same short-circuit rule as Add2DB: a failed record stops the loop and leaves
                // later records unsaved.
                for (int i = 0; i < mRecordNum; i++)
                {
                    b = b && _UpdateRecord2DB(i, keyFlds, flds);
                }
            }
            else
                b = _UpdateRecord2DB(index, keyFlds, flds);
            return b;
        }
        /// <summary>
        /// 使用字段的过滤条件来更行
        /// </summary>
        /// <param name="flds">空：更新所有非只读字段</param>
        public bool UpdateByFilter(string flds = "", int useTrans = -1)
        {
            bool bTrans = false;
            try
            {
                cESParams s_wheres = new cESParams();
                // Filters on all fields decide which rows change. The returned where text is not
                // kept; only the parameter collection goes to SetBlob and UpdateTable.
                GetWherePartByFilter(ref s_wheres, EnumFldPrefix.none);
                if (s_wheres == null)
                    return false;
                string sFlds = flds == "" ? FldNames(excludeReadOnly: true, includeNoRead: true) : flds;
                cESParams s_params = new cESParams();
                cESParams s_blobcollection = new cESParams();
                // New values always come from record 0, so one set of values is applied to every
                // row the filter matches.
                if (!FillOneRecordPara(sFlds, ref s_params, ref  s_blobcollection
                    , 0, UsedValue.v, true))
                {
                    return false;
                }
                BeginTrans(ref bTrans);
                // Blob columns are written before the row update, inside the same transaction, and
                // a SetBlob failure aborts the update with ESDBException.
                if (s_blobcollection.count > 0)
                {
                    if (!m_oDba.SetBlob(TableName, s_blobcollection, s_wheres))
                        throw new ESDBException(m_oDba.errDescription);
                }
                if (useTrans != -1)
                    m_oDba.UpdateTable(TableName, s_params, s_wheres, mDb,
                        default(string), useTrans);
                else
                    m_oDba.UpdateTable(TableName, s_params, s_wheres, mDb,
                        default(string));
                return CommitTrans(ref bTrans);
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 保存内存记录表中指定的记录到数据库中去。
        /// </summary>
        /// <param name="index"></param>
        /// <param name="keyFlds"></param>
        /// <param name="flds">空：更新所有非只读字段</param>
        /// <returns></returns>
        bool _UpdateRecord2DB(int index = 0, string keyFlds = "", string flds = "")
        {
            // Rows are matched on the primary key unless keyFlds is given.
            string sFlds = keyFlds == "" ? mPkFlds : keyFlds;
            bool bTrans = false;
            try
            {
                cESParams s_wheres = new cESParams();
                if (sFlds != "")
                    s_wheres = BuildWhereParasFromFldValues(sFlds, UsedValue.old, index);
                if (s_wheres == null)//sFlds不为空但存在找不到的字段
                    return false;
                string sFlds_ = flds == "" ? FldNames(excludeReadOnly: true, includeNoRead: true) : flds;
                cESParams s_params = new cESParams();
                cESParams s_blobcollection = new cESParams();
                if (!FillOneRecordPara(sFlds_, ref s_params, ref  s_blobcollection
                    , index, UsedValue.v, true))
                {
                    return false;
                }
                BeginTrans(ref bTrans);
                if (s_blobcollection.count > 0)
                {
                    if (!m_oDba.SetBlob(TableName, s_blobcollection, s_wheres))
                        throw new ESDBException(m_oDba.errDescription);
                }
                // When only blob fields changed, no row update is issued at all.
                if (s_params.count > 0)
                    m_oDba.UpdateTable(TableName, s_params, s_wheres, mDb);
                CommitTrans(ref bTrans);
                // Refreshing the originals lets the next update match on the key values just
                // saved.
                _MarkSaved(index);
                return true;
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>
        /// 删除记录。若关联表中存在引用这些记录的数据，则不删除。
        /// </summary>
        /// <param name="byFilter">true：按过滤条件删除；false：按第index条记录的主键删除</param>
        /// <param name="index">byFilter==false时删除第index行</param>
        public bool Delete(bool byFilter = true, int index = 0, int useTrans = -1)
        {
            CLDBCommon.IESRecordset s_record = null;
            bool bTrans = false;
            try
            {
                string s_where = "";
                cESParams s_params = new cESParams();
                // Both forms prefix columns with the table name. The primary-key form covers only
                // record index.
                if (byFilter)
                {
                    s_where = GetWherePartByFilter(ref s_params, EnumFldPrefix.tableName);
                }
                else
                {
                    s_where = GetWherePartByPk(ref s_params, EnumFldPrefix.tableName, false, index);
                }
                // Before deleting, any self-references are checked: rows that still point at the
                // rows being deleted block the whole delete.
                if (mListRela.Count > 0)
                {
                    string strQry = "";
                    string strFields = "";
                    string fkFld = "";
                    string pkFld = "";
                    string strJoin = "";
                    int errNo = 0;
                    for (int i = 0; i < mListRela.Count; i++)
                    {
                        fkFld = mListRela[i].Fk;
                        pkFld = mListRela[i].Pk;
                        // errNo is overwritten on each pass, so the error code reported is the
                        // Prompt of the last relation in the list.
                        errNo = mListRela[i].Prompt;
                        if (i > 0)
                        {
                            strFields += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2286);
                            strJoin += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2292);
                        }
                        // For each relation the query selects the referencing field, labelled with
                        // its display name, and adds a condition built from the Fk field, the
                        // table name and the Pk field.
                        strFields = strFields + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2306) + fkFld
                            + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2318) + dicFld[fkFld].FldNameDisp;
                        strJoin = strJoin + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2330) + fkFld
                            + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2342) + mTableName
                            + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2348) + pkFld;
                    }
                    if (s_where != "")
                        strJoin = strJoin + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2354) + s_where
                            + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2370);
                    // The check query names TableSpec twice in its from part and is built with the
                    // SQL Server dialect whatever the connection's DBMS is.
                    strQry = SqlHelper.MakeSql(strFields, TableSpec + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2376) + TableSpec
                        , strJoin, "", false, false, 0, DBMSTypes.SQLServer);
                    s_record = m_oDba.ExecQuery(strQry, s_params);
                    string sMessage = "";//不能删除的信息
                    // Each blocking row is summarised with DBHelper.RecAbstract, and the summaries
                    // are joined into one message.
                    while (!s_record.eof)
                    {
                        if (sMessage != "")
                            sMessage += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2396);
                        sMessage += DBHelper.RecAbstract(s_record, 0, 0);
                        s_record.MoveNext();
                    }
                    s_record.Close();
                    if (sMessage != "")
                    {
                        // A relation whose Prompt is 0 falls back to error 10103.
                        if (errNo == 0)
                            errNo = 10103;
                        SetErr(errNo, CESEnum_ErrType.ESInDataError, sMessage);
                        return false;
                    }
                }
                BeginTrans(ref bTrans);
                string tempsql = "";
                // The delete statement depends on the DBMS and on the form of the table name; only
                // the non-Access branches after Oracle add SpecForSql.
                if (m_oDba.DBMSType == DBMSTypes.Access)
                {
                    tempsql = eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2404) + TableName;
                }
                else if (DBHelper.IsOracle(FdsDbmsType))
                {
                    tempsql = eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2432) + TableName;
                    // The where part was built with table-name prefixes, and this branch removes
                    // the table name plus the text that follows it from those conditions.
                    s_where = s_where.Replace(TableName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2460), "");
                }
                else if (TableName.StartsWith(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2466))
                   && TableName.EndsWith(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2472)))
                {
                    tempsql = eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2478) + TableName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2496) + SpecForSql(false, true);
                }
                else
                {
                    tempsql = eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2512) + TableName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2532) + SpecForSql(false, true);
                }
                // With no filter (or no records for the primary-key form) no where part is
                // appended.
                if (!string.IsNullOrEmpty(s_where))
                    tempsql += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2550) + s_where;
                if (useTrans != -1)
                    m_oDba.ExecSql(ref tempsql, s_params, default(string), false, useTrans);
                else
                    m_oDba.ExecSql(ref tempsql, s_params);
                bool b = CommitTrans(ref bTrans);
                // Only a delete by primary key also removes the record from memory. After a delete
                // by filter the in-memory records are left untouched.
                if (b && !byFilter)
                    RemoveRecord(index);
                return b;
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
            finally
            {
                // The relation check recordset is disposed even when an exception ended the method
                // early.
                if (s_record != null)
                    s_record.Dispose();
                EndTrans(bTrans);
            }
        }
        /// <summary>
        /// 列出所有记录使用的单个字段以逗号分隔，主要用于前端带入请求参数，这样避免多次往返
        /// </summary>
        /// <param name="ps">以逗号分隔的记录索引，为空时列出所有记录</param>
        /// <returns></returns>
        public string LinkFldValue(string fldName, string ps = "", string splitChar = ",")
        {
            // Example: a field holding 1, 2 and 3 gives "1,2,3". With ps "0,2" it gives "1,3". The
            // index list is always split on a comma, while splitChar only joins the output.
            if (RecordNum == 0)
                return "";
            string re = "";
            if (ps == "")
            {
                for (int i = 0; i < mRecordNum; i++)
                {
                    if (i > 0)
                        re += splitChar;
                    re += GetFldText(fldName, i);
                }
            }
            else
            {
                int[] indexs = Pubfunc.ToIntArray(ps, mSplitChar);
                for (int i = 0; i < indexs.Length; i++)
                {
                    if (i > 0)
                        re += splitChar;
                    re += GetFldText(fldName, indexs[i]);
                }
            }
            return re;
        }
        /// <summary>创建表。useTrans传入-1时，表示不用事务，其他值时，表示使用哪个序号的事务，请先外部调用BeginTrans获得。</summary>

        public bool Create(bool dropIfExists = false, int useTrans = -1)
        {
            bool bTrans = false;
            try
            {
                // With no fields defined, the exception thrown here is caught below and turned
                // into an error and a false result.
                if (dicFld.Count == 0)
                {
                    throw new ESProgException(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2568) + TableName);
                }
                string sSql = "";
                BeginTrans(ref bTrans);
                // When asked to, the table is dropped inside the same try. A Drop failure ends
                // creation with false, and a Drop exception is reported through the catch below.
                if (dropIfExists)
                    if (!this.Drop(useTrans))
                        return false;
                if (m_oDba.DBMSType == DBMSTypes.Access)
                {
                    sSql = string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2616), TableName);
                }
                else
                {
                    // Outside Access the table name is bracketed the SQL Server way.
                    sSql = string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2680), SqlHelper.AddSquareBrackets(TableName, CESEnum_DBMSType.esDsSqlServer));
                }
                sSql = sSql + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2784);
                bool bFirst = true;
                foreach (BOFld bo in dicFld.Values)
                {
                    if (!bFirst)
                        sSql += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2790);
                    // Each column uses InnerType as given if it is set, and otherwise the type
                    // derived by DBHelper.InnerType from the DBMS, data type, length, decimals and
                    // identity flag. Primary-key or identity columns get one suffix and other
                    // columns another, and Access identity columns get an extra one.
                    sSql += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2796) + bo.FldName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2802)
                        + (string.IsNullOrEmpty(bo.InnerType) ? DBHelper.InnerType(m_oDba.DBMSType, bo.DataType, bo.Len, bo.Dec, bo.IsIdentity) : bo.InnerType)
                        + (string.IsNullOrEmpty(bo.Collate) ? "" : " collate" + bo.Collate)
                        + ((bo.IsPk || bo.IsIdentity) ? eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2830) : eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2816))
                        + ((bo.IsIdentity && m_oDba.DBMSType == DBMSTypes.Access) ?
                           eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2852) : "");
                    if (bFirst)
                        bFirst = false;
                }
                // A primary key clause listing mPkFlds is added only when the table has key
                // fields.
                if (!string.IsNullOrEmpty(mPkFlds))
                {
                    sSql += string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2908),
                        mPkFlds);
                }
                sSql += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2946);
                if (useTrans != -1)
                    m_oDba.ExecSql(ref sSql, null, default(string), false, useTrans);
                else
                    m_oDba.ExecSql(ref sSql, null);
                bool tb = CommitTrans(ref bTrans);
                // A failed commit copies the accessor's error text and number into this object's
                // error state.
                if (!tb)
                    SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
                return tb;
            }
            catch (Exception err)
            {
                SetErr(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2952) + err.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>删除表。</summary>
        public bool Drop(int useTrans = -1)
        {
            // Unlike Create, Drop has no catch: exceptions from ExecSql reach the caller, although
            // EndTrans still runs.
            bool bTrans = false;
            try
            {
                string sSql = "";
                CLDBCommon.DBMSTypes type = m_oDba.DBMSType;
                // The statement text depends on whether the DBMS is Access and on how the table
                // name starts.
                if (type == CLDBCommon.DBMSTypes.Access)
                {
                    sSql = string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(2988)
                    , TableName);
                }
                else if (TableName.StartsWith(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3040)))
                {
                    sSql = string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3046)
                    , TableName);
                }
                else
                {
                    sSql =
                   string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3246)
                    , TableName);
                }
                cESParams s_cnn = new cESParams();
                BeginTrans(ref bTrans);
                if (useTrans != -1)
                    m_oDba.ExecSql(ref sSql, s_cnn, default(string), false, useTrans);
                else
                    m_oDba.ExecSql(ref sSql, s_cnn);
                bool tb = CommitTrans(ref bTrans);
                if (!tb)
                    SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
                return tb;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        /// <summary>创建索引。</summary>
        public bool CreateIndex(string idxName, string idxFlds
            , bool isUnique = false, bool clustered = false)
        {
            // Exceptions propagate to the caller, as in Drop. ExecSql is called without a
            // transaction number.
            bool bTrans = false;
            try
            {
                string sSql = "";
                CLDBCommon.DBMSTypes type = m_oDba.DBMSType;
                // The Access branch takes only the index name, table and field list, so isUnique
                // and clustered have no effect there.
                if (type == CLDBCommon.DBMSTypes.Access)
                {
                    sSql = string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3354)
                        , idxName, TableName, idxFlds);
                }
                else
                {
                    sSql =
                       string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3444),
                        isUnique ? eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3544) : "",
                        clustered ? eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3560) : "",
                        idxName, TableName, idxFlds);
                }
                cESParams s_cnn = new cESParams();
                BeginTrans(ref bTrans);
                m_oDba.ExecSql(ref sSql, s_cnn);
                bool tb = CommitTrans(ref bTrans);
                if (!tb)
                    SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
                return tb;
            }
            finally
            {
                EndTrans(bTrans);
            }
        }

        void SetBlobPara(ref cESParams ps, string key, string source, bool isFile = true, bool isNull = false)
        {
            try
            {
                // Each blob is appended at the current end of the collection.
                int o = ps.count;
                // In file mode a non-empty source must be an existing file, and an empty source
                // stores a null blob. In string mode the text is passed with the caller's null
                // flag.
                if (isFile)
                    if (source != "")
                    {
                        if (System.IO.File.Exists(source))
                            ps.SetBlob(o, key, source, false);
                        else
                            throw new Exception(string.Format(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3582), source));
                    }
                    else
                        ps.SetBlob(o, key, "", true);
                else
                    ps.SetBlobStr(o, key, source, isNull);
            }
            catch (Exception err)
            {
                // Any failure is rethrown as a plain Exception with a prefixed message, so the
                // caller sees only the message, not the original exception type.
                throw new Exception(eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3642) + err.Message);
            }
        }
        /// <summary>
        /// Fields that are not Blob are ignored. The source must be set for the record, for example
        /// by SetFldBlob, because it is read with ToString, and a null source throws
        /// NullReferenceException, which the save methods report through SetErr.
        /// </summary>
        void FillBlobPara(ref cESParams ps, BOFld fld, int index)
        {
            if (fld.DataType != ESDataTypes.Blob)
                return;
            string sVal = "";
            sVal = fld.Source(index).ToString();
            SetBlobPara(ref ps, fld.FldName, sVal, fld.BlobIsFile, fld.IsNull(index));
        }

        void SetParaCol(ref cESParams ps, string key, object v, CLDBCommon.ESDataTypes dataType,
            bool IsNull = false, string paraType = null, bool isPlainText = false)
        {
            DBHelper.SetCol(ref ps, key, v, dataType, IsNull, paraType, isPlainText);
        }

        void FillFldPara(ref cESParams ps, BOFld f, UsedValue usedValue = UsedValue.v, int index = 0)
        {
            // Chooses the current value, the original value, or the first filter value with its
            // operator as the parameter type.
            object fldV = "";
            string paraType = "";
            switch (usedValue)
            {
                case UsedValue.v:
                    fldV = f.Value(index);
                    break;
                case UsedValue.old:
                    fldV = f.Value(index, true);
                    break;
                case UsedValue.filter:
                    fldV = f.Filter.val1;
                    paraType = f.Filter.op;
                    break;
            }
            // For current Text values, null becomes "" so the column stores an empty string.
            if (usedValue == UsedValue.v && f.DataType == ESDataTypes.Text && fldV == null)
                fldV = "";//若不设置为空字符串的话，到数据库中表示的是NULL而不是''

            // For current values the field's own null flag also counts. For original and filter
            // values only a null object marks the parameter as null, and only current values can
            // be plain text.
            bool IsNull = usedValue == UsedValue.v ? f.IsNull(index) || fldV == null : fldV == null;
            bool isPlainText = usedValue == UsedValue.v ? f.IsPlainText(index) : false;
            string fldName = f.FldName;
            // The parameter key is the bracketed field name, for example "code" becomes "[code]",
            // while "[order]" is kept as it is.
            if (!fldName.StartsWith("[") || !fldName.EndsWith("]"))
                fldName = "[" + fldName + "]";
            SetParaCol(ref ps, fldName, fldV, f.DataType,
            IsNull, paraType, isPlainText);
        }

        /// <summary>
        /// Unlike FillFldPara, the key is the bare field name and no null flag or plain-text flag
        /// is passed. UnicityCheck uses it for the new key values.
        /// </summary>
        void _Fill1FldPara(ref cESParams ps, BOFld f, int index = 0, bool old = false)
        {
            object fldV = f.Value(index, old);
            SetParaCol(ref ps, f.FldName, fldV, f.DataType);
        }

        /// <summary>
        /// 判断索引等于index的记录中，指定字段的当前值与原值是否不同。
        /// </summary>
        bool HasSomethingChanged(string fldName, int index = 0)
        {
            // An empty list means nothing changed. Null and "" count as equal, and other values
            // are compared with Equals on the boxed objects, so values of different runtime types
            // differ. Every name must exist, or the dictionary indexer throws.
            if (fldName == "")
                return false;
            bool bo = false;
            string[] srs = fldName.ToLower().Split(mSplitChar);
            BOFld fld;
            for (int i = 0; i < srs.Length; i++)
            {
                fld = dicFld[srs[i]];
                object v = fld.Value(index, false);
                object ov = fld.Value(index, true);
                if (v == null)
                    v = "";
                if (ov == null)
                    ov = "";
                if (!v.Equals(ov))
                {
                    bo = true;
                    break;
                }
            }

            return bo;
        }
        internal bool UnicityCheck(string fldsInKey, int index = 0, bool checkInView = false
            , int errCode = 0)
        {
            string[] fldsName;
            cESParams ps = new cESParams();
            CLDBCommon.IESRecordset rsByKey = null;
            BOFld fld;
            string checkPrompt = "";
            string sFldsWhere = "";
            string sOldWhere = "";
            string sqlCheck = "";
            try
            {
                // An unchanged key needs no database check. For example, a loaded record whose
                // code is still "A1" returns true without a query.
                if (!HasSomethingChanged(fldsInKey, index))
                    return true;
                fldsName = fldsInKey.ToLower().Split(mSplitChar);
                for (int i = 0; i < fldsName.Length; i++)
                {
                    if (i > 0)
                    {
                        checkPrompt += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3720);
                        sFldsWhere += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3728);
                    }
                    fld = dicFld[fldsName[i]];
                    // A key containing a read-only field is accepted without checking unless the
                    // check runs against the view.
                    if (fld.ReadOnly && !checkInView)
                        return true;
                    _Fill1FldPara(ref ps, fld, index, false);
                    sFldsWhere = sFldsWhere + fld.FldName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3742);
                    // The prompt collects "display name=value" pairs for the error message.
                    checkPrompt = checkPrompt + fld.FldNameDisp + "=" + fld.Text(index);
                }
                for (int i = 0; i < fldsName.Length; i++)
                {
                    if (i > 0)
                        sOldWhere += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3750);
                    fld = dicFld[fldsName[i]];
                    // Original values that are null get a condition without a parameter. The
                    // others add a parameter whose name has a random number appended, so it does
                    // not clash with the parameter already added for that field's new value.
                    if (fld.Value(index, true) == null)
                        sOldWhere = sOldWhere + fld.FldName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3764);
                    else
                    {
                        SetParaCol(ref ps, fld.FldName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3784) + Pubfunc.RandomNo(),
                            fld.Value(index, true), fld.DataType);
                        sOldWhere = sOldWhere + fld.FldName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3790);
                    }
                }
                // The query selects only the first key field, from the view or the table, and
                // joins the new-value conditions and the original-value conditions into one where
                // part.
                sqlCheck = SqlHelper.MakeSql(fldsName[0], checkInView ? ViewSpec : TableSpec,
                    sFldsWhere + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3798) + sOldWhere + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3822),
                    "", false, false, 0, DBMSTypes.SQLServer);
                rsByKey = m_oDba.ExecQuery(sqlCheck, ps);
                // Any row found means a conflict: error errCode, or 10104 when errCode is 0, is
                // recorded with the prompt.
                if (!rsByKey.eof)
                {
                    errCode = errCode == 0 ? 10104 : errCode;
                    SetErr(errCode, CESEnum_ErrType.ESInDataError, checkPrompt);
                    return false;
                }
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
            finally
            {
                // The recordset is disposed on every path, including the early returns inside the
                // try.
                if (rsByKey != null)
                    rsByKey.Dispose();
            }
            return true;
        }
        /// <summary>
        /// 检查对象的唯一性键（包括主键）是否有冲突。若有，则记录错误并返回false。
        /// </summary>
        public bool CheckUnique(int index = 0, bool checkInView = false)
        {
            // The primary key is checked first and always against the table. Alternate keys follow
            // in the order their ids are enumerated, each with its own error code and the caller's
            // checkInView, and the loop stops at the first conflict.
            bool check = true;
            if (mPkFlds != "")//有些表没有主键
            {
                check = UnicityCheck(PkFlds, index, false);
            }
            if (!check)
                return false;
            if (mAkNum > 0)
            {
                int ec = 0;
                foreach (int i in Aks.Keys)
                {
                    ec = 0;
                    if (dicAkErrCode.ContainsKey(i))
                        ec = dicAkErrCode[i];
                    check = UnicityCheck(dicAkFld[i], index, checkInView, ec);
                    if (!check)
                        break;
                }
            }
            return check;
        }

        /// <summary>
        /// Refreshes each field's value at index so that its original value becomes the current
        /// one, and clears the changed flag. The save methods call it after a successful commit.
        /// </summary>
        public void _MarkSaved(int index = 0)
        {
            foreach (BOFld fld in dicFld.Values)
                fld.Refresh(index);
            m_bChanged = false;
        }

        /// <summary>
        /// 根据以逗号分隔的字段，生成where条件的参数。Blob字段被跳过。
        /// </summary>
        /// <param name="fldsInKey"></param>
        /// <param name="usedValue">使用字段的当前值、原值或过滤值</param>
        /// <returns>存在找不到的字段时返回null</returns>
        cESParams BuildWhereParasFromFldValues(string fldsInKey, UsedValue usedValue = UsedValue.filter, int index = 0
            )
        {
            cESParams ps = new cESParams();
            string[] flds = fldsInKey.ToLower().Split(mSplitChar);
            BOFld f;
            foreach (string s in flds)
            {
                // An unknown name records ESProgException 10101 and returns null. _UpdateRecord2DB
                // relies on that null to stop.
                if (!this.dicFld.TryGetValue(s, out f))
                {
                    SetErr(new ESProgException(10101, s));
                    return null;
                }
                // Blob fields cannot be compared in a where clause, so they are left out.
                if (f.DataType == ESDataTypes.Blob)
                    continue;
                FillFldPara(ref ps, f, usedValue, index);
            }


            return ps;
        }
        /// <summary>
        /// 从对象中获取字段名和字段值，填入ps；二进制大对象放入blobParams。系统ID字段为空时先取得新值。
        /// </summary>
        /// <param name="fldsInKey">以逗号分隔的字段名</param>
        /// <returns></returns>
        bool FillOneRecordPara(string fldsInKey, ref cESParams ps, ref cESParams blobParams, int index = 0
            , UsedValue usedValue = UsedValue.v, bool hasSysIdFlds = true)
        {
            string[] flds = fldsInKey.ToLower().Split(mSplitChar);
            BOFld f;
            object o = null;
            foreach (string s in flds)
            {
                if (!this.dicFld.TryGetValue(s, out f))
                {
                    SetErr(new ESProgException(10101, s));
                    return false;
                }
                // Identity columns are left out, because the database fills them.
                if (f.IsIdentity)//自增的，在DB端填充。
                    continue;
                // An empty system-id field is given a new id before its value is read, and that id
                // is stored in the record, so the caller can read it after Add2DB. String kinds
                // count null or "" as empty; int kinds count null or 0 and need an int stored in
                // the field.
                if (hasSysIdFlds && f.SysIdName != CESEnum_SysId.none)
                {
                    o = f.Value(index);
                    if (IsStrSysId(f.SysIdName))
                    {
                        if (o == null || (string)o == "")
                        {
                            f.SetValue(DBHelper.GetSysId_s(m_oDba, f.SysIdName, 1), index);
                        }
                    }
                    else
                    {
                        if (o == null || (int)o == 0)
                        {
                            f.SetValue(DBHelper.GetSysId(m_oDba, f.SysIdName, 1), index);
                        }
                    }
                }
                // Blobs go into the separate collection so that the callers can write them through
                // SetBlob, while every other field becomes a normal column parameter.
                if (f.DataType == ESDataTypes.Blob)
                {
                    FillBlobPara(ref blobParams, f, index);
                }
                else
                    FillFldPara(ref ps, f, usedValue, index);
            }
            return true;
        }


        /// <summary>根据主键和当前对象的字段值产生where子句。结果也可能为空字符串""。</summary>
        /// <param name="whereParas">用于生成返回的where子句时使用的参数.</param>
        /// <returns></returns>
        public string GetWherePartByPk(ref cESParams whereParas,
            EnumFldPrefix fldPrefix = EnumFldPrefix.none, bool useTableAlias = false, int index = -1,
            bool useViewName = false, bool useOldValue = false)
        {
            // With no records the method returns fixed text and adds no parameters.
            if (mRecordNum == 0)
                return eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3828);
            string s_whereSql = "";
            string sPrefix = "";
            int iIndexMin = 0, iIndexMax = mRecordNum;
            switch (fldPrefix)
            {
                case EnumFldPrefix.tableName:
                    sPrefix = mTableName + ".";
                    break;
                case EnumFldPrefix.viewName:
                    sPrefix = mViewName + ".";
                    break;
                case EnumFldPrefix.tableAlias:
                    sPrefix = mTableAlias + ".";
                    break;
            }
            // Index -1 covers every record, and each record's primary key conditions are joined
            // with " and ". Records are then joined with " or ". Two records and primary key
            // orgid,code therefore give two and-groups and four parameters, in record order.
            if (index != -1)
            {
                iIndexMin = index;
                iIndexMax = index + 1;
            }
            string s_whereOld_ = "";
            for (int iIndex = iIndexMin; iIndex < iIndexMax; iIndex++)
            {
                if (iIndex > iIndexMin)
                    s_whereSql += " or ";
                s_whereOld_ = "";
                foreach (BOFld f in dicFld.Values)
                {
                    if (f.IsPk)
                    {
                        if (s_whereOld_ != "")
                            s_whereOld_ += " and ";
                        s_whereOld_ = s_whereOld_ + sPrefix + f.FldName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(3882);
                        // Parameters are added in the same order as the conditions, using original
                        // values when useOldValue is set, so a changed key still matches the
                        // stored row.
                        FillFldPara(ref whereParas, f, useOldValue ? UsedValue.old : UsedValue.v, iIndex);
                    }
                }
                s_whereSql += "" + s_whereOld_ + "";
            }
            // A table with no primary key fields gives "" and no parameters.
            if (!string.IsNullOrEmpty(s_whereSql))
                s_whereSql = " where " + s_whereSql + "";
            return s_whereSql;
        }

        /// <summary>根据对象的字段过滤条件产生where子句，如果没有过滤条件，则返回""。</summary>
        /// <param name="wheres">用于生成返回的where子句时使用的参数.</param>
        public string GetWherePartByFilter(ref cESParams wheres, EnumFldPrefix fldPrefix = EnumFldPrefix.none)
        {
            string tempstr1 = "";
            string tempstr = "";
            string tempstr2 = "";
            string lcValue = "";
            string nameForColumn = "";
            string tableName =mTableName.Replace(".dbo.","");
            if (tableName.Split(new string []{ ".dbo.",".dbo."} , StringSplitOptions.None).Length >= 4)
            {
                fldPrefix = EnumFldPrefix.none;
            }
            // Every field with a filter operator adds one parenthesised condition, and the
            // conditions are joined with " and ". Fields without a filter add nothing, and with no
            // filters at all the result is "".
            foreach (BOFld f in dicFld.Values)
            {
                if (!string.IsNullOrEmpty(f.Filter.op))
                {
                    // The column is qualified by the table name, view name or alias in brackets,
                    // unless that name is already bracketed. Without a prefix only the field name
                    // is bracketed.
                    switch (fldPrefix)
                    {
                        case EnumFldPrefix.tableName:
                            if (mTableName.StartsWith("[") && mTableName.EndsWith("]"))
                                nameForColumn = mTableName + "." + f.FldName;
                            else
                                nameForColumn = "[" + mTableName + "]." + f.FldName;
                            break;
                        case EnumFldPrefix.viewName:
                            if (mViewName.StartsWith("[") && mViewName.EndsWith("]"))
                                nameForColumn = mViewName + "." + f.FldName;
                            else
                                nameForColumn = "[" + mViewName + "]." + f.FldName;
                            break;
                        case EnumFldPrefix.tableAlias:
                            if (mTableAlias.StartsWith("[") && mTableAlias.EndsWith("]"))
                                nameForColumn = mTableAlias + "." + f.FldName;
                            else
                                nameForColumn = "[" + mTableAlias + "]." + f.FldName;
                            break;
                        default:
                            nameForColumn = "[" + f.FldName + "]";
                            break;
                    }
                    lcValue = f.FldName;
                    switch (f.Filter.op)
                    {
                        // The "~" operator builds like-conditions joined with " or ". A % is
                        // appended when the value neither starts nor ends with one, so "ab"
                        // becomes "ab%" while "%ab" and "ab%" are kept.
                        case "~":
                            tempstr = nameForColumn + " like " + "(:d" + lcValue + "||'%')";
                            tempstr2 = f.Filter.val1.ToString();
                            if (tempstr2[0] != '%' && tempstr2[tempstr2.Length - 1] != '%')//若存为%aa%则不自动加%，若存为aa，则自动加%.
                            {
                                tempstr2 = "" + tempstr2 + "%";
                            }
                            SetParaCol(ref wheres, lcValue, tempstr2, f.DataType, false, "like", false);
                            for (int ii = 0; ii < f.Filter.vals.Count; ii++)
                            {
                                tempstr2 = f.Filter.vals[ii].ToString();
                                if (tempstr2[0] != '%' && tempstr2[tempstr2.Length - 1] != '%')
                                {
                                    tempstr2 = tempstr2 + "%";
                                }
                                SetParaCol(ref wheres, lcValue, tempstr2, f.DataType, false, "like", false);
                                tempstr += " or " + nameForColumn + " like " + "(:d" + lcValue + "||'%')";
                            }
                            break;
                        // The "%" operator uses instr over the column, with one condition per
                        // value joined with " or ".
                        case "%":
                            tempstr = string.Format("(instr({0},:d{1})>0)", nameForColumn, f.FldName);
                            tempstr2 = f.Filter.val1.ToString();
                            SetParaCol(ref wheres, lcValue, tempstr2, f.DataType);
                            for (int ii = 0; ii < f.Filter.vals.Count; ii++)
                            {
                                tempstr2 = f.Filter.vals[ii].ToString();
                                SetParaCol(ref wheres, lcValue, tempstr2, f.DataType);
                                tempstr += " or " + string.Format("instr({0},:d{1})>0", nameForColumn, f.FldName) + "";
                            }
                            break;
                        // The "*" operator adds two parameters from val1 and val2.
                        case "*":
                            tempstr = nameForColumn + "=" + nameForColumn + "";
                            SetParaCol(ref wheres, lcValue, f.Filter.val1, f.DataType);
                            SetParaCol(ref wheres, lcValue, f.Filter.val2, f.DataType);
                            break;
                        // The "<special>" operator writes an in-list and adds one parameter per
                        // value.
                        case "<special>":
                            tempstr = nameForColumn + " in(" + nameForColumn + "";
                            SetParaCol(ref wheres, lcValue, f.Filter.val1, f.DataType);
                            for (int ii = 0; ii < f.Filter.vals.Count; ii++)
                            {
                                tempstr += ",";
                                SetParaCol(ref wheres, lcValue, f.Filter.vals[ii], f.DataType);
                            }
                            tempstr += ")";
                            break;
                        case "<specialNotIn>":
                        case "<specialOne>":
                        case "<specialNotInOne>":
                            // These operators append the operator name itself after the column.
                            // The parameter is "" with a plain-text parameter type built around
                            // the column name.
                            tempstr = nameForColumn + f.Filter.op;
                            SetParaCol(ref wheres, lcValue, "", f.DataType, false,
                                "" + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(4540) + nameForColumn + "" + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(4566), true);
                            break;
                        default:
                            // Any other operator is written as column, operator and a named
                            // parameter, with the operator also passed as the parameter type.
                            tempstr = nameForColumn + f.Filter.op + ":" + lcValue + "";
                            SetParaCol(ref wheres, lcValue, f.Filter.val1, f.DataType, false, f.Filter.op);
                            for (int ii = 0; ii < f.Filter.vals.Count; ii++)
                            {
                                tempstr += "" + nameForColumn + f.Filter.op + ":" + lcValue + "";
                                SetParaCol(ref wheres, lcValue, f.Filter.vals[ii], f.DataType, false, f.Filter.op);
                            }
                            break;
                    }
                    if (tempstr1 != "")
                        tempstr1 += " and ";
                    tempstr1 += "(" + tempstr + ")";
                }
            }
            return tempstr1;
        }
        /// <summary>
        /// 判断是否有字段设置了过滤条件。
        /// </summary>
        /// <returns></returns>
        internal bool HasFilter()
        {
            // True as soon as any field has a non-empty filter operator.
            bool re = false;
            foreach (BOFld f in dicFld.Values)
            {
                if (!string.IsNullOrEmpty(f.Filter.op))
                {
                    re = true;
                    break;
                }
            }
            return re;
        }

        object ReadFldValueFromRs(BOFld fld, CLDBCommon.IESRecordset rs, bool withNoWr = false)
        {
            // A database null becomes null. Other values are read with the getter for the field's
            // data type, and unlisted types are read as text.
            if (rs.get_fieldIsNull(fld.ColIndexInRs))
            {
                return null;
            }
            switch (fld.DataType)
            {
                case ESDataTypes.Text:
                    return rs.get_fieldsText(fld.ColIndexInRs);
                case ESDataTypes.Int:
                    return rs.get_fieldsInt(fld.ColIndexInRs);
                case ESDataTypes.Decimal:
                    return rs.get_fieldsDouble(fld.ColIndexInRs);
                case ESDataTypes.DateTime:
                    return rs.get_fieldsDate(fld.ColIndexInRs);
                case ESDataTypes.Blob:
                    bool bIsNull0 = false;
                    if (fld.BlobIsFile)
                    {
                        // Blob files are named after DftBlobFileName, or after the field name plus
                        // a timestamp. The file goes in FolderForExport and
                        // Pubfunc.GetPathNotRepeat gives it a unique path.
                        string pathBlob = fld.DftBlobFileName;
                        if (pathBlob == "")
                        {
                            pathBlob = fld.FldName + "-" + Pubfunc.GetTimestamp();
                        }
                        pathBlob = Pubfunc.FileSpec(FolderForExport, pathBlob);
                        string newFileName = "";
                        pathBlob = Pubfunc.GetPathNotRepeat(pathBlob, ref newFileName);
                        rs.ReadBlobToFile(fld.ColIndexInRs, pathBlob, ref bIsNull0);
                        // The path is returned only if the stored blob was not null, and ""
                        // otherwise. String blobs follow the same rule.
                        return bIsNull0 ? "" : pathBlob;
                    }
                    else
                    {
                        string str0 = "";
                        rs.ReadBlobToStr(fld.ColIndexInRs, ref str0, ref bIsNull0);
                        return bIsNull0 ? "" : str0;
                    }
                default:
                    return rs.get_fieldsText(fld.ColIndexInRs);
            }
        }

        /// <summary>
        /// 根据记录集RS为各字段确定其列索引并装载记录。若记录集中有主键，则主键值重复的记录只装载一次。
        /// </summary>
        /// <param name="append">false：装载前清除已有数据；true：保留已有数据并追加。</param>
        public bool GetListFromRs(CLDBCommon.IESRecordset rs, bool append = false, int topN = 0, bool useFldAlias = false)
        {
            // Without append, existing values are cleared first. An empty recordset then leaves
            // the object empty and still returns true.
            if (!append)
                ClearValues();
            if (rs.eof)
                return true;
            int iRecs = 0;
            object v;
            List<string> pks = new List<string>();
            string pkV = "";
            bool hasPk = false;//rs中是否存在主键
            // Rows are de-duplicated only when the table has a primary key and every key field is
            // a column of the recordset.
            hasPk = mPkFlds != "" && DBHelper._FldsInRs(rs, PkFlds);
            bool hasSamePk = false;
            try
            {
                // Sets ColIndexInRs on every field. This has to happen before any row is read,
                // because ReadFldValueFromRs reads by that index.
                DBHelper.GetFldColIndexInRs(rs, dicFld);
                while (!rs.eof)
                {
                    if (hasPk)
                    {
                        pkV = DBHelper.RecAbstract(rs, mPkFlds, true, eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(4632));
                        // A row whose key summary was already seen is skipped. Rows keyed 1, 1, 2
                        // load as two records.
                        hasSamePk = pks.Contains(pkV);
                        if (!hasSamePk)
                            pks.Add(pkV);
                    }
                    if (!hasSamePk)
                    {
                        foreach (BOFld f in dicFld.Values)
                        {
                            // Fields missing from the recordset get null. Values are added as
                            // coming from the database, so they count as unchanged.
                            v = f.ColIndexInRs < 0 ? null : ReadFldValueFromRs(f, rs);
                            f.AddValues(v, true, 1);
                        }
                        mRecordNum++;
                        iRecs++;
                        // topN counts only loaded rows, not skipped duplicates. The loop breaks
                        // before MoveNext, and the recordset is not closed here.
                        if (topN > 0 && iRecs == topN)
                            break;
                    }
                    rs.MoveNext();
                }
                return true;
            }
            catch (Exception ex)
            {
                SetErr(ex);
                return false;
            }
        }

        bool ConvertRsToField(CLDBCommon.IESRecordset rs)
        {
            // Replaces all records with the first non-duplicate row of the recordset.
            return GetListFromRs(rs, false, 1, false);
        }

        /// <summary>按过滤条件从数据库中加载第一条记录到对象中。该函数会清除以前的所有数据。
        /// </summary>
        /// <returns>出错时返回false，正常返回true。</returns>
        public bool GetOne(string getFlds = "", bool commitQueryOrNot = false)
        {
            // m_bExisting is reset to false and nothing in this method sets it again.
            m_bExisting = false;
            CLDBCommon.IESRecordset rs = null;
            try
            {
                bool bGood = true;
                cESParams where_clause_va;
                string where;
                where_clause_va = new cESParams();
                where = GetWherePartByFilter(ref where_clause_va, EnumFldPrefix.none);
                // Without getFlds, FldNames() lists every field except NoRead ones, with no prefix
                // or brackets. The query asks for one row from the view, filtered by the current
                // filters, which stay set afterwards.
                string sFlds = getFlds == "" ? FldNames() : getFlds;
                string sql = SqlHelper.MakeSql(sFlds, ViewSpec
                    , where, "", false, false, 1, m_oDba.DBMSType);
                if (commitQueryOrNot)
                    rs = dba.CommitQuery(sql, where_clause_va, default(string));
                else
                    rs = m_oDba.ExecQuery(sql, where_clause_va);
                // While the accessor is in a query batch the recordset is not read, so the object
                // keeps its earlier records.
                if (!m_oDba.inQryBatch)
                {
                    bGood = ConvertRsToField(rs);
                }
                m_bChanged = false;
                return bGood;
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
            finally
            {
                if (rs != null)
                    rs.Dispose();
            }
        }

        /// <summary>
        /// 获取指定页的记录集。默认不distinct.
        /// </summary>
        /// <param name="pageSize"></param>
        /// <param name="pageNo"></param>
        /// <param name="pageCount"></param>
        /// <param name="totalRecordCount"></param>
        /// <param name="select"></param>
        /// <param name="orderBy"></param>
        /// <returns></returns>
        public CLDBCommon.IESRecordset GetRsOnePage(int pageSize, ref int pageNo, ref int pageCount, ref int totalRecordCount,
            string select = "", string orderBy = "", bool distinct = false)
        {
            try
            {
                cESParams wheres = new cESParams();
                string where = "";
                where = GetWherePartByFilter(ref wheres, EnumFldPrefix.none);
                string sFlds = select;
                if (select == "")
                    sFlds = FldNames(addBracket: true);
                CLDBCommon.IESRecordset rs
                    = SqlHelper.GetOnePage(m_oDba,
                    pageSize, ref pageNo, ref pageCount, ref totalRecordCount, sFlds, ViewName, where, orderBy, wheres, distinct, st.dbMajorVersion);
                return rs;
            }
            catch (Exception err)
            {
                SetErr(err);
                return null;
            }
        }

        /// <summary>
        /// 与GetList的区别是：该函数不对BO object进行填充.
        /// </summary>
        /// <param name="distinct">true：使用select distinct；false：不使用distinct</param>
        /// <param name="select">字段列表，可以以逗号分隔</param>
        /// <param name="orderBy">排序字段，可以排序不是select中的，如select ID,FOLDER order by SORT_V</param>
        /// <param name="topN">最大记录个数</param>
        /// <param name="asAlias"></param>
        /// <returns></returns>
        public CLDBCommon.IESRecordset GetRs(bool distinct = false, string select = "", string orderBy = "", int topN = 0, bool asAlias = false
            , bool useFldExpr = false, bool commitQueryOrNot = false)
        {
            CLDBCommon.IESRecordset rs = null;
            try
            {
                {
                    cESParams where_clause_va = new cESParams();
                    string where = "";
                    where = GetWherePartByFilter(ref where_clause_va, EnumFldPrefix.none);

                    // The select text goes through FldNames as a field list, so every entry must
                    // be a field of this table; an unknown one throws and the method returns null.
                    // With asAlias, display names are used as aliases.
                    string sFlds = FldNames(EnumFldPrefix.none, asAlias, useFldExpr, flds: select
                       , dispNameAsAlias: true, addBracket: true);
                    string sql = SqlHelper.MakeSql(sFlds, ViewSpec
                        , where, orderBy, false, distinct, topN, m_oDba.DBMSType);
                    // The open recordset is returned, and the caller must close and dispose it.
                    if(commitQueryOrNot)
                        rs = dba.CommitQuery(sql, where_clause_va, default(string));
                    else
                        rs = m_oDba.ExecQuery(sql, where_clause_va);
                   
                }
                return rs;
            }
            catch (Exception err)
            {
                SetErr(err);
                return null;
            }
        }

        /// <summary>将数据库中的总数为topN的记录加载到对象中,topN<=0表示加载所有数据。append为false时会清除以前的所有数据。
        /// </summary>
        /// <param name="select">字段列表，可以以逗号分隔</param>
        /// <param name="orderBy">排序字段，可以排序不是select中的，如select ID,FOLDER order by SORT_V；为空时使用默认排序字段</param>
        /// <param name="append"></param>
        /// <param name="topN">最大记录个数</param>
        /// <param name="distinct">true：使用select distinct；false：不使用distinct</param>
        /// <returns>出错时返回false，正常返回true。</returns>
        public bool GetList(bool distinct = false, string select = "", string orderBy = "", bool append = false, int topN = 0,  bool commitQueryOrNot = false)
        {
            CLDBCommon.IESRecordset rs = null;
            try
            {
                {
                    bool bGood = true;
                    // An empty orderBy falls back to DftOrderFlds.
                    string order = string.IsNullOrEmpty(orderBy) ? DftOrderFlds : orderBy;
                    rs = GetRs(distinct, select, order, topN, false, false, commitQueryOrNot);
                    if (rs == null)
                        return false;
                    // In a query batch nothing is loaded, and the existing records are kept.
                    if (!m_oDba.inQryBatch)
                        bGood = GetListFromRs(rs, append, 0, false);//不是批量查询时
                    rs.Close();
                    m_bChanged = false;
                    return bGood;
                }
            }
            catch (Exception err)
            {
                SetErr(err);
                return false;
            }
            finally
            {
                if (rs != null)
                    rs.Dispose();
            }
        }

        /// <summary>
        /// 获取在SQL中使用的表或视图名，指定了数据库时可附加锁提示。
        /// </summary>
        /// <returns></returns>
        internal string SpecForSql(bool view = false, bool noDb = true)
        {
            string tableName = "";
            if (view)
            {

                if (ViewName.StartsWith("[") && ViewName.EndsWith("]"))
                    tableName = ViewName;
                else
                    tableName = "[" + ViewName + "]";
                // With no database set, only the bracketed view or table name is used.
                if (string.IsNullOrEmpty(Db))
                    return tableName;
                else
                {
                    string temp = ViewSpec;
                    // With a database set the fully qualified name is used, and when noDb is true
                    // extra hint text naming the table or view follows it. Delete calls this with
                    // noDb = true.
                    if (noDb)
                        temp += (" with(nolock," + ViewName + " with(nolock) ");
                    return temp;
                }
            }
            else
            {
                if (TableName.StartsWith("[") && TableName.EndsWith("]"))
                    tableName = TableName;
                else
                    tableName = "[" + TableName + "]";
                if (string.IsNullOrEmpty(Db))
                    return tableName;
                else
                {
                    string temp = TableSpec;
                    if (noDb)
                        temp += eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(4706) + TableName + eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(4720);
                    return temp;
                }
            }
        }



        /// <summary>
        /// 获取指定名称（已转化为小写）的字段，不存在则抛异常。
        /// </summary>
        /// <param name="fldName"></param>
        /// <returns></returns>
        BOFld FindFld(string fldName)
        {
            BOFld f;
            // Expects a lower-cased name. An unknown one raises ESProgException naming the field
            // and the table.
            if (!this.dicFld.TryGetValue(fldName, out f))
            {
                throw new ESProgException(string.Format(
                    eg6B6clugbRvPyRCva.Shg5hEu9AMFkdRQkCH.txmPio4EIt(4726), fldName, TableName));
            }
            return f;
        }
        /// <summary>
        /// 从数据库读取各字段的长度，若定义的长度较小则放大（仅SQL Server）。
        /// </summary>
        internal void AdjustFldLenFromDb()
        {
            // Only runs for SQL Server.
            if (m_oDba.DBMSType != CLDBCommon.DBMSTypes.SQLServer)
                return;
            try
            {
                CLDBCommon.IDBAccessor dba;
                // A table in another database gets its own accessor, built from this connection's
                // state with the database replaced; if that accessor cannot be created, nothing is
                // adjusted.
                if (string.IsNullOrEmpty(Db) || m_oDba.db == Db)
                    dba = m_oDba;
                else
                {
                    CESTypeConnState stateOfTable;
                    stateOfTable = m_oConnState;
                    stateOfTable.db = Db;
                    dba = DBHelper.CreateDba(stateOfTable);
                    if (dba == null)
                        return;
                }
                Dictionary<string, int> dic = DBHelper.GetColumnLen(dba, TableName);
                if (dic == null)
                    return;
                BOFld fld;
                foreach (string s in dic.Keys)
                {
                    // Column names are matched exactly against the lower-cased keys, and then in
                    // their bracketed form for names written with brackets.
                    if (dicFld.ContainsKey(s))
                        fld = dicFld[s];
                    else if (dicFld.ContainsKey(SqlHelper.AddSquareBrackets(s, CESEnum_DBMSType.esDsSqlServer)))//对应sqlserver的关键字，必须加上[]
                        fld = dicFld[SqlHelper.AddSquareBrackets(s, CESEnum_DBMSType.esDsSqlServer)];
                    else
                        continue;
                    // With a defined length of 20, a database length of 50 gives 50, a database
                    // length of 10 leaves 20, and a database length of 0 gives 0. Each matched
                    // field also receives the table name before CheckLen.
                    if (dic[s] == 0 || fld.Len < dic[s])//必须放大，否则超出长度的内容会被截断。
                        fld.Len = dic[s];
                    fld.TableName = TableName;
                    fld.CheckLen();
                }
            }
            catch (Exception err)
            {
                // Errors are passed to ThrowError with the message only.
                ThrowError(err.Message);
                return;
            }
        }
    }
}
