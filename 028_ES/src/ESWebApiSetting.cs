/*
 * Holds one web API access record (key name, enable flag, app key and secret, allowed object
 * codes, token with expiry, user names) and creates new key and secret strings.
 * ESWebApiSettingRepo maps it to and from the ES_WebApiSetting table, and RefreshByDB_ syncs Id_0
 * with Id after a committed save.
 */
using CLDBCommon;
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

public class ESWebApiSetting : BOItem
{
    // Id 属于自增字段，不能通过外部手动设置。请调用 ESWebApiSettingRepo.Save 由数据库生成 Id。
    private int _Id0;
    public int Id { get { return _Id0; } internal set { _Id0 = value; } }

    private int _Id1;
    /// <summary>
    /// Holds the Id as last loaded or saved; the repository writes both values when filling the
    /// row.
    /// </summary>
    public int Id_0 { get { return _Id1; } internal set { _Id1 = value; } }

    internal override void RefreshByDB_()
    {
        ExistsInDB = true;
        this.Id_0 = Id;
    }

    public string KeyName = "";
    public bool Enable = true;
    public string AppKey = "";
    public string AppSecret = "";
    public string AllowObjIds = ""; //逗号分隔的对象编码
    public string Token = "";
    public DateTime TokenExpDate;
    public string Names = ""; //用户名列表，逗号分隔

    public string CreateAppKey()
    {
        return Pubfunc.MD5_Str1("ESServer_WebApi_AppKey_" + Pubfunc.RandomString(16));
    }

    public string CreateAppSecret()
    {
        // The secret's random part is 16 bytes from a cryptographic generator, appended to a fixed
        // prefix before Pubfunc.MD5_Str1.
        string str1 = "ESServer_WebApi_AppSecret_" + CreateRandomString(16);
        return Pubfunc.MD5_Str1(str1);
    }

    /// <summary>
    /// Returns two lowercase hex characters per random byte, so a length of 16 gives a 32-character
    /// string.
    /// </summary>
    private static string CreateRandomString(int length)
    {
        byte[] bytes = new byte[length];
        using (RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider())
        {
            rng.GetBytes(bytes);
        }
        StringBuilder sb = new StringBuilder(length * 2);
        foreach (byte b in bytes)
            sb.Append(b.ToString("x2"));
        return sb.ToString();
    }
}

public class ESWebApiSettings : BOList<ESWebApiSetting>
{ }
