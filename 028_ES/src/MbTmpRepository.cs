/*
 * Keeps one template per RtId in ES_MbTmp and imports a template from XML. FromXml builds an MbTmp
 * from the node's attributes and turns its IndexDesc into table and field id references with
 * getIndexSpec. It inserts the template with Add, then passes the MbTables child, with the same
 * rtId and tables, to MbTableRepository.FromXml to import the template's tables and fields. Add
 * and Delete each run inside a transaction and report failure as false.
 */
using System;
using System.Xml;
using CLDBCommon;

/// <summary>
/// 注释：数据访问接口实现类
/// 版本：1.0.0.0
/// </summary>
	public class MbTmpRepository :BOSet
	{
        //构造函数
		protected override void Init_()
		{
			this.MainTable.SetTableName("ES_MbTmp");
            
            this.MainTable.AddField("RtId", ESDataTypes.Char, "", "", 0, true, CESEnum_SysId.none, false, "", "");
            this.MainTable.AddField("Title", ESDataTypes.Char, "", "", 0, false);
            this.MainTable.AddField("IndexSpec", ESDataTypes.Char, "", "", 0, false);
            this.MainTable.AddField("IndexDesc", ESDataTypes.Char, "", "", 0, false);
            this.MainTable.AddField("OnlyShowCompletedFlds", ESDataTypes.Int, "", "", 0, false);
            this.MainTable.AddField("UpdTime", ESDataTypes.DateTime, "", "", 0, false);
            

        }

		public MbTmpRepository()
		{
			this.Init_();
		}

		public MbTmpRepository(CESTypeConnState cstype)
			:this()
		{
			this.Connect(cstype,"","");
		}

        /// <summary>
        /// Only a stored 1 reads back as true for OnlyShowCompletedFlds.
        /// </summary>
        private MbTmp fillBO_(int i = 0)
        {
            MbTmp oMbTemplate = new MbTmp();
            oMbTemplate.RtId = this.MainTable.GetFldValue<string>("RtId", i);
            oMbTemplate.Title = this.MainTable.GetFldValue<string>("Title", i);
            oMbTemplate.IndexSpec = this.MainTable.GetFldValue<string>("IndexSpec", i);
            oMbTemplate.IndexDesc = this.MainTable.GetFldValue<string>("IndexDesc", i);
            oMbTemplate.OnlyShowCompletedFlds = this.MainTable.GetFldValue<int>("OnlyShowCompletedFlds", i) == 1;

            return oMbTemplate;
        }

        private void fillFromBO(MbTmp oMbTemplate)
        {
            this.MainTable.SetFldValue("RtId", oMbTemplate.RtId);
            this.MainTable.SetFldValue("Title", oMbTemplate.Title);
            this.MainTable.SetFldValue("IndexSpec", oMbTemplate.IndexSpec);
            this.MainTable.SetFldValue("IndexDesc", oMbTemplate.IndexDesc);
            this.MainTable.SetFldValue("OnlyShowCompletedFlds", oMbTemplate.OnlyShowCompletedFlds ? 1 : 0);
        }

        /// <summary>
        /// 注释：删除模板
        /// </summary>
        public Boolean Delete(string rtId)
        {
            bool v_isTransLet = false;//标记此方法是否独立的进行了事务处理

            try
            {
                this.BeginTrans(ref v_isTransLet);

                this.ClearValuesAndFilter();
                // Deletes through the main table's own Delete, since Init_ declares no sub-table.
                MainTable.SetFilter("rtId", rtId);

                if (!MainTable.Delete(true))
                {
                    return false;
                }

                return this.CommitTrans(ref v_isTransLet);
            }

            catch (Exception ex)
            {
                this.SetErr("Error in MbTmpRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(v_isTransLet);
            }
        }

        public bool Add(MbTmp x)
        {
            bool v_isTransLet = false;//标记此方法是否独立的进行了事务处理

            try
            {
                this.BeginTrans(ref v_isTransLet);
                this.ClearValuesAndFilter();

                fillFromBO(x);

                // Inserts through the main table directly, then copies its ErrInfo with SetErr so
                // callers can read the failure from this repository.
                if (!MainTable.Add2DB(-1, "", true, -1, false, true))
                {
                    this.SetErr(MainTable.ErrInfo);
                    return false;
                }

                return this.CommitTrans(ref v_isTransLet);
            }

            catch (Exception ex)
            {
                this.SetErr("Error in MbTmpRepository.Add: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(v_isTransLet);
            }
        }

        /// <summary>
        /// A null node imports nothing and returns true. The template row is added before its
        /// tables, so if that Add fails no tables are imported. Only an OnlyShowCompleteFlds value
        /// of 1 sets the flag; a missing or non-numeric value makes int.Parse throw, and this
        /// method does not catch it.
        /// </summary>
        public bool FromXml(XmlElement node, string rtId, ESRtTables rtts)
        {
            if (node == null)
            {
                return true;
            }
            MbTmp x = new MbTmp();
            x.RtId = rtId;
            x.Title = node.GetAttribute("Title");
            x.IndexDesc = node.GetAttribute("IndexDesc");
            x.IndexSpec = getIndexSpec(x.IndexDesc, rtts);
            x.OnlyShowCompletedFlds = int.Parse(node.GetAttribute("OnlyShowCompleteFlds")) == 1;

            if (!this.Add(x))
            {
                return false;
            }

            // SelectSingleNode gives null when there is no MbTables child, and
            // MbTableRepository.FromXml then returns true, so a template without tables still
            // succeeds.
            XmlElement mbTablesNode = (XmlElement)node.SelectSingleNode("MbTables");
            MbTableRepository mTableRep = new MbTableRepository(this.st);
            return mTableRep.FromXml(mbTablesNode, rtId, rtts);
        }

        /// <summary>
        /// Each piece names Table.Field and may point at any table, unlike the single-table version
        /// in MbTableRepository. After the wrapping characters are dropped, the text is split on
        /// '.', so every piece needs a dot. Example: "[Orders.Qty]", with table Orders id 3 and
        /// field Qty id 12, gives "&lt;T3.F12&gt;". Pieces that match nothing are dropped.
        /// </summary>
        private string getIndexSpec(string indexDesc, ESRtTables rtts)
        {
            if (string.IsNullOrEmpty(indexDesc))
            {
                return "";
            }

            string ret = "";

            string[] l1s = indexDesc.Split(new char[] { ','});
            foreach (string l1 in l1s)
            {
                string mbField = l1.Substring(1, l1.Length - 2);

                string[] l3s = mbField.Split(new char[] { '.' });
                // Every table whose Name matches is searched, not only the first, and in each one
                // the first matching field wins.
                foreach (ESRtTable rtt in rtts)
                {
                    if (rtt.Name != l3s[0])
                    {
                        continue;
                    }
                    foreach (ESRtField rtf in rtt.Fields)
                    {
                        if (rtf.Name == l3s[1])
                        {
                            ret = ret + "," + "<T" + rtt.Id + ".F" + rtf.Id + ">";
                            break;
                        }
                    }
                }
            }
            // Removes the leading comma added with the first matched piece.
            if (ret != "")
            {
                ret = ret.Substring(1);
            }
            return ret;
        }
    }
