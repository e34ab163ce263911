/*
 * Backs the template-design screens of the module controller: loading a Word template's definition
 * with its tables, fields, query rules, designers and access lists; saving, ordering, deleting and
 * previewing its query rules; and parsing an uploaded Word file into proposed tables. The public
 * actions fetch their data through the private repository helpers lower down, each of which
 * connects a new repository to the shared `st` session and calls EchoError when the lookup returns
 * null. FillRuleQry is the single place where request parameters become a cRuleQry, so preview and
 * save build rules the same way. FindWordTbls reads an uploaded file from the cache by key and
 * writes the processed copy back under that key plus "tmp".
 */
using CLDBCommon;
using ClESRule;
using ESCal3;
using ESCore3;
using EsWeb.Models;
using NPOI.SS.UserModel;
using SpireHelper;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Web.Http;
using System.Xml;
using EsWeb;
using Microsoft.SqlServer.Server;
using System.Net.Http;
using ESBasePrint;
using Microsoft.VisualBasic;

namespace EsWeb.Controllers
{
    //模块设计
    public partial class ModuleController : BaseApiController
    {
        #region 其他公用方法

        //获取表定义
        [Auth("AuthAdmin")]
        public ApiResult GetWordTmp(string rtId)
        {
            // Connections whose feature level is below 4 get an empty successful result, so the
            // design screen receives no template data at all.
            if (thisConn.feature < 4)
            {
                return Api();
            }

            // Data domains and template classes are loaded before the rtId check because both the
            // new-template reply and the full edit reply include them.
            ESDataDomains dd = GetDataDomains();
            var tmpClasses = MakeTmpClassesForTree(GetTmpClasses());
            
            // An empty rtId means a new template is being created, so only the lookup lists needed
            // to start one are returned.
            if (string.IsNullOrEmpty(rtId))
            {
                return Api(new
                {
                    datadomains = dd.Select(m => new { name = m.Name, id = m.Id }),
                    tmpClasses,
                });
            }
            ESTmpWordRepo repo = new ESTmpWordRepo();
            repo.Connect(st);
            var tmpWord = !string.IsNullOrEmpty(rtId) ? repo.GetOne(rtId) : new ESTmpWord();
            if (tmpWord == null) { EchoError(repo); }
            // rtId is non-empty at this point, so the flag starts as false and only the designer
            // checks below can raise it.
            bool isCheckPrivilege = (string.IsNullOrEmpty(rtId) ? 1 : 0) == 1;
            //管理员直接或拥有直接管理权限或拥有设计权限的设计人员，允许修改
            if (tmpWord.DesignAcl.Exists(m => m.DesignerId == UserId))
            {
                isCheckPrivilege = true;
            }
            // DesignAllUserIds is a comma-separated list of user ids; empty entries are dropped,
            // and the current user's id is compared as a string.
            if (!isCheckPrivilege && GetDgnGlobalSafe().DesignAllUserIds.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Contains(UserId.ToString()))
            {
                isCheckPrivilege = true;
            }
            // A user who is neither a listed designer nor an admin sees only the template name.
            if (!isCheckPrivilege && !st.loginInfo.isAuthAdmin)
            {
                return Api(new { rtName = tmpWord.RtName });
            }

            //显示类别
            var acls = tmpWord.Acl.Select(m => new
            {
                empGroupDetailId = m.Id,
                detailType = m.AuthBy,
                name = m.Name,
                operListType = m.DeptScope,
                operList = m.DeptIds
            });

            //管理员模板只能看信息
            if (!isCheckPrivilege)
            {
                // An admin without design rights also gets the access list, but none of the
                // editable definition.
                return Api(new { rtName = tmpWord.RtName, acls });
            }

            // This is the editable header of the template; it is merged later with the naming-rule
            // settings into a single `data` object.
            var data = new
                {
                    rtId = tmpWord.RtId,
                    rtNo = tmpWord.RtNo,
                    rtName = tmpWord.RtName,
                    classId = tmpWord.ClassId,
                    mailMerge = tmpWord.MailMerge,
                    mergeRow = tmpWord.MergeRow,
                    mergeCol = tmpWord.MergeCol,
                    isTable = tmpWord.ExportFileType == CESEnum_ExportFileType.WordOrExcelOnly || tmpWord.ExportFileType == CESEnum_ExportFileType.All,
                    isWord = tmpWord.ExportFileType == CESEnum_ExportFileType.WordOrExcelOnly || tmpWord.ExportFileType == CESEnum_ExportFileType.All,
                    customSubTmp = tmpWord.CustomSubTmp,
                    wordFormat = (int)tmpWord.FileFormat,
                    logoPath = Util.DynamicImgPath(tmpWord.LogoPath),
                };
            
            //取数据库表、表字段
            ESRtTablesWord rtTables = GetESRtTablesWord(rtId);
            // Two parallel views of the same tables are loaded: the database tables and fields,
            // and the template's per-table settings. Each table and field is matched by id to
            // build the model.
            ESDBTablesWord dBTables = GetESDBTablesWord(rtId);
            List<WordTmpTblModel> tables = new List<WordTmpTblModel>();

            foreach (ESDBTableWord tbl in dBTables)
            {
                int fldIdx = 0;
                // The template-side table is matched to the database table through DtId, and
                // supplies RttId and Style.
                ESRtTableWord rtTable = rtTables.FirstOrDefault(m => m.DtId == tbl.Id);
                WordTmpTblModel table = new WordTmpTblModel();
                table.Id = tbl.Id;
                table.Name = tbl.Name;
                table.RttId = rtTable.Id;
                table.Style = rtTable.Style;
                // PartName is the table name with the template-name prefix removed, keeping the
                // underscore. With RtName "Order", the table "Order_Items" gives "_Items", and a
                // table "Lines" without the prefix gives "_Lines".
                table.PartName = !tbl.Name.StartsWith(tmpWord.RtName + "_") ? "_" + tbl.Name : tbl.Name.Substring(tmpWord.RtName.Length);
                table.Created = tbl.Created;

                foreach (ESDBFieldWord fld in tbl.Fields)
                {
                    // The template-side field is matched through BaseFldId and supplies RtfId,
                    // Hidden and the data format.
                    ESRtFieldWord rtFld = rtTable.Fields.FirstOrDefault(m => m.BaseFldId == fld.Id);
                    // The field's data-domain type is looked up by field name; when no domain
                    // matches, Type is 0.
                    var format = ESDataDomain.GetTypeIndex(dd, fld.Name);
                    WordTmpFldModel field = new WordTmpFldModel();
                    field.Id = fld.Id;
                    field.RtfId = rtFld.Id;
                    field.Name = fld.Name;
                    field.Type = format == null ? 0 : format.Id;
                    field.StdName = fld.StdName;
                    field.StdType = fld.StdType;
                    field.StdId = fld.StdId;
                    field.Hidden = rtFld.Hidden;
                    field.BaseType = fld.BaseType;
                    field.ListFill = fld.ListFill;
                    if (!string.IsNullOrWhiteSpace(rtFld.DataFormat))
                    {
                        // The format is stored on the field as XML; it is parsed into DataFmtParam
                        // and sent to the client as camel-case JSON. An empty or blank format is
                        // sent as "".
                        var formatParamJson = DataFmtParam.FromXmlString(rtFld.DataFormat);
                        field.DataFormat = ConvertHelper.ToCamelJson(formatParamJson);
                    }
                    else
                    {
                        field.DataFormat = "";
                    }
                    field.DFApplyToStdList = rtFld.DFApplyToStdList;
                    table.Flds.Add(field);

                    fldIdx++;
                }

                tables.Add(table);
            }
            var custPars = tmpWord.Params.Select(m => new { nma = m.ParamName, typ = m.ParamType });
            // Every query rule belonging to this template is sent in compact form, with the
            // destination table id so the client can group rules by the table they fill.
            var ruleQrys = GetRuleQryAll(rtId).Select(m => new { id = m.RuleId, rttIdDest = m.FillManner.RttIdDest, desc = m.RuleDesc, name = m.RuleName, op = m.Op, remark = m.RuleRemark });

            // DesignerIds is a comma-separated id list. Each known designer is flagged hasEdit
            // when their id appears in it.
            var exists = tmpWord.DesignerIds.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
            var designers = _GetAllDesigners().Select(m => new { id = m.Id, name = m.Name, canEdit = false, hasEdit = exists.Contains(m.Id.ToString()) });

            // Both the stored naming specs and the default notices for create and re-create are
            // returned, so the client can show the defaults next to any custom spec.
            var namingRule = new
            {
                CreateNamingRuleSpec = tmpWord.NamingRule.CreateNamingRuleSpec,
                ReCreateNamingRuleSpec = tmpWord.NamingRule.ReCreateNamingRuleSpec,
                DefaultCreateNamingRuleSpec = tmpWord.NamingRule.DefaultNotice(CESEnum_TmpWordNamingRule.create),
                DefaultReCreateNamingRuleSpec = tmpWord.NamingRule.DefaultNotice(CESEnum_TmpWordNamingRule.reCreate),
            };


            return Api(new
            {
                data = Util.Mixin(data, namingRule),
                tables,
                dds = dd.Select(m => new { name = m.Name, id = m.Id }),
                custPars,
                ruleQrys,
                tmpClasses,
                acls,
                designers
            });
        }

