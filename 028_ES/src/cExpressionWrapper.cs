/*
 * Builds the two lookup tables that feed expression IntelliSense, once per instance. The
 * constructor runs DefFunDefs, which fills the 15-slot _synTax table with operator and
 * date-function syntax. It then runs DefSyntaxs, which fills the 81-slot pFuncDef table with
 * category, syntax and remark texts. Every text comes from GetErrMsg by numeric id, so the tables
 * hold resolved display strings rather than ids. Each add helper writes at the slot given by a
 * shared ref counter and then advances it, so call order decides slot order. The XmlOptions part
 * later reads both tables to build the options XML.
 */
using System;
using System.Collections.Generic;
using System.IO;          //流式文件
using System.Xml;
using ClESRule;
using CLDBCommon;

public partial class cExpressionWrapper : ESBaseObj
{
    //IntelliSense 资料来源
    tyFuncDef[] pFuncDef = new tyFuncDef[81];
    //语法规则
    tySyntax[] _synTax = new tySyntax[15];

    //系统变量
    Dictionary<int, string> _sysVar = new Dictionary<int, string>();

    
    /// <summary>
    /// Connection state stored by Conn. GetOptions_DT and GetOptions_rtts pass it to
    /// BOTable.Connect, so Conn must run before either of them.
    /// </summary>
    private CESTypeConnState _stateInfo;
    public int formDataIn; //0:表单取激活行，1：表单取list中第一行，10 菜单，11 任务，12 职位员工
    public Boolean useIsNull;

    /// <summary>
    /// Rule engine that every verify, remove and set call in this class delegates to. On a failed
    /// Verify, its error text and number are copied into this object.
    /// </summary>
    ClESRule.CESExpresstion objExpr = new ClESRule.CESExpresstion();
    /// <summary>
    /// Shared document. Verify loads each parsed result into it. The options builders only create
    /// elements from it, and those elements are serialized through OuterXml without being added to
    /// the document.
    /// </summary>
    private System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();

    private DBMSTypes _DBMSType2;

    public override DBMSTypes DBMSType2
    {
      get
      {
        return _DBMSType2;
      }
      set
      {
        this._DBMSType2 = value;
      }
    }

    /// <summary>
    /// Flags read by the options builders. GetOptions and GetOptions_DT dereference it directly, so
    /// it must be set beforehand or those calls throw NullReferenceException.
    /// </summary>
    public CESType_ExpOptionExists expOptionExists { internal get; set; }


    public cExpressionWrapper()
    {
        // Both tables are filled here, so they are ready before any options call. GetErrMsg
        // resolves all their texts at this point.
        InitObj();
    }

    private void InitObj()
    {
        //定义FNC或者表达式词法词素
        //准备智能提示
        DefFunDefs();
        // The two methods fill different arrays and only read texts, so their relative order does
        // not matter.
        DefSyntaxs();
    }

    #region IntelliSense Definitions

    //预定义 IntelliSense
    private void DefFunDefs()
    {
        // Slot counter shared by reference with AddDefFunDef. The 15 calls below fill _synTax
        // exactly from 0 to 14, so one more call would throw IndexOutOfRangeException unless the
        // array is enlarged.
        int Loc = 0;
        //日期时间处理
        AddDefFunDef(ref Loc, 6306, ESRuleSymbolType.DateDiff); //相差天数
        AddDefFunDef(ref Loc, 6307, ESRuleSymbolType.DateDiff); //相差月数
        AddDefFunDef(ref Loc, 6308, ESRuleSymbolType.DateDiff); //相差整月数
        AddDefFunDef(ref Loc, 6305, ESRuleSymbolType.Comparision); //求pgsql的age(to_char(具体的时间,yyyy-MM-dd)
        AddDefFunDef(ref Loc, 6309, ESRuleSymbolType.YrMthDiff); //相差年月数
        AddDefFunDef(ref Loc, 6310, ESRuleSymbolType.YrMthDiff); //相差整年月数
        AddDefFunDef(ref Loc, 6304, ESRuleSymbolType.Comparision); //查指明变量的当前版本
        AddDefFunDef(ref Loc, 6330, ESRuleSymbolType.BackupType); //查备份类型
        AddDefFunDef(ref Loc, 6331, ESRuleSymbolType.BackupType); //判断备份类型
        //通用判断结尾
        AddDefFunDef(ref Loc, "*=|=*", ESRuleSymbolType.StringBeginWith); //左侧是否是右侧开头的？
        AddDefFunDef(ref Loc, "=|<>|>|>=|<|<=", ESRuleSymbolType.Comparision); //比较
        //拼接字符串函数
        AddDefFunDef(ref Loc, "&", ESRuleSymbolType.Concat); //字符串连接符
        //数值基本运算
        AddDefFunDef(ref Loc, "+|-", ESRuleSymbolType.PlusMinus); //加减
        AddDefFunDef(ref Loc, "*|/|^|%", ESRuleSymbolType.MultDiv); //乘除余次
        //括号与逗号
        AddDefFunDef(ref Loc, "(|)|,", ESRuleSymbolType.ParentheseComma); //圆括号与逗号

    }

