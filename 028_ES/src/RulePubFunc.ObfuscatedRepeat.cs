/*
 * Gathers helpers the rule code shares: naming the temporary and case tables a rule reads,
 * rewriting table and field names inside expressions and join-condition XML, turning a filter
 * definition into SQL WHERE and HAVING text, and loading a user's profile into placeholder-keyed
 * dictionaries. Each rename helper reduces its arguments to comma-separated "old:new" lists and
 * hands them to the one static CESExpresstion instance at the end of the class. The profile loader
 * keys entries as "{" + column name + "}" so they match the cst_SysVar_ constants, and its
 * int-keyed overload translates those keys through GetUserInfoKeyMap.
 */
using System;
using System.Collections.Generic;

using ClESNfs;
using CLDBCommon;
using Newtonsoft.Json.Linq;
using ClESRule;


using System.Xml.Serialization;
using Newtonsoft.Json;
using NPOI.OpenXml4Net.OPC;
using System.Xml;


/// <summary>
/// 系统内部常用函数
/// </summary>
public static class RulePubFunc
{
    /// <summary>
    /// Dots in rtId become underscores under a "t_" prefix. Example with rtId "1.2" and rttId 3:
    /// tbTempTable gives "#t_1_2_repvar_3" on the default DBMS, and a "##" name wrapped by
    /// AddSquareBrackets otherwise. tbThisFormData gives "t_1_2_thisCaseVar_3" with no prefix on
    /// any DBMS, and tbFormVar with dtName "abc" gives "t_sysVar_Case_abc". Any other tabType
    /// throws ESProgException.
    /// </summary>
    public static string GetTabAlias_(enum_fromTableType tabType, string rtId, int rttId = 0, string dtName = "", DBMSTypes DBMSType = DBMSTypes.Default)
    {
        string tableName = "";
        string rtId1 = "t_" + rtId.Replace(".", "_");
        switch (tabType)
        {
            case enum_fromTableType.tbTempTable:
                {
                    //1=报表数据
                    //2=表单数据
                    //3= 打开的数据卡数据(history_input)
                    tableName = (DBMSType != DBMSTypes.Default ? "##" : "#") + rtId1 + "_repvar_" + rttId;
                    if (DBMSType != DBMSTypes.Default)
                        tableName = SqlHelper.AddSquareBrackets(tableName, DBMSType);
                }
                break;
            case enum_fromTableType.tbFormVar:
                {
                    dtName = SqlHelper.RemoveBrackets(dtName, DBMSType); //去掉表的“[]”
                    // An empty dtName yields the bare "t_sysVar_Case", the same name tbRepCase
                    // returns.
                    tableName = "t_sysVar_Case" + (string.IsNullOrEmpty(dtName) ? "" : "_" + dtName);
                }
                break;
            case enum_fromTableType.tbRepCase:
                {
                    tableName = "t_sysVar_Case";
                }
                break;
            case enum_fromTableType.tbThisFormData: //当前任务的数据（用只在线程内有效的临时表）
                {
                    tableName = rtId1 + "_thisCaseVar_" + rttId;
                }
                break;
            default: throw new ESProgException("symbol 未定义");
        }
        return tableName;
    }

    /// <summary>
    /// 修改表达式中表达式中的表名
    /// </summary>
    /// <param name="expr">需修改的表达式</param>
    /// <param name="replaceTableName">表达式中需替换的表名与要替换的表名的映射，用“:”隔开，如果多个（表名1:替换后的表名1,表名2表名2:替换后的表名2... ）</param>
    /// <returns></returns>
    public static string ReplaceTableNameInExpr(string expr, string replaceTableName)
    {
        // A null or empty expr or mapping returns expr untouched; otherwise the mapping goes in as
        // table pairs with empty field pairs, so only table names change.
        if (string.IsNullOrEmpty(expr) || string.IsNullOrEmpty(replaceTableName))
            return expr;

        string retStr = expression.ChangeExpWithNewDtDfNames(replaceTableName, "", expr);
        return retStr;
    }

