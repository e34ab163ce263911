/*
 * Static database helpers used across the ES modules. They cover SM4 and AES text encryption under
 * keys hashed with SM3, with the ESEncrypted: prefix marking stored cipher text, and the building
 * of connection states and IDBAccessor instances for them. They also reserve ids through the
 * GetNewId procedures, fill cESParams, write logs, and do schema, catalog and linked-server work.
 * Most database methods pick their SQL text from IDBAccessor.DBMSType, with separate forms for SQL
 * Server, DM, KingBase, openGauss and in places PostgreSQL, and many switch a connection state to
 * ESSystem before calling CreateDba. Decryption signals failure with an empty string, which
 * DecryptMessage, DecryptDbPwd_ and DecryptInner use to fall back from SM4 to the older AES form.
 * Three static dictionaries keep per-database synchronisation answers, subscriber prefixes and the
 * web API field names once they have been read.
 */
using System;
using System.Text;
using System.Data.OleDb;
using System.Data.SqlClient;
using VBA = Microsoft.VisualBasic;
using CLDBCommon;
using System.IO;
using System.Collections.Generic;
using System.Reflection;
using System.Security.Cryptography;
using System.Runtime.InteropServices;
using Newtonsoft.Json;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Paddings;
using Org.BouncyCastle.Crypto.Parameters;
using ESCore3;
using NPOI.XSSF.UserModel;
using NPOI.SS.UserModel;

namespace ES_Pub_Functions
{
    public static partial class DBHelper
    {
        //临时目录
        public const string CSTPATH_EXTMP = "extmp";

        //数据加密密钥
        public const string cstEncryptKey = "ENCRYPT_KEY_PLACEHOLDER";

        //识别为加密字符串的标识
        public const string cstEncrypted = "ESEncrypted:";

        //密文显示方式
        public const string cstEnctyptedShowAs = "******";

        //下载需要SM3算法串联的路径标识
        public const string cstDownloadUrlNeedSM3 = "(DownloadUrlNeedSM3)";

        //下载需要SM3算法串联的路径
        public const string cstDownloadUrlToBeGenerated = "(DownloadUrlToBeGenerated)";

        //解密将原数据库中AES加密的字段
        // The native ESCApi did this work; here BouncyCastle does it. Each cipher text is turned into
        // a key through SM3, so every text (the empty one too) is a key; results are Base64.
        public static string Encrypt3(string message, string cipher) { return Encrypt(new AesEngine(), message, cipher); }
        /// <summary>
        /// The AES path uses the full 32-byte SM3 digest of cipher as the key, so this is AES-256.
        /// Any input that is not Base64 of a correctly padded cipher text under that key comes back
        /// as an empty string.
        /// </summary>
        public static string Decrypt3(string message, string cipher) { return Decrypt(new AesEngine(), message, cipher); }
        /// <summary>
        /// Runs exactly the same path as Decrypt3. In both, Decrypt turns the plain bytes into text
        /// as UTF-8.
        /// </summary>
        public static string Decrypt3_utf8(string message, string cipher) { return Decrypt(new AesEngine(), message, cipher); }

        //解密 国密SM4 2021-03-18
        public static string EncryptSM4(string message, string cipher = "") { return Encrypt(new SM4Engine(), message, cipher); }
        /// <summary>
        /// SM4 takes only the first 16 bytes of the SM3 digest of cipher as its key. An omitted
        /// cipher hashes the empty string, so encryption and decryption still agree as long as both
        /// sides leave it out.
        /// </summary>
        public static string DecryptSM4(string message, string cipher = "") { return Decrypt(new SM4Engine(), message, cipher); }
        //2021-06-10 国密算法SM4加密后如果是空格，解密时会解出U+FFFD字符，这里需要对加密后为空格的字符在解密前做处理
        public static string EncryptSM4_2(string message, string cipher) { return EncryptSM4(message, cipher); }
        /// <summary>
        /// EncryptSM4_2 and DecryptSM4_2 forward to EncryptSM4 and DecryptSM4 unchanged, so text
        /// written through either pair can be read back through the other.
        /// </summary>
        public static string DecryptSM4_2(string message, string cipher) { return DecryptSM4(message, cipher); }
        //2021-06-09 国密算法SM3摘要
        public static string SM3(string message)
        {
            // Returns the SM3 digest of the UTF-8 bytes of message as hex. A null message is
            // hashed as the empty string, so the result is 64 characters for any input.
            StringBuilder hex = new StringBuilder();
            // X2 writes each of the 32 digest bytes as two upper-case hex digits; for example,
            // byte 10 becomes "0A".
            foreach (byte b in SM3Bytes(Encoding.UTF8.GetBytes(message ?? ""))) hex.Append(b.ToString("X2"));
            return hex.ToString();
        }

