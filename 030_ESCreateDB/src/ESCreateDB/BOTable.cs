/*
 * Keeps one table's definition and an in-memory record set, and turns both into SQL run through
 * m_oDba. Fields live in a case-insensitive dictionary of BOFld objects. Each BOFld holds that
 * column's values for every record, so every row operation loops over all fields and keeps
 * m_iRecordNum in step. The usual order is SetTableName, then AddField and AddAk, then filters or
 * values, then a call such as GetOne, GetList, Add2DB, Update2DB or Delete. Writes gather values
 * into cESParams through _GatherValueIntoParams and _SetCol. Reads build a where clause from the
 * filters, run the query, and refill the fields through GetListFromRs.
 */
using System;
using System.Collections.Generic;
using System.Text;

using CLMixFunc;
using CLDBCommon;
using ESBaseEx;
using CoESDBWrapperLib_x64;

namespace ESCreateDB
{
	/// <summary>
	/// 表业务对象：字段定义、过滤条件、记录值及对应的数据库操作
	/// </summary>
	public class BOTable : BaseDBOperator
	{
        /// <summary>
        /// Field-name lists and SetFilterIn value lists are split on this character and the parts
        /// are not trimmed. Callers therefore pass names like "id,name" with no spaces after the
        /// commas.
        /// </summary>
        private const char cstSplitChar = ',';					//默认的分隔符为","
        private const int cstErrStart = 10100;						//错误号开始编号

        /// <summary>
        /// Tells _SetCol which value of a field to send. useValue is the record's current value,
        /// useOldValue is the value kept as its original, and useFilter is the field's first filter
        /// value together with the filter's operator.
        /// </summary>
        private enum EnumValueType
        {
            useValue = 0,
            useOldValue = 1,
            useFilter = 2,
        };

        /// <summary>
        /// These numbers go to SetErr or to the ES exception types. duplicate_key is the fallback
        /// code in _CheckUnique. cannot_delete_selfref_exists is used by Delete when a relation has
        /// no prompt number. string_too_long and is_not_date come from the value checks.
        /// </summary>
        private enum ErrCode
        {
            Undefined = -1,			//未定义
            sysId_not_defined = 10100, //系统定义的Id在cSESSysId类中没找到
            fld_not_defined = 10101,//程序中引用的某个字段在当前表类中没有定义
            getone_not_found = 10102,//查询一条记录，但没找到
            cannot_delete_selfref_exists = 10103,//不能删除，因为还在引用
            duplicate_key = 10104,//违反表的唯一性，某记录已存在
            string_too_long = 10105,//指定的字符串长度太长
            is_not_date = 10106,//不是日期(或时间越界)
        };
        /// <summary>
        /// 判断是否取字符类型数值的系统value(如isTmp)
        /// </summary>
        /// <param name="idName"></param>
        /// <returns></returns>
        private bool _IsCharSysId(CESEnum_SysId idName)
        {
            // The ids listed here are filled by _GatherValueIntoParams with a string from
            // DBHelper.GetSysId_s when the field is null or "". Every other sys id is filled with
            // an int from DBHelper.GetSysId when the field is null or 0.
            switch ((int)idName)
            {
                case (int)CESEnum_SysId.SysIdTmpId:
                case (int)CESEnum_SysId.SysIdRuleId:
                case (int)CESEnum_SysId.SysIdSesId:
                case (int)CESEnum_SysId.SysIdLogId:
                case (int)CESEnum_SysId.SysIdPiId:
                case (int)CESEnum_SysId.SysIdWiId:
                case (int)CESEnum_SysId.SysIdRcId:
                case (int)CESEnum_SysId.SysIdPicNo:
                case (int)CESEnum_SysId.SysIdLinkNo:
                    return true;
                default: return false;
            }
        }

        #region 属性
        /// <summary>
        /// 当前BOTable对象在定义时的基础表名(不包含可能有的数据库名前缀)
        /// </summary>
        public string TableName
        {
            get { return m_sTableName; }
        }
        /// <summary>
        /// 带数据库和[]的表名
        /// </summary>
        public string TableSpec
        {
            get
            {
                string dbTmp = m_sDb;
                string tableTmp = m_sTableName;
                dbTmp = SqlHelper.AddSquareBrackets(m_sDb, dba.DBMSType);
                tableTmp = SqlHelper.AddSquareBrackets(m_sTableName, dba.DBMSType);
                // m_sDb stays null until SetTableName gets a non-empty db, and then only the
                // bracketed table name comes back. Otherwise the result is the bracketed db, the
                // separator SqlHelper.DBNameSepTName gives for the DBMS type, and the bracketed
                // table.
                return (m_sDb == null) ? tableTmp : dbTmp + SqlHelper.DBNameSepTName(dba.DBMSType) + tableTmp;
            }
        }
        /// <summary>
        ///  当前BOTable对象在定义时的基础视图(不包含可能有的数据库名前缀)
        /// </summary>
        public string ViewName
        {
            get { return m_sViewName; }
        }
        /// <summary>
        /// 带数据库和[]的视图名
        /// </summary>
        public string ViewSpec
        {
            get
            {
                string dbTmp = m_sDb;
                string viewTmp = m_sViewName;
                dbTmp = SqlHelper.AddSquareBrackets(m_sDb, dba.DBMSType);
                viewTmp = SqlHelper.AddSquareBrackets(m_sViewName, dba.DBMSType);
                // Built the same way as TableSpec, but from the view name, which SetTableName sets
                // to the table name when no view is given.
                return (m_sDb == null) ? viewTmp : dbTmp + SqlHelper.DBNameSepTName(dba.DBMSType) + viewTmp;
            }
        }
        /// <summary>
        /// 表的别名
        /// </summary>
        public string TableAlias
        {
            get { return m_sTableAlias; }
        }
        /// <summary>
        /// 表的显示名称
        /// </summary>
        public string TableNameDisp
        {
            get { return m_sTableNameDisp; }
        }
        /// <summary>
        /// 所有字段
        /// </summary>
        public Dictionary<string, BOFld> Flds
        {
            // Returns the live dictionary, so callers that add or remove entries change the table
            // definition itself. Keys are the lowercased names from AddField, and the
            // OrdinalIgnoreCase comparer makes lookups work in any case.
            get { return m_hFlds; }
        }
        /// <summary>
        /// 主键(可能是一个或多个字段)
        /// </summary>
        public string PkFlds
        {
            // A comma-joined list of lowercased names, in the order AddField received fields
            // flagged isPk. It is empty when no key field was defined, and CheckUnique and
            // _UpdateRecord2DB then skip the key.
            get { return m_sPk; }
        }
        /// <summary>
        /// 替代主键的个数(在计算时，要+1)
        /// </summary>
        public int AkNum
        {
            // Goes up by one on each successful AddAk, and the new value is used as the key in
            // both Aks and m_hAkErrCode. The keys therefore run from 1 to AkNum.
            get { return m_iAkNum; }
        }
        /// <summary>
        /// 替代主键
        /// </summary>
        public Dictionary<int, string> Aks
        {
            get { return m_hAks; }
        }
        /// <summary>
        /// 数据集中实际含有的记录条数
        /// </summary>
        public int RecordNum
        {
            // The setter changes only the count. The methods here that add or remove records also
            // change the value lists inside each BOFld, so a value set here must match those
            // lists.
            get { return m_iRecordNum; }
            set { m_iRecordNum = value; }
        }
        /// <summary>
        /// 是否有值被修改
        /// </summary>
        public bool Changed
        {
            // ClearValues, ClearValuesAndFilter, _MarkSaved, GetOne and GetList reset this flag to
            // false.
            get { return m_bChanged; }
        }
        /// <summary>
        /// 所属数据库名
        /// </summary>
        public string Db
        {
            get { return m_sDb; }
        }
        /// <summary>
        /// 缺省的排序字段列表
        /// </summary>
        public string DftOrderFlds
        {
            get { return m_sDftOrderFlds; }
            set { m_sDftOrderFlds = value; }
        }
        /// <summary>
        /// 计算时源文件所在目录
        /// 产生blob字段的默认文件时使用此目录所得为相对目录，如目录未设置，
        /// 则返回绝对目录
        /// </summary>
        internal string SourceFilePath
        {
            // _GetFldValueFromRs passes this directory to Pubfunc.FileSpec to place the files it
            // writes for file-type blob columns.
            get { return m_sSourceFilePath; }
            set { m_sSourceFilePath = value; }
        }
        /// <summary>
        /// 字段的源数据库类型
        /// </summary>
        public DBMSTypes FdsDbmsType
        {
            // Delete checks this value, not m_oDba.DBMSType, to choose the Oracle, Access or
            // PostgreSQL form of the delete statement. It starts as MS_SQL_Server.
            get { return m_iFdsDbmsType; }
            set { m_iFdsDbmsType = value; }
        }

        #endregion

        /// <summary>
        /// Clears the alternate keys, the field definitions and the self-relations. SetTableName
        /// calls it, so fields added before SetTableName are thrown away.
        /// </summary>
        private void Reset()
        {
            m_hAks.Clear();
            m_hFlds.Clear();
            m_lSelfRela.Clear();
        }

		#region public methods

        /// <summary>
        /// 转换成字符串
        /// </summary>
        /// <param name="index"></param>
        /// <param name="flds">若为""，则为全部字段</param>
        /// <param name="split"></param>
        /// <param name="valueOnly"></param>
        /// <returns></returns>
        public string ToString(int index = 0, string flds = "", string split = ",", bool valueOnly = false)
        {
            // Builds "alias=text" pairs for record index, joined by split. The text comes from
            // BOFld.Text, and valueOnly drops the "alias=" part. Example: fields id and name with
            // Text values "1" and "Ann" give "id=1,name=Ann", or "1,Ann" when valueOnly is set.
            string s = "";

            #region with all fields
            // With no list, every field is written in the dictionary's enumeration order.
            if (flds == "")
            {
                foreach (BOFld f in m_hFlds.Values)
                {
                    if (s != "")
                    {
                        s += split;
                    }
                    if (!valueOnly)
                        s += f.FldAlias + "=";
                    s += f.Text(index);
                }
            }
            #endregion with all fields
            else
            {
                // The list is lowercased and split on the comma. Names that are not defined are
                // skipped silently, whereas GetFldText throws for them.
                string[] a =flds.ToLower().Split(cstSplitChar);
                for (int i = 0; i < a.Length; i++)
                {
                    if (m_hFlds.ContainsKey(a[i]))
                    {
                        BOFld f = m_hFlds[a[i]];
                        if (s != "")
                        {
                            s += split;
                        }
                        if (!valueOnly)
                            s += f.FldAlias + "=";
                        s += f.Text(index);
                    }
                }
            }
            return s;
        }

        /// <summary>
        /// 设置基本表名
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="viewName">若为""，则与表名相同</param>
        /// <param name="tableNameDisp">若为""，则与表名相同</param>
        /// <param name="tableAlias">若为""，则与表名相同</param>
        /// <param name="db">若为""，在Get、Insert、Update、Delete等操作中，不指定数据库名，否则应指定数据库名</param>
        public void SetTableName(string tableName, string viewName = "", string tableNameDisp = "", string tableAlias = "", string db = "")
        {
            // An empty display name, alias or view name falls back to tableName. db overwrites
            // m_sDb only when it is non-empty, so a database set in an earlier call stays in
            // force.
            m_sTableName = tableName;
            m_sTableNameDisp = (tableNameDisp == "") ? tableName : tableNameDisp;
            m_sTableAlias = (tableAlias == "") ? tableName : tableAlias;
            m_sViewName = (viewName == "") ? tableName : viewName;
            if (db != "")
                m_sDb = db;
            // Dropping the old fields here means SetTableName must come before every AddField for
            // the table.
            Reset();				//当前定义作废，重设
        }

