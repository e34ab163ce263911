/*
 * Models a table region of a Word report template, holding each value both as currently edited and
 * as last saved. The region passes its table id, name, real name and created flag through to an
 * inner database-table object. RefreshByDB_ marks the region as stored and copies its current id
 * and name, and those of its fields, into the last-saved slots. RemovedFldIds compares the fields
 * as last saved against the current ones. The region list finds a field by scanning every region's
 * fields in order and returns the first match or null.
 */
using System;

namespace CLDBESCore_X64
{
    ///<summary>Table region of a Word report template</summary>
    public class ESRtTableWord : BOItem
    {
        internal int SupportTrans;

        public int SheetId;

        public int Rf;
        public int Rt;
        public int Cf;
        public int Ct;
        public bool ExtDownward;
        public bool ExtRightward;

        public bool Hidden;
        public int Num;
        public bool Required;

        #region Properties
        private int id;
        public System.Int32 Id
        {
            get { return id; }
            internal set { id = value; }
        }
        private int originalId;
        //Id as last saved
        public System.Int32 Id_0
        {
            get { return originalId; }
            internal set { originalId = value; }
        }
        /// <summary>
        /// Backing store for DtId, Name, Name_0, RealName and Created, so setting those properties
        /// writes into this object.
        /// </summary>
        private ESDBTableWord dbTable = new ESDBTableWord();
        //Id of the underlying database table
        public System.Int32 DtId
        {
            get { return dbTable.Id; }
            set { dbTable.Id = value; }
        }
        ///<summary>Id of the underlying database table as last saved</summary>
        internal System.Int32 DtId_0
        {
            get { return dbTable.Id_0; }
        
        }
        public System.String Name
        {
            get { return dbTable.Name; }
            set { dbTable.Name = value; }
        }
        //Name as last saved
        public System.String Name_0
        {
            get { return dbTable.Name_0; }
            internal set { dbTable.Name_0 = value; }
        }
        public System.String RealName
        {
            get { return dbTable.RealName; }
            set { dbTable.RealName = value; }
        }
        public bool Created
        {
            get { return dbTable.Created; }
            set { dbTable.Created = value; }
        }

        private ESRtFieldsWord fields = new ESRtFieldsWord();
        //Fields of the region
        public ESRtFieldsWord Fields
        {
            get { return fields; }
            set { fields = value; }
        }
        private ESRtFieldsWord loadedFields = new ESRtFieldsWord();
        //Fields as last saved

        private ESRtFieldsWord grpFields = new ESRtFieldsWord();
        //Group fields
        public ESRtFieldsWord GrpFields
        {
            get { return grpFields; }
        }
        
        /// <summary>
        /// True as soon as one field has a GrpNo above zero, e.g. GrpNo values 0, 2, 0 give true at
        /// the second field. An empty Fields list gives false.
        /// </summary>
        public bool HasGrp{
            get {
                bool value=false;
                foreach(ESRtFieldWord fld in Fields){
                    if(fld.GrpNo>0){
                        value=true;
                        break;
                    }
                }
                return value;
            }
        }
        public string RtId = "";
        public string RtName = "";
        public string SheetName = "";
        public CESEnum_TabStyle Style = CESEnum_TabStyle.simple;
        public string Alias = "";
        public string SysFldOrd="";
        #endregion
        internal override void RefreshByDB_()
        {
            ExistsInDB = true;
            
            // Copies the current id into the last-saved slot, so Id and Id_0 agree right after a
            // refresh.
            Id_0 = Id;
            Name_0 = Name;
            // Refreshes each field as well, so the fields' last-saved state matches the region's.
            foreach (ESRtFieldWord field in Fields)
            {
                field.RefreshByDB_();
            }
        }

        ///<summary>Comma-separated ids of saved fields that are no longer in the region</summary>
        internal string RemovedFldIds()
        {
            // A comma is added only before the second and later ids. For example, saved ids 3, 5
            // and 7 with only 5 still current give "3,7". If nothing was removed, or nothing was
            // saved, the result is "".
            string value = "";
            foreach (ESRtFieldWord rtField in loadedFields)
            {
                if (!fields.ContainsId(rtField.Id))
                {
                    if (!String.IsNullOrEmpty(value))
                    {
                        value += ",";
                    }
                    value += rtField.Id.ToString();
                }
            }
            return value;
        }
        

    }
    ///<summary>Table regions of a Word report template</summary>
    public class ESRtTablesWord : BOList<ESRtTableWord>
    {
        #region Lookup
        ///<summary>Finds a report field by its id and returns it as a database field</summary>
        public ESDBFieldWord GetFieldNameByRtfId(int rtfId)
        {
            // Filled and returned only on a match; if no region holds the id, null is returned
            // instead.
            ESDBFieldWord df = new ESDBFieldWord();
            ESRtFieldWord rf;
            ESRtTableWord sr;
            // Regions are scanned first and then each region's fields, so if two fields share an
            // id, the first one in that order wins.
            for (int i = 0; i < Count; i++)
            {
                sr = this.Item(i);
                for (int j = 0; j < sr.Fields.Count; j++)
                {
                    rf = sr.Fields.Item(j);
                    if (rf.Id == rtfId)
                    {
                        df.BaseType = rf.BaseType;
                        df.DataType = rf.DataType;
                        df.InnerType = rf.InnerType;
                        df.Name = rf.Name;
                        // The result carries the base field id, not the report field id that was
                        // searched for.
                        df.Id = rf.BaseFldId;
                        df.PicType = rf.PicType;
                        df.RealName = rf.RealName;
                        return df;
                    }
                }
            }
            return null;
        }
        ///<summary>Finds a report field by its id</summary>
        public ESRtFieldWord GetFieldByRtfId(int rtfId)
        {
            ESRtFieldWord rf;
            ESRtTableWord sr;
            for (int i = 0; i < Count; i++)
            {
                sr = this.Item(i);
                for (int j = 0; j < sr.Fields.Count; j++)
                {
                    rf = sr.Fields.Item(j);
                    if (rf.Id == rtfId)
                    {
                        // Returns the field object held in the region's list itself, so changes
                        // made through it show in the region.
                        return rf;
                    }
                }
            }
            return null;
        }
        ///<summary>Finds a report field by the id of its base field</summary>
        public ESRtFieldWord GetFieldByFldId(int fldId)
        {
            ESRtFieldWord rf;
            ESRtTableWord sr;
            for (int i = 0; i < Count; i++)
            {
                sr = this.Item(i);
                for (int j = 0; j < sr.Fields.Count; j++)
                {
                    rf = sr.Fields.Item(j);
                    // Matches the base field id, so when several report fields share one base
                    // field, only the first in region order is returned.
                    if (rf.BaseFldId == fldId)
                    {
                        return rf;
                    }
                }
            }
            return null;
        }
        #endregion
    }
}