    /// <summary>
    /// 修改表达式中表达式中的表名
    /// </summary>
    /// <param name="expr">需修改的表达式</param>
    /// <param name="oldTableName">表达式中需修改的表名</param>
    /// <param name="newTableName">新的表名</param>
    /// <returns></returns>
    public static string ReplaceTableNameInExpr(string expr, string oldTableName, string newTableName)
    {
        // Null, empty or identical names return expr; otherwise "A" and "B" are joined as "A:B"
        // for the overload above.
        if (string.IsNullOrEmpty(expr) || string.IsNullOrEmpty(oldTableName) || string.IsNullOrEmpty(newTableName))
            return expr;
        if (oldTableName == newTableName)
            return expr;

        return ReplaceTableNameInExpr(expr, oldTableName + ":" + newTableName);
    }

    /// <summary>
    /// 修改表达式中表达式中的字段名
    /// </summary>
    /// <param name="expr">需修改的表达式</param>
    /// <param name="tableName">需改变的字段，涉及到的表名</param>
    /// <param name="fldNamePairs">需修改的字段名与要替换的字段名的映射，用“:”隔开，如果多个（字段1,字段2:替换后的字段2... ）</param>
    /// <returns></returns>
    public static string ReplaceFldNameInExpr(string expr, string tableName, string fldNamePairs)
    {
        // Each comma piece of fldNamePairs gets the table prefix, so "T" with "a:b,c:d" becomes
        // "T.a:b,T.c:d", passed as field pairs with no table renaming.
        if (string.IsNullOrEmpty(expr) || string.IsNullOrEmpty(tableName) || string.IsNullOrEmpty(fldNamePairs))
            return expr;

        string repFldwithTablePrefix = "";
        string[] itemList = fldNamePairs.Split(',');

        for (int i = 0; i < itemList.Length; i++)
        {
            if (i > 0)
                repFldwithTablePrefix += ",";

            repFldwithTablePrefix += tableName + "." + itemList[i];
        }
        return expression.ChangeExpWithNewDtDfNames("", repFldwithTablePrefix, expr);
    }

    [Obsolete("可用ChangeExpWithNewDtDfNames(”“,fldNamePairsWithTablePrefix, expr); 代替")]
    public static string ReplaceFldNameInExpr(string expr, string fldNamePairsWithTablePrefix)
    {
        if (string.IsNullOrEmpty(expr) || string.IsNullOrEmpty(fldNamePairsWithTablePrefix))
            return expr;

        return expression.ChangeExpWithNewDtDfNames("", fldNamePairsWithTablePrefix, expr);
    }

    /// <summary>
    /// 修改表达式中表达式中的字段名与表名
    /// </summary>
    /// <param name="expr">需修改的表达式</param>
    /// <param name="tableNamePair">需修改的表名与要替换的表名的映射，用“:”隔开，如果多个（表名1:替换后的表名1,表名2表名2:替换后的表名2... ）</param>
    /// <param name="fldNamePairsWithTablePrefix">需修改的带完整前缀的映射（表名.字段1:替换后的字段1,表名.字段2表名2.字段2:替换后的表名2... ）</param>
    /// <returns></returns>
    public static string ReplaceNameInExpr(string expr, string tableNamePair = "", string fldNamePairsWithTablePrefix = "")
    {
        // Skips the rewrite only when both mappings are empty; expr itself is not checked before
        // delegating.
        if (String.IsNullOrEmpty(tableNamePair) && string.IsNullOrEmpty(fldNamePairsWithTablePrefix))
            return expr;

        return expression.ChangeExpWithNewDtDfNames(tableNamePair, fldNamePairsWithTablePrefix, expr);
    }