        /// <summary>
        /// 增加一个字段的定义
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="dataType"></param>
        /// <param name="fldNameDisp"></param>
        /// <param name="fldAlias"></param>
        /// <param name="strLen"></param>
        /// <param name="isPk"></param>
        /// <param name="sysIdName"></param>
        /// <param name="isReadonly"></param>
        /// <param name="fldExpr"></param>
        /// <param name="selfFk">引用该表的哪个字段(仅单字段支持)</param>
        /// <param name="selfFkPrompt">当被引用时报错提示时的错误号，若为0，则为默认的</param>
        /// <param name="isAbstractFld">是否是标识记录的关键字段，在记录拖放时要用到</param>
        /// <param name="blobIsFile">blob是否是文件</param>
        /// <param name="dftBlobFileName">若所赋值的是文件或字符串，将该文件拷贝到的文件名前缀，供存盘时使用</param>
        /// <param name="dec"></param>
        /// <param name="innerType">特殊数据库类型的自定义sql type，如MySql下有varchar2等类型</param>
        /// <param name="collate">名称排序规则</param>
        /// <param name="noRead">为True的话，获取记录时不读数据库，用sql或esSql环境变量赋值等方法</param>
        /// <param name="isIdentity">True表示创建表是，添加identypes identy(seed,increment)</param>
        /// <param name="dftWhenNull">为空时是否使用default属性的值，而不是空字符串或0，缺省为false</param>
        /// <param name="noDftOfDatetime">缺省为true，当 Null=False and FldVal =""时再定义DefaultWhenNull，排除了日期类型，使FldVal为null;若为false，兼容老版本</param>
        /// <param name="blobFileExt"></param>
        public void AddField(string fldName, ESDataTypes dataType = ESDataTypes.ESVCharType, string fldNameDisp = "", string fldAlias = "",
            int strLen = 0, bool isPk = false, CESEnum_SysId sysIdName = CESEnum_SysId.none, bool isReadonly = false, string fldExpr = "",
            string selfFk = "", int selfFkPrompt = 0, bool isAbstractFld = false, bool blobIsFile = true, string dftBlobFileName = "",
            int dec = 0, string innerType = "", string collate = "", bool noRead = false, bool isIdentity = false,
            bool dftWhenNull = true, bool noDftOfDatetime = true,string blobFileExt="", bool asterisk = false, bool encrypted = false,
            bool isHierarchyid =false)
        {
            // The dictionary key is the lowercased name while FldName keeps the case given. A
            // second AddField for the same name returns at once, so the first definition stays and
            // its key and self-reference flags are not added again.
            string fldNameTmp = fldName.ToLower();
            if (m_hFlds.ContainsKey(fldNameTmp))
            {
                return;
            }

            BOFld f;

            // Date fields do not use the default when empty unless noDftOfDatetime is false.
            // Example: with the default arguments, an ESDateType field gets UseDefaultWhenNull
            // false and an ESVCharType field gets true.
            bool UseDefaultTmp = dftWhenNull;
            if (dftWhenNull && noDftOfDatetime != false && dataType == ESDataTypes.ESDateType)
                UseDefaultTmp = false;

            // An empty display name, alias or expression falls back to fldName. FldNames compares
            // FldExpr with FldName to decide whether to print an expression, so a field with no
            // expression prints its plain name.
            f = new BOFld()
            {
                FldName = fldName,
                DataType = dataType,
                FldNameDisp = (fldNameDisp == "") ? fldName : fldNameDisp,
                FldAlias = (fldAlias == "") ? fldName : fldAlias,
                ReadOnly = isReadonly,
                SysIdName = sysIdName,
                IsPk = isPk,
                Len = strLen,
                FldExpr = (fldExpr == "") ? fldName : fldExpr,
                IsAbstractFld = isAbstractFld,
                BlobIsFile = blobIsFile,
                DftBlobFileName = dftBlobFileName,
                Dec = dec,
                InnerType = innerType,
                Collate = collate,
                NoRead =noRead,
                IsIdentity = isIdentity,
                UseDefaultWhenNull = UseDefaultTmp,
                BlobFileExt = blobFileExt,
                Asterisk = asterisk,
                Encrypted = encrypted,
                IsHierarchyid = isHierarchyid
            };
            m_hFlds.Add(fldNameTmp, f);
            //设置主关键字，若此时定义过，保留原来的设置，并不抛错
            if (isPk)
            {
                // Key fields join m_sPk in call order. Example: adding "OrgId" and then "UserId"
                // with isPk gives "orgid,userid", which later becomes the column order of the
                // primary key clause in Create.
                if (m_sPk == "")
                    m_sPk = fldNameTmp;
                else
                    m_sPk = m_sPk + ',' + fldNameTmp;
            }
            //是否存在本表的引用，如果存在，这在删除时要给出提示
            if (selfFk != "")
            {
                // Pk is the referenced field of this same table, lowercased, and Fk is the field
                // being added. Delete joins the table with itself on each such pair to find child
                // rows that still point at the rows being deleted.
                _BORela a = new _BORela();
                a.Pk = selfFk.ToLower();
                a.Fk = fldNameTmp;
                a.Prompt = selfFkPrompt;
                m_lSelfRela.Add(a);
            }
        }

        /// <summary>
        /// 替代主键
        /// </summary>
        /// <param name="fldsInKey"></param>
        /// <param name="errCode"></param>
        /// <returns></returns>
        public bool AddAk(string fldsInKey, int errCode = 0)
        {
            // Every listed name must already be a field. Otherwise nothing is recorded, the
            // missing names go to SetErr with fld_not_defined, and false is returned. Example:
            // "code,nm" with nm undefined reports "nm".
            string fldsInKey2 = fldsInKey.ToLower();
            string[] fs = fldsInKey2.Split(cstSplitChar);
            string unDefined = "";
            foreach (string fld in fs)
            {
                if (!m_hFlds.ContainsKey(fld))
                {
                    if (unDefined != "")
                        unDefined += ",";
                    unDefined += fld;
                }
            }
            if (unDefined != "")
            {
                SetErr((int)ErrCode.fld_not_defined, CESEnum_ErrType.ProgramErr, unDefined);
                return false;
            }
            // The new key gets the next number, starting at 1, and its error code is stored under
            // the same number. Each member field's AkId is set to that number, so a field that
            // belongs to two alternate keys keeps the later one.
            m_iAkNum++;
            m_hAks.Add(m_iAkNum, fldsInKey2);
            m_hAkErrCode.Add(m_iAkNum, errCode);
            for (int i = 0; i < fs.Length; i++)
            {
                m_hFlds[fs[i]].AkId = m_iAkNum;
            }
            return true;
        }
        /// <summary>
        /// 增加一条或多条新记录
        /// </summary>
        /// <param name="num"></param>
        /// <returns></returns>
        public int AddNewRecord(int num = 1)
        {
            // Appends num null values to every field and returns the index of the last new record.
            // Example: with 3 records, AddNewRecord(2) leaves 5 records and returns 4.
            foreach (BOFld f in m_hFlds.Values)
            {
                f.AddValues(null, false, num);
            }
            m_iRecordNum = m_iRecordNum + num;
            return (m_iRecordNum - 1);
        }
        /// <summary>
        /// 在指定的记录之前或之后插入一条或多条新的空记录
        /// </summary>
        /// <param name="at"></param>
        /// <param name="before"></param>
        /// <param name="num"></param>
        /// <returns></returns>
        public int InsertNewEmptyRecord(int at, bool before = true, int num = 1)
        {
            // at is clamped to the range 0 to RecordNum-1, and an empty set falls back to
            // AddNewRecord and returns 0. The result is the index of the first inserted record.
            // Example: with 5 records, at 9 and before false, at becomes 4 and 5 is returned.
            if (at < 0)
                at = 0;
            if (m_iRecordNum == 0)
            {
                AddNewRecord(num);
                return 0;
            }
            if (at >= m_iRecordNum)
                at = m_iRecordNum - 1;
            int rerturnIndex = before ? at : at + 1;
            foreach (BOFld f in m_hFlds.Values)
            {
                f.InsertValues(at, null, before, num);
            }
            m_iRecordNum = m_iRecordNum + num;
            return rerturnIndex;
        }
        /// <summary>
        /// 删除指定的一条记录(用于类似交互环境)
        /// </summary>
        /// <param name="at"></param>
        /// <param name="num"></param>
        public void RemoveRecord(int at, int num = 1)
        {
            // Does nothing on an empty set. Otherwise at is clamped into the existing records and
            // num is capped at RecordNum before each field removes its values.
            if (m_iRecordNum == 0)
                return;

            if (at < 0)
                at = 0;
            if (at > m_iRecordNum - 1)
                at = m_iRecordNum - 1;

            if (num > m_iRecordNum)
                num = m_iRecordNum;
            foreach (BOFld f in m_hFlds.Values)
            {
                f.RemoveValues(at, num);
            }
            m_iRecordNum -= num;
        }
        //读属性
        private void _CheckFldDefined(string fldName)
        {
            // Expects an already lowercased name. It throws the same ESProgException text as
            // _TryGetValue but returns nothing, so callers index m_hFlds themselves afterwards.
            if (!m_hFlds.ContainsKey(fldName))
            {
                throw new ESProgException(string.Format("Field '{0}' not defined in table '{1}'", fldName, TableName));
            }
        }
        #region public OVoverload GetFldValue and GetFldText methods
        /// <summary>
        /// 得到相应字段在某记录时值对应的字串
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="i"></param>
        /// <returns>如果值为空，返回""，用户可通过属性IsEmpty知道其是否为空)</returns>
        public string GetFldText(string fldName, int i = 0)
        {
            // An undefined field throws ESProgException through _TryGetValue. The record index is
            // not checked here and is passed straight to BOFld.Text.
            string f = fldName.ToLower();
            BOFld fld = _TryGetValue(f);
            return fld.Text(i);
        }

        /// <summary>
        /// 得到某字段在某记录的值
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="i"></param>
        /// <param name="oldValue">指明要取的是旧值还是现值</param>
        /// <returns></returns>
        public T GetFldValue<T>(string fldName, int i = 0, bool oldValue = false)
        {
            // A null value becomes the fixed DateTime 1899-12-30 for date fields and default(T)
            // for any other type. The final cast unboxes, so T must be the exact stored type. For
            // example, an int value read as long throws InvalidCastException, and so does a date
            // field read as anything other than DateTime.
            string f = fldName.ToLower();
            BOFld fld = _TryGetValue(f);
            object s = fld.Value(i, oldValue);
            if (s == null)
            {
                if (fld.DataType == ESDataTypes.ESDateType)
                {
                    s = new DateTime(1899, 12, 30);
                    return (T)s;
                }
                else
                {
                    return default(T);
                }
            }
            return (T)s;
        }
        /// <summary>
        /// Returns the raw object, with null kept as null. The first SetFldValue overload uses it
        /// to read the old value before it overwrites the field.
        /// </summary>
        private object GetFldValue(string fldName, int i = 0, bool oldValue = false)
        {
            string f = fldName.ToLower();
            BOFld fld = _TryGetValue(f);
            return fld.Value(i, oldValue);
        }


        /// <summary>
        /// 获得字段的来源
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="i"></param>
        /// <returns></returns>
        public string GetFldSource(string fldName, int i = 0)
        {
            // Returns "" when the field has no source, for example a blob never set through
            // SetFldBlob, and otherwise the source's ToString.
            string f = fldName.ToLower();
            BOFld fld = _TryGetValue(f);
            return (fld.Source(i)==null)?"":fld.Source(i).ToString();
        }

        #endregion GetFldValue and GetFldText methods


        //设置过滤条件(单个值，不含如in等类似的条件)

        #region public overloaded SetFilter
        /// <summary>
        /// 根据字段的名称设置过滤
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="v"></param>
        /// <param name="op"></param>
        /// <param name="v1">为between和<>等需要两个值的</param>
        public void SetFilter(string fldName, object v, string op = "=", object v1 = null, bool plainText = false)
        {
            // The op string is matched later in GetWherePartByFilter. The recognised forms are
            // like, not like, relike, between, in, not in, is null, is not null and empty. Any
            // other string is placed between the column and a ? placeholder, so ">=" gives the
            // bracketed column followed by ">=?". v1 is the upper bound for between.
            string f = fldName.ToLower();
            _CheckFldDefined(f);
            m_hFlds[f].SetFilter(v, op, v1, plainText);
        }
        /// <summary>
        /// 设置某字段nullOrEmpty的过滤
        /// </summary>
        /// <param name="fldName"></param>
        public void SetFilterNullOrEmpty(string fldName)
        {
            // The "empty" operator makes GetWherePartByFilter emit "col is null or col=''" for
            // this field.
            string f = fldName.ToLower();
            _CheckFldDefined(f);
            m_hFlds[f].SetFilter("", "empty");
        }
        /// <summary>
        /// 增加一个in或not in的过滤条件
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="values"></param>
        /// <param name="notIn"></param>
        /// <param name="splitChar"></param>
        public void SetFilterIn(string fldName, string values, bool notIn = false, char splitChar = cstSplitChar)
        {
            // An empty list with notIn excludes nothing, so no filter is set. A null list with in
            // is treated as "", which parses to the single value "" for text fields or null for
            // number and date fields.
            if (string.IsNullOrEmpty(values) && notIn) 
                return;//这样的话，无需过滤。
            if (values == null)
            {
                values = "";
            }
            string f = fldName.ToLower();
            string op = notIn ? "not in" : "in";
            BOFld fld0 = _TryGetValue(f);
            string[] vs = values.Split(splitChar);
            // A single value becomes "=" or "<>" instead of a one-item list. Example: "7" on an
            // int field gives the filter = 7, while "3,5,8" gives in with val1 3 and extra values
            // 5 and 8.
            if (vs.Length == 1)
            {
                op = notIn ? "<>" : "=";
            }
            fld0.SetFilter(_str2Value(vs[0], fld0.DataType), op);
            for (int i = 1; i < vs.Length; i++)
            {
                fld0.AddValue2Filter(_str2Value(vs[i], fld0.DataType));
            }
        }
        /// <summary>
        /// Converts one list item to the field's type with TryParse. A failed parse gives null
        /// instead of an exception. Blob and any other types keep the text unchanged.
        /// </summary>
        private object _str2Value(string sv, ESDataTypes dt)
        {
            object ret = null;
            bool isOk = false;
            switch (dt)
            {
                case ESDataTypes.ESVCharType: ret = sv; break;
                case ESDataTypes.ESIntType:
                    int i = 0;
                    isOk = int.TryParse(sv, out i);
                    if (isOk)
                        ret = i;
                    break;
                case ESDataTypes.ESNumbericType:
                    decimal d = 0;
                    isOk = decimal.TryParse(sv, out d);
                    if (isOk)
                        ret = d;
                    break;
                case ESDataTypes.ESDateType:
                    DateTime dt1;
                    dt1 = new DateTime();
                    isOk = DateTime.TryParse(sv, out dt1);
                    if (isOk)
                        ret = dt1;
                    break;
                default: ret = sv; break;
            }
            return ret;
        }
        #endregion SetFilter 的 overloaded methods


        //设置过滤条件(一或多个值，用在in后边的)

        #region public AddValue2Filter
        /// <summary>
        /// 增加过滤值(用于如in(1,2,3)这时的1和2,3)
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="v"></param>
        public void AddValue2Filter(string fldName, object v)
        {
            // The value joins the field's extra filter values (Filter.vals). GetWherePartByFilter
            // combines them with "or" for most operators, with "and" for not like, and as further
            // list entries for in and not in. It skips any field whose operator is empty.
            string f = fldName.ToLower();
            _CheckFldDefined(f);
            m_hFlds[f].AddValue2Filter(v);
        }
        #endregion AddValue2Filter 的 overloaded methods


        //设置字段的值
        #region public SetFldValue methods

        #region SetFldValue overloaded methods