        /// <summary>
        /// Rotates the embedded ten-character string left by i places. With i fixed at 0 the result is
        /// the string in its original order. Both encrypting and decrypting the database password
        /// depend on this key.
        /// </summary>
        private static string KeyIni_()
        {
            // i is the rotation amount. For a key "abcdefghij" and i = 3, the first loop would
            // take "defghij" and the second "abc", giving "defghijabc". The clamps keep i within
            // 0..9 so w[n] stays inside the ten-element array.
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
        public static string EncryptDbPwd_(string pwd)
        {
            // The password is SM4-encrypted under the rotated key and returned as Base64.
            // DecryptDbPwd_ must use the same KeyIni_ value to read it back.
            string v = EncryptSM4(pwd, KeyIni_());
            return v;
        }

        // 当前加解密密钥可能会改, 因此如果当前解不出, 判断下以前的密钥
        public static string DecryptDbPwd_(string pwd, bool useOld = false)
        {
            // v starts empty so that, when every attempt fails, the caller gets "" rather than
            // null.
            string v = "";
            // With useOld, the older Decrypt3 form is tried first and returned as soon as it yields
            // text. Otherwise DecryptMessage tries SM4 and then the older form.
            if (useOld)
            {
                // A non-empty result can only come from text that decrypts and unpads as AES under
                // this key.
                v = Decrypt3(pwd, KeyIni_());   // 以前是用这个加密的
                if (!string.IsNullOrEmpty(v))
                {
                    return v;   // 解的出来，说明用的是旧加密方法
                }
            }
            // Reached when useOld is false or the AES attempt gave nothing. DecryptMessage tries
            // SM4 and then AES again, so with useOld set the AES step can run twice on the same
            // text.
            v = DecryptMessage(pwd, KeyIni_());  // 新方法加密
            return v;
        }

        /// <summary>
        /// Input is Base64 written either by EncryptSM4 or by Encrypt3 under the same key; output
        /// is the plain text, or "" when neither form fits. An SM4 text of an empty string also
        /// decrypts to "", so it too passes on to Decrypt3, which then fails and leaves "".
        /// </summary>
        public static string DecryptMessage(string cipher, string key)
        {
            string v = DecryptSM4(cipher, key);  // 新方法加密
            // An empty SM4 result is taken as "not in SM4 form" and the older Decrypt3 form is tried
            // next.
            if (v == "")
            {
                v = Decrypt3(cipher, key);   // 以前是用这个加密的
            }
            return v;
        }

        /// <summary>
        /// Feeds the whole array through BouncyCastle's SM3Digest and returns its 32-byte output.
        /// Crypt turns every key string into key bytes through this, and SM3 formats it as hex.
        /// </summary>
        static byte[] SM3Bytes(byte[] data)
        {
            SM3Digest d = new SM3Digest();
            d.BlockUpdate(data, 0, data.Length);
            byte[] o = new byte[d.GetDigestSize()];
            d.DoFinal(o, 0);
            return o;
        }

        /// <summary>
        /// Shared core of every encrypt and decrypt call here. The key string is UTF-8 encoded
        /// (null as empty), hashed with SM3, and cut to 16 bytes for SM4 or kept at 32 for any
        /// other engine. PaddedBufferedBlockCipher wraps the bare engine with PKCS7 padding and no
        /// chaining mode, so the same message and key always give the same bytes. Output length is
        /// the input rounded up to the next multiple of 16: a 5-byte message gives 16 bytes, a
        /// 16-byte one gives 32.
        /// </summary>
        static byte[] Crypt(IBlockCipher engine, bool encrypt, byte[] data, string cipher)
        {
            PaddedBufferedBlockCipher c = new PaddedBufferedBlockCipher(engine, new Pkcs7Padding());
            // KeyParameter(bytes, 0, len) takes the first len bytes of the digest. SM4Engine
            // accepts only a 128-bit key, so the length must stay 16 on that branch.
            c.Init(encrypt, new KeyParameter(SM3Bytes(Encoding.UTF8.GetBytes(cipher ?? "")), 0, engine is SM4Engine ? 16 : 32));
            // DoFinal handles the whole buffer in one call. On decryption it checks and strips the
            // PKCS7 padding, and throws when the last block's padding is invalid; Decrypt turns
            // that into "".
            return c.DoFinal(data);
        }

        /// <summary>
        /// Encrypts the UTF-8 bytes of message (null as empty) and returns Base64. An empty message
        /// still yields one full padding block, a 24-character Base64 string, so DataEncryptSM4
        /// always gets something to put its prefix on.
        /// </summary>
        static string Encrypt(IBlockCipher engine, string message, string cipher)
        {
            return Convert.ToBase64String(Crypt(engine, true, Encoding.UTF8.GetBytes(message ?? ""), cipher));
        }

        /// <summary>"" when message is no cipher text of this key, as the callers expect before they try the older way.</summary>
        static string Decrypt(IBlockCipher engine, string message, string cipher)
        {
            // Every failure lands in the catch and yields "": text that is not Base64, a byte
            // length that is not a multiple of 16, or padding broken by a wrong key. The fallback
            // chains in DecryptMessage and DecryptWithCipher read that as "try the older form".
            try
            {
                // Decodes the plain bytes as UTF-8, the encoding Encrypt used, so non-ASCII text
                // round-trips.
                return Encoding.UTF8.GetString(Crypt(engine, false, Convert.FromBase64String(message ?? ""), cipher));
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// 数据库存储加密 2021-03-18
        /// 国密 SM4 加密后的数据以 ESEncrypted: 开头
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        public static string DataEncryptSM4(object v)
        {
            // Null and empty values give "" rather than an encrypted blank, so blank columns stay
            // blank in storage.
            if (v == null || string.IsNullOrEmpty(v.ToString()))
            {
                return "";
            }
            // A value that already carries the ESEncrypted: prefix is returned as it is.
            // Encrypting twice therefore does not wrap the text a second time, and the call can be
            // repeated on the same data.
            if (v.ToString().StartsWith(cstEncrypted))
            {
                return v.ToString();
            }
            // Every value encrypted here shares the one key cstEncryptKey, and DataDecryptSM4 must
            // use the same constant to read it back.
            string strRet = EncryptSM4_2(v.ToString(), cstEncryptKey);
            if (!string.IsNullOrEmpty(strRet))
            {
                // Example: "abc" becomes "ESEncrypted:" followed by the 24-character Base64 of one
                // SM4 block.
                strRet = cstEncrypted + strRet;
            }
            else
            {
                // Fallback that keeps the plain value when encryption returns nothing.
                strRet = v.ToString();
            }
            return strRet;
        }
        /// <summary>
        /// 数据库存储解密 2021-03-18
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        public static string DataDecryptSM4(object v)
        {
            // Mirror of DataEncryptSM4. Null or empty gives "", and text without the ESEncrypted:
            // prefix is treated as plain data and returned unchanged. The method can therefore run
            // over columns that hold a mix of encrypted and plain values.
            if (v == null || string.IsNullOrEmpty(v.ToString()))
            {
                return "";
            }
            if (!v.ToString().StartsWith(cstEncrypted))
            {
                return v.ToString();
            }
            if (v.ToString().Length < cstEncrypted.Length)
            {
                return v.ToString();
            }
            string str = v.ToString();
            // Strips the prefix to leave the Base64 body: for "ESEncrypted:<body>", only <body>
            // reaches DecryptSM4_2.
            str = str.Substring(cstEncrypted.Length);
            str = DecryptSM4_2(str, cstEncryptKey);
            // If the body will not decrypt under cstEncryptKey, the whole stored value, prefix
            // included, is returned, so the caller still sees text rather than a blank.
            if (str == "")
            {
                str = v.ToString();
            }
            return str;
        }
        /// <summary>
        /// 数据库读取解密 2021-04-16
        /// </summary>
        /// <param name="rs"></param>
        /// <param name="flds">指定要解密的字段名,为空表示所有字符型列</param>
        /// <returns></returns>
        public static IESRecordset DataDecryptSM4_rs(this IESRecordset rs, string flds = "")
        {
            // Extension that decrypts ESEncrypted: values in place across the rows of rs. It walks
            // rows with MoveNext and touches only fields of type esChar. When flds is non-empty, a
            // field is touched only if its name is in that comma list, for example "Name,Phone".
            // rowIdx counts from 0 at the starting position, so rs is expected to sit on its first
            // row when passed in. The finally block moves back to the first row, so callers can
            // read the recordset from the start afterwards.
            try
            {
                //打开实时字段加密后，通过后台模块编辑表等有些RecordSet确实当着构造的，这时如果不判断直接执行，就会报错
                if (rs == null)
                {
                    // A null recordset goes back as null; the finally block also checks for null
                    // before calling MoveFirst.
                    return rs;
                }
                // An empty recordset returns at once, though the finally block still calls
                // MoveFirst on it.
                if (rs.eof)
                {
                    return rs;
                }
                string fldName = "";
                string oldV;
                string newV;
                int rowIdx = 0;
                while (!rs.eof)
                {
                    for (int fldIdx = 0; fldIdx < rs.fieldCount; fldIdx++)
                    {
                        if (rs.get_fieldType(fldIdx) != ESDataTypes.esChar)
                        {
                            continue;
                        }
                        fldName = rs.get_fieldName(fldIdx);
                        // Pubfunc.f_itemExists tests the name against the comma list in flds; an
                        // empty flds means every char field is processed.
                        if (flds == "" || Pubfunc.f_itemExists(fldName, flds, ","))
                        {
                            oldV = rs.get_fieldsText(fldIdx, "");
                            newV = DBHelper.DataDecryptSM4(oldV);
                            // Writes back only when decryption produced a different, non-empty
                            // value. Plain values and blanks cost no write.
                            if (newV != "" && newV != oldV)
                            {
                                rs.setFieldsText(fldIdx, rowIdx, newV);//可更改数据库中具体值
                            }
                        }
                    }
                    rowIdx++;
                    rs.MoveNext();
                }
                return rs;
            }
            finally
            {
                if (rs != null)
                {
                    // Puts the cursor back on the first row after the scan, or after an early
                    // return, so the recordset can be read again from the start.
                    rs.MoveFirst();
                }
            }
        }
        /// <summary>
        /// 文件链接串联的路径编码-2021-06-10
        /// </summary>
        /// <param name="rs"></param>
        /// <param name="flds"></param>
        /// <returns></returns>
        public static IESRecordset CasePicLinkDownloadUrlEncryptSM3_rs(this IESRecordset rs, string flds = "")
        {
            // Same row-and-field walk as DataDecryptSM4_rs, but each char value goes through
            // CasePicLinkDownloadUrlEncryptSM3. Tagged download paths are rewritten in place, and
            // other text comes back identical and is not written. The cursor is reset to the first
            // row in finally, and rowIdx again assumes the recordset starts on its first row.
            try
            {
                if (rs == null)
                {
                    return rs;
                }
                if (rs.eof)
                {
                    return rs;
                }
                string fldName = "";
                string oldV;
                string newV;
                int rowIdx = 0;
                while (!rs.eof)
                {
                    for (int fldIdx = 0; fldIdx < rs.fieldCount; fldIdx++)
                    {
                        if (rs.get_fieldType(fldIdx) != ESDataTypes.esChar)
                        {
                            continue;
                        }
                        fldName = rs.get_fieldName(fldIdx);
                        if (flds == "" || Pubfunc.f_itemExists(fldName, flds, ","))
                        {
                            oldV = rs.get_fieldsText(fldIdx, "");
                            newV = DBHelper.CasePicLinkDownloadUrlEncryptSM3(oldV);
                            if (newV != "" && newV != oldV)
                            {
                                rs.setFieldsText(fldIdx, rowIdx, newV);//可更改数据库中具体值
                            }
                        }
                    }
                    rowIdx++;
                    rs.MoveNext();
                }
                return rs;
            }
            finally
            {
                if (rs != null)
                {
                    rs.MoveFirst();
                }
            }
        }
        /// <summary>
        /// 对DownloadUrlNeedSM3标识串联的请求路径进行编码
        /// </summary>
        /// <param name="v"></param>
        /// <returns></returns>
        public static string CasePicLinkDownloadUrlEncryptSM3(object v)
        {
            // Rewrites a path tagged with (DownloadUrlNeedSM3). The tag is removed from the part
            // before the first '?', and the query part after it is SM4-encrypted under
            // cstEncryptKey, URL-encoded and passed as a single key parameter. Example:
            // "(DownloadUrlNeedSM3)p?q" becomes "p?key=" plus the encoded cipher text of "q".
            // Untagged values come back unchanged, and null or empty ones as "".
            if (v == null || string.IsNullOrEmpty(v.ToString()))
            {
                return "";
            }
            if (!v.ToString().StartsWith(cstDownloadUrlNeedSM3))
            {
                return v.ToString();
            }
            string url = v.ToString();
            // A tagged value must contain '?', because splits[1] is read without a length check.
            // Only the segment between the first and any second '?' is encrypted.
            string[] splits = url.Split('?');
            string k = splits[1];
            // UrlEncode runs after encryption because Base64 output can contain '+', '/' and '=',
            // which carry meaning inside a query string.
            string k2 = DBHelper.EncryptSM4_2(k, cstEncryptKey).UrlEncode();
            // Replace removes the tag wherever it occurs in the path part, not only at the start.
            return string.Format("{0}?key={1}", splits[0].Replace(cstDownloadUrlNeedSM3, ""), k2);

        }
        /// <summary>
        /// 文本SM3算法 2021-06-09
        /// 32位 字母大写
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static string SM3_Str(string s)
        {
            // SM3 already returns upper-case hex, 64 characters for the 32-byte digest, so ToUpper
            // leaves the text as it is.
            string str = DBHelper.SM3(s);
            return str.ToUpper();
        }
        /// <summary>
        /// Returns null instead of throwing in two cases: when the state has never been assigned
        /// (assigned is 0), and when cDBAccessorCreator fails, for example because the service is
        /// not running. Callers receive null, not the creator's exception.
        /// </summary>
        public static IDBAccessor CreateDba(CESTypeConnState st, string serverIniInfo = "")
        {
            if (st.assigned == 0)
            {
                return null;
            }
            try
            {
                // isLocal is stored as an int and turned into the bool the creator expects;
                // serverIniInfo is passed straight through, as GetConnOnServer-style callers
                // supply it.
                cDBAccessorCreator creator = new cDBAccessorCreator();
                //============================================================
                //现场2021年7月1日报反应使用办公系统时ESCLN连接查询偶尔会报Session ...not found in the IDBAccessor cache错误，所见这里传入SesId
                //============================================================
                return creator.CreateAccessor(st.server, st.port, st.proxy, st.db, st.token, st.dbmsType, st.dbDriverType, (st.isLocal != 0), st.isWeb, st.loginInfo.sesId, serverIniInfo);//服务已关闭会报错
            }
            catch (Exception ex)
            {
                return null;
            }
        }
        /// <summary>
        /// Asks the creator to drop the accessor matching server, port, db and session id, the same
        /// values CreateDba passes for this state. Unassigned states are ignored and any error is
        /// swallowed, so the call can run during cleanup without failing.
        /// </summary>
        public static void RemoveDba(CESTypeConnState st)
        {
            if (st.assigned == 0)
            {
                return;
            }
            try
            {
                cDBAccessorCreator creator = new cDBAccessorCreator();
                creator.RemoveAccessor(st.server, st.port, st.db, st.loginInfo.sesId);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Opens a local accessor through CreateAccessor_Local. key is required, and an empty one
        /// is reported as an ESProgException; fileName may be empty and is passed on as given.
        /// </summary>
        public static IDBAccessor CreateDba2Local(string key, string fileName = "")
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ESProgException("Must provide parameter 'key' to 'CreateLocalDba'");
            }
            cDBAccessorCreator creator = new cDBAccessorCreator();
            return creator.CreateAccessor_Local(key, fileName);

        }
        /// <summary>
        /// 获取SysId对应的新ID
        /// n为本次申请的ID数量
        /// </summary>
        /// <param name="db"></param>
        /// <param name="idName"></param>
        /// <param name="n"></param>
        /// <returns>初始值</returns>
        public static int GetSysId(IDBAccessor dba, CESEnum_SysId idName, int n = 1)
        {
            // Reserves n consecutive numeric ids for idName by calling the GetNewId stored
            // procedure, and returns the first one. The call syntax differs per engine: plain
            // "GetNewId ?,?" on SQL Server, parentheses on DM, ODBC call braces on KingBase, and
            // "call" on openGauss. A non-positive n is raised to 1, so at least one id is
            // reserved.
            if (n <= 0)
            {
                n = 1;
            }
            int iRet = 0;
            try
            {
                string sql = "GetNewId ?,?";
                if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "GetNewId (?,?)";
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase) //人大金仓
                {
                    sql = "{call GetNewId (?,?)}";
                }
                else if (DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "call GetNewId (?,?)";
                }
                var cols = new cESParams();
                cols.SetInt(0, "idName", (int)idName);
                cols.SetInt(1, "n", n);
                // errNumber is checked right after ExecQuery because the accessor reports failures
                // through its error fields; a non-zero value becomes an ESDBException with the
                // description.
                IESRecordset rs = dba.ExecQuery(sql, cols);
                if (dba.errNumber != 0)
                {
                    throw new ESDBException(dba.errDescription);
                }
                // No row back means the procedure has no counter for this id name.
                if (rs.eof)
                {
                    throw new ESProgException(string.Format("The SysId {0} is not defined", idName));
                }
                // Field 0 of the first row holds the first reserved number.
                iRet = rs.get_fieldsInt(0, 0);
            }
            catch (Exception ex)
            {
                // throw ex rethrows the same exception object but restarts its stack trace at this
                // line.
                throw ex;
            }
            return iRet;
        }
        /// <summary>
        /// 获取SysId对应的新ID
        /// n为本次申请的ID数量
        /// </summary>
        /// <param name="db"></param>
        /// <param name="idName"></param>
        /// <param name="n"></param>
        /// <param name="db">可以指定另外一个有效数据库，默认空时不指定</param>
        /// <returns>初始值</returns>
        public static int GetSysId(CESTypeConnState st, CESEnum_SysId idName, int n = 1, string db = "")
        {
            // Works on the state as given unless db names another database, in which case st2
            // takes that name before CreateDba. An unassigned state makes CreateDba return null.
            CESTypeConnState st2 = st;
            if (!string.IsNullOrEmpty(db) && db != st.db)
            {
                st2.db = db;
            }
            IDBAccessor dba = CreateDba(st2);
            return GetSysId(dba, idName, n);
        }
        /// <summary>
        /// 获取SysId对应的新ID字符串
        /// </summary>
        /// <param name="db"></param>
        /// <param name="idName"></param>
        /// <param name="n">大于0，最大不大于999（ID的日排序固定后三位）</param>
        /// <returns>初始值，逗号分割的字符串</returns>
        public static string GetSysId_s(IDBAccessor dba, CESEnum_SysId idName, int n = 1)
        {
            // Builds n formatted ids from one GetNewId_s call and joins them with commas. The
            // procedure returns the first number, a date, a digit count and a prefix; each id is
            // prefix + the date as yyyyMMdd + the number padded to the digit count. Example:
            // prefix "P", date text D, digit count 3, first number 42 and n = 2 give "P" + D +
            // "042,P" + D + "043". For the five id kinds below, SetSubsPrefix may first put the
            // subscriber server number in front of the prefix.
            string s = "";
            try
            {
                string sql = "GetNewId_s ?,?";
                if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "GetNewId_s (?,?)";
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase) //人大金仓
                {
                    sql = "{call GetNewId_s (?,?)}";
                }
                else if (DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "call GetNewId_s (?,?)";
                }
                var cols = new cESParams();
                cols.SetInt(0, "idName", (int)idName);
                cols.SetInt(1, "n", n);

                IESRecordset rs = dba.ExecQuery(sql, cols);
                if (dba.errNumber != 0)
                {
                    throw new ESDBException(dba.errDescription);
                }
                if (rs.eof)
                {
                    throw new ESProgException(string.Format("The SysId {0} is not defined.", idName));
                }
                int v = rs.get_fieldsInt(0, 0);
                // Columns are read by position: 0 first number, 1 date, 2 digit count, 3 prefix.
                // rs is disposed before SetSubsPrefix runs its own queries on dba.
                DateTime d = rs.get_fieldsDate(1);
                int noNum = rs.get_fieldsInt(2, 0);
                string prefix = rs.get_fieldsText(3, "");
                rs.Dispose();
                // Only these five id kinds can gain the subscriber prefix; other kinds keep the
                // prefix the procedure returned.
                if (idName == CESEnum_SysId.SysIdPiId
                    || idName == CESEnum_SysId.SysIdWiId
                    || idName == CESEnum_SysId.SysIdRcId
                    || idName == CESEnum_SysId.SysIdPicNo
                    || idName == CESEnum_SysId.SysIdLinkNo)//服务器编号
                {
                    SetSubsPrefix(dba, ref prefix);
                }
                // A digit count of 0 from the database means the default width 6, so number 42 is
                // written as 000042.
                if (noNum == 0)
                {
                    noNum = 6;
                }
                StringBuilder sb = new StringBuilder();
                string retV = "";
                // Requires n of at least 1. The builder then ends with exactly one trailing comma,
                // which ToString(0, Length - 1) trims.
                for (int i = 0; i < n; i++)
                {
                    // The D format pads with zeros to noNum digits but never cuts a longer number,
                    // so 1000000 at width 6 comes out with seven digits; GetSysId_ns checks for
                    // that case.
                    retV = prefix + string.Format("{0:yyyyMMdd}", d) + string.Format("{0:D" + noNum + "}", v + i);
                    sb.Append(retV).Append(",");
                }
                s = sb.ToString(0, sb.Length - 1);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return s;
        }
        /// <summary>
        /// 获取SysId对应的新ID字符串
        /// </summary>
        /// <param name="db"></param>
        /// <param name="idName"></param>
        /// <param name="n">大于0，最大不大于999（ID的日排序固定后三位）</param>
        /// <param name="db">可以指定另外一个有效数据库，默认空时不指定</param>
        /// <returns>初始值，逗号分割的字符串</returns>
        public static string GetSysId_s(CESTypeConnState st, CESEnum_SysId idName, int n = 1, string db = "")
        {
            // Same database switch as GetSysId(st, …), then the accessor overload does the work.
            CESTypeConnState st2 = st;
            if (!string.IsNullOrEmpty(db) && db != st.db)
            {
                st2.db = db;
            }
            IDBAccessor dba = CreateDba(st2);
            return GetSysId_s(dba, idName, n);
        }

        /// <summary>
        /// Subscriber server number per lower-cased database name, filled by SetSubsPrefix. An
        /// empty string is stored for databases that are not subscribers, so they are not queried
        /// again. The dictionary is static and shared by every caller in the process.
        /// </summary>
        private static Dictionary<string, string> subServerNoCache = new Dictionary<string, string>();
        /// <summary>
        /// Puts the subscriber server number in front of prefix when the database uses
        /// synchronisation and ES_SyncSetting gives it the Subscriber role. IsUseSync is asked
        /// first and has its own cache. Only after that is the number looked up in subServerNoCache
        /// or, on a miss, read from ESSystem.
        /// </summary>
        private static void SetSubsPrefix(IDBAccessor db, ref string prefix)
        {
            //先确认数据库是否使用同步
            bool useSync = IsUseSync(db);
            if (!useSync)
            {
                return;
            }
            string subServerNo = "";
            string dbKey = db.db.ToLower();
            if (subServerNoCache.TryGetValue(dbKey, out subServerNo))
            {
                // A cached empty number leaves prefix unchanged, which is the same result the
                // query would give for a non-subscriber.
                prefix = subServerNo + prefix;
                return;
            }
            string sql = "select UseSync,SyncRole,SubServerNo from ESSystem..ES_SyncSetting where DB=?";
            // SQL Server reaches ESSystem's default schema with "ESSystem.."; the other engines
            // take a single dot.
            if (db.DBMSType != DBMSTypes.dtmsMSSql)
            {
                sql = sql.Replace("ESSystem..", "ESSystem.");
            }
            cESParams conds = new cESParams();
            conds.SetText(0, "DB", db.db);
            using (var rs = db.ExecQuery(sql, conds))
            {
                if (rs.eof == false)
                {
                    bool useSync1 = rs.get_fieldsInt("UseSync") == 1;
                    CESEnum_SyncRole roleSync = (CESEnum_SyncRole)rs.get_fieldsInt("SyncRole");
                    // UseSync must be 1 and the role must be Subscriber. A publisher, or a row
                    // with sync off, leaves subServerNo empty and prefix unchanged.
                    if (useSync1 && roleSync == CESEnum_SyncRole.Subscriber)
                    {
                        subServerNo = rs.get_fieldsText("SubServerNo");
                        prefix = subServerNo + prefix;
                    }
                }
            }
            // Dictionary.Add throws on a duplicate key, so the key is checked first.
            if (!subServerNoCache.ContainsKey(dbKey))
            {
                subServerNoCache.Add(dbKey, subServerNo);
            }
        }
        /// <summary>
        /// 获取SysId对应的新ID前缀和起始标识
        /// </summary>
        /// <param name="db"></param>
        /// <param name="idName"></param>
        /// <param name="n">大于0，最大不大于999（ID的日排序固定后三位）</param>
        /// <param name="prefix">返回前缀</param>
        /// <param name="noNum">返回起始定位长度</param>
        /// <returns>初始值，逗号分割的字符串</returns>
        public static int GetSysId_ns(IDBAccessor dba, CESEnum_SysId idName, int n, ref string prefix, ref int noNum)
        {
            // Variant of GetSysId_s that hands back the pieces instead of finished strings. The
            // return value is the first number. prefix receives the procedure's prefix with the
            // date as yyyyMMdd appended. noNum receives the digit width, or 6 when the database
            // says 0. No subscriber prefix is added here.
            try
            {
                string sql = "GetNewId_s ?,?";
                if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "GetNewId_s (?,?)";
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase) //人大金仓
                {
                    sql = "{call GetNewId_s (?,?)}";
                }
                else if (DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "call GetNewId_s (?,?)";
                }
                var cols = new cESParams();
                cols.SetInt(0, "idName", (int)idName);
                cols.SetInt(1, "n", n);

                IESRecordset rs = dba.ExecQuery(sql, cols);
                if (dba.errNumber != 0)
                {
                    throw new ESDBException(dba.errDescription);
                }
                if (rs.eof)
                {
                    throw new ESProgException(string.Format("The SysId {0} is not defined.", idName));
                }
                int v = rs.get_fieldsInt(0, 0);
                DateTime d = rs.get_fieldsDate(1);
                prefix = rs.get_fieldsText(3, "") + string.Format("{0:yyyyMMdd}", d);
                noNum = rs.get_fieldsInt(2);
                if (noNum == 0)
                {
                    noNum = 6;
                }
                // Rejects a range whose last number needs more digits than the width allows. With
                // width 6, first number 999998 and n = 3, the last number is 1000000, which has
                // seven digits, so the call throws instead of handing out longer ids.
                if ((v + n - 1).ToString().Length > noNum)
                {
                    throw new Exception(string.Format("The SysId [{0}] has exceeded the daily generation limit.Please try again tomorrow.", idName));
                }
                return v;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Default value per column data type, read by DftValue. Numeric gives the decimal 0M and
        /// int gives the int 0, so callers get a value of the matching CLR type.
        /// </summary>
        private static Dictionary<CLDBCommon.ESDataTypes, object> dftValues = new Dictionary<CLDBCommon.ESDataTypes, object>() 
        {
            {CLDBCommon.ESDataTypes.esChar,""},
            {CLDBCommon.ESDataTypes.esBLOB,""},
            {CLDBCommon.ESDataTypes.esInt,0},
            {CLDBCommon.ESDataTypes.esNumeric,0M},
            {CLDBCommon.ESDataTypes.esDateTime,default(DateTime)}
        };
        /// <summary>
        /// Get the default values by the given field type.
        /// </summary>
        /// <param name="dataType"></param>
        public static object DftValue(CLDBCommon.ESDataTypes dataType)
        {
            // Types outside the five keys fall back to the empty string.
            object retV;
            if (!dftValues.TryGetValue(dataType, out retV))
            {
                retV = "";
            }
            return retV;
        }
        /// <summary>
        /// Builds the inner key the way KeyIni_ does: ten characters in an array, rotated left by
        /// ESKEYN places. ESKEYN is 0, so the characters come out in array order and the clamps to
        /// 0..9 change nothing.
        /// </summary>
        private static string GetInnerCipher()
        {
            int ESKEYN = 0;
            if (ESKEYN < 0)
            {
                ESKEYN = 0;
            }
            if (ESKEYN > 9)
            {
                ESKEYN = 9;
            }
            int i = -1;
            char[] ESCONSTS = new char[10];
            // i starts at -1 so each ++i fills the next slot, 0 through 9, which the two loops
            // below then read.
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            ESCONSTS[++i] = '?';
            string s = "";

            for (int j = ESKEYN; j <= 9; j++)
            {
                s = s + ESCONSTS[j];
            }
            for (int j = 0; j <= ESKEYN - 1; j++)
            {
                s = s + ESCONSTS[j];
            }
            return s;
        }
        /// <summary>
        /// Encrypts s with SM4 under the inner key and returns Base64. GetConnBeforeLogin uses this
        /// to prepare the value it sends to VirLogin, and DecryptInner reads such values back.
        /// </summary>
        internal static string EncryptInner(string s)
        {
            string cipher = "";
            cipher = GetInnerCipher();
            string retStr = DBHelper.EncryptSM4(s, cipher);
            return retStr;
        }
        /// <summary>
        /// With oldV, the AES form is tried first and wins when it yields text. Otherwise, or when
        /// it fails, DecryptWithCipher tries SM4 and then AES. Both paths use GetInnerCipher, so
        /// they differ only in which form is tried first.
        /// </summary>
        internal static string DecryptInner(string s, bool oldV = false)
        {
            string retStr = "";
            if (oldV)
            {
                retStr = Decrypt3(s, GetInnerCipher());//老表加密
                if (!string.IsNullOrEmpty(retStr))
                {
                    return retStr;
                }
            }
            retStr = DecryptWithCipher(s, GetInnerCipher());
            return retStr;

        }
        /// <summary>
        /// Tries SM4 first and AES second under the same key, the same chain as DecryptMessage, and
        /// returns "" when both fail.
        /// </summary>
        internal static string DecryptWithCipher(string s, string cipher)
        {
            string retStr = DecryptSM4(s, cipher);
            if (retStr == "")
            {//SM4算法解密为空，可能为NTEXT字段
                retStr = Decrypt3(s, cipher);//老表加密
            }
            return retStr;
        }

        /// <summary>
        /// 获取源服务器的连接
        /// </summary>
        /// <param name="serverIniInfo"></param>
        /// <param name="db"></param>
        /// <returns></returns>
        public static CESTypeConnState GetConnOnServer(string serverIniInfo, string db)
        {
            // Builds a local connection state from a serverIniInfo string of at least eight fields
            // separated by "||~||": 0 database server, 1 port, 2 DBMS type number, 3 user, 4
            // password, 5 database name, 6 host, 7 driver type number. Fewer fields throw
            // IndexOutOfRangeException, and a non-numeric port or type number throws
            // FormatException from int.Parse. The state is marked local and assigned, points at
            // the loopback agent on port 7777, and is tagged as the Service application with an
            // unknown login type.
            CESTypeConnState st;
            st = new CESTypeConnState();
            string[] si = serverIniInfo.Split(new String[] { "||~||" }, StringSplitOptions.None);
            string serverIni_dbServer = si[0];//||~||_1
            int serverIni_dbPort = int.Parse(si[1]);//||~||_2
            int serverIni_dbmsType = int.Parse(si[2]);//||~||_3
            string serverIni_dbUid = si[3];//||~||_4
            string serverIni_dbPwd = si[4];//||~||_5
            string serverIni_dbName = si[5];//||~||_6
            string serverIni_dbHost = si[6];//||~||_7
            int serverIni_driverType = int.Parse(si[7]);//||~||_8
            st.loginInfo.sesId = "";
            // An empty db falls back to the database name carried in the string.
            st.db = string.IsNullOrEmpty(db) ? serverIni_dbName : db;
            st.isLocal = 1;
            st.assigned = 1;
            st.server = "127.0.0.1";
            st.port = 7777;
            st.dtcHost = serverIni_dbHost;
            st.dbServer = serverIni_dbServer;
            st.dbPort = serverIni_dbPort;
            st.dbmsType = (CLDBCommon.DBMSTypes)serverIni_dbmsType;
            st.dbDriverType = (EnumDriverType)serverIni_driverType;
            st.uid = serverIni_dbUid;
            st.pwd = serverIni_dbPwd;
            // pwd is kept as given with pwdPlain set to 1, whereas GetConnBeforeLogin sets 0 for
            // the password it reads from server.ini.
            st.pwdPlain = 1;
            st.loginInfo.appNo = (int)CESEnum_AppNo.Service;
            st.loginInfo.loginType = CESEnum_LoginType.logUnknow;
            st.proxy = new ProxyInfo();
            return st;
        }

        /// <summary>
        /// Get the connection info before login.
        /// </summary>
        /// <param name="server"></param>
        /// <param name="port"></param>
        /// <param name="db"></param>
        /// <param name="iniFile">default empty</param>
        /// <returns></returns>
        public static CESTypeConnState GetConnBeforeLogin(string server,
                                                                        int port,
                                                                        string db,
                                                                        string iniFile = "",
                                                                        ProxyInfo proxy = null)
        {
            // Produces the state used before a user logs in. For a local server everything is
            // copied from server.ini. For a remote one, DBAgent performs a virtual login that
            // returns a token and the DBMS and driver types. Both paths then resolve the database
            // alias through ES_Application, unless it is ESSystem or ESUPG, and create a work
            // folder. Any failure is rethrown as an ESDBException whose message starts with
            // "Error: ", with the original as inner exception.
            CESTypeConnState connInfo;
            connInfo = new CESTypeConnState();
            try
            {
                // proxy is set before the branch so the local path, which does not use the proxy
                // argument, still ends up with a non-null one.
                connInfo.proxy = new ProxyInfo();
                if (ComputerHelper.IsLocalHost(server))
                {
                    ServerIni si = new ServerIni();
                    string iniFile2 = iniFile;
                    if (iniFile == "")
                    {
                        // RelativeSearchPath is null unless the domain has a private probing path;
                        // when set, server.ini is looked for there, otherwise in the application
                        // base folder.
                        iniFile2 = System.IO.Path.Combine(AppDomain.CurrentDomain.RelativeSearchPath ?? AppDomain.CurrentDomain.BaseDirectory, "server.ini");
                    }
                    si.Read(iniFile2);
                    connInfo.loginInfo.sesId = "";
                    connInfo.db = db;
                    connInfo.isLocal = 1;
                    connInfo.assigned = 1;
                    connInfo.server = si.server;
                    connInfo.port = si.port;
                    connInfo.dtcHost = si.dtcHost;
                    connInfo.dbServer = si.dbServer;
                    connInfo.dbPort = si.dbPort;
                    connInfo.dbmsType = si.dbmsType;
                    connInfo.dbDriverType = si.driverType;
                    connInfo.uid = si.dbUid;
                    connInfo.pwd = si.dbPwd;
                    connInfo.pwdPlain = 0;
                }
                else
                {
                    connInfo.loginInfo.sesId = "";
                    connInfo.db = db;
                    connInfo.isLocal = 0;
                    // assigned is set to 1 only after VirLogin succeeds; on failure the method
                    // throws, so a half-built remote state is never returned.
                    connInfo.assigned = 0;
                    connInfo.server = server;
                    connInfo.port = port;
                    // A supplied proxy replaces the empty one set above; null keeps the empty one.
                    if (proxy != null)
                    {
                        connInfo.proxy = proxy;
                    }
                    string token = "";
                    DBAgent dbAgt = new DBAgent();
                    DBMSTypes dbmsType = 0;
                    EnumDriverType driverType = 0;
                    // The value sent to VirLogin is a fixed text encrypted with the inner key
                    // through EncryptInner.
                    string dft = EncryptInner("VIRTUAL_LOGIN_PLACEHOLDER");
                    if (dbAgt.VirLogin(connInfo.server, connInfo.port, connInfo.proxy, dft, ref token, ref dbmsType, ref driverType))
                    {
                        connInfo.token = token;
                        connInfo.dbmsType = dbmsType;
                        connInfo.dbDriverType = driverType;
                        connInfo.assigned = 1;
                    }
                    else
                    {
                        // The agent's error text becomes the message; the outer catch then wraps
                        // it as an ESDBException.
                        throw new Exception(dbAgt.ErrDesc);
                    }
                }
                // _GetLoginDb swaps an alias or application name for the real database name and
                // fills appId and appName from the same ES_Application row. If nothing matches, db
                // becomes the empty string. This step needs the state assigned, which both
                // branches above ensure, because CreateDba refuses unassigned states.
                if (connInfo.db.ToUpper() != "ESSYSTEM" && connInfo.db.ToUpper() != "ESUPG")
                {
                    int appId = 0;
                    string appName = "";
                    connInfo.db = _GetLoginDb(connInfo.db, connInfo, ref appId, ref appName);
                    connInfo.loginInfo.appId = appId;
                    connInfo.loginInfo.appName = appName;
                }
                // BaseDirectory ends with a separator, so Temp or chart lands directly under the
                // application folder.
                connInfo.loginInfo.workDir = AppDomain.CurrentDomain.BaseDirectory + "Temp";

                // Calls the parameterless ExecOnWeb, which looks for web.config above the
                // assembly's bin folder, because the state is not logged in yet.
                if (ExecOnWeb())
                {
                    connInfo.loginInfo.workDir = AppDomain.CurrentDomain.BaseDirectory + "chart";
                }
                if (!Directory.Exists(connInfo.loginInfo.workDir))
                {//没有Office环境下回报错
                    Directory.CreateDirectory(connInfo.loginInfo.workDir);
                }

            }
            catch (Exception ex)
            {
                throw new ESDBException("Error: " + ex.Message, ex);
            }
            return connInfo;
        }

        /// <summary>The login database of dbAlias, for callers that do not need the application's id and name.</summary>
        public static string _GetLoginDb(string dbAlias, CESTypeConnState st)
        {
            int appId = 0;
            string appName = "";
            return _GetLoginDb(dbAlias, st, ref appId, ref appName);
        }

        /// <summary>
        /// Looks up dbAlias as either a database name or an application name in ES_Application
        /// through an accessor for ESSystem. The first matching row gives the database and fills
        /// appId and appName. When no row matches, "" is returned and appId and appName keep the
        /// values passed in.
        /// </summary>
        public static string _GetLoginDb(string dbAlias, CESTypeConnState st, ref int appId, ref string appName)
        {
            // ES_Application lives in ESSystem, so the state is pointed there before CreateDba.
            st.db = "ESSystem";
            IDBAccessor dba = CreateDba(st);
            string sql = @"select Db,AppId,AppName from ES_Application where Db=? or AppName=?";
            var cols = new cESParams();
            cols.SetText(0, "Db", dbAlias);
            cols.SetText(1, "AppName", dbAlias);
            IESRecordset rs = dba.ExecQuery(sql, cols);
            string db1 = "";
            if (rs.eof == false)
            {
                db1 = rs.get_fieldsText("Db", "");
                appId = rs.get_fieldsInt("AppId", 0);
                appName = rs.get_fieldsText("AppName", "");
            }
            rs.Close();
            return db1;
        }

        /// <summary>
        /// Ends the virtual login made by GetConnBeforeLogin, but only for remote states holding a
        /// token; local states have nothing to release. Errors are swallowed so the call can run in
        /// cleanup paths.
        /// </summary>
        public static void CloseConnBeforeLogin(CESTypeConnState st)
        {
            try
            {
                if (st.isLocal == 0 && !string.IsNullOrEmpty(st.token))
                {
                    DBAgent dbAgt = new DBAgent();
                    dbAgt.VirLogout(st.server, st.port, st.proxy, st.token);
                    st.token = "";
                    dbAgt = null;
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Builds "name=value" pairs for the current row from field startIndex through endIndex,
        /// with endIndex 0 meaning the last field. A startIndex past the last field is pulled back
        /// to it. Example: fields A, B and C holding 1, 2 and 3 give "A=1,B=2,C=3" with the
        /// defaults.
        /// </summary>
        public static string RecAbstract(IESRecordset rs, int startIndex = 0, int endIndex = 0)
        {
            string s = "";
            int i, k = startIndex;
            if (k > rs.fieldCount - 1)
            {
                k = rs.fieldCount - 1;
            }
            for (i = k; i <= (endIndex == 0 ? rs.fieldCount - 1 : endIndex); i++)
            {

                if (i > 0)
                {
                    s = s + ",";
                }
                s = s + rs.get_fieldName(i);
                s = s + "=";
                // System.Reflection.Missing.Value fills the optional default argument of
                // get_fields, in COM style.
                s = s + (rs.get_fields(i, System.Reflection.Missing.Value)).ToString();
            }
            return s;
        }

        /// <summary>
        /// Get pure string of fld spec. "Tname.Fldname as aliasName->Fldname"
        /// </summary>
        /// <param name="fldSpec"></param>
        /// <returns></returns>
        public static string _pureFldName(string fldSpec, DBMSTypes dbms)
        {
            // Reduces a field spec to the bare name a recordset knows. The alias after " as "
            // wins, then everything up to the first dot is dropped, then SqlHelper.RemoveBrackets
            // strips the engine's quoting. Examples: "ES_User.UserName" gives "UserName" and
            // "u.Name as Nm" gives "Nm". The " as " search is case-sensitive and needs a space on
            // each side, so " AS " is not taken as an alias.
            string s = fldSpec;
            int i = s.IndexOf(" as ");
            if (i >= 0)
            {
                s = s.Substring(i + 4);
            }
            // Only the first dot counts, so "a.b.c" becomes "b.c".
            i = s.IndexOf(".");
            if (i >= 0)
            {
                s = s.Substring(i + 1);
            }
            s = SqlHelper.RemoveBrackets(s, dbms);
            return s;

        }

        /// <summary>
        /// [FOR LOG REASON] Get formated string from the first record. With head flag
        /// </summary>
        /// <param name="rs"></param>
        /// <param name="fldNames">may be field index stored in string ("0,3,7")</param>
        /// <param name="spliter">A long string. If returned value is too long, the sql of log insertion will be error. So 200 is maximum.</param>
        /// <param name="withHead">Fld=Value</param>
        /// <returns>A long string.</returns>
        public static string RecAbstract(IESRecordset rs, string fldNames, DBMSTypes dbms, bool withHead = true, string splitChar = ",")
        {
            // Formats the current row for a log entry. Each comma-separated spec in fldNames is
            // reduced with _pureFldName to find its value, while the head, when withHead is set,
            // shows the spec as written. Example: "u.Name as Nm,Age" on a row holding Tom and 30
            // gives "u.Name as Nm=Tom,Age=30". splitChar only joins the output pairs; the input is
            // always split on commas. Errors return the exception message as the result, so
            // logging does not abort the caller.
            string s;
            try
            {
                if (string.IsNullOrEmpty(fldNames))
                {
                    return "";
                }
                s = "";
                string[] aflds = fldNames.Split(',');
                for (int i = 0; i < aflds.Length; i++)
                {
                    if (i > 0)
                    {
                        s = s + splitChar;
                    }
                    if (withHead)
                    {
                        s = s + aflds[i];
                        s = s + "=";
                    }
                    s = s + (rs.get_fields((_pureFldName(aflds[i], dbms)), "")).ToString();
                }
                return s;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }


        /// <summary>
        /// [FOR LOG REASON] If the fldNames(may contain 'as') are all in the rs
        /// </summary>
        /// <param name="rs"></param>
        /// <param name="FldNames"></param>
        /// <param name="dbms"></param>
        /// <returns></returns>
        public static bool _FldsInRs(IESRecordset rs, string FldNames, DBMSTypes dbms)
        {
            // True only when every comma-separated spec, reduced with _pureFldName, is found in
            // rs. An empty list counts as false, and the first missing field ends the check.
            if (string.IsNullOrEmpty(FldNames))
            {
                return false;
            }
            var flds = FldNames.Split(',');
            string f;
            bool b;
            foreach (var fld in flds)
            {
                f = _pureFldName(fld, dbms);
                b = rs.TryGetFieldIndex(f) >= 0;
                if (!b)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Get the field index related.
        /// </summary>
        /// <param name="rs"></param>
        /// <param name="flds"></param>
        public static void GetFldColIndexInRs(IESRecordset rs, Dictionary<string, BOFld> flds)
        {
            // Stores each field's column position in rs on the BOFld itself so later reads can go
            // by index. A field the recordset lacks gets the negative miss value of
            // TryGetFieldIndex, the same value _FldsInRs tests for.
            foreach (var fld in flds.Values)
            {
                fld.ColIndexInRs = rs.TryGetFieldIndex(fld.FldName);
            }
        }

        /// <summary>
        /// Log User action.
        /// </summary>
        /// <param name="funcName">min 30 chars</param>
        /// <param name="objRef">Can be empty</param>
        /// <param name="opDesc">more than 100 chars</param>
        public static void LogAction(ESLogItem logItem, IDBAccessor dba, CESTypeConnState conn)
        {
            // ESSystem has no ES_Log: its actions (on the global users …) go to its own log, ES_SysLog.
            if (dba.db.Equals(CESDefine.ESSystem, StringComparison.OrdinalIgnoreCase))
            {
                // Both repositories are used in the same order: Connect(conn), then
                // JoinTrans(dba), then Add. ESSysLogRepo.Add takes only the item, while
                // ESLogRepo.Add below is handed dba as well.
                ESSysLogRepo sysRepo = new ESSysLogRepo();
                sysRepo.Connect(conn);
                sysRepo.JoinTrans(dba);
                sysRepo.Add(logItem);
                return;
            }
            ESLogRepo repo = new ESLogRepo();
            repo.Connect(conn);
            repo.JoinTrans(dba);
            repo.Add(logItem, dba);
        }

        /// <summary>
        /// 系统日志
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="st"></param>
        public static void LogSysAction(IDBAccessor dba, CESTypeConnState st, string funcName, string opDesc)
        {
            // Writes to the system log unconditionally, tagging the entry with the ExcelClient
            // application number. The repository is connected to st and joined to dba before Add.
            ESSysLogRepo repo = new ESSysLogRepo();
            repo.Connect(st);
            repo.JoinTrans(dba);
            ESLogItem logItem = new ESLogItem(funcName, opDesc, CESEnum_AppNo.ExcelClient);
            repo.Add(logItem);
        }

        /// <summary>
        /// Log User action.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="st"></param>
        /// <param name="funcName">min 30 chars</param>
        /// <param name="opDesc">more than 100 chars</param>
        public static void LogAction(CESTypeConnState st, string funcName, string opDesc = "", string rtId = "", string rcId = "", string wiId = "", CESEnum_LogType logType = CESEnum_LogType.UserOperation)
        {
            // Opens its own accessor from st, writes the ES_Log row through the accessor overload
            // and commits, which suits callers without an open transaction. CreateDba returns null
            // for an unassigned state.
            IDBAccessor dba = CreateDba(st);
            LogAction(dba, st, funcName, opDesc, rtId, rcId, wiId, logType);
            dba.CommitTrans();
        }

        /// <summary>
        /// Log User action.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="st"></param>
        /// <param name="funcName">min 30 chars</param>
        /// <param name="objRef">Can be empty</param>
        /// <param name="opDesc">more than 100 chars</param>
        public static void LogAction(IDBAccessor dba, CESTypeConnState st, string funcName, string opDesc = "", string rtId = "", string rcId = "", string wiId = "", CESEnum_LogType logType = CESEnum_LogType.UserOperation)
        {
            // Inserts one ES_Log row from the session, user, agent and client fields of st. The id
            // comes from GetSysId_s with the log counter, so id reservation and insert both run
            // through dba. No commit is issued here; LogAction(st, …) commits afterwards. Any
            // error, a null opDesc included, is rethrown as a plain Exception carrying only the
            // message.
            try
            {
                // opDesc is cut to its first 2000 characters, so a 2500-character description is
                // stored as its first 2000.
                if (opDesc.Length > 2000)
                {
                    opDesc = opDesc.Substring(0, 2000);
                }
                string logId = GetSysId_s(dba, CESEnum_SysId.SysIdLogId, 1);
                // The 18 placeholders are bound by position, so the SetCol calls below must keep
                // the same order as the column list.
                string sql = @"insert into ES_Log(LogId,SesId,UserId,UserLogin,UserName,Computer,Ip,AgentId,AgentLogin,AgentName,AppNo,LoginType,LogType,FuncName,OpDesc,RtId,RcId,WiId) values (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)";
                var cols = new cESParams();
                SetCol(ref cols, "LogId", logId, ESDataTypes.esChar);
                SetCol(ref cols, "SesId", st.loginInfo.sesId, ESDataTypes.esChar);
                SetCol(ref cols, "UserId", st.loginInfo.userId, ESDataTypes.esInt);
                SetCol(ref cols, "UserLogin", st.loginInfo.userLogin, ESDataTypes.esChar);
                SetCol(ref cols, "UserName", st.loginInfo.userName, ESDataTypes.esChar);
                SetCol(ref cols, "Computer", st.clientInfo.computerName, ESDataTypes.esChar);
                SetCol(ref cols, "Ip", st.clientInfo.ip, ESDataTypes.esChar);
                SetCol(ref cols, "AgentId", st.loginInfo.agentId, ESDataTypes.esChar);
                SetCol(ref cols, "AgentLogin", st.loginInfo.agentLogin, ESDataTypes.esChar);
                SetCol(ref cols, "AgentName", st.loginInfo.agentName, ESDataTypes.esChar);
                SetCol(ref cols, "AppNo", st.loginInfo.appNo, ESDataTypes.esInt);
                SetCol(ref cols, "LoginType", (int)st.loginInfo.loginType, ESDataTypes.esInt);
                SetCol(ref cols, "LogType", (int)logType, ESDataTypes.esInt);
                SetCol(ref cols, "FuncName", funcName, ESDataTypes.esChar);
                SetCol(ref cols, "OpDesc", opDesc, ESDataTypes.esChar);
                SetCol(ref cols, "RtId", rtId, ESDataTypes.esChar);
                SetCol(ref cols, "RcId", rcId, ESDataTypes.esChar);
                SetCol(ref cols, "WiId", wiId, ESDataTypes.esChar);
                dba.ExecSql(ref sql, cols);
            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper.LogAction: " + ex.Message);
            }

        }

        // SetCol without a data type takes the type of the value.
        public static void SetCol(ref cESParams cols, string name, string v) { SetCol(ref cols, name, v, ESDataTypes.String); }
        /// <summary>
        /// Like its neighbours, forwards with a fixed ESDataTypes member picked by the value's CLR
        /// type, appending at the end of cols with no null flag, operator or plain-text option.
        /// </summary>
        public static void SetCol(ref cESParams cols, string name, int v) { SetCol(ref cols, name, v, ESDataTypes.Int); }
        public static void SetCol(ref cESParams cols, string name, double v) { SetCol(ref cols, name, v, ESDataTypes.Double); }
        public static void SetCol(ref cESParams cols, string name, DateTime v) { SetCol(ref cols, name, v, ESDataTypes.DateTime); }
        /// <summary>
        /// Set a column in a cESParams.
        /// </summary>
        /// <param name="cols"></param>
        /// <param name="name"></param>
        /// <param name="v"></param>
        /// <param name="dataType"></param>
        /// <param name="isNull">defautl false. </param>
        /// <param name="op">The operator between last col and this col.</param>
        /// <param name="plainText">user the value as plainText,[1/2/3/4]</param>
        /// <param name="idxBaseZero">if -1,then append to the last col,or replace the col at the index. </param>
        public static void SetCol(ref cESParams cols, string name, string v,
                ESDataTypes dataType, bool isNull = false, string op = null,
                bool plainText = false, int idxBaseZero = -1)
        {
            // Appends or replaces one parameter in cols, converting the string v to the requested
            // type. k is the slot: cols.count to append, or idxBaseZero to overwrite that slot.
            // isNull is checked first, then plainText, then the per-type conversion. Text that
            // fails Pubfunc.IsNumeric for an int or numeric column is passed as 0 with the fourth
            // argument true instead of false. An empty date becomes a database null.
            int k = idxBaseZero;
            if (k < 0)
            {
                k = cols.count;
            }
            if (isNull)
            {
                // A null of BLOB type is declared as char, so nulls are not sent as BLOB.
                if (dataType == ESDataTypes.esBLOB)
                {
                    dataType = ESDataTypes.esChar;
                }
                cols.SetNull(k, name, dataType);
                return;
            }

            if (plainText)
            {
                // plainText passes v's text with the third argument true and skips type
                // conversion. v must not be null here, because ToString is called on it.
                cols.SetText(k, name, v.ToString(), true, false, op);
                return;
            }
            switch (dataType)
            {
                case ESDataTypes.esChar:
                    if (v == null)
                    {
                        cols.SetText(k, name, "", false, false, op);
                        return;
                    }
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
                case ESDataTypes.esInt:
                    if (v == null || (v != null && !Pubfunc.IsNumeric(v.ToString())))
                    {
                        cols.SetInt(k, name, 0, true, op);
                        return;
                    }
                    cols.SetInt(k, name, Convert.ToInt32(v), false, op);
                    break;
                case ESDataTypes.esNumeric:
                    if (v == null || (v != null && !Pubfunc.IsNumeric(v.ToString())))
                    {
                        cols.SetDouble(k, name, 0, true, op);
                        return;
                    }
                    cols.SetDouble(k, name, Convert.ToDouble(v), false, op);
                    break;
                case ESDataTypes.esDateTime:
                    // Null or empty date text becomes a database null, text that Pubfunc.IsDate
                    // rejects throws, and a conversion error after a passing check falls back to
                    // null.
                    if (v == null || string.IsNullOrEmpty(v.ToString()))
                    {
                        cols.SetNull(k, name, dataType);
                        return;
                    }
                    if (!Pubfunc.IsDate(v.ToString()))
                    {
                        throw new Exception(string.Format("Invalid date format:{0}", v.ToString()));
                    }
                    try
                    {
                        cols.SetDate(k, name, Convert.ToDateTime(v), false, op);
                    }
                    catch
                    {
                        cols.SetNull(k, name, dataType);
                    }
                    break;
                default:
                    if (v == null)
                    {
                        cols.SetText(k, name, "", false, false, op);
                        return;
                    }
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
            }
        }
        /// <summary>
        /// Set a column in a cESParams.
        /// </summary>
        /// <param name="cols"></param>
        /// <param name="name"></param>
        /// <param name="v"></param>
        /// <param name="dataType"></param>
        /// <param name="isNull">defautl false. </param>
        /// <param name="op">The operator between last col and this col.</param>
        /// <param name="plainText">user the value as plainText,[1/2/3/4]</param>
        /// <param name="idxBaseZero">if -1,then append to the last col,or replace the col at the index. </param>
        public static void SetCol(ref cESParams cols, string name, int v,
                ESDataTypes dataType, bool isNull = false, string op = null,
                bool plainText = false, int idxBaseZero = -1)

        {
            // Same slot and flag rules as the string overload. An int goes straight to char, int
            // and numeric columns; for a date column its text must first pass Pubfunc.IsDate or
            // the call throws.
            int k = idxBaseZero;
            if (k < 0)
            {
                k = cols.count;
            }
            if (isNull)
            {
                if (dataType == ESDataTypes.esBLOB)
                {
                    dataType = ESDataTypes.esChar;
                }
                cols.SetNull(k, name, dataType);
                return;
            }

            if (plainText)
            {
                cols.SetText(k, name, v.ToString(), true, false, op);
                return;
            }
            switch (dataType)
            {
                case ESDataTypes.esChar:
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
                case ESDataTypes.esInt:
                    cols.SetInt(k, name, Convert.ToInt32(v), false, op);
                    break;
                case ESDataTypes.esNumeric:
                    cols.SetDouble(k, name, Convert.ToDouble(v), false, op);
                    break;
                case ESDataTypes.esDateTime:
                    if (string.IsNullOrEmpty(v.ToString()))
                    {
                        cols.SetNull(k, name, dataType);
                        return;
                    }
                    if (!Pubfunc.IsDate(v.ToString()))
                    {
                        throw new Exception(string.Format("Invalid date format:{0}", v.ToString()));
                    }
                    try
                    {
                        cols.SetDate(k, name, Convert.ToDateTime(v), false, op);
                    }
                    catch
                    {
                        cols.SetNull(k, name, dataType);
                    }
                    break;
                default:
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
            }
        }
        /// <summary>
        /// Set a column in a cESParams.
        /// </summary>
        /// <param name="cols"></param>
        /// <param name="name"></param>
        /// <param name="v"></param>
        /// <param name="dataType"></param>
        /// <param name="isNull">defautl false. </param>
        /// <param name="op">The operator between last col and this col.</param>
        /// <param name="plainText">user the value as plainText,[1/2/3/4]</param>
        /// <param name="idxBaseZero">if -1,then append to the last col,or replace the col at the index. </param>
        public static void SetCol(ref cESParams cols, string name, double v,
                ESDataTypes dataType, bool isNull = false, string op = null,
                bool plainText = false, int idxBaseZero = -1)
        {
            // Same rules for a double. For an int column, Convert.ToInt32 rounds to the nearest
            // integer with ties to even, so 2.5 gives 2 and 3.5 gives 4; a value outside the int
            // range throws OverflowException.
            int k = idxBaseZero;
            if (k < 0)
            {
                k = cols.count;
            }
            if (isNull)
            {
                if (dataType == ESDataTypes.esBLOB)
                {
                    dataType = ESDataTypes.esChar;
                }
                cols.SetNull(k, name, dataType);
                return;
            }

            if (plainText)
            {
                cols.SetText(k, name, v.ToString(), true, false, op);
                return;
            }
            switch (dataType)
            {
                case ESDataTypes.esChar:
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
                case ESDataTypes.esInt:
                    cols.SetInt(k, name, Convert.ToInt32(v), false, op);
                    break;
                case ESDataTypes.esNumeric:
                    cols.SetDouble(k, name, Convert.ToDouble(v), false, op);
                    break;
                case ESDataTypes.esDateTime:
                    if (string.IsNullOrEmpty(v.ToString()))
                    {
                        cols.SetNull(k, name, dataType);
                        return;
                    }
                    if (!Pubfunc.IsDate(v.ToString()))
                    {
                        throw new Exception(string.Format("Invalid date format:{0}", v.ToString()));
                    }
                    try
                    {
                        cols.SetDate(k, name, Convert.ToDateTime(v), false, op);
                    }
                    catch
                    {
                        cols.SetNull(k, name, dataType);
                    }
                    break;
                default:
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
            }
        }
        /// <summary>
        /// Set a column in a cESParams.
        /// </summary>
        /// <param name="cols"></param>
        /// <param name="name"></param>
        /// <param name="v"></param>
        /// <param name="dataType"></param>
        /// <param name="isNull">defautl false. </param>
        /// <param name="op">The operator between last col and this col.</param>
        /// <param name="plainText">user the value as plainText,[1/2/3/4]</param>
        /// <param name="idxBaseZero">if -1,then append to the last col,or replace the col at the index. </param>
        public static void SetCol(ref cESParams cols, string name, DateTime v,
                ESDataTypes dataType, bool isNull = false, string op = null,
                bool plainText = false, int idxBaseZero = -1)
        {
            int k = idxBaseZero;
            if (k < 0)
            {
                k = cols.count;
            }
            if (isNull)
            {
                if (dataType == ESDataTypes.esBLOB)
                {
                    dataType = ESDataTypes.esChar;
                }
                cols.SetNull(k, name, dataType);
                return;
            }

            if (plainText)
            {
                cols.SetText(k, name, v.ToString(), true, false, op);
                return;
            }
            switch (dataType)
            {
                case ESDataTypes.esChar:
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
                case ESDataTypes.esInt:
                    cols.SetInt(k, name, Convert.ToInt32(v), false, op);
                    break;
                case ESDataTypes.esNumeric:
                    cols.SetDouble(k, name, Convert.ToDouble(v), false, op);
                    break;
                case ESDataTypes.esDateTime:
                    if (string.IsNullOrEmpty(v.ToString()))
                    {
                        cols.SetNull(k, name, dataType);
                        return;
                    }
                    if (!Pubfunc.IsDate(v.ToString()))
                    {
                        throw new Exception(string.Format("Invalid date format:{0}", v.ToString()));
                    }
                    try
                    {
                        cols.SetDate(k, name, Convert.ToDateTime(v), false, op);
                    }
                    catch
                    {
                        cols.SetNull(k, name, dataType);
                    }
                    break;
                default:
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
            }
        }
        /// <summary>
        /// Set a column's value as null in cESParams.
        /// </summary>
        /// <param name="cols"></param>
        /// <param name="name"></param>
        /// <param name="dataType"></param>
        /// <param name="idxBaseZero">如果为-1，就表示使用最后一行数据追加</param>
        public static void SetColNull(cESParams cols, string name,
                                            ESDataTypes dataType, int idxBaseZero = -1)
        {
            // Adds a typed null at the end of cols or at idxBaseZero, with BLOB declared as char
            // as in SetCol.
            int k = idxBaseZero;
            if (k < 0)
            {
                k = cols.count;
            }
            if (dataType == ESDataTypes.esBLOB)
            {
                dataType = ESDataTypes.esChar;
            }
            cols.SetNull(k, name, dataType);
        }

        /// <summary>
        /// Set a column in a cESParams.
        /// </summary>
        /// <param name="cols"></param>
        /// <param name="name"></param>
        /// <param name="v"></param>
        /// <param name="dataType"></param>
        /// <param name="isNull">defautl false. </param>
        /// <param name="op">The operator between last col and this col.</param>
        /// <param name="plainText">user the value as plainText,[1/2/3/4]</param>
        /// <param name="idxBaseZero">if -1,then append to the last col,or replace the col at the index. </param>
        public static void SetColObject(ref cESParams cols, string name, object v, ESDataTypes dataType,
        bool isNull = false, string op = null,
        bool plainText = false, int idxBaseZero = -1)
        {
            // Object version of SetCol for values of unknown CLR type. For int and numeric
            // columns, only strings are checked with Pubfunc.IsNumeric. Any other object, such as
            // a decimal or a boxed long, goes straight to Convert, which rounds 2.5m to 2 and
            // throws for a type with no conversion. For date columns, a VisualBasic
            // VariantType.Empty value means null, and other values must pass Pubfunc.IsDate.
            int k = idxBaseZero;
            if (k < 0)
            {
                k = cols.count;
            }
            if (isNull)
            {
                if (dataType == ESDataTypes.esBLOB)
                {
                    dataType = ESDataTypes.esChar;
                }
                cols.SetNull(k, name, dataType);
                return;
            }

            if (plainText)
            {
                cols.SetText(k, name, v.ToString(), true, false, op);
                return;
            }
            switch (dataType)
            {
                case ESDataTypes.esChar:
                    if (v == null)
                    {
                        cols.SetText(k, name, "", false, false, op);
                        return;
                    }
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
                case ESDataTypes.esInt:
                    if (v == null || (v != null && v is string && !Pubfunc.IsNumeric(v.ToString())))
                    {
                        cols.SetInt(k, name, 0, true, op);
                        return;
                    }
                    cols.SetInt(k, name, Convert.ToInt32(v), false, op);
                    break;
                case ESDataTypes.esNumeric:
                    if (v == null || (v != null && v is string && !Pubfunc.IsNumeric(v.ToString())))
                    {
                        cols.SetDouble(k, name, 0, true, op);
                        return;
                    }
                    cols.SetDouble(k, name, Convert.ToDouble(v), false, op);
                    break;
                case ESDataTypes.esDateTime:
                    if (v == null || string.IsNullOrEmpty(v.ToString()))
                    {
                        cols.SetNull(k, name, dataType);
                        return;
                    }
                    // The runtime type is compared by full name before the cast, so the unboxing
                    // cast to VariantType runs only on a boxed VariantType and cannot fail.
                    if (v.GetType().FullName == "Microsoft.VisualBasic.VariantType")
                    {
                        if ((Microsoft.VisualBasic.VariantType)v == Microsoft.VisualBasic.VariantType.Empty)
                        {
                            cols.SetNull(k, name, dataType);
                            return;
                        }
                    }
                    else
                    {
                        if (!Pubfunc.IsDate(v.ToString()))
                        {
                            throw new Exception(string.Format("Invalid date format:{0}", v.ToString()));
                        }
                        try
                        {
                            cols.SetDate(k, name, Convert.ToDateTime(v), false, op);
                        }
                        catch
                        {
                            cols.SetNull(k, name, dataType);
                        }
                    }                   
                    break;
                default:
                    if (v == null)
                    {
                        cols.SetText(k, name, "", false, false, op);
                        return;
                    }
                    cols.SetText(k, name, v.ToString(), false, false, op);
                    break;
            }
        }

        /// <summary>
        /// 根据数量级返回int，numeric，nvarchar，datetime等
        /// 如果dec不传递，就返回int或nvarchar
        /// </summary>
        /// <param name="baseType"></param>
        /// <param name="l"></param>
        /// <param name="dec"></param>
        /// <param name="dbms"></param>
        /// <returns></returns>
        public static string TypeSpec(CESEnum_BaseType baseType, int l = 0, int dec = 0, DBMSTypes dbms = DBMSTypes.dtmsMSSql)
        {
            // Maps a base type, length and scale to a column type name. Every engine goes through
            // the default branch, so the SQL Server spelling is returned; within it, only the
            // ntext case looks at dbms.
            string s = "";
            switch (dbms)
            {
                default:
                    s = _typeSpecOfMSSql(baseType, l, dec, dbms);
                    break;
            }
            return s;
        }

        /// <summary>
        /// Chooses the SQL Server type name. For numbers without scale, up to 10 digits (or no
        /// length) gives int and 11 to 19 digits gives bigint; any scale, or more than 19 digits,
        /// gives decimal. So (12,0) is bigint, (18,2) is decimal(18,2) and (25,0) is decimal(25,0).
        /// Strings give nvarchar(len), or plain nvarchar when len is 0. Picture and link columns
        /// give nvarchar(len) even for 0, and an unlisted base type gives "".
        /// </summary>
        private static string _typeSpecOfMSSql(CESEnum_BaseType baseType, int len = 0, int dec = 0, CLDBCommon.DBMSTypes dbms = DBMSTypes.dtmsMSSql)
        {
            string s = "";
            switch (baseType)
            {
                case CESEnum_BaseType.esBaseTypeNum:
                    if (len == 0 && dec == 0)
                    {
                        s = "int";
                    }
                    else if (len <= 10 && dec == 0)
                    {
                        s = "int";
                    }
                    else if (len <= 19 && dec == 0)
                    {
                        s = "bigint";
                    }
                    else
                    {
                        s = string.Format("decimal({0},{1})", len, dec);
                    }
                    break;
                case CESEnum_BaseType.esBaseTypeString:
                    s = "nvarchar";
                    if (len > 0)
                    {
                        s = s + "(" + len.ToString() + ")";
                    }
                    break;
                case CESEnum_BaseType.esBaseTypeDate:
                    s = "datetime";
                    break;
                case CESEnum_BaseType.esBaseTypePic:
                case CESEnum_BaseType.esBaseTypeLink:
                    s = "nvarchar(" + len + ")";
                    break;
                case CESEnum_BaseType.esBaseTypeNText:
                    if (dbms != DBMSTypes.dtmsMSSql)
                    {
                        s = "text";
                    }
                    else
                    {
                        s = "ntext";
                    }
                    break;
            }
            return s;
        }
        /// <summary>
        /// Check if the table exists.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        public static bool TableExists(IDBAccessor dba, string tableName)
        {
            // Looks the table up in the catalog of the current schema: sysobjects type U on SQL
            // Server, the user-table subtype in the current schema on DM, and
            // information_schema.TABLES on KingBase, openGauss and PostgreSQL. The name is
            // lower-cased before binding because the pg-style catalogs store unquoted names in
            // lower case. Errors are rethrown with a method prefix, and rs is disposed on every
            // path.
            bool flag = false;
            IESRecordset rs = null;
            try
            {
                string sql = "select * from sysobjects where name=? and xType='U'";
                if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "select * from sysobjects where name=? and subtype$ = 'UTAB' and SCHID=CURRENT_SCHID";
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                         || DBMSTypes.dtmsOpenGauss == dba.DBMSType || DBMSTypes.PostgreSQL == dba.DBMSType)
                {
                    sql = "SELECT * FROM information_schema.TABLES WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
                }
                var v = new cESParams();
                SetCol(ref v, "name", tableName.ToLower(), ESDataTypes.esChar);
                rs = dba.ExecQuery(sql, v);
                flag = rs.rowCount > 0;
                return flag;
            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper.TableExists: " + ex.Message);
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        /// <summary>
        /// Check if the table exists.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="ViewName"></param>
        public static bool ViewExists(IDBAccessor dba, string ViewName)
        {
            // Same lookup for views: type V on SQL Server and subtype VIEW on DM. On KingBase and
            // openGauss, information_schema.TABLES lists views as well, so the table query is
            // reused. The lower-cased name is bound and rs is disposed in finally.
            bool flag = false;
            IESRecordset rs = null;
            try
            {
                string sql = "select * from sysobjects where name=? and xType='V'";
                if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "select * from sysobjects where name=? and subtype$ = 'VIEW' and SCHID=CURRENT_SCHID";
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                        || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "SELECT * FROM information_schema.TABLES WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
                }
                var v = new cESParams();
                SetCol(ref v, "name", ViewName.ToLower(), ESDataTypes.esChar);
                rs = dba.ExecQuery(sql, v);
                flag = rs.rowCount > 0;
                return flag;
            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper.TableExists: " + ex.Message);
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        /// <summary>
        /// Add a field to the table.
        /// 时间间隔很短的情况下会产生死锁
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        /// <param name="fldName"></param>
        /// <param name="fldType"></param>
        public static void AddFld(IDBAccessor dba, string tableName, string fldName, string fldType)
        {
            // Adds a column only when the table exists, with the existence check done in the same
            // statement on the server. SQL Server uses an if exists guard. DM, KingBase and
            // openGauss use an anonymous block that counts catalog rows and then alters. Table,
            // column and type go into the statement text, while the lower-cased table name is
            // bound for the check. Other engines throw, and every error is rethrown with a method
            // prefix.
            try
            {
                string sql = "";
                cESParams param;
                if (dba.DBMSType == DBMSTypes.dtmsMSSql)
                {
                    sql = "if exists(select * from sysobjects where name=? and xType='U') ";
                    sql = sql + " alter table [" + tableName + "]";
                    sql = sql + " add [" + fldName + "] " + fldType;
                }
                else if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "declare";
                    sql += " cnt int;";
                    sql += "begin";
                    sql += " select count(*) into cnt from sysobjects where name=? and subtype$ = 'UTAB' and SCHID=CURRENT_SCHID;";
                    sql += " if cnt > 0 then";
                    sql += "  execute immediate 'alter table {0} add {1} {2}';";
                    sql += "end if;";
                    sql += "end;";
                    // DM and KingBase run the alter through execute immediate inside the block;
                    // names are quoted for the engine by SqlHelper.AddSquareBrackets.
                    sql = string.Format(sql, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), SqlHelper.AddSquareBrackets(fldName, dba.DBMSType), fldType);
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase) //人大金仓
                {
                    sql = "declare";
                    sql += " cnt int;";
                    sql += "begin";
                    sql += " select count(*) into cnt from information_schema.TABLES where table_schema=CURRENT_SCHEMA AND table_name=?;";
                    sql += " if cnt > 0 then";
                    sql += "  execute immediate 'alter table {0} add {1} {2}';";
                    sql += "end if;";
                    sql += "end;";
                    sql = string.Format(sql, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), SqlHelper.AddSquareBrackets(fldName, dba.DBMSType), fldType);
                }
                else if (DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "declare";
                    sql += " cnt int;";
                    sql += "begin";
                    sql += " select count(*) into cnt from information_schema.TABLES where table_schema=CURRENT_SCHEMA AND table_name=?;";
                    sql += " if cnt > 0 then";
                    sql += "  alter table {0} add {1} {2} {3};";
                    sql += "end if;";
                    sql += "end;";
                    sql = string.Format(sql, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), SqlHelper.AddSquareBrackets(fldName, dba.DBMSType), fldType,
                        SqlHelper.OpenGaussCollate(fldType));
                }
                else
                {
                    throw new Exception("AddFld Not Supported");
                }

                // One parameter serves all four forms, filling the '?' of each existence check.
                param = new cESParams();
                param.SetText(0, "name", tableName.ToLower());
                dba.ExecSql(ref sql, param);
            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper.AddFld: " + ex.Message);
            }
        }
        /// <summary>
        /// Modify type.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        /// <param name="oldName">不需要处理[ ]</param>
        /// <param name="newName">不需要处理[ ]</param>
        /// <param name="newType"></param>
        /// <param name="notNull">是否非空，默认为否</param>
        public static void ModifyFldType(IDBAccessor dba, string tableName,
                string oldName, string newName, string newType, bool notNull = false)
        {
            // Changes a column's type and nullability and then, when newName differs, renames it;
            // nothing happens if TableExists finds no table. SQL Server uses alter column with
            // [not] null and DM uses MODIFY. openGauss runs MODIFY and then set or drop not null
            // in one block. KingBase changes the type twice, first to nvarchar and then to
            // newType, in one block. PostgreSQL changes type and nullability in one statement with
            // a USING cast.
            try
            {
                if (!TableExists(dba, tableName))
                {
                    return;
                }
                cESParams param = new cESParams();
                string sql = "";
                if (dba.DBMSType == DBMSTypes.dtmsMSSql)
                {
                    sql = "alter table [{0}] alter column [{1}] {2} {3} null";
                    // With notNull false the slot is empty, giving for example "... int  null", so
                    // the column becomes nullable rather than keeping its old setting.
                    sql = string.Format(sql, tableName, oldName, newType, notNull ? "not" : "");
                }
                else if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "alter table \"{0}\" MODIFY \"{1}\" {2} {3} null";
                    sql = string.Format(sql, tableName, oldName, newType, notNull ? "not" : "");
                }
                else if (DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "begin ";
                    sql += "alter table \"{0}\" MODIFY \"{1}\" {2};";
                    sql += "alter table \"{0}\" alter column \"{1}\" {3} not null;";
                    sql += "end;";
                    sql = string.Format(sql, tableName, oldName, newType, notNull ? "set" : "drop");
                }
                else if (DBMSTypes.dtmsKingBase == dba.DBMSType)
                {
                    sql = "begin ";
                    sql += "alter table \"{0}\" alter column \"{1}\" TYPE {2};";
                    sql += "alter table \"{0}\" alter column \"{1}\" TYPE {3};";
                    sql += "alter table \"{0}\" alter column \"{1}\" {4} not null;";
                    sql += "end;";
                    sql = string.Format(sql, tableName, oldName, "nvarchar", newType, notNull ? "set" : "drop");
                }
                else if (DBMSTypes.PostgreSQL == dba.DBMSType)
                {
                    sql = "alter table \"{0}\" alter column \"{1}\" TYPE {2} USING \"{1}\"::{2}, alter column \"{1}\" {3} not null";
                    // USING "col"::type lets PostgreSQL convert existing values that have no
                    // implicit cast to the new type, such as text to int.
                    sql = string.Format(sql, EscapeQuotedIdent(tableName), EscapeQuotedIdent(oldName), newType, notNull ? "set" : "drop");
                }
                else
                {
                    throw new Exception("ModifyFldType Not Supported");
                }
                dba.ExecSql(ref sql, param);

                // The rename runs as a second statement after the type change, which is why the
                // type statements above still use oldName.
                if (newName != oldName)
                {
                    if (dba.DBMSType == DBMSTypes.dtmsMSSql)
                    {
                        sql = "exec sp_rename ?,?";
                        // sp_rename takes "table.column" as the object name, for example
                        // "T1.OldName", and the bare new name.
                        param.SetText(0, "objname", tableName + "." + oldName);
                        param.SetText(1, "newname", newName);
                    }
                    else if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                    {
                        // On DM and the pg-style engines, names sit in double quotes, with
                        // embedded quotes doubled by EscapeQuotedIdent.
                        sql = string.Format("alter table \"{0}\" alter column \"{1}\" RENAME TO \"{2}\"", EscapeQuotedIdent(tableName), EscapeQuotedIdent(oldName), EscapeQuotedIdent(newName));
                    }
                    else if (DBMSTypes.dtmsOpenGauss == dba.DBMSType
                        || DBMSTypes.dtmsKingBase == dba.DBMSType || DBMSTypes.PostgreSQL == dba.DBMSType)
                    {
                        sql = string.Format("alter table \"{0}\" RENAME COLUMN \"{1}\" TO \"{2}\"", EscapeQuotedIdent(tableName), EscapeQuotedIdent(oldName), EscapeQuotedIdent(newName));
                    }
                    else
                    {
                        throw new Exception("ModifyFldType Not Supported");
                    }

                    dba.ExecSql(ref sql, param);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper.ModifyFldType: " + ex.Message);
            }
        }
        /// <summary>
        /// Modify fld name.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        /// <param name="oldName">不需要处理[ ]</param>
        /// <param name="newName">不需要处理[ ]</param>
        public static void ModifyFldName(IDBAccessor dba, string tableName, string oldName, string newName)
        {
            // Renames a column when the table exists and the names differ. DM and the pg-style
            // engines rename with quoted identifiers in the statement text. Every other engine,
            // SQL Server included, uses sp_rename with "table.column" and the new name bound as
            // parameters. Errors are rethrown with a method prefix.
            try
            {
                if (!TableExists(dba, tableName))
                {
                    return;
                }
                cESParams param = new cESParams();
                if (newName != oldName)
                {
                    string sql;
                    if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                    {
                        sql = string.Format("alter table \"{0}\" alter column \"{1}\" RENAME TO \"{2}\"", EscapeQuotedIdent(tableName), EscapeQuotedIdent(oldName), EscapeQuotedIdent(newName));
                    }
                    else if (DBMSTypes.dtmsOpenGauss == dba.DBMSType
                        || DBMSTypes.dtmsKingBase == dba.DBMSType || DBMSTypes.PostgreSQL == dba.DBMSType)
                    {
                        sql = string.Format("alter table \"{0}\" RENAME COLUMN \"{1}\" TO \"{2}\"", EscapeQuotedIdent(tableName), EscapeQuotedIdent(oldName), EscapeQuotedIdent(newName));
                    }
                    else
                    {
                        sql = "exec sp_rename ?,?";
                        param.SetText(0, "objname", tableName + "." + oldName);
                        param.SetText(1, "newname", newName);
                    }
                    dba.ExecSql(ref sql, param);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper.ModifyFldName: " + ex.Message);
            }
        }
        /// <summary>
        /// Create a primary key for the table.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        /// <param name="idxName">不需要处理[ ]</param>
        /// <param name="idxFlds">不需要处理[ ]</param>
        public static void CreatePk(IDBAccessor dba, string tableName, string idxName, string idxFlds)
        {
            // Replaces the table's primary key with one named idxName over idxFlds. The current
            // key is read with _GetPkName; if its field list equals idxFlds as a string, nothing
            // changes. Otherwise the old constraint is dropped before the new one is added, since
            // a table holds at most one primary key. The comparison is exact text, so "a,b" and
            // "a, b" count as different.
            try
            {
                //先删除原来主键
                string pkName = "";
                string pkFlds = "";
                _GetPkName(dba, tableName, ref pkName, ref pkFlds);
                string sql = "";
                cESParams cols = new cESParams();
                if (!string.IsNullOrEmpty(pkName))
                {
                    if (pkFlds == idxFlds)
                    {
                        return;
                    }
                    if (dba.DBMSType != DBMSTypes.dtmsMSSql)
                    {
                        sql = "ALTER TABLE " + SqlHelper.AddSquareBrackets(tableName, dba.DBMSType) + " DROP CONSTRAINT " + pkName;
                    }
                    else
                    {
                        sql = "if exists(select * from sysobjects where xType='PK' and name=N'" + pkName + "') ";
                        sql = sql + " alter table [" + tableName + "] drop constraint [" + pkName + "]";
                    }
                    dba.ExecSql(ref sql, cols);
                }
                // Each name in the comma list is quoted for the current engine by
                // SqlHelper.AddSquareBrackets before it goes into the statement.
                idxFlds = SqlHelper.AddSquareBrackets(idxFlds, ',', dba.DBMSType);
                if (dba.DBMSType != DBMSTypes.dtmsMSSql)
                {
                    sql = "ALTER TABLE " + SqlHelper.AddSquareBrackets(tableName, dba.DBMSType) + " ADD CONSTRAINT " + idxName + " PRIMARY KEY(" + idxFlds + ") ";
                }
                else
                {
                    sql = "alter table [" + tableName + "]";
                    sql = sql + " add constraint [" + idxName + "] primary key (" + idxFlds + ")";
                }
                dba.ExecSql(ref sql, cols);
            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper.CreatePk: " + ex.Message);
            }
        }
        /// <summary>
        /// Check if the index was existed in a table.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        /// <param name="idxName"></param>
        public static bool CheckIndexExists(IDBAccessor dba, string tableName, string idxName)
        {
            // Looks for an index by table and index name: sysindexes on SQL Server, user_indexes
            // of the current schema on DM, and pg_indexes on KingBase, openGauss and PostgreSQL.
            // On the last three, both names are lower-cased to match the catalog. Other engines
            // throw. The recordset is disposed in finally, and exceptions pass through unwrapped.
            IESRecordset rs = null;
            try
            {
                string sql = "";
                bool isPg = false;
                if (dba.DBMSType == DBMSTypes.dtmsMSSql)
                {
                    sql = "select * from sysindexes where id=object_id(?) and name=?";
                }
                else if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "select * from user_indexes,sysobjects where sysobjects.TYPE$='SCH' and sysobjects.ID = CURRENT_SCHID and sysobjects.name = user_indexes.TABLE_OWNER and user_indexes.table_name=? and index_name=?";
                }
                else if (DBMSTypes.dtmsOpenGauss == dba.DBMSType
                           || DBMSTypes.dtmsKingBase == dba.DBMSType || DBMSTypes.PostgreSQL == dba.DBMSType)
                {
                    sql = "SELECT * from pg_indexes WHERE tablename=? AND indexname=?";
                    isPg = true;
                }
                else
                {
                    throw new Exception("CheckIndexExists Not Supported");
                }

                cESParams cols = new cESParams();
                cols.SetText(0, "tableName", isPg ? tableName.ToLower() : tableName);
                cols.SetText(1, "idxName", isPg ? idxName.ToLower() : idxName);
                rs = dba.ExecQuery(sql, cols);
                bool flag = rs.rowCount > 0;
                return flag;
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        /// <summary>
        /// Create a index for the table.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        /// <param name="idxName">不需要处理[ ]</param>
        /// <param name="idxFlds">不需要处理[ ]，可处理多值 例如 a ASC,b DESC</param>
        /// <param name="isUnique">默认false</param>
        /// <param name="clustered">默认false</param>
        /// <param name="overwrite">默认false</param>
        public static void CreateIndex(IDBAccessor dba, string tableName, string idxName,
                                                 string idxFlds, bool isUnique = false, bool clustered = false, bool overwrite = false)
        {
            // Creates an index unless one of that name exists; with overwrite, the old one is
            // first dropped through DropIndex as an index. Brackets are removed from tableName so
            // the check and the statement use the bare name. SQL Server guards the create with a
            // table-exists test, places it on the PRIMARY filegroup, and honours isUnique and
            // clustered. Other engines get a plain create with quoted names, where clustered has
            // no effect. idxFlds is used as written, so "a ASC,b DESC" is allowed.
            tableName = SqlHelper.RemoveBrackets(tableName, dba.DBMSType);
            if (CheckIndexExists(dba, tableName, idxName))
            {
                if (overwrite)
                {
                    DropIndex(dba, tableName, idxName, true);
                }
                else
                {
                    return;
                }
            }
            string sql = "";
            var cols = new cESParams();
            if (dba.DBMSType == DBMSTypes.dtmsMSSql)
            {
                sql = string.Format("if exists(select * from sysobjects where name=? and xtype='U') create {0} {1} INDEX [{2}] ON [{3}] ({4}) on [PRIMARY]",
                         isUnique ? "UNIQUE" : "", clustered ? "CLUSTERED" : "NONCLUSTERED", idxName, tableName, idxFlds);
                cols.SetText(0, "name", tableName);
            }
            else if (dba.DBMSType != DBMSTypes.dtmsMSSql)
            {
                sql = string.Format("create {0} INDEX {1} ON {2} ({3})",
                         isUnique ? "UNIQUE" : "", SqlHelper.AddSquareBrackets(idxName, dba.DBMSType), SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), idxFlds);
            }
            else
            {
                throw new Exception("CreateIndex Not Supported");
            }
            dba.ExecSql(ref sql, cols);
        }
        /// <summary>
        /// Create a index for the table.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        /// <param name="idxName"></param>
        /// <param name="isIndex">true: index,false: constraint</param>
        public static void DropIndex(IDBAccessor dba, string tableName, string idxName, bool isIndex=false)
        {
            // Drops an index (isIndex true) or a constraint (false) of that name, and does nothing
            // when CheckIndexExists finds none. SQL Server's drop index needs the table as
            // [table].[index]; other engines drop by index name alone with IF EXISTS. Failures
            // become an ESProgException with code proDropIdxErr, carrying the table name and the
            // message.
            try
            {
                if (!CheckIndexExists(dba, tableName, idxName))
                {
                    return;
                }
                string sql = "";
                if (isIndex)
                {
                    if (dba.DBMSType == DBMSTypes.dtmsMSSql)
                    {
                        sql = string.Format("drop index [{0}].[{1}]", tableName, idxName);
                    }
                    else if (dba.DBMSType != DBMSTypes.dtmsMSSql)
                    {
                        sql = string.Format("drop index IF EXISTS {0}", SqlHelper.AddSquareBrackets(idxName, dba.DBMSType));
                    }
                    else
                    {
                        throw new Exception("DropIndex Not Supported");
                    }
                }
                else
                {                    
                    sql = string.Format("alter table {0} drop constraint {1}", SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), SqlHelper.AddSquareBrackets(idxName, dba.DBMSType));
                }
                var cols = new cESParams();
                dba.ExecSql(ref sql, cols);                
            }
            catch (Exception ex)
            {
                throw new ESProgException((int)Proper.proDropIdxErr, new string[2] { tableName, ex.Message });
            }
        }
        /// <summary>
        /// Drop primary key.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        public static void DropPk(IDBAccessor dba, string tableName)
        {
            // Drops the primary key that _GetPkName finds, by its name; a table without one is
            // left alone. On SQL Server the drop sits behind an if exists test on sysobjects type
            // PK. Errors are rethrown with a method prefix.
            try
            {
                string pkName = "";
                string pkFlds = "";
                _GetPkName(dba, tableName, ref pkName, ref pkFlds);
                string sql = "";
                cESParams cols = new cESParams();
                if (!string.IsNullOrEmpty(pkName))
                {
                    if (dba.DBMSType != DBMSTypes.dtmsMSSql)
                    {
                        sql = "ALTER TABLE " + SqlHelper.AddSquareBrackets(tableName, dba.DBMSType) + " DROP CONSTRAINT " + pkName;
                    }
                    else
                    {
                        sql = "if exists(select * from sysobjects where xType='PK' and name=N'" + pkName + "') ";
                        sql = sql + " alter table [" + tableName + "] drop constraint [" + pkName + "]";
                    }
                    dba.ExecSql(ref sql, cols);
                }

            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper.DropPk: " + ex.Message);
            }
        }
        /// <summary>
        /// Reads the primary key's name and its comma field list into the ref arguments. SQL Server
        /// uses sp_helpindex, which lists every index, so the first row whose description contains
        /// "primary key" is taken. DM, KingBase and openGauss use queries that return only
        /// primary-key constraints, with columns joined by listagg in key order. Without a key,
        /// both ref values keep what the caller passed in.
        /// </summary>
        private static void _GetPkName(IDBAccessor dba, string tableName, ref string pkName, ref string pkFlds)
        {
            IESRecordset rs = null;
            try
            {
                string sql = "sp_helpindex ?";
                string tableParam = tableName;
                if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "select cols.constraint_name as index_name,listagg(column_name,',') within group(order by position) as index_keys,'' as index_description";
                    sql += " from user_cons_columns cols join user_constraints cons on cols.constraint_name = cons.constraint_name";
                    sql += " where cons.constraint_type = 'P' and cols.owner = (select name from sysobjects where id=CURRENT_SCHID and type$='SCH')";
                    sql += " and cols.table_name=?";
                    sql += " group by cols.constraint_name";
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                         || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "SELECT";
                    sql += " tc.constraint_name AS index_name,listagg(kcu.column_name,',') within group(order by ordinal_position) AS index_keys,'' as index_description";
                    sql += " FROM information_schema.table_constraints AS tc JOIN information_schema.key_column_usage AS kcu";
                    sql += " ON tc.constraint_name = kcu.constraint_name AND tc.constraint_schema = kcu.constraint_schema";
                    sql += " WHERE tc.constraint_type='PRIMARY KEY' AND tc.table_name=?";
                    sql += " group by tc.constraint_name";
                    tableParam = tableName.ToLower();
                }
                var cols = new cESParams();
                cols.SetText(0, "tableName", tableParam);
                rs = dba.ExecQuery(sql, cols);
                string s = "";
                while (rs.eof == false)
                {
                    s = rs.get_fieldsText("index_description");
                    // Outside SQL Server the query sets index_description to an empty string, so
                    // the engine test alone accepts the first row.
                    if (s.IndexOf("primary key") >= 0 || dba.DBMSType != DBMSTypes.dtmsMSSql)
                    {
                        pkName = rs.get_fieldsText("index_name");
                        pkFlds = rs.get_fieldsText("index_keys");
                        break;
                    }
                    rs.MoveNext();
                }
                rs.Close();
            }
            catch (Exception ex)
            {
                throw new Exception("Error in DBHelper._GetPkName: " + ex.Message);
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        /// <summary>
        /// Drop the flds in a table.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tableName"></param>
        /// <param name="fldNames"></param>
        internal static void DropFlds(IDBAccessor dba, string tableName, string fldNames)
        {
            // Drops a comma-separated list of columns. Outside SQL Server the table must exist:
            // one alter statement per column, each ending in ';', is appended to sql with quoted
            // names and run in one ExecSql call. On SQL Server a single drop column with the list
            // as written runs behind an if exists guard, with the table name bound.
            string sql = "";
            var cols = new cESParams();
            if (dba.DBMSType != DBMSTypes.dtmsMSSql)
            {
                if (!TableExists(dba, tableName))
                {
                    return;
                }
                var s = "alter table {0} drop column {1};";
                var aflds = fldNames.Split(',');
                for (int i = 0; i < aflds.Length; i++)
                {
                    Pubfunc.f_appItemToList(string.Format(s, SqlHelper.AddSquareBrackets(tableName, dba.DBMSType), SqlHelper.AddSquareBrackets(aflds[i], dba.DBMSType)), ref sql, "", false);
                }
            }
            else
            {
                sql = "if exists(select * from sysobjects";
                sql = sql + " where name=? and xtype='U')";
                sql = sql + " alter table [" + tableName + "] drop column " + fldNames;
                cols.SetText(0, "tableName", tableName);
            }
            dba.ExecSql(ref sql, cols);
        }
        // 判断是否是客户端的数据库
        public static bool IsESdb(IDBAccessor dba, string db)
        {
            // True when db holds an ES_HomeInfo table. On KingBase and openGauss the schema name
            // is lower-cased before binding and the table is sought as es_homeinfo, matching how
            // those catalogs store unquoted names; on DM the schema name keeps its case.
            bool v = false;
            // SQL Server checks db..sysobjects directly. DM and the pg-style engines bind db as the
            // schema name.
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
            // using disposes the recordset once its row count has been read.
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
        public static bool ExistsNullDB(IDBAccessor dba, string db)
        {
            // Counts user tables in db: sysobjects type U on SQL Server, pg_tables rows for the
            // lower-cased schema on KingBase and openGauss, and dba_tables rows for the owner on
            // DM. Zero means empty. An unsupported engine throws inside the try.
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
                    // Any error, or a null result, counts as "not empty".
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
        /// Check if the table exists.
        /// </summary>
        /// <param name="tabName"></param>
        public static bool CheckTableExists(IDBAccessor dba, string tableName)
        {
            // Same catalog lookup as TableExists, but errors pass through unwrapped; DropTable and
            // RenameTable rely on this one. The lower-cased name is bound in every branch.
            IESRecordset rs = null;
            try
            {
                string sql = "";
                sql = "select * from sysobjects where name=? and xtype='U'";
                if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "select * from sysobjects where name=? and subtype$ = 'UTAB' and SCHID=CURRENT_SCHID";
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                         || DBMSTypes.dtmsOpenGauss == dba.DBMSType || DBMSTypes.PostgreSQL == dba.DBMSType)
                {
                    sql = "SELECT * FROM information_schema.TABLES WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
                }
                var coln = new cESParams();
                coln.SetText(0, "tableName", tableName.ToLower());
                rs = dba.ExecQuery(sql, coln);
                bool flag = rs.rowCount > 0;
                return flag;
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        /// <summary>
        /// Check if the fld exists.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="tabName"></param>
        /// <param name="fldName"></param>
        public static bool CheckFldExists(CESTypeConnState st, string tableName, string fldName)
        {
            // Checks a column on the engine given by st.dbmsType, opening its own accessor with
            // CreateDba(st). Both names are lower-cased and bound column first, table second,
            // matching the order of the '?' marks in every branch. On SQL Server the table goes
            // through object_id and syscolumns.
            IESRecordset rs = null;
            try
            {
                string sql = "";
                if (st.dbmsType == DBMSTypes.dtmsDM)
                {
                    sql = "select * from dba_tab_columns where column_name=? and table_name=? and owner=(select name from sysobjects where id=CURRENT_SCHID and type$='SCH')";
                }
                else if (st.dbmsType == DBMSTypes.dtmsKingBase //人大金仓
                         || DBMSTypes.dtmsOpenGauss == st.dbmsType || DBMSTypes.PostgreSQL == st.dbmsType)
                {
                    sql = "SELECT * FROM information_schema.columns c WHERE table_schema=CURRENT_SCHEMA AND column_name=? AND table_name=?";
                }
                else
                {
                    sql = "select * from syscolumns where name=? and id=object_id(?)";
                }
                var colsn = new cESParams();
                colsn.SetText(0, "name", fldName.ToLower());
                colsn.SetText(1, "id", tableName.ToLower());
                IDBAccessor dba = CreateDba(st);

                rs = dba.ExecQuery(sql, colsn);
                bool flag = rs.rowCount > 0;
                return flag;
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        /// <summary>
        /// Get system DateTime . OK.
        /// </summary>
        /// <param name="sysVar"></param>
        /// <param name="dba"></param>
        /// <param name="st"></param>
        /// <param name="sesId"></param>
        /// <returns></returns>
        public static void GetSysDate(IDBAccessor dba, ref DateTime currentDate, ref DateTime currentDateTime)
        {
            // Fills the server's current time and its date part, using getdate() except on
            // KingBase and openGauss, which use now(). If the query fails or returns nothing, the
            // local DateTime.Today and DateTime.Now are used, so both ref values are set on every
            // path.
            try
            {
                string sql = "select getdate() as currentTime";
                if (dba.DBMSType == DBMSTypes.dtmsKingBase  //人大金仓
                    || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "select now() as currentTime";
                }
                var cols = new cESParams();
                IESRecordset rs = dba.ExecQuery(sql, cols);
                if (rs != null && !rs.eof)
                {
                    DateTime dt = rs.get_fieldsDate(0);
                    rs.Dispose();
                    currentDateTime = dt;
                    // The date part keeps the day and drops the time; a server time of 14:30 gives
                    // that same day at midnight.
                    currentDate = new DateTime(dt.Year, dt.Month, dt.Day);
                    return;
                }
            }
            catch (Exception ex)
            {
            }
            currentDate = DateTime.Today;
            currentDateTime = DateTime.Now;
        }
        /// <summary>
        /// Loads user-dependent system variables into sysVar. With neither a user id nor a session
        /// id, only the dates are refreshed and false is returned. A session id is turned into a
        /// user id, from the connection state for the current session or from ES_SesLog in ESSystem
        /// otherwise. Lookup failures throw ESDBException with a SesLog or Proper code.
        /// </summary>
        public static bool GetSysVar(ref CESType_SysVar sysVar, IDBAccessor dba, CESTypeConnState st, string sesId, int userId = 0)
        {
            if (userId == 0 && string.IsNullOrEmpty(sesId))
            {
                GetSysDate(dba, ref sysVar.CurrentDate, ref sysVar.CurrentTime);
                return false;
            }
            cESParams cols = new cESParams();
            IESRecordset rs = null;
            if (userId == 0)
            {
                if (sesId == st.loginInfo.sesId)
                {
                    userId = st.loginInfo.userId;
                }
                else
                {
                    SetCol(ref cols, "SesId", sesId, ESDataTypes.esChar);
                    // Reads UserId from ES_SesLog in the ESSystem database, filtered by the SesId
                    // parameter set just above.
                    rs = dba.SelectTable("ES_SesLog", "UserId", cols, null, "ESSystem");
                    if (rs == null)
                    {
                        throw new ESDBException((int)SesLog.sesQryUsr, new string[1] { dba.errDescription });
                    }
                    if (rs.eof)
                    {
                        throw new ESDBException((int)SesLog.sesIdNotFnd, new string[1] { sesId });
                    }
                    userId = rs.get_fieldsInt(0, 0);
                    rs.Close();
                }
            }
            // A user id equal to sysVar.UserId acts as a cache hit: the names loaded earlier are
            // kept and only the clock is read again.
            if (userId != 0 && userId == sysVar.UserId)
            {
                GetSysDate(dba, ref sysVar.CurrentDate, ref sysVar.CurrentTime);
                return true;
            }
            // cols is cleared so the session filter does not carry over into the user view query.
            cols.Clear();
            SetCol(ref cols, "UserId", userId, ESDataTypes.esInt);
            rs = dba.SelectTable("ES_v_sysVar_User1", "vDate,vNow,vUserName as UserName,vUserLogin as UserLogin,vDispName as DispName,vDeptNo as DeptNo,vDept as DeptName,vDeptFullName as DeptFullName, vOrgNo as OrgNo,vOrg as OrgName,vOrgFullName as OrgFullName", cols);
            if (rs == null)
            {
                throw new ESDBException((int)SesLog.sesQryUsr, new string[1] { dba.errDescription });
            }
            if (rs.eof)
            {
                throw new ESDBException((int)Proper.proIncorrUsr, new string[1] { userId.ToString() });
            }
            sysVar.UserId = userId;
            sysVar.UserLogin = rs.get_fieldsText("UserLogin");
            sysVar.UserName = rs.get_fieldsText("UserName");
            sysVar.UserDispName = rs.get_fieldsText("DispName");
            sysVar.DeptNo = rs.get_fieldsText("DeptNo");
            sysVar.DeptName = rs.get_fieldsText("DeptName");
            sysVar.DeptDispName = "";
            sysVar.DeptFullName = rs.get_fieldsText("DeptFullName");
            // vDate is parsed from text with DateTime.Parse in the current culture, while vNow is
            // read directly as a date field.
            sysVar.CurrentDate = DateTime.Parse(rs.get_fieldsText("vDate"));
            sysVar.CurrentTime = rs.get_fieldsDate("vNow");
            sysVar.OrgNo = rs.get_fieldsText("OrgNo");
            sysVar.OrgName = rs.get_fieldsText("OrgName");
            sysVar.OrgDispName = "";
            sysVar.OrgFullName = rs.get_fieldsText("OrgFullName");
            return true;
        }
        /// <summary>
        /// Get data type from a base type.
        /// </summary>
        /// <param name="baseType"></param>
        /// <param name="l"></param>
        /// <param name="dec"></param>
        /// <returns></returns>
        public static CLDBCommon.ESDataTypes BaseType2DataType(CESEnum_BaseType baseType, int l = 0, int dec = 0)
        {
            // Maps a base type to a column data type. A number with no scale and at most 10 digits
            // becomes esInt, otherwise esNumeric, so length 12 with scale 0 is esNumeric here
            // although TypeSpec gives bigint. Text-like kinds and any unlisted base type become
            // esChar.
            CLDBCommon.ESDataTypes retV = CLDBCommon.ESDataTypes.esChar;
            switch (baseType)
            {
                case CESEnum_BaseType.esBaseTypeDate:
                    retV = CLDBCommon.ESDataTypes.esDateTime;
                    break;
                case CESEnum_BaseType.esBaseTypeString:
                case CESEnum_BaseType.esBaseTypePic:
                case CESEnum_BaseType.esBaseTypeLink:
                case CESEnum_BaseType.esBaseTypeNText:
                case CESEnum_BaseType.esBaseTypeFpTmp:
                    retV = CLDBCommon.ESDataTypes.esChar;
                    break;
                case CESEnum_BaseType.esBaseTypeNum:
                    if (dec == 0 && l <= 10)
                    {
                        retV = CLDBCommon.ESDataTypes.esInt;
                    }
                    else
                    {
                        retV = CLDBCommon.ESDataTypes.esNumeric;
                    }
                    break;
            }
            return retV;
        }
        /// <summary>
        /// Get data type from the name of a DBMS type.
        /// </summary>
        /// <param name="dataType"></param>
        /// <returns></returns>
        public static CLDBCommon.ESDataTypes DataTypeString2Enum(string dataType)
        {
            // Maps a DBMS type name, lower-cased first, to a data type by testing comma lists in
            // turn. A name found in none of them, such as bit, gives esChar, and a null name
            // throws at ToLower.
            dataType = dataType.ToLower();
            if (Pubfunc.f_itemExists(dataType, "text,ntext,varchar,char,nvarchar,nchar", ","))
            {
                return CLDBCommon.ESDataTypes.esChar;
            }
            if (Pubfunc.f_itemExists(dataType, "text,ntext", ","))
            {
                return CLDBCommon.ESDataTypes.esBLOB;
            }
            if (Pubfunc.f_itemExists(dataType, "tinyint,smallint,int,bigint,integer", ","))
            {
                return CLDBCommon.ESDataTypes.esInt;
            }
            if (Pubfunc.f_itemExists(dataType, "money,float,decimal,numeric", ","))
            {
                return CLDBCommon.ESDataTypes.esNumeric;
            }
            if (Pubfunc.f_itemExists(dataType, "date,time,datetime,datetime2,smalldatetime", ","))
            {
                return CLDBCommon.ESDataTypes.esDateTime;
            }
            return CLDBCommon.ESDataTypes.esChar;
        }
        /// <summary>
        /// Reverse mapping used by DataType2BaseType. BLOB maps to the long-text base type, and
        /// both int and numeric map to the number base type, so going back through
        /// BaseType2DataType depends on length and scale.
        /// </summary>
        private static Dictionary<CLDBCommon.ESDataTypes, CESEnum_BaseType> baseTypesOfDataType = new Dictionary<ESDataTypes, CESEnum_BaseType>() 
        {
            {CLDBCommon.ESDataTypes.esInt, CESEnum_BaseType.esBaseTypeNum},
            {CLDBCommon.ESDataTypes.esNumeric, CESEnum_BaseType.esBaseTypeNum},
            {CLDBCommon.ESDataTypes.esChar, CESEnum_BaseType.esBaseTypeString},
            {CLDBCommon.ESDataTypes.esDateTime, CESEnum_BaseType.esBaseTypeDate},
            {CLDBCommon.ESDataTypes.esBLOB, CESEnum_BaseType.esBaseTypeNText}
        };
        /// <summary>
        /// Get base type from a data type.
        /// </summary>
        /// <param name="dt"></param>
        /// <returns>Not found then the default is CESEnum_BaseType.esBaseTypeString </returns>
        public static CESEnum_BaseType DataType2BaseType(CLDBCommon.ESDataTypes dt)
        {
            CESEnum_BaseType retV;
            if (!baseTypesOfDataType.TryGetValue(dt, out retV))
            {
                retV = CESEnum_BaseType.esBaseTypeString;
            }
            return retV;
        }
        /// <summary>
        /// Get baseType from a included DBMS type.
        /// </summary>
        /// <param name="btInDB">1-digital,2-letter,3-date</param>
        /// <param name="dec"></param>
        /// <returns></returns>
        public static CLDBCommon.ESDataTypes GetBaseTypeFromBaseTypeInDB(int btInDB, int dec = 0)
        {
            // btInDB codes: 1 is a number (int without scale, numeric with one), 2 is text, 3 is a
            // date, and any other code is treated as text.
            switch (btInDB)
            {
                case 1:
                    return dec == 0 ? CLDBCommon.ESDataTypes.esInt : CLDBCommon.ESDataTypes.esNumeric;
                case 2:
                    return CLDBCommon.ESDataTypes.esChar;
                case 3:
                    return CLDBCommon.ESDataTypes.esDateTime;
                default:
                    return CLDBCommon.ESDataTypes.esChar;
            }
        }

        /// <summary>
        /// True for SQL Server and for the two Oracle kinds checked by IsOracle.
        /// </summary>
        public static bool DsOpd(DBMSTypes dbms)
        {
            return dbms == DBMSTypes.dtmsMSSql
                    || IsOracle(dbms);
        }

        public static bool IsOracle(DBMSTypes dbms)
        {
            return dbms == DBMSTypes.dtmsOracle
                    || dbms == DBMSTypes.dtmsOraOLEDB;
        }

        public static bool IsACCESS(DBMSTypes dbms)
        {
            return dbms == DBMSTypes.dtmsAccess;
        }
        /// <summary>
        /// Convert  from CESEnum_BaseType to CLDBCommon.ESDataTypes.
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public static CLDBCommon.ESDataTypes ConvertExpType2DataType(int t)
        {
            // Casts the int to CESEnum_BaseType without a range check; a number with no matching
            // member falls through to the esChar default of the other overload.
            CESEnum_BaseType v = (CESEnum_BaseType)t;
            return ConvertExpType2DataType(v);
        }
        /// <summary>
        /// Unlike BaseType2DataType, numbers map to esNumeric whatever their size, and only four
        /// base types are listed, so picture and link fall back to esChar.
        /// </summary>
        private static Dictionary<CESEnum_BaseType, ESDataTypes> dataTypesOfBaseType = new Dictionary<CESEnum_BaseType, ESDataTypes>() 
        {
            {CESEnum_BaseType.esBaseTypeNum, ESDataTypes.esNumeric},
            {CESEnum_BaseType.esBaseTypeString, ESDataTypes.esChar},
            {CESEnum_BaseType.esBaseTypeNText, ESDataTypes.esChar},
            {CESEnum_BaseType.esBaseTypeDate, ESDataTypes.esDateTime}
        };
        /// <summary>
        /// Convert  from CESEnum_BaseType to CLDBCommon.ESDataTypes.
        /// </summary>
        /// <param name="t"></param>
        /// <returns></returns>
        public static CLDBCommon.ESDataTypes ConvertExpType2DataType(CESEnum_BaseType t)
        {
            ESDataTypes retV;
            if (!dataTypesOfBaseType.TryGetValue(t, out retV))
            {
                retV = ESDataTypes.esChar;
            }
            return retV;
        }

        /// <summary>
        /// Type names InnerType uses for the SQLite engine; BLOB is absent and falls back to text.
        /// </summary>
        private static Dictionary<CLDBCommon.ESDataTypes, string> innerTypesOfLocal = new Dictionary<ESDataTypes, string>() 
        {
            {CLDBCommon.ESDataTypes.esChar, "text"},
            {CLDBCommon.ESDataTypes.esInt, "integer"},
            {CLDBCommon.ESDataTypes.esNumeric, "numeric"},
            {CLDBCommon.ESDataTypes.esDateTime, "datetime"}
        };

        /// <summary>
        /// Column type text for creating tables. SQL Server, DM, KingBase, openGauss and PostgreSQL
        /// all take the _innterTypeOfDM spelling, SQLite takes the innerTypesOfLocal names, and any
        /// other engine gets "".
        /// </summary>
        public static string InnerType(DBMSTypes dbms, CLDBCommon.ESDataTypes dataType, int len = 0, int dec = 0, bool isIdentity = false)
        {
            string retStr = "";
            switch (dbms)
            {
                case DBMSTypes.dtmsMSSql:
                case DBMSTypes.dtmsDM:
                case DBMSTypes.dtmsKingBase:
                case DBMSTypes.dtmsOpenGauss:
                case DBMSTypes.PostgreSQL:
                    retStr = _innterTypeOfDM(dataType, dbms, len, dec, isIdentity);
                    break;
                case DBMSTypes.dtmsSQLite:
                    retStr = _innterTypeOfMSSql(dataType, len, dec);
                    break;
            }
            return retStr;
        }

        /// <summary>
        /// esChar gives nvarchar(len) and esNumeric gives decimal(len,dec), so the caller must
        /// supply length and scale. BLOB becomes blob on KingBase and openGauss and image
        /// elsewhere. isIdentity appends an auto-increment clause: an esInt column becomes "int
        /// AUTO_INCREMENT PRIMARY KEY" on openGauss and "int identity(1,1)" on SQL Server.
        /// </summary>
        private static string _innterTypeOfDM(CLDBCommon.ESDataTypes dataType, DBMSTypes dbms, int len = 0, int dec = 0, bool isIdentity = false)
        {
            string s = "";
            switch (dataType)
            {
                case CLDBCommon.ESDataTypes.esChar:
                    s = string.Format("nvarchar({0})", len);
                    break;
                case CLDBCommon.ESDataTypes.esInt:
                    s = "int";
                    break;
                case CLDBCommon.ESDataTypes.esNumeric:
                    s = string.Format("decimal({0},{1})", len, dec);
                    break;
                case CLDBCommon.ESDataTypes.esDateTime:
                    s = "datetime";
                    break;
                case CLDBCommon.ESDataTypes.esBLOB:
                    if (dbms == DBMSTypes.dtmsKingBase
                        || DBMSTypes.dtmsOpenGauss == dbms)
                    {
                        s = "blob";
                    }
                    else
                    {
                        s = "image";
                    }
                    break;
            }
            if (isIdentity)
            {
                if (DBMSTypes.dtmsOpenGauss == dbms || DBMSTypes.dtmsKingBase == dbms)
                {
                    s += " AUTO_INCREMENT PRIMARY KEY";
                }
                else
                {
                    s += " identity(1,1)";
                }
            }
            return s;
        }

        /// <summary>
        /// Looks the type up in innerTypesOfLocal and uses text for any type outside the map.
        /// </summary>
        private static string _innterTypeOfMSSql(CLDBCommon.ESDataTypes dataType, int len = 0, int dec = 0)
        {
            string s = "";
            if (!innerTypesOfLocal.TryGetValue(dataType, out s))
            {
                s = "text";
            }
            return s;
        }

        /// <summary>
        /// Drop a table . OK.
        /// </summary>
        /// <param name="tableName"></param>
        public static void DropTable(IDBAccessor dba, string tableName)
        {
            // Drops the table if CheckTableExists finds it. Other engines use drop table if exists
            // with a quoted name. SQL Server keeps an if exists guard on sysobjects, binding the
            // bare name and putting the quoted name in the statement.
            if (!CheckTableExists(dba, tableName))
            {
                return;
            }
            string sql;
            cESParams cols = new cESParams();
            if (dba.DBMSType != DBMSTypes.dtmsMSSql)
            {
                sql = string.Format("drop table if exists {0}", SqlHelper.AddSquareBrackets(tableName, dba.DBMSType));
            }
            else
            {
                sql = string.Format("if exists (select * from sysobjects where name=? and xType='U') drop table {0}", SqlHelper.AddSquareBrackets(tableName, dba.DBMSType));
                cols.SetText(0, "name", tableName);
            }
            dba.ExecSql(ref sql, cols);
        }
        /// <summary>
        /// Rename a table . OK.
        /// </summary>
        public static void RenameTable(IDBAccessor dba, string oldName, string newName)
        {
            // Renames a table that CheckTableExists finds and skips any other. SQL Server binds
            // both names to sp_rename; other engines get a double-quoted ALTER TABLE ... RENAME TO
            // with embedded quotes doubled.
            if (!CheckTableExists(dba, oldName))
            {
                return;
            }
            string sql;
            cESParams cols = new cESParams();
            if (dba.DBMSType != DBMSTypes.dtmsMSSql)
            {
                sql = string.Format("ALTER TABLE \"{0}\" RENAME TO \"{1}\"", EscapeQuotedIdent(oldName), EscapeQuotedIdent(newName));
            }
            else
            {
                sql = "exec sp_rename ?,?";
                cols.SetText(0, "objname", oldName);
                cols.SetText(1, "newname", newName);
            }
            dba.ExecSql(ref sql, cols);
        }
        /// <summary>
        /// Doubles each double quote so the name can sit inside double quotes: a"b becomes a""b,
        /// and null gives an empty name.
        /// </summary>
        private static string EscapeQuotedIdent(string name)
        {
            return name == null ? "" : name.Replace("\"", "\"\"");
        }
        /// <summary>
        /// Normalises a name to one bracket pair. Existing brackets are removed first, then each ]
        /// inside is doubled, so my]db becomes [my]]db]. IsHomeDb and IsDbEmpty use this for the
        /// database part of db..sysobjects.
        /// </summary>
        private static string QuoteBracketIdent(string name, DBMSTypes dbms)
        {
            string s = SqlHelper.RemoveBrackets(name ?? "", dbms);
            return "[" + s.Replace("]", "]]") + "]";
        }
        /// <summary>
        /// Get the temp working directory.
        /// </summary>
        /// <param name="kk"></param>
        public static string GetKKWkDir(CESTypeConnState st, string kk = "")
        {
            // Returns the folder for temporary files, creating it when missing. The base is
            // loginInfo.workDir; if that is empty, it is the application folder plus Temp, or plus
            // chart on the web. Outside the web, the assembly folder replaces the application
            // folder when the latter's path contains "Office". Outside the web a folder per
            // session id and then one for kk are appended, so workDir Temp, session S1 and kk x
            // give Temp/S1/x with the platform separator. Errors while creating the folder are
            // ignored and the path is still returned.
            string s = st.loginInfo.workDir;
            if (string.IsNullOrEmpty(s))
            {
                string dir1 = AppDomain.CurrentDomain.BaseDirectory;
                if (!ExecOnWeb(st) && StringUtils.Contains(AppDomain.CurrentDomain.BaseDirectory, "Office", StringComparison.OrdinalIgnoreCase))
                {
                    dir1 = GetCurrentDir();
                }
                s = dir1 + (ExecOnWeb(st) ? "chart" : "Temp");
            }
            if (!ExecOnWeb(st))
            {
                // The EndsWith test keeps the session folder from being appended twice when
                // workDir already ends with it.
                if (!string.IsNullOrEmpty(st.loginInfo.sesId) && !s.EndsWith(Path.DirectorySeparatorChar + st.loginInfo.sesId))
                {
                    s = s + Path.DirectorySeparatorChar + st.loginInfo.sesId;
                }
                if (!string.IsNullOrEmpty(kk))
                {
                    s = s + Path.DirectorySeparatorChar + kk;
                }
            }
            try
            {
                if (!Directory.Exists(s))//没有Office环境下回报错
                {
                    Directory.CreateDirectory(s);
                }
            }
            catch
            {
            }
            return s;
        }
        /// <summary>
        /// True if the excel file is at the web srv side and need to be downloaded to local. 
        /// </summary>
        /// <param name="st"></param>
        public static bool NeedDownLoadXlsFile(CESTypeConnState st)
        {
            // The logWpsJsCln login type always needs the download; for other logins the file is
            // downloaded exactly when the code is not running on the web.
            if (st.loginInfo.loginType == CESEnum_LoginType.logWpsJsCln)
            {
                return true;
            }
            return !ExecOnWeb(st);
        }
        /// <summary>
        /// Check if the app executes on web site.
        /// if st is invalid, check if exsit web.config to judge.
        /// if st is valid, check its appNo to and logintype to judge.
        /// </summary>
        /// <param name="st"></param>
        public static bool ExecOnWeb(CESTypeConnState st)
        {
            // For an assigned state the application number decides, and the Service application
            // counts as web. For an unassigned state, a Web.config in the application folder
            // decides.
            bool b = (st.assigned != 0 && ((st.loginInfo.appNo == (int)CESEnum_AppNo.Service
                || st.loginInfo.appNo == (int)CESEnum_AppNo.Service)))
                || (st.assigned == 0 && System.IO.File.Exists(
                    AppDomain.CurrentDomain.BaseDirectory + Path.DirectorySeparatorChar + "Web.config"));
            return b;
        }
        public static bool ExecOnWeb()
        {
            // Finds this assembly's folder from its CodeBase URI. A bin folder whose parent holds
            // web.config means a web host; any other layout returns false.
            string exDir = System.IO.Path.GetDirectoryName((new System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)).LocalPath);
            if (exDir.EndsWith(Path.DirectorySeparatorChar + "bin", StringComparison.OrdinalIgnoreCase))
            {
                var dirParent = Directory.GetParent(exDir);
                char spliter = System.IO.Path.DirectorySeparatorChar;
                if (System.IO.File.Exists(dirParent + spliter.ToString() + "web.config"))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Get current directory. 
        /// </summary>
        /// <returns></returns>
        public static string GetCurrentDir()
        {
            // Folder of this assembly with a trailing separator, taken from CodeBase rather than
            // from the process's current directory.
            string s = System.IO.Path.GetDirectoryName((new System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)).LocalPath) + Path.DirectorySeparatorChar;
            return s;
        }
        /// <summary>
        /// Get the operator info by the sesId. OK.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="sesId"></param>
        /// <returns></returns>
        public static CESType_Operator GetOperator(IDBAccessor dba,  string sesId)
        {
            // Reads the session's user from ES_v_SessionUser by SesId. With no row, an operator
            // with default fields is returned; with several rows, the first is used. The recordset
            // is disposed before returning.
            CESType_Operator op = new CESType_Operator();
            cESParams cols = new cESParams();
            SetCol(ref cols, "SesId", sesId, ESDataTypes.esChar);
            IESRecordset rs = dba.SelectTable("ES_v_SessionUser", "*", cols, null, null, null, true);
            if (rs.rowCount > 0)
            {
                op.UserId = rs.get_fieldsInt("UserId", 0);
                op.UserLogin = rs.get_fieldsText("UserLogin", "");
                op.UserName = rs.get_fieldsText("UserName", "");
                op.DeptId = rs.get_fieldsInt("DeptId", 0);
                op.DeptName = rs.get_fieldsText("DeptName", "");
                op.AgentId = rs.get_fieldsInt("AgentId", 0);
                op.AgentName = rs.get_fieldsText("AgentName", "");
                op.OpenId = rs.get_fieldsText("OpenId", "");
            }
            rs.Dispose();
            return op;
        }
        /// <summary>
        /// link fld values by default splitter 'spliter', all the value
        /// should have ToString() method.
        /// </summary>
        /// <param name="rs"></param>
        /// <param name="fldIndex"></param>
        /// <param name="splitChar"></param>
        /// <returns></returns>
        public static string LinkFldValue(IESRecordset rs, int fldIndex, string splitChar = ",")
        {
            // Joins one field's values from the current row to the end, separated by splitChar:
            // three rows of 1, 2 and 3 give "1,2,3", and no rows give "". The cursor is left at
            // eof, so callers that need the rows again must call MoveFirst.
            string s = "";
            bool firstV = true;
            while (rs.eof == false)
            {
                if (firstV == false)
                {
                    s = s + splitChar;
                }
                s += (rs.get_fields(fldIndex, "")).ToString();
                if (firstV == true)
                {
                    firstV = false;
                }
                rs.MoveNext();
            }
            return s;
        }

        /// <summary>
        /// link fld values by default splitter 'spliter', all the value
        /// should have ToString() method.
        /// </summary>
        /// <param name="rs"></param>
        /// <param name="fldName"></param>
        /// <param name="splitChar"></param>
        /// <returns></returns>
        public static string LinkFldValue(IESRecordset rs, string fldName, string splitChar = ",")
        {
            // Same as the index overload, but the field is found by name.
            string s = "";
            bool firstV = true;
            while (rs.eof == false)
            {
                if (firstV == false)
                {
                    s = s + splitChar;
                }
                s += (rs.get_fields(fldName, "")).ToString();
                if (firstV == true)
                {
                    firstV = false;
                }
                rs.MoveNext();
            }
            return s;
        }

        /// <summary>
        /// db link.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="name"></param>
        /// <param name="dbmsType"></param>
        /// <param name="dataSrc"></param>
        /// <param name="port"></param>
        /// <param name="db"></param>
        /// <param name="uid"></param>
        /// <param name="pwd"></param>
        /// <param name="provider"></param>
        /// <returns></returns>
        public static bool AddLinkSvr(IDBAccessor dba, string name, DBMSTypes dbmsType, string dataSrc, int port = 0, string db = "", string uid = "", string pwd = "", string provider = "")
        {
            // Registers a linked server on the SQL Server behind dba with sp_addlinkedserver,
            // choosing product, provider and data source by dbmsType. If uid is set, a remote
            // login follows. Defaults apply when provider is empty: SQLOLEDB, Jet or ACE by file
            // extension for Access, MSDAORA, ORAOLEDB.Oracle, the Sybase ASE provider, MSDASQL for
            // the ODBC kinds, and ASAProv.90. Returns true once the statements have been issued.
            string sql = "";
            cESParams cols = new cESParams();
            switch (dbmsType)
            {
                case DBMSTypes.dtmsMSSql:
                    sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=?,@datasrc=?,@catalog=?";
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "SQLOLEDB" : provider, CLDBCommon.ESDataTypes.esChar);
                    // A non-zero port is appended after a comma, so host db1 and port 1533 give
                    // "db1,1533"; GetLinkSvrInfo splits it back at the same comma.
                    DBHelper.SetCol(ref cols, "datasrc", dataSrc + (port == 0 ? "" : ("," + port.ToString())), CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "catalog", db, CLDBCommon.ESDataTypes.esChar);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsAccess:
                    string provider2 = "";
                    // An .accdb file needs the ACE provider and other files get Jet 4.0; an
                    // explicit provider overrides both.
                    if (dataSrc.EndsWith(".accdb", StringComparison.OrdinalIgnoreCase))
                    {
                        provider2 = "Microsoft.ACE.OLEDB.12.0";
                    }
                    else
                    {
                        provider2 = "Microsoft.Jet.OLEDB.4.0";
                    }
                    if (!string.IsNullOrEmpty(provider))
                    {
                        provider2 = provider;
                    }
                    sql = "sp_addlinkedserver @server=?,@srvproduct='OLE DB Provider for Jet',@provider='{0}',@datasrc=?,@catalog=?";
                    sql = string.Format(sql, provider2);
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "datasrc", dataSrc, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "catalog", db, CLDBCommon.ESDataTypes.esChar);
                    if (!string.IsNullOrEmpty(pwd))
                    {
                        // The Access password travels in the provider string as ;pwd=…, because
                        // the login mapping below sends no user or password for Access.
                        sql += ",@provstr=?";
                        DBHelper.SetCol(ref cols, "provstr", ";pwd=" + pwd, CLDBCommon.ESDataTypes.esChar);
                    }
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsOracle:
                    sql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider=?,@datasrc=?,@catalog=?";
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "MSDAORA" : provider, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "datasrc", dataSrc, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "catalog", db, CLDBCommon.ESDataTypes.esChar);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsOraOLEDB:
                    cols.Clear();
                    // AllowInProcess and DynamicParameters are set on the ORAOLEDB.Oracle provider
                    // before the server is added.
                    sql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'AllowInProcess', 1 ";
                    dba.ExecSql(ref sql, cols, null, false, 0);
                    sql = "sp_MSset_oledb_prop 'ORAOLEDB.Oracle', N'DynamicParameters', 1 ";
                    dba.ExecSql(ref sql, cols, null, false, 0);
                    sql = "sp_addlinkedserver @server=?,@srvproduct='Oracle',@provider=?,@datasrc=?,@catalog=?,@location=N'FetchSize=2000'";
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "ORAOLEDB.Oracle" : provider, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "datasrc", dataSrc, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "catalog", db, CLDBCommon.ESDataTypes.esChar);
                    dba.ExecSql(ref sql, cols);
                    // rpc out is enabled on the new server, with its name as the only bound
                    // parameter.
                    sql = "sp_serveroption @server=?, @optname=N'rpc out', @optvalue=N'true'";
                    cols.Clear();
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsSybase:
                    // Sybase defaults to port 5000 and, without a uid, to the sa login with an
                    // empty password, both written into the provider string.
                    port = port == 0 ? 5000 : port;
                    string provstr1 = string.Format("Provider=Sybase.ASEOLEDBProvider;Srvr={0},{1};", dataSrc, port);
                    if (!string.IsNullOrEmpty(uid))
                    {
                        provstr1 += string.Format("User ID={0};pwd={1};", uid, pwd);
                    }
                    else
                    {
                        provstr1 += "User ID=sa;pwd=;";
                    }
                    sql = "sp_addlinkedserver @server=?,@srvproduct='',";
                    sql += "@provider='Sybase.ASEOLEDBProvider',";
                    sql += "@datasrc=null,@location=null,";
                    sql += "@provstr=?,@catalog=?";
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "provstr", provstr1, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "catalog", db, CLDBCommon.ESDataTypes.esChar);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsMySql:
                case DBMSTypes.dtmsEasyjf:
                case DBMSTypes.dtmsInformix:
                case DBMSTypes.dtmsDermora:
                case DBMSTypes.dtmsDM:
                case DBMSTypes.dtmsGBase:
                    string db1 = db;
                    // MySQL and Informix get an empty catalog; the other ODBC kinds in this group
                    // pass db.
                    if (dbmsType == DBMSTypes.dtmsMySql || dbmsType == DBMSTypes.dtmsInformix)
                    {
                        db1 = "";
                    }
                    sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=?,";
                    sql += "@datasrc=?,@catalog=?";
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "MSDASQL" : provider, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "datasrc", dataSrc, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "catalog", db1, CLDBCommon.ESDataTypes.esChar);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsAdaptiveServerAnywhere:
                    sql = "sp_addlinkedserver @server=?,@srvproduct='',@provider=?,";
                    sql += "@datasrc=?";
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "ASAProv.90" : provider, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "datasrc", dataSrc, CLDBCommon.ESDataTypes.esChar);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsSAPHana:
                    sql = "sp_addlinkedserver @server=?,@srvproduct='SAPHana',@provider=?,@datasrc=?,@catalog=?";
                    DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "provider", string.IsNullOrEmpty(provider) ? "MSDASQL" : provider, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "datasrc", dataSrc, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "catalog", db, CLDBCommon.ESDataTypes.esChar);
                    dba.ExecSql(ref sql, cols);
                    break;
            }
            // The remote login maps every local login (@locallogin NULL) to uid and pwd. For
            // Access only the server name is sent, since the password already went into the
            // provider string.
            if (!string.IsNullOrEmpty(uid))
            {
                sql = "sp_addlinkedsrvlogin @rmtsrvname = ?, @useself = 'False', @locallogin = NULL";
                cols.Clear();
                DBHelper.SetCol(ref cols, "name", name, CLDBCommon.ESDataTypes.esChar);
                if (dbmsType != DBMSTypes.dtmsAccess)
                {
                    sql += ",@rmtuser = ?,@rmtpassword = ?";
                    DBHelper.SetCol(ref cols, "uid", uid, CLDBCommon.ESDataTypes.esChar);
                    DBHelper.SetCol(ref cols, "pwd", pwd, CLDBCommon.ESDataTypes.esChar);
                }
                dba.ExecSql(ref sql, cols);
            }
            return true;
        }
        /// <summary>
        /// db link.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="name"></param>
        /// <param name="dbmsType"></param>
        /// <param name="dataSrc"></param>
        /// <param name="port"></param>
        /// <param name="db"></param>
        /// <param name="uid"></param>
        /// <param name="pwd"></param>
        /// <param name="provider"></param>
        /// <returns></returns>
        public static bool AddLinkSvr_DM(IDBAccessor dba, string name, DBMSTypes dbmsType, string dataSrc, int port = 0, string db = "", string uid = "", string pwd = "", string provider = "")
        {
            // Creates a DM database link with create link: an ODBC connection for DM, SQL Server
            // and dtmsSAPHana targets, and an ORACLE connection for both Oracle kinds, where the
            // user name is upper-cased. Name, user, password and data source are written into the
            // statement text inside quotes. Unlisted types throw.
            string sql = "";
            cESParams cols = new cESParams();
            switch (dbmsType)
            {
                case DBMSTypes.dtmsDM:
                    sql = @"create link ""{0}"" connect 'ODBC' with ""{1}"" identified by ""{2}"" using '{3}';";
                    sql = string.Format(sql, name, uid, pwd, dataSrc);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsMSSql:
                    sql = @"create link ""{0}"" connect 'ODBC' with ""{1}"" identified by ""{2}"" using '{3}';";
                    sql = string.Format(sql, name, uid, pwd, dataSrc);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsAdaptiveServerAnywhere:
                    throw new Exception("暂不支持此数据库");
                case DBMSTypes.dtmsOracle:
                case DBMSTypes.dtmsOraOLEDB:
                    sql = @"create link ""{0}"" connect 'ORACLE' with ""{1}"" identified by ""{2}"" using '{3}';";
                    sql = string.Format(sql, name, uid.ToUpper(), pwd, dataSrc);
                    dba.ExecSql(ref sql, cols);
                    break;
                case DBMSTypes.dtmsGBase:
                    throw new Exception("暂不支持此数据库");
                case DBMSTypes.dtmsAccess:
                    throw new Exception("暂不支持此数据库");
                case DBMSTypes.dtmsEasyjf:
                    throw new Exception("暂不支持此数据库");
                case DBMSTypes.dtmsSAPHana:
                    sql = @"create link ""{0}"" connect 'ODBC' with ""{1}"" identified by ""{2}"" using '{3}';";
                    sql = string.Format(sql, name, uid, pwd, dataSrc);
                    dba.ExecSql(ref sql, cols);
                    break;
                default:
                    throw new Exception("暂不支持此数据库");
            }
            return true;
        }
        /// <summary>
        /// db link.
        /// </summary>
        /// <param name="dba">不需要使用存储过程</param>
        /// <param name="name"></param>
        /// <param name="dbmsType"></param>
        /// <param name="dataSrc"></param>
        /// <param name="port"></param>
        /// <param name="db"></param>
        /// <param name="uid"></param>
        /// <param name="pwd"></param>
        /// <param name="provider"></param>
        /// <returns></returns>
        public static bool AddLinkSvr_Kingbase(IDBAccessor dba, string name, DBMSTypes dbmsType, string dataSrc, int port = 0, string db = "", string uid = "", string pwd = "", string provider = "")
        {
            // KingBase links are not supported; every call throws.
            throw new Exception("暂不支持");
        }
        /// <summary>
        /// Removes a linked server. On SQL Server it first looks the name up in sysservers and
        /// returns true if it is absent; sp_dropserver with droplogins then removes the server
        /// together with its login mappings. DM drops the link by name in the statement text with
        /// IF EXISTS, so the bound name serves only the sp_dropserver form.
        /// </summary>
        internal static bool DropLinkSvr(IDBAccessor dba, string name)
        {
            DBMSTypes srvDbmsType = 0;
            string srvDataSrc = "";
            int srvPort = 0;
            string srvDb = "";
            if (dba.DBMSType == DBMSTypes.dtmsMSSql)
            {
                if (!GetLinkSvrInfo(dba, name, ref srvDbmsType, ref srvDataSrc, ref srvPort, ref srvDb))
                {
                    return true;
                }
            }
            string sql = "sp_dropserver ?, 'droplogins'";
            if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
            {
                sql = "DROP LINK IF EXISTS " + name;
            }
            cESParams cols = new cESParams();
            SetCol(ref cols, "server", name, ESDataTypes.esChar);
            dba.ExecSql(ref sql, cols);
            return true;
        }
        /// <summary>
        /// Reads a linked server's settings from master's sysservers. The data source is split at
        /// the comma into host and port, matching how AddLinkSvr writes "host,port"; without a
        /// comma, port stays 0. The provider name is mapped back to an engine type, with MSDASQL
        /// read as DB2, and an unknown provider leaves dbmsType unchanged. Returns false when there
        /// is no row; errors become an ESCustomedException with code proInvalidObjRef.
        /// </summary>
        private static bool GetLinkSvrInfo(IDBAccessor dba, string name, ref DBMSTypes dbmsType, ref string dataSrc, ref int port, ref string db)
        {
            IESRecordset rs = null;
            try
            {
                cESParams cols = new cESParams();
                SetCol(ref cols, "srvname", name, ESDataTypes.esChar);
                rs = dba.SelectTable("sysservers", "*", cols, null, "master");
                if (rs.eof)
                {
                    return false;
                }
                string s1 = rs.get_fieldsText("providername", "");
                string s2 = rs.get_fieldsText("datasource", "");
                db = rs.get_fieldsText("catalog", "");
                port = 0;
                string s3 = "", s4 = "";
                if (Pubfunc.SplitStr(s2, ',', ref s3, ref s4))
                {
                    dataSrc = s3;
                    int.TryParse(s4, out port);
                }
                else
                {
                    dataSrc = s2;
                }
                switch (s1)
                {
                    case "SQLOLEDB":
                        dbmsType = DBMSTypes.dtmsMSSql;
                        break;
                    case "Microsoft.ACE.OLEDB.12.0":
                    case "Microsoft.Jet.OLEDB.4.0":
                        dbmsType = DBMSTypes.dtmsAccess;
                        break;
                    case "MSDAORA":
                        dbmsType = DBMSTypes.dtmsOracle;
                        break;
                    case "ORAOLEDB.Oracle":
                        dbmsType = DBMSTypes.dtmsOraOLEDB;
                        break;
                    case "Sybase.ASEOLEDBProvider":
                        dbmsType = DBMSTypes.dtmsSybase;
                        break;
                    case "MSDASQL":
                        dbmsType = DBMSTypes.dtmsDB2;
                        break;
                    case "ASAProv.90":
                        dbmsType = DBMSTypes.dtmsAdaptiveServerAnywhere;
                        break;
                }
                return true;
            }
            catch (Exception ex)
            {
                throw new ESCustomedException((int)Proper.proInvalidObjRef, new string[2] { name, ex.Message });
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        /// <summary>
        /// 根据db和table获取完整表名称
        /// </summary>
        /// <param name="tabName"></param>
        /// <param name="dbName">如果没有db，返回tabName</param>
        /// <param name="dbms"></param>
        /// <returns></returns>
        public static string GetTableName(string tabName, string dbName = "", DBMSTypes dbms = DBMSTypes.dtmsMSSql)
        {
            // Qualifies a table with its database. On SQL Server a bare database gets an empty
            // schema part, so "db" and "T" give "db..T", while "db.dbo" gives "db.dbo.T". Other
            // engines join with a single dot, and an empty database returns the table name alone.
            string s = "";
            if (string.IsNullOrEmpty(dbName))
            {
                s = tabName;
            }
            else if (dbms == DBMSTypes.dtmsMSSql)
            {
                s = dbName + "." + (dbName.Contains(".") ? "" : ".") + tabName;
            }
            else
            {
                s = dbName + "." + tabName;
            }
            return s;
        }
        /// <summary>
        /// Get column from the table.
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="table"></param>
        /// <returns></returns>
        public static Dictionary<string, int> GetColumnLen(IDBAccessor dba, string table)
        {
            // Returns each column's length keyed by lower-cased column name. SQL Server uses
            // sp_MShelpcolumns; DM, KingBase and openGauss use catalog queries that produce the
            // same column names. The length is col_prec when non-zero, otherwise col_len, and
            // ntext columns get 0. An empty table name returns an empty dictionary. Query errors,
            // including two names that differ only in case colliding at Add, become an
            // ESCustomedException.
            Dictionary<string, int> rt = new Dictionary<string, int>();
            if (string.IsNullOrEmpty(table))
            {
                return rt;
            }
            string sql = "exec sp_MShelpcolumns @tablename=?";
            string tableParam = table;
            if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
            {
                sql = "select column_name as col_name,data_type as col_basetypename,0 as col_prec,char_length as col_len, data_scale as col_scale from dba_tab_columns where table_name=? and owner=(select name from sysobjects where id=CURRENT_SCHID and type$='SCH')";
            }
            else if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                       || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
            {
                sql = "SELECT column_name AS col_name,data_type AS col_basetypename,0 as col_prec,character_maximum_length as col_len, 0 as col_scale FROM information_schema.columns c WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
                tableParam = table.ToLower();
            }
            cESParams cols = new cESParams();
            SetCol(ref cols, "tablename", tableParam, ESDataTypes.esChar);
            IESRecordset rs = null;
            try
            {
                rs = dba.ExecQuery(sql, cols);
                string fldName = "";
                int mod = 0;
                CESType_DDColumn coln;
                while (rs.eof == false)
                {
                    coln = new CESType_DDColumn();
                    fldName = rs.get_fieldsText("col_name", "");
                    if (rs.get_fieldsText("col_basetypename", "").ToLower() == "ntext")
                    {
                        mod = 0;
                    }
                    else
                    {
                        mod = rs.get_fieldsInt("col_prec", 0);
                        if (mod == 0)
                        {
                            mod = rs.get_fieldsInt("col_len", 0);
                        }
                    }
                    int scal = rs.get_fieldsInt("col_scale", 0);
                    rt.Add(fldName.ToLower(), mod);
                    rs.MoveNext();
                }
                return rt;
            }
            catch (Exception ex)
            {
                throw new ESCustomedException(ex.Message);
            }
            finally
            {
                if (rs != null)
                {
                    rs.Dispose();
                }
            }
        }
        /// <summary>
        /// Get the version of the db server at current connection.
        /// </summary>
        public static int GetSqlServerVer(CESTypeConnState st)
        {
            // Reads master's internal version number through databasepropertyex, a SQL Server
            // function, on an accessor for st. It returns 0 when no row comes back, and the
            // recordset is closed in finally.
            int k = 0;
            IESRecordset rs = null;
            IDBAccessor dba = CreateDba(st);
            try
            {
                rs = dba.ExecQuery("select cast(databasepropertyex('master', 'version') as int ) as Ver");
                if (rs != null && rs.rowCount > 0)
                {
                    k = Convert.ToInt32(rs.get_fields("Ver", Type.Missing));
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (rs != null)
                {
                    rs.Close();
                }
            }
            return k;
        }
        /// <summary>
        /// Get the default value of a type. 
        /// </summary>
        public static object DftValue(CESEnum_BaseType baseType)
        {
            // Default per base type: int 0 for numbers, "" for text, and default(DateTime), the
            // earliest DateTime, for dates; any other base type gives "". Numbers give int 0 here
            // while DftValue(esNumeric) gives 0M.
            object o;
            switch (baseType)
            {
                case CESEnum_BaseType.esBaseTypeNum:
                    o = 0;
                    break;
                case CESEnum_BaseType.esBaseTypeString:
                    o = "";
                    break;
                case CESEnum_BaseType.esBaseTypeDate:
                    o = new DateTime();
                    break;
                default:
                    o = "";
                    break;
            }
            return o;
        }
        /// <summary>
        /// 获取包含fld的table,取出的结果按单个字符的反序排列,使system相关的order靠前
        /// </summary>
        /// <param name="fld"></param>
        /// <param name="dba"></param>
        public static string GetTabsContainsFlds(IDBAccessor dba, string flds)
        {
            // Lists the user tables that contain any of the comma-separated field names, in
            // descending name order, joined with Pubfunc.f_appItemToList. Each name is bound as
            // its own parameter: "A,B" becomes the placeholder list "?,?" with parameters fld0 and
            // fld1, lower-cased on KingBase and openGauss.
            string s = "";
            IESRecordset rs = null;
            try
            {
                bool isPg = dba.DBMSType == DBMSTypes.dtmsKingBase || DBMSTypes.dtmsOpenGauss == dba.DBMSType;
                string[] aflds = flds.Split(',');
                cESParams cols = new cESParams();
                flds = "";
                for (int i = 0; i < aflds.Length; i++)
                {
                    flds += (i > 0 ? "," : "") + "?";
                    cols.SetText(i, "fld" + i, isPg ? aflds[i].ToLower() : aflds[i]);
                }
                string sql = "";
                if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "select distinct cols.table_name from dba_tab_columns cols, sysobjects objs";
                    sql += " where cols.column_name in (" + flds + ") and cols.table_name = objs.name and objs.subtype$ = 'UTAB' and objs.SCHID = CURRENT_SCHID";
                    sql += " and cols.owner = (select name from sysobjects where id = CURRENT_SCHID and type$='SCH')";
                    sql += " order by cols.table_name desc";
                }
                else if (isPg) //人大金仓
                {
                    sql = "SELECT t.table_name FROM information_schema.TABLES t, information_schema.columns c ";
                    sql += @" WHERE c.table_schema=CURRENT_SCHEMA AND t.table_type='BASE TABLE' and t.table_name=c.table_name and c.column_name IN (" + flds + ")";
                    sql += " ORDER BY t.table_name desc";
                }
                else
                {
                    sql = "select [name] from sysobjects where id in (select id from syscolumns where [name] in (" + flds + ")) and xtype='U' order by [name] desc";
                }
                rs = dba.ExecQuery(sql, cols);
                while (rs.eof == false)
                {
                    Pubfunc.f_appItemToList(rs.get_fieldsText(0, null), ref s);
                    rs.MoveNext();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (rs != null)
                {
                    rs.Close();
                }
            }
            return s;
        }
        /// <summary>
        /// Insert the records into xxx_d_ if exists
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="st"></param>
        /// <param name="db"></param>
        /// <param name="tname"></param>
        /// <param name="from"></param>
        /// <param name="where"></param>
        /// <param name="w"></param>
        public static void InsertData2_d_(IDBAccessor dba, CESTypeConnState st, string db, string tname, string from, string where, cESParams w)
        {
            // Copies matching rows of tname into the table named tname + "_d_" when the target
            // database uses synchronisation and that table exists; otherwise it does nothing. For
            // another db, a new accessor on it runs the two checks, but the insert itself runs on
            // dba with db and the engine's separator in front of the table. Example with db empty:
            // tname T1, from T1 and where Id=? give "insert into T1_d_ select T1.* from T1 where
            // Id=?", bound with w.
            IESRecordset rs = null;
            try
            {
                IDBAccessor dbNow = dba;
                CESTypeConnState stNow = st;
                if (!string.IsNullOrEmpty(db) && dbNow.db != db)
                {
                    stNow.db = db;
                    dbNow = CreateDba(stNow);
                }
                if (!IsUseSync(dbNow))
                {
                    return;
                }
                string s2 = tname + "_d_";
                string sql = "";
                cESParams tCols = new cESParams();
                if (dba.DBMSType == DBMSTypes.dtmsMSSql)
                {
                    sql = "select [name] from sysobjects where [name] = ? and xtype='U'";
                    tCols.SetText(0, "name", s2);
                }
                else if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "select name from sysobjects where subtype$ = 'UTAB' and name = ? and SCHID=CURRENT_SCHID;";
                    tCols.SetText(0, "name", s2);
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                           || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "SELECT table_name FROM information_schema.TABLES WHERE table_schema=CURRENT_SCHEMA AND table_name=?";
                    tCols.SetText(0, "table_name", s2.ToLower());
                }
                else
                {
                    throw new Exception("InsertData2_d_ Not Supported");
                }
                rs = dbNow.ExecQuery(sql, tCols);
                if (rs.eof)
                {
                    return;
                }
                string s3 = string.IsNullOrEmpty(db) ? "" : db + SqlHelper.DBNameSepTName(st.dbmsType);
                bool flag;
                sql = "insert into " + s3 + s2 + " select " + tname + ".* from " + from;
                if (!string.IsNullOrEmpty(where))
                {
                    sql = sql + " where " + where;
                }
                flag = dba.ExecSql(ref sql, w);
                if (!flag)
                {
                    throw new Exception(dba.errDescription);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (rs != null)
                {
                    rs.Close();
                }
            }
        }
        /// <summary>
        /// Refresh UpdTime. OK
        /// </summary>
        public static void RefreshUpdTime(IDBAccessor dba, string tname, string from, string where, cESParams w)
        {
            // Stamps UpdTime with the server time on the rows chosen by from and where, but only
            // when the table has an UpdTime column. getdate() is used on SQL Server and DM, now()
            // on KingBase and openGauss. Example: tname T1 and where Id=? give "update T1 set
            // UpdTime=getdate() where Id=?", run with parameters w. A false ExecSql result throws
            // with dba's error text.
            IESRecordset rs = null;
            try
            {
                string sql = "";
                cESParams tCols = new cESParams();
                if (dba.DBMSType == DBMSTypes.dtmsMSSql)
                {
                    sql = "select [name] from sysobjects where [name] = ? and id in (select id from syscolumns where [name] = 'UpdTime') and xtype='U'";
                    tCols.SetText(0, "name", tname);
                }
                else if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
                {
                    sql = "select name from sysobjects where name = ? and id in (select id from syscolumns where name = 'UpdTime') and subtype$ = 'UTAB' and SCHID=CURRENT_SCHID";
                    tCols.SetText(0, "name", tname);
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                           || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "SELECT table_name FROM information_schema.columns c WHERE table_schema=CURRENT_SCHEMA AND table_name=? AND column_name='updtime'";
                    tCols.SetText(0, "table_name", tname.ToLower());
                }
                else
                {
                    throw new Exception("RefreshUpdTime Not Supported");
                }

                rs = dba.ExecQuery(sql, tCols);
                if (rs.eof)
                {
                    return;
                }
                sql = "update " + tname + " set UpdTime=getdate()";
                if (DBMSTypes.dtmsKingBase == dba.DBMSType || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
                {
                    sql = "update " + tname + " set UpdTime=now()";
                }                
                if (!string.IsNullOrEmpty(from))
                {
                    sql = sql + " from " + from;
                }
                if (!string.IsNullOrEmpty(where))
                {
                    sql = sql + " where " + where;
                }
                bool flag = dba.ExecSql(ref sql, w);
                if (!flag)
                {
                    throw new Exception(dba.errDescription);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (rs != null)
                {
                    rs.Close();
                }
            }
        }
        /// <summary>
        /// 根据ESSystem获取uid可用的应用对应的数据库  2019/12/08
        /// </summary>
        /// <returns></returns>
        public static List<string> GetGlobalUserDb(CESTypeConnState st, string uid)
        {
            // Lists the application databases a login may use by following the user's department
            // to ES_DeptApp grants on departments in its path. The test '%.' + id + '.%' matches
            // ids between dots, so the path .1.5.9. matches grants on departments 1, 5 and 9 but
            // not 59. KingBase and openGauss express the same test with || and cast.
            if (st.db != "ESSystem")
            {
                // The user, department and application tables are in ESSystem, so the state is
                // switched there before CreateDba.
                st.db = "ESSystem";
            }
            IDBAccessor dba = CreateDba(st);
            string sql = @"SELECT distinct app.Db
          FROM ES_User u left join ES_Dept d on u.DeptId = d.DeptId
          left join  ES_DeptApp a on d.Path like '%.'+ convert(varchar(10), a.DeptId) +'.%'
          left join ES_Application app on a.AppId = app.AppId where UserLogin=?";
            if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
            {
                sql = @"SELECT distinct app.Db
              FROM ES_User u left join ES_Dept d on u.DeptId = d.DeptId
              left join  ES_DeptApp a on d.Path like '%.'|| cast(a.DeptId AS varchar(10)) ||'.%'
              left join ES_Application app on a.AppId = app.AppId where UserLogin=?";
            }
            cESParams cols = new cESParams();
            cols.SetText(0, "UserLogin", uid);
            IESRecordset rs = dba.ExecQuery(sql, cols);
            if (rs == null)
            {
                throw new Exception(dba.errDescription);
            }
            List<string> dbs = new List<string>();
            while (!rs.eof)
            {
                dbs.Add(rs.get_fieldsText("Db"));
                rs.MoveNext();
            }
            return dbs;
        }
        /// <summary>
        /// 删除已经无效的人员，组织，单位，字典等  2019/12/08
        /// </summary>
        /// <param name="st"></param>
        public static void DeleteInvalidRef(CESTypeConnState st)
        {
            // Removes rules and references left behind by deleted report templates in an
            // application database, then commits; ESSystem is skipped. One batch runs in a fixed
            // order. First go rules whose ES_v_DataRef entry has no RtName, then ES_Rules rows
            // without a template, then child rule rows whose rule is no longer in ES_Rules, and
            // last standard fields and data references. The later not exists deletes also catch
            // children of rules removed earlier in the batch. A failed commit throws
            // ESDBException.
            if (st.db.ToLower() == "essystem")
            {
                return;
            }
            IDBAccessor dba = CreateDba(st);
            string sql = "";
            sql += "delete from ES_RuleFill where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleFill.ruleId = RefId );";   //表单直填数据规则
            sql += "delete from ES_RuleQry where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleQry.ruleId = RefId );";   //查询规则
            sql += "delete from ES_RuleUpd where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleUpd.ruleId = RefId );";   //修改规则
            sql += "delete from ES_RuleNewCase where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleNewCase.ruleId = RefId );"; //新建工作流规则
            sql += "delete from ES_RuleDelCase where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleDelCase.ruleId = RefId );"; //删除工作流规则
            sql += "delete from ES_RuleDelDetail where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleDelDetail.ruleId = RefId );";  //删除单据规则
            sql += "delete from ES_RuleInsDetail where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleInsDetail.ruleId = RefId );";  //插入单据规则
            sql += "delete from ES_RuleInsDT where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleInsDT.ruleId = RefId );";  //向子表插入数据规则
            sql += "delete from ES_URuleFill where exists (select 1 from ES_v_DataRef where RtName is null and ES_URuleFill.ruleId = RefId );";  //员工工作流填写规则
            sql += "delete from ES_URuleFillRt where exists (select 1 from ES_v_DataRef where RtName is null and ES_URuleFillRt.ruleId = RefId );";  //员工工作流填写规则
            sql += "delete from ES_RuleRel_DT where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleRel_DT.ruleId = RefId );";  //单据关联关系规则
            sql += "delete from ES_RuleRel_DTFld where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleRel_DTFld.ruleId = RefId );";  //单据关联关系规则 单据字段规则
            sql += "delete from ES_RuleRel_Rtfs where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleRel_Rtfs.ruleId = RefId );"; //工作流关联关系字段规则
            sql += "delete from ES_RuleRel_Rtts where exists (select 1 from ES_v_DataRef where RtName is null and ES_RuleRel_Rtts.ruleId = RefId );";  //工作流关联关系表生成规则
            sql += "delete from ES_Rules where exists (select 1 from ES_v_DataRef where RtName is null and ES_Rules.ruleId = RefId );";  //规则文件

            sql += "delete from ES_Rules where not exists (select 1 from ES_Tmp where ES_Rules.rtId = rtId union select 1 from ES_TmpWord where ES_Rules.rtId = rtId);";
            sql += "delete from ES_RuleRel_DtFld where not exists(select ruleId from es_rules where ES_RuleRel_DtFld.ruleid=es_rules.ruleid);";  //其它级规则
            sql += "delete from ES_RuleRel_Dt where not exists(select ruleId from es_rules where ES_RuleRel_Dt.ruleid=es_rules.ruleid);";  //其它级规则

            sql += "delete from ES_URuleFill where not exists(select ruleId from es_rules where ES_URuleFill.ruleid=es_rules.ruleid);";  //员工工作流填写规则
            sql += "delete from ES_RuleRel_Rtts where not exists(select ruleId from es_rules where ES_RuleRel_Rtts.ruleid=es_rules.ruleid);";  //员工工作流填写规则
            sql += "delete from ES_RuleRel_Rtfs where not exists(select ruleId from es_rules where ES_RuleRel_Rtfs.ruleid=es_rules.ruleid);";
            sql += "delete from ES_RuleFill where not exists(select ruleId from es_rules where ES_RuleFill.ruleid=es_rules.ruleid);";
            sql += "delete from ES_URuleFillRt where not exists(select ruleId from es_rules where ES_URuleFillRt.ruleid=es_rules.ruleid);";

            sql += "delete from ES_StdFld where StdId not in (select StdId from es_fillstd);";
            // The cast lets the text refId be compared with the numeric stdId; on the server, a
            // refId that is not a number makes the cast fail.
            sql += "delete from ES_DataRef where refType=2 and objType=2 and cast(refId as int) not in (select stdId from es_fillstd);";
            sql += "delete from ES_DataRef where objtype = 2 and refType = 2 and not exists(select 1 from ES_RTF_STD where cast(ES_DataRef.Mainrefid as int) = ES_RTF_STD.rtfId and cast(ES_DataRef.refId as int) = ES_RTF_STD.StdId) ;";
            dba.ExecSql(ref sql);
            bool bo = dba.CommitTrans();
            if (!bo)
            {
                throw new ESDBException(dba.errDescription);
            }
        }
        /// <summary>
        /// Synchronisation flag per lower-cased database name, 1 or 0, added by IsUseSync and read
        /// before any query.
        /// </summary>
        private static Dictionary<string, int> useSyncCache = new Dictionary<string, int>();
        /// <summary>
        /// Tells whether a database takes part in synchronisation. For ESSystem itself, any row
        /// with UseSync = 1 counts. For another database its own row must hold UseSync = 1, and a
        /// missing row means false. The answer is cached per database.
        /// </summary>
        internal static bool IsUseSync(IDBAccessor dba)
        {
            // 2020-7-24 应用间互访会导致高频率执行此逻辑
            if (useSyncCache.ContainsKey(dba.db.ToLower()))
            {
                return useSyncCache[dba.db.ToLower()] == 1;
            }

            bool useEssyncDb = dba.db.ToLower() == "essystem";
            IESRecordset rs;
            cESParams cols = new cESParams();
            string sql;
            bool flag = false;
            if (useEssyncDb)
            {//数据库服务器全局同步检查
                sql = "select UseSync from ESSystem..ES_SyncSetting where UseSync = 1";
                if (dba.DBMSType != DBMSTypes.dtmsMSSql)
                {
                    sql = sql.Replace("ESSystem..", "ESSystem.");
                }
                rs = dba.ExecQuery(sql, cols);
                using (rs)
                {
                    flag = (rs.eof == false);
                }

            }
            else
            {//检查应用服务器是否有使用同步
                sql = "select UseSync from ESSystem..ES_SyncSetting where DB=?";
                if (dba.DBMSType != DBMSTypes.dtmsMSSql)
                {
                    sql = sql.Replace("ESSystem..", "ESSystem.");
                }
                cols.SetText(0, "DB", dba.db);
                rs = dba.ExecQuery(sql, cols);
                using (rs)
                {
                    if (rs.eof == false)
                    {
                        var sUseSync = rs.get_fieldsInt("UseSync");
                        flag = sUseSync == 1;
                    }
                    else
                    {
                        flag = false;
                    }
                }
            }
            if (!useSyncCache.ContainsKey(dba.db.ToLower()))
            {
                useSyncCache.Add(dba.db.ToLower(), flag ? 1 : 0);
            }
            return flag;
        }
        /// <summary>
        /// 检测数据库是否是主要应用库，这里判断数据库中是否存在ES_HomeInfo  2019/12/28
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        internal static bool IsHomeDb(IDBAccessor dba, string dbName)
        {
            // Same ES_HomeInfo test as IsESdb, but the table name is bound as a parameter on every
            // engine and the database name is quoted by QuoteBracketIdent on SQL Server.
            bool flag = false;
            string sql;
            cESParams cols = new cESParams();
            if (dba.DBMSType == DBMSTypes.dtmsDM) //达梦
            {
                sql = "select * from sysobjects where name=? and subtype$ = 'UTAB' and schid=(select id from sysobjects where name=? and type$='SCH')";
                cols.SetText(0, "name", "ES_HomeInfo");
                cols.SetText(1, "schName", dbName);
            }
            else if (dba.DBMSType == DBMSTypes.dtmsKingBase //人大金仓
                        || DBMSTypes.dtmsOpenGauss == dba.DBMSType)
            {
                sql = "SELECT * FROM information_schema.tables c WHERE table_schema=? AND table_name='es_homeinfo'";
                cols.SetText(0, "table_schema", dbName.ToLower());
            }
            else
            {
                sql = string.Format("select * from {0}..sysobjects where name=? and xtype='U'", QuoteBracketIdent(dbName, dba.DBMSType));
                cols.SetText(0, "name", "ES_HomeInfo");
            }
            IESRecordset rs = dba.ExecQuery(sql, cols);
            using (rs)
            {
                flag = rs.rowCount > 0;
            }
            return flag;
        }

        /// <summary>
        /// 检测数据库中是否没有用户表
        /// </summary>
        /// <param name="dba"></param>
        /// <param name="dbName"></param>
        /// <returns></returns>
        internal static bool IsDbEmpty(IDBAccessor dba, string dbName)
        {
            // Same empty-database test as ExistsNullDB, with the SQL Server database name quoted
            // by QuoteBracketIdent. Any error, an unknown engine included, returns false.
            try
            {
                string sql = "";
                cESParams cols = new cESParams();
                if (dba.DBMSType == DBMSTypes.dtmsMSSql)
                {
                    sql = string.Format("select count(*) from {0}..sysobjects where xtype='U'", QuoteBracketIdent(dbName, dba.DBMSType));
                }
                else if (dba.DBMSType == DBMSTypes.dtmsKingBase || dba.DBMSType == DBMSTypes.dtmsOpenGauss)
                {
                    sql = "select count(*) from pg_tables where schemaname = ?";
                    cols.SetText(0, "schemaname", dbName.ToLower());
                }
                else if (dba.DBMSType == DBMSTypes.dtmsDM)
                {
                    sql = "select count(*) from dba_tables where owner = ?";
                    cols.SetText(0, "owner", dbName);
                }
                else
                {
                    throw new Exception(string.Concat("unknown ", dba.DBMSType.ToString()));
                }
                IESRecordset rs = dba.ExecQuery(sql, cols);
                using (rs)
                {
                    if (rs == null)
                    {
                        return false;
                    }                    
                    return rs.get_fieldsInt(0, 0) == 0;
                }
            }
            catch(Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// 获取数据库管理工具文件位置-2021-3-09
        /// </summary>
        /// <param name="st"></param>
        /// <returns></returns>
        public static string GetDBManageTool(CESTypeConnState st)
        {
            // Reads DBManageTool from the ES_SysInfo row with Id 1 in ESSystem; a missing row or
            // any error gives "".
            try
            {
                CESTypeConnState st2 = st;
                st2.db = "ESSystem";
                IDBAccessor dba = CreateDba(st2);
                cESParams cols = new cESParams();
                cols.SetInt(0, "Id", 1);
                IESRecordset rs = dba.SelectTable("ES_SysInfo", "DBManageTool", cols);
                if (rs.eof)
                {
                    return "";
                }
                else
                {
                    return rs.get_fieldsText(0, "");
                }
            }
            catch (Exception ex)
            {
                return "";
            }
        }
        /// <summary>
        /// 获取数据库兼容模式 2021-09-19
        /// </summary>
        /// <param name="dba"></param>
        /// <returns></returns>
        public static CesEnum_DBCompatibilityMode GetDBCompMode(IDBAccessor dba)
        {
            // Only KingBase reports a compatibility mode, read with SHOW database_mode: "mysql" in
            // any case gives MySql, every other mode gives Oracle, and no row throws. Other
            // engines are treated as Oracle mode.
            if (dba.DBMSType==DBMSTypes.dtmsKingBase)
            {
                cESParams paras = new cESParams();
                string sql = "SHOW database_mode";
                IESRecordset rs = dba.ExecQuery(sql, paras);
                if (!rs.eof)
                {
                    string mode= rs.get_fieldsText(0, null).ToLower();
                    if (mode== "mysql")
                    {
                        return CesEnum_DBCompatibilityMode.MySql;
                    }
                    else
                    {
                        return CesEnum_DBCompatibilityMode.Oracle;
                    }                   
                }
                throw new Exception("Get CompatibilityMode Error.");
            }
            else
            {
                return CesEnum_DBCompatibilityMode.Oracle;
            }
        }

        /// <summary>
        /// 清理重复报表案例-2012
        /// </summary>
        /// <param name="st"></param>
        /// <param name="rtId"></param>
        /// <param name="rtts"></param>
        /// <param name="rcIds"></param>
        /// <param name="doDel"></param>
        /// <param name="hasWf"></param>
        public static void RepairRepCase(CESTypeConnState st, string rtId, ESRtTables rtts, string rcIds, bool doDel, bool hasWf)
        {
            // Brings data tables and ES_RepCase back in line for report rtId. With doDel, rows in
            // each table of rtts whose ExcelServerRCID has no ES_RepCase row are deleted.
            // Otherwise an ES_RepCase row is inserted for each id in rcIds and filled with the
            // current operator. With hasWf, the last-filler fields come from the latest State 2
            // work item of that case when one exists. Both branches commit at the end.
            if (rtts == null || rtts.Count == 0)
            {
                //不是系统的表也没有打开数据规则
                return;
            }
            if (st.db.ToLower() == "essystem")
            {
                //工作流需要用到ES_DataTable等系统表，跳过
                return;
            }
            IDBAccessor dba = CreateDba(st);
            string sql = "";
            string strSql = "";
            cESParams cols;
            if (doDel)
            {
                sql = @"delete from {0} where not exists (select 1 from ES_RepCase where ExcelServerRCID = ES_RepCase.rcId) and ExcelServerRTID=?";
                cols = new cESParams();
                foreach (var rt in rtts)
                {
                    // A table with a data source (DsId > 0) is reached through RefName, otherwise
                    // through RealName.
                    strSql = string.Format(sql, (rt.DsId > 0 ? rt.RefName : rt.RealName));
                    cols.SetText(0, "RtId", Convert.ToString(rt.RtId));
                    dba.ExecSql(ref strSql, cols);
                }
            }
            else
            {
                CESType_Operator me = new CESType_Operator();
                me = GetOperator(dba, st.loginInfo.sesId);
                Dictionary<string, string> wiInfos = new Dictionary<string, string>();
                if (hasWf)
                {
                    //根据rcIds获取对应的最后退回的工作项信息  2019/12/25 
                    strSql = "select wi.rcId,wi.wiId,wi.comBy,wi.comByName,wi.comDate,wi.remindText from ES_WorkItem wi, ";
                    // The derived table gives the latest ComDate per case among State 2 items, and
                    // joining on it keeps only that item for each case.
                    strSql += "(select rcId,max(ComDate) maxComDate from ES_WorkItem where State = 2 group by rcId) a ";
                    cESParams wiCols = new cESParams();
                    string[] wiRcIds = rcIds.Split(',');
                    string marks = "";
                    for (int j = 0; j < wiRcIds.Length; j++)
                    {
                        marks += (j > 0 ? "," : "") + "?";
                        // One placeholder per case id: "R1,R2" becomes "?,?" with parameters RcId0
                        // and RcId1.
                        wiCols.SetText(j, "RcId" + j, wiRcIds[j]);
                    }
                    strSql += "where wi.rcId = a.rcId and wi.ComDate = a.maxComDate and wi.rcId in (" + marks + ")";
                    using (IESRecordset rs = dba.ExecQuery(strSql, wiCols))
                    {
                        while (!rs.eof)
                        {
                            // The work item fields are packed into one string as wiId, comBy,
                            // comByName, comDate, remindText, and the insert loop reads them back
                            // by that position.
                            wiInfos.Add(rs.get_fieldsText("rcId"), string.Format(@"{0}|{1}|{2}|{3}|{4}", rs.get_fieldsText("wiId"), rs.get_fieldsInt("comBy"), rs.get_fieldsText("comByName"), rs.get_fieldsDate("comDate",DateTime.Now), rs.get_fieldsText("remindText")));
                            rs.MoveNext();
                        }
                    }
                }
                string[] aRcIds = rcIds.Split(',');
                for (int i = 0; i< aRcIds.Length; i++)
                {
                    cols = new cESParams();
                    cols.SetText(0, "RcId", aRcIds[i]);
                    cols.SetText(1, "RtId", rtId);
                    cols.SetInt(2, "FillDept", me.DeptId);
                    cols.SetText(3, "FillDeptName", me.DeptName);
                    cols.SetInt(4, "FillUser", me.UserId);
                    cols.SetText(5, "FillUserName", me.UserName);
                    cols.SetDate(6, "FillDate", DateTime.Now);
                    //旧处理是：1-退回,2-完成,3-在途
                    cols.SetInt(7, "State", 1);
                    if (hasWf && wiInfos.ContainsKey(aRcIds[i]))
                    {
                        //wiId,comBy,comByName,comDate,remindText
                        var datas = wiInfos[aRcIds[i]].Split('|');
                        cols.SetText(8, "RcDesc", datas[4]);
                        cols.SetInt(9, "LstFiller", int.Parse(datas[1]));
                        cols.SetText(10, "LstFillerName", datas[2]);
                        cols.SetDate(11, "LstFillDate", DateTime.Parse(datas[3]));
                        cols.SetText(12, "WiId", datas[0]);
                    }
                    else
                    {
                        // Without a work item, the description is the operator's name, department
                        // and today's date as yyyy-MM-dd, and the operator counts as last filler.
                        cols.SetText(8, "RcDesc", string.Format("{0},{1},{2}", me.UserName, me.DeptName, DateTime.Now.ToString("yyyy-MM-dd")));
                        cols.SetInt(9, "LstFiller", me.UserId);
                        cols.SetText(10, "LstFillerName", me.UserName);
                        cols.SetDate(11, "LstFillDate", DateTime.Now);
                        cols.SetText(12, "WiId", "");
                    }
                    dba.InsertTable("ES_RepCase", cols, null);
                }
            }
            dba.CommitTrans();
        }

        /// <summary>
        /// api加工的报表数据，插入xtd表后，rtTmpUpd表还没有数据，还不能走检查逻辑
        /// </summary>
        /// <param name="st"></param>
        /// <param name="rtts"></param>
        /// <param name="repCaseMissing"></param>
        public static void CheckTmpMissingData(CESTypeConnState st, ESRtTables rtts, ref string repCaseMissing)
        {
            // Reports through repCaseMissing the comma list of case ids that appear in the data
            // tables of rtts for their report but have no ES_RepCase row. It returns early under
            // the same empty-rtts and ESSystem conditions as RepairRepCase.
            if (rtts == null || rtts.Count == 0)
            {
                //不是系统的表也没有打开数据规则
                return;
            }
            if (st.db.ToLower() == "essystem")
            {
                //工作流需要用到ES_DataTable等系统表，跳过
                return;
            }
            IDBAccessor dba = CreateDba(st);
            //检查ES_RepCase是否有缺失数据
            repCaseMissing = _checkRepCaseMissingData(dba,rtts );
        }

        /// <summary>
        /// Runs the select form of RepairRepCase's delete for each table, reusing one parameter
        /// list whose slot 0 is set to each table's RtId, and collects the ExcelServerRCID values
        /// with Pubfunc.f_appItemToList.
        /// </summary>
        private static string _checkRepCaseMissingData(IDBAccessor dba, ESRtTables rtts)
        {
            string sql = "";
            string rcIdsMissing = "";
            sql = @"select ExcelServerRCID from {0} where not exists (select 1 from ES_RepCase where ExcelServerRCID = ES_RepCase.rcId) and ExcelServerRTID=?";
            string strSql = "";
            cESParams cols = new cESParams();
            foreach (var rt in rtts)
            {
                strSql = string.Format(sql, (rt.DsId > 0 ? rt.RefName : rt.RealName));
                cols.SetText(0, "RtId", Convert.ToString(rt.RtId));
                using (IESRecordset rs= dba.ExecQuery(strSql, cols))
                {
                    while (!rs.eof)
                    {
                        Pubfunc.f_appItemToList(rs.get_fieldsText("ExcelServerRCID",""), ref rcIdsMissing);
                        rs.MoveNext();
                    }
                }
            } 
            return rcIdsMissing;
        }

        /// <summary>
        /// 获取数据库的转储程序
        /// </summary>
        /// <param name="dBMSTypes"></param>
        /// <returns></returns>
        public static string GetDumpexeName(DBMSTypes dBMSTypes)
        {
            // Name of the dump program for the engine: dexp.exe for DM, sys_dump.exe for KingBase,
            // and "" for any other.
            string exName = "";
            switch (dBMSTypes)
            {
                case DBMSTypes.dtmsDM:
                    exName = "dexp.exe";
                    break;
                case DBMSTypes.dtmsKingBase:
                    exName = "sys_dump.exe";
                    break;
                default:
                    exName = "";
                    break;
            }
            return exName;
        }
        /// <summary>
        /// 获取数据库驱动程序
        /// </summary>
        public static string GetDBDriver(CLDBCommon.DBMSTypes dbmstype)
        {
            // Picks the first driver from DBAgent.GetSQLDriverList whose name contains the
            // engine's keyword, ignoring case: "sql server", "kingbase", "dm", or "postgresql" for
            // openGauss. For any other engine the keyword is empty and the first listed driver is
            // returned. With no match, or an empty list, the result is "".
            var dbAgent = new CLDBCommon.DBAgent();
            var list = dbAgent.GetSQLDriverList();
            //获取一个不完备的系统数据库对应的驱动程序
            string tt = "";
            if (dbmstype == DBMSTypes.dtmsMSSql)
            {
                tt = "sql server";
            }
            else if (dbmstype == DBMSTypes.dtmsKingBase)
            {
                tt = "kingbase";
            }
            else if (dbmstype == DBMSTypes.dtmsDM)
            {
                tt = "dm";
            }
            else if(dbmstype== DBMSTypes.dtmsOpenGauss)
            {
                tt = "postgresql";
            }
            foreach (var driver in list)
            {
                if (string.IsNullOrEmpty(tt) || StringUtils.Contains(driver, tt, StringComparison.OrdinalIgnoreCase))
                {
                    return driver;
                }
            }
            return "";
        }

        /// <summary>
        /// Web API system field names, filled on first use by WebApiSysFldName from the language of
        /// whatever database dba points to at that moment. Later calls reuse them for every
        /// database.
        /// </summary>
        static Dictionary<CESEnum_SysFld_WebApi, string> webApiSysFldNames = new Dictionary<CESEnum_SysFld_WebApi, string>();
        /// <summary>
        /// 代表系统字段wepapi的字段名称，老处理依据英文，按中文创建表，不按当前环境语言获取会导致错误
        /// </summary>
        /// <param name="fldName"></param>
        /// <param name="dba"></param>
        /// <returns></returns>
        public static string WebApiSysFldName(CESEnum_SysFld_WebApi fldName, IDBAccessor dba)
        {
            // An empty cache is filled from dba; a field with no entry gives "".
            if (webApiSysFldNames.Count == 0)
            {
                webApiSysFldNames = DBHelper.GetWepApiSysFld(dba);
            }
            string realName = "";
            if (!webApiSysFldNames.TryGetValue(fldName, out realName))
            {
                realName = "";
            }
            return realName;
        }

        /// <summary>
        /// 获取wepapi的字段代表系统字段的的中文名称
        /// </summary>
        /// <returns></returns>
        public static Dictionary<CESEnum_SysFld_WebApi, string> GetWepApiSysFld(IDBAccessor dba)
        {
            // Builds the four system field names in the database's language: traditional Chinese
            // for zh-cht, English for en, and simplified Chinese otherwise, which also covers an
            // unknown or empty language.
            Dictionary<CESEnum_SysFld_WebApi, string> fldNamePair = new Dictionary<CESEnum_SysFld_WebApi, string>();
            string lang=DBHelper.GetDBLanguage(dba);
            if (lang == "zh-cht")
            {
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysUpdTime, "更新時間");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysRcId, "表單編號");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysPRN, "上級行號");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysRn, "行號");
            }
            else if(lang=="en")
            {
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysUpdTime, "UpdateTime");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysRcId, "FormNo");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysPRN, "parentrownum");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysRn, "rownum"); 
            }
            else
            {
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysUpdTime, "更新时间");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysRcId, "表单编号");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysPRN, "上级行号");
                fldNamePair.Add(CESEnum_SysFld_WebApi.sysRn, "行号");
            }
            return fldNamePair;

        }

        /// <summary>
        /// 通过数据表  表示系统的数据表 定义的 用户编号  获取是中文 英文 繁体
        /// </summary>
        /// <param name="dba"></param>
        /// <returns></returns>
        public static string GetDBLanguage(IDBAccessor dba)
        {
            // Infers the language from the display name of the built-in ES_v_User1 entry in
            // ES_DataTable. The three known names map to zh-chs, zh-cht and en; a missing row or
            // any other name gives "".
            string sql = @"select dtName from ES_DataTable where RealName='ES_v_User1' and BuiltIn=1";
            IESRecordset rs=dba.ExecQuery(sql);
            if (rs.eof)
            {
                return "";
            }
            using (rs)
            {
                string dtName = rs.get_fieldsText("dtName", "");
                switch (dtName)
                {
                    case "sys_用户":
                        return "zh-chs";
                    case "sys_用戶":
                        return "zh-cht";
                    case "sys_user":
                        return "en";
                }
            }
            return "";
        }
    }
}
