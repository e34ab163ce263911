/*
 * Holds a set of runtime tables keyed by table name and id, and answers questions that span all of
 * them. It looks up fields by id or by table and field name, falling back to attachment fields
 * when no regular field matches, and it finds fields whose ranges overlap across tables. It also
 * scans fields for picture, link, special and fill-prompt properties. Filter XML is rewritten with
 * resolved table and field names, or extended with extra equality conditions, and the tables and
 * fields are written out as compact XML. Add stores each table under its current name, so
 * ReindexByName must run after tables are renamed to bring those keys back in line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

public class ESRtTables : BOList<ESRtTable>
{
    internal bool bWfProc = false;
    public bool bPrint = false;
    public bool bExport = false;
    public bool bExportList = false;
    public bool bInitData = false;
    public bool bInitPic = false;
    public bool AllowSysCol = false;
    public bool bCanCreate = false;
    public bool bBatchUpd = false;

    /// <summary>
    /// Compares every pair of distinct tables (i &lt; j), each field against each field; with three
    /// tables the pairs are (0,1), (0,2) and (1,2). Fields in the same table are never compared.
    /// Every overlapping pair is added to msg as "Table.Field(range) -- Table.Field(range)", and
    /// the result is true if any pair overlapped.
    /// </summary>
    public bool FldsOverlap(ref string msg)
    {
        // With zero or one table there is no pair to compare, so msg is left untouched.
        if (this.Count <= 1) return false;//only 1 table

        bool overlap = false;
        ESRtTable rt1 = null;
        ESRtTable rt2 = null;
        string msgInfo = "";
        //compare fields of each 2 datatables in this table group
        for (int i = 0; i < this.Count - 1; i++)
        {
            rt1 = this[i];
            for (int j = i + 1; j < this.Count; j++)
            {
                rt2 = this[j];
                foreach (ESRtField item1 in rt1.Fields)
                {
                    foreach (ESRtField item2 in rt2.Fields)
                    {
                        if (item1.OverlapWith(item2))
                        {
                            overlap = true;
                            msgInfo = string.Format("{0}({1}) -- {2}({3})",
                                rt1.Name + "." + item1.Name, item1.DataRng,
                                rt2.Name + "." + item2.Name, item2.DataRng);
                            // Joins each pair's text into msg with a comma separator, so all
                            // overlaps are reported, not only the first.
                            Pubfunc.f_appItemToList(msgInfo, ref msg, ",", false);
                        }
                    }
                }
            }//for j
        }//for i


        return overlap;
    }
    /// <summary>
    /// Searches regular fields only, table by table, and returns the first table's match or null;
    /// attachment fields are not searched.
    /// </summary>
    public ESRtField FindFld(int rtfId)
    {
        foreach (ESRtTable tbl in this)
        {
            if (tbl.Fields.ContainsId(rtfId)) return tbl.Fields.ItemById(rtfId);
        }
        return null;
    }
    /// <summary>
    /// Tries regular fields first and attachment fields second, returning the full name of
    /// whichever matches, or an empty string when neither does.
    /// </summary>
    public string FindFldFullName(int rtfId)
    {
        ESRtField f = null;
        foreach (ESRtTable tbl in this)
        {
            if (tbl.Fields.ContainsId(rtfId))
            {
                f = tbl.Fields.ItemById(rtfId);
                break;
            }
        }

        if (f != null) return f.FullName;
        else
        {
            ESAttchField attch = FindAttchFld(rtfId);
            if (attch != null) return attch.FullName;
            else return "";
        }
    }

    /// <summary>
    /// Returns the first attachment field with this id, following the tables in collection order.
    /// </summary>
    public ESAttchField FindAttchFld(int id)
    {
        ESAttchField tmp = null;
        foreach (ESRtTable tbl in this)
        {
            tmp = tbl.AttchFields.Find(delegate(ESAttchField item) { return item.Id == id; } );

            if (tmp != null) return tmp;
        }

        return null;
    }

    /// <summary>
    /// Checks regular fields only, so an id that belongs only to an attachment field gives false.
    /// </summary>
    public bool ExitsFld(int rtfId)
    {
        foreach (ESRtTable tbl in this)
        {
            if (tbl.Fields.ContainsId(rtfId)) return true;
        }
        return false; 
        
    }
    /// <summary>
    /// Names are compared exactly, case included. When a table with the right name lacks the field,
    /// the search moves on to later tables with the same name; null is returned if nothing matches.
    /// </summary>
    public ESRtField FindFld(string dtName, string fldName)
    {
        ESRtField f = null;
        foreach (ESRtTable tbl in this)
        {
            if (tbl.Name != dtName) continue;

            foreach (ESRtField fld in tbl.Fields)
            {
                if (fld.Name != fldName) continue;

                f = fld;
                break;
            }

            if (f != null) break;
        }
        return f;
    }

    /// <summary>
    /// Sets the runtime table and field ids. If nothing matches, rttId and rtfId keep the caller's
    /// values.
    /// </summary>
    public void FindRtfsByFullName(string dtName, string fldName, ref int rttId, ref int rtfId)
    {
        ESRtField fld = this.FindFld(dtName, fldName); 
        if (fld != null)
        {
            rttId = fld.RttId;
            rtfId = fld.Id;
        }
        else
        {
            ESAttchField attch = null; 
            // Attachment fields match on FullName equal to "dtName.fldName". The loop does not
            // stop on a hit, so a match in a later table overwrites an earlier one.
            foreach (ESRtTable rt in this)
            {
                attch = rt.AttchFields.Find(delegate(ESAttchField item) { return item.FullName == dtName + "." + fldName; } );
                if (attch != null)
                { 
                    rttId = attch.RttId;
                    rtfId = attch.Id;
                }
            }
        }

        return; 
    }
    /// <summary>
    /// Same search as FindRtfsByFullName, but it reports the underlying data table id and base
    /// field id instead of the runtime ids; the outputs stay unchanged when nothing matches.
    /// </summary>
    public void FindFldByFullName(string dtName, string fldName, ref int dtId, ref int fldId)
    {
        ESRtField fld = this.FindFld(dtName, fldName);
        if (fld != null)
        {
            dtId = fld.DtId;
            fldId = fld.BaseFldId; ;
        }
        else
        {
            ESAttchField attch = null;
            // As above, the last table holding a matching attachment field decides the output.
            foreach (ESRtTable rt in this)
            {
                attch = rt.AttchFields.Find(delegate(ESAttchField item) { return item.FullName == dtName + "." + fldName; });
                if (attch != null)
                {
                    dtId = attch.DtId;
                    fldId = attch.FldId;
                }
            }
        }

        return;
    }

    //add a table object to Items and Names colections
    public void Add(ESRtTable item)
    {
        // The table's name is the string key, so a later rename leaves the key stale until ReindexByName
        // rebuilds the collection.
        this.Add(item.Name, item, item.Id); // Add a string key and object to collection
    }

    /// <summary>
    /// Looks the key up as a table name first. Failing that, a key of the form "T" plus digits is
    /// read as an id, so "T12" returns ItemById(12), while "Tabc" or a key not starting with "T"
    /// returns null.
    /// </summary>
    public new ESRtTable Item(string key)
    {
        if (this.ContainsKey(key))
            return base.Item(key); //按名称取点阵表
        else
        {
            //按Id去取
            if (key.Substring(0, 1) != "T") return null;

            int id = 0;
            // A key whose digits do not parse as an int cannot be an id key, so null is returned.
            if (!int.TryParse(key.Substring(1), out id))
                return null;

            return this.ItemById(id);
        }
    }

    /// <summary>
    /// Rebuilds the name keys after renames. Each table is copied to a temporary list, checked for
    /// a change between Name and Name_0, and refreshed. If any table was renamed, the collection is
    /// cleared and every table is re-added under its current name, in the original order.
    /// </summary>
    internal void ReindexByName()
    {
        int iNum = 0;
        // The copy is needed because Clear would otherwise drop the tables that must be re-added.
        List<ESRtTable> aTmp = new List<ESRtTable>();
        foreach (ESRtTable rt in this)
        {
            aTmp.Add(rt);
            // Each table's Name is compared before RefreshByDB_ runs on it, and RefreshByDB_ runs
            // for every table, renamed or not.
            if (rt.Name != rt.Name_0)
                iNum++;

            rt.RefreshByDB_();
        }
        if (iNum > 0)
        {
            this.Clear();

            foreach (ESRtTable rtTmp in aTmp)
                this.Add(rtTmp.Name, rtTmp, rtTmp.Id);
        }
    }
	/// <summary>
    /// 检查数据表是否含有特殊字段
    /// </summary>
    public void HasSpecialFld(
        ref bool hasPicFld, ref bool hasLinkFld, ref bool hasLinkTo, ref string fldsHasLinkTo, 
        ref bool hasSpecialFld, ref string specialFlds, ref bool hasFillPromptFld)
    {
        // Only the two string outputs are reset here. The boolean outputs are only ever set to
        // true, so callers must pass them in as false to get a result for this collection alone.
        fldsHasLinkTo = "";
        specialFlds = "";
        foreach (ESRtTable tbl in this)
        {
            foreach (ESRtField fld in tbl.Fields)
            {
                // The picture and link flags are set by the first field of that base type and then
                // stay true.
                if (!hasPicFld && fld.BaseType == CESEnum_BaseType.esBaseTypePic) hasPicFld = true;
                if (!hasLinkFld && fld.BaseType == CESEnum_BaseType.esBaseTypeLink) hasLinkFld = true;

                if (fld.FldSpecial)
                {
                    hasSpecialFld = true;
                    // Collects the ids of special fields as a comma-separated list, e.g. "4,9".
                    int v = fld.Id; Pubfunc.f_appItemToList(v.ToString(), ref specialFlds, ",", false);
                }
                // Any link type other than enolink marks the field as linking elsewhere, and its
                // id is added to fldsHasLinkTo.
                if (fld.LinkType != Enum_LinkType.enolink)
                {
                    hasLinkTo = true;
                    Pubfunc.f_appItemToList(fld.Id.ToString(), ref fldsHasLinkTo, ",", false);
                }
                if (!string.IsNullOrEmpty(fld.FillPrompt)) hasFillPromptFld = true;
            }//foreach fld
        }//foreach dt
    }
    /// <summary>
    /// True as soon as any table reports a standard auto-id field.
    /// </summary>
    public bool HasStdAutoIdFld()
    {
        foreach (ESRtTable rt in this)
        {
            if (rt.HasStdAutoIdFld()) return true;
        }

        return false;
    }
    public bool HasLabelColor()
    {
        foreach (ESRtTable rt in this)
        {
            // A LabelColor other than -1 in any table is enough to return true.
            if (rt.LabelColor != -1) return true;
        }

        return false;
    }
    /// <summary>
    /// 返回fld列表中属性为图片的fldId列表
    /// </summary>
    /// <param name="rtfIds">字段IId列表,逗号分隔</param>
    public string PicFlds(string rtfIds)
    {
        // With an empty or null id list no lookup is done and an empty string is returned.
        if (string.IsNullOrEmpty(rtfIds))
            return "";

        string picFlds = "";
        string aPic = "";
        foreach (ESRtTable rt in this)
        {
            aPic = rt.PicFlds(rtfIds);
            // Each table contributes its own picture-field ids, and f_mergeSet combines them into
            // one comma-separated result.
            Pubfunc.f_mergeSet(aPic, ref picFlds, ',');
        }
        return picFlds;
    }

    /// <summary>
    /// Rebuilds a filter XML under a new "filter" root that keeps the original "op". Children with
    /// a positive "type" are copied unchanged. Other children are kept only if their rttId names a
    /// table here and their rtfId names a field; the kept copies gain rtTName, refName, rtfName and
    /// dataType attributes. Conditions that fail either lookup are dropped, and an empty string is
    /// returned when nothing is kept. Any error is rethrown as a plain Exception with a prefixed
    /// message.
    /// </summary>
    public string ReplaceFilterFlds(string dataFilter, bool isDisplay = false)
    {
        if (string.IsNullOrEmpty(dataFilter)) return "";

        try
        {
            XmlDocument oXml = new XmlDocument();
            oXml.LoadXml(dataFilter);
            XmlElement eRoot = oXml.DocumentElement;
            XmlElement cloneRoot = oXml.CreateElement("filter");

            if (eRoot.HasAttribute("op"))
                cloneRoot.SetAttribute("op", eRoot.GetAttribute("op"));

            string dtName = "", fldName = "";
            XmlElement attrNode = null;
            int rttId = 0, rtfId = 0;
            ESRtTable rt = null;
            ESRtField fld = null;
            foreach (XmlElement node in eRoot.ChildNodes)
            {
                if (Pubfunc.getNodeAttr(node, "type", 0) > 0)
                {
                    // The node is cloned rather than moved, so the loop over eRoot's children is
                    // not disturbed. cloneRoot is never attached to the document, but its OuterXml
                    // is still valid.
                    attrNode = (XmlElement)node.Clone();
                    cloneRoot.AppendChild(attrNode);
                    continue;
                }
                rttId = Pubfunc.getNodeAttr(node, "rttId", 0);
                if (!this.ContainsId(rttId))
                    continue;

                rt = this.ItemById(rttId);

                rtfId = Pubfunc.getNodeAttr(node, "rtfId", 0);
                fld = this.FindFld(rtfId);
                if (fld == null) continue;

                // The table is taken from the field itself, because FindFld searches every table
                // and the field may belong to a table other than the node's rttId.
                rt = this.ItemById(fld.RttId);

                // Display mode prefers each alias and falls back to the name; otherwise the real
                // names are written.
                if (isDisplay)
                {
                    dtName = string.IsNullOrEmpty(rt.Alias) ? rt.Name : rt.Alias;
                    fldName = string.IsNullOrEmpty(fld.Alias) ? fld.Name : fld.Alias;
                }
                else
                {
                    dtName = rt.RealName;
                    fldName = fld.RealName;
                }
                attrNode = (XmlElement)node.Clone();
                attrNode.SetAttribute("rtTName", dtName);
                attrNode.SetAttribute("refName", rt.RefName);
                attrNode.SetAttribute("rtfName", fldName);
                attrNode.SetAttribute("dataType", ((int)fld.BaseType).ToString());
                cloneRoot.AppendChild(attrNode);
            }

            if (cloneRoot.HasChildNodes)
                return cloneRoot.OuterXml;
            else
                return "";
        }
        catch (Exception ex)
        {
            throw new Exception("Error in ESRtTables.ReplaceFilterFlds: "+ex.Message);
        }
    }

    /// <summary>
    /// Adds one equality condition (op1 "=", v1 = value) for each field id in conds. Ids with no
    /// regular field are skipped. If nothing is added, the original dataFilter is returned as
    /// given, even when it is null or empty.
    /// </summary>
    public string AppendFilterConds(string dataFilter, 
        Dictionary<int,string> conds)
    {
        if (conds == null) return dataFilter;

        string normFilter = dataFilter;
        if (string.IsNullOrEmpty(normFilter))
        {
            // An empty filter is replaced by an empty "and" root so that the new conditions have
            // somewhere to go.
            normFilter = @"<filter op=""and""></filter>";
        }

        XmlDocument oXml = new XmlDocument();
        oXml.LoadXml(normFilter);
        List<XmlElement> attrs = new List<XmlElement>();
        ESRtField fld;
        XmlElement node;
        foreach (int fldId in conds.Keys)
        {
            fld = this.FindFld(fldId);
            if (fld != null)
            {
                node = oXml.CreateElement("cond");
                node.SetAttribute("rtTName", fld.DtName);
                node.SetAttribute("rtfName", fld.Name);
                node.SetAttribute("rttId", fld.RttId.ToString());
                node.SetAttribute("rtfId", fld.Id.ToString());
                node.SetAttribute("type", "0");
                node.SetAttribute("op", "1");
                node.SetAttribute("op1", "=");
                node.SetAttribute("v1", conds[fldId]);
                node.SetAttribute("v2", "");
                node.SetAttribute("dataType", ((int)fld.BaseType).ToString());
                node.SetAttribute("itemData", "");
                attrs.Add(node);
            }
        }

        if (attrs.Count == 0) return dataFilter;

        XmlElement eRoot = oXml.DocumentElement;
        if (eRoot.HasAttribute("op"))
        {
            // Under an "and" root the new conditions can be placed in front directly. Because
            // PrependChild puts each one first, conds enumerated as 1 then 2 end up ordered 2, 1
            // ahead of the original conditions.
            if (eRoot.GetAttribute("op") == "and")
            {
                foreach (XmlElement attr in attrs)
                {
                    eRoot.PrependChild(attr);
                }

                return oXml.OuterXml;
            }

            // Any other op, e.g. "or", is moved from the root onto each existing condition:
            // brackets are cleared and logic is set to "or". This lets the group be bracketed and
            // joined to the new "and" conditions below.
            eRoot.RemoveAttribute("op");
            foreach (XmlElement attr in eRoot.ChildNodes)
            {
                attr.SetAttribute("leftBracket", "");
                attr.SetAttribute("rightBracket", "");
                attr.SetAttribute("logic", "or");
            }
        }

        // Wraps the original conditions in one pair of parentheses by adding "(" in front of the
        // first leftBracket and ")" after the last rightBracket. This runs before the new
        // conditions are prepended, so they stay outside the brackets. A root with no "op" at all
        // skips the conversion above and is only bracketed.
        if (eRoot.HasChildNodes)
        { 
            //以原条件前后添加括弧
            node = (XmlElement)eRoot.FirstChild;
            node.SetAttribute("leftBracket", "(" + node.GetAttribute("leftBracket"));
            node = (XmlElement)eRoot.LastChild;
            node.SetAttribute("rightBracket", node.GetAttribute("rightBracket") + ")");
        }
        
        // New conditions get empty brackets and logic "and", and are then prepended, in reverse
        // enumeration order as above.
        foreach (XmlElement attr in attrs)
        {
            attr.SetAttribute("leftBracket", "");
            attr.SetAttribute("rightBracket", "");
            attr.SetAttribute("logic", "and");
            eRoot.PrependChild(attr);
        }

        return oXml.OuterXml;
    }

    /// <summary>
    /// A field counts as required when it is NotNull and not an identity column. That is cleared
    /// when its id is in the auto-id-before-save list. Unless fldsHasAuth is "*", it is also
    /// cleared when the id is missing from fldsHasAuth; for example, with "3,5" a NotNull field 4
    /// is written as nn="0".
    /// </summary>
    private bool IsFldNotNull(ESRtField fld, string fldsHasAuth, string fldIdsHasAutoIdBeforeSave)
    {
        bool nn = fld.NotNull && !fld.IsIdentity;
        //1.自动编号的无非空属性
        if (nn && Pubfunc.f_itemExists(fld.Id.ToString(), fldIdsHasAutoIdBeforeSave, ","))
        {
            nn = false;
        }
        
        //2.不考虑审计字段
        if (nn && fldsHasAuth != "*")
        {
            if (!Pubfunc.f_itemExists(fld.Id.ToString(), fldsHasAuth, ","))
            {
                nn = false;
            }
        }
        
        return nn;
    }

    /// <summary>
    /// 生成表示RtTables XML的XML对象
    /// </summary>
    public string GenerateXML(
        bool forWeb = false, 
        string fldsHasAuth = "", 
        string fldIdsHasAutoIdBeforeSave = "",
        Dictionary<string, string> fldTriggerRules = null)
    {
        XmlDocument oXml = new XmlDocument();
        XmlElement eRoot = oXml.CreateElement("ts");
        XmlElement eTable, eField;
        ESRtTable rt;
        for (int i = 0; i < this.Count; i++)
        {
            // Tables are read by index, so the XML follows collection order.
            rt = this.Item(i);
            eTable = oXml.CreateElement("t");
            eRoot.AppendChild(eTable);
            eTable.SetAttribute("sh", rt.SheetId.ToString());
            eTable.SetAttribute("i", rt.Id.ToString());
            eTable.SetAttribute("n", rt.Name);
            eTable.SetAttribute("s", ((int)rt.Style).ToString());

            //由ESTable继承，用于表格显示时传递区域坐标等信息以避免RtTables与ESTable
            //结构过于相似导致互相之间容易映射的现象（类似控件拖动）
            //R1 --0  R2 --1
            //C1 --0   C2 --1
            eTable.SetAttribute("r1", rt.Rf.ToString());
            eTable.SetAttribute("r2", rt.Rt.ToString());
            eTable.SetAttribute("c1", rt.Cf.ToString());
            eTable.SetAttribute("c2", rt.Ct.ToString());
            if (forWeb)
            {
                eTable.SetAttribute("ev", rt.ExtDownward ? "1" : "0");
                eTable.SetAttribute("eh", rt.ExtRightward ? "1" : "0");

                //单据时存储该单据的保存状态——仅当解析点阵XML得到点阵对象用于
                //保存单据时的状态校验,若是调用FormatWeb前保存在RtTables中指传默认值
                eTable.SetAttribute("state", rt.Created ? "1" : "0");
            }
            foreach (ESRtField fld in rt.Fields)
            {
                eField = oXml.CreateElement("f");
                eTable.AppendChild(eField);
                eField.SetAttribute("sh", fld.SheetId.ToString());
                eField.SetAttribute("i", fld.Id.ToString());
                eField.SetAttribute("n", fld.Name);
                eField.SetAttribute("bt", ((int)fld.BaseType).ToString());
                eField.SetAttribute("hm", fld.HeadMark.ToString());
                eField.SetAttribute("r1", fld.Rf.ToString());
                eField.SetAttribute("r2", fld.Rt.ToString());
                eField.SetAttribute("c1", fld.Cf.ToString());
                eField.SetAttribute("c2", fld.Ct.ToString());
                // The required flag depends on the caller's permission and auto-id lists through
                // IsFldNotNull, not on NotNull alone.
                eField.SetAttribute("nn", IsFldNotNull(fld, fldsHasAuth, fldIdsHasAutoIdBeforeSave) ? "1" : "0");
                eField.SetAttribute("merge", fld.IsMerge ? "1" : "0");
                eField.SetAttribute("mergeDependFld", fld.MergeDependFld.ToString());
                eField.SetAttribute("s", ((int)fld.StdType).ToString());
                eField.SetAttribute("virtual", fld.IsVirtual ? "1" : "0");
                eField.SetAttribute("dispTotal", fld.DispTotal ? "1" : "0");
                if (forWeb)
                {
                    eField.SetAttribute("isUrl", fld.IsUrl ? "1" : "0");
                    eField.SetAttribute("isFp", fld.InputFingerPrint ? "1" : "0");
                    // Trigger rules are keyed "F" plus the field id, e.g. "F17"; a field with no
                    // entry gets no "rules" attribute.
                    if (fldTriggerRules != null && fldTriggerRules.ContainsKey("F" + fld.Id.ToString()))
                    {
                        eField.SetAttribute("rules", fldTriggerRules["F" + fld.Id.ToString()]);
                    }
                    eField.SetAttribute("nc", fld.NoClear ? "1" : "0");
                    if (fld.StdType == CESEnum_StdType.stdDropdown)
                    {
                        // For dropdowns, sn joins StdId and the special base type value, e.g.
                        // StdId 8 and value 2 give "8_2".
                        eField.SetAttribute("sn", fld.StdId.ToString() + "_" + ((int)fld.SpecialBaseType).ToString());
                        //下拉框是否值必须在下拉列表中
                        eField.SetAttribute("mia", fld.StdMia ? "1" : "0");
                    }
                    else if (fld.StdType != CESEnum_StdType.unknown)
                        eField.SetAttribute("sn", fld.StdName);

                    ////树形框或列表框属性
                    if (fld.StdType == CESEnum_StdType.stdTree || fld.StdType == CESEnum_StdType.stdList)
                    {
                        // Trees and lists also carry their standard name in "tree", and the "mia"
                        // flag says whether the value must come from the list.
                        eField.SetAttribute("tree", fld.StdName);

                        //树形框是否值必须在树形列表中
                        eField.SetAttribute("mia", fld.StdMia ? "1" : "0");
                    }

                    if (fld.SpecialBaseType == CESEnum_SpecialBaseType.signature && fld.StdType == CESEnum_StdType.unknown)
                    {
                        // Overwrites the "s" attribute written earlier with -1 for signature
                        // fields that have no standard type, so this line must stay after the
                        // general "s" line.
                        eField.SetAttribute("s", "-1");
                    }
                    if (!string.IsNullOrEmpty(fld.Prompt)) 
                        eField.SetAttribute("pp", fld.Prompt);
                    if (!string.IsNullOrEmpty(fld.FillPrompt))
                        eField.SetAttribute("fp", fld.FillPrompt);
                    eField.SetAttribute("ignoreChar", fld.IgnoreChar);

                    // Fields of the files special type are marked as accepting several values.
                    if (fld.SpecialBaseType == CESEnum_SpecialBaseType.files) eField.SetAttribute("multi", "1");
                }

            }//for j
        }//for i
        return eRoot.OuterXml;
    }

    /// <summary>
    /// Concatenates each table's standard auto-id fields in table order; the list is empty when no
    /// table has any.
    /// </summary>
    public List<ESRtField> GetStdAutoIdFlds()
    {
        List<ESRtField> autoIdStdFlds = new List<ESRtField>();
        for (int i = 0; i < this.Count; i++)
        {
            autoIdStdFlds.AddRange(this.Item(i).GetStdAutoIdFlds());
        }

        return autoIdStdFlds;
    }

    internal string crx = "";
    internal string cry = "";
    internal string crz = "";


}