        public void SetFldValue(string fldName, object v, int index = 0, bool fromDB = false, object source = null, Enum_FldValueState valueState = Enum_FldValueState.normal, bool checkValueType = true, bool checkValueLength = false, bool getOldV = true)
        {
            // With getOldV, an index from 0 up to RecordNum keeps the record's current old value,
            // so the row's original key survives the change. Any other index takes v as the old
            // value when fromDB, and null otherwise. With getOldV false the old value is null.
            object oldV = null;
            if (getOldV)
            {
                if (index >= 0 && index <= RecordNum)
                {
                    oldV = GetFldValue(fldName, index, true);
                }
                else
                {
                    oldV = fromDB ? v : null;	//fromDB 时oldv与v相同
                }
            }
            SetFldValue(fldName, v, oldV, index, source, valueState, checkValueType, checkValueLength);
        }
        /// <summary>
        /// 赋值为当前时间
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="index"></param>
        public void SetFldValueCurrentTime(string fldName, int index)
        {
            // Only date fields are allowed, and other types throw is_not_date with "table.field"
            // display names. The value stored is SqlHelper.dbFuncSpec's current-time text for the
            // DBMS, marked plainText. _SetCol later reads that mark through IsPlainText and passes
            // it on to DBHelper.SetColObject.
            string f = fldName.ToLower();
            BOFld fld = _TryGetValue(f);
            if (fld.DataType != ESDataTypes.ESDateType)
            {
                throw new ESUserInputException((int)ErrCode.is_not_date, TableNameDisp + "." + fld.FldNameDisp);
            }
            SetFldValue(fldName, SqlHelper.dbFuncSpec(CESEnum_dbFunc.dbfSysDateTime, dba.DBMSType), index, false, null, Enum_FldValueState.plainText, true, false, true);
        }

        public void SetFldValue(string fldName, object v, object oldV, int index = 0, object source = null, Enum_FldValueState valueState = Enum_FldValueState.normal, bool checkValueType = true, bool checkValueLength = false)
        {
            string f = fldName.ToLower();
            BOFld fld = _TryGetValue(f);
            // The length check runs only when asked, and only for text fields with a positive Len.
            // Example: Len 10 and a 12-character value throw string_too_long with the display
            // names, the 10 and the value.
            if (checkValueLength && fld.DataType == ESDataTypes.ESVCharType && fld.Len > 0)
            {
                int len = fld.Len;
                if (v != null && v.ToString().Length > fld.Len)
                {
                    throw new ESUserInputException((int)ErrCode.string_too_long, TableNameDisp + "." + fld.FldNameDisp, len.ToString(), v.ToString());
                }
            }
            // An index past the end grows the set up to that index. Example: with 2 records and
            // index 4, AddNewRecord(4 - 1) adds 3 records, so indexes 2 and 3 stay empty and index
            // 4 exists.
            if (index >= m_iRecordNum)
            {
                AddNewRecord(index - (m_iRecordNum - 1));
            }
            fld.SetValue(v, oldV, index, source, valueState, checkValueType);
        }
        #endregion SetFldValue overloaded methods

        /// <summary>
        /// 设置某字段为blob类型的值
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="source">指文件名或具体的值</param>
        /// <param name="index"></param>
        public void SetFldBlob(string fldName, string source, int index = 0)
        {
            // Only blob fields are accepted. The value is set to "" and the file name or content
            // goes into the source, which _SetBlobCol reads before the value when the record is
            // saved.
            string f = fldName.ToLower();
            BOFld fld = _TryGetValue(f);
            if (fld.DataType != ESDataTypes.ESBlobType)
            {
                throw new ESProgException(string.Format("Field '{0}' in table '{1}' is not a blob, cannot use 'SetFldBlob'", fldName, TableName));
            }
            SetFldValue(f, "", index, false, source, Enum_FldValueState.normal, true, false, true);
        }

        #endregion SetFldValue methods


        //得到各种用于SQL操作的字段列表

        /// <summary>
        /// 以指定前缀，指定形式合成字段列表或条件
        /// </summary>
        /// <param name="fldPrefix"></param>
        /// <param name="asAlias">整个字段的列表,flds不为空时不起作用</param>
        /// <param name="useFldExpr"></param>
        /// <param name="excludeReadOnly"></param>
        /// <param name="pkOnly"></param>
        /// <param name="flds">要输出的字段列表</param>
        /// <param name="dispNameAsAlias">显示名作别名:表示用字段的显示名作为别名。该选项在界面程序中常用</param>
        /// <param name="abstractOnly">abstractOnly,只含Abstract=1的字段，用在记录细节拖放</param>
        /// <param name="includeNoRead">缺省不包含被NoRead的字段。为True时包含在内</param>
        /// <param name="addBracket">允许输出[]。缺省的不输出；这里指的是fldPrefix条件下的方括号,如[metadb].[dbo].[reportjob].[leftmanager]</param>
        /// <param name="excludeIdentity">为True的话，忽略Identity字段</param>
        /// <param name="showWithAsterisk">为False的话，始终显示真实值，否则遇到才显示*</param>
        /// <returns></returns>
        public string FldNames(EnumFldPrefix fldPrefix = EnumFldPrefix.none, bool asAlias = false, bool useFldExpr = false,
            bool excludeReadOnly = false, bool pkOnly = false, string flds = "", bool dispNameAsAlias = false,
            bool abstractOnly = false, bool includeNoRead = false, bool addBracket = false, bool excludeIdentity = false,
            bool showWithAsterisk = true)
        {

            // Works in two modes. With flds given, only those names are written, in that order,
            // and an unknown name throws through _TryGetValue. The exclude, pkOnly, abstractOnly
            // and NoRead options do not apply in that mode. With flds empty, all fields are walked
            // and those options filter them.
            StringBuilder s = new StringBuilder();
            bool first = true;
            string prefix = "";
            switch (fldPrefix)
            {
                // Any other prefix choice leaves prefix empty. The prefix uses the plain table,
                // view or alias name followed by DOT, with no brackets added.
                case EnumFldPrefix.tableName: prefix = TableName + DOT; break;
                case EnumFldPrefix.viewName: prefix = ViewName + DOT; break;
                case EnumFldPrefix.tableAlias: prefix = TableAlias + DOT; break;
            }
            string fldName = "";
            if (flds != "")
            {
                string[] fs = flds.ToLower().Split(cstSplitChar);
                for (int i = 0; i < fs.Length; i++)
                {
                    BOFld f = _TryGetValue(fs[i]);

                    if (i > 0)
                        s.Append(",");
                    // A masked field is written as the literal '******' under its name or alias,
                    // so the real value is never selected. The prefix and FldExpr are not used for
                    // it.
                    if (showWithAsterisk && f.Asterisk)
                    {
                        fldName = f.FldName;
                        if (asAlias && f.FldAlias != "")
                            fldName = dispNameAsAlias ? f.FldNameDisp : f.FldAlias;
                        s.Append(string.Format("'{0}' as {1}", "******", SqlHelper.AddSquareBrackets(fldName, dba.DBMSType)));
                    }
                    else
                    {
                        // Example: prefix tableAlias "u", asAlias true, field "name" with alias
                        // "nm" gives "u.name as " followed by the bracketed "nm". With
                        // dispNameAsAlias the display name replaces the alias.
                        fldName = prefix + (addBracket ? SqlHelper.AddSquareBrackets(f.FldName, dba.DBMSType) : f.FldName);
                        // In this mode FldExpr is compared with FldName as written. The all-fields
                        // mode below compares DBHelper._pureFldName of the expression instead.
                        if (useFldExpr && f.FldExpr != f.FldName)
                            s.Append(f.FldExpr);
                        else
                            s.Append(fldName);
                        if (asAlias && f.FldAlias != "")
                            s.Append(" as " + SqlHelper.AddSquareBrackets(dispNameAsAlias ? f.FldNameDisp : f.FldAlias, dba.DBMSType));
                    }
                }
            }
            else
            {
                foreach (BOFld f in m_hFlds.Values)
                {
                    // These checks run in order, and any one of them skips the field. first is
                    // cleared only once something is written, so skipped fields never leave a
                    // stray comma.
                    if ((excludeReadOnly && f.ReadOnly))
                        continue;
                    if (pkOnly && !f.IsPk)
                        continue;
                    if (abstractOnly && !f.IsAbstractFld)
                        continue;
                    if (f.NoRead && !includeNoRead)
                        continue;
                    if (excludeIdentity && f.IsIdentity)
                        continue;

                    if (!first)
                        s.Append(",");
                    if (showWithAsterisk && f.Asterisk)
                    {
                        fldName = f.FldName;
                        if (asAlias && f.FldAlias != "")
                            fldName = dispNameAsAlias ? f.FldNameDisp : f.FldAlias;
                        s.Append(string.Format("'{0}' as {1}", "******", SqlHelper.AddSquareBrackets(fldName, dba.DBMSType)));
                        first = false;
                    }
                    else
                    {
                        fldName = prefix + (addBracket ? SqlHelper.AddSquareBrackets(f.FldName, dba.DBMSType) : f.FldName);
                        if (useFldExpr && DBHelper._pureFldName(f.FldExpr, dba.DBMSType) != f.FldName)
                            s.Append(f.FldExpr);
                        else
                            s.Append(fldName);
                        if (asAlias && f.FldAlias != "")
                            s.Append(" as " + SqlHelper.AddSquareBrackets(dispNameAsAlias ? f.FldNameDisp : f.FldAlias, dba.DBMSType));
                        first = false;
                    }
                }
            }
            return s.ToString();
        }


        //清除相关数据
        /// <summary>
        /// 清除所有字段的过滤条件
        /// </summary>
        public void ClearFilter()
        {
            // Clears the filter of every field, so GetWherePartByFilter returns "" until a new
            // filter is set.
            foreach (BOFld f in m_hFlds.Values)
            {
                f.ClearFilter();
            }
        }
        /// <summary>
        /// 清除各个字段的当前值
        /// </summary>
        public void ClearValues()
        {
            // Empties every field's values and resets the count and Changed. Filters are kept.
            foreach (BOFld f in m_hFlds.Values)
            {
                f.ClearValues();
            }
            m_iRecordNum = 0;
            m_bChanged = false;
        }
        /// <summary>
        /// 清除字段的记录(记录数为0)，和过滤条件ClearFilter
        /// </summary>
        public void ClearValuesAndFilter()
        {
            // Does what ClearValues and ClearFilter do, in a single pass over the fields.
            foreach (KeyValuePair<string, BOFld> f in m_hFlds)
            {
                f.Value.ClearValues();
                f.Value.ClearFilter();
            }
            m_iRecordNum = 0;
            m_bChanged = false;
        }


        //插入，更新，删除 记录集
        /// <summary>
        /// 加入当前字段值至数据库intLoop
        /// </summary>
        /// <param name="index">若为-1，则要把数据集中的所有记录加入到数据库，否则只加入指定的记录，可以为0</param>
        /// <param name="checkUnique">检查唯一性，这个地方的翻转BO与reference的代码有不同</param>
        /// <param name="useTrans"></param>
        /// <param name="checkStrLen"></param>
        /// <param name="generateSysId"></param>
        /// <returns></returns>
        public bool Add2DB(int index = -1, string flds = "", bool checkUnique = true, int useTrans = -1, bool checkStrLen = false, bool generateSysId = true)
        {
            // An empty record set counts as success. A single record with index -1 is sent down
            // the one-record path, which also handles blobs and writes through _AddRecord2DB.
            if (m_iRecordNum <= 0)
                return true;
            bool isInnerTrans = false;
            if (m_iRecordNum == 1 && index == -1)
            {
                index = 0;
            }
            if (index == -1)
            {
                bool ret = true;
                // The default list leaves out read-only and identity fields and keeps NoRead
                // fields. Blob fields are still listed, which the check below relies on.
                string fldsTmp = (flds == "") ?
                   FldNames(EnumFldPrefix.none, false, false, true, false, "", false, false, true, false, true) : flds;
                bool hasBlob = false;
                string[] fs = fldsTmp.ToLower().Split(cstSplitChar);
                foreach (string n in fs)
                {
                    BOFld f;
                    if (Flds.TryGetValue(n, out f))
                    {
                        if (f.DataType == ESDataTypes.ESBlobType)
                        {
                            hasBlob = true;
                            break;
                        }
                    }
                }
                // Blobs need a separate SetBlob write per row, so each record is saved alone. The
                // && stops calling _AddRecord2DB after the first record that fails, so later
                // records are not attempted.
                if (hasBlob)
                {
                    //含blob字段，逐条保存
                    for (int i = 0; i < m_iRecordNum; i++)
                    {
                        ret = ret && _AddRecord2DB(i, flds, checkUnique, useTrans);
                    }
                }
                else
                {
                    #region for improving-performance
                    // Without blobs, the values of every record are gathered into one cols object
                    // and sent by a single InsertTable call.
                    cESParams cols = new cESParams();
                    cESParams blobCols = new cESParams();
                    bool hasNotNullBlob = false;
                    try
                    {
                        for (int i = 0; i < m_iRecordNum; i++)
                        {
                            if (checkUnique)
                            {
                                // The uniqueness check reads each record in turn. A failed record
                                // is skipped, and the result becomes false.
                                if (!CheckUnique(i))		//检查当前记录
                                {
                                    ret = false;
                                    continue;
                                }
                            }
                            // A gathering error, such as an undefined field name, returns false
                            // before anything is inserted.
                            if (!_GatherValueIntoParams(fldsTmp, ref cols, ref blobCols, ref hasNotNullBlob, i, EnumValueType.useValue, generateSysId, checkStrLen))
                                return false;
                            // Each record is refreshed as soon as its values are gathered, which
                            // is before the single InsertTable call runs.
                            _MarkSaved(i);
                        }

                        // BeginTrans sets isInnerTrans through ref. CommitTrans and the EndTrans
                        // in finally receive the same flag, and finally runs whether or not the
                        // insert throws.
                        BeginTrans(ref isInnerTrans);
                        // A useTrans of -1 means no transaction id is passed. Any other value is
                        // handed to InsertTable as its last argument.
                        if (useTrans != -1)
                        {
                            m_oDba.InsertTable(TableName, cols, m_sDb, null, useTrans);
                        }
                        else
                        {
                            m_oDba.InsertTable(TableName, cols, m_sDb);
                        }
                        CommitTrans(ref isInnerTrans);
                    }
                    catch (ESUserInputException pe)
                    {
                        throw pe;
                    }
                    catch (System.Exception e)
                    {
                        throw e;
                    }
                    finally
                    {
                        //在所有实现游标的方法的最后一定要添加的！
                        EndTrans(isInnerTrans);
                    }
                    #endregion
                }
                return ret;
            }
            else
            {
                return _AddRecord2DB(index, flds, checkUnique, useTrans);
            }
        }
        /// <summary>
        /// 加入当前字段的某一个记录值至数据库
        /// </summary>
        /// <param name="index"></param>
        /// <param name="checkUnique"></param>
        /// <param name="useTrans"></param>
        /// <returns></returns>
        protected bool _AddRecord2DB(int index = 0, string flds = "", bool checkUnique = true, int useTrans = -1)
        {
            // Runs in this order: the uniqueness check, gathering the non-blob and blob values,
            // InsertTable, SetBlob if needed, commit, and finally marking the record saved. It
            // always generates sys ids and skips the string-length check, because the matching
            // arguments are not passed on.
            bool isInnerTrans = false;
            try
            {
                if (checkUnique)
                    if (!CheckUnique(index))
                        return false;
                cESParams cols = new cESParams();
                cESParams blobCols = new cESParams();
                string fldsTmp = (flds == "") ?
                    FldNames(EnumFldPrefix.none, false, false, true, false, "", false, false, true, false, true) : flds;
                bool hasNotNullBlob = false;
                if (!_GatherValueIntoParams(fldsTmp, ref cols, ref blobCols, ref hasNotNullBlob, index, EnumValueType.useValue))
                    return false;

                BeginTrans(ref isInnerTrans);
                if (useTrans != -1)
                {
                    m_oDba.InsertTable(TableName, cols, m_sDb, null, useTrans);
                }
                else
                {
                    m_oDba.InsertTable(TableName, cols, m_sDb);
                }
                // The blob write comes after InsertTable because it finds the new row through the
                // primary-key values of this record. It runs only when at least one blob is
                // non-null.
                if (hasNotNullBlob && blobCols.count > 0)
                {
                    cESParams whereParas = new cESParams();
                    string where = GetWherePartByPk(ref whereParas, EnumFldPrefix.none, false, index);
                    m_oDba.SetBlob(TableName, blobCols, whereParas, Db);
                }
                CommitTrans(ref isInnerTrans);
                _MarkSaved(index);
                return true;
            }
            catch (Exception e)
            {
                // Any exception, including a failed uniqueness query or a missing blob file, is
                // recorded through SetErr and reported as false.
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(isInnerTrans);
            }
        }

