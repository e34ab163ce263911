/*
 * Turns the tables built in the constructor, plus field metadata from the database, into options
 * XML for the expression editor's suggestions. Every builder creates elements from the shared
 * xmlDoc. "type" elements form a category tree whose key attribute records the path of names, and
 * "option" elements carry a syntax string and a description. GetOptions assembles the general tree
 * from pFuncDef, _synTax, expOptionExists and fixed system-variable ids. GetOptions_DT and
 * GetOptions_rtts query a view through BOTable and list one table's fields or a runtime's fields,
 * each with type-specific function suggestions. GetSysVar returns system-variable display names
 * and their engine keys as two parallel lists.
 */
using System;
using System.Collections.Generic;
using System.IO;          //流式文件
using System.Xml;
using ClESRule;
using CLDBCommon;

public partial class cExpressionWrapper : ESBaseObj
{
    #region xmloptions

    /// <summary>
    /// 获取options
    /// </summary>
    /// <returns></returns>
    public string GetOptions()
    {
        // The root is never appended to xmlDoc; it is returned as serialized text, and its
        // children appear in the order they are added below.
        System.Xml.XmlElement s_e = xmlDoc.CreateElement("options");
        //定义可用函数
        definedXmlElementFuncDef(ref s_e);
        //语法规则
        definedXmlElementSynTax(ref s_e);
        //传入变量
        if (expOptionExists.hasInputVar)
        {
            // The input-variable category is added only when expOptionExists allows it. It gets a
            // type node but no options.
            addXmlNodeType(ref s_e, 6393, Enum_expOptFlag.esInput);
        }
        //prop类型系统变量
        definedXmlElementSysVar(ref s_e);
        //函数类型系统变量
        definedXmlElementSysFuncVar(ref s_e);

        return s_e.OuterXml;
    }

    /// <summary>
    /// 定义IntelliSense可用实体
    /// </summary>
    private void definedXmlElementFuncDef(ref XmlElement s_e)
    {
        // All function categories hang under one node named by text 6200.
        var grandparentElement = addXmlNodeType(ref s_e, 6200, Enum_expOptFlag.esOther);
        String sFuncType = "";
        String sFuncRemark = "";
        String sSyntax = "";
        var paraParentDict = new Dictionary<string, XmlElement>();
        XmlElement ele = null;
        // pFuncDef is read in full, and the constructor fills all 81 of its slots.
        for (int i = 0; i < pFuncDef.Length; i++)
        {
            sFuncType = pFuncDef[i].FuncType;
            sSyntax = pFuncDef[i].Syntax;
            sFuncRemark = pFuncDef[i].Remark;
            // The dictionary keeps one node per category text, so entries of the same category
            // join that node even when they are not adjacent in the array.
            if (paraParentDict.ContainsKey(sFuncType))
            {
                ele = paraParentDict[sFuncType];
            }
            else
            {
                ele = this.addXmlNodeType(ref grandparentElement, sFuncType, Enum_expOptFlag.esOther);
                paraParentDict.Add(sFuncType, ele);
            }
            this.addXmlNodeOpt(ref ele, sSyntax, sFuncRemark);
        }
    }

    private XmlElement addXmlNodeType(ref XmlElement s_e, int nameId, Enum_expOptFlag flag = Enum_expOptFlag.esOther)
    {
        return addXmlNodeType(ref s_e, GetErrMsg(nameId), flag);
    }

    private XmlElement addXmlNodeType(ref XmlElement s_e, string name, Enum_expOptFlag flag = Enum_expOptFlag.esOther)
    {
        // Keys chain names into a path: a child of the options root gets "/A/", and a child of
        // that type gets "/A/B/". A parent that is not a "type" element restarts the path at "/".
        string parentKey = "/";
        if (s_e != null && s_e.Name == "type")
        {
            parentKey = s_e.GetAttribute("key");
        }

        var _e = this.addXmlNodeType(name, flag, parentKey);
        // With a null parent, the new type node is returned detached.
        if (s_e != null)
        {
            s_e.AppendChild(_e);
        }
        return _e;
    }

    private XmlElement addXmlNodeType(string name, Enum_expOptFlag flag = Enum_expOptFlag.esOther, string parentKey = "/")
    {
        XmlElement _e = xmlDoc.CreateElement("type");
        string sParentKey = parentKey;
        string sKey = sParentKey + name + "/";
        _e.SetAttribute("name", name);
        _e.SetAttribute("key", sKey);
        // The flag is stored as its integer value.
        _e.SetAttribute("flag", ((int)flag).ToString());
        return _e;
    }

