using System;
using System.Collections.Generic;
using System.Linq;

#region Using Directives

using CLDBCommon;
using System.Xml;
#endregion
/// <summary>
/// describes a field in Report table.
/// This class works corresponding to table ES_v_Rtfs.
/// </summary>
public class ESRtFieldWord : BOItem
{
    #region properties and protteties

    /// <summary>
    /// Every base-field property delegates to this object; only Id, Id_0 and the report columns
    /// below are held by this class itself.
    /// </summary>
    ESDBFieldWord baseField = new ESDBFieldWord();
    /// <summary>
    /// Odbc Type ID name.For oracle, if it is in different users' td, must't use it when update.
    /// </summary>
    public int DtId
    {
        get { return baseField.DtId; }
        internal set { baseField.DtId = value; }
    }
    /// <summary>
    /// Odbc Type ID 名
    /// </summary>
    public string DtName
    {
        get { return baseField.DtName; }
        set { baseField.DtName = value; }
    }
    /// <summary>
    /// base field id
    /// </summary>
    public int BaseFldId
    {
        get { return baseField.Id; }
        set { baseField.Id = value; }
    }
    /// <summary>
    /// The type of the base field in table ES_DBFields.The value of this field can be more than the content of enum CESEnum_BaseType, because it comes from database, different version of ES will has differen types.
    /// </summary>
    public CESEnum_BaseType BaseType
    {
        get { return baseField.BaseType; }
        set { baseField.BaseType = value; }
    }
    /// <summary>
    /// field data type.The value of this field can be more than the content of enum CLDBCommon.ESDataTypes.
    /// </summary>
    public string DataType
    {
        get { return baseField.DataType; }
        set { baseField.DataType = value; }
    }
    /// <summary>
    /// inside type of the field.
    /// </summary>
    public string InnerType
    {
        get { return baseField.InnerType; }
        set { baseField.InnerType = value; }
    }
    /// <summary>
    /// the copy of "InnerType" property
    /// </summary>
    public string InnerType_0
    {
        get { return baseField.InnerType_0; }
        set { baseField.InnerType_0 = value; }
    }
    /// <summary>
    /// if 1.the "DataType" property is changed 2.the "InnerType" property is changed ;---before the base field has been stored in database.
    /// </summary>
    public bool DefChanged_
    {
        // Save reads this to decide whether the physical column type must be altered.
        get { return baseField.modiDesign_v; }
    }
    /// <summary>
    /// if the field is an auto-increasing one.
    /// </summary>
    public bool IsIdentity
    {
        get { return baseField.IsIdentity; }
        set { baseField.IsIdentity = value; }
    }
    /// <summary>
    /// field name.In some case it is the name of exact database table field.
    /// </summary>
    public string Name
    {
        get { return baseField.Name; }
        set { baseField.Name = value; }
    }
    /// <summary>
    /// the copy of "name" property
    /// </summary>
    public string Name_0
    {
        get { return baseField.Name_0; }
    }
    /// <summary>
    /// real field name in odbc, the name used while camparing between new and old fields.
    /// </summary>
    public string RealName
    {
        get { return baseField.RealName; }
        set { baseField.RealName = value; }
    }
    /// <summary>
    /// if this field is one member of primary key.
    /// </summary>
    public bool IsPk
    {
        get { return baseField.IsPk; }
        set { baseField.IsPk = value; }
    }
    /// <summary>
    /// the type of picture content in string.The valid values are defined in picture web, they are case sensitive   "", "bmp", "jpeg", "jpg", "gif", "png", "doc", "rtf", "rtf2", "txt", "hdr", "HTM", "html", "PDF", "tiff", "xls", "BDS", "CS", "PAS", "SQL", "dfm", "java", "asp", "aspx", "mht" ".svg" ".2LV" ".CLT" ".SPT" ".BPT"
    /// </summary>
    public string PicType
    {
        get { return baseField.PicType; }
        set { baseField.PicType = value; }
    }
    /// <summary>
    /// string length of the field.
    /// </summary>
    public int L
    {
        get { return baseField.L; }
        set { baseField.L = value; }
    }
    /// <summary>
    /// Field ID  in table ES_DBFields ID.This field is storaged in 2 tables.
    /// </summary>
    public int Id
    {
        get { return id; }
        internal set { id = value; }
    }
    int id = 0;
    /// <summary>
    /// the copy of "id" property.
    /// </summary>
    public int Id_0
    {
        get { return id0; }
        internal set { id0 = value; }
    }
    int id0 = 0;
    /// <summary>
    /// the No of this field in odbc table(used in Oracle).
    /// </summary>
    public int No
    {
        get { return baseField.No; }
        set { baseField.No = value; }
    }
    /// <summary>
    /// the base field object of this field.
    /// </summary>
    internal ESDBFieldWord hll
    {
        get { return baseField; }
    }

