using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using CLDBCommon;

namespace ClESRule
{
    public partial class CESExpresstion
    {
        private List<Token> m_tokens;
        private int m_pos;
        private XmlDocument m_doc;

        #region Verify: formula -> node tree

        /// <summary>
        /// Parses expr and checks that its result fits dataType. On success parsedXml holds the
        /// node tree (root "tag" element); on failure ErrNumber/ErrDescription tell why.
        /// </summary>
        public bool Verify(ESRuleDataType dataType, string expr, ref string parsedXml)
        {
            ClearError();
            try
            {
                XmlElement root = Parse(expr);
                ESRuleDataType got = TypeOf(root);
                bool ok;
                switch (dataType)
                {
                    case ESRuleDataType.kDataTypeLogic:
                        ok = got == ESRuleDataType.kDataTypeLogic || got == ESRuleDataType.kDataTypeVar;
                        break;
                    case ESRuleDataType.kDataTypeNum:
                        ok = got == ESRuleDataType.kDataTypeNum || got == ESRuleDataType.kDataTypeVar || got == ESRuleDataType.kDataTypeNone;
                        break;
                    case ESRuleDataType.kDataTypeDate:
                        ok = got == ESRuleDataType.kDataTypeDate || got == ESRuleDataType.kDataTypeString
                            || got == ESRuleDataType.kDataTypeVar || got == ESRuleDataType.kDataTypeNone;
                        break;
                    default:
                        ok = true;
                        break;
                }
                if (!ok)
                {
                    SetError(11, string.Format("The formula '{0}' does not give a value of the type required ({1}).", expr, dataType));
                    return false;
                }
                parsedXml = root.OuterXml;
                return true;
            }
            catch (ExpException e)
            {
                SetError(10, e.Message);
                return false;
            }
        }

        private XmlElement Parse(string expr)
        {
            if (string.IsNullOrEmpty(expr) || expr.Trim().Length == 0)
            {
                throw new ExpException("The formula is empty.");
            }
            m_tokens = Tokenize(expr);
            m_pos = 0;
            m_doc = new XmlDocument();
            XmlElement root = ParseOr();
            if (Peek.Kind != TokenKind.End)
            {
                throw new ExpException(string.Format("Unexpected '{0}' at position {1}.", Peek.Text, Peek.Pos + 1));
            }
            return root;
        }

        private Token Peek
        {
            get { return m_tokens[m_pos]; }
        }

        private bool IsWord(string word)
        {
            return Peek.Kind == TokenKind.Name && !Peek.Bracketed && Peek.Parts.Count == 1
                && string.Equals(Peek.Text, word, StringComparison.OrdinalIgnoreCase);
        }

        private bool IsOp(params string[] ops)
        {
            return Peek.Kind == TokenKind.Op && Array.IndexOf(ops, Peek.Text) >= 0;
        }

        private void Expect(TokenKind kind, string what)
        {
            if (Peek.Kind != kind)
            {
                throw new ExpException(string.Format("'{0}' expected at position {1}.", what, Peek.Pos + 1));
            }
            m_pos++;
        }

        private XmlElement Node(ESRuleSymbolType symbol, ESRuleDataType dataType, string text, params XmlElement[] children)
        {
            XmlElement n = m_doc.CreateElement("tag");
            n.SetAttribute("symbol", ((int)symbol).ToString());
            n.SetAttribute("dataType", ((int)dataType).ToString());
            n.SetAttribute("text", text);
            n.SetAttribute("inSubQry", "0");
            foreach (XmlElement c in children)
            {
                n.AppendChild(c);
            }
            return n;
        }

        private static ESRuleDataType TypeOf(XmlElement n)
        {
            return (ESRuleDataType)int.Parse(n.GetAttribute("dataType"));
        }

        private static void Require(XmlElement n, bool logic)
        {
            ESRuleDataType t = TypeOf(n);
            if (t == ESRuleDataType.kDataTypeVar || t == ESRuleDataType.kDataTypeNone)
            {
                return;
            }
            if (logic != (t == ESRuleDataType.kDataTypeLogic))
            {
                throw new ExpException(string.Format("'{0}' {1} a condition here.", n.GetAttribute("text"), logic ? "must be" : "cannot be"));
            }
        }