    /// <summary>
    /// 修改表达式中表达式中的字段名与表名
    /// </summary>
    /// <param name="expr"该参数是参数体系左边的参数></param>
    /// <param name="tableName">右边参数所指的表名（新名字）></param>
    /// <param name="oldTableName">右边参数所指表的旧名(即在子查询中用到的表名)></param>
    /// <param name="fldNamePairs">字段名的映射，用“:”隔开，如果多个（字段1,字段2:替换后的字段2... ）></param>
    /// <returns></returns>
    [Obsolete("该函数功能有限，使用本函数转换，根据参数意义不同，向主调方提供必要数据")]
    public static string ReplaceNameInExpr(string expr, string tableName, string oldTableName = "", string fldNamePairs = "")
    {
        // A call with exactly three string arguments binds to the overload above, since that one
        // needs no default value, so this one is reached only with four arguments or named ones.
        // RedefineRenameParam turns tableName, oldTableName and fldNamePairs into the two mapping
        // strings.
        if (String.IsNullOrEmpty(oldTableName) && string.IsNullOrEmpty(fldNamePairs))
            return expr;

        String replaceDtName = "";
        String replaceFldName = "";
        RedefineRenameParam(ref replaceDtName, ref replaceFldName, tableName, oldTableName, fldNamePairs);
        return expression.ChangeExpWithNewDtDfNames(replaceDtName, replaceFldName, expr);
    }
    /// <summary>
    /// 替换joinCondXml关联字段名称
    /// </summary>
    /// <param name="joinCond"></param>
    /// <param name="tableNamePair"></param>
    /// <param name="fldNamePairsWithTablePrefix"></param>
    public static void ReplaceNameInJoinCondXml(ref string joinCond, string tableNamePair, string fldNamePairsWithTablePrefix)
    {
        // Every child of the root must be an element, as the loop casts each to XmlElement. Each
        // child's left and right attributes get the same mappings and are written back only when
        // the text changed. An empty joinCond returns unchanged.
        System.Xml.XmlDocument doc = new System.Xml.XmlDocument();

        if (string.IsNullOrEmpty(joinCond))
            return;

        doc.LoadXml(joinCond);
        System.Xml.XmlElement root = doc.DocumentElement;
        string exp = "";
        string retExp = "";
        foreach (System.Xml.XmlElement node in root.ChildNodes)
        {
            exp = node.GetAttribute("left");
            retExp = expression.ChangeExpWithNewDtDfNames(tableNamePair, fldNamePairsWithTablePrefix, exp);
            if (retExp != exp)
                node.SetAttribute("left", retExp);

            exp = node.GetAttribute("right");
            retExp = expression.ChangeExpWithNewDtDfNames(tableNamePair, fldNamePairsWithTablePrefix, exp);
            if (retExp != exp)
                node.SetAttribute("right", retExp);
        }
        // Only the root element's OuterXml is returned, so an XML declaration in the input is not
        // carried over.
        joinCond = root.OuterXml;
    }

    /// <summary>
    /// Outputs are reset first, so an empty tableName leaves replaceDtName empty and replaceFldName
    /// as the unprefixed fldNamePairs. With tableName "T", oldTableName "S" and "a:b,c:d" the
    /// results are "S:T" and "T.a:b,T.c:d", the same prefixing ReplaceFldNameInExpr does. The table
    /// pair stays empty when oldTableName is empty or equals tableName.
    /// </summary>
    public static void RedefineRenameParam(ref String replaceDtName, ref String replaceFldName, string tableName, string oldTableName = "", string fldNamePairs = "")
    {
        replaceDtName = "";
        replaceFldName = fldNamePairs;
        if (string.IsNullOrEmpty(tableName))
            return;

        if (!string.IsNullOrEmpty(oldTableName) && oldTableName != tableName)
            replaceDtName = oldTableName + ":" + tableName;

        if (!string.IsNullOrEmpty(fldNamePairs))
            replaceFldName = tableName + "." + fldNamePairs.Replace(",", string.Format(",{0}.", tableName));
    }

