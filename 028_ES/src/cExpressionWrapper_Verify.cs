/*
 * Wraps the rule engine objExpr for connecting, for selecting a runtime or data set, and for
 * checking expressions, and copies engine failures into this object's error state. Verify checks
 * an expression, loads the engine's XML parse into the shared xmlDoc, and reports the resulting
 * data type and whether the expression is a single field. checkDtInsExp walks an expression token
 * by token through GetNextExpr, a small state machine over operators, spaces and quoted strings
 * backed by IsDefSyntex. It reports whether any table.field token names a table from a
 * comma-separated list. examXml uses that check to prune matching leaves from a parse tree and to
 * collapse the parents they leave behind.
 */
using System;
using System.IO;          //流式文件
using System.Xml;
using ClESRule;
using CLDBCommon;

public partial class cExpressionWrapper : ESBaseObj
{

    #region publicfunc

    public void Conn(CESTypeConnState st)
    {
      // isLocal is an integer flag turned into a bool, where any non-zero value means local. The
      // state is stored after Connect returns, and later BOTable queries reuse it.
      objExpr.Connect(st.server, st.port, st.getProxyInfo(), st.db, st.token, (int)st.dbmsType, (int)st.dbDriverType, !st.isLocal.Equals(0), st.isWeb, st.loginInfo.sesId);
        this._stateInfo = st;

    }

    //获取IntelliSense对象
    public string RtId()
    {
        return objExpr.RtId;
    }

    public bool setRt(string rtId)
    {
      return objExpr.SetRt(rtId);
    }
    public bool setDts(string dts)
    {
      return objExpr.SetDts(dts);
    }
    public bool SetCAXDD(int docType, string ddXml)
    {
        return objExpr.SetCAXDD(docType, ddXml);
    }

    /// <summary>
    /// 解析语法
    /// </summary>
    /// <param name="exprDataType"></param>
    /// <param name="expr"></param>
    /// <param name="parsedXml"></param>
    /// <param name="isField"></param>
    /// <param name="realBaseType"></param>
    /// <returns></returns>
    public bool Verify(int exprDataType, string expr, ref string parsedXml, ref bool isField, ref int realBaseType)
    {
        try
        {
            // Outputs are reset first, so a failed check leaves isField false and realBaseType
            // equal to the requested type.
            isField = false;
            realBaseType = exprDataType;
            bool bret = objExpr.Verify((ESRuleDataType)exprDataType, expr, ref parsedXml);
            if (bret == false)
            {
                // The engine's error text and number are copied here so that callers read the
                // failure from this object.
                SetErr(objExpr.ErrDescription, objExpr.ErrNumber, CESEnum_ErrType.Customed);
                return false;
            }

            //解析字段参数
            xmlDoc.LoadXml(parsedXml);
            XmlElement rootElement = xmlDoc.DocumentElement;
            // A dataType attribute on the root overrides the requested type; exprDataType is the
            // fallback when the attribute is absent.
            realBaseType = Pubfunc.getNodeAttr(rootElement, "dataType", exprDataType);
            // Only a childless root whose symbol is 4 counts as a field reference. Any root with
            // children, such as an operator node, leaves isField false.
            if ((rootElement.ChildNodes.Count == 0) && ((int)Pubfunc.getNodeAttr(rootElement, "symbol", 0) == 4))
            {
                isField = true;
            }
            return bret;
        }
        catch (Exception e)
        {
            // Exceptions, such as malformed parse XML, are reported here and turned into a false
            // result instead of reaching the caller.
            SetErr("Error in cExpressionWrapper.Verify: " + e.Message, CESEnum_ErrType.Customed, "");
            return false;
        }

    }

    public void removeDt(string delTables, ref string expr, int resultType)
    {

        string sXml = "";
        // An expression the engine rejects is left untouched and no error is set. Only a valid one
        // reaches RemoveDt, which rewrites expr in place.
        if (!objExpr.Verify((ESRuleDataType)resultType, expr, ref sXml))
        {
            return;
        }
        objExpr.RemoveDt(ref expr, delTables, (ESRuleDataType)resultType);
    }