        //保存排序
        public ApiResult SaveRulesOrd(List<string> ids)
        {
            // The list order from the client becomes AppOrder, starting at 1. For ids [a, b, c], a
            // gets 1, b gets 2 and c gets 3.
            cRuleQryRepo repo = new cRuleQryRepo();
            repo.Connect(st);
            int index = 0;
            foreach (var t in ids)
            {
                // Each rule is loaded and saved one at a time; rules not in the list keep their
                // existing AppOrder.
                var rule = repo.GetOne(t);
                if (rule == null) { EchoError(repo); }
                index++;
                rule.AppOrder = index;
                if (!repo.Update(ref rule)) { EchoError(repo); }
            }
            return Api();
        }

        /// <summary>
        /// 规则
        /// </summary>

        //删除规则
        public ApiResult DeleteRules(List<string> ids)
        {
            // Rules are deleted by id one at a time, in list order; each failed delete goes to
            // EchoError.
            cRuleQryRepo repo = new cRuleQryRepo();
            repo.Connect(st);
            foreach (var id in ids)
            {
                var ret = repo.Delete(id);
                if (!ret) { EchoError(repo); }

            }
            return Api();
        }

        //获取模板
        private ESTmpWord GetTmpWord(string rtId)
        {
            // Loads a template by id for the formula editor; a null result goes to EchoError.
            ESTmpWordRepo repo = new ESTmpWordRepo();
            repo.Connect(st);
            var tmpWord = repo.GetOne(rtId);
            if (tmpWord == null) { EchoError(repo); }
            return tmpWord;
        }