        private XmlElement ParseOr()
        {
            XmlElement left = ParseAnd();
            while (IsWord("or"))
            {
                m_pos++;
                XmlElement right = ParseAnd();
                Require(left, true);
                Require(right, true);
                left = Node(ESRuleSymbolType.kConditionOperator, ESRuleDataType.kDataTypeLogic, "or", left, right);
            }
            return left;
        }

        private XmlElement ParseAnd()
        {
            XmlElement left = ParseNot();
            while (IsWord("and"))
            {
                m_pos++;
                XmlElement right = ParseNot();
                Require(left, true);
                Require(right, true);
                left = Node(ESRuleSymbolType.kConditionOperator, ESRuleDataType.kDataTypeLogic, "and", left, right);
            }
            return left;
        }

        private XmlElement ParseNot()
        {
            if (IsWord("not"))
            {
                m_pos++;
                XmlElement inner = ParseNot();
                Require(inner, true);
                return Node(ESRuleSymbolType.kNotOperator, ESRuleDataType.kDataTypeLogic, "not", inner);
            }
            return ParseComparison();
        }

        private XmlElement ParseComparison()
        {
            XmlElement left = ParseConcat();
            if (IsOp("=", "<>", "!=", ">", ">=", "<", "<=", "*=", "=*") || IsWord("like"))
            {
                string op = Peek.Text.ToLowerInvariant();
                m_pos++;
                XmlElement right = ParseConcat();
                Require(left, false);
                Require(right, false);
                ESRuleSymbolType sym = op == "*=" || op == "=*" ? ESRuleSymbolType.StringBeginWith : ESRuleSymbolType.kComparisonOperator;
                return Node(sym, ESRuleDataType.kDataTypeLogic, op == "!=" ? "<>" : op, left, right);
            }
            if (IsWord("is"))
            {
                m_pos++;
                bool not = IsWord("not");
                if (not) m_pos++;
                if (!IsWord("null")) throw new ExpException(string.Format("'null' expected at position {0}.", Peek.Pos + 1));
                m_pos++;
                return Node(ESRuleSymbolType.kIsNullOperator, ESRuleDataType.kDataTypeLogic, not ? "is not null" : "is null", left);
            }
            bool notIn = IsWord("not") && m_tokens[m_pos + 1].Kind == TokenKind.Name
                && string.Equals(m_tokens[m_pos + 1].Text, "in", StringComparison.OrdinalIgnoreCase);
            if (IsWord("in") || notIn)
            {
                m_pos += notIn ? 2 : 1;
                Expect(TokenKind.LParen, "(");
                XmlElement node = Node(ESRuleSymbolType.kInOperator, ESRuleDataType.kDataTypeLogic, notIn ? "not in" : "in", left);
                do
                {
                    node.AppendChild(ParseConcat());
                } while (Peek.Kind == TokenKind.Comma && m_pos++ >= 0);
                Expect(TokenKind.RParen, ")");
                return node;
            }
            return left;
        }

        private XmlElement ParseConcat()
        {
            XmlElement left = ParseSum();
            while (IsOp("&"))
            {
                m_pos++;
                XmlElement right = ParseSum();
                left = Node(ESRuleSymbolType.kComposeStrOperator, ESRuleDataType.kDataTypeString, "&", left, right);
            }
            return left;
        }

        private XmlElement ParseSum()
        {
            XmlElement left = ParseTerm();
            while (IsOp("+", "-"))
            {
                string op = Peek.Text;
                m_pos++;
                XmlElement right = ParseTerm();
                Require(left, false);
                Require(right, false);
                ESRuleDataType lt = TypeOf(left), rt = TypeOf(right);
                // date - date gives days, date +/- number gives a date.
                ESRuleDataType t = lt == ESRuleDataType.kDataTypeDate && rt != ESRuleDataType.kDataTypeDate ? ESRuleDataType.kDataTypeDate
                    : lt == ESRuleDataType.kDataTypeString && rt == ESRuleDataType.kDataTypeString && op == "+" ? ESRuleDataType.kDataTypeString
                    : ESRuleDataType.kDataTypeNum;
                left = Node(ESRuleSymbolType.kSumOperator, t, op, left, right);
            }
            return left;
        }

        private XmlElement ParseTerm()
        {
            XmlElement left = ParsePower();
            while (IsOp("*", "/", "%"))
            {
                string op = Peek.Text;
                m_pos++;
                XmlElement right = ParsePower();
                Require(left, false);
                Require(right, false);
                left = Node(ESRuleSymbolType.kMulticationOperator, ESRuleDataType.kDataTypeNum, op, left, right);
            }
            return left;
        }