    /// <summary>
    /// Snapshots the current Id, name, inner type and primary-key flag as the stored copies and
    /// marks the field as existing; Save calls this only after commit.
    /// </summary>
    internal override void RefreshByDB_()
    {
        Id_0 = Id;
        hll.Name_0 = Name; ;
        hll.InnerType_0 = InnerType;
        hll.IsPk_0 = IsPk;
        ExistsInDB = true;
    }

    /// <summary>
    /// class of data numeral format
    /// </summary>
    public int FormatClass
    {
        // DataFormat, when not empty, must be XML whose root has a "numeral" child with an integer
        // "class" attribute, otherwise this getter throws. E.g. <f><numeral class="2"/></f> gives
        // 2. Null or empty gives 0. The XML is parsed again on every read.
        get
        {
            if (!string.IsNullOrEmpty(DataFormat))
            {
                XmlDocument oXml = new XmlDocument();
                oXml.LoadXml(DataFormat);

                XmlElement oE = oXml.DocumentElement;
                oE = (XmlElement)oE.SelectSingleNode("numeral");
                return int.Parse(oE.GetAttribute("class"));
            }
            return 0;
        }
       
    }
    #endregion

    #region public fields

    /// <summary>
    /// d:ES_v_Rtfs::RtId
    /// </summary>
    public string RtId = "";
    /// <summary>
    /// d:ES_v_Rtfs::RtfId
    /// </summary>
    public int D = 0;
    /// <summary>
    /// d:ES_v_Rtfs::SheetId
    /// </summary>
    public int SheetId = 0;

    /// <summary>
    /// d:ES_v_Rtfs::RttId
    /// </summary>
    public int RttId = 0;
    /// <summary>
    /// d:ES_v_Rtfs::RtfNo
    /// </summary>
    public int RtfNo = 0;
    /// <summary>
    /// d:ES_v_Rtfs::OrdNo
    /// </summary>
    public int OrdNo = 0;
    /// <summary>
    /// d:ES_v_Rtfs::OrdType
    /// </summary>
    public CESEnum_OrdType OrdType;
    /// <summary>
    /// d:ES_v_Rtfs::GrpNo
    /// </summary>
    public int GrpNo = 0;
    /// <summary>
    /// d:ES_v_Rtfs::GrpOrdType
    /// </summary>
    public CESEnum_OrdType GrpOrdType;
    /// <summary>
    /// d:ES_v_Rtfs::GrpSortFlds
    /// </summary>
    public string GrpSortFlds = "";
    /// <summary>
    /// d:ES_v_Rtfs::IfHidden
    /// </summary>
    public bool Hidden = false;
    /// <summary>
    /// d:ES_v_Rtfs::DataFormat
    /// </summary>
    public string DataFormat = "";
    /// <summary>
    /// d:ES_v_Rtfs::DFApplyToStdList
    /// </summary>
    public bool DFApplyToStdList = false;
    #endregion
}
/// <summary>
/// a collection of instanced ESRtFieldWord
/// </summary>
public class ESRtFieldsWord : BOList<ESRtFieldWord>
{
    /// <summary>
    /// Returns the RtField whose name is the passed name.if key begin with 'F' and the Remained characters are numeral, it clac the int result and return the field with the RtfId.
    /// </summary>
    public ESRtFieldWord Item(string key)
    {
        if (string.IsNullOrEmpty(key))
        {
            throw new ESProgException("The key of field to be find can not be empty.");
        }
        if (ContainsKey(key))
        {
            return base.Item(key);
        }

        // Fallback when no name matches: a key "F" or "f" followed by digits is taken as RtfId,
        // e.g. "F12" returns the field with Id 12.
        if (key.ToUpper().Substring(0, 1) != "F")
        {
            throw new ESProgException(string.Format("Field {0} it not in the set of fields.", key));
        }

        int litmp = 0;
        if (int.TryParse(key.Substring(1), out litmp))
        {
            return ItemById(litmp);
        }
        // A key starting with F whose remainder is not an integer, including "F" alone, returns
        // null instead of throwing.
        return null;
    }

