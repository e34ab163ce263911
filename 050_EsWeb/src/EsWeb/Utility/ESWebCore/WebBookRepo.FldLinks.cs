using System;
using System.Xml;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Text.RegularExpressions;
using System.Collections;

using EsWeb.Models;
using ESBasic;
using CLDBCommon;


namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo : ESBaseObj
    {
        #region 静态方法

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 先解挂工单，然后删除session
        /// </summary>
        public static void CheckInBook(CESTypeConnState st, CaseBookInfo thisBook, bool removeBookFromSession = true, IDBAccessor localDba = null)
        {
            #region 先挂工单
            try
            {
                string wiid = "";
                string rcid = "";
                if (!thisBook.IsReadOnly)
                {
                    wiid = thisBook.WiId;
                    rcid = thisBook.RcId;
                   
                    if (string.IsNullOrWhiteSpace(wiid))wiid = "";
                    if (string.IsNullOrWhiteSpace(rcid))rcid = "";
                }

                if (wiid.Length > 0 || rcid.Length > 0)
                {
                    cESM oEsm = new cESM();
                    oEsm.Connect(st, "", Util.localDbKey(st));

                    if (!oEsm.CheckIn(rcid, wiid))
                        throw new Exception(oEsm.ErrDescription);


                    //释放该工单做的自动编码(以前是打开工单窗体即分配自动编码)
                    ESStdAutoIdRepo autoIdRepo = new ESStdAutoIdRepo();
                    autoIdRepo.Connect(st);
                    autoIdRepo.FreeOrdered(rcid, wiid, st.loginInfo.sesId, null);
                }
            }
            catch (Exception ee)
            {
            }
            #endregion

            #region 删除session
            if (!removeBookFromSession)
                return;
            try
            {
                if (localDba == null)
                    localDba = DBHelper.CreateDba2Local(Util.localDbKey(st));

                localDba.BeginTrans();

                #region 删除工单表数据
                string tabNames = "case_dd,case_dd_rf,case_dd_v,case_pic,case_link"; 

                ESRtTables rtTables = new ESRtTables();
                ESRtTableRepo m_oRtTableRepo = new ESRtTableRepo();


                //遍历所有er_xx表
                rtTables = m_oRtTableRepo.GetAll_Local(thisBook.RtId, localDba);
                for (int i = 0; i < rtTables.Count; i++)
                {
                    if (rtTables[i].Style == CESEnum_TabStyle.ExpCol)
                    {
                        tabNames += ",T" + rtTables[i].Id + "_0";
                        tabNames += ",T" + rtTables[i].Id + "_1";
                        tabNames += ",T" + rtTables[i].Id + "_2";
                    }
                    else
                    {
                        tabNames += ",T" + rtTables[i].Id;
                    }

                }

                //工单数据表的数据
                f_delLocalTabBykk(tabNames, thisBook.kk, localDba);
                #endregion

                localDba.CommitTrans();
            }
            catch (Exception e1)
            {
                localDba.RollbackTrans();
            }

            #endregion
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 删除所有工单表数据
        /// </summary>
        private static void f_delLocalTabBykk(string tabNames,string kk, IDBAccessor conn)
        {
            //转成数组
            if (tabNames.Length == 0)
                return;

            string[] tabList = tabNames.Split(',');
            cESParams condParams = new cESParams();
            condParams.SetText(0, "kk", kk);
            foreach (string tableName in tabList)
            {
                conn.DeleteTable(tableName, condParams);
            }
        }
#endif
        
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 根据当前域的附件情况绑定关联的字段
        /// </summary>
        internal object FldPropBind(int sh, int r, int c, List<string> rulesOniObmenix = null, double latitude = 0, double longitude = 0, bool clearWhenNull = true)
        {
            #region MyReg
            sh += 1;
            r += 1;
            c += 1;
            cell item = Util.GetCell(this.m_oXlBookData.cells, sh, r, c);
            if (item.fpb != "1")
                return null;

            int fid = int.Parse(item.fid);
            XlField fld = xlTables.GetFld(fid);
            bool bEmpty = string.IsNullOrEmpty(item.v);
            
            string path = Util.MapPath("~/" + item.src); //本地文件全路径
            string fileName = (item.bt=="7")? item.txt:""; //附件文件名

            List<string> lstProbFids = new List<string>(); //以每个属性字段作为节点
            foreach (ESRtFldPropBind propBind in fld.PropBinds)
            {
                XlField bdFld = xlTables.GetFld(propBind.BindRtfId); //被关联的字段
                if (bdFld == null)
                    continue;

                string val = "";
                int hh = bdFld.sheetId - 1;
                int rr = bdFld.Parent.Style == CESEnum_TabStyle.byRow ? r : bdFld.Rng.r1;
                int cc = bdFld.Parent.Style == CESEnum_TabStyle.Free ? c : bdFld.Rng.c1;
                bool changed = false;

                cell cl = Util.GetCell(this.m_oXlBookData.cells, hh + 1, rr, cc);

                if (!bEmpty)
                {
                    if (propBind.Type == FldPropType.PicType)//图标($FlType=ExtName)
                    {
                        val = Path.GetExtension(path);
                    }
                    else if (propBind.Type == FldPropType.Name)//文件名(FlN=ExtName)
                    {
                        val = Path.GetFileName(path);
                        if (!Regex.IsMatch(Path.GetFileNameWithoutExtension(val), @"^(L)?\d+_$")) //正式工单下载的应用附件，文件名形如：..._ResAttaFjXXfj.txt=>fjXX.txt
                        {
                            val =
                                Regex.Replace(val, @"^(L)?\d+_", "");
                        }
                        val = string.IsNullOrEmpty(fileName) || fileName == val ? Path.GetFileNameWithoutExtension(val) : Path.GetFileNameWithoutExtension(fileName);
                    }
                    else if (propBind.Type == FldPropType.Size)//文件尺寸(FlSiz=ExtName)
                    {
                        val = new System.IO.FileInfo(path).Length.ToString();
                    }
                    else if (propBind.Type == FldPropType.Date)//创建日期(FlDt=ExtName)
                    {
                        val = new System.IO.FileInfo(path).LastWriteTime.ToString();
                    }
                    else if (propBind.Type == FldPropType.Md5)//MD5(FlMD5=ExtName)
                    {
                        val = Util.ComputeMd5(path, fld.SpecialBaseType == 71);
                    }
                    else if (propBind.Type == FldPropType.Base64)//将附件文件编码为Base64后填写到其他字段(FlBase=ExtName)
                    {
                        val = Pubfunc.File2Base64(path);
                    }
                    else if (propBind.Type == FldPropType.Latitude)//当前位置的纬度
                    {
                        val = latitude.ToString();
                    }
                    else if (propBind.Type == FldPropType.Longitude)//当前位置的经度
                    {
                        val = longitude.ToString();
                    }
                    else if (propBind.Type == FldPropType.Url) //按地址下载图片，并填充到其他字段
                    {
                        if (!string.IsNullOrEmpty(cl.v)) //该字段不为空，则不再处理
                            continue;
                        
                        try
                        {
                            val = ESHttpHelper.DownloadFile(item.v, m_conn.loginInfo.workDir + Path.DirectorySeparatorChar, ".png");
                        }
                        catch (Exception ee)
                        {
                            throw new Exception(ResourceExternal.ErrMsg(ResourceExternal.LoadResString("R84743", "从下载地址 @ 下载文件失败。"), new string[] { item.v }) + ee.Message);
                        }

                        UpdateFile("pic", hh, rr - 1, cc - 1, Path.GetFileName(val), val);
                        val = Path.GetFileName(val);
                    }

                    ProcOneCell_(ref changed, cl, val, bdFld, false, hh, rr, cc, false, false, "");
                    if (changed)
                        lstProbFids.Add("F" + cl.fid);
                }
                else // 文件路径为空的话，清空关联字段
                {
                    if (!clearWhenNull)
                        continue;

                    changed = ClearRngVal(bdFld, new XlRng() { sheetIdx = hh + 1, r1 = rr, c1 = cc, r2 = rr, c2 = cc }, createTrigger: false);
                    if (changed)
                        lstProbFids.Add("F" + cl.fid);
                }
            }

            #endregion

            #region Trigger rules Apply
            if (lstProbFids.Count > 0) //由于在胶卷处拍照后马上执行规则后，在图片域相关的规则会获取不到图片值（下面按2.0移动端的处理，增加了这段代码）
            {
                bool needOldRng = fld.Parent.Style != CESEnum_TabStyle.byCol;
                XlRng oldRngChanged = needOldRng ? new XlRng() : null; //变化前的值rng（横/自由表按横行/竖行进行横/纵向查找-可根据此rng赋上“值前”值；竖表中按行进行横向查找-不需要用到）
                if (oldRngChanged != null)
                {
                    if (fld.Parent.Style == CESEnum_TabStyle.byRow)
                        oldRngChanged.SetRng(fld.Rng.r1, fld.Parent.Rng.c1, fld.Rng.r2, fld.Parent.Rng.c2, fld.Parent.SheetId);
                    if (fld.Parent.Style == CESEnum_TabStyle.Free)
                        oldRngChanged.SetRng(fld.Parent.Rng.r1, fld.Rng.c1, fld.Parent.Rng.r2, fld.Rng.c2, fld.Parent.SheetId);
                }
                Rules rules = new Rules(this, m_conn);
                rules.Rule_TriggerRule(lstProbFids, fld.Parent);

                Triggers triggersFldChanged = rules.TriggerList;

                #region 自动编码
                if (triggersFldChanged.AutoIds.Count > 0)
                {
                    string aau = string.Join(",", triggersFldChanged.AutoIds);
                    string aat = string.Join(",", triggersFldChanged.AutoIds.Select(t => { return t.Split('.')[0]; }).Distinct());
                    MakeAutoIdOnFldChged(aau, aat, needOldRng, oldRngChanged); //自动编码
                }
                #endregion

                #region 编码牌
                if (triggersFldChanged.Brcodes.Count > 0)
                {
                    string bbu = string.Join(",", triggersFldChanged.Brcodes);
                    string bbt = string.Join(",", triggersFldChanged.Brcodes.Select(t => { return t.Split('.')[0]; }).Distinct());

                    EncodeOnFldChged(bbu, bbt, oldRngChanged, needOldRng); //二维码处理                    
                }
                #endregion

                #region 返回rules给Worksheet/Excel2010层解析执行 或 本层执行
                if (rulesOniObmenix != null)
                {
                    rulesOniObmenix.AddRange(triggersFldChanged.Rules);
                    return null;
                }

                return ApplyRules("", triggersFldChanged.Rules, null, sh, r, c, false, false);
                #endregion
            }
            
            #endregion
            return null;
        }
#endif
        
#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 保存照片资料
        /// </summary>
        internal void UpdateFile(string type, int sh, int r, int c, string filename, string path, string disp = "")
        {
            int sh1 = sh + 1;
            int r1 = r + 1;
            int c1 = c + 1;
            string fileTabName = type == "pic" ? "case_pic" : "case_link";
            cell cl = Util.GetCell(this.m_oXlBookData.cells, sh1, r1, c1);
            int fid = int.Parse(cl.fid);

            cESParams args = new cESParams();
            args.SetText(0, "kk", thisBook.kk);
            args.SetInt(1, "sh", sh1);
            args.SetInt(2, "r", r1);
            args.SetInt(3, "c", c1);
            args.SetInt(4, "rtfId", fid);

            m_oLocalDba.DeleteTable(fileTabName, args);

            if (string.IsNullOrEmpty(path))
                return;

            cl.src = Util.MakeRelative(path);
            if (!string.IsNullOrEmpty(disp))
                cl.txt = disp;

            args.Clear();
            args.SetText(0, "kk", thisBook.kk);
            args.SetText(1, "no", "");
            args.SetInt(2, "state", 1);
            args.SetText(3, "name", filename);
            args.SetText(4, "type", Path.GetExtension(path));
            args.SetText(5, "path", path);
            args.SetInt(6, "rtfId", fid);
            args.SetInt(7, "sh", sh1);
            args.SetInt(8, "r", r1);
            args.SetInt(9, "c", c1);

            if (type != "pic")
            {
                args.SetText(10, "display", disp);
                args.SetText(11, "fileName", filename);
            }
            
            m_oLocalDba.InsertTable(fileTabName, args);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 获取关联URL联动的选项型URL字段值
        /// </summary>
        /// <returns></returns>
        internal ESRtFldLink GetFldLinkOptionRt(ESRtTable tab, ESRtField fld, int r, int c)
        {
            string condSql = fld.OpCondSpecLinkRt;

            XlRng oldRngChanged = null;
            if (tab.Style != CESEnum_TabStyle.byCol)
            {
                oldRngChanged = new XlRng();
                oldRngChanged.SetRng(r, c, r, c, tab.SheetId);
            }

            cRuleAgent oRuleAgent = new cRuleAgent();
            oRuleAgent.Connect(m_conn, "", Util.localDbKey(m_conn));
            oRuleAgent.InitForApp(thisBook.RtId, m_conn.loginInfo.userId, thisBook.RcId, thisBook.kk, thisBook.wftName, rtTables);

            //非Wps设计模式下，替换变量(基于rules变量替换函数)
            if (!thisBook.isWps)
            {
                Rules rules = new Rules(this, m_conn);
                string varStr = oRuleAgent.getRepVar(condSql);
                rules.Rule_GetRepVar( varStr, fld.RttId, tab.Style != CESEnum_TabStyle.byCol, oldRngChanged);
            }


            IESRecordset rs = oRuleAgent.ApplySimple(condSql, 0, 1, "", "", "", "");

            if (oRuleAgent.ErrNumber != 0)
                EchoErr(oRuleAgent);

            if (rs == null || rs.eof)
                return null;

            string fldLinkId = rs.get_fieldsText(0);

            return fld.FldLinks.Item(fldLinkId);
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 获取关联URL联动的文件路径URL字段值
        /// </summary>
        /// <returns></returns>
        internal string GetFldLinkNetDisk(ESRtFldLink rtLink, int r, int c)
        {
            List<LinkPara> linkPara = GetFldLinkParam(rtLink, r, c);
            string para = string.Join("", linkPara.Select(t => { return t.fld + t.val; }));
            return rtLink.LinkToUrl+para;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 获取关联URL联动的URL字段值
        /// </summary>
        /// <returns></returns>
        internal string GetFldLinkUrl(ESRtFldLink rtLink, int r, int c)
        {
            ESRtTables rtTables = this.rtTables;
            string rtUrl = rtLink.LinkToUrl;

            #region 通过值替换占位符 {rtfId?分割字符}
            foreach (Match m in Regex.Matches(rtUrl, @"\{(?<fid>\d+)\}"))
            {
                int fid = int.Parse(m.Result("${fid}"));
                ESRtTable tab = rtTables.FirstOrDefault(t => t.Fields.Exists(f => f.Id == fid));

                if (tab == null)
                    continue;

                ESRtField fld = tab.Fields.FirstOrDefault(f => f.Id == fid);
                if (fld != null)
                {
                    string val = GetVal(fld, tab.Style, r, c);
                    rtUrl = rtUrl.Replace("{" + fid + "}", val);
                }
            }

            if (!rtUrl.ToLower().StartsWith("http") && !rtUrl.ToLower().StartsWith("ftp") && !rtUrl.ToLower().StartsWith("file"))
            {
                rtUrl = "http://" + rtUrl;
            } 
            #endregion

            List<LinkPara> linkPara = GetFldLinkParam(rtLink, r, c);
            if (linkPara.Count == 1 && linkPara[0].fld == "")
                return rtUrl;


            #region 合并参数
            //合并
            if (rtUrl.IndexOf("?") < 0)
                rtUrl += "?";
            string paraText = string.Join("&", linkPara.Select(t => { return t.fld + "=" + HttpUtility.UrlEncode(t.val); }));
            if (rtUrl.EndsWith("&") || rtUrl.EndsWith("?"))
                return rtUrl + paraText;
            else
                return rtUrl + "&" + paraText;
            #endregion
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        /// <summary>
        /// 获取传给翻译组件的参数
        /// </summary>
        internal Dictionary<string, ArrayList> GetFldLinkTransPara(List<LinkPara> linkParams)
        {
            Dictionary<string, ArrayList> dicParams = new Dictionary<string, ArrayList>();

            foreach (LinkPara linkPara in linkParams)
            {
                if (linkPara.fill == 1)
                {
                    if (dicParams.ContainsKey(linkPara.fld))
                    {
                        dicParams[linkPara.fld].Add(linkPara.val);
                    }
                    else
                    {
                        ArrayList arrList = new ArrayList();
                        arrList.Add(linkPara.val);
                        dicParams.Add(linkPara.fld, arrList);
                    }
                }
            }

            return dicParams;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal object[,] GetFldLinkParamArr(List<LinkPara> linkParams)
        {
            object[,] arrParamValue = new object[6, linkParams.Count];
            for (int i = 0; i < linkParams.Count; i++)
            {
                arrParamValue[0, i] = linkParams[i].fld;
                arrParamValue[1, i] = linkParams[i].bt;
                arrParamValue[2, i] = linkParams[i].val;
                arrParamValue[3, i] = linkParams[i].cond;
                arrParamValue[4, i] = linkParams[i].fill;
            }

            return arrParamValue;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal List<LinkPara> GetFldLinkParam(ESRtFldLink rtLink, int r, int c)
        {
            ESRtTables rtTables = this.rtTables;
            List<LinkPara> linkParams = new List<LinkPara>();
            
            string[] arrOpenParams = rtLink.LinkPara.Split(',');

            foreach (string openParam in arrOpenParams)
            {
                string[] arrItem = openParam.Split(':'); //带有编辑状态参数（显示/编辑）

                string[] arrKeyVal = arrItem[0].Split('='); //a={1} 或a=1 形式

                int lRtfid = int.Parse(arrKeyVal[1].Trim('{', '}'));

                ESRtTable tab = rtTables.FirstOrDefault(t => t.Fields.Exists(f => f.Id == lRtfid));

                if (tab == null)
                    continue;

                ESRtField fld = tab.Fields.FirstOrDefault(f => f.Id == lRtfid);
                if (fld != null)
                {
                    LinkPara olinkPara = new LinkPara();
                    olinkPara.fld = arrKeyVal[0];
                    olinkPara.bt = fld.BaseType;
                    olinkPara.val = GetVal(fld, tab.Style, r, c);

                    if (arrItem.Length >= 2)
                    {
                        olinkPara.cond = int.Parse(arrItem[1]);
                        olinkPara.fill = int.Parse(arrItem[2]);
                    }
                    else
                    {
                        if ((int)rtLink.LinkEditMode < 2)
                        {
                            olinkPara.cond = 1;
                            olinkPara.fill = 0;
                        }
                        else if (rtLink.LinkEditMode == CESEnum_linkOpenType.neteasetranslate)
                        {
                            olinkPara.cond = 1;
                            olinkPara.fill = 1;
                        }
                        else
                        {
                            olinkPara.cond = 0;
                            olinkPara.fill = 1;
                        }
                    }
                    linkParams.Add(olinkPara);
                }
            }
            return linkParams;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal string GetVal(ESRtField f, CESEnum_TabStyle style, int r, int c)
        {
            int rr = r; int cc = c; int sheetIdx = f.SheetId - 1;
            string orient = "";

            XmlNode xnFld = this.moTpRoot.SelectSingleNode("ts/t/f[@i=" + f.Id + "]");
            if (xnFld == null)
                return string.Empty;

            if (style == CESEnum_TabStyle.byCol) 
            {
                rr = Util.GetAttributeInt(xnFld, "r1", 0);
                cc = Util.GetAttributeInt(xnFld, "c1", 0);
            }
            else if (style == CESEnum_TabStyle.byRow)
            {
                cc = Util.GetAttributeInt(xnFld, "c1", 0);
            }
            else if (style == CESEnum_TabStyle.Free)
            {
                rr = Util.GetAttributeInt(xnFld, "r1", 0);
            }
            else if (style == CESEnum_TabStyle.ExpCol)
            {
                orient = Util.GetAttribute(xnFld, "hm");
                if (orient == "1")
                {
                    cc = Util.GetAttributeInt(xnFld, "c1", 0);
                }
                else if (orient == "2")
                {
                    rr = Util.GetAttributeInt(xnFld, "r1", 0);
                }
            }

            cell item = Util.GetCell(this.m_oXlBookData.cells, sheetIdx + 1, rr, cc);
            if (f.IsMerge)
                item = GetMergeCell(item, m_oXlBookData.cells[sheetIdx], rr, cc);

            return item.v;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal bool SplitBarcodeText(int rtfId, int r, int c, string barcodeText, ref bool bHasOps, ref bool bExpanded)
        {
            if (m_conn.loginInfo.feature < 2)
                return true;

            XlField fld =m_oTabs.GetFld(rtfId);

            ESStd2dBarCodeRepo  EbBarcodeRepo = new ESStd2dBarCodeRepo();
            EbBarcodeRepo.Connect(this.m_conn);

            ESStd2dBarCode oEbBarcode = EbBarcodeRepo.GetOne(fld.stdName);
            if (oEbBarcode == null)
            {
                EchoErr(EbBarcodeRepo);
                return false;
            }

            string[] barcodeArr = barcodeText.Split(new string[]{oEbBarcode.SplitChars}, StringSplitOptions.None);
            cESParams condParams = new cESParams();
            condParams.SetText(0, "kk", thisBook.kk);

            Dictionary<string,string> dicTabFlds = new Dictionary<string,string>();
            
            string ruels = "";
            for (int i = 0; i <= fld.m_oFldIdBinds.Count - 1; i++)
            {
                ESRtFldStd_BindTo fIdBind = (ESRtFldStd_BindTo)fld.m_oFldIdBinds[i];

                int fId = fIdBind.BindRtfId;

                if (fId == 0)//字段未绑定
                    continue;

                XlField fBind = m_oTabs.GetFld(fId);
                XlTable tabBind = fBind.Parent;

                int partId = fIdBind.PartId;
                ESStd2dBarCodePart oPart = oEbBarcode.GetPartById(partId);

                int splitIdx = oPart.No - 1;
                object val = "";

                if (barcodeArr.Length == 0)
                {
                    val = "";
                }
                else
                {
                    if (splitIdx < 0 || splitIdx > barcodeArr.Length - 1)
                    {
                        splitIdx = 0;
                    }
                    val = barcodeArr[splitIdx];
                }

                bool changed = false;
                moBaseBook.xl_getV(ref val, fBind.BaseType, ref changed, true);

                string tabName = tabBind.LocalName;
                if (dicTabFlds.ContainsKey(tabName))
                {
                    dicTabFlds[tabName] = dicTabFlds[tabName] + "," + fBind.LocalName;
                }
                else
                {
                    dicTabFlds.Add(tabName, fBind.LocalName);

                    if (tabBind.Style != CESEnum_TabStyle.byCol)
                    {
                        localDba.DeleteTable(tabName, condParams);

                        cESParams newParams = new cESParams();
                        newParams.SetText(0, "kk", thisBook.kk);
                        newParams.SetInt(1, "mark", 1);

                        cESParams newParamsExpCol = new cESParams();
                        newParamsExpCol.SetText(0, "kk", thisBook.kk);
                        newParamsExpCol.SetInt(1, "mark", 1);
                        if (tabBind.Style == CESEnum_TabStyle.byRow)
                        {
                            newParams.SetInt(2, "rn", r - tabBind.Rng.r1 + 1);
                            localDba.InsertTable(tabName, newParams);
                        }
                        else if (tabBind.Style == CESEnum_TabStyle.Free)
                        {
                            newParams.SetInt(2, "rn", c - tabBind.Rng.c1 + 1);
                            localDba.InsertTable(tabName, newParams);
                        }
                        else
                        {
                            newParamsExpCol.SetInt(2, "rn", r - tabBind.Rng.r1 + 1);
                            newParamsExpCol.SetInt(3, "cn", c - tabBind.Rng.c1 + 1);
                            localDba.InsertTable(tabName, newParamsExpCol);
                        }
                    }
                }

                cESParams newParams1 = new cESParams();
                switch (dbType_(fBind.BaseType))
                {
                    case ESDataTypes.DateTime:
                        newParams1.SetDate(0, fBind.LocalName, DateTime.Parse(val.ToString()));
                        break;
                    case ESDataTypes.Double:
                        newParams1.SetDouble(0, fBind.LocalName, double.Parse(val.ToString()));
                        break;
                    case ESDataTypes.String:
                        newParams1.SetText(0, fBind.LocalName, val.ToString());
                        break;
                }

                localDba.UpdateTable(tabName, newParams1, condParams);


            }

            string fldsAndRngs = "";

            foreach (string tabName in dicTabFlds.Keys)
            {
                Pubfunc.f_appItemToList(tabName.ToString() + ":" + dicTabFlds[tabName], ref fldsAndRngs, ";");
            }

            //批量显示数据
            showDataOnFlds(fldsAndRngs, false, true, false, false, true);

            if (NeedCalFormulas)
                CalFormulas();

            XmlElement tsRoot = (XmlElement)this.moTpRoot.SelectSingleNode("ts");
            Rules.GetRules(ref ruels, fldsAndRngs, tsRoot);
            if (!string.IsNullOrEmpty(ruels))
            {
                Rules rules = new Rules(this, this.m_conn);
                //opsLvl与opsHFn赋值
                string opsLvl = "", opsHFn = "";
                if (!rules.Rule_Apply("first", ruels.Split(',').ToList(), null, ref bHasOps, ref bExpanded, ref opsLvl, ref opsHFn, sheetIdx: fld.sheetId, r: r, c: c))
                    return false;
            }

            return true;
        }
#endif

#if false // copy: the built one stands in 011_ESWeb10
        internal bool SetIdCardInfo(int rtfId, int r, int c, string IdCardInfo, ref bool bHasOps, ref bool bExpanded,ref int photoRtfId)
        {
            XlField fld = m_oTabs.GetFld(rtfId);

            string[] IdCardArr = IdCardInfo.Split(new string[] { "|" }, StringSplitOptions.None);
            cESParams condParams = new cESParams();
            condParams.SetText(0, "kk", thisBook.kk);

            Dictionary<string, string> dicTabFlds = new Dictionary<string, string>();

            string ruels = "";
            for (int i = 0; i <= fld.m_oFldIdBinds.Count - 1; i++)
            {
                ESRtFldStd_BindTo fIdBind = (ESRtFldStd_BindTo)fld.m_oFldIdBinds[i];

                int fId = fIdBind.BindRtfId;

                if (fId == 0)//字段未绑定
                    continue;

                XlField fBind = m_oTabs.GetFld(fId);
                XlTable tabBind = fBind.Parent;

                if (IdCardArr[i] == "" && fBind.BaseType == CESEnum_BaseType.esBaseTypeNum) //数字型
                {
                    continue;
                }

                object val = IdCardArr[i];

                bool changed = false;
                moBaseBook.xl_getV(ref val, fBind.BaseType, ref changed, true);

                //将图片名存在原照片所在表格下的一个栏位中
                if (i == 10 && fBind.BaseType == CESEnum_BaseType.esBaseTypePic)
                {
                    int rr = fBind.Rng.r1;
                    int cc = fBind.Rng.c1;
                    if (tabBind.Style == CESEnum_TabStyle.byRow)
                    {
                        rr = r;
                    }
                    else if (tabBind.Style == CESEnum_TabStyle.Free)
                    {
                        cc = c;
                    }
                    string photoPath = IdCardArr[i];
                    if (!string.IsNullOrEmpty(photoPath) && !IsInWorkDir(photoPath))
                        photoPath = "";
                    UpdateFile("pic", fBind.sheetId - 1, rr - 1, cc - 1, Path.GetFileName(photoPath), photoPath);
                    val = Path.GetFileName(photoPath);
                }

                string tabName = tabBind.LocalName;
                if (dicTabFlds.ContainsKey(tabName))
                {
                    dicTabFlds[tabName] = dicTabFlds[tabName] + "," + fBind.LocalName;
                }
                else
                {
                    dicTabFlds.Add(tabName, fBind.LocalName);

                    if (tabBind.Style != CESEnum_TabStyle.byCol)
                    {
                        localDba.DeleteTable(tabName, condParams);

                        cESParams newParams = new cESParams();
                        newParams.SetText(0, "kk", thisBook.kk);
                        newParams.SetInt(1, "mark", 1);

                        cESParams newParamsExpCol = new cESParams();
                        newParamsExpCol.SetText(0, "kk", thisBook.kk);
                        newParamsExpCol.SetInt(1, "mark", 1); 
                        if (tabBind.Style == CESEnum_TabStyle.byRow)
                        {
                            newParams.SetInt(2, "rn", r - tabBind.Rng.r1 + 1);
                            localDba.InsertTable(tabName, newParams);
                        }
                        else if (tabBind.Style == CESEnum_TabStyle.Free)
                        {
                            newParams.SetInt(2, "rn", c - tabBind.Rng.c1 + 1);
                            localDba.InsertTable(tabName, newParams);
                        }
                        else
                        {
                            newParamsExpCol.SetInt(2, "rn", r - tabBind.Rng.r1 + 1);
                            newParamsExpCol.SetInt(3, "cn", c - tabBind.Rng.c1 + 1);
                            localDba.InsertTable(tabName, newParamsExpCol);
                        }
                    }
                }

                cESParams newParams1 = new cESParams();
                switch (dbType_(fBind.BaseType))
                {
                    case ESDataTypes.DateTime:
                        newParams1.SetDate(0, fBind.LocalName, DateTime.Parse(val.ToString()));
                        break;
                    case ESDataTypes.Double:
                        newParams1.SetDouble(0, fBind.LocalName, double.Parse(val.ToString()));
                        break;
                    case ESDataTypes.String:
                        newParams1.SetText(0, fBind.LocalName, val.ToString());
                        break;
                }

                localDba.UpdateTable(tabName, newParams1, condParams);


            }

            ESRtFldStd_BindTo fIdBind1 = (ESRtFldStd_BindTo)fld.m_oFldIdBinds[10];
            int fId1 = fIdBind1.BindRtfId;
            if (fId1 != 0)
            {
                photoRtfId = fId1;
            }

            string fldsAndRngs = "";

            foreach (string tabName in dicTabFlds.Keys)
            {
                if (fldsAndRngs == "")
                    fldsAndRngs = tabName + ":" + dicTabFlds[tabName];
                else
                    fldsAndRngs += ";" + tabName + ":" + dicTabFlds[tabName];
            }

            //批量显示数据
            showDataOnFlds(fldsAndRngs, false, true, false, false, true);

            if (NeedCalFormulas)
                CalFormulas();

            XmlElement tsRoot = (XmlElement)this.moTpRoot.SelectSingleNode("ts");
            Rules.GetRules(ref ruels, fldsAndRngs, tsRoot);
            if (!string.IsNullOrEmpty(ruels))
            {
                Rules rules = new Rules(this, this.m_conn);
                //opsLvl与opsHFn赋值
                string opsLvl = "", opsHFn = "";
                if (!rules.Rule_Apply("first", ruels.Split(',').ToList(), null, ref bHasOps, ref bExpanded, ref opsLvl, ref opsHFn, sheetIdx: fld.sheetId, r: r, c: c))
                    return false;
            }

            return true;
        }
#endif

        private bool IsInWorkDir(string path)
        {
            try
            {
                string baseDir = Path.GetFullPath(m_conn.loginInfo.workDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
                return Path.GetFullPath(path).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                return false;
            }
        }
        #endregion
    }
}
