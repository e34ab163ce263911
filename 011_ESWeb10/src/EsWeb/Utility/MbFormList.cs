/*
 * Loads one page of case records for the report id m_sRtId into an in-memory BOTable and serves
 * per-row text, sources and permission flags from it. GetPage first resets the table to fixed
 * system columns and fetches a recordset through ESMbCore20.GetRepcases. It then adds the
 * recordset's columns and fills each row: custom-typed values are transformed, dates lose "
 * 0:00:00", string fields are resolved through case links, and a comma-joined summary goes into
 * "_desc". RcId, CanUpdate, FldValue, GetCustomContent and the other row readers only reflect the
 * most recent GetPage call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
using CLDBCommon;

namespace EsWeb.Utility
{
    public class MbFormList : ESBaseObj, IESFormList
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// Holds the current page; it is cleared and rebuilt at the start of each GetPage.
        /// </summary>
        BOTable m_oDt = new BOTable();

        /// <summary>
        /// Wraps m_st, which the second constructor sets from conn.m_stateForEsCore3 and which
        /// GetPicFldPath, DoWi and ESMbCore20 use.
        /// </summary>
        CESTypeConnState theSt{ get { return m_st; } set { m_st = value; } }
        private int m_iTotalCount;
        private int m_iPageCount;
        private int m_iPageNo;
        /// <summary>
        /// GetPage takes its own pageSize argument and does not read this field.
        /// </summary>
        private int m_iPageSize = 20;
        private string m_sRtId = "";
        EsWeb.Models.ConnInfo thisConn = new EsWeb.Models.ConnInfo();
        private CESTypeConnState m_st = default(CESTypeConnState);

        /// <summary>
        /// With only a report id, thisConn is a fresh ConnInfo and m_st keeps its default value.
        /// </summary>
        public MbFormList(string rtId)
        {
            m_sRtId = rtId;
        }
        public MbFormList(string rtId, EsWeb.Models.ConnInfo conn) : this(rtId)
        {
            m_sRtId = rtId;
            thisConn = conn;
            theSt = thisConn.m_stateForEsCore3;
        }

        public string RtId
        {
            get
            {
                return m_sRtId;
            }
            set
            {
                m_sRtId = value;
            }
        }

        public int TotalCount
        {
            get
            {
                return m_iTotalCount;
            }
        }

        /// <summary>
        /// Counts rows on the loaded page, while TotalCount is the count across all pages as
        /// reported by GetRepcases.
        /// </summary>
        public int ItemCount
        {
            get
            {
                return m_oDt.RecordNum;
            }
        }

        public int PageCount
        {
            get
            {
                return m_iPageCount;
            }
        }

        public int PageNo
        {
            get
            {
                return m_iPageNo;
            }
        }

        public int PageSize
        {
            get
            {
                return m_iPageSize;
            }
            set
            {
                m_iPageSize = value;
            }
        }

        /// <summary>
        /// Row indexes are zero-based, matching the iRow counter in GetPage; a missing column
        /// yields "".
        /// </summary>
        public string RcId(int i)
        {
            if (m_oDt.Flds.ContainsKey("_rcid"))
                return m_oDt.GetFldText("_rcid", i);
            else
                return "";
        }

        public string WiId(int i)
        {
            if (m_oDt.Flds.ContainsKey("_wiid"))
                return m_oDt.GetFldText("_wiid", i);
            else
                return "";
        }

        public string RcDesc(int i)
        {
            if (m_oDt.Flds.ContainsKey("_desc"))
                return m_oDt.GetFldText("_desc", i);
            else
                return "";
        }

        /// <summary>
        /// A flag is true only when the stored value equals 1; a missing column gives false.
        /// </summary>
        public bool CanUpdate(int i)
        {
            if (m_oDt.Flds.ContainsKey("_upd"))
                return m_oDt.GetFldValue<int>("_upd", i) == 1;
            else
                return false;
        }
        public bool CanDelete(int i)
        {
            if (m_oDt.Flds.ContainsKey("_del"))
                return m_oDt.GetFldValue<int>("_del", i) == 1;
            else
                return false;
        }
        public bool CanUndo(int i)
        {
            if (m_oDt.Flds.ContainsKey("_undo"))
                return m_oDt.GetFldValue<int>("_undo", i) == 1;
            else
                return false;
        }

        public bool CanWatchWfProc(int i)
        {
            if (m_oDt.Flds.ContainsKey("_canwatchwfproc"))
                return m_oDt.GetFldValue<int>("_canwatchwfproc", i) == 1;
            else
                return false;
        }

        public string FldValue(string fldName, int i)
        {
            return m_oDt.GetFldText(fldName, i);
        }

        public string FldSource(string fldName, int i)
        {
            return m_oDt.GetFldSource(fldName, i);
        }

        /// <summary>
        /// GetPicsToLocal copies pictures into ~/chart, and the returned web path has "_1" inserted
        /// before the extension, so a stored file "p12.jpg" gives "/chart/p12_1.jpg". An empty
        /// picNo, or one absent from the returned dictionary, gives "".
        /// </summary>
        public string GetPicFldPath(string picNo)
        {
            if (string.IsNullOrEmpty(picNo))
            {
                return "";
            }
            else
            {
                string virPath = Util.MapPath("~/chart");
                ESCasePic casePic = new ESCasePic();
                casePic.Connect(m_st, "", "");
                var dictPic=casePic.GetPicsToLocal(picNo, virPath,true);
                if (dictPic.ContainsKey(picNo))
                {
                    return "/chart/"+System.IO.Path.GetFileNameWithoutExtension(dictPic[picNo]) + "_1"+  System.IO.Path.GetExtension(dictPic[picNo]);
                }
                else
                {
                    return "";
                }
            }
        }


        /// <summary>
        /// Fills brace placeholders with row r's values: "{sysVar.X}" reads field X, "{n.m}" in
        /// digits reads field "Fm", and any other placeholder is left as written.
        /// </summary>
        public string GetCustomContent(string contentInnerSpec,int r)
        {
            if (string.IsNullOrEmpty(contentInnerSpec)) return "";
            string retValue = contentInnerSpec;
            // Both braces become one marker so a single Split cuts on either; odd indexes then
            // hold the text that was inside braces.
            string strTemp = contentInnerSpec.Replace("{", "|~~~~aaa~~~~|").Replace("}", "|~~~~aaa~~~~|");

            string[] strCustomContent = strTemp.Split(new string[] { "|~~~~aaa~~~~|" }, StringSplitOptions.None);
            //strCustomContent.Length是一个奇数 偶数为要处理的变量
            for (int i = 1; i <= strCustomContent.Length - 2; i += 2)
            {
                string spec = strCustomContent[i];
                string fldName;
                if (spec.StartsWith("sysVar."))
                {
                    // "sysVar.A.B" takes only "A".
                    fldName = spec.Split('.')[1];
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(spec, @"^\d+\.\d+$"))
                {
                    fldName = "F" + spec.Split('.')[1]; 
                }
                else
                {
                    continue;
                }
                string fldText = m_oDt.GetFldText(fldName, r);
                string fldSource = m_oDt.GetFldSource(fldName, r);
                // When the field has a source, the text after its first underscore replaces the
                // value, so source "LXXX_Male" gives "Male".
                if(!string.IsNullOrEmpty(fldSource))
                {
                    fldText = fldSource;
                    fldText = fldText.Substring(fldText.IndexOf("_") + 1);
                }
                // Replace substitutes every occurrence of the same placeholder at once.
                retValue = retValue.Replace("{" + spec + "}", fldText);
            }

            return retValue;
        }

        /// <summary>
        /// Returns true with an empty page when the recordset is null and no error is set. pageNo
        /// is passed by ref, so GetRepcases may adjust it before it is stored in m_iPageNo.
        /// </summary>
        public bool GetPage(MbInventoryList oFormList, ESRtTables rttabs, int pageNo = 0, string filter = "", int pageSize = 20, List<FilterModel> filterList = null)
        {
            this._Reset();
            IESRecordset rs = null;

            int caseTabCols = 0;

            try
            {
                ESMbCore20 mb = new ESMbCore20(m_st, thisConn.localDBKey);

                ESRtTables rtTabs = rttabs;
                cGetData gd = new cGetData();
                gd.Connect(thisConn.m_stateForEsCore3, "", "");

                // Also fills m_iPageCount, m_iTotalCount and caseTabCols, the count of trailing
                // recordset columns that are left out of the table.
                rs = mb.GetRepcases(oFormList,thisConn.m_stateForEsCore3, m_sRtId, rtTabs, ref pageNo, filter, false, ref caseTabCols, ref m_iPageCount, ref m_iTotalCount,pageSize,filterList);
                m_iPageNo = pageNo;

                if (rs == null)
                {
                    if (mb.ErrInfo.ErrNumber == 0)
                        return true;
                    else
                    {
                        this.SetErr("MbFormList.GetPage: " + mb.ErrInfo.ErrDescription, mb.ErrInfo.ErrNumber);
                        return false;
                    }
                }
                string tmpFldName = "";

                // The last caseTabCols columns and "_rowNum" are skipped here and in the row loop
                // below.
                for (int i = 0; i < rs.fieldCount - caseTabCols; i++)
                {
                    tmpFldName = rs.get_fieldName(i);
                    if (tmpFldName == "_rowNum")
                        continue;
                    m_oDt.AddField(tmpFldName, rs.get_fieldType(i));
                }

                int iRow = 0;

                string fldsValue = "";
                string fldValue = "";
                CellCustomStyle ccs = new CellCustomStyle();
                string message = "";
                System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                
                //关联表需要处理 用于解决案件列表中性别代码
                cRepCaseRepo repo = new cRepCaseRepo();
                repo.Connect(thisConn.m_stateForEsCore3, "", "");

                ESRtField ff = null;

                // System columns copied straight from the recordset for every row.
                string[] pks = "_rcId,_rcId,_wiId,_upd,_del,_undo,_canWatchWfProc".Split(',');
                int fldNo = 0;
                // The same ht is passed by ref to every TransForm call on this page, so whatever
                // it holds carries over between cells.
                Hashtable ht=null;
                while (!rs.eof)
                {
                    fldsValue = "";
                    for (int i = 0; i < rs.fieldCount - caseTabCols; i++)
                    {
                        tmpFldName = rs.get_fieldName(i);
                        if (tmpFldName == "_rowNum")
                            continue;
                        //计算字段没有在这里处理
                        if (int.TryParse(tmpFldName.Substring(1), out fldNo))
                        {
                            ff = rttabs.FindFld(fldNo);
                            if (ff == null)
                            {
                                m_oDt.SetFldValue(tmpFldName, rs.get_fields(tmpFldName), iRow);
                                continue;
                            }
                        }
                        // A null cell becomes "".
                        fldValue = (rs.get_fields(i) != null ? rs.get_fields(i).ToString() : "");//fldValue可能包含"2017-01-01 0:00:00"这样四舍五入到秒,要从数据库层面处理。
                        //处理Customtype这个什么类型 都可能在这个if中处理
                        if (!string.IsNullOrEmpty(fldValue) && ff != null && !string.IsNullOrEmpty(ff.DataFormat))//不包含数值类型的ff.NumeralStr
                        {
                            message = "";
                            xmlDoc.LoadXml(ff.DataFormat);
                            System.Xml.XmlNode numERaLNode = xmlDoc.DocumentElement.SelectSingleNode("numeral");//output_numERaL
                            if (numERaLNode != null && ((System.Xml.XmlElement)numERaLNode).GetAttribute("class") == "5" && !string.IsNullOrEmpty(((System.Xml.XmlElement)numERaLNode).GetAttribute("customType")))
                            {
                                fldValue = ccs.TransForm(fldValue, ((System.Xml.XmlElement)numERaLNode).GetAttribute("customType"),ref ht, ref message);
                                if (!string.IsNullOrEmpty(message))
                                {
                                    throw new Exception(message);
                                }
                            }
                        }
                        // The summary joins non-blank values with commas, so "Zhang", "" and a
                        // date "2017-01-01 0:00:00" give "Zhang,2017-01-01". The trimmed date is
                        // also the value stored in the cell.
                        if (!string.IsNullOrWhiteSpace(fldValue))
                        {
                            if (!string.IsNullOrWhiteSpace(fldsValue))
                                fldsValue += ",";

                            if (rs.get_fieldType(i) == CLDBCommon.ESDataTypes.adDate && fldValue.Contains(" 0:00:00"))
                            {
                                fldValue = fldValue.Replace(" 0:00:00", "");//去掉0:00:00
                            }

                            fldsValue += fldValue;
                        }

                        // The extra argument is the link-resolved text from GetLinkRealName.
                        m_oDt.SetFldValue(tmpFldName, fldValue, iRow, true, GetLinkRealName(repo,rttabs, tmpFldName, fldValue));

                    }

                    m_oDt.SetFldValue("_desc", fldsValue, iRow);

                    //这些字段直接从数据库读
                    foreach (var pk in pks)
                    {
                        m_oDt.SetFldValue(pk, rs.get_fields(pk), iRow);
                    }


                    rs.MoveNext();
                    iRow++;
                }


                return true;
            }
            catch (Exception ex)
            {
                // Any exception is recorded in ErrInfo; the finally block still disposes the
                // recordset.
                this.SetErr(ex);
                return false;
            }
            finally
            {
                if (rs != null) rs.Dispose();
            }
        }
        /// <summary>
        /// return null is error
        /// </summary>
        /// <param name="wiId"></param>
        /// <returns></returns>
        internal DoWiData DoWi(string wiId, int source = 0)
        {
            // Loads the work item by id; on failure its error is copied here and null is returned.
            MbTodoList todoList = new MbTodoList(m_st);
            if (!todoList.GetOne(wiId))
            {
                this.SetErr(todoList.ErrInfo);
                return null;
            }
            return new DoWiData()
            {
                rtId = todoList.GetFldText("RtId", 0),
                rcId = todoList.GetFldText("RcId", 0),
                op = 1,
                wiId = todoList.GetFldText("WiId", 0),
                //退回操作 移到操作中实现
                canUntreadWi = (todoList.GetFldValue<int>("CanReturn", 0) == 0 || todoList.GetFldValue<int>("IsFirst", 0) == 2) ? 0 : 1
            };
        }

        /// <summary>
        /// Values of fields whose base type is not string are returned unchanged. For string
        /// fields, v is looked up as case link numbers: no match gives "", and a match gives
        /// "LXXX_" followed by the display text. Any exception, such as a name whose tail is not a
        /// number, returns v.
        /// </summary>
        private string GetLinkRealName(cRepCaseRepo repo, ESRtTables rtTbls, string fldId, string v)
        {
            try
            { 
            ESRtField rtField = rtTbls.FindFld(int.Parse(fldId.Substring(1)));
            if (rtField.BaseType != CESEnum_BaseType.esBaseTypeString)
                return v;

            using (
                var rs = repo.GetCaseLinkByLinkNos(v))
            {
                if (rs.eof)
                    return "";
                else
                    return "LXXX_"+rs.get_fieldsText("display", v);
            }
        }
        catch(Exception ex)
        {
            return v;
        }
    }
        /// <summary>
        /// Clears all values and fields, then adds the seven system columns ahead of the recordset
        /// columns that GetPage appends.
        /// </summary>
        private void _Reset()
        {
            m_oDt.ClearValues();
            m_oDt.Flds.Clear();
            m_oDt.AddField("_rcId", CLDBCommon.ESDataTypes.adVarChar);
            m_oDt.AddField("_wiId", CLDBCommon.ESDataTypes.adVarChar);
            m_oDt.AddField("_upd", CLDBCommon.ESDataTypes.adInteger);
            m_oDt.AddField("_del", CLDBCommon.ESDataTypes.adInteger);
            m_oDt.AddField("_undo", CLDBCommon.ESDataTypes.adInteger);
            m_oDt.AddField("_desc", CLDBCommon.ESDataTypes.adVarChar);
            m_oDt.AddField("_canWatchWfProc", CLDBCommon.ESDataTypes.adInteger);
        }


        /// <summary>
        /// Set only by InitLayout; GetPage takes its inventory list as a parameter instead.
        /// </summary>
        MbFuncInfo m_oFuncInfo;
        MbInventoryList m_oInventoryList;
        public MbInventoryList InventoryList
        {
            get
            {
                return m_oInventoryList;
            }
        }

        public void InitLayout(MbFuncInfo funcInfo, MbInventoryList inventoryList)
        {
            m_oFuncInfo = funcInfo;
            m_oInventoryList = inventoryList;
        }






        /// <summary>
        /// Forwards to the inherited ErrInfo, which SetErr fills in GetPage and DoWi.
        /// </summary>
        CESError IESFormList.ErrInfo
        {
            get
            {
                return this.ErrInfo;
            }
        }
    }
}