    /// <summary>
    /// 删除某些表之后，审查xml树，并简化xml树
    /// </summary>
    /// <param name="keys"></param>
    /// <param name="n"></param>
    private void examXml(string keys, ref System.Xml.XmlElement n)
    {
        string primary = "";
        Int32 y = n.ChildNodes.Count;
        //leaf node
        if (y == 0)
        {
            // For a leaf, the primary attribute holds the expression text. A match on a listed
            // table turns n into null, which the caller treats as "remove this node".
            primary = Pubfunc.getNodeAttr(n, "primary", "");
            if (checkDtInsExp(keys, primary))
            {
                n = null;
            }
            return;
        }
        System.Xml.XmlElement c1 = null;
        System.Xml.XmlElement n1 = null;
        // Walking children from last to first keeps the indexes of the unvisited children valid
        // after RemoveChild.
        for (int j = y - 1; j >= 0; j--)
        {
            c1 = (System.Xml.XmlElement)n.ChildNodes[j];
            // Recursion runs on a deep clone, and only whether the clone comes back null decides
            // if c1 is removed. Each child is cast to XmlElement, so a text or comment child
            // throws InvalidCastException.
            n1 = (System.Xml.XmlElement)c1.CloneNode(true);
            examXml(keys, ref n1);
            if (n1 == null)
            {
                n.RemoveChild(c1);
                // A function-argument node (symbol 27) is dropped as soon as any one of its
                // children is removed.
                if ((int)Pubfunc.getNodeAttr(n, "symbol", 0) == 27) //函数参数,无参任何一个参数都行
                {
                    n = null;
                    return;
                }
            }
        }
        // A node left with no children is removed as well.
        if (n.ChildNodes.Count == 0)
        {
            n = null;
            return;
        }
        if (n.ChildNodes.Count == 1)
        {
            ESRuleSymbolType sym = (ESRuleSymbolType)Pubfunc.getNodeAttr(n, "symbol", 0);
            //除了表达式（主要挑“-”）与函数参数集合,其他的有一个子节点就替换了自已
            if ((sym != ESRuleSymbolType.Function) && (sym != ESRuleSymbolType.Expr))
            {
                // Of the nodes reaching this point, only symbol 20 is replaced by its remaining
                // child; every other symbol is dropped.
                if ((int)Pubfunc.getNodeAttr(n, "symbol", 0) == 20)
                {
                    n = (System.Xml.XmlElement)n.FirstChild;
                    return;
                }
                else
                {
                    n = null;
                    return;
                }
            }
        }
        return;
    }

    /// <summary>
    /// 检验是否包含这些desc表
    /// </summary>
    /// <param name="keys"></param>
    /// <param name="expr"></param>
    /// <returns></returns>
    public Boolean checkDtInsExp(string keys, string expr)
    {
        int BaseLoc = 0;
        int ExprNowLoc = 0;
        string exprNow = ""; //表达式当前item的表达式
        string exprNow2 = "";
        Boolean notExists = false;
        string dtName = "";
        string fldName = "";
        int _Order = 0;
        while (true)
        {
            // Each pass takes the next token starting at BaseLoc, and an empty trimmed token marks
            // the end of expr. Only tokens that SplitStr splits at '.' are checked against keys.
            exprNow = GetNextExpr(expr, BaseLoc, ref ExprNowLoc);
            exprNow2 = exprNow.Trim();
            if (exprNow2 == "")
            { break; }
            else if (exprNow2 != "")
            {
                if (Pubfunc.SplitStr(exprNow2, '.', ref dtName, ref fldName))
                {
                    // A table found in the comma-separated keys sets notExists to true, which ends
                    // the scan and is returned. So a true result means some token names a listed
                    // table.
                    notExists = Pubfunc.f_itemExists(dtName, keys, ",");
                    if (!notExists)
                    {
                        // Otherwise the table may appear in brackets, and the text between '[' and
                        // the last character is used. For example, "X.Y[T1]" has '[' at index 3,
                        // giving Substring(4, 2) = "T1".
                        _Order = exprNow2.IndexOf('[');
                        if (_Order >= 0)
                        {
                            dtName = exprNow2.Substring(_Order + 1, exprNow2.Length - _Order - 2);
                            notExists = Pubfunc.f_itemExists(dtName, keys, ",");
                        }
                    }
                    if (notExists) { break; }
                }
                // ExprNowLoc is where GetNextExpr stopped, so the next token starts right after
                // this one.
                BaseLoc = ExprNowLoc;
            }
            if (notExists) { break; }
        }
        return notExists;
    }
    #endregion

    #region private funcs

