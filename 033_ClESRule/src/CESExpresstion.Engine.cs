using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Xml;
using CLDBCommon;

namespace ClESRule
{
    /// <summary>
    /// The rule expression engine: parses a formula over data-table fields ([Table].[Field]),
    /// template fields (rttName.rtfName), CAX fields, system variables ({vDate} …), constants,
    /// operators and functions into an XML tree (one "tag" element per node: symbol, dataType,
    /// text …), checks its result type, writes it as SQL, and renames tables and fields in
    /// formula text.
    /// </summary>
    public partial class CESExpresstion
    {
        private CESTypeConnState m_st;
        private bool m_connected;
        private string m_rtId = "";
        private string m_errDesc = "";
        // Lower-case name (or alias after ReplaceDtOrDfNames) -> table with its fields.
        private readonly Dictionary<string, ExpTable> m_dts = new Dictionary<string, ExpTable>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, ExpTable> m_rtts = new Dictionary<string, ExpTable>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, ExpTable> m_caxTabs = new Dictionary<string, ExpTable>(StringComparer.OrdinalIgnoreCase);
        private int m_caxDocType;

        private class ExpField
        {
            public int Id;
            public string Name;
            public ESRuleDataType DataType;
        }

        private class ExpTable
        {
            public int Id;
            public string Name;
            public readonly Dictionary<string, ExpField> Fields = new Dictionary<string, ExpField>(StringComparer.OrdinalIgnoreCase);
        }

        private static readonly string[] s_groupFuncs = { "sum", "count", "avg", "max", "min" };

        public string ErrDescription
        {
            get { return m_errDesc; }
        }

        public string RtId
        {
            get { return m_rtId; }
        }

        private unsafe void SetError(int number, string desc)
        {
            m_pESExpr->ErrNumber = number;
            m_errDesc = desc ?? "";
        }

        private unsafe void ClearError()
        {
            m_pESExpr->ErrNumber = 0;
            m_errDesc = "";
        }

        #region connection and name sources

        public void Connect(string server, int port, string proxyInfo, string db, string token, int dbmsType, int dbDriverType,
            bool isLocal, bool isWeb, string sesId)
        {
            CESTypeConnState st = new CESTypeConnState();
            st.server = server;
            st.port = port;
            st.db = db;
            st.token = token;
            st.dbmsType = (DBMSTypes)dbmsType;
            st.dbDriverType = (EnumDriverType)dbDriverType;
            st.isLocal = isLocal ? 1 : 0;
            st.isWeb = isWeb;
            st.loginInfo.sesId = sesId;
            st.assigned = 1;
            m_st = st;
            m_connected = true;
            m_dts.Clear();
            m_rtts.Clear();
            m_rtId = "";
        }

        public void Connect(string server, int port, string db, string token, bool isLocal, bool isWeb, string sesId)
        {
            Connect(server, port, "", db, token, (int)DBMSTypes.SqlServer, 0, isLocal, isWeb, sesId);
        }

        /// <summary>Loads the comma-separated data tables whose fields the formulas may name.</summary>
        public bool SetDts(string dts)
        {
            ClearError();
            if (!m_connected)
            {
                SetError(1, "The expression engine is not connected.");
                return false;
            }
            ESDBTableRepo repo = new ESDBTableRepo();
            repo.Connect(m_st);
            foreach (string one in (dts ?? "").Split(','))
            {
                string name = Unbracket(one.Trim());
                if (name.Length == 0 || m_dts.ContainsKey(name))
                {
                    continue;
                }
                ESDBTable tbl = repo.GetOne(name, true, false, false);
                if (tbl == null)
                {
                    SetError(2, string.Format("No data table named '{0}'.", name));
                    return false;
                }
                ExpTable t = new ExpTable { Id = tbl.Id, Name = tbl.Name };
                foreach (ESDBField f in tbl.Fields)
                {
                    t.Fields[f.Name] = new ExpField { Id = f.Id, Name = f.Name, DataType = (ESRuleDataType)(int)f.BaseType };
                }
                // The table's record id (a system field, not among its fields), which a query's statement selects as _rcId.
                string rcId = DBPub.GetSysFldName(CESEnum_SysFld.sysRcId);
                if (!t.Fields.ContainsKey(rcId)) t.Fields[rcId] = new ExpField { Name = rcId, DataType = ESRuleDataType.kDataTypeString };
                m_dts[name] = t;
            }
            return true;
        }