    /// <summary>
    /// 定义自动智能提示函数
    /// </summary>
    /// <param name="Loc">数组起始位置</param>
    /// <param name="FuncTypeId">函数定义</param>
    /// <param name="FuncType">函数类型</param>
    private void AddDefFunDef(ref int Loc, int FuncTypeId, ESRuleSymbolType FuncType)
    {
        // Writes into _synTax, not pFuncDef. The category text from OperDefTypeCat is what
        // definedXmlElementSynTax groups by.
        _synTax[Loc].Syntax = GetErrMsg(FuncTypeId);
        _synTax[Loc].FuncTypeLine = FuncType;
        _synTax[Loc].FuncCat = OperDefTypeCat(FuncType);
        Loc++;

    }

    /// <summary>
    /// 定义自动智能提示函数
    /// </summary>
    /// <param name="Loc">数组起始位置</param>
    /// <param name="FuncTypeId">函数定义</param>
    /// <param name="FuncType">函数类型</param>
    private void AddDefFunDef(ref int Loc, string FuncTypeId, ESRuleSymbolType FuncType)
    {
        // String overload: stores the literal operator list as given, with no text lookup.
        _synTax[Loc].Syntax = FuncTypeId;
        _synTax[Loc].FuncTypeLine = FuncType;
        _synTax[Loc].FuncCat = OperDefTypeCat(FuncType);
        Loc++;

    }

    private string OperDefTypeCat(ClESRule.ESRuleSymbolType FuncType)
    {
        // Symbol types not listed below keep catId 0, so GetErrMsg(0) becomes their category text.
        int catId = 0;
        switch (FuncType)
        {
            case ESRuleSymbolType.PlusMinus:
            case ESRuleSymbolType.MultDiv:
                catId = 6384; //常规运算
                break;
            case ESRuleSymbolType.Concat:
                catId = 6385; //字符串连接
                break;
            // Comparision, StringBeginWith, YrMthDiff and BackupType share id 6386, so their
            // entries end up under one category node in the options XML.
            case ESRuleSymbolType.Comparision:
            case ESRuleSymbolType.StringBeginWith:
            case ESRuleSymbolType.YrMthDiff:
            case ESRuleSymbolType.BackupType:
                catId = 6386; //比较运算
                break;
            case ESRuleSymbolType.DateDiff:
            case ESRuleSymbolType.DateCurVer:
                catId = 6387; //日期时间类
                break;
            case ESRuleSymbolType.ParentheseComma:
                catId = 6392; //括号与逗号
                break;
        }
        string sCatName = this.GetErrMsg(catId);
        return sCatName;

    }

    #region 表达式词法词素

