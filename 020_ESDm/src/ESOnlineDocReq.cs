/*
 * Holds the request sent to the online document service: database, document id, operation as an
 * int, a timestamp and the platform settings. ToSM4 serializes it to JSON and SM4-encrypts it, and
 * the string constructor decrypts and copies the fields back.
 */
using ESBasic;
using System;


public class ESOnlineDocReq
{
    public string Db;
    public int DocId;
    public int Op;
    public string Timestamp;
    public ESDmOnline Setting;

    public ESOnlineDocReq() { }

    public ESOnlineDocReq(string db, int docId, CesEnum_OnlineDocOp op, ESDmOnline m)
    {
        this.Db = db;
        this.DocId = docId;
        this.Op = (int)op;
        // Whole seconds since the Unix epoch in UTC, truncated, so 90.7 seconds becomes "90".
        this.Timestamp = ((Int64)(DateTime.UtcNow - new DateTime(1970, 1, 1,0,0,0,DateTimeKind.Utc)).TotalSeconds).ToString();
        this.Setting = m;
    }


    /// <summary>
    /// 从SM4加密的数据中创建对象
    /// </summary>
    public ESOnlineDocReq(string sm4)
    {
        var tmp = Newtonsoft.Json.JsonConvert.DeserializeObject<ESOnlineDocReq>(DBHelper.DecryptSM4(sm4, "<SM4_KEY>"));
        this.Db = tmp.Db;
        this.DocId = tmp.DocId;
        this.Op = tmp.Op;
        this.Timestamp = tmp.Timestamp;
        this.Setting = tmp.Setting;
    }

    public string ToSM4()
    {
        return DBHelper.EncryptSM4(Newtonsoft.Json.JsonConvert.SerializeObject(this), "<SM4_KEY>");
    }
}