    private XmlElement addXmlNodeOpt(ref XmlElement s_e, string syntax, string remark = "")
    {
        XmlElement _e = xmlDoc.CreateElement("option");
        s_e.AppendChild(_e);
        _e.SetAttribute("syntax", syntax);
        _e.SetAttribute("desc", remark);
        return _e;
    }

    private XmlElement addXmlNodeOpt(ref XmlElement s_e, int syntaxId, string remark = "")
    {
        return this.addXmlNodeOpt(ref s_e, GetErrMsg(syntaxId), remark);
    }

    //定义校验语法
    private void definedXmlElementSynTax(ref XmlElement s_e)
    {
        XmlElement s_ee = addXmlNodeType(ref s_e, 6599, Enum_expOptFlag.esOther);
        var mParentDict = new Dictionary<string, XmlElement>();

        XmlElement ele = null;
        string sType = "";
        string sSyntax = "";
        string[] ss = null;
        for (int i = 0; i < _synTax.Length; i++)
        {
            // The loop stops at the first empty syntax. DefFunDefs fills all 15 slots, so every
            // entry is read.
            if (String.IsNullOrEmpty(_synTax[i].Syntax))
            {
                return;
            }
            sType = _synTax[i].FuncCat;
            sSyntax = _synTax[i].Syntax;
            if (mParentDict.ContainsKey(sType))
            {
                ele = mParentDict[sType];
            }
            else //定义左节点
            {
                ele = this.addXmlNodeType(ref s_ee, sType, Enum_expOptFlag.esOther);
                mParentDict.Add(sType, ele);
            }
            //定义
            ss = sSyntax.Split('|'); //多语法下分割
            for (int kk = 0; kk < ss.Length; kk++)
            {
                //定义右节点
                this.addXmlNodeOpt(ref ele, ss[kk]);
            }

        }
    }



    //定义系统变量
    private void definedXmlElementSysVar(ref XmlElement s_e)
    {
        // System variables are listed by their display text, and the expOptionExists flags decide
        // which groups appear.
        XmlElement s_ee = addXmlNodeType(ref s_e, 6318, Enum_expOptFlag.esOther);

        if (expOptionExists.hasSysVar_User)
        {
            addXmlNodeOpt(ref s_ee, 6320);    //"用户名称",
            addXmlNodeOpt(ref s_ee, 6335);    //"用户登录名",
            addXmlNodeOpt(ref s_ee, 6580);    //"用户显示名",
            addXmlNodeOpt(ref s_ee, 6321);    //"用户部门",
            addXmlNodeOpt(ref s_ee, 6379);    //"用户工作部门",
            addXmlNodeOpt(ref s_ee, 6326);    //"用户部门编码",
            addXmlNodeOpt(ref s_ee, 6338);    //"用户部门全路径",
            addXmlNodeOpt(ref s_ee, 6332);    //"用户公司",
            addXmlNodeOpt(ref s_ee, 6339);    //"用户公司全路径",
            addXmlNodeOpt(ref s_ee, 6591);    //"用户手机号",
            addXmlNodeOpt(ref s_ee, 6592);    //"委托代理人名称",
            addXmlNodeOpt(ref s_ee, 6344);    //"用户或委托代理人名称"
        }
        if (expOptionExists.hasSysVar_CurrentForm)
        {
            addXmlNodeOpt(ref s_ee, 6336);    //"表单名称"  cst_SysVar_CurrentForm
            addXmlNodeOpt(ref s_ee, 6395);    //minor还有一个表单对应这个rpt cst_SysVar_MinorTabName
        }
        // Current date and current date-time are offered in every case.
        addXmlNodeOpt(ref s_ee, 6322);    //"当前日期" cst_SysVar_currentDate
        addXmlNodeOpt(ref s_ee, 6323);    //"当前日期时间" cst_SysVar_currentDateTime
        if (expOptionExists.hasDT_SysVar_Rep)
        {
            addXmlNodeOpt(ref s_ee, 6333);    //"前端表表名" cst_SysVar_DtName
            addXmlNodeOpt(ref s_ee, 6334);    //"前端表别名" cst_SysVar_DtNick
            addXmlNodeOpt(ref s_ee, 6328);    //"前端表关键字段名" cst_SysVar_KeyFldName
            addXmlNodeOpt(ref s_ee, 6329);    //"前端表关键字值" cst_SysVar_KeyFldValue
            addXmlNodeOpt(ref s_ee, 6584, GetErrMsg(6195));    //报表中需要过滤的表名[前端表表名], 在弹窗显示时，与PassValue单向绑定，作为弹窗过滤条件 //cst_SysVar_NewDtName
            addXmlNodeOpt(ref s_ee, 6504, GetErrMsg(6505));    //报表中触发该报表的行序号  //cst_SysVar_DtRow
        }


        //webapi
        if (expOptionExists.hasSysVar_WebApi)
        {
            // Unlike the other options, this one uses the engine constant itself as its syntax
            // rather than a looked-up text.
            addXmlNodeOpt(ref s_ee, RulePubFunc.cst_SysVar_WebApiBody);  //webApi  接口body
        }

    }