    /// <summary>
    /// 用于变频列计算替换表达式函数的传入参数(dtTable.fld:newFld)
    /// 1、改名或者改为新的变频列
    /// </summary>
    /// <param name="item"></param>
    /// <param name="tName"></param>
    /// <param name="oldFldName"></param>
    /// <param name="newFldName"></param>
    public static void ParseChangdFldName(string item, ref string tName, ref string oldFldName, ref string newFldName)
    {
        // Splits at the first ':' and then at the first '.' before it: "T.a:b" gives tName "T",
        // oldFldName "a", newFldName "b". If either separator is missing, IndexOf returns -1 and
        // Substring throws ArgumentOutOfRangeException.
        String strTemp = "";
        int iIndex = item.IndexOf(':');
        strTemp = item.Substring(0, iIndex);
        newFldName = item.Substring(iIndex + 1);

        iIndex = strTemp.IndexOf('.');
        tName = strTemp.Substring(0, iIndex);
        oldFldName = strTemp.Substring(iIndex + 1);
    }

    /// <summary>
    /// Builds the same text but drops the HAVING part.
    /// </summary>
    public static string Filter2WhereClause(IDBAccessor dba, CESType_DataFilterCond filter)
    {
        string having = "";
        return Filter2WhereClause(dba, filter, ref having);
    }

    /// <summary>
    /// Produces WHERE text from CondList_NotWithCount as the return value and HAVING text from
    /// CondList_OnlyCount through having. DBHelper.GetSysDate fills dt by reference, and that date
    /// goes to every condition conversion.
    /// </summary>
    public static string Filter2WhereClause(IDBAccessor dba, CESType_DataFilterCond filter, ref string having)
    {
        DateTime dt = DateTime.Today;
        DateTime dtNow = DateTime.Now;
        DBHelper.GetSysDate(dba, ref dt, ref dtNow);
        string prefix = "";
        int i = 0;
        int recordNum = filter.CondList_NotWithCount.Count;

        cESParams paramns = new cESParams();
        string retFilter = "";
        String itemStr = "";
        foreach (CESType_DataFilterCondItem item in filter.CondList_NotWithCount)//设置过滤条件
        {
            // An empty Logic is written back as "and" on the caller's item, so this call changes
            // the filter.
            if (string.IsNullOrEmpty(item.Logic))
                item.Logic = "and";

            prefix = " or "; //不再支持以前条件只有2个的情况

            // One paramns collection is passed by ref to every condition and is only applied by
            // MakeSql to the joined text at the end.
            itemStr = SqlHelper.gra(item, ref paramns, prefix, dt, dba.DBMSType);
            retFilter += item.LeftBracket;
            retFilter += itemStr;
            retFilter += item.RightBracket;

            // An item's Logic joins it to the next item, and the last item's Logic adds nothing:
            // A(and), B(or), C gives "A and B or C", with brackets only where items supply them.
            if (i != recordNum - 1)
                retFilter = retFilter + " " + (item.Logic == "" ? "and" : item.Logic) + " ";
            i++;
        }

        string strTmp = "";
        having = "";
        i = 0;
        recordNum = filter.CondList_OnlyCount.Count;

        foreach (CESType_DataFilterCondItem item in filter.CondList_OnlyCount)//设置过滤条件
        {
            if (string.IsNullOrEmpty(item.Logic))
                item.Logic = "and";

            strTmp = "";
            // TName "T", FName "F" and v ">3" give count(T.F)>3, with names bracketed by
            // AddSquareBrackets. v is appended right after count(...), so it must hold the
            // comparison. These parts join like the WHERE part but do not pass through MakeSql.
            if (!string.IsNullOrEmpty(item.TName))
                strTmp = SqlHelper.AddSquareBrackets(item.TName, dba.DBMSType) + ".";

            strTmp = strTmp + SqlHelper.AddSquareBrackets(item.FName, dba.DBMSType);

            having = having + item.LeftBracket;
            having = having + string.Format("count({0}){1}", strTmp, item.v);
            having = having + item.RightBracket;

            if (i != recordNum - 1)
                having = having + " " + item.Logic + " ";
            i++;
        }

        // With no non-count conditions the return is empty even when having was filled, so callers
        // must read having on its own.
        if (string.IsNullOrEmpty(retFilter))
            return "";

        // The clause is wrapped in parentheses so it combines with other predicates as one unit.
        retFilter = "(" + SqlHelper.MakeSql(retFilter, paramns, dba.DBMSType,"",false,false) + ")";

        return retFilter;
    }