        private XmlElement ParsePower()
        {
            XmlElement left = ParseUnary();
            while (IsOp("^"))
            {
                m_pos++;
                XmlElement right = ParseUnary();
                left = Node(ESRuleSymbolType.kMulticationOperator, ESRuleDataType.kDataTypeNum, "^", left, right);
            }
            return left;
        }

        private XmlElement ParseUnary()
        {
            if (IsOp("-"))
            {
                m_pos++;
                XmlElement inner = ParseUnary();
                Require(inner, false);
                return Node(ESRuleSymbolType.kMinusOperator, ESRuleDataType.kDataTypeNum, "-", inner);
            }
            return ParsePrimary();
        }

        private XmlElement ParsePrimary()
        {
            Token tk = Peek;
            switch (tk.Kind)
            {
                case TokenKind.Number:
                    m_pos++;
                    return Node(ESRuleSymbolType.kConstantSymbol, ESRuleDataType.kDataTypeNum, tk.Text);
                case TokenKind.String:
                    m_pos++;
                    return Node(ESRuleSymbolType.kConstantSymbol, ESRuleDataType.kDataTypeString, tk.Text);
                case TokenKind.SysVar:
                    m_pos++;
                    string v = tk.Text.ToLowerInvariant();
                    // The login user's variables ({vUserName}, {vDept}, {vOrg} …) are user symbols.
                    bool user = v.StartsWith("{vuser") || v.StartsWith("{vdept") || v.StartsWith("{vorg");
                    return Node(user ? ESRuleSymbolType.kSysvarUserSymbol : ESRuleSymbolType.kSysvarSymbol,
                        v == "{vdate}" || v == "{vnow}" || v.EndsWith("date}") || v.EndsWith("time}") ? ESRuleDataType.kDataTypeDate : ESRuleDataType.kDataTypeString,
                        tk.Text);
                case TokenKind.LParen:
                    m_pos++;
                    XmlElement inner = ParseOr();
                    Expect(TokenKind.RParen, ")");
                    return inner;
                case TokenKind.Name:
                    m_pos++;
                    if (Peek.Kind == TokenKind.LParen && tk.Parts.Count == 1 && !tk.Bracketed)
                    {
                        return ParseFunction(tk.Text);
                    }
                    return ResolveName(tk);
            }
            throw new ExpException(tk.Kind == TokenKind.End ? "The formula ends too early."
                : string.Format("Unexpected '{0}' at position {1}.", tk.Text, tk.Pos + 1));
        }

        private XmlElement ParseFunction(string name)
        {
            m_pos++; // (
            bool group = Array.IndexOf(s_groupFuncs, name.ToLowerInvariant()) >= 0;
            XmlElement node = Node(group ? ESRuleSymbolType.esGroupFunc : ESRuleSymbolType.kFuncSymbol, ESRuleDataType.kDataTypeVar, name);
            if (group)
            {
                node.SetAttribute("ifgrpby", "1");
            }
            if (Peek.Kind != TokenKind.RParen)
            {
                do
                {
                    if (IsOp("*") && m_tokens[m_pos + 1].Kind == TokenKind.RParen)
                    {
                        m_pos++;
                        node.AppendChild(Node(ESRuleSymbolType.kConstKeywordSymbol, ESRuleDataType.kDataTypeVar, "*"));
                    }
                    else
                    {
                        node.AppendChild(ParseOr());
                    }
                } while (Peek.Kind == TokenKind.Comma && m_pos++ >= 0);
            }
            Expect(TokenKind.RParen, ")");
            string lower = name.ToLowerInvariant();
            ESRuleDataType t = ESRuleDataType.kDataTypeVar;
            if (lower == "count" || lower == "sum" || lower == "avg" || lower == "len" || lower == "datediff")
            {
                t = ESRuleDataType.kDataTypeNum;
            }
            else if ((lower == "max" || lower == "min") && node.ChildNodes.Count == 1)
            {
                t = TypeOf((XmlElement)node.FirstChild);
            }
            node.SetAttribute("dataType", ((int)t).ToString());
            return node;
        }