        //根据ID获取查询规则描述
        public ApiResult GetRuleQryDesc(string id, string rtId, string name, string desc, string dts, List<LinkCondParam> conds, List<SortFldParam> sorts, string filter, int dtId, string dtName, List<RuleFillModel> fills)
        {
            // Builds the rule in memory with the same logic used for saving, but never writes it,
            // so the client can preview the generated description before saving.
            var rule = FillRuleQry(id, rtId, name, desc, dts, conds, sorts, filter, dtId, dtName, fills);
            return Api(new { desc = Util.ToXmlNode(rule.RuleDesc) });
        }

        //获取自定义变量及自定义参数SCHEMA
        public ApiResult GetWordTmpFormula(string id, string rtId, string pName)
        {
            // The template's custom parameters are turned into an XML schema whose root is named
            // after pName. This gives the formula editor the parameter names and types it can
            // reference.
            var tmpWord = GetTmpWord(rtId);
            //自定义参数
            var exp = new ExpParamModel()
            {
                Name = pName //模板名
            };
            foreach (var par in tmpWord.Params)
            {
                exp.Items.Add(par.ParamName, par.ParamType.ToString());
            }
            var doc = new XmlDocument();
            doc.LoadXml(exp.ToXml());
            // The stored join conditions and sort fields are XML; they are parsed back here into
            // the same parameter lists that FillRuleQry serialises when saving.
            var rule = GetRuleQry(id);
            var obj = new
            {
                rttIdDest = rule.FillManner.RttIdDest,
                name = rule.RuleName,
                desc = Util.ToXmlNode(rule.RuleDesc),
                dts = rule.Dts,
                filter = rule.FilterCond,
                conds = LinkCondParam.FromXml(rule.JoinCond),
                sorts = SortFldParam.FromXml(rule.SortFlds),

                isDistinct = rule.IsDistinct,
                pageSize = rule.PageSize,
                topN = rule.TopN,
                notAddRcIdRel = rule.NotAddRcIdRel,
                useIsNull = rule.UseIsNull,
                ruleRemark = rule.RuleRemark
            };
            // Every template table is listed with its fields so the editor can pick join, sort and
            // fill columns. `mandatory` is taken from the table's Required flag, not from each
            // field.
            var tbls = GetESRtTablesWord(rtId).Select(m => new
            {
                tblName = m.Name, tblId = m.DtId, flds = m.Fields.Select(f => new
                {
                    fldName = f.Name,
                    baseType = f.BaseType,
                    fldId = f.BaseFldId,
                    idFld = f.IsPk,
                    mandatory = m.Required,
                    ordType = f.OrdType
                })
            });
            return Api(new { rule = obj, tbls, schema = doc.DocumentElement });
        }
        //保存查询规则
        public ApiResult SaveWordTmpFormula(string id, string rtId, string name, string desc, string dts, List<LinkCondParam> conds, List<SortFldParam> sorts, string filter, int dtId, string dtName, List<RuleFillModel> fills, bool useIsNull = false, bool isDistinct = false, bool notAddRcIdRel = false, int pageSize = 0, int topN = 0, string ruleRemark = "")  
        {
            // Saving uses FillRuleQry to apply the request onto either the stored rule or a new
            // one. The uniqueness check runs first and reports its message through delInfo.
            cRuleQryRepo repo = new cRuleQryRepo();
            repo.Connect(st);
            var rule = FillRuleQry(id, rtId, name, desc, dts, conds, sorts, filter, dtId, dtName, fills, useIsNull, isDistinct, notAddRcIdRel, pageSize, topN, ruleRemark);
            //检查唯一性
            var delInfo = "";
            if (!repo.CheckUnique(rule, ref delInfo))
            {
                EchoError(-1, delInfo);
            }
            // A non-empty id means FillRuleQry loaded an existing rule, so it is updated;
            // otherwise the new rule is added.
            if (!string.IsNullOrEmpty(id))
            {
                if (!repo.Update(ref rule)) { EchoError(repo); }
            }
            else
            {
                if (!repo.Add(ref rule)) { EchoError(repo); }
            }
            return Api();
        }