    /// <summary>
    /// replaceDtName is one "old:new" pair, and old is replaced with new in dtNames by
    /// Pubfunc.f_replaceItemInList. Without a ':', items[1] throws IndexOutOfRangeException; text
    /// after a second ':' is ignored.
    /// </summary>
    public static void ChangDtNameWithNewOne_(ref string dtNames, string replaceDtName)
    {
        if (string.IsNullOrEmpty(replaceDtName))
            return;

        string oldDtName = "";
        string newDtName = "";
        string[] items = replaceDtName.Split(':');
        oldDtName = items[0];
        newDtName = items[1];

        Pubfunc.f_replaceItemInList(oldDtName, newDtName, ref dtNames);
    }

    /// <summary>
    /// Loads the user's profile into hUserInfo, reusing it when it already holds the same user.
    /// userId 0 leaves the dictionary untouched unless getCurrentDate is set. It is then cleared
    /// and given only the date as "yyyy-MM-dd", the current DateTime and a Pubfunc.GetTimeStamp
    /// value.
    /// </summary>
    public static void f_getUserInfo(ref Dictionary<string, object> hUserInfo, IDBAccessor dba, int userId, bool getCurrentDate = false, string sesId = "")
    {
        if (userId == 0)
        {
            if (!getCurrentDate)
                return;

            hUserInfo.Clear();
            hUserInfo.Add(cst_SysVar_currentDate, DateTime.Now.ToString("yyyy-MM-dd"));
            hUserInfo.Add(cst_SysVar_currentDateTime, DateTime.Now);
            hUserInfo.Add(cst_SysVar_timeStamp, Pubfunc.GetTimeStamp());
            return;
        }

        bool isUserHasBeafore = false;
        // The dictionary counts as loaded when its "{userId}" text equals userId. A loaded user
        // without a date request returns at once. With one, only the two date entries are removed
        // so the query can add them again, and the profile columns are not requested. Anything
        // else is cleared for a full load.
        if (hUserInfo.Count > 0 && hUserInfo.ContainsKey(RulePubFunc.cst_SysVar_userId) && hUserInfo[RulePubFunc.cst_SysVar_userId].ToString() == userId.ToString())
        {
            isUserHasBeafore = true;
        }

        if (isUserHasBeafore && !getCurrentDate)
            return;

        if (isUserHasBeafore)
        {
            hUserInfo.Remove(RulePubFunc.cst_SysVar_currentDate);
            hUserInfo.Remove(RulePubFunc.cst_SysVar_currentDateTime);
        }
        else
            hUserInfo.Clear();

        //先获取用户基本信息
        BOTable bot = new BOTable();
        bot.JoinTrans(dba);
        bot.SetTableName("ES_v_sysVar_User1");
        bot.AddField("userId", ESDataTypes.ftInt);
        if (!isUserHasBeafore)
        {
            bot.AddField("vUserName");
            bot.AddField("vUserLogin");
            bot.AddField("vDeptNo");
            bot.AddField("vDept");
            bot.AddField("vDeptFullName");
            bot.AddField("vOrg");
            bot.AddField("vOrgNo");
            bot.AddField("vOrgFullName");
            bot.AddField("vUserDisp");
            bot.AddField("vUserMobilePhone");
            bot.AddField("vUserPwd");
        }
        bot.FldNames();
        if (getCurrentDate)//只取日期而且还是当天如此可省略在取
        {
            bot.AddField("vDate", ESDataTypes.ftDate);
            bot.AddField("vNow", ESDataTypes.ftDateTime);
            bot.AddField("vTimeStamp");
        }

        bot.SetFilter("userId", userId);
        IESRecordset rsTmp = bot.GetRs(false);
        // A null recordset carries the query error on bot.ErrInfo; a query with no row means the
        // user does not exist.
        if (rsTmp == null)
            throw new ESProgException(bot.ErrInfo.ErrDescription);

        if (rsTmp.eof)
        {
            throw new ESUserInputException(ErrPubInfo.ERR_USERID_NOT_EXIST);
        }

        //不能使用小写，因为已经修改的应用ES_v_sysVar_User，可能结果有变化
        string key = "";
        for (int i = 0; i < rsTmp.fieldCount; i++)
        {
            // Column vUserName becomes key "{vUserName}", equal to cst_SysVar_userName. Existing
            // keys are never overwritten, which is why the date keys were removed first for a
            // loaded user.
            key = "{" + rsTmp.fieldName[i] + "}";
            if (!hUserInfo.ContainsKey(key))
                hUserInfo.Add(key, rsTmp.fields[i]);

            //SM4加密后的用户密码如果是以16进制存储的话是以字母开头
            if (key == cst_SysVar_userPwd)
            {
                // A non-empty value stays as stored only when it is 32 characters long and
                // contains at least one character matched by [0-9a-f] ignoring case. Any other
                // value is decrypted with DBHelper.DecryptSM4 and replaces the entry.
                string password = hUserInfo[key].ToString();
                if (!string.IsNullOrEmpty(password))
                {
                    if (password.Length != 32 || !System.Text.RegularExpressions.Regex.IsMatch(password, "[0-9a-f]", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                    {
                        password = DBHelper.DecryptSM4(password, "");
                        hUserInfo[key] = password;
                    }
                }
            }
        }

        rsTmp.Dispose();
        // A loaded user keeps the work departments, agent name and combined name from the earlier
        // load, so the method stops here.
        if (isUserHasBeafore)
            return;

        bot.SetTableName("ES_v_UserRole");
        bot.AddField("UserId", ESDataTypes.ftInt);
        bot.AddField("DeptName");
        bot.SetFilter("UserId", userId);
        // Each DeptName row is appended to vUserWorkDept with Pubfunc.f_appItemToList; a user with
        // no role rows gets an empty string.
        if (!bot.GetList(true, "DeptName"))
            throw new ESProgException(bot.ErrInfo.ErrDescription);

        string vUserWorkDept = "";
        for (int i = 0; i < bot.RecordNum; i++)
        {
            Pubfunc.f_appItemToList(bot.GetFldText("DeptName", i), ref vUserWorkDept);
        }
        hUserInfo.Add(cst_SysVar_userWorkDept, vUserWorkDept);

        // The session is read only for a non-empty sesId other than "a00000", compared ordinally.
        // A session id with no row throws the same user-not-found error.
        if (!string.IsNullOrEmpty(sesId) && string.CompareOrdinal(sesId, "a00000") != 0)
        {
            bot = new BOTable();
            bot.JoinTrans(dba);
            bot.SetTableName("ES_v_SessionUser");
            bot.AddField("SesId");
            bot.AddField("AgentName");
            bot.SetFilter("SesId", sesId);
            rsTmp = bot.GetRs(false);
            if (rsTmp == null)
                throw new ESProgException(bot.ErrInfo.ErrDescription);

            if (rsTmp.eof)
            {
                throw new ESUserInputException(ErrPubInfo.ERR_USERID_NOT_EXIST);
            }
            hUserInfo.Add(cst_SysVar_userAgentName, rsTmp.fieldsText("AgentName", ""));
            rsTmp.Dispose();
        }

        if(!hUserInfo.ContainsKey(cst_SysVar_userNameOrAgentName))
            hUserInfo.Add(cst_SysVar_userNameOrAgentName, "");

        // The combined name is the session's agent name when that is non-empty, and the vUserName
        // value otherwise.
        if (hUserInfo.ContainsKey(cst_SysVar_userAgentName) && hUserInfo[cst_SysVar_userAgentName] != null && !string.IsNullOrEmpty(hUserInfo[cst_SysVar_userAgentName].ToString()))
        {
            hUserInfo[cst_SysVar_userNameOrAgentName] = hUserInfo[cst_SysVar_userAgentName];
        }
        else
        {
            hUserInfo[cst_SysVar_userNameOrAgentName] = hUserInfo[cst_SysVar_userName];
        }
    }

    /// <summary>
    /// 获消息定义中用户常用变量取到值
    /// </summary>
    /// <param name="hUserInfo"></参数1 用户信息.带系统标识></param>
    /// <param name="hUserInfoByName"></参数2 用户信息.带用户信息名称></param>
    /// <param name="dba"></param>
    /// <param name="userId"></param>
    /// <param name="getCurrentDate"></param>
    /// <param name="sesId"></param>
    public static void f_getUserInfo(ref Dictionary<int, object> hUserInfo, ref Dictionary<string, object> hUserInfoByName, IDBAccessor dba, int userId, bool getCurrentDate = false, string sesId = "")
    {
        // Loads into a fresh case-insensitive dictionary, returns that same instance as
        // hUserInfoByName, and copies into hUserInfo only keys known to GetUserInfoKeyMap, keyed
        // by the int of their Enum_esSysStd. Since the temporary dictionary starts empty, the
        // inner call never takes its loaded-user shortcut. "{userId}", "{vUserPwd}", "{vOrgNo}"
        // and "{vTimeStamp}" have no mapping and appear only in hUserInfoByName. hUserInfo is not
        // cleared, so an id it already holds makes Add throw ArgumentException.
        Dictionary<string, Enum_esSysStd> hUserInfoKey = new Dictionary<string, Enum_esSysStd>();
        hUserInfoKey = GetUserInfoKeyMap();
        Dictionary<string, object> hUserInfoTmp = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        f_getUserInfo(ref hUserInfoTmp, dba, userId, getCurrentDate, sesId);

        hUserInfoByName = hUserInfoTmp;

        foreach (string item in hUserInfoTmp.Keys)
        {
            if (hUserInfoKey.ContainsKey(item))
            {
                hUserInfo.Add((int)hUserInfoKey[item], hUserInfoTmp[item]);
            }
        }
    }

    /// <summary>
    /// Built anew on each call as a case-insensitive map of 14 placeholders; it decides which
    /// profile entries reach the int-keyed dictionary.
    /// </summary>
    private static Dictionary<string, Enum_esSysStd> GetUserInfoKeyMap()
    {
        Dictionary<string, Enum_esSysStd> hUserInfoKey = new Dictionary<string, Enum_esSysStd>(StringComparer.OrdinalIgnoreCase);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_currentDate, Enum_esSysStd.esCurrentDate);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_currentDateTime, Enum_esSysStd.esCurrentDateTime);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userDeptId, Enum_esSysStd.esUserDeptId);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userDept, Enum_esSysStd.esUserDept);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userOrg, Enum_esSysStd.esuserOrg);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userName, Enum_esSysStd.esuserName);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userDisp, Enum_esSysStd.esUserDisp);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userLogin, Enum_esSysStd.esUserLogin);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userDeptFullName, Enum_esSysStd.esDeptFullName);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userOrgFullName, Enum_esSysStd.esUserOrgFullName);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userMobilePhone, Enum_esSysStd.esUserMobilePhone);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userAgentName, Enum_esSysStd.esUserAgentName);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userWorkDept, Enum_esSysStd.esUserWorkDept);
        hUserInfoKey.Add(RulePubFunc.cst_SysVar_userNameOrAgentName, Enum_esSysStd.esUserNameOrAgentName);

        return hUserInfoKey;
    }

    /// <summary>
    /// A linear reverse lookup: returns the placeholder whose enum value as int equals buildInId,
    /// or an empty string when none matches.
    /// </summary>
    public static string getUserInfoKey(int buildInId)
    {
        Dictionary<string, Enum_esSysStd> hUserInfoKey = GetUserInfoKeyMap();
        string key = "";
        foreach (string item in hUserInfoKey.Keys)
        {
            if ((int)hUserInfoKey[item] == buildInId)
            {
                key = item;
                break;
            }
        }
        return key;
    }

    /// <summary>
    /// These brace-wrapped values must equal "{" + view column name + "}", because f_getUserInfo
    /// builds its keys that way and looks entries up through these constants.
    /// </summary>
    public static readonly string cst_SysVar_userId = "{userId}";
    public static readonly string cst_SysVar_userName = "{vUserName}";
    public static readonly string cst_SysVar_userLogin = "{vUserLogin}";
    public static readonly string cst_SysVar_userDisp = "{vUserDisp}";
    public static readonly string cst_SysVar_userDept = "{vDept}";
    public static readonly string cst_SysVar_userWorkDept = "{vUserWorkDept}";
    public static readonly string cst_SysVar_userDeptId = "{vDeptNo}";
    public static readonly string cst_SysVar_userOrg = "{vOrg}";
    public static readonly string cst_SysVar_userOrgNo = "{vOrgNo}";
    public static readonly string cst_SysVar_currentDate = "{vDate}";
    public static readonly string cst_SysVar_currentDateTime = "{vNow}";
    public static readonly string cst_SysVar_RepFillTime = "{vRepTime}";
    public static readonly string cst_SysVar_RepRevLastTime = "{vRepLTime}";
    public static readonly string cst_SysVar_RepFillDate = "{vRepDate}";
    public static readonly string cst_SysVar_RepRevLastDate = "{vRepLDate}";
    public static readonly string cst_SysVar_currentTask = "{vTask}";
    public static readonly string cst_SysVar_userPwd = "{vUserPwd}";
    public static readonly string cst_SysVar_timeStamp = "{vTimeStamp}";
    public static readonly string cst_SysVar_RepState = "{vRepState}";
    public static readonly string cst_SysVar_RepLockState = "{vRepLockState}";
    public static readonly string cst_SysVar_userMobilePhone = "{vUserMobilePhone}";
    public static readonly string cst_SysVar_userAgentName = "{vUserAgentName}";
    public static readonly string cst_SysVar_userDeptFullName = "{vDeptFullName}";
    public static readonly string cst_SysVar_userOrgFullName = "{vOrgFullName}";
    public static readonly string cst_SysVar_userNameOrAgentName = "{vUserNameOrAgentName}";
    public static readonly string cst_Constant_NULL = "NULL";
    public static readonly string cst_Rule_input = "@@input.";
    public static readonly string cst_Rule_sms = "@@sms.";
    public static readonly string cst_SysTab_Repcases = "ES_RepCase";
    public static readonly string cst_SysFld_AppId = "[AppId]";
    public static readonly string cst_SysVar_RcId = "<rcid>";
    public static readonly string cst_SysVar_Rc1 = "<rc1>";
    public static readonly string cst_SysVar_RtId = "<rtid>";
    public static readonly string cst_SysVar_AppId = "<AppId>";
    public static readonly string cst_SysVar_tmpName = "{vTmpName}";
    public static readonly string cst_SysVar_caseDesc = "{vDesc}";
    public static readonly string cst_SysVar_CreBy = "{vCreBy}";
    public static readonly string cst_SysVar_userTodo = "{vUserTodo}";
    public static readonly string cst_SysVar_DlDate = "{vDlDate}";
    public static readonly string cst_SysVar_ComBy = "{vComBy}";
    public static readonly string cst_SysVar_NextTask = "{vNextTask}";
    public static readonly string cst_SysVar_NextUser = "{vNextUser}";
    public static readonly string cst_SysVar_QryRowCnt = "{vQryRowCnt}";
    public static readonly string cst_SysVar_QryDataDetail = "{vQryDataDetail}";
    public static readonly string cst_SysVar_WebApiBody = "WebApi.Body";
    public static readonly string cst_SysVar_Starter = "{vStarter}";

    /// <summary>
    /// Every rename helper calls its ChangeExpWithNewDtDfNames with table pairs, field pairs and
    /// the expression, in that order.
    /// </summary>
    private static CESExpresstion expression = new CESExpresstion();
}