    //预定义 表达式词法词素
    private void DefSyntaxs()
    {
        // Shared slot counter. The 81 AddSyntax calls below fill pFuncDef exactly from 0 to 80;
        // adding a call without enlarging the array throws IndexOutOfRangeException.
        int Loc = 0;
        int catId = 0;

        // catId is reassigned before each group, and every entry takes the category text of the
        // latest assignment. definedXmlElementFuncDef groups entries by that text.
        catId = 6380;
        AddSyntax(ref Loc, catId, 6426, 6427);
        AddSyntax(ref Loc, catId, 6428, 6429);
        AddSyntax(ref Loc, catId, 6430, 6431);
        AddSyntax(ref Loc, catId, 6432, 6433);
        AddSyntax(ref Loc, catId, 6434, 6435);
        AddSyntax(ref Loc, catId, 6436, 6437);
        AddSyntax(ref Loc, catId, 6438, 6439);
        AddSyntax(ref Loc, catId, 6572, 6573);

        catId = 6381;
        AddSyntax(ref Loc, catId, 6440, 6441);
        AddSyntax(ref Loc, catId, 6442, 6443);
        AddSyntax(ref Loc, catId, 6444, 6445);
        AddSyntax(ref Loc, catId, 6586, 6587);
        AddSyntax(ref Loc, catId, 6589, 6590);
        AddSyntax(ref Loc, catId, 6446, 6447);
        AddSyntax(ref Loc, catId, 6448, 6449);
        AddSyntax(ref Loc, catId, 6475, 6476);
        AddSyntax(ref Loc, catId, 6478, 6479);
        AddSyntax(ref Loc, catId, 6481, 6482);
        AddSyntax(ref Loc, catId, 6484, 6485);
        AddSyntax(ref Loc, catId, 6487, 6488);
        AddSyntax(ref Loc, catId, 6490, 6491);
        AddSyntax(ref Loc, catId, 6493, 6494);
        AddSyntax(ref Loc, catId, 6496, 6497);
        AddSyntax(ref Loc, catId, 6499, 6500);
        AddSyntax(ref Loc, catId, 6502, 6503);
        AddSyntax(ref Loc, catId, 6508, 6509);
        AddSyntax(ref Loc, catId, 6511, 6512);
        AddSyntax(ref Loc, catId, 6514, 6515);
        AddSyntax(ref Loc, catId, 6517, 6518);
        AddSyntax(ref Loc, catId, 6520, 6521);
        AddSyntax(ref Loc, catId, 6523, 6524);
        AddSyntax(ref Loc, catId, 6526, 6527);
        AddSyntax(ref Loc, catId, 6529, 6530);
        AddSyntax(ref Loc, catId, 6532, 6533);
        AddSyntax(ref Loc, catId, 6535, 6536);
        AddSyntax(ref Loc, catId, 6538, 6539);
        AddSyntax(ref Loc, catId, 6541, 6542);
        AddSyntax(ref Loc, catId, 6544, 6545);
        AddSyntax(ref Loc, catId, 6547, 6548);
        AddSyntax(ref Loc, catId, 6550, 6551);
        AddSyntax(ref Loc, catId, 6553, 6554);
        AddSyntax(ref Loc, catId, 6556, 6557);
        AddSyntax(ref Loc, catId, 6462, 6463);
        AddSyntax(ref Loc, catId, 6464, 6465);
        AddSyntax(ref Loc, catId, 6151, 6152);
        AddSyntax(ref Loc, catId, 6187, 6188);

        catId = 6389;
        AddSyntax(ref Loc, catId, 6466, 6467);

        catId = 6382;
        AddSyntax(ref Loc, catId, 6468, 6469);
        AddSyntax(ref Loc, catId, 6470, 6471);
        AddSyntax(ref Loc, catId, 6472, 6473);
        AddSyntax(ref Loc, catId, 6102, 6103);
        AddSyntax(ref Loc, catId, 6595, 6597);
        AddSyntax(ref Loc, catId, 6596, 6598);
        AddSyntax(ref Loc, catId, 6154, 6155);
        AddSyntax(ref Loc, catId, 6157, 6158);
        AddSyntax(ref Loc, catId, 6160, 6161);
        AddSyntax(ref Loc, catId, 6184, 6185);
        AddSyntax(ref Loc, catId, 6190, 6191);
        AddSyntax(ref Loc, catId, 6193, 6194);
        AddSyntax(ref Loc, catId, 6105, 6106);
        AddSyntax(ref Loc, catId, 6163, 6164);
        AddSyntax(ref Loc, catId, 6166, 6167);
        AddSyntax(ref Loc, catId, 6169, 6170);
        AddSyntax(ref Loc, catId, 6172, 6173);
        AddSyntax(ref Loc, catId, 6181, 6182);
        AddSyntax(ref Loc, catId, 6197, 6198);

        catId = 6383;
        AddSyntax(ref Loc, catId, 6451, 6452);
        AddSyntax(ref Loc, catId, 6413, 6414);
        AddSyntax(ref Loc, catId, 6416, 6417);
        AddSyntax(ref Loc, catId, 6342, 6343);
        AddSyntax(ref Loc, catId, 6576, 6577);
        AddSyntax(ref Loc, catId, 87602, 87603);

        catId = 6390;
        AddSyntax(ref Loc, catId, 6558, 6559);
        AddSyntax(ref Loc, catId, 6560, 6561);
        AddSyntax(ref Loc, catId, 6563, 6564);
        AddSyntax(ref Loc, catId, 6566, 6567);
        AddSyntax(ref Loc, catId, 6141, 6142);
        AddSyntax(ref Loc, catId, 6144, 6145);
        AddSyntax(ref Loc, catId, 6569, 6570);
        AddSyntax(ref Loc, catId, 6175, 6176);
        AddSyntax(ref Loc, catId, 6178, 6179);
    }

    /// <summary>
    /// 定义自动智能提示函数
    /// </summary>
    /// <param name="Loc">数组起始位置</param>
    /// <param name="FuncTypeId">函数定义</param>
    /// <param name="FuncType">函数类型</param>
    private void AddSyntax(ref int Loc, int catId, int FuncTypeId, int remarkId = 0)
    {
        // Writes into pFuncDef. FuncType here holds the category text, not a symbol type, and is
        // the grouping key in definedXmlElementFuncDef.
        pFuncDef[Loc].FuncType = GetErrMsg(catId);
        pFuncDef[Loc].Syntax = GetErrMsg(FuncTypeId);
        // With remarkId 0, Remark keeps its default value. Every call in DefSyntaxs passes a
        // positive remark id.
        if (remarkId > 0)
        {
            pFuncDef[Loc].Remark = GetErrMsg(remarkId);
        }

        Loc++;

    }

    #endregion

    #endregion
}
