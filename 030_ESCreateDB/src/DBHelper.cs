/*
 * Static helper layer over the CLDBCommon accessor that the rest of the program uses for database
 * work: it builds connection states, creates and removes accessors, draws new ids from the
 * GetNewId procedures, fills positional parameter lists through SetCol, and runs schema checks and
 * DDL whose SQL text is picked per DBMS type (SQL Server text by default, with branches for
 * dbmsDM, dbmsKingBase and dbmsOpenGauss). It also wraps native SM4 and SM3 routines from
 * ESCApi_x64.dll to mark, encrypt and decrypt single values and whole recordset columns. Two
 * process-wide dictionaries keyed by lowercased database name cache whether a database uses
 * synchronization and which subscriber prefix its ids get; GetSysId_s, GetSyncPrefix and
 * InsertData2_d_ read them through CheckNeedSync. Most methods take an IDBAccessor obtained from
 * CreateDba, and every parameter list must be filled in the same order as the '?' marks of the SQL
 * it is bound to.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using CLDBCommon;
using System.IO;
using System.Runtime.InteropServices;
using System.Net.NetworkInformation;
using System.Web;
using System.Security.Cryptography;
using Microsoft.Win32;

/// <summary>
/// 数据库辅助类
/// </summary>
public static class DBHelper
{
    public const string CSTPATH_EXTMP = "extmp";       // 外部工具数据缓存目录
    public const string cstEncryptKey = "<DATA_ENCRYPT_KEY>";// 加解密用的key
    /// <summary>
    /// DataEncryptSM4 and DataDecryptSM4 use this prefix as the marker that tells encrypted values
    /// from plain ones, so it must never change once data has been stored with it.
    /// </summary>
    public const string cstEncrypted = "ESEncrypted:";// 加解密后加的前缀
    public const string cstEnctyptedShowAs = "******";// 加密后在网页等场合显示的常量
    /// <summary>
    /// Encrypt3, Decrypt3 and Decrypt3_utf8 declare no CharSet, so their string arguments use the
    /// default ANSI marshalling; the SM4 and SM3 imports below declare CharSet.Unicode. Each import
    /// returns a BSTR that is marshalled back into a managed string.
    /// </summary>
    [DllImport("ESCApi_x64.dll", EntryPoint = "Encrypt3")]
    [return: MarshalAs(UnmanagedType.BStr)]
    public extern static string Encrypt3(string message, string cipher);   // sm4加密
    [DllImport("ESCApi_x64.dll", EntryPoint = "Decrypt3")]
    [return: MarshalAs(UnmanagedType.BStr)]
    public extern static string Decrypt3(string message, string cipher);    // sm4解密
    [DllImport("ESCApi_x64.dll", EntryPoint = "Decrypt3_utf8")]
    [return: MarshalAs(UnmanagedType.BStr)]
    public extern static string Decrypt3_utf8(string message, string cipher);   // 解密后返回不转换utf8

    /// <summary>
    /// EncryptSM4/DecryptSM4 are used for the database password helpers below, while the _2
    /// variants are used for data values and download links; values encrypted with one pair are
    /// decrypted with the matching pair.
    /// </summary>
    [DllImport("ESCApi_x64.dll", EntryPoint = "EncryptSM4", CharSet = CharSet.Unicode)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public extern static string EncryptSM4(string message, string cipher);
    [DllImport("ESCApi_x64.dll", EntryPoint = "DecryptSM4", CharSet = CharSet.Unicode)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public extern static string DecryptSM4(string message, string cipher);
    [DllImport("ESCApi_x64.dll", EntryPoint = "EncryptSM4_2", CharSet = CharSet.Unicode)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public extern static string EncryptSM4_2(string message, string cipher);
    [DllImport("ESCApi_x64.dll", EntryPoint = "DecryptSM4_2", CharSet = CharSet.Unicode)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public extern static string DecryptSM4_2(string message, string cipher);
    [DllImport("ESCApi_x64.dll", EntryPoint = "SM3", CharSet = CharSet.Unicode)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public extern static string SM3(string message);

    // SM4加密后加前缀
    public static string DataEncryptSM4(object v)
    {
        // Null and empty input yield an empty string, so a missing value is never turned into
        // ciphertext.
        if (v == null || string.IsNullOrEmpty(v.ToString()))
            return "";
        // A value that already starts with the ESEncrypted: marker is returned as it is, which
        // makes repeated encryption harmless and leaves exactly one prefix for DataDecryptSM4 to
        // strip.
        if (v.ToString().StartsWith(cstEncrypted))
            return v.ToString();
        string s = EncryptSM4_2(v.ToString(), cstEncryptKey);
        // When the native call gives back an empty string the value is kept in plain text without
        // the marker, so DataDecryptSM4 will later pass it through untouched.
        if (!string.IsNullOrEmpty(s))
            s = cstEncrypted + s;
        else
            s = v.ToString();
        return s;
    }
    // SM4解密
    public static string DataDecryptSM4(object v)
    {
        // Null and empty input give an empty string, mirroring DataEncryptSM4.
        if (v == null || string.IsNullOrEmpty(v.ToString()))
            return "";
        // Values without the marker are treated as plain text and returned unchanged, so mixed
        // columns of plain and encrypted values can be read through the same call.
        if (!v.ToString().StartsWith(cstEncrypted))
            return v.ToString();
        if (v.ToString().Length < cstEncrypted.Length)
            return v.ToString();
        string s = v.ToString();
        // Example: "ESEncrypted:" followed by cipher text C leaves only C, which is then decrypted
        // with the data key.
        s = s.Substring(cstEncrypted.Length);   // 去除ESEncrypted:前缀
        s = DecryptSM4_2(s, cstEncryptKey);
        // An empty decryption result falls back to the original marked string, so the caller sees
        // the stored value instead of losing it.
        if (s == "")
            s = v.ToString();
        return s;
    }

    /// <summary>
    /// 设置结果集中的数据为SM4解密后的数据并返回
    /// </summary>
    /// <param name="rs"></param>
    /// <param name="flds">要处理的字段，逗号分隔，如果为空，则处理所有text字段</param>
    /// <returns></returns>
    public static IESRecordset DataDecryptSM4_rs(this IESRecordset rs, string flds)
    {
        // Decrypts, in place, every string-typed column whose name is listed in flds (all string
        // columns when flds is empty) for each row, writing through setFieldsText with the row
        // counter rn; the recordset is rewound to its first row in the finally block whether the
        // loop ends normally or throws.
        try
        {
            if (rs == null) return rs;
            // An empty recordset is returned at once; the finally block still calls MoveFirst on
            // it.
            if (rs.eof) return rs;

            string fn = "";
            string t;
            string ot;
            // rn counts rows from zero in step with MoveNext, because setFieldsText addresses the
            // row by number rather than by the cursor position.
            int rn = 0;        // 记录号
            while (!rs.eof)
            {
                for (int i = 0; i < rs.fieldCount; i++)
                {
                    // Only string-typed columns can hold the ESEncrypted: marker, so every other
                    // type is skipped.
                    if (rs.get_fieldType(i) != ESDataTypes.esDataTypeString)
                        continue;
                    fn = rs.get_fieldName(i);
                    // flds is a comma-separated list matched through Pubfunc.f_itemExists; an
                    // empty string means every string column is processed.
                    if (flds == "" || Pubfunc.f_itemExists(fn, flds, ","))
                    {
                        t = rs.get_fieldsText(i, "");   // 原来的值
                        ot = DataDecryptSM4(t);     // 解密后
                        // The cell is rewritten only when decryption produced a different,
                        // non-empty text, so plain and undecryptable values are left as they were.
                        if (ot != "" && ot != t)
                        {
                            rs.setFieldsText(i, rn, ot);
                        }
                    }
                }
                rn++;
                rs.MoveNext();
            }
        }
        finally
        {
            // Rewinding lets the caller read the modified recordset from the start, since the loop
            // above leaves the cursor at eof.
            if (rs != null)
                rs.MoveFirst();
        }

        return rs;
    }


    /// <summary>
    /// 设置结果集中需要加密的下载链接为加密后的链接并返回
    /// </summary>
    /// <param name="rs"></param>
    /// <param name="flds">要处理的字段，逗号分隔，如果为空，则处理所有text字段</param>
    /// <returns></returns>
    public static IESRecordset CasePicLinkDownloadUrlEncryptSM3_rs(this IESRecordset rs, string flds)
    {
        // Same row and column walk as DataDecryptSM4_rs, but each selected string cell goes
        // through CasePicLinkDownloadUrlEncryptSM3 so that marked download links are rewritten;
        // the recordset is rewound in the finally block.
        try
        {
            if (rs == null) return rs;
            if (rs.eof) return rs;

            string fn = "";
            string t;
            string ot;
            int rn = 0;        // 记录号
            while (!rs.eof)
            {
                for (int i = 0; i < rs.fieldCount; i++)
                {
                    if (rs.get_fieldType(i) != ESDataTypes.esDataTypeString)
                        continue;
                    fn = rs.get_fieldName(i);
                    if (flds == "" || Pubfunc.f_itemExists(fn, flds, ","))
                    {
                        t = rs.get_fieldsText(i, "");   // 原来的值
                        ot = CasePicLinkDownloadUrlEncryptSM3(t);     // 加密后
                        // Unmarked links come back unchanged from
                        // CasePicLinkDownloadUrlEncryptSM3, so only cells that were actually
                        // rewritten are written back.
                        if (ot != "" && ot != t)
                        {
                            rs.setFieldsText(i, rn, ot);
                        }
                    }
                }
                rn++;
                rs.MoveNext();
            }
        }
        finally
        {
            if (rs != null)
                rs.MoveFirst();
        }

        return rs;
    }
    /// <summary>
    /// Marker that a link's query string must be replaced by an encrypted key parameter;
    /// CasePicLinkDownloadUrlEncryptSM3 strips it from the output.
    /// </summary>
    public const string cstDownloadUrlNeedSM3 = "(DownloadUrlNeedSM3)";
    public const string cstDownloadUrlToBeGenerated = "(DownloadUrlToBeGenerated)";
    /// <summary>
    /// Turns a marked link into one whose query is hidden: the text after the first '?' is
    /// encrypted with EncryptSM4_2 and the data key, URL-encoded, and appended as key=. Example:
    /// "(DownloadUrlNeedSM3)files/get?id=7" becomes "files/get?key=" plus the encoded cipher of
    /// "id=7". A marked value must contain a '?', because sa[1] is read without a length check, and
    /// anything after a second '?' is not carried over.
    /// </summary>
    public static string CasePicLinkDownloadUrlEncryptSM3(object v)
    {
        if (v == null || string.IsNullOrEmpty(v.ToString()))
            return "";
        // Values without the marker, including every ordinary link, pass through unchanged.
        if (!v.ToString().StartsWith(cstDownloadUrlNeedSM3))
            return v.ToString();
        string us = v.ToString();
        string[] sa = us.Split('?');
        string query = sa[1];
        string key = Extensions.UrlEncode(EncryptSM4_2(query, cstEncryptKey));
        return string.Format("{0}?key={1}",sa[0].Replace(cstDownloadUrlNeedSM3,""), key);
    }
    /// <summary>
    /// 获取SM3
    /// </summary>
    /// <param name="s"></param>
    /// <returns></returns>
    public static string SM3_Str(string s)
    {
        // The native SM3 result is upper-cased, so hashes compared against this output must be
        // upper-case hexadecimal as well.
        return SM3(s).ToUpper();
    }
    /// <summary>
    /// 创建一个数据访问器
    /// </summary>
    /// <param name="st"></param>
    /// <returns></returns>
    public static IDBAccessor CreateDba(CESTypeConnState st, string serverIniInfo = "")
    {
        // A connection state that was never assigned yields null instead of an accessor, and so
        // does any exception raised while creating one; callers must be ready for null.
        if (st.assigned == 0)
            return null;

        try
        {
            cDBAccessorCreator c = new cDBAccessorCreator();
            // Every connection detail, including the session id from loginInfo and the optional
            // server ini text, is handed to cDBAccessorCreator, which builds the accessor from
            // them.
            return c.CreateAccessor(st.server, st.port, st.proxy, st.db, st.token,
                        st.dbmsType, st.dbDriverType, st.isLocal != 0, st.isWeb, st.loginInfo.sesId, serverIniInfo);
        }
        catch (System.Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// 移除一个数据访问器
    /// </summary>
    /// <param name="st"></param>
    public static void RemoveDba(CESTypeConnState st)
    {
        // Nothing to remove for an unassigned state; errors from RemoveAccessor are swallowed so
        // cleanup never throws.
        if (st.assigned == 0)
            return;
        try
        {
            cDBAccessorCreator c = new cDBAccessorCreator();
            // The accessor is identified by server, port, database and session id, the same values
            // CreateDba passes to the creator.
            c.RemoveAccessor(st.server, st.port, st.db, st.loginInfo.sesId);
        }
        catch { }
    }
    /// <summary>
    /// 创建某个单机数据库的数据访问器
    /// </summary>
    /// <param name="key">通过该key获取访问器，通常为标识来标识应用、对应的数据库</param>
    /// <param name="fileName">指定ini文件路径</param>
    /// <returns></returns>
    public static IDBAccessor CreateDba2Local(string key, string fileName = "")
    {
        // An empty key is rejected with ESProgException before any accessor is created.
        if (string.IsNullOrEmpty(key))
        {
            throw new ESProgException("Must provide parameter 'key' to 'CreateLocalDba'");
        }
        cDBAccessorCreator c = new cDBAccessorCreator();
        return c.CreateAccessor_Local(key, fileName);
    }

    /// <summary>
    /// Asks the GetNewId stored procedure for n consecutive ids of the given kind and returns the
    /// first one as an int; the procedure is called with positional parameters idName and n. A
    /// database error or an empty result raises an exception.
    /// </summary>
    public static int GetSysId(IDBAccessor dba, CESEnum_SysId idName, int n = 1)
    {
        // Zero or negative counts are raised to 1, so at least one id is always requested.
        if (n <= 0) n = 1;
        int v = 0;
        try
        {
            // The call text differs per DBMS: a bare exec-style call by default, parentheses for
            // dbmsDM, an ODBC {call ...} escape for dbmsKingBase and "call" for dbmsOpenGauss.
            string sql = "GetNewId ?,?";
            if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "GetNewId (?,?)";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase)
            {
                sql = "{call GetNewId (?,?)}";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "call GetNewId (?,?)";
            }
            cESParams pars = new cESParams();
            pars.SetInt(0, "idName", (int)idName);
            pars.SetInt(1, "n", n);
            IESRecordset rs = dba.ExecQuery(sql, pars);
            // errNumber is checked before reading the recordset, because a failed call is reported
            // through the accessor rather than by an exception.
            if (dba.errNumber != 0)
            {
                throw new ESDBException(dba.errDescription);
            }
            // No row means the id kind has no entry on the database side.
            if (rs.eof)
            {
                throw new ESProgException(string.Format("The SysId {0} is not defined", idName));
            }
            v = rs.get_fieldsInt(0);
            return v;
        }
        catch (System.Exception e)
        {
            throw e;
        }
    }

    /// <summary>
    /// Convenience overload that points the connection state at db when it is given and differs,
    /// creates an accessor through CreateDba and delegates to the accessor overload.
    /// </summary>
    public static int GetSysId(CESTypeConnState st, CESEnum_SysId idName, int n = 1, string db = "")
    {
        CESTypeConnState stn = st;
        if (!string.IsNullOrEmpty(db))
        {
            if (db != st.db)
                stn.db = db;
        }
        IDBAccessor dba = DBHelper.CreateDba(stn);
        return GetSysId(dba, idName, n);
    }

    /// <summary>
    /// Returns n formatted ids joined by commas. GetNewId_s supplies the start number, the database
    /// date, the digit count and a text prefix; each id is prefix + yyyyMMdd date + zero-padded
    /// number. Example: prefix "P", start 41, digit count 6, n 2 gives
    /// "P&lt;date&gt;000041,P&lt;date&gt;000042". n is not normalized here: with n 0 the builder
    /// stays empty and sb.ToString(0, -1) throws.
    /// </summary>
    public static string GetSysId_s(IDBAccessor dba, CESEnum_SysId idName, int n = 1)
    {
        string v = "";
        try
        {
            string sql = "GetNewId_s ?,?";
            if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "GetNewId_s (?,?)";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase)
            {
                sql = "{call GetNewId_s (?,?)}";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "call GetNewId_s (?,?)";
            }
            cESParams pars = new cESParams();
            pars.SetInt(0, "idName", (int)idName);
            pars.SetInt(1, "n", n);
            IESRecordset rs = dba.ExecQuery(sql, pars);
            if (dba.errNumber != 0)
            {
                throw new ESDBException(dba.errDescription);
            }
            if (rs.eof)
            {
                throw new ESProgException(string.Format("The SysId {0} is not defined.", idName));
            }
            int id = rs.get_fieldsInt(0);
            DateTime today = rs.get_fieldsDate(1);
            int noNum = rs.get_fieldsInt(2);
            string prefix = rs.get_fieldsText(3, "");
            // The recordset is disposed before GetSyncPrefix runs its own query on the same
            // accessor.
            rs.Dispose();
            // Only these five id kinds get the synchronization subscriber prefix; every other kind
            // keeps the prefix returned by the procedure.
            if (idName == CESEnum_SysId.SysIdPiId
                   || idName == CESEnum_SysId.SysIdWiId
                   || idName == CESEnum_SysId.SysIdRcId
                   || idName == CESEnum_SysId.SysIdPicNo
                   || idName == CESEnum_SysId.SysIdLinkNo)
            {
                GetSyncPrefix(dba, ref prefix);
            }

            // A digit count of 0 from the database falls back to 6 digits.
            if (noNum == 0) noNum = 6;
            string idv = "";
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < n; i++)
            {
                // The D format pads to noNum digits but never truncates, so a number with more
                // digits than noNum produces a longer id; GetSysId_ns checks that limit, this
                // method does not.
                idv = prefix + string.Format("{0:yyyyMMdd}", today) + string.Format("{0:D" + noNum + "}", id + i);
                sb.Append(idv).Append(",");
            }
            // Drops the trailing comma left by the loop.
            v = sb.ToString(0, sb.Length - 1);
        }
        catch (System.Exception e)
        {
            throw e;
        }
        return v;
    }
    /// <summary>
    /// Same database switch and CreateDba step as the int GetSysId overload, then delegates to the
    /// accessor overload of GetSysId_s.
    /// </summary>
    public static string GetSysId_s(CESTypeConnState st, CESEnum_SysId idName, int n = 1, string db = "")
    {
        CESTypeConnState stn = st;
        if (!string.IsNullOrEmpty(db))
        {
            if (db != st.db)
                stn.db = db;
        }
        IDBAccessor dba = DBHelper.CreateDba(stn);

        return GetSysId_s(dba, idName, n);
    }
    /// <summary>
    /// 获取分机构前缀，有配置后会生成不同的编码， 仅查一次，保存至内存，重启客户端读新配置
    /// </summary>
    /// <param name="dba"></param>
    /// <param name="prefix"></param>
    private static Dictionary<string, string> m_hPrefixIdForSync = new Dictionary<string, string>();

    /// <summary>
    /// Prepends the subscriber server number to prefix when the database uses synchronization and
    /// its role is Subscriber; otherwise prefix is left unchanged. Example: a subscriber with
    /// SubServerNo "02" turns prefix "P" into "02P".
    /// </summary>
    private static void GetSyncPrefix(IDBAccessor dba, ref string prefix)
    {
        // Databases that CheckNeedSync reports as not synchronized return early and are not added
        // to the prefix cache.
        if (!CheckNeedSync(dba))
            return;
        string v = "";
        string key = dba.db.ToLower();
        // A cached entry is applied directly, even when it is an empty string.
        if (m_hPrefixIdForSync.TryGetValue(key, out v))
        {
            prefix = v + prefix;
            return;
        }

        // 检查分机构前缀
        string sql = "select UseSync,SyncRole,SubServerNo from ESSystem..ES_SyncSetting where DB=?";
        // SQL Server reaches another database's table with "ESSystem..", the other engines with a
        // single dot, so the qualifier is rewritten for them.
        if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
            sql = sql.Replace("ESSystem..", "ESSystem.");
        cESParams pars = new cESParams();
        DBHelper.SetCol(ref pars, "DB", dba.db, ESDataTypes.esDataTypeString);
        IESRecordset rs = dba.ExecQuery(sql, pars);
        using (rs)
        {
            if (!rs.eof)
            {
                bool useSync = rs.get_fieldsInt("UseSync") == 1;
                CESEnum_SyncRole role = (CESEnum_SyncRole)rs.get_fieldsInt("SyncRole");
                // Only an enabled setting with the Subscriber role contributes a prefix; other
                // roles leave v empty, and that empty value is what gets cached.
                if (useSync && role == CESEnum_SyncRole.Subscriber)
                {
                    v = rs.get_fieldsText("SubServerNo");
                    prefix = v + prefix;
                }
            }
        }

        // The ContainsKey check guards against adding a key twice if the entry already exists.
        if (!m_hPrefixIdForSync.ContainsKey(key))
            m_hPrefixIdForSync.Add(key, v);
    }

    /// <summary>
    /// 获取系统ID的起始号，同时返回编码前缀(含日期)及序号位数
    /// </summary>
    /// <param name="dba"></param>
    /// <param name="idName"></param>
    /// <param name="n">生成个数</param>
    /// <param name="prefix">前缀+日期</param>
    /// <param name="noNum">序号位数</param>
    /// <returns></returns>
    public static int GetSysId_ns(IDBAccessor dba, CESEnum_SysId idName, int n, ref string prefix, ref int noNum)
    {
        // Returns the first id of a block of n from GetNewId_s and hands back, through the ref
        // arguments, the prefix with the yyyyMMdd date already appended and the number of digits,
        // so callers can format the ids themselves without the subscriber prefix step of
        // GetSysId_s.
        try
        {
            string sql = "GetNewId_s ?,?";
            if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "GetNewId_s (?,?)";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase)
            {
                sql = "{call GetNewId_s (?,?)}";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "call GetNewId_s (?,?)";
            }
            cESParams pars = new cESParams();
            pars.SetInt(0, "idName", (int)idName);
            pars.SetInt(1, "n", n);
            IESRecordset rs = dba.ExecQuery(sql, pars);
            if (dba.errNumber != 0)
            {
                throw new ESDBException(dba.errDescription);
            }
            if (rs.eof)
            {
                throw new ESProgException(string.Format("The SysId {0} is not defined.", idName));
            }
            int id = rs.get_fieldsInt(0);
            DateTime today = rs.get_fieldsDate(1);
            string pre = rs.get_fieldsText(3, "");
            // The procedure's text prefix and the database date are merged into one string here,
            // unlike GetSysId_s which adds the date per id.
            prefix = pre + string.Format("{0:yyyyMMdd}", today);
            noNum = rs.get_fieldsInt(2);
            if (noNum == 0) noNum = 6;
            // Rejects the block when its last number needs more digits than the format allows.
            // Example: digit count 6, start 999990, n 20 gives a last number of 1000009, which has
            // 7 digits, so the exception is thrown.
            if ((id + n - 1).ToString().Length > noNum)
            {
                throw new System.Exception(string.Format("The SysId [{0}] has exceeded the daily generation limit.Please try again tomorrow.", idName));
            }
            return id;
        }
        catch (System.Exception e)
        {
            throw e;
        }
    }

    /// <summary>
    /// Builds the password key from the literal by rotating it by i characters; with i fixed at 0
    /// the first loop copies characters 0 through 9 and the second loop does nothing, so the key is
    /// the first ten characters of the literal, which must therefore be at least ten characters
    /// long.
    /// </summary>
    private static string KeyIni_()
    {
        int i = 0;
        if (i < 0) i = 0;
        if (i > 9) i = 9;
        char[] w = "<KEY_INI_>".ToCharArray();
        string s = "";
        for (int n = i; n <= 9; n++) s += w[n];
        for (int n = 0; n <= i - 1; n++) s += w[n];

        return s;
    }

    // 当前加解密密钥可能会改
    internal static string EncryptDbPwd_(string pwd)
    {
        // Passwords are always encrypted with EncryptSM4 and the ini key; the decrypt side also
        // accepts the Decrypt3 format.
        string v = EncryptSM4(pwd, KeyIni_());
        return v;
    }

    // 当前加解密密钥可能会改, 因此如果当前解不出, 判断下以前的密钥
    internal static string DecryptDbPwd_(string pwd, bool useOld = false)
    {
        // With useOld the Decrypt3 format is tried first and its result is used when non-empty;
        // otherwise, or when it fails, DecryptMessage is tried, which attempts DecryptSM4 first.
        string v = "";
        if (useOld)
        {
            v = Decrypt3(pwd, KeyIni_());   // 以前是用这个加密的
            if (!string.IsNullOrEmpty(v))
            {
                return v;   // 解的出来，说明用的是旧加密方法
            }
        }
        v = DecryptMessage(pwd, KeyIni_());  // 新方法加密
        return v;
    }

    /// <summary>
    /// Decrypts with DecryptSM4 and falls back to Decrypt3 when that gives an empty string, so text
    /// encrypted in either format can be read with one call.
    /// </summary>
    internal static string DecryptMessage(string cipher, string key)
    {
        string v = DecryptSM4(cipher, key);  // 新方法加密
        if (v == "")
        {
            v = Decrypt3(cipher, key);   // 以前是用这个加密的
        }
        return v;
    }

    /// <summary>
    /// 在服务程序环境中获取连接
    /// </summary>
    /// <param name="serverIniInfo">由服务端初始化时，传递其数据库等信息，用于客户端连接时能不使用本地ini文件</param>
    /// <param name="db"></param>
    /// <returns></returns>
    public static CESTypeConnState GetConnOnServer(string serverIniInfo, string db)
    {
        // Builds a local connection state from a "||~||"-separated string whose fields are, in
        // order: database server, port, DBMS type number, user, password, database, transaction
        // host and driver type number. Fewer than eight fields throw an IndexOutOfRangeException,
        // and a non-numeric port, DBMS or driver field makes int.Parse throw.
        CESTypeConnState st = new CESTypeConnState();
        string[] paraArr = serverIniInfo.Split(new string[] { "||~||" }, System.StringSplitOptions.None);
        string dbServer = paraArr[0];
        int dbPort = int.Parse(paraArr[1]);
        int dbms = int.Parse(paraArr[2]);
        string uid = paraArr[3];
        string pwd = paraArr[4];
        string db_ = paraArr[5];
        string dtcHost = paraArr[6];
        int driverType = int.Parse(paraArr[7]);
        st.loginInfo.sesId = "";
        // A non-empty db argument overrides the database carried in the info string.
        st.db = string.IsNullOrEmpty(db) ? db_ : db;
        st.isLocal = 1;
        st.assigned = 1;
        // The accessor server is fixed to the loopback address and port 7777 and marked local,
        // while the real database server and port from the string go into dbServer and dbPort.
        st.server = "127.0.0.1";
        st.port = 7777;
        st.dtcHost = dtcHost;
        st.dbServer = dbServer;
        st.dbPort = dbPort;
        st.dbmsType = (DBMSTypes)dbms;
        st.dbDriverType = (EnumDriverType)driverType;
        st.uid = uid;
        st.pwd = pwd;
        // pwdPlain 1 marks the password as plain text, unlike GetConnBeforeLogin's local branch
        // which sets 0 for the password read from server.ini.
        st.pwdPlain = 1;
        st.loginInfo.appNo = 5;
        st.loginInfo.loginType = CESEnum_LoginType.logUnknow;
        st.proxy = new ProxyInfo();
        return st;
    }

    /// <summary>
    /// 登录前获取数据库连接
    /// </summary>
    /// <param name="server"></param>
    /// <param name="port"></param>
    /// <param name="db"></param>
    /// <param name="iniFile"></param>
    /// <returns></returns>
    public static CESTypeConnState GetConnBeforeLogin(string server, int port, string db, string iniFile = "", ProxyInfo proxy = null)
    {
        // Builds a connection state usable before a user has logged in: a local server is
        // described from server.ini, a remote one gets a token from a virtual login through
        // DBAgent. The login database name may be an application alias and is then resolved
        // through _GetLoginDb, and a per-installation work directory is created. Every failure is
        // rethrown as ESDBException with the inner exception kept.
        CESTypeConnState st = new CESTypeConnState();

        try
        {
            st.proxy = new ProxyInfo();
            if (ComputerHelper.IsLocalHost(server))    // 访问本地
            {
                ServerIni cfg = new ServerIni();
                string ifile = iniFile;
                // An empty iniFile argument means server.ini in the application base directory.
                if (iniFile == "")
                {
                    ifile = System.AppDomain.CurrentDomain.BaseDirectory + "server.ini";
                }
                cfg.Read(ifile);
                st.loginInfo.sesId = "";
                st.db = db;
                st.isLocal = 1;
                st.assigned = 1;
                st.server = cfg.server;
                st.port = cfg.port;
                st.dtcHost = cfg.dtcHost;
                st.dbServer = cfg.dbServer;
                st.dbPort = cfg.dbPort;
                st.dbmsType = cfg.dbmsType;
                st.dbDriverType = cfg.driverType;
                st.uid = cfg.dbUid;
                st.pwd = cfg.dbPwd;
                st.pwdPlain = 0;
            }
            else
            {
                st.loginInfo.sesId = "";
                st.db = db;
                st.isLocal = 0;
                // A remote state stays unassigned until the virtual login succeeds, so a failed
                // login never leaves a usable-looking state behind.
                st.assigned = 0;
                st.server = server;
                st.port = port;
                if (proxy != null)
                {
                    st.proxy = proxy;
                }
                string tk = "";
                DBAgent agent = new DBAgent();
                DBMSTypes dbms = 0;
                EnumDriverType driverType = 0;

                // The fixed virtual-login password is encrypted with the same EncryptDbPwd_
                // routine the server side is expected to decrypt.
                string pwd = EncryptDbPwd_("<VIRTUAL_LOGIN_PASSWORD>");

                if (agent.VirLogin(st.server, st.port, st.proxy, pwd, ref tk, ref dbms, ref driverType))
                {
                    st.token = tk;
                    st.dbmsType = dbms;
                    st.dbDriverType = driverType;
                    st.assigned = 1;
                }
                else
                {
                    // A refused login raises the agent's error text, which the outer catch wraps
                    // in ESDBException.
                    throw new System.Exception(agent.ErrDesc);
                }
            }

            // 如果登录db为appName则转换为db
            if (st.db.ToUpper() != "ESSYSTEM" && st.db.ToUpper() != "ESUPG")
            {
                int appId = 0; string appName = "";
                // If no application matches, _GetLoginDb returns an empty string and that becomes
                // the state's database.
                st.db = _GetLoginDb(st.db, st, ref appId, ref appName);
                st.loginInfo.appId = appId;
                st.loginInfo.appName = appName;

            }

            // 2019.11.25 设置登录工作目录为客户端当前目录下的temp目录
            // 2024.09.02 /Temp目录存储的文件由于Excel占用可能无法删除, 因此chart目录下不占用 WPS等架构有开放权限时使用
            st.loginInfo.workDir = System.AppDomain.CurrentDomain.BaseDirectory + "Temp";
            // On a web host the work directory is "chart" under the base directory instead of
            // "Temp".
            if (ExecOnWeb()) st.loginInfo.workDir = System.AppDomain.CurrentDomain.BaseDirectory + "chart";
            if (!System.IO.Directory.Exists(st.loginInfo.workDir))
                System.IO.Directory.CreateDirectory(st.loginInfo.workDir);

        }
        catch (System.Exception exx)
        {
            throw new ESDBException("Error: " + exx.Message, exx);
        }

        return st;
    }

    /// <summary>
    /// Looks up dbAlias in ES_Application of the ESSystem database, matching either the Db column
    /// or AppName, and returns the real database name while filling appId and appName; with no
    /// match it returns "" and leaves both ref values unchanged. It sets st.db to ESSystem before
    /// creating the accessor, so the query always runs against the system database.
    /// </summary>
    public static string _GetLoginDb(string dbAlias, CESTypeConnState st, ref int appId, ref string appName)
    {
        st.db = "ESSystem";
        IDBAccessor dba = DBHelper.CreateDba(st);
        string sql = "select Db,AppId,AppName from ES_Application where Db=? or AppName=?";
        cESParams pars = new cESParams();
        DBHelper.SetCol(ref pars, "Db", dbAlias, ESDataTypes.esDataTypeString);
        DBHelper.SetCol(ref pars, "AppName", dbAlias, ESDataTypes.esDataTypeString);
        IESRecordset rs = dba.ExecQuery(sql, pars);
        string db = "";
        if (!rs.eof)
        {
            db = rs.get_fieldsText("Db", "");
            appId = rs.get_fieldsInt("AppId");
            appName = rs.get_fieldsText("AppName", "");
        }
        rs.Close();
        return db;
    }
    /// <summary>
    /// 关闭登录前获取数据库连接
    /// </summary>
    /// <param name="st"></param>
    public static void CloseConnBeforeLogin(CESTypeConnState st)
    {
        try
        {
            // Only remote states hold a token from VirLogin; local states have nothing to release.
            // Logout errors are swallowed.
            if (st.isLocal == 0 && !string.IsNullOrEmpty(st.token))
            {
                DBAgent agent = new DBAgent();
                agent.VirLogout(st.server, st.port, st.proxy, st.token);
                st.token = "";
                agent = null;
            }
        }
        catch { }
    }

    /// <summary>
    /// 记录摘要
    /// </summary>
    /// <param name="rs"></param>
    /// <returns></returns>
    public static string RecAbstract(IESRecordset rs, int startIndex = 0, int endIndex = 0)
    {
        // Builds "name=value" pairs from the fields of the current row between startIndex and
        // endIndex, separated by commas; endIndex 0 means the last field.
        string v = "";
        int s = startIndex;
        if (s > rs.fieldCount - 1) s = rs.fieldCount - 1;
        int e = endIndex == 0 ? rs.fieldCount - 1 : endIndex;
        for (int i = s; i <= e; i++)
        {
            if (i > 0) v += ",";
            v += rs.get_fieldName(i);
            v += "=";
            v += rs.get_fields(i).ToString();
        }
        return v;
    }

    /// <summary>
    /// Reduces a select-list entry to the bare column name: the text after " as " is kept first,
    /// then the text after the first dot, then brackets are removed for the given DBMS. Example:
    /// "t.[Code] as C" gives "C", and "t.[Code]" gives "Code". The " as " search is case-sensitive,
    /// so " AS " is not treated as an alias.
    /// </summary>
    public static string _pureFldName(string fldSpec, DBMSTypes dbms)
    {
        string v = fldSpec;
        int i = v.IndexOf(" as ");
        if (i >= 0)
            v = v.Substring(i + 4);
        i = v.IndexOf(".");
        if (i >= 0)
            v = v.Substring(i + 1);
        v = SqlHelper.RemoveBrackets(v, dbms);
        return v;
    }

    /// <summary>
    /// Joins the current row's values for a comma-separated list of field specs, each reduced by
    /// _pureFldName for the lookup; withHead prefixes each value with the spec as written and "=".
    /// Any exception is returned as the result string instead of being thrown.
    /// </summary>
    public static string RecAbstract(IESRecordset rs, string fldNames, DBMSTypes dbms, bool withHead = true, string splitChar = ",")
    {
        try
        {
            if (string.IsNullOrEmpty(fldNames))
                return "";
            string v = "";
            string[] fa = fldNames.Split(',');
            for (int i = 0; i < fa.Length; i++)
            {
                if (i > 0)
                    v += splitChar;
                if (withHead)
                {
                    v += fa[i];
                    v += "=";
                }
                v += rs.get_fields(_pureFldName(fa[i], dbms), "").ToString();
            }
            return v;
        }
        catch (System.Exception e)
        {
            return e.Message;
        }
    }

    /// <summary>
    /// True only when every comma-separated field, reduced by _pureFldName, is found in the
    /// recordset; an empty list gives false.
    /// </summary>
    public static bool _FldsInRs(IESRecordset rs, string FldNames, DBMSTypes dbms)
    {
        if (string.IsNullOrEmpty(FldNames))
            return false;
        string[] flds = FldNames.Split(',');
        string f = "";
        bool v = false;
        for (int i = 0; i < flds.Length; i++)
        {
            f = _pureFldName(flds[i], dbms);
            // TryGetFieldIndex returns a negative index for an absent field, which ends the check
            // at the first missing name.
            v = rs.TryGetFieldIndex(f) >= 0;   // 2018.06.06 <=> GetOrdinal
            if (!v) return false;
        }
        return true;
    }
    /// <summary>
    /// 获取结果集中字段或表达式字段的序号
    /// </summary>
    /// <param name="rs"></param>
    /// <param name="flds"></param>
    /// <returns></returns>
    public static void GetFldColIndexInRs(IESRecordset rs, Dictionary<string, BOFld> flds)
    {
        // Stores each field's column position so later reads can use the index; fields absent from
        // the recordset get the negative value TryGetFieldIndex returns.
        foreach (BOFld f in flds.Values)
        {
            f.ColIndexInRs = rs.TryGetFieldIndex(f.FldName);  // 2018.06.06 <=> GetOrdinal
        }

    }

    public static void LogAction(ESLogItem logItem, IDBAccessor dba, CESTypeConnState conn)
    {
        // Writes the log item through ESLogRepo after joining the caller's accessor transaction,
        // so the log row commits or rolls back with the caller's work.
        ESLogRepo lr = new ESLogRepo();
        lr.Connect(conn);
        lr.JoinTrans(dba);
        lr.Add(logItem, dba);
    }

    public static void LogSysAction(IDBAccessor dba, CESTypeConnState st, string funcName, string opDesc)
    {
        // Same transaction joining as LogAction, but for the system log, with the application
        // fixed to ExcelClient and the type to UserOperation.
        ESSysLogRepo lr = new ESSysLogRepo();
        lr.Connect(st);
        lr.JoinTrans(dba);
        ESLogItem li = new ESLogItem(funcName, opDesc, CESEnum_AppNo.ExcelClient, CESEnum_LogType.UserOperation, "");
        lr.Add(li);
    }
    // 封装记录操作日志
    public static void LogAction(CESTypeConnState st, string funcName,
        string opDesc = "", string rtId = "", string rcId = "",
        string wiId = "", CESEnum_LogType logType = CESEnum_LogType.UserOperation)
    {
        // Creates its own accessor and commits it after logging, so this overload is for logging
        // outside any caller transaction.
        IDBAccessor dba = DBHelper.CreateDba(st);
        LogAction(dba, st, funcName, opDesc, rtId, rcId, wiId, logType);
        dba.CommitTrans();
    }
    // 封装记录操作日志
    public static void LogAction(IDBAccessor dba, CESTypeConnState st, string funcName,
        string opDesc = "", string rtId = "", string rcId = "",
        string wiId = "", CESEnum_LogType logType = CESEnum_LogType.UserOperation)
    {
        // Inserts one row into ES_Log with a new id from GetSysId_s, taking user, agent,
        // application and client details from the connection state. Any failure, including a null
        // opDesc, is rethrown as an exception whose message starts with "Error in
        // DBHelper.LogAction".
        try
        {
            // Descriptions over 2000 characters are cut to their first 2000.
            if (opDesc.Length > 2000)
                opDesc = opDesc.Substring(0, 2000);
            string logId = GetSysId_s(dba, CESEnum_SysId.SysIdLogId);
            string sql = "insert into ES_Log(LogId,SesId,UserId,UserLogin,UserName,Computer,Ip,"
                + "AgentId,AgentLogin,AgentName,AppNo,LoginType,LogType,FuncName,OpDesc,RtId,RcId,WiId) "
                + "values (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
            // The eighteen SetCol calls below must stay in the column order of the insert, because
            // each call appends the next positional '?' parameter.
            cESParams pars = new cESParams();

            DBHelper.SetCol(ref pars, "LogId", logId, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "SesId", st.loginInfo.sesId, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "UserId", st.loginInfo.userId, ESDataTypes.esDataTypeInteger);
            DBHelper.SetCol(ref pars, "UserLogin", st.loginInfo.userLogin, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "UserName", st.loginInfo.userName, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "Computer", st.clientInfo.computerName, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "Ip", st.clientInfo.ip, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "AgentId", st.loginInfo.agentId, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "AgentLogin", st.loginInfo.agentLogin, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "AgentName", st.loginInfo.agentName, ESDataTypes.esDataTypeString);

            DBHelper.SetCol(ref pars, "AppNo", st.loginInfo.appNo, ESDataTypes.esDataTypeInteger);
            DBHelper.SetCol(ref pars, "LoginType", (int)st.loginInfo.loginType, ESDataTypes.esDataTypeInteger);
            DBHelper.SetCol(ref pars, "LogType", (int)logType, ESDataTypes.esDataTypeInteger);
            DBHelper.SetCol(ref pars, "FuncName", funcName, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "OpDesc", opDesc, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "RtId", rtId, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "RcId", rcId, ESDataTypes.esDataTypeString);
            DBHelper.SetCol(ref pars, "WiId", wiId, ESDataTypes.esDataTypeString);

            dba.ExecSql(ref sql, pars);
        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper.LogAction: " + e.Message);
        }
    }

    /// <summary>
    /// 设置查询条件
    /// </summary>
    /// <param name="cols"></param>
    /// <param name="name"></param>
    /// <param name="v"></param>
    /// <param name="dataType"></param>
    /// <param name="isNull"></param>
    /// <param name="plainText">用于指示，仅在显示时，以原样显示， 适用需要加密的字段</param>
    /// <param name="op"></param>
    public static void SetCol(ref cESParams cols, string name, string v, ESDataTypes dataType,
        bool isNull = false, string op = null, bool plainText = false, int idxBaseZero = -1)
    {
        // A negative idxBaseZero (the default) places the parameter at cols.count, that is,
        // appends it; callers that pass an index overwrite that position instead.
        int i = idxBaseZero;
        if (i < 0)
        {
            i = cols.count;
        }
        // A null value keeps the requested type, except that Text is sent as String when setting
        // null.
        if (isNull)
        {
            if (dataType == ESDataTypes.esDataTypeText)
                dataType = ESDataTypes.esDataTypeString;
            cols.SetNull(i, name, dataType);
            return;
        }
        // plainText sends the value as text with the flag set to true whatever dataType says, per
        // the summary for fields that are shown as they are.
        if (plainText)
        {
            cols.SetText(i, name, v.ToString(), true, false, op);
            return;
        }

        switch (dataType)
        {
            case ESDataTypes.esDataTypeString:
                // A null string is sent as an empty string, not as SQL null.
                if (v == null)
                    cols.SetText(i, name, "", false, false, op);
                else
                    cols.SetText(i, name, v.ToString(), false, false, op);
                break;
            case ESDataTypes.esDataTypeInteger:
                // Null or non-numeric text is sent as 0 with the flag argument true, the form used
                // only for values that could not be parsed; numeric text is converted with
                // Convert.ToInt32.
                if (v == null || (v != null && !Pubfunc.IsNumeric(v.ToString())))
                    cols.SetInt(i, name, 0, true, op);
                else
                    cols.SetInt(i, name, Convert.ToInt32(v), false, op);
                break;
            case ESDataTypes.esDataTypeNumeric:
                if (v == null || (v != null && !Pubfunc.IsNumeric(v.ToString())))
                    cols.SetDouble(i, name, 0, true, op);
                else
                    cols.SetDouble(i, name, Convert.ToDouble(v), false, op);
                break;
            case ESDataTypes.esDataTypeDate:
                // Null or empty dates become SQL null, text that Pubfunc.IsDate rejects throws,
                // and a value that passes IsDate but fails Convert.ToDateTime becomes SQL null
                // through the catch.
                if (v == null || string.IsNullOrEmpty(v.ToString()))
                {
                    cols.SetNull(i, name, dataType);
                    break;
                }
                if (!Pubfunc.IsDate(v.ToString()))
                {
                    throw new System.Exception(string.Format("Invalid date format:{0}", v.ToString()));
                }
                try
                {
                    cols.SetDate(i, name, Convert.ToDateTime(v), false, op);
                }
                catch
                {
                    cols.SetNull(i, name, dataType);
                }
                break;
            default:
                // Any other data type is sent as text, with null turned into an empty string.
                if (v == null)
                    cols.SetText(i, name, "", false, false, op);
                else
                    cols.SetText(i, name, v.ToString(), false, false, op);
                break;
        }
    }
    /// <summary>
    /// int overload of SetCol with the same index, null and plainText handling; the value is
    /// converted to the requested type directly, since an int needs no numeric check.
    /// </summary>
    public static void SetCol(ref cESParams cols, string name, int v, ESDataTypes dataType,
        bool isNull = false, string op = null, bool plainText = false, int idxBaseZero = -1)
    {
        int i = idxBaseZero;
        if (i < 0)
        {
            i = cols.count;
        }
        if (isNull)
        {
            if (dataType == ESDataTypes.esDataTypeText)
                dataType = ESDataTypes.esDataTypeString;
            cols.SetNull(i, name, dataType);
            return;
        }
        if (plainText)
        {
            cols.SetText(i, name, v.ToString(), true, false, op);
            return;
        }

        switch (dataType)
        {
            case ESDataTypes.esDataTypeString:
                cols.SetText(i, name, v.ToString(), false, false, op);
                break;
            case ESDataTypes.esDataTypeInteger:
                cols.SetInt(i, name, Convert.ToInt32(v), false, op);
                break;
            case ESDataTypes.esDataTypeNumeric:
                cols.SetDouble(i, name, Convert.ToDouble(v), false, op);
                break;
            case ESDataTypes.esDataTypeDate:
                if (string.IsNullOrEmpty(v.ToString()))
                {
                    cols.SetNull(i, name, dataType);
                    break;
                }
                if (!Pubfunc.IsDate(v.ToString()))
                {
                    throw new System.Exception(string.Format("Invalid date format:{0}", v.ToString()));
                }
                try
                {
                    cols.SetDate(i, name, Convert.ToDateTime(v), false, op);
                }
                catch
                {
                    cols.SetNull(i, name, dataType);
                }
                break;
            default:
                cols.SetText(i, name, v.ToString(), false, false, op);
                break;
        }
    }
    /// <summary>
    /// double overload of SetCol with the same structure; converting to Integer goes through
    /// Convert.ToInt32, which rounds to the nearest integer.
    /// </summary>
    public static void SetCol(ref cESParams cols, string name, double v, ESDataTypes dataType,
        bool isNull = false, string op = null, bool plainText = false, int idxBaseZero = -1)
    {
        int i = idxBaseZero;
        if (i < 0)
        {
            i = cols.count;
        }
        if (isNull)
        {
            if (dataType == ESDataTypes.esDataTypeText)
                dataType = ESDataTypes.esDataTypeString;
            cols.SetNull(i, name, dataType);
            return;
        }
        if (plainText)
        {
            cols.SetText(i, name, v.ToString(), true, false, op);
            return;
        }

        switch (dataType)
        {
            case ESDataTypes.esDataTypeString:
                cols.SetText(i, name, v.ToString(), false, false, op);
                break;
            case ESDataTypes.esDataTypeInteger:
                cols.SetInt(i, name, Convert.ToInt32(v), false, op);
                break;
            case ESDataTypes.esDataTypeNumeric:
                cols.SetDouble(i, name, Convert.ToDouble(v), false, op);
                break;
            case ESDataTypes.esDataTypeDate:
                if (string.IsNullOrEmpty(v.ToString()))
                {
                    cols.SetNull(i, name, dataType);
                    break;
                }
                if (!Pubfunc.IsDate(v.ToString()))
                {
                    throw new System.Exception(string.Format("Invalid date format:{0}", v.ToString()));
                }
                try
                {
                    cols.SetDate(i, name, Convert.ToDateTime(v), false, op);
                }
                catch
                {
                    cols.SetNull(i, name, dataType);
                }
                break;
            default:
                cols.SetText(i, name, v.ToString(), false, false, op);
                break;
        }
    }
    /// <summary>
    /// DateTime overload of SetCol with the same index, null and plainText handling as the other
    /// overloads.
    /// </summary>
    public static void SetCol(ref cESParams cols, string name, DateTime v, ESDataTypes dataType,
        bool isNull = false, string op = null, bool plainText = false, int idxBaseZero = -1)
    {
        int i = idxBaseZero;
        if (i < 0)
        {
            i = cols.count;
        }
        if (isNull)
        {
            if (dataType == ESDataTypes.esDataTypeText)
                dataType = ESDataTypes.esDataTypeString;
            cols.SetNull(i, name, dataType);
            return;
        }
        if (plainText)
        {
            cols.SetText(i, name, v.ToString(), true, false, op);
            return;
        }

        switch (dataType)
        {
            case ESDataTypes.esDataTypeString:
                cols.SetText(i, name, v.ToString(), false, false, op);
                break;
            case ESDataTypes.esDataTypeInteger:
                cols.SetInt(i, name, Convert.ToInt32(v), false, op);
                break;
            case ESDataTypes.esDataTypeNumeric:
                cols.SetDouble(i, name, Convert.ToDouble(v), false, op);
                break;
            case ESDataTypes.esDataTypeDate:
                if (string.IsNullOrEmpty(v.ToString()))
                {
                    cols.SetNull(i, name, dataType);
                    break;
                }
                if (!Pubfunc.IsDate(v.ToString()))
                {
                    throw new System.Exception(string.Format("Invalid date format:{0}", v.ToString()));
                }
                try
                {
                    cols.SetDate(i, name, Convert.ToDateTime(v), false, op);
                }
                catch
                {
                    cols.SetNull(i, name, dataType);
                }
                break;
            default:
                cols.SetText(i, name, v.ToString(), false, false, op);
                break;
        }
    }
    /// <summary>
    /// 设置记录值为Null
    /// </summary>
    /// <param name="cols"></param>
    /// <param name="name"></param>
    /// <param name="dataType">注：null没有类型，但由于Oracle判断Null的参数是否有类型， 因此仍然需要传类型,仅在此类有用</param>
    /// <param name="idxBaseZero"></param>
    public static void SetColNull(cESParams cols, string name, ESDataTypes dataType, int idxBaseZero = -1)
    {
        // Appends (or overwrites at idxBaseZero) a typed null; cols is changed in place, so it
        // needs no ref.
        int i = idxBaseZero;
        if (i < 0)
        {
            i = cols.count;
        }

        if (dataType == ESDataTypes.esDataTypeText)
            dataType = ESDataTypes.esDataTypeString;
        cols.SetNull(i, name, dataType);
    }

    /// <summary>
    /// object overload of SetCol. Unlike the string overload, the numeric checks apply only to
    /// string values; numbers and other objects go straight to Convert, so a non-convertible object
    /// throws instead of becoming the flagged 0.
    /// </summary>
    public static void SetColObject(ref cESParams cols, string name, object v, ESDataTypes dataType,
        bool isNull = false, string op = null, bool plainText = false, int idxBaseZero = -1)
    {
        int i = idxBaseZero;
        if (i < 0)
        {
            i = cols.count;
        }

        if (isNull)
        {
            if (dataType == ESDataTypes.esDataTypeText)
                dataType = ESDataTypes.esDataTypeString;
            cols.SetNull(i, name, dataType);
            return;
        }
        if (plainText)
        {
            cols.SetText(i, name, v.ToString(), true, false, op);
            return;
        }

        switch (dataType)
        {
            case ESDataTypes.esDataTypeString:
                if (v == null)
                    cols.SetText(i, name, "", false, false, op);
                else
                    cols.SetText(i, name, v.ToString(), false, false, op);
                break;
            case ESDataTypes.esDataTypeInteger:
                if (v == null || (v is string && !Pubfunc.IsNumeric(v.ToString())))
                    cols.SetInt(i, name, 0, true, op);
                else
                    cols.SetInt(i, name, Convert.ToInt32(v), false, op);
                break;
            case ESDataTypes.esDataTypeNumeric:
                if (v == null || (v is string && !Pubfunc.IsNumeric(v.ToString())))
                    cols.SetDouble(i, name, 0, true, op);
                else
                    cols.SetDouble(i, name, Convert.ToDouble(v), false, op);
                break;
            case ESDataTypes.esDataTypeDate:
                if (v == null || string.IsNullOrEmpty(v.ToString()))
                {
                    cols.SetNull(i, name, dataType);
                    break;
                }
                if (!Pubfunc.IsDate(v.ToString()))
                {
                    throw new System.Exception(string.Format("Invalid date format:{0}", v.ToString()));
                }
                try
                {
                    cols.SetDate(i, name, Convert.ToDateTime(v), false, op);
                }
                catch
                {
                    cols.SetNull(i, name, dataType);
                }
                break;
            default:
                if (v == null)
                    cols.SetText(i, name, "", false, false, op);
                else
                    cols.SetText(i, name, v.ToString(), false, false, op);
                break;
        }
    }

    /// <summary>
    /// Every DBMS is currently mapped through the SQL Server type names, with dbms passed along
    /// only for the NText choice.
    /// </summary>
    public static string TypeSpec(CESEnum_BaseType baseType, int l = 0, int dec = 0, DBMSTypes dbms = DBMSTypes.dbmsSQLServer)
    {
        string v = "";
        switch (dbms)
        {
            case DBMSTypes.dbmsSQLServer:
            default:
                v = _TypeSpec_SqlServer(baseType, l, dec, dbms);
                break;
        }
        return v;
    }

    /// <summary>
    /// Maps a base type and length/decimals to a column type. Numbers: no decimals and length up to
    /// 10 gives int, up to 19 gives bigint, otherwise decimal(l,dec); example: l 12, dec 0 gives
    /// bigint, l 18, dec 2 gives decimal(18,2). Strings are nvarchar with the length only when it
    /// is positive. Base types not listed return an empty string.
    /// </summary>
    private static string _TypeSpec_SqlServer(CESEnum_BaseType baseType, int l = 0, int dec = 0, DBMSTypes dbms = DBMSTypes.dbmsSQLServer)
    {
        string v = "";
        switch (baseType)
        {
            case CESEnum_BaseType.esBaseTypeNum:
                if (l == 0 && dec == 0)
                    v = "int";
                else if (l <= 10 && dec == 0)
                    v = "int";
                else if (l <= 19 && dec == 0)
                    v = "bigint";
                else
                    v = string.Format("decimal({0},{1})", l, dec);
                break;
            case CESEnum_BaseType.esBaseTypeString:
                v = "nvarchar";
                if (l > 0) v += "(" + l.ToString() + ")";
                break;
            case CESEnum_BaseType.esBaseTypeDate:
                v = "datetime";
                break;
            case CESEnum_BaseType.esBaseTypePic:
            case CESEnum_BaseType.esBaseTypeLink:
                // Picture and link columns always carry an explicit length, even when it is 0.
                v = "nvarchar(" + l + ")";
                break;
            case CESEnum_BaseType.esBaseTypeNText:
                v = dbms == DBMSTypes.dbmsSQLServer ? "ntext" : "text";
                break;
        }
        return v;
    }

    /// <summary>
    /// 判断是否存在指定的表
    /// </summary>
    /// <param name="tableName"></param>
    /// <returns></returns>
    public static bool TableExists(IDBAccessor dba, string tableName)
    {
        // Returns true when a user table with this name exists in the accessor's current schema or
        // database; the name is lowercased before binding for every DBMS. Errors are rethrown with
        // a method prefix, and the recordset is disposed in the finally block.
        bool v = false;
        IESRecordset rs = null;
        try
        {
            string sql = "select * from sysobjects where name=? and xType='U'";
            if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                // dbmsDM reads its own sysobjects, restricted to user tables of the current
                // schema; KingBase and OpenGauss use information_schema.
                sql = "select * from sysobjects where name=? and subtype$ = 'UTAB' and SCHID=CURRENT_SCHID";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "SELECT * FROM information_schema.TABLES WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
            }
            cESParams pars = new cESParams();
            DBHelper.SetCol(ref pars, "name", tableName.ToLower(), ESDataTypes.esDataTypeString);
            rs = dba.ExecQuery(sql, pars);
            v = rs.rowCount > 0;
            return v;
        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper.TableExists: " + e.Message);
        }
        finally
        {
            // A using block on a null reference skips Dispose, so this also works when ExecQuery
            // threw before rs was assigned.
            using (rs) { }
        }
    }

    /// <summary>
    /// Same lookup as TableExists but for views on SQL Server and dbmsDM; the KingBase/OpenGauss
    /// branch uses the same information_schema.TABLES query as TableExists.
    /// </summary>
    public static bool ViewExists(IDBAccessor dba, string ViewName)
    {
        bool v = false;
        IESRecordset rs = null;
        try
        {
            string sql = "select * from sysobjects where name=? and xType='V'";
            if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "select * from sysobjects where name=? and subtype$ = 'VIEW' and SCHID=CURRENT_SCHID";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "SELECT * FROM information_schema.TABLES WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
            }
            cESParams pars = new cESParams();
            DBHelper.SetCol(ref pars, "name", ViewName.ToLower(), ESDataTypes.esDataTypeString);
            rs = dba.ExecQuery(sql, pars);
            v = rs.rowCount > 0;
            return v;
        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper.TableExists: " + e.Message);
        }
        finally
        {
            using (rs) { }
        }
    }

    /// <summary>
    /// Adds a column only if the table exists, with the existence check inside the SQL itself; the
    /// single '?' is bound to the lowercased table name. DBMS types without a branch are rejected
    /// with an exception.
    /// </summary>
    public static void AddFld(IDBAccessor dba, string tableName, string fldName, string fldType)
    {
        try
        {
            string sql = "";
            
            if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
            {
                // SQL Server puts the names into brackets directly and guards the alter with IF
                // EXISTS in one batch.
                sql = "if exists(select * from sysobjects where name=? and xType='U') ";
                sql += " alter table [" + tableName + "]";
                sql += " add [" + fldName + "] " + fldType;
            }
            else if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                // dbmsDM and dbmsKingBase use an anonymous block that counts the table and runs
                // the alter through EXECUTE IMMEDIATE; the names are quoted by
                // SqlHelper.AddSquareBrackets for the DBMS.
                sql = "declare";
                sql += " cnt int;";
                sql += "begin";
                sql += " select count(*) into cnt from sysobjects where name=? and subtype$ = 'UTAB' and SCHID=CURRENT_SCHID;";
                sql += " if cnt > 0 then";
                sql += "  execute immediate 'alter table {0} add {1} {2}';";
                sql += "end if;";
                sql += "end;";
                sql = string.Format(sql, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType),
                    SqlHelper.AddSquareBrackets(fldName, dba.DBMSType), fldType);
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase)
            {
                sql = "declare";
                sql += " cnt int;";
                sql += "begin";
                sql += " select count(*) into cnt from information_schema.TABLES where table_schema=CURRENT_SCHEMA AND table_name=?;";
                sql += " if cnt > 0 then";
                sql += "  execute immediate 'alter table {0} add {1} {2}';";
                sql += "end if;";
                sql += "end;";
                sql = string.Format(sql, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType),
                    SqlHelper.AddSquareBrackets(fldName, dba.DBMSType), fldType);
            }
            else if (dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "declare";
                sql += " cnt int;";
                sql += "begin";
                sql += " select count(*) into cnt from information_schema.TABLES where table_schema=CURRENT_SCHEMA AND table_name=?;";
                sql += " if cnt > 0 then";
                // OpenGauss runs the alter directly inside the block and appends the collation
                // clause SqlHelper.OpenGaussCollate derives from the type.
                sql += "  alter table {0} add {1} {2} {3};";
                sql += "end if;";
                sql += "end;";
                sql = string.Format(sql, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType),
                    SqlHelper.AddSquareBrackets(fldName, dba.DBMSType), fldType, SqlHelper.OpenGaussCollate(fldType));
            }
            else
            {
                throw new System.Exception("AddFld Not Supported");
            }

            cESParams pars = new cESParams();
            pars.SetText(0, "name", tableName.ToLower(), false);
            dba.ExecSql(ref sql, pars);
        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper.AddFld: " + e.Message);
        }
    }
    /// <summary>
    /// Changes a column's type and nullability, then renames it when newName differs; the type
    /// change runs first so both statements can refer to the column by oldName. A missing table
    /// returns silently, and unsupported DBMS types throw.
    /// </summary>
    public static void ModifyFldType(IDBAccessor dba, string tableName, string oldName, string newName, string newType, bool notNull = false) {
        try
        {
            if (!TableExists(dba, tableName)) return;
            cESParams cols = new cESParams();
            string sql = "";

            if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
            {
                // With notNull false the format leaves an empty slot, giving "<type>  null", so
                // the column becomes nullable.
                sql = string.Format("alter table [{0}] alter column [{1}] {2} {3} null", tableName, oldName, newType, notNull ? "not" : "");
            }
            else if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = string.Format("alter table \"{0}\" MODIFY \"{1}\" {2} {3} null", tableName, oldName, newType, notNull ? "not" : "");
            }
            else if (dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "begin ";
                sql += string.Format("alter table \"{0}\" MODIFY \"{1}\" {2};", tableName, oldName, newType);
                // OpenGauss changes the type with MODIFY and then sets or drops NOT NULL in a
                // second statement inside one block.
                sql += string.Format("alter table \"{0}\" alter column \"{1}\" {2} not null;", tableName, oldName, notNull ? "set" : "drop");
                sql += "end;";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase)
            {
                sql = "begin ";
                // KingBase first converts the column to nvarchar and only then to the requested
                // type, both within the same block, before setting or dropping NOT NULL.
                sql += string.Format("alter table \"{0}\" alter column \"{1}\" TYPE {2};", tableName, oldName, "nvarchar");
                sql += string.Format("alter table \"{0}\" alter column \"{1}\" TYPE {2};", tableName, oldName, newType);
                sql += string.Format("alter table \"{0}\" alter column \"{1}\" {2} not null;", tableName, oldName, notNull ? "set" : "drop");
                sql += "end;";
            }
            else
            {
                throw new System.Exception("ModifyFldType Not Supported");
            }

            dba.ExecSql(ref sql, cols);

            // The rename uses the column's old name because the preceding statements did not
            // rename it.
            if (newName != oldName)
            {
                if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
                {
                    sql = string.Format("exec sp_rename N'{0}.{1}',N'{2}'", tableName, oldName, newName);
                }
                else if (dba.DBMSType == DBMSTypes.dbmsDM)
                {
                    sql = string.Format("alter table \"{0}\" alter column \"{1}\" RENAME TO \"{2}\"", tableName, oldName, newName);
                }
                else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
                {
                    sql = string.Format("alter table \"{0}\" RENAME COLUMN \"{1}\" TO \"{2}\"", tableName, oldName, newName);
                }
                else
                {
                    throw new System.Exception("ModifyFldType Not Supported");
                }

                dba.ExecSql(ref sql, cols);
            }
        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper.ModifyFldType: " + e.Message);
        }
    }
    /// <summary>
    /// Renames a column when the names differ; SQL Server's sp_rename is the default text, so any
    /// DBMS other than dbmsDM, KingBase and OpenGauss gets it as well.
    /// </summary>
    public static void ModifyFldName(IDBAccessor dba, string tableName, string oldName, string newName)
    {
        try
        {
            if (!TableExists(dba, tableName)) return;
            cESParams cols = new cESParams();
            if (newName != oldName)
            {
                string sql = string.Format("exec sp_rename N'{0}.{1}',N'{2}'", tableName, oldName, newName);
                if (dba.DBMSType == DBMSTypes.dbmsDM)
                {
                    sql = string.Format("alter table \"{0}\" alter column \"{1}\" RENAME TO \"{2}\"", tableName, oldName, newName);
                }
                else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
                {
                    sql = string.Format("alter table \"{0}\" RENAME COLUMN \"{1}\" TO \"{2}\"", tableName, oldName, newName);
                }
                dba.ExecSql(ref sql, cols);
            }

        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper.ModifyFldName: " + e.Message);
        }
    }

    /// <summary>
    /// Makes idxFlds the table's primary key: the current key is read through _GetPkName, kept when
    /// its field list equals idxFlds, otherwise dropped and replaced by a constraint named idxName.
    /// </summary>
    public static void CreatePk(IDBAccessor dba, string tableName, string idxName, string idxFlds)
    {
        try
        {
            string pkNameEx = "";
            string pkFldsEx = "";
            // 取现有主键名
            _GetPkName(dba, tableName, ref pkNameEx, ref pkFldsEx);
            string sql = "";
            cESParams cols = new cESParams();
            if (!string.IsNullOrEmpty(pkNameEx))       // 存在主键
            {
                // The comparison is an exact string match against the key list _GetPkName returns,
                // so a different spacing or bracketing of the same fields counts as a different
                // key.
                if (pkFldsEx == idxFlds)
                    return;  // 跟现有主键相同
                            // 删除现有主键
                if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
                {
                    sql = "ALTER TABLE " + SqlHelper.AddSquareBrackets(tableName, dba.DBMSType) + " DROP CONSTRAINT " + pkNameEx;
                }
                else
                {
                    // On SQL Server the drop is guarded by a sysobjects check for the PK
                    // constraint name.
                    sql = "if exists(select * from sysobjects where xType='PK' and name=N'" + pkNameEx + "') ";
                    sql += " alter table [" + tableName + "] drop constraint [" + pkNameEx + "]";
                }

                dba.ExecSql(ref sql, cols);
            }
            // Field names are bracketed for the DBMS only after the comparison above, so the
            // comparison uses the caller's plain list.
            idxFlds = SqlHelper.AddSquareBrackets(idxFlds, ',', dba.DBMSType);
            if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
            {
                sql = "ALTER TABLE " + SqlHelper.AddSquareBrackets(tableName, dba.DBMSType) + " ADD CONSTRAINT " + idxName + " PRIMARY KEY(" + idxFlds + ") ";
            }
            else
            {
                sql = "alter table [" + tableName + "]";
                sql += " add constraint [" + idxName + "] primary key (" + idxFlds + ")";
            }
            dba.ExecSql(ref sql, cols);
        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper.CreatePk: " + e.Message);
        }
    }

    /// <summary>
    /// True when an index with this name exists on the table; KingBase and OpenGauss names are
    /// lowercased because pg_indexes stores them that way. Exceptions are not wrapped here.
    /// </summary>
    public static bool CheckIndexExists(IDBAccessor dba, string tableName, string idxName)
    {
        IESRecordset rs = null;
        try
        {
            string sql = "";
            if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
            {
                sql = "select * from sysindexes where id=object_id(?) and name=?";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "select * from user_indexes,sysobjects where sysobjects.TYPE$='SCH' and sysobjects.ID = CURRENT_SCHID and sysobjects.name = user_indexes.TABLE_OWNER and user_indexes.table_name=? and index_name=?";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "SELECT * from pg_indexes WHERE tablename=? AND indexname=?";
            }
            else
            {
                throw new System.Exception("CheckIndexExists Not Supported");
            }

            cESParams cols = new cESParams();
            bool pg = dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss;
            cols.SetText(0, "tableName", pg ? tableName.ToLower() : tableName);
            cols.SetText(1, "idxName", pg ? idxName.ToLower() : idxName);
            rs = dba.ExecQuery(sql, cols);
            bool v = rs.rowCount > 0;
            return v;
        }
        finally
        {
            using (rs) { }
        }
    }
    /// <summary>
    /// Creates an index unless one with that name already exists; with overwrite the existing index
    /// is dropped first. Brackets are removed from the table name so the existence checks and the
    /// SQL Server sysobjects guard see the bare name.
    /// </summary>
    public static void CreateIndex(IDBAccessor dba, string tableName, string idxName, string idxFlds, bool isUnique = false, bool clustered = false, bool overwrite = false)
    {
        tableName = SqlHelper.RemoveBrackets(tableName, dba.DBMSType);
        if (CheckIndexExists(dba, tableName, idxName))
        {
            if (overwrite)
                DropIndex(dba, tableName, idxName, true);
            else
                return;
        }

        string sql = "";
        if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
        {
            // SQL Server places the index on the PRIMARY filegroup and chooses CLUSTERED or
            // NONCLUSTERED; the create is skipped by the IF guard when the table does not exist.
            sql = string.Format("if exists(select * from sysobjects where name=N'{3}' and xtype='U') create {0} {1} INDEX [{2}] ON [{3}] ({4}) on [PRIMARY]",
                isUnique ? "UNIQUE" : "", clustered ? "CLUSTERED" : "NONCLUSTERED", idxName, tableName, idxFlds);
        }
        else if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
        {
            // Other DBMS types ignore the clustered flag; idxFlds is used as given, without
            // quoting.
            sql = "create {1} INDEX {2} ON {0} ({3})";
            sql = string.Format(sql, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType),
                isUnique ? "UNIQUE" : "", SqlHelper.AddSquareBrackets(idxName, dba.DBMSType), idxFlds);
        }
        else
        {
            throw new System.Exception("CreateIndex Not Supported");
        }

        cESParams cols = new cESParams();
        dba.ExecSql(ref sql, cols);
    }

    /// <summary>
    /// Drops an index, or with isIndex false a constraint of that name, after confirming it exists;
    /// failures are rethrown as ESProgException 40805 with the table name.
    /// </summary>
    public static void DropIndex(IDBAccessor dba, string tableName, string idxName, bool isIndex = false)
    {
        try
        {
            if (!CheckIndexExists(dba, tableName, idxName))
                return;
            string sql = "";
            if (isIndex)
            {
                if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
                {
                    sql = string.Format("drop index [{0}].[{1}]", tableName, idxName);
                }
                else if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
                {
                    sql = string.Format("drop index IF EXISTS {0}", SqlHelper.AddSquareBrackets(idxName, dba.DBMSType));
                }
                else
                {
                    throw new System.Exception("DropIndex Not Supported");
                }
            }
            else
            {
                sql = string.Format("alter table {0} drop constraint {1}", SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), SqlHelper.AddSquareBrackets(idxName, dba.DBMSType));
            }
            cESParams cols = new cESParams();
            dba.ExecSql(ref sql, cols);
        }
        catch (System.Exception e)
        {
            throw new ESProgException(40805, tableName, e.Message);
        }

    }
    /// <summary>
    /// Drops the table's current primary key, found by _GetPkName, and does nothing when the table
    /// has none.
    /// </summary>
    public static void DropPk(IDBAccessor dba, string tableName)
    {
        try
        {
            string pkName = "";
            string pkFlds = "";
            // 取现有主键名
            _GetPkName(dba, tableName, ref pkName, ref pkFlds);
            string sql = "";
            cESParams cols = new cESParams();
            if (!string.IsNullOrEmpty(pkName))       // 存在主键
            {
                if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
                {
                    sql = "ALTER TABLE " + SqlHelper.AddSquareBrackets(tableName, dba.DBMSType) + " DROP CONSTRAINT " + pkName;
                }
                else
                {
                    sql = "if exists(select * from sysobjects where xType='PK' and name=N'" + pkName + "') ";
                    sql += " alter table [" + tableName + "] drop constraint [" + pkName + "]";
                }

                dba.ExecSql(ref sql, cols);
            }
        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper.DropPk: " + e.Message);
        }
    }

    /// <summary>
    /// Finds the table's primary key name and comma-separated key columns; pkName and pkFlds stay
    /// unchanged when no key is found. Errors are rethrown with a method prefix.
    /// </summary>
    private static void _GetPkName(IDBAccessor dba, string tableName, ref string pkName, ref string pkFlds)
    {
        IESRecordset rs = null;
        try
        {
            // SQL Server lists every index through sp_helpindex and the loop below picks the one
            // whose description mentions "primary key"; DBMS types without a branch also use this
            // call.
            string sql = "sp_helpindex ?";
            if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                // dbmsDM and the KingBase/OpenGauss branch return only primary key constraints,
                // with the columns joined by listagg in key position order and an empty
                // description column so the loop reads the same three columns for every DBMS.
                sql = "select cols.constraint_name as index_name,listagg(column_name,',') within group(order by position) as index_keys,'' as index_description";
                sql += " from user_cons_columns cols join user_constraints cons on cols.constraint_name = cons.constraint_name";
                sql += " where cons.constraint_type = 'P' and cols.owner = (select name from sysobjects where id=CURRENT_SCHID and type$='SCH')";
                sql += " and cols.table_name=?";
                sql += " group by cols.constraint_name";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "SELECT";
                sql += " tc.constraint_name AS index_name,listagg(kcu.column_name,',') within group(order by ordinal_position) AS index_keys,'' as index_description";
                sql += " FROM information_schema.table_constraints AS tc JOIN information_schema.key_column_usage AS kcu";
                sql += " ON tc.constraint_name = kcu.constraint_name AND tc.constraint_schema = kcu.constraint_schema";
                sql += " WHERE tc.constraint_type='PRIMARY KEY' AND tc.table_name=?";
                sql += " group by tc.constraint_name";
            }

            cESParams cols = new cESParams();
            cols.SetText(0, "tableName", (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss) ? tableName.ToLower() : tableName);
            rs = dba.ExecQuery(sql, cols);
            string index_description = "";
            while (!rs.eof)
            {
                index_description = rs.get_fieldsText("index_description");
                // For every DBMS but SQL Server the first row is taken, since those queries return
                // primary keys only.
                if (index_description.IndexOf("primary key") >= 0 || dba.DBMSType != DBMSTypes.dbmsSQLServer)
                {
                    pkName = rs.get_fieldsText("index_name");
                    pkFlds = rs.get_fieldsText("index_keys");
                    break;
                }
                rs.MoveNext();
            }
            rs.Close();

        }
        catch (System.Exception e)
        {
            throw new System.Exception("Error in DBHelper._GetPkName: " + e.Message);
        }
        finally
        {
            using (rs) { }
        }
    }

    /// <summary>
    /// Drops the listed columns. Other DBMS types first check that the table exists, then join one
    /// "alter table ... drop column ...;" statement per field into a single batch; SQL Server drops
    /// the whole comma-separated list in one statement guarded by a table check bound to the first
    /// parameter.
    /// </summary>
    internal static void DeleteFlds(IDBAccessor dba, string tableName, string fldNames)
    {
        string sql = "";
        cESParams pars = new cESParams();

        if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
        {
            if (!TableExists(dba, tableName))
                return;

            string delStrT = "alter table {0} drop column {1};";
            string[] f = fldNames.Split(',');
            for (int i = 0; i < f.Length; i++)
            {
                Pubfunc.f_appItemToList(string.Format(delStrT, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), SqlHelper.AddSquareBrackets(f[i], dba.DBMSType)), ref sql, "");
            }
        }
        else
        {
            sql = "if exists(select * from sysobjects";
            sql += " where name=? and xtype='U')";
            sql += " alter table [{0}] drop column {1}";
            sql = string.Format(sql, tableName, fldNames);
            pars.SetText(0, "tableName", tableName);    // 表名
        }
        dba.ExecSql(ref sql, pars);
    }

    /// <summary>
    /// Same existence test as TableExists, without the error wrapping.
    /// </summary>
    public static bool CheckTableExists(IDBAccessor dba, string tableName)
    {
        IESRecordset rs = null;
        try
        {
            string sql = "";
            sql = "select * from sysobjects where name=? and xtype='U'";
            if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "select * from sysobjects where name=? and subtype$ = 'UTAB' and SCHID=CURRENT_SCHID";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "SELECT * FROM information_schema.TABLES WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
            }
            cESParams pars = new cESParams();
            pars.SetText(0, "tableName", tableName.ToLower());
            rs = dba.ExecQuery(sql, pars);
            bool v = rs.rowCount > 0;
            return v;
        }
        finally
        {
            using (rs) { }
        }
    }

    /// <summary>
    /// Checks a column through a new accessor created from the connection state; both field and
    /// table names are lowercased, and SQL Server resolves the table through object_id.
    /// </summary>
    public static bool CheckFldExists(CESTypeConnState st, string tableName, string fldName)
    {
        IESRecordset rs = null;
        try
        {
            string sql = "";
            if (st.dbmsType == DBMSTypes.dbmsDM)
            {
                sql = "select * from dba_tab_columns where column_name=? and table_name=? and owner=(select name from sysobjects where id=CURRENT_SCHID and type$='SCH')";
            }
            else if (st.dbmsType == DBMSTypes.dbmsKingBase || st.dbmsType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "SELECT * FROM information_schema.columns c WHERE table_schema=CURRENT_SCHEMA AND column_name=? AND table_name=?";
            }
            else
            {
                sql = "select * from syscolumns where name=? and id=object_id(?)";
            }

            cESParams pars = new cESParams();
            pars.SetText(0, "name", fldName.ToLower());
            pars.SetText(1, "id", tableName.ToLower());
            IDBAccessor dba = DBHelper.CreateDba(st);

            rs = dba.ExecQuery(sql, pars);
            bool v = rs.rowCount > 0;
            return v;
        }
        finally
        {
            using (rs) { }
        }
    }

    /// <summary>
    /// Reads the database server's current time and derives the date part from it; when the query
    /// fails or returns no row, the local machine's date and time are used instead, so this method
    /// never throws.
    /// </summary>
    public static void GetSysDate(IDBAccessor dba, ref DateTime currentDate, ref DateTime currentDateTime)
    {
        try
        {
            string sql = "select getdate() as currentTime";
            if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
                sql = "select now() as currentTime";
            cESParams pars = new cESParams();
            IESRecordset rsDate = dba.ExecQuery(sql, pars);
            if (rsDate != null && !rsDate.eof)
            {
                DateTime dtNow = rsDate.get_fieldsDate(0);
                rsDate.Dispose();
                currentDateTime = dtNow;
                currentDate = new DateTime(dtNow.Year, dtNow.Month, dtNow.Day);
                return;
            }
        }
        catch (System.Exception)
        {

        }
        currentDate = DateTime.Today;
        currentDateTime = DateTime.Now;
    }

    /// <summary>
    /// Fills sysVar with the user's login, names, department, organization and the database date
    /// and time, resolving the user from the session when userId is 0. It returns false when
    /// neither a user nor a session is given (only the dates are refreshed) and true otherwise.
    /// </summary>
    public static bool GetSysVar(ref CESType_SysVar sysVar, IDBAccessor dba, CESTypeConnState st, string sesId, int userId = 0)
    {
        if (userId == 0 && string.IsNullOrEmpty(sesId))
        {
            GetSysDate(dba, ref sysVar.CurrentDate, ref sysVar.CurrentTime);
            return false;
        }

        cESParams pars = new cESParams();

        IESRecordset rs = null;
        if (userId == 0)
        {
            // The caller's own session maps straight to the logged-in user id; any other session
            // is looked up in ES_SesLog of the ESSystem database, with 40202 for a query failure
            // and 40203 for an unknown session.
            if (sesId == st.loginInfo.sesId)
                userId = st.loginInfo.userId;
            else
            {
                SetCol(ref pars, "SesId", sesId, ESDataTypes.esDataTypeString);
                rs = dba.SelectTable("ES_SesLog", "UserId", pars/*Where*/, null, "ESSystem");
                if (rs == null)
                {
                    throw new ESDBException(40202, dba.errDescription);
                }
                if (rs.eof)
                {
                    throw new ESDBException(40203, sesId);
                }
                userId = rs.get_fieldsInt(0);
                rs.Close();
            }
        }

        // When sysVar already holds this user, only the date and time are refreshed and the
        // profile query is skipped.
        if (userId != 0 && userId == sysVar.UserId)     // 当前时间不取
        {
            GetSysDate(dba, ref sysVar.CurrentDate, ref sysVar.CurrentTime);
            return true;
        }

        // The session parameter is cleared so the view query is bound to UserId only.
        pars.Clear();
        SetCol(ref pars, "UserId", userId, ESDataTypes.esDataTypeInteger);
        rs = dba.SelectTable("ES_v_sysVar_User1",
                "vDate,vNow,vUserName as UserName,vUserLogin as UserLogin,vDispName as DispName,vDeptNo as DeptNo,vDept as DeptName,vDeptFullName as DeptFullName, vOrgNo as OrgNo,vOrg as OrgName,vOrgFullName as OrgFullName",
                pars/*Where*/);
        if (rs == null)
        {
            throw new ESDBException(40202, dba.errDescription);
        }
        if (rs.eof)
        {
            // A user missing from ES_v_sysVar_User1 raises 40201 with the user id.
            throw new ESDBException(40201, userId.ToString());
        }
        sysVar.UserId = userId;
        sysVar.UserLogin = rs.get_fieldsText("UserLogin");
        sysVar.UserName = rs.get_fieldsText("UserName");
        sysVar.UserDispName = rs.get_fieldsText("DispName");
        sysVar.DeptNo = rs.get_fieldsText("DeptNo");
        sysVar.DeptName = rs.get_fieldsText("DeptName");
        sysVar.DeptDispName = "";
        sysVar.DeptFullName = rs.get_fieldsText("DeptFullName");
        // vDate is read as text and parsed with DateTime.Parse, so its format must be readable by
        // the current culture.
        sysVar.CurrentDate = DateTime.Parse(rs.get_fieldsText("vDate"));
        sysVar.CurrentTime = rs.get_fieldsDate("vNow");
        sysVar.OrgNo = rs.get_fieldsText("OrgNo");
        sysVar.OrgName = rs.get_fieldsText("OrgName");
        sysVar.OrgDispName = "";
        sysVar.OrgFullName = rs.get_fieldsText("OrgFullName");
        return true;
    }

    /// <summary>
    /// Default values per data type; note that Numeric defaults to a boxed decimal 0 while Integer
    /// defaults to a boxed int 0, so callers comparing the boxed values must allow for the
    /// different types.
    /// </summary>
    static Dictionary<ESDataTypes, object> dftValueDic = new Dictionary<ESDataTypes, object>{
        {ESDataTypes.esDataTypeString,""},
        {ESDataTypes.esDataTypeText,""},
        {ESDataTypes.esDataTypeInteger,0},
        {ESDataTypes.esDataTypeNumeric,(decimal)0},
        {ESDataTypes.esDataTypeDate,DateTime.MinValue}
    };
    /// <summary>
    /// 获取指定数据类型的默认值
    /// </summary>
    /// <param name="dataType"></param>
    /// <returns></returns>
    public static object DftValue(ESDataTypes dataType)
    {
        object v;
        // Types missing from the dictionary default to an empty string.
        if (!DBHelper.dftValueDic.TryGetValue(dataType, out v))
        {
            v = "";
        }
        return v;
    }

    /// <summary>
    /// Defaults by base type: numbers give a boxed int 0, dates DateTime.MinValue, strings and
    /// every other base type an empty string.
    /// </summary>
    public static object DftValue(CESEnum_BaseType baseType)
    {
        object v = null;
        switch (baseType)
        {
            case CESEnum_BaseType.esBaseTypeNum:
                v = 0;
                break;
            case CESEnum_BaseType.esBaseTypeString:
                v = "";
                break;
            case CESEnum_BaseType.esBaseTypeDate:
                v = DateTime.MinValue;
                break;
            default:
                v = "";
                break;
        }
        return v;
    }
    static Dictionary<ESDataTypes, CESEnum_BaseType> dataType2BaseTypeDic = new Dictionary<ESDataTypes, CESEnum_BaseType>{
        {ESDataTypes.esDataTypeInteger,CESEnum_BaseType.esBaseTypeNum},
        {ESDataTypes.esDataTypeNumeric,CESEnum_BaseType.esBaseTypeNum},
        {ESDataTypes.esDataTypeString,CESEnum_BaseType.esBaseTypeString},
        {ESDataTypes.esDataTypeDate,CESEnum_BaseType.esBaseTypeDate},
        {ESDataTypes.esDataTypeText,CESEnum_BaseType.esBaseTypeNText}
    };

    /// <summary>
    /// Maps a base type to a data type. Text-like base types (string, picture, link, ntext, FpTmp)
    /// all become String; numbers become Integer only with no decimals and length up to 10,
    /// otherwise Numeric; example: l 12, dec 0 gives Numeric. Base types not listed keep the String
    /// default.
    /// </summary>
    public static CLDBCommon.ESDataTypes BaseType2DataType(CESEnum_BaseType baseType, int l = 0, int dec = 0)
    {
        CLDBCommon.ESDataTypes v = ESDataTypes.esDataTypeString;
        switch (baseType)
        {
            case CESEnum_BaseType.esBaseTypeDate:
                v = ESDataTypes.esDataTypeDate;
                break;
            case CESEnum_BaseType.esBaseTypeString:
            case CESEnum_BaseType.esBaseTypePic:
            case CESEnum_BaseType.esBaseTypeLink:
            case CESEnum_BaseType.esBaseTypeNText:
            case CESEnum_BaseType.esBaseTypeFpTmp:
                v = ESDataTypes.esDataTypeString;
                break;
            case CESEnum_BaseType.esBaseTypeNum:
                if (dec == 0 && l <= 10)
                    v = ESDataTypes.esDataTypeInteger;
                else
                    v = ESDataTypes.esDataTypeNumeric;
                break;

        }
        return v;
    }
    /// <summary>
    /// Maps a DBMS type name to a data type after lowercasing it; names found in none of the lists
    /// default to String.
    /// </summary>
    public static CLDBCommon.ESDataTypes DataTypeString2Enum(string dataType)
    {
        dataType = dataType.ToLower();
        if (Pubfunc.f_itemExists(dataType, "text,ntext,varchar,char,nvarchar,nchar", ","))   // 全部变为字符串， 仅Text或NText才声明为Text类型。 2013.04.28
            return ESDataTypes.esDataTypeString;
        else if (Pubfunc.f_itemExists(dataType, "text,ntext", ","))
            return ESDataTypes.esDataTypeText;
        else if (Pubfunc.f_itemExists(dataType, "tinyint,smallint,int,bigint,integer", ","))
            return ESDataTypes.esDataTypeInteger;
        else if (Pubfunc.f_itemExists(dataType, "money,float,decimal,numeric", ","))
            return ESDataTypes.esDataTypeNumeric;
        else if (Pubfunc.f_itemExists(dataType, "date,time,datetime,datetime2,smalldatetime", ","))
            return ESDataTypes.esDataTypeDate;
        else
            return ESDataTypes.esDataTypeString;
    }
    /// <summary>
    /// Types missing from dataType2BaseTypeDic map to the String base type.
    /// </summary>
    public static CESEnum_BaseType DataType2BaseType(CLDBCommon.ESDataTypes dt)
    {
        CESEnum_BaseType v = CESEnum_BaseType.esBaseTypeString;
        if (!dataType2BaseTypeDic.TryGetValue(dt, out v))
        {
            v = CESEnum_BaseType.esBaseTypeString;
        }

        return v;
    }

    public static bool DsOpd(DBMSTypes dbms)    // 数据源操作符
    {
        // True for SQL Server and both Oracle variants.
        return dbms == DBMSTypes.dbmsSQLServer || DBHelper.IsOracle(dbms);
    }

    public static bool IsOracle(DBMSTypes dbms)
    {
        return dbms == DBMSTypes.dbmsORACLE || dbms == DBMSTypes.dbmsORACLE11;
    }

    public static bool IsACCESS(DBMSTypes dbms)
    {
        return dbms == DBMSTypes.dbmsAccess;
    }

    /// <summary>
    /// Converts an int to CESEnum_BaseType by a plain cast, so any integer is accepted and unknown
    /// values fall through to String in the dictionary lookup.
    /// </summary>
    public static ESDataTypes ConvertExpType2DataType(int t)
    {
        CESEnum_BaseType t_ = (CESEnum_BaseType)t;
        return ConvertExpType2DataType(t_);
    }
    static Dictionary<CESEnum_BaseType, ESDataTypes> convertExpType2DataTypeDic = new Dictionary<CESEnum_BaseType, ESDataTypes>{
        {CESEnum_BaseType.esBaseTypeNum,ESDataTypes.esDataTypeNumeric},
        {CESEnum_BaseType.esBaseTypeString,ESDataTypes.esDataTypeString},
        {CESEnum_BaseType.esBaseTypeNText,ESDataTypes.esDataTypeString},
        {CESEnum_BaseType.esBaseTypeDate,ESDataTypes.esDataTypeDate}
    };
    /// <summary>
    /// Numbers always map to Numeric, never Integer; any base type not in the dictionary maps to
    /// String.
    /// </summary>
    public static ESDataTypes ConvertExpType2DataType(CESEnum_BaseType t)
    {
        ESDataTypes v = ESDataTypes.esDataTypeString;
        if (!convertExpType2DataTypeDic.TryGetValue(t, out v))
        {
            v = ESDataTypes.esDataTypeString;
        }
        return v;
    }

    /// <summary>
    /// Returns the column type text for a DBMS: SQL Server, dbmsDM, KingBase and OpenGauss share
    /// one mapping, SQLite has its own, and every other DBMS gets an empty string.
    /// </summary>
    public static string InnerType(DBMSTypes dbms, ESDataTypes dataType, int len = 0, int dec = 0, bool isIdentity = false)
    {
        string v = "";
        switch (dbms)
        {
            case DBMSTypes.dbmsSQLServer:
            case DBMSTypes.dbmsDM:
            case DBMSTypes.dbmsKingBase:
            case DBMSTypes.dbmsOpenGauss:
                v = _InnerType_Sqlserver(dataType, dbms, len, dec, isIdentity);
                break;
            case DBMSTypes.dbmsSQLITE3:
                v = _InnerType_SQLite(dataType, len, dec);
                break;
        }
        return v;
    }
    private static string _InnerType_Sqlserver(ESDataTypes dataType, DBMSTypes dbms, int len = 0, int dec = 0, bool isIdentity = false)
    {
        string v = "";
        switch (dataType)
        {
            case ESDataTypes.esDataTypeString:
                // The length is always written, so len 0 gives "nvarchar(0)".
                v = string.Format("nvarchar({0})", len);
                break;
            case ESDataTypes.esDataTypeInteger:
                v = "int";
                break;
            case ESDataTypes.esDataTypeNumeric:
                v = string.Format("decimal({0},{1})", len, dec);
                break;
            case ESDataTypes.esDataTypeDate:
                v = "datetime";
                break;
            case ESDataTypes.esDataTypeText:
                if (dbms == DBMSTypes.dbmsKingBase || dbms == DBMSTypes.dbmsOpenGauss)
                    v = "blob";
                else
                    v = "image";
                break;
        }

        // Identity columns get AUTO_INCREMENT PRIMARY KEY on OpenGauss and KingBase and
        // identity(1,1) elsewhere.
        if (isIdentity)
        {
            if (dbms == DBMSTypes.dbmsOpenGauss || dbms == DBMSTypes.dbmsKingBase)
                v += " AUTO_INCREMENT PRIMARY KEY";
            else
                v += " identity(1,1)";
        }
        return v;
    }

    static Dictionary<ESDataTypes, string> innerTypeSQLiteDic = new Dictionary<ESDataTypes, string>{
        {ESDataTypes.esDataTypeString,"text"},
        {ESDataTypes.esDataTypeInteger,"integer"},
        {ESDataTypes.esDataTypeNumeric,"numeric"},
        {ESDataTypes.esDataTypeDate,"datetime"}
    };
    private static string _InnerType_SQLite(ESDataTypes dataType, int len = 0, int dec = 0)
    {
        string v = "";
        // Types not in the SQLite dictionary, such as Text, fall back to "text".
        if (!innerTypeSQLiteDic.TryGetValue(dataType, out v))
        {
            v = "text";
        }
        return v;
    }
    public static void DropTable(IDBAccessor dba, string tableName)
    {
        // Returns quietly when the table does not exist; otherwise SQL Server gets a
        // sysobjects-guarded drop and other DBMS types DROP TABLE IF EXISTS.
        if (!CheckTableExists(dba, tableName)) return;
        string sql = "if exists (select * from sysobjects where name=N'{0}' and xType='U') drop table {1}";
        sql = string.Format(sql, tableName, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType));
        if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
        {
            sql = string.Format("drop table if exists {0}", SqlHelper.AddSquareBrackets(tableName, dba.DBMSType));
        }
        cESParams cols = new cESParams();
        dba.ExecSql(ref sql, cols);
    }
    public static void RenameTable(IDBAccessor dba, string oldName, string newName)
    {
        // Renames a table only if it exists; names are placed in the SQL as given, double-quoted
        // for non-SQL Server engines.
        if (!CheckTableExists(dba, oldName)) return;
        string sql;
        if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
            sql = "ALTER TABLE \"{0}\" RENAME TO \"{1}\"";
        else
            sql = "exec sp_rename N'{0}',N'{1}'";
        sql = string.Format(sql, oldName, newName);
        cESParams cols = new cESParams();
        dba.ExecSql(ref sql, cols);
    }

    /// <summary>
    /// Returns, and creates when missing, a work directory: the login's workDir, or when that is
    /// empty a Temp folder (chart on a web host) under the base directory, or under the assembly
    /// folder when the base directory contains "Office". Outside the web the session id and then kk
    /// are appended as subfolders. Example: workDir "Temp", session "S1", kk "rpt" gives
    /// "Temp\S1\rpt". Directory creation errors are ignored.
    /// </summary>
    public static string GetKKWkDir(CESTypeConnState st, string kk)
    {
        string d = st.loginInfo.workDir;
        if (string.IsNullOrEmpty(d))
        {
            string dir = System.AppDomain.CurrentDomain.BaseDirectory;
            if (!DBHelper.ExecOnWeb(st) && System.AppDomain.CurrentDomain.BaseDirectory.Contains("Office", StringComparison.OrdinalIgnoreCase))   // Excel环境，目录安装在\Microsoft Office\Office16中
            {
                dir = DBHelper.GetCurrentDir();
            }
            d = dir + (DBHelper.ExecOnWeb(st) ? "chart" : "Temp");
        }
        if (DBHelper.ExecOnWeb(st))
        {
        }
        else
        {
            // The EndsWith check keeps the session folder from being added twice when workDir
            // already ends with it.
            if (!string.IsNullOrEmpty(st.loginInfo.sesId) && !d.EndsWith(System.IO.Path.DirectorySeparatorChar + st.loginInfo.sesId))
                d += System.IO.Path.DirectorySeparatorChar + st.loginInfo.sesId;
            if (!string.IsNullOrEmpty(kk))
            {
                d += System.IO.Path.DirectorySeparatorChar + kk;
            }
        }
        try
        {
            if (!System.IO.Directory.Exists(d))
                System.IO.Directory.CreateDirectory(d);
        }
        catch { }
        return d;
    }

    // 判断当前是客户端本地程序还是远程程序
    public static bool NeedDownLoadXlsFile(CESTypeConnState st)
    {
        // The logWpsJsCln login type always downloads; otherwise only non-web environments do.
        if (st.loginInfo.loginType == CESEnum_LoginType.logWpsJsCln) // WPS版
        {
            return true;
        }

        return !ExecOnWeb(st);
    }
    // 判断当前是否在网站运行
    public static bool ExecOnWeb(CESTypeConnState st)
    {
        // An assigned state counts as web when its appNo is 2 or 3; an unassigned one counts as
        // web when a Web.config file sits in the base directory.
        bool v = (st.assigned != 0 && (2 == st.loginInfo.appNo || 3 == st.loginInfo.appNo)) // 后台配置程序、Web站点
                || (st.assigned == 0 && File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + System.IO.Path.DirectorySeparatorChar + "Web.config"));
        return v;
    }

    // 判断当前是否在网站运行
    public static bool ExecOnWeb()
    {
        // Without a connection state, the code counts as running on a web site when its assembly
        // lies in a "bin" folder whose parent holds web.config.
        string path = System.IO.Path.GetDirectoryName(new System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath);
        bool v = path.EndsWith(Path.DirectorySeparatorChar + "bin", StringComparison.OrdinalIgnoreCase)
        && File.Exists(Directory.GetParent(path) + Path.DirectorySeparatorChar.ToString() + "web.config");
        if (v)
            return true;
        return false;
    }

    // 取当前目录，返回常见以路线字符结束
    public static string GetCurrentDir()
    {
        // The directory of the executing assembly, ending with a directory separator.
        string dir = Path.GetDirectoryName(new System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath) + Path.DirectorySeparatorChar;
        return dir;
    }

    /// <summary>
    /// Reads the session's user, department, agent and OpenId from ES_v_SessionUser; an unknown
    /// session returns an operator object with its default values.
    /// </summary>
    public static CESType_Operator GetOperator(IDBAccessor dba, string sesId)
    {
        CESType_Operator co = new CESType_Operator();
        cESParams cols = new cESParams();
        DBHelper.SetCol(ref cols, "SesId", sesId, ESDataTypes.esDataTypeString);
        IESRecordset rs = dba.SelectTable("ES_v_SessionUser", "*", cols, null, null, null, true);
        if (rs.rowCount > 0)
        {
            co.UserId = rs.get_fieldsInt("UserId");
            co.UserLogin = rs.get_fieldsText("UserLogin", "");
            co.UserName = rs.get_fieldsText("UserName", "");
            co.DeptId = rs.get_fieldsInt("DeptId");
            co.DeptName = rs.get_fieldsText("DeptName", "");
            co.AgentId = rs.get_fieldsInt("AgentId");
            co.AgentName = rs.get_fieldsText("AgentName", "");
            co.OpenId = rs.get_fieldsText("OpenId", "");
        }
        rs.Dispose();
        return co;
    }
    // 将结果集一个指定序号的字段以指定的分割符链接需一个字符串返回
    public static string LinkFldValue(IESRecordset rs, int fldIndex, string splitChar = ",")
    {
        // Reads from the current row to eof and joins the field's values with splitChar; the
        // cursor is left at eof, so callers must rewind to read the recordset again. Example:
        // values A, B, C give "A,B,C".
        string v = "";
        bool first = true;
        while (!rs.eof)
        {
            if (!first) v += splitChar;
            v += rs.get_fields(fldIndex, "").ToString();
            if (first) first = false;
            rs.MoveNext();
        }
        return v;
    }
    // 将结果集一个指定名称的字段以指定的分割符连接成一个字符串返回
    public static string LinkFldValue(IESRecordset rs, string fldName, string splitChar = ",")
    {
        string v = "";
        bool first = true;
        while (!rs.eof)
        {
            if (!first)
                v += splitChar;
            v += rs.get_fields(fldName, "").ToString();
            if (first) first = false;
            rs.MoveNext();
        }
        return v;
    }

    /// <summary>
    /// Registers a linked server on the SQL Server behind dba with sp_addlinkedserver, choosing the
    /// product, provider and data source form from dbmsType, then maps the remote login when uid is
    /// given. Parameters are appended in the order of the '?' marks in each statement. A dbmsType
    /// without a case adds no server, and the method returns true in every case that does not
    /// throw.
    /// </summary>
    public static bool AddLinkSvr(IDBAccessor dba, string name, DBMSTypes dbmsType, string dataSrc,
        int port = 0, string db = "", string uid = "", string pwd = "", string provider = "")
    {
        string sql = "";
        cESParams cols = new cESParams();
        switch (dbmsType)
        {
            case DBMSTypes.dbmsSQLServer:
                sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=?,@datasrc=?,@catalog=?";
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "SQLOLEDB" : provider, ESDataTypes.esDataTypeString);
                // A non-zero port is appended to the data source as ",port".
                DBHelper.SetCol(ref cols, "datasrc", dataSrc + (port == 0 ? "" : "," + port.ToString()), ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "catalog", db, ESDataTypes.esDataTypeString);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsAccess:
                string provider_ = "";
                // The Access provider is chosen by file extension, .accdb or otherwise, unless a
                // provider is given, and is formatted into the statement text instead of being
                // bound.
                if (dataSrc.EndsWith(".accdb", StringComparison.OrdinalIgnoreCase))
                    provider_ = "Microsoft.ACE.OLEDB.12.0";
                else
                    provider_ = "Microsoft.Jet.OLEDB.4.0";
                if (!string.IsNullOrEmpty(provider))
                {
                    provider_ = provider;
                }
                sql = "sp_addlinkedserver @server=?,@srvproduct='OLE DB Provider for Jet',@provider='{0}',@datasrc=?,@catalog=?";
                sql = string.Format(sql, provider_);
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "datasrc", dataSrc, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "catalog", db, ESDataTypes.esDataTypeString);

                // An Access password travels in the provider string as ";pwd=..." rather than
                // through the login mapping, which for Access omits the remote user and password.
                if (!string.IsNullOrEmpty(pwd))
                {
                    sql += ",@provstr=?";
                    DBHelper.SetCol(ref cols, "provstr", ";pwd=" + pwd, ESDataTypes.esDataTypeString);
                }
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsORACLE:
                sql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider=?,@datasrc=?,@catalog=?";
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "MSDAORA" : provider, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "datasrc", dataSrc, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "catalog", db, ESDataTypes.esDataTypeString);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsORACLE11:
                // Two ORAOLEDB.Oracle provider properties are set before the server is added, and
                // RPC out is enabled afterwards; the list is cleared between statements because
                // each one binds its own parameters.
                cols.Clear();
                sql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'AllowInProcess', 1 ";
                dba.ExecSql(ref sql, cols, null, false, 0);
                sql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'DynamicParameters', 1 ";
                dba.ExecSql(ref sql, cols, null, false, 0);

                sql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider=?,@datasrc=?,@catalog=?,@location=N'FetchSize=2000'";
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "ORAOLEDB.Oracle" : provider, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "datasrc", dataSrc, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "catalog", db, ESDataTypes.esDataTypeString);
                dba.ExecSql(ref sql, cols);

                sql = "sp_serveroption @server=?, @optname=N'rpc out', @optvalue=N'true'";//具有RPC存储过程权限
                cols.Clear();
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsSybase:
                // Sybase defaults to port 5000 and carries server, port and credentials in the
                // provider string, with a default user ID when uid is empty.
                port = port == 0 ? 5000 : port;
                string provstr = string.Format("Provider=Sybase.ASEOLEDBProvider;Srvr={0},{1};", dataSrc, port);
                if (!string.IsNullOrEmpty(uid))
                    provstr += string.Format("User ID={0};pwd={1};", uid, pwd);
                else
                    provstr += "User ID=sa;pwd=;";
                sql = "sp_addlinkedserver @server=?,@srvproduct='',";
                sql += "@provider='Sybase.ASEOLEDBProvider',";
                sql += "@datasrc=null,@location=null,";
                sql += "@provstr=?,@catalog=?";
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "provstr", provstr, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "catalog", db, ESDataTypes.esDataTypeString);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsMYSQL:   // myodbc
            case DBMSTypes.dbmsDB2400:
            case DBMSTypes.dbmsDB2LUW:
            case DBMSTypes.dbmsDB2zOS:
            case DBMSTypes.dbmsDM:
            case DBMSTypes.dbmsUSERDEF_OLEDB_BIT:
                string catalog = db;
                // MySQL and DB2 LUW are registered with an empty catalog; the other ODBC-style
                // types keep db.
                if (dbmsType == DBMSTypes.dbmsMYSQL || dbmsType == DBMSTypes.dbmsDB2LUW)
                    catalog = "";
                sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=?,";
                sql += "@datasrc=?,@catalog=?";
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "MSDASQL" : provider, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "datasrc", dataSrc, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "catalog", catalog, ESDataTypes.esDataTypeString);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsSQLANYWHERE8:
                sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=?,";
                sql += "@datasrc=?";
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "ASAProv.90" : provider, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "datasrc", dataSrc, ESDataTypes.esDataTypeString);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsHANA: // SAP HANA
                sql = "sp_addlinkedserver @server=?,@srvproduct='SAPHana',@provider=?,@datasrc=?,@catalog=?";
                DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "MSDASQL" : provider, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "datasrc", dataSrc, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "catalog", db, ESDataTypes.esDataTypeString);
                dba.ExecSql(ref sql, cols);
                break;
        }
        if (!string.IsNullOrEmpty(uid))
        {
            sql = "sp_addlinkedsrvlogin @rmtsrvname = ?, @useself = 'False', @locallogin = NULL";
            cols.Clear();
            DBHelper.SetCol(ref cols, "name", name, ESDataTypes.esDataTypeString);
            // Access logins are mapped without remote user and password; every other type passes
            // uid and pwd as the remote credentials.
            if (dbmsType != DBMSTypes.dbmsAccess)
            {
                sql += ",@rmtuser = ?,@rmtpassword = ?";
                DBHelper.SetCol(ref cols, "uid", uid, ESDataTypes.esDataTypeString);
                DBHelper.SetCol(ref cols, "pwd", pwd, ESDataTypes.esDataTypeString);
            }
            dba.ExecSql(ref sql, cols);
        }
        return true;
    }

    /// <summary>
    /// dbmsDM counterpart of AddLinkSvr that issues CREATE LINK with the names and credentials
    /// formatted into the text; ODBC is used for DM, SQL Server and HANA targets, the ORACLE
    /// connect type for both Oracle variants with the user upper-cased, and the other types throw.
    /// </summary>
    public static bool AddLinkSvr_DM(IDBAccessor dba, string name, DBMSTypes dbmsType, string dataSrc,
      int port = 0, string db = "", string uid = "", string pwd = "", string provider = "")
    {
        string sql = "";
        cESParams cols = new cESParams();
        switch (dbmsType)
        {
            case DBMSTypes.dbmsDM:
                sql = "create link \"{0}\" connect 'ODBC' with \"{1}\" identified by \"{2}\" using '{3}';";
                sql = string.Format(sql, name, uid, pwd, dataSrc);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsSQLServer:
                sql = "create link \"{0}\" connect 'ODBC' with \"{1}\" identified by \"{2}\" using '{3}';";
                sql = string.Format(sql, name, uid, pwd, dataSrc);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsAccess:
                throw new System.Exception("暂不支持此数据库");
            case DBMSTypes.dbmsORACLE:
            case DBMSTypes.dbmsORACLE11:
                sql = "create link \"{0}\" connect 'ORACLE' with \"{1}\" identified by \"{2}\" using '{3}';";
                sql = string.Format(sql, name, uid.ToUpper(), pwd, dataSrc);
                dba.ExecSql(ref sql, cols);
                break;
            case DBMSTypes.dbmsSybase:
                throw new System.Exception("暂不支持此数据库");
            case DBMSTypes.dbmsMYSQL:   // myodbc
            case DBMSTypes.dbmsDB2400:
            case DBMSTypes.dbmsDB2LUW:
            case DBMSTypes.dbmsDB2zOS:
            case DBMSTypes.dbmsUSERDEF_OLEDB_BIT:
                throw new System.Exception("暂不支持此数据库");
            case DBMSTypes.dbmsSQLANYWHERE8:
                throw new System.Exception("暂不支持此数据库");
            case DBMSTypes.dbmsHANA: // SAP HANA
                sql = "create link \"{0}\" connect 'ODBC' with \"{1}\" identified by \"{2}\" using '{3}';";
                sql = string.Format(sql, name, uid, pwd, dataSrc);
                dba.ExecSql(ref sql, cols);
                break;
            default:
                throw new System.Exception("暂不支持此数据库");
        }
        return true;
    }
    public static bool AddLinkSvr_Kingbase(IDBAccessor dba, string name, DBMSTypes dbmsType, string dataSrc,
      int port = 0, string db = "", string uid = "", string pwd = "", string provider = "")
    {
        // KingBase linked servers are not supported; every call throws.
        throw new System.Exception("暂不支持");
    }

    internal static bool RemoveLinkSvr(IDBAccessor dba, string name)
    {
        DBMSTypes dbmsType = DBMSTypes.dbmsSQLServer;
        string dataSrc = "";
        int port = 0;
        string catalog = "";

        // On SQL Server a missing linked server counts as already removed; other DBMS types skip
        // this check.
        if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
            if (!CheckLinkSvrExists(dba, name, ref dbmsType, ref dataSrc, ref port, ref catalog))
                return true;

        // droplogins removes the server's login mappings together with it.
        string sql = "sp_dropserver ?, 'droplogins'";//droplogins,是同时删除连接服务器和本地服务器的登录设置。
        if (dba.DBMSType == DBMSTypes.dbmsDM)
        {
            // dbmsDM drops the link by name with IF EXISTS; the bound parameter is not referenced
            // by this text.
            sql = "DROP LINK IF EXISTS " + name;
        }
        cESParams cols = new cESParams();
        DBHelper.SetCol(ref cols, "server", name, ESDataTypes.esDataTypeString);
        dba.ExecSql(ref sql, cols);
        return true;
    }

    /// <summary>
    /// Looks the linked server up in master's sysservers and reports whether it exists, splitting
    /// "host,port" data sources into dataSrc and port and mapping the provider name back to a DBMS
    /// type. Providers not listed leave dbmsType unchanged, and errors become ESCustomedException
    /// 40815.
    /// </summary>
    private static bool CheckLinkSvrExists(IDBAccessor dba, string name,
      ref DBMSTypes dbmsType, ref string dataSrc, ref int port, ref string catalog)
    {
        IESRecordset rs = null;
        try
        {
            cESParams pars = new cESParams();
            SetCol(ref pars, "srvname", name, ESDataTypes.esDataTypeString);
            rs = dba.SelectTable("sysservers", "*", pars/*Where*/, null, "master");
            if (rs.eof)
                return false;
            string provider = rs.get_fieldsText("providername", "");
            string datasrc_ = rs.get_fieldsText("datasource", "");
            catalog = rs.get_fieldsText("catalog", "");

            port = 0;
            string pn = "";
            string dataport = "";
            if (Pubfunc.SplitStr(datasrc_, ',', ref pn, ref dataport))
            {
                dataSrc = pn;
                // A non-numeric port part leaves port at 0, since TryParse does not throw.
                int.TryParse(dataport, out port);
            }
            else
            {
                dataSrc = datasrc_;
            }

            switch (provider)
            {
                case "SQLOLEDB":
                    dbmsType = DBMSTypes.dbmsSQLServer;
                    break;
                case "Microsoft.ACE.OLEDB.12.0":
                case "Microsoft.Jet.OLEDB.4.0":
                    dbmsType = DBMSTypes.dbmsAccess;
                    break;
                case "MSDAORA":
                    dbmsType = DBMSTypes.dbmsORACLE;
                    break;
                case "ORAOLEDB.Oracle":
                    dbmsType = DBMSTypes.dbmsORACLE11;
                    break;
                case "Sybase.ASEOLEDBProvider":
                    dbmsType = DBMSTypes.dbmsSybase;
                    break;
                case "MSDASQL":
                    dbmsType = DBMSTypes.dbmsODBC;
                    break;
                case "ASAProv.90":
                    dbmsType = DBMSTypes.dbmsSQLANYWHERE8;
                    break;
            }

            return true;
        }
        catch (System.Exception e)
        {
            throw new ESCustomedException(40815, name, e.Message);
        }
        finally
        {
            using (rs) { }
        }
    }

    /// <summary>
    /// 获取跨数据库的表名
    /// </summary>
    /// <param name="tabName"></param>
    /// <param name="dbName">db或服务器.db；带服务器表示跨服务器， 需添加[]</param>
    /// <param name="dbms"></param>
    /// <returns></returns>
    public static string GetTableName(string tabName, string dbName = "", DBMSTypes dbms = DBMSTypes.dbmsSQLServer)
    {
        // Qualifies a table name with a database. On SQL Server a plain database gets the ".."
        // separator and a "server.db" value gets one dot; other DBMS types always use one dot.
        // Example: ("T", "Db1") gives "Db1..T", ("T", "Srv.Db1") gives "Srv.Db1.T", and an empty
        // dbName returns "T".
        string v = "";
        if (string.IsNullOrEmpty(dbName))
            v = tabName;
        else
        {
            if (dbms == DBMSTypes.dbmsSQLServer)
                v = dbName + "." + (!dbName.Contains(".") ? "." : "") + tabName;
            else
                v = dbName + "." + tabName;
        }
        return v;
    }

    /// <summary>
    /// Returns column lengths keyed by lowercased column name: precision when it is non-zero,
    /// otherwise the stored length, and 0 for ntext columns. An empty table name returns an empty
    /// dictionary, and errors are rethrown as ESCustomedException.
    /// </summary>
    public static Dictionary<string, int> GetColumnLen(IDBAccessor dba, string table)
    {
        Dictionary<string, int> d = new Dictionary<string, int>();
        if (string.IsNullOrEmpty(table))
            return d;

        string sql = "exec sp_MShelpcolumns @tablename=?";
        if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsDM)
        {
            // dbmsDM and KingBase/OpenGauss queries rename their columns to the sp_MShelpcolumns
            // names and return 0 precision, so the loop falls back to col_len for them.
            sql = "select column_name as col_name,data_type as col_basetypename,0 as col_prec,char_length as col_len, data_scale as col_scale from dba_tab_columns where table_name=? and owner=(select name from sysobjects where id=CURRENT_SCHID and type$='SCH')";
        }
        else if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsKingBase || dba.DBMSType == CLDBCommon.DBMSTypes.dbmsOpenGauss)
        {
            sql = "SELECT column_name AS col_name,data_type AS col_basetypename,0 as col_prec,character_maximum_length as col_len, 0 as col_scale FROM information_schema.columns c WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
        }

        cESParams pars = new cESParams();
        SetCol(ref pars, "tablename", (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsKingBase || dba.DBMSType == CLDBCommon.DBMSTypes.dbmsOpenGauss) ? table.ToLower() : table, ESDataTypes.esDataTypeString);
        IESRecordset rs = null;
        try
        {
            rs = dba.ExecQuery(sql, pars);
            CESType_DDColumn col = null;
            string col_name = "";
            int col_prec = 0;
            int col_scale = 0;
            while (!rs.eof)
            {
                col = new CESType_DDColumn();
                col_name = rs.get_fieldsText("col_name", "");
                // 获取字符串类型的长度，用col_len; 对精度数据类型获取精度  col_prec,非精度类型没有col_prec,但有col_len
                if (rs.get_fieldsText("col_basetypename", "").ToLower() == "ntext")
                {
                    col_prec = 0;   //先除ntext类型，有其长度过大导致较为麻烦
                }
                else
                {
                    col_prec = rs.get_fieldsInt("col_prec");
                    if (col_prec == 0)
                        col_prec = rs.get_fieldsInt("col_len");
                }
                col_scale = rs.get_fieldsInt("col_scale");
                // Dictionary.Add throws on a repeated lowercased name, which ends up in the
                // ESCustomedException below.
                d.Add(col_name.ToLower(), col_prec);
                rs.MoveNext();
            }
            return d;
        }
        catch (System.Exception e)
        {
            throw new ESCustomedException(e.Message);
        }
        finally
        {
            using (rs) { }
        }

    }

    /// <summary>
    /// Reads the master database's version number as an int through a new accessor; 0 when no row
    /// comes back.
    /// </summary>
    internal static int GetSqlServerVer(CESTypeConnState st)
    {
        int i = 0;
        IESRecordset rs = null;
        IDBAccessor dba = DBHelper.CreateDba(st);
        try
        {
            rs = dba.ExecQuery("select cast(databasepropertyex('master', 'version') as int ) as Ver");
            if (rs != null && rs.rowCount > 0)
            {
                i = Convert.ToInt32(rs.get_fields("Ver"));
            }
        }
        catch (System.Exception e)
        {
            throw e;
        }
        finally
        {
            if (rs != null)
            {
                rs.Close();
            }
        }
        return i;
    }

    /// <summary>
    /// 获取数据库中的基本信息为 BaseType
    /// </summary>
    /// <param name="btInDB"></param>
    /// <param name="dec"></param>
    /// <returns></returns>
    public static CLDBCommon.ESDataTypes GetBaseTypeFromBaseTypeInDB(int btInDB, int dec = 0)
    {
        // Database base type codes: 1 is a number (Integer without decimals, otherwise Numeric), 2
        // a string, 3 a date; any other code is a string.
        switch (btInDB)
        {
            case 1:
                return dec == 0 ? CLDBCommon.ESDataTypes.esDataTypeInteger : CLDBCommon.ESDataTypes.esDataTypeNumeric;
            case 2:
                return CLDBCommon.ESDataTypes.esDataTypeString;
            case 3:
                return CLDBCommon.ESDataTypes.esDataTypeDate;
            default:
                return CLDBCommon.ESDataTypes.esDataTypeString;
        }
    }

    /// <summary>
    /// 获取多个表中包含某些字段的表名
    /// </summary>
    /// <param name="dba"></param>
    /// <param name="flds"></param>
    /// <returns></returns>
    public static string GetTabsContainsFlds(IDBAccessor dba, string flds)
    {
        // Returns, comma-joined, the names of user tables that contain any of the comma-separated
        // fields, in descending name order; one '?' is generated and bound per field, lowercased
        // for KingBase and OpenGauss.
        string v = "";
        IESRecordset rs = null;
        try
        {
            bool pg = dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss;
            string[] fa = flds.Split(',');
            cESParams pars = new cESParams();
            string marks = "";
            for (int i = 0; i < fa.Length; i++)
            {
                if (i > 0) marks += ",";
                marks += "?";
                pars.SetText(i, "fld" + i, pg ? fa[i].ToLower() : fa[i]);
            }
            string sql = "";
            if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "select distinct cols.table_name from dba_tab_columns cols, sysobjects objs";
                sql += " where cols.column_name in (" + marks +
                    ") and cols.table_name = objs.name and objs.subtype$ = 'UTAB' and objs.SCHID = CURRENT_SCHID";
                sql += " and cols.owner = (select name from sysobjects where id = CURRENT_SCHID and type$='SCH')";
                sql += " order by cols.table_name desc";//订正KINGBASE为oracle模式时sql异常
            }
            else if (pg)
            {
                sql = "SELECT t.table_name FROM information_schema.TABLES t, information_schema.columns c ";
                sql += " WHERE c.table_schema=CURRENT_SCHEMA AND t.table_type='BASE TABLE' and t.table_name=c.table_name and c.column_name IN (" +
                    marks + ")";
                sql += " ORDER BY t.table_name desc";//订正KINGBASE为oracle模式时sql异常
            }
            else
            {
                sql = "select [name] from sysobjects where id in (select id from syscolumns where [name] in (" + marks + ")) and xtype='U' order by [name] desc";
            }
            rs = dba.ExecQuery(sql, pars);
            while (!rs.eof)
            {
                // f_appItemToList appends each table name to v with a comma separator.
                Pubfunc.f_appItemToList(rs.get_fieldsText(0), ref v, ",");
                rs.MoveNext();
            }
        }
        catch (System.Exception e)
        {
            throw e;
        }
        finally
        {
            if (rs != null) rs.Close();
        }
        return v;
    }

    /// <summary>
    /// 插入数据到某个备份文件
    /// </summary>
    /// <param name="dba">insert的对象为db参数指定的db或未指定时为dba.db</param>
    /// <param name="st">主要用于获取新的accessor</param>
    /// <param name="db"></param>
    /// <param name="tname"></param>
    /// <param name="from"></param>
    /// <param name="where"></param>
    /// <param name="w"></param>
    public static void InsertData2_d_(IDBAccessor dba, CESTypeConnState st, string db,
        string tname, string from, string where, cESParams w)
    {
        // Copies matching rows of tname into its "_d_" table when the target database uses
        // synchronization and that table exists; the select uses tname.*, so both tables need the
        // same column layout. When db differs from dba.db, the checks run through a separate
        // accessor for db, while the insert itself runs on dba with the caller's where parameters
        // w.
        IESRecordset rs = null;
        try
        {
            IDBAccessor where_dba = dba;
            CESTypeConnState where_st = st;
            if (!string.IsNullOrEmpty(db))      // 当传入的db为空时，则使用Conns的, 在保存模型时， 在过程创建完成后保存时，的where条件中需要用到ES_Proc,但此时未登录，因而没有conn
            {
                if (where_dba.db != db)
                {
                    where_st.db = db;
                    where_dba = CreateDba(where_st);
                }
            }
            // Databases without synchronization need no copy, so the method returns before any
            // query.
            if (!CheckNeedSync(where_dba))
                return;

            string oTableName = tname + "_d_";
            string sql = "";
            if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
            {
                sql = "select [name] from sysobjects where [name] = ? and xtype='U'";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "select name from sysobjects where subtype$ = 'UTAB' and name = ? and SCHID=CURRENT_SCHID;";//不能直接返回值
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "SELECT table_name FROM information_schema.TABLES WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
            }
            else
            {
                throw new System.Exception("InsertData2_d_ Not Supported");
            }

            cESParams pars = new cESParams();
            pars.SetText(0, "name", (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss) ? oTableName.ToLower() : oTableName);
            rs = where_dba.ExecQuery(sql, pars);
            // A missing "_d_" table means there is nothing to copy into.
            if (rs.eof)
                return;

            // sybase与sqlserver需加库名, 这里必须加库名 2020.03.11
            string dbName = string.IsNullOrEmpty(db) ? "" : db + SqlHelper.DBNameSepTName(st.dbmsType);

            // Example: tname "T", from "T", no db and where "Id=?" give "insert into T_d_ select
            // T.* from T where Id=?".
            sql = "insert into " + dbName + oTableName + " select " + tname + ".* from " + from;

            if (!string.IsNullOrEmpty(where))
                sql += " where " + where;
            bool v = dba.ExecSql(ref sql, w);
            if (!v)
                throw new System.Exception(dba.errDescription);
        }
        catch (System.Exception e)
        {
            throw e;
        }
        finally
        {
            if (rs != null)
                rs.Close();
        }
    }

    /// <summary>
    /// 刷新某个表的UpdTime
    /// </summary>
    /// <param name="dba"></param>
    /// <param name="tname"></param>
    /// <param name="from"></param>
    /// <param name="where"></param>
    /// <param name="w"></param>
    public static void RefreshUpdTime(IDBAccessor dba, string tname, string from, string where, cESParams w)
    {
        // Sets UpdTime to the current database time for the rows selected by from and where, but
        // only when the table has an UpdTime column; otherwise it returns without changes.
        IESRecordset rs = null;
        try
        {
            string sql = "";
            if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
            {
                sql = "select [name] from sysobjects where [name] = ? and id in (select id from syscolumns where [name] = 'UpdTime') and xtype='U'";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "select name from sysobjects where name = ? and id in (select id from syscolumns where name = 'UpdTime') and subtype$ = 'UTAB' and SCHID=CURRENT_SCHID";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "SELECT table_name FROM information_schema.columns c WHERE table_schema=CURRENT_SCHEMA AND table_name=? AND column_name='updtime'";
            }
            else
            {
                throw new System.Exception("RefreshUpdTime Not Supported");
            }
            cESParams pars = new cESParams();
            pars.SetText(0, "name", (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss) ? tname.ToLower() : tname);
            rs = dba.ExecQuery(sql, pars);
            if (rs.eof)
                return;

            sql = "update " + tname + " set UpdTime=getdate()";
            if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
                sql = "update " + tname + " set UpdTime=now()";
            // The optional from part relies on the UPDATE ... FROM form to join other tables into
            // the update.
            if (!string.IsNullOrEmpty(from))
                sql += " from " + from;

            if (!string.IsNullOrEmpty(where))
                sql += " where " + where;
            bool v = dba.ExecSql(ref sql, w);
            if (!v)
                throw new System.Exception(dba.errDescription);
        }
        catch (System.Exception e)
        {
            throw e;
        }
        finally
        {
            if (rs != null)
                rs.Close();
        }
    }

    /// <summary>
    /// Lists the databases of applications assigned to the user's department or any department
    /// whose id appears in its Path between dots, always querying ESSystem. Example: a department
    /// path containing ".5." matches a DeptApp row for department 5.
    /// </summary>
    internal static List<string> GetGlobalUserDb(CESTypeConnState st, string uid)
    {
        if (st.db != "ESSystem") st.db = "ESSystem";
        IDBAccessor dba = DBHelper.CreateDba(st);
        string sql = "SELECT distinct app.Db\r\n          FROM ES_User u left join ES_Dept d on u.DeptId = d.DeptId\r\n          left join  ES_DeptApp a on d.Path like '%.'+ convert(varchar(10), a.DeptId) +'.%'\r\n          left join ES_Application app on a.AppId = app.AppId where UserLogin=?";
        if (dba.DBMSType == CLDBCommon.DBMSTypes.dbmsKingBase || dba.DBMSType == CLDBCommon.DBMSTypes.dbmsOpenGauss)
        {
            sql = "SELECT distinct app.Db\r\n              FROM ES_User u left join ES_Dept d on u.DeptId = d.DeptId\r\n              left join  ES_DeptApp a on d.Path like '%.'|| cast(a.DeptId AS varchar(10)) ||'.%'\r\n              left join ES_Application app on a.AppId = app.AppId where UserLogin=?";
        }
        cESParams cols = new cESParams();
        cols.SetText(0, "UserLogin", uid);
        IESRecordset rs = dba.ExecQuery(sql, cols);
        if (rs == null) throw new System.Exception(dba.errDescription);
        List<string> v = new List<string>();
        while (!rs.eof)
        {
            v.Add(rs.get_fieldsText("Db"));
            rs.MoveNext();
        }
        return v;
    }

    public static void DeleteInvalidRef(CESTypeConnState st)
    {
        // The system database holds no rule data, so it is skipped.
        if (st.db.ToLower() == "essystem") return;
        IDBAccessor dba = DBHelper.CreateDba(st);
        string sql = "";
        // One batch first deletes rule rows whose reference has lost its table model, then rules
        // whose model no longer exists, then detail rows left without a rule; the last group must
        // run after the ES_Rules deletes so it also removes rows of the rules just deleted.
        sql += "delete from ES_RuleFill where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleFill.ruleId = RefId );";
        sql += "delete from ES_RuleQry where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleQry.ruleId = RefId );";
        sql += "delete from ES_RuleUpd where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleUpd.ruleId = RefId );";
        sql += "delete from ES_RuleNewCase where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleNewCase.ruleId = RefId );";
        sql += "delete from ES_RuleDelCase where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleDelCase.ruleId = RefId );";
        sql += "delete from ES_RuleDelDetail where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleDelDetail.ruleId = RefId );";
        sql += "delete from ES_RuleInsDetail where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleInsDetail.ruleId = RefId );";
        sql += "delete from ES_RuleInsDT where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleInsDT.ruleId = RefId );";
        sql += "delete from ES_URuleFill where exists (select 1 from ES_v_DataRef where RtName is null and ES_URuleFill.ruleId = RefId );";
        sql += "delete from ES_URuleFillRt where exists (select 1 from ES_v_DataRef where RtName is null and ES_URuleFillRt.ruleId = RefId );";
        sql += "delete from ES_RuleRel_DT where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleRel_DT.ruleId = RefId );";
        sql += "delete from ES_RuleRel_DTFld where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleRel_DTFld.ruleId = RefId );";
        sql += "delete from ES_RuleRel_Rtfs where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleRel_Rtfs.ruleId = RefId );";
        sql += "delete from ES_RuleRel_Rtts where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleRel_Rtts.ruleId = RefId );";

        // 表模型不存在时 删除规则
        sql += "delete from ES_Rules where exists (select 1 from ES_v_DataRef where RtName is null and ES_Rules.ruleId = RefId );";
        sql += "delete from ES_Rules where not exists (select 1 from ES_Tmp where ES_Rules.rtId = rtId union select 1 from ES_TmpWord where ES_Rules.rtId = rtId);";

        // 公式不存在时删除外部数据使用
        sql += "delete from ES_RuleRel_DtFld where not exists(select ruleId from es_rules where ES_RuleRel_DtFld.ruleid=es_rules.ruleid);";
        sql += "delete from ES_RuleRel_Dt where not exists(select ruleId from es_rules where ES_RuleRel_Dt.ruleid=es_rules.ruleid);";
        sql += "delete from ES_URuleFill where not exists(select ruleId from es_rules where ES_URuleFill.ruleid=es_rules.ruleid);";
        sql += "delete from ES_RuleRel_Rtts where not exists(select ruleId from es_rules where ES_RuleRel_Rtts.ruleid=es_rules.ruleid);";
        sql += "delete from ES_RuleRel_Rtfs where not exists(select ruleId from es_rules where ES_RuleRel_Rtfs.ruleid=es_rules.ruleid);";
        sql += "delete from ES_RuleFill where not exists(select ruleId from es_rules where ES_RuleFill.ruleid=es_rules.ruleid);";
        sql += "delete from ES_URuleFillRt where not exists(select ruleId from es_rules where ES_URuleFillRt.ruleid=es_rules.ruleid);";


        // 搜索插入公式工具的表的设置
        sql += "delete from ES_StdFld where StdId not in (select StdId from es_fillstd);";
        sql += "delete from ES_DataRef where refType=2 and objType=2 and cast(refId as int) not in (select stdId from es_fillstd);";
        sql += "delete from ES_DataRef where objtype = 2 and refType = 2 and not exists(select 1 from ES_RTF_STD where cast(ES_DataRef.Mainrefid as int) = ES_RTF_STD.rtfId and cast(ES_DataRef.refId as int) = ES_RTF_STD.StdId) ;";

        // The whole batch is committed at once; a failed commit throws with the accessor's error
        // text.
        dba.ExecSql(ref sql, null);
        bool v = dba.CommitTrans();
        if (!v)
            throw new ESDBException(dba.errDescription);
    }

    // 判断是否需要处理分机构同步的情况
    internal static bool CheckNeedSync(IDBAccessor dba)
    {
        // Answers from the per-database cache when present, so each database's setting is read
        // once per process.
        if (m_hNeedSync.ContainsKey(dba.db.ToLower()))
            return m_hNeedSync[dba.db.ToLower()] == 1 ? true : false;

        bool isSystemDb = dba.db.ToLower() == "essystem";
        IESRecordset rs;
        cESParams cp = new cESParams();
        string sql;
        bool needSync = false;
        // For ESSystem the answer is true when any database has UseSync 1; for other databases
        // only their own row counts, and a missing row means false.
        if (isSystemDb)
        {
            sql = "select UseSync from ESSystem..ES_SyncSetting where UseSync = 1";
            if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
                sql = sql.Replace("ESSystem..", "ESSystem.");
            rs = dba.ExecQuery(sql, cp);
            using (rs)
            {
                needSync = !rs.eof;
            }
        }
        else
        {
            sql = "select UseSync from ESSystem..ES_SyncSetting where DB=?";
            if (dba.DBMSType != DBMSTypes.dbmsSQLServer)
                sql = sql.Replace("ESSystem..", "ESSystem.");
            SetCol(ref cp, "DB", dba.db, ESDataTypes.esDataTypeString);
            rs = dba.ExecQuery(sql, cp);
            using (rs)
            {
                if (!rs.eof)
                {
                    needSync = rs.get_fieldsInt("UseSync") == 1;
                }
                else
                {
                    needSync = false;
                }
            }
        }

        if (!m_hNeedSync.ContainsKey(dba.db.ToLower()))
            m_hNeedSync.Add(dba.db.ToLower(), needSync ? 1 : 0);
        return needSync;
    }

    /// <summary>
    /// Cache of synchronization flags keyed by lowercased database name, storing 1 or 0; shared by
    /// every caller of CheckNeedSync in the process.
    /// </summary>
    private static Dictionary<string, int> m_hNeedSync = new Dictionary<string, int>();

    // 判断是否是客户端的数据库
    internal static bool IsESdb(IDBAccessor dba, string db)
    {
        // Treats a database as a client database when it contains the ES_HomeInfo table. SQL
        // Server formats the database name into a cross-database query; dbmsDM and
        // KingBase/OpenGauss bind it as the schema name.
        bool v = false;
        string sql = string.Format("select * from {0}..sysobjects where name='{1}' and xtype='U'",
                        db, "ES_HomeInfo");
        if (dba.DBMSType == DBMSTypes.dbmsDM)
        {
            sql = string.Format("select * from sysobjects where name='{0}' and subtype$ = 'UTAB' and schid=(select id from sysobjects where name=? and type$='SCH')",
                           "ES_HomeInfo");
        }
        else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
        {
            sql = "SELECT * FROM information_schema.tables c WHERE table_schema=? AND table_name='es_homeinfo'";
        }

        cESParams cols = new cESParams();
        if (dba.DBMSType == DBMSTypes.dbmsDM)
            cols.SetText(0, "db", db);
        else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            cols.SetText(0, "db", db.ToLower());
        IESRecordset rs = dba.ExecQuery(sql, cols);
        using (rs)
        {
            v = rs.rowCount > 0;
        }
        return v;
    }

    /// <summary>
    /// 是否存在的是空数据库
    /// </summary>
    /// <param name="db"></param>
    /// <returns></returns>
    internal static bool ExistsNullDB(IDBAccessor dba, string db)
    {
        // True when the database (or schema, for dbmsDM, KingBase and OpenGauss) has no user
        // tables; any error, including an unsupported DBMS, returns false.
        try
        {
            string sql = "";
            if (dba.DBMSType == DBMSTypes.dbmsSQLServer)
            {
                sql = string.Format("select count(*) from {0}..sysobjects where xtype='U'",
                            db);
            }
            else if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
            {
                sql = "select count(*) from pg_tables where schemaname = ?";
            }
            else if (dba.DBMSType == DBMSTypes.dbmsDM)
            {
                sql = "select count(*) from dba_tables where owner = ?";
            }
            else
            {
                throw new System.Exception("unknown " + dba.DBMSType.ToString());
            }
            cESParams cols = new cESParams();
            if (dba.DBMSType == DBMSTypes.dbmsKingBase || dba.DBMSType == DBMSTypes.dbmsOpenGauss)
                cols.SetText(0, "db", db.ToLower());
            else if (dba.DBMSType == DBMSTypes.dbmsDM)
                cols.SetText(0, "db", db);
            IESRecordset rs = dba.ExecQuery(sql, cols);
            using (rs)
            {
                // A null recordset is treated as an error and answered with false.
                if (rs == null) return false;    // 出错
                return rs.get_fieldsInt(0) == 0;
            }
        }
        catch (System.Exception)
        {
            return false;
        }
    }

    /// <summary>
    /// 获取当前数据库使用的管理程序版本
    /// </summary>
    /// <param name="st"></param>
    /// <returns></returns>
    public static string GetDBManageTool(CESTypeConnState st)
    {
        // Reads DBManageTool from the ES_SysInfo row with Id 1 in ESSystem; a missing row or any
        // error returns an empty string.
        try
        {
            CESTypeConnState st_ = st;
            st_.db = "ESSystem";
            IDBAccessor dba = DBHelper.CreateDba(st_);
            cESParams cols = new cESParams();
            cols.SetInt(0, "Id", 1);
            IESRecordset rs = dba.SelectTable("ES_SysInfo", "DBManageTool", cols);
            if (rs.eof)
            {
                return "";
            }
            return rs.get_fieldsText(0, "");
        }
        catch (System.Exception) { return ""; }
    }

    public static CesEnum_DBCompatibilityMode GetDBCompMode(IDBAccessor dba)
    {

        // Only KingBase asks the server for its mode: "mysql" gives MySql, any other value Oracle,
        // and no row throws. Every other DBMS is reported as Oracle mode.
        if (dba.DBMSType == DBMSTypes.dbmsKingBase)
        {
            //连接时默认使用Oracle兼容模式连接数据库，在此进行模式判断
            cESParams cols = new cESParams();
            string sql = "SHOW database_mode";

            IESRecordset rs = dba.ExecQuery(sql, cols);
            if (!rs.eof)
            {
                string dbmode = rs.get_fieldsText(0).ToLower();

                if (dbmode == "mysql")
                    return CesEnum_DBCompatibilityMode.MySql;
                else
                    return CesEnum_DBCompatibilityMode.Oracle;
            }
            else
            {
                throw new System.Exception("Get CompatibilityMode Error.");
            }
        }
        else
        {   
            return CesEnum_DBCompatibilityMode.Oracle;
        }
    }
}