        /// <summary>
        /// 用指定字段(默认为主键)更新表 (Y)
        /// </summary>
        /// <param name="index">若为-1，则要把数据集中的所有记录加入到数据库，否则只加入指定的记录，可以为0</param>
        /// <param name="keyFlds"></param>
        /// <param name="flds">空值表示所有字段；“-”开头表示除哪些字段</param>
        /// <returns></returns>
        public bool Update2DB(int index = -1, string keyFlds = "", string flds = "")
        {
            // Index -1 updates every record, and the && stops at the first record that fails.
            // Example: if record 1 of 3 fails, record 2 is not attempted and the result is false.
            bool ret = true;
            if (index == -1)
            {
                for (int i = 0; i < m_iRecordNum; i++)
                {
                    ret = ret && _UpdateRecord2DB(i, keyFlds, flds);
                }
            }
            else
            {
                ret = _UpdateRecord2DB(index, keyFlds, flds);
            }
            return ret;
        }
        /// <summary>
        /// 更新当前符合过滤条件的记录
        /// </summary>
        /// <param name="flds"></param>
        /// <param name="useTrans"></param>
        /// <returns></returns>
        public bool UpdateByFilter(string flds = "", int useTrans = -1)
        {
            // The where parameters come from the filters, built with callByUpdateByFilter set so
            // that in and not in lists are inlined as one text parameter. The new values are taken
            // from record 0.
            bool isInnerTrans = false;
            try
            {
                cESParams wheres = new cESParams();
                GetWherePartByFilter(ref wheres, EnumFldPrefix.none, true);
                if (wheres == null)
                {
                    return false;
                }
                // The default list leaves out read-only fields but keeps identity and NoRead
                // fields.
                string fldsTmp = (flds == "") ?
                   FldNames(EnumFldPrefix.none, false, false, true, false, "", false, false, true, false, false, true) : flds;
                cESParams cols = new cESParams();
                cESParams blobCols = new cESParams();
                bool hasNotNullBlob = false;	//是否有非空的blob
                if (!_GatherValueIntoParams(fldsTmp, ref cols, ref blobCols, ref hasNotNullBlob))
                    return false;

                BeginTrans(ref isInnerTrans);
                // Blob columns are written before the other columns, and both use the same filter
                // parameters. A failed SetBlob throws with the accessor's error text, and the
                // catch turns that into false.
                if (blobCols.count > 0)
                {
                    if (m_oDba.SetBlob(TableName, blobCols, wheres) == false)
                    {
                        throw new ESDBException(m_oDba.errDescription);
                    }
                }
                if (useTrans != -1)
                {
                    m_oDba.UpdateTable(TableName, cols, wheres, m_sDb, null, useTrans);
                }
                else
                {
                    m_oDba.UpdateTable(TableName, cols, wheres, m_sDb);
                }
                // The result is CommitTrans's own result, so a failed commit returns false without
                // throwing.
                return CommitTrans(ref isInnerTrans);
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(isInnerTrans);
            }
        }

        private bool _UpdateRecord2DB(int index = 0, string keyFlds = "", string flds = "")
        {
            // The key fields default to the primary key. Their parameters come from old values, so
            // a record whose key has changed still finds its row. Example: id loaded as 5 and
            // changed to 6 is matched on 5 and set to 6.
            string keyFldsTmp = (keyFlds == "") ? PkFlds : keyFlds;
            bool isInnerTrans = false;
            try
            {
                cESParams whereParas = new cESParams();
                if (keyFldsTmp != "")
                    whereParas = _GatherValueIntoParams(keyFldsTmp, EnumValueType.useOldValue, index);
                // A null result means a key field is not defined, and the error is already set. An
                // empty key list leaves the where parameters empty.
                if (whereParas == null)
                {
                    return false;
                }
                string fldsTmp = (flds == "") ?
                    FldNames(EnumFldPrefix.none, false, false, true, false, "", false, false, true, false, false, true) : flds;
                cESParams cols = new cESParams();
                cESParams blobCols = new cESParams();
                bool hasNotNullBlob = false;	//是否有非空的blob
                if (!_GatherValueIntoParams(fldsTmp, ref cols, ref blobCols, ref hasNotNullBlob, index))
                    return false;
                BeginTrans(ref isInnerTrans);
                if (blobCols.count > 0)
                {
                    if (m_oDba.SetBlob(TableName, blobCols, whereParas) == false)
                    {
                        throw new ESDBException(m_oDba.errDescription);
                    }
                }
                // UpdateTable is skipped when every listed column is a blob. After the update,
                // _MarkSaved calls Refresh on every field for this record.
                if (cols.count > 0)
                {
                    m_oDba.UpdateTable(TableName, cols, whereParas, m_sDb);
                }
                CommitTrans(ref isInnerTrans);
                _MarkSaved(index);
                return true;
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                EndTrans(isInnerTrans);
            }
        }