    /// <summary>
    /// Always adds the same two system-function options, with no flag check.
    /// </summary>
    private void definedXmlElementSysFuncVar(ref XmlElement s_e)
    {
        //系统函数
        XmlElement s_ee = addXmlNodeType(ref s_e, 6579, Enum_expOptFlag.esOther);
        addXmlNodeOpt(ref s_ee, 6574);    //"工作台页签的保存与删除接口" webApi  工作台页签的保存与删除接口
        addXmlNodeOpt(ref s_ee, 6578);    //"系统缓存键值更改接口" webApi  系统缓存键值更改接口
    }


    /// <summary>
    /// 获取表级<Options>	/获取表达式控件Options
    /// </summary>
    /// <param name="tabName"></param>
    /// <returns></returns>
    public string GetOptions_DT(string tabName)
    {
        BOTable tb = new BOTable();
        tb.SetTableName("ES_v_DataField");
        tb.Connect(this._stateInfo, "", "", "");
        tb.AddField("DtName", ESDataTypes.Char);
        tb.AddField("FldName", ESDataTypes.Char);
        tb.AddField("BaseType", ESDataTypes.Integer);
        tb.AddField("DataType", ESDataTypes.Char);
        tb.AddField("BuiltIn", ESDataTypes.Integer);
        tb.AddField("IsView", ESDataTypes.Integer);
        tb.AddField("DsId", ESDataTypes.Integer);
        tb.AddField("IfCanMap", ESDataTypes.Integer);
        tb.AddField("IsVirtual", ESDataTypes.Integer);
        tb.AddField("IsWebApi", ESDataTypes.Integer);
        tb.ClearValuesAndFilter();
        // Only the non-virtual fields of the named table are listed.
        tb.SetFilter("DtName", tabName);
        tb.SetFilter("IsVirtual", 0);
        bool blGet = tb.GetList(false, "fldName,baseType,dataType,builtIn,isView,dsId,ifCanMap,IsWebApi");
        if (!blGet)
        {
            // On failure, the caller gets an empty string and error 6250 carrying BOTable's text.
            this.SetErr(6250, tb.ErrDescription);
            return "";
        }
        // The root is a detached type node named "<tabName>", with key "/<tabName>/" and the
        // data-table flag.
        var s_e = addXmlNodeType("<" + tabName + ">", Enum_expOptFlag.esDataTable, "/");

        bool blSkipAdd = false;

        //预先处理表影响全局的情况
        {
            // Only the first row is examined. A view, a web API source, a built-in table, or a
            // data-source table that cannot be mapped sets blSkipAdd; with no rows, blSkipAdd
            // stays false.
            for (int i = 0; i < tb.RecordNum; i++)
            {
                if (i == 0)
                {
                    blSkipAdd = tb.GetFldValue<int>("IsView", i) != 0;
                    if (!blSkipAdd)
                    {
                        blSkipAdd = tb.GetFldValue<int>("IsWebApi", i) != 0;
                    }

                    if (!blSkipAdd)
                    {
                        blSkipAdd = tb.GetFldValue<int>("builtIn", i) > 0;
                    }
                    if (!blSkipAdd)
                    {
                        // A dsId above 0 alone does not skip the table; it is skipped only when
                        // ifCanMap is also 0.
                        if (tb.GetFldValue<int>("dsId", i) > 0)
                        {
                            blSkipAdd = tb.GetFldValue<int>("ifCanMap", i) == 0;
                        }
                    }
                }

            }


        }

        string szFldName = "";
        for (int i = 0; i < tb.RecordNum; i++)
        {
            // Each field becomes "tabName.FldName", with a remark built from text 6300 and the
            // field's DataType.
            szFldName = string.Format("{0}.{1}", tabName, tb.GetFldText("FldName", i));
            addXmlFldNodeValue(ref s_e, szFldName, (CESEnum_BaseType)tb.GetFldValue<int>("BaseType", i), string.Format(" {0}: {1}", GetErrMsg(6300), tb.GetFldText("DataType", i)));
        }

        //扩展
        if (expOptionExists.hasDT_SysVar_Rep)
        {
            // The six bracketed forms "name[tabName]" added here have the shape checkDtInsExp
            // parses, taking the table name from between '[' and the last character.
            if (!blSkipAdd)
            {
                string pInputValue = tabName.Trim();
                {
                    addXmlNodeOpt(ref s_e, String.Format("{0}[{1}]", GetErrMsg(6333), pInputValue));
                    addXmlNodeOpt(ref s_e, String.Format("{0}[{1}]", GetErrMsg(6334), pInputValue));
                    addXmlNodeOpt(ref s_e, String.Format("{0}[{1}]", GetErrMsg(6328), pInputValue));
                    addXmlNodeOpt(ref s_e, String.Format("{0}[{1}]", GetErrMsg(6329), pInputValue));
                    addXmlNodeOpt(ref s_e, String.Format("{0}[{1}]", GetErrMsg(6584), pInputValue), GetErrMsg(6195));
                    addXmlNodeOpt(ref s_e, String.Format("{0}[{1}]", GetErrMsg(6504), pInputValue), GetErrMsg(6505));
                }
            }
        }


        return s_e.OuterXml;
    }


