/*
 * Builds XML option trees that describe an expression language. GetOptions assembles one tree of
 * function groups, operator groups, system variables and object functions. GetOptions_DT assembles
 * one tree of the fields of a named table, read through the inherited GetAll. Both return the
 * OuterXml of an element that the shared _LangXMl document creates but never appends, so each call
 * yields a fresh, self-contained subtree. Add_Group makes "XmykfDef" group elements, Add_Item
 * makes "op" leaf elements, and the other Add_* methods combine them, while flags on
 * _CESType_ExpOptionExists decide which optional groups and items appear.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using BriroDor.Public;


namespace BriroDor.Models
{
    /// <summary>
    /// Manager typed on FldInfo rows. Besides the XML builders, it inherits the data access that
    /// GetFormItemDefine uses.
    /// </summary>
    public class EsWxExpManager : EsBOManager<FldInfo>
    {
        /// <summary>
        /// Error holder created in the constructor and handed out through Err; no method in this
        /// class writes to it.
        /// </summary>
        protected CESError m_err;
        /// <summary>
        /// Flags used as conditions by GetOptions, GetOptions_DT and Add_SysVars to include or omit
        /// optional groups and items.
        /// </summary>
        private CESType_ExpOptionExists _CESType_ExpOptionExists;
        // Xml
        private XmlDocument _LangXMl;
        /// <summary>
        /// Function table filled by Init_Funcs. Add_Funcs groups the entries by FuncType and emits
        /// one item per entry.
        /// </summary>
        private List<tyFuncDef> _funcs;
        /// <summary>
        /// Operator table filled by Init_Operators. Add_Operators splits each entry's Content on
        /// '|' into separate items.
        /// </summary>
        private List<tyOperatorDef> _operators;

        /// <summary>
        /// db goes straight to the base constructor together with false. The lists and the XML
        /// document are created here, so the builders can use them without null checks.
        /// </summary>
        public EsWxExpManager(string db):base(db,false)
        {
            m_err = new CESError();
            TableName = "Xcm_LanguageSrc";
            ViewName = "V_CmCxp_SysConstOT";

            // This single XmlDocument owns every element the builders create. No element is ever
            // appended to it, so it stays empty and only acts as their owner document.
            _LangXMl = new XmlDocument();
            _funcs = new List<tyFuncDef>();
            _operators = new List<tyOperatorDef>();
        }

        /// <summary>
        /// Read-only access to the error object created in the constructor; every call returns the
        /// same instance.
        /// </summary>
        public CESError Err
        {
            get
            {
                return m_err;
            }
        }
        
        private IEnumerable<FldInfo> GetFormItemDefine(string tableName)
        {
            return GetAll("  AND  [EsTable] = @EsTable ", new { EsTable = tableName }, "");
        }
        /// <summary>
        /// Returns the full option tree as an XML string. The children of the ES_Exp root come in
        /// this order: the function groups, the operator groups, the optional HtmlInputTag group,
        /// SysVars, and a second group also named Funcs that holds the object functions.
        /// </summary>
        public string GetOptions()
        {
            // Refills _funcs before Add_Funcs reads it. Init_Funcs clears the list first, so
            // repeated GetOptions calls do not duplicate entries. Operators are refilled inside
            // Add_Operators instead.
            Init_Funcs();
            // The root is a detached element, and its OuterXml at the end includes every child
            // added below it.
            var Xopts = _LangXMl.CreateElement("ES_Exp"); // root element

            // 详细算法,--> _funcs 
            Add_Funcs(Xopts);
            
            // 详细操作符,--> _operators 
            Add_Operators(Xopts);

            // The HtmlInputTag group is added with no items, and only when the input-variable flag
            // is set.
            if (_CESType_ExpOptionExists.hasInputVar)
            {
                Add_Group(Xopts, "HtmlInputTag", ExpGroupLevel.e_XmlVarType_Element);
            }
            Add_SysVars(Xopts);
            // Adds a second element named Funcs beside the one from Add_Funcs. Both get the
            // fullname "Class/Funcs", so a reader of the XML sees two groups with the same name
            // and path.
            Add_ObjFuncs(Xopts);
            // OuterXml serialises the root and its whole subtree even though the root has no
            // parent in _LangXMl.
            return Xopts.OuterXml;
        }


        // 取自定义表的选项
        public string GetOptions_DT(string tabName)
        {
            string KfcVarFullPath = "";
            XmlElement TypeDefine;
            // With a null parent, Add_Group leaves the element detached and prefixes "Class/". For
            // tabName "Orders", the group gets name "Class/Orders" and fullname
            // "Class/Class/Orders", and var_type records the AttrOnly level.
            TypeDefine = Add_Group(null, "Class/" + tabName, ExpGroupLevel.e_XmlVarType_AttrOnly);

            var F = GetFormItemDefine(tabName);
            // A null result returns the bare type group. An empty sequence falls through instead,
            // skips the loop, and can still receive the row-level SysVars items below, because
            // hasSCombine stays false.
            if (F == null)
            {
                return TypeDefine.OuterXml;
            }
            bool hasSCombine = false;
            int idx = 0;
            foreach (FldInfo d in F)
            {
                // Only the first row decides hasSCombine. It is true if that row is a view, else
                // if it is built-in, else if it has a positive DsId and cannot be mapped; later
                // rows never change it.
                if (idx == 0)
                {
                    hasSCombine = d.IsView;
                    if (!hasSCombine) hasSCombine = d.BuiltIn;
                    if (!hasSCombine && d.DsId > 0) hasSCombine = !d.IfCanMap;
                }
                // The path is rebuilt for each row as "table.field", for example "Orders.Amount".
                KfcVarFullPath = tabName + "." + d.FldName;
                // The field's BaseType chooses which child items Add_Field nests. The remark is
                // "FldType" followed by the DataType value's string form.
                Add_Field(TypeDefine, KfcVarFullPath, d.BaseType, "FldType" + d.DataType);
                idx++;
            }

            // Row-level system variables are offered only when the flag is on and the first row
            // did not set hasSCombine. Their names embed the table, for example
            // "SysVars.Orders.RowNo".
            if (_CESType_ExpOptionExists.hasDT_SysVar_Rep && hasSCombine == false)
            {
                Add_Item(TypeDefine, "SysVars." + tabName + ".RowNo");
                Add_Item(TypeDefine, "SysVars." + tabName + ".RowNo_AllPage");
                Add_Item(TypeDefine, "SysVars." + tabName + ".ODD");
                Add_Item(TypeDefine, "SysVars." + tabName + ".ODD_AllPage");
                Add_Item(TypeDefine, "SysVars." + tabName + ".PageNo");
                Add_Item(TypeDefine, "SysVars." + tabName + ".PageRecCount", "");
            }
            return TypeDefine.OuterXml;
        }

        

        

        /// <summary>
        /// Adds the SysVars group under root. User items and current-form items each depend on
        /// their own flag, and the report items, including CurrTime, appear only with the report
        /// flag.
        /// </summary>
        private void Add_SysVars(XmlElement root)
        {
            XmlElement S = Add_Group(root, "SysVars", ExpGroupLevel.e_XmlVarType_Element_WithType);
            if (_CESType_ExpOptionExists.hasSysVar_User)
            {
                Add_Item(S, "User.ManID");
                Add_Item(S, "User.OptTypeID");
                Add_Item(S, "User.Post");
                Add_Item(S, "User.DepID");
                Add_Item(S, "User.OppDepID");
                Add_Item(S, "User.RegionID");
                Add_Item(S, "User.SiteID");
                Add_Item(S, "User.PersType");
                Add_Item(S, "User.EmpType");
                Add_Item(S, "User.UserMobile");
                Add_Item(S, "User.Telephone");

            }


            if (_CESType_ExpOptionExists.hasSysVar_CurrentForm)
            {
                Add_Item(S, "CurrentForm.ManID");
                Add_Item(S, "CurrentForm.PBID");

            }
            // Now and CurrDate sit outside every flag, so each SysVars group has at least these
            // two items.
            Add_Item(S, "Now");
            Add_Item(S, "CurrDate");
            if (_CESType_ExpOptionExists.hasSysVar_Rep)
            {
                Add_Item(S, "此次点击操作前的数量");
                Add_Item(S, "此次点击操作有效数量");
                Add_Item(S, "总计");
                Add_Item(S, "绑定区域数年月日");
                Add_Item(S, "最大Spid"); 
                // CurrTime is the only system variable here given a remark; the others get an
                // empty Remark attribute.
                Add_Item(S, "CurrTime", "当前时间");
            }
        }

        /// <summary>
        /// Appends a group holding the two object-access function names, with no remarks.
        /// </summary>
        private void Add_ObjFuncs(XmlElement root)
        {  
            XmlElement RT = Add_Group(root, "Funcs", ExpGroupLevel.e_XmlVarType_Element_WithType);
            Add_Item(RT, "GetObjAtt");
            Add_Item(RT, "GetObjAttEx");
        }

        /// <summary>
        /// Turns _funcs into a Funcs group with one child group per distinct FuncType, in order of
        /// first appearance. Each entry becomes one item named by its Syntax and carrying its
        /// Remark; for example, the first two entries share one type, so they land as two items
        /// under a single type group. Content is not written to the XML.
        /// </summary>
        private void Add_Funcs(XmlElement root)
        {
            int i, idx;
            XmlElement XType;
            // Maps each type name to its group element, so later entries of the same type reuse
            // that element instead of creating a duplicate group.
            Dictionary<string, XmlElement> OTypeElms = new Dictionary<string, XmlElement>();
            string sFuncType, L6, L7;
            idx = _funcs.Count;
            var xFunc = Add_Group(root, "Funcs", ExpGroupLevel.e_XmlVarType_Element_WithType);
            for (i = 0; i < idx; i++)
            { 
                sFuncType = _funcs[i].FuncType;
                L6 = _funcs[i].Syntax;
                L7 = _funcs[i].Remark;
                if (OTypeElms.ContainsKey(sFuncType))
                {
                    XType = OTypeElms[sFuncType];
                }
                else
                {
                    XType = Add_Group(xFunc, sFuncType, ExpGroupLevel.e_XmlVarType_Element_WithType);
                    OTypeElms.Add(sFuncType, XType);
                }

                // An entry with an empty Syntax produces an item whose name attribute is empty.
                Add_Item(XType, L6, L7);
            }
        }

        /// <summary>
        /// Builds the Opers group the same way Add_Funcs builds Funcs, except that one entry can
        /// yield several items. Its Content is split on '|', and each piece becomes an item with an
        /// empty remark.
        /// </summary>
        private void Add_Operators(XmlElement root)
        {
            // Clears and refills the operator table on each call, so repeated GetOptions calls
            // produce the same operators.
            Init_Operators();
            int i, idx;
            XmlElement OpType; ;
            // Maps each operator type to its group element, so entries of the same type would
            // share one group.
            Dictionary<string, XmlElement> OpTypeElms = new Dictionary<string, XmlElement>();
            string sOpType, sContent;
            string sRemark = "";
            idx = _operators.Count;
            var xOpers = Add_Group(root, "Opers", ExpGroupLevel.e_XmlVarType_Element_WithType);
            for (i = 0; i < idx; i++)
            {
                sOpType = _operators[i].OpType;
                sContent = _operators[i].Content;
                if (OpTypeElms.ContainsKey(sOpType))
                {
                    OpType = OpTypeElms[sOpType];
                }
                else
                {
                    OpType = Add_Group(xOpers, sOpType, ExpGroupLevel.e_XmlVarType_Element_WithType);
                    OpTypeElms.Add(sOpType, OpType);
                }

                // One leading and one trailing pipe are removed before splitting so they do not
                // produce empty pieces; for "|+|-|" the split gives "+" and "-". A doubled pipe
                // inside the text still yields an empty piece.
                if (sContent.StartsWith("|"))
                {
                    sContent = sContent.Substring(1);
                }

                if (sContent.EndsWith("|"))
                {
                    sContent = sContent.Substring(0, sContent.Length - 1);
                }

                // Content without a pipe yields one piece, so the IF entry becomes a single item,
                // while "+|-|*|/" becomes four.
                string[] vS = sContent.Split('|');
                for (int j = 0; j < vS.Length; j++)
                {
                    // Items keep the order their pieces have in Content.
                    Add_Item(OpType, vS[j], sRemark);
                } 
            }
        }
        /// <summary>
        /// Creates an XmykfDef group element, attaches it to parent when one is given, and records
        /// its name, a fullname path and the numeric level. With a null parent the element is
        /// returned unattached, which is how GetOptions_DT gets its root.
        /// </summary>
        private XmlElement Add_Group(XmlElement parent, string name, ExpGroupLevel level = ExpGroupLevel.e_XmlVarType_Element_WithType)
        {
            XmlElement elem = _LangXMl.CreateElement("XmykfDef");
            string fullName;
            // The path prefix defaults to "Class/", so "SysVars" under the ES_Exp root gets the
            // fullname "Class/SysVars". The prefix is replaced only when the parent's tag name is
            // "Opers", in which case the parent's "parent" attribute is used instead.
            string parentPath = "Class/";
            if (parent != null)
            {
                parent.AppendChild(elem);
                if (parent.Name == "Opers")
                    parentPath = parent.GetAttribute("parent");
            }
            fullName = parentPath + name;
            elem.SetAttribute("name", name);
            elem.SetAttribute("fullname", fullName);
            // var_type stores the enum's integer value rather than its name, so whatever reads the
            // XML must use the same numbering of ExpGroupLevel.
            elem.SetAttribute("var_type", ((int)level).ToString());
            return elem;
        }

        /// <summary>
        /// Adds one item for a field and, depending on its data type, nests ready-made
        /// sub-expressions under that item rather than beside it.
        /// </summary>
        private void Add_Field(XmlElement parent, string fieldPath, Enum_ExpDataType dataType, string remark = "")
        {
            // Add_Item returns the new element, so the type-specific children below can be
            // appended to it.
            XmlElement fieldElem = Add_Item(parent, fieldPath, remark);
            switch (dataType)
            {
                // Numbers get five aggregate items; for "Orders.Amount", the first is
                // "Orders.Amount.Sum".
                case Enum_ExpDataType.esDTypeNum: // '数字型
                    {
                        Add_Item(fieldElem, "" + fieldPath + ".Sum");
                        Add_Item(fieldElem, "" + fieldPath + ".MAX");
                        Add_Item(fieldElem, "" + fieldPath + ".MIN");
                        Add_Item(fieldElem, "" + fieldPath + ".AVG");
                        Add_Item(fieldElem, "" + fieldPath + ".KXMYF.CNT");
                        break;
                    }
                // Dates, like any type not listed, add no children and leave just the field item.
                case Enum_ExpDataType.esDTypeDate: // '日期型
                    {
                        break;
                    }
                // Person-ID fields get seven fixed suffix items, one of them under an extra ".DR"
                // segment.
                case Enum_ExpDataType.eDataType_ManID:
                    {
                        Add_Item(fieldElem, "" + fieldPath + ".i是主管");

                        Add_Item(fieldElem, "" + fieldPath + ".DR.i是经办人");

                        Add_Item(fieldElem, "" + fieldPath + ".i读者职称ID");

                        Add_Item(fieldElem, "" + fieldPath + ".i读者分类ID");

                        Add_Item(fieldElem, "" + fieldPath + ".i工作性质ID");

                        Add_Item(fieldElem, "" + fieldPath + ".i证件类别ID");

                        Add_Item(fieldElem, "" + fieldPath + ".i已离退职者");
                        break;
                    }

                default:
                    {

                        break;
                    }

            }
        }

        /// <summary>
        /// Creates an "op" leaf, appends it to parent and sets both name and Remark, with Remark
        /// defaulting to an empty string. parent must be non-null, because AppendChild is called on
        /// it.
        /// </summary>
        private XmlElement Add_Item(XmlElement parent, string name, string remark = "")
        {
            XmlElement item = _LangXMl.CreateElement("op");
            parent.AppendChild(item);
            item.SetAttribute("name", name);
            item.SetAttribute("Remark", remark);
            return item;
        }

        /// <summary>
        /// Resets _operators to a fixed list. Each entry's OpType becomes a group, and its Content
        /// is the pipe-separated set of item names that Add_Operators will emit.
        /// </summary>
        private void Init_Operators()
        {
            _operators.Clear();

            _operators.Add(new tyOperatorDef() { Content = @"+|-|*|/", OpType = @"算术运算符" });

            _operators.Add(new tyOperatorDef() { Content = @"=|<>|>|<|>=|<=", OpType = @"比较运算符" });

            // This entry splits into three items, and its "+" repeats the arithmetic "+" under a
            // different group.
            _operators.Add(new tyOperatorDef() { Content = @"字符串连结|&|+", OpType = @"文本运算符" });

            _operators.Add(new tyOperatorDef() { Content = @"NOT|AND|OR", OpType = @"逻辑运算符" });

            _operators.Add(new tyOperatorDef() { Content = @"^", OpType = @"乘幂运算符" });

            _operators.Add(new tyOperatorDef() { Content = @"%", OpType = @"百分比计算符" });

            _operators.Add(new tyOperatorDef() { Content = @"IF(EXP,x,y)", OpType = @"条件计算符" });

            _operators.Add(new tyOperatorDef() { Content = "WITH(EXPLANATION@[v1,v2,v3,...])", OpType = @"数组" });

            _operators.Add(new tyOperatorDef() { Content = @"FOR(s,11,exp_condition[#a[i]:=i])", OpType = @"FOR循环" });

            _operators.Add(new tyOperatorDef() { Content = @"FIND([""sell_type"",AVG([amt1])])", OpType = @"FIND查找" });

            _operators.Add(new tyOperatorDef() { Content = @"FILTER([""sell_type"",sell_amt,EXP_CONDITION=sell_amt>2000])", OpType = @"FILTER过滤" });

            _operators.Add(new tyOperatorDef() { Content = @"ORDER([""Date"",ASC])", OpType = @"ORDER排序" });

            _operators.Add(new tyOperatorDef() { Content = @"BEFORE([""Date"",2009-12-12 ])", OpType = @"BEFORE比较函数" });

            // This Content has no pipe, so the whole concatenated string becomes one item name.
            _operators.Add(new tyOperatorDef() { Content = @"AFTER([""sell_type"")" + "¶" + "[备注 1(4173474)]sum([amt1],condition_dz=dz_mqm)" + "»" + @"(""auth_id"")=dz_mqm])", OpType = @"AFTER比较函数" });
        }

        /// <summary>
        /// Resets _funcs to a fixed list of function definitions. Each entry's FuncType names its
        /// group, and its Syntax and Remark become the item's name and remark text; multi-part text
        /// is joined with separator characters and passed on unchanged.
        /// </summary>
        private void Init_Funcs()
        {
            _funcs.Clear();

            _funcs.Add(new tyFuncDef() { Content = @"AND(logical1,logical2,…)", FuncType = @"逻辑函数", Syntax = @"and(x,y)", Remark = @"返回逻辑值：如果所有参数值均为逻辑true，则返回逻辑true；反之，返回逻辑false。["+ "¯" + @"判断指定的多个条件是否同时为真，AND函数(3478630)[PD636F626A20636C7373696423313432343234203D204F4C45466F726D61743B4761434D555F4E616D652]n1<10 AND n1>5 表示当n1<10；且n1>5时则返回logical 真值；反之返回logical 假值]"+ "¯" + @"判断指定的多个条件是否有一个为真，OR函数(3479456)[PD636F626A20636C7373696424204F4C45466F726D6174" + "¼" + @"3479467" + "¥" + @"122584]n1<10 OR n1>5 表示当n1<10；或者 n1>5时则返回logical 真值；反之返回logical 假值]"+ "¯" + @"ISNUMBER( Value )函数判断value是否是数值类型，如果是返回1,不是返回0(4573303)[ISNUMBER( Value )判断value是否是数值类型，如果" });

            _funcs.Add(new tyFuncDef() { Content = @"ISBN(str_ISBN , int_type )", FuncType = @"逻辑函数", Syntax = @"ISBN( A1 , 10)", Remark = @"str_ISBN 字符串型ISBN（如1-111-11111-3、1-111-11111-4）" + "¯" + @"int_type 指定格式" + "¯" + @"13：升级为ISBN-13（默认格式）" + "¯" + @"10：转换成ISBN-10标准" + "¯" + @"1：检查是否为ISBN-13" + "¯" + @"2：检查是否为ISBN-10" + "¯" + @"3：检查是否为ISBN" });

            _funcs.Add(new tyFuncDef() { Content = @"AVG(number1,number2,…)", FuncType = @"合计函数", Syntax = @"average(123,23123,123,123,213,231,234)", Remark = @"也是剔除空格" + "¯" + @"取选中单元格列表中的所有数值型类型字段进行平均计算" + "¯" + @"提示：['.'与'.']表示空值 ,如果这个范围内只要有 '*' 就会返回 'ERROR'" + "¯" + @"将所有参数进行合计后除以参数的个数,空格剔除不参与计算(3478746)[将所有参数进行合计后除以参数的个数,空格剔除不参与计算" + "¯" + @"average(12,24,3,2,1,¼¼123,123,'.',123,123,123,'test',123)" });

            _funcs.Add(new tyFuncDef() { Content = @"BEImportantYEAR(4119066[[1985,2005]])", FuncType = @"自定义函数", Syntax = @"BEImportantYEAR(4119066[[1985,2005]])", Remark = @"输入参数为: 整数类型的年份 ,比如2000" + "¯" + @"返回值类型: 1 => 重要時期 或 0 => 非重要時期" + "¯" + @"this is a sample house!" });

            // Entries with an empty Syntax, such as COL and ROW, become items with an empty name
            // and only a remark.
            _funcs.Add(new tyFuncDef() { Content = @"COL()", FuncType = @"报表函数", Syntax = @"", Remark = @"返回当前计算单元的列坐标。如果是绘制在查询表中，那么的返回的这个数值与当前记录无关。" + "¯" + @"例如：加入名称为 NM & amp() ;& amp() ;nbsp;的 数据表中的某字段From Cldb.dbo.BBID ,那么可以这样来使用。" + "¯" + @"Cldb.dbo.NM.COL" + "¯" + @"更灵活的用法是查询掌控表的方式。" + "¯" + @"例如：" + "¯" + @"Cldb.dbo.NM.Z=«今天»,则计算：列号=COL()，这样保证是当日的最后一次查报表是特殊情况报表，而不是正式数据。" });

            _funcs.Add(new tyFuncDef() { Content = @"FIELD()", FuncType = @"报表函数", Syntax = @"FIELD(4348761[[""内搜索_样本杂志_1""]],1,10)", Remark = @"假设，场增加一个虚表达式名为‘最小序号’,然后将表达式写成=FIELD(1,1,5),保存，再查询。返回的即是此数据集中类型最下“ID”列的最小值，同时还显示了第20行前面的三列字段。" + "¯" + @"如果改成=FILED(1)，则没有的返回值。因为，这是表达式‘最小序号’计算返回的单值，绑定的区域是第一列，第一行。" + "¯" + @"返回当前计算表达式结果集中的最大ID(3601102)[PD636F626A20636C7373696423313130323736203D204F4C45466F726D61743B4761434D555F56616C7565743120" + "¼" + @"3610918" + "¥" + @"122824]PD636F626A20693D203131" + "¼" + @"3611367" + "¥" + @"122824]假设，场增加一个虚表达式名为‘最小序号’,然后将表达式写成=FIELD(1,1,5),保存，再查询。返回的即是此数据集中类型最下“ID”列的最小值，同时还显示了第20行前面的三列字段。 如果改成=FILED(1)，则没有的返回值。因为，这是表达式‘最小序号’计算返回的单值，绑定的区域是第一列，第一行。]"+ "¼" + @"3611397" + "¥" + @"31248] FIELD(4298433[[a]] , ROW(), 最小ID(-1)[SUM(内搜_序[`a`.7-1])] ) 第2行的ID" + "¼" + @"3475860" + "¥" + @"45376" });

            _funcs.Add(new tyFuncDef() { Content = @"FULLTEXT( field_name /weights, search_text)", FuncType = @"报表函数", Syntax = @"fulltext(2004080801,""立志/10 分士/20 报国/50  |  宏图大业/100"")", Remark = @"field_name：视图的字段名(2004080801)" + "¯" + @"search_text：搜索关键词(立志/10 分士/20 报国/50 | 宏图大业/100)" + "¯" + @"利用webgantry全文索引功能，实现以关键词检索的功能。" + "¯" + @"【注：第二个参数搜索关键词的值为总权重】例：search_text的最大权重参考函数webgantry_maxpowergrade" + "¯" + @"1.字段名指的是希望搜索哪个字段" + "¯" + @"2.关键词搜索方面可以设置权重" + "¯" + @"3.可以嵌套查询结果集本身的【有效字段】" + "¯" + @"4.返回当前单元格字段包含search_text关键词的记录(3483876)[PD636F626A20636C7373696423363335383237203D204F4C45466F726D61743B4761434D555F50726F6772657373542120" + "¼" + @"3618425" + "¥" + @"15520] PD735F7374616E6461726420" + "¼" + @"3690440" + "¥" + @"91728]【★注: 此功能特强调拼写的个体性】]"+ "¯" + @"SMATCH( field_name/weights，search_text[,logic])" + "¯" + @"smatch(2004080801,""样本/10 杂志/20 "")" + "¯" + @"logic：逻辑运算(or逻辑或|and逻辑与|not逻辑非)" + "¯" + @"解释同fulltext( field_name /weights, search_text)的解释一样" });

            _funcs.Add(new tyFuncDef() { Content = @"ROW()", FuncType = @"报表函数", Syntax = @"", Remark = @"返回当前计算单元的行坐标。如果是绘制在查询表中，那么返回的这个数值与当前记录无关。" + "¯" + @"例如：加入' 名称' 的数据表中的某字段From cldb.dbo.BBID ,那么可以这样来使用。" + "¯" + @"cldb.dbo.name.ROW" + "¯" + @"更灵活的用法是查询掌控表的方式。" + "¯" + @"例如：" + "¯" + @"Cldb.dbo.NM.Z=«今天»,则计算：行号=ROW（），保证是当日的最后一次查报表是特殊情况报表，而不是正式数据。" });

            _funcs.Add(new tyFuncDef() { Content = @"COMBIN( number,num)", FuncType = @"其它函数", Syntax = @"COMBIN( 100, 2)", Remark = @"等于 100*99/2 (num=2)一般较小的数用这个Number 项目总数" + "¯" + @"Num 每一组合中的项目数" + "¯" + @"返回： Number!(num!(number!–num!))" + "¯" + @"返回给定数目对象的组合数。利用函数 COMBIN 可以确定一组对象所有可能的组合的数目。 对象之间的内部顺序无意义。此函数可用于二项式定理。" });

            _funcs.Add(new tyFuncDef() { Content = @"CONTT(field name,spacing,times)", FuncType = @"其它函数", Syntax = @"ContT(author_cname,∵,3)", Remark = @"表达式：ContT(field name,spacing,times)计算结果：将作为分隔符的字符串重复指定次数，并返回值为一个字符串。" + "¯" + @"field_name为字段名" + "¯" + @"spacing为字符串值" + "¯" + @"times为重复次数" + "¯" + @"返回当前字段名的字段值的前两位的字符串" + "¯" + @"返回的值为字符串" });

            // This entry keeps all of its text in Syntax and sets no Remark, so the whole joined
            // text becomes the item's name attribute.
            _funcs.Add(new tyFuncDef() { Content = @"FIRST(number1,chr)", FuncType = @"其它函数", Syntax = @"5523522" + "¯" + @"first(-123.45,'number')= '12'" + "¯" + @"由于first()函数返回值为一个字符串，使用时要注意其返回类型。" + "¯" + @"Number1要提取字符的字符串" + "¯" + @"Chr是数字类型名，参看下表" + "¯" + @"参数可取如下值：(其中number的索引值为2）:number,integer,numeric,float;char,varchar; doubule; 其中：每一个数据对应的整数值为" + "¯" + @"函数的返回值类型是字符串" + "¯" + @"好象不好使了。手工输入也不好使。" });

            _funcs.Add(new tyFuncDef() { Content = @"FULLTEXT( myField rights,field_name/weights, search_text, int_limit)", FuncType = @"其它函数", Syntax = @"=smatch(2004080801,""纠纷/10 事例"")" + "¯" + @"=smatch(2004080801,""纠纷/10 事例"",,2,""40"")" + "¯" + @"返回当前单元格字段包含search_text关键词的记录" + "¯" + @"函数说明：" + "¯" + @"（1）field_name：视图的字段名" + "¯" + @"（2）myField rights：4确认filed_name为正常字段2忽略FIELD_NAME信任search_text的关键字" + "¯" + @"（3）search_text：搜索关键词(立志/10 分士/20 报国/50 宏图/100)" + "¯" + @"（4）int_limit：限定常驻内存搜寻数值(默认值2,最大词型60)" + "¯" + @"【注：第二个参数搜索关键词的值为总权重】例：search_text的最大权重参考函数webgantry_maxpowergrade" + "¯" + @"【★限定常驻内存搜寻数值达2为能所有词并的位置关系】" + "¯" + @"说明1：假设搜索字符串为「清华 AND(计算机 OR(喜剧 NOT 电影) )」，那么它的词汇为清、清、华、计、计、算、算、机、喜、喜、剧、剧、电、电、影（可以用smatch('主题','清华 and 计算机 or 计算机','',1)进行验证).分别为15个词其实质是14个" + "¯" + @"说明2：查阅官方课题的算法_im_db_get_morpheme 取sNum个 并用strncpy复制于下个Pos的char日历数组的起点地址" + "¯" + @"修改对start_pos使用美工函数获取所在位置" + "¯" + @"返回当前单元格包和关键词值记录（3483876】" + "¯" + @"FULLTEXT(filed,search_text)" + "¯" + @"FULLTEXT(filed,search_text,intLimit)" + "¯" + @"FULLTEXT(filed,'',4)" + "¯" + @"如果“search_text”后面的“int_limit”写成非整数（不设置int_limit值），如” String”,计算函数会提示：“需要filed_name、 search_text、int_limit的组合！” 。(3650876)[如果“search_text”后面的“int_limit”写成非整数（不设置int_limit值），如” String”,计算函数会提示：“需要filed_name、 search_text、int_limit的组合！” 。]" + "¯" + @"入口参数应有几个：filed_name、search_text、int_limit" + "¯" + @"search_text指的是关键词，关键词后面可跟'/number'，也可以不跟。" + "¯" + @"关键词后可跟'/number',是关键词的总权重number。number值越高的词越重要，检索结果的匹配越相近。" + "¯" + @"若关键词后可不跟'/number',则系统按照设置在smatch中的total_weight处理。" + "¯" + @"准确来说因该是，分最大词的权重相加。" + "¯" + @"返回值：满足搜索条件，返回匹配到的记录数" });

            _funcs.Add(new tyFuncDef() { Content = @"GETORDERNO(field_set,basis_field,order_type)", FuncType = @"其它函数", Syntax = @"表达式：getOrderNo(5523552 , “now()”, “desc”)" + "¯" + @"对指定的字段进行排序，并显示出来排序之后的标号" + "¯" + @"field_set指出要排序的集合名称" + "¯" + @"basis_field指出要采用那个字段作为排序的基准" + "¯" + @"order_type代表排序的方法" + "¯" + @"函数运行的结果将返回当前单元格的排序标号" });

            _funcs.Add(new tyFuncDef() { Content = @"Left(field_name, count)", FuncType = @"文本函数", Syntax = @"=left(author_cname,2) " + "¯" + @"=left('abc,2)" + "¯" + @"=left('中国',2)" + "¯" + @"返回当前单元格字段值前指定个数的字符串记录（3920594)[返回当前单元格字段值前指定个数的字符串记录]" + "¯" + @"声明部分：" + "¯" + @"（1）field_name：字段名(2848759)[可用来提取字符串的前n位。此函数的语法如下：left('abc',2)]" + "¯" + @"（2）count：数字" + "¯" + @"（3）函数将要提取字段值的字符串中的前count位" + "¯" + @"（4）返回当前单元格字段值前指定个数的字符串记录" });

            _funcs.Add(new tyFuncDef() { Content = @"Max(数值列表或单元表达式区域)", FuncType = @"文本函数", Syntax = @"max( A1:B2  )" + "¯" + @"MAX是最大函数" + "¯" + @"MAX函数返回一组值中的最大值" + "¯" + @"语法" + "¯" + @"MAX[arguments]" + "¯" + @"MAX函数语法包含以下参数：" + "¯" + @"arguments" + "¯" + @"必要的。数值、空白单元格、逻辑值或文本表达式。如果参数为数组或引用，只使用其中的数字。数组或引用中的空白单元格、逻辑值、文本或错误值将被忽略" });

            _funcs.Add(new tyFuncDef() { Content = @"Trim(field_name)", FuncType = @"文本函数", Syntax = @"表达式：Trim('   ss ')" + "¯" + @"计算出此字符串将返回“ss”" + "¯" + @"说明：从字符串中清除头尾空格。例如，trim(“    Fourth Quarter”)返回“FourthQuarter”" + "¯" + @"声明部分：" + "¯" + @"（1）field_name： 字段名" + "¯" + @"（2）函数将要计算字段值的字符串" + "¯" + @"（3）返回当前单元格字段前后空格去除后的字符串记录" });

            _funcs.Add(new tyFuncDef() { Content = @"Right(field_name, count)", FuncType = @"文本函数", Syntax = @"表达式：Right(author_cname,2)" + "¯" + @"计算“author_cname”字段中值的后两位字符串" + "¯" + @"说明：右边，从一个文本字符串的最后一个字符开始返回指定个数的字符。" + "¯" + @"声明部分：" + "¯" + @"（1）field_name：字段名" + "¯" + @"（2）count：数字" + "¯" + @"（3）函数将要提取字段值的字符串中的前count位" + "¯" + @"（4）返回当前单元格字段值后指定个数的字符串记录" });

            _funcs.Add(new tyFuncDef() { Content = @"Len(msg, int_type)", FuncType = @"文本函数", Syntax = @"=len(author_cname 2) " + "¯" + @"=len('中aa')" + "¯" + @"表达式：Len('中国')" + "¯" + @"计算结果：返回值是一个整数，写在查询视图上" + "¯" + @"Len(author_cname，2) " + "¯" + @"（1）返回当前单元格字段值的字符串长度" + "¯" + @"（2）由于中文一个字占有两个字节,返回的是字节数" });

            _funcs.Add(new tyFuncDef() { Content = @"Min(数值列表或单元表达式区域)", FuncType = @"文本函数", Syntax = @"min(A1:B5)						" + "¯" + @"MIN是最小函数" + "¯" + @"MIN函数返回一组值中的最小值" + "¯" + @"语法" + "¯" + @"MIN[arguments]" + "¯" + @"MIN函数语法包含以下参数：" + "¯" + @"arguments" + "¯" + @"必要的。数值、空白单元格、逻辑值或文本表达式。如果参数为数组或引用，只使用其中的数字。数组或引用中的空白单元格、逻辑值、文本或错误值将被忽略" });

            _funcs.Add(new tyFuncDef() { Content = @"MOD", FuncType = @"文本函数", Syntax = @"数表达式：MOD(5523552, '12')" + "¯" + @"此函数主要用的求余运算，即（5523552/12）结果返回的只是余数" + "¯" + @"Number1为数值" + "¯" + @"NumberM为余数" + "¯" + @"函数返回为整数" });

            _funcs.Add(new tyFuncDef() { Content = @"CurrDate", FuncType = @"日期函数", Syntax = @"今天", Remark = @"返回系统日期" });

            _funcs.Add(new tyFuncDef() { Content = @"DAYS360(date1,date2,method)", FuncType = @"日期函数", Syntax = @"", Remark = @"date1 和 date2 为具体的日期，或对包含日期或时间的文本单元格的引用。" + "¯" + @"method 为可选项，用来指定计算天数的类型：如果 method 为 0 或忽略，则使用美国方式(NASD)；如果method 为 TRUE，则使用欧洲方式。" + "¯" + @"结果为返回两日期相差天数（整天）" });

            _funcs.Add(new tyFuncDef() { Content = @"Day(msg)", FuncType = @"日期函数", Syntax = @"今天", Remark = @"1. 这个函数返回分析时刻的年月日期" + "¯" + @"2. 返回输入字段的日" + "¯" + @"3. Day(«今天»)取系统日期" });

            _funcs.Add(new tyFuncDef() { Content = @"Hour(msg)", FuncType = @"日期函数", Syntax = @"Now", Remark = @"1. 返回输入字段的小时" + "¯" + @"2. hour(«now»)取系统时间" });

            _funcs.Add(new tyFuncDef() { Content = @"WEEK(msg,int_type)", FuncType = @"日期函数", Syntax = @"now", Remark = @"返回输入字段的第几周" });

            _funcs.Add(new tyFuncDef() { Content = @"Minute(msg)", FuncType = @"日期函数", Syntax = @"" + "¯" + @"Now", Remark = @"返回输入字段的分钟" + "¯" + @"Minute(«now»)取系统时间" });

            _funcs.Add(new tyFuncDef() { Content = @"isNumber(value)", FuncType = @"日期函数", Syntax = @"isNumber('111')" + "¯" + @"返回 1" + "¯" + @"这个函数用来判断value是否为数值类型，如果是就返回1，如果不是就返回0。" + "¯" + @"函数返回：" + "¯" + @"如果value是数值类型，就返回1,否则返回0" + "¯" + @"返回值类型：" + "¯" + @"返回整数" });

            _funcs.Add(new tyFuncDef() { Content = @"IsNumber3(型似值)", FuncType = @"日期函数", Syntax = @"IsNumber ('111')" + "¯" + @"返回 1" + "¯" + @"数值型:整数、小数形式的数，计算机中的绝对数值无变化" + "¯" + @"返回整数1:符合" + "¯" + @"仅有0" + "¯" + @"StrType==""0""==>数据符合)" + "¯" + @"StrType!=""0""==>不符合" });

            _funcs.Add(new tyFuncDef() { Content = @"IsDate", FuncType = @"日期函数", Syntax = @"", Remark = @"这个函数用来判断value是否为日期类型，如果是就返回1，如果不是就返回0。" + "¯" + @"函数返回：" + "¯" + @"如果value是日期类型，就返回1,否则返回0" + "¯" + @"返回值类型：" + "¯" + @"返回整数" });

            _funcs.Add(new tyFuncDef() { Content = @"Month(msg)", FuncType = @"日期函数", Syntax = @"Hour", Remark = @"返回函数输入字段的月" });

            _funcs.Add(new tyFuncDef() { Content = @"Second(msg)", FuncType = @"日期函数", Syntax = @"2004年12月09日 10时37分19秒", Remark = @"返回输入字段的当前秒数;类型为字符串" + "¯" + @"通俗描述：='2004年12月09日 10时37分19秒'.Second 返回值='19'" });

            _funcs.Add(new tyFuncDef() { Content = @"Year(msg)", FuncType = @"日期函数", Syntax = @"msg", Remark = @"返回函数输入字段的年" });

            _funcs.Add(new tyFuncDef() { Content = @"GetObjAttributeEx(object_path,obj参数或字符串参数 ,att_name,att_name参数或字符串参数)", FuncType = @"系统集函数", Syntax = @"表达式：GetObjAttributeEx(object_path,obj_arg ,att_name,att_arg)" + "¯" + @"函数的作用：" + "¯" + @"这个函数是GetObjAttribut函数增强版。这个函数除了能返回一个结果集对象的属性值外还能返回系统的服务器的属性。" + "¯" + @"如加入表达式 ： 最早投稿时间='=GetObjAttributeEx(«system»,«»,«time_now»,«»)'，考虑一个可能的应用方案假设：某论文的投稿日期为2006-12-12 12:00.0 那么加入表达式落笔时间后就能可以得到一个可视化的投稿时间" + "¯" + @"对窗口加入表达式12执行查询后，返回的结果包含从系统中得到时间" + "¯" + @"参数定义：" + "¯" + @"（1）object_path 参数：这个参数决定了要得到属性的对象名称。当这个参数为***“system”***时，函数将通过系统获得当前的时间。" + "¯" + @"（2）obj_arg 参数：这个参数可以决定得到对象中哪个对象的属性。当这里我们使用的是系统集时，这个参数可以为空字符串。" + "¯" + @"（3）att_name参数：这个参数可以决定得到对象的属性名称。当这里使用的是系统集时，***“time_now”***表示当前时系统的时间。" + "¯" + @"（4）att_arg参数：这个参数可以决定得到对象属性中的哪个属性。当这里使用的是系统集时，这个参数可以为空字符串。" });

            _funcs.Add(new tyFuncDef() { Content = @"GetObjAttribute( object_path,att_name)", FuncType = @"系统集函数", Syntax = @"getObjAttribute('itm_titl','u_id') " + "¯" + @"获得 itm_titl 的 id" + "¯" + @"getObjAttribute(«sel_slct 1/ -»,«sel_slct_oh»)" + "¯" + @"获得表 sel_slct 的 sel_slct_oh 列" + "¯" + @"getObjAttribute(«sel_slct 1/ -»,«sel_slct_an»)" + "¯" + @"可以获得 表 sel_slct 的 sel_slct_an 列" + "¯" + @"表达式：GetObjAttribute(object_path,attname)" + "¯" + @"函数的作用：" + "¯" + @"将你指定的属性添加到当面视图的窗口中。目前这个属性现在不支持对象以外的表达式2.这个属性有了增强版，就是GetObjectEx函数。" + "¯" + @"object_path:指定的属性的对象的名称。例：指定对象是sky" + "¯" + @"attname:指定sky对象的属性值" + "¯" + @"如增加了表达或式a并在表达或式a填写=GetObjAttribute(«sky»,«name»)确定之后，在点击【计算】报表即计算出 查名为«sky»的名为«name»的对象信息的字段再返回到表达或式a中" });

            _funcs.Add(new tyFuncDef() { Content = @"GetObjAtt(set_name)", FuncType = @"系统集函数", Syntax = @"getObjAttExample «sky»,«name» 的返回结果为 6768 " + "¯" + @"'itm_titel的u_id集合为id' getObjAttExample «itm_titel»,«u_id» 返回" + "¯" + @"getObjAttExample «sel_slct 1»,«sel_slct_ch» 返回展开" + "¯" + @"getObjAttExample «sel_slct 1»,«sel_slct_an» 返回 N78e0" + "¯" + @"表达式：GetObjAtt(set_name)" + "¯" + @"函数的作用：" + "¯" + @"返回一个指定对象的指定属性值的函数。该属性可以在系统集里进行微量操作" + "¯" + @"set_name系统集名字!例：指定对象是sky，" + "¯" + @"它的属性是name返回的属性是sky.name=6768" + "¯" + @"1．在数据表认证查询视图(游戏设计，以下同)中加入一个名为«GetObjAtt»((tsString ) m_strLabel),表达式为=«GetObjAtt(«sky»,«name»)» 解析：返回系统集名为sky的属性集«name»集的属性。" + "¯" + @"2．返回（获取）系统单位名称" + "¯" + @"应用表达式：当记录在修改状态时：控制范围='=«=ReportGetObjAtt(«stf_orgu»,«org_cnam»)'" + "¯" + @"返回参数说明：查询数据表名」名称在stf_orgu集合上；输入查询数据表名」参数名是org_cnam，返回一组记录类型集;" });
        }
    }
}