        private XmlElement ResolveName(Token tk)
        {
            if (tk.Parts.Count == 1 && !tk.Bracketed)
            {
                switch (tk.Text.ToLowerInvariant())
                {
                    case "null":
                        return Node(ESRuleSymbolType.kConstKeywordSymbol, ESRuleDataType.kDataTypeNone, "null");
                    case "true":
                        return Node(ESRuleSymbolType.kConstKeywordSymbol, ESRuleDataType.kDataTypeLogic, "1=1");
                    case "false":
                        return Node(ESRuleSymbolType.kConstKeywordSymbol, ESRuleDataType.kDataTypeLogic, "1=0");
                }
            }
            string tab = tk.Parts.Count >= 2 ? tk.Parts[tk.Parts.Count - 2] : "";
            string fld = tk.Parts[tk.Parts.Count - 1];
            ExpTable t;
            ExpField f;
            if (tab.Length == 0)
            {
                // A bare field name is taken from the one loaded data table that holds it.
                foreach (ExpTable one in m_dts.Values)
                {
                    if (one.Fields.ContainsKey(fld))
                    {
                        if (tab.Length != 0 && !string.Equals(tab, one.Name, StringComparison.OrdinalIgnoreCase))
                        {
                            throw new ExpException(string.Format("The field name '{0}' is ambiguous: write it as table.field.", fld));
                        }
                        tab = one.Name;
                    }
                }
            }
            if (m_dts.TryGetValue(tab, out t) && t.Fields.TryGetValue(fld, out f))
            {
                XmlElement n = Node(ESRuleSymbolType.kDataFieldSymbol, f.DataType, "[" + t.Name + "].[" + f.Name + "]");
                n.SetAttribute("primary", t.Name + "." + f.Name);
                n.SetAttribute("dtId", t.Id.ToString());
                n.SetAttribute("fldId", f.Id.ToString());
                return n;
            }
            if (m_rtts.TryGetValue(tab, out t) && t.Fields.TryGetValue(fld, out f))
            {
                XmlElement n = Node(ESRuleSymbolType.kFormFieldSymbol, f.DataType, "[" + t.Name + "].[" + f.Name + "]");
                n.SetAttribute("rttId", t.Id.ToString());
                n.SetAttribute("rtfId", f.Id.ToString());
                n.SetAttribute("rttName", t.Name);
                n.SetAttribute("rtfName", f.Name);
                n.SetAttribute("content", "this." + t.Name + "." + f.Name);
                n.SetAttribute("created", "1");
                return n;
            }
            if (m_caxTabs.TryGetValue(tab, out t) && t.Fields.TryGetValue(fld, out f))
            {
                XmlElement n = Node(ESRuleSymbolType.esTextVariable, f.DataType, t.Name + "." + f.Name);
                n.SetAttribute("caxTName", t.Name);
                n.SetAttribute("caxFName", f.Name);
                n.SetAttribute("caxDocType", m_caxDocType.ToString());
                return n;
            }
            throw new ExpException(string.Format("Unknown name '{0}' at position {1}.", tk.Text, tk.Pos + 1));
        }

        #endregion

        #region GetSpec: node tree -> SQL