    /// <summary>
    /// An empty key is ignored. Unlike Item, the first character is not checked before the id
    /// fallback, so any key whose remainder after one character parses is removed by id.
    /// </summary>
    public void Remove(string key)
    {
        if (string.IsNullOrEmpty(key))
        {
            return;
        }
        if (ContainsKey(key))
        {
             base.Remove(key);
             return;
        }

        int litmp=0;
        if (int.TryParse(key.Substring(1), out litmp)) 
        {
            RemoveById(litmp);
        }
    }

    /// <summary>
    /// add an instanced ESTableField into this set
    /// </summary>
    public void Add(ESRtFieldWord f)
    {
        // Fields are keyed by both name and Id, so Item and Remove can find them either way.
        this.Add(f.Name, f, f.Id);
    }
}


    /// <summary>
    /// a set wraped the access code of the view ES_v_Rtfs
    /// </summary>
    public class ESRtFieldWordRepo : BOSet
    {
        public ESRtFieldWordRepo()
        {
            Init_();
        }

        protected override void Init_()
        {
            const string VIEWNAME = "ES_v_Rtfs";
            const string ViewName2 = "ES_Rtfs";
            this.SetMainTable(ViewName2,VIEWNAME);

            int litmp = 0;
            CLDBCommon.ESDataTypes blisyest = CLDBCommon.ESDataTypes.esInteger;

            this.AddFldInMain("RtfId", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp, true);
            string lcRttId = "RtId"; int lip_s = 20;
            this.AddFldInMain(lcRttId, CLDBCommon.ESDataTypes.esChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", lip_s);
            this.AddFldInMain("SheetId", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("FldId", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("RttId", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("IfHidden", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("OrdNo", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("OrdType", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("GrpNo", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("GrpOrdType", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            lcRttId = "GrpSortFlds"; lip_s = 4000;
            this.AddFldInMain(lcRttId, CLDBCommon.ESDataTypes.esChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", lip_s);
            lcRttId = "DataFormat"; lip_s = 1500;
            this.AddFldInMain(lcRttId, CLDBCommon.ESDataTypes.esChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", lip_s);
            this.AddFldInMain("DFApplyToStdList", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);

            // these following is the fields of ES_DBFields table
            this.AddFldInMain("DataType", ESDataTypes.esChar, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("DtId", ESDataTypes.esInteger, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("FldName", ESDataTypes.esChar, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("FldNo", ESDataTypes.esInteger, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("BaseType", ESDataTypes.esInteger, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("InnerType", ESDataTypes.esChar, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("IsIdentity", ESDataTypes.esInteger, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("RealName", ESDataTypes.esChar, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("IfPk", ESDataTypes.esInteger, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("PicType", ESDataTypes.esChar, "", "", litmp, false, CESEnum_SysId.none, true); ;
            this.AddFldInMain("L", blisyest, "", "", litmp, false, CESEnum_SysId.none, true); ;
            this.AddFldInMain("D", blisyest, "", "", litmp, false, CESEnum_SysId.none, true); ;
            // Captured at this point, so the list holds only the columns added above; any column
            // added after this line is left out of the list cpt uses when all is true.
            allFldNames = this.MainTable.FldNames(EnumFldPrefix.none, false, false, false, false, "", false, false, false, false, false, true);
            this.AddFldInMain("RtfNo", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp, false);
            lcRttId = "DataRng"; lip_s = 20;
            this.AddFldInMain(lcRttId, CLDBCommon.ESDataTypes.esChar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", lip_s);
            this.AddFldInMain("Rf", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("Rt", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("Cf", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("Ct", blisyest, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);
            this.AddFldInMain("UpdTime", ESDataTypes.esDateTime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", litmp);

            this.AddFldInMain("RtName", CLDBCommon.ESDataTypes.esChar, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("DtId", blisyest, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("DtName", CLDBCommon.ESDataTypes.esChar, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("State", blisyest, "", "", litmp, false, CESEnum_SysId.none, true);
            this.AddFldInMain("Style", blisyest, "", "", litmp, false, CESEnum_SysId.none, true);
            // RtId and FldId are registered together as a key of the main table.
            this.MainTable.AddAk("RtId,FldId");

            AddSubTable("ES_v_RtfMatchOnSameFld");
            AddFldInSub("ES_v_RtfMatchOnSameFld", "FldId", CLDBCommon.ESDataTypes.esInteger);
            AddFldInSub("ES_v_RtfMatchOnSameFld", "RtfId", CLDBCommon.ESDataTypes.esInteger);
            AddFldInSub("ES_v_RtfMatchOnSameFld", "RtId1", CLDBCommon.ESDataTypes.esChar);
            AddFldInSub("ES_v_RtfMatchOnSameFld", "RtName1", CLDBCommon.ESDataTypes.esChar);
        }

        /// <summary>
        /// get current record from the cursor.
        /// </summary>
        private ESRtFieldWord GetOne_(int irow = 0)
        {
            // Both objects are marked as existing because the row came from the database, so Save
            // updates unless Id is 0.
            ESRtFieldWord x = new ESRtFieldWord();
            x.ExistsInDB = true;
            x.hll.ExistsInDB = true;
            GetProperties_(ref x, irow);
            return x;
        }
        /// <summary>
        /// Obtain the properties of the BO by the index of current cursor.This method has done nothing with exceptions.
        /// </summary>
        private void GetProperties_(ref ESRtFieldWord x, int irow = 0)
        {
            x.Id = MainTable.GetFldValue<int>("RtfId", irow);
            x.Id_0 = x.Id;
            x.RtId = MainTable.GetFldValue<string>("RtId", irow);
            x.SheetId = MainTable.GetFldValue<int>("SheetId", irow);
            
            x.RttId = MainTable.GetFldValue<int>("RttId", irow);
            x.BaseFldId = MainTable.GetFldValue<int>("FldId", irow);
            // The stored base id copy is taken at load, so SetProperties_ can pass both the
            // current and the stored FldId.
            x.hll.Id_0 = x.BaseFldId;

            x.OrdNo = MainTable.GetFldValue<int>("OrdNo", irow);
            x.OrdType = (CESEnum_OrdType)MainTable.GetFldValue<int>("OrdType", irow);
            x.GrpNo = MainTable.GetFldValue<int>("GrpNo", irow);
            x.GrpOrdType = (CESEnum_OrdType)MainTable.GetFldValue<int>("GrpOrdType", irow);
            x.GrpSortFlds = MainTable.GetFldValue<string>("GrpSortFlds", irow);
            // Only the value 1 counts as true; any other number reads as false.
            x.Hidden = MainTable.GetFldValue<int>("IfHidden", irow) == 1;
            x.DataFormat = MainTable.GetFldValue<string>("DataFormat", irow);
            x.DFApplyToStdList = MainTable.GetFldValue<int>("DFApplyToStdList", irow) == 1;
            ESDBFieldWord oF = x.hll;
            oF.Id = MainTable.GetFldValue<int>("FldId", irow);
            oF.DataType = MainTable.GetFldValue<string>("DataType", irow);
            oF.DtId = MainTable.GetFldValue<int>("DtId", irow);
            oF.Name = MainTable.GetFldValue<string>("FldName", irow);
            // Must follow the Name assignment, because x.Name reads the base field; the copy then
            // equals the stored name and later renames compare against it.
            oF.Name_0 = x.Name;
            oF.BaseType = (CESEnum_BaseType)MainTable.GetFldValue<int>("BaseType", irow);

            oF.InnerType = MainTable.GetFldValue<string>("InnerType", irow);
            // Same ordering rule: InnerType is read back through x after being set on the base
            // field, so the copy holds the stored type.
            oF.InnerType_0 = x.InnerType;
            oF.IsIdentity = MainTable.GetFldValue<int>("IsIdentity", irow) == 1;
            oF.RealName = MainTable.GetFldValue<string>("RealName", irow);
            oF.IsPk = MainTable.GetFldValue<int>("IfPk", irow) == 1;
            // IsPk_0 takes the stored value only because IfPk was assigned just before.
            oF.IsPk_0 = x.IsPk;
            oF.PicType = MainTable.GetFldValue<string>("PicType", irow);

            oF.L = MainTable.GetFldValue<int>("L", irow);
            oF.No = MainTable.GetFldValue<int>("FldNo", irow);
        }
        /// <summary>
        /// Set class' properties to DB
        /// </summary>
        private void SetProperties_(ESRtFieldWord x, int irow = 0)
        {
            // The key columns RtfId and FldId are written with their stored copies as well; the
            // other columns take only the current value.
            MainTable.SetFldValue("RtfId", x.Id, x.Id_0, irow);
            MainTable.SetFldValue("RtId", x.RtId, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("SheetId", x.SheetId, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("FldId", x.BaseFldId, x.hll.Id_0, irow);
            MainTable.SetFldValue("RttId", x.RttId, irow, false, null, Enum_FldValueState.normal, true);
           
            // RtfNo is written from No, which comes from the base field's FldNo, not from the
            // RtfNo field of this class.
            MainTable.SetFldValue("RtfNo", x.No, irow, false, null, Enum_FldValueState.normal, true);

            MainTable.SetFldValue("OrdNo", x.OrdNo, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("OrdType", (int)x.OrdType, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("GrpNo", x.GrpNo, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("GrpOrdType", (int)x.GrpOrdType, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("GrpSortFlds", x.GrpSortFlds, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("IfHidden", x.Hidden?1:0, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("DataFormat", x.DataFormat, irow, false, null, Enum_FldValueState.normal, true);
            MainTable.SetFldValue("DFApplyToStdList", x.DFApplyToStdList ? 1 : 0, irow, false, null, Enum_FldValueState.normal, true);
        }
        private string allFldNames = "";
 
        internal void LoadFieldsOnTables(ref ESRtTableWord x, bool all = false)
        {
            // All = true loads only the columns listed in allFldNames, so RtfNo, DataRng, Rf to
            // Ct, UpdTime, RtName, the second DtId, DtName, State and Style stay unread.
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("RttId", x.Id);
            string lcFlds = all ? allFldNames : "";
            // A failed read throws instead of returning an empty list.
            if (! this.GetList(true,false,"",all,lcFlds))
            {
                this.ThrowError(this.ErrInfo);
            }
            ESRtFieldWord of = null;
            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                of = GetOne_(i);
                x.Fields.Add(of.Name, of, of.Id);
            }
        }
        internal void LoadFieldsOnTables(ref ESRtTablesWord x, bool all = false)
        {
            // An empty set returns without querying.
            if (x.Count == 0)
            {
                return;
            }
            this.ClearValuesAndFilter();
            // Builds one "in" filter over all table ids, e.g. ids 3, 5, 9 give RttId in (3,5,9);
            // each row is then attached to its table by RttId.
            this.MainTable.SetFilter("RttId", x[0].Id, "in");
            for (int i = 1; i < x.Count; i++)
            {
                this.MainTable.AddValue2Filter("RttId", x[i].Id);
            }

            string lcFlds = all ? allFldNames : "";
            if (!GetList(true,false,"",all,lcFlds))

            {
                ThrowError(ErrInfo);
            }
            ESRtFieldWord t = null;
            ESRtTableWord tw = null;
            for (int irow = 0; irow < MainTable.RecordNum; irow++)
            {
                t = GetOne_(irow);
                tw = x.ItemById(t.RttId);
                tw.Fields.Add(t.Name, t, t.Id);
            }
        }     
        /// <summary>
        /// call save method of BO for saving
        /// @baseNoChg equals false means must update the base field
        /// </summary>
        public bool Save(ref ESRtFieldWord x, bool tabCreated, bool baseNoChg = false)
        {
            bool blIsTrans = false;
            try
            {
                ClearValues();
                // A field with a preset Id that does not exist in the database is still inserted,
                // not updated.
                bool blIsNew = x.Id == 0 || !x.ExistsInDB;
                if (blIsNew)
                {
                    if (x.Id == 0)
                    {
                        // Ids are drawn before the transaction starts and before SetProperties_,
                        // which writes them; a preset Id or BaseFldId is kept.
                        x.Id = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdRtfId, 1);
                    }
                    if (x.BaseFldId == 0)
                    {
                        x.BaseFldId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdFldId, 1);
                    }
                }
                this.SetProperties_(x);

                BeginTrans(ref blIsTrans);

                // The base field is saved first and on the same connection, so it shares the
                // transaction; baseNoChg = true skips it and writes only the report row.
                if (!baseNoChg)
                {
                    ESDBFieldWordRepo bx = new ESDBFieldWordRepo();
                    ESDBFieldWord of = x.hll;
               
                    if (!bx.Save(ref of,m_oDba))
                    {
                        SetErr(bx.ErrInfo);
                        return false;
                    }
                }

                bool blExistsInDB = false;
                if (blIsNew)
                {
                    blExistsInDB= this.Add();
                    if (blExistsInDB)
                    {
                        // The physical column is added only after the row insert succeeded and
                        // only when the report table has already been created.
                        if (tabCreated)
                        {
                            // add odbc field
                            DBHelper.AddFld(m_oDba,x.DtName, x.Name, x.InnerType);
                        }
                    }
                }
                else
                {
                    blExistsInDB = this.Update();
                    if (blExistsInDB)
                    {
                        // The column is altered only when the data type or inner type changed;
                        // Name_0 still holds the stored name here and serves as the old column
                        // name, so the copies must not be refreshed before this call.
                        if (tabCreated && x.DefChanged_)
                        {
                            // change odbc field
                            DBHelper.ModifyFldType(m_oDba,x.DtName, x.Name_0, x.Name, x.InnerType,false);
                        }
                    }
                }
                // Returning false here leaves the open transaction to EndTrans in the finally
                // block.
                if (!blExistsInDB)
                {
                    return false;
                }
                else
                {
                    blExistsInDB=CommitTrans(ref blIsTrans);
                    // The copies and ExistsInDB are refreshed only after a successful commit, and
                    // not at all when the transaction belongs to another caller, so they keep the
                    // stored state while an outer transaction is still open.
                    if (blExistsInDB && !m_bInTransTriggerByOther )
                    {
                        x.RefreshByDB_();
                    }
                    return blExistsInDB;
                }
            }
            catch (Exception exp)
            {
                // Any exception becomes error info and a false result; callers must check the
                // return value.
                this.SetErr("Error in ESRtFieldWord.Save: " + exp.Message, CESEnum_ErrType.Customed,"");
                return false;
            }
            finally
            {
                this.EndTrans(blIsTrans);
            }
        }

        /// <summary>
        /// Delte this BO by its id,if given @fldIds, then delete these features
        /// </summary>
        public bool Delete(ESRtTableWord x, string fldIds, string fldNames)
        {
            bool blIsTrans = false;
            this.MainTable.ClearFilter();
            this.MainTable.SetFilter("RttId", x.Id);
            if (!string.IsNullOrEmpty(fldIds))
            {
                // FldIds is a comma list of integers, e.g. "4,7" filters RtfId in (4,7). It is
                // parsed outside the try, so a non-numeric entry throws to the caller. An empty
                // fldIds deletes every field of the table.
                string[] larr = fldIds.Split(',');
                this.MainTable.SetFilter("RtfId", int.Parse(larr[0]),"in");
                for (int i = 1; i < larr.Length; i++)
                {
                    this.MainTable.AddValue2Filter("RtfId", int.Parse(larr[i]));
                }
            }
            try
            {
                BeginTrans(ref blIsTrans);
                if (!this.Delete())
                {
                    return false;
                }
                else
                {
                    if (x.Created )
                    {
                        // Columns are dropped only for a created table and only from fldNames; the
                        // caller must keep fldNames matching fldIds.
                        if ( !string.IsNullOrEmpty(fldNames))
                        {
                            DBHelper.DropFlds(m_oDba,x.Name, fldNames);
                        }
                    }
                    return this.CommitTrans(ref blIsTrans);
                }
            }
            catch (Exception exp)
            {
                this.SetErr("Error in ESRtFieldWord.Delete: " + exp.Message, CESEnum_ErrType.Customed,"");
                return false;
            }
            finally
            {
                this.EndTrans(blIsTrans);
            }
        }
        /// <summary>
        /// Row irow is filled from field irow, then only the columns in fldnames are written. No
        /// transaction is opened here, and a failure throws.
        /// </summary>
        internal void UpdateOrdAndGrpOrFilter(ESRtFieldsWord x, string fldnames)
        {
            ClearValues();
            for (int irow = 0; irow < x.Count; irow++)
            {
                SetProperties_(x[irow], irow);
            }
            if (!this.MainTable.Update2DB( -1, "", fldnames))
            {
                this.ThrowError(this.MainTable.ErrInfo);
            }
        }
    }
public class CESType_FilterRtTable
{
    public string RtId = "";
    public bool ExcludeHidden = false;
    public bool CreatedOnly = false;
    public int Style;
    public int SheetId = 0;
}
