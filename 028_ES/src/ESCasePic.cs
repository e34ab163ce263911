using System;
using System.Collections.Generic;
using System.IO;
using CLDBCommon;

/// <summary>
/// Pictures (ES_CasePic) and links (ES_CaseLink) of cases, stored in the server database by their
/// number, and their copies in a case's local tables case_pic / case_link.
/// </summary>
public class ESCasePic : BOSet
{
    /// <summary>
    /// Writes the numbered pictures into picPath, one file each named after its number; returns
    /// number (or name unless byNo) → file path. Numbers with no picture are left out.
    /// </summary>
    public Dictionary<string, string> GetPicsToLocal(string nos, string picPath, bool byNo)
    {
        Dictionary<string, string> r = new Dictionary<string, string>();
        if (string.IsNullOrEmpty(nos)) return r;
        Directory.CreateDirectory(picPath);
        cESParams ps = new cESParams();
        string sql = "select No,Name,Type,Pic from ES_CasePic where No in (" + inList(nos, ps) + ")";
        IESRecordset rs = m_oDba.ExecQuery(sql, ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        using (rs)
        {
            while (!rs.eof)
            {
                string no = rs.get_fieldsText("No");
                string path = Path.Combine(picPath, no + "." + rs.get_fieldsText("Type"));
                bool isNull = false;
                if (rs.ReadBlobToFile("Pic", path, ref isNull) && !isNull)
                {
                    r[byNo ? no : rs.get_fieldsText("Name")] = path;
                }
                rs.MoveNext();
            }
        }
        return r;
    }

    /// <summary>
    /// Copies the numbered pictures (isPic) or links of the server database into the case's local
    /// table under kk; a link's file is fetched only with getLinkFile.
    /// </summary>
    public bool bzx(IDBAccessor localDba, string kk, string nos, bool isPic, bool getLinkFile)
    {
        ClearErr();
        try
        {
            string dir = DBHelper.GetKKWkDir(this.m_oConnState, kk);
            cESParams ps = new cESParams();
            string table = isPic ? "ES_CasePic" : "ES_CaseLink";
            IESRecordset rs = m_oDba.ExecQuery("select * from " + table + " where No in (" + inList(nos, ps) + ")", ps);
            if (rs == null) ThrowError(m_oDba.errDescription);
            using (rs)
            {
                while (!rs.eof)
                {
                    string no = rs.get_fieldsText("No");
                    string path = "";
                    bool isNull = false;
                    if (isPic || getLinkFile)
                    {
                        path = Path.Combine(dir, no + "." + rs.get_fieldsText("Type"));
                        if (!rs.ReadBlobToFile(isPic ? "Pic" : "FileData", path, ref isNull) || isNull) path = "";
                    }
                    cESParams v = new cESParams();
                    v.SetText(0, "kk", kk);
                    v.SetText(1, "no", no);
                    v.SetText(2, "name", rs.get_fieldsText("Name"));
                    v.SetText(3, "type", rs.get_fieldsText("Type"));
                    v.SetText(4, "path", path);
                    string sql = isPic
                        ? "insert into case_pic (kk,no,state,name,type,path) values (?,?,0,?,?,?)"
                        : "insert into case_link (kk,no,state,name,type,path,display,fileName) values (?,?,0,?,?,?,?,?)";
                    if (!isPic)
                    {
                        v.SetText(5, "display", rs.get_fieldsText("Display"));
                        v.SetText(6, "fileName", rs.get_fieldsText("FileName"));
                    }
                    if (!localDba.ExecSql(ref sql, v)) ThrowError(localDba.errDescription);
                    rs.MoveNext();
                }
            }
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    private static string inList(string nos, cESParams ps)
    {
        string[] arr = nos.Split(',');
        for (int i = 0; i < arr.Length; i++) ps.SetText(i, "No" + i, arr[i]);
        return string.Join(",", Array.ConvertAll(arr, x => "?"));
    }
}