        //数据集合表达式(规则表达式)
        private cRuleQry FillRuleQry(string id, string rtId, string name, string desc, string dts, List<LinkCondParam> conds, List<SortFldParam> sorts, string filter, int rttId, string dtName,
            List<RuleFillModel> fills, bool useIsNull = false, bool isDistinct = false, bool notAddRcIdRel = false, int pageSize = 0, int topN = 0, string ruleRemark = "")
        {
            // When id is given, the stored rule is loaded and overwritten with the request values;
            // when it is empty, a fresh cRuleQry is filled.
            cRuleQryRepo repo = new cRuleQryRepo();
            repo.Connect(st);
            var rule = !string.IsNullOrEmpty(id) ? repo.GetOne(id) : new cRuleQry();
            if (rule == null) { EchoError(repo); }

            rule.RuleName = name;
            rule.RtId = rtId;
            // Every rule built here is given the eRuleUpd rule type, whatever type it had before.
            rule.RuleType = Enum_RuleType.eRuleUpd;
            rule.Dts = dts;
            rule.IsDistinct = isDistinct;
            rule.PageSize = pageSize;
            rule.TopN = topN;
            rule.NotAddRcIdRel = notAddRcIdRel;
            rule.UseIsNull = useIsNull;
            rule.RuleRemark = ruleRemark;

            // Join conditions and sort fields are stored as XML strings; GetWordTmpFormula reads
            // them back with the matching FromXml calls.
            rule.JoinCond = LinkCondParam.ToXml(conds);
            rule.SortFlds = SortFldParam.ToXml(sorts);
            rule.FilterCond = filter;
            // The rttId parameter, named dtId by the public callers, becomes the destination table
            // of the fill.
            rule.FillManner.RttIdDest = rttId;

            rule.FillManner.DtNameDest = dtName;
            // Fill items are cleared and rebuilt from the request, so any item the client did not
            // send is dropped.
            rule.FillManner.Clear();
            var idx = 0;
            // A null fills list leaves the rule with no fill items. Otherwise, items are numbered
            // from 1 in the order received. Three fills get Num 1, 2 and 3, whatever numbers they
            // had before.
            if (fills != null)
            {
                foreach (var fill in fills)
                {
                    idx++;
                    // The client sends order, operation and base type as integers; they are cast
                    // straight to the matching enums.
                    rule.FillManner.Add(new ESRuleQry_FillItem()
                    {
                        Expr = fill.Exp,
                        Ord = (CESEnum_OrdType)fill.Ord,
                        Op = (Enum_RuleFillOp)fill.Op,
                        BaseType = (CESEnum_BaseType)fill.Type,
                        RtfIdDest = fill.FldId,
                        FldName = fill.FldName,
                        Locked = fill.Lock,
                        Num = idx
                    });
                }
            }
            rule.Op = 5.ToString();
            // Descriptions are generated last, after every field and fill item has been set, so
            // they reflect the final values. The fill description is built before the rule's own
            // description.
            rule.FillManner.MakeDesc();
            rule.MakeDesc();
            return rule;
        }
        //查询
        private cRuleQrys GetRuleQryAll(string rtId)
        {
            // Fetches all query rules whose template id matches rtId, through the rtIds filter.
            cRuleQryRepo repo = new cRuleQryRepo();
            repo.Connect(st);
            var rules = repo.GetAll(new CESType_FilterRule() { rtIds = rtId });
            if (rules == null) { EchoError(repo); }
            return rules;
        }

