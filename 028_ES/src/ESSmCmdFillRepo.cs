/*
 * Stores short-message fill commands as a main ES_SmCmd row linked to one ES_SmFill row, and turns
 * a text message into an XML fill document or a readable summary. Init_ declares the tables, and
 * GetBO_i and SetBO_i copy row 0 between those tables and an ESSmCmd_Fill. Spec lists tables
 * separated by '|', and each segment is a comma list of a table id followed by its field ids.
 * Execute takes the command name before "#", finds the user by phone and checks the ACL view, then
 * calls parseXml2, which builds the XML. parseStr2 reads that XML back, using the name
 * dictionaries that SetFldBaseType fills. Every method shares this object's table buffers, so each
 * clears values and filters before querying.
 */
using CLDBCommon;
using System;
using System.Xml;

public class ESSmCmdFillRepo : BOSet
{
    /// <summary>
    /// Separates the command name from the message body in Execute and parseTextFiledValues;
    /// parseXml2 and IsValCorrect use a literal "#", so changing only this constant puts them out
    /// of step.
    /// </summary>
    private const string ksep = "#";

    /// <summary>
    /// 初始化，生成表结构
    /// </summary>
    protected override void Init_()
    {
        //主表
        SetMainTable("ES_SmCmd", "", "", "", "", "ESSystem");
        AddFldInMain("CmdId", ESDataTypes.dtInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInMain("AppId", ESDataTypes.dtInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("CmdName", ESDataTypes.dtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 100);
        AddFldInMain("CmdType", ESDataTypes.dtInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        AddFldInMain("CmdDesc", ESDataTypes.dtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 200);
        // CmdName is the alternate key, which MainTable.CheckUnique tests in CheckUnique.
        MainTable.AddAk("CmdName");





        // ES_SmFill is read through ES_v_SmCmdFill, so GetBO_i can take the command's AppId,
        // CmdName, CmdType, CmdDesc and Db from this one table; SetBO_i writes none of those extra
        // columns here.
        AddSubTable("ES_SmFill", "ES_v_SmCmdFill", "", "", false, BOSet.Enum_SaveAction.add_upd);
        AddFldInSub("ES_SmFill", "CmdId", ESDataTypes.dtInt, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
        AddFldInSub("ES_SmFill", "RtId", ESDataTypes.dtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20);
        AddFldInSub("ES_SmFill", "Spec", ESDataTypes.dtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 2000);
        AddFldInSub("ES_SmFill", "SepaT", ESDataTypes.dtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 10);
        AddFldInSub("ES_SmFill", "SepaR", ESDataTypes.dtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 10);
        AddFldInSub("ES_SmFill", "SepaF", ESDataTypes.dtString, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 10);
        AddFldInSub("ES_SmFill", "UpdTime", ESDataTypes.dtTime, this.GetDisplayName(Enum_DispName.ES_HomeInfo_Id));
        //填充用字段
        AddFldInSub("ES_SmFill", "AppId", ESDataTypes.dtInt, "", "", 0, false, CESEnum_SysId.none, true, "", true);
        AddFldInSub("ES_SmFill", "CmdName", ESDataTypes.dtString, "", "", 0, false, CESEnum_SysId.none, true, "", true);
        AddFldInSub("ES_SmFill", "CmdType", ESDataTypes.dtInt, "", "", 0, false, CESEnum_SysId.none, true, "", true);
        AddFldInSub("ES_SmFill", "CmdDesc", ESDataTypes.dtString, "", "", 0, false, CESEnum_SysId.none, true, "", true);
        AddFldInSub("ES_SmFill", "Db", ESDataTypes.dtString, "", "", 0, false, CESEnum_SysId.none, true, "", true);

        // The fill row is tied to its command by CmdId with cascade, which is what lets Delete
        // remove both rows through the main table.
        AddFk("ES_SmFill", "CmdId", "CmdId", BOSet.Enum_DelAction.cascade);



        // Lookup only (save action none); SetFldBaseType reads table names, field names and base
        // types from it by field id.
        AddSubTable("ES_v_Rtfs", "", "", "", false, BOSet.Enum_SaveAction.none);
        AddFldInSub("ES_v_Rtfs", "RttId", ESDataTypes.dtInt);
        AddFldInSub("ES_v_Rtfs", "DtName", ESDataTypes.dtString);
        AddFldInSub("ES_v_Rtfs", "RtfId", ESDataTypes.dtInt);
        AddFldInSub("ES_v_Rtfs", "FldName", ESDataTypes.dtString);
        AddFldInSub("ES_v_Rtfs", "BaseType", ESDataTypes.dtInt);



        // Lookup only; Execute accepts a sender only when this view has a row for the command's
        // RtId and the user with C = 1.
        AddSubTable("ES_v_TmpAclUser", "", "", "", false, BOSet.Enum_SaveAction.none);
        AddFldInSub("ES_v_TmpAclUser", "RtId", ESDataTypes.dtString);
        AddFldInSub("ES_v_TmpAclUser", "UserId", ESDataTypes.dtInt);
        AddFldInSub("ES_v_TmpAclUser", "C", ESDataTypes.dtInt);

        AddFk("ES_SmFill", "ES_v_TmpAclUser", "RtId", "RtId");



    }



    /// <summary>
    /// Reads row 0 of ES_SmFill only, so the caller must have loaded exactly the wanted row first,
    /// as GetOne does. ExistsInDB = true makes a later Save take the Update path.
    /// </summary>
    private ESSmCmd_Fill GetBO_i()
    {
        ESSmCmd_Fill x = new ESSmCmd_Fill();
        x.ExistsInDB = true;

        BOTable t = null;
        int row = 0;

        t = SubTable("ES_SmFill");

        x.CmdId = t.GetFldValue<int>("CmdId", row);
        // IdOld and CmdName_0 keep the loaded key values, which SetBO_i passes beside the current
        // ones.
        x.IdOld = x.CmdId;

        x.AppId = t.GetFldValue<int>("AppId", row);

        x.CmdName = t.GetFldValue<string>("CmdName", row);
        x.CmdName_0 = x.CmdName;

        x.CmdType = t.GetFldValue<int>("CmdType", row);

        x.CmdDesc = t.GetFldValue<string>("CmdDesc", row);

        x.RtId = t.GetFldValue<string>("RtId", row);
        x.Spec = t.GetFldValue<string>("Spec", row);
        x.SepaSigT = t.GetFldValue<string>("SepaT", row);
        x.SepaSigR = t.GetFldValue<string>("SepaR", row);
        x.SepaSigF = t.GetFldValue<string>("SepaF", row);

        x.Db = t.GetFldValue<string>("Db", row);



        return x;
    }



    /// <summary>
    /// Clears all buffered values, then writes x into row 0 of the main and fill tables; Db and
    /// UpdTime are not written.
    /// </summary>
    private void SetBO_i(ESSmCmd_Fill x)
    {
        ClearValues();

        int row = 0;

        MainTable.SetFldValue("CmdId", x.CmdId, x.IdOld, row);
        MainTable.SetFldValue("AppId", x.AppId, row);
        MainTable.SetFldValue("CmdName", x.CmdName, x.CmdName_0, row);
        MainTable.SetFldValue("CmdType", x.CmdType, row);
        MainTable.SetFldValue("CmdDesc", x.CmdDesc, row);

        BOTable t = SubTable("ES_SmFill");
        // The fill row gets the same CmdId and old CmdId as the main row, so both rows stay
        // linked.
        t.SetFldValue("CmdId", x.CmdId, x.IdOld, row);

        t.SetFldValue("RtId", x.RtId, row);
        t.SetFldValue("Spec", x.Spec, row);
        t.SetFldValue("SepaT", x.SepaSigT, row);
        t.SetFldValue("SepaR", x.SepaSigR, row);
        t.SetFldValue("SepaF", x.SepaSigF, row);

    }


    public ESSmCmdFillRepo()
    {
        Init_();
    }

    /// <summary>
    /// Loads the unfiltered list and reports in cmdNum how many command rows the main table holds;
    /// it returns false on a failed load or on an exception, and the exception is recorded with
    /// SetErr.
    /// </summary>
    public bool CheckExistCmd(ref int cmdNum)
    {
        try
        {
            ClearValuesAndFilter();
            if (!this.GetList())
            {
                return false;
            }
            else
            {
                cmdNum = MainTable.RecordNum;

                return true;
            }
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }




    /// <summary>
    /// 获取指定id的一条记录
    /// </summary>
    public ESSmCmd_Fill GetOne(CESEnum_KeyName keyName, object keyValue, bool withBaseType = false)
    {
        // Queries the fill view rather than the main table. esByAlias filters on RtId, and a key
        // name not listed below adds no filter.
        BOTable t = SubTable("ES_SmFill");
        t.ClearValuesAndFilter();
        switch (keyName)
        {
            case CESEnum_KeyName.esById:
                // For esById, keyValue must be a boxed int, or the cast throws.
                t.SetFilter("CmdId", (int)keyValue);
                break;
            case CESEnum_KeyName.esbyname:
                t.SetFilter("CmdName", keyValue.ToString());
                break;
            case CESEnum_KeyName.esByAlias:
                t.SetFilter("RtId", keyValue.ToString());
                break;
        }

        if (!t.GetOne())
        {
            SetErr(t.ErrInfo);

            return null;
        }

        // A successful query that finds no row is reported separately, as error 28100.
        if (t.RecordNum == 0)
        {
            SetErr(28100);
            return null;
        }

        ESSmCmd_Fill x = GetBO_i();

        // The dictionaries filled here are needed by parseTextFiledValues for the "bt" attribute
        // and by parseStrItems2 for names.
        if (withBaseType)
        {
            SetFldBaseType(ref x);
        }

        return x;

    }

    /// <summary>
    /// Collects every field id from Spec, skipping the first item of each segment because it is the
    /// table id. For example, "5,11,12|6,21" passes 11, 12 and 21 to f_appItemToList with ",". It
    /// then loads the ES_v_Rtfs rows whose RtfId is in that list and fills the three dictionaries
    /// keyed by id strings. A table gets a name entry only if at least one of its listed fields is
    /// found.
    /// </summary>
    private void SetFldBaseType(ref ESSmCmd_Fill x)
    {
        string[] rts = x.Spec.Split('|');
        string[] fields = null;
        int i = 0;
        string fldIds = "";


            for (int m = 0; m < rts.Length; m++)
            {
                if (string.IsNullOrEmpty(rts[m]))
                {
                    continue;
                }
                fields = rts[m].Split(',');

                for (int j = 1; j < fields.Length; j++)
                {
                    // int.Parse throws on a non-numeric item, and nothing here catches it.
                    i = int.Parse(fields[j]);

                    Pubfunc.f_appItemToList(i.ToString(), ref fldIds, ",", false);
                }

            }

            BOTable t = SubTable("ES_v_Rtfs");
            t.ClearValuesAndFilter();

            t.SetFilterIn("RtfId", fldIds);

            // A failed lookup returns silently with no error set and leaves the dictionaries
            // unfilled.
            if (!t.GetList())
            {
                return;
            }


            int rttId = 0, rtfId = 0, fldBaseType = 0;
            string dtName = "", fldName = "";
            for (int j = 0; j < t.RecordNum; j++)
            {
                rttId = t.GetFldValue<int>("RttId", j);
                dtName = t.GetFldValue<string>("DtName", j);

                rtfId = t.GetFldValue<int>("RtfId", j);
                fldBaseType = t.GetFldValue<int>("BaseType", j);
                fldName = t.GetFldValue<string>("FldName", j);


                // Many field rows share one table id, so the first name seen for each id is kept
                // and later ones are skipped.
                if (!x.dicRtName.ContainsKey(rttId.ToString()))
                {
                    x.dicRtName.Add(rttId.ToString(), dtName);
                }


                if (!x.dicRtfName.ContainsKey(rtfId.ToString()))
                {
                    x.dicRtfName.Add(rtfId.ToString(), fldName);
                }
                if (!x.dicRtfBaseType.ContainsKey(rtfId.ToString()))
                {
                    x.dicRtfBaseType.Add(rtfId.ToString(), fldBaseType.ToString());
                }
            }

    }


    /// <summary>
    /// Validates Spec first. A new record gets its CmdId from the system id sequence and its AppId
    /// from the login, and then it is added; an existing record is updated. RefreshByDB_ runs only
    /// after a successful write.
    /// </summary>
    public bool Save(ref ESSmCmd_Fill x)
    {
        if (!SpecVali(x))
        {
            return false;
        }

        if (!x.ExistsInDB)
        {
            x.CmdId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdSmCmdId);
            x.AppId = m_oConnState.loginInfo.appId;
        }

        x.RefreshDesigner_(this.m_oConnState);

        SetBO_i(x);


        bool ok = false;

        if (!x.ExistsInDB)
        {
            ok = Add();
        }
        else
        {
            ok = Update();
        }


        if (ok)
        {
            x.RefreshByDB_();
        }

        return ok;

    }

    /// <summary>
    /// Rejects a Spec whose first '|' is at the start or at the end, and requires all three
    /// separators. For example, "5,11|" has fp 4 = Length - 1 and fails. These early exits set no
    /// error.
    /// </summary>
    private bool SpecVali(ESSmCmd_Fill x)
    {
        int fp = x.Spec.IndexOf('|');

        if (fp == 0)
        {
            return false;
        }

        if (fp > 0 && fp == x.Spec.Length - 1)
        {
            return false;
        }

        if (string.IsNullOrEmpty(x.SepaSigT) || string.IsNullOrEmpty(x.SepaSigR) || string.IsNullOrEmpty(x.SepaSigF))
        {
            return false;
        }




        //验证内容是否符合规范
        ESRtTableRepo crepo = new ESRtTableRepo();
        crepo.Connect(this.m_oDba);

        CESType_FilterRtTable filter = new CESType_FilterRtTable();
        filter.RtId = x.RtId;
        filter.CreatedOnly = true;

         
        // Only tables created for this RtId count when checking the ids below.
        ESRtTables rts = crepo.GetAll(filter);

        // Empty segments that the first-'|' checks miss, such as in "5,11||6,21" or an empty Spec,
        // are caught here as error 28101.
        string[] rs =x.Spec.Split('|');
        string[] fs = null;
        int fld = 0;
        ESRtField rtf=null;

        for (int i = 0; i < rs.Length; i++)
        {
            if (string.IsNullOrEmpty(rs[i]))
            {
                SetErr(28101);
                return false;
            }

            fs = rs[i].Split(',');

            for (int j = 0; j < fs.Length; j++)
            {
                // int.Parse throws on a non-numeric item; neither SpecVali nor Save catches it.
                fld = int.Parse(fs[j]);

                if (j == 0)
                {
                    if (!rts.ContainsId(fld))//第一个必须是表的Id
                    {
                        SetErr(28101);
                        return false;
                    }
                }
                else
                {
                    rtf = rts.FindFld(fld);
                    if (rtf == null)
                    {
                        SetErr(28101);
                        return false;
                    }
                }
            }



        }



        return true;
    }


    /// <summary>
    /// Filters the main table by CmdId; the fill row goes through the cascade key declared in
    /// Init_.
    /// </summary>
    public bool Delete(int id)
    {
        ClearValuesAndFilter();
        MainTable.SetFilter("CmdId", id);



        if (!Delete(true, true, true))
        {
            return false;
        }

        return true;
    }


    /// <summary>
    /// Overwrites x.CmdName with newName and reloads the buffers from x, so the caller's object
    /// keeps the new name even when the check fails.
    /// </summary>
    public bool CheckUnique(ESSmCmd_Fill x, string newName)
    {
        x.CmdName = newName;
        SetBO_i(x);
        bool ok = MainTable.CheckUnique();

        if (!ok)
        {
            SetErr(MainTable.ErrInfo);
        }

        return ok;

    }


    /// <summary>
    /// Returns true and does nothing when msg or mobilePhone is empty, and returns false when msg
    /// has no "#". For "ORD#a,b", the command name is "ORD" (not trimmed here). rtId, appId and db
    /// are set before the user checks, so they are filled even when those checks fail.
    /// </summary>
    public bool Execute(string msg, string mobilePhone, ref string data, ref int userId, ref string rtId, ref string db, ref int appId)
    {
        if (string.IsNullOrEmpty(msg) || string.IsNullOrEmpty(mobilePhone))
        {
            return true;
        }

        int cp = msg.IndexOf(ksep);
        if (cp < 0)
        {
            return false;
        }
        string cmdName = msg.Substring(0, cp);


        ESSmCmd_Fill x = GetOne(CESEnum_KeyName.esbyname, cmdName, false);
        if (x == null)
        {
            return false;
        }

        rtId = x.RtId;
        appId = x.AppId;
        db = x.Db;

        //用户
        CESTypeConnState cs = m_oConnState;
        // The ES_User lookup runs against the command's own database and app, not the current
        // login's.
        cs.db = x.Db;
        cs.loginInfo.appId = x.AppId;

        BOTable t = new BOTable();
        t.Connect(cs);



        t.SetTableName("ES_User");
        t.AddField("UserId", ESDataTypes.dtInt, "");
        t.AddField("MobilePhone", ESDataTypes.dtString, "");

        // The phone is matched with the "like" operator.
        t.SetFilter("MobilePhone", mobilePhone, "like");
        if (!t.GetOne("UserId"))
        {
            SetErr(t.ErrInfo);
            return false;
        }

        // An unknown phone and a missing ACL row report the same error, 28109.
        if (t.RecordNum == 0)
        {
            SetErr(28109);
            return false;
        }

        userId = t.GetFldValue<int>("UserId", 0);



        t = this.SubTable("ES_v_TmpAclUser");
        t.ClearValuesAndFilter();
        t.SetFilter("RtId", x.RtId);
        t.SetFilter("UserId", userId);
        t.SetFilter("C", 1);

        if (!t.GetOne("UserId"))
        {
            SetErr(t.ErrInfo);
            return false;
        }

        if (t.RecordNum == 0)
        {
            SetErr(28109);
            return false;
        }


       

        // x was loaded without base types, so parseXml2 fills them before building the XML.
        return parseXml2(x, msg, ref data);
    }
   


    /// <summary>
    /// Trims the name before "#". If it differs from x.CmdName, the command is reloaded with base
    /// types; otherwise the dictionaries are filled only when still empty.
    /// </summary>
    public bool parseXml2(ESSmCmd_Fill x, string msg, ref string returnStr)
    {
        int cp = msg.IndexOf("#");
        if (cp < 0)
        {
            return false;
        }
        string tmp =msg.Substring(0, cp).Trim();

        if (tmp != x.CmdName)
        {
            x = GetOne(CESEnum_KeyName.esbyname, tmp, true);

            if (x == null)
            {
                return false;
            }
        }
        else if (x.dicRtName.Count == 0)
        {
            SetFldBaseType(ref x);
        }

        return parseTextFiledValues(x, msg, ref returnStr);

    }
  


    /// <summary>
    /// Builds &lt;d tmp rtid&gt;&lt;t i&gt;&lt;r n&gt;&lt;f i v
    /// bt/&gt;&lt;/r&gt;&lt;/t&gt;&lt;/d&gt;. For example, with Spec "5,11,12", SepaT ";", SepaR
    /// "/" and SepaF ",", "ORD#a,b/c,d" gives one t with i="5", and two r elements whose f elements
    /// 11 and 12 hold a,b and c,d. Splits ignore case and treat the separators as literal text.
    /// </summary>
    private bool parseTextFiledValues(ESSmCmd_Fill fs, string xmlStr, ref string returnStr)
    {
        bool ok = true;
        try
        {
            // A format failure sets 28103 but still builds the XML, so returnStr is filled and the
            // method returns false.
            if (!IsValCorrect(fs, xmlStr))
            {
                SetErr(28103);
                ok = false;
            }

            XmlDocument xDoc = new XmlDocument();



            XmlElement xTmpGroup = xDoc.CreateElement("d");

            xTmpGroup.SetAttribute("tmp", fs.CmdName);
            xTmpGroup.SetAttribute("rtid", fs.RtId);

            int p = xmlStr.IndexOf(ksep);

            string xmlMain = xmlStr.Substring(p + 1).Trim();



            // Separators are matched as literal text, ignoring case.
            string[] rows = System.Text.RegularExpressions.Regex.Split(xmlMain,
                System.Text.RegularExpressions.Regex.Escape(fs.SepaSigT), System.Text.RegularExpressions.RegexOptions.IgnoreCase);


            string[] tabInfo = fs.Spec.Split('|');
            string[] splitTmp = null;
            string[] fieldvalue = null;
            XmlElement xTable = null;
            XmlElement xRow = null;
            XmlElement xField = null;
            for (int i = 0; i < tabInfo.Length; i++)
            {
                splitTmp = tabInfo[i].Split(',');
                // rows[i] throws when the message has fewer table parts than Spec; the catch below
                // reports it.
                fieldvalue = System.Text.RegularExpressions.Regex.Split(rows[i],
                     System.Text.RegularExpressions.Regex.Escape(fs.SepaSigR), System.Text.RegularExpressions.RegexOptions.IgnoreCase);


                xTable = xDoc.CreateElement("t");

                xTmpGroup.AppendChild(xTable);

                xTable.SetAttribute("i", splitTmp[0]);

                for (int j = 0; j < fieldvalue.Length; j++)
                {
                    xRow = xDoc.CreateElement("r");
                    xTable.AppendChild(xRow);

                    xRow.SetAttribute("n", (j + 1).ToString());

                    string[] tmp = System.Text.RegularExpressions.Regex.Split(fieldvalue[j],
                        System.Text.RegularExpressions.Regex.Escape(fs.SepaSigF), System.Text.RegularExpressions.RegexOptions.IgnoreCase);

                    // Values are paired with field ids by position; tmp[m - 1] throws when a
                    // record has too few values, and extra values are dropped.
                    for (int m = 1; m < splitTmp.Length; m++)
                    {
                        xField = xDoc.CreateElement("f");
                        xRow.AppendChild(xField);

                        xField.SetAttribute("i", splitTmp[m]);
                        xField.SetAttribute("v", tmp[m - 1]);

                        if (fs.dicRtfBaseType.ContainsKey(splitTmp[m]))
                        {
                            xField.SetAttribute("bt", fs.dicRtfBaseType[splitTmp[m]]);
                        }
                        else
                        {
                            // A field with no loaded base type gets bt "0".
                            xField.SetAttribute("bt", "0");
                        }
                    }
                }
            }


            // Only the d element's markup is returned; it is never attached to xDoc.
            returnStr = xTmpGroup.OuterXml;

            return ok;
        }
        catch (Exception ex)
        {
            SetErr("Error in ESSmCmdFill.p_xml: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }

    }

    /// <summary>
    /// 格式校验
    /// </summary>
    /// <param name="fs"></param>
    /// <param name="xmlStr"></param>
    /// <returns></returns>
    private bool IsValCorrect(ESSmCmd_Fill fs,string xmlStr)
    {
        // Needs a non-empty name before "#" and a non-empty body after it.
        int p = xmlStr.IndexOf("#");

        if (p <= 0)
        {
            return false;
        }

        if (p == xmlStr.Length - 1)
        {
            return false;
        }


        xmlStr = xmlStr.Substring(p + 1);
        // The body must contain exactly as many table separators as Spec has '|'. For example, a
        // two-table Spec needs one SepaT.
        if (CountSep(fs.SepaSigT, xmlStr) != CountSep("|", fs.Spec))
        {
            return false;
        }

        string[] rows = System.Text.RegularExpressions.Regex.Split(xmlStr,//rows表示分隔后各个表的信息
            System.Text.RegularExpressions.Regex.Escape(fs.SepaSigT), System.Text.RegularExpressions.RegexOptions.IgnoreCase);

        string[] tableSpec = fs.Spec.Split('|');


        if (rows.Length != tableSpec.Length)
        {
            return false;
        }

        string[] rowFs = null;
        for (int i = 0; i < rows.Length; i++)
        {
            if (string.IsNullOrEmpty(rows[i]))
            {
                continue;
            }

            rowFs = System.Text.RegularExpressions.Regex.Split(rows[i],
               System.Text.RegularExpressions.Regex.Escape(fs.SepaSigR), System.Text.RegularExpressions.RegexOptions.IgnoreCase);



            for (int j = 0; j < rowFs.Length; j++)
            {
                // Each record needs one fewer field separator than its table has fields. For
                // example, "5,11,12" has two commas, minus one gives one separator, so each record
                // is "a,b".
                if (CountSep(fs.SepaSigF, rowFs[j]) != CountSep(",", tableSpec[i]) - 1)
                {
                    return false;
                }

            }
        }

        return true;
    }

    /// <summary>
    /// Counts non-overlapping, case-sensitive occurrences of s from left to right; for example, ";"
    /// in "a;;b" gives 2, and "aa" in "aaa" gives 1.
    /// </summary>
    private int CountSep(string s,string xmlStr)
    {
        int l = s.Length;
        int rtn = 0;

        int p = xmlStr.IndexOf(s);
        while (p >= 0)
        {
            rtn++;

            xmlStr = xmlStr.Substring(p + l);

            p = xmlStr.IndexOf(s);
        }

        return rtn;
    }

    /** 传入字符串
    * xmlStr 
    */
    public bool parseStr2(ESSmCmd_Fill x, string xmlStr, ref string returnStr)
    {
        // LoadXml throws on malformed input, and parseStr2 does not catch it. The root's "tmp"
        // attribute names the command to describe.
        XmlDocument xDoc = new XmlDocument();
        xDoc.LoadXml(xmlStr);

        XmlElement xTmp = xDoc.DocumentElement;
        string tmp =Pubfunc.getNodeAttr( xTmp, "tmp");
        if (tmp !=x.CmdName)
        {
            x= GetOne(CESEnum_KeyName.esbyname, tmp, true);

            if (x == null)
            {
                return false;
            }
        }
        else if (x.dicRtName.Count == 0)
        {
            SetFldBaseType(ref x);
        }

        return parseStrItems2(x, xmlStr, ref returnStr);

    }

    /// <summary>
    /// Turns the XML from parseTextFiledValues into indented lines: a heading from message 28104
    /// plus the command name, then each table, record and "name=value" field. Tables and fields
    /// without a dictionary entry are skipped, but skipped tables still advance the table number
    /// m0. Any non-empty input returns true.
    /// </summary>
    private bool parseStrItems2(ESSmCmd_Fill fs, string xmlStr, ref string returnStr)
    {
        if (string.IsNullOrEmpty(xmlStr))
        {
            return false;
        }

        XmlDocument xDocCmd = new XmlDocument();
        xDocCmd.LoadXml(xmlStr);
        XmlElement pnode = xDocCmd.DocumentElement;

        string str = "";
        str = this.GetErrMsg(28104) + Pubfunc.getNodeAttr(pnode, "tmp");

        int m0 = 0;
        int m1 = 0;
        int m2 = 0;

        string ur = "";
        string fi = "";
        string firstFieldName = "";

        string fieldName = "";

        m0 = 0;
        foreach (var xTable in pnode.ChildNodes)
        {
            m0++;
            // The cast throws when a child node is not an element, such as text or a comment.
            XmlElement t = (XmlElement)xTable;
            fi = Pubfunc.getNodeAttr(t, "i");
            if (fs.dicRtName.ContainsKey(fi))
            {
                ur = fs.dicRtName[fi];



                str += Environment.NewLine;
                str += "\t" + this.GetErrMsg(28105, m0.ToString()) + ur;
                m1 = 0;
                foreach (var xRow in t.ChildNodes)
                {
                    m1++;
                    XmlElement r = (XmlElement)xRow;

                    str += Environment.NewLine;
                    // The record number comes from its position, not from the "n" attribute.
                    str += "\t\t" + this.GetErrMsg(28106, m1.ToString());
                    m2 = 0;
                    foreach (var xField in r.ChildNodes)
                    {
                        m2++;
                        XmlElement f = (XmlElement)xField;
                        fieldName = Pubfunc.getNodeAttr(f, "i");
                        if (fs.dicRtfName.ContainsKey(fieldName))
                        {
                            firstFieldName = fs.dicRtfName[fieldName];
                            str += Environment.NewLine;
                            str += String.Format("\t\t\t{0}={1}", firstFieldName, Pubfunc.getNodeAttr(f, "v"));
                        }
                    }
                }



            }
        }


        returnStr = str;

        return true;



    }


}
