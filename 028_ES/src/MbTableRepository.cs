/*
 * Imports a template's table layouts from XML and stores each one as an ES_MbRtts row with its
 * ES_MbRtfs field rows. FromXml walks the XML children and keeps only the tables and fields whose
 * Title is known in the given ESRtTables. It turns IndexDesc into field id references through
 * getIndexSpec and passes each built MbTable to Add. Add fills the main row and one sub-table row
 * per field through the two fillFromBO overloads, inside a transaction. Init_ has to run first,
 * because it declares every table, field and link those fill methods write to.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Xml;

/// <summary>
/// 注释：数据访问接口实现类
/// 版本：1.0.0.0
/// </summary>
	public class MbTableRepository :BOSet
	{
		//构造函数
		protected override void Init_()
		{
			// RttId is the column that the AddFk call below links ES_MbRtfs back on, so each field
			// row must carry its parent table's RttId.
			this.MainTable.SetTableName("ES_MbRtts");

            this.MainTable.AddField("RttId", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false, "", "");
            this.MainTable.AddField("RtId", ESDataTypes.Char, "", "", 0, false);
            this.MainTable.AddField("Title", ESDataTypes.Char, "", "", 0, false);
            this.MainTable.AddField("ShowStyle", ESDataTypes.Int, "", "", 0, false);
            this.MainTable.AddField("IndexSpec", ESDataTypes.Char, "", "", 0, false);
            this.MainTable.AddField("IndexDesc", ESDataTypes.Char, "", "", 0, false);
            this.MainTable.AddField("SortNo", ESDataTypes.Int, "", "", 0, false);
            this.MainTable.AddField("R", ESDataTypes.Int, "", "", 0, false);
            this.MainTable.AddField("W", ESDataTypes.Int, "", "", 0, false);
            this.MainTable.AddField("UpdTime", ESDataTypes.DateTime, "", "", 0, false);

            //从表
            this.AddSubTable("ES_MbRtfs");
            // RttId and RtfId are the only sub-table fields passed true; together they tie a row
            // to one table and one of its fields.
            this.AddFldInSub("ES_MbRtfs", "RttId", ESDataTypes.Int, "", "", 0,true);
            this.AddFldInSub("ES_MbRtfs", "RtfId", ESDataTypes.Int, "", "", 0,true);
            this.AddFldInSub("ES_MbRtfs", "Title", ESDataTypes.Char, "", "", 0);
            this.AddFldInSub("ES_MbRtfs", "SortNo", ESDataTypes.Int, "", "", 0);
            this.AddFldInSub("ES_MbRtfs", "IfHasExcelFunc", ESDataTypes.Int, "", "", 0);
            this.AddFldInSub("ES_MbRtfs", "R", ESDataTypes.Int, "", "", 0);
            this.AddFldInSub("ES_MbRtfs", "W", ESDataTypes.Int, "", "", 0);
            this.AddFldInSub("ES_MbRtfs", "UpdTime", ESDataTypes.DateTime, "", "", 0);

            //联接
            this.AddFk("ES_MbRtfs", "RttId", "RttId", 
                Enum_DelAction.cascade,Enum_DelAction.none);
        }

		/// <summary>
		/// Runs Init_ so the layout exists before any fill or database call. The connecting
		/// constructor chains here first and only then connects.
		/// </summary>
		public MbTableRepository()
		{
			this.Init_();
		}

		public MbTableRepository(CESTypeConnState cstype)
			:this()
		{
			this.Connect(cstype,"","");
		}

        /// <summary>
        /// Writes the table values into the main row, then each field into sub row 0, 1, 2 and so
        /// on, in list order. UpdTime is not set here. Fields must not be null; FromXml always
        /// assigns a list.
        /// </summary>
        private void fillFromBO(MbTable mtt)
        {
            this.MainTable.SetFldValue("RttId", mtt.RttId);
            this.MainTable.SetFldValue("RtId", mtt.RtId);
            this.MainTable.SetFldValue("Title", mtt.Title);
            this.MainTable.SetFldValue("ShowStyle", mtt.ShowStyle);
            this.MainTable.SetFldValue("IndexSpec", mtt.IndexSpec);
            this.MainTable.SetFldValue("IndexDesc", mtt.IndexDesc);
            this.MainTable.SetFldValue("SortNo", mtt.SortNo);
            this.MainTable.SetFldValue("R", mtt.R);
            this.MainTable.SetFldValue("W", mtt.W);

            int i = 0;
            foreach (MbField mtf in mtt.Fields)
            {
                this.fillFromBO(mtf, i);
                i++;
            }
        }

        /// <summary>
        /// Writes one field into sub-table row i, where the default 0 means the first row. RttId is
        /// taken from the field itself, so the caller must set it to the parent's id.
        /// </summary>
        private void fillFromBO(MbField mtf, int i = 0)
        {
            BOTable stb = this.SubTable("ES_MbRtfs");
            stb.SetFldValue("RttId", mtf.RttId, i);
            stb.SetFldValue("RtfId", mtf.RtfId, i);
            stb.SetFldValue("Title", mtf.Title, i);
            stb.SetFldValue("SortNo", mtf.SortNo, i);
            stb.SetFldValue("IfHasExcelFunc", mtf.IfHasExcelFunc, i);
            stb.SetFldValue("R", mtf.R, i);
            stb.SetFldValue("W", mtf.W, i);
        }

        /// <summary>
        /// Every exit after BeginTrans, whether a false result, an exception or the commit, passes
        /// through the finally block's EndTrans with the same flag.
        /// </summary>
        public Boolean Add(MbTable x)
        {
            bool v_isTransLet = false;
            try
            {
                this.BeginTrans(ref v_isTransLet);

                // FromXml reuses this one repository for every table, so clearing first keeps an
                // earlier table's values and rows out of this insert.
                this.ClearValuesAndFilter();
                this.fillFromBO(x);

                if (!this.Add(true, "", true))
                {
                    return false;
                }

                return this.CommitTrans(ref v_isTransLet);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in MbTableRepository.Add: " + ex.Message, CESEnum_ErrType.Customed,"");
                return false;
            }
            finally
            {
                this.EndTrans(v_isTransLet);
            }
            
        }

        /// <summary>
        /// A null node means there is nothing to import and returns true. Each child must be an
        /// element, because foreach casts it to XmlElement. Children whose Title is not a key of
        /// rtts are skipped. The first table whose Add fails returns false, and later children are
        /// not read.
        /// </summary>
        public bool FromXml(XmlElement node, string rtId, ESRtTables rtts)
        {
            if (node == null)
            {
                return true;
            }

            foreach (XmlElement subnode in node.ChildNodes)
            {
                if (!rtts.ContainsKey(subnode.GetAttribute("Title")))
                {
                    continue;
                }
                ESRtTable curRtt = rtts.Item(subnode.GetAttribute("Title"));
                int rttId = curRtt.Id;

                MbTable curMbt = new MbTable();
                curMbt.RttId = rttId;
                curMbt.RtId = rtId;

                curMbt.Title = subnode.GetAttribute("Title");
                // A missing attribute gives an empty string from GetAttribute, and int.Parse then
                // throws; this method does not catch that.
                curMbt.ShowStyle = int.Parse(subnode.GetAttribute("ShowStyle"));
                curMbt.IndexSpec = getIndexSpec(subnode.GetAttribute("IndexDesc"), rttId, rtts);
                curMbt.IndexDesc = subnode.GetAttribute("IndexDesc");
                curMbt.SortNo = int.Parse(subnode.GetAttribute("SortNo"));
                curMbt.R = int.Parse(subnode.GetAttribute("R"));
                curMbt.W = int.Parse(subnode.GetAttribute("W"));

                List<MbField> mtfs = new List<MbField>();
                curMbt.Fields = mtfs;


                // A table without an MbFields child is still added, with an empty field list.
                XmlElement fieldsNode = (XmlElement)subnode.SelectSingleNode("MbFields"); ;
                if (fieldsNode != null)
                {
                    foreach (XmlElement fldNode in fieldsNode)
                    {
                        // Fields are matched by Title against the resolved table only; unknown
                        // ones are dropped.
                        if (!curRtt.Fields.ContainsKey(fldNode.GetAttribute("Title")))
                        {
                            continue;
                        }

                        int rtfId = curRtt.Fields.Item(fldNode.GetAttribute("Title")).Id;


                        MbField curMbf = new MbField();
                        curMbf.RttId = rttId;
                        curMbf.RtfId = rtfId;

                        curMbf.Title = fldNode.GetAttribute("Title");
                        curMbf.SortNo = int.Parse(fldNode.GetAttribute("SortNo"));
                        curMbf.IfHasExcelFunc = int.Parse(fldNode.GetAttribute("IfHasExcelFunc"));
                        curMbf.R = int.Parse(fldNode.GetAttribute("R"));
                        curMbf.W = int.Parse(fldNode.GetAttribute("W"));

                        mtfs.Add(curMbf);
                    }                   
                }    

                if (!this.Add(curMbt))
                {
                    return false;
                }
            }
            return true;

        }
        /// <summary>
        /// Turns a comma-separated IndexDesc into id references for the single table whose Id is
        /// rttId. Each piece loses its first and last character before lookup, so it needs at least
        /// two characters. Names that match no field are dropped. Example: "[Qty],[Price]" with Qty
        /// id 12 and Price id 15 builds ",&lt;12&gt;,&lt;15&gt;" and returns
        /// "&lt;12&gt;,&lt;15&gt;".
        /// </summary>
        private string getIndexSpec(string indexDesc, int rttId, ESRtTables rtts)
        {
            if (string.IsNullOrEmpty(indexDesc))
            {
                return "";
            }

            string ret = "";

            string[] l1s = indexDesc.Split(new char[] { ',' });
            foreach (string l1 in l1s)
            {
                string mbField = l1.Substring(1,l1.Length - 2);                

                // Only the table with this id is searched, and its first field with a matching
                // Name wins.
                foreach (ESRtTable rtt in rtts)
                {
                    if (rtt.Id != rttId)
                    {
                        continue;
                    }
                    foreach (ESRtField rtf in rtt.Fields)
                    {
                        if (rtf.Name == mbField)
                        {
                            ret = ret + "," + "<" + rtf.Id + ">";
                            break;
                        }
                    }               
                }
            }
            // Removes the leading comma that each appended piece brings; if nothing matched, the
            // result is an empty string.
            if (ret != "")
            {
                ret = ret.Substring(1);
            }
            return ret;
        }
    }