        //获取规则
        private cRuleQry GetRuleQry(string id)
        {
            cRuleQryRepo repo = new cRuleQryRepo();
            repo.Connect(st);
            var rule = repo.GetOne(id);
            if (rule == null) { EchoError(repo); }
            return rule;
        }

        //获取字段
        private ESRtTablesWord GetESRtTablesWord(string rtId)
        {
            // Gets the template-side table and field settings for one template; GetWordTmp and
            // GetWordTmpFormula both rely on this list.
            ESRtTableWordRepo repo = new ESRtTableWordRepo();
            repo.Connect(st);
            var rtTables = repo.GetRtTablesOnRt(rtId);
            if (rtTables == null) { EchoError(repo); }
            return rtTables;
        }

        //获取表
        private ESDBTablesWord GetESDBTablesWord(string rtId)
        {
            // Gets the database table definitions for one template through the rtId filter.
            ESDBTableWordRepo repo = new ESDBTableWordRepo();
            repo.Connect(st);
            var tbls = repo.GetAll(new CESType_FilterTable() { rtId = rtId });
            if (tbls == null) { EchoError(repo); }
            return tbls;
        }

        //获取数据域
        private ESDataDomains GetDataDomains()
        {
            // Loads every data domain; the empty-string argument is passed to GetAll as its
            // filter.
            ESDataDomainRepo repo = new ESDataDomainRepo();
            repo.Connect(st);
            var rtTmpls = repo.GetAll(string.Empty);
            if (rtTmpls == null) { EchoError(repo); }
            return rtTmpls;
        }

        //名称中不能含有的字符
        private const string cstInValidChar = "%^&*()+\\=-:'<>?;[]{}/.,\"";
        //保留字，每项为以 / 分隔的一组词
        private static readonly string[] g_arrPreservedWord = Enumerable.Repeat("", 26).ToArray();

        //是否是预设字符
        private bool Valid_NameIsPw(string objName)
        {
            // Both the entry and the trimmed name are upper-cased before a binary InStr, so the
            // match ignores case. The slashes around the name mean only a whole word between
            // separators can match.
            int i;
            int ret = 0;
            for (i = 0; i < 25; i++)
            {
                ret = Strings.InStr(1, g_arrPreservedWord[i].ToUpper(), "/" + objName.Trim().ToUpper() + "/", Microsoft.VisualBasic.CompareMethod.Binary);
                if (ret > 0)
                {
                    return true;
                }
            }
            return false;
        }

