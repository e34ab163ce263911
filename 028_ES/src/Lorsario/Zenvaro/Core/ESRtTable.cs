/*
 * Describes one report table as a collection of report fields plus attachment fields, backed by an
 * ESDBTable held in DT that keeps the table's ids, names and database settings. Read-only
 * properties scan Fields on every call to derive group, key, encryption, auto-id and ordering
 * information, while SetGrpFields, OpMergeFld and RefreshByDB_ update derived state on the table
 * and its fields. SQL helpers turn the fields into select lists, ORDER BY clauses, insert column
 * lists and filter conditions. The BOTable builders turn the same fields into working, cross-tab
 * and physical table layouts, naming working columns F{Id}. ToXml serialises the table and reports
 * failure through SetErr instead of throwing.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using CLDBCommon;
using System.Xml;
using System.Data;
using System.Data.Common;

namespace Lorsario.Zenvaro.Core
{
    //"F1,F2,F3"形式，前面加F;表示报表字段
    public class ESRtTable : BOItem
    {
        #region 表属性
        internal int Seq;

        //表所在工作表Id,用于复合式表格定位
        public int SheetId = 0;

        //复合式表格左上角单元格的行索引，从0开始;
        //如B2单元格,则Rf=1,Rt=1; Cf=1, Ct=1;
        public int Rf = 0;
        public int Rt = 0;
        public int Cf = 0;
        public int Ct = 0;
        
        public bool ExtDownward = false;    //true 能向下扩展; False 不能向下扩展
        public bool ExtRightward = false;   //true 能向右扩展; false 不能向右扩展
        public bool Hidden = false;	        //true 隐藏 ; false 不隐藏
        public int Num = 0;           		//对应第几个复合表格里面的第几个表格
        public bool Required = false;	    //true 完整 ; false 不完整
        /// <summary>
        /// ShowType is read by UseDataFieldOrder and HasGrp: on a cross-style table, ByRowCol
        /// switches off both the custom workbench field order and grouping.
        /// </summary>
        public CESEnum_CrossTabShowType ShowType = CESEnum_CrossTabShowType.ByCol;
        public CESEnum_StatisticPos StatisticPos = CESEnum_StatisticPos.Leading;
        public CESEnum_StatisticType StatisticType = CESEnum_StatisticType.Statistic;
        public bool NotSaveEmptyVal = false;
        /// <summary>
        /// JoinTypeStr turns this value into the join method word used when several tables are
        /// joined.
        /// </summary>
        internal CESEnum_JoinType JoinType = CESEnum_JoinType.hashJoin; //多表关联时的方式
        #endregion
        
        private int _Id;
        public int Id
        {
            get { return _Id; }
            internal set { _Id = value; }
        }
        /// <summary>
        /// Id_0, Name_0 and DtId_0 are the values last set by RefreshByDB_, so they can be compared
        /// with the current values after edits.
        /// </summary>
        private int _Id_0 = 0;
        public int Id_0
        {
            get { return _Id_0; }
            internal set { _Id_0 = value; }
        }

        /// <summary>
        /// Backing collection for Fields; the reference never changes, but its contents are filled
        /// and edited by other code.
        /// </summary>
        private ESRtFields _Fields = new ESRtFields();
        /// <summary>
        /// These properties read and write straight through to DT, so the table's identity, names,
        /// data source and DBMS types are stored in the ESDBTable rather than in this object.
        /// </summary>
        public int DtId
        {
            get { return DT.Id; }
            internal set { DT.Id = value; }
        }
        internal int DtId_0
        {
            get { return DT.Id_0; }
            set { DT.Id_0 = value; }
        }
        public string Name
        {
            get { return DT.Name; }
            set { DT.Name = value; }
        }
        public string Name_0
        {
            get { return DT.Name_0; }
            internal set { DT.Name_0 = value; }
        }
        public string RealName
        {
            get { return DT.RealName; }
            set { DT.RealName = value; }
        }
        internal string LinkName
        {
            get { return DT.LinkName; }
            set { DT.LinkName = value; }
        }
        internal int DsId
        {
            get { return DT.DsId; }
            set { DT.DsId = value; }
        }

        public string DsName(bool viaLinkSvr = false)
        {
            return DT.DsName(viaLinkSvr);
        }
        public bool InLinkServer
        {
            get { return DT.InLinkServer; }
        }
        public string RefName
        {
            get { return DT.RefName(true); }
        }
        /// <summary>The RefName column of the table's view row, as read.</summary>
        internal string DbRefName = "";
        /// <summary>SupportTrans of the table's view row: the useTrans its BOTable writes pass on.</summary>
        internal int SupportTrans;
        public bool Created
        {
            get { return DT.Created; }
            set { DT.Created = value; }
        }
        public DBMSTypes FdsDbmsType
        {
            get { return DT.FdsDbmsType; }
            set { DT.FdsDbmsType = value; }
        }
		public DBMSTypes DBMSType2
        {
            get { return DT.DBMSType2; }
            set { DT.DBMSType2 = value; }
        }
        /// <summary>
        /// True for every style except a cross table shown ByRowCol; OrdFieldsOnWorkbench ignores
        /// FldsOrdOnWorkbench when this is false.
        /// </summary>
        public bool UseDataFieldOrder
        {
            get
            {
                return Style != CESEnum_TabStyle.cross ? true : ShowType != CESEnum_CrossTabShowType.ByRowCol;
            }
        }

        public string RtId = "";

        public string RtName = "";

        public string SheetName = "";

        /// <summary>The name of the standard list that picks the table's records, as the web's forms list them; this version's tables (ES_Rtts) name none.</summary>
        public string StdListName = "";

        /// <summary>
        /// Style selects between cross and non-cross behaviour in GetBOTableForCross, GetBOTable,
        /// HasGrp and UseDataFieldOrder.
        /// </summary>
        public CESEnum_TabStyle Style = CESEnum_TabStyle.simple;
        public string Alias = "";

        public int LabelColor = -1;
        public string LabelColorHtml = "";


        /// <summary>
        /// Attachment fields are merged with report fields by their No in AllFldIds and
        /// OrdFieldsOnWorkbench, so their Ids and No values share one space with Fields.
        /// </summary>
        public List<ESAttchField> AttchFields = new List<ESAttchField>();
        internal string _attchFlds = "";
        /// <summary>The user's authority data on the table (cTmpRepo.GetUserAuthData_), as XML.</summary>
        public string AuthData = "";
        /// <summary>
        /// Comma-separated field ids; JoinENull leaves any field listed here out of the select
        /// list, just as it does for a field whose Hidden flag is set.
        /// </summary>
        public string HiddenFlds = "";
		public string HiddenFldsOnWorkbench = "";
        //在分析工作台上，出去隐藏字段后，报表字段，附件字段，表页签的先后顺序
        public string FldsOrdOnWorkbench = "";
        public string SysFldOrd = "";  //序号:排序方式(1升序，其他降序):字段名;形式为 1:1:DSNO,2:0:DSFLD

        /// <summary>
        /// Returns report field ids followed by their display order: with no attachments it is
        /// simply Fields order, otherwise report and attachment (Id, No) pairs are merged and
        /// sorted by No.
        /// </summary>
        public List<int> AllFldIds
        {
            get
            {
                if (AttchFields.Count == 0)
                {
                    return Fields.Select(f => f.Id).ToList();
                }

                var myList = Fields.Select(f => new KeyValuePair<int, int>(f.Id, f.No));
                // Union drops only pairs whose Id and No are both equal; OrderBy is stable, so
                // fields with equal No keep report-before-attachment order.
                myList = myList.Union(AttchFields.Select(f => new KeyValuePair<int, int>(f.Id, f.No)));
                var myListSorted = myList.OrderBy(f => f.Value);
                return myListSorted.Select(f => f.Key).ToList();
            }
        }

        /// <summary>
        /// Compares names case-insensitively by lowercasing both sides; List.Find returns null when
        /// no attachment field matches.
        /// </summary>
        public ESAttchField FindAttchFld(string name)
        {
            return AttchFields.Find(delegate(ESAttchField efield)
            {
                return efield.Name.ToLower() == name.ToLower();
            });
        }

        /// <summary>
        /// Lists the output names of fields that are both encrypted and decrypted: a report field
        /// contributes its Alias, or its Name when the Alias is empty, and an attachment field
        /// always contributes its Name; an empty string means there are none.
        /// </summary>
        internal string hasDataEncryptFld
        {
            get
            {
                var ret = "";
                foreach (var efld in Fields)
                {
                    if (efld.DataEncrypt && efld.DataDecrypt)
                    {
                        Pubfunc.f_appItemToList(string.IsNullOrEmpty(efld.Alias) ? efld.Name : efld.Alias, ref ret);
                    }
                }
                foreach(var efld in AttchFields)
                {
                    if (efld.DataEncrypt && efld.DataDecrypt)
                    {
                        Pubfunc.f_appItemToList(efld.Name, ref ret);
                    }
                }
                return ret;
            }
        }

        //报表所有字段
        public ESRtFields Fields
        {
            get { return _Fields; }
        }

        //报表所有分组字段
        private ESRtFields _grpFlds = new ESRtFields();
        public ESRtFields GrpFields
        {
            get { return _grpFlds; }
        }

        /// <summary>
        /// Builds F{Id} items for fields with GrpNo above zero, in Fields order rather than group
        /// order; fields Id 3 (GrpNo 2) and Id 8 (GrpNo 1) give F3 then F8.
        /// </summary>
        public string GrpFieldIds
        {
            get
            {
                string sRet = "";
                foreach (ESRtField efld in Fields)
                {
                    if (efld.GrpNo > 0)
                        Pubfunc.f_appItemToList((string.Format("F{0}", efld.Id.ToString())), ref sRet);
                }
                return sRet;
            }
        }

        /// <summary>
        /// Any field with a positive GrpNo makes this true, except on a cross table shown ByRowCol,
        /// which never reports grouping.
        /// </summary>
        public bool HasGrp
        {
            get
            {
                bool bHasGrp = false;
                foreach (ESRtField efld in Fields)
                {
                    if (efld.GrpNo > 0)
                    {
                        bHasGrp = true;
                        break;
                    }
                }
                return bHasGrp ? (Style == CESEnum_TabStyle.cross && ShowType == CESEnum_CrossTabShowType.ByRowCol ? false : true) : false;
            }
        }

        /// <summary>
        /// Created together with the table and never replaced, since DT has no setter.
        /// </summary>
        private ESDBTable _DT = new ESDBTable();
        //报表的基数据表
        internal ESDBTable DT
        {
            get { return _DT; }
        }

        /// <summary>
        /// True as soon as one field has IsPk set; the scan stops at the first match.
        /// </summary>
        public bool HasPk
        {
            get 
            {
                bool bHasPk = false;
                foreach (ESRtField efld in Fields)
                {
                    if (efld.IsPk)
                    {
                        bHasPk = true;
                        break;
                    }
                }
                return bHasPk;
            }
        }

        /// <summary>
        /// Any JoinType value not listed below yields an empty string.
        /// </summary>
        internal string JoinTypeStr
        {
            get 
            {
                string joinType = "";
                switch (JoinType)
                {
                    case CESEnum_JoinType.mergeJoin:
                        joinType = "merge";
                        break;
                    case CESEnum_JoinType.hashJoin:
                        joinType = "hash";
                        break;
                    case CESEnum_JoinType.loopJoin:
                        joinType = "loop";
                        break;
                }
                return joinType;
            }
        }

        /// <summary>
        /// Unlike GetStdAutoIdFlds, this list includes virtual fields and does not check Created.
        /// </summary>
        internal List<int> stdAutoIdFlds
        {
            get
            {
                List<int> myflds = new List<int>();
                foreach (ESRtField efld in Fields)
                {
                    if (efld.StdType == CESEnum_StdType.stdAutoId)
                    {
                        myflds.Add(efld.Id);
                    }
                }
                return myflds;
            }
        }

        internal List<int> stdSysvarFlds
        {
            get
            {
                List<int> myflds = new List<int>();
                foreach (ESRtField efld in Fields)
                {
                    if (efld.StdType == CESEnum_StdType.stdSysvar)
                    {
                        myflds.Add(efld.Id);
                    }
                }
                return myflds;
            }
        }

        //报表字段的连接关系
        private ESRtFldLinks _FldLinks = new ESRtFldLinks();

        
        #region 字段函数实现

        /// <summary>
        /// Rebuilds GrpFields from scratch so that it holds every field with a nonzero GrpNo,
        /// ordered by GrpNo ascending.
        /// </summary>
        internal void SetGrpFields()
        {

            GrpFields.Clear();

            // The SortedList keys on GrpNo, so two fields with the same GrpNo make Add throw an
            // ArgumentException.
            SortedList<int, ESRtField> myList = new SortedList<int, ESRtField>();
            foreach (ESRtField efld in Fields)
            {
                // Negative GrpNo values are included here, although HasGrp and GrpFieldIds count
                // only positive ones.
                if (efld.GrpNo != 0)
                {
                    myList.Add(efld.GrpNo, efld);
                }
            }

            if (myList.Count > 0)
            {
                for (int i = 0; i < myList.Count; i++)
                {
                    ESRtField eFld = myList.Values[i];
                    GrpFields.Add(eFld.Name, eFld, eFld.Id);
                }
            }
        }

        private ESRtFields _pkFields = new ESRtFields();

        /// <summary>
        /// Compares each field's current key flag and InnerType with the database copies (IsPk_0,
        /// InnerType_0) and reports whether the primary key must be rebuilt; a table not yet
        /// Created has nothing to compare.
        /// </summary>
        public bool PkChanged(ref string pkflds)
        {
            if (!Created)
            {
                return false;
            }
            string myflds = "";
            bool bChanged = false;
            foreach (ESRtField _fld in Fields)
            {
                // Only fields that are a key now or were a key in the database take part; other
                // fields cannot affect the key.
                if (_fld.IsPk || _fld._DBField.IsPk_0)
                {
                    if (_fld.IsPk)
                    {
                        Pubfunc.f_appItemToList(_fld.Name, ref myflds);
                    }
                    // A change is a field that entered or left the key, or a key field whose inner
                    // type differs from the stored one.
                    if (!(_fld.IsPk && _fld._DBField.IsPk_0) || _fld.InnerType != _fld._DBField.InnerType_0)
                    {
                        bChanged = true;
                    }
                }
            }
            // pkflds is written only on a change, and then lists the names of the current key
            // fields; otherwise the caller's value is left as it was.
            if (bChanged)
            {
                pkflds = myflds;
            }
            return bChanged;
        }
        public string PkFlds
        {
            get
            {
                string myflds = "";
                foreach (ESRtField _fld in Fields)
                {
                    if (_fld.IsPk)
                    {
                        Pubfunc.f_appItemToList(_fld.Name, ref myflds);
                    }
                }
                return myflds;
            }
        }

        /// <summary>
        /// Returns the ids of picture-type fields whose id appears in the comma-separated rtfIds,
        /// in Fields order; an empty or null rtfIds gives an empty string.
        /// </summary>
        public string PicFlds(string rtfIds)
        {
            if (string.IsNullOrEmpty(rtfIds))
            {
                return "";
            }
            string picflds = "";
            foreach (ESRtField _fld in Fields)
            {
                if (_fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                {
                    //看附件字段是否在指定的字段里
                    var rtfId = _fld.Id;
                    if (Pubfunc.f_itemExists(rtfId.ToString(), rtfIds, ","))
                    {
                        Pubfunc.f_appItemToList(_fld.Id.ToString(), ref picflds);
                    }
                }
            }
            return picflds;
        }

        /// <summary>
        /// Builds the ORDER BY item list; every field sort column it must add is appended to SQL as
        /// a column and counted in iRef.
        /// </summary>
        internal string GetSQLOrderBy(string tn, ref string SQL, ref int iRef)
        {
            string orderby = "";
            int maxOrdNo = GetMaxOrderNo();
            if (!string.IsNullOrEmpty(SysFldOrd))
            {
                // The slot array also has room for each SysFldOrd entry; with fields ordered 1 and
                // 2 and SysFldOrd "3:1:DSNO" it has three slots.
                maxOrdNo += SysFldOrd.Split(',').Length;
            }
            string[] aOrderFields = new string[maxOrdNo];

            for (int i = 1; i <= maxOrdNo; i++)
            {
                // Slots past the largest field OrdNo match no field and stay empty until SysFldOrd
                // fills them.
                SetSQLOrderBy(tn, ref aOrderFields, i, ref SQL, ref iRef);
            }

            if (!string.IsNullOrEmpty(SysFldOrd))
            {

                foreach (string s in SysFldOrd.Split(','))
                {
                    string[] dsFld = s.Split(':');
                    // Each entry's sequence number picks a 1-based slot and overrides anything a
                    // field put there; a direction of 1 gives asc and anything else desc, so
                    // "3:1:DSNO" fills slot 3 with the bracketed DSNO plus " asc".
                    aOrderFields[int.Parse(dsFld[0]) - 1] = SqlHelper.AddSquareBrackets(dsFld[2],DBMSType2) +
                        (int.Parse(dsFld[1]) == 1 ? " asc" : " desc");
                }
            }
            // Empty slots are skipped, so gaps between OrdNo values leave no empty items in the
            // result.
            for (int i = 0; i < maxOrdNo; i++)
            {
                if (!string.IsNullOrEmpty(aOrderFields[i]))
                {
                    Pubfunc.f_appItemToList(aOrderFields[i], ref orderby);
                }
            }
            return orderby;
        }

        private int GetMaxOrderNo()
        {
            int maxOrdNo = 0;
            foreach (ESRtField _fld in Fields)
            {
                if (_fld.OrdNo > 0)
                {
                    if (_fld.OrdNo > maxOrdNo)
                    {
                        maxOrdNo = _fld.OrdNo;
                    }
                }
            }
            return maxOrdNo;
        }

        /// <summary>
        /// Fills slot No-1 with the first field whose OrdNo equals No, or leaves it empty when no
        /// field has that OrdNo.
        /// </summary>
        private void SetSQLOrderBy(string tableName, ref string[] aOrderFields, int No, ref string SQL, ref int iRef)
        {
            var fldinfo = "";
            var tablename = "";
            var realName = "";
            if (tableName != "")
                tablename = tableName + ".";
            foreach (ESRtField _fld in Fields)
            {
                if (_fld.OrdNo == No)
                {
                    realName = _fld.RealName;
                    SqlHelper.AddSquareBrackets(realName, DBMSType2);
                    fldinfo = tablename + realName;
                    var outName = "";
                    if (_fld.Alias != "")
                        outName = _fld.Alias;
                    else
                        outName = _fld.Name;
                    var aliasName = realName;
                    // The column is appended to the select list only if no " as {name}" with that
                    // name is already present, so a column that is already selected is not added
                    // twice and iRef counts only added columns.
                    if (!SQL.Contains((" as " + aliasName)))
                    {
                        SQL = SQL + "," + fldinfo + " as " + aliasName;
                        iRef++;
                    }
                    aliasName = aliasName + ((_fld.OrdType == CESEnum_OrdType.eOrderByDesc) ? " Desc" : " Asc");
                    // The slot stores the alias with its direction, for example "Amt Desc" for a
                    // field sorted eOrderByDesc.
                    aOrderFields[No - 1] = aliasName;
                    break;
                }
            }
        }
        #endregion

        /// <summary>
        /// Called once the table matches the database: marks it as existing and copies the current
        /// ids and name into the _0 snapshots, then has every field do the same.
        /// </summary>
        internal override void RefreshByDB_()
        {
            this.ExistsInDB = true;
            Id_0 = Id;
            Name_0 = Name;
            DtId_0 = DtId;

            foreach (ESRtField _fld in Fields)
            {
                _fld.RefreshByDB_();
            }
        }

        //从工作表中删除字段，取“本来有现在报表字段没有”的字段
        internal string GetDelIds()
        {
            // Collects the ids of fields held in _pkFields that Fields no longer contains, joined
            // by commas; an empty string means none are missing.
            string sRet = "";
            foreach (ESRtField _fld in _pkFields)
            {
                if (!Fields.ContainsId(_fld.Id))
                {
                    if (!string.IsNullOrEmpty(sRet))
                    {
                        sRet += ",";
                    }
                    sRet += _fld.Id.ToString();
                }
            }
            return sRet;
        }

        //拼接非隐藏字段的查询列表，同时返回字段名列表
        internal string JoinENull(string tableName, ref string joinFld, ref bool bNullJoin, ref string fldList, CLDBCommon.DBMSTypes dbtype)
        {
            // Builds the select list of visible fields and, through fldList, their output names;
            // joinFld and bNullJoin tell the caller whether the join field is among them.
            string sRet = "";
            var tablename = "";
            if (!string.IsNullOrEmpty(tableName))
            {
                tablename = tableName + ".";
            }
            string fld = "";
            string fldName = "";
            foreach (ESRtField _fld in Fields)
            {
                fldName = string.IsNullOrEmpty(_fld.Alias) ? _fld.Name : _fld.Alias;
                // A field counts as hidden if its Hidden flag is set or its id is listed in
                // HiddenFlds.
                if (_fld.Hidden || Pubfunc.f_itemExists(_fld.Id.ToString(), HiddenFlds, ","))
                {
                    // A hidden join field cannot be joined on, so joinFld is cleared for the
                    // caller.
                    if (joinFld == fldName)
                    {
                        joinFld = "";
                    }
                    continue;
                }
                // bNullJoin is only ever set true here, never reset, so the caller chooses its
                // starting value.
                if (joinFld == fldName)
                {
                    bNullJoin = true;
                }
                fld = tablename + SqlHelper.AddSquareBrackets(_fld.RealName, dbtype);
                // The column is aliased only when the output name differs: RealName c1 with Alias
                // Amount in table t becomes t.c1 as Amount, each name bracketed for dbtype.
                if (_fld.RealName != fldName)
                {
                    fld = fld + " as " + SqlHelper.AddSquareBrackets(fldName, dbtype);
                }

                Pubfunc.f_appItemToList(fld, ref sRet);
                Pubfunc.f_appItemToList(fldName, ref fldList);
            }
            return sRet;
        }

        //字段过滤条件
        internal CESType_DataFilterCond GetConfigFilter(string filterCond)
        {
            CESType_DataFilterCond filter = new CESType_DataFilterCond();

            // A null or empty condition yields a filter with an empty CondList.
            if (string.IsNullOrEmpty(filterCond))
            {
                return filter;
            }

            //<dsFilterCond op="and">
            //<dsFilterCond rtfId="1" op1="=" v1="v1" v2="v2" itemData="" leftBracket="(" rightBracket=")" logic="or" />
            //</dsFilterCond>

            XmlDocument doc = new XmlDocument();
            // A null XmlResolver stops LoadXml from resolving external resources named in the XML.
            doc.XmlResolver = null;
            doc.LoadXml(filterCond);
            XmlElement root = doc.DocumentElement;
            CESType_DataFilterCondItem cond = null;


            int fldId = 0;
            ESRtField fld = null;
            foreach (XmlElement el in root.ChildNodes)
            {
                fldId = Pubfunc.getNodeAttr(el, "rtfId", 0);

                cond = new CESType_DataFilterCondItem();

                // Conditions whose rtfId does not match a report field are dropped, so they add
                // nothing to CondList.
                if (Fields.ContainsId(fldId))
                {
                    fld = Fields.ItemById(fldId);
                    cond.FName = fld.RealName;
                    cond.BaseType = fld.BaseType;
                    cond.op = Pubfunc.getNodeAttr(el, "op1", "=");
                    // Note the shift in names: attribute v1 goes into v and attribute v2 into v1.
                    cond.v = Pubfunc.getNodeAttr(el, "v1", "");
                    cond.v1 = Pubfunc.getNodeAttr(el, "v2", "");
                    cond.DateValueType = (CesEnum_FilterDateType)Pubfunc.getNodeAttr(el, "itemData", 0);
                    cond.LeftBracket = Pubfunc.getNodeAttr(el, "leftBracket", "");
                    cond.RightBracket = Pubfunc.getNodeAttr(el, "rightBracket", "");
                    // An item without its own logic attribute takes the op attribute of the root
                    // element.
                    cond.Logic = Pubfunc.getNodeAttr(el, "logic", root.GetAttribute("op"));

                    filter.CondList.Add(cond);
                }
            }
            return filter;
        }

        /// <summary>
        /// For non-cross tables this falls back to GetBOTable; otherwise it builds the working
        /// table for one cross-tab part, selected by mark.
        /// </summary>
        internal BOTable GetBOTableForCross(int mark)
        {
            if (this.Style != CESEnum_TabStyle.cross)
            {
                return GetBOTable();
            }
            // The name is T{Id}_{mark}; Id 12 with mark 1 gives T12_1.
            string sql = "T" + this.Id.ToString();
            string temp1 = "";
            sql = sql + "_" + mark.ToString();

            // Marks 0, 1 and 2 pass D, R and C to SetTableName; any other mark passes an empty
            // string.
            switch (mark)
            {
                case 0:
                    temp1 = "D";
                    break;
                case 1:
                    temp1 = "R";
                    break;
                case 2:
                    temp1 = "C";
                    break;
            }
            BOTable tmpBO = new BOTable();
            tmpBO.SetTableName(sql, "", "", temp1, "");
            bool isText = false;
            foreach (ESRtField _fld in this.Fields)
            {
                // Only fields whose HeadMark equals mark belong to this part.
                if (_fld.HeadMark == mark)
                {
                    // isText is true for every base type except numeric and date.
                    isText = _fld.BaseType != CESEnum_BaseType.esBaseTypeNum && _fld.BaseType != CESEnum_BaseType.esBaseTypeDate;
                    tmpBO.AddField("F" + _fld.Id.ToString(), DBHelper.BaseType2DataType(_fld.BaseType, _fld.L, _fld.D), "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, isText);
                }
            }
            // kk, rn and mark follow the data columns; mark 0 also gets cn, other marks get rn0.
            tmpBO.AddField("kk", ESDataTypes.esString);
            tmpBO.AddField("rn", ESDataTypes.esVarchar);
            tmpBO.AddField("mark", ESDataTypes.esVarchar);
            if (mark != 0)
                tmpBO.AddField("rn0", ESDataTypes.esVarchar);
            else
                tmpBO.AddField("cn", ESDataTypes.esVarchar);

            return tmpBO;
        }

        /// <summary>
        /// Working table T{Id} holding every report field as F{Id}, followed by kk, rn and cn.
        /// </summary>
        internal BOTable GetBOTable()
        {
            string strTableName = "T" + this.Id.ToString();

            BOTable tmpTable = new BOTable();
            tmpTable.SetTableName(strTableName, "", "", "", "");
            bool isText = false;
            foreach (ESRtField _fld in this.Fields)
            {
                isText = _fld.BaseType != CESEnum_BaseType.esBaseTypeNum && _fld.BaseType != CESEnum_BaseType.esBaseTypeDate;
                tmpTable.AddField("F" + _fld.Id.ToString(), DBHelper.BaseType2DataType(_fld.BaseType, _fld.L, _fld.D), "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", 0, "", "", false, false, isText);
            }
            tmpTable.AddField("kk", ESDataTypes.esString);
            tmpTable.AddField("rn", ESDataTypes.esVarchar);
            tmpTable.AddField("cn", ESDataTypes.esVarchar);

            // Cross tables get no mark column here, since their parts carry their own in
            // GetBOTableForCross.
            if (this.Style != CESEnum_TabStyle.cross)
            {
                tmpTable.AddField("mark", ESDataTypes.esVarchar);
            }

            return tmpTable;
        }

        /// <summary>
        /// Per-run variant named {eprun}_T{Id}_{mark}: eprun R5, Id 12 and mark 0 give R5_T12_0;
        /// unlike the other overload it applies to any style and has no mark column.
        /// </summary>
        internal BOTable GetBOTableForCross(int mark, string eprun)
        {
            string strTableName = eprun + "_" + "T" + this.Id.ToString();
            string temp1 = "";
            strTableName = strTableName + "_" + mark.ToString();

            switch (mark)
            {
                case 0:
                    temp1 = "D";
                    break;
                case 1:
                    temp1 = "R";
                    break;
                case 2:
                    temp1 = "C";
                    break;
            }

            BOTable tmpBO = new BOTable();
            tmpBO.SetTableName(strTableName, "", "", temp1, "");

            foreach (ESRtField _fld in this.Fields)
            {
                if (_fld.HeadMark == mark)
                {
                    // Here each field also passes its length, decimals and InnerType, which the
                    // working-table builders above leave at their defaults.
                    tmpBO.AddField("F" + _fld.Id.ToString(), DBHelper.BaseType2DataType(_fld.BaseType, _fld.L, _fld.D), "", "", _fld.L, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", _fld.D, _fld.InnerType);
                }
            }
            // kk gets length 20, and only the mark 0 part has a cn column.
            tmpBO.AddField("kk", ESDataTypes.esString, "", "", 20);
            tmpBO.AddField("rn", ESDataTypes.esVarchar);
            if (mark == 0)
                tmpBO.AddField("cn", ESDataTypes.esVarchar);

            return tmpBO;
        }

        /// <summary>
        /// Per-run table {eprun}_T{Id} holding every field as F{Id}, then kk and rn, with no cn or
        /// mark column.
        /// </summary>
        internal BOTable GetEpRunTable(string eprun)
        {
            string strTableName = eprun + "_" + "T" + this.Id.ToString();

            BOTable tmpTable = new BOTable();
            tmpTable.SetTableName(strTableName, "", "", "", "");

            foreach (ESRtField _fld in this.Fields)
            {
                tmpTable.AddField("F" + _fld.Id.ToString(), DBHelper.BaseType2DataType(_fld.BaseType, _fld.L, _fld.D), "", "", _fld.L, false, CESEnum_SysId.none, false, "", "", 0, false, true, "", _fld.D, _fld.InnerType);
            }
            tmpTable.AddField("kk", ESDataTypes.esString, "", "", 20);
            tmpTable.AddField("rn", ESDataTypes.esVarchar);

            return tmpTable;
        }

        /// <summary>
        /// Builds the physical table with real column names and adds the system columns after them.
        /// </summary>
        internal BOTable GetExcuBOTable(CLDBCommon.DBMSTypes dbms, string suffix = "", bool removeBrackets = false)
        {
            BOTable tmpTable = new BOTable();
            // With no suffix the table is named by RefName; with a suffix it is Name plus the
            // suffix, so Name Sales and suffix _bak give Sales_bak, bracketed for dbms.
            tmpTable.SetTableName(SqlHelper.AddSquareBrackets((string.IsNullOrEmpty(suffix) ? RefName : Name) + suffix, dbms), "", "", "", "");

            ESDataTypes fldtype = ESDataTypes.esInteger;
            bool isprikey = false;
            bool isIdentity = false;
            bool isText = false;
            string fldName;
            foreach (ESRtField _fld in this.Fields)
            {
                // Virtual fields have no physical column and are left out.
                if (!_fld.IsVirtual)
                {
                    fldtype = DBHelper.BaseType2DataType(_fld.BaseType, _fld.L, _fld.D);
                    isprikey = _fld.IsPk;
                    isIdentity = _fld.IsIdentity;
                    // A suffixed copy carries no primary key or identity, and identity columns
                    // become varchar there.
                    if (suffix != "")
                    {
                        if (_fld.IsIdentity)
                        {
                            fldtype = ESDataTypes.esVarchar;
                        }
                        isprikey = false;
                        isIdentity = false;
                    }
                    isText = _fld.BaseType != CESEnum_BaseType.esBaseTypeNum && _fld.BaseType != CESEnum_BaseType.esBaseTypeDate;
                    fldName = _fld.RealName;
                    // removeBrackets strips the brackets from RealName for dbms before it is used
                    // as the column name.
                    if (removeBrackets)
                    {
                        fldName = SqlHelper.RemoveBrackets(fldName, dbms);
                    }
                    tmpTable.AddField(fldName, fldtype, "", "", _fld.L, isprikey, CESEnum_SysId.none, false, "", "", 0, false, true, "", _fld.D, _fld.InnerType, "", false, isIdentity, isText);
                }
            }
            // Seven system columns follow the fields: four varchar and three integer, their names
            // coming from SqlHelper.SysFldName.
            tmpTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRcId), ESDataTypes.esVarchar);
            tmpTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRc1), ESDataTypes.esVarchar);
            tmpTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysWiId), ESDataTypes.esVarchar);
            tmpTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRtId), ESDataTypes.esVarchar);
            tmpTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysRn), ESDataTypes.esInteger);
            tmpTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysCn), ESDataTypes.esInteger);
            tmpTable.AddField(SqlHelper.SysFldName(CESEnum_SysFld.sysChanged), ESDataTypes.esInteger);
            // The DBMS type of the field store is copied from DT so the built table targets the
            // same database kind.
            tmpTable.FdsDbmsType = DT.FdsDbmsType;
            return tmpTable;
        }

        //返回insert除identity fld外的所有字段名
        internal string GetSqlInsertFldNames(bool noIdField = true)
        {
            string s = "";

            foreach (ESRtField _fld in this.Fields)
            {
                // By default identity fields are skipped, since the database fills them; passing
                // false lists every field, virtual ones included.
                if (!noIdField || !_fld.IsIdentity)
                {
                    Pubfunc.f_appItemToList(_fld.RealName, ref s);
                }
            }

            return s;
        }


        /// <summary>
        /// Resolves each MergeDependFld id into the name of that field; an id with no matching
        /// field leaves MergeDependFldName unchanged.
        /// </summary>
        internal void OpMergeFld()
        {
            ESRtField _fld = null;

            foreach (ESRtField tmpfld in this.Fields)
            {
                if (tmpfld.MergeDependFld != 0)
                {
                    _fld = this.Fields.ItemById(tmpfld.MergeDependFld);
                    if (_fld != null)
                    {
                        tmpfld.MergeDependFldName = _fld.Name;
                    }
                }
            }
        }
        #region Xml操作
        /// <summary>
        /// Serialises the table as a Table element with a BaseTable child, the fields and any
        /// attachments; on success xml receives the outer XML and true is returned.
        /// </summary>
        public bool ToXml(ref string xml)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                XmlElement root = xmlDoc.CreateElement("Table");

                root.SetAttribute("Name", this.Name);
                root.SetAttribute("Alias", this.Alias);
                root.SetAttribute("Num", this.Num.ToString());
                root.SetAttribute("SheetId", this.SheetId.ToString());
                root.SetAttribute("Style", ((int)this.Style).ToString());
                // Booleans are written as "1" or "0": Extendable holds ExtDownward, Extendable1
                // holds ExtRightward, and state holds Created.
                root.SetAttribute("Extendable", ExtDownward ? "1" : "0");
                root.SetAttribute("Extendable1", ExtRightward ? "1" : "0");
                root.SetAttribute("IfHidden", Hidden ? "1" : "0");
                root.SetAttribute("RealName", this.RealName);
                root.SetAttribute("state", this.Created ? "1" : "0");
                root.SetAttribute("DsName", this.DsName());
                root.SetAttribute("Id", this.Id.ToString());
                root.SetAttribute("Required", Required ? "1" : "0");
                root.SetAttribute("DtId", this.DtId.ToString());
                root.SetAttribute("SysFldOrd", this.SysFldOrd);
                
                root.SetAttribute("ShowType", ((int)ShowType).ToString());
                root.SetAttribute("StatisticPos", ((int)StatisticPos).ToString());
                root.SetAttribute("StatisticType", ((int)StatisticType).ToString());
                
                root.SetAttribute("LabelColor", this.LabelColor.ToString());

                root.SetAttribute("NotSaveEmptyVal", NotSaveEmptyVal ? "1" : "0");

                XmlElement tableNode = xmlDoc.CreateElement("BaseTable");
                root.AppendChild(tableNode);
                tableNode.SetAttribute("IsView", DT.IsView ? "1" : "0");
                tableNode.SetAttribute("BuiltIn", DT.BuiltIn ? "1" : "0");
                tableNode.SetAttribute("IfCanMap", DT.CanMap ? "1" : "0");
                tableNode.SetAttribute("IfReadOnly", DT.ReadOnly ? "1" : "0");
                tableNode.SetAttribute("Id", DT.Id.ToString());

                // Fields.GetXml builds the field nodes against the same XmlDocument so they can be
                // appended to root.
                root.AppendChild(Fields.GetXml(xmlDoc));

                // The AttchFields element is written only when the table has attachment fields.
                if (this.AttchFields.Count > 0)
                {
                    XmlElement attchNode = xmlDoc.CreateElement("AttchFields");

                    foreach (ESAttchField _fld in this.AttchFields)
                    {
                        attchNode.AppendChild(_fld.GetBO_Xml(xmlDoc, this));
                    }

                    root.AppendChild(attchNode);
                }
                xml = root.OuterXml;
                return true;
            }
            catch (Exception e)
            {
                // Any failure is recorded through SetErr with the full exception text, and xml is
                // left as the caller passed it.
                SetErr("Error in ESRtTable.ToXml: " + e.ToString(), CESEnum_ErrType.Customed, "");
                return false;
            }
        }
        #endregion

        /// <summary>
        /// Returns the ids of report and attachment fields in workbench order: by No, or by
        /// FldsOrdOnWorkbench when it is set and the data field order applies.
        /// </summary>
        public List<int> OrdFieldsOnWorkbench()
        {
            List<int> ids = new List<int>();
            Dictionary<int, int> flds = new Dictionary<int, int>();
            foreach (ESRtField _fld in this.Fields)
            {
                // Dictionary.Add throws if a report field and an attachment field share an Id.
                flds.Add(_fld.Id, _fld.No);
            }
            foreach (ESAttchField _fld in this.AttchFields)
            {
                flds.Add(_fld.Id, _fld.No);
            }
            ids = flds.Keys.OrderBy(id => flds[id]).ToList();
            //没设置就按照默认顺序，反回
            if (string.IsNullOrEmpty(this.FldsOrdOnWorkbench) || !UseDataFieldOrder)
            {
                return ids;
            }

            //有设置则安照报表字段顺序排列
            List<int> customIds = new List<int>();
            // Ids from the setting that match no field are ignored; the rest keep the setting's
            // order.
            foreach (int id in Pubfunc.ToIntArray(this.FldsOrdOnWorkbench, ','))
            {
                if (ids.Contains(id))
                {
                    customIds.Add(id);
                }
            }

            // Fields the setting does not name follow in No order: ids [5,7,9] with setting
            // "9,4,5" give [9,5,7].
            customIds.AddRange(ids.Where(id => !customIds.Contains(id)));

            return customIds;
        }

        /// <summary>
        /// Returns the non-virtual fields of type stdAutoId, or an empty collection while the table
        /// is not Created.
        /// </summary>
        public ESRtFields GetStdAutoIdFlds()
        {
            ESRtFields rtflds = new ESRtFields();
            if (!this.Created)
            {
                return rtflds;
            }
            for (int i = 0; i < this.Fields.Count; i++)
            {
                if (!this.Fields[i].IsVirtual && this.Fields[i].StdType == CESEnum_StdType.stdAutoId)
                {
                    rtflds.Add(this.Fields[i]);
                }
            }
            return rtflds;
        }

        /// <summary>
        /// Same test as GetStdAutoIdFlds, stopping at the first match.
        /// </summary>
        public bool HasStdAutoIdFld()
        {
            if (!this.Created)
            {
                return false;
            }
            for (int i = 0; i < this.Fields.Count; i++)
            {
                if (!this.Fields[i].IsVirtual && this.Fields[i].StdType == CESEnum_StdType.stdAutoId)
                {
                    return true;
                }
            }
            return false;
        }
    }
}
