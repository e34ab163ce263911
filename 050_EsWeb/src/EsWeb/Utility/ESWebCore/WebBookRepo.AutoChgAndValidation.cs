using System;
using System.IO;

using System.Collections;
using System.Collections.Generic;


using System.Linq;
using System.Xml;

using System.Drawing.Imaging;

using CLDBCommon;

using EsWeb.Models;
using System.Xml.XPath;

namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo: ESBaseObj
    {
        #region =====如果在jquery端补充实现，可以清除========getAutoChg================================

        //(5)解码获取自动变化(字典HashTable中)： 解码即将二维码解开的字符串显示在某字段上。
        private void GetAutoChgByDecode()
        {
            if (xlTables == null) return;
            int sheet;
            int r, c;
            int autoChgType = 128;
            foreach (XlTable xtab in xlTables)
            {
                sheet = xtab.SheetId;
                foreach (XlField xfld in xtab.Flds)
                {
                    // The count is checked before reading the first standard entry.
                    if (xfld.Is2dBarcode && xfld.m_oFldStdList.Count > 0 && xfld.m_oFldStdList[0].BarcodeMia)
                    {
                        for (r = xfld.Rng.r1; r <= xfld.Rng.r2; r++)
                        {
                            for (c = xfld.Rng.c1; c <= xfld.Rng.c2; c++)
                            {
                                pushInHashTable(sheet, r, c, autoChgType);//对二维码，应有个表达式通过解码得到数据。
                            }
                        }
                    }
                }
            }
        }
        //(六)水印事件
        public void GetAutoChgByWaterMarking(MbFuncInfo mbfunc)
        {
            if (!thisBook.Visible) return;

            if (mbfunc.WaterMarkingUseType != CESEnum_WaterMarkingUseType.system) return;
            if (mbfunc.ESWaterMarking == null) return;
            if (mbfunc.ESWaterMarking.UseFor != CESEnum_WaterMarkingUseFor.App) return;

            // Only watermarks whose use range includes "2" mark cells.
            if (mbfunc.WaterMarkingUseRange.IndexOf("2") < 0) return; //未指定范围
            string sWaterMarkingWord = mbfunc.ESWaterMarking.WaterMarking.Word;
            int autoChgType = 256;
            if (xlTables == null) return;
            int sheet; int r, c;
            foreach (XlTable xtab in xlTables)
            {
                sheet = xtab.SheetId;
                foreach (XlField xfld in xtab.Flds)
                {
                    // A field is affected when the watermark text holds the placeholder
                    // "<table.field>" built from local names, such as "<T1.name>".
                    if (sWaterMarkingWord.Contains("<" + xtab.LocalName + "." + xfld.LocalName + ">"))
                    {
                        for (r = xfld.Rng.r1; r <= xfld.Rng.r2; r++)
                        {
                            for (c = xfld.Rng.c1; c <= xfld.Rng.c2; c++)
                            {
                                pushInHashTable(sheet, r, c, autoChgType);
                            }
                        }
                    }
                }
            }
        }
        //(九)公式事件
        private void case_LockFormula()
        {
            if (m_hAllFormula.Count == 0) return;
            bool bCalCell = false;
            int sheet, r, c;
            ESWebFormula xFormula;
            foreach (string sKey in m_hAllFormula.Keys)
            {
                xFormula = m_hAllFormula[sKey];
                // Formula coordinates are 1-based, while the cell arrays are 0-based.
                sheet = xFormula.sh - 1;
                r = xFormula.r - 1;
                c = xFormula.c - 1;
                bCalCell = false;
                // A cell gets s = "-1" when s is empty or holds a value of 0 or more; a negative s
                // is left as it is.
                if (!String.IsNullOrEmpty(m_oXlBookData.cells[sheet][r][c].s)) {
                    if (ConvertHelper.ToInt32(m_oXlBookData.cells[sheet][r][c].s) > -1)
                    {
                        bCalCell = true;
                    }
                }else {
                    bCalCell = true;
                }
                if (bCalCell)
                {
                    m_oXlBookData.cells[sheet][r][c].s = (-1).ToString();
                }
            }
        }
        /// <summary>
        /// With upd false only the cell's auto string changes and nothing is pushed into mhResult.
        /// </summary>
        private void pushInHashTable(int sSheet, int r, int c, int boundType = 1, bool upd = false)//push_2_ArrayLst
        {
            // Sheet, row and column are 1-based here. Any coordinate past the loaded sheet, row or
            // column count is skipped without error. The && order makes sure the sheet is checked
            // before its rows are indexed, and the row before its columns.
            if ((sSheet <= m_oXlBookData.cells.Count && r <= m_oXlBookData.cells[sSheet - 1].Count && c <= (m_oXlBookData.cells[sSheet - 1][r - 1].Count)))
            {
                cell cellObj = Util.GetCell(m_oXlBookData.cells, sSheet, r, c);
                int auto = 0;
                // An empty or non-numeric auto string leaves auto at 0, so the first bit pushed
                // starts a fresh mask.
                int.TryParse(cellObj.auto,out auto);
                // isChange is true only when boundType adds a bit that auto did not already hold.
                // For example, auto 2 with boundType 4 gives 6 and counts as a change. Auto 6 with
                // boundType 4 stays 6 and does not.
                bool isChange = !(auto==(auto | boundType));
                // The bits accumulate, so one cell can carry several dependency kinds at once.
                // Rule is 2, chart 4, conditional format 8, barcode decode 128 and watermark 256,
                // and they are combined with OR.
                auto |= boundType;
                cellObj.auto = auto.ToString();
                if (isChange)
                {
                    if (upd)
                    {
                        UpdAutoChg(sSheet, r, c, auto);
                    }
                }
            }
        }
        private void UpdAutoChg(int sSheet, int r, int c, int auto)//push_2_ArrayLst补充
        {
            if (mhResult != null)
            {
                // Cells on hidden sheets are never pushed. Cells without a fid are not pushed
                // either, because fid and bt are parsed as integers.
                if (!m_oXlBookData.sheets[sSheet - 1].isHide)
                {

                    cell cellObj = Util.GetCell(m_oXlBookData.cells, sSheet, r, c);
                    if (String.IsNullOrEmpty(cellObj.fid))
                    {
                        return;
                    }
                    // The sheet index is passed 0-based, but r and c stay 1-based as received.
                    m_oPushResult.PushCell(ref mhResult, sSheet - 1, r, c, int.Parse(cellObj.bt), int.Parse(cellObj.fid), cellObj.v, cellObj.txt, false, "", "", 0, "", auto.ToString(), false);
                }
            }
        }
        
        //（一）csv中配置的不一致/重复/逻辑关系事件 
        private void getAutoChgByRule()
        {
            if (moTsNode== null || moTsNode.ChildNodes.Count == 0) return;
            int sheet;
            string sRules;
            XmlNodeList lstTs;
            XmlNode xData;
            int r, c, r1, c1, r2, c2;
            // Only f nodes with a non-empty rules attribute are selected.
            lstTs = moTsNode.SelectNodes("t/f[@rules!='']");
            foreach (XmlNode ndFd in lstTs)
            {//f中必然有rules属性。
                sheet = Util.GetAttributeInt(ndFd, "sh", 0);
                sRules = Util.GetAttribute(ndFd, "rules");
                r1 = Util.GetAttributeInt(ndFd, "r1", 0);
                c1 = Util.GetAttributeInt(ndFd, "c1", 0);
                // By default the range is a single cell. The table style on the parent t node
                // decides which end extends: hm 0 extends both, hm 1 the rows and hm 2 the
                // columns.
                r2 = r1;
                c2 = c1;
                xData = ndFd.ParentNode;
                switch ((CESEnum_TabStyle)Util.GetAttributeInt(xData, "s", 0))
                {
                    case CESEnum_TabStyle.byRow:
                        r2 = Util.GetAttributeInt(ndFd, "r2", 0);
                        break;
                    case CESEnum_TabStyle.cross:
                        c2 = Util.GetAttributeInt(ndFd, "c2", 0);
                        break;
                        switch (Util.GetAttributeInt(ndFd, "hm", 0))//根据填入数据的方式判断取值.统一：行-r1,列-c1.
                        {
                            case 0:
                                r2 = Util.GetAttributeInt(ndFd, "r2", 0);
                                c2 = Util.GetAttributeInt(ndFd, "c2", 0);
                                break;
                            case 1://linear
                                r2 = Util.GetAttributeInt(ndFd, "r2", 0);
                                break;
                            case 2:
                                c2 = Util.GetAttributeInt(ndFd, "c2", 0);
                                break;
                        }
                        break;
                    case CESEnum_TabStyle.simple:
                        break;
                }
                for (r = r1; r <= r2; r++)
                {
                    for (c = c1; c <= c2; c++)
                    {
                        pushInHashTable(sheet, r, c, 2);
                    }
                }
            }
        }
        //（二）图形事件
        private void getAutoChgByChart()
        {
            if (moChartsRoot == null || moChartsRoot.ChildNodes.Count == 0) return;
            int sheet;
            int r, c, r1, c1;
            XmlNodeList lstTs;
            int r2;
            int c2;
            lstTs = moChartsRoot.SelectNodes("chart/datasource/series/caption[@type=0]");
            foreach (XmlNode ndFd in lstTs)
            {
                sheet = Util.GetAttributeInt(ndFd, "sheet", 0);
                r = Util.GetAttributeInt(ndFd, "r1", 0);
                c = Util.GetAttributeInt(ndFd, "c1", 0);
                pushInHashTable(sheet, r, c, 4);
            }
            // Ranged chart items can sit anywhere in the tree. When r2 or c2 is missing it reads
            // as 0, so no cell is marked.
            lstTs = moChartsRoot.SelectNodes(".//item[@type=0]");
            foreach (XmlNode ndFd in lstTs)
            {
                sheet = Util.GetAttributeInt(ndFd, "sheet", 0);
                r1 = Util.GetAttributeInt(ndFd, "r1", 0);
                c1 = Util.GetAttributeInt(ndFd, "c1", 0);
                r2 = Util.GetAttributeInt(ndFd, "r2", 0);
                c2 = Util.GetAttributeInt(ndFd, "c2", 0);
                for (r = r1; r <= r2; r++)
                {
                    for (c = c1; c <= c2; c++)
                    {
                        pushInHashTable(sheet, r, c, 4);
                    }
                }
            }
        }
        //（三）条件格式事件
        private void getAutoChgByFmtCondition()
        {
            Dictionary<string, ESWebFmtCond> m_oFmtCondList = new Dictionary<string, ESWebFmtCond>();
            m_oFmtCondList = m_oWebContentHelper.GetAllFcs(thisBook.kk);
            if (m_oFmtCondList != null && m_oFmtCondList.Count > 0)
            {
                ESWebFmtCond xFmtCond;
                int sheet, r, c, r1, c1, r2, c2;
                Object listObj;
                ESWebFmtCondItem xFmtCondItem;
                foreach (string sKey in m_oFmtCondList.Keys)
                {
                    xFmtCond =m_oFmtCondList[sKey];
                    sheet = xFmtCond.sh;
                    r = xFmtCond.r;
                    c = xFmtCond.c;
                    // The formatted cell itself is marked, then every range that its fm1 and fm2
                    // expressions reference.
                    pushInHashTable(sheet, r, c, 8);
                    //==后续fms表达式
                    for (int i = 0; i < xFmtCond.fcs.Count; i++)
                    {//list
                        listObj =xFmtCond.fcs[i];
                        xFmtCondItem = (ESWebFmtCondItem)listObj;
                        if(xFmtCondItem.fm1!=null)
                        {//list
                            for(int j=0;j<xFmtCondItem.fm1.pas.Count;j++)
                            {
                                r1 = xFmtCondItem.fm1.pas[j].r1_pc;
                                c1 = xFmtCondItem.fm1.pas[j].c1_pc;
                                r2 = xFmtCondItem.fm1.pas[j].r2_pc;
                                c2 = xFmtCondItem.fm1.pas[j].c2_pc;
                                sheet = xFmtCondItem.fm1.pas[j].sh;
                                for (r = r1; r <= r2; r++)
                                {
                                    for (c = c1; c <= c2; c++)
                                    {
                                        pushInHashTable(sheet, r, c, 8);
                                    }
                                }
                            }
                        }
                        if (xFmtCondItem.fm2 != null)
                        {//list
                            for (int j = 0; j < xFmtCondItem.fm2.pas.Count; j++)
                            {
                                r1 = xFmtCondItem.fm2.pas[j].r1_pc;
                                c1 = xFmtCondItem.fm2.pas[j].c1_pc;
                                r2 = xFmtCondItem.fm2.pas[j].r2_pc;
                                c2 = xFmtCondItem.fm2.pas[j].c2_pc;
                                sheet = xFmtCondItem.fm2.pas[j].sh;
                                for (r = r1; r <= r2; r++)
                                {
                                    for (c = c1; c <= c2; c++)
                                    {
                                        pushInHashTable(sheet, r, c, 8);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        //（八）DataValidation下拉框设置
        public static void PushDv(ref Dictionary<string, Dictionary<string, object>> h, int sh, int r, int c, string it,
            string im, byte alertStyle, string et, string em, bool ib, bool si, bool se, byte ime, bool re)
        {
            // The short keys are the property names the client reads for the cell's validation
            // settings.
            Dictionary<string,object> ht = PushIn(ref h, sh, r, c);
            Util.AppendProp(ht, "it", it);//infoTitle
            Util.AppendProp(ht, "im", im);//infoMsg
            Util.AppendProp(ht, "as", alertStyle);//alertStyle
            Util.AppendProp(ht, "et", et);//errorTitle
            Util.AppendProp(ht, "em", em);//errorMsg
            Util.AppendProp(ht, "ib", ib);//ignoreBlank
            Util.AppendProp(ht, "si", si);//showInput
            Util.AppendProp(ht, "se", se);//showError
            Util.AppendProp(ht, "ime", ime);//imeMode
            Util.AppendProp(ht, "re", re);//readOnly
        }
        #endregion

        #region=======================保存时: 检查必填项   ValidNotNull 返回出错的错误的错误信息 and 调用service端已经生成的自动编号
        //validate Required and NotNull . 返回出错的错误的错误信息
        //in local all()
        public bool ValidNotNull(ref bool bIsValid, ref int SheetNo, ref ArrayList errSpec)
        {
            string pp = "";
            cRuleAgent ruleAgent = null;
            // The outcome is carried in bIsValid, SheetNo and errSpec; the method itself always
            // returns true.
            bIsValid = true;
            string rnrng;
            string cnrng;

            //必填原则上是没有出现分页显示
            int s = 0;
            for (s = 0; s < m_oTabs.Count; s++)
            {
                XlTable xt = m_oTabs.Item(s);
                int sh = xt.SheetId - 1;
                if (xt.Required && !ValidNotNull_DetailTable(xt, thisBook.kk, ref errSpec))
                { //明细记录却没有，因为Required只要有一个.作为0返回结果，所以用not
                    bIsValid = false;
                    SheetNo = sh;
                    // A required table with no rows skips its field checks. Unlike field failures,
                    // it overwrites SheetNo even after an earlier failure.
                    continue;
                }
                for (int i = xt.FieldNum, k = 0; k < i; k++)
                {
                    XlField xf = xt.Fld(k);
                    if (!xf.NotNull)
                        continue;
                    // Fields with SpecialBaseType 11 are never checked.
                    if (xf.SpecialBaseType == 11)
                        continue;
                    rnrng = "*";
                    cnrng = "*";
                    if (!String.IsNullOrEmpty(xf.notNullCondSpec))
                    {
                        // The rule agent is created on first use and then shared by every
                        // conditional field in the call.
                        if (ruleAgent == null)
                        {
                            ruleAgent = new cRuleAgent();
                            ruleAgent.Connect(m_conn, "", Util.localDbKey(m_conn));
                            ruleAgent.InitForApp(thisBook.RtId, m_conn.loginInfo.userId, thisBook.RcId, thisBook.kk, thisBook.wftName, this.m_oESTabs, null, true);
                        }
                        IESRecordset msg = ruleAgent.ApplySimple(xf.notNullCondSpec, 0, 1, "", "", thisBook.RtId, thisBook.kk, null, xf.notNullCondDistinct);
                        using (msg)
                        {
                            // When the condition returns rn and cn columns, only those rows and
                            // columns must be filled. An empty result means no row needs a value,
                            // so the field is skipped.
                            if (msg.get_fieldName(0) == "rn")
                            {
                                if (!msg.eof)
                                {
                                    rnrng = DBHelper.LinkFldValue(msg, 0, ",");
                                    // Rewind so the second column is read from the first row as
                                    // well.
                                    msg.MoveFirst();
                                    cnrng = DBHelper.LinkFldValue(msg, 1, ",");
                                }
                                else
                                    continue;
                            }
                            else if (msg.get_fieldsInt(0, 0) == 0)
                            {
                                continue; 
                            }
                        }
                    }
                    if (xt.Style != CESEnum_TabStyle.simple)  //若为单一值，不显示检查非空时的rn,值.
                    {
                        if (!ValidNotNull_n(ref xt, ref xf, ref pp, ref errSpec, rnrng, cnrng))
                        {
                            if (bIsValid)
                            {
                                SheetNo = sh;
                                bIsValid = false;
                            }
                        }
                    }
                    else if (xt.Style == CESEnum_TabStyle.simple)
                    {
                        if (!ValidNotNull_1(ref xt, ref xf, ref pp, ref errSpec))
                        {
                            if (bIsValid)
                            {
                                SheetNo = sh;
                                bIsValid = false;
                            }
                        }
                    }
                }//每个table都是一个循环
            }
            return true;
        }

        //extract 1 CASE . in local all()
        private bool ValidNotNull_DetailTable(XlTable t, string kk, ref ArrayList errSpec)
        {
            cESParams Params = new cESParams();
            Params.SetText(0, "kk", kk, false, false, null);
            IESRecordset lrst = m_oLocalDba.SelectTable(t.LocalName, "count(*)", Params, null, null, null, null);
            try
            {
                if ((lrst.eof) || lrst.get_fieldsInt(0, 0) == 0)
                {
                    Dictionary<string, object> ht = new Dictionary<string, object>();
                    ht.Add("t", t.SheetId - 1);
                    ht.Add("tId", t.TabId);
                    ht.Add("trequired", 1);
                    ht.Add("rng", t.Rng.Address(false));
                    // The error is placed at the top-left cell of the table's first field.
                    ht.Add("r", t.Fld(0).Rng.r1);
                    ht.Add("c", t.Fld(0).Rng.c1);
                    ht.Add("err", "*");
                    errSpec.Add(ht);
                    return false;
                }
            }
            finally
            {
                if (lrst != null) lrst.Dispose();
            }
            return true;
        }

        //extract 1 XlField unNull . in local all()
        private bool ValidNotNull_n(ref XlTable t, ref XlField fld, ref string pp, ref ArrayList errSpec, string rnrng = "*", string cnrng = "*")
        {
            string sql = "";
            cESParams Params = new cESParams();
            Params.SetText(0, "kk", thisBook.kk, false, false, null);
            if (t.Style != CESEnum_TabStyle.byRow)
            {
                sql = "select rn from " + t.LocalName + " where kk=@kk and ";
                if (rnrng != "*")
                {
                    // rnrng is a comma list of row numbers that limits the check to those rows.
                    // "*" means every row of the case.
                    sql += "rn in (" + rnrng + ") and ";
                }
                // A value counts as empty when it is null, an empty string or a single tab
                // character.
                sql += " (@fld is null or @fld='' or @fld='" + Char.ConvertFromUtf32(9) + "') order by rn ";
            }
            else
            {
                sql = "select rn,cn from " + t.LocalName + " where kk=@kk and ";
                // In table style the limit applies only when both the row list and the column list
                // are given. Otherwise the whole table is checked.
                if (rnrng != "*" && cnrng != "*")
                {
                    sql += "rn in (" + rnrng + ") and cn in (" + cnrng + ") and ";
                }
                sql += " (@fld is null or @fld='' or @fld='" + Char.ConvertFromUtf32(9) + "') order by rn,cn ";
            }
            // @fld is replaced textually with the column name, so only @kk stays a bound
            // parameter.
            sql = sql.Replace("@fld",fld.LocalName);
            IESRecordset rset = m_oLocalDba.ExecQuery(sql, Params, null);

            bool bNotNull = rset.rowCount == 0;
            int r;
            int c;
            int k, n, m;
            Dictionary<string, object> fvalue;

            bool bRes;
            //如果返回的结果中没有任何记录，则对图片和附件字段进一步查询子表中的内容。
            if (bNotNull)
            {
                // A picture or attachment column can be empty while its content sits in case_pic
                // or case_link. The query is therefore rerun, and only rows with no non-empty
                // linked entry are reported.
                if (fld.BaseType == CESEnum_BaseType.esBaseTypePic || fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                {
                    // The first recordset is disposed here because rset is reassigned; the using
                    // block below disposes whichever one is current.
                    rset.Dispose();
                    string rc = t.Style != CESEnum_TabStyle.byRow ? "rn" : "rn,cn";
                    string tab_name = fld.BaseType == CESEnum_BaseType.esBaseTypePic ? "case_pic" : "case_link";
                    string wnot =fld.BaseType == CESEnum_BaseType.esBaseTypePic ? "(path<>'' or fromNo<>'')" : "(path<>'' or fromNo<>'' or no<>'')";
                    // A linked entry stores its sheet row, so rn is shifted by the field's top
                    // row. For example, with r1 = 5, rn 3 matches r = 7. In crosswise style the
                    // shift is taken from c1 instead.
                    int offsetR = fld.Rng.r1 - 1;
                    int offsetC = fld.Rng.c1 - 1;
                    if (t.Style == CESEnum_TabStyle.cross)
                    {
                        offsetR = fld.Rng.c1 - 1;
                    }
                    sql = "select " + rc + " from " + t.LocalName + " where kk=@kk ";
                    if (rnrng != "*")
                    {
                        sql += " and rn in (" + rnrng + ") ";
                    }
                    sql += " and not exists (select 1 from " + tab_name + " where kk=" + t.LocalName + ".kk and " + wnot + " and r=" + t.LocalName + ".rn + " + offsetR;
                    if (t.Style == CESEnum_TabStyle.byRow)
                    {
                        sql += " and c=" + t.LocalName + ".cn + " + offsetC;
                    }
                    sql += " and rtfId=" + fld.fldId + ") ";
                    sql += " order by " + rc;

                    rset =m_oLocalDba.ExecQuery(sql, Params, null);
                }
            }
            using (rset) 
            {
                if (rset.rowCount == 0)
                {
                    bRes = true;
                }
                else
                {
                    pp = fld.notNullPrompt;
                    k = 0;
                    n = t.SheetId - 1;
                    r = fld.Rng.r1;
                    c = fld.Rng.c1;
                    while (!rset.eof)
                    {
                        // rn and cn are 1-based, so m and k become 0-based offsets from the
                        // field's top-left cell. Linear style moves down the rows, crosswise moves
                        // across the columns, and table style moves in both directions.
                        m = Convert.ToInt32(rset.get_fields(0, 1)) - 1;
                        if (t.Style == CESEnum_TabStyle.byRow)
                        {
                            k = Convert.ToInt32(rset.get_fields(1, 1)) - 1;
                        }
                        if (t.Style == CESEnum_TabStyle.byRow)
                        {
                            r = fld.Rng.r1 + m;
                        }
                        else if (t.Style == CESEnum_TabStyle.cross)
                        {
                            c = fld.Rng.c1 + m;
                        }
                        else
                        {
                            r = fld.Rng.r1 + m;
                            c = fld.Rng.c1 + k;
                        }
                        fvalue = new Dictionary<string, object>();
                        fvalue.Add ("t", n);
                        fvalue.Add("tId",t.TabId);
                        fvalue.Add("fId",fld.fldId);
                        fvalue.Add("r", r);
                        fvalue.Add("c",c);
                        fvalue.Add("err",  "*");
                        // The configured prompt is preferred. Without one, the field name is sent
                        // under "f".
                        if (pp != "")
                        {
                            fvalue.Add ("pp",pp);
                        }
                        else
                        {
                            fvalue.Add("f", fld.FldName);
                        }
                        errSpec.Add(fvalue);
                        rset.MoveNext();
                    }
                    bRes = false;
                }
            }
            return bRes;
        }
        //extract 1 XlField unNull . in local all()
#if false // copy: the built one stands in 011_ESWeb10
        private bool ValidNotNull_1(ref XlTable t, ref XlField fld, ref string pp, ref ArrayList errSpec)
        {
            cESParams Params = new cESParams();
            Params.SetText(0, "kk", thisBook.kk, false, false, null);
            string sql = "select count(*) from " + t.LocalName + " where kk=@kk and ";
            sql += " (@fld is null or @fld='' or @fld='" + Char.ConvertFromUtf32(9) + "') ";
            sql = sql.Replace("@fld",fld.LocalName);
            bool bNotNull = false;
            IESRecordset res = m_oLocalDba.ExecQuery(sql, Params, null);
            try
            {
                // A count of zero empty rows means the single value is filled.
                bNotNull = res.get_fieldsInt(0, 0) == 0;
            }
            finally
            {
                if (res != null) res.Dispose();
            }
            if (bNotNull)
            {
                if (fld.BaseType == CESEnum_BaseType.esBaseTypePic || fld.BaseType == CESEnum_BaseType.esBaseTypeLink)
                {
                    string caseTable = fld.BaseType == CESEnum_BaseType.esBaseTypePic ? "case_pic" : "case_link";
                    sql = "select count(*) from " + caseTable + " where kk=@kk and rtfId=" + fld.fldId;
                    if (fld.BaseType == CESEnum_BaseType.esBaseTypePic)
                        sql += " and (path<>'' or fromNo<>'') " ;
                    else
                        sql += " and (path<>'' or fromNo<>'' or no<>'') ";

                    res = m_oLocalDba.ExecQuery(sql, Params, null);
                    try
                    {
                        // For pictures and attachments, the field counts as filled only when
                        // at least one non-empty linked entry exists.
                        bNotNull = res.get_fieldsInt(0, 0) > 0;
                    }
                    finally
                    {
                        if (res != null) res.Dispose();
                    }
                }
            }
            if (bNotNull)
            {
                return true;
            }
            pp = fld.notNullPrompt;
            Dictionary<string, object> fvalue = new Dictionary<string, object>();
            fvalue.Add("t",t.SheetId - 1);
            fvalue.Add("tId", t.TabId);
            fvalue.Add("fId",fld.fldId);
            fvalue.Add("r",fld.Rng.r1);
            fvalue.Add("c",fld.Rng.c1);
            fvalue.Add("err","*");
            if (pp != "")
            {
                fvalue.Add("pp","" + pp + "");
            }
            else
            {
                fvalue.Add("f","" + fld.FldName + "");
            }
                
            errSpec.Add(fvalue);
            return false;
        }
#endif
        #endregion

        #region ===========received from CaseBookMgr2_AfterSave.cs====================

        //取得填充属性，包括保存前自动编号的字段
#if false // copy: the built one stands in 011_ESWeb10
        private void Case_FillPropFromLocal1()
        {
            cESParams Params = new cESParams();
            Params.SetText(0, "rtId", thisBook.RtId, false, false, null);
            Params.SetInt(1, "TId", thisBook.wftId, false, null);
            IESRecordset RstFillProp = m_oLocalDba.SelectTable("Rt_FillProp", "*", Params, null, null, null, null);

            using (RstFillProp)
            {
                // With no row found, m_oFillProp is left as it was before the call.
                if (RstFillProp.eof)
                {
                    return;
                }
                else
                {
                    m_oFillProp = new CESType_FillProp();
                    // The columns are read by position, except TId, which is read by name.
                    m_oFillProp.rtId = RstFillProp.get_fieldsText(0, "");
                    m_oFillProp.fldsHasAuth = RstFillProp.get_fieldsText(1, "");
                    m_oFillProp.fldsHasAutoIdBefsave = RstFillProp.get_fieldsText(2, "");
                    m_oFillProp.IndexSpec = RstFillProp.get_fieldsText(3, "");
                    m_oFillProp.fldIdsHasAutoIdBeforeSave = RstFillProp.get_fieldsText(4, "");
                    m_oFillProp.tId = RstFillProp.get_fieldsInt("TId", 0);
                }
            }
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public void CalFormulasOnAutoIdsBeforeSave(ArrayList resArrV)
        {

            //在存储过程中得到自动编号字段fldIdA
            if (thisBook.IsReadOnly) return;
            Case_FillPropFromLocal1();
            if (string.IsNullOrWhiteSpace(m_oFillProp.fldIdsHasAutoIdBeforeSave))
            {
                return;
            }

            // The formula cells that depend on the auto-numbered fields are collected before those
            // fields receive their new values.
            moCalculator.getNeedCalCellsByFlds(m_oFillProp.fldIdsHasAutoIdBeforeSave, m_hAllFormula, ref m_hFormulaCells);
            string nm = "";
            string[] arrFldIds = m_oFillProp.fldIdsHasAutoIdBeforeSave.Split(',');
            for (int h = 0; h < arrFldIds.Length; h++)
            {
                XlField xf = m_oTabs.GetFld(arrFldIds[h]);
                if(xf!=null)
                {
                    XlTable xt = xf.Parent;
                    // Single-value tables are left out of the list of table names passed on.
                    if(xt.Style!=CESEnum_TabStyle.simple)
                    {
                        Pubfunc.f_appItemToList(xt.LocalName, ref nm, ",", false);
                    }  
                }
            }
            XlRng rng = null;
            // The sheet values of the affected non-single tables are written to the local database
            // before automatic numbers are generated from it.
            moBaseBook.xl_2_localDb(rng, nm, false);
            //执行所有带有自动编号的表达式，并返回值给客户端
            string adjFldValue = "";
            cESM objMgr = new cESM();
            objMgr.Connect(m_conn, "", Util.localDbKey(m_conn));
            if (!objMgr.CreAutoIdBeforeSave(thisBook.kk, thisBook.RtId, thisBook.wftId, thisBook.RcId, thisBook.WiId, ref adjFldValue, "", 0))
            {
                EchoErr(objMgr);
                return;
            }
            // An empty adjFldValue means no number was assigned, so nothing is shown or
            // recalculated.
            if (string.IsNullOrEmpty(adjFldValue))
                return;

            // The generated numbers are shown on their fields first, so the formulas recalculated
            // after this see them.
            showDataOnFlds(adjFldValue, false, true, true, false, false);
            if (NeedCalFormulas)
            {
                CalFormulas();
            }
            if(mhResult.Values.Count>0)
            {
                resArrV.AddRange(mhResult.Values);
            }
        }
#endif

        #endregion

        #region =====data validation==========app.cs================

#if false // copy: the built one stands in 011_ESWeb10
        public void AppDataValidation(ref Dictionary<string, Dictionary<string, object>> arrResult)
        {
            Dictionary<string, ESWebDv> m_oDvList = m_oWebContentHelper.GetAllDvs(thisBook.kk);

                ESWebDv xDV;
                foreach (string sKey in m_oDvList.Keys)
                {
                    xDV = m_oDvList[sKey];
                    moCalculator.calDataValidation(xDV, ref arrResult);
                    // The key uses a 0-based sheet with the validation's row and column as stored.
                    Dictionary<string, object> oneDvResult = arrResult[ESCalculator.joinId(xDV.sh - 1, xDV.r, xDV.c)];
                    // Read-only validations are still calculated, but their entries are removed
                    // from the result sent back.
                    if (oneDvResult != null && Convert.ToBoolean(oneDvResult["re"]))
                    {
                        arrResult.Remove(ESCalculator.joinId(xDV.sh - 1, xDV.r, xDV.c));
                    }
                }
        }
#endif
        //当单元格变化时触发,更新dv状态
#if false // copy: the built one stands in 011_ESWeb10
        public void CalDataValidation(ref Dictionary<string, Dictionary<string, object>> arrResult, int sh, int r, int c , string newVal =null)
        {
            // A cell without a validation leaves the result unchanged.
            ESWebDv xDV = m_oWebContentHelper.GetOneDvs(thisBook.kk, sh, r, c);
            if (xDV == null)
                return;
            moCalculator.calDataValidation(xDV, ref arrResult, newVal);
        }
#endif
        #endregion

        #region === original from Sign.cs in CasePlanFrm 批量拖入的签名信息在thisbook上有 SaveSign, 

        // 保存用户批量信息 
#if false // copy: the built one stands in 011_ESWeb10
        public bool SaveSign()
        {
            // Existing signatures for this record are loaded only once and then reused on later
            // calls.
            if (m_oSignRcs == null)
            {
                ESSignRcRepo objSignRc = new ESSignRcRepo();
                objSignRc.Connect(m_conn, "", "");
                //批量签名
                m_oSignRcs = objSignRc.GetListByRcId(thisBook.RcId);
            }
            if (m_oXlBookData.signs != null && m_oXlBookData.signs.Count > 0)
            {
                ESSignRcInfo item;
                foreach (EsWeb.Models.SignInfo signItem in m_oXlBookData.signs)
                {
                    if (m_oSignRcs == null)
                    {
                        m_oSignRcs = new ESSignRcInfos();
                    }
                    item = new ESSignRcInfo();
                    item.RtfId = signItem.rtfId;
                    item.RtId = signItem.rtId;
                    item.RttId = signItem.rttId;
                    item.SignId = signItem.signId;
                    item.changed = true;
                    // Signatures are keyed by "F" plus the field id, so each field keeps only one.
                    // A dropped signature replaces the stored one, and a later duplicate in signs
                    // wins.
                    if (m_oSignRcs.ContainsKey("F" + item.RtfId.ToString()))
                        m_oSignRcs.Remove("F" + item.RtfId.ToString());
                    m_oSignRcs.Add("F" + item.RtfId.ToString(), item);
                }
            }
            if (m_oSignRcs != null && m_oSignRcs.Count > 0)
            {
                cESM objM = new cESM();
                ESSignRcRepo objSignRc = new ESSignRcRepo();
                objSignRc.Connect(m_conn, "", "");
                foreach (ESSignRcInfo item in m_oSignRcs)
                {
                    // Every signature in the collection is stamped with the current record id
                    // before the changed check.
                    if (m_oSignRcs.Count > 0)
                        item.RcId = thisBook.RcId;
                    if (item.changed)
                    {
                        ESRtField fld = m_oESTabs.Item("T" + item.RttId).Fields.Item("F" + item.RtfId);
                        string signBindRtFIds = ((fld.FldStdList)[0].FldSign.BindRtfIds);
                        //把绑定字段值保存到签名记录表中
                        objM.Connect(m_conn, "", Util.localDbKey(m_conn));
                        // The current values of the bound fields are stored with the signature as
                        // its protected content.
                        item.ProtectContent = objM.GetSignFldsValues(thisBook.kk, thisBook.RtId, signBindRtFIds);
                        item.BindRtfIds = signBindRtFIds;
                        // Saving stops at the first failure. Items already saved have changed
                        // cleared, while later items keep changed set, so a repeated call saves
                        // only what is left.
                        if (!objSignRc.Save(item))
                        {
                            return false;
                        }
                        item.changed = false;
                    }

                }
            }
            return true;
        }
#endif

        #endregion

        #region ==== onSendMailFromServer,  =========original from Form1 ==
#if false // copy: the built one stands in 011_ESWeb10
        public cRuleInsDTs GetRulesMail(CESType_FilterRule filter)
        {
            cRuleInsDTRepo ruleIns = new cRuleInsDTRepo();
            ruleIns.Connect(m_conn,"", "");
            cRuleInsDTs mailRules = ruleIns.GetList(filter);
            if (mailRules == null)
            {
                EchoErr(ruleIns);
            }
            return mailRules;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        public string CreateRcFile(XmlElement moTpRootOld,string rootPath, bool saveCase, ref string err, string ruleIds, cTmp cTmp = null, bool returnWi = false)
        {
            cTmpRepo objTmp = new cTmpRepo();
            objTmp.Connect(m_conn, "", "");
            if (cTmp == null)//判断该模版配置为是否发送邮件..(可能只发送邮件，不保存模版)
            {
                cTmp = objTmp.GetOne_Local(thisBook.RtId, Util.localDbKey(m_conn));
                objTmp.GetProp_Local(Util.localDbKey(m_conn), ref cTmp);
            }
            // When the template is set not to save a file, nothing is built, although mail may
            // still be sent.
            if (!cTmp.Prop.SaveFile)
            {//不保存文件.尽管发送邮件
                return "";
            }
            string sTmpFullName = "";
            Random objRandom = new Random();
            float sngRandom = (float)objRandom.NextDouble();
            //返回一个小于 1 但大于或等于零的值.
            string tpRootPath = rootPath + System.IO.Path.DirectorySeparatorChar + (DateTime.Now.TimeOfDay.TotalSeconds + sngRandom).ToString();
            if(!objTmp.GetTmpFile(thisBook.RtId, ref tpRootPath, ref sTmpFullName, (CESEnum_fileFormat)cTmp.FileFormat, true))
            {
                return "";
            }
            string recfullName = "";
            string rcfileTmp = "";
            
            CESType_FilterRule filter=new CESType_FilterRule();
            filter.rtIds = thisBook.RtId;
            filter.Ids = ruleIds;
            filter.RuleType =  6.ToString();

            // Saving selects operations "0,1" and other calls select "4". returnWi overrides both
            // with "8".
            filter.Op = saveCase ? 0.ToString() + "," + 1.ToString() : 4.ToString();
            if (returnWi)
            {
                filter.Op = 8.ToString();
            }
            if (thisBook.wftId > 0)
                filter.wftId = thisBook.wftId;
            
            cRuleInsDTs createRcRules = GetRulesMail(filter);
            if (createRcRules == null)
            {
                return "";
            }
            ESCasePic objRc = new ESCasePic();
            objRc.Connect(m_conn, "", "");
            foreach (cRuleInsDT createRc in createRcRules)
            {
                if (createRc.AttForm)
                {
                    recfullName = createRc.RuleName;
                    recfullName = _CreateRepCase(moTpRootOld,rootPath,tpRootPath, createRc.AttShowRtfIds, recfullName);
                    if (string.IsNullOrWhiteSpace(recfullName))
                    {
                        return "";
                    }
                    // A rule that lists no fields produces the full record file. When the case is
                    // not being saved, that file is stored as temporary.
                    if (String.IsNullOrEmpty(createRc.AttShowRtfIds))
                    {
                        rcfileTmp = recfullName;
                        if (!saveCase)
                        {//临时保存
                            objRc.SaveRcFile_(thisBook.RtId, thisBook.RcId, rcfileTmp);
                        }
                    }
                }
            }
            // Without saving, the name of the last file produced is returned, which may be "".
            if (!saveCase)
            {
                return recfullName;
            }
            // When no rule produced a full record file, one is built from the template name with
            // all fields shown.
            if (String.IsNullOrEmpty(rcfileTmp))
            {//重新生成所有表单和过程的卷宗
                rcfileTmp = cTmp.Name;
                rcfileTmp = _CreateRepCase(moTpRootOld, rootPath, tpRootPath, "", rcfileTmp);
                if (String.IsNullOrWhiteSpace(rcfileTmp))
                {
                    return "";
                }
            }
            return rcfileTmp;
        }
#endif
#if false // copy: the built one stands in 011_ESWeb10
        public void DeleteRcFile(string rootPath)
        {
            if (Directory.Exists(rootPath))
            {
                // The folder is deleted recursively; a missing folder is a no-op.
                Directory.Delete(rootPath, true);
            }
        }
#endif
        #endregion
#if false // copy: the built one stands in 011_ESWeb10
        public static void CheckInBook(ConnInfo thisConn, CaseBookInfo thisBook, bool removeBookFromSession = true)
        {
            CheckInBook(thisConn.m_stateForEsCore3, thisBook, removeBookFromSession, thisConn.localDba);
        }
#endif
    }
}
