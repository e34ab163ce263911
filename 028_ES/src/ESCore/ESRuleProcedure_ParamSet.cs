/*
 * Holds the parameter list of a resolver procedure and turns it into the text pieces other rule
 * code needs. Each ESRuleProcedure_Param records a name, a data type string, length, scale, an
 * output flag, an input expression and a fill item. The set's Add overloads derive the internal
 * type enum and the base type from the type string, and they store each entry under its name. The
 * query helpers walk the list in order: they build default-value lists from the shared
 * ParamDefValue table, collect fill items, compose readable text into Desc and write the list to
 * XML. ModifyInputExprForParaRef rewrites the stored input expressions in place, so MakeDesc and
 * Serialize see the replaced text only if it runs first.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Xml;

namespace ESCore
{
    /// <summary>
    /// 用于获取解析器的参数信息时返回的单个参数实体类
    /// </summary>
    public class ESRuleProcedure_Param
    {
        /// <summary>
        /// 参数名称
        /// </summary>
        public string Name = "";
        /// <summary>
        /// 参数数据类型
        /// </summary>
        public string DataType = "";
        /// <summary>
        /// Derived from DataType by the set's Add overloads. A parameter whose DataType changes
        /// afterwards, or that never passes through Add, keeps its earlier value here (esString by
        /// default). The default-value lookups key on this field, not on the DataType string.
        /// </summary>
        internal ESDataTypes DataTypeEn = ESDataTypes.esString;
        /// <summary>
        /// 基本数据类型
        /// </summary>
        public CESEnum_BaseType BaseType = CESEnum_BaseType.esBaseTypeString;

        /// <summary>
        /// 参数长度
        /// </summary>
        public int L = 0;
        /// <summary>
        /// 小数位
        /// </summary>
        public int D = 0;
        /// <summary>
        /// 是否输出
        /// </summary>
        public bool IsOutput = false;

        /// <summary>
        /// 输入表达式
        /// </summary>
        public string InputExpr = "";

              
        internal string NameRef = ""; // 引用参数名称

        /// <summary>
        /// 参数表达式解析后的SQL
        /// </summary>
        internal string InputExpr1 = "";

        /// <summary>
        /// 顺序号
        /// </summary>
        public int Num = 0;

        /// <summary>
        /// 填写项 
        /// </summary>
        public ESRuleQry_FillItem FillItem = new ESRuleQry_FillItem();
    }

    /// <summary>
    /// 解析器参数集合
    /// </summary>
    public class ESRuleProcedure_ParamSet : BOList<ESRuleProcedure_Param>
    {
        internal bool ReqCalcFill = false;

        /// <summary>
        /// Readable summary built by MakeDesc; it keeps the last built text until MakeDesc runs
        /// again.
        /// </summary>
        public string Desc = "";

        #region 构造和析构

        /// <summary>
        /// 构造函数 
        /// </summary>
        public ESRuleProcedure_ParamSet()
        {

        }

        /// <summary>
        /// 添加
        /// </summary>
        /// <param name="item"></param>
        new public void Add(ESRuleProcedure_Param item)
        {
            // Any DataTypeEn or BaseType the caller set is overwritten here, so both follow the
            // DataType string as it is at insertion time.
            item.DataTypeEn = DBHelper.DataTypeString2Enum(item.DataType);
            item.BaseType = DBHelper.DataType2BaseType(item.DataTypeEn);
            this.Add(item.Name, item, 0);
        }

        /// <summary>
        /// 按各项值添加一个参数
        /// </summary>
        public void Add(string name, string dataType, int l, int d, bool isOutput, string inputExpr, int num, ESRuleQry_FillItem fillItem)
        {
            // Builds a fresh parameter from the separate values and stores it under name.
            // DataTypeEn and BaseType are derived the same way as in the other overload.
            ESRuleProcedure_Param param = new ESRuleProcedure_Param();
            param.Name = name;
            param.DataType = dataType;
            param.DataTypeEn = DBHelper.DataTypeString2Enum(param.DataType);
            param.BaseType = DBHelper.DataType2BaseType(param.DataTypeEn);
            param.L = l;
            param.D = d;
            param.IsOutput = isOutput;
            param.InputExpr = inputExpr;
            param.Num = num;
            param.FillItem = fillItem;
            this.Add(name, param, 0);
        }


        #endregion

        //修改参数表达式，用于预览，将单据类型的表达式改为参数值，防止解析器中参数阐述的获取方式不同
        internal void ModifyInputExprForParaRef(string preReplaceExpr = "", string aftReplaceExpr = "")
        {
            // The method returns early only when both names are empty; if just one is empty, the
            // replacement still runs for every parameter.
            if (string.IsNullOrEmpty(preReplaceExpr) == true && string.IsNullOrEmpty(aftReplaceExpr) == true)
                return;

            // 替换表达式中参数
            string inputExpr = "";
            ESRuleProcedure_Param aItem = null;
            for (int i = 0; i < this.Count; i++)
            {
                aItem = this.Item(i);
                // Only InputExpr is rewritten, in place, for every parameter including output
                // ones; InputExpr1 keeps whatever it held.
                inputExpr = RulePubFunc.ReplaceNameInExpr(aItem.InputExpr, preReplaceExpr, aftReplaceExpr);                
                aItem.InputExpr = inputExpr;
            }         

        }


        #region 参数判断函数

        internal bool WhetherExistsOutput()
        {

            // Returns on the first output parameter found; an empty set gives false.
            foreach (ESRuleProcedure_Param param in this)
            {
                if (param.IsOutput)
                {
                    return true;
                }
            }

            return false;

        }

        internal bool WhetherExistsFillItem()
        {
            if (this.Count == 0)
                return false;

            foreach (ESRuleProcedure_Param param in this)
            {
                // A non-zero RtfIdDest marks a fill item as set; GetFillItems uses the same test,
                // so the two agree.
                if (param.FillItem.RtfIdDest != 0)
                {
                    return true;
                }
            }

            return false;
        }


        #endregion
        /// <summary>
        /// 获取输出参数列表语句 (a as b, c as d)
        /// </summary>
        /// <returns></returns>
        internal string GetOutPutList()
        {
            String ret = "";
            String paraType = "";
            foreach (ESRuleProcedure_Param param in this)
            {
                if (param.IsOutput)
                {
                    paraType = "";
                    // TryGetValue sets paraType to null when the type is missing, so it is reset
                    // to empty. A parameter Qty of type esInt contributes "0 as Qty", while a type
                    // absent from ParamDefValue gives " as Qty".
                    if (!ParamDefValue.TryGetValue(param.DataTypeEn, out paraType))
                    {
                        paraType = "";
                    }
                    Pubfunc.f_appItemToList(string.Format("{0} as {1}", paraType, param.Name), ref ret, ",", true);
                }
            }

            return ret;
        }

        /// <summary>
        /// 获取输入参数默认值列表语句
        /// </summary>
        /// <returns></returns>
        internal string GetInPutList()
        {
            String ret = "";
            String paraType = "";
            foreach (ESRuleProcedure_Param param in this)
            {                
                // Unlike GetOutPutList, every parameter contributes a default here, output ones
                // included, in list order. A string parameter followed by an int parameter yields
                // the items '' and 0.
                paraType = "";
                if (!ParamDefValue.TryGetValue(param.DataTypeEn, out paraType))
                {
                    paraType = "";
                }
                Pubfunc.f_appItemToList(paraType, ref ret, ",", true);
                
            }

            return ret;
        }

        internal string GetPamaType(string paraName)
        {
            // Looks the parameter up by name through Item. It returns that parameter's
            // default-value literal, or empty when its type has no entry in ParamDefValue.
            ESRuleProcedure_Param esParam = Item(paraName);
            string paraType = "";
            if (!ParamDefValue.TryGetValue(esParam.DataTypeEn, out paraType))
            {
                paraType = "";
            }
            return paraType;
        }

        /// <summary>
        /// 获取指定名称的参数的结构体对象
        /// </summary>
        /// <param name="paraName"></param>
        /// <returns></returns>
        internal ESRuleProcedure_Param GetOutputPara(string paraName)
        {
            if (this.Count == 0)
                return null;
            // Linear search with case-sensitive string equality. It matches any parameter with
            // that name, output or not, and returns null when none matches.
            for (int i = 0; i < this.Count; i++)
            {
                if (this[i].Name == paraName)
                {
                    return this[i];
                }
            }
            return null;
        }

        /// <summary>
        /// 获取返回参数下的填写项目对象集合
        /// </summary>
        /// <returns></returns>
        internal ESRuleQry_FillSet GetFillItems()
        {
            ESRuleQry_FillSet fillitems = new ESRuleQry_FillSet();

            // Collects fill items in parameter order and skips those with RtfIdDest 0, the same
            // test WhetherExistsFillItem uses.
            foreach (ESRuleProcedure_Param param in this)
            {
                if (param.FillItem.RtfIdDest != 0)
                {
                    fillitems.Add(param.FillItem);
                }
            }

            return fillitems;
        }

        public void MakeDesc()
        {
            // Desc is cleared first, so an empty set leaves it empty rather than keeping older
            // text.
            this.Desc = "";
            if (this.Count == 0)
                return;

            ESRuleProcedure_Param param;
            string str_Input = "";
            string str_Output = "";
            string str = "";
            
            // 循环
            for (int i = 0; i < this.Count; i++)
            {
                param = this.Item(i);

                // Input lines come from any parameter with a non-empty expression, written as
                // Name=Expr. Output lines need both the output flag and a target field and are
                // written as FldName=Name, so an output parameter without a field is left out.
                if (!string.IsNullOrEmpty(param.InputExpr))
                {
                    Pubfunc.f_appItemToList(string.Format("    {0}={1}", param.Name, param.InputExpr), ref str_Input, "\n");
		        }
                if (param.IsOutput && !string.IsNullOrEmpty(param.FillItem.FldName))
                {
                    Pubfunc.f_appItemToList(string.Format("    {0}={1}", param.FillItem.FldName, param.Name), ref str_Output, "\n");
		        }
            }

            if (str_Input != "")
            {
                str_Input = ResourceExternal.LoadResString("R87012", "输入参数：") + "\n" + str_Input;
            }
            if (str_Output != "")
            {
                str_Output = ResourceExternal.LoadResString("R87013", "返回参数：") + "\n" + str_Output;
            }

            // Sections are joined with a newline only when both exist, and a non-empty result gets
            // a trailing newline. For example, input A with expression 1 and output B filling
            // field F give the input heading, "    A=1", the output heading and "    F=B".
            if (str_Input == "")                
            {
                str = str_Output;
            }
            else if (str_Output == "")
            {
                str = str_Input;
            }
            else
            {
                str = str_Input + "\n" + str_Output;
            }
            if (str != "")
            {
                str = str + "\n";
            }
            this.Desc = str;
        }

        /// <summary>
        /// 将对象集（参数对象）转成Xml元素
        /// </summary>
        /// <param name="doc"></param>
        /// <returns></returns>
        internal XmlElement Serialize(XmlDocument doc)
        {
            // Writes one Param element per parameter under a Params root, with IsOutput stored as
            // "1" or "0". DataTypeEn and BaseType are not written, because the Add overloads
            // derive them from DataType again. Of the fill item, only FldName is kept.
            XmlElement xL0 = doc.CreateElement("Params");
            XmlElement xL1 = null;
            foreach (ESRuleProcedure_Param param in this)
            {
                xL1 = doc.CreateElement("Param");
                xL0.AppendChild(xL1);
                xL1.SetAttribute("Name", param.Name);
                xL1.SetAttribute("DataType", param.DataType);
                xL1.SetAttribute("L", param.L.ToString());
                xL1.SetAttribute("D", param.D.ToString());
                xL1.SetAttribute("IsOutput", param.IsOutput ? "1" : "0");
                xL1.SetAttribute("InputExpr", param.InputExpr);
                xL1.SetAttribute("Num", param.Num.ToString());
                xL1.SetAttribute("FldName", param.FillItem.FldName);

            }

            return xL0;
        }

        #region 字段

        /// <summary>
        /// 存储变量的数据类型默认值
        /// </summary>
        private static Dictionary<ESDataTypes, string> ParamDefValue = new Dictionary<ESDataTypes, string>()
        { { ESDataTypes.esString, "''" },
        { ESDataTypes.esRegion, "''" },
        { ESDataTypes.esInt, 0.ToString() }
        , { ESDataTypes.esDouble, ((decimal)(0)).ToString() },
        { ESDataTypes.esDateTime, "'" + new DateTime(2000, 1, 1).ToString() + "'" } };

        #endregion
    }

}