        /// <summary>Loads the tables and fields of the template whose form fields the formulas may name.</summary>
        public bool SetRt(string rtId)
        {
            ClearError();
            if (!m_connected)
            {
                SetError(1, "The expression engine is not connected.");
                return false;
            }
            m_rtId = rtId ?? "";
            m_rtts.Clear();
            ESRtTableRepo repo = new ESRtTableRepo();
            repo.Connect(m_st);
            ESRtTables rtts = repo.GetAll(m_rtId, true);
            if (rtts == null)
            {
                SetError(3, repo.ErrInfo.ToString());
                return false;
            }
            foreach (ESRtTable rtt in rtts)
            {
                ExpTable t = new ExpTable { Id = rtt.Id, Name = rtt.Name };
                foreach (ESRtField f in rtt.Fields)
                {
                    t.Fields[f.Name] = new ExpField { Id = f.Id, Name = f.Name, DataType = (ESRuleDataType)(int)f.BaseType };
                }
                m_rtts[rtt.Name] = t;
            }
            return true;
        }

        /// <summary>Loads a CAX data dictionary (/dd/tabs/tab[@name]/flds/fld[@name][@dt]).</summary>
        public bool SetCAXDD(int docType, string ddXml)
        {
            ClearError();
            m_caxDocType = docType;
            m_caxTabs.Clear();
            if (string.IsNullOrEmpty(ddXml))
            {
                return true;
            }
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(ddXml);
                foreach (XmlElement tab in doc.SelectNodes("//tab"))
                {
                    ExpTable t = new ExpTable { Name = tab.GetAttribute("name") };
                    foreach (XmlElement fld in tab.SelectNodes("flds/fld"))
                    {
                        t.Fields[fld.GetAttribute("name")] = new ExpField { Name = fld.GetAttribute("name"), DataType = CaxDataType(fld.GetAttribute("dt")) };
                    }
                    m_caxTabs[t.Name] = t;
                }
                return true;
            }
            catch (Exception e)
            {
                SetError(4, "Error in SetCAXDD: " + e.Message);
                return false;
            }
        }

        // The engine's type of a CAX field (its dd "dt"), as CaxFunc.GetSqlDataType_ types its column.
        private static ESRuleDataType CaxDataType(string dt)
        {
            int v;
            int.TryParse(dt, out v);
            switch ((CESEnum_CAXDataType)v)
            {
                case CESEnum_CAXDataType.CAXDD_DATATYPE_BOOL:
                case CESEnum_CAXDataType.CAXDD_DATATYPE_INTEGER:
                case CESEnum_CAXDataType.CAXDD_DATATYPE_ENUM:
                case CESEnum_CAXDataType.CAXDD_DATATYPE_REFINT:
                case CESEnum_CAXDataType.CAXDD_DATATYPE_REAL:
                    return ESRuleDataType.kDataTypeNum;
                case CESEnum_CAXDataType.CAXDD_DATATYPE_DATE:
                    return ESRuleDataType.kDataTypeDate;
                default:
                    return ESRuleDataType.kDataTypeString;
            }
        }