    private void addXmlFldNodeValue(ref XmlElement s_e, string fldExpr, CESEnum_BaseType type, string remark = "")
    {

        // The field option itself is the parent of its function suggestions, so they nest one
        // level under it.
        XmlElement _e = this.addXmlNodeOpt(ref s_e, fldExpr, remark);
        switch (type)
        {
            // Each suggestion wraps the field in a function text, so a number field gets five
            // options of the form "fn(field)".
            case CESEnum_BaseType.esBaseTypeNum:
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6400), fldExpr)); //绝对值:=abs(e1)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6401), fldExpr)); //所在值指定位数向上取整:=ceil(e1,1)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6402), fldExpr)); //求自然指数:=exp(e1)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6403), fldExpr)); //所在值指定位数向下取整:=floor(e1,1)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6412), fldExpr)); //四舍五入:=round(e1,1)

                break;
            case CESEnum_BaseType.esBaseTypeDate:
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6407), fldExpr)); //载取所在月的最后天:=dateend(3.DateEnd,monthend)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6408), fldExpr)); //处理yearweek:=GetYearWeek(3.DateEnd),WEEK(3.DateEnd)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6409), fldExpr)); //月取第几周:=GetMonthWeek(3.DateEnd)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6410), fldExpr)); //取所在月第几周的开始:=datestart(3.DateEnd,monthweek,2)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6406), fldExpr)); //获取所在月份对应的季度:=Yearquarter(3.DateEnd)
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(6405), fldExpr)); //取日所在季度的开始或结束:=datestart(3.DateEnd,yearquarter,2)
                // The date rounding option carries a second argument, text 6420, after the field.
                addXmlNodeOpt(ref _e, String.Format("{0}({1},{2})", GetErrMsg(6412), fldExpr, GetErrMsg(6420))); //四舍五入:=round(e1,'ent'或者'Y')
                break;
            case CESEnum_BaseType.esBaseTypePic:
            case CESEnum_BaseType.esBaseTypeLink:
                addXmlNodeOpt(ref _e, String.Format("{0}({1})", GetErrMsg(87601), fldExpr));
                break;


            // Other base types get only the field option.
            default:
                break;
        }


    }

    /// <summary>
    /// 定义<Options>	/获取所有表达式控件Options
    /// </summary>
    /// <returns></returns>
    public string GetOptions_rtts(string rtId, bool createOnly = false, bool createFldOnly = false)
    {
        BOTable tb = new BOTable();
        tb.Connect(this._stateInfo, "", "", "");
        tb.SetTableName("ES_v_Rtfs");
        tb.AddField("RtId", ESDataTypes.Char);
        tb.AddField("State", ESDataTypes.Integer);
        tb.AddField("DtName", ESDataTypes.Char);
        tb.AddField("FldName", ESDataTypes.Char);
        tb.AddField("BaseType", ESDataTypes.Integer);
        tb.AddField("DataType", ESDataTypes.Char);
        tb.AddField("DataRng", ESDataTypes.Char);
        tb.AddField("IsVirtual", ESDataTypes.Integer);
        tb.ClearValuesAndFilter();
        // Lists the fields of one runtime. createOnly keeps rows with State 1, and createFldOnly
        // drops virtual fields.
        tb.SetFilter("RtId", rtId);

        if (createOnly)
        {
            tb.SetFilter("State", 1);
        }

        if (createFldOnly)
        {
            tb.SetFilter("IsVirtual", 0);
        }

        // Rows are grouped below by comparing DtName with the previous row, so each table's fields
        // must arrive together. The last argument lists DtName,FldName.
        bool blGet = tb.GetList(false, "DtName,FldName,BAseType,DataType,DataRng", "DtName,FldName");
        if (!blGet)
        {
            // A failed query sets error 6252 and returns an empty string.
            this.SetErr(6252, tb.ErrDescription);
            return "";
        }
        var s_e = addXmlNodeType("<" + GetErrMsg(6319) + ">", Enum_expOptFlag.esRttsInThisRpt, "/");

        string cur_dtName = "";
        string tmpDtName = "";
        string fldFullName = "";
        System.Xml.XmlElement tmpDtElement = null;
        for (int i = 0; i < tb.RecordNum; i++)
        {
            cur_dtName = tb.GetFldText("DtName", i);
            // A new table node starts whenever DtName changes, so rows of one table that are not
            // consecutive would produce several nodes for it.
            if (cur_dtName != tmpDtName)
            {
                tmpDtElement = addXmlNodeType(ref s_e, cur_dtName, Enum_expOptFlag.esRttsInThisRpt);
                tmpDtName = cur_dtName;
            }

            // Full names take the form "text6319.DtName.FldName", with three dot-separated parts.
            fldFullName = String.Format("{0}.{1}.{2}", GetErrMsg(6319), tb.GetFldText("DtName", i), tb.GetFldText("FldName", i));
            addXmlFldNodeValue(ref tmpDtElement, fldFullName, (CESEnum_BaseType)tb.GetFldValue<int>("BaseType", i));
        }

        return s_e.OuterXml;
    }

    //sysVar是以 userName,deptName,currDate,currDateTime格式
    public void GetSysVar(ref string specs, ref string keys, bool containStarter = false)
    {
        // The cache is built on the first call only, so containStarter takes effect only if that
        // first call passes true.
        getSysVarKeyValues(containStarter);
        specs = "";
        keys = "";
        // Both lists are appended in the same pass, so the n-th display text in specs belongs to
        // the n-th key in keys.
        foreach (int id in _sysVar.Keys)
        {
            Pubfunc.f_appItemToList(GetErrMsg(id), ref specs);
            Pubfunc.f_appItemToList(_sysVar[id], ref keys);
        }
    }

    private void getSysVarKeyValues(bool containStarter = false)
    {
        //定义
        if (_sysVar.Count > 0)
        {
            // If the dictionary is already filled, its earlier content is kept whatever
            // containStarter is now.
            return;
        }

        // Sixteen fixed entries keyed by text id, plus the starter entry when requested. A
        // repeated id would make Dictionary.Add throw.
        _sysVar.Add(6320, RulePubFunc.cst_SysVar_userName);      //"用户名称",
        _sysVar.Add(6335, RulePubFunc.cst_SysVar_userLogin);     //"用户登录名",
        _sysVar.Add(6580, RulePubFunc.cst_SysVar_userDisp);      //"用户显示名" ,
        _sysVar.Add(6321, RulePubFunc.cst_SysVar_userDept);      //"用户部门",
        _sysVar.Add(6326, RulePubFunc.cst_SysVar_userDeptId);    //"用户部门编码",
        _sysVar.Add(6338, RulePubFunc.cst_SysVar_userDeptFullName);   //"用户部门全路径",
        _sysVar.Add(6379, RulePubFunc.cst_SysVar_userWorkDept);  //"用户工作部门",
        _sysVar.Add(6332, RulePubFunc.cst_SysVar_userOrg);       //"用户公司",
        _sysVar.Add(6339, RulePubFunc.cst_SysVar_userOrgFullName);    //"用户公司全路径"
        _sysVar.Add(6591, RulePubFunc.cst_SysVar_userMobilePhone);    //"用户手机号" ,
        _sysVar.Add(6592, RulePubFunc.cst_SysVar_userAgentName);      //"委托代理人名称"
        _sysVar.Add(6344, RulePubFunc.cst_SysVar_userNameOrAgentName);   //"用户或委托代理人名称"

        _sysVar.Add(6322, RulePubFunc.cst_SysVar_currentDate);   //"当前日期"
        _sysVar.Add(6323, RulePubFunc.cst_SysVar_currentDateTime);    //"当前日期时间"
        _sysVar.Add(6146, RulePubFunc.cst_SysVar_userPwd);       //"用户密码 特殊情况使用,请慎用"
        _sysVar.Add(6147, RulePubFunc.cst_SysVar_timeStamp);     //"时间戳 特殊情况使用,请慎用"

        if (containStarter)
        {
            _sysVar.Add(87604, RulePubFunc.cst_SysVar_Starter);    //"流程发起人"
        }
    }
    #endregion

}