    private string GetNextExpr(string sExpr, int BaseLoc, ref int ExprNowLoc)
    {
        // A null or empty expr yields an empty token, which ends the caller's loop.
        if (String.IsNullOrEmpty(sExpr)) { return ""; }
        //表达式当前位置默认为基础位置值
        int ExprLoc = BaseLoc;
        //表达式检索长度
        int ExprLength = sExpr.Length;
        Boolean bReturn = false;

        string NextItem = "";
        string ExprItem = "";
        //0:未检查到引号与if判断表达式（起始或Or）
        //1:在正常表达式过程中
        //2:在含空格表达式过程中
        //3:检查到单引号
        //4:检查到两个单引号(即等于)
        int iFlag = 0;
        // Reads one character per pass. Trace for "T1.a>=5" from 0: letters set state 1, and '>'
        // in state 1 steps back and returns "T1.a" (ExprNowLoc 4). From 4, '>' sets state 2, '='
        // forms ">=", which IsDefSyntex accepts, and '5' steps back and returns ">=" (ExprNowLoc
        // 6). The third call returns "5" and a fourth returns "".
        while (bReturn != true && ExprLoc < ExprLength)
        {
            NextItem = sExpr.Substring(ExprLoc, 1);
            ExprLoc++;
            if (IsDefSyntex(NextItem))       //有括号...
            {
                switch (iFlag)
                {
                    case 0:                     //无单引号or up if条件语句
                        // Leading plain spaces leave the state at 0 but are not cut from BaseLoc.
                        // The returned token keeps them, and the caller trims.
                        if (NextItem != " ")    //nothing
                        {
                            iFlag = 2;
                        }
                        break;
                    case 1:
                        ExprLoc--;
                        bReturn = true;
                        break;
                    case 2:         //在空格表达式段时，遇括号前单词的去除
                        // Operator characters keep being joined while the text so far is still one
                        // listed operator, so ">=" or "<>" come back as a single token. ">(" is
                        // not listed, so the scan stops after ">".
                        ExprItem = sExpr.Substring(BaseLoc, ExprLoc - BaseLoc < 0 ? 1 : ExprLoc - BaseLoc);
                        if (IsDefSyntex(ExprItem))
                        {
                            iFlag = 2;
                        }
                        else
                        {
                            ExprLoc--;
                            bReturn = true;
                        }
                        break;
                    case 3:
                    // In either quote state, any operator character, a space included, ends the
                    // token before it.
                    case 4:
                        ExprLoc--;
                        bReturn = true;
                        break;
                    default:
                        break;
                }
            }
            else
            {
                switch (iFlag)
                {
                    case 0:      //上IF或OR
                        // A leading single quote starts a string token.
                        if (NextItem == "'")     //判断"IF bret='Y' Then
                        {
                            iFlag = 3;
                        }
                        else                    //无则
                        {
                            iFlag = 1;
                        }
                        break;
                    case 1:
                        iFlag = 1;      //一般是结束判断
                        break;
                    case 2:         //在空格表达式段时，遇下一单词的去除
                        ExprLoc--;
                        ExprItem = sExpr.Substring(BaseLoc, ExprLoc - BaseLoc < 0 ? 1 : ExprLoc - BaseLoc);
                        if (ExprItem.Trim() == "")  //在最后最后一个单词
                        {
                            ExprLoc++;
                            iFlag = 2;              //最后，则取( 或这個word
                        }
                        else
                        {
                            bReturn = true;     //取空格则结束
                        }
                        break;
                    case 3:         //单个单引号检查是否为字串结束
                        // A doubled quote stands for one quote inside the string. State 4 means a
                        // quote was just seen, and a following non-quote closes the string.
                        if (NextItem == "'")   //为单个，下标下阶段检查是否为起始单引号
                        {
                            iFlag = 4;
                        }
                        break;
                    case 4:         //多个单引号
                        if (NextItem == "'")   //依然为单引号多个，下标开始
                        {
                            iFlag = 3;
                        }
                        else            //为结束，则表示次字串结束
                        {
                            ExprLoc--;
                            bReturn = true;
                        }
                        break;

                }
            }
        }
        // When the end of expr is reached, the token runs to the end. The guard only avoids
        // passing a negative length to Substring.
        ExprItem = sExpr.Substring(BaseLoc, ExprLoc - BaseLoc < 0 ? 1 : ExprLoc - BaseLoc);
        ExprNowLoc = ExprLoc;                                   //返回后续循环该表达式的位置
        return ExprItem;
    }

    //预定义 表达式词法词素
    const string cst_IsDefSyntex = "|(|)|,|+|-|/|\\|*|=|>|<|&|%|^|>=|<=|<>| |*=|=*|";

    /// <summary>
    /// 是否词素
    /// </summary>
    /// <param name="sExpr"></param>
    /// <returns></returns>
    private Boolean IsDefSyntex(string sExpr)
    {

        // Blank or whitespace-only text counts as a syntax element, which makes spaces act as
        // separators.
        if (sExpr.Trim() == "")
        {
            return true;
        }
        else if (cst_IsDefSyntex.IndexOf("|" + sExpr.Trim() + "|", 0) >= 0)
        {
            // The trimmed text is wrapped in pipes so that only whole entries match: ">=" finds
            // "|>=|", while "=>" or a lone "." match nothing.
            return true;
        }

        return false;
    }

    #endregion

}