        /// <summary>
        /// Renames the loaded data tables and fields, as the rule renames them in its formulas:
        /// tables "old:new,…", fields "table.oldField:newField,…" (table as named before).
        /// </summary>
        public void ReplaceDtOrDfNames(string replaceDtName, string replaceFldNames)
        {
            foreach (KeyValuePair<string, string> p in ParsePairs(replaceFldNames))
            {
                int dot = p.Key.LastIndexOf('.');
                if (dot <= 0)
                {
                    continue;
                }
                ExpTable t;
                ExpField f;
                string tab = Unbracket(p.Key.Substring(0, dot));
                string newName = Unbracket(p.Value);
                string oldName = Unbracket(p.Key.Substring(dot + 1));
                if ((m_dts.TryGetValue(tab, out t) || m_rtts.TryGetValue(tab, out t))
                    && t.Fields.TryGetValue(oldName, out f) && !t.Fields.ContainsKey(newName))
                {
                    t.Fields.Remove(oldName);
                    f.Name = newName;
                    t.Fields[newName] = f;
                }
            }
            foreach (KeyValuePair<string, string> p in ParsePairs(replaceDtName))
            {
                ExpTable t;
                string newName = Unbracket(p.Value);
                if (m_dts.TryGetValue(p.Key, out t) && !m_dts.ContainsKey(newName))
                {
                    m_dts.Remove(p.Key);
                    t.Name = newName;
                    m_dts[newName] = t;
                }
            }
        }

        #endregion

        #region renaming in formula text

        /// <summary>
        /// Returns expr with its table names ("old:new,…") and field names ("table.old:new,…",
        /// table being the name before renaming) replaced; strings and variables are left as they are.
        /// </summary>
        public string ChangeExpWithNewDtDfNames(string replaceDtName, string replaceFldNames, string expr)
        {
            if (string.IsNullOrEmpty(expr))
            {
                return expr;
            }
            Dictionary<string, string> dtMap = ParsePairs(replaceDtName);
            Dictionary<string, string> fldMap = ParsePairs(replaceFldNames);
            if (dtMap.Count == 0 && fldMap.Count == 0)
            {
                return expr;
            }
            List<Token> tokens;
            try
            {
                tokens = Tokenize(expr);
            }
            catch (ExpException)
            {
                return expr;
            }
            StringBuilder sb = new StringBuilder();
            int last = 0;
            foreach (Token tk in tokens)
            {
                if (tk.Kind != TokenKind.Name || tk.Parts.Count != 2)
                {
                    continue;
                }
                string tab = tk.Parts[0];
                string fld = tk.Parts[1];
                string newFld;
                string newTab;
                bool changed = false;
                if (fldMap.TryGetValue(tab + "." + fld, out newFld))
                {
                    fld = Unbracket(newFld);
                    changed = true;
                }
                if (dtMap.TryGetValue(tab, out newTab))
                {
                    tab = Unbracket(newTab);
                    changed = true;
                }
                if (!changed)
                {
                    continue;
                }
                sb.Append(expr, last, tk.Pos - last);
                sb.Append(tk.Bracketed ? "[" + tab + "].[" + fld + "]" : tab + "." + fld);
                last = tk.Pos + tk.Text.Length;
            }
            sb.Append(expr, last, expr.Length - last);
            return sb.ToString();
        }