        //检查名字合法性
        private bool Valid_ObjName(string name, ref string errDesc)
        {
            // strLen counts width units, not characters: any character above 0xFF counts as 2 and
            // the rest count as 1. For "订单No", that is 2 + 2 + 1 + 1 = 6.
            int strLen = 0;
            for (int i = 1; i <= name.Length; i++)
            {
                // Mid and InStr are 1-based, which is why the loop runs from 1 to Length
                // inclusive.
                var str = Strings.Mid(name, i, 1);
                if (Strings.InStr(1, cstInValidChar, str, Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                {
                    // The localized message has two '@' placeholders. Splitting on '@' gives three
                    // pieces, and the bracketed name and offending character are placed between
                    // them.
                    var strs = Util.GetString(mRm, "R84583", "名称 @ 不能包含 @，请重新输入").Split(new char[] { '@' });
                    errDesc = strs[0] + "[" + name + "]" + strs[1] + "[" + str + "]" + strs[2];
                    return false;
                }
                if ((Strings.AscW(str) > 0x00ff) || (Strings.AscW(str) < 0))
                {
                    strLen += 2;
                }
                else
                {
                    strLen += 1;
                }
            }
            // The 256 limit is checked against width units, so a name of 129 characters above 0xFF
            // is rejected even though it has fewer than 256 characters.
            if (strLen > 256)
            {
                errDesc = Util.GetString(mRm, "R83774", "名称 @ 的长度大于256").Replace("@", "[" + name + "]");
                return false;
            }
            return true;
        }
        #endregion

        //分析Word中的表格，返回表格数据
        public ApiResult FindWordTbls(string filekey, string start, string end, bool mm = false)
        {
            // The uploaded Word file is read as bytes from the cache under filekey.
            var arr = Cache.Get<byte[]>(filekey); //文件流
            var mmr = new MemoryStream(arr);
            if (!XmlWord.IsOpenXml(mmr))
            {
                return Api(-1, "format error");
            }

            // A fresh stream over the same bytes gives XmlWord a stream starting at position zero,
            // whatever position the format check left.
            mmr = new MemoryStream(arr);

            var xw = new XmlWord(mmr);
            var tip = "";
            // MakeDataDefine scans the document between the start and end markers and reports
            // problems through tip. Either an empty result or a tip returns an empty table list
            // with that tip.
            var newTbls = xw.MakeDataDefine(start, end, mm, ref tip);
            if (newTbls.Count == 0 || !string.IsNullOrEmpty(tip))
            {
                return Api(new { tbls = new List<string>(), tip = tip });
            }
            var dd = GetDataDomains();
            var tmpTbls = new List<WordTmpTblModel>();
            foreach (var tbl in newTbls)
            {
                ESDBTableWord dbTable = tbl;
                var fldIdx = 0;
                WordTmpTblModel tmpTable = new WordTmpTblModel();
                tmpTable.Name = dbTable.Name;

                // The style is chosen from the data. A table named "simple" is simple. Otherwise,
                // a first field starting with "c_" (for example c_Qty) marks a by-row detail
                // table, and any other table is simple.
                if (dbTable.Name == "simple")
                {
                    tmpTable.Style = CESEnum_TabStyle.simple;
                }
                else
                {
                    if (dbTable.Fields[0].Name.StartsWith("c_")) //简单明细表
                    {
                        tmpTable.Style = CESEnum_TabStyle.byRow;
                    }
                    else
                    {
                        tmpTable.Style = CESEnum_TabStyle.simple;
                    }
                }
                foreach (var fld in dbTable.Fields)
                {
                    ESDBFieldWord dbFld = fld;
                    string tip2compare = "";
                    // Every field name must pass Valid_ObjName; the first invalid name ends the
                    // whole request with its error message.
                    if (!Valid_ObjName(dbFld.Name, ref tip2compare))
                        return Api(-1, tip2compare); //失败处理
                    // Each new field gets a default data type from the data domains; a null result
                    // means Type 0.
                    var idx = GetDftDataType(dd, dbFld.Name);
                    WordTmpFldModel tmpFld = new WordTmpFldModel();
                    tmpFld.Name = dbFld.Name;
                    tmpFld.Type = idx == null ? 0 : idx.Id;
                    tmpTable.Flds.Add(tmpFld);
                    fldIdx++;
                }
                tmpTbls.Add(tmpTable);
            }
            // The document, as processed by MakeDataDefine, is cached under filekey plus "tmp".
            // For example, "abc" becomes "abctmp", so a later step can pick up the processed copy.
            MemoryStream stream = new MemoryStream();
            xw.Save(stream);
            Cache.Set(filekey + "tmp", stream.ToArray());
            return Api(new
            {
                tbls = tmpTbls,
                dds = (from m in dd select new { name = m.Name, id = m.Id }),
            });
        }


        //获取数据域中表字段相似的一个
        private ESDataDomain GetDftDataType(ESDataDomains dds, string fldName)
        {
            ESDataDomain dd;
            // With no domains or an empty field name there is nothing to match, so null is
            // returned and the caller uses type 0.
            if (dds.Count == 0 || string.IsNullOrEmpty(fldName))
            {
                return null;
            }
            // The first domain that fits the name by key type or by type is chosen; if none fits,
            // the first domain in the list is used as the default.
            dd =
                (from m in dds where ESDataDomain.IsFitKeyType(m, fldName) || ESDataDomain.IsFitType(m, fldName) select m).
                    FirstOrDefault();
            if (dd != null)
            {
                return dd;
            }
            return dds[0];
        }
    }
}