        /// <summary>
        /// 取一条记录
        /// 用过滤字段指定的条件取第一条记录，其他字段取到相应的值（如果getFlds不为"",则只取这些字段的）
        /// </summary>
        /// <param name="getFlds">要读取的字段集,"*"或""表示所有字段</param>
        /// <param name="commitQueryOrNot"></param>
        /// <returns></returns>
        public bool GetOne(string getFlds = "", bool commitQueryOrNot = false)
        {
            // The where clause comes from the current filters. The default column list is
            // bracketed and leaves out NoRead fields. MakeSql is asked for 1 row from the view
            // spec.
            m_bExisting = false;
            IESRecordset rs = null;
            try
            {
                bool ret = true;
                cESParams wheres;
                string where = "";
                wheres = new cESParams();
                where = GetWherePartByFilter(ref wheres);
                string getFldsTmp = (getFlds == "") ? FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, true, false, true) : getFlds;
                string sql = SqlHelper.MakeSql(getFldsTmp, ViewSpec, where, "", false, false, 1, 0, m_oDba.DBMSType);
                // commitQueryOrNot runs the query through dba.CommitQuery, and otherwise through
                // m_oDba.ExecQuery.
                if (commitQueryOrNot) 
                    rs = dba.CommitQuery(sql, wheres);
                else 
                    rs = m_oDba.ExecQuery(sql, wheres, null);

                // When the accessor is in query-batch mode, nothing is read and the result stays
                // true. Otherwise the values are cleared and at most one record is loaded. An
                // empty result still returns true with RecordNum 0.
                if (!m_oDba.inQryBatch)
                    ret = _GetFirstRecordFromRs(rs);
                //不关闭此rs，对于同一对象再执行查询的话会出错的
                rs.Dispose();
                m_bChanged = false;
                return ret;
            }
            catch (System.Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                using (rs) { }
            }
        }
        /// <summary>
        /// 获取一个页面的记录
        /// 返回的记录集并没有做限制到指定页的任何操作
        /// </summary>
        /// <param name="pageSize"></param>
        /// <param name="pageNo">如果是0，则取第一页</param>
        /// <param name="pageCount">得到的该记录集总共有多少页</param>
        /// <param name="totalRecordCount">符合条件的总记录数，！=0表示执行过</param>
        /// <returns></returns>
        public IESRecordset GetRsOnePage(int pageSize, ref int pageNo, ref int pageCount, ref int totalRecordCount, string select = "", string orderBy = "", bool distinct = false)
        {
            // Paging itself is done by SqlHelper.GetOnePage, which receives pageNo, pageCount and
            // totalRecordCount by ref together with the plain view name and st.dbMajorVersion.
            // Errors are sent to SetErr and null is returned.
            try
            {
                IESRecordset rs;
                cESParams wheres = new cESParams();
                string where = "";
                where = GetWherePartByFilter(ref wheres);
                string selectString = select;
                if (select == "")
                    selectString = FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, true, false, true);
                rs = SqlHelper.GetOnePage(m_oDba, pageSize, ref pageNo, ref pageCount, ref totalRecordCount,
                    selectString, ViewName, where, orderBy, wheres, st.dbMajorVersion, distinct);
                return rs;
            }
            catch (System.Exception e)
            {
                SetErr(e);
                return null;
            }
        }
        /// <summary>
        ///  使用当前字段的当前过滤条件取一个recordset
        /// </summary>
        /// <param name="distinct">是否要distinct</param>
        /// <param name="select">自行指定字段,可以有函数</param>
        /// <param name="orderBy"></param>
        /// <param name="topN"></param>
        /// <param name="asAlias"></param>
        /// <param name="useFldExpr"></param>
        /// <param name="commitQueryOrNot">方便由环境变量设置的环境赋值时(设为false)获取</param>
        /// <returns></returns>
        public IESRecordset GetRs(bool distinct = false, string select = "", string orderBy = "", int topN = 0, bool asAlias = false,
            bool useFldExpr = false, bool commitQueryOrNot = false)
        {
            try
            {
                IESRecordset rs;
                cESParams wheres = new cESParams();
                string where = "";
                where = GetWherePartByFilter(ref wheres);

                EnumFldPrefix fldPrefix = EnumFldPrefix.none;
                // When select is empty, or every comma item is a defined field, the list is
                // rebuilt by FldNames with brackets and display-name aliases. Otherwise select is
                // used as written. Example: "id,name" is rebuilt, but "max(id) as id" is used as
                // given.
                string fldTmp = (select == "" || Array.TrueForAll(select.ToLower().Split(cstSplitChar), n => m_hFlds.ContainsKey(n))) ?
                    FldNames(fldPrefix, asAlias, useFldExpr, false, false, select, true, false, false, true, false, true) : select;

                // The caller owns the returned recordset and must close it. GetList closes it
                // after reading.
                string sql = SqlHelper.MakeSql(fldTmp, ViewSpec, where, orderBy, false, distinct, topN, 0, m_oDba.DBMSType);
                if (commitQueryOrNot)
                    rs = dba.CommitQuery(sql, wheres);
                else
                    rs = m_oDba.ExecQuery(sql, wheres);
                return rs;
            }
            catch (System.Exception e)
            {
                SetErr(e);
                return null;
            }
        }
        /// <summary>
        /// 使用当前的过滤条件获得一个记录集
        /// 	distinct=true, 可以用于域值的reference，append=true的话，可用于VTreeview多次append,append也可用于归档
        ///		以下环境使用了rs.Count: BOSaveData._Save2XML,
        /// </summary>
        /// <param name="distinct">distinct=true, 可以用于域值的reference</param>
        /// <param name="select">自行指定字段,用于empty用关键字作为字段名时，使用函数等应当注意指定别名，如not getlist ... select="max(id) as id"，因为函数的别名在不同数据库中不一样</param>
        /// <param name="orderBy"></param>
        /// <param name="append">用于VTreeview多次append, 也可用于归档</param>
        /// <param name="topN"></param>
        /// <param name="commitQueryOrNot">方便由环境变量设置的环境赋值时(设为false)获取</param>
        /// <returns></returns>
        public bool GetList(bool distinct = false, string select = "", string orderBy = "", bool append = false, int topN = 0, bool commitQueryOrNot = false)
        {
            IESRecordset rs = null;
            try
            {
                bool ret = true;
                // An empty orderBy falls back to DftOrderFlds.
                string orderByTmp = string.IsNullOrEmpty(orderBy) ? DftOrderFlds : orderBy;
                rs = GetRs(distinct, select, orderByTmp, topN, false, false, commitQueryOrNot);
                // GetRs has already recorded its error through SetErr before returning null.
                if (rs == null)
                    return false;
                // append keeps the records already loaded and adds the new ones after them. In
                // query-batch mode nothing is read.
                if (!m_oDba.inQryBatch) ret = GetListFromRs(rs, append);
                rs.Close();
                m_bChanged = false;
                return ret;
            }
            catch (System.Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                using (rs) { }
            }
        }

        private string _CheckSelfRela(bool byFilter = true, int index = 0)
        {
            string sql = "";
            cESParams whereParas = new cESParams();
            if (byFilter)
            {
                sql = GetWherePartByFilter(ref whereParas, EnumFldPrefix.tableName);
            }
            else
            {
                sql = GetWherePartByPk(ref whereParas, EnumFldPrefix.tableName, false, index);
            }
            return "";
        }
        /// <summary>
        /// 从数据库中删除数据，删除条件：byFilter=true，按过滤条件来删除（当byFilter=false时，delete by pk vlaue 即index 处的记录)；
        /// 注意：若 byFilter=false，当同时设置了过滤条件，此时以index处的记录为主。
        /// </summary>
        /// <param name="byFilter"></param>
        /// <param name="index">若byFilter=false则指定哪个index;否则忽略</param>
        /// <param name="useTrans">使用哪个事务</param>
        /// <returns></returns>
        public bool Delete(bool byFilter = true, int index = 0, int useTrans = -1)
        {
            // Runs in this order: build the where clause, check the self-references, begin the
            // transaction, build the delete for the DBMS, execute, commit, and then drop the
            // record from memory when deleting by key. The where parts carry the table-name prefix
            // so that they stay unambiguous in the self-join below.
            IESRecordset rs = null;
            bool isInnerTrans = false;
            try
            {

                string where = "";
                cESParams whereParas = new cESParams();
                if (byFilter)
                {
                    where = GetWherePartByFilter(ref whereParas, EnumFldPrefix.tableName);
                }
                else
                {
                    where = GetWherePartByPk(ref whereParas, EnumFldPrefix.tableName, false, index);
                }
                // For each relation the table is joined with itself, with the copy named son.
                // son.fk is compared with the parent's pk, and the delete condition applies to the
                // parent. Example: relation id/parentid with a filter on id 5 lists the child rows
                // whose parentid is 5.
                if (m_lSelfRela.Count > 0)
                {
                    //只支持单字段
                    string sql = "";
                    string flds = "";
                    string fk = "";
                    string pk = "";
                    string w = "";
                    int promptNo = 0;
                    for (int i = 0; i < m_lSelfRela.Count; i++)
                    {
                        fk = m_lSelfRela[i].Fk;
                        pk = m_lSelfRela[i].Pk;
                        promptNo = m_lSelfRela[i].Prompt;
                        if (i > 0)
                        {
                            flds += ",";
                            w += " and ";
                        }
                        flds += "son." + fk + " as " + m_hFlds[fk].FldNameDisp;
                        w += "son." + fk + "=" + m_sTableName + "." + pk;
                    }
                    if (where != "")
                        w = w + " and (" + where + ")";
                    sql = SqlHelper.MakeSql(flds, TableSpec + " as son," + TableSpec, w, "", false, false, 0, 0, DBMSTypes.MS_SQL_Server);
                    rs = m_oDba.ExecQuery(sql, whereParas);
                    string prompt1 = "";
                    // The summaries of all child rows found are joined with CRLF. Any child blocks
                    // the delete, which returns false with the prompt number of the last relation
                    // in the list, or cannot_delete_selfref_exists when that number is 0.
                    while (!rs.eof)
                    {
                        if (prompt1 != "")
                            prompt1 += "\r\n";
                        prompt1 += DBHelper.RecAbstract(rs);
                        rs.MoveNext();
                    }
                    rs.Close();
                    if (prompt1 != "")
                    {
                        if (promptNo == 0)
                            promptNo = (int)ErrCode.cannot_delete_selfref_exists;
                        SetErr(promptNo, CESEnum_ErrType.Customed, prompt1);
                        return false;
                    }
                }
                //增加记录数据到表_d_?与delete主体属于同一事务
                BeginTrans(ref isInnerTrans);
                string s = "";
                // These branches use the plain table name, and the Oracle, Access and PostgreSQL
                // ones also strip the "TableName." prefixes that were added to the where parts
                // above.
                if (m_oDba.DBMSType == DBMSTypes.unknown)
                {
                    s = "delete from " + TableName;
                }
                else if (DBHelper.IsOracle(FdsDbmsType) || DBHelper.IsACCESS(FdsDbmsType))
                {
                    s = "delete from " + TableName;
                    where = where.Replace(TableName + ".", "");
                }
                else if (FdsDbmsType == DBMSTypes.PostgreSQL)
                {
                    s = "delete from " + TableName;
                    where = where.Replace(TableName + ".", "");
                }
                else
                {
                    // The other branches delete through _FromPart, which gives the bracketed table
                    // name or the full spec aliased back to the table name. The prefixed where
                    // parts therefore still resolve.
                    if (m_oDba.DBMSType == DBMSTypes.MS_SQL_Server)//SQL SERVER
                        s = "delete " + SqlHelper.AddSquareBrackets(TableName, m_oDba.DBMSType) + " from " + _FromPart(false);
                    else
                        s = "delete from " + _FromPart(false);
                    DBHelper.InsertData2_d_(m_oDba, st, Db, TableName, _FromPart(false), where, whereParas);
                }
                // An empty filter leaves where empty, and then no where clause is appended.
                if (!string.IsNullOrEmpty(where))
                    s = s + " where " + where;

                if (useTrans != -1)
                {
                    m_oDba.ExecSql(ref s, whereParas, null, false, useTrans);
                }
                else
                {
                    m_oDba.ExecSql(ref s, whereParas);
                }

                bool ret = CommitTrans(ref isInnerTrans);
                // Only a successful delete by key removes the in-memory record at index, which
                // keeps the local set in line with the table.
                if (ret && !byFilter)
                {
                    RemoveRecord(index);
                }
                return ret;
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                using (rs) { }
                EndTrans(isInnerTrans);
            }
        }
        /// <summary>
        /// 将当前字段在记录的值连接起来（分隔符可指定但不能为“''”，当然仅限于DRPLink("''")）
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="ps">""表示所有的记录，相当于最后调用了MovwFirst、MoveNext...序列，若不为空 可形如"1,2,5"</param>
        /// <param name="splitChar"></param>
        /// <returns></returns>
        public string LinkFldValue(string fldName, string ps = "", string splitChar = ",")
        {
            // An empty ps joins every record. Otherwise ps lists record indexes. Example: values
            // a, b and c with ps "0,2" and splitChar ";" give "a;c".
            if (RecordNum == 0)
                return "";
            string linked = "";
            if (ps == "")
            {
                for (int i = 0; i < m_iRecordNum; i++)
                {
                    if (i > 0)
                        linked += splitChar;
                    linked += GetFldText(fldName, i);
                }
            }
            else
            {
                int[] ps2 = Pubfunc.ToIntArray(ps, ',');
                for (int i = 0; i < ps2.Length; i++)
                {
                    if (i > 0)
                        linked += splitChar;
                    linked += GetFldText(fldName, ps2[i]);
                }
            }
            return linked;
        }


        /// <summary>
        /// 根据类所属字段定义生成表
        /// </summary>
        /// <param name="dropIfExists">表存在时删除它</param>
        /// <param name="useTrans"></param>
        /// <returns></returns>
        public bool Create(bool dropIfExists = false, int useTrans = -1)
        {
            bool isInnerTrans = false;
            try
            {
                // A table with no fields throws. The catch below turns this into SetErr and false.
                if (m_hFlds.Count == 0)
                {
                    throw new ESProgException("No fields definded in " + TableName);
                }
                string sql = "";
                BeginTrans(ref isInnerTrans);
                // Drop runs inside the transaction that was just begun, with the same useTrans.
                // Its failure returns false, and finally still ends the transaction.
                if (dropIfExists)
                {
                    if (!Drop(useTrans))
                        return false;
                }
                bool isTempTbl = false;
                if (m_oDba.DBMSType == DBMSTypes.unknown)
                    sql = string.Format("create table if not exists {0}", TableName);
                else if (m_oDba.DBMSType != DBMSTypes.MS_SQL_Server) //主要指临时表以##开头
                {
                    // For DBMS types other than SQL Server, a name starting with "##" once
                    // brackets are removed is created as a temporary table that keeps its rows on
                    // commit.
                    isTempTbl = SqlHelper.RemoveBrackets(TableName, m_oDba.DBMSType).StartsWith("##");
                    if (isTempTbl)
                        sql = string.Format("create temporary table if not exists {0}", SqlHelper.AddSquareBrackets(TableName, dba.DBMSType));
                    else sql = string.Format("create table if not exists {0}", TableName);
                }
                else
                    sql = string.Format("if object_id(N'{0}',N'U') is null create table {0}", SqlHelper.AddSquareBrackets(TableName, dba.DBMSType));
                sql += "(";
                bool first = true;
                foreach (BOFld f in m_hFlds.Values)
                {
                    if (!first)
                        sql += ",";
                    // On MySQL, a text field with no collation of its own gets utf8_general_ci.
                    // Example: a text field "code" on MySQL gives the bracketed name, the type
                    // from DBHelper.InnerType, that collation and "null".
                    string collate = (string.IsNullOrEmpty(f.Collate) && m_oDba.DBMSType == DBMSTypes.MySql && f.DataType == ESDataTypes.ESVCharType)?" collate utf8_general_ci ":f.Collate;
                    // InnerType overrides the type that DBHelper.InnerType derives from DataType,
                    // Len, Dec and IsIdentity. Key and identity columns are declared not null. On
                    // an unknown DBMS, identity columns also get default ('AUTOINCREMENT').
                    sql += SqlHelper.AddSquareBrackets(f.FldName, m_oDba.DBMSType) + " " +
                        ((string.IsNullOrEmpty(f.InnerType))?(DBHelper.InnerType(m_oDba.DBMSType, f.DataType, f.Len, f.Dec, f.IsIdentity)):f.InnerType)+
                        ((string.IsNullOrEmpty(collate)) ? "" : " " + collate) +
                        ((f.IsPk || f.IsIdentity) ? " not null" : " null") +
                        ((f.IsIdentity && m_oDba.DBMSType == DBMSTypes.unknown)? " default ('AUTOINCREMENT')":"");
                    if (first)
                        first = false;
                }
                // The primary-key clause reuses m_sPk, so its columns follow AddField order.
                if (!string.IsNullOrEmpty(m_sPk))
                {
                    sql += string.Format (",primary key({0})", m_sPk);
                }
                sql += ")";
                if (isTempTbl)
                    sql += " on commit preserve rows";

                cESParams wheres = new cESParams();
                if (useTrans != -1)
                {
                    m_oDba.ExecSql(ref sql, null, null, false, useTrans);
                }
                else
                {
                    m_oDba.ExecSql(ref sql);
                }

                // A failed commit copies the accessor's error description and number into SetErr.
                bool ret = CommitTrans(ref isInnerTrans);
                if (!ret)
                {
                    SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
                }
                return ret;
            }
            catch (System.Exception e)
            {
                SetErr("BOTable.Create: " + e.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                EndTrans(isInnerTrans);
            }
        }
        /// <summary>
        /// 删除表
        /// </summary>
        /// <returns></returns>
        public bool Drop(int useTrans = -1)
        {
            // There is no catch here, so exceptions reach the caller, while EndTrans still runs.
            // Create calls this inside its own try, so there they become SetErr and false.
            bool isInnerTrans = false;
            try
            {
                string sql = "";
                cESParams wheres = new cESParams();
                switch (m_oDba.DBMSType)
                {
                    case DBMSTypes.unknown: sql = string.Format("drop table if exists {0}", TableName); break;
                    case DBMSTypes.Access:
                    case DBMSTypes.MySql: 
                    case  DBMSTypes.SQLite: 
                        sql = string.Format("drop table if exists {0}", SqlHelper.AddSquareBrackets(TableName, dba.DBMSType)); break;
                    // On SQL Server and the other types, a name starting with "#" is looked up in
                    // tempdb.dbo.sysobjects. Other tables are guarded with object_id so the drop
                    // is skipped when the table is missing.
                    default:
                        if (TableName.StartsWith("#"))//临时表
                            sql = string.Format("if exists (select * from tempdb.dbo.sysobjects where id = object_id(N'tempdb..{0}')) drop table {0}", TableName);
                        else
                            sql = string.Format("if object_id(N'{0}',N'U') is not null drop table {0}", SqlHelper.AddSquareBrackets(TableName, dba.DBMSType));
                        break;
                }

                BeginTrans(ref isInnerTrans);
                if (useTrans != -1)
                {
                    m_oDba.ExecSql(ref sql, wheres, null, false, useTrans);
                }
                else
                {
                    m_oDba.ExecSql(ref sql, wheres);
                }
                bool ret = CommitTrans(ref isInnerTrans);
                if (!ret)
                {
                    SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
                }
                return ret;
            }
            finally
            {
                EndTrans(isInnerTrans);
            }
        }
        /// <summary>
        /// 创建索引
        /// </summary>
        /// <param name="idxName">带顺序的形如abc desc</param>
        /// <param name="idxFlds"></param>
        /// <param name="isUnique"></param>
        /// <param name="clustered"></param>
        /// <returns></returns>
        public bool CreateIndex(string idxName, string idxFlds, bool isUnique = false, bool clustered = false)
        {
            // idxFlds can carry an order, for example "abc desc", because it is inserted between
            // the parentheses unchanged. Unlike Create and Drop, no useTrans is passed, and
            // exceptions reach the caller.
            bool isInnerTrans = false;
            try
            {
                string sql = "";
                cESParams wheres = new cESParams();
                switch (m_oDba.DBMSType)
                {
                    case DBMSTypes.unknown: sql = string.Format("create index if not exists {0} on {1} ({2})", idxName, TableName, idxFlds); break;
                    default:
                        sql = string.Format("create {0} {1} index {2} on {3} ({4}) on primary", isUnique ? "unique" : "", clustered ? "clustered" : "", idxName, TableName, idxFlds);
                        break;
                }

                BeginTrans(ref isInnerTrans);
                m_oDba.ExecSql(ref sql, wheres);
                bool ret = CommitTrans(ref isInnerTrans);
                if (!ret)
                {
                    SetErr(m_oDba.errDescription, m_oDba.errNumber, CESEnum_ErrType.Customed);
                }
                return ret;
            }
            finally
            {
                EndTrans(isInnerTrans);
            }
        }


        #endregion public methods

        //protected methods
        #region protected methods

        //1-StrToBlobCol
        private void _SetBlobCol(ref cESParams blobCols, ref bool hasNotNullBlob, string name, string value, bool isFile = true, bool isNull = false)
        {
            try
            {
                // Each call appends at the next position, which is the current count. In file mode
                // a non-empty path must exist or the call throws, and an empty path adds a null
                // blob. In string mode isNull is passed through.
                int col = blobCols.count;
                if (isFile)
                {
                    if (value != "")
                    {
                        if (System.IO.File.Exists(value))//存在
                        {
                            blobCols.SetBlob(col, name, value, false);
                            // hasNotNullBlob becomes true only for an existing file or a non-null
                            // string. _AddRecord2DB uses it to decide whether SetBlob must run.
                            hasNotNullBlob = true;
                        }
                        else
                            throw new Exception(string.Format("The file {0} does not exist.", value));
                    }
                    else
                        blobCols.SetBlob(col, name, "", true);
                }
                else
                {
                    blobCols.SetBlobStr(col, name, value, isNull);
                    if (!isNull)
                    {
                        hasNotNullBlob = true;
                    }
                }
            }
            catch (Exception be)
            {
                // Every failure is rethrown as a plain Exception with this prefix, so the original
                // exception type does not reach callers.
                throw new Exception("Error in _SetBlobCol: " + be.Message);
            }
        }

        private void _SetBlobCol(ref cESParams blobCols, ref bool hasNotNullBlob, BOFld f, int index)
        {
            if (!(f.DataType == ESDataTypes.ESBlobType))
                return;
            // The source, set by SetFldBlob, is preferred over the value. Fields that are not
            // blobs are ignored.
            object src = f.Source(index) ?? f.Value(index);
            string value = (src == null) ? "" : src.ToString();
            _SetBlobCol(ref blobCols, ref hasNotNullBlob,f.FldName, value, f.BlobIsFile,f.IsNull(index));
        }

        //2-SetCol
        //指定了字段名，白给数据类型，前后的用于条件等(cIndex=-1就是未指定),cIndex从0开始
        private void _SetCol(ref cESParams cols, string name, object v, ESDataTypes dataType, bool isNull = false, string op = null, bool plainText = false, int cIndex = -1)
        {
            DBHelper.SetColObject(ref cols, name, v, dataType, isNull, op, plainText, cIndex);
        }

        /// <summary>
        /// 由字段BOField对象集合stCols指定了字段名，由整理过的值作为存入数据库的两个要素中的一个
        /// </summary>
        /// <param name="cols"></param>
        /// <param name="f"></param>
        /// <param name="compareWith"></param>
        /// <param name="index"></param>
        /// <param name="cIndex">用于条件时，由于不同类型的字段的过滤用的不同，所以指明的cIndex，如遇到Or的情况即把多个条件联系起来时</param>
        /// <param name="checkStrLen"></param>
        private void _SetCol(ref cESParams cols, BOFld f, EnumValueType compareWith = EnumValueType.useValue, int index = 0, int cIndex = -1, bool checkStrLen = false)
        {
            object v = "";
            string op = "=";
            switch (compareWith)
            {
                // useValue and useOldValue always use the "=" operator. useFilter takes the
                // filter's first value and its own operator.
                case EnumValueType.useValue: v = f.Value(index); break;
                case EnumValueType.useOldValue: v = f.Value(index, true); break;
                case EnumValueType.useFilter: v = f.Filter.val1; op = f.Filter.op; break;
            }
            // A current text value that is null is sent as "", except for hierarchyid fields.
            // Whether it counts as null then depends on BOFld.IsNull, because v is no longer null.
            if (compareWith == EnumValueType.useValue && f.DataType == ESDataTypes.ESVCharType && !f.IsHierarchyid)
            {
                if (v == null)
                    v = "";
            }
            // Old values and filter values count as null only when they are null, and they are
            // never sent as plain text.
            bool isNull = (compareWith == EnumValueType.useValue) ? (f.IsNull(index) || v == null) : (v == null);
            bool asPlainText = (compareWith == EnumValueType.useValue) ? f.IsPlainText(index) : false;
            
            // The length check applies to non-null text values when checkStrLen is set. It throws
            // an ESUserInputException whose message, from resource 35633, holds the display name,
            // the value and the limit.
            if (checkStrLen && !isNull && f.DataType == ESDataTypes.ESVCharType)
            {
                if (f.Len > 0 && v.ToString().Length > f.Len)
                {
                    throw new ESUserInputException(
                        string.Format(ResourceExternal.LoadResString(35633, "[{0}] 的值 \"{1}\" 超出了长度 \"{2}\", 请检查值是否正确, 或者增加字段数据类型的长度。"),
                        f.FldNameDisp, v.ToString(), f.Len));
                }
            }
            string colName = f.FldName;
            colName = SqlHelper.AddSquareBrackets(colName, dba.DBMSType);
            _SetCol(ref cols, colName, v, f.DataType, isNull, op, asPlainText, cIndex);
        }

        /// <summary>
        /// 用于一个表自引用时的检测
        /// </summary>
        /// <param name="cols"></param>
        /// <param name="f"></param>
        /// <param name="index"></param>
        /// <param name="oldValue"></param>
        private void _SetColWithValue(ref cESParams cols, BOFld f, int index = 0, bool oldValue = false)
        {
            // Used by _CheckUnique to send the new key value. The parameter name is the raw
            // FldName with no brackets, no operator and no null flag.
            object v = f.Value(index, oldValue);
            _SetCol(ref cols, f.FldName, v, f.DataType, false, null, false);
        }
        //3-SetColWithFilter
        private void _SetColWithFilter(ref cESParams cols, BOFld f)
        {
            _SetCol(ref cols, f.FldName, f.Filter.val1, f.DataType, false, null, false);
        }
        //4-FldsChanged,用于对更新部分数据是优化更新
        private bool _FldsChanged(string flds, int index = 0)
        {
            // Returns false for an empty list and true as soon as one field differs. Null on
            // either side is compared as "". Object.Equals is used, so boxed values of different
            // types differ; for example, int 5 and long 5 count as changed.
            if (flds == "")
                return false;
            bool r = false;
            string[] fs = flds.ToLower().Split(cstSplitChar);
            for (int i = 0; i < fs.Length; i++)
            {
                BOFld f = Flds[fs[i]];
                object v = f.Value(index);
                object v_ = f.Value(index, true);
                if (v == null)
                    v = "";
                if (v_ == null)
                    v_ = "";
                if (!v.Equals(v_))
                {
                    r = true;
                    break;
                }
            }
            return r;
        }

        //5-CheckUnique,适于代码代替trigger用
        internal bool _CheckUnique(string flds, int index = 0, bool checkInView = false, int errCode = 0)
        {
            string[] fs;
            cESParams whereParas = new cESParams();
            IESRecordset rs = null;
            BOFld f;
            string pvDescribe = "";
            string wherePart1 = "";
            string wherePart2 = "";
            string sql = "";
            try
            {
                // A record whose key values have not changed is accepted without a query.
                if (!_FldsChanged(flds, index))//如果该记录没有更改，则返回成功
                    return true;
                fs = flds.ToLower().Split(cstSplitChar);
                for (int i = 0; i < fs.Length; i++)
                {
                    if (i > 0)
                    {
                        pvDescribe += ", ";
                        wherePart1 += " and ";
                    }
                    f = Flds[fs[i]];
                    // A read-only key field ends the check with success unless checkInView is set.
                    if (f.ReadOnly && !checkInView)
                        return true;
                    _SetColWithValue(ref whereParas, f, index);
                    wherePart1 += f.FldName + "=?";
                    pvDescribe += f.FldNameDisp + '=' + f.Text(index);
                }
                for (int i = 0; i < fs.Length; i++)
                {
                    if (i > 0)
                    {
                        wherePart2 += " and ";
                    }
                    f = Flds[fs[i]];
                    if (f.Value(index, true) == null)
                    {
                        // The second pass describes the row's own original key. A null old value
                        // becomes "is null", and other old values get parameters with a random
                        // suffix so their names differ from the new-value parameters.
                        wherePart2 = wherePart2 + f.FldName + " is null";
                    }
                    else
                    {
                        _SetCol(ref whereParas, f.FldName + "_" + Pubfunc.RandomNo(), f.Value(index, true), f.DataType, false, null, false);
                        wherePart2 = wherePart2 + f.FldName + "=?";
                    }
                }
                // The query looks for other rows that hold the new key. Example: id changed from 5
                // to 6 gives "id=? and not (id=?)" with 6 and 5. For a new record the condition is
                // "id=? and not (id is null)".
                sql = SqlHelper.MakeSql(fs[0], checkInView ? ViewSpec : TableSpec, wherePart1 + " and not (" + wherePart2 + ")", "", false, false, 0, 0, DBMSTypes.MS_SQL_Server);
                rs = m_oDba.ExecQuery(sql, whereParas);
                if (!rs.eof)
                {
                    // When a row is found, the error carries the given code or duplicate_key, and
                    // a text of the form "Display=text" for each key field.
                    SetErr(errCode == 0 ? (int)ErrCode.duplicate_key : errCode, CESEnum_ErrType.Customed, pvDescribe);
                    return false;
                }
            }
            catch (Exception e)
            {
                SetErr(e);
                return false;
            }
            finally
            {
                using (rs) { }
            }
            return true;
        }
        /// <summary>
        /// 检查PK和AK等,根据规则判断是否可以存盘
        /// </summary>
        /// <param name="index"></param>
        /// <param name="checkInView"></param>
        /// <returns></returns>
        public bool CheckUnique(int index = 0, bool checkInView = false)
        {
            // The primary key is checked first, against the table and with the default code. Then
            // each alternate key is checked in Aks order with its own stored code and checkInView,
            // stopping at the first failure.
            bool ret = true;
            if (PkFlds != "")
                ret = _CheckUnique(PkFlds, index);
            if (!ret)
                return false;
            if (AkNum > 0)
            {
                int errCode = 0;
                foreach (int i in Aks.Keys)
                {
                    errCode = 0;
                    if (m_hAkErrCode.ContainsKey(i))
                        errCode = m_hAkErrCode[i];
                    ret = _CheckUnique(m_hAks[i], index, checkInView, errCode);
                    if (!ret)
                        break;
                }
            }
            return ret;
        }
        /// <summary>
        /// 确定某记录已经入库
        /// </summary>
        /// <param name="index"></param>
        public void _MarkSaved(int index = 0)
        {
            // Public despite the underscore, and used after each insert or update. It refreshes
            // only the given record in every field and clears Changed for the whole table.
            foreach (BOFld f in m_hFlds.Values)
                f.Refresh(index);	//一定要refresh,比如以PKey作为条件作update
            m_bChanged = false;
        }

        //6-GatherValueIntoParams 捕获数据包数据至一个Params变量
        private cESParams _GatherValueIntoParams(string flds, EnumValueType valueType = EnumValueType.useFilter, int index = 0)
        {
            // Builds parameters for the listed fields and skips blobs. An undefined name records
            // fld_not_defined and returns null, which _UpdateRecord2DB reports as false. The
            // default value source is the filter.
            cESParams cols = new cESParams();

            string[] fs = flds.ToLower().Split(cstSplitChar);
            BOFld f;
            for (int i = 0; i < fs.Length; i++)
            {
                if (!Flds.TryGetValue(fs[i], out f))
                {
                    SetErr(new ESProgException((int)ErrCode.fld_not_defined, fs[i]));
                    return null;
                }
                if (f.DataType == ESDataTypes.ESBlobType) 	//blob字段不许选用插入
                {
                    continue;
                }
                _SetCol(ref cols, f, valueType, index);
            }
            return cols;
        }
        private bool _GatherValueIntoParams(string flds, ref cESParams cols, ref cESParams blobCols, ref bool hasNotNullBlob, int index = 0, EnumValueType valueType = EnumValueType.useValue, bool generateSysId = true, bool checkStrLen = false)
        {
            string[] fs = flds.ToLower().Split(cstSplitChar);
            BOFld f;
            object v1 = null;
            bool updTimeInFlds = false;
            int i2 = -1;
            for (int i = 0; i < fs.Length; i++)
            {
                if (!Flds.TryGetValue(fs[i], out f))
                {
                    SetErr(new ESProgException((int)ErrCode.fld_not_defined, fs[i]));
                    return false;
                }
                // Identity columns are never sent. On a known DBMS, an updtime field with no value
                // is skipped here and added after the loop.
                if (f.IsIdentity)		//identity的字段
                    continue;
                if (m_oDba.DBMSType != DBMSTypes.unknown && f.FldName.ToLower() == "updtime" && f.Value(index) == null)
                {
                    updTimeInFlds = true;
                    continue;
                }

                // Example: a SysIdTmpId field holding "" gets a string from DBHelper.GetSysId_s
                // before it is gathered. The casts assume char ids are stored as string and the
                // others as int.
                if (generateSysId)
                {
                    if (f.SysIdName != CESEnum_SysId.none)
                    {
                        v1 = f.Value(index);
                        if (_IsCharSysId(f.SysIdName))
                        {
                            if (v1 == null || (string)v1 == "")
                                f.SetValue(DBHelper.GetSysId_s(m_oDba, f.SysIdName), index);
                        }
                        else
                        {
                            if (v1 == null || (int)v1 == 0)
                                f.SetValue(DBHelper.GetSysId(m_oDba, f.SysIdName), index);
                        }
                    }
                }
                if (f.DataType == ESDataTypes.ESBlobType)
                {
                    _SetBlobCol(ref blobCols, ref hasNotNullBlob, f, index);
                }
                else
                {
                    // i2 numbers only the non-blob columns of this call, starting at 0, and is
                    // passed to _SetCol as cIndex.
                    i2++;
                    _SetCol(ref cols, f, valueType, index, i2, checkStrLen);
                }
            }

            // If updtime is listed and already holds a value, it was gathered in the loop and
            // kept. Otherwise it is set to the current-time function and appended as the next
            // column. Example: "id,name,updtime" with a null updtime sends updtime as cIndex 2.
            if (m_oDba.DBMSType != DBMSTypes.unknown && Flds.TryGetValue("updtime", out f))
            {
                if (Pubfunc.f_itemExists("updtime", flds.ToLower(), ",") && !updTimeInFlds)
                    return true;
                SetFldValueCurrentTime("updtime", index);
                _SetCol(ref cols, f, valueType, index, i2 + 1);
            }

            return true;
        }


        //7-取当前字段设置用于其他SQL的参数
        /// <summary>
        /// 根据字段以pk定义的字段，合成where语句
        /// </summary>
        /// <param name="whereParas"></param>
        /// <param name="index"></param>
        /// <param name="useTableAlias"></param>
        /// <param name="fldPrefix"></param>
        /// <param name="useOldValue"></param>
        /// <param name="useViewName"></param>
        /// <returns></returns>
        public string GetWherePartByPk(ref cESParams whereParas, EnumFldPrefix fldPrefix = EnumFldPrefix.none, bool useTableAlias = false, int index = -1,
            bool useViewName = false, bool useOldValue = false)
        {
            // With no records this returns "1=2", which matches nothing. Index -1 joins every
            // record with "or" and each record's key fields with "and". Example: key
            // "orgid,userid" and 2 records give "((orgid=? and userid=?) or (orgid=? and
            // userid=?))" with 4 parameters.
            if (m_iRecordNum == 0)
            {
                return "1=2";
            }
            string wheres = "";
            string prefix = "";
            int from = 0;
            int to = m_iRecordNum;
            switch (fldPrefix)
            {
                case EnumFldPrefix.tableName: prefix = m_sTableName + DOT; break;
                case EnumFldPrefix.viewName: prefix = m_sViewName + DOT; break;
                case EnumFldPrefix.tableAlias: prefix = m_sTableAlias + DOT; break;
            }
            if (index != -1)
            {
                from = index;
                to = index + 1;
            }
            string w = "";
            for (int i = from; i < to; i++)
            {
                if (i > from)
                    wheres += " or ";
                w = "";
                foreach (BOFld f in m_hFlds.Values)
                {
                    if (!f.IsPk)
                    {
                        continue;
                    }
                    if (w != "")
                        w += " and ";
                    w = w + prefix + f.FldName + "=?";
                    // Parameters are appended in the same order as the ? placeholders. The value
                    // is the old one when useOldValue is set.
                    _SetCol(ref whereParas, f, useOldValue ? EnumValueType.useOldValue : EnumValueType.useValue, i);

                }
                wheres = wheres + "(" + w + ")";
            }
            if (!string.IsNullOrEmpty (wheres))
                wheres = "(" + wheres + ")";
            return wheres;
        }
        /// <summary>
        /// 使用当前的Filter值合成where语句
        /// </summary>
        /// <param name="wheres"></param>
        /// <param name="fldPrefix"></param>
        /// <returns></returns>
        public string GetWherePartByFilter(ref cESParams wheres, EnumFldPrefix fldPrefix = EnumFldPrefix.none, bool callByUpdateByFilter = false)
        {
            // Each field with a non-empty operator adds one parenthesized clause, and the clauses
            // are joined with "and". Parameters are appended to wheres in placeholder order, so
            // clauses and parameters must be built together. Fields with no filter are skipped.
            string wheres2 = "";
            string wheres1 = "";
            string tmpStr = "";
            string f1 = "";
            StringBuilder sb2 = new StringBuilder();
            string strTmp = "";

            // After "]]" is removed, a table name that splits into more than 3 parts on "].[" gets
            // no field prefix at all. Example: "[a].[b].[c].[d]" has 4 parts.
            string tableName = m_sTableName.Replace("]]", "");
            if (tableName.Split(new string[] { "].[" }, StringSplitOptions.None).Length > 3)
                fldPrefix = EnumFldPrefix.none;

            foreach (BOFld f in Flds.Values)
            {
                if (string.IsNullOrEmpty(f.Filter.op))
                {
                    continue;
                }
                switch (fldPrefix)
                {
                    case EnumFldPrefix.tableName:
                        // A name that already has brackets is used as it is, with the raw field
                        // name. Otherwise both the name and the field are bracketed.
                        if (SqlHelper.WithBrackets(m_sTableName, dba.DBMSType))
                        {
                            strTmp = m_sTableName + DOT + f.FldName;
                        }
                        else
                        {
                            strTmp = SqlHelper.AddSquareBrackets(m_sTableName, dba.DBMSType) + DOT + SqlHelper.AddSquareBrackets(f.FldName, dba.DBMSType);
                        }
                        break;
                    case EnumFldPrefix.viewName:
                        if (SqlHelper.WithBrackets(m_sViewName, dba.DBMSType))
                        {
                            strTmp = m_sViewName + DOT + f.FldName;
                        }
                        else
                        {
                            strTmp = SqlHelper.AddSquareBrackets(m_sViewName, dba.DBMSType) + DOT + SqlHelper.AddSquareBrackets(f.FldName, dba.DBMSType);
                        }
                        break;
                    case EnumFldPrefix.tableAlias:
                        if (SqlHelper.WithBrackets(m_sTableAlias, dba.DBMSType))
                        {
                            strTmp = m_sTableAlias + DOT + f.FldName;
                        }
                        else
                        {
                            strTmp = SqlHelper.AddSquareBrackets(m_sTableAlias, dba.DBMSType) + DOT + SqlHelper.AddSquareBrackets(f.FldName, dba.DBMSType);
                        }
                        break;
                    default:
                        strTmp = SqlHelper.AddSquareBrackets(f.FldName, dba.DBMSType);
                        break;
                }

                f1 = f.FldName;

                switch (f.Filter.op)
                {
                    case "like":
                        wheres1 = strTmp + " like ? ESCAPE '''' ";
                        tmpStr = f.Filter.val1.ToString();
                        // The pattern is wrapped in % unless it already starts or ends with one.
                        // Example: "abc" becomes "%abc%", while "abc%" is left alone. Extra values
                        // add more like tests joined with or.
                        if (tmpStr[0] != '%' && tmpStr[tmpStr.Length - 1] != '%') tmpStr = '%' + tmpStr + '%';
                        _SetCol(ref wheres, f1, tmpStr, f.DataType, false, "like");
                        for (int i = 0; i < f.Filter.vals.Count; i++)
                        {
                            tmpStr = f.Filter.vals[i].ToString();
                            if (tmpStr[0] != '%' && tmpStr[tmpStr.Length - 1] != '%') tmpStr = '%' + tmpStr + '%';
                            _SetCol(ref wheres, f1, tmpStr, f.DataType, false, "like");
                            wheres1 += " or " + strTmp + " like ? ESCAPE '''' ";
                        }
                        break;
                    case "not like":
                        // Each value gets the same % wrapping as like, but the tests are joined
                        // with and, so a row must match none of the patterns.
                        wheres1 = strTmp + "not like ? ESCAPE '''' ";
                        tmpStr = f.Filter.val1.ToString();
                        if (tmpStr[0] != '%' && tmpStr[tmpStr.Length - 1] != '%') tmpStr = '%' + tmpStr + '%';
                        _SetCol(ref wheres, f1, tmpStr, f.DataType, false, "not like");
                        for (int i = 0; i < f.Filter.vals.Count; i++)
                        {
                            tmpStr = f.Filter.vals[i].ToString();
                            if (tmpStr[0] != '%' && tmpStr[tmpStr.Length - 1] != '%') tmpStr = '%' + tmpStr + '%';
                            _SetCol(ref wheres, f1, tmpStr, f.DataType, false, "not like");
                            wheres1 += " and " + strTmp + "not like ? ESCAPE '''' ";
                        }
                        break;
                    case "relike":
                        // The test is reversed: the parameter value must contain the column's
                        // text. Example: a value of "north gate" matches rows whose column is
                        // "gate". Each DBMS gets its own concatenation syntax.
                        if (dba.DBMSType == DBMSTypes.MS_SQL_Server)
                            wheres1 = string.Format("? like '%'+{0}+'%' ESCAPE '''' ", strTmp);
                        else if (dba.DBMSType == DBMSTypes.SQLite)
                            wheres1 = string.Format("? like fCONCAT('%',{0},'%') ESCAPE '''' ", strTmp);
                        else
                            wheres1 = string.Format("? like CONCAT('%',{0},'%') ESCAPE '''' ", strTmp);
                        tmpStr = f.Filter.val1.ToString();
                        _SetCol(ref wheres, f1, tmpStr, f.DataType, false, "relike");
                        for (int i = 0; i < f.Filter.vals.Count; i++)
                        {
                            tmpStr = f.Filter.vals[i].ToString();
                            _SetCol(ref wheres, f1, tmpStr, f.DataType, false, "relike");
                            if (dba.DBMSType == DBMSTypes.MS_SQL_Server)
                                wheres1 += " or " + string.Format("? like '%'+{0}+'%' ESCAPE '''' ", strTmp);
                            else if (dba.DBMSType == DBMSTypes.SQLite)
                                wheres1 += " or " + string.Format("? like fCONCAT('%',{0},'%') ESCAPE '''' ", strTmp);
                            else
                                wheres1 += " or " + string.Format("? like CONCAT('%',{0},'%') ESCAPE '''' ", strTmp);
                        }
                        break;
                    case "between":
                        // val1 is the lower bound and val2 the upper bound, both inclusive, sent
                        // as two parameters with >= and <=.
                        wheres1 = strTmp + ">=? and " + strTmp + "<=?";
                        _SetCol(ref wheres, f1, f.Filter.val1, f.DataType, false, ">=");
                        _SetCol(ref wheres, f1, f.Filter.val2, f.DataType, false, "<=");

                        break;
                    case "in":
                    case "not in":
                        // For UpdateByFilter, the whole list is sent as one plain-text parameter.
                        // Non-numeric values are quoted with inner quotes doubled. Example: a and
                        // b'c give ('a','b''c').
                        if (callByUpdateByFilter)//UpdateByFilter传送会很麻烦
                        {
                            wheres1 = "";
                            strTmp = f.Filter.val1.ToString();
                            for (int i = 0; i < f.Filter.vals.Count; i++)
                            {
                                Pubfunc.f_appItemToList(f.Filter.vals[i].ToString(), ref strTmp, ",", false);
                            }

                            //通用Filter的where条件采用此方式，非数值类型的值用单引号括起
                            if (!(f.DataType == ESDataTypes.ESIntType || f.DataType == ESDataTypes.ESNumbericType))
                            {
                                strTmp = "'" + strTmp.Replace("'", "''").Replace(",", "','") + "'";
                            }
                            strTmp = "(" + strTmp + ")";

                            _SetCol(ref wheres, f1, (object)strTmp, ESDataTypes.ESVCharType, false, f.Filter.op, true);
                        }
                        else
                        {
                            // Very long lists collapse into a single ? carrying the list as plain
                            // text: more than 1980 extra values, or more than 980 on an unknown
                            // DBMS. Shorter lists get one ? per value. Example: 3 values give "col
                            // in (?,?,?)".
                            if (f.Filter.vals.Count > 1980 || (f.Filter.vals.Count > 980 && m_oDba.DBMSType == DBMSTypes.unknown))
                            {
                                wheres1 = strTmp + " " + f.Filter.op + " (?";
                                strTmp = f.Filter.val1.ToString();
                                for (int i = 0; i < f.Filter.vals.Count; i++)
                                {
                                    Pubfunc.f_appItemToList(f.Filter.vals[i].ToString(), ref strTmp, ",", false);
                                }
                                if (!(f.DataType == ESDataTypes.ESIntType || f.DataType == ESDataTypes.ESNumbericType))
                                {
                                    strTmp = "'" + strTmp.Replace("'", "''").Replace(",", "','") + "'";
                                }
                                wheres1 += ")";
                                _SetCol(ref wheres, f1, (object)strTmp, ESDataTypes.ESVCharType, false, f.Filter.op, true);
                            }
                            else
                            {
                                wheres1 = strTmp + " " + f.Filter.op + " (?";
                                _SetCol(ref wheres, f1, f.Filter.val1, f.DataType, false, null);
                                for (int i = 0; i < f.Filter.vals.Count; i++)
                                {
                                    wheres1 += ",?";
                                    _SetCol(ref wheres, f1, f.Filter.vals[i], f.DataType);
                                }
                                wheres1 += ")"; ;
                            }
                        }

                        break;
                    case "is null":
                    case "is not null":
                        // These operators need no parameter.
                        wheres1 = strTmp + " " + f.Filter.op;
                        break;
                    case "empty"://IS NULL OR [resourcename]=''
                        // The clause tests for null or "". The parameter added here carries the
                        // same test text as its operator, marked plain text.
                        wheres1 = string.Format("{0} is null or {0}=''", strTmp);
                        _SetCol(ref wheres, f1, "", f.DataType, false, string.Format("is null or {0}=''", strTmp), true);
                        break;
                    default:
                        // Each extra value adds another "col op ?" joined with or, sent with the
                        // filter's plainText flag.
                        wheres1 = strTmp + f.Filter.op + "?";
                        _SetCol(ref wheres, f1, f.Filter.val1, f.DataType, false, f.Filter.op, f.Filter.plainText);
                        for (int i = 0; i < f.Filter.vals.Count; i++)
                        {
                            wheres1 += " or " + strTmp + f.Filter.op + "?";
                            _SetCol(ref wheres, f1, f.Filter.vals[i], f.DataType, false, f.Filter.op, f.Filter.plainText);
                        }
                        break;
                }
                if (wheres2 != "")
                    wheres2 += " and ";
                wheres2 = wheres2 + "(" + wheres1 + ")";
            }
            return wheres2;
        }

        /// <summary>
        /// 看这个表是否用当前Filter的条件作了过滤
        /// </summary>
        /// <returns></returns>
        internal bool HasFilter_()
        {
            // Returns true as soon as one field has a non-empty filter operator.
            bool has = false;
            foreach (BOFld f in Flds.Values)
            {
                if (string.IsNullOrEmpty(f.Filter.op))
                {
                    continue;
                }
                has = true;
                break;
            }
            return has;
        }

        //内部处理用


        /// <summary>
        /// 从打开的一个recordset中读出字段值
        /// </summary>
        /// <param name="f"></param>
        /// <param name="rs"></param>
        /// <returns></returns>
        private object _GetFldValueFromRs(BOFld f, IESRecordset rs, bool useFldAlias = false)
        {
            // Reads from the column position that DBHelper.GetFldColIndexInRs stored in the field.
            // NULL gives null. Numeric columns are read as double, not decimal.
            if (rs.get_fieldIsNull(f.ColIndexInRs))
            {
                return null;
            }
            object s;

            switch (f.DataType)
            {
                case ESDataTypes.ESVCharType:
                    s = rs.get_fieldsText(f.ColIndexInRs);
                    break;
                case ESDataTypes.ESIntType:
                    s = rs.get_fieldsInt(f.ColIndexInRs);
                    break;
                case ESDataTypes.ESNumbericType:
                    s = rs.get_fieldsDouble(f.ColIndexInRs);
                    break;
                case ESDataTypes.ESDateType:
                    s = rs.get_fieldsDate(f.ColIndexInRs);
                    break;
                case ESDataTypes.ESBlobType:
                    bool isEmptyBlob = false;
                    if (f.BlobIsFile)
                    {
                        // File-type blobs are written to disk and their path is returned. Without
                        // a default name the file is "field_timestamp" plus the extension, placed
                        // under SourceFilePath. Outside es_homeinfo and es_sysinfo the name is
                        // made unique first. An empty blob gives "".
                        string file = f.DftBlobFileName;
                        if (file == "") file = f.FldName + "_" + Pubfunc.GetTimestamp() + f.BlobFileExt;
                        file = Pubfunc.FileSpec(m_sSourceFilePath, file);
                        string newTmp = "";
                        if (!string.IsNullOrEmpty(TableName) && TableName.ToLower() != "es_homeinfo" && TableName.ToLower() != "es_sysinfo")
                            file = Pubfunc.GetPathNotRepeat(file, ref newTmp);
                        rs.ReadBlobToFile(f.ColIndexInRs, file, ref isEmptyBlob);
                        s = (isEmptyBlob) ? "" : file;
                    }
                    else
                    {
                        string str = "";
                        rs.ReadBlobToStr(f.ColIndexInRs, ref str, ref isEmptyBlob);
                        s = (isEmptyBlob) ? "" : str;
                    }
                    break;
                default:
                    s = rs.get_fieldsText(f.ColIndexInRs);
                    break;
            }
            return s;
        }

        /// <summary>
        /// 从打开的一个Rs中得到
        /// </summary>
        /// <param name="rs"></param>
        /// <param name="append"></param>
        /// <param name="topN"></param>
        /// <returns></returns>
        public bool GetListFromRs(IESRecordset rs, bool append = false, int topN = 0, bool useFldAlias = false)
        {
            // Without append, all records are cleared before reading, even when the result is
            // empty.
            if (!append)//是一个新的recordset因而以前的数据作废
            {
                ClearValues();
            }
            if (rs.eof) //空也不必继续下去了,但原数据要做废，以前的余脉在ClearValue中得到了清
            {
                return true;
            }

            #region
            int wc = 0;	//已经获得的记录数
            object v;
            //首先检查从返回的记录集中，字段列表是否返回了主键定义行
            bool havePkFlds = false;
            HashSet<string> distVals = new HashSet<string>();
            string pkValue = "";
            bool isDup = false;
            // Rows are checked for duplicate keys only when every key field is present in the
            // recordset. Later rows whose key text matches an earlier one are skipped. Example:
            // ids 1, 1 and 2 load 2 records. Only rows read in this call are compared.
            havePkFlds = (PkFlds != "") && DBHelper._FldsInRs(rs, PkFlds, dba.DBMSType);
            try
            {
                // Column positions are resolved once per recordset. A field with no matching
                // column gets null for each record.
                DBHelper.GetFldColIndexInRs(rs, m_hFlds);
                while (!rs.eof)
                {
                    if (havePkFlds)
                    {
                        pkValue = DBHelper.RecAbstract(rs, PkFlds, dba.DBMSType, true, ",");
                        isDup = !(distVals.Add(pkValue));
                    }
                    if (!isDup)
                    {
                        foreach (BOFld f in m_hFlds.Values)
                        {
                            v = (f.ColIndexInRs < 0) ? null : _GetFldValueFromRs(f, rs);
                            f.AddValues(v, true, 1);
                        }
                        m_iRecordNum++;
                        wc++;
                        // topN counts kept rows only, so skipped duplicates do not use up the
                        // limit. A value of 0 reads to the end.
                        if (topN > 0 && wc == topN)
                        {
                            break;
                        }
                    }
                    rs.MoveNext();
                }
                return true;
            }
            catch (Exception e)
            {
                // On an exception, the records already appended stay loaded and the count matches
                // them.
                SetErr(e);
                return false;
            }
            #endregion
        }


        private bool _GetFirstRecordFromRs(IESRecordset rs)
        {
            // Clears all values and loads at most the first record.
            return GetListFromRs(rs, false, 1);
        }
        /// <summary>
        /// 形如:[select fldList] from [dbname].[dbo].[tableName] 或 [dbname].[dbo].[tableName]
        ///     开头的"[select fldList]"一般不输出。不输出已存在的数据定的FROM和"WHERE"条件部分
        /// </summary>
        /// <param name="fromView">表还是视图</param>
        /// <param name="withAs">使用表名的缩写，比如:
        /// from [aico].[dbo].[esthurdle] (as) [esthurdle]</param>
        /// <returns></returns>
        internal string _FromPart(bool fromView = false, bool withAs = true)
        {
            // Without a Db, this is the bracketed name alone. With a Db it is the full spec,
            // aliased back to the bare name when withAs is set. Example: Db "metadb" and table
            // "user_info" give TableSpec followed by " as " and the bracketed "user_info".
            string s = "";
            //FROM [basedb].[dbo].[user_info]
            s = (fromView) ? ViewSpec : TableSpec;
            string v;
            if (fromView)
            {
                v = SqlHelper.AddSquareBrackets(ViewName, dba.DBMSType);
                if (string.IsNullOrEmpty(Db))
                    s = v;
                else
                {
                    s = ViewSpec;
                    if (withAs)
                        s = s + " as " + SqlHelper.AddSquareBrackets(ViewName, dba.DBMSType);
                }
            }
            else
            {
                v = SqlHelper.AddSquareBrackets(TableName, dba.DBMSType);
                if (string.IsNullOrEmpty(Db))
                    s = v;
                else
                {
                    s = TableSpec;
                    if (withAs)
                        s = s + " as " + SqlHelper.AddSquareBrackets(TableName, dba.DBMSType);
                }
            }
            return s;
        }


        /// <summary>
        /// 取字段定义，字段未定义时抛错
        /// </summary>
        /// <param name="fldName"></param>
        /// <returns></returns>
        private BOFld _TryGetValue(string fldName)
        {
            // Shared lookup that throws ESProgException for an undefined field. The dictionary
            // ignores case, although callers lowercase first anyway.
            BOFld f;
            if (!m_hFlds.TryGetValue(fldName, out f))
            {
                throw new ESProgException(string.Format("Field '{0}' not defined in table '{1}'", fldName, TableName));
            }
            return f;
        }

        /// <summary>
        /// 按数据库中列的实际长度校验字段长度
        /// </summary>
        internal void CheckColumnLen()
        {
            // Only SQL Server, Access, SQLite and MySQL are checked. When Db names another
            // database, a separate accessor is created from a copy of the connection state, and
            // the check is skipped if that fails.
            if (m_oDba.DBMSType != DBMSTypes.MS_SQL_Server && m_oDba.DBMSType != DBMSTypes.Access &&
                m_oDba.DBMSType != DBMSTypes.SQLite && m_oDba.DBMSType != DBMSTypes.MySql)
                return;
            try
            {
                IDBAccessor dba1 = null;
                CESTypeConnState connState;
                if (string.IsNullOrEmpty(Db) || m_oDba.db == Db)
                    dba1 = m_oDba;
                else
                {
                    connState = m_oConnState;
                    connState.db = Db;
                    dba1 = DBHelper.CreateDba(connState,"");
                    if (dba1 == null)
                        return;
                }
                Dictionary<string, int> collLens = DBHelper.GetColumnLen(dba1, TableName);
                if (collLens == null)
                    return;
                BOFld f;
                // Columns are matched by name or by bracketed name. Len is raised to the database
                // length, or set when that length is 0. Example: Len 20 with a column of 50
                // becomes 50, and with a column of 10 stays 20.
                foreach (string fldName in collLens.Keys)
                {
                    if (m_hFlds.ContainsKey(fldName))
                    {
                        f = m_hFlds[fldName];
                    }
                    else if (m_hFlds.ContainsKey(SqlHelper.AddSquareBrackets(fldName, dba1.DBMSType)))
                    {
                        f = m_hFlds[SqlHelper.AddSquareBrackets(fldName, dba1.DBMSType)];
                    }
                    else
                        continue;
                    if (collLens[fldName] == 0 ||
                        f.Len < collLens[fldName])
                    {
                        f.Len = collLens[fldName];
                    }
                    f.TableName = TableName;
                    f.CheckLen();
                }
            }
            catch (Exception e)
            {
                // Any failure is passed on through ThrowError with just its message.
                ThrowError(e.Message);
            }
        }

        internal void CheckFldLen(string fldName, object v)
        {
            // The same check as SetFldValue's optional length test, but always on. The message
            // uses the field's display name without the table name.
            string f = fldName.ToLower();
            _CheckFldDefined(f);
            BOFld fld = m_hFlds[f];
            if (fld.DataType == ESDataTypes.ESVCharType && fld.Len > 0)
            {
                int len = fld.Len;
                if (v != null && v.ToString().Length > fld.Len)
                {
                    throw new ESUserInputException((int)ErrCode.string_too_long, fld.FldNameDisp, len.ToString(), v.ToString());
                }
            }
        }
        #endregion protected methods


        //class variable
        #region class variable

        private string m_sTableName = "";
        /// <summary>
        /// SetTableName fills the view name, alias and display name, falling back to the table name
        /// when they are empty.
        /// </summary>
        private string m_sViewName = "";
        private string m_sTableAlias = "";
        private string m_sTableNameDisp = "";

        /// <summary>
        /// A lowercased comma list of key fields in AddField order, or "" when there are none.
        /// </summary>
        private string m_sPk = "";
        private short m_iAkNum = 0;
        /// <summary>
        /// Alternate keys by number, from 1 to m_iAkNum, each a lowercased comma list.
        /// </summary>
        private Dictionary<int, string> m_hAks = new Dictionary<int, string>();
        /// <summary>
        /// The error code for each alternate key, under the same number as in m_hAks. A value of 0
        /// makes _CheckUnique use duplicate_key.
        /// </summary>
        private Dictionary<int, int> m_hAkErrCode = new Dictionary<int, int>();
        /// <summary>
        /// Keys are the lowercased field names, and the comparer also ignores case for any lookup.
        /// </summary>
        private Dictionary<string, BOFld> m_hFlds = new Dictionary<string, BOFld>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// The number of records held by each BOFld. It must match the length of every field's
        /// value list.
        /// </summary>
        private int m_iRecordNum = 0;
        private bool m_bChanged = false;

        /// <summary>
        /// One entry per field declared with selfFk. Delete reads these to block removing rows that
        /// are still referenced.
        /// </summary>
        private List<_BORela> m_lSelfRela = new List<_BORela>();

        /// <summary>
        /// Stays null until SetTableName gets a non-empty db. TableSpec, ViewSpec and _FromPart
        /// check it to decide whether to add the database name.
        /// </summary>
        private string m_sDb = null;
        private string m_sDftOrderFlds = "";

        /// <summary>
        /// Starts as MS_SQL_Server. Delete reads it to choose the form of the delete statement.
        /// </summary>
        private DBMSTypes m_iFdsDbmsType = DBMSTypes.MS_SQL_Server;
        #endregion class variable
	}
}