        private static Dictionary<string, string> ParsePairs(string pairs)
        {
            Dictionary<string, string> map = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string one in (pairs ?? "").Split(','))
            {
                int colon = one.IndexOf(':');
                if (colon <= 0)
                {
                    continue;
                }
                string key = one.Substring(0, colon).Trim();
                int dot = key.IndexOf("].[", StringComparison.Ordinal);
                key = dot > 0 ? Unbracket(key.Substring(0, dot + 1)) + "." + Unbracket(key.Substring(dot + 2)) : Unbracket(key);
                map[key] = one.Substring(colon + 1).Trim();
            }
            return map;
        }

        private static string Unbracket(string name)
        {
            name = (name ?? "").Trim();
            if (name.Length >= 2 && name[0] == '[' && name[name.Length - 1] == ']')
            {
                name = name.Substring(1, name.Length - 2);
            }
            return name;
        }

        #endregion

        #region tokens

        private enum TokenKind { Number, String, SysVar, Name, Op, LParen, RParen, Comma, End }

        private class Token
        {
            public TokenKind Kind;
            public string Text;
            public int Pos;
            public bool Bracketed;
            public List<string> Parts = new List<string>();
        }

        private class ExpException : Exception
        {
            public ExpException(string msg) : base(msg) { }
        }

        private static bool IsNameChar(char c)
        {
            return char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#' || c > 127;
        }

        private static List<Token> Tokenize(string s)
        {
            List<Token> list = new List<Token>();
            int i = 0;
            while (i < s.Length)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c))
                {
                    i++;
                    continue;
                }
                Token tk = new Token { Pos = i };
                if (char.IsDigit(c) || (c == '.' && i + 1 < s.Length && char.IsDigit(s[i + 1])))
                {
                    int j = i;
                    while (j < s.Length && (char.IsDigit(s[j]) || s[j] == '.')) j++;
                    tk.Kind = TokenKind.Number;
                    tk.Text = s.Substring(i, j - i);
                }
                else if (c == '\'' || c == '"')
                {
                    int j = i + 1;
                    StringBuilder v = new StringBuilder();
                    while (true)
                    {
                        if (j >= s.Length) throw new ExpException("Unclosed string at position " + (i + 1) + ".");
                        if (s[j] == c)
                        {
                            if (j + 1 < s.Length && s[j + 1] == c) { v.Append(c); j += 2; continue; }
                            break;
                        }
                        v.Append(s[j++]);
                    }
                    tk.Kind = TokenKind.String;
                    tk.Text = s.Substring(i, j + 1 - i);
                    tk.Parts.Add(v.ToString());
                }
                else if (c == '{')
                {
                    int j = s.IndexOf('}', i);
                    if (j < 0) throw new ExpException("Unclosed variable at position " + (i + 1) + ".");
                    tk.Kind = TokenKind.SysVar;
                    tk.Text = s.Substring(i, j + 1 - i);
                }
                else if (c == '[' || IsNameChar(c))
                {
                    int j = i;
                    while (true)
                    {
                        string part;
                        if (j < s.Length && s[j] == '[')
                        {
                            int k = s.IndexOf(']', j);
                            if (k < 0) throw new ExpException("Unclosed name at position " + (j + 1) + ".");
                            part = s.Substring(j + 1, k - j - 1);
                            tk.Bracketed = true;
                            j = k + 1;
                        }
                        else
                        {
                            int k = j;
                            while (k < s.Length && IsNameChar(s[k])) k++;
                            if (k == j) throw new ExpException("Name expected at position " + (j + 1) + ".");
                            part = s.Substring(j, k - j);
                            j = k;
                        }
                        tk.Parts.Add(part);
                        if (j < s.Length && s[j] == '.' && j + 1 < s.Length && (s[j + 1] == '[' || IsNameChar(s[j + 1])))
                        {
                            j++;
                            continue;
                        }
                        break;
                    }
                    tk.Kind = TokenKind.Name;
                    tk.Text = s.Substring(i, j - i);
                }
                else if (c == '(' || c == ')' || c == ',')
                {
                    tk.Kind = c == '(' ? TokenKind.LParen : c == ')' ? TokenKind.RParen : TokenKind.Comma;
                    tk.Text = c.ToString();
                }
                else
                {
                    string two = i + 1 < s.Length ? s.Substring(i, 2) : "";
                    if (two == "<>" || two == ">=" || two == "<=" || two == "!=" || two == "*=" || two == "=*")
                    {
                        tk.Text = two;
                    }
                    else if ("+-*/%^&=<>".IndexOf(c) >= 0)
                    {
                        tk.Text = c.ToString();
                    }
                    else
                    {
                        throw new ExpException(string.Format("Unexpected character '{0}' at position {1}.", c, i + 1));
                    }
                    tk.Kind = TokenKind.Op;
                }
                list.Add(tk);
                i = tk.Pos + tk.Text.Length;
            }
            list.Add(new Token { Kind = TokenKind.End, Text = "", Pos = s.Length });
            return list;
        }

        #endregion
    }
}