        /// <summary>
        /// Writes the tree that Verify returned as SQL for the DBMS dbType: guiSpec gets the tree,
        /// sqlSpec the SQL; with convertHaving, the conditions over group functions of a top-level
        /// "and" go to havingSpec instead.
        /// </summary>
        public bool GetSpec(string spec, int dbType, ref string guiSpec, ref string sqlSpec, ref string havingSpec, bool convertHaving)
        {
            ClearError();
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(spec);
                XmlElement root = doc.DocumentElement;
                DBMSTypes dbms = (DBMSTypes)dbType;
                // Names are bracketed for SQL Server only, as the rules write them (_AddSquareBrackets).
                foreach (XmlElement f in root.SelectNodes("descendant-or-self::*[@primary]"))
                {
                    string p = f.GetAttribute("primary");
                    int dot = p.LastIndexOf('.');
                    f.SetAttribute("text", Quote(p.Substring(0, dot), dbms) + "." + Quote(p.Substring(dot + 1), dbms));
                }
                string where = "";
                string having = "";
                if (convertHaving && TypeOf(root) == ESRuleDataType.kDataTypeLogic)
                {
                    List<XmlElement> conjuncts = new List<XmlElement>();
                    Conjuncts(root, conjuncts);
                    foreach (XmlElement c in conjuncts)
                    {
                        bool grp = c.SelectSingleNode("descendant-or-self::*[@ifgrpby='1']") != null;
                        string sql = ToSql(c, dbms);
                        if (grp)
                            having = having.Length == 0 ? sql : having + " and " + sql;
                        else
                            where = where.Length == 0 ? sql : where + " and " + sql;
                    }
                }
                else
                {
                    where = ToSql(root, dbms);
                }
                guiSpec = root.OuterXml;
                sqlSpec = where;
                havingSpec = having;
                return true;
            }
            catch (Exception e)
            {
                SetError(20, "Error in GetSpec: " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// With UseIsNull, a field compared is read with the DBMS null function, so that an empty
        /// number counts as 0 and an empty text as ''.
        /// </summary>
        private static string WithIsNull(XmlElement n, string sql, DBMSTypes dbms)
        {
            ESRuleSymbolType sym = (ESRuleSymbolType)int.Parse(n.GetAttribute("symbol"));
            if (sym != ESRuleSymbolType.kDataFieldSymbol && sym != ESRuleSymbolType.kFormFieldSymbol && sym != ESRuleSymbolType.esTextVariable)
            {
                return sql;
            }
            switch (TypeOf(n))
            {
                case ESRuleDataType.kDataTypeNum:
                    return SqlHelper.IsNullFunc(dbms) + "(" + sql + ",0)";
                case ESRuleDataType.kDataTypeString:
                case ESRuleDataType.kDataTypeNText:
                    return SqlHelper.IsNullFunc(dbms) + "(" + sql + ",'')";
                default:
                    return sql;
            }
        }

        private static string Quote(string name, DBMSTypes dbms)
        {
            return dbms == DBMSTypes.SqlServer ? "[" + name + "]" : name;
        }

        private static void Conjuncts(XmlElement n, List<XmlElement> list)
        {
            if (n.GetAttribute("symbol") == ((int)ESRuleSymbolType.kConditionOperator).ToString() && n.GetAttribute("text") == "and")
            {
                foreach (XmlElement c in n.ChildNodes)
                {
                    Conjuncts(c, list);
                }
                return;
            }
            list.Add(n);
        }

        private string ToSql(XmlElement n, DBMSTypes dbms)
        {
            ESRuleSymbolType sym = (ESRuleSymbolType)int.Parse(n.GetAttribute("symbol"));
            string text = n.GetAttribute("text");
            List<string> a = new List<string>();
            bool compare = sym == ESRuleSymbolType.kComparisonOperator || sym == ESRuleSymbolType.StringBeginWith;
            foreach (XmlElement c in n.ChildNodes)
            {
                a.Add(compare && UseIsNull ? WithIsNull(c, ToSql(c, dbms), dbms) : ToSql(c, dbms));
            }
            bool plusConcat = dbms == DBMSTypes.SqlServer;
            switch (sym)
            {
                case ESRuleSymbolType.kConstantSymbol:
                    if (TypeOf(n) == ESRuleDataType.kDataTypeString)
                    {
                        string v = text.Substring(1, text.Length - 2).Replace(text.Substring(0, 1) + text.Substring(0, 1), text.Substring(0, 1));
                        return "'" + v.Replace("'", "''") + "'";
                    }
                    return text;
                case ESRuleSymbolType.kComposeStrOperator:
                    return "(" + a[0] + (plusConcat ? " + " : " || ") + a[1] + ")";
                case ESRuleSymbolType.kSumOperator:
                case ESRuleSymbolType.kComparisonOperator:
                    return "(" + a[0] + " " + text + " " + a[1] + ")";
                case ESRuleSymbolType.kMulticationOperator:
                    return text == "^" ? "power(" + a[0] + "," + a[1] + ")" : "(" + a[0] + " " + text + " " + a[1] + ")";
                case ESRuleSymbolType.StringBeginWith:
                    string pct = plusConcat ? " + '%'" : " || '%'";
                    return text == "*="
                        ? "(" + a[0] + " like " + a[1] + pct + ")"
                        : "(" + a[1] + " like " + a[0] + pct + ")";
                case ESRuleSymbolType.kConditionOperator:
                    return "(" + a[0] + " " + text + " " + a[1] + ")";
                case ESRuleSymbolType.kNotOperator:
                    return "(not " + a[0] + ")";
                case ESRuleSymbolType.kMinusOperator:
                    return "(-" + a[0] + ")";
                case ESRuleSymbolType.kIsNullOperator:
                    return "(" + a[0] + " " + text + ")";
                case ESRuleSymbolType.kInOperator:
                    return "(" + a[0] + " " + text + " (" + string.Join(",", a.GetRange(1, a.Count - 1).ToArray()) + "))";
                case ESRuleSymbolType.kFuncSymbol:
                case ESRuleSymbolType.esGroupFunc:
                    return text + "(" + string.Join(",", a.ToArray()) + ")";
                case ESRuleSymbolType.kFormFieldSymbol:
                    return RulePubFunc.GetTabAlias_(enum_fromTableType.tbThisFormData, m_rtId,
                        int.Parse(n.GetAttribute("rttId")), n.GetAttribute("rttName"), dbms) + "." + Quote(n.GetAttribute("rtfName"), dbms);
                case ESRuleSymbolType.esTextVariable:
                    return Quote(n.GetAttribute("caxTName"), dbms) + "." + Quote(n.GetAttribute("caxFName"), dbms);
                default:
                    // Data fields ([T].[F]), system variables ({v…}, replaced when the rule runs) and keywords.
                    return text;
            }
        }

        #endregion

        #region RemoveDt

        /// <summary>
        /// Drops from expr the conditions (operands of and/or) that name one of the comma-separated
        /// tables delTables; expr becomes empty when the whole formula names one.
        /// </summary>
        public void RemoveDt(ref string expr, string delTables, ESRuleDataType dataType)
        {
            string xml = "";
            if (!Verify(dataType, expr, ref xml))
            {
                return;
            }
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            List<string> tabs = new List<string>();
            foreach (string one in (delTables ?? "").Split(','))
            {
                if (Unbracket(one).Length > 0) tabs.Add(Unbracket(one).ToLowerInvariant());
            }
            XmlElement root = Prune(doc.DocumentElement, tabs);
            expr = root == null ? "" : ToExpr(root);
        }

        private static bool NamesTable(XmlElement n, List<string> tabs)
        {
            foreach (XmlElement f in n.SelectNodes("descendant-or-self::*[@primary]"))
            {
                string p = f.GetAttribute("primary");
                if (tabs.Contains(p.Substring(0, p.LastIndexOf('.')).ToLowerInvariant())) return true;
            }
            return false;
        }

        private static XmlElement Prune(XmlElement n, List<string> tabs)
        {
            if (n.GetAttribute("symbol") == ((int)ESRuleSymbolType.kConditionOperator).ToString())
            {
                XmlElement l = Prune((XmlElement)n.ChildNodes[0], tabs);
                XmlElement r = Prune((XmlElement)n.ChildNodes[1], tabs);
                if (l == null) return r;
                if (r == null) return l;
                return n;
            }
            return NamesTable(n, tabs) ? null : n;
        }

        private static string ToExpr(XmlElement n)
        {
            ESRuleSymbolType sym = (ESRuleSymbolType)int.Parse(n.GetAttribute("symbol"));
            string text = n.GetAttribute("text");
            List<string> a = new List<string>();
            foreach (XmlElement c in n.ChildNodes)
            {
                a.Add(ToExpr(c));
            }
            switch (sym)
            {
                case ESRuleSymbolType.kNotOperator:
                    return "not (" + a[0] + ")";
                case ESRuleSymbolType.kMinusOperator:
                    return "-(" + a[0] + ")";
                case ESRuleSymbolType.kIsNullOperator:
                    return a[0] + " " + text;
                case ESRuleSymbolType.kInOperator:
                    return a[0] + " " + text + " (" + string.Join(",", a.GetRange(1, a.Count - 1).ToArray()) + ")";
                case ESRuleSymbolType.kFuncSymbol:
                case ESRuleSymbolType.esGroupFunc:
                    return text + "(" + string.Join(",", a.ToArray()) + ")";
                case ESRuleSymbolType.esTextVariable:
                case ESRuleSymbolType.kDataFieldSymbol:
                case ESRuleSymbolType.kFormFieldSymbol:
                case ESRuleSymbolType.kConstantSymbol:
                case ESRuleSymbolType.kSysvarSymbol:
                case ESRuleSymbolType.kSysvarUserSymbol:
                case ESRuleSymbolType.kConstKeywordSymbol:
                    return text;
                default:
                    return "(" + a[0] + " " + text + " " + a[1] + ")";
            }
        }

        #endregion
    }
}
